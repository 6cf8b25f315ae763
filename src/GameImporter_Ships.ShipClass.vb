Imports System.Collections.Concurrent
Imports System.Diagnostics.CodeAnalysis
Imports System.Linq
Imports System.Windows.Forms
Imports System.Xml

Partial Class GameImporter_Ships

    ' Sync-Lock for Asynchronous Operations

    ' Target Lists
    ''' <summary>
    ''' Ships read with a docking id are added here after their connection is forced to "dock" and
    ''' their dockedTo value is set; this happens in Read_Class_Ship.
    ''' </summary>
    Private mDockedShips As Collection
    ''' <summary>
    ''' Holds each ship that has a subordinate element with a group attribute, keyed by ship id. A
    ''' second such element for the same ship repeats the key, Collection.Add throws, and the read
    ''' fails with HasError.
    ''' </summary>
    Private mSubordinatedShips As Collection
    ''' <summary>
    ''' Holds control entries that have an id but no child nodes, each tagged with a "ship: " target
    ''' built from the owning ship's code.
    ''' </summary>
    Private mLostControl As Collection


    ' For Threaded Loading
    Private mShipsReaded As Integer
    ''' <summary>
    ''' Counts ships attached under a zone, cluster, sector or production parent. Every branch that
    ''' reaches the counting block sets load, so this counter rises together with mShipsReaded.
    ''' </summary>
    Private mShipsLoaded As Integer


    ''' <summary>
    ''' Builds one ship node from the reader's current component element and its children, then
    ''' files it. Under an xml_node parent it is attached by class and registered in mTargets and
    ''' the counters; under a Collection parent it is only added keyed by id. Returns HasError for a
    ''' missing parent, an unknown parent class or any exception, and passes on any non-success
    ''' status from Helper_Read_Ship. The parent is typed Object and used late-bound.
    ''' </summary>
    Private Function Read_Class_Ship(reader As XmlTextReader, parent As Object, log As Boolean, Optional connectedToId As String = Nothing) As OperationStatus
        Try
            With reader

                ' Create Ship
                '---------------------------------------------------------------------------------------------'
                Dim ship As New xml_node("ship")

                ' XmlReader.GetAttribute returns Nothing for a missing attribute, so class and
                ' macro are assigned even when absent, unlike the optional attributes below.
                ship("class") = .GetAttribute("class")
                ship("macro") = .GetAttribute("macro")
                Dim con As String = .GetAttribute("connection")
                If Not con Is Nothing Then ship("connection") = con

                ' Load Attributes
                Dim state As String = .GetAttribute("state")
                ' All attributes must be taken before Helper_Read_Ship runs, because that call
                ' moves the reader off this element and into its children.
                Dim code As String = .GetAttribute("code")
                Dim owner As String = .GetAttribute("owner")
                Dim cover As String = .GetAttribute("cover")
                ' The raw id goes through Helper_Get_ID. If the result is Nothing, no id attribute
                ' is set, and the Collection keys below receive Nothing.
                Dim id As String = Helper_Get_ID(.GetAttribute("id"))
                Dim name As String = .GetAttribute("name")

                ' The thruster comes as an attribute but is stored later as a child of
                ' connections, after the children have been read.
                Dim thruster As String = .GetAttribute("thruster")

                ' Check for Parent
                If parent Is Nothing Then Return OperationStatus.HasError


                ' Assign Parent
                If TypeOf (parent) Is xml_node Then ship("parent") = parent

                ' Set Attributes, if exist
                If Not state Is Nothing Then ship("state") = state
                If Not name Is Nothing Then ship("name") = name
                If Not code Is Nothing Then ship("code") = code
                If Not owner Is Nothing Then ship("owner") = owner
                If Not cover Is Nothing Then ship("cover") = cover
                If Not id Is Nothing Then ship("id") = id


                ' Read Ship
                Dim r1 As OperationStatus = Helper_Read_Ship(reader, ship)
                ' On any status other than Successfully, the ship is returned without being
                ' attached or registered anywhere.
                If r1 <> OperationStatus.Successfully Then Return r1

                ' Read Thruster, if exist
                If Not thruster Is Nothing Then

                    Dim t As New xml_node("thruster")
                    t("macro") = thruster

                    ' The connections container may not exist if the element had no connections
                    ' child, so it is created on demand.
                    If ship("connections") Is Nothing Then ship.Nodes.Add(New xml_node("connections"))
                    ship("connections").Nodes.add(t)

                End If

                ' Remove unnecessary subnodes
                If state = "wreck" Then
                    ' Wrecks keep only their basic attributes, hull, offset and source. This also
                    ' removes the connections node that the thruster was just added to, so a wreck
                    ' never keeps its thruster.
                    ship.RemoveSubNodes("software", "people", "shields", "units", "connections", "weapongroups", "subordinates", "modification", "control", "orders", "subordinate")
                End If

                ' Remove unnecessary Control Data
                If Not ship("control") Is Nothing Then

                    Dim nc As New xml_node("control")

                    ' After the wreck pruning, a control entry that has an id but no children is
                    ' queued in mLostControl, tagged with a target made from the ship code. For
                    ' example, code "ABC-123" gives "ship: ABC-123".
                    For Each c As xml_node In ship("control").Nodes
                        If Not c("id") Is Nothing Then
                            If c.Nodes.Count = 0 Then
                                c("target") = "ship: " & ship("code")
                                ' Reads may run on several threads, so every write to the shared
                                ' lists and counters goes through mSyncLock.
                                SyncLock mSyncLock
                                    Me.mLostControl.Add(c)
                                End SyncLock
                            End If
                        End If
                    Next

                End If

                ' Transform Weapongroups
                ' --------------------------------------------------------------------------------------'
                If Not ship("weapongroups") Is Nothing Then
                    If Not ship("connections") Is Nothing Then
                        ' Each primary or secondary node names its active group by the key written
                        ' in Helper_Read_Ship_Weapongroups, which is "0", "1" and so on in entry
                        ' order. For example, active="1" selects the second entry.
                        For Each g As xml_node In ship("weapongroups").Nodes

                            Dim type As String = g.Name
                            Dim active As String = g("active")

                            If Not active Is Nothing Then
                                If g.Nodes.Contains(active) Then
                                    For Each item As xml_node In g.Nodes(active).Nodes
                                        Dim id1 As String = item("id")
                                        Dim c As Boolean
                                        ' A weapon counts only if the connections collection holds
                                        ' a node under the same id. Weapons without an id, or with
                                        ' no matching connection, are skipped silently.
                                        If Not id1 Is Nothing Then c = ship("connections").Nodes.Contains(id1) Else c = False
                                        If c Then
                                            ' The matching connection is marked active="1". This
                                            ' is the only part of the weapon group data kept on
                                            ' the ship.
                                            CType(ship("connections").Nodes(id1), xml_node)("active") = "1"
                                        End If
                                    Next
                                End If
                            End If
                        Next
                    End If
                    ' The weapongroups node is always dropped once processed, even when there were
                    ' no connections to mark.
                    ship.RemoveSubNodes("weapongroups")
                End If


                ' Perform Assignments, if not drone
                ' -------------------------------------------------------------------------------'
                If Not connectedToId Is Nothing Then
                    ' A ship read inside a docking area always ends up with connection "dock",
                    ' whatever attribute it carried.
                    If Not ship("connection") = "dock" Then ship("connection") = "dock"
                    ship("dockedTo") = connectedToId
                    SyncLock mSyncLock
                        Me.mDockedShips.Add(ship)
                    End SyncLock
                End If


                ' Apply to Parent if Ship or Fleet
                If TypeOf (parent) Is xml_node Then

                    Dim load As Boolean = False

                    ' Only these parent classes are accepted. Any other class returns HasError
                    ' before the ship is registered or counted.
                    Select Case parent("class")

                        Case "zone"

                            If parent("connections") Is Nothing Then parent.Nodes.Add(New xml_node("connections"))
                            ' The parent's connections and ships containers are created on demand,
                            ' and the ship goes into the ships list.
                            If parent("connections.ships") Is Nothing Then parent("connections").Nodes.Add(New xml_node("ships"))

                            ' A default offset is applied only when no offset child was read.
                            If ship("offset") Is Nothing Then Helper_Set_Default_Offset(ship)
                            parent("connections.ships").Nodes.add(ship)
                            load = True

                        Case "cluster", "sector"

                            If parent("connections") Is Nothing Then parent.Nodes.Add(New xml_node("connections"))
                            If parent("connections.ships") Is Nothing Then parent("connections").Nodes.Add(New xml_node("ships"))

                            If ship("offset") Is Nothing Then Helper_Set_Default_Offset(ship)
                            parent("connections.ships").Nodes.add(ship)
                            load = True

                        ' A production parent gets an offset and a count, but this method does not
                        ' add the ship to the parent's nodes.
                        Case "production"

                            If ship("offset") Is Nothing Then Helper_Set_Default_Offset(ship)
                            load = True

                        Case Else
                            Return OperationStatus.HasError

                    End Select

                    SyncLock mSyncLock
                        ' A repeated id makes Collection.Add throw, and the catch returns
                        ' HasError. For zone, cluster and sector parents, the ship is by then
                        ' already attached to its parent.
                        Me.mTargets.Add(ship, ship("id"))
                        mShipsReaded += 1
                        If load = True Then mShipsLoaded += 1
                    End SyncLock

                ElseIf TypeOf (parent) Is Collection Then

                    SyncLock mSyncLock
                        ' Ships collected into a Collection parent are not added to mTargets and
                        ' do not change either counter.
                        parent.add(ship, ship("id"))
                    End SyncLock


                End If

            End With

        Catch ex As Exception
            Return OperationStatus.HasError
        End Try
        Return OperationStatus.Successfully
    End Function

    ''' <summary>
    ''' Walks the children of the ship's component element until that element's end tag. It
    ''' dispatches each known child to a reader or copies it as a node, and skips unknown subtrees.
    ''' It returns HasError as soon as a sub-reader reports it or an exception is thrown.
    ''' </summary>
    Private Function Helper_Read_Ship(reader As XmlTextReader, ship As xml_node) As OperationStatus
        Try

            With reader

                ' Read Ship
                .Read()

                Do

                    ' XmlReader.IsStartElement first moves to content, so whitespace and comments
                    ' between children are passed over.
                    If .IsStartElement

                        Select Case .Name

                            Case "weapongroups"
                                Dim r1 As OperationStatus = Helper_Read_Ship_Weapongroups(reader, ship)
                                If r1 = OperationStatus.HasError Then Return r1
                            Case "modification"
                                Dim r1 As OperationStatus = Helper_Read_Ship_Modifications(reader, ship)
                                If r1 = OperationStatus.HasError Then Return r1
                            Case "shields"
                                Dim r1 As OperationStatus = Helper_Read_Ship_Shields(reader, ship)
                                If r1 = OperationStatus.HasError Then Return r1

                            Case "offset"
                                Dim r1 As OperationStatus = Helper_Read_Offset(reader, ship)
                                If r1 = OperationStatus.HasError Then Return r1

                            Case "hull"
                                Dim r1 As OperationStatus = Helper_Read_Hull(reader, ship)
                                If r1 = OperationStatus.HasError Then Return r1

                            Case "source", "original"
                                ' Both source and original map to a "source" node, so a ship with
                                ' both gets two.
                                Dim r1 As OperationStatus = Helper_Read_Source(reader, ship, False)
                                If r1 = OperationStatus.HasError Then Return r1

                            Case "orders"
                                Dim r1 As OperationStatus = Helper_Read_Ship_Orders(reader, ship)
                                If r1 = OperationStatus.HasError Then Return r1

                            Case "software"

                                Dim wares As String = .GetAttribute("wares")
                                If wares Is Nothing Then Exit Select
                                Dim n As New xml_node("software")
                                n("wares") = wares
                                ship.Nodes.add(n)

                            Case "people"
                                Dim r1 As OperationStatus = Helper_Read_People(reader, ship)
                                If r1 = OperationStatus.HasError Then Return r1

                            Case "control"
                                Dim r1 As OperationStatus = Helper_Read_Control(reader, ship)
                                If r1 = OperationStatus.HasError Then Return r1

                            Case "ammunition"
                                Dim r1 As OperationStatus = Helper_Read_Ammunition(reader, ship)
                                If r1 = OperationStatus.HasError Then Return r1

                            Case "connections"
                                ' Connections are read with a context string made from the ship
                                ' id. For example, id "abc" gives "ship:abc".
                                Dim connectedToId As String = "ship:" & ship("id")
                                Dim r2 As OperationStatus = Read_Connections(reader, ship, False, connectedToId, ship, Nothing)
                                If r2 = OperationStatus.HasError Then Return r2

                            Case "subordinates"

                                Dim r1 As OperationStatus = Helper_Read_Subordinates(reader, ship)
                                If r1 = OperationStatus.HasError Then Return r1

                            Case "fleet"
                                Dim fleetName As String = .GetAttribute("name")
                                ' Only the fleet name is kept, as a fleetname attribute; the rest
                                ' of the fleet element is not copied.
                                If Not fleetName Is Nothing Then ship("fleetname") = fleetName

                            Case "subordinate"

                                Dim group As String = .GetAttribute("group")
                                If group Is Nothing Then Exit Select

                                Dim subordinate As Object = ship("subordinate")
                                Dim node As New xml_node("subordinate")
                                ' Only the group attribute is copied. The ship is also registered
                                ' in mSubordinatedShips so it can be linked up later.
                                node("group") = group
                                ship.Nodes.add(node)
                                SyncLock mSyncLock
                                    Me.mSubordinatedShips.Add(ship, ship("id"))
                                End SyncLock

                            Case Else
                                ' Skip leaves the reader on the node after the unknown subtree, so
                                ' Continue Do avoids the extra Read at the loop bottom. Empty
                                ' unknown elements fall through to that Read instead.
                                If Not .IsEmptyElement Then
                                    .Skip()
                                    Continue Do
                                End If

                        End Select

                    End If

                    ' Iterate to next tag
                    If Not .Name = "component" Then .Read()

                Loop Until .Name = "component" And Not .IsStartElement

            End With

        Catch ex As Exception
            Return OperationStatus.HasError
        End Try
        Return OperationStatus.Successfully
    End Function

    ''' <summary>
    ''' Converts weapongroups into primary and secondary nodes. Each holds group nodes keyed "0",
    ''' "1" and so on in entry order, and each group holds weapon nodes keyed by id. An empty
    ''' weapongroups element, or one with no primary or secondary child, adds nothing to the ship.
    ''' </summary>
    Private Function Helper_Read_Ship_Weapongroups(reader As XmlTextReader, ship As xml_node) As OperationStatus

        Dim groups As New xml_node("weapongroups")
        ' Reused as the node for whichever primary or secondary element is being read; it does not
        ' refer to an active group.
        Dim active As xml_node = Nothing

        Try

            With reader

                ' Read Weapongroups
                If Not .IsEmptyElement Then

                    .Read()

                    Do

                        If .IsStartElement() Then

                            If .Name = "primary" Or .Name = "secondary" Then

                                ' Load Primary or Secondary Weapongroups
                                Dim type As String = .Name

                                ' Load active Group
                                Dim activeid As String = .GetAttribute("active")

                                ' Create Node
                                active = New xml_node(type)
                                If Not activeid Is Nothing Then active("active") = activeid

                                ' The entry counter restarts at zero for each primary or secondary
                                ' element, so keys are local to that type.
                                Dim id As Integer = 0

                                If Not .IsEmptyElement Then

                                    .Read()

                                    Do

                                        ' Only entry elements create groups. Other nodes inside
                                        ' primary or secondary are read past until the closing
                                        ' tag.
                                        If .Name = "entry" Then

                                            ' Create Group
                                            Dim g As New xml_node("group")
                                            g("id") = id

                                            ' An empty entry still produces a group and uses up a
                                            ' number. For example, <entry/> followed by an entry
                                            ' holding weapons gives groups "0" (empty) and "1".
                                            If Not .IsEmptyElement Then

                                                .Read()

                                                Do

                                                    If .Name = "weapon" Then

                                                        ' A weapon whose id resolves to Nothing is left out
                                                        ' of the group.
                                                        Dim weaponid As String = Helper_Get_ID(.GetAttribute("id"))

                                                        If Not weaponid Is Nothing Then

                                                            Dim n As New xml_node("weapon")
                                                            n("id") = weaponid
                                                            g.Nodes.add(n, weaponid)

                                                        End If

                                                    Else
                                                        If .NodeType = XmlNodeType.Element AndAlso System.Diagnostics.Debugger.IsAttached Then System.Diagnostics.Debugger.Break()
                                                    End If

                                                    If Not .Name = "entry" Then .Read()

                                                Loop Until .Name = "entry"

                                            End If


                                            ' The key is the counter as text, so the active
                                            ' attribute checked in Read_Class_Ship can find the
                                            ' group by string.
                                            active.Nodes.add(g, id.ToString)
                                            id += 1

                                        End If

                                        ' The loop ends on any node named like the current type,
                                        ' which here is the closing tag after the last entry.
                                        If Not .Name = type Then .Read()

                                    Loop Until .Name = type

                                End If


                                groups.Nodes.add(active, type)

                            Else
                                ' Children other than primary and secondary are skipped whole.
                                ' Continue Do avoids reading past the node that Skip already moved
                                ' to.
                                If Not .IsEmptyElement Then
                                    .Skip()
                                    Continue Do
                                End If

                            End If

                        End If

                        If Not .Name = "weapongroups" Then .Read()

                    Loop Until .Name = "weapongroups" And Not .IsStartElement

                    ' The node is attached only after the loop ends. An exception partway through
                    ' therefore leaves the ship without any weapongroups node.
                    If groups.Nodes.Count > 0 Then ship.Nodes.add(groups)

                End If

            End With

        Catch ex As Exception
            ' Any reader or collection exception is turned into HasError, and the caller then
            ' abandons the ship.
            Return OperationStatus.HasError
        End Try
        Return OperationStatus.Successfully

    End Function

End Class
