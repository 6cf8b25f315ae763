' Turns ship components from an XML stream into xml_node trees, and keeps running money and cargo
' logs for stations. Read_Class_Ship copies the ship's attributes and hands the reader to
' Helper_Read_Ship. That method sends each child element to its own reader, such as
' Helper_Read_Ship_Weapongroups, and the ship node is then post-processed and attached to its
' parent. Ships are also recorded in shared collections (targets, docked, subordinate and
' lost-control ships), and every update to them is made under mSyncLock. The economy part reads
' money log entries into player-owned stations with build modules and creates per-ware cargo log
' nodes.
Imports System.Xml

Partial Class GameImporter_Ships


    'synclock

    'Targets
    'Docked ships
    'Subordinate ships
    'Lost control

#Region "Ships"

    ''' <summary>
    ''' Expects the reader on the ship's component start element and leaves it on that element if it
    ''' is self-closing, or otherwise on its end tag. Returns HasError when parent is Nothing, when
    ''' an xml_node parent has a class other than zone, cluster, sector or production, or on any
    ''' exception. It also passes on any status from Helper_Read_Ship that is not Successfully.
    ''' </summary>
    Private Function Read_Class_Ship(ByVal reader As XmlTextReader, ByVal parent As Object, ByVal log As Boolean, Optional ByVal connectedToId As String = Nothing) As OperationStatus

        Try

            With reader

                ' The node is built in memory and is attached to the parent only at the end, after
                ' the children have been read and post-processed.
                Dim ship As New xml_node("ship")
                ship.Item("class") = .GetAttribute("class")
                ship.Item("macro") = .GetAttribute("macro")

                ' Optional attributes are stored only when present, so a missing attribute leaves
                ' no item on the node rather than an empty one.
                Dim connection As String = .GetAttribute("connection")
                If connection IsNot Nothing Then
                    ship.Item("connection") = connection
                End If

                Dim state As String = .GetAttribute("state")
                Dim code As String = .GetAttribute("code")
                Dim owner As String = .GetAttribute("owner")
                Dim cover As String = .GetAttribute("cover")
                Dim id As String = Helper_Get_ID(.GetAttribute("id"))
                Dim name As String = .GetAttribute("name")

                Dim thruster As String = .GetAttribute("thruster")

                ' A null parent is rejected before any child element is read, so in that case the
                ' reader is not advanced past the start tag.
                If parent Is Nothing Then
                    Return OperationStatus.HasError
                Else
                    'parent is xml_node
                    If TypeOf parent Is xml_node Then
                        ' Kept as a back-reference to the containing node; a Collection parent is
                        ' not stored on the ship.
                        ship.Item("parent") = parent
                    End If
                End If

                If state IsNot Nothing Then
                    ship.Item("state") = state
                End If

                If name IsNot Nothing Then
                    ship.Item("name") = name
                End If
                If code IsNot Nothing Then
                    ship.Item("code") = code
                End If

                If owner IsNot Nothing Then
                    ship.Item("owner") = owner
                End If
                If cover IsNot Nothing Then
                    ship.Item("cover") = cover
                End If
                If id IsNot Nothing Then
                    ship.Item("id") = id
                End If

                ' Children are read before the steps below, which depend on the control,
                ' weapongroups and connections nodes built there. On a failing status the ship is
                ' neither attached to its parent nor added to the targets.
                Dim result As OperationStatus = Helper_Read_Ship(reader, ship)
                If result <> OperationStatus.Successfully Then
                    Return result
                End If

                ' Added after the children are read, so the thruster joins an existing connections
                ' node if one was read, or a new one otherwise.
                If thruster IsNot Nothing Then
                    Dim thrusternode As New xml_node("thruster")
                    thrusternode.Item("macro") = thruster

                    If ship.Item("connections") Is Nothing Then
                        ship.Nodes.Add(New xml_node("connections"))
                    End If
                    ship.Item("connections").Nodes.add(thrusternode)
                End If

                ' For wrecks the listed subtrees are dropped, including the thruster connection
                ' just added. Because this runs first, the control and weapongroups steps below
                ' find nothing, so a wreck records no lost-control entry.
                If state = "wreck" Then
                    ship.RemoveSubNodes("software", "people", "shields", "units", "connections", "weapongroups", "subordinates", "modification", "control", "orders", "subordinate")
                End If

                If ship.Item("control") IsNot Nothing Then
                    Dim control As New xml_node("control")
                    For Each cc As xml_node In ship.Item("control").Nodes

                        ' Only leaf entries that have an id are taken; each one is tagged with the
                        ' ship's code and queued in mLostControl.
                        If cc.Item("id") IsNot Nothing AndAlso cc.Nodes.Count = 0 Then
                            'control of the ship, not a computer (which would have connection subnode)
                            cc.Item("target") = "ship: " & ship.Item("code")
                            SyncLock mSyncLock
                                mLostControl.Add(cc)
                            End SyncLock
                        End If

                    Next
                End If

                ' Copies the active group of each weapon selection onto the matching connection
                ' nodes. Groups are keyed "0", "1", ..., so primary with active="1" selects the
                ' second entry. Each weapon in that entry whose id is also a key under connections
                ' gets active="1".
                If ship.Item("weapongroups") IsNot Nothing Then
                    If ship.Item("connections") IsNot Nothing Then

                        For Each wg As xml_node In ship.Item("weapongroups").Nodes

                            Dim name2 As String = wg.Name
                            Dim active As String = wg.Item("active")
                            If active IsNot Nothing Then
                                If wg.Nodes.Contains(active) Then

                                    For Each weapon As xml_node In wg.Nodes(active).Nodes
                                        Dim wid As String = weapon.Item("id")
                                        If wid IsNot Nothing AndAlso ship.Item("connections").Nodes.Contains(wid) Then
                                            CType(ship.Item("connections").Nodes(wid), xml_node).Item("active") = "1"
                                        End If
                                    Next

                                End If
                            End If

                        Next

                    End If
                    ' Removed even when the ship has no connections, so the finished ship node
                    ' never contains weapongroups.
                    ship.RemoveSubNodes("weapongroups")
                End If

                ' A non-null connectedToId marks the ship as docked. Connection is forced to
                ' "dock" whatever the attribute said, dockedTo records the id, and the ship is
                ' queued in mDockedShips.
                If connectedToId IsNot Nothing Then
                    If Not ship.Item("connection") = "dock" Then
                        ship.Item("connection") = "dock"
                    End If
                    ship.Item("dockedTo") = connectedToId
                    SyncLock mSyncLock
                        mDockedShips.Add(ship)
                    End SyncLock
                End If

                If TypeOf parent Is xml_node Then
                    Dim connection2 As Boolean = False
                    ' Zone, cluster and sector parents take the ship under connections.ships, and
                    ' both levels are created on demand. A ship without an offset gets a default
                    ' one before it is added.
                    Select Case parent("class")
                        Case "zone"
                            If parent("connections") Is Nothing Then
                                parent.Nodes.Add(New xml_node("connections"))
                            End If
                            If parent("connections.ships") Is Nothing Then
                                parent("connections").Nodes.Add(New xml_node("ships"))
                            End If
                            If ship.Item("offset") Is Nothing Then
                                Helper_Set_Default_Offset(ship)
                            End If
                            parent("connections.ships").Nodes.add(ship)
                            connection2 = True
                        Case "cluster", "sector"
                            If parent("connections") Is Nothing Then
                                parent.Nodes.Add(New xml_node("connections"))
                            End If
                            If parent("connections.ships") Is Nothing Then
                                parent("connections").Nodes.Add(New xml_node("ships"))
                            End If
                            If ship.Item("offset") Is Nothing Then
                                Helper_Set_Default_Offset(ship)
                            End If
                            parent("connections.ships").Nodes.add(ship)
                            connection2 = True
                        ' A production parent gets no child here; the ship only receives a default
                        ' offset and still counts as loaded.
                        Case "production"
                            If ship.Item("offset") Is Nothing Then
                                Helper_Set_Default_Offset(ship)
                            End If
                            connection2 = True
                        ' Any other class fails after the docked and lost-control bookkeeping
                        ' above has already been done.
                        Case Else
                            Return OperationStatus.HasError
                    End Select
                    ' Every case that reaches this point sets connection2, so mShipsReaded and
                    ' mShipsLoaded are incremented together.
                    SyncLock mSyncLock
                        mTargets.Add(ship, ship.Item("id"))
                        mShipsReaded += 1
                        If connection2 Then
                            mShipsLoaded += 1
                        End If
                    End SyncLock
                ElseIf TypeOf parent Is Collection Then
                    SyncLock mSyncLock
                        ' For a Collection parent the ship is only added, keyed by its id; it is
                        ' not counted and not put in mTargets.
                        parent.add(ship, ship.Item("id"))
                    End SyncLock
                End If

            End With

        Catch ex As Exception
            Return OperationStatus.HasError
        End Try

        Return OperationStatus.Successfully

    End Function

    ''' <summary>
    ''' Reads the children of a ship component and stops on its end tag. The loop ends at the first
    ''' end tag named component, so each child reader must move the reader past any nested component
    ''' it reads, for example inside connections.
    ''' </summary>
    Private Function Helper_Read_Ship(ByVal reader As XmlTextReader, ByVal ship As xml_node) As OperationStatus

        Try

            With reader

                ' A self-closing component has no children, and the reader stays on it.
                If .IsEmptyElement Then
                    Return OperationStatus.Successfully
                End If

                ' Moves from the component start tag to its first child.
                .Read()

                Do

                    If .IsStartElement Then

                        ' Each sub-reader's result only stops this loop on HasError; any other
                        ' status is ignored and reading goes on.
                        Select Case .Name
                            Case "weapongroups"
                                Dim result As OperationStatus = Helper_Read_Ship_Weapongroups(reader, ship)
                                If result = OperationStatus.HasError Then
                                    Return result
                                End If
                            Case "modification"
                                Dim result As OperationStatus = Helper_Read_Ship_Modifications(reader, ship)
                                If result = OperationStatus.HasError Then
                                    Return result
                                End If

                            Case "shields"
                                Dim result As OperationStatus = Helper_Read_Ship_Shields(reader, ship)
                                If result = OperationStatus.HasError Then
                                    Return result
                                End If

                            Case "offset"
                                Dim result As OperationStatus = Helper_Read_Offset(reader, ship)
                                If result = OperationStatus.HasError Then
                                    Return result
                                End If

                            Case "hull"
                                If .GetAttribute("value") IsNot Nothing Then
                                    ' Val takes the leading number of the text and gives 0 when
                                    ' the text does not start with one.
                                    ship.Item("hull") = Val(.GetAttribute("value"))
                                End If

                            Case "source", "original"
                                Dim job As String = .GetAttribute("job")
                                Dim class1 As String = .GetAttribute("class")
                                Dim sector As String = .GetAttribute("sector")
                                ' Only sources with class "job" and a job attribute are kept; a
                                ' source with any other class is dropped.
                                If class1 = "job" AndAlso job IsNot Nothing Then
                                    Dim sch As New xml_node("source")
                                    sch.Item("job") = job
                                    If sector IsNot Nothing Then
                                        sch.Item("sector") = Helper_Get_ID(sector)
                                    End If
                                    ship.Nodes.Add(sch)
                                End If

                            Case "orders"
                                Dim result As OperationStatus = Helper_Read_Ship_Orders(reader, ship)
                                If result = OperationStatus.HasError Then
                                    Return result
                                End If

                            Case "software"
                                Dim wares As String = .GetAttribute("wares")
                                If wares IsNot Nothing Then
                                    Dim swn As New xml_node("software")
                                    swn.Item("wares") = wares
                                    ship.Nodes.Add(swn)
                                End If

                            Case "people"
                                Dim result As OperationStatus = Helper_Read_People(reader, ship)
                                If result = OperationStatus.HasError Then
                                    Return result
                                End If

                            Case "control"
                                Dim result As OperationStatus = Helper_Read_Control(reader, ship)
                                If result = OperationStatus.HasError Then
                                    Return result
                                End If

                            Case "ammunition"
                                Dim result As OperationStatus = Helper_Read_Ammunition(reader, ship)
                                If result = OperationStatus.HasError Then
                                    Return result
                                End If

                            Case "connections"
                                ' Connections are read with the ship as both owner and parent,
                                ' under a "ship:" name built from the ship's id.
                                Dim fullname As String = "ship:" & ship.Item("id")
                                Dim result As OperationStatus = Read_Connections(reader, ship, False, fullname, ship, Nothing)
                                If result = OperationStatus.HasError Then
                                    Return result
                                End If

                            Case "subordinates"
                                Dim result As OperationStatus = Helper_Read_Subordinates(reader, ship)
                                If result = OperationStatus.HasError Then
                                    Return result
                                End If

                            Case "fleet"
                                Dim name As String = .GetAttribute("name")
                                If name IsNot Nothing Then
                                    ship.Item("fleetname") = name
                                End If

                            Case "subordinate"
                                Dim group As String = .GetAttribute("group")
                                If group IsNot Nothing Then
                                    ' Each subordinate element with a group adds its own node. The
                                    ' ship is registered in mSubordinatedShips, keyed by its id,
                                    ' at this point, before its remaining children are read.
                                    Dim old As Object = ship.Item("subordinate")
                                    Dim n As New xml_node("subordinate")
                                    n.Item("group") = group
                                    ship.Nodes.Add(n)
                                    SyncLock mSyncLock
                                        mSubordinatedShips.Add(ship, ship.Item("id"))
                                    End SyncLock
                                End If

                            Case Else
                                ' Unknown elements with content are skipped whole. Skip already
                                ' lands on the next node, so Continue Do bypasses the Read at the
                                ' loop end. Empty unknown elements fall through to that Read.
                                If Not .IsEmptyElement Then
                                    .Skip()
                                    Continue Do
                                End If

                        End Select

                    End If

                    ' The reader is not advanced off a component node, so the loop condition can
                    ' see the closing tag.
                    If Not .Name = "component" Then
                        .Read()
                    End If
                Loop Until .Name = "component" And .IsStartElement = False

            End With

        Catch ex As Exception
            Return OperationStatus.HasError
        End Try

        Return OperationStatus.Successfully

    End Function

    ''' <summary>
    ''' Builds a weapongroups node with one child per primary or secondary element. Each child holds
    ''' group nodes keyed "0", "1", ... in document order, and each group holds weapon nodes keyed
    ''' by their id. The reader ends on the weapongroups end tag, and a self-closing weapongroups
    ''' adds nothing.
    ''' </summary>
    Private Function Helper_Read_Ship_Weapongroups(ByVal reader As XmlTextReader, ByVal ship As xml_node) As OperationStatus

        Dim weapongroups As New xml_node("weapongroups")
        Dim weaponselection As xml_node = Nothing

        Try

            With reader
                If Not .IsEmptyElement Then
                    .Read()
                    Do
                        If .IsStartElement Then

                            If .Name = "primary" Or .Name = "secondary" Then

                                Dim name As String = .Name
                                Dim active As String = .GetAttribute("active")

                                weaponselection = New xml_node(name)
                                If active IsNot Nothing Then
                                    weaponselection.Item("active") = active
                                End If

                                ' count is both the group's id and its key, and the active
                                ' attribute is matched against this key in Read_Class_Ship.
                                Dim count As Integer = 0

                                If Not .IsEmptyElement Then
                                    .Read()

                                    Do

                                        If .Name = "entry" Then

                                            Dim n As New xml_node("group")
                                            n.Item("id") = count

                                            ' A self-closing entry still gives an empty group, so
                                            ' the indices of later entries stay aligned with their
                                            ' position.
                                            If Not .IsEmptyElement Then
                                                .Read()
                                                Do

                                                    If .Name = "weapon" Then

                                                        Dim wid As String = Helper_Get_ID(.GetAttribute("id"))
                                                        ' Weapons without an id are ignored.
                                                        If wid IsNot Nothing Then
                                                            Dim w As New xml_node("weapon")
                                                            w.Item("id") = wid
                                                            n.Nodes.Add(w, wid)
                                                        End If

                                                    ' Other elements with content are skipped whole, and
                                                    ' Continue Do avoids a second Read after Skip.
                                                    ElseIf .NodeType = XmlNodeType.Element AndAlso Not .IsEmptyElement Then
                                                        .Skip()
                                                        Continue Do
                                                    End If

                                                    If Not .Name = "entry" Then
                                                        .Read()
                                                    End If

                                                Loop Until .Name = "entry"
                                            End If

                                            weaponselection.Nodes.Add(n, count.ToString())
                                            count = count + 1

                                        End If

                                        ' The loop over entries ends on the end tag with the same
                                        ' name as the selection. A self-closing selection is still
                                        ' added, with no groups.
                                        If Not .Name = name Then
                                            .Read()
                                        End If

                                    Loop Until .Name = name

                                End If
                                weapongroups.Nodes.Add(weaponselection, name)

                            Else

                                If Not .IsEmptyElement Then
                                    .Skip()
                                    Continue Do
                                End If

                            End If

                        End If
                        If Not .Name = "weapongroups" Then
                            .Read()
                        End If
                    Loop Until .Name = "weapongroups" And .IsStartElement = False

                    ' Attached only when at least one primary or secondary was found, so otherwise
                    ' Read_Class_Ship sees no weapongroups node.
                    If weapongroups.Nodes.Count > 0 Then
                        ship.Nodes.Add(weapongroups)
                    End If

                End If


            End With

        Catch ex As Exception
            Return OperationStatus.HasError
        End Try

        Return OperationStatus.Successfully

    End Function

#End Region


    ''' <summary>
    ''' Reads log entries until the reader reaches a node named entries and keeps a running money
    ''' summary for each station. Entries are taken in document order. Each change is measured
    ''' against the value of the previous entry processed for the same station, whatever that
    ''' entry's type.
    ''' </summary>
    Private Function Read_Economylog_Money_NonCondensed(reader As Xml.XmlTextReader, gameTime As Double) As OperationStatus
        ' Entries whose time is at or after gameTime - 3600 count as recent; for example, gameTime
        ' 10000 gives a cutoff of 6400.
        Dim gameTime24 As Double = gameTime - 3600
        Try
            With reader
                .Read()
                Do
                    If .IsStartElement Then
                        If .Name = "log" Then
                            Dim type = .GetAttribute("type")
                            Dim stationid = Helper_Get_ID(.GetAttribute("owner"))
                            ' Entries are skipped when they lack a type or owner, when the station
                            ' is not in mStationWithBuildmodules, or when the station is not
                            ' player-owned. Each skip reads once and goes straight to the loop
                            ' condition.
                            If type Is Nothing Or stationid Is Nothing Then
                                .Read()
                                Continue Do
                            End If
                            'check if station has buildmodules
                            If mStationWithBuildmodules.Contains(stationid) = False Then
                                .Read()
                                Continue Do
                            End If
                            Dim station = DirectCast(mStationWithBuildmodules(stationid), xml_node)
                            'check if station is player owned
                            If Not station("owner") = "player" Then
                                .Read()
                                Continue Do
                            End If
                            'check if "economylog" exists
                            If station("economylog") Is Nothing Then
                                station.Nodes.Add(New xml_node("economylog"))
                            End If
                            'check if "economylog.money" exists
                            If station("economylog.money") Is Nothing Then
                                ' A value of -1 means no reading has been seen yet, so the first
                                ' entry for a station only sets the baseline.
                                Dim moneyNode = New xml_node("money")
                                moneyNode("trade") = 0
                                moneyNode("transfer") = 0
                                moneyNode("total") = 0
                                moneyNode("value") = -1
                                station("economylog").Nodes.Add(moneyNode)
                            End If
                            'get "economylog.money" node
                            Dim economyMoneyNode = DirectCast(station("economylog.money"), xml_node)
                            'get changes
                            Dim time2 = Val(.GetAttribute("t2"))
                            Dim v2 = CLng(Val(.GetAttribute("v2")))
                            ' The t2/v2 pair is used first; if either parses to 0, the time and v
                            ' attributes are used instead.
                            If time2 = 0 Or v2 = 0 Then
                                time2 = Val(.GetAttribute("time"))
                                v2 = CLng(Val(.GetAttribute("v")))
                            End If
                            Dim is24 As Boolean
                            If time2 >= gameTime24 Then
                                is24 = True
                            Else
                                is24 = False
                            End If
                            ' Only the type "transfer" goes to transfer; every other type, not
                            ' just trade, is added to trade.
                            If type = "transfer" Then
                                'update transfer
                                If is24 And Not economyMoneyNode("value") = -1 Then
                                    ' For example, a stored value of 1000 and a recent entry with
                                    ' v2 1500 raise the chosen counter and total by 500 each, and
                                    ' value becomes 1500. For an entry outside the window only
                                    ' value is updated.
                                    Dim change As Long = v2 - economyMoneyNode("value")
                                    economyMoneyNode("transfer") += change
                                    economyMoneyNode("total") += change
                                End If
                            Else
                                'update trade and money
                                If is24 And Not economyMoneyNode("value") = -1 Then
                                    Dim change As Long = v2 - economyMoneyNode("value")
                                    economyMoneyNode("trade") += change
                                    economyMoneyNode("total") += change
                                End If
                            End If

                            'update value
                            economyMoneyNode("value") = v2
                        End If
                    End If
                    ' Each processed entry advances the reader once. The loop stops on any node
                    ' named entries, whether it is a start or an end tag.
                    .Read()
                Loop Until .Name = "entries"
            End With
        Catch ex As Exception
            Return OperationStatus.HasError
        End Try

        Return OperationStatus.Successfully
    End Function

    ''' <summary>
    ''' Returns the cargo log node for wareId under the station's economylog.cargo, creating it with
    ''' zeroed counters on first use and keying it by the ware id. The economylog.cargo node must
    ''' already exist; this method does not create it.
    ''' </summary>
    Private Function GetStationEconomyLogWare(station As xml_node, wareId As String) As xml_node
        If Not station("economylog.cargo").Nodes.Contains(wareId) Then
            Dim wareNode = New xml_node("log")
            wareNode("ware") = wareId
            wareNode("production") = 0 'production + refine
            wareNode("trade") = 0
            wareNode("construction") = 0
            wareNode("total") = 0
            wareNode("amount") = 0
            ' As for the money node, the starting value is -1, before any reading is taken.
            wareNode("value") = -1
            station("economylog.cargo").Nodes.Add(wareNode, wareId)
        End If
        Return DirectCast(station("economylog.cargo").Nodes(wareId), xml_node)
    End Function

    ''' <summary>
    ''' Calls StationAddToBalanceEconomylog with True for each station with build modules and always
    ''' returns Successfully. There is no Try here, so an exception from the call reaches the caller
    ''' instead of becoming HasError.
    ''' </summary>
    Private Function CalculateStationWithBuildmodules_By_Cargo_Log() As OperationStatus
        For Each station As xml_node In mStationWithBuildmodules
            Call StationAddToBalanceEconomylog(station, True)
        Next
        Return OperationStatus.Successfully
    End Function

End Class
