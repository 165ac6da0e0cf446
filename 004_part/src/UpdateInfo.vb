''' <summary>
''' Plain data holder that ParseUpdateInfo fills from a server response and UpdateChecker caches and
''' shows to the user.
''' </summary>
Friend Class UpdateInfo

#Region "Public properties"


    Public Property IsUpdateAvailable As Boolean

    Public Property Version As String

    Public Property ReleaseDate As Date

    Public Property DownloadUrl As String

    Public Property BinaryDownloadUrl As String

    Public Property Changelog As String

#End Region

End Class
