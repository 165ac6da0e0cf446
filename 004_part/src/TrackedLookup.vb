' Groups the items of a source sequence by a key computed from each item and its zero-based
' position, reading the source lazily and only as far as an enumeration needs. Each SourceCursor
' walks its own enumerator over the source and routes every item whose key passes the tag filter
' into that key's value buffer, and announces keys into an all-keys buffer. SourceTracker owns the
' cursors. It keeps, per PartKey, a chain of cursors whose part for that key is still unstarted,
' so a new enumeration can take over items already buffered, and it disposes idle cursors, sparing
' up to MaxPrefetch of them. Callers hold SwitchableEnumerator, which moves onto a replacement
' part when Reset retires the old one. State changes travel as events from part to cursor to
' tracker.
Partial Friend Class TrackedLookup(Of TKey, TValue)
    Inherits LookupBase2(Of TKey, TValue, IEnumerable(Of TValue))

    ''' <summary>
    ''' One enumerable per PartKey, created on first lookup, so repeated lookups of a key return the
    ''' same object; each GetEnumerator on it still starts a separate enumeration.
    ''' </summary>
    Private ReadOnly _Enumerables As New Dictionary(Of PartKey, IEnumerable)()
    Private ReadOnly _Source As IEnumerable(Of TValue)
    Private ReadOnly _Tracker As SourceTracker
    ''' <summary>
    ''' Receives each item and its zero-based position in the source; the returned key decides which
    ''' value buffer the item joins.
    ''' </summary>
    Private ReadOnly _KeyConverter As Func(Of TValue, Integer, TKey)
    ''' <summary>
    ''' Keys it rejects are never buffered by any cursor, and lookups for them return an empty
    ''' array.
    ''' </summary>
    Private ReadOnly _TagFilter As Func(Of TKey, Boolean)

    ''' <summary>
    ''' A maxPrefetch of zero keeps keys in a plain queue and prunes idle cursors whenever one goes
    ''' idle. A positive value keeps every key read in a list, so Count and ContainsKey can be
    ''' answered from it, and lets the tracker spare that many cursors when pruning.
    ''' </summary>
    Public Sub New(ByVal source As IEnumerable(Of TValue), ByVal keyConverter As Func(Of TValue, Integer, TKey), Optional ByVal tagFilter As Func(Of TKey, Boolean) = Nothing, Optional ByVal maxPrefetch As Integer = 0)
        If source Is Nothing Then Throw New ArgumentNullException("source")
        If keyConverter Is Nothing Then Throw New ArgumentNullException("keyConverter")
        ' Zero is allowed and selects queue mode; only negative values are rejected.
        If maxPrefetch < 0 Then Throw New ArgumentException("MaxPrefetch has to be >= 0.")

        If tagFilter Is Nothing Then
            ' The default accepts every key, so every item is buffered under its key.
            _TagFilter = Function() True
        Else
            _TagFilter = tagFilter
        End If

        _Source = source
        ' The tracker and its cursors get the resolved filter, so they call it without checking
        ' for Nothing.
        _Tracker = New SourceTracker(source, keyConverter, _TagFilter, maxPrefetch)
        _KeyConverter = keyConverter
    End Sub

    Public Overrides ReadOnly Property Source() As IEnumerable(Of TValue)
        Get
            Return _Source
        End Get
    End Property

    ''' <summary>
    ''' TItem must match the kind of key: TKey for the all-keys PartKey, TValue for a tagged one,
    ''' because the final cast and the part enumerators created later depend on it.
    ''' </summary>
    Protected Function GetCachedEnumerable(Of TItem)(ByVal key As PartKey) As IEnumerable(Of TItem)
        Dim result As IEnumerable = Nothing
        If Not _Enumerables.TryGetValue(key, result) Then
            ' The all-keys PartKey always gets a live enumerable; a tagged key gets one only if
            ' its tag passes the filter, since items with a rejected key are never buffered.
            If key.IsAll OrElse _TagFilter(key.Tag) Then
                result = New PartEnumerable(Of TItem)(_Tracker, key)
            Else
                ' A rejected tag could never receive items, so an empty array is returned and no
                ' cursor is created for it.
                result = New TValue(-1) {}
            End If
            _Enumerables(key) = result
        End If
        Return DirectCast(result, IEnumerable(Of TItem))
    End Function

    Public Overrides ReadOnly Property Count() As Integer
        Get
            ' SelectQueue returns a countable key part only when MaxPrefetch is positive; its
            ' Count drains that cursor and returns the number of keys it listed.
            Dim queue As KeyEnumerator = _Tracker.SelectQueue()
            If queue IsNot Nothing AndAlso queue.IsCountable Then
                Return queue.Count
            End If
            ' Otherwise the key enumeration is walked to its end, which reads the whole source
            ' through a cursor.
            Return GetCachedEnumerable(Of TKey)(PartKey.KeyKey).Count()
        End Get
    End Property

    Public Overrides Function ContainsKey(ByVal key As TKey) As Boolean
        Dim queue As KeyEnumerator = _Tracker.SelectQueue()
        ' A countable key part found by SelectQueue is asked directly. ContainsItem reads the
        ' whole source.
        If queue IsNot Nothing AndAlso queue.IsCountable Then
            Return queue.ContainsItem(key)
        End If
        ' Enumerable.Contains stops at the first match, so the source is read only up to the item
        ' that announces this key, or wholly if the key is absent.
        Return GetCachedEnumerable(Of TKey)(PartKey.KeyKey).Contains(key)
    End Function

    ''' <summary>
    ''' No existence check is made: an absent key yields an enumerable that reads the whole source
    ''' and then produces nothing.
    ''' </summary>
    Default Protected Overrides ReadOnly Property RoItem(ByVal key As TKey) As IEnumerable(Of TValue)
        Get
            Return GetCachedEnumerable(Of TValue)(New PartKey(key))
        End Get
    End Property

    Public Overrides ReadOnly Property Keys() As ICollection(Of TKey)
        Get
            ' The collection gets the key enumeration plus ContainsKey and Count as delegates, so
            ' membership and size go through the paths above rather than a full walk of its own.
            Return New LazyKeyCollection(Of TKey)(GetCachedEnumerable(Of TKey)(PartKey.KeyKey), AddressOf ContainsKey, Function() Count)
        End Get
    End Property

    Public Overrides Function TryGetValue(ByVal key As TKey, ByRef value As IEnumerable(Of TValue)) As Boolean
        ' Membership is settled through ContainsKey first; on a miss value keeps what the caller
        ' passed and no enumerable is created or cached.
        Dim result As Boolean = ContainsKey(key)
        If result Then
            value = Me(key)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Carries one state transition of a part or cursor. A non-null MovedEnumerator means the
    ''' sender was retired in favour of that enumerator and holders should switch to it.
    ''' </summary>
    Protected Class StateChangeArgs
        Inherits EventArgs

        Public ReadOnly NewState As PartState
        Public ReadOnly OldState As PartState
        Public ReadOnly MovedEnumerator As IPartEnumerator

        Public Sub New(ByVal newState As PartState, ByVal oldState As PartState, Optional ByVal movedEnumerator As IPartEnumerator = Nothing)
            Me.NewState = newState
            Me.OldState = oldState
            Me.MovedEnumerator = movedEnumerator
        End Sub

        Public ReadOnly Property IsAdapterMoveRequired() As Boolean
            Get
                Return MovedEnumerator IsNot Nothing
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Buffers the keys one cursor announces. With MaxPrefetch above zero every key stays in a list
    ''' and a dequeue only moves _Index, so the full set remains for Count and ContainsItem;
    ''' otherwise dequeued keys are dropped from a Queue.
    ''' </summary>
    Protected Class KeyEnumerator
        Inherits PartEnumeratorBase(Of TKey)

        Private ReadOnly _UsesList As Boolean
        Private ReadOnly _Keys As List(Of TKey)
        Private ReadOnly _Queue As Queue(Of TKey)
        Private _Index As Integer
        Friend ReadOnly IsCountable As Boolean
        Private _LastKey As TKey
        ''' <summary>
        ''' Set by Enqueue and cleared by Dequeue and ClearBuffer; with _LastKey it records a key
        ''' buffered since the last dequeue.
        ''' </summary>
        Private _HasLastKey As Boolean

        Public Sub New(ByVal source As SourceCursor, ByVal key As PartKey, ByVal tracker As SourceTracker)
            MyBase.New(source, key, tracker)
            ' Only the all-keys PartKey is accepted; tagged keys get a ValueEnumerator.
            If Not key.IsAll Then
                Throw New ArgumentException("Only a KeyKey tag wrap is supported.")
            End If

            _UsesList = 0 < tracker.MaxPrefetch
            If _UsesList Then
                _Keys = New List(Of TKey)()
            Else
                _Queue = New Queue(Of TKey)()
            End If
            IsCountable = _UsesList
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                ThrowIfDisposed()
                If Not IsCountable Then
                    Throw New InvalidOperationException()
                End If
                ' Drains the cursor so every key of the source has been listed. The list keeps
                ' keys already passed, so with [A, B, C] listed and _Index at 2 the result is
                ' still 3.
                _SourceEnumerator.AdvanceToEnd()
                Return _Keys.Count
            End Get
        End Property

        Public Function ContainsItem(ByVal key As TKey) As Boolean
            ThrowIfDisposed()
            If Not IsCountable Then
                Throw New InvalidOperationException()
            End If
            _SourceEnumerator.AdvanceToEnd()
            ' Searches the full list, including keys this part has already moved past.
            Return _Keys.Contains(key)
        End Function

        Protected Overrides Function MatchesKey(ByVal key As TKey) As Boolean
            ' Stop condition while pulling from the cursor: it holds once a key has been enqueued
            ' since the last dequeue and the cursor's current item carries that key, so pulling
            ' stops at the item that announced a key.
            Return _HasLastKey AndAlso Object.Equals(_LastKey, key)
        End Function

        Protected Overrides Sub ClearBuffer()
            _HasLastKey = False
            If _UsesList Then
                _Index = 0
                _Keys.Clear()
                Return
            End If
            _Queue.Clear()
        End Sub

        Protected Overrides Function Dequeue() As TKey
            _HasLastKey = False
            If _UsesList Then
                If _Index >= _Keys.Count Then
                    Throw New InvalidOperationException()
                End If
                ' List mode never removes keys; advancing _Index is the dequeue, which keeps the
                ' list whole.
                _Index += 1
                Return _Keys(_Index - 1)
            Else
                Return _Queue.Dequeue()
            End If
        End Function

        Public Overrides Sub Enqueue(ByVal item As TKey)
            _HasLastKey = True
            _LastKey = item
            If _UsesList Then
                _Keys.Add(item)
                Return
            End If
            _Queue.Enqueue(item)
        End Sub

        Protected Overrides Function Peek() As TKey
            If _UsesList Then
                If _Index >= _Keys.Count Then
                    Throw New InvalidOperationException()
                End If
                Return _Keys(_Index)
            Else
                Return _Queue.Peek()
            End If
        End Function

        Protected Friend Overrides ReadOnly Property QueueCount() As Integer
            Get
                If _UsesList Then
                    ' Only keys not yet passed count: with 3 keys listed and _Index 1, two remain.
                    Return _Keys.Count - _Index
                Else
                    Return _Queue.Count
                End If
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Buffers, in source order, the items of one tagged key until the reader of this part takes
    ''' them.
    ''' </summary>
    Protected Class ValueEnumerator
        Inherits PartEnumeratorBase(Of TValue)

        Private ReadOnly _Queue As Queue(Of TValue)

        Public Sub New(ByVal source As SourceCursor, ByVal key As PartKey, ByVal tracker As SourceTracker)
            MyBase.New(source, key, tracker)
            _Queue = New Queue(Of TValue)()
            ' The all-keys PartKey belongs to KeyEnumerator and is rejected here.
            If Not key.IsAll Then Return
            Throw New ArgumentException("Only a KeyKey tag wrap is supported.")
        End Sub

        Public Overrides Sub Enqueue(ByVal item As TValue)
            ' Enqueueing into a disposed part throws; the cursor checks IsDisposed before calling
            ' this.
            ThrowIfDisposed()
            _Queue.Enqueue(item)
        End Sub

        Protected Overrides Sub ClearBuffer()
            _Queue.Clear()
        End Sub

        Protected Overrides Function Dequeue() As TValue
            Return _Queue.Dequeue()
        End Function

        Protected Overrides Function Peek() As TValue
            Return _Queue.Peek()
        End Function

        Protected Friend Overrides ReadOnly Property QueueCount() As Integer
            Get
                Return _Queue.Count
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Reader over one cursor's buffer for one PartKey. State follows the part's life, None until
    ''' Start, then Ready, then Disposed, and is reported through Changed to the cursor and tracker.
    ''' EnumeratorState follows the IEnumerator position: Ready before the first MoveNext, then
    ''' Current or After. While positioned on an item, that item is the buffer's head.
    ''' </summary>
    Protected MustInherit Class PartEnumeratorBase(Of TItem)
        Implements IEnumerator(Of TItem), IPartEnumerator

        Protected ReadOnly _SourceEnumerator As SourceCursor
        Private ReadOnly _Key As PartKey
        Private ReadOnly _Tracker As SourceTracker
        Private _Phase As EnumeratorPhase = EnumeratorPhase.Ready
        Private _State As PartState = PartState.None

        Public Sub New(ByVal source As SourceCursor, ByVal key As PartKey, ByVal tracker As SourceTracker)
            _SourceEnumerator = source
            _Key = key
            _Tracker = tracker
        End Sub

        Public Event Changed As EnumeratorChangedHandler Implements IPartEnumerator.Changed

        Protected Overridable Sub RaiseStateChanged(ByVal e As StateChangeArgs)
            RaiseEvent Changed(Me, e)
        End Sub

        Protected Sub NotifyStateChange(ByVal newState As PartState, ByVal oldState As PartState)
            ' Equal states raise nothing, so disposing an already disposed part is silent.
            If newState <> oldState Then
                RaiseStateChanged(New StateChangeArgs(newState, oldState, Nothing))
            End If
        End Sub

        Private ReadOnly Property IPartEnumerator_SourceEnumerator() As SourceCursor Implements IPartEnumerator.SourceEnumerator
            Get
                Return _SourceEnumerator
            End Get
        End Property

        Public ReadOnly Property Key() As PartKey Implements IPartEnumerator.Key
            Get
                Return _Key
            End Get
        End Property

        Protected Friend Property EnumeratorState() As EnumeratorPhase
            Get
                Return _Phase
            End Get
            Set(ByVal value As EnumeratorPhase)
                _Phase = value
            End Set
        End Property

        Public Property State() As PartState
            Get
                Return _State
            End Get
            Protected Set(ByVal value As PartState)
                Dim oldState As PartState = _State
                _State = value
                ' Raised after the field changes, so handlers that read State or IsDisposed see
                ' the new value.
                NotifyStateChange(State, oldState)
            End Set
        End Property

        Private ReadOnly Property IPartEnumerator_State() As PartState Implements IPartEnumerator.State
            Get
                Return State
            End Get
        End Property

        ''' <summary>
        ''' A part may be started once, and only from None; this turns it from clean into in use for
        ''' the cursor, which counts it, and the tracker, which drops the cursor from the key's
        ''' chain.
        ''' </summary>
        Public Sub Start()
            If State <> PartState.None Then
                Throw New InvalidOperationException()
            End If
            State = PartState.Ready
        End Sub

        Public ReadOnly Property IsDisposed() As Boolean Implements IPartEnumerator.IsDisposed
            Get
                Return State = PartState.Disposed
            End Get
        End Property

        <DebuggerStepThrough()>
        Protected Sub ThrowIfDisposed()
            If IsDisposed Then
                Throw New ObjectDisposedException("Enumerator")
            End If
        End Sub

        Public MustOverride Sub Enqueue(ByVal item As TItem)
        Protected MustOverride Sub ClearBuffer()
        Protected MustOverride Function Dequeue() As TItem
        Protected MustOverride Function Peek() As TItem
        Protected Friend MustOverride ReadOnly Property QueueCount() As Integer

        ''' <summary>
        ''' Default stop condition while pulling from the cursor: stop at the next item whose key
        ''' equals this part's tag, which the cursor has just enqueued here.
        ''' </summary>
        Protected Overridable Function MatchesKey(ByVal key As TKey) As Boolean
            Return Object.Equals(_Key.Tag, key)
        End Function

        Public ReadOnly Property Current() As TItem Implements IEnumerator(Of TItem).Current
            Get
                ThrowIfDisposed()
                ' Valid only after MoveNext returned True; the current item is the buffer's head,
                ' which the next MoveNext dequeues.
                If EnumeratorState <> EnumeratorPhase.Current Then
                    Throw New InvalidOperationException()
                End If
                Return Peek()
            End Get
        End Property

        Private ReadOnly Property IEnumerator_Current() As Object Implements IEnumerator.Current
            Get
                Return Current
            End Get
        End Property

        ''' <summary>
        ''' The first move takes the head as it is; later moves drop the head and succeed if another
        ''' item remains. Example: buffer [a, b] in Ready makes a current; the next call dequeues a
        ''' and makes b current; the next dequeues b, finds the buffer empty and pulls from the
        ''' cursor until an item for this part is enqueued, or returns False at the end of the
        ''' source.
        ''' </summary>
        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            ThrowIfDisposed()
            Dim moved As Boolean = False
            If 0 < QueueCount Then
                If EnumeratorState = EnumeratorPhase.Ready Then
                    moved = True
                Else
                    ' Decided before Dequeue: with 2 items buffered, one still remains after
                    ' dropping the head.
                    moved = 1 < QueueCount
                    Dequeue()
                End If
            End If
            ' OrElse skips reading the source whenever a buffered item is already available.
            moved = moved OrElse _SourceEnumerator.MoveNextUntil(AddressOf MatchesKey)
            If moved Then
                EnumeratorState = EnumeratorPhase.Current
            Else
                EnumeratorState = EnumeratorPhase.After
            End If
            Return moved
        End Function

        ''' <summary>
        ''' The tracker hands back an unstarted part for the same key, taken from a cursor still
        ''' waiting in that key's chain or from a new cursor.
        ''' </summary>
        Protected Function CreateChildEnumerator() As PartEnumeratorBase(Of TItem)
            Return _Tracker.GetOrCreateEnumerator(Of TItem)(Key)
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            ThrowIfDisposed()
            ' Before the first MoveNext there is nothing to rewind. After it, items already passed
            ' are gone from the buffer, so this part is retired and replaced; SwitchableEnumerator
            ' follows the replacement through Changed.
            If EnumeratorState <> EnumeratorPhase.Ready Then
                ReplaceEnumerator(CreateChildEnumerator())
            End If
        End Sub

        ''' <summary>
        ''' Runs on this part's own Changed event; once disposed, the buffer is emptied and the
        ''' position set to After, so Current throws.
        ''' </summary>
        Protected Sub OnSourceStateChanged(ByVal sender As Object, ByVal e As StateChangeArgs) Handles Me.Changed
            If e.NewState = PartState.Disposed Then
                ClearBuffer()
                EnumeratorState = EnumeratorPhase.After
            End If
        End Sub

        Protected Sub ReplaceEnumerator(ByVal replacement As IPartEnumerator)
            ThrowIfDisposed()
            Dim oldState As PartState = State
            ' The field is set directly so that a single event is raised and it carries the
            ' replacement; the cursor counts it as one started part fewer.
            _State = PartState.Disposed
            RaiseStateChanged(New StateChangeArgs(PartState.Disposed, oldState, replacement))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Goes through the State setter, so Changed fires once; the handlers empty the buffer
            ' and let the cursor lower its count of started parts.
            State = PartState.Disposed
            GC.SuppressFinalize(Me)
        End Sub
    End Class

    ''' <summary>
    ''' What callers hold. It starts the part it wraps and, when that part announces a replacement,
    ''' disposes it and continues on the replacement, so Reset can move the enumeration onto another
    ''' cursor behind the same object.
    ''' </summary>
    Protected Class SwitchableEnumerator(Of TItem)
        Implements IEnumerator(Of TItem)

        Private _IsDisposed As Boolean

        Public Sub New(ByVal enumerator As PartEnumeratorBase(Of TItem))
            Me.Enumerator = enumerator
            ' Start throws unless the part is unstarted, so the part passed in must come clean
            ' from the tracker.
            Me.Enumerator.Start()
            AddHandler Me.Enumerator.Changed, AddressOf OnEnumeratorChanged
        End Sub

        Protected Property Enumerator() As PartEnumeratorBase(Of TItem)

        Public ReadOnly Property Current() As TItem Implements IEnumerator(Of TItem).Current
            Get
                ThrowIfDisposed()
                Return Enumerator.Current
            End Get
        End Property

        Private ReadOnly Property IEnumerator_Current() As Object Implements IEnumerator.Current
            Get
                ThrowIfDisposed()
                Return Enumerator.Current
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            ThrowIfDisposed()
            Return Enumerator.MoveNext()
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            ThrowIfDisposed()
            Enumerator.Reset()
        End Sub

        Private Sub OnEnumeratorChanged(ByVal sender As Object, ByVal e As StateChangeArgs)
            ThrowIfDisposed()
            If Not e.IsAdapterMoveRequired Then Return
            ' A replacement identical to the current part needs no switch.
            If Enumerator Is e.MovedEnumerator Then Return

            RemoveHandler Enumerator.Changed, AddressOf OnEnumeratorChanged
            ' The old part already reports Disposed, so this Dispose raises no further event.
            Enumerator.Dispose()
            Enumerator = DirectCast(e.MovedEnumerator, PartEnumeratorBase(Of TItem))
            ' Starting the replacement makes its cursor Ready and removes that cursor from the
            ' key's chain in the tracker.
            Enumerator.Start()
            AddHandler Enumerator.Changed, AddressOf OnEnumeratorChanged
        End Sub

        <DebuggerStepThrough()>
        Protected Sub ThrowIfDisposed()
            If _IsDisposed Then
                Throw New ObjectDisposedException("Enumerator")
            End If
        End Sub

        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not _IsDisposed Then
                If disposing Then
                    ' Unsubscribes first so the part's Disposed event, meant for the cursor and
                    ' tracker, does not come back to this wrapper.
                    RemoveHandler Enumerator.Changed, AddressOf OnEnumeratorChanged
                    Enumerator.Dispose()
                    Enumerator = Nothing
                End If
            End If
            _IsDisposed = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
    End Class

    ''' <summary>
    ''' Owns every cursor over the source. _Sources holds them in creation order; _KeyChains maps
    ''' each PartKey to cursors whose part for that key is absent or unstarted; _SourceKeys records
    ''' which chains each cursor was entered in, so it can be removed from them on disposal. Cursors
    ''' are created on demand, reused through the chains, disposed by PruneSources, and dropped from
    ''' the list by a deferred compaction.
    ''' </summary>
    Protected Class SourceTracker

        ''' <summary>
        ''' Seeded with the all-keys PartKey; tagged keys join as parts are created for them, and a
        ''' new cursor is entered in the chain of every key known at that moment.
        ''' </summary>
        Private ReadOnly _KnownKeys As New HashSet(Of PartKey)(New PartKey() {PartKey.KeyKey})
        ''' <summary>
        ''' Counts cursor disposals since _Sources was last compacted.
        ''' </summary>
        Private _Balance As Integer = 0
        Private ReadOnly _SourceKeys As New Dictionary(Of SourceCursor, HashSet(Of PartKey))()
        Private ReadOnly _Sources As New List(Of SourceCursor)()
        Private ReadOnly _KeyChains As New Dictionary(Of PartKey, KeyedSourceList)()
        Private ReadOnly _Source As IEnumerable(Of TValue)
        Private ReadOnly _KeyConverter As Func(Of TValue, Integer, TKey)
        Private ReadOnly _TagFilter As Func(Of TKey, Boolean)
        ''' <summary>
        ''' A positive value switches KeyEnumerator to list mode and makes PruneSources spare
        ''' cursors; zero makes pruning run whenever a cursor goes idle.
        ''' </summary>
        Friend ReadOnly MaxPrefetch As Integer
        Private ReadOnly _ReversedSources As IList(Of SourceCursor)
        Private _ActiveSources As IEnumerable(Of SourceCursor)
        Private _ReversedActiveSources As IEnumerable(Of SourceCursor)

        Public Sub New(ByVal source As IEnumerable(Of TValue), ByVal keyConverter As Func(Of TValue, Integer, TKey), ByVal tagFilter As Func(Of TKey, Boolean), ByVal maxPrefetch As Integer)
            _Source = source
            _KeyConverter = keyConverter
            _TagFilter = tagFilter
            Me.MaxPrefetch = maxPrefetch
            ' PruneSources walks this view, not _Sources directly, when picking cursors to spare
            ' for the key enumeration.
            _ReversedSources = ReadOnlyWrapper.e(Of SourceCursor)(_Sources)
        End Sub

        Protected ReadOnly Property AnyKnownTag() As Boolean
            Get
                ' True once a tagged key is known, since the all-keys entry is always present.
                Return 1 < _KnownKeys.Count
            End Get
        End Property

        ''' <summary>
        ''' AddSource puts cursors in front and PopLast takes from the back, so the cursor entered
        ''' earliest is reused first. An empty chain is removed so the next request goes straight to
        ''' creating a cursor.
        ''' </summary>
        Protected Function TryGetCachedEnumerator(Of TItem)(ByVal key As PartKey, ByRef enumerator As PartEnumeratorBase(Of TItem)) As Boolean
            Dim chain As KeyedSourceList = Nothing
            If _KeyChains.TryGetValue(key, chain) Then
                If chain.Any Then
                    enumerator = chain.PopLast().GetReadyEnumerator(Of TItem)(key)
                    Return True
                End If
                _KeyChains.Remove(key)
            End If
            Return False
        End Function

        Protected Function CreateEnumerator(Of TItem)(ByVal key As PartKey) As PartEnumeratorBase(Of TItem)
            Return CreateSourceCursor().GetReadyEnumerator(Of TItem)(key)
        End Function

        ''' <summary>
        ''' Each new cursor starts at the first item, so it can serve any known key; it is entered
        ''' in every known key's chain, creating chains as needed, and the copied key set lets
        ''' DetachSource find those chains later.
        ''' </summary>
        Protected Function CreateSourceCursor() As SourceCursor
            Dim source As New SourceCursor(_Source, _KeyConverter, _TagFilter, Me)
            For Each key As PartKey In _KnownKeys
                Dim chain As KeyedSourceList = Nothing
                If Not _KeyChains.TryGetValue(key, chain) Then
                    chain = New KeyedSourceList()
                    _KeyChains(key) = chain
                End If
                chain.AddSource(source)
            Next
            _SourceKeys(source) = New HashSet(Of PartKey)(_KnownKeys)
            ' When MaxPrefetch is positive this prunes other cursors, with the new one excluded.
            AttachSource(source)
            Return source
        End Function

        ''' <summary>
        ''' A newly seen key gets a chain of all non-disposed cursors, since none of them has
        ''' started a part for it yet, and each of them records the key for DetachSource. Known keys
        ''' are ignored.
        ''' </summary>
        Protected Sub TrackKey(ByVal key As PartKey)
            If Not _KnownKeys.Contains(key) Then
                _KnownKeys.Add(key)
                Dim chain As New KeyedSourceList(ActiveSourceEnumerators)
                If chain.Any Then
                    _KeyChains(key) = chain
                End If
                For Each source As SourceCursor In ActiveSourceEnumerators
                    _SourceKeys(source).Add(key)
                Next
            End If
        End Sub

        Protected Sub AttachSource(ByVal source As SourceCursor)
            _Sources.Add(source)
            AddHandler source.StateChanged, AddressOf OnSourceStateChanged
            AddHandler source.PartCreated, AddressOf OnPartCreated
            If 0 < MaxPrefetch Then
                PruneSources(source)
            End If
        End Sub

        ''' <summary>
        ''' Disposed cursors stay in _Sources until disposals since the last compaction exceed half
        ''' the list: with 5 cursors half is 2, so the third disposal compacts. Live cursors shift
        ''' left in order, disposed ones are unhooked and forgotten, then the tail is trimmed; [A
        ''' disposed, B, C] becomes [B, C].
        ''' </summary>
        Protected Sub CompactSources()
            Dim balance As Integer = _Balance
            Dim half As Integer = _Sources.Count \ 2
            If balance <= half Then Return

            Dim removed As Integer = 0
            Dim index As Integer = 0
            While index + removed < _Sources.Count
                _Sources(index) = _Sources(index + removed)
                If _Sources(index).IsDisposed Then
                    RemoveHandler _Sources(index).StateChanged, AddressOf OnSourceStateChanged
                    RemoveHandler _Sources(index).PartCreated, AddressOf OnPartCreated
                    _SourceKeys.Remove(_Sources(index))
                    removed += 1
                Else
                    index += 1
                End If
            End While
            If 0 < removed Then
                _Sources.RemoveRange(_Sources.Count - removed, removed)
            End If
            _Balance = 0
        End Sub

        ''' <summary>
        ''' Disposes cursors that serve no started part, except the one given. Nothing happens until
        ''' a tagged key is known. With MaxPrefetch positive, it spares up to MaxPrefetch cursors
        ''' from _ReversedSources whose key part is clean or still live, and for each key chain its
        ''' first MaxPrefetch cursors, so buffered items stay available for later enumerations.
        ''' </summary>
        Protected Sub PruneSources(Optional ByVal except As SourceCursor = Nothing)
            If Not AnyKnownTag Then Return

            ' Materialized first because each Dispose below can compact _Sources through
            ' OnSourceStateChanged while this loop is still running.
            Dim candidates As New HashSet(Of SourceCursor)(ActiveSourceEnumerators.Where(Function(cursor) cursor.IsDisposePossible AndAlso cursor IsNot except))
            If candidates.Count = 0 Then Return

            If 0 < MaxPrefetch Then
                ' HasEnumerator is tested before GetOrCreatePartEnumerator, so the call here only
                ' looks up an existing part and never creates one.
                For Each source As SourceCursor In ReversedActiveEnumerators.Where(Function(cursor) cursor(PartKey.KeyKey) OrElse (cursor.HasEnumerator(PartKey.KeyKey) AndAlso Not cursor.GetOrCreatePartEnumerator(PartKey.KeyKey).IsDisposed)).Take(MaxPrefetch)
                    candidates.Remove(source)
                Next

                For Each pair As KeyValuePair(Of PartKey, KeyedSourceList) In _KeyChains
                    ' Chains list their most recent additions first, so each chain spares the
                    ' cursors entered in it last; pruning stops once nothing is left to dispose.
                    For Each source As SourceCursor In pair.Value.Take(MaxPrefetch)
                        candidates.Remove(source)
                        If candidates.Count = 0 Then Return
                    Next
                Next
            End If

            For Each source As SourceCursor In candidates
                source.Dispose()
            Next
        End Sub

        ''' <summary>
        ''' Takes the all-keys part of the first live cursor in _Sources whose part is clean or not
        ''' disposed, creating that part if the cursor has none. Failing that, a positive
        ''' MaxPrefetch obtains one through GetOrCreateEnumerator; with zero it returns Nothing and
        ''' callers walk the key enumeration instead.
        ''' </summary>
        Public Function SelectQueue() As KeyEnumerator
            Dim keySources As IEnumerable(Of SourceCursor) = _Sources.Where(Function(cursor) Not cursor.IsDisposed AndAlso (cursor(PartKey.KeyKey) OrElse (cursor.HasEnumerator(PartKey.KeyKey) AndAlso Not cursor.GetPartEnumerator(Of TKey)(PartKey.KeyKey).IsDisposed)))
            ' FirstOrDefault keeps the Select lazy, so a part is created for the chosen cursor
            ' only.
            Dim queue As KeyEnumerator = DirectCast(keySources.Select(Function(cursor) cursor.GetPartEnumerator(Of TKey)(PartKey.KeyKey)).FirstOrDefault(), KeyEnumerator)
            If queue IsNot Nothing Then
                Return queue
            End If
            If 0 < MaxPrefetch Then
                Return DirectCast(GetOrCreateEnumerator(Of TKey)(PartKey.KeyKey), KeyEnumerator)
            End If
            Return Nothing
        End Function

        Protected Sub DetachSource(ByVal source As SourceCursor)
            For Each key As PartKey In _SourceKeys(source)
                _KeyChains(key).RemoveSource(source)
            Next
        End Sub

        ''' <summary>
        ''' A disposed cursor leaves every chain it was entered in and counts toward the next
        ''' compaction. A cursor whose last started part is gone returns to None; with MaxPrefetch
        ''' zero that triggers pruning, sparing the cursor of a replacement part, which is not
        ''' started yet and would otherwise count as disposable.
        ''' </summary>
        Protected Sub OnSourceStateChanged(ByVal sender As Object, ByVal e As StateChangeArgs)
            If e.NewState = PartState.Disposed Then
                _Balance += 1
                Dim source As SourceCursor = DirectCast(sender, SourceCursor)
                DetachSource(source)
                CompactSources()
                Return
            End If
            If e.NewState = PartState.None AndAlso e.OldState <> PartState.None AndAlso MaxPrefetch <= 0 Then
                If e.IsAdapterMoveRequired Then
                    PruneSources(e.MovedEnumerator.SourceEnumerator)
                Else
                    PruneSources(Nothing)
                End If
            End If
        End Sub

        Protected Sub OnPartCreated(ByVal sender As Object, ByVal e As EnumeratorEventArgs)
            Dim key As PartKey = e.Part.Key
            TrackKey(key)
            ' The cursor stays in this key's chain while the part is unstarted;
            ' OnCursorStateChanged removes it once the part leaves None.
            _SourceKeys(e.Part.SourceEnumerator).Remove(e.Part.Key)
            AddHandler e.Part.Changed, AddressOf OnCursorStateChanged
        End Sub

        ''' <summary>
        ''' Fires on a part's first move out of None, whether by Start or by Dispose. Its cursor can
        ''' no longer serve that key clean, so it leaves the chain, an emptied chain is dropped, and
        ''' the handler detaches since only this first move matters.
        ''' </summary>
        Protected Sub OnCursorStateChanged(ByVal sender As Object, ByVal e As StateChangeArgs)
            If e.OldState = PartState.None AndAlso e.NewState <> PartState.None Then
                Dim part As IPartEnumerator = DirectCast(sender, IPartEnumerator)
                RemoveHandler part.Changed, AddressOf OnCursorStateChanged
                Dim chain As KeyedSourceList = Nothing
                Dim key As PartKey = part.Key
                If _KeyChains.TryGetValue(key, chain) Then
                    chain.RemoveSource(part.SourceEnumerator)
                    If Not chain.Any Then
                        _KeyChains.Remove(key)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' The query is built once but re-evaluated on each enumeration, so it reflects _Sources as
        ''' it is at that time.
        ''' </summary>
        Protected ReadOnly Property ActiveSourceEnumerators() As IEnumerable(Of SourceCursor)
            Get
                If _ActiveSources Is Nothing Then
                    _ActiveSources = _Sources.Where(Function(cursor) Not cursor.IsDisposed)
                End If
                Return _ActiveSources
            End Get
        End Property

        Protected ReadOnly Property ReversedActiveEnumerators() As IEnumerable(Of SourceCursor)
            Get
                If _ReversedActiveSources Is Nothing Then
                    _ReversedActiveSources = _ReversedSources.Where(Function(cursor) Not cursor.IsDisposed)
                End If
                Return _ReversedActiveSources
            End Get
        End Property

        ''' <summary>
        ''' A waiting cursor from the key's chain is preferred, since it may already hold buffered
        ''' items for the key; otherwise a new cursor starts from the first item.
        ''' </summary>
        Public Function GetOrCreateEnumerator(Of TItem)(ByVal key As PartKey) As PartEnumeratorBase(Of TItem)
            Dim enumerator As PartEnumeratorBase(Of TItem) = Nothing
            If TryGetCachedEnumerator(Of TItem)(key, enumerator) Then
                Return enumerator
            End If
            Return CreateEnumerator(Of TItem)(key)
        End Function

        Public Function CreateWrappedEnumerator(Of TItem)(ByVal key As PartKey) As IEnumerator(Of TItem)
            Return New SwitchableEnumerator(Of TItem)(GetOrCreateEnumerator(Of TItem)(key))
        End Function

        ''' <summary>
        ''' Cursors in a linked list plus a map from each cursor to its nodes, so RemoveSource
        ''' unlinks a cursor without scanning the list. AddSource adds at the front and PopLast
        ''' takes from the back, making reuse first in first out, while enumeration runs newest
        ''' first.
        ''' </summary>
        Protected Class KeyedSourceList
            Implements IEnumerable(Of SourceCursor)

            Private ReadOnly _Chain As New LinkedList(Of SourceCursor)()
            Private ReadOnly _NodeMap As New Dictionary(Of SourceCursor, HashSet(Of LinkedListNode(Of SourceCursor)))()

            Public Sub New()
            End Sub

            Public Sub New(ByVal sources As IEnumerable(Of SourceCursor))
                For Each source As SourceCursor In sources
                    AddSource(source)
                Next
            End Sub

            Public ReadOnly Property Count() As Integer
                Get
                    Return _Chain.Count
                End Get
            End Property

            Public ReadOnly Property Any() As Boolean
                Get
                    Return 0 < Count
                End Get
            End Property

            Protected Sub ThrowIfEmpty()
                If Not Any Then
                    Throw New InvalidOperationException()
                End If
            End Sub

            Public Function PeekLast() As SourceCursor
                ThrowIfEmpty()
                Return _Chain.Last.Value
            End Function

            Public Function PopLast() As SourceCursor
                ThrowIfEmpty()
                Dim source As SourceCursor = _Chain.Last.Value
                Dim nodes As HashSet(Of LinkedListNode(Of SourceCursor)) = _NodeMap(source)
                nodes.Remove(_Chain.Last)
                _Chain.RemoveLast()
                ' The map entry goes only when the cursor's last node has been removed.
                If nodes.Count = 0 Then
                    _NodeMap.Remove(source)
                End If
                Return source
            End Function

            Public Sub AddSource(ByVal source As SourceCursor)
                Dim node As New LinkedListNode(Of SourceCursor)(source)
                _Chain.AddFirst(node)
                Dim nodes As HashSet(Of LinkedListNode(Of SourceCursor)) = Nothing
                If Not _NodeMap.TryGetValue(source, nodes) Then
                    nodes = New HashSet(Of LinkedListNode(Of SourceCursor))()
                    _NodeMap(source) = nodes
                End If
                nodes.Add(node)
            End Sub

            Public Function GetEnumerator() As IEnumerator(Of SourceCursor) Implements IEnumerable(Of SourceCursor).GetEnumerator
                Return _Chain.GetEnumerator()
            End Function

            ''' <summary>
            ''' Removing a cursor that is not in the list does nothing.
            ''' </summary>
            Public Sub RemoveSource(ByVal source As SourceCursor)
                Dim nodes As HashSet(Of LinkedListNode(Of SourceCursor)) = Nothing
                If _NodeMap.TryGetValue(source, nodes) Then
                    For Each node As LinkedListNode(Of SourceCursor) In nodes
                        _Chain.Remove(node)
                    Next
                    _NodeMap.Remove(source)
                End If
            End Sub

            Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
                Return GetEnumerator()
            End Function
        End Class
    End Class

    ''' <summary>
    ''' Names a part: the all-keys PartKey, made by the parameterless constructor, for the key
    ''' enumeration, or a tagged key for one key's values. A Nothing tag is a valid tagged key.
    ''' </summary>
    Protected Class PartKey
        Public ReadOnly IsAll As Boolean = True
        Public ReadOnly Tag As TKey
        Private Shared _KeyKey As PartKey

        Public Sub New()
        End Sub

        Public Sub New(ByVal tag As TKey)
            IsAll = False
            Me.Tag = tag
        End Sub

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim result As Boolean
            If obj IsNot Nothing AndAlso TypeOf obj Is PartKey Then
                Dim other As PartKey = DirectCast(obj, PartKey)
                ' Two all-keys PartKeys are always equal. Two tagged ones compare their tags.
                result = (IsAll = other.IsAll) AndAlso (IsAll OrElse Object.Equals(Tag, other.Tag))
            Else
                ' Anything that is not a PartKey falls back to reference equality and so never
                ' equals this instance.
                result = MyBase.Equals(obj)
            End If
            Return result
        End Function

        ''' <summary>
        ''' Consistent with Equals: all-keys instances share one hash, a Nothing tag hashes to 0,
        ''' any other tag uses its own hash.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            If IsAll Then
                Return IsAll.GetHashCode()
            End If
            If Tag Is Nothing Then
                Return 0
            End If
            Return Tag.GetHashCode()
        End Function

        Public Overrides Function ToString() As String
            If IsAll Then
                Return "Any Tag"
            End If
            If Tag Is Nothing Then
                Return "Undefined Tag"
            End If
            Return Tag.ToString()
        End Function

        ''' <summary>
        ''' Shared instance created on first use; lookups do not depend on its identity, since any
        ''' two all-keys PartKeys are equal.
        ''' </summary>
        Public Shared ReadOnly Property KeyKey() As PartKey
            Get
                If _KeyKey Is Nothing Then
                    _KeyKey = New PartKey()
                End If
                Return _KeyKey
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Reads its own enumerator over the source strictly forward and distributes items: each item
    ''' whose key passes the filter goes to that key's ValueEnumerator, and the key goes to the
    ''' all-keys KeyEnumerator when it needs announcing. Parts are created on first use and
    ''' announced through PartCreated. The cursor is Ready while any part is started and returns to
    ''' None when the last one is disposed, which the tracker uses to decide what to dispose.
    ''' </summary>
    Protected Class SourceCursor
        Implements IEnumerator(Of TValue)

        Private ReadOnly _Parts As New Dictionary(Of PartKey, IPartEnumerator)()
        Private _Index As Integer = -1
        Private _State As PartState = PartState.None
        Private ReadOnly _ItemEnumerator As IEnumerator(Of TValue)
        Private ReadOnly _KeyConverter As Func(Of TValue, Integer, TKey)
        Private ReadOnly _TagFilter As Func(Of TKey, Boolean)
        Private ReadOnly _Tracker As SourceTracker
        ''' <summary>
        ''' Number of this cursor's parts that have been started and not yet disposed.
        ''' </summary>
        Private _ReadyCount As Integer
        Private _Current As TValue
        Private _CurrentKey As TKey

        Public Sub New(ByVal source As IEnumerable(Of TValue), ByVal keyConverter As Func(Of TValue, Integer, TKey), ByVal tagFilter As Func(Of TKey, Boolean), ByVal tracker As SourceTracker)
            _ItemEnumerator = source.GetEnumerator()
            _KeyConverter = keyConverter
            _TagFilter = tagFilter
            _Tracker = tracker
        End Sub

        Public Event PartCreated(ByVal sender As Object, ByVal e As EnumeratorEventArgs)

        Protected Overridable Sub OnPartCreated(ByVal e As EnumeratorEventArgs)
            RaiseEvent PartCreated(Me, e)
        End Sub

        Protected Sub NotifyPartCreated(ByVal part As IPartEnumerator)
            OnPartCreated(New EnumeratorEventArgs(part))
        End Sub

        Public Event StateChanged(ByVal sender As Object, ByVal e As StateChangeArgs)

        Protected Overridable Sub OnStateChanged(ByVal e As StateChangeArgs)
            RaiseEvent StateChanged(Me, e)
        End Sub

        Protected Sub NotifyStateChanged(ByVal newState As PartState, ByVal oldState As PartState)
            If newState <> oldState Then
                OnStateChanged(New StateChangeArgs(newState, oldState, Nothing))
            End If
        End Sub

        ''' <summary>
        ''' The first start makes the cursor Ready. When the count drops back to zero the cursor
        ''' returns to None and forwards MovedEnumerator, so the tracker can spare the cursor
        ''' hosting a replacement.
        ''' </summary>
        Protected Sub HandleStateChange(ByVal sender As Object, ByVal e As StateChangeArgs)
            If e.NewState = PartState.Disposed Then
                _ReadyCount -= 1
                If _ReadyCount = 0 Then
                    Dim oldState As PartState = State
                    ' Set directly so the forwarded event carries MovedEnumerator; the State
                    ' setter would raise one without it.
                    _State = PartState.None
                    OnStateChanged(New StateChangeArgs(_State, oldState, e.MovedEnumerator))
                End If
                Return
            End If
            If e.NewState = PartState.Ready Then
                If _ReadyCount = 0 Then
                    State = PartState.Ready
                End If
                _ReadyCount += 1
            End If
        End Sub

        Public ReadOnly Property IsDisposePossible() As Boolean
            Get
                ' True in None and also once disposed; Dispose refuses while any part is started.
                Return Not (State = PartState.Ready)
            End Get
        End Property

        ''' <summary>
        ''' created becomes True only for a new tagged part, which MoveNext uses to announce a new
        ''' key. Each new part is watched for state changes and announced so the tracker can record
        ''' its key.
        ''' </summary>
        Protected Friend Function GetOrCreatePartEnumerator(ByVal key As PartKey, Optional ByRef created As Boolean = False) As IPartEnumerator
            Dim part As IPartEnumerator = Nothing
            If Not _Parts.TryGetValue(key, part) Then
                If key.IsAll Then
                    part = New KeyEnumerator(Me, key, _Tracker)
                Else
                    part = New ValueEnumerator(Me, key, _Tracker)
                    created = True
                End If
                _Parts(key) = part
                AddHandler part.Changed, AddressOf HandleStateChange
                NotifyPartCreated(part)
            End If
            Return part
        End Function

        Protected Friend Function GetPartEnumerator(Of TItem)(ByVal key As PartKey, Optional ByRef created As Boolean = False) As PartEnumeratorBase(Of TItem)
            Return DirectCast(GetOrCreatePartEnumerator(key, created), PartEnumeratorBase(Of TItem))
        End Function

        ''' <summary>
        ''' Only an absent or unstarted part is handed out; otherwise this throws, so a part already
        ''' being read is not given to a second reader.
        ''' </summary>
        Public Function GetReadyEnumerator(Of TItem)(ByVal key As PartKey) As PartEnumeratorBase(Of TItem)
            ThrowIfDisposed()
            If Not Me(key) Then
                Throw New InvalidOperationException()
            End If
            Return GetPartEnumerator(Of TItem)(key)
        End Function

        ''' <summary>
        ''' False on a disposed cursor; otherwise True when the cursor has no part for the key yet
        ''' or its part has not been started.
        ''' </summary>
        Default Public ReadOnly Property HasCleanEnumerator(ByVal key As PartKey) As Boolean
            Get
                If IsDisposed Then
                    Return False
                End If
                Dim part As IPartEnumerator = Nothing
                If _Parts.TryGetValue(key, part) Then
                    Return part.State = PartState.None
                End If
                Return True
            End Get
        End Property

        Public ReadOnly Property HasCleanPartEnumerator(ByVal Tag As TKey) As Boolean
            Get
                Return Me(New PartKey(Tag))
            End Get
        End Property

        Protected Friend ReadOnly Property HasEnumerator(ByVal key As PartKey) As Boolean
            Get
                Return _Parts.ContainsKey(key)
            End Get
        End Property

        ''' <summary>
        ''' A condition that never holds makes MoveNextUntil read to the end of the source, filling
        ''' every part's buffer on the way.
        ''' </summary>
        Protected Friend Sub AdvanceToEnd()
            While MoveNextUntil(Function() False)
            End While
        End Sub

        ''' <summary>
        ''' Reads at least one item. Returns True when stopped on an item whose key meets condition,
        ''' False once the source is exhausted.
        ''' </summary>
        Public Function MoveNextUntil(ByVal condition As Func(Of TKey, Boolean)) As Boolean
            ThrowIfDisposed()
            Dim result As Boolean
            Do
                result = MoveNext()
            Loop While result AndAlso Not condition(_CurrentKey)
            Return result
        End Function

        Public Property State() As PartState
            Get
                Return _State
            End Get
            Protected Set(ByVal value As PartState)
                Dim oldState As PartState = _State
                _State = value
                NotifyStateChanged(State, oldState)
            End Set
        End Property

        Public ReadOnly Property IsDisposed() As Boolean
            Get
                Return State = PartState.Disposed
            End Get
        End Property

        <DebuggerStepThrough()>
        Protected Sub ThrowIfDisposed()
            If IsDisposed Then
                Throw New ObjectDisposedException("Enumerator")
            End If
        End Sub

        Public ReadOnly Property Current() As TValue Implements IEnumerator(Of TValue).Current
            Get
                Return _Current
            End Get
        End Property

        Private ReadOnly Property IEnumerator_Current() As Object Implements IEnumerator.Current
            Get
                Return _Current
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            Dim moved As Boolean = _ItemEnumerator.MoveNext()
            Dim keyNeeded As Boolean
            If moved Then
                _Index += 1
                _Current = _ItemEnumerator.Current
                ' Keys are computed per item with the running position, which starts at 0 for the
                ' first item.
                _CurrentKey = _KeyConverter(_Current, _Index)
                If _TagFilter(_CurrentKey) Then
                    Dim valueEnumerator As PartEnumeratorBase(Of TValue) = GetPartEnumerator(Of TValue)(New PartKey(_CurrentKey), keyNeeded)
                    ' A key is announced when its part was just created here, or when that part is
                    ' unread and empty. Example: keys A, B, A give the key part [A, B]; the second
                    ' A finds A's part unread but holding one item, so it is not announced again.
                    keyNeeded = keyNeeded OrElse (valueEnumerator.EnumeratorState = EnumeratorPhase.Ready AndAlso valueEnumerator.QueueCount = 0)
                    ' Disposed parts are skipped, so items for a reader that has stopped are
                    ' dropped.
                    If Not valueEnumerator.IsDisposed Then
                        valueEnumerator.Enqueue(_Current)
                    End If
                    If keyNeeded Then
                        Dim keyEnumerator As PartEnumeratorBase(Of TKey) = GetPartEnumerator(Of TKey)(PartKey.KeyKey)
                        If Not keyEnumerator.IsDisposed Then
                            keyEnumerator.Enqueue(_CurrentKey)
                        End If
                    End If
                End If
            End If
            Return moved
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            ' A cursor reads only forward; rewinding is done by replacing parts instead.
            Throw New NotSupportedException()
        End Sub

        ''' <summary>
        ''' Throws while any part is started. Handlers are removed before the parts are disposed so
        ''' the count of started parts is left alone; each part still empties its own buffer, and
        ''' the tracker drops this cursor from the chains of parts that never started.
        ''' </summary>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not IsDisposed Then
                If disposing Then
                    If Not IsDisposePossible Then
                        Throw New InvalidOperationException()
                    End If
                    For Each part As IPartEnumerator In _Parts.Values
                        RemoveHandler part.Changed, AddressOf HandleStateChange
                        part.Dispose()
                    Next
                    _Parts.Clear()
                    _ItemEnumerator.Dispose()
                End If
            End If
            ' Raises StateChanged once, which makes the tracker detach the cursor; a repeated call
            ' finds the state unchanged and raises nothing.
            State = PartState.Disposed
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
    End Class

    Protected Class EnumeratorEventArgs
        Inherits EventArgs

        Public ReadOnly Part As IPartEnumerator

        Public Sub New(ByVal part As IPartEnumerator)
            Me.Part = part
        End Sub
    End Class

    ''' <summary>
    ''' Each GetEnumerator call yields a separate SwitchableEnumerator over a clean part for the
    ''' key, reusing a waiting cursor's buffered items where the key's chain offers one.
    ''' </summary>
    Protected Class PartEnumerable(Of TItem)
        Implements IEnumerable(Of TItem)

        Private ReadOnly _Tracker As SourceTracker
        Private ReadOnly _Key As PartKey

        Public Sub New(ByVal tracker As SourceTracker, ByVal key As PartKey)
            _Tracker = tracker
            _Key = key
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of TItem) Implements IEnumerable(Of TItem).GetEnumerator
            Return _Tracker.CreateWrappedEnumerator(Of TItem)(_Key)
        End Function

        Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class
End Class
