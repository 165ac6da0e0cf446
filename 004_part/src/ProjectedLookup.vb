''' <summary>
''' Lookup whose values are source values passed through selector and then resultFactory. Keys and
''' counts come straight from SourceLookup.
''' </summary>
Friend Class ProjectedLookup(Of TKey, TItem, TItems As IEnumerable(Of TItem), TResult, TResults As IEnumerable(Of TResult))
    Inherits LookupCore(Of TKey, TItems, TResult, TResults)

    ''' <summary>
    ''' Applied to each source item whenever a projected collection is built.
    ''' </summary>
    Private selector As Func(Of TItem, TResult)
    Private resultFactory As Func(Of IEnumerable(Of TResult), TResults)
    ''' <summary>
    ''' Computed once, in the constructor. Source returns this same object every time.
    ''' </summary>
    Private projectedSource As TResults

    Public Sub New(ByVal source As ISourceLookup(Of TKey, TItem, TItems), ByVal itemSelector As Func(Of TItem, TResult), ByVal collectionFactory As Func(Of IEnumerable(Of TResult), TResults))
        MyBase.New(source)
        If itemSelector Is Nothing Then
            Throw New ArgumentNullException(Resources.a(326238))
        End If
        If collectionFactory Is Nothing Then
            Throw New ArgumentNullException(Resources.a(326215))
        End If
        Me.selector = itemSelector
        Me.resultFactory = collectionFactory
        ' With source.Source {1, 2, 3} and selector x * 2, resultFactory receives {2, 4, 6}.
        Me.projectedSource = Me.resultFactory.Invoke(source.Source.Select(itemSelector))
    End Sub

    Public Overrides ReadOnly Property Count() As Integer
        Get
            ' One projected collection per source key, so the counts match.
            Return Me.SourceLookup.Count
        End Get
    End Property

    Public Overrides Function ContainsKey(ByVal key As TKey) As Boolean
        Return Me.SourceLookup.ContainsKey(key)
    End Function

    Default Protected Overrides ReadOnly Property RoItem(ByVal key As TKey) As TResults
        Get
            ' A missing key behaves as SourceLookup's indexer does, since the lookup happens
            ' before any projection.
            Return Me.resultFactory.Invoke(Me.SourceLookup(key).Select(Me.selector))
        End Get
    End Property

    Public Overrides ReadOnly Property Keys() As ICollection(Of TKey)
        Get
            Return Me.SourceLookup.Keys
        End Get
    End Property

    Public Overrides Function TryGetValue(ByVal key As TKey, ByRef value As TResults) As Boolean
        ' Initialised to Nothing so the ByRef argument is assigned. On a miss, value is left
        ' unchanged.
        Dim sourceItems As TItems = Nothing
        If Me.SourceLookup.TryGetValue(key, sourceItems) Then
            value = Me.resultFactory.Invoke(sourceItems.Select(Me.selector))
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides ReadOnly Property Source() As TResults
        Get
            Return Me.projectedSource
        End Get
    End Property
End Class
