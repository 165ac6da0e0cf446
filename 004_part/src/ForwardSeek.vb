''' <summary>
''' Yields the values read into FirstCurrent that have no equal value in SecondCurrent; equal
''' pairs are skipped on both sides.
''' </summary>
Friend Class ForwardSeek(Of T)
    Inherits SeekableSequence(Of T)

    Private Class ForwardSeekEnumerator
        Inherits SeekableSequence(Of T).SeekableEnumeratorBase

        Public Sub New(ByVal first As IValueSource(Of T), ByVal second As IValueSource(Of T))
            MyBase.New(first, second)
        End Sub

        Public Overrides ReadOnly Property Current() As T
            Get
                If Me.FirstPhase = EnumeratorPhase.Current Then
                    Return Me.FirstCurrent
                Else
                    Throw New InvalidOperationException()
                End If
            End Get
        End Property

        Public Overrides Function MoveNext() As Boolean
            ' Only the very first call, with both phases still Ready, calls MoveSecond before
            ' MoveFirst. Every later call starts with MoveFirst alone.
            If Me.FirstPhase = EnumeratorPhase.Ready AndAlso Me.SecondPhase = EnumeratorPhase.Ready Then
                Me.MoveSecond()
            End If
            Me.MoveFirst()
            Dim comparison As Integer?
            If Me.FirstPhase = EnumeratorPhase.Current AndAlso Me.SecondPhase = EnumeratorPhase.Current Then
                comparison = Me.Comparer.Compare(Me.FirstCurrent, Me.SecondCurrent)
            Else
                comparison = Nothing
            End If
            ' A Nothing comparison makes the lifted >= and > tests Nothing, which Do While treats
            ' as False. So the loops stop once either phase leaves Current.
            Do While comparison >= 0
                Do While comparison > 0
                    Me.MoveSecond()
                    If Me.SecondPhase = EnumeratorPhase.Current Then
                        comparison = Me.Comparer.Compare(Me.FirstCurrent, Me.SecondCurrent)
                    Else
                        comparison = Nothing
                    End If
                Loop
                ' An equal pair calls both MoveFirst and MoveSecond and compares again, so a value
                ' matching SecondCurrent is never returned.
                If comparison = 0 Then
                    Me.MoveFirst()
                    Me.MoveSecond()
                    If Me.FirstPhase = EnumeratorPhase.Current AndAlso Me.SecondPhase = EnumeratorPhase.Current Then
                        comparison = Me.Comparer.Compare(Me.FirstCurrent, Me.SecondCurrent)
                    Else
                        comparison = Nothing
                    End If
                End If
            Loop
            ' Only FirstPhase decides the result. Once SecondPhase leaves Current, the remaining
            ' FirstCurrent values are returned without comparison.
            Return Me.FirstPhase = EnumeratorPhase.Current
        End Function
    End Class
End Class
