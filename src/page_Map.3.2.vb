' Handles mouse and keyboard input on the map page and exposes the properties that decide what the
' map shows. Input handlers hit-test the pointer against mTrackedItems, flip view flags such as
' mMapMoved and mUpdateExcalamations, and then call Painting, which reads those flags. Painting
' calls InitTrackedItems when mUpdateExcalamations is set and draws the galaxy and info panel. It
' then clears mUpdateExcalamations and hands off to Rendering. Setting Item loads a galaxy node,
' rebuilds the faction relations, resets selection and group state, and repaints. The search masks
' "*free_ships_search*" and "*free_agents_search*" mark internal display modes, and the SearchMask
' and SearchEnabled getters hide them.
Imports System.Drawing.Drawing2D
Partial Public Class page_Map
    Inherits ui_Page_Template


    ''' <summary>
    ''' Left release hit-tests the tracked items; if none handles it, it either ends a drag or
    ''' clears the selection. Right release toggles the settings panel.
    ''' </summary>
    Protected Overrides Sub MouseUp(sender As Object, e As MouseEventArgs)
        ' All input is ignored while mEventEnabled is False, which is the case while scroll values
        ' are changed in code (see the Scroll.Value reset below).
        If mEventEnabled Then
            If e.Button = Windows.Forms.MouseButtons.Left Then
                mMouseLocation = New Point()
                mMouseChangeOffset = False
                ' The first tracked item under the pointer whose case exits the sub wins. Items
                ' whose tags match nothing fall through, so the loop keeps looking and the drag or
                ' selection logic after it still runs.
                For Each Track As ui_draw.uiTRACKED_ITEM In mTrackedItems

                    If Track.TrackRect.Contains(e.Location) Then

                        Select Case Track.Style

                            ' Group collapsing is done in MouseClick; returning here keeps the
                            ' release from also clearing the selection.
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser
                                Exit Sub

                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Ware
                                ' Picking a ware turns analysis mode on for that ware id.
                                mAnalizedWareId = Track.Tag("id")
                                mUpdateExcalamations = True
                                mSettingsAnalize = True
                                Painting()
                                Exit Sub

                            Case ui_draw.uiSTYLES_TRACKED_ITEM.CheckBox
                                ' Checkbox tags are the names of the setting fields they toggle.
                                Select Case Track.Tag
                                    Case "mSettingsHighways"
                                        mSettingsHighways = Not mSettingsHighways
                                        mMapMoved = True
                                        Painting()
                                        ' Persisted with SaveSetting so the choice survives a
                                        ' restart. Analysis, political map, imported areas,
                                        ' abandoned ships and agents toggles are not saved.
                                        SaveSetting(Application.ProductName, "Settings", "MapHighways", mSettingsHighways)
                                        Exit Sub
                                    Case "mSettingsHighwaysGuidance"
                                        mSettingsHighwaysGuidance = Not mSettingsHighwaysGuidance
                                        mMapMoved = True
                                        Painting()
                                        SaveSetting(Application.ProductName, "Settings", "MapHighwaysGuidance", mSettingsHighwaysGuidance)
                                        Exit Sub
                                    Case "mSettingsTradeRelation"
                                        mSettingsTradeRelation = Not mSettingsTradeRelation
                                        mUpdateExcalamations = True
                                        mMapMoved = True
                                        Painting()
                                        SaveSetting(Application.ProductName, "Settings", "MapTradeRelation", mSettingsTradeRelation)
                                        Exit Sub
                                    Case "mSettingsAnalize"
                                        ' Analysis mode switches off the abandoned-ships and
                                        ' agents views, so these modes never show together.
                                        mSettingsAnalize = Not mSettingsAnalize
                                        mUpdateExcalamations = True
                                        mMapMoved = True
                                        mSettingsShowAbandonedShips = False
                                        mSettingShowAgentsStations = False
                                        Painting()
                                        Exit Sub
                                    Case "mSettingsPoliticalMap"
                                        mSettingsPoliticalMap = Not mSettingsPoliticalMap
                                        mUpdateExcalamations = True
                                        Painting()
                                        Exit Sub
                                    Case "mSettingsShowKhaakStation"
                                        mSettingsShowKhaakStation = Not mSettingsShowKhaakStation
                                        mMapMoved = True
                                        mUpdateExcalamations = True
                                        Painting()
                                        SaveSetting(Application.ProductName, "Settings", "MapShowKhaak", mSettingsShowKhaakStation)
                                        Exit Sub
                                    Case "mSettingsShowFactionColor"
                                        mSettingsShowFactionColor = Not mSettingsShowFactionColor
                                        mMapMoved = True
                                        Painting()
                                        SaveSetting(Application.ProductName, "Settings", "MapFactionColor", mSettingsShowFactionColor)
                                        Exit Sub
                                    Case "mSettingsShowResourceAreas"
                                        mSettingsShowResourceAreas = Not mSettingsShowResourceAreas
                                        mMapMoved = True
                                        mUpdateExcalamations = True
                                        Painting()
                                        SaveSetting(Application.ProductName, "Settings", "MapResourceAreas", mSettingsShowResourceAreas)
                                        Exit Sub
                                    Case "mSettingsShowImportedAreas"
                                        mSettingsShowImportedAreas = Not mSettingsShowImportedAreas
                                        mMapMoved = True
                                        mUpdateExcalamations = True
                                        Painting()
                                        Exit Sub
                                    Case "mSettingsShowShips"
                                        mSettingsShowShips = Not mSettingsShowShips
                                        mMapMoved = True
                                        mUpdateExcalamations = True
                                        Painting()
                                        SaveSetting(Application.ProductName, "Settings", "MapShowShips", mSettingsShowShips)
                                        Exit Sub
                                    Case "mSettingsShowLasertower"
                                        mSettingsShowLasertower = Not mSettingsShowLasertower
                                        mMapMoved = True
                                        mUpdateExcalamations = True
                                        Painting()
                                        ' The registry key here is the field name itself rather
                                        ' than a "Map" prefixed name; anything reading it back has
                                        ' to use this exact string.
                                        SaveSetting(Application.ProductName, "Settings", "mSettingsShowLasertower", mSettingsShowLasertower)
                                        Exit Sub
                                    Case "mSettingsShowWreck"
                                        mSettingsShowWreck = Not mSettingsShowWreck
                                        mMapMoved = True
                                        mUpdateExcalamations = True
                                        Painting()
                                        SaveSetting(Application.ProductName, "Settings", "mSettingsShowWreck", mSettingsShowWreck)
                                        Exit Sub
                                    Case "mSettingsShowAbandonedShips"
                                        ' Turning this on forces ships visible and switches off
                                        ' analysis and the agents view.
                                        mSettingsShowAbandonedShips = Not mSettingsShowAbandonedShips
                                        mSettingsAnalize = False
                                        mUpdateExcalamations = True
                                        mMapMoved = True
                                        ' This marker mask drives the search; the SearchMask
                                        ' getter returns Nothing for it and the SearchEnabled
                                        ' getter returns False.
                                        mSearchMask = "*free_ships_search*"
                                        mSearchEnabled = mSettingsShowAbandonedShips
                                        mSettingsShowShips = True
                                        mSettingShowAgentsStations = False
                                        Painting()
                                        ' The search panel is refreshed only when entering the
                                        ' mode, not when leaving it.
                                        If mSettingsShowAbandonedShips Then Form_Main.Panel_MapSearch_Update()
                                        Exit Sub
                                    Case "mSettingShowAgentsStations"
                                        mSettingShowAgentsStations = Not mSettingShowAgentsStations
                                        mSettingsAnalize = False
                                        mUpdateExcalamations = True
                                        mMapMoved = True
                                        ' Switching to agents mode clears abandoned ships, the
                                        ' counterpart of the branch above.
                                        mSearchMask = "*free_agents_search*"
                                        mSearchEnabled = mSettingShowAgentsStations
                                        mSettingsShowAbandonedShips = False
                                        Painting()
                                        If mSettingShowAgentsStations Then Form_Main.Panel_MapSearch_Update()
                                        Exit Sub
                                End Select
                                ' Exclamation tags have the form "exclamations <player|npc>
                                ' <key>", split on spaces. For example, "exclamations npc K" gives
                                ' id(1)="npc" and id(2)="K", where K is the key into
                                ' stationExclamationsNPC.
                                If Track.Tag.Contains("exclamations") Then
                                    Dim id() As String = Track.Tag.Split(" ")
                                    Select Case id(1)
                                        Case "player"
                                            ' The stored value is read as text and converted to
                                            ' Boolean. ChangeExclamationTrigger returns the
                                            ' updated collection, which replaces the field.
                                            Dim value As Boolean = CType(stationExclamationsPlayer(id(2)).ToString, Boolean)
                                            stationExclamationsPlayer = ChangeExclamationTrigger(stationExclamationsPlayer, id(2), Not value)
                                        Case "npc"
                                            Dim value As Boolean = CType(stationExclamationsNPC(id(2)).ToString, Boolean)
                                            stationExclamationsNPC = ChangeExclamationTrigger(stationExclamationsNPC, id(2), Not value)
                                        Case Else
                                            ' An unknown category is not handled; skip to the next
                                            ' tracked item.
                                            Continue For
                                    End Select

                                    mUpdateExcalamations = True
                                    ' A trigger change also requests a full exclamation update,
                                    ' not just the incremental one.
                                    mFullUpdateExclamations = True
                                    mMapMoved = True
                                    Painting()
                                    Exit Sub
                                End If


                        End Select
                    End If
                Next
                ' No handled item was hit. If the mouse dragged the map, finish the drag by
                ' zeroing the move offsets and repainting.
                If mMapWasMoved Then
                    mMapMoved = True
                    mMapWasMoved = False
                    mUpdateExcalamations = True
                    mMouseMoveOffsetX = 0
                    mMouseMoveOffsetY = 0
                    Painting()
                Else
                    ' The info panel strip spans from x=0 across mStationInfoWidth plus the
                    ' scrollbar width, at full height. Clicks inside it while it is visible change
                    ' nothing.
                    Dim r As Rectangle = uiGetRectangle(0, 0, mStationInfoWidth + Scroll.Width, Container.Height)
                    If mInfoPanelVisible AndAlso r.Contains(e.Location) Then
                        Exit Sub
                    Else
                        ' A click on empty map resets the shown object to mLocalObject and drops
                        ' the highlight.
                        mObjectInfo = mLocalObject
                        mHighlightObject = Nothing
                        ' Events are suppressed while the scrollbar resets so Scrolling does not
                        ' repaint the panel separately; one Painting follows.
                        mEventEnabled = False
                        Scroll.Value = 0
                        mEventEnabled = True
                        Painting()
                    End If
                End If

            ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
                ' A right release that ends an offset change does not toggle the settings panel.
                If mMouseChangeOffset Then Exit Sub
                mShowSettings = Not mShowSettings
                HideAllTooltips()
                If mShowSettings Then
                    ' Showing settings redraws only the info panel; hiding them redraws the whole
                    ' map.
                    Paint_InfoPanel(Nothing)
                Else
                    Painting()
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Key presses are acted on at release in KeyUp; this override does nothing.
    ''' </summary>
    Protected Overrides Sub KeyDown(sender As Object, e As KeyEventArgs)

    End Sub

    ''' <summary>
    ''' Releasing Shift toggles the tooltip balance mode and rebuilds tracked items. It is ignored
    ''' while analysis mode is on.
    ''' </summary>
    Protected Overrides Sub KeyUp(sender As Object, e As KeyEventArgs)
        If e.KeyValue = Keys.ShiftKey Then
            If mSettingsAnalize Then Exit Sub
            mTooltipBalanceMode = Not mTooltipBalanceMode
            mUpdateExcalamations = True
            Painting()
        End If
    End Sub

    ''' <summary>
    ''' Any non-right click acts on tracked items first. Then, if the map was not dragged, it
    ''' navigates based on the object under the pointer (mLocalTrackedObject).
    ''' </summary>
    Protected Overrides Sub MouseClick(sender As Object, e As MouseEventArgs)
        Dim s As ui_draw.uiSTYLES_TRACKED_ITEM
        Dim myobject As xml_node


        If Not e.Button = Windows.Forms.MouseButtons.Right Then
            For Each Track As ui_draw.uiTRACKED_ITEM In mTrackedItems
                If Track.TrackRect.Contains(e.Location) Then
                    s = Track.Style

                    Select Case s
                        Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser
                            ' A group missing from mGroupsState counts as False, so the first
                            ' click sets it to True.
                            Dim st As Boolean = False
                            If mGroupsState.Contains(Track.Tag) Then st = mGroupsState(Track.Tag).state
                            SetGroup(Track.Tag, Not st, True)
                            Paint_InfoPanel(Nothing)
                            Exit Sub
                        Case ui_draw.uiSTYLES_TRACKED_ITEM.ClipboardText
                            ' Clipboard.SetText can throw, for instance when another process holds
                            ' the clipboard; the error is dropped. Without Exit Sub, the loop and
                            ' the navigation below still run.
                            Try
                                Clipboard.SetText(Track.Tag)
                            Catch ex As Exception

                            End Try

                        Case ui_draw.uiSTYLES_TRACKED_ITEM.ShipModelLink
                            ' For ship model links, element 1 of the tag array is the node passed
                            ' to the ItemClicked event.
                            myobject = Track.Tag(1)
                            RaiseEvent_ItemClicked(myobject)
                    End Select
                End If
            Next
            ' Navigation runs only when no map move is pending or finished and there is an object
            ' under the pointer.
            If Not mMapMoved And Not mMapWasMoved And Not mLocalTrackedObject Is Nothing Then
                If mLocalTrackedObject("class") = "sector" Then
                    ' While a station is being relocated, clicking a sector in full view places
                    ' the station there; otherwise the click opens the sector.
                    If Not mRelocatedStation Is Nothing AndAlso CType(mLocalTrackedObject("map.fullview"), Boolean) Then
                        SetStationLocation(mLocalTrackedObject)
                    Else
                        ShowSector(mLocalTrackedObject, False, Nothing, False)
                    End If

                End If
                If mLocalTrackedObject("class") = "gate" AndAlso Not mLocalTrackedObject("destination") Is Nothing Then
                    ' A gate's destination is taken two parent levels up to reach the sector that
                    ' is shown.
                    Dim newsector As xml_node = mLocalTrackedObject("destination")("parent")("parent")
                    ShowSector(newsector, True, Nothing, False)
                End If
                If mLocalTrackedObject("class") = "highway" AndAlso Not mLocalTrackedObject("exitpoint") Is Nothing Then
                    ' A highway jumps to the parent of the node at its "exitpoint.destination"
                    ' path.
                    Dim newsector As xml_node = mLocalTrackedObject("exitpoint.destination")("parent")
                    ShowSector(newsector, True, Nothing, False)
                End If
            End If



        End If
    End Sub
    ''' <summary>
    ''' Ignored while a map move is pending. Otherwise it recomputes map parameters and flags a
    ''' rebuild, which take effect at the next Painting because no repaint is called here.
    ''' </summary>
    Protected Overrides Sub MouseDoubleClick(sender As Object, e As MouseEventArgs)
        If mMapMoved Then Exit Sub
        SetMapParams()
        mMapMoved = True
        mUpdateExcalamations = True
        mTrackedMapRectange = Nothing
    End Sub
    ''' <summary>
    ''' position + dy is the content height, and the scroll range is the part that exceeds the
    ''' viewport. For example, h=400, position=100 and dy=700 give pos=800 and Maximum=400; pos=300
    ''' gives Maximum=0.
    ''' </summary>
    Protected Overrides Sub UpdateScroll(position As Long, dy As Integer)
        Dim rect As Rectangle
        Dim h As Integer
        Dim pos As Long

        If Not Scroll Is Nothing And Not Container Is Nothing Then
            rect = Container.ClientRectangle
            h = rect.Height
            pos = dy + position
            ' Events are suppressed so clamping Value does not trigger Scrolling; when a clamp
            ' happens, the panel is repainted explicitly instead.
            mEventEnabled = False
            With Scroll
                If pos > h Then
                    .Maximum = pos - h
                Else
                    .Maximum = 0
                End If
                If .Value > .Maximum Then
                    .Value = .Maximum
                    Paint_InfoPanel(Nothing)
                End If
                .LargeChange = h
                ' One arrow step scrolls by one group row height.
                .SmallChange = uiSIZE_GROUP_HEIGHT
            End With
            mEventEnabled = True
        End If
    End Sub
    ''' <summary>
    ''' Scrolling repaints only the info panel, not the map, and does nothing while events are
    ''' suppressed.
    ''' </summary>
    Protected Overrides Sub Scrolling(sender As Object)
        If Not mEventEnabled Then Exit Sub
        Paint_InfoPanel(Nothing)
    End Sub

    Public Property Item As xml_node
        Set(value As xml_node)
            Dim relation As xml_node
            Dim faction As xml_node
            Dim f As xml_node
            ' Only a galaxy node loads relations and the player. Nothing or any other class clears
            ' both, but the rest of the reset below still runs.
            If Not value Is Nothing AndAlso value("class") = "galaxy" Then
                mPlayerCoalition = Nothing
                If Not value("factions") Is Nothing Then
                    If mRelations Is Nothing Then mRelations = New Collection
                    mRelations.Clear()

                    For Each faction In value("factions").Nodes
                        ' Relations are keyed by faction id. Collection.Add throws if two factions
                        ' share an id.
                        mRelations.Add(faction.Clone(True, True), faction("id"))
                        ' mPlayerCoalition stays Nothing unless the player faction has a
                        ' coalition.
                        If faction("id") = "player" AndAlso Not faction("coalition") Is Nothing Then mPlayerCoalition = faction("coalition")
                    Next
                Else
                    If mRelations Is Nothing Then mRelations = New Collection
                    mRelations.Clear()
                    ' When the galaxy has no factions, relations are built from the global
                    ' Factions list. Each becomes a new "faction" node holding the id and a
                    ' "relations" child filled with clones of that faction's relations.
                    For Each faction In Factions
                        f = New xml_node("faction")
                        f("id") = faction("id")
                        Dim nodes As New xml_node("relations")
                        f.Nodes.Add(nodes, "relations")
                        If Not faction("relations") Is Nothing Then
                            For Each relation In faction("relations").Nodes
                                f("relations").Nodes.Add(relation.Clone(True, True))
                            Next
                        End If
                        mRelations.Add(f, faction("id"))
                    Next

                End If
                If Not value("player") Is Nothing Then
                    mPlayer = value("player")
                    module_player.Analyzer_Player_Buildprocessors(mPlayer)
                Else
                    mPlayer = Nothing
                End If
            Else
                mRelations = Nothing
                mPlayer = Nothing
            End If
            ' A new universe clears selection, ship info, groups and any pending station
            ' relocation, and sets the default cursor.
            mObjectInfo = Nothing
            mHighlightObject = Nothing
            mShipInfo = Nothing
            mUniverse = value
            mGroups.Clear()
            mGroupsState.Clear()
            mMapMoved = True
            mUpdateExcalamations = True
            mRelocatedStation = Nothing
            Container.Cursor = Cursors.Default
            SetMapParams()
            ' Search parameters are recomputed for the new universe, with an empty string when no
            ' mask is set.
            If Not mSearchMask Is Nothing Then
                GalaxyUpdateSearchParams(mUniverse, mSearchMask)
            Else
                GalaxyUpdateSearchParams(mUniverse, "")
            End If

            Painting()
            ' The complex is looked up after painting. If the galaxy names no known complex,
            ' mGalaxyComplex keeps its previous value.
            If Not value Is Nothing AndAlso Not value("complex") Is Nothing AndAlso Complexes.Contains(value("complex")) Then
                mGalaxyComplex = Complexes(value("complex"))
            End If

        End Set
        Get
            Return mUniverse
        End Get
    End Property

    ''' <summary>
    ''' Assigning a station enters relocation mode, and Nothing leaves it. The hand cursor marks the
    ''' mode, and a later MouseClick on a full-view sector calls SetStationLocation.
    ''' </summary>
    Public Property RelocatedStation As xml_node
        Get
            Return mRelocatedStation
        End Get
        Set(value As xml_node)
            Dim id As String()
            Dim shapeId As String

            If Not value Is Nothing Then
                ' Only stations with a "virtual" connection are accepted. Anything else is turned
                ' into Nothing, which ends relocation.
                If Not value("class") = "station" Or Not value("connection") = "virtual" Then
                    value = Nothing
                Else
                    ' Entering relocation hides the info panel and clears the selection and
                    ' highlight.
                    mInfoPanelVisible = False
                    mSelectedItem = Nothing
                    mHighlightObject = Nothing
                    mObjectInfo = Nothing
                End If
            End If

            mRelocatedStation = value
            If Not Nothing Is mRelocatedStation Then
                ' Element 1 of GetStationMapParams is the shape id. It is used only when element 0
                ' is set and SVGImages has that shape; otherwise the "factory" image is used.
                id = GetStationMapParams(mRelocatedStation)
                shapeId = id(1)
                If Not id(0) Is Nothing AndAlso SVGImages.Contains(shapeId) Then
                    mRelocatedStationSvgId = shapeId
                Else
                    mRelocatedStationSvgId = "factory"
                End If
            End If
            If Not Container Is Nothing Then
                If value Is Nothing Then
                    Container.Cursor = Cursors.Default
                Else
                    Container.Cursor = Cursors.Hand
                End If

            End If
            mUpdateExcalamations = True
            Painting()
        End Set
    End Property
    Public Property AnalizedWareId As String
        Get
            Return mAnalizedWareId
        End Get
        Set(value As String)
            mMapMoved = True
            mUpdateExcalamations = True
            Painting()
            ' An empty string is stored as Nothing, so the getter never returns "". Setting a ware
            ' turns search off.
            If value Is Nothing OrElse value = "" Then
                If Not mAnalizedWareId Is Nothing Then mAnalizedWareId = Nothing
            Else
                If Not mAnalizedWareId = value Then mAnalizedWareId = value
            End If
            mMapMoved = True
            mUpdateExcalamations = True
            mSearchEnabled = False
            Painting()
        End Set
    End Property
    Public Property Analize As Boolean
        Get
            Return mSettingsAnalize
        End Get
        Set(value As Boolean)
            ' Changing analysis mode turns search off and forces a full rebuild on the next paint.
            mSettingsAnalize = value
            mUpdateExcalamations = True
            mMapMoved = True
            mSearchEnabled = False
            Painting()

        End Set
    End Property

    Public Property SearchEnabled As Boolean
        Get
            ' The internal abandoned-ship and agent modes report search as off to callers.
            If mSearchMask = "*free_ships_search*" Then Return False
            If mSearchMask = "*free_agents_search*" Then Return False
            Return mSearchEnabled
        End Get
        Set(value As Boolean)
            ' Without a universe, search stays off whatever value is given.
            If Not mUniverse Is Nothing Then

                If value Then
                    mSearchEnabled = value
                    ' Enabling search without a mask leaves it off. Either way, analysis and the
                    ' abandoned-ships view are switched off.
                    If mSearchMask Is Nothing Then mSearchEnabled = False
                    mSettingsAnalize = False
                    mUpdateExcalamations = True
                    mSettingsShowAbandonedShips = False
                    Painting()
                Else

                    mSearchEnabled = value
                    mSettingsAnalize = False
                    mUpdateExcalamations = True
                    mSettingsShowAbandonedShips = False
                    Painting()
                End If
            Else
                mSearchEnabled = False
            End If
        End Set
    End Property
    Public Property SearchMask As String
        Get
            ' Internal marker masks are reported as no mask.
            If mSearchMask = "*free_ships_search*" Then Return Nothing
            If mSearchMask = "*free_agents_search*" Then Return Nothing
            Return mSearchMask
        End Get
        Set(value As String)
            mSearchMask = value
            If Not mSearchMask Is Nothing Then
                ' A mask of only whitespace is stored as Nothing, so search cannot be enabled with
                ' it.
                If mSearchMask.Trim.Length = 0 Then mSearchMask = Nothing
            End If
            ' A new mask repaints only while search is on.
            If mSearchEnabled Then
                mSettingsAnalize = False
                Painting()
            End If
        End Set
    End Property
    Public Property FilterEnabled As Boolean
        Get
            Return mFilterEnabled
        End Get
        Set(value As Boolean)
            ' Changing the filter switch always turns analysis off and repaints.
            mFilterEnabled = value
            mSettingsAnalize = False
            Painting()
        End Set
    End Property
    Public Property FilterParams As xml_node
        Get
            Return mFilterParams
        End Get
        Set(value As xml_node)
            mFilterParams = value
            ' New filter parameters repaint only while the filter is enabled.
            If Not mFilterEnabled Then Exit Property
            mSettingsAnalize = False
            Painting()
        End Set
    End Property
    Private Sub ResetFilterParams()
        ' The parameters node is created on first use and then emptied, so callers always get an
        ' existing, empty node.
        If mFilterParams Is Nothing Then mFilterParams = New xml_node("mapFilterParams")
        mFilterParams.Nodes.Clear()
    End Sub

    ''' <summary>
    ''' Draws the galaxy and info panel from the current flags. mMapDrawing blocks reentrant calls,
    ''' so a Painting triggered during drawing is dropped.
    ''' </summary>
    Protected Overrides Sub Painting()
        If Container Is Nothing Then Exit Sub
        If mMapDrawing Then Exit Sub
        mMapDrawing = True
        Dim mapWatcher As New Stopwatch
        mapWatcher.Start()


        ClearRenderBuffer()
        Dim mapOffsetY As Integer = Container.Padding.Top
        Dim mapOffsetX As Integer = Container.Padding.Left

        ' Tracked items are rebuilt only when mUpdateExcalamations is set; otherwise the previous
        ' hit-test rectangles stay.
        If mUpdateExcalamations Then InitTrackedItems()
        Dim exceptionGraphic As Graphics
        Try
            ' If the container cannot give a Graphics, the guard is cleared before returning so
            ' later paints are not blocked.
            exceptionGraphic = Container.CreateGraphics
        Catch ex As Exception
            mMapDrawing = False
            Exit Sub
        End Try

        exceptionGraphic.CompositingQuality = CompositingQuality.HighQuality
        exceptionGraphic.SmoothingMode = SmoothingMode.AntiAlias

        ' The offsets are shifted so the map's minimum point lands at the field offset. For
        ' example, mapOffsetX=50, mapMinPoint.X=-1000 and mapScale=10 give 50-(-100)=150. A zero
        ' scale skips the division.
        If Me.mapScale <> 0 Then
            mapOffsetX = Me.mapOffsetX - (mapMinPoint.X / Me.mapScale)
            mapOffsetY = Me.mapOffsetY - (mapMinPoint.Y / Me.mapScale)
        Else
            mapOffsetX = Me.mapOffsetX
            mapOffsetY = Me.mapOffsetY
        End If


        ' Nothing is drawn for a missing universe, a zero scale, or a non-galaxy node, but
        ' rendering still runs.
        If Not mUniverse Is Nothing AndAlso TypeOf (mUniverse) Is xml_node AndAlso Not Me.mapScale = 0 Then

            If mUniverse("class") = "galaxy" Then
                Paint_Galaxy(exceptionGraphic, mapOffsetX, mapOffsetY, mUniverse)
                mMapMoved = False
                ' Paint_InfoPanel reports success as Boolean; a False result gets exactly one more
                ' attempt.
                If Not Paint_InfoPanel(exceptionGraphic) Then Paint_InfoPanel(exceptionGraphic)

            End If

        End If
        ' mUpdateExcalamations is cleared only after drawing, so handlers that set it before
        ' calling Painting get one rebuild per paint.
        exceptionGraphic.Dispose()
        mMapDrawing = False
        mUpdateExcalamations = False
        mapWatcher.Stop()
        Rendering()

    End Sub

End Class
