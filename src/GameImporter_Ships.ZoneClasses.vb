Partial Class GameImporter_Ships
    Private tempStationsDestoyedCount As Integer
    Private mCommanders As Collection
#Region "Zone"
    Private Function Read_Class_Zone(ByVal reader As Xml.XmlTextReader, ByVal parent As xml_node, ByVal log As Boolean, ByVal connection As String) As OperationStatus
        Try
            With reader
                ' The macro is lower-cased before it is compared with "tempzone" and the
                ' "_black_sector01_zone" pattern. A missing macro attribute makes ToLower throw,
                ' and the Catch below turns that into HasError.
                Dim tmacro As String = .GetAttribute("macro").ToLower
                Dim tcode As String = .GetAttribute("code")
                Dim tid As String
                tid = Helper_Get_ID(.GetAttribute("id"))
                Dim flagRename As Boolean = False
                Dim tZone As xml_node
                'Rename Zone
                If connection <> "zones" Then
                    tmacro = connection
                End If
                ' A parent without a zones list cannot hold any zone, so the element is refused
                ' and no list is created here.
                If parent.Item("connections.zones") Is Nothing Then Return OperationStatus.Incompatible
                ' Example: an unknown macro "tempzone" creates a new zone under its id. A macro
                ' containing "_black_sector01_zone" is renamed to tempzone and flagged venturer 1.
                ' Any other unknown macro returns Incompatible without reading the element.
                If Not parent.Item("connections.zones").Nodes.Contains(tmacro) Then
                    'rename
                    If tmacro = "tempzone" Then
                        tZone = CreateNewZone(tmacro, tid)
                        tZone.Item("parent") = parent
                        flagRename = True
                        ' The new zone is keyed by its id item rather than by its macro, so
                        ' several temporary zones can sit under one parent.
                        parent.Item("connections.zones").Nodes.Add(tZone, tZone.Item("id"))
                    ElseIf tmacro.Contains("_black_sector01_zone") Then
                        'rename ZODIAC zone RH CLUSTER
                        tmacro = "tempzone"
                        tZone = CreateNewZone(tmacro, tid)
                        tZone.Item("parent") = parent
                        tZone.Item("venturer") = 1
                        flagRename = True
                        parent.Item("connections.zones").Nodes.Add(tZone, tZone.Item("id"))
                    Else
                        Return OperationStatus.Incompatible
                    End If
                Else
                    tZone = parent.Item("connections.zones").Nodes(tmacro)
                End If
                ' A missing code or id attribute leaves the zone's existing value unchanged.
                If tcode IsNot Nothing Then tZone.Item("code") = tcode
                If tid IsNot Nothing Then tZone.Item("id") = tid
                'Remove Subnodes for get new values
                If tZone.Item("connections.objects") IsNot Nothing Then tZone.Item("connections").RemoveSubNodes("objects")
                If tZone.Item("connections.ships") IsNot Nothing Then tZone.Item("connections").RemoveSubNodes("ships")
                If tZone.Item("connections.buildstorages") IsNot Nothing Then tZone.Item("connections").RemoveSubNodes("buildstorages")

                ' Read_Class consumes the zone's child elements into tZone. Only HasError stops
                ' here; any other status falls through to Successfully.
                Dim operation As OperationStatus = Me.Read_Class(reader, tZone, log, Nothing, Nothing, Nothing)
                If operation = OperationStatus.HasError Then Return operation

                'test empty new zone
                If flagRename Then
                    ' A zone created only for this import is removed again if reading put nothing
                    ' into it. Removal uses the id, which is the same key used when the zone was
                    ' added.
                    If tZone.Item("connections.stations").Nodes.Count = 0 AndAlso
                        tZone.Item("connections.gates") Is Nothing AndAlso
                        tZone.Item("connections.objects") Is Nothing AndAlso
                        tZone.Item("connections.ships") Is Nothing AndAlso
                        tZone.Item("connections.buildstorages") Is Nothing Then
                        parent.Item("connections.zones").Nodes.Remove(CStr(tZone.Item("id")))
                    End If
                End If
            End With
        Catch ex As Exception
            ' Any exception is reported as HasError, and no detail about its cause is returned.
            Return OperationStatus.HasError
        End Try
        Return OperationStatus.Successfully
    End Function
