''' <summary>
''' Presents a read-only lookup that gets a fresh source lookup from the factory on every read and
''' forwards the call to it, keeping no lookup of its own. The indexer and Source do not call the
''' factory themselves. They hand LazyValue a delegate that calls it later. Every mutating member
''' throws NotSupportedException.
''' </summary>
Friend Class LazyReadOnlyMap(Of TKey, TValue)
    Inherits LookupBase(Of TKey, TValue, IValueSource(Of TValue))

    ''' <summary>
    ''' Invoked once per read, never cached. Nothing here fails only on the first read, not in the
    ''' constructor.
    ''' </summary>
    Private sourceFactory As Func(Of ISourceLookup(Of TKey, TValue, IValueSource(Of TValue)))

    Public Sub New(ByVal lookupFactory As Func(Of ISourceLookup(Of TKey, TValue, IValueSource(Of TValue))))
        Me.sourceFactory = lookupFactory
    End Sub

    Public Overrides Sub Add(ByVal item As KeyValuePair(Of TKey, IValueSource(Of TValue)))
        Throw New NotSupportedException()
    End Sub

    Public Overrides Sub Add(ByVal key As TKey, ByVal value As IValueSource(Of TValue))
        Throw New NotSupportedException()
    End Sub

    Public Overrides Sub Clear()
        Throw New NotSupportedException()
    End Sub

    Public Overrides Function ContainsKey(ByVal key As TKey) As Boolean
        Return Me.sourceFactory.Invoke().ContainsKey(key)
    End Function

    Public Overrides ReadOnly Property Count() As Integer
        Get
            Return Me.sourceFactory.Invoke().Count
        End Get
    End Property

    Public Overrides ReadOnly Property IsReadOnly() As Boolean
        Get
            Return True
        End Get
    End Property

    Default Public Overrides Property Item(ByVal key As TKey) As IValueSource(Of TValue)
        Get
            ' The key is captured in the closure, so the factory call and the lookup of this key
            ' both happen only when the delegate runs.
            Return New LazyValue(Of TValue)(Function() Me.sourceFactory.Invoke()(key))
        End Get
        Set(ByVal value As IValueSource(Of TValue))
            Throw New NotSupportedException()
        End Set
    End Property

    Public Overrides ReadOnly Property Keys() As ICollection(Of TKey)
        Get
            ' Returns the Keys of the freshly produced lookup, not a copy.
            Return Me.sourceFactory.Invoke().Keys
        End Get
    End Property

    Public Overrides Function Remove(ByVal item As KeyValuePair(Of TKey, IValueSource(Of TValue))) As Boolean
        Throw New NotSupportedException()
    End Function

    Public Overrides Function Remove(ByVal key As TKey) As Boolean
        Throw New NotSupportedException()
    End Function

    Public Overrides ReadOnly Property Source() As IValueSource(Of TValue)
        Get
            Return New LazyValue(Of TValue)(Function() Me.sourceFactory.Invoke().Source)
        End Get
    End Property

    Public Overrides Function TryGetValue(ByVal key As TKey, ByRef value As IValueSource(Of TValue)) As Boolean
        ' The ByRef value is filled by whichever lookup the factory returns on this call.
        Return Me.sourceFactory.Invoke().TryGetValue(key, value)
    End Function
End Class
