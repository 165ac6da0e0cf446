''' <summary>
''' Yields values from both sides in comparison order, giving a value that compares equal on both
''' sides once.
''' </summary>
Friend Class RangeSeek(Of T)
    Inherits SeekableSequence(Of T)

    Private Class RangeSeekEnumerator
        Inherits SeekableSequence(Of T).SeekableEnumeratorBase

        ''' <summary>
        ''' Nothing while at most one phase is Current. Current then returns whichever of
        ''' FirstCurrent and SecondCurrent is in phase Current.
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
                        Return Me.FirstCurrent
                    Else
                        Return Me.SecondCurrent
                    End If
                ElseIf Me.FirstPhase = EnumeratorPhase.Current Then
                    Return Me.FirstCurrent
                ElseIf Me.SecondPhase = EnumeratorPhase.Current Then
                    Return Me.SecondCurrent
                Else
                    Throw New InvalidOperationException()
                End If
            End Get
        End Property

        Public Overrides Function MoveNext() As Boolean
            If Me.FirstPhase = EnumeratorPhase.Ready AndAlso Me.SecondPhase = EnumeratorPhase.Ready Then
                Me.MoveFirst()
                Me.MoveSecond()
                If Me.FirstPhase = EnumeratorPhase.Current AndAlso Me.SecondPhase = EnumeratorPhase.Current Then
                    ' A tie sets False, so Current returns SecondCurrent for an equal pair.
                    firstIsSmaller = (Me.Comparer.Compare(Me.FirstCurrent, Me.SecondCurrent) < 0)
                End If
            Else
                firstIsSmaller = Nothing
                If Me.FirstPhase = EnumeratorPhase.Current AndAlso Me.SecondPhase = EnumeratorPhase.Current Then
                    Dim comparison As Integer = Me.Comparer.Compare(Me.FirstCurrent, Me.SecondCurrent)
                    ' Comparison 0 calls both MoveFirst and MoveSecond, so the equal pair just
                    ' returned is consumed on both sides together.
                    If comparison <= 0 Then
                        Me.MoveFirst()
                    End If
                    If comparison >= 0 Then
                        Me.MoveSecond()
                    End If
                    If Me.FirstPhase = EnumeratorPhase.Current AndAlso Me.SecondPhase = EnumeratorPhase.Current Then
                        firstIsSmaller = (Me.Comparer.Compare(Me.FirstCurrent, Me.SecondCurrent) < 0)
                    End If
                ElseIf Me.FirstPhase = EnumeratorPhase.Current Then
                    Me.MoveFirst()
                ElseIf Me.SecondPhase = EnumeratorPhase.Current Then
                    Me.MoveSecond()
                End If
            End If
            ' Enumeration ends only after both phases have left Current.
            Return Me.FirstPhase = EnumeratorPhase.Current OrElse Me.SecondPhase = EnumeratorPhase.Current
        End Function
    End Class
End Class
