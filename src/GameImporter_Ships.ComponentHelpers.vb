' Helpers of the ship and station importer that turn streamed save-game XML child elements into
' xml_node data on the component being built. The read helpers take the reader positioned on a
' child element plus the node it belongs to, choose by the parent's class whether to keep or skip
' the content, and return HasError instead of letting an exception escape; most of them consume
' the element up to its end tag. Ammunition and supplies both go through Helper_Set_Units, so one
' units item per macro gathers a stock amount and an order. Station initialisation and subordinate
' reading write to shared collections under mSyncLock, because stations may be handed to an
' updater pool rather than updated at once.
Imports System.Xml

Partial Friend Class GameImporter_Ships

#Region "Members"

    ''' <summary>
    ''' Owner values keyed by station id, added together with the station entry in
    ''' mStationWithBuildmodules whenever a station has build modules; written only under mSyncLock.
    ''' </summary>
    Private mStationWithBuildmodulesRefs As Collection
    ''' <summary>
    ''' Components with at least one subordinate group, keyed by their id, filled by
    ''' Helper_Read_Subordinates under mSyncLock.
    ''' </summary>
    Private mSubordinateTargets As Collection

#End Region

#Region "Methods"

    ''' <summary>
    ''' Copies the wares of a storage's cargo element into a "wares" child of parent; for any other
    ''' parent the cargo content is read past without being kept. In both cases the reader ends on
    ''' the closing cargo tag.
    ''' </summary>
    Private Function Helper_Read_Cargo(reader As XmlTextReader, parent As xml_node) As main.OperationStatus
        Try

            Dim xnode As xml_node
            Dim wareId As String
            Dim wareAmount As Integer
            With reader

                'Cargo node is empty when ship is just launching
                If parent("class") = "storage" Or parent.Name = "storage" Then
                    ''read wares list
                    .Read()
                    Do
                        If .IsStartElement Then
                            Select Case .Name
                                Case "ware"
                                    wareId = .GetAttribute("ware")
                                    wareAmount = Val(.GetAttribute("amount"))
                                    ' Val yields 0 for a missing or non-numeric amount, so such a
                                    ' ware is stored with amount 1 rather than dropped; an amount
                                    ' of "12" stays 12.
                                    If wareAmount = 0 Then wareAmount = 1
                                    If wareId IsNot Nothing And wareAmount <> 0 Then
                                        xnode = New xml_node("ware")
                                        ' Ware ids are stored lower-cased, so "Energycells" and
                                        ' "energycells" end up as the same id.
                                        xnode("id") = wareId.ToLower
                                        xnode("amount") = wareAmount
                                        ' The wares container is created lazily on the first ware,
                                        ' so a storage whose cargo holds no ware elements gets no
                                        ' wares node at all.
                                        If parent("wares") Is Nothing Then parent.Nodes.Add(New xml_node("wares"))
                                        parent("wares").Nodes.Add(xnode)
                                    End If


                            End Select
                        End If
                        ' Advancing here also moves past end tags, which is how the loop
                        ' eventually reaches the closing cargo element that stops it.
                        .Read()
                    Loop Until .Name = "cargo" And Not .IsStartElement
                Else
                    'skip wares list if exists
                    .Read()
                    ' The first Read above leaves the start tag; this loop then discards every
                    ' node until the closing cargo tag.
                    Do
                        .Read()
                    Loop Until .Name = "cargo" And Not .IsStartElement
                End If
            End With

        Catch ex As Exception
            Return main.OperationStatus.HasError
        End Try
        Return main.OperationStatus.Successfully
    End Function


    ''' <summary>
    ''' Puts a station's connections into the order given by its sequence child, records stations
    ''' with build modules, drops the sequence, and then either updates the station at once or
    ''' queues it for the updater pool.
    ''' </summary>
    Private Function Helper_Init_Station(station As xml_node) As main.OperationStatus
        Try

            Dim sortedList As SortedList(Of Integer, xml_node)
            Dim sequence As Collection
            Dim node As xml_node
            Dim connId As Integer
            Dim hasBuildmodules As Boolean
            ' Reordering needs both the sequence and a non-empty connections list; otherwise the
            ' connections keep their file order.
            If station("sequence") IsNot Nothing And station("connections").Nodes.Count > 0 Then
                'sort all connections in "index" order
                sortedList = New SortedList(Of Integer, xml_node)
                sequence = station("sequence").Nodes
                For Each node In station("connections").Nodes
                    ' Each connection's id is looked up as a string key in the sequence collection
                    ' to get its index; a connection with no sequence entry makes the lookup
                    ' throw, and the method then returns HasError.
                    connId = sequence(CStr(node("id")))("index")
                    ' Indexes must be unique, because SortedList.Add throws on a duplicate key.
                    ' For indexes 2, 0, 1 the connections are re-added in the order 0, 1, 2.
                    sortedList.Add(connId, node)
                Next

                'add the sorted elements back and remove the id attribute
                station("connections").Nodes.Clear()
                For Each kvp In sortedList
                    With kvp.Value
                        ' The id attribute is removed once it has served as the sequence key; the
                        ' connection's position in the list now carries the order.
                        .Attributes.Remove("id")
                        station("connections").Nodes.Add(kvp.Value)
                    End With
                Next

            End If

            ' This is checked before the sequence is removed and before any update, and its result
            ' drives both the registration below and the flag set for pooled updates.
            hasBuildmodules = module_Station.StationHasBuildmodules(station)
            If hasBuildmodules Then
                ' Both collections are keyed by station id, so a second station with the same id
                ' makes Add throw and the method return HasError.
                SyncLock mSyncLock
                    mStationWithBuildmodules.Add(station, station("id"))
                    mStationWithBuildmodulesRefs.Add(station("owner"), station("id"))
                End SyncLock
            End If
            'remove the connections sequence at once it is no longer proper (later on the connections index will change). Used IDs (pre/post update) will be used for connected modules/constructions
            station.RemoveSubNodes("sequence")

            ' With no worker threads the station is updated synchronously here; otherwise it is
            ' queued, and the build-module result is stored on the node itself so it travels with
            ' the station into the pool.
            If mThreadsCount = 0 Then
                module_Station.StationUpdate(station, False, True, True)
            Else
                If hasBuildmodules Then station("hasBuildmodules") = True
                StationUpdaterPoolAdd(station)
            End If


        Catch ex As Exception
            Return main.OperationStatus.HasError
        End Try
        Return main.OperationStatus.Successfully
    End Function

    ''' <summary>
    ''' Keeps the stocked ammunition of stations and ship-class components as units items; for other
    ''' parents the element is read past. Only "available" children are examined, and the reader
    ''' ends on the closing ammunition tag.
    ''' </summary>
    Private Function Helper_Read_Ammunition(reader As XmlTextReader, parent As xml_node) As main.OperationStatus
        Try

            Dim macro As String
            Dim amount As Long, order As Long
            With reader


                'this node locates inside stations and station modules
                If parent("class") = "station" Or parent("class").Contains("ship_") Then

                    'look for: available, orders
                    .Read()
                    Do
                        If .IsStartElement Then
                            Select Case .Name
                                Case "available"
                                    'look for:  item[macro,amount>0]
                                    If Not .IsEmptyElement Then
                                        ' Steps inside "available"; each item's macro and amount
                                        ' become a units entry, and the inner loop stops on the
                                        ' closing "available" tag.
                                        .Read()
                                        Do
                                            If .IsStartElement Then
                                                Select Case .Name
                                                    Case "item"
                                                        macro = .GetAttribute("macro")
                                                        amount = Val(.GetAttribute("amount"))
                                                        Helper_Set_Units(parent, macro, amount, 0)
                                                End Select
                                            End If
                                            .Read()
                                        Loop Until .Name = "available"
                                    End If
                                Case Else
                                    ' Skip already moves to the node after this element, so
                                    ' Continue Do bypasses the Read at the bottom, which would
                                    ' otherwise jump over a sibling. Empty elements are not
                                    ' skipped and fall through to that Read instead.
                                    If Not .IsEmptyElement Then
                                        .Skip()
                                        Continue Do
                                    End If
                            End Select
                        End If
                        .Read()
                    Loop Until .Name = "ammunition" And Not .IsStartElement

                Else
                    ''skip data nodes
                    .Read()
                    Do
                        .Read()
                    Loop Until .Name = "ammunition" And Not .IsStartElement
                End If
            End With

        Catch ex As Exception
            Return main.OperationStatus.HasError
        End Try
        Return main.OperationStatus.Successfully
    End Function

    ''' <summary>
    ''' Turns a station's supply orders into the order value of units items keyed by macro;
    ''' non-station parents have the element read past. The reader ends on the closing supplies tag.
    ''' </summary>
    Private Function Helper_Read_Supplies(reader As XmlTextReader, parent As xml_node) As main.OperationStatus
        Try

            Dim ware As String
            Dim amount As Long
            Dim macro As String
            With reader


                'this node locates inside stations and station modules
                If parent("class") = "station" Then

                    'look for: available, orders
                    .Read()
                    Do
                        If .IsStartElement Then
                            Select Case .Name
                                Case "orders"

                                    If Not .IsEmptyElement Then
                                        'look for:  ware[ware,amount]
                                        .Read()
                                        Do
                                            If .IsStartElement Then
                                                Select Case .Name
                                                    Case "ware"
                                                        ware = .GetAttribute("ware")
                                                        macro = Nothing
                                                        SyncLock mSyncLock
                                                            If ware IsNot Nothing Then
                                                                ' The ware id is mapped to its component macro
                                                                ' through the shared ware table, which is read under
                                                                ' mSyncLock; an unknown ware leaves macro as
                                                                ' Nothing.
                                                                If module_ware.Wares.Contains(ware) Then macro = module_ware.Wares(ware)("component.ref")
                                                            End If
                                                        End SyncLock
                                                        amount = Val(.GetAttribute("amount"))
                                                        ' The amount is passed as the order argument with a
                                                        ' stock amount of 0, so only the item's order is
                                                        ' set. A Nothing macro is ignored inside
                                                        ' Helper_Set_Units.
                                                        Helper_Set_Units(parent, macro, 0, amount)
                                                End Select
                                            End If
                                            .Read()
                                        Loop Until .Name = "orders"

                                    End If

                                Case Else
                                    If Not .IsEmptyElement Then
                                        .Skip()
                                        Continue Do
                                    End If
                            End Select
                        End If
                        .Read()
                    Loop Until .Name = "supplies" And Not .IsStartElement
                Else
                    ''skip data nodes
                    .Read()
                    Do
                        .Read()
                    Loop Until .Name = "supplies" And Not .IsStartElement

                End If
            End With

        Catch ex As Exception
            Return main.OperationStatus.HasError
        End Try
        Return main.OperationStatus.Successfully
    End Function

    ''' <summary>
    ''' Finds or creates the units item for a macro and sets its stock amount and order, each only
    ''' when positive. If ammunition stores macro M with amount 5 and supplies later give M an order
    ''' of 3, the single item ends with amount 5 and order 3.
    ''' </summary>
    Private Sub Helper_Set_Units(parent As xml_node, macro As String, amount As Long, order As Long)
        If macro Is Nothing Then Return
        If parent("units") Is Nothing Then parent.Nodes.Add(New xml_node("units"))
        Dim xnode As xml_node
        'look for a node with same macro
        xnode = Nothing
        ' This is a linear search over the units list, so the cost grows with the number of
        ' distinct macros on the component.
        For Each node As xml_node In parent("units").Nodes
            ' Only an existing item with the same macro is reused. The first match wins.
            If node("macro") = macro Then
                xnode = node
                Exit For
            End If
        Next
        If xnode Is Nothing Then
            xnode = New xml_node("item")
            xnode("macro") = macro
            parent("units").Nodes.Add(xnode)
        End If
        ' A zero or negative value neither overwrites nor creates the attribute. The item itself
        ' is still created even when both values are zero.
        If amount > 0 Then xnode("amount") = amount
        If order > 0 Then xnode("order") = order
    End Sub

    ''' <summary>
    ''' Reads account attributes straight from the current element without moving the reader, so the
    ''' caller remains responsible for its position.
    ''' </summary>
    Private Function Helper_Read_Account(reader As XmlTextReader, parent As xml_node) As main.OperationStatus
        Try

            Dim xnode As xml_node
            With reader
                'account data can be found on stations and build storages
                Select Case parent("class")
                    ' Missing attributes become 0 through Val. Each call adds another account
                    ' node, and nothing removes an earlier one.
                    Case "station"
                        'create account node and transfer attributes
                        xnode = New xml_node("account")
                        xnode("min") = Val(.GetAttribute("min"))
                        xnode("max") = Val(.GetAttribute("max"))
                        xnode("amount") = Val(.GetAttribute("amount"))
                        'read account own value that defines amount used for buildqueue
                        xnode("own") = Val(.GetAttribute("own"))
                        parent.Nodes.Add(xnode)
                    ' Build storages keep only amount and own; any other class gets no account
                    ' node.
                    Case "buildstorage"
                        'create account node and transfer attributes
                        xnode = New xml_node("account")
                        xnode("amount") = Val(.GetAttribute("amount"))
                        xnode("own") = Val(.GetAttribute("own"))
                        parent.Nodes.Add(xnode)
                End Select

            End With

        Catch ex As Exception
            Return main.OperationStatus.HasError
        End Try
        Return main.OperationStatus.Successfully
    End Function

    ''' <summary>
    ''' Marks parent as destroyed if any element inside events carries event="killcheck"; the loop
    ''' ends on the closing events tag.
    ''' </summary>
    Private Function Helper_Read_Events(reader As XmlTextReader, parent As xml_node) As main.OperationStatus
        Try

            Dim level As Single
            With reader
                If Not .IsEmptyElement Then
                    .Read()
                    Do
                        If .IsStartElement Then
                            ' Every start element is tested, whatever its name, so a killcheck on
                            ' a nested element counts as well.
                            If .GetAttribute("event") = "killcheck" Then parent("destroyed") = True
                        End If
                        .Read()
                    Loop Until .Name = "events"
                End If

            End With

        Catch ex As Exception
            Return main.OperationStatus.HasError
        End Try
        Return main.OperationStatus.Successfully
    End Function

    ''' <summary>
    ''' Copies the descriptive attributes of planet and moon elements onto the matching planet or
    ''' moon node already stored under the cluster's system properties; the loop ends on the closing
    ''' system tag.
    ''' </summary>
    Private Function Helper_Read_System(reader As XmlTextReader, parent As xml_node) As main.OperationStatus
        Try

            Dim part As String
            Dim xnode As xml_node
            With reader
                If Not .IsEmptyElement Then
                    .Read()
                    Do
                        If .IsStartElement Then
                            Select Case .Name
                                Case "planet", "moon"
                                    part = .GetAttribute("part")
                                    ' Elements whose part matches no stored planet or moon are
                                    ' ignored. Missing attributes are copied as returned by
                                    ' GetAttribute, so an existing value can be overwritten by an
                                    ' empty one.
                                    xnode = Get_Cluster_System_Part(parent, part)
                                    If xnode IsNot Nothing Then
                                        xnode("name") = .GetAttribute("name")
                                        xnode("geology") = .GetAttribute("geology")
                                        xnode("atmosphere") = .GetAttribute("atmosphere")
                                        xnode("population") = .GetAttribute("population")
                                        xnode("maxpopulation") = .GetAttribute("maxpopulation")
                                        xnode("settlements") = .GetAttribute("settlements")
                                        xnode("atmopart") = .GetAttribute("atmopart")
                                        xnode("class") = .GetAttribute("class")
                                    End If
                            End Select
                        End If
                        .Read()
                    Loop Until .Name = "system"
                End If

            End With


        Catch ex As Exception
            Return main.OperationStatus.HasError
        End Try
        Return main.OperationStatus.Successfully
    End Function

    ''' <summary>
    ''' Returns the planet or moon node whose part equals the given part, or Nothing for a missing
    ''' cluster, a missing or empty part, or no system properties.
    ''' </summary>
    Private Function Get_Cluster_System_Part(cluster As xml_node, part As String) As xml_node
        If cluster Is Nothing Or part Is Nothing Then Return Nothing
        If part.Length = 0 Then Return Nothing
        If cluster("properties.system") Is Nothing Then Return Nothing

        Dim xnode As xml_node = cluster("properties.system")

        'find planet part
        If xnode("planets") IsNot Nothing Then
            ' The search goes depth-first: each planet is checked first, then its moons, and only
            ' then the next planet. The first match is returned.
            For Each p As xml_node In xnode("planets").Nodes
                If p("part") = part Then
                    Return p
                Else
                    'find its moons parts
                    If p("moons") IsNot Nothing Then
                        For Each m As xml_node In p("moons").Nodes
                            If m("part") = part Then
                                Return m
                            End If
                        Next
                    End If
                End If
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Replaces whatever offset parent has with a single position at 0, 0, 0; clearing first
    ''' discards any other children the offset held.
    ''' </summary>
    Private Sub Helper_Set_Default_Offset(parent As xml_node)
        If parent IsNot Nothing Then
            If parent("offset") Is Nothing Then parent.Nodes.Add(New xml_node("offset"))
            parent("offset").Nodes.Clear()
            parent("offset").Nodes.Add(New xml_node("position"))
            ' The dotted paths address the position child created just above, so it has to exist
            ' before these assignments.
            parent("offset.position.x") = 0
            parent("offset.position.y") = 0
            parent("offset.position.z") = 0
        End If
    End Sub

    ''' <summary>
    ''' Collects subordinate groups of stations, spacesuits and ship-class components into a
    ''' "subordinates" child keyed by group index, and registers owners that have at least one group
    ''' in mSubordinateTargets.
    ''' </summary>
    Private Function Helper_Read_Subordinates(reader As XmlTextReader, parent As xml_node) As main.OperationStatus
        Try

            Dim id As String
            Dim groupid As String
            Dim groupassignment As String
            Dim xnode As xml_node
            With reader
                ' This Read runs before the class test, so both branches start from the node after
                ' the subordinates start tag.
                .Read()
                'groups are "station", "shipyard", spacesuit
                If parent("class") = "station" Or parent("class") = "spacesuit" Or parent("class").Contains("ship_") Then
                    id = parent("id")
                    Do
                        If .IsStartElement Then
                            Select Case .Name
                                Case "group"
                                    groupid = .GetAttribute("index")
                                    ' The attribute name is spelled "assignmment" both when read
                                    ' and when stored, so the two spellings have to stay the same.
                                    groupassignment = .GetAttribute("assignmment")
                                    If groupid IsNot Nothing And groupassignment IsNot Nothing Then
                                        xnode = New xml_node("group")
                                        xnode("index") = groupid
                                        xnode("assignmment") = groupassignment
                                        If parent("subordinates") Is Nothing Then parent.Nodes.Add(New xml_node("subordinates"))
                                        ' Groups are keyed by their index, so a repeated index
                                        ' makes Add throw and the method return HasError.
                                        parent("subordinates").Nodes.Add(xnode, groupid)
                                    End If
                                    If Not .IsEmptyElement Then
                                        .Skip()
                                        Continue Do
                                    End If
                            End Select
                        End If
                        ' No Read is done on a node named subordinates, because after a Skip the
                        ' reader may already sit on its closing tag, and reading on would carry it
                        ' past the tag the loop condition is waiting for.
                        If .Name = "subordinates" Then
                        Else
                            .Read()
                        End If
                    Loop Until .Name = "subordinates" And Not .IsStartElement

                    'add this station to temporary collection of station with subordinates plans which are not currently in the target list
                    If parent("subordinates") IsNot Nothing AndAlso Not parent("subordinates").Nodes.Count = 0 Then
                        SyncLock mSyncLock
                            ' Keyed by the owner's id, so the same id registered twice throws and
                            ' produces HasError.
                            mSubordinateTargets.Add(parent, id)
                        End SyncLock
                    Else
                        parent.RemoveSubNodes("subordinates")
                    End If
                Else
                    ' For other classes the reader skips from the node it reached after the first
                    ' Read.
                    .Skip()
                End If
            End With


        Catch ex As Exception
            Return main.OperationStatus.HasError
        End Try
        Return main.OperationStatus.Successfully
    End Function

    ''' <summary>
    ''' Stores the lower-cased build method attribute on station parents and ignores it for every
    ''' other class.
    ''' </summary>
    Private Function Helper_Read_Build(reader As XmlTextReader, parent As xml_node) As main.OperationStatus
        Try

            Dim method As String
            With reader
                method = .GetAttribute("method")
                If method IsNot Nothing Then
                    Select Case parent("class")
                        Case "station"
                            parent("build_method") = method.ToLower
                    End Select
                End If
                ' Content is skipped only for non-empty elements; for an empty element the reader
                ' stays where it is.
                If Not .IsEmptyElement Then .Skip()
            End With

        Catch ex As Exception
            Return main.OperationStatus.HasError
        End Try
        Return main.OperationStatus.Successfully
    End Function

    ''' <summary>
    ''' Clears the temporary "imported" marker from the galaxy's cluster connections, marks every
    ''' connection that was not imported as hidden, and removes the map child.
    ''' </summary>
    Private Sub Helper_Update_Imported_Galaxy(galaxy As xml_node)
        'os the main "map" node this information is no longer needed once embedded in clusters connections
        If galaxy Is Nothing Then Return
        If galaxy("connections.clusters") Is Nothing Then Return
        Dim importedConnections As Integer
        Dim unknownConnections As Integer
        importedConnections = 0
        unknownConnections = 0
        For Each cluster As xml_node In galaxy("connections.clusters").Nodes
            ' A connection without a true imported flag goes to the else branch, so it stays in
            ' the list but ends up hidden.
            If cluster("imported") Then
                importedConnections += 1
                cluster.RemoveAttributes("imported")
            Else
                unknownConnections += 1
                cluster("hidden") = True
                cluster.RemoveAttributes("imported")
            End If
        Next
        ' The map child is removed only after the cluster connections have been processed.
        galaxy.RemoveSubNodes("map")
    End Sub

#End Region

End Class
