Imports System.Xml

Partial Class GameImporter_Ships

#Region "Local variables"
    ''' <summary>
    ''' Galaxy time of the save; an injury end time is kept only when it is later than this value.
    ''' </summary>
    Private mGalaxyTime As Double
    ''' <summary>
    ''' Entities whose post is not held by them on the parent's control node; added without a key,
    ''' so duplicates are allowed.
    ''' </summary>
    Private mLostEntities As Collection
    ''' <summary>
    ''' Player-owned agents keyed by id; a second Add with the same key throws, and the reader then
    ''' reports HasError.
    ''' </summary>
    Private mAgents As Collection
    ''' <summary>
    ''' Diplomat characters keyed by id; as with mAgents, a repeated id makes Add throw, which ends
    ''' the read with HasError.
    ''' </summary>
    Private mDiplomates As Collection
#End Region

#Region "Read class"
    ''' <summary>
    ''' Reads one character component with the reader on its start tag, and files it by its traits
    ''' and entity element as a faction representative, diplomat, agent, post holder or lost entity.
    ''' Components under any other parent are skipped whole.
    ''' </summary>
    Private Function Read_Class_Entity(
                      reader As XmlTextReader,
                      parent As xml_node) As main.OperationStatus
        'determine if it is a CP or PP
        Dim isEntityCPorPP As Boolean = False
        ' The check needs a control node for stations, spacesuits and ship_ classes but not for
        ' production: a parent of class "ship_s" without control gives False, while "production"
        ' gives True even without control.
        If (parent("class") = "station" Or
            parent("class") = "spacesuit" Or
            parent("class").Contains("ship_")) _
                          And parent("control") IsNot Nothing Then
            'CP inside the entity
            isEntityCPorPP = True
        ElseIf parent("class") = "production" Then
            isEntityCPorPP = True
        End If

        Try
            With reader
                If isEntityCPorPP Then
                    Dim entity_macro As String = .GetAttribute("macro")
                    Dim entity_name As String = .GetAttribute("name")
                    Dim entity_code As String = .GetAttribute("code")
                    ' The id is normalised by main.Helper_Get_ID before it becomes a key in
                    ' mDiplomates, mAgents, a control post or mLostEntities.
                    Dim entity_id As String = main.Helper_Get_ID(.GetAttribute("id"))
                    Dim entity_owner As String = .GetAttribute("owner")
                    Dim entity As New xml_node("component")
                    entity("class") = .GetAttribute("class").ToLower
                    ' XmlTextReader.GetAttribute returns Nothing for an absent attribute, so a
                    ' character without a name attribute is named by its code.
                    If entity_name Is Nothing Then
                        entity("name") = entity_code
                    Else
                        entity("name") = entity_name
                    End If
                    If entity_owner IsNot Nothing Then entity("owner") = entity_owner.ToLower
                    ' isCP becomes True only through the diplomat flag in traits, so the entity
                    ' case sees it only if traits came before the entity element.
                    Dim isCP As Boolean = False
                    ' Moves off the component start tag, so the loop below works on its children
                    ' until the closing component tag.
                    .Read()
                    Do
                        If .IsStartElement Then
                            Select Case .Name
                                Case "blackboard"
                                    ' An empty blackboard has no closing tag, so the inner loop,
                                    ' which stops at the next node named blackboard, must not be
                                    ' started.
                                    If .IsEmptyElement Then Exit Select
                                    .Read()
                                    ' Walks the blackboard children up to its closing tag; only
                                    ' value elements are read and every other element is skipped
                                    ' whole.
                                    Do
                                        If .IsStartElement Then
                                            Select Case .Name
                                                Case "value"
                                                    Dim valueName As String = .GetAttribute("name")
                                                    Dim valueText As String = .GetAttribute("value")
                                                    Select Case valueName
                                                        Case "$diplomacy_exp_negotiation"
                                                            If .GetAttribute("type") = "integer" And
                                                           valueText IsNot Nothing Then
                                                                entity("diplomacy_exp_negotiation") = valueText
                                                            End If
                                                        Case "$diplomacy_exp_espionage"
                                                            If .GetAttribute("type") = "integer" And
                                                           valueText IsNot Nothing Then
                                                                entity("diplomacy_exp_espionage") = valueText
                                                            End If
                                                        Case "$diplomacy_injury_endtime"
                                                            If .GetAttribute("type") = "time" And
                                                           valueText IsNot Nothing Then
                                                                ' The text becomes a Double by implicit conversion;
                                                                ' text that does not convert throws and ends the
                                                                ' whole read with HasError.
                                                                Dim t As Double = valueText
                                                                ' For example, with mGalaxyTime 5000 an end time of
                                                                ' "4800" is dropped as already over, while "5200" is
                                                                ' stored as injury_endtime.
                                                                If t > mGalaxyTime Then entity("injury_endtime") = valueText
                                                            End If
                                                    End Select
                                                Case Else
                                                    ' Skip already leaves the reader on the node after
                                                    ' the skipped element, so Continue Do bypasses the
                                                    ' Read below, which would otherwise pass over a
                                                    ' sibling; empty elements simply fall through to
                                                    ' that Read.
                                                    If Not .IsEmptyElement Then
                                                        .Skip()
                                                        Continue Do
                                                    End If
                                            End Select
                                        End If
                                        .Read()
                                    Loop Until .Name = "blackboard"
                                Case "traits"
                                    Dim flags As String = .GetAttribute("flags")
                                    If flags IsNot Nothing Then
                                        ' With the subtitlename flag, the component's macro is
                                        ' looked up in module_faction.Characters, and the name
                                        ' found there replaces the save's name unless it is
                                        ' missing or "@random".
                                        If flags.Contains("subtitlename") _
                                    AndAlso entity_macro IsNot Nothing Then
                                            'agent name
                                            Dim EntityId As String = entity_macro
                                            If module_faction.Characters.Contains(EntityId) Then
                                                Dim en As String = module_faction.Characters(EntityId)("name")
                                                If en IsNot Nothing AndAlso
                                                en <> "@random" Then
                                                    entity("name") = module_faction.Characters(EntityId)("name")
                                                End If
                                            End If
                                        End If
                                        If flags.Contains("diplomat") Then
                                            Dim entityType As String = parent("class")
                                            isCP = True
                                        End If
                                    End If
                                    ' An empty traits element has no closing tag for the skill
                                    ' loop to stop at.
                                    If .IsEmptyElement Then Exit Select
                                    .Read()
                                    Do
                                        If .IsStartElement Then
                                            Select Case .Name
                                                Case "skill"
                                                    Dim skillType As String = .GetAttribute("type")
                                                    Dim skillValue As String = .GetAttribute("value")
                                                    ' The skill type attribute itself becomes the key on
                                                    ' the entity, and its value is stored as text.
                                                    entity.Item(skillType) = skillValue
                                                Case "skills"
                                                    ' CInt turns a missing attribute (Nothing) into 0,
                                                    ' so absent skills and zero skills alike are left
                                                    ' off the entity below.
                                                    Dim skillBoarding As Integer = CInt(.GetAttribute("boarding"))
                                                    Dim skillMorale As Integer = CInt(.GetAttribute("morale"))
                                                    Dim skillEngineering As Integer = CInt(.GetAttribute("engineering"))
                                                    Dim skillManager As Integer = CInt(.GetAttribute("management"))
                                                    Dim skillPiloting As Integer = CInt(.GetAttribute("piloting"))
                                                    If skillBoarding > 0 Then _
                                                    entity.Item("boarding") = skillBoarding
                                                    If skillMorale > 0 Then _
                                                    entity.Item("morale") = skillMorale
                                                    If skillEngineering > 0 Then _
                                                    entity.Item("engineering") = skillEngineering
                                                    If skillManager > 0 Then _
                                                    entity.Item("management") = skillManager
                                                    If skillPiloting > 0 Then _
                                                    entity.Item("piloting") = skillPiloting
                                            End Select
                                        End If
                                        .Read()
                                    Loop Until .Name = "traits" And Not .IsStartElement
                                Case "entity"
                                    Dim entityType As String = .GetAttribute("type")
                                    Dim entityPost As String = .GetAttribute("post")
                                    ' A representative owned like its parent and not flagged as
                                    ' diplomat only marks the parent as faction headquarters,
                                    ' using the raw name attribute (Nothing if absent) rather than
                                    ' the code fallback; a diplomat representative is filed in
                                    ' mDiplomates instead.
                                    If entityType = "factionrepresentative" Then
                                        If entity_owner = parent("owner") And Not isCP Then
                                            parent("factionheadquarters") = True
                                            parent("factionrepresentative") = entity_name
                                        ElseIf isCP Then
                                            entityType = "diplomate"
                                            entity("type") = entityType
                                            entity("id") = entity_id
                                            SyncLock mSyncLock
                                                mDiplomates.Add(entity, entity_id)
                                            End SyncLock
                                        End If
                                    End If
                                    ' Player agents go to the shared list; other agents are
                                    ' attached only under a station, in an agents node created on
                                    ' first use, and are otherwise not filed anywhere.
                                    If entityType = "agent" Then
                                        entity("type") = entityType
                                        entity("id") = entity_id
                                        If entity_owner = "player" Then
                                            SyncLock mSyncLock
                                                mAgents.Add(entity, entity_id)
                                            End SyncLock
                                        Else
                                            If parent("class") = "station" Then
                                                If parent("agents") Is Nothing Then _
                                               parent.Nodes.Add(New xml_node("agents"))
                                                If entity_code IsNot Nothing Then entity("code") = entity_code
                                                Call parent("agents").Nodes.add(entity)
                                            End If
                                        End If
                                    End If
                                    ' An entity is nested under its post only when that post on
                                    ' the parent's control names this entity's id as its
                                    ' component. Example: post "manager" with component "x1" takes
                                    ' an entity with id "x1"; any other id is recorded with id and
                                    ' post in mLostEntities.
                                    If (entityPost IsNot Nothing And parent("control") IsNot Nothing) _
                                        AndAlso parent("control").Nodes.Contains(entityPost) Then
                                        If entity_id = parent("control").Nodes(entityPost)("component") Then
                                            Call parent("control").Nodes(entityPost).Nodes.Add(entity, entity_id)
                                        Else
                                            entity("id") = entity_id
                                            entity("post") = entityPost
                                            SyncLock mSyncLock
                                                mLostEntities.Add(entity)
                                            End SyncLock
                                        End If
                                    End If
                                Case "connections"
                                    ' The entity's own connections are read into the entity node;
                                    ' only HasError stops the read, and any other status carries
                                    ' on with the next child.
                                    Dim err As main.OperationStatus = _
                    Read_Connections(reader, entity, False, Nothing, Nothing, Nothing)

                                    If err <> main.OperationStatus.HasError Then Exit Select
                                    Return err
                                Case Else
                                    If Not .IsEmptyElement Then
                                        .Skip()
                                        Continue Do
                                    Else
                                        .Read()
                                        Continue Do
                                    End If
                            End Select
                        End If 'is startelement
                        ' Holding the reader on the closing component tag lets the Loop Until test
                        ' see it; reading past it would run into the next component.
                        If .Name <> "component" Then .Read()
                    Loop Until .Name = "component" And Not .IsStartElement

                Else
                    ' Components that are not characters under a fitting parent are passed over
                    ' with their whole subtree.
                    .Skip()
                End If
            End With
        Catch ex As Exception
            ' Any exception, including a duplicate key in a shared list, ends the read with
            ' HasError and leaves the reader wherever it failed.
            Return main.OperationStatus.HasError
        End Try
        Return main.OperationStatus.Successfully
    End Function
    ''' <summary>
    ''' Reads one station module, registering it on a station parent through
    ''' module_Station.StationAddConnection, then hands the element to Read_Class or
    ''' Read_Class_Undefined, depending on whether a module node was made and on its class.
    ''' </summary>
    Private Function Read_Class_Station_Module(
                            reader As XmlTextReader,
                            parent As xml_node,
                            log As Boolean,
                            Optional connectedToId As String = Nothing) As main.OperationStatus
        Dim error_status As main.OperationStatus
        Dim macro_class As String = Nothing
        Dim macro_name As String = Nothing
        Dim node_child As xml_node = Nothing
        Dim id As String = Nothing
        Dim work_exist As Integer = 0
        ' Only a reader started while mThreadsCount is zero passes first as True to
        ' StationAddConnection.
        Dim first As Boolean = mThreadsCount = 0

        Try
            With reader
                macro_class = .GetAttribute("class")
                If parent("class") = "station" Then
                    macro_name = .GetAttribute("macro")
                    ' The module's id is taken from its construction attribute, not its id
                    ' attribute.
                    id = main.Helper_Get_ID(.GetAttribute("construction"))
                    ' -1 is passed when the station has no workexist value; otherwise the
                    ' station's workexist value is used.
                    work_exist = -1
                    If parent("workexist") IsNot Nothing Then work_exist = parent("workexist")
                    node_child = module_Station.StationAddConnection(parent, macro_name, work_exist,
                                                      False, False, first, 1)
                    If node_child IsNot Nothing And .GetAttribute("name") IsNot Nothing Then
                        node_child("name") = .GetAttribute("name")
                    End If
                    If node_child IsNot Nothing And id IsNot Nothing Then _
                    node_child("id") = id
                End If
                ' For station parents the connectedToId argument is replaced: a station with id
                ' "s7" gives "station:s7".
                If parent("class") = "station" Then _
                connectedToId = "station:" & parent("id")
                ' node_child stays Nothing for non-station parents and whenever
                ' StationAddConnection returns Nothing; the element is then read as undefined
                ' under the enclosing sector.
                If node_child Is Nothing Then
                    error_status = Read_Class_Undefined(reader, Helper_Get_Parent(parent, "sector"), log, connectedToId, Nothing)
                    If error_status <> main.OperationStatus.Successfully Then Return error_status
                Else
                    ' Production, storage and processing modules are read fully into their module
                    ' node; other classes go to Read_Class_Undefined along with the module node.
                    If macro_class = "production" OrElse macro_class = "storage" OrElse macro_class = "processingmodule" Then
                        error_status = Read_Class(reader, node_child, log, node_child, Nothing, connectedToId)
                        If error_status <> main.OperationStatus.Successfully Then Return error_status
                    Else
                        If parent("class") = "station" Then
                            error_status = Read_Class_Undefined(reader, parent, log, connectedToId, node_child)
                        Else
                            error_status = Read_Class_Undefined(reader, Helper_Get_Parent(parent, "zone"), log, connectedToId, Nothing)
                        End If
                        If error_status <> main.OperationStatus.Successfully Then Return error_status
                    End If
                End If
            End With
        Catch ex As Exception
            Return main.OperationStatus.HasError
        End Try
        Return main.OperationStatus.Successfully
    End Function
    ''' <summary>
    ''' Reads a loose object into a new object node through Read_Class, then attaches it only under
    ''' a zone parent, where it is also registered as a target by id.
    ''' </summary>
    Private Function Read_Class_Object(
                        reader As XmlTextReader,
                        parent As xml_node,
                        log As Boolean) As main.OperationStatus
        Try
            Dim error_status As main.OperationStatus
            With reader
                Dim _object As New xml_node("object")
                _object("class") = .GetAttribute("class")
                _object("macro") = .GetAttribute("macro")
                Dim _object_code As String = .GetAttribute("code")
                Dim _object_owner As String = .GetAttribute("owner")
                ' Like the other attributes, the id is stored only when present, since an absent
                ' attribute yields Nothing.
                Dim _object_id As String = main.Helper_Get_ID(.GetAttribute("id"))
                If _object_code IsNot Nothing Then _object("code") = _object_code
                If _object_owner IsNot Nothing Then _object("owner") = _object_owner
                If _object_id IsNot Nothing Then _object("id") = _object_id

                ' Read_Class consumes the element; on failure its status is returned before
                ' anything is attached to the parent.
                error_status = Read_Class(reader, _object, log, Nothing, Nothing, Nothing)
                If error_status <> main.OperationStatus.Successfully Then Return error_status
                ' For any other parent class the object is read but not attached or registered.
                If parent("class") = "zone" Then
                    'if zone does not exist connections node add one
                    If parent("connections") Is Nothing Then parent.Nodes.add(New xml_node("connections"))
                    'if connections.objects node does not exist then add one
                    If parent("connections.objects") Is Nothing Then
                        parent("connections").Nodes.Add(New xml_node("objects"))
                    End If
                    ' Objects whose read gave no offset node get one through
                    ' Helper_Set_Default_Offset before they are attached.
                    If _object("offset") Is Nothing Then Helper_Set_Default_Offset(_object)
                    parent("connections.objects").Nodes.add(_object)
                    SyncLock mSyncLock
                        ' The object is already attached to the zone at this point, so a duplicate
                        ' id that makes Add throw leaves it in place while the method returns
                        ' HasError.
                        If _object_id IsNot Nothing Then mTargets.Add(_object, _object_id)
                    End SyncLock
                End If

            End With
        Catch ex As Exception
            Return main.OperationStatus.HasError
        End Try
        Return main.OperationStatus.Successfully
    End Function
#End Region


End Class
