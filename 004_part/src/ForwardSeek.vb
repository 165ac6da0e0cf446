''' <summary>
''' Yields the values read into e that have no equal value in f; equal pairs are skipped on both
''' sides.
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
                If Me.afna = EnumeratorPhase.c Then
                    Return Me.e
                Else
                    Throw New InvalidOperationException()
                End If
            End Get
        End Property

        Public Overrides Function MoveNext() As Boolean
            ' Only the very first call, with both phases still b, calls c before b. Every later
            ' call starts with b alone.
            If Me.afna = EnumeratorPhase.b AndAlso Me.d = EnumeratorPhase.b Then
                Me.c()
            End If
            Me.b()
            Dim comparison As Integer?
            If Me.afna = EnumeratorPhase.c AndAlso Me.d = EnumeratorPhase.c Then
                comparison = Me.g.Compare(Me.e, Me.f)
            Else
                comparison = Nothing
            End If
            ' A Nothing comparison makes the lifted >= and > tests Nothing, which Do While treats
            ' as False. So the loops stop once either phase leaves c.
            Do While comparison >= 0
                Do While comparison > 0
                    Me.c()
                    If Me.d = EnumeratorPhase.c Then
                        comparison = Me.g.Compare(Me.e, Me.f)
                    Else
                        comparison = Nothing
                    End If
                Loop
                ' An equal pair calls both b and c and compares again, so a value matching f is
                ' never returned.
                If comparison = 0 Then
                    Me.b()
                    Me.c()
                    If Me.afna = EnumeratorPhase.c AndAlso Me.d = EnumeratorPhase.c Then
                        comparison = Me.g.Compare(Me.e, Me.f)
                    Else
                        comparison = Nothing
                    End If
                End If
            Loop
            ' Only afna decides the result. Once d leaves phase c, the remaining e values are
            ' returned without comparison.
            Return Me.afna = EnumeratorPhase.c
        End Function
    End Class
End Class
