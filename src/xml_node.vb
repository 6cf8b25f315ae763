<Serializable()> Public Class xml_node
    Public Name As String

    Private mAttributes As Collection
    Private mNodes As Collection
    <NonSerialized> Public mSyncLock As New Object
    <NonSerialized> Public mFinderSyncLock As New Object
    <NonSerialized> Public Event Updated()
    <NonSerialized> Public Event Changed()

    Public Sub New(ByVal name As String)
        Me.Name = name
        mAttributes = New Collection
        mNodes = New Collection
    End Sub

    ''' <summary>
    ''' Starts Copy-On-Write Synchronization
    ''' </summary>
    ''' <param name="change">Marks the change</param>
    ''' <remarks>Change must be supported by Serialisation</remarks>
    Public Sub Update(Optional ByVal change As Object = Nothing)
        ' The change is stored as attribute "changed" before Changed and then Updated are raised.
        If change IsNot Nothing Then
            Me.Value("changed") = change
            RaiseEvent Changed()
        End If
        RaiseEvent Updated()
    End Sub

    Public Property Nodes As Collection
        Get
            SyncLock mSyncLock
                Return mNodes
            End SyncLock
        End Get
        Set(value As Collection)
            SyncLock mSyncLock
                mNodes = value
            End SyncLock
        End Set
    End Property

    Public Property Attributes As Collection
        Get
            SyncLock mSyncLock
                Return mAttributes
            End SyncLock
        End Get
        Set(value As Collection)
            SyncLock mSyncLock
                mAttributes = value
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Clones the current XML Node
    ''' </summary>
    ''' <remarks>No objects in attributes, macro or connection collectors are skipped.</remarks>
    Public Function Clone(Optional ByVal attributes As Boolean = True, Optional ByVal nodes As Boolean = True) As xml_node
        SyncLock mSyncLock
            Dim _node As xml_node
            ' MemberwiseClone shares the collections, lock objects and event subscribers with this
            ' node, so the locks and both collections are replaced before the clone is filled.
            _node = Me.MemberwiseClone
            _node.ResetSyncBlock()
            _node.Attributes = New Collection
            If attributes Then
                For Each _att As xml_attribute In mAttributes
                    _node.Attributes.Add(_att.Clone, _att.Name)
                Next
            End If
            _node.Nodes = New Collection
            If nodes Then
                For Each item As Object In mNodes
                    If item IsNot Nothing AndAlso TypeOf item Is xml_node Then
                        If item.Name <> "analyzer" Then
                            Dim fixedname As String = Nothing
                            If item("name") IsNot Nothing Then
                                ' Connections and macros are keyed by their name; a component is
                                ' keyed by its id only if it also has a name. Later entries with
                                ' the same key are dropped, so the first one wins.
                                If item.Name = "connection" Or item.Name = "macro" Then fixedname = item("name")
                                If item.Name = "component" And item("id") IsNot Nothing Then fixedname = item("id")
                            End If
                            If fixedname IsNot Nothing Then
                                ' Collection.Add throws on a duplicate key, so the key is checked
                                ' first.
                                If Not _node.Nodes.Contains(fixedname) Then
                                    _node.Nodes.Add(item.Clone, fixedname)
                                End If
                            Else
                                ' Other children are added without a key, so duplicates are kept.
                                _node.Nodes.Add(item.Clone, fixedname)
                            End If
                        End If
                    End If
                Next
            End If
            Return _node
        End SyncLock
    End Function

    ''' <summary>
    ''' Value: looks for an attribute with the same name or for an subnode with the same name. If multiple are present ONLY the first is returned. Null if not Found (!).
    ''' </summary>
    ''' <param name="name">name of the attribute or node</param>
    ''' <remarks>If name contains dot a subnode is targeted like Node.Attribute returns the attribute of the Node.</remarks>
    Default Public Property Value(ByVal name As String) As Object
        Get
            SyncLock mSyncLock
                If name Is Nothing Then Return Nothing
                Dim obj As Object = Nothing
                name = name.Trim
                If Not name.Contains(".") Then
                    ' Attributes win over subnodes of the same name. Collection keys ignore case,
                    ' but subnode names are compared with =.
                    If mAttributes.Contains(name) Then
                        obj = mAttributes(name).Value
                    Else
                        ' This returns a Collection, not the first node, when more than one
                        ' subnode matches.
                        obj = FindNodes(name)
                    End If
                Else
                    ' The path splits at the first dot only. For "a.b.c", subnode "a" is found and
                    ' then asked for "b.c".
                    Dim sli As Integer = InStr(name, ".")
                    Dim suba As String = Left(name, sli - 1)
                    Dim subNode As Object = FindNodes(suba)
                    ' If several subnodes share the name, FindNodes returns a Collection, so the
                    ' path resolves to Nothing.
                    If Not TypeOf (subNode) Is xml_node Then
                        obj = Nothing
                    Else
                        Dim restName As String = Right(name, name.Length - sli)
                        obj = subNode(restName)
                    End If
                End If
                Return obj
            End SyncLock
        End Get
        Set(ByVal value As Object)
            SyncLock mSyncLock
                If name Is Nothing Then Exit Property
                name = name.Trim
                If Not name.Contains(".") Then
                    ' Replacing an attribute removes it and adds it again, so it moves to the end
                    ' of the order. No event is raised here.
                    If mAttributes.Contains(name) Then mAttributes.Remove(name)
                    mAttributes.Add(New xml_attribute(name, value), name)
                Else ' Dealing with a subnode
                    Dim sli As Integer = InStr(name, ".")
                    Dim suba As String = Left(name, sli - 1)
                    Dim subNode As Object = FindNodes(suba)
                    ' A missing subnode on a dotted path is not created; the set does nothing.
                    If TypeOf (subNode) Is xml_node Then
                        Dim restName As String = Right(name, name.Length - sli)
                        subNode(restName) = value
                    End If
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' The names that callers use for Value: Item by most, val, fv and Attribute by some pages.
    ''' </summary>
    Public Property Item(ByVal name As String) As Object
        Get
            Return Value(name)
        End Get
        Set(value As Object)
            Me.Value(name) = value
        End Set
    End Property
    Public Property val(ByVal name As String) As Object
        Get
            Return Value(name)
        End Get
        Set(value As Object)
            Me.Value(name) = value
        End Set
    End Property
    Public Property Attribute(ByVal name As String) As Object
        Get
            Return Value(name)
        End Get
        Set(value As Object)
            Me.Value(name) = value
        End Set
    End Property
    Public ReadOnly Property fv(ByVal name As String) As Object
        Get
            Return Value(name)
        End Get
    End Property

    ''' <summary>
    ''' Retrieves the subnode: returns first object or nothing, if not present or collection if asCollection
    ''' </summary>
    ''' <remarks>identical to Value("name") but allows to force the returning of a collection</remarks>
    Private Function FindNodes(ByVal name As String, Optional ByVal asCollection As Boolean = False) As Object
        ' Callers already hold mSyncLock, so locks are always taken in this order: mSyncLock, then
        ' mFinderSyncLock.
        SyncLock mFinderSyncLock
            Dim results As New Collection
            For Each obj In mNodes
                If TypeOf obj Is xml_node AndAlso obj IsNot Nothing AndAlso obj.Name = name Then results.Add(obj)
            Next
            ' Zero matches give Nothing even when asCollection is set.
            If results.Count = 0 Then
                Return Nothing
            ElseIf results.Count = 1 And Not asCollection Then
                Return results.Item(1)
            Else
                Return results
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Retrieves the subnode: returns first object or nothing, if not present or collection if asCollection
    ''' </summary>
    Public Function GetNodes(ByVal name As String, Optional ByVal asCollection As Boolean = False) As Object
        SyncLock mSyncLock
            Return FindNodes(name, asCollection)
        End SyncLock
    End Function

    ''' <summary>
    ''' Removes Named Attributes
    ''' </summary>
    ''' <param name="attibs">unused attributes</param>
    Public Sub RemoveAttributes(ByVal ParamArray attibs() As String)
        SyncLock mSyncLock
            If mAttributes.Count = 0 Then Exit Sub
            For Each value As String In attibs
                ' Names that are not present are ignored.
                If mAttributes.Contains(value) Then mAttributes.Remove(value)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removes subnodes of current node if in list of unwanted names: they should be removed.
    ''' </summary>
    ''' <param name="subnodesNames">unused subnodes</param>
    ''' <remarks>only subnodes of actual node are considered.</remarks>
    Public Sub RemoveSubNodes(ByVal ParamArray subnodesNames() As String)
        SyncLock mSyncLock
            If mNodes.Count = 0 Then Exit Sub
            Dim cntr As Integer = 0
            While cntr < subnodesNames.Count
                Dim found = False
                ' The scan restarts at 1 after each removal because indices shift. The name index
                ' moves on only when no match is left. For nodes a,b,a and names {a}, two passes
                ' remove both a's.
                For i As Integer = 1 To mNodes.Count
                    If mNodes(i).Name = subnodesNames(cntr) Then
                        mNodes.Remove(i)
                        found = True
                        Exit For
                    End If
                Next
                If Not found Then cntr += 1
            End While
        End SyncLock
    End Sub

    ''' <summary>
    ''' Copys the current XML Node
    ''' </summary>
    ''' <returns>The Copy</returns>
    ''' <remarks>Uses Serialisation for the copy</remarks>
    Public Function Copy() As xml_node
        SyncLock mSyncLock
            Dim bf As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
            Dim ms As New IO.MemoryStream
            ' BinaryFormatter gives a deep copy, so everything reachable from this node must be
            ' serializable.
            bf.Serialize(ms, Me)
            ms.Position = 0
            Dim obj As xml_node = CType(bf.Deserialize(ms), xml_node)
            ms.Dispose()
            ' The lock fields are NonSerialized and come back as Nothing. This must run before any
            ' SyncLock on the copy.
            obj.ResetAllSyncBlocks()
            Return obj
        End SyncLock
    End Function

    Public Sub ResetAllSyncBlocks()
        ' This takes no lock, because the existing lock objects may be Nothing.
        mSyncLock = New Object
        mFinderSyncLock = New Object
        If mNodes IsNot Nothing Then
            For Each _node In mNodes
                If TypeOf _node Is xml_node Then
                    _node.ResetAllSyncBlocks()
                End If
            Next
        End If
    End Sub

    Public Sub ResetSyncBlock()
        mSyncLock = New Object
        mFinderSyncLock = New Object
    End Sub

    Public Sub Dispose()
        SyncLock mSyncLock
            If mNodes IsNot Nothing Then
                For Each _node In mNodes
                    If TypeOf _node Is xml_node Then
                        _node.Dispose()
                    End If
                Next
                ' After Dispose the node stays usable, with no attributes or children.
                mNodes.Clear()
            End If
            If mAttributes IsNot Nothing Then
                For Each _attrib As xml_attribute In mAttributes
                    _attrib.Dispose()
                Next
                mAttributes.Clear()
            End If
        End SyncLock
    End Sub

End Class