#End Region
#Region "Player"
    ''' <summary>
    ''' Reads the player element up to its closing component tag, collecting skills, inventory,
    ''' blueprints, research and diplomacy into a new player node that is attached to the galaxy. An
    ''' entity child whose post matches a key in the parent's control list also gets a commander
    ''' component there.
    ''' </summary>
    Private Function Read_Class_Player(ByVal reader As Xml.XmlTextReader, ByVal parent As xml_node, ByVal log As Boolean) As OperationStatus
        Dim tcomponent As New xml_node("player")
        ' The sector comes from the parent chain first and from mCurrentSector second. The galaxy
        ' is taken from the parent chain, or failing that from the sector's chain.
        Dim tSector As xml_node = Helper_Get_Parent(parent, "sector")
        If tSector Is Nothing Then
            If Me.mCurrentSector IsNot Nothing Then tSector = Me.mCurrentSector
        End If
        Dim tsubnode As xml_node
        Dim tcluster As xml_node
        Dim tgalaxy As xml_node = Helper_Get_Parent(parent, "galaxy")
        If tgalaxy Is Nothing And tSector IsNot Nothing Then tgalaxy = Helper_Get_Parent(tSector, "galaxy")
        Try
            With reader
                tcomponent.Item("name") = .GetAttribute("name")
                tcomponent.Item("code") = .GetAttribute("code")
                tcomponent.Item("id") = Helper_Get_ID(.GetAttribute("id"))
                ' A player outside any sector records the enclosing cluster's name instead. If
                ' neither a sector nor a cluster exists, no location is stored.
                If tSector IsNot Nothing Then
                    tcomponent.Item("sector") = tSector.Item("name")
                Else
                    tcluster = Helper_Get_Parent(parent, "cluster")
                    If tcluster IsNot Nothing Then tcomponent.Item("cluster") = tcluster.Item("name")
                End If
                ' Moves past the component start tag, so the loop sees each child in turn until
                ' the closing component element.
                .Read()
                Do
                    If (.IsStartElement) Then
                        Select Case reader.Name
                            Case "traits"
                                ' An empty element has no end tag, so the inner loop, which waits
                                ' for one, must not start.
                                If reader.IsEmptyElement Then GoTo next_element
                                .Read()
                                Do
                                    If .IsStartElement Then
                                        Select Case .Name
                                            Case "skill"
                                                If tcomponent.Item("skills") Is Nothing Then tcomponent.Nodes.Add(New xml_node("skills"))
                                                tsubnode = New xml_node("skill")
                                                tsubnode.Item("type") = .GetAttribute("type")
                                                tsubnode.Item("value") = .GetAttribute("value")
                                                tcomponent.Item("skills").Nodes.Add(tsubnode)
                                        End Select
                                    End If
                                    .Read()
                                Loop Until .Name = "traits" And Not .IsStartElement
                            Case "entity"
                                Dim tpostID As String = .GetAttribute("post")
                                If parent.Item("control") Is Nothing Then GoTo next_element
                                ' Example: post "p1" with a control list holding key "p1" adds the
                                ' commander under that entry. A missing post or an unknown key
                                ' skips the entity.
                                If Not (tpostID IsNot Nothing AndAlso parent.Item("control").Nodes.Contains(tpostID)) Then GoTo next_element
                                Dim tcommander As New xml_node("component")
                                tcommander.Item("class") = "player"
                                tcommander.Item("name") = tcomponent.Item("name")
                                tcommander.Item("code") = tcomponent.Item("code")
                                tcommander.Item("id") = tcomponent.Item("id")
                                ' Skills are present only if the traits element came before this
                                ' entity in the save.
                                If tcomponent.Item("skills") IsNot Nothing Then tcommander.Nodes.Add(tcomponent.Item("skills"))
                                parent.Item("control").Nodes(tpostID).Nodes.Add(tcommander, tcommander.Item("id"))
                            Case "inventory"
                                If reader.IsEmptyElement Then GoTo next_element
                                Dim tinventory As New xml_node("inventory")
                                tcomponent.Nodes.Add(tinventory)
                                .Read()
                                Do
                                    If .IsStartElement Then
                                        If .Name = "ware" Then
                                            Dim tware As New xml_node("ware")
                                            tware.Item("ware") = .GetAttribute("ware")
                                            ' Val parses the leading number, so "12" gives 12 and
                                            ' non-numeric text gives 0. A missing amount leaves
                                            ' the item unset.
                                            If .GetAttribute("amount") IsNot Nothing Then tware.Item("amount") = Val(.GetAttribute("amount"))
                                            tinventory.Nodes.Add(tware)
                                        End If
                                    End If
                                    .Read()
                                Loop Until .Name = "inventory"
                            Case "blueprints"
                                If reader.IsEmptyElement Then GoTo next_element
                                Dim tBlueprint As New xml_node("blueprints")
                                tcomponent.Nodes.Add(tBlueprint)
                                .Read()
                                Do
                                    If .IsStartElement Then
                                        If .Name = "blueprint" Then
                                            Dim tware As New xml_node("blueprint")
                                            tware.Item("ware") = .GetAttribute("ware")
                                            tBlueprint.Nodes.Add(tware)
                                        End If
                                    End If
                                    .Read()
                                Loop Until .Name = "blueprints"
                            Case "research"
                                If reader.IsEmptyElement Then GoTo next_element
                                Dim treserach As New xml_node("researches")
                                tcomponent.Nodes.Add(treserach)
                                .Read()
                                Do
                                    If .IsStartElement Then
                                        If .Name = "research" Then
                                            Dim tcode As New xml_node("research")
                                            tcode.Item("ware") = .GetAttribute("ware")
                                            tcode.Item("method") = .GetAttribute("method")
                                            treserach.Nodes.Add(tcode)
                                        End If
                                    End If
                                    .Read()
                                Loop Until .Name = "research" And Not .IsStartElement
                            Case "diplomacy"
                                Dim tdip As New xml_node("diplomacy")
                                Dim tinfluence As Integer = 0
                                ' The attribute is converted to Integer by implicit conversion. A
                                ' missing value gives 0, while non-numeric text throws and makes
                                ' the whole player read return HasError.
                                tinfluence = .GetAttribute("influence")
                                tdip.Item("influence") = tinfluence
                                If Not reader.IsEmptyElement Then
                                    Dim tagents As New xml_node("agents")
                                    .Read()
                                    Dim tAgentID As String
                                    Do
                                        If .IsStartElement Then
                                            If .Name = "agent" Then
                                                tAgentID = Helper_Get_ID(.GetAttribute("component"))
                                                Dim nagent As New xml_node("agent")
                                                nagent.Item("id") = tAgentID
                                                ' Agents are keyed by their component id, so a
                                                ' repeated id throws and the read ends with
                                                ' HasError.
                                                tagents.Nodes.Add(nagent, tAgentID)
                                            End If
                                        End If
                                        .Read()
                                    Loop Until .Name = "diplomacy" And Not .IsStartElement
                                    ' The agents node is attached only when at least one agent was
                                    ' read. The diplomacy node itself is always added, even with
                                    ' no children.
                                    If tagents.Nodes.Count > 0 Then tdip.Nodes.Add(tagents)
                                End If
                                tcomponent.Nodes.Add(tdip)
                            Case Else
                                ' Unknown elements with content are skipped whole. Skip already
                                ' leaves the reader on the next node, so Continue Do avoids the
                                ' extra Read at next_element.
                                If Not reader.IsEmptyElement Then
                                    .Skip()
                                    Continue Do
                                End If
                        End Select
                    End If
