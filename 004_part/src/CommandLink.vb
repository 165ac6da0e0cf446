Imports System.Runtime.InteropServices
Imports System.Drawing.Design
Imports System.ComponentModel
Imports System.Windows.Forms.Design
Imports System.Text

''' <summary>
''' Button whose native window uses the command-link style, so the system draws the note line and
''' the shield itself.
''' </summary>
Friend Class CommandLink
    Inherits Button

#Region " Win32 stuff "

    Private Const BCM_FIRST As UInteger = &H1600
    Private Const BCM_SETNOTE As UInteger = BCM_FIRST + 9
    Private Const BCM_GETNOTE As UInteger = BCM_FIRST + 10
    Private Const BCM_GETNOTELENGTH As UInteger = BCM_FIRST + 11
    Private Const BCM_SETSHIELD As UInteger = BCM_FIRST + 12
    Private Const BS_COMMANDLINK As Integer = &HE

    ''' <summary>
    ''' wParam goes ByRef because BCM_GETNOTE takes a pointer to the buffer size, not the size
    ''' itself.
    ''' </summary>
    <DllImport("user32", CharSet:=CharSet.Unicode)>
    Private Shared Function SendMessage(ByVal hWnd As HandleRef, ByVal msg As UInteger, ByRef wParam As Integer, ByVal lParam As StringBuilder) As Integer
    End Function

    <DllImport("user32", CharSet:=CharSet.Unicode)>
    Private Shared Function SendMessage(ByVal hWnd As HandleRef, ByVal msg As UInteger, ByVal wParam As IntPtr, ByVal lParam As String) As Integer
    End Function

    <DllImport("user32", CharSet:=CharSet.Unicode)>
    Private Shared Function SendMessage(ByVal hWnd As HandleRef, ByVal msg As UInteger, ByVal wParam As IntPtr, ByVal lParam As Boolean) As Integer
    End Function

    <DllImport("user32", CharSet:=CharSet.Unicode)>
    Private Shared Function SendMessage(ByVal hWnd As HandleRef, ByVal msg As UInteger, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Integer
    End Function

#End Region

    ''' <summary>
    ''' Gets or sets the note text of the command link.
    ''' </summary>
    <Category("Command Link"), Description("Gets or sets the note text of the command link."), Localizable(True), DefaultValue(""), Editor("System.ComponentModel.Design.MultilineStringEditor, System.Design, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a", GetType(UITypeEditor))> _
    Public Property Note() As String
        Get
            Return GetNoteText()
        End Get
        Set(ByVal value As String)
            SetNoteText(value)
        End Set
    End Property

    Private _showShield As Boolean = False

    ''' <summary>
    ''' Gets or sets the shield icon visibility of the command link.
    ''' </summary>
    <Category("Command Link"), Description("Gets or sets the shield icon visibility of the command link."), DefaultValue(False)> _
    Public Property ShowShield() As Boolean
        Get
            Return _showShield
        End Get
        Set(ByVal value As Boolean)
            _showShield = value
            ' Reading Handle creates the native window if none exists yet, so the message always
            ' has a target.
            Dim btn = New HandleRef(Me, MyBase.Handle)
            SendMessage(btn, BCM_SETSHIELD, IntPtr.Zero, _showShield)
        End Set
    End Property

    ''' <summary>
    ''' Gets the parameters needed to create the control.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim prms = MyBase.CreateParams
            ' Window styles are read only when the handle is created, so the command-link bit must
            ' be added here.
            prms.Style = prms.Style Or BS_COMMANDLINK
            Return prms
        End Get
    End Property

    ''' <summary>
    ''' Initializes a new instance of the <see cref="CommandLink" /> class.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' The system must draw the button; otherwise the command-link look, note and shield are
        ' not shown.
        MyBase.FlatStyle = FlatStyle.System
    End Sub

    ''' <summary>
    ''' Sets the note text of the command link.
    ''' </summary>
    ''' <param name="note">The note text.</param>
    Private Sub SetNoteText(ByVal note As String)
        Dim btn = New HandleRef(Me, MyBase.Handle)
        SendMessage(btn, BCM_SETNOTE, IntPtr.Zero, note)
    End Sub

    ''' <summary>
    ''' Gets the note text of the command link.
    ''' </summary>
    ''' <returns>The note text, or <see cref="String.Empty" /> if the control has no note text.</returns>
    Private Function GetNoteText() As String
        Dim length As Integer
        Dim utf16str As StringBuilder
        Dim btn = New HandleRef(Me, MyBase.Handle)

        ' Adds one for the terminating null; a 4-character note needs a 5-character buffer.
        length = SendMessage(btn, BCM_GETNOTELENGTH, IntPtr.Zero, IntPtr.Zero) + 1
        utf16str = New StringBuilder(length)
        ' The size is passed in characters, matching the StringBuilder capacity.
        SendMessage(btn, BCM_GETNOTE, length, utf16str)

        Return utf16str.ToString
    End Function

End Class
