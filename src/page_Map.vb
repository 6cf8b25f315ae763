Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Windows.Forms.VisualStyles
Imports System.Xml.Serialization

Partial Public Class page_Map
    Inherits ui_Page_Template

    ''' <summary>
    ''' Root node of the loaded universe data; the fields after it hold nodes picked from it for
    ''' hover, info display, highlighting and relocation.
    ''' </summary>
    Private mUniverse As xml_node = Nothing
    Private mRelations As Collection = Nothing
    Private WithEvents mGalaxyComplex As xml_node = Nothing
    Private mLocalObject As xml_node = Nothing
    Private mObjectInfo As xml_node = Nothing
    Private mShipInfo As xml_node = Nothing
    Private mPlayer As xml_node = Nothing
    Private mRelocatedStationSvgId As String = Nothing
    Private mHighlightObject As xml_node = Nothing
    ''' <summary>
    ''' Shared, so every map page uses the same value of 3.
    ''' </summary>
    Private Shared mHighlightRectValue As Integer = 3
    Private mAnalizedWareId As String = Nothing
    Private mWaresGroups As Collection = Nothing
    Private mFocusedWare As String = Nothing
    Private mShowSettings As Boolean = False
    Private mRenderClusterSize As Integer
    ''' <summary>
    ''' The tracked sector, sector object and map rectangle are Shared, so they persist across page
    ''' instances; MouseMove clears the rectangle on every pointer move.
    ''' </summary>
    Private Shared mTrackedSector As String = Nothing
    Private Shared mTrackedSectorObject As String = Nothing
    Private Shared mTrackedMapRectange As Rectangle
    Private mUpdateExcalamations As Boolean = True
    Private mFullUpdateExclamations As Boolean = False
    Private mMapMoved As Boolean = False
    Private mapSectorViewMode As Boolean = False
    Private Const sectorViewValue As Single = 0.8!
    Private mLocalTrackedObject As xml_node = Nothing
    ''' <summary>
    ''' GetSetting returns the stored string, or the default when nothing is stored, and VB converts
    ''' it to Boolean when the field is initialised, so these toggles restore what was saved.
    ''' </summary>
    Private mSettingsShowShips As Boolean = GetSetting(Application.ProductName, "Settings", "MapShowShips", True)
    Private mSettingsShowWreck As Boolean = GetSetting(Application.ProductName, "Settings", "MapShowWreck", True)
    Private mSettingsShowLasertower As Boolean = GetSetting(Application.ProductName, "Settings", "MapShowLasertower", True)
    Private mSettingsHighways As Boolean = GetSetting(Application.ProductName, "Settings", "MapHighways", True)
    Private Shared mSettingsHighwaysGuidance As Boolean = GetSetting(Application.ProductName, "Settings", "MapHighwaysGuidance", True)
    Private mSettingsTradeRelation As Boolean = GetSetting(Application.ProductName, "Settings", "MapTradeRelation", True)
    ''' <summary>
    ''' The analysis, political, imported-area, abandoned-ship and agent toggles are not read from
    ''' storage and always start False on a new page.
    ''' </summary>
    Private mSettingsAnalize As Boolean = False
    Private mSettingsAnalyzeOffers As Boolean = False
    Private mSettingsAnalyzeOffersBest As Boolean = False
    Private mSettingsPoliticalMap As Boolean = False
    Private mSettingsShowKhaakStation As Boolean = GetSetting(Application.ProductName, "Settings", "MapShowKhaak", True)
    Private mSettingsShowFactionColor As Boolean = GetSetting(Application.ProductName, "Settings", "MapFactionColor", True)
    Private mSettingsShowResourceAreas As Boolean = GetSetting(Application.ProductName, "Settings", "MapResourceAreas", False)
    Private mSettingsShowImportedAreas As Boolean = False
    Private mSettingsShowAbandonedShips As Boolean = False
    Private mSettingShowAgentsStations As Boolean = False

    Private TrackedRegionsToolTip As ToolTip = Nothing
    Private TrackedRegions As Collection = Nothing

    Private TrackedAreas As Collection = Nothing
    Private TrackedResourceAreaToolTip As ToolTip = Nothing
    Private TrackedResourceAreaId As String = Nothing
    ''' <summary>
    ''' Fixed extent in map units, unlike the pixel sizes used elsewhere on the page.
    ''' </summary>
    Private ResourceAreaSize As Integer = 64000
    Private mTooltipBalanceMode As Boolean = False
    Private mTooltipEnabled As Boolean = True

    ''Scale of Map( 0 is all galaxy visible)
    Private mapScale As Single = 0
    ''X offset of left tom corner on screen. '0 - left side of screen
    Private mapOffsetX As Long = 0
    ''Y offset of left tom corner on screen. '0 - up side of screen
    Private mapOffsetY As Long = 0
    ''Screen width
    Private mapGalaxyWidth As Long = 0
    ''Screen height
    Private mapGalaxyHeight As Long = 0
    ''Minimum point x and y
    Private mapMinPoint As Point = New Point(0, 0)

    'Tracing mouse buttons
    Private mMouseChangeOffset As Boolean = False


    'Indicator of map drawing
    Private mMapDrawing As Boolean = False

    ''' <summary>
    ''' The drag start point stays fixed for the whole drag, while mMouseLocation is updated on each
    ''' move, so the two give the total offset and the per-step offset.
    ''' </summary>
    Private mMouseMoveStartPos As Point
    Private Shared mMouseLocation As Point = Nothing

    Private Shared mRelocatedStation As xml_node = Nothing

    Private mMapWasMoved As Boolean = False
    ''' <summary>
    ''' The info panel is a strip at the left edge, this many pixels wide plus the scrollbar width;
    ''' MouseWheel and MouseMove both hit-test against it.
    ''' </summary>
    Private mStationInfoWidth As Integer = 400
    Private mStationInfoHeight As Integer = 0
    Private mInfoPanelVisible As Boolean = False
    Private mInfoPanelMouseOver As Boolean = False
    Private mSettingsPanelMouseOver As Boolean = False
    ''' <summary>
    ''' A value of -1 means no price has been set.
    ''' </summary>
    Private min_sell_price As Integer = -1
    Private max_buy_price As Integer = -1
    Private mSearchEnabled As Boolean = False
    Private mSearchMask As String = Nothing
    Private mFilterEnabled As Boolean = False
    Private mFilterParams As xml_node = Nothing

    ''' <summary>
    ''' Two separate lock objects, so the sector-scale work and the full-view-scale work each have
    ''' their own lock.
    ''' </summary>
    Private mSectorsScaleSyncLock As Object = New Object
    Private mSectorsFullViewScaleSyncLock As Object = New Object

    Private Const StationInfo As String =
            "{1001,8939} = {30002,161},"

    Private Const SectorInfo As String =
            "{1005,5} = {1001,3200}, " &
            "{1001,8939} = {1001,3202},"

    Private Const MapInfo As String =
            "{1007,10} = {1005,76}/{1005,77}, " &
            "{1005,5} = {1001,3200},"

    Private Const NonAnalyzeInfo As String =
            "SHIFT = {1025,202}: {1001,4817}, "

    Private Const AnalyzeOffersBest As String =
            "CTRL = {30251,4120}, "

    Private Const SettingsInfo As String =
            "{1001,8938} = {1001,2679}."

    Private Const RelocationStationGalaxyInfo As String =
            "{1001,8939} = {1001,3102}: {1001,11284}, " &
            "{1007,10} = {1005,76}/{1005,77}"

    Private Const RelocationStationSectorInfo As String =
            "{1001,8939} = {1001,4803}: {1001,3}, " &
            "{1007,10} = {1005,76}/{1005,77}"

    Public Event StatonRelocated As StatonRelocatedEventHandler
    Public Event FilterOrSearchDisabled As FilterOrSearchDisabledEventHandler

    ''' <summary>
    ''' Create page
    ''' </summary>
    Public Sub New(container As Panel, scroll As myVScrollBar, inputBox As TextBox)


        ' Container and Scroll are stored before any handler is attached, because the handlers
        ' read these properties.
        Me.Container = container
        Me.Scroll = scroll

        mForeColor = Color.WhiteSmoke
        mBackColor = Color.Black

        ' Without a container the page still builds, but it gets no paint, mouse or keyboard
        ' events.
        If (Not Me.Container Is Nothing) Then
            AddHandler Me.Container.Paint, AddressOf Paint

            AddHandler Me.Container.MouseMove, AddressOf MouseMove
            AddHandler Me.Container.MouseLeave, AddressOf MouseLeave

            AddHandler Me.Container.MouseWheel, AddressOf MouseWheel
            AddHandler Me.Container.MouseClick, AddressOf MouseClick
            AddHandler Me.Container.MouseDoubleClick, AddressOf MouseDoubleClick

            AddHandler Me.Container.MouseDown, AddressOf MouseDown
            AddHandler Me.Container.MouseUp, AddressOf MouseUp

            AddHandler Me.Container.KeyDown, AddressOf KeyDown
            AddHandler Me.Container.KeyUp, AddressOf KeyUp

        End If

        If (Not Me.Scroll Is Nothing) Then

            'Меняем начальные значения скроллбара, чтобы угол соответствовал
            '0;0 холста
            scroll.Value = 0
            ' A range of 0 to 100 is the starting state; the scroll value is clamped against
            ' Maximum when the mouse wheel is used over the info panel.
            scroll.Maximum = 100
            scroll.Minimum = 0

            ' ValueChanged and the custom Scrolling event both go to the same handler, so setting
            ' the value in code and dragging the scrollbar redraw in the same way.
            AddHandler Me.Scroll.ValueChanged, AddressOf Me.Scrolling

            AddHandler Me.Scroll.Scrolling, AddressOf Me.Scrolling

        End If

        Me.mGroupsState = New Collection
        Me.mGroups = New Collection

        ' Events are enabled only once the collections exist; the flag is cleared again for a
        ' moment when the scroll value is set from code.
        mEventEnabled = True

        setAvailableWares()

        ResetFilterParams()
    End Sub

    Protected Overrides Sub MouseWheel(sender As Object, e As MouseEventArgs)
        If mEventEnabled Then
            ' The hit rectangle runs from the top-left corner for the full container height; with
            ' the default width of 400 and a 17 px scrollbar, a wheel event at X < 417 scrolls the
            ' panel and does not zoom.
            Dim infoRect As Rectangle = ui_draw.uiGetRectangle(0, 0, mStationInfoWidth + Scroll.Width, Container.Height)
            Dim scrollValue As Long
            If mInfoPanelVisible AndAlso infoRect.Contains(e.Location) Then
                If Scroll IsNot Nothing Then
                    scrollValue = Scroll.Value
                    ' Each wheel notch moves by one SmallChange, down for a negative Delta; for
                    ' example, Value 95 with SmallChange 10 gives 105, which is clamped to a
                    ' Maximum of 100.
                    If e.Delta < 0 Then
                        scrollValue = scrollValue + Scroll.SmallChange
                    ElseIf e.Delta > 0 Then
                        scrollValue = scrollValue - Scroll.SmallChange
                    End If
                    If scrollValue < 0 Then
                        scrollValue = 0
                    End If
                    If scrollValue > Scroll.Maximum Then
                        scrollValue = Scroll.Maximum
                    End If
                    ' The flag is cleared while Value is set, so handlers that check mEventEnabled
                    ' ignore the change it raises; the panel is then repainted once, directly.
                    mEventEnabled = False
                    Scroll.Value = scrollValue
                    mEventEnabled = True
                End If
                Paint_InfoPanel(Nothing)
                Exit Sub
            End If

            ' Converts the cursor's screen pixel to map units (mapScale is map units per pixel),
            ' so the point under the cursor can be kept fixed during the zoom.
            Dim mapX As Long = CLng((e.X - mapOffsetX) * mapScale + mapMinPoint.X)
            Dim mapY As Long = CLng((e.Y - mapOffsetY) * mapScale + mapMinPoint.Y)
            Dim newScale As Single = 0
            If e.Delta > 0 Then
                ' Each notch changes the scale by 1/7.5 of its value: 1000 becomes about 866.7
                ' when zooming in, or about 1133.3 when zooming out.
                newScale = mapScale - mapScale / 7.5
            ElseIf e.Delta < 0 Then
                newScale = mapScale + mapScale / 7.5
            End If
            ' These checks cap the scale at the extent divided by 200, so at least 200 pixels
            ' always span the width and height; with a width of 400000, any scale above 2000 is
            ' set to 2000.
            If mapGalaxyWidth / newScale < 200 Then
                newScale = mapGalaxyWidth / 200
            End If
            If mapGalaxyHeight / newScale < 200 Then
                newScale = mapGalaxyHeight / 200
            End If
            ' A zero Delta, or a mapScale still at 0, leaves newScale at 0 and skips the zoom.
            If newScale <> 0 Then
                ' Solves mapX = (e.X - offset) * newScale + mapMinPoint.X for offset, so the same
                ' map point stays under the cursor at the new scale.
                Dim newOffsetX As Long = CLng(e.X + (mapMinPoint.X - mapX) / newScale)
                Dim newOffsetY As Long = CLng(e.Y + (mapMinPoint.Y - mapY) / newScale)
                mapOffsetX = newOffsetX
                mapOffsetY = newOffsetY
                mapScale = newScale
                mMapMoved = True
                mUpdateExcalamations = True
                Painting()
            End If
        End If
    End Sub

    Protected Overrides Sub MouseMove(sender As Object, e As MouseEventArgs)
        ' Cleared on every move, so no stale tracked rectangle remains after the pointer has
        ' moved.
        mTrackedMapRectange = Nothing
        If mEventEnabled Then
            ' Keeps focus on the container, so the KeyDown and KeyUp handlers attached to it
            ' receive keys while the mouse is over the map.
            sender.Focus()
            mMapMoved = False
            ' The relocated station entry is removed from the render buffer on each move, so it is
            ' drawn again at the new position.
            If mRenderBuffer IsNot Nothing AndAlso mRenderBuffer.Contains("relocated_station") Then
                mRenderBuffer.Remove("relocated_station")
            End If
            ' While dragging, the pointer's movement since the last event is added straight to the
            ' pixel offsets; a move from (100,100) to (110,95) shifts the map by +10, -5.
            If mMouseChangeOffset Then
                mMapWasMoved = True
                ' A move event at the same position as before does not pan, and it falls through
                ' without any hover handling.
                If Not mMouseLocation = e.Location Then
                    Dim dx As Integer = e.X - mMouseLocation.X
                    Dim dy As Integer = e.Y - mMouseLocation.Y
                    mapOffsetX += dx
                    mapOffsetY += dy
                    mMouseLocation = e.Location
                    ' The hovered object is dropped during a pan, and the method returns before
                    ' the hover checks run.
                    mLocalObject = Nothing
                    ' These offsets are measured from the drag start, not from the last event, so
                    ' they hold the total drag so far.
                    mMouseMoveOffsetX = e.Location.X - mMouseMoveStartPos.X
                    mMouseMoveOffsetY = e.Location.Y - mMouseMoveStartPos.Y
                    Rendering()
                    Exit Sub
                End If
            Else
                ' Without a drag, the pan flags and the tracked object are reset, and
                ' mMouseLocation is updated so a later drag measures from here.
                mMapWasMoved = False
                mLocalTrackedObject = Nothing
                mMouseLocation = e.Location
                If mTrackedItems.Contains("galaxy_info") Then
                    Dim galaxyInfoItem As ui_draw.uiTRACKED_ITEM = mTrackedItems("galaxy_info")
                End If
                Dim infoRect As Rectangle = ui_draw.uiGetRectangle(0, 0, mStationInfoWidth + Scroll.Width, Container.Height)
                If mInfoPanelVisible Then
                    If infoRect.Contains(e.Location) Then
                        mInfoPanelMouseOver = True
                        If mShowSettings Then
                            mSettingsPanelMouseOver = True
                        End If
                    ElseIf mSettingsPanelMouseOver Then
                        mShowSettings = False
                        mSettingsPanelMouseOver = False
                        Painting()
                        Exit Sub
                    End If
                End If
                ' Pointer moves over the visible panel go to the panel handler; all other moves go
                ' to the map hover logic.
                If mInfoPanelVisible AndAlso infoRect.Contains(e.Location) Then
                    MouseMoveOverInfoPanel(e)
                    Exit Sub
                End If
                MouseMoveOverMap(e)
            End If
        End If
    End Sub

End Class
