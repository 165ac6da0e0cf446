''' <summary>
''' Yields only the values for which e and f compare equal.
''' </summary>
Friend Class BackwardSeek(Of T)
    Inherits SeekableSequence(Of T)

    Private Class BackwardSeekEnumerator
        Inherits SeekableSequence(Of T).SeekableEnumeratorBase

        Public Sub New(ByVal first As IValueSource(Of T), ByVal second As IValueSource(Of T))
            MyBase.New(first, second)
        End Sub

        Public Overrides ReadOnly Property Current() As T
            Get
                ' Current needs both phases to be c, the same condition MoveNext returns.
                If Me.afna = EnumeratorPhase.c AndAlso Me.d = EnumeratorPhase.c Then
                    Return Me.e
                Else
                    Throw New InvalidOperationException()
                End If
            End Get
        End Property

        Public Overrides Function MoveNext() As Boolean
            ' Once only one phase is c, later calls neither call b nor c and keep returning False.
            If (Me.afna = EnumeratorPhase.b AndAlso Me.d = EnumeratorPhase.b) OrElse (Me.afna = EnumeratorPhase.c AndAlso Me.d = EnumeratorPhase.c) Then
                Me.b()
                Me.c()
                Dim comparison As Integer?
                If Me.afna = EnumeratorPhase.c AndAlso Me.d = EnumeratorPhase.c Then
                    comparison = Me.g.Compare(Me.e, Me.f)
                Else
                    comparison = Nothing
                End If
                ' Loops until e and f compare equal. A negative result calls b and a positive one
                ' calls c. A Nothing comparison makes <> 0 Nothing, which ends the loop.
                Do While comparison <> 0
                    If comparison < 0 Then
                        Me.b()
                        If Me.afna = EnumeratorPhase.c Then
                            comparison = Me.g.Compare(Me.e, Me.f)
                        Else
                            comparison = Nothing
                        End If
                    Else
                        Me.c()
                        If Me.d = EnumeratorPhase.c Then
                            comparison = Me.g.Compare(Me.e, Me.f)
                        Else
                            comparison = Nothing
                        End If
                    End If
                Loop
            End If
            Return Me.afna = EnumeratorPhase.c AndAlso Me.d = EnumeratorPhase.c
        End Function
    End Class
End Class
