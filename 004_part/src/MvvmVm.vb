' Provides expression nodes whose value comes from outside the expression tree, and a read-only
' row source backed by a node tree. ValueExpression holds a settable value that is always
' converted to the type fixed at construction. DelegateExpression re-invokes a parameterless
' generic delegate on every read and takes its data type from that delegate's single generic
' argument. SortedRowSource maps primary keys to tree keys through a boxing cast, applies incoming
' row change batches to the tree with retries, and republishes tree node changes as its own row
' change events. ProjectionBase only fixes the ProjectedLookup group and result collections to
' enumerables.
Partial Friend Class ProjectionBase(Of TKey, TSource, TResult)
    Inherits ProjectedLookup(Of TKey, TSource, IEnumerable(Of TSource), TResult, IEnumerable(Of TResult))
End Class

''' <summary>
''' Reports itself as neither constant nor const-foldable even though it exposes ConstValue, because
''' Value can be reassigned between reads; equality and hashing use both the fixed data type and the
''' current value.
''' </summary>
Friend Class ValueExpression
    Inherits ExpressionBase
    Implements IValueHolder, IConstantValue

    Private _value As Object
    ''' <summary>
    ''' Fixed by the constructor and never reassigned, so every conversion of _value targets the
    ''' same type.
    ''' </summary>
    Private _dataType As Type

    Public Property Value As Object Implements IValueHolder.Value
        Get
            Return _value
        End Get
        Set(value As Object)
            ' CTypeDynamic converts by the runtime value, so assigning an Integer to a Long-typed
            ' holder stores a Long; a value that cannot be converted throws and leaves the old
            ' value in place.
            _value = CTypeDynamic(value, _dataType)
        End Set
    End Property

    Private ReadOnly Property ConstValue As Object Implements IConstantValue.ConstValue
        Get
            Return _value
        End Get
    End Property

    Protected Overrides ReadOnly Property DataTypeCore As Type
        Get
            Return _dataType
        End Get
    End Property

    Protected Overrides ReadOnly Property IsConstCore As Boolean
        Get
            Return False
        End Get
    End Property

    Protected Overrides ReadOnly Property IsLambdaCore As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The initial value goes through the same conversion as the setter, so _value matches
    ''' _dataType from the start.
    ''' </summary>
    Public Sub New(context As ExpressionContext, valueType As Type, Optional initialValue As Object = Nothing)
        MyBase.New(context)
        Guard.c(valueType, Resources.a(1152))
        IsOptimized = True
        _dataType = valueType
        _value = CTypeDynamic(initialValue, valueType)
    End Sub

    Public Overrides Function GetHashCode() As Integer
        ' A Nothing value contributes 0, so the hash then equals the data type's hash alone.
        Dim hash As Integer = 0
        If _value IsNot Nothing Then
            hash = _value.GetHashCode()
        End If
        Return hash Xor _dataType.GetHashCode()
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        ' Both the type and the value must match, so a holder of Integer 1 and one of Long 1 are
        ' unequal; any other object falls back to base equality.
        If TypeOf obj Is ValueExpression Then
            Dim other As ValueExpression = DirectCast(obj, ValueExpression)
            Return _dataType.Equals(other._dataType) AndAlso Object.Equals(_value, other._value)
        End If
        Return MyBase.Equals(obj)
    End Function

    Public Overrides Function Evaluate(Optional simplifyResult As Boolean = True, Optional ByRef changed As Boolean = False) As Expression
        ' changed is reported True on every call, whether or not simplifyResult is set.
        changed = True
        Dim result As Expression = Factory.qz(rj())
        If simplifyResult Then
            Return result.rl(Nothing, False)
        End If
        Return result
    End Function

    Protected Overrides Function CreateGetter(Of TRow)(accessor As IRowAccessor(Of TRow)) As Func(Of TRow, Object)
        ' The row and accessor are ignored; the lambda reads the field when called, so every row
        ' sees the value current at that moment rather than at getter creation.
        Return Function(row As TRow) _value
    End Function

    Protected Overrides Function GetValue() As Object
        Return _value
    End Function

    Protected Overrides Function Describe(visitor As ExpressionVisitor) As String
        Return visitor.ry(Me)
    End Function

    Protected Overrides Function Simplify(Optional options As EvaluationOptions = Nothing) As Expression
        ' An Object-typed holder always simplifies to the factory result for Nothing instead of
        ' going through base simplification.
        If DataType Is GetType(Object) Then
            Return Factory.qz(Nothing).rl(Nothing, False)
        End If
        Return MyBase.Simplify(options)
    End Function
End Class

''' <summary>
''' Produces its value by invoking a stored delegate with no arguments on every read, so consecutive
''' reads can differ.
''' </summary>
Friend Class DelegateExpression
    Inherits ExpressionBase
    Implements IConstantValue

    Private _valueDelegate As [Delegate]
    Private _dataType As Type

    Public Sub New(context As ExpressionContext, valueDelegate As [Delegate])
        MyBase.New(context)
        If valueDelegate Is Nothing Then
            Throw New ArgumentNullException(Resources.a(296836))
        End If
        Dim delegateType As Type = valueDelegate.GetType()
        Dim genericArguments As Type() = Nothing
        ' Only the generic argument count is checked: Func(Of Integer) passes and gives data type
        ' Integer, while Func(Of String, Integer) with two arguments or a non-generic delegate is
        ' rejected.
        If Not delegateType.IsGenericType OrElse RefHelper.a(genericArguments, delegateType.GetGenericArguments()).Length <> 1 Then
            Throw New ArgumentException(Resources.a(296883), Resources.a(296875))
        End If
        _valueDelegate = valueDelegate
        _dataType = genericArguments(0)
        IsOptimized = True
    End Sub

    Public Overrides Function GetHashCode() As Integer
        ' Hashing and equality follow the delegate's own equality, which compares target and
        ' method, not the values it returns.
        Return _valueDelegate.GetHashCode()
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        If obj IsNot Nothing AndAlso TypeOf obj Is DelegateExpression Then
            Dim other As DelegateExpression = DirectCast(obj, DelegateExpression)
            Return _valueDelegate.Equals(other._valueDelegate)
        End If
        Return MyBase.Equals(obj)
    End Function

    Protected Overrides ReadOnly Property DataTypeCore As Type
        Get
            Return _dataType
        End Get
    End Property

    Protected Overrides Function CreateGetter(Of TRow)(accessor As IRowAccessor(Of TRow)) As Func(Of TRow, Object)
        ' The delegate runs once per row evaluated, independent of the row passed in.
        Return Function(row As TRow) _valueDelegate.DynamicInvoke()
    End Function

    Private ReadOnly Property ConstValue As Object Implements IConstantValue.ConstValue
        Get
            ' Reading ConstValue invokes the delegate as well, so it is not cached.
            Return GetValue()
        End Get
    End Property

    Protected Overrides Function GetValue() As Object
        Return _valueDelegate.DynamicInvoke()
    End Function

    Protected Overrides ReadOnly Property IsConstCore As Boolean
        Get
            Return False
        End Get
    End Property

    Protected Overrides ReadOnly Property IsLambdaCore As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Function Describe(visitor As ExpressionVisitor) As String
        Return visitor.ry(Me)
    End Function

    Protected Overrides Function Simplify(Optional options As EvaluationOptions = Nothing) As Expression
        If DataType Is GetType(Object) Then
            Return Factory.qz(Nothing).rl(Nothing, False)
        End If
        Return MyBase.Simplify(options)
    End Function

    Public Overrides Function Evaluate(Optional simplifyResult As Boolean = True, Optional ByRef changed As Boolean = False) As Expression
        ' Same contract as ValueExpression.Evaluate: changed is set True unconditionally.
        changed = True
        Dim result As Expression = Factory.qz(rj())
        If simplifyResult Then
            Return result.rl(Nothing, False)
        End If
        Return result
    End Function
End Class

''' <summary>
''' Read-only row source whose rows live as nodes of a NodeTree; primary keys and tree keys are
''' converted by a boxing cast, so TKey and TNodeKey must be the same runtime type or conversions
''' throw InvalidCastException.
''' </summary>
Friend NotInheritable Class SortedRowSource(Of TKey As Structure, TRow, TNodeKey, TParam1, TParam2, TParam3, TNode)
    Inherits RowSourceBase(Of TKey, TRow)
    Implements INodeSource(Of TKey, TRow, TNode)

    Private WithEvents tree As NodeTree(Of TNodeKey, TRow, TNode)
    Private WithEvents manipulator As NodeManipulator(Of TNodeKey, TParam1, TParam2, TParam3, TRow, TNode)
    Private _disposeCascade As Boolean
    Private _rowGetter As Func(Of TNode, TRow)
    Private _parentKeyGetter As Func(Of TRow, TNodeKey)
    Private _rows As IEnumerable(Of TRow)
    ''' <summary>
    ''' When present, handles every filtered request in place of the local filter path, and is
    ''' disposed along with this source.
    ''' </summary>
    Private _innerSource As ChainedSource(Of TKey, TRow)

    Default Public Overrides ReadOnly Property [Get](PK As TKey) As TRow
        Get
            ' Lookup path: primary key to tree key, tree node, row through _rowGetter, then the
            ' manipulator's accessor with Detached options.
            Return DirectCast(RowManipulator, IRowAccessor(Of TRow)).de(_rowGetter(tree(ToKey(PK))), Options.Detached)
        End Get
    End Property

    Default Public Overrides ReadOnly Property [Get](PKs As IEnumerable(Of TKey)) As IEnumerable(Of TRow)
        Get
            Guard.c(PKs, Resources.a(50656))
            ' Keys are resolved one at a time in the caller's order, each through the single-key
            ' indexer.
            Return Enumerables.b(PKs.Select(Function(pk) Me.[Get](pk)))
        End Get
    End Property

    Public Overrides Function GetRows(filter As Expression) As IValueSource(Of TRow)
        ' Filtered requests go to the inner source if there is one; otherwise the filter is
        ' evaluated over _rows to collect matching keys, which are then resolved through the tree
        ' and passed on with Comparer.
        If filter IsNot Nothing Then
            If _innerSource IsNot Nothing Then
                Return _innerSource.GetRows(filter)
            End If
            Return ReadOnlyListFactory.m(Enumerables.ak(Me.[Get](KeyCollector.a(Of TKey)(DirectCast(filter, RowFilterSource).rh(Of TKey, TRow)(_rows, RowManipulator, True))), True, True, Comparer))
        End If
        ' Without a filter, rows are taken from every tree key, and Nothing is passed where the
        ' filtered path passes Comparer.
        Return ReadOnlyListFactory.m(Enumerables.ak(tree.Keys.Select(Function(key) Me.[Get](ToPrimaryKey(key))), True, True, Nothing))
    End Function

    Public ReadOnly Property Node(pk As TKey) As TNode Implements INodeSource(Of TKey, TRow, TNode).Node
        Get
            Return tree(ToKey(pk))
        End Get
    End Property

    Public Overrides ReadOnly Property IsReadOnly As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides ReadOnly Property ForceRowsChangeEventHandler As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides ReadOnly Property DisposeCascade As Boolean
        Get
            Return _disposeCascade
        End Get
    End Property

    Private Property RowGetter As Func(Of TNode, TRow)
        Get
            Return _rowGetter
        End Get
        Set(value As Func(Of TNode, TRow))
            Guard.c(value, Resources.a(19863))
            Dim previousGetter As Func(Of TNode, TRow) = _rowGetter
            ' Wrapping the new getter lets a Nothing node map to Nothing without calling the
            ' supplied function, which OnTreeNodeChanged relies on for added or removed nodes.
            _rowGetter = Function(node As TNode) As TRow
                             If node Is Nothing Then
                                 Return Nothing
                             End If
                             Return value(node)
                         End Function
            ' The old getter is captured before replacement so each node yields a change from the
            ' row built by the old getter to the row built by the new one.
            RaiseRowsChanged(New RowChangeArgs(Of TKey, TRow)(tree.Keys.Select(Function(key) tree(key)).Select(Function(node) New RowChange(Of TKey, TRow)(previousGetter(node), _rowGetter(node), Me, Nothing))))
        End Set
    End Property

    Public Overrides Function GetKeys(Optional filter As Expression = Nothing) As IValueSource(Of TKey)
        If filter IsNot Nothing Then
            If _innerSource IsNot Nothing Then
                Return _innerSource.GetKeys(filter)
            End If
            Return ReadOnlyListFactory.m(Enumerables.ak(KeyCollector.a(Of TKey)(DirectCast(filter, RowFilterSource).rh(Of TKey, TRow)(_rows, RowManipulator, True)), True, True, Nothing))
        End If
        Return ReadOnlyListFactory.m(Enumerables.ak(tree.Keys.Select(New Func(Of TNodeKey, TKey)(AddressOf ToPrimaryKey)), True, True, Nothing))
    End Function

    Public Overrides Function CountRows(Optional filter As Expression = Nothing) As Integer
        If filter IsNot Nothing Then
            If _innerSource IsNot Nothing Then
                Return _innerSource.CountRows(filter)
            End If
            ' Without an inner source a filtered count enumerates the full key list produced by
            ' GetKeys.
            Return DirectCast(GetKeys(filter), IEnumerable(Of TKey)).Count()
        End If
        Return tree.Keys.Count
    End Function

    ''' <summary>
    ''' Applies a change batch in passes: changes that throw RowException are queued for the next
    ''' pass, and the loop ends when a pass leaves nothing pending.
    ''' </summary>
    Protected Overrides Sub ProcessChanges(sender As Object, args As RowChangeArgs(Of TKey, TRow))
        Dim pending As ICollection(Of RowChange(Of TKey, TRow))
        Dim processing As ICollection(Of RowChange(Of TKey, TRow))
        Using DirectCast(Me, UpdateScope(Of TKey, TRow)).a()
            pending = args.b.Values
            While 0 < pending.Count
                processing = pending
                pending = New List(Of RowChange(Of TKey, TRow))()
                For Each change As RowChange(Of TKey, TRow) In processing
                    Try
                        Select Case change.Type
                            ' Added and Updated both go through AddOrUpdateRow with the after-row;
                            ' a removal needs only the key.
                            Case ChangeKind.Added, ChangeKind.Updated
                                AddOrUpdateRow(change.RowAfter)
                            Case ChangeKind.Removed
                                tree.Remove(ToKey(change.PK))
                        End Select
                    Catch ex As RowException
                        pending.Add(change)
                        ' Rethrows once every change in the current pass has failed: with two
                        ' changes that both fail, the second failure makes pending 2 equal
                        ' processing 2, and a single failing change throws at once.
                        If processing.Count <= pending.Count Then
                            Throw
                        End If
                    End Try
                Next
            End While
        End Using
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If Not IsDisposed Then
            ' The inner source field is cleared before Dispose is called on it, so a nested call
            ' during that disposal finds Nothing; base disposal runs even when already disposed.
            If disposing Then
                RemoveHandler tree.NodeChanged, AddressOf OnTreeNodeChanged
                manipulator = Nothing
                If _innerSource IsNot Nothing Then
                    Dim innerSource As ChainedSource(Of TKey, TRow) = _innerSource
                    _innerSource = Nothing
                    innerSource.Dispose()
                End If
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Protected Overrides Sub AttachHandlers(sender As Object, context As ChangeContext)
        MyBase.AttachHandlers(sender, context)
        ' tree may be Nothing, so the handler is attached only when a tree exists.
        If tree IsNot Nothing Then
            AddHandler tree.NodeChanged, AddressOf OnTreeNodeChanged
        End If
    End Sub

    Protected Overrides Sub DetachHandlers(sender As Object, context As ChangeContext)
        MyBase.DetachHandlers(sender, context)
        If tree IsNot Nothing Then
            RemoveHandler tree.NodeChanged, AddressOf OnTreeNodeChanged
        End If
    End Sub

    Protected Overrides Sub OnSuspendChanged(sender As Object, args As SuspendArgs)
        ' Suspension is mirrored onto the tree before the base class sees it.
        If args.Suspended Then
            tree.SuspendEvents()
        Else
            tree.ResumeEvents()
        End If
        MyBase.OnSuspendChanged(sender, args)
    End Sub

    Protected Overrides Sub OnEventsResumed(sender As Object, e As EventArgs)
        Do
            ' Each pass lets the tree flush once, suspends it again, then lets the base handle
            ' resumption; passes repeat until the tree reports no suspended events.
            If tree.IsSuspended Then
                tree.ResumeEvents()
                ' If the tree is still suspended right after ResumeEvents, the state is
                ' inconsistent, so this throws instead of looping forever.
                If tree.IsSuspended Then
                    Throw New InvalidOperationException(Resources.a(299461))
                End If
                tree.SuspendEvents()
            End If
            MyBase.OnEventsResumed(sender, e)
        Loop While tree.AnySuspendedEvent
    End Sub

    Private Sub AddOrUpdateRow(row As TRow)
        ' The tree key comes from the manipulator's primary key and the parent key from
        ' _parentKeyGetter.
        tree.AddOrUpdate(ToKey(DirectCast(RowManipulator, IRowLocator(Of TKey, TRow)).GetPrimaryKey(row)), _parentKeyGetter(row), row)
    End Sub

    Private Sub OnTreeNodeChanged(sender As Object, args As NodeChangeArgs(Of TNodeKey, TNode))
        ' Each node change becomes one row change; old and new nodes are mapped through
        ' _rowGetter.
        RaiseRowsChanged(New RowChangeArgs(Of TKey, TRow)(_rowGetter(args.OldNode), _rowGetter(args.NewNode), Me, Nothing))
    End Sub

    Private Sub OnManipulatorChanged(sender As Object, args As EventArgs) Handles manipulator.RowGetterChanged
        ' Replacing the getter goes through the RowGetter setter, which raises a change for every
        ' node in the tree.
        RowGetter = manipulator.RowGetter
    End Sub

    Protected Shared Function ToKey(pk As TKey) As TNodeKey
        ' Boxing lets the generic cast compile; it succeeds only when the runtime types match.
        Return CType(CObj(pk), TNodeKey)
    End Function

    Protected Shared Function ToPrimaryKey(key As TNodeKey) As TKey
        Return CType(CObj(key), TKey)
    End Function
End Class
