Partial Public Class page_Map
    Inherits ui_Page_Template

#Region "Fields"



#End Region

#Region "Input"

    Protected Overrides Sub MouseUp(sender As Object, e As MouseEventArgs)
        ' прекращаем перетаскивание карты
        If mEventEnabled Then
            ' Releasing the left button ends any drag, then checks the tracked items under the
            ' cursor before anything else. The first item hit that has an action ends the handler,
            ' so only one item reacts to one release.
            If e.Button = System.Windows.Forms.MouseButtons.Left Then
                mMouseLocation = Nothing
                mMouseChangeOffset = False

                ' проверка на нажатие групп
                For Each item As uiTRACKED_ITEM In mTrackedItems
                    If item.TrackRect.Contains(e.Location) Then
                        Select Case item.Style
                            ' Group collapsers are only ignored here because MouseClick handles
                            ' them. If both handlers acted on them, the group would toggle twice
                            ' and end up unchanged.
                            Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                                Return
                            Case uiSTYLES_TRACKED_ITEM.Ware
                                ' Clicking a ware switches on trade analysis for that ware's id.
                                ' Analysis also stays on if it was already on.
                                mAnalizedWareId = item.Tag("id")
                                mUpdateExcalamations = True
                                mSettingsAnalize = True
                                Painting()
                                Return
                            Case uiSTYLES_TRACKED_ITEM.CheckBox
                                Select Case item.Tag
                                    ' Each checkbox tag is the name of the flag it flips. Most
                                    ' cases set mMapMoved and mUpdateExcalamations so that
                                    ' Painting redraws the galaxy and rebuilds the tracked items.
                                    Case "mSettingsHighways"
                                        mSettingsHighways = Not mSettingsHighways
                                        mMapMoved = True
                                        Painting()
                                        ' Only some overlays are saved: highways, guidance, trade
                                        ' relations, Khaak stations, faction colours, resource
                                        ' areas, ships, laser towers and wrecks. Analysis,
                                        ' political map, imported areas, abandoned ships and
                                        ' agents are not saved, so they start from their default
                                        ' after a restart.
                                        SaveSetting(Application.ProductName, "Settings", "MapHighways", mSettingsHighways)
                                        Return

                                    Case "mSettingsHighwaysGuidance"
                                        mSettingsHighwaysGuidance = Not mSettingsHighwaysGuidance
                                        mMapMoved = True
                                        Painting()
                                        SaveSetting(Application.ProductName, "Settings", "MapHighwaysGuidance", mSettingsHighwaysGuidance)
                                        Return

                                    Case "mSettingsTradeRelation"
                                        mSettingsTradeRelation = Not mSettingsTradeRelation
                                        mUpdateExcalamations = True
                                        mMapMoved = True
                                        Painting()
                                        SaveSetting(Application.ProductName, "Settings", "MapTradeRelation", mSettingsTradeRelation)
                                        Return

                                    Case "mSettingsAnalize"
                                        mSettingsAnalize = Not mSettingsAnalize
                                        mUpdateExcalamations = True
                                        mMapMoved = True
                                        ' Analysis, abandoned ships and agent stations are kept
                                        ' mutually exclusive. Turning analysis on or off here
                                        ' always clears the other two.
                                        mSettingsShowAbandonedShips = False
                                        mSettingShowAgentsStations = False
                                        Painting()
                                        Return

                                    Case "mSettingsPoliticalMap"
                                        mSettingsPoliticalMap = Not mSettingsPoliticalMap
                                        mUpdateExcalamations = True
                                        Painting()
                                        Return
                                    Case "mSettingsShowKhaakStation"
                                        mSettingsShowKhaakStation = Not mSettingsShowKhaakStation
                                        mMapMoved = True
                                        mUpdateExcalamations = True
                                        Painting()
                                        SaveSetting(Application.ProductName, "Settings", "MapShowKhaak", mSettingsShowKhaakStation)
                                        Return

                                    Case "mSettingsShowFactionColor"
                                        mSettingsShowFactionColor = Not mSettingsShowFactionColor
                                        mMapMoved = True
                                        Painting()
                                        SaveSetting(Application.ProductName, "Settings", "MapFactionColor", mSettingsShowFactionColor)
                                        Return

                                    Case "mSettingsShowResourceAreas"
                                        mSettingsShowResourceAreas = Not mSettingsShowResourceAreas
                                        mMapMoved = True
                                        mUpdateExcalamations = True
                                        Painting()
                                        SaveSetting(Application.ProductName, "Settings", "MapResourceAreas", mSettingsShowResourceAreas)
                                        Return

                                    Case "mSettingsShowImportedAreas"
                                        mSettingsShowImportedAreas = Not mSettingsShowImportedAreas
                                        mMapMoved = True
                                        mUpdateExcalamations = True
                                        Painting()
                                        Return

                                    Case "mSettingsShowShips"
                                        mSettingsShowShips = Not mSettingsShowShips
                                        mMapMoved = True
                                        mUpdateExcalamations = True
                                        Painting()
                                        SaveSetting(Application.ProductName, "Settings", "MapShowShips", mSettingsShowShips)
                                        Return

                                    Case "mSettingsShowLasertower"
                                        mSettingsShowLasertower = Not mSettingsShowLasertower
                                        mMapMoved = True
                                        mUpdateExcalamations = True
                                        Painting()
                                        SaveSetting(Application.ProductName, "Settings", "mSettingsShowLasertower", mSettingsShowLasertower)
                                        Return

                                    Case "mSettingsShowWreck"
                                        mSettingsShowWreck = Not mSettingsShowWreck
                                        mMapMoved = True
                                        mUpdateExcalamations = True
                                        Painting()
                                        SaveSetting(Application.ProductName, "Settings", "mSettingsShowWreck", mSettingsShowWreck)
                                        Return

                                    Case "mSettingsShowAbandonedShips"
                                        mSettingsShowAbandonedShips = Not mSettingsShowAbandonedShips
                                        mSettingsAnalize = False
                                        mUpdateExcalamations = True
                                        mMapMoved = True

                                        ' Abandoned ships reuse the search machinery through an
                                        ' internal marker mask. The SearchEnabled and SearchMask
                                        ' getters hide this marker from callers.
                                        mSearchMask = "*free_ships_search*"
                                        mSearchEnabled = mSettingsShowAbandonedShips

                                        ' Ships are forced visible, because the abandoned ships
                                        ' found by the search would otherwise not be drawn.
                                        mSettingsShowShips = True
                                        mSettingShowAgentsStations = False

                                        Painting()

                                        If mSettingsShowAbandonedShips Then
                                            ' The search panel is refreshed only when this mode is
                                            ' switched on, so it can list the matches.
                                            Form_Main.Panel_MapSearch_Update()
                                        End If
                                        Return

                                    Case "mSettingShowAgentsStations"
                                        mSettingShowAgentsStations = Not mSettingShowAgentsStations
                                        mSettingsAnalize = False
                                        mUpdateExcalamations = True
                                        mMapMoved = True

                                        mSearchMask = "*free_agents_search*"
                                        mSearchEnabled = mSettingShowAgentsStations

                                        ' Unlike the abandoned-ships case, this case does not
                                        ' force ships on, and it keeps analysis off.
                                        mSettingsShowAbandonedShips = False

                                        Painting()

                                        If mSettingShowAgentsStations Then
                                            Form_Main.Panel_MapSearch_Update()
                                        End If
                                        Return

                                End Select
                                ' Exclamation checkboxes use a space-separated tag. The second
                                ' word picks the "player" or "npc" trigger set and the third word
                                ' is the trigger key. For example, a tag "exclamations npc X"
                                ' flips trigger X in stationExclamationsNPC. A tag with fewer than
                                ' three words would index past the end of the split array.
                                If item.Tag.Contains("exclamations") Then
                                    Dim exclamationParam() As String = item.Tag.Split(" ")
                                    Select Case exclamationParam(1)
                                        Case "player"
                                            Dim exclamationState As Boolean = stationExclamationsPlayer(exclamationParam(2)).ToString
                                            stationExclamationsPlayer = ChangeExclamationTrigger(stationExclamationsPlayer, exclamationParam(2), Not exclamationState)

                                        Case "npc"
                                            Dim exclamationState As Boolean = stationExclamationsNPC(exclamationParam(2)).ToString
                                            stationExclamationsNPC = ChangeExclamationTrigger(stationExclamationsNPC, exclamationParam(2), Not exclamationState)

                                    End Select
                                    mUpdateExcalamations = True
                                    ' Toggling a trigger also asks for a full exclamation update,
                                    ' which is not requested anywhere else in this code.
                                    mFullUpdateExclamations = True
                                    mMapMoved = True
                                    Painting()
                                    Return
                                End If
                        End Select
                    End If
                Next
                ' When mMapWasMoved is set, this release only finishes the move. The shared drag
                ' offsets return to zero and the map is redrawn, and no object is selected.
                If mMapWasMoved Then
                    mMapMoved = True
                    mMapWasMoved = False
                    mUpdateExcalamations = True
                    mMouseMoveOffsetX = 0
                    mMouseMoveOffsetY = 0
                    Painting()
                    Return
                Else
                    ' The info panel covers the left strip, the panel width plus the scrollbar
                    ' width, across the full container height. While the panel is visible,
                    ' releases inside that strip do not change the selected object.
                    Dim infoRectangle As Rectangle = ui_draw.uiGetRectangle(0, 0, mStationInfoWidth + Scroll.Width, Container.Height)
                    If Not mInfoPanelVisible OrElse Not infoRectangle.Contains(e.Location) Then
                        mObjectInfo = mLocalObject
                        mHighlightObject = Nothing

                        ' mEventEnabled is lowered while the scroll value is reset. Scrolling
                        ' checks this flag, so the reset does not trigger an extra info-panel
                        ' repaint before the full Painting below.
                        mEventEnabled = False
                        Scroll.Value = 0
                        mEventEnabled = True

                        Painting()
                    End If
                End If

            ElseIf e.Button = MouseButtons.Right Then
                ' A right release toggles the settings panel unless mMouseChangeOffset is still
                ' set. That flag is cleared only on a left release. Opening the panel repaints
                ' just the info panel, while closing it redraws the whole map.
                If Not mMouseChangeOffset Then
                    mShowSettings = Not mShowSettings
                    HideAllTooltips()
                    If mShowSettings Then
                        Paint_InfoPanel(Nothing)
                    Else
                        Painting()
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Key presses are ignored. All keyboard actions happen on key release in KeyUp.
    ''' </summary>
    Protected Overrides Sub KeyDown(sender As Object, e As KeyEventArgs)
    End Sub

    ''' <summary>
    ''' Key code 16 does one of two things. With analysis off it flips tooltips between balance and
    ''' amount. With analysis on it flips offer analysis instead, and clears the shared tracked map
    ''' rectangle so that rectangle is rebuilt.
    ''' </summary>
    Protected Overrides Sub KeyUp(sender As Object, e As KeyEventArgs)
        ' переключаем между балансом цены и количеством
        If e.KeyValue = Keys.ShiftKey Then
            If Not mSettingsAnalize Then
                mTooltipBalanceMode = Not mTooltipBalanceMode
                mUpdateExcalamations = True
                Painting()
            Else
                mSettingsAnalyzeOffers = Not mSettingsAnalyzeOffers
                mMapMoved = True
                mUpdateExcalamations = True
                mTrackedMapRectange = Nothing
                Painting()
            End If
        ElseIf e.KeyValue = Keys.ControlKey Then
            ' Key code 17 only has an effect while both analysis and offer analysis are on. It
            ' then flips between all offers and only the best offers.
            If mSettingsAnalize AndAlso mSettingsAnalyzeOffers Then
                mSettingsAnalyzeOffersBest = Not mSettingsAnalyzeOffersBest
                mMapMoved = True
                mUpdateExcalamations = True
                mTrackedMapRectange = Nothing
                Painting()
            End If
        End If
    End Sub

    Protected Overrides Sub MouseClick(sender As Object, e As MouseEventArgs)
        ' обработка нажатий на элементы
        If e.Button <> MouseButtons.Right Then
            For Each mappedItem As uiTRACKED_ITEM In mTrackedItems
                If mappedItem.TrackRect.Contains(e.Location) Then
                    Select Case mappedItem.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            Dim groupState As Boolean = False
                            ' A group with no stored state counts as collapsed (False), so the
                            ' first click expands it.
                            If mGroupsState.Contains(mappedItem.Tag) Then
                                groupState = mGroupsState(mappedItem.Tag).state
                            End If
                            SetGroup(mappedItem.Tag, Not groupState, True)
                            Paint_InfoPanel(Nothing)
                            Return
                        Case uiSTYLES_TRACKED_ITEM.ClipboardText
                            ' Clipboard failures are swallowed. There is no Return after the
                            ' clipboard or ship-link cases, so the loop goes on and the map-object
                            ' handling below still runs.
                            Try
                                Clipboard.SetText(mappedItem.Tag)
                            Catch ex As Exception
                            End Try
                        Case uiSTYLES_TRACKED_ITEM.ShipModelLink
                            Dim shipModel As xml_node = mappedItem.Tag(1)
                            RaiseEvent_ItemClicked(shipModel)

                    End Select
                End If
            Next
            ' Map objects react to a click only when no map move is pending or just finished, so a
            ' drag never counts as a click on the object under the cursor.
            If Not mMapMoved And (Not mMapWasMoved) And mLocalTrackedObject IsNot Nothing Then
                If mLocalTrackedObject.fv("class") = "sector" Then
                    Dim sector As xml_node = mLocalTrackedObject
                    ' When a station is waiting to be placed and the sector has its full view open
                    ' ("map.fullview"), the click places the station. Otherwise the click opens
                    ' the sector.
                    If Not mRelocatedStation Is Nothing AndAlso CBool(sector.fv("map.fullview")) Then
                        SetStationLocation(sector)
                    Else
                        ShowSector(sector, False, Nothing, False)
                    End If
                End If
                If mLocalTrackedObject.fv("class") = "gate" Then
                    Dim gate As xml_node = mLocalTrackedObject
                    If Not gate.fv("destination") Is Nothing Then
                        ' A gate's destination sits two levels below its sector, so the code
                        ' climbs two parents from the destination to reach the sector it opens.
                        Dim sector As xml_node = gate.fv("destination")("parent")("parent")
                        ShowSector(sector, True, Nothing, False)
                    End If
                End If

                If mLocalTrackedObject.fv("class") = "highway" Then
                    Dim highway As xml_node = mLocalTrackedObject
                    If Not highway.fv("exitpoint") Is Nothing Then
                        ' A highway's exit-point destination is one level below its sector, so one
                        ' parent is enough here.
                        Dim sector As xml_node = highway.fv("exitpoint.destination")("parent")
                        ShowSector(sector, True, Nothing, False)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' A double click recentres the map through SetMapParams but does not paint. It only sets the
    ''' flags that make the next Painting call rebuild the map and its tracked items.
    ''' </summary>
    Protected Overrides Sub MouseDoubleClick(sender As Object, e As MouseEventArgs)
        ' дабл клик. пересчитываем карту и ее центр
        If Not mMapMoved Then
            SetMapParams()
            mMapMoved = True
            mUpdateExcalamations = True
            mTrackedMapRectange = Nothing
        End If
    End Sub

    ''' <summary>
    ''' position plus dy gives the total content height, and the scroll range is whatever part of it
    ''' does not fit. For example, 800 px of content in a 500 px container gives a Maximum of 300,
    ''' while 400 px of content gives 0.
    ''' </summary>
    Protected Overrides Sub UpdateScroll(position As Long, dy As Integer)
        If Scroll IsNot Nothing And Container IsNot Nothing Then
            Dim containerRectangle As Rectangle = Container.ClientRectangle
            Dim ch As Integer = containerRectangle.Height
            Dim cy As Long = dy + position

            ' Scrolling events are muted while Maximum and Value are adjusted, so clamping does
            ' not cause a second repaint through Scrolling.
            mEventEnabled = False

            With Scroll
                If cy > ch Then
                    .Maximum = cy - ch
                Else
                    .Maximum = 0
                End If

                ' If the content shrank below the current scroll position, the value is clamped
                ' and the info panel is repainted at the new offset.
                If .Value > .Maximum Then
                    .Value = .Maximum
                    Paint_InfoPanel(Nothing)

                End If

                .LargeChange = ch
                .SmallChange = uiSIZE_GROUP_HEIGHT

            End With
            mEventEnabled = True
        End If

    End Sub

    Protected Overrides Sub Scrolling(sender As Object)
        If mEventEnabled Then
            Paint_InfoPanel(Nothing)
        End If
    End Sub

#End Region

#Region "Properties"

    Public Property Item() As xml_node
        ' набор данных страницы
        Get
            Return mUniverse
        End Get
        Set(ByVal value As xml_node)
            ' Only a node of class "galaxy" builds relations and a player. Any other value,
            ' Nothing included, clears both, but it is still stored as the universe below.
            If value IsNot Nothing AndAlso value.fv("class") = "galaxy" Then
                mPlayerCoalition = Nothing

                If Not value.fv("factions") Is Nothing Then
                    If mRelations Is Nothing Then
                        mRelations = New Collection
                    End If
                    mRelations.Clear()

                    ' Each faction is cloned into mRelations and keyed by its id, so later edits
                    ' to the saved galaxy do not reach this copy. A duplicate id would make
                    ' Collection.Add throw.
                    For Each faction As xml_node In value.fv("factions").Nodes
                        mRelations.Add(faction.Clone(True, True), faction.fv("id"))

                        If faction.fv("id") = "player" AndAlso faction.fv("coalition") IsNot Nothing Then
                            mPlayerCoalition = faction.fv("coalition")
                        End If

                    Next
                Else
                    If mRelations Is Nothing Then
                        mRelations = New Collection
                    End If
                    mRelations.Clear()

                    ' If the galaxy has no factions, relations are rebuilt from the module's
                    ' faction list. Each entry gets a new faction node with its id and a
                    ' "relations" child that holds clones of that faction's relations.
                    For Each faction As xml_node In module_faction.Factions
                        Dim mfaction As New xml_node("faction")
                        mfaction("id") = faction("id")

                        Dim mrelation As New xml_node("relations")
                        mfaction.Nodes.Add(mrelation, "relations")

                        If faction("relations") IsNot Nothing Then
                            For Each relation As xml_node In faction.fv("relations").Nodes
                                mfaction("relations").Nodes.Add(relation.Clone(True, True))
                            Next
                        End If

                        mRelations.Add(mfaction, faction.fv("id"))


                    Next
                End If

                If value.fv("player") IsNot Nothing Then
                    mPlayer = value.fv("player")

                    ' The player's build processors are analysed once here, when the galaxy is
                    ' assigned.
                    module_player.Analyzer_Player_Buildprocessors(mPlayer)
                Else
                    mPlayer = Nothing
                End If
            Else
                mRelations = Nothing
                mPlayer = Nothing
            End If
            ' A new data set drops the selection, highlight, ship info, group headers and any
            ' station waiting to be placed. This keeps stale nodes from the previous galaxy from
            ' being drawn or clicked.
            mObjectInfo = Nothing
            mHighlightObject = Nothing
            mShipInfo = Nothing
            mUniverse = value

            ' сбрасываем заголовки групп
            mGroups.Clear()
            mGroupsState.Clear()
            mMapMoved = True
            mUpdateExcalamations = True
            mRelocatedStation = Nothing

            Container.Cursor = Cursors.Default

            SetMapParams()

            ' Search parameters are always recomputed for the new universe, with an empty mask
            ' when no search text is set.
            If mSearchMask IsNot Nothing Then
                GalaxyUpdateSearchParams(mUniverse, mSearchMask)
            Else
                GalaxyUpdateSearchParams(mUniverse, "")
            End If
            Painting()

            ' mGalaxyComplex is replaced only when the galaxy names a known complex. Otherwise the
            ' previous value is kept.
            If value IsNot Nothing AndAlso value.fv("complex") IsNot Nothing AndAlso Complexes.Contains(value.fv("complex")) Then
                mGalaxyComplex = Complexes(value.fv("complex"))
            End If

        End Set
    End Property

    Public Property RelocatedStation() As xml_node
        Get
            Return mRelocatedStation
        End Get
        Set(ByVal value As xml_node)
            ' Only a station whose connection is "virtual" can be relocated. Any other node is
            ' turned into Nothing, which cancels relocation. Accepting a station hides the info
            ' panel and clears the selection, so that clicks on sectors go to placement.
            If Not value Is Nothing Then
                If value.fv("class") <> "station" Or value.fv("connection") <> "virtual" Then
                    value = Nothing
                Else
                    mInfoPanelVisible = False
                    mSelectedItem = Nothing
                    mHighlightObject = Nothing
                    mObjectInfo = Nothing
                End If
            End If
            mRelocatedStation = value
            If Not mRelocatedStation Is Nothing Then

                ' The icon for the station being placed is the station's map type, used only when
                ' a first map parameter exists and an SVG with that name is loaded. Otherwise the
                ' "factory" icon is used.
                Dim mapParam() As String = module_Station.GetStationMapParams(mRelocatedStation)
                Dim stationType As String = mapParam(1)
                If Not mapParam(0) Is Nothing AndAlso SVGImages.Contains(stationType) Then
                    mRelocatedStationSvgId = stationType
                Else
                    mRelocatedStationSvgId = "factory"
                End If
            End If

            ' The hand cursor signals that placement mode is on. Container may not exist yet when
            ' this is set before the page is shown.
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

    Public Property AnalizedWareId() As String
        Get
            Return mAnalizedWareId
        End Get
        Set(ByVal value As String)
            mMapMoved = True
            mUpdateExcalamations = True
            Painting()
            ' Both Nothing and an empty string clear the analysed ware. Setting any ware also
            ' turns the search off.
            If value Is Nothing OrElse value = "" Then
                If Not mAnalizedWareId Is Nothing Then
                    mAnalizedWareId = Nothing
                End If
            Else
                If mAnalizedWareId <> value Then
                    mAnalizedWareId = value
                End If
            End If
            mMapMoved = True
            mUpdateExcalamations = True
            mSearchEnabled = False
            Painting()
        End Set
    End Property

    Public Property Analize() As Boolean
        Get
            Return mSettingsAnalize
        End Get
        Set(ByVal value As Boolean)
            ' Changing analysis always turns the search off, so the two never draw at the same
            ' time.
            mSettingsAnalize = value
            mUpdateExcalamations = True
            mMapMoved = True
            mSearchEnabled = False
            Painting()
        End Set
    End Property

    Public Property SearchEnabled() As Boolean
        Get
            ' While the abandoned-ships or agents marker mask is in use, callers see the search as
            ' off, even though mSearchEnabled is True internally.
            If mSearchMask = "*free_ships_search*" Then
                Return False
            End If
            If mSearchMask = "*free_agents_search*" Then
                Return False
            End If

            Return mSearchEnabled
        End Get
        Set(ByVal value As Boolean)
            ' The search can only be on when a universe is loaded and a mask is set. Turning it on
            ' or off also ends analysis and the abandoned-ships mode.
            If Not mUniverse Is Nothing Then
                mSearchEnabled = value
                If mSearchMask Is Nothing Then
                    mSearchEnabled = False
                End If
                mSettingsAnalize = False
                mUpdateExcalamations = True
                mSettingsShowAbandonedShips = False
                Painting()
            Else
                mSearchEnabled = False
            End If
        End Set
    End Property

    Public Property SearchMask() As String
        Get
            ' The internal marker masks are reported as Nothing, so callers never see or edit
            ' them.
            If mSearchMask = "*free_ships_search*" Then
                Return Nothing
            End If
            If mSearchMask = "*free_agents_search*" Then
                Return Nothing
            End If

            Return mSearchMask
        End Get
        Set(ByVal value As String)
            mSearchMask = value
            ' Masks that are only whitespace are kept as Nothing. For example, "  " becomes
            ' Nothing, and the SearchEnabled setter then refuses to switch the search on.
            If mSearchMask IsNot Nothing AndAlso mSearchMask.Trim.Length = 0 Then
                mSearchMask = Nothing
            End If

            ' A new mask repaints only while the search is on. Otherwise it is just stored for
            ' later.
            If mSearchEnabled Then
                mSettingsAnalize = False
                Painting()
            End If

        End Set
    End Property


    Public Property FilterEnabled() As Boolean
        Get
            Return mFilterEnabled
        End Get
        Set(ByVal value As Boolean)
            ' Changing the filter always ends analysis, just as the search does.
            mFilterEnabled = value
            mSettingsAnalize = False
            Painting()
        End Set
    End Property

    Public Property FilterParams() As xml_node
        Get
            Return mFilterParams

        End Get
        Set(value As xml_node)
            mFilterParams = value
            If mFilterEnabled Then
                mSettingsAnalize = False
                Painting()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The same node is reused if it exists and only its children are cleared, so any holder of
    ''' mFilterParams sees the reset.
    ''' </summary>
    Private Sub ResetFilterParams()
        If mFilterParams Is Nothing Then
            mFilterParams = New xml_node("mapFilterParams")
        End If
        mFilterParams.Nodes.Clear()
    End Sub
#End Region

#Region "Painting"

    Protected Overrides Sub Painting()
        ' mMapDrawing stops calls from re-entering Painting, including those made by the event
        ' handlers above, while a paint is already running.
        If Not Container Is Nothing AndAlso mMapDrawing = False Then
            mMapDrawing = True

            Dim stopw As New Stopwatch
            stopw.Start()

            ClearRenderBuffer()

            Dim spacetop As Integer = Container.Padding.Top
            Dim spaceleft As Integer = Container.Padding.Left

            Dim containerRectangle As Rectangle = Container.ClientRectangle
            containerRectangle.Height = Container.Height

            ' Tracked items are rebuilt only when mUpdateExcalamations is set. The flag is cleared
            ' at the end of the paint, so flags set during this paint are lost.
            If mUpdateExcalamations Then
                InitTrackedItems()
            End If

            ' рисуем текст.
            Dim g As Graphics
            ' If the container cannot give a Graphics object, the method returns here without
            ' rendering.
            Try
                g = Container.CreateGraphics
            Catch ex As Exception
                mMapDrawing = False
                Return
            End Try

            g.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighQuality
            g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias

            ' The drawing origin moves by the smallest map point shown at the current scale. For
            ' example, an offset of 100 with a minimum X of -2000 and a scale of 20 gives a left
            ' origin of 100 + 100 = 200.
            If mapScale <> 0 Then
                spaceleft = mapOffsetX - mapMinPoint.X / mapScale
                spacetop = mapOffsetY - mapMinPoint.Y / mapScale
            Else
                spaceleft = mapOffsetX
                spacetop = mapOffsetY
            End If
            ' Nothing is drawn until SetMapParams has produced a non-zero scale and the universe
            ' is a galaxy.
            If Not mUniverse Is Nothing AndAlso TypeOf mUniverse Is xml_node _
            And mapScale <> 0 Then
                If mUniverse.fv("class") = "galaxy" Then
                    Paint_Galaxy(g, spaceleft, spacetop, mUniverse)
                    ' mMapMoved is cleared only after the galaxy has been drawn, so a pending move
                    ' survives any paint that draws nothing.
                    mMapMoved = False

                    ' When the first call to Paint_InfoPanel returns False, it is called exactly
                    ' once more.
                    If Not Paint_InfoPanel(g) Then
                        Paint_InfoPanel(g)
                    End If
                End If
            End If

            g.Dispose()

            mMapDrawing = False
            mUpdateExcalamations = False

            stopw.Stop()
            ' Rendering is called only after the Graphics object is released and the flags are
            ' reset.
            Rendering()
        End If

    End Sub

#End Region

End Class
