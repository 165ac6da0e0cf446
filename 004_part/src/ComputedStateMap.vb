''' <summary>
''' Maps each state key to a value source and can derive one missing entry on read. When AllItems is
''' set and AllStates has exactly one more entry than the stored items, ComputeNextState stores a
''' value for the one absent state, built by ReadOnlyListFactory.e and b from AllItems and the
''' stored values. In the other direction, when AllItems is unset and every state has an entry, the
''' AllItems getter builds it from the stored values. Read members run ComputeNextState first; Add,
''' Remove, Clear and the setter do not, so a removed derivable entry comes back on the next read.
''' </summary>
Friend Class ComputedStateMap(Of TKey, TValue)
    Inherits LookupBase(Of TKey, TValue, IValueSource(Of TValue))

    ''' <summary>
    ''' Stays Nothing until set or rebuilt by RefreshAllItems. While it is Nothing, ComputeNextState
    ''' derives nothing.
    ''' </summary>
    Private allItemsValue As IValueSource(Of TValue)
    ''' <summary>
    ''' The full set of expected keys. Only its Count is compared with items, so which keys it holds
    ''' matters only when the missing one is picked.
    ''' </summary>
    Private allStatesValue As ICollection(Of TKey)
    ''' <summary>
    ''' Holds both added entries and entries stored by ComputeNextState, with each key wrapped in
    ''' KeyWrapper.
    ''' </summary>
    Private items As IDictionary(Of KeyWrapper(Of TKey), IValueSource(Of TValue))
    ''' <summary>
    ''' Built once and then reused. It projects items.Keys lazily, so later changes to items still
    ''' show through it.
    ''' </summary>
    Private keysCache As ICollection(Of TKey)
    Private pairsCache As IEnumerable(Of KeyValuePair(Of TKey, IValueSource(Of TValue)))

    ''' <summary>
    ''' Assigned through the AllItems setter. Items starts empty, so with three states nothing is
    ''' derived until two entries are added.
    ''' </summary>
    Public Sub New(Optional ByVal initialAllItems As IValueSource(Of TValue) = Nothing, Optional ByVal initialAllStates As ICollection(Of TKey) = Nothing)
        Me.AllItems = initialAllItems
        Me.allStatesValue = initialAllStates
        Me.items = New Dictionary(Of KeyWrapper(Of TKey), IValueSource(Of TValue))()
    End Sub

    Public Property AllItems() As IValueSource(Of TValue)
        Get
            Me.RefreshAllItems()
            Return Me.allItemsValue
        End Get
        Set(ByVal value As IValueSource(Of TValue))
            Me.allItemsValue = value
        End Set
    End Property

    Public Property AllStates() As ICollection(Of TKey)
        Get
            Return Me.allStatesValue
        End Get
        Set(ByVal value As ICollection(Of TKey))
            Me.allStatesValue = value
        End Set
    End Property

    Protected ReadOnly Property ComputableState() As Boolean
        Get
            ' With AllStates {True, False, Nothing} (count 3) and two stored entries, 3 = 2 + 1
            ' holds and the third entry can be derived.
            Return Me.allItemsValue IsNot Nothing AndAlso Me.allStatesValue IsNot Nothing AndAlso Me.allStatesValue.Count = Me.items.Count + 1
        End Get
    End Property

    Protected ReadOnly Property ComputableAllItems() As Boolean
        Get
            ' True only when every state already has an entry and AllItems has not been set.
            Return Me.allItemsValue Is Nothing AndAlso Me.allStatesValue IsNot Nothing AndAlso Me.allStatesValue.Count = Me.items.Count
        End Get
    End Property

    Protected Sub ComputeNextState()
        If Me.ComputableState Then
            ' Except drops the states already stored. First then takes the earliest remaining
            ' state in AllStates order.
            Dim missingState As KeyWrapper(Of TKey) = Me.AllStates.Select(Function(st) New KeyWrapper(Of TKey)(st)).Except(Me.items.Keys).First()
            ' Storing this entry makes the counts equal, so ComputableState turns False and later
            ' reads do not recompute it.
            Me.items(missingState) = ReadOnlyListFactory.e(Of TValue)(Me.AllItems, ReadOnlyListFactory.b(Of TValue)(Me.items.Values, False))
        End If
    End Sub

    Protected Sub RefreshAllItems()
        If Me.ComputableAllItems Then
            ' Assigned through the setter, so allItemsValue is no longer Nothing and later reads
            ' reuse it.
            Me.AllItems = ReadOnlyListFactory.b(Of TValue)(Me.items.Values, False)
        End If
    End Sub

    Public Overrides Function ContainsKey(ByVal key As TKey) As Boolean
        Me.ComputeNextState()
        Return Me.items.ContainsKey(New KeyWrapper(Of TKey)(key))
    End Function

    Public Overrides ReadOnly Property Count() As Integer
        Get
            Me.ComputeNextState()
            Return Me.items.Count
        End Get
    End Property

    Public Overrides ReadOnly Property Keys() As ICollection(Of TKey)
        Get
            Me.ComputeNextState()
            If Me.keysCache Is Nothing Then
                ' Passing ContainsKey means membership checks on the returned collection also
                ' trigger ComputeNextState.
                Me.keysCache = New LazyKeyCollection(Of TKey)(Me.items.Keys.Select(Function(key) key.Value), AddressOf Me.ContainsKey, AddressOf Me.GetCount)
            End If
            Return Me.keysCache
        End Get
    End Property

    Public Overrides ReadOnly Property Source() As IValueSource(Of TValue)
        Get
            ' Goes through the AllItems getter, so Source can rebuild AllItems from the stored
            ' entries.
            Return Me.AllItems
        End Get
    End Property

    Public Overrides Function TryGetValue(ByVal key As TKey, ByRef value As IValueSource(Of TValue)) As Boolean
        Me.ComputeNextState()
        Return Me.items.TryGetValue(New KeyWrapper(Of TKey)(key), value)
    End Function

    Public Overrides Sub Add(ByVal item As KeyValuePair(Of TKey, IValueSource(Of TValue)))
        If item.Value Is Nothing Then
            Throw New ArgumentNullException(Resources.a(326227))
        End If
        Me.Add(item.Key, item.Value)
    End Sub

    Public Overrides Sub Add(ByVal key As TKey, ByVal value As IValueSource(Of TValue))
        If value Is Nothing Then
            Throw New ArgumentNullException(Resources.a(86212))
        End If
        ' Dictionary.Add throws ArgumentException on a duplicate key; the indexer setter
        ' overwrites instead.
        Me.items.Add(New KeyWrapper(Of TKey)(key), value)
    End Sub

    Public Overrides Sub Clear()
        Me.items.Clear()
    End Sub

    Public Overrides ReadOnly Property IsReadOnly() As Boolean
        Get
            Return False
        End Get
    End Property

    Default Public Overrides Property Item(ByVal key As TKey) As IValueSource(Of TValue)
        Get
            Me.ComputeNextState()
            Return Me.items(New KeyWrapper(Of TKey)(key))
        End Get
        Set(ByVal value As IValueSource(Of TValue))
            If value Is Nothing Then
                Throw New ArgumentNullException(Resources.a(86212))
            End If
            Me.items(New KeyWrapper(Of TKey)(key)) = value
        End Set
    End Property

    Public Overrides Function Remove(ByVal item As KeyValuePair(Of TKey, IValueSource(Of TValue))) As Boolean
        ' Removes only when both the key and the value match, through the dictionary's pair
        ' collection.
        Return DirectCast(Me.items, ICollection(Of KeyValuePair(Of KeyWrapper(Of TKey), IValueSource(Of TValue)))).Remove(New KeyValuePair(Of KeyWrapper(Of TKey), IValueSource(Of TValue))(New KeyWrapper(Of TKey)(item.Key), item.Value))
    End Function

    Public Overrides Function Remove(ByVal key As TKey) As Boolean
        Return Me.items.Remove(New KeyWrapper(Of TKey)(key))
    End Function

    Public Overrides Function Contains(ByVal item As KeyValuePair(Of TKey, IValueSource(Of TValue))) As Boolean
        Me.ComputeNextState()
        ' Matches the key and the value together, not the key alone.
        Return Me.items.Contains(New KeyValuePair(Of KeyWrapper(Of TKey), IValueSource(Of TValue))(New KeyWrapper(Of TKey)(item.Key), item.Value))
    End Function

    Public Overrides Function GetEnumerator() As IEnumerator(Of KeyValuePair(Of TKey, IValueSource(Of TValue)))
        Me.ComputeNextState()
        If Me.pairsCache Is Nothing Then
            ' A deferred Select over items, so enumerating it later reflects entries added after
            ' it was cached.
            Me.pairsCache = Me.items.Select(Function(kvp) New KeyValuePair(Of TKey, IValueSource(Of TValue))(kvp.Key.Value, kvp.Value))
        End If
        Return Me.pairsCache.GetEnumerator()
    End Function

    Public Overrides ReadOnly Property Values() As ICollection(Of IValueSource(Of TValue))
        Get
            Me.ComputeNextState()
            Return Me.items.Values
        End Get
    End Property

    Public Overrides Sub CopyTo(ByVal array As KeyValuePair(Of TKey, IValueSource(Of TValue))(), ByVal arrayIndex As Integer)
        ' The missing state is computed before the base copy runs.
        Me.ComputeNextState()
        MyBase.CopyTo(array, arrayIndex)
    End Sub
End Class
