''' <summary>
''' Yields only the values for which FirstCurrent and SecondCurrent compare equal.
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
                ' Current needs both phases to be Current, the same condition MoveNext returns.
                If Me.FirstPhase = EnumeratorPhase.Current AndAlso Me.SecondPhase = EnumeratorPhase.Current Then
                    Return Me.FirstCurrent
                Else
                    Throw New InvalidOperationException()
                End If
            End Get
        End Property

        Public Overrides Function MoveNext() As Boolean
            ' Once only one phase is Current, later calls neither call MoveFirst nor MoveSecond and
            ' keep returning False.
            If (Me.FirstPhase = EnumeratorPhase.Ready AndAlso Me.SecondPhase = EnumeratorPhase.Ready) OrElse (Me.FirstPhase = EnumeratorPhase.Current AndAlso Me.SecondPhase = EnumeratorPhase.Current) Then
                Me.MoveFirst()
                Me.MoveSecond()
                Dim comparison As Integer?
                If Me.FirstPhase = EnumeratorPhase.Current AndAlso Me.SecondPhase = EnumeratorPhase.Current Then
                    comparison = Me.Comparer.Compare(Me.FirstCurrent, Me.SecondCurrent)
                Else
                    comparison = Nothing
                End If
                ' Loops until FirstCurrent and SecondCurrent compare equal. A negative result calls
                ' MoveFirst and a positive one calls MoveSecond. A Nothing comparison makes <> 0
                ' Nothing, which ends the loop.
                Do While comparison <> 0
                    If comparison < 0 Then
                        Me.MoveFirst()
                        If Me.FirstPhase = EnumeratorPhase.Current Then
                            comparison = Me.Comparer.Compare(Me.FirstCurrent, Me.SecondCurrent)
                        Else
                            comparison = Nothing
                        End If
                    Else
                        Me.MoveSecond()
                        If Me.SecondPhase = EnumeratorPhase.Current Then
                            comparison = Me.Comparer.Compare(Me.FirstCurrent, Me.SecondCurrent)
                        Else
                            comparison = Nothing
                        End If
                    End If
                Loop
            End If
            Return Me.FirstPhase = EnumeratorPhase.Current AndAlso Me.SecondPhase = EnumeratorPhase.Current
        End Function
    End Class
End Class
