''' <summary>
''' A ComputedStateMap keyed by the states True, False and Nothing. Given AllItems and two state
''' sources, reading derives the third. Given all three and no AllItems, reading AllItems builds it.
''' </summary>
Friend Class TriStateMap(Of T)
    Inherits ComputedStateMap(Of Boolean?, T)

    Private Shared BoolStates As New List(Of Boolean?) From {True, False, Nothing}

    Public Sub New(Optional ByVal allItemsSource As IValueSource(Of T) = Nothing, Optional ByVal trueItems As IValueSource(Of T) = Nothing, Optional ByVal falseItems As IValueSource(Of T) = Nothing, Optional ByVal unknownItems As IValueSource(Of T) = Nothing)
        MyBase.New(allItemsSource, BoolStates)
        If trueItems IsNot Nothing Then
            Me(True) = trueItems
        End If
        If falseItems IsNot Nothing Then
            Me(False) = falseItems
        End If
        If unknownItems IsNot Nothing Then
            Me(Nothing) = unknownItems
        End If
    End Sub
End Class
