' Handles the map page's mouse input and view state: the constructor hooks the container panel's
' paint, mouse and key events and the scroll bar to this page, then resets the filters. A screen
' pixel maps to map coordinates as (pixel − offset) × scale + mapMinPoint, so the scale is map
' units per pixel. The wheel either scrolls the info panel, when it is visible and under the
' cursor, or zooms about the cursor. A mouse move either pans the view by the cursor delta while
' dragging, or routes hover handling to the info panel or to the map.
Imports System.Drawing.Drawing2D

Partial Public Class page_Map
    Inherits ui_Page_Template


    'Флаг смещения карты
    Private Const sectorViewValue As Single = 0.8F

    Private Const ResourceAreaSize As Integer = 64000


#Region "Map Scrolling"
    ''' <summary>
    ''' mapScale is map units per screen pixel, and mapOffsetX/Y is the screen position where
    ''' mapMinPoint is drawn; the galaxy size limits how far the wheel may zoom out.
    ''' </summary>
    Private mapScale As Single = Nothing, mapOffsetX As Long = Nothing, mapOffsetY As Long = Nothing, mapGalaxyWidth As Long = Nothing, mapGalaxyHeight As Long = Nothing
    Private mapMinPoint As New Point(0, 0)
#End Region

    Private Const SectorInfo As String = "{1005,5} = {1001,3200}, {1001,8939} = {1001,3202},"
    Private Const MapInfo As String = "{1007,10} = {1005,76}/{1005,77}, {1005,5} = {1001,3200},"
    Private Const NonAnalizeInfo As String = "SHIFT = {1025,202}: {1001,1111}/{1001,2004}, "
    Private Const RelocationStationGalaxyInfo As String = "{1001,8939} = {1001,3102}: {1001,11284}, {1007,10} = {1005,76}/{1005,77}"
    Private Const RelocationStationSectorInfo As String = "{1001,8939} = {1001,4803}: {1001,3}, {1007,10} = {1005,76}/{1005,77}"

    Public Sub New(container As Panel, scroll As myVScrollBar, inputBox As TextBox)

        Me.Container = container
        Me.Scroll = scroll
        mForeColor = Color.WhiteSmoke
        mBackColor = Color.Black

        If Not Me.Container Is Nothing Then
                AddHandler Me.Container.Paint, AddressOf Me.Paint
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

            ' The scroll bar is reset to a 0..100 range before its ValueChanged and Scrolling
            ' events are routed to Scrolling.
            If Not Me.Scroll Is Nothing Then
                scroll.Value = 0
                scroll.Maximum = 100
                scroll.Minimum = 0
                AddHandler Me.Scroll.ValueChanged, AddressOf Scrolling
                AddHandler Me.Scroll.Scrolling, AddressOf Scrolling
            End If

            mGroupsState = New Collection
            mGroups = New Collection

            'Сбрасываем все включая и стандарт из настроек
            mEventEnabled = True

            setAvailableWares()

            ResetFilterParams()
        End Sub


    Protected Overrides Sub MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If mEventEnabled Then
            Dim infoPanelBound As Rectangle = ui_draw.uiGetRectangle(0, 0, mStationInfoWidth + Scroll.Width, Container.Height)
            Dim scrollValue As Long
            ' Over the visible info panel the wheel scrolls the list instead of zooming: a
            ' downward turn (negative delta) moves the value one SmallChange further, and the
            ' result is clamped to 0..Maximum.
            If mInfoPanelVisible AndAlso infoPanelBound.Contains(e.Location) Then
                If Not Scroll Is Nothing Then
                    scrollValue = Scroll.Value
                    If e.Delta < 0 Then
                        scrollValue += Scroll.SmallChange
                    ElseIf e.Delta > 0 Then
                        scrollValue -= Scroll.SmallChange
                    End If
                    If scrollValue < 0 Then scrollValue = 0
                    If scrollValue > Scroll.Maximum Then scrollValue = Scroll.Maximum
                    ' mEventEnabled is cleared around the assignment, so the ValueChanged it
                    ' raises reaches Scrolling while event handling is off; the panel is then
                    ' repainted directly.
                    mEventEnabled = False
                    Scroll.Value = scrollValue
                    mEventEnabled = True
                End If
                Paint_InfoPanel(Nothing)
                Return
            End If

            ' This is the map point under the cursor before the zoom; it stays fixed under the
            ' cursor afterwards.
            Dim mapX As Long = CLng((e.X - mapOffsetX) * mapScale + mapMinPoint.X)
            Dim mapY As Long = CLng((e.Y - mapOffsetY) * mapScale + mapMinPoint.Y)
            Dim newScale As Single = 0
            ' Wheel up shrinks the units per pixel by a 7.5th, which zooms in, and wheel down
            ' grows it; for example, a scale of 75 becomes 65 or 85. A zero delta leaves newScale
            ' at 0, which skips the update below.
            If e.Delta > 0 Then
                newScale = mapScale - mapScale / 7.5
            ElseIf e.Delta < 0 Then
                newScale = mapScale + mapScale / 7.5
            End If

            ' Zooming out is capped so the galaxy spans at least 200 pixels in each direction: a
            ' width of 40000 with newScale 250 gives 160 pixels, so the scale is set to 200.
            If mapGalaxyWidth / newScale < 200 Then newScale = mapGalaxyWidth / 200
            If mapGalaxyHeight / newScale < 200 Then newScale = mapGalaxyHeight / 200

            If newScale <> 0 Then
                ' Solving mapX = (e.X − offset) × newScale + mapMinPoint.X for the offset keeps
                ' the same map point under the cursor after the scale change.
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

    Protected Overrides Sub MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' The tracked rectangle is dropped on every move, even while events are disabled.
        mTrackedMapRectange = Nothing

        If mEventEnabled Then
            ' Focus moves to the panel so that the wired KeyDown and KeyUp handlers receive keys.
            sender.Focus()
            mMapMoved = False
            If Not mRenderBuffer Is Nothing Then
                If mRenderBuffer.Contains("relocated_station") Then mRenderBuffer.Remove("relocated_station")
            End If
            ' While dragging, the offsets shift by the cursor delta since the last move, so the
            ' map follows the pointer pixel for pixel: moving from (100,50) to (110,45) adds 10 to
            ' X and −5 to Y. mMouseMoveOffsetX/Y hold the total distance since the drag start.
            If mMouseChangeOffset Then
                mMapWasMoved = True
                If Not mMouseLocation = e.Location Then
                    Dim xOffset As Integer = e.X - mMouseLocation.X
                    Dim yOffset As Integer = e.Y - mMouseLocation.Y

                    mapOffsetX += xOffset
                    mapOffsetY += yOffset
                    mMouseLocation = e.Location
                    mLocalObject = Nothing
                    mMouseMoveOffsetX = e.Location.X - mMouseMoveStartPos.X
                    mMouseMoveOffsetY = e.Location.Y - mMouseMoveStartPos.Y
                    Rendering()

                End If
            Else
                mMapWasMoved = False
                mLocalTrackedObject = Nothing
                mMouseLocation = e.Location

                If mTrackedItems.Contains("galaxy_info") Then
                    Dim trackedItem As ui_draw.uiTRACKED_ITEM = mTrackedItems("galaxy_info")
                End If

                'Координаты области через которую не должен проходить курсор
                Dim infoPanelBound As Rectangle = ui_draw.uiGetRectangle(0, 0, mStationInfoWidth + Scroll.Width, Container.Height)
                If mInfoPanelVisible Then
                    If infoPanelBound.Contains(e.Location) Then
                        mInfoPanelMouseOver = True
                        If mShowSettings Then
                            mSettingsPanelMouseOver = True
                        End If
                    Else
                        ' Leaving the info panel after hovering it with the settings open closes
                        ' the settings and repaints, and skips the hover routing for this move.
                        If mSettingsPanelMouseOver Then
                            mShowSettings = False
                            mSettingsPanelMouseOver = False
                            Painting()
                            Return
                        End If
                    End If
                End If
                If mInfoPanelVisible AndAlso infoPanelBound.Contains(e.Location) Then
                    MouseMoveOverInfoPanel(e)
                Else
                    MouseMoveOverMap(e)
                End If
            End If
        End If
    End Sub
End Class
