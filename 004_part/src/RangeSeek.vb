''' <summary>
''' Yields values from both sides in comparison order, giving a value that compares equal on both
''' sides once.
''' </summary>
Friend Class RangeSeek(Of T)
    Inherits SeekableSequence(Of T)

    Private Class RangeSeekEnumerator
        Inherits SeekableSequence(Of T).SeekableEnumeratorBase

        ''' <summary>
        ''' Nothing while at most one phase is c. Current then returns whichever of e and f is in
        ''' phase c.
        ''' </summary>
        Private firstIsSmaller As Boolean?

        Public Sub New(ByVal first As IValueSource(Of T), ByVal second As IValueSource(Of T))
            MyBase.New(first, second)
            firstIsSmaller = Nothing
        End Sub

        Public Overrides ReadOnly Property Current() As T
            Get
                If firstIsSmaller.HasValue Then
                    If firstIsSmaller.Value Then
                        Return Me.e
                    Else
                        Return Me.f
                    End If
                ElseIf Me.afna = EnumeratorPhase.c Then
                    Return Me.e
                ElseIf Me.d = EnumeratorPhase.c Then
                    Return Me.f
                Else
                    Throw New InvalidOperationException()
                End If
            End Get
        End Property

        Public Overrides Function MoveNext() As Boolean
            If Me.afna = EnumeratorPhase.b AndAlso Me.d = EnumeratorPhase.b Then
                Me.b()
                Me.c()
                If Me.afna = EnumeratorPhase.c AndAlso Me.d = EnumeratorPhase.c Then
                    ' A tie sets False, so Current returns f for an equal pair.
                    firstIsSmaller = (Me.g.Compare(Me.e, Me.f) < 0)
                End If
            Else
                firstIsSmaller = Nothing
                If Me.afna = EnumeratorPhase.c AndAlso Me.d = EnumeratorPhase.c Then
                    Dim comparison As Integer = Me.g.Compare(Me.e, Me.f)
                    ' Comparison 0 calls both b and c, so the equal pair just returned is consumed
                    ' on both sides together.
                    If comparison <= 0 Then
                        Me.b()
                    End If
                    If comparison >= 0 Then
                        Me.c()
                    End If
                    If Me.afna = EnumeratorPhase.c AndAlso Me.d = EnumeratorPhase.c Then
                        firstIsSmaller = (Me.g.Compare(Me.e, Me.f) < 0)
                    End If
                ElseIf Me.afna = EnumeratorPhase.c Then
                    Me.b()
                ElseIf Me.d = EnumeratorPhase.c Then
                    Me.c()
                End If
            End If
            ' Enumeration ends only after both phases have left c.
            Return Me.afna = EnumeratorPhase.c OrElse Me.d = EnumeratorPhase.c
        End Function
    End Class
End Class