' Shared landing point for empty or ignored elements: it advances one node before the loop tests
' for the closing component tag.
next_element:
                    .Read()
                Loop Until .Name = "component" And Not .IsStartElement
            End With
            ' Without a galaxy ancestor the parsed player is dropped, but the result is still
            ' Successfully.
            If tgalaxy IsNot Nothing Then tgalaxy.Nodes.Add(tcomponent)
        Catch ex As Exception
            Return OperationStatus.HasError
        End Try
        Return OperationStatus.Successfully
    End Function
#End Region
#Region "Station"
    ''' <summary>
    ''' Builds a station from its attributes and its macro, then reads the rest through Read_Class.
    ''' A station that survives is registered, linked to its build storage, initialised and attached
    ''' to the zone's stations list. A station marked destroyed is only counted.
    ''' </summary>
    Private Function Read_Class_Station(ByVal reader As Xml.XmlTextReader, ByVal parent As xml_node, ByVal log As Boolean) As OperationStatus
        Try
            Dim tcomponent As xml_node
            tcomponent = GetNewStation()
            ' Each station gets a fresh key and a link to its parent zone before any reading
            ' happens.
            tcomponent.Item("key") = GetNewKey()

            tcomponent.Item("parent") = parent
            Dim tid As String
            Dim tstate_ As String
            With reader
                Dim tclass As String
                tid = Helper_Get_ID(.GetAttribute("id"))
                If Not tid Is Nothing Then tcomponent.Item("id") = tid
                ' Owner is lower-cased so that the later comparison with "player" ignores case. A
                ' missing owner attribute throws and yields HasError.
                tcomponent.Item("owner") = .GetAttribute("owner").ToLower()
                tcomponent.Item("nameindex") = .GetAttribute("nameindex")
                tcomponent.Item("code") = .GetAttribute("code")
                tcomponent.Item("connection") = "space"
                Dim tmacro As xml_node
                tstate_ = .GetAttribute("state")
                Dim tobjectName As String = .GetAttribute("name")
                Dim tbasename As String = .GetAttribute("basename")
                tmacro = GetMacro(.GetAttribute("macro"))
                If Not tmacro Is Nothing Then
                    ' The first matching check wins, because after a replacement the short tag no
                    ' longer contains the later words. Example: "defence_factory" becomes
                    ' "defence". A ref matching none of the words keeps its full text.
                    tclass = tmacro.Item("properties.build.sets.set.ref")
                    If tclass IsNot Nothing Then
                        If tclass.Contains("defence") Then tclass = "defence"
                        If tclass.Contains("shipyard") Then tclass = "shipyard"
                        If tclass.Contains("piratebase") Then tclass = "piratebase"
                        If tclass.Contains("tradestation") Then tclass = "tradestation"
                        If tclass.Contains("factory") Then tclass = "factory"
                    End If
                    tcomponent.Item("tag") = tclass
                    tcomponent.Item("name") = tmacro.Item("properties.identification.name")
                    If tmacro.Item("properties.workforce.max") IsNot Nothing Then tcomponent.Item("workmax") = CType(tmacro.Item("properties.workforce.max"), Long)
                End If
                ' Name priority is the name attribute first, then basename, then the macro's name.
                ' name_imported marks a name taken from the save and is removed after
                ' Helper_Init_Station.
                If Not tbasename Is Nothing Then
                    tcomponent.Item("name") = tbasename
                    tcomponent.Item("name_imported") = True
                End If
                If Not tobjectName Is Nothing Then
                    tcomponent.Item("name") = tobjectName
                    tcomponent.Item("name_imported") = True
                End If
            End With
            ' Any status other than Successfully, including Incompatible, returns at once without
            ' adding or counting the station.
            Dim tReadStatus As OperationStatus = Read_Class(reader, tcomponent, log, tcomponent, Nothing, Nothing)
            If Not tReadStatus = OperationStatus.Successfully Then Return tReadStatus
            If Not tcomponent.Item("destroyed") Then
                SyncLock mSyncLock
                    ' Only stations not marked destroyed are registered in mTargets. A repeated id
                    ' makes Collection.Add throw, which ends the read as HasError.
                    If tid IsNot Nothing Then mTargets.Add(tcomponent, tid)
                End SyncLock
                'ادامه خواندن استیشن
                If Not tcomponent.Item("buildingmodule") Is Nothing Then
                    ' buildingmodule holds an id that is looked up in mCommanders. When it is
                    ' found, a buildstorage child carrying that entry's id is added. The temporary
                    ' item is removed either way.
                    Dim tCommanderID As String = tcomponent.Item("buildingmodule")
                    SyncLock mSyncLock
                        If mCommanders.Contains(tCommanderID) Then
                            Dim tCommander As xml_node = mCommanders.Item(tCommanderID)
                            Dim tbuildStorage As New xml_node("buildstorage")
                            tbuildStorage.Item("id") = tCommander.Item("id")
                            tcomponent.Nodes.Add(tbuildStorage)
                        End If
                    End SyncLock
                    tcomponent.Attributes.Remove("buildingmodule")
                End If
                tReadStatus = Helper_Init_Station(tcomponent)
                If Not tReadStatus = OperationStatus.Successfully Then Return tReadStatus
                If Not tcomponent.Item("name_imported") Is Nothing Then tcomponent.Attributes.Remove("name_imported")
                'remove buildstorage from reservations stations for limit
                If tcomponent.Item("reservations") IsNot Nothing AndAlso Not StationHasBuildmodules(tcomponent) And Not tcomponent.Item("owner") = "player" Then
                    tcomponent.RemoveSubNodes("reservations")
                End If
                If Not tstate_ Is Nothing Then
                    ' A station in the "construction" state gets that word as its tag, replacing
                    ' the class tag derived from its macro.
                    If tstate_ = "construction" Then
                        tcomponent.Item("tag") = tstate_
                    End If
                End If
                ' The zone must already have a stations list. The station is added without a key
                ' and then counted under the lock.
                parent.Item("connections.stations").Nodes.Add(tcomponent)
                SyncLock mSyncLock
                    mStationsCount += 1
                End SyncLock
            Else
                SyncLock mSyncLock
                    tempStationsDestoyedCount += 1
                End SyncLock
            End If
        Catch ex As Exception
            Return OperationStatus.HasError
        End Try
        Return OperationStatus.Successfully
    End Function
#End Region
#Region "Buildstorage"
    ''' <summary>
    ''' Reads a build storage component. Only those with a macro are parsed and attached under the
    ''' parent's connections.buildstorages, and that list and its connections parent are created
    ''' when missing. Elements without a macro are skipped whole.
    ''' </summary>
    Private Function Read_Class_Buildstorage(ByVal reader As Xml.XmlTextReader, ByVal parent As xml_node, ByVal log As Boolean) As OperationStatus
        Try
            Dim tcomponent As New xml_node("component")
            With reader
                Dim tid As String
                Dim tmacroID As String
                tid = Helper_Get_ID(.GetAttribute("id"))
                If Not tid Is Nothing Then tcomponent.Item("id") = tid
                tcomponent.Item("class") = .GetAttribute("class")
                tmacroID = .GetAttribute("macro")
                Dim tremark As String = .GetAttribute("name")
                If Not tmacroID Is Nothing Then
                    tcomponent.Item("macro") = tmacroID
                    ' The name comes from the name attribute, or else from the macro's
                    ' identification name. Without a macro attribute no name is set.
                    If tremark Is Nothing Then
                        Dim tmacro As xml_node = GetMacro(tmacroID)
                        If Not tmacro Is Nothing Then tcomponent.Item("name") = tmacro.Item("properties.identification.name")
                    Else
                        tcomponent.Item("name") = tremark
                    End If
                End If
                tcomponent.Item("owner") = .GetAttribute("owner").ToLower
                tcomponent.Item("code") = .GetAttribute("code")
                If Not tmacroID Is Nothing Then
                    ' The sector is set as a temporary parent for Helper_Read_Buildstorage and is
                    ' removed only after that call succeeds.
                    tcomponent.Item("parent") = Helper_Get_Parent(parent, "sector")
                    Dim tReadStatus As OperationStatus = Helper_Read_Buildstorage(reader, tcomponent)
                    If Not tReadStatus = OperationStatus.Successfully Then Return tReadStatus
                    tcomponent.Attributes.Remove("parent")
                    SyncLock mSyncLock
                        If tid IsNot Nothing Then mTargets.Add(tcomponent, tid)
                    End SyncLock
                    If parent.Item("connections") Is Nothing Then parent.Nodes.Add(New xml_node("connections"))
                    If parent.Item("connections.buildstorages") Is Nothing Then parent.Item("connections").Nodes.Add(New xml_node("buildstorages"))
                    parent.Item("connections.buildstorages").Nodes.Add(tcomponent)
                Else
                    ' Skip consumes the element and its children, so the reader ends past this
                    ' component.
                    If Not .IsEmptyElement Then .Skip()
                End If
            End With
        Catch ex As Exception
            Return OperationStatus.HasError
        End Try
        Return OperationStatus.Successfully
    End Function
#End Region
End Class
