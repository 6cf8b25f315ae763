Imports System.Drawing.Drawing2D
Imports X4Builder.translate
Imports System.Runtime.InteropServices
Imports System.Drawing.Text

Public Class page_ShipComparison
    Inherits ui_Page_Template

    ''' <summary>
    ''' Ships in display order, keyed by each node's "key" item. SetShip and RemoveShip keep every
    ''' node's "index" item equal to its 1-based position here, and SetShip relies on that to put a
    ''' re-set ship back in its slot.
    ''' </summary>
    Private mShips As Collection
    ''' <summary>
    ''' Maxima across the current ships, one entry per metric. PrepareShips rebuilds it from scratch
    ''' on every add or remove, and each Paint_ section reads its scale from it, so PrepareShips
    ''' must run before Painting whenever mShips changes.
    ''' </summary>
    Private mShipsStatistics As xml_node

    ''' <summary>
    ''' Attaches the page to a host panel and an optional scroll bar. Either may be Nothing: the
    ''' matching event hookup is then skipped, and without a container Painting returns at once.
    ''' </summary>
    Public Sub New(ByVal container As Panel, ByVal scroll As myVScrollBar)

        Me.Container = container
        Me.Scroll = scroll


        ' Fallback colours, used only when no container is given. Otherwise the panel's own
        ' colours replace them just below.
        Me.mForeColor = Color.Black
        Me.mBackColor = Color.White

        If Not Me.Container Is Nothing Then

            Me.mForeColor = Me.Container.ForeColor
            Me.mBackColor = Me.Container.BackColor

            ' All repaints and all mouse input arrive through these container events. The page
            ' draws straight onto the panel instead of hosting child controls, and it finds what
            ' was clicked through the regions it records in mTrackedItems while painting.
            AddHandler Me.Container.Paint, AddressOf Me.Paint
            AddHandler Me.Container.MouseMove, AddressOf Me.MouseMove
            AddHandler Me.Container.MouseLeave, AddressOf Me.MouseLeave
            AddHandler Me.Container.MouseWheel, AddressOf Me.MouseWheel
            AddHandler Me.Container.MouseClick, AddressOf Me.MouseClick

        End If

        If Not Me.Scroll Is Nothing Then

            ' The scroll range starts empty. Painting sets the real range through UpdateScroll
            ' once the sections have measured their height.
            scroll.Value = 0
            scroll.Maximum = 0
            scroll.Minimum = 0

            ' The value change and the live drag both go to the same handler, so the view follows
            ' the thumb while it is being dragged as well as after it is released.
            AddHandler Me.Scroll.ValueChanged, AddressOf Me.Scrolling
            AddHandler Me.Scroll.Scrolling, AddressOf Me.Scrolling

        End If

        Me.mGroups = New Collection
        Me.mGroupsState = New Collection

        Me.mShips = New Collection

        ' While this is True, every Painting call ends by passing the measured layout height to
        ' UpdateScroll.
        Me.mEventEnabled = True

    End Sub

    ''' <summary>
    ''' Adds a ship to the comparison, or moves it back to the slot stored in its "index" item when
    ''' its key is already present. It then rebuilds the maxima and repaints. A ship node without a
    ''' "key" item is ignored.
    ''' </summary>
    Public Sub SetShip(ByVal ship As xml_node)

        Dim i As Integer

        If Not ship Is Nothing Then
            If ship.Item("key") Is Nothing Then Exit Sub

            i = 0
            ' Example of re-setting a present key: a ship with index 3 in a list of five gives i =
            ' 2. The entry is removed, and the Add below inserts the node after the 2nd item, so
            ' it lands at position 3 again.
            If Me.mShips.Contains(ship.Item("key")) Then

                i = ship.Item("index") - 1

                Me.mShips.Remove(ship.Item("key"))
                ' An "index" item below 1 would give a negative i, so it is clamped to 0.
                If i < 0 Then
                    i = 0
                End If

            Else

                ' A new ship goes after the last entry. With four ships present it is stored with
                ' index 5 and added after position 4.
                i = Me.mShips.Count
                ship("index") = i + 1

            End If

            ' This flag is set on the node while it is in the comparison; RemoveShip clears it.
            ship("comparison") = 1
            ' The collection key is the node's key item. A second node with the same key therefore
            ' replaces the first, through the removal above, instead of appearing twice.
            Me.mShips.Add(ship, ship.Item("key"), Nothing, i)

            ' PrepareShips runs before Painting because every section reads its scale from
            ' mShipsStatistics, which must reflect the list as changed here.
            Call Me.PrepareShips()
            Call Me.Painting()

        End If

    End Sub

    ''' <summary>
    ''' Drops a ship by key, renumbers the remaining "index" items to match their positions, and
    ''' rebuilds the maxima and the view. A ship whose key is not in the list still triggers the
    ''' renumbering and the repaint.
    ''' </summary>
    Public Sub RemoveShip(ByVal ship As xml_node)

        Dim i As Integer

        If Not ship Is Nothing Then
            If ship.Item("key") Is Nothing Then Exit Sub

            If Me.mShips.Contains(ship.Item("key")) Then
                ' The comparison flag is cleared only when the key was found, so a node that was
                ' never added keeps its items unchanged.
                ship("comparison") = Nothing
                Me.mShips.Remove(ship.Item("key"))
            End If

            If Me.mShips.Count > 0 Then
                ' Renumbering keeps index equal to position, which SetShip relies on to reinsert a
                ' ship where it was. For example, removing the 2nd of four ships turns the indices
                ' 1, 3, 4 into 1, 2, 3.
                For i = 1 To Me.mShips.Count
                    CType(Me.mShips(i), xml_node).Item("index") = i
                Next
            End If

            Me.PrepareShips()
            Me.Painting()

        End If

    End Sub

    ''' <summary>
    ''' Redraws the whole page into an off-screen buffer and copies it to the container in one step.
    ''' dy starts at minus the scroll offset, and each section advances it by the height it takes,
    ''' visible or not. At the end dy is the content height minus the offset, and that is what
    ''' UpdateScroll receives.
    ''' </summary>
    Protected Overrides Sub Painting()

        Dim scroll_value As Long
        Dim dy As Integer
        Dim paddingleft As Integer

        Dim buffer As BufferedGraphics
        Dim g As Graphics
        Dim containerGraphics As Graphics = Nothing
        Dim p As Pen

        ' Without a container there is nothing to draw on, and the scroll range is left as it was.
        If Container Is Nothing Then Exit Sub

        scroll_value = 0
        If Not Me.Scroll Is Nothing Then
            scroll_value = Me.Scroll.Value
        End If

        ' Example: scrolled down by 120, the first caption is placed at y = -120. If it lies
        ' outside the clip it is not drawn, but its height is still counted.
        dy = -scroll_value
        paddingleft = Container.Padding.Left

        ' InitTrackedItems runs before any section, because every section appends its hit regions
        ' to mTrackedItems during this pass.
        Call InitTrackedItems()

        Try

            ' The allocation is wrapped so that any failure ends the repaint quietly. The panel
            ' then keeps its previous image, and the scroll range is not updated.
            containerGraphics = Container.CreateGraphics
            buffer = BufferedGraphicsManager.Current.Allocate(containerGraphics, Container.DisplayRectangle)
            g = buffer.Graphics

        Catch ex As Exception
            If Not containerGraphics Is Nothing Then containerGraphics.Dispose()
            Exit Sub
        End Try

        p = New Pen(Color.LightGray, 1)

        ' The buffer is cleared to the page background first, so no earlier image shows through
        ' areas the sections leave empty.
        g.Clear(Me.mBackColor)

        ' With no ships only the background is rendered. mShipsStatistics exists only after
        ' PrepareShips, and ships enter the list only through SetShip, which runs PrepareShips
        ' first.
        If Not Me.mShips Is Nothing Then
            If Me.mShips.Count > 0 Then

                ' The order of these calls is the vertical order on screen. dy is passed ByRef, so
                ' each section starts right below the one before it.
                Paint_Hull(g, paddingleft, dy)
                Paint_Shield(g, paddingleft, dy)
                Paint_Radar(g, paddingleft, dy)

                Paint_Speed(g, paddingleft, dy)
                Paint_Acceleration(g, paddingleft, dy)
                Paint_Boost(g, paddingleft, dy)
                Paint_Travel(g, paddingleft, dy)
                Paint_Yaw(g, paddingleft, dy)
                Paint_Pitch(g, paddingleft, dy)
                Paint_Roll(g, paddingleft, dy)

                ' The cargo and docking sections can leave themselves out entirely when
                ' PrepareShips recorded no maximum for them. They then add nothing to dy.
                Paint_Container(g, paddingleft, dy)
                Paint_Solid(g, paddingleft, dy)
                Paint_Liquid(g, paddingleft, dy)
                Paint_Condensate(g, paddingleft, dy)

                Paint_Dock_S(g, paddingleft, dy)
                Paint_Dock_M(g, paddingleft, dy)
                Paint_Ship_S(g, paddingleft, dy)
                Paint_Ship_M(g, paddingleft, dy)

                Paint_Crew(g, paddingleft, dy)

                Paint_Unit(g, paddingleft, dy)
                Paint_Missile(g, paddingleft, dy)
                Paint_Deployable(g, paddingleft, dy)

                Paint_Countermeasure(g, paddingleft, dy)

            End If
        End If

        ' The finished frame replaces the visible area in one copy, so the sections are never seen
        ' half drawn.
        buffer.Render(containerGraphics)

        p.Dispose()
        g.Dispose()
        buffer.Dispose()
        containerGraphics.Dispose()


        ' At this point dy is the laid-out height minus the scroll offset. For example, with an
        ' offset of 120 and content 900 pixels tall, dy is 780.
        If Me.mEventEnabled Then

            Call Me.UpdateScroll(scroll_value, dy)

        End If


    End Sub

    ''' <summary>
    ''' Draws the hull group: a caption row and then, unless the group is collapsed, one bar row per
    ''' ship. Every Paint_ section below follows the same layout: caption, hit regions, height
    ''' bookkeeping, then the rows.
    ''' </summary>
    Private Sub Paint_Hull(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer)

        Dim trect As Rectangle
        Dim titem As uiTRACKED_ITEM
        Dim t As String

        trect = New Rectangle
        ' The caption runs from dx to 5 pixels short of the clip's right edge and is one fixed
        ' group height tall, so its height does not depend on the text.
        trect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim group_name As String = "hull"
        ' SetGroup must run before mGroups(group_name) is read, both for the caption's collapsed
        ' state and for the row check further down.
        Call Me.SetGroup(group_name, Nothing, True)

        ' A caption outside the visible clip is neither drawn nor given hit regions. Its height is
        ' still added to dy below, so later sections keep the same positions whether or not this
        ' one is on screen.
        If RectangleF.Intersect(g.VisibleClipBounds, trect).IsEmpty Then

        Else
            t = translate.Languages.GetText("{1001,1}")

            ' uiDraw_GroupCaption returns the hit regions it drew. Only the ones the page needs
            ' later are copied into mTrackedItems, which InitTrackedItems reset at the start of
            ' this Painting pass.
            For Each titem In uiDraw_GroupCaption(True, t, Nothing, Me.mGroups(group_name).Collapsed, g, trect, uiF_BOLD, Me.mGroupBackColor, Me.mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

                With titem

                    Select Case .Style

                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser

                            ' The collapser region carries its group object. A click on it can
                            ' then reach the same group whose Collapsed flag decides below whether
                            ' the rows are drawn.
                            .Tag = Me.mGroups(group_name)
                            Me.mTrackedItems.Add(titem)

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn

                            ' Column and text regions are kept only when they have tip text. Each
                            ' kept region gets its own ToolTip instance, so regions without tips
                            ' create no ToolTip objects.
                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                        Case uiSTYLES_TRACKED_ITEM.Text

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                    End Select

                End With

            Next

        End If

        ' The caption height is counted even when the caption was culled, so the scroll range
        ' stays correct.
        dy = dy + trect.Height

        ' A collapsed group adds only its caption height to the layout and registers no row hit
        ' regions.
        If Not Me.mGroups(group_name).Collapsed Then
            ' Row shading restarts in every group, so the first ship row of each group always gets
            ' the plain background.
            Me.mNextItemIsOdd = True
            ' lignes
            For Each ship As xml_node In Me.mShips

                Dim tv As Single

                ' properties.hull.max is only a fallback for ships with no statistics.hull_max.
                ' PrepareShips builds the scale with the same fallback.
                tv = ship("properties.hull.max")

                If Not ship("statistics.hull_max") Is Nothing Then

                    ' statistics.hull_max is used whenever it is present, even if
                    ' properties.hull.max is larger.
                    tv = ship("statistics.hull_max")

                End If


                ' Rows start one cell height to the right of the caption. The light bar length is
                ' tv over the largest hull_max. For example, 6000 against a best of 8000 fills
                ' three quarters of the bar.
                Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, GetShipName(ship), tv, Me.mShipsStatistics("hull_max"), "{1001,118}", ship)

                ' Flipping after each ship alternates backgrounds within the group.
                ' Paint_ShipValue reads this flag for the row it is drawing.
                Me.mNextItemIsOdd = Not Me.mNextItemIsOdd

            Next
        End If


    End Sub

    ''' <summary>
    ''' Shield group. Rows show statistics.shield and scale against the largest shield value found
    ''' by PrepareShips. Unlike hull and radar, there is no fallback key.
    ''' </summary>
    Private Sub Paint_Shield(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer)

        Dim trect As Rectangle
        Dim titem As uiTRACKED_ITEM
        Dim t As String

        trect = New Rectangle
        trect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim group_name As String = "shield"
        Call Me.SetGroup(group_name, Nothing, True)

        If RectangleF.Intersect(g.VisibleClipBounds, trect).IsEmpty Then

        Else
            t = translate.Languages.GetText("{1001,2}")


            For Each titem In uiDraw_GroupCaption(True, t, Nothing, Me.mGroups(group_name).Collapsed, g, trect, uiF_BOLD, Me.mGroupBackColor, Me.mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

                With titem

                    Select Case .Style

                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser

                            .Tag = Me.mGroups(group_name)
                            Me.mTrackedItems.Add(titem)

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                        Case uiSTYLES_TRACKED_ITEM.Text

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                    End Select

                End With

            Next

        End If

        dy = dy + trect.Height

        ' Like every other section, the rows are drawn only while the shield group is expanded.
        ' Each row adds its bar height plus a 3-pixel separator to dy.
        If Not Me.mGroups(group_name).Collapsed Then
            Me.mNextItemIsOdd = True
            ' lignes - shields
            For Each ship As xml_node In Me.mShips

                ' The row value and the scale both come from statistics.shield, so the best ship's
                ' bar is always full length.
                Call Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, GetShipName(ship), ship("statistics.shield"), Me.mShipsStatistics("shield_max"), "{1001,118}", ship)

                Me.mNextItemIsOdd = Not Me.mNextItemIsOdd

            Next
        End If

    End Sub

    ''' <summary>
    ''' Radar group. Like hull, it prefers statistics.radar_range_max for each ship and falls back
    ''' to properties.radar.range when that item is missing.
    ''' </summary>
    Private Sub Paint_Radar(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer)

        Dim trect As Rectangle
        Dim titem As uiTRACKED_ITEM
        Dim t As String

        trect = New Rectangle
        trect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim group_name As String = "radar"
        Call Me.SetGroup(group_name, Nothing, True)

        If RectangleF.Intersect(g.VisibleClipBounds, trect).IsEmpty Then

        Else
            t = translate.Languages.GetText("{1001,2426}")


            For Each titem In uiDraw_GroupCaption(True, t, Nothing, Me.mGroups(group_name).Collapsed, g, trect, uiF_BOLD, Me.mGroupBackColor, Me.mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

                With titem

                    Select Case .Style

                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser

                            .Tag = Me.mGroups(group_name)
                            Me.mTrackedItems.Add(titem)

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                        Case uiSTYLES_TRACKED_ITEM.Text

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                    End Select

                End With

            Next

        End If

        dy = dy + trect.Height

        If Not Me.mGroups(group_name).Collapsed Then
            Me.mNextItemIsOdd = True
            ' lignes - radars
            For Each ship As xml_node In Me.mShips

                Dim tv As Single
                tv = ship("properties.radar.range")

                ' A ship with statistics.radar_range_max uses it even if properties.radar.range is
                ' larger. PrepareShips builds the scale with the same fallback.
                If Not ship("statistics.radar_range_max") Is Nothing Then
                    tv = ship("statistics.radar_range_max")
                End If

                ' The value and the scale are both divided by 1000, so the bar ratio is unchanged
                ' and only the printed figures shrink. For example, 25000 is shown as 25, and a
                ' best of 40000 appears as 40 in the tooltip.
                Call Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, GetShipName(ship), tv / 1000, Me.mShipsStatistics("radar_range_max") / 1000, "{1001,108}", ship)

                Me.mNextItemIsOdd = Not Me.mNextItemIsOdd

            Next
        End If

    End Sub

    ''' <summary>
    ''' Crew group. Each row shows the ship's people capacity plus one, scaled against the largest
    ''' properties.statistics.max.capacity.crew among the ships.
    ''' </summary>
    Private Sub Paint_Crew(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer)

        Dim trect As Rectangle
        Dim titem As uiTRACKED_ITEM
        Dim t As String

        trect = New Rectangle
        trect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim group_name As String = "crew"
        Call Me.SetGroup(group_name, Nothing, True)

        If RectangleF.Intersect(g.VisibleClipBounds, trect).IsEmpty Then

        Else
            t = translate.Languages.GetText("{1001,8057}")


            For Each titem In uiDraw_GroupCaption(True, t, Nothing, Me.mGroups(group_name).Collapsed, g, trect, uiF_BOLD, Me.mGroupBackColor, Me.mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

                With titem

                    Select Case .Style

                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser

                            .Tag = Me.mGroups(group_name)
                            Me.mTrackedItems.Add(titem)

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                        Case uiSTYLES_TRACKED_ITEM.Text

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                    End Select

                End With

            Next

        End If

        dy = dy + trect.Height

        If Not Me.mGroups(group_name).Collapsed Then
            Me.mNextItemIsOdd = True
            ' lignes - crew
            For Each ship As xml_node In Me.mShips
                ' Example: a people capacity of 10 is shown as 11. This section passes no unit
                ' text key.
                Call Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, GetShipName(ship), ship("properties.people.capacity") + 1, Me.mShipsStatistics("crew_max"), Nothing, ship)
                Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
            Next
        End If

    End Sub

    ''' <summary>
    ''' Unit group. Rows show statistics.units against the largest statistics.units among the ships,
    ''' with no unit text.
    ''' </summary>
    Private Sub Paint_Unit(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer)

        Dim trect As Rectangle
        Dim titem As uiTRACKED_ITEM
        Dim t As String

        trect = New Rectangle
        trect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim group_name As String = "unit"
        Call Me.SetGroup(group_name, Nothing, True)

        If RectangleF.Intersect(g.VisibleClipBounds, trect).IsEmpty Then

        Else
            t = translate.Languages.GetText("{1001,8061}")


            For Each titem In uiDraw_GroupCaption(True, t, Nothing, Me.mGroups(group_name).Collapsed, g, trect, uiF_BOLD, Me.mGroupBackColor, Me.mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

                With titem

                    Select Case .Style

                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser

                            .Tag = Me.mGroups(group_name)
                            Me.mTrackedItems.Add(titem)

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                        Case uiSTYLES_TRACKED_ITEM.Text

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                    End Select

                End With

            Next

        End If

        dy = dy + trect.Height

        If Not Me.mGroups(group_name).Collapsed Then
            Me.mNextItemIsOdd = True
            ' lignes - units
            For Each ship As xml_node In Me.mShips
                ' The scale is the unit_max entry collected by PrepareShips. If no ship has a
                ' positive unit count, the rows show only the dark background bar.
                Call Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, GetShipName(ship), ship("statistics.units"), Me.mShipsStatistics("unit_max"), Nothing, ship)
                Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
            Next
        End If

    End Sub

    ''' <summary>
    ''' Missile group. Rows show statistics.missiles against the largest such count, with no unit
    ''' text.
    ''' </summary>
    Private Sub Paint_Missile(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer)

        Dim trect As Rectangle
        Dim titem As uiTRACKED_ITEM
        Dim t As String

        trect = New Rectangle
        trect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim group_name As String = "missile"
        Call Me.SetGroup(group_name, Nothing, True)

        If RectangleF.Intersect(g.VisibleClipBounds, trect).IsEmpty Then

        Else
            t = translate.Languages.GetText("{1001,8062}")


            For Each titem In uiDraw_GroupCaption(True, t, Nothing, Me.mGroups(group_name).Collapsed, g, trect, uiF_BOLD, Me.mGroupBackColor, Me.mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

                With titem

                    Select Case .Style

                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser

                            .Tag = Me.mGroups(group_name)
                            Me.mTrackedItems.Add(titem)

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                        Case uiSTYLES_TRACKED_ITEM.Text

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                    End Select

                End With

            Next

        End If

        dy = dy + trect.Height

        If Not Me.mGroups(group_name).Collapsed Then
            Me.mNextItemIsOdd = True
            ' lignes - missiles
            For Each ship As xml_node In Me.mShips
                ' The ship with the most missiles gets a full light bar, and the others get
                ' proportionally shorter ones.
                Call Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, GetShipName(ship), ship("statistics.missiles"), Me.mShipsStatistics("missile_max"), Nothing, ship)
                Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
            Next
        End If


    End Sub

    ''' <summary>
    ''' Deployable group. Rows show statistics.deployables against the largest such count, with no
    ''' unit text.
    ''' </summary>
    Private Sub Paint_Deployable(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer)

        Dim trect As Rectangle
        Dim titem As uiTRACKED_ITEM
        Dim t As String

        trect = New Rectangle
        trect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim group_name As String = "deployable"
        Call Me.SetGroup(group_name, Nothing, True)

        If RectangleF.Intersect(g.VisibleClipBounds, trect).IsEmpty Then

        Else
            t = translate.Languages.GetText("{1001,8064}")


            For Each titem In uiDraw_GroupCaption(True, t, Nothing, Me.mGroups(group_name).Collapsed, g, trect, uiF_BOLD, Me.mGroupBackColor, Me.mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

                With titem

                    Select Case .Style

                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser

                            .Tag = Me.mGroups(group_name)
                            Me.mTrackedItems.Add(titem)

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                        Case uiSTYLES_TRACKED_ITEM.Text

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                    End Select

                End With

            Next

        End If

        dy = dy + trect.Height

        If Not Me.mGroups(group_name).Collapsed Then
            Me.mNextItemIsOdd = True
            ' lignes - deployable
            For Each ship As xml_node In Me.mShips
                ' Same pattern as the missile rows, driven by the deployable_max entry collected
                ' by PrepareShips.
                Call Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, GetShipName(ship), ship("statistics.deployables"), Me.mShipsStatistics("deployable_max"), Nothing, ship)
                Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
            Next
        End If


    End Sub

    ''' <summary>
    ''' Countermeasure group. This is the last section Painting calls, so dy after it is the full
    ''' laid-out height that Painting hands to UpdateScroll.
    ''' </summary>
    Private Sub Paint_Countermeasure(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer)

        Dim trect As Rectangle
        Dim titem As uiTRACKED_ITEM
        Dim t As String

        trect = New Rectangle
        trect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim group_name As String = "countermeasure"
        Call Me.SetGroup(group_name, Nothing, True)

        If RectangleF.Intersect(g.VisibleClipBounds, trect).IsEmpty Then

        Else
            t = translate.Languages.GetText("{1001,8063}")


            For Each titem In uiDraw_GroupCaption(True, t, Nothing, Me.mGroups(group_name).Collapsed, g, trect, uiF_BOLD, Me.mGroupBackColor, Me.mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

                With titem

                    Select Case .Style

                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser

                            .Tag = Me.mGroups(group_name)
                            Me.mTrackedItems.Add(titem)

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                        Case uiSTYLES_TRACKED_ITEM.Text

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                    End Select

                End With

            Next

        End If

        dy = dy + trect.Height

        If Not Me.mGroups(group_name).Collapsed Then
            Me.mNextItemIsOdd = True
            ' lignes - counters
            For Each ship As xml_node In Me.mShips
                ' Rows show statistics.countermeasures, scaled against the countermeasure_max
                ' entry collected by PrepareShips.
                Call Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, GetShipName(ship), ship("statistics.countermeasures"), Me.mShipsStatistics("countermeasure_max"), Nothing, ship)
                Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
            Next
        End If

    End Sub

    ''' <summary>
    ''' Speed group. Rows show statistics.speed, while the scale is the largest
    ''' properties.statistics.max.engine.forward found by PrepareShips.
    ''' </summary>
    Private Sub Paint_Speed(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer)

        Dim trect As Rectangle
        Dim titem As uiTRACKED_ITEM
        Dim t As String

        trect = New Rectangle
        trect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim group_name As String = "speed"
        Call Me.SetGroup(group_name, Nothing, True)

        If RectangleF.Intersect(g.VisibleClipBounds, trect).IsEmpty Then

        Else
            t = translate.Languages.GetText("{1001,8051}")


            For Each titem In uiDraw_GroupCaption(True, t, Nothing, Me.mGroups(group_name).Collapsed, g, trect, uiF_BOLD, Me.mGroupBackColor, Me.mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

                With titem

                    Select Case .Style

                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser

                            .Tag = Me.mGroups(group_name)
                            Me.mTrackedItems.Add(titem)

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                        Case uiSTYLES_TRACKED_ITEM.Text

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                    End Select

                End With

            Next

        End If

        dy = dy + trect.Height

        If Not Me.mGroups(group_name).Collapsed Then
            Me.mNextItemIsOdd = True
            ' lignes - speed
            For Each ship As xml_node In Me.mShips
                ' The bar ratio is statistics.speed over that forward maximum. The maximum is also
                ' printed in the bar's tooltip with the same unit key as the row value.
                Call Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, GetShipName(ship), ship("statistics.speed"), Me.mShipsStatistics("speed_max"), "{1001,113}", ship)
                Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
            Next
        End If

    End Sub

    ''' <summary>
    ''' Acceleration group. Rows show statistics.acceleration, scaled against the largest
    ''' properties.statistics.max.engine.acceleration.
    ''' </summary>
    Private Sub Paint_Acceleration(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer)

        Dim trect As Rectangle
        Dim titem As uiTRACKED_ITEM
        Dim t As String

        trect = New Rectangle
        trect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim group_name As String = "acceleration"
        Call Me.SetGroup(group_name, Nothing, True)

        If RectangleF.Intersect(g.VisibleClipBounds, trect).IsEmpty Then

        Else
            t = translate.Languages.GetText("{1001,8069}")


            For Each titem In uiDraw_GroupCaption(True, t, Nothing, Me.mGroups(group_name).Collapsed, g, trect, uiF_BOLD, Me.mGroupBackColor, Me.mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

                With titem

                    Select Case .Style

                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser

                            .Tag = Me.mGroups(group_name)
                            Me.mTrackedItems.Add(titem)

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                        Case uiSTYLES_TRACKED_ITEM.Text

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                    End Select

                End With

            Next

        End If

        dy = dy + trect.Height

        If Not Me.mGroups(group_name).Collapsed Then
            Me.mNextItemIsOdd = True
            ' lignes - acceleration
            For Each ship As xml_node In Me.mShips
                ' Each ship's value is printed right-aligned over its bar, formatted with the same
                ' pattern as every other row.
                Call Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, GetShipName(ship), ship("statistics.acceleration"), Me.mShipsStatistics("acceleration_max"), "{1001,111}", ship)
                Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
            Next
        End If

    End Sub

    ''' <summary>
    ''' Boost group. Rows show statistics.boost, scaled against the largest
    ''' properties.statistics.max.engine.boost. It passes the same unit key as speed and travel.
    ''' </summary>
    Private Sub Paint_Boost(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer)

        Dim trect As Rectangle
        Dim titem As uiTRACKED_ITEM
        Dim t As String

        trect = New Rectangle
        trect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim group_name As String = "boost"
        Call Me.SetGroup(group_name, Nothing, True)

        If RectangleF.Intersect(g.VisibleClipBounds, trect).IsEmpty Then

        Else
            t = translate.Languages.GetText("{1001,8052}")


            For Each titem In uiDraw_GroupCaption(True, t, Nothing, Me.mGroups(group_name).Collapsed, g, trect, uiF_BOLD, Me.mGroupBackColor, Me.mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

                With titem

                    Select Case .Style

                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser

                            .Tag = Me.mGroups(group_name)
                            Me.mTrackedItems.Add(titem)

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                        Case uiSTYLES_TRACKED_ITEM.Text

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                    End Select

                End With

            Next

        End If

        dy = dy + trect.Height

        If Not Me.mGroups(group_name).Collapsed Then
            Me.mNextItemIsOdd = True
            ' lignes - boost
            For Each ship As xml_node In Me.mShips
                Call Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, GetShipName(ship), ship("statistics.boost"), Me.mShipsStatistics("boost_max"), "{1001,113}", ship)
                Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
            Next
        End If

    End Sub

    ''' <summary>
    ''' Travel group. Rows show statistics.travel, scaled against the largest
    ''' properties.statistics.max.engine.travel.
    ''' </summary>
    Private Sub Paint_Travel(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer)

        Dim trect As Rectangle
        Dim titem As uiTRACKED_ITEM
        Dim t As String

        trect = New Rectangle
        trect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim group_name As String = "travel"
        Call Me.SetGroup(group_name, Nothing, True)

        If RectangleF.Intersect(g.VisibleClipBounds, trect).IsEmpty Then

        Else
            t = translate.Languages.GetText("{1001,8053}")


            For Each titem In uiDraw_GroupCaption(True, t, Nothing, Me.mGroups(group_name).Collapsed, g, trect, uiF_BOLD, Me.mGroupBackColor, Me.mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

                With titem

                    Select Case .Style

                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser

                            .Tag = Me.mGroups(group_name)
                            Me.mTrackedItems.Add(titem)

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                        Case uiSTYLES_TRACKED_ITEM.Text

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                    End Select

                End With

            Next

        End If

        dy = dy + trect.Height

        If Not Me.mGroups(group_name).Collapsed Then
            Me.mNextItemIsOdd = True
            ' lignes - travel
            For Each ship As xml_node In Me.mShips
                ' Like the other engine sections, the row value and the scale come from different
                ' items of the ship node.
                Call Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, GetShipName(ship), ship("statistics.travel"), Me.mShipsStatistics("travel_max"), "{1001,113}", ship)
                Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
            Next
        End If

    End Sub

    ''' <summary>
    ''' Yaw group. Rows show statistics.yaw, scaled against the largest
    ''' properties.statistics.max.engine.yaw after a 180/π conversion.
    ''' </summary>
    Private Sub Paint_Yaw(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer)

        Dim trect As Rectangle
        Dim titem As uiTRACKED_ITEM
        Dim t As String

        trect = New Rectangle
        trect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim group_name As String = "yaw"
        Call Me.SetGroup(group_name, Nothing, True)

        If RectangleF.Intersect(g.VisibleClipBounds, trect).IsEmpty Then

        Else
            t = translate.Languages.GetText("{1001,8054}")


            For Each titem In uiDraw_GroupCaption(True, t, Nothing, Me.mGroups(group_name).Collapsed, g, trect, uiF_BOLD, Me.mGroupBackColor, Me.mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

                With titem

                    Select Case .Style

                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser

                            .Tag = Me.mGroups(group_name)
                            Me.mTrackedItems.Add(titem)

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                        Case uiSTYLES_TRACKED_ITEM.Text

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                    End Select

                End With

            Next

        End If

        dy = dy + trect.Height

        If Not Me.mGroups(group_name).Collapsed Then
            ' max_value is the yaw maximum multiplied by 180/π, the radians-to-degrees factor. For
            ' example, 1.5 becomes about 85.94. It is computed once per group and then shared by
            ' every row.
            Dim max_value As Double
            Me.mNextItemIsOdd = True
            ' lignes - yaw
            max_value = (Me.mShipsStatistics("yaw_max") * 180) / Math.PI

            For Each ship As xml_node In Me.mShips
                Call Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, GetShipName(ship), ship("statistics.yaw"), max_value, "{1001,117}", ship)
                Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
            Next
        End If

    End Sub

    ''' <summary>
    ''' Pitch group. It follows the yaw section: rows show statistics.pitch, and the scale is the
    ''' converted pitch maximum.
    ''' </summary>
    Private Sub Paint_Pitch(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer)

        Dim trect As Rectangle
        Dim titem As uiTRACKED_ITEM
        Dim t As String

        trect = New Rectangle
        trect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim group_name As String = "pitch"
        Call Me.SetGroup(group_name, Nothing, True)

        If RectangleF.Intersect(g.VisibleClipBounds, trect).IsEmpty Then

        Else
            t = translate.Languages.GetText("{1001,8055}")


            For Each titem In uiDraw_GroupCaption(True, t, Nothing, Me.mGroups(group_name).Collapsed, g, trect, uiF_BOLD, Me.mGroupBackColor, Me.mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

                With titem

                    Select Case .Style

                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser

                            .Tag = Me.mGroups(group_name)
                            Me.mTrackedItems.Add(titem)

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                        Case uiSTYLES_TRACKED_ITEM.Text

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                    End Select

                End With

            Next

        End If

        dy = dy + trect.Height

        If Not Me.mGroups(group_name).Collapsed Then
            Dim max_value As Double
            Me.mNextItemIsOdd = True
            ' Example: a pitch maximum of 1.0 becomes about 57.3, the scale used for every row in
            ' this group.
            max_value = (Me.mShipsStatistics("pitch_max") * 180) / Math.PI
            ' lignes - pitch
            For Each ship As xml_node In Me.mShips
                Call Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, GetShipName(ship), ship("statistics.pitch"), max_value, "{1001,117}", ship)
                Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
            Next
        End If

    End Sub

    ''' <summary>
    ''' Roll group. Rows show statistics.roll against the largest
    ''' properties.statistics.max.engine.roll, converted with the same 180/π factor.
    ''' </summary>
    Private Sub Paint_Roll(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer)

        Dim trect As Rectangle
        Dim titem As uiTRACKED_ITEM
        Dim t As String

        trect = New Rectangle
        trect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim group_name As String = "roll"
        Call Me.SetGroup(group_name, Nothing, True)

        If RectangleF.Intersect(g.VisibleClipBounds, trect).IsEmpty Then

        Else
            t = translate.Languages.GetText("{1001,8056}")


            For Each titem In uiDraw_GroupCaption(True, t, Nothing, Me.mGroups(group_name).Collapsed, g, trect, uiF_BOLD, Me.mGroupBackColor, Me.mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

                With titem

                    Select Case .Style

                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser

                            .Tag = Me.mGroups(group_name)
                            Me.mTrackedItems.Add(titem)

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                        Case uiSTYLES_TRACKED_ITEM.Text

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                    End Select

                End With

            Next

        End If

        dy = dy + trect.Height

        If Not Me.mGroups(group_name).Collapsed Then
            Dim max_value As Double

            Me.mNextItemIsOdd = True
            ' The conversion happens before the loop, so each row divides by the same converted
            ' maximum.
            max_value = (Me.mShipsStatistics("roll_max") * 180) / Math.PI

            ' lignes - Roll
            For Each ship As xml_node In Me.mShips
                Call Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, GetShipName(ship), ship("statistics.roll"), max_value, "{1001,117}", ship)
                Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
            Next
        End If

    End Sub

    ''' <summary>
    ''' Container group. It is left out entirely, caption included, when PrepareShips stored no
    ''' container maximum. In that case dy is unchanged and SetGroup is not called.
    ''' </summary>
    Private Sub Paint_Container(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer)

        Dim trect As Rectangle
        Dim titem As uiTRACKED_ITEM
        Dim t As String

        ' PrepareShips writes a maximum only when some ship's value compares greater than the
        ' current entry. If no ship's value ever does, the key stays unset and this check hides
        ' the section.
        If Me.mShipsStatistics("container_max") Is Nothing Then Exit Sub

        trect = New Rectangle
        trect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim group_name As String = "container"
        Call Me.SetGroup(group_name, Nothing, True)

        If RectangleF.Intersect(g.VisibleClipBounds, trect).IsEmpty Then

        Else
            t = translate.Languages.GetText("{1001,8058}")

            For Each titem In uiDraw_GroupCaption(True, t, Nothing, Me.mGroups(group_name).Collapsed, g, trect, uiF_BOLD, Me.mGroupBackColor, Me.mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

                With titem

                    Select Case .Style

                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser

                            .Tag = Me.mGroups(group_name)
                            Me.mTrackedItems.Add(titem)

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                        Case uiSTYLES_TRACKED_ITEM.Text

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                    End Select

                End With

            Next

        End If

        dy = dy + trect.Height

        If Not Me.mGroups(group_name).Collapsed Then
            Me.mNextItemIsOdd = True
            ' Container
            For Each ship As xml_node In Me.mShips
                ' The scale is the larger of the ships'
                ' properties.statistics.max.capacity.container and statistics.container values, so
                ' a row's bar can be short even for the ship with the largest
                ' statistics.container.
                Call Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, GetShipName(ship), ship("statistics.container"), Me.mShipsStatistics("container_max"), "{1001,110}", ship)
                Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
            Next
        End If

    End Sub


    ''' <summary>
    ''' Solid cargo group. It is hidden like the container group when PrepareShips stored no solid
    ''' maximum.
    ''' </summary>
    Private Sub Paint_Solid(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer)

        Dim trect As Rectangle
        Dim titem As uiTRACKED_ITEM
        Dim t As String

        If Me.mShipsStatistics("solid_max") Is Nothing Then Exit Sub

        trect = New Rectangle
        trect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim group_name As String = "solid"
        Call Me.SetGroup(group_name, Nothing, True)

        If RectangleF.Intersect(g.VisibleClipBounds, trect).IsEmpty Then

        Else
            t = translate.Languages.GetText("{1001,8059}")

            For Each titem In uiDraw_GroupCaption(True, t, Nothing, Me.mGroups(group_name).Collapsed, g, trect, uiF_BOLD, Me.mGroupBackColor, Me.mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

                With titem

                    Select Case .Style

                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser

                            .Tag = Me.mGroups(group_name)
                            Me.mTrackedItems.Add(titem)

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                        Case uiSTYLES_TRACKED_ITEM.Text

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                    End Select

                End With

            Next

        End If

        dy = dy + trect.Height

        If Not Me.mGroups(group_name).Collapsed Then
            Me.mNextItemIsOdd = True
            ' Solid
            For Each ship As xml_node In Me.mShips
                ' The scale combines properties.statistics.max.capacity.solid and statistics.solid
                ' across all ships, while the rows show statistics.solid.
                Call Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, GetShipName(ship), ship("statistics.solid"), Me.mShipsStatistics("solid_max"), "{1001,110}", ship)
                Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
            Next
        End If

    End Sub

    ''' <summary>
    ''' Liquid cargo group. It is hidden when no liquid maximum was stored.
    ''' </summary>
    Private Sub Paint_Liquid(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer)

        Dim trect As Rectangle
        Dim titem As uiTRACKED_ITEM
        Dim t As String

        If Me.mShipsStatistics("liquid_max") Is Nothing Then Exit Sub

        trect = New Rectangle
        trect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim group_name As String = "liquid"
        Call Me.SetGroup(group_name, Nothing, True)

        If RectangleF.Intersect(g.VisibleClipBounds, trect).IsEmpty Then

        Else
            t = translate.Languages.GetText("{1001,8060}")

            For Each titem In uiDraw_GroupCaption(True, t, Nothing, Me.mGroups(group_name).Collapsed, g, trect, uiF_BOLD, Me.mGroupBackColor, Me.mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

                With titem

                    Select Case .Style

                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser

                            .Tag = Me.mGroups(group_name)
                            Me.mTrackedItems.Add(titem)

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                        Case uiSTYLES_TRACKED_ITEM.Text

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                    End Select

                End With

            Next

        End If

        dy = dy + trect.Height

        If Not Me.mGroups(group_name).Collapsed Then
            Me.mNextItemIsOdd = True
            ' liquid
            For Each ship As xml_node In Me.mShips
                ' The scale combines the properties.statistics.max.capacity.liquid and
                ' statistics.liquid values of all ships.
                Call Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, GetShipName(ship), ship("statistics.liquid"), Me.mShipsStatistics("liquid_max"), "{1001,110}", ship)
                Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
            Next
        End If


    End Sub

    ''' <summary>
    ''' Condensate group. It is hidden when no condensate maximum was stored. Its caption text comes
    ''' from a different key family than the other sections.
    ''' </summary>
    Private Sub Paint_Condensate(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer)

        Dim trect As Rectangle
        Dim titem As uiTRACKED_ITEM
        Dim t As String

        If Me.mShipsStatistics("condensate_max") Is Nothing Then Exit Sub

        trect = New Rectangle
        trect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim group_name As String = "condensate"
        Call Me.SetGroup(group_name, Nothing, True)

        If RectangleF.Intersect(g.VisibleClipBounds, trect).IsEmpty Then

        Else
            t = translate.Languages.GetText("{20109,9801}")

            For Each titem In uiDraw_GroupCaption(True, t, Nothing, Me.mGroups(group_name).Collapsed, g, trect, uiF_BOLD, Me.mGroupBackColor, Me.mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

                With titem

                    Select Case .Style

                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser

                            .Tag = Me.mGroups(group_name)
                            Me.mTrackedItems.Add(titem)

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                        Case uiSTYLES_TRACKED_ITEM.Text

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                    End Select

                End With

            Next

        End If

        dy = dy + trect.Height

        If Not Me.mGroups(group_name).Collapsed Then
            Me.mNextItemIsOdd = True
            ' Condensate
            For Each ship As xml_node In Me.mShips
                ' The scale combines the properties.statistics.max.capacity.condensate and
                ' statistics.condensate values of all ships.
                Call Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, GetShipName(ship), ship("statistics.condensate"), Me.mShipsStatistics("condensate_max"), "{1001,110}", ship)
                Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
            Next
        End If


    End Sub

    ''' <summary>
    ''' Dock S group. It is hidden when no dock_s maximum was stored. The rows and the scale both
    ''' come from statistics.dock_s, so the best ship's bar is full.
    ''' </summary>
    Private Sub Paint_Dock_S(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer)

        Dim trect As Rectangle
        Dim titem As uiTRACKED_ITEM
        Dim t As String

        If Me.mShipsStatistics("dock_s_max") Is Nothing Then Exit Sub

        trect = New Rectangle
        trect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim group_name As String = "dock_s"
        Call Me.SetGroup(group_name, Nothing, True)

        If RectangleF.Intersect(g.VisibleClipBounds, trect).IsEmpty Then

        Else
            t = translate.Languages.GetText("{1001,8525}")

            For Each titem In uiDraw_GroupCaption(True, t, Nothing, Me.mGroups(group_name).Collapsed, g, trect, uiF_BOLD, Me.mGroupBackColor, Me.mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

                With titem

                    Select Case .Style

                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser

                            .Tag = Me.mGroups(group_name)
                            Me.mTrackedItems.Add(titem)

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                        Case uiSTYLES_TRACKED_ITEM.Text

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                    End Select

                End With

            Next

        End If

        dy = dy + trect.Height

        If Not Me.mGroups(group_name).Collapsed Then
            Me.mNextItemIsOdd = True
            ' dock s
            For Each ship As xml_node In Me.mShips
                ' No unit text is passed for docking counts.
                Call Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, GetShipName(ship), ship("statistics.dock_s"), Me.mShipsStatistics("dock_s_max"), Nothing, ship)
                Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
            Next
        End If

    End Sub

    ''' <summary>
    ''' Dock M group. It has the same rules as Dock S, keyed on dock_m.
    ''' </summary>
    Private Sub Paint_Dock_M(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer)

        Dim trect As Rectangle
        Dim titem As uiTRACKED_ITEM
        Dim t As String

        If Me.mShipsStatistics("dock_m_max") Is Nothing Then Exit Sub

        trect = New Rectangle
        trect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim group_name As String = "dock_m"
        Call Me.SetGroup(group_name, Nothing, True)

        If RectangleF.Intersect(g.VisibleClipBounds, trect).IsEmpty Then

        Else
            t = translate.Languages.GetText("{1001,8524}")

            For Each titem In uiDraw_GroupCaption(True, t, Nothing, Me.mGroups(group_name).Collapsed, g, trect, uiF_BOLD, Me.mGroupBackColor, Me.mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

                With titem

                    Select Case .Style

                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser

                            .Tag = Me.mGroups(group_name)
                            Me.mTrackedItems.Add(titem)

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                        Case uiSTYLES_TRACKED_ITEM.Text

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                    End Select

                End With

            Next

        End If

        dy = dy + trect.Height

        If Not Me.mGroups(group_name).Collapsed Then
            Me.mNextItemIsOdd = True
            ' dock m
            For Each ship As xml_node In Me.mShips
                Call Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, GetShipName(ship), ship("statistics.dock_m"), Me.mShipsStatistics("dock_m_max"), Nothing, ship)
                Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
            Next
        End If

    End Sub

    ''' <summary>
    ''' Ship S group. It is hidden when no ship_s maximum was stored. Rows show statistics.ship_s,
    ''' scaled against the largest properties.statistics.max.capacity.ship_s.
    ''' </summary>
    Private Sub Paint_Ship_S(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer)

        Dim trect As Rectangle
        Dim titem As uiTRACKED_ITEM
        Dim t As String

        If Me.mShipsStatistics("ship_s_max") Is Nothing Then Exit Sub

        trect = New Rectangle
        trect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim group_name As String = "ship_s"
        Call Me.SetGroup(group_name, Nothing, True)

        If RectangleF.Intersect(g.VisibleClipBounds, trect).IsEmpty Then

        Else
            t = translate.Languages.GetText("{1001,8527}")


            For Each titem In uiDraw_GroupCaption(True, t, Nothing, Me.mGroups(group_name).Collapsed, g, trect, uiF_BOLD, Me.mGroupBackColor, Me.mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

                With titem

                    Select Case .Style

                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser

                            .Tag = Me.mGroups(group_name)
                            Me.mTrackedItems.Add(titem)

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                        Case uiSTYLES_TRACKED_ITEM.Text

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                    End Select

                End With

            Next

        End If

        dy = dy + trect.Height

        If Not Me.mGroups(group_name).Collapsed Then
            Me.mNextItemIsOdd = True
            ' ship s
            For Each ship As xml_node In Me.mShips
                ' The row value and the scale come from different items of the ship node.
                Call Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, GetShipName(ship), ship("statistics.ship_s"), Me.mShipsStatistics("ship_s_max"), Nothing, ship)
                Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
            Next
        End If

    End Sub

    ''' <summary>
    ''' Ship M group. It has the same rules as Ship S, keyed on ship_m.
    ''' </summary>
    Private Sub Paint_Ship_M(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer)

        Dim trect As Rectangle
        Dim titem As uiTRACKED_ITEM
        Dim t As String

        If Me.mShipsStatistics("ship_m_max") Is Nothing Then Exit Sub

        trect = New Rectangle
        trect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim group_name As String = "ship_m"
        Call Me.SetGroup(group_name, Nothing, True)

        If RectangleF.Intersect(g.VisibleClipBounds, trect).IsEmpty Then

        Else
            t = translate.Languages.GetText("{1001,8526}")


            For Each titem In uiDraw_GroupCaption(True, t, Nothing, Me.mGroups(group_name).Collapsed, g, trect, uiF_BOLD, Me.mGroupBackColor, Me.mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

                With titem

                    Select Case .Style

                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser

                            .Tag = Me.mGroups(group_name)
                            Me.mTrackedItems.Add(titem)

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                        Case uiSTYLES_TRACKED_ITEM.Text

                            If .Tip.Length <> 0 Then
                                .ToolTip = New ToolTip
                                Me.mTrackedItems.Add(titem)
                            End If

                    End Select

                End With

            Next

        End If

        dy = dy + trect.Height

        If Not Me.mGroups(group_name).Collapsed Then
            Me.mNextItemIsOdd = True
            ' ship m
            For Each ship As xml_node In Me.mShips
                Call Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, GetShipName(ship), ship("statistics.ship_m"), Me.mShipsStatistics("ship_m_max"), Nothing, ship)
                Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
            Next
        End If

    End Sub

    ''' <summary>
    ''' Draws one ship row: a remove button, the ship name, a dark full-width bar with a lighter bar
    ''' over it sized to shipValue/maxValue, and the formatted value on top. dy always advances by
    ''' one row plus the 3-pixel separator, whether or not the row was drawn.
    ''' </summary>
    Private Sub Paint_ShipValue(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal shipName As String, ByVal shipValue As Double, ByVal maxValue As Double, ByVal valueUnits As String, ByVal ship As xml_node)

        Dim b_dark As SolidBrush
        Dim b_light As SolidBrush

        Dim rect As Rectangle
        Dim titem As uiTRACKED_ITEM
        Dim t As String


        rect = New Rectangle
        Dim bt As uiGROUP_COLUMN
        Dim btset() As uiGROUP_COLUMN
        Dim bicons() As String

        ' The spaces in the pattern are literal, and unused # placeholders leave leading spaces,
        ' hence the Trim. For example, 1234567.5 becomes "1 234 567.5" and 3 becomes "3". The
        ' decimal mark follows the current culture.
        t = Format(shipValue, "### ### ### ### ##0.#").Trim & " " & translate.Languages.GetText(valueUnits)

        bt = New uiGROUP_COLUMN(t, uiF_BOLD, uiSF_RIGHT, Me.mBackColor, Me.mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        btset = New uiGROUP_COLUMN() {bt}
        bicons = New String() {"button_remove"}


        ' Fresh brushes are made for every row and disposed at the end of this method.
        b_dark = New SolidBrush(Color.Navy)
        b_light = New SolidBrush(Color.SteelBlue)

        rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        ' Rows outside the clip draw nothing and register no hit regions, so an off-screen row
        ' cannot be clicked and shows no tips.
        If RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then

        Else

            Dim bg As Color

            bg = Me.mBackColor
            ' The caller sets mNextItemIsOdd to True before the first row of a group. Odd rows use
            ' mBackColor and even rows use mEvenBackColor.
            If Not Me.mNextItemIsOdd Then
                bg = Me.mEvenBackColor
            End If

            Using bg_brush As New SolidBrush(bg)
                g.FillRectangle(bg_brush, rect)
            End Using

            'remove button
            Dim button_rect As Rectangle = uiGetRectangle(rect.X, rect.Y + ((uiSIZE_CELL_HEIGHT - 16) / 2), 16, 16)

            ' The 16-pixel icon is centred vertically in the cell height. With a cell height of 24
            ' it starts 4 pixels below the row top.
            titem = uiDRAW_SVG(True, SVGImages("button_remove"), ImageLayout.Zoom, g, button_rect, bg, Color.Empty, False, {"white"}, 0, False, Nothing)
            titem.Tip = translate.Languages.GetText("{1001,4804}")
            titem.ToolTip = New ToolTip
            ' The tag pairs whatever uiDRAW_SVG stored there with this ship node, so the hit
            ' region identifies which ship the button belongs to.
            titem.Tag = New Object() {titem.Tag, ship}
            Me.mTrackedItems.Add(titem)

            ' The name cell starts one cell height in, past the button, and is two cell widths
            ' wide. The bar starts right after it.
            rect.X = rect.X + uiSIZE_CELL_HEIGHT
            rect.Width = uiSIZE_CELL_WIDTH * 2

            Dim name_text As String
            name_text = translate.Languages.GetText(shipName)

            titem = uiDRAW_Text(name_text, g, rect,
                                Me.mForeColor, bg, uiF_NORMAL, uiSF_LEFT, False, False)

            If titem.Tip.Length <> 0 Then
                titem.ToolTip = New ToolTip
            End If

            ' The tag carries the displayed name and the ship node, so the hit region can be
            ' traced back to its ship.
            titem.Tag = New Object() {name_text, ship}
            Me.mTrackedItems.Add(titem)

            Dim w As Integer
            ' Worked example: clip width 800, dx 29, cell height 24, cell width 100. The name cell
            ' ends at 53 + 200 = 253, so w = 800 - 29 - 253 + 24 = 542 and the bar runs from 253
            ' to 795.
            w = g.VisibleClipBounds.Width - dx - (rect.X + rect.Width) + uiSIZE_CELL_HEIGHT


            ' The bar is as tall as the whole row and starts where the name cell ends.
            rect = uiGetRectangle(rect.X + rect.Width, dy, w, uiSIZE_GROUP_HEIGHT)

            ' rect max
            g.FillRectangle(b_dark, rect)

            ' A maximum of 0 or less means no ship has a positive value for this metric. Skipping
            ' avoids the division, leaves only the dark bar, and adds no maximum tooltip.
            If maxValue > 0 Then
                titem = New uiTRACKED_ITEM
                titem.Style = uiSTYLES_TRACKED_ITEM.Text
                titem.TrackRect = rect
                ' The tooltip is a label text followed by the maximum in the same format and units
                ' as the row value. It is trimmed so an empty unit text leaves no trailing space.
                titem.Tip = translate.Languages.GetText("{1001,19}: ")
                titem.Tip &= (Format(maxValue, "### ### ### ### ##0.#").Trim & " " & translate.Languages.GetText(valueUnits)).Trim
                titem.ToolTip = New ToolTip
                Me.mTrackedItems.Add(titem)


                ' Example: a 542-pixel bar with value 3000 against a maximum of 4000 gives 406.5,
                ' stored as the integer width 406.
                rect.Width = rect.Width * (shipValue / maxValue)
                g.FillRectangle(b_light, rect)

            End If

            ' The text rectangle keeps the bar's X. With width w - 5, the right-aligned value ends
            ' 5 pixels inside the bar's right end, drawn over both the dark and the light parts.
            rect.Width = w - 5
            uiDRAW_Text(t, g, rect, Color.WhiteSmoke, Color.Transparent, uiF_BOLD, uiSF_RIGHT, False, False)

        End If

        ' rect always ends up one group height tall, so culled and drawn rows take the same
        ' vertical space.
        dy = dy + rect.Height

        Call Me.Paint_Separator(g, dx, dy)

        b_dark.Dispose()
        b_light.Dispose()

    End Sub

    ''' <summary>
    ''' Adds a 3-pixel gap under each row, with a light grey line across its middle pixel row. The
    ''' gap is counted even when the line is culled.
    ''' </summary>
    Private Sub Paint_Separator(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer)

        Dim p As Pen
        Dim r As Rectangle

        p = New Pen(Color.LightGray, 1)
        r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, 3)

        If RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then

        Else
            ' The line runs from dx to 5 pixels short of the clip's right edge, the same span as
            ' the captions.
            g.DrawLine(p, r.X, r.Y + 1, r.X + r.Width, r.Y + 1)
        End If

        ' This step is unconditional, so the spacing does not depend on visibility.
        dy = dy + 3

        p.Dispose()

    End Sub


    ''' <summary>
    ''' Repaints with the current maxima without rerunning PrepareShips. Changes to a ship's
    ''' statistics items show in the rows, but the scales only catch up when the list changes
    ''' through SetShip or RemoveShip.
    ''' </summary>
    Public Sub Update()

        Call Me.Painting()

    End Sub

    ''' <summary>
    ''' Rebuilds every per-metric maximum from the current ships into a new node, so a removed
    ''' ship's values never linger. Each entry starts unset and takes a ship's value only when that
    ''' value compares greater, so the last entry stored is the largest.
    ''' </summary>
    Private Sub PrepareShips()

        Me.mShipsStatistics = New xml_node("statistics")

        If Not Me.mShips Is Nothing Then
            If Me.mShips.Count <> 0 Then

                ' Each ship is compared against the running maximum for every metric in a single
                ' pass.
                For Each ship As xml_node In Me.mShips

                    ' The hull scale falls back to properties.hull.max, as the hull rows do.
                    Dim hullValue As Object = ship("statistics.hull_max")
                    If hullValue Is Nothing Then hullValue = ship("properties.hull.max")
                    If hullValue > Me.mShipsStatistics("hull_max") Then
                        Me.mShipsStatistics("hull_max") = hullValue
                    End If

                    If ship("statistics.shield") > Me.mShipsStatistics("shield_max") Then
                        Me.mShipsStatistics("shield_max") = ship("statistics.shield")
                    End If

                    Dim radarValue As Object = ship("statistics.radar_range_max")
                    If radarValue Is Nothing Then radarValue = ship("properties.radar.range")
                    If radarValue > Me.mShipsStatistics("radar_range_max") Then
                        Me.mShipsStatistics("radar_range_max") = radarValue
                    End If

                    ' The crew scale is read from properties.statistics.max.capacity.crew, while
                    ' the crew rows show the people capacity plus one.
                    If ship("properties.statistics.max.capacity.crew") > Me.mShipsStatistics("crew_max") Then
                        Me.mShipsStatistics("crew_max") = ship("properties.statistics.max.capacity.crew")
                    End If

                    If ship("statistics.units") > Me.mShipsStatistics("unit_max") Then
                        Me.mShipsStatistics("unit_max") = ship("statistics.units")
                    End If

                    If ship("statistics.missiles") > Me.mShipsStatistics("missile_max") Then
                        Me.mShipsStatistics("missile_max") = ship("statistics.missiles")
                    End If

                    If ship("statistics.countermeasures") > Me.mShipsStatistics("countermeasure_max") Then
                        Me.mShipsStatistics("countermeasure_max") = ship("statistics.countermeasures")
                    End If

                    If ship("statistics.deployables") > Me.mShipsStatistics("deployable_max") Then
                        Me.mShipsStatistics("deployable_max") = ship("statistics.deployables")
                    End If


                    'Navigations

                    If ship("properties.statistics.max.engine.forward") > Me.mShipsStatistics("speed_max") Then
                        ' The engine scales come from the properties.statistics.max.engine items,
                        ' not from the statistics values shown in the rows.
                        Me.mShipsStatistics("speed_max") = ship("properties.statistics.max.engine.forward")
                    End If

                    If ship("properties.statistics.max.engine.acceleration") > Me.mShipsStatistics("acceleration_max") Then
                        Me.mShipsStatistics("acceleration_max") = ship("properties.statistics.max.engine.acceleration")
                    End If

                    If ship("properties.statistics.max.engine.boost") > Me.mShipsStatistics("boost_max") Then
                        Me.mShipsStatistics("boost_max") = ship("properties.statistics.max.engine.boost")
                    End If

                    If ship("properties.statistics.max.engine.travel") > Me.mShipsStatistics("travel_max") Then
                        Me.mShipsStatistics("travel_max") = ship("properties.statistics.max.engine.travel")
                    End If

                    If ship("properties.statistics.max.engine.yaw") > Me.mShipsStatistics("yaw_max") Then
                        ' The yaw, pitch and roll maxima are stored unconverted. The paint
                        ' sections apply the 180/π factor when they read them.
                        Me.mShipsStatistics("yaw_max") = ship("properties.statistics.max.engine.yaw")
                    End If

                    If ship("properties.statistics.max.engine.pitch") > Me.mShipsStatistics("pitch_max") Then
                        Me.mShipsStatistics("pitch_max") = ship("properties.statistics.max.engine.pitch")
                    End If

                    If ship("properties.statistics.max.engine.roll") > Me.mShipsStatistics("roll_max") Then
                        Me.mShipsStatistics("roll_max") = ship("properties.statistics.max.engine.roll")
                    End If


                    'volumes des containers
                    If ship("properties.statistics.max.capacity.container") > Me.mShipsStatistics("container_max") Then
                        ' The cargo maxima are built from two sources. This first set uses the
                        ' properties.statistics.max.capacity items, and the second set below can
                        ' raise them further.
                        Me.mShipsStatistics("container_max") = ship("properties.statistics.max.capacity.container")
                    End If

                    If ship("properties.statistics.max.capacity.solid") > Me.mShipsStatistics("solid_max") Then
                        Me.mShipsStatistics("solid_max") = ship("properties.statistics.max.capacity.solid")
                    End If

                    If ship("properties.statistics.max.capacity.liquid") > Me.mShipsStatistics("liquid_max") Then
                        Me.mShipsStatistics("liquid_max") = ship("properties.statistics.max.capacity.liquid")
                    End If

                    If ship("properties.statistics.max.capacity.condensate") > Me.mShipsStatistics("condensate_max") Then
                        Me.mShipsStatistics("condensate_max") = ship("properties.statistics.max.capacity.condensate")
                    End If


                    If ship("statistics.container") > Me.mShipsStatistics("container_max") Then
                        ' Whichever source is larger wins. For example, a capacity of 500 and a
                        ' statistics value of 650 leave container_max at 650.
                        Me.mShipsStatistics("container_max") = ship("statistics.container")
                    End If

                    If ship("statistics.solid") > Me.mShipsStatistics("solid_max") Then
                        Me.mShipsStatistics("solid_max") = ship("statistics.solid")
                    End If

                    If ship("statistics.liquid") > Me.mShipsStatistics("liquid_max") Then
                        Me.mShipsStatistics("liquid_max") = ship("statistics.liquid")
                    End If

                    If ship("statistics.condensate") > Me.mShipsStatistics("condensate_max") Then
                        Me.mShipsStatistics("condensate_max") = ship("statistics.condensate")
                    End If


                    ' docks
                    If ship("statistics.ship_xs") > Me.mShipsStatistics("ship_xs_max") Then
                        Me.mShipsStatistics("ship_xs_max") = ship("statistics.ship_xs")
                    End If

                    If ship("properties.statistics.max.capacity.ship_s") > Me.mShipsStatistics("ship_s_max") Then
                        ' The ship-size scales use the properties.statistics.max.capacity items,
                        ' while the docking scales below use the statistics items.
                        Me.mShipsStatistics("ship_s_max") = ship("properties.statistics.max.capacity.ship_s")
                    End If

                    If ship("properties.statistics.max.capacity.ship_m") > Me.mShipsStatistics("ship_m_max") Then
                        Me.mShipsStatistics("ship_m_max") = ship("properties.statistics.max.capacity.ship_m")
                    End If


                    If ship("statistics.dock_xs") > Me.mShipsStatistics("dock_xs_max") Then
                        Me.mShipsStatistics("dock_xs_max") = ship("statistics.dock_xs")
                    End If

                    If ship("statistics.dock_s") > Me.mShipsStatistics("dock_s_max") Then
                        ' The dock maxima come from the same statistics items the dock rows
                        ' display.
                        Me.mShipsStatistics("dock_s_max") = ship("statistics.dock_s")
                    End If

                    If ship("statistics.dock_m") > Me.mShipsStatistics("dock_m_max") Then
                        Me.mShipsStatistics("dock_m_max") = ship("statistics.dock_m")
                    End If

                Next

            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds a ship's display name. It starts from the translated identification name, replaces it
    ''' with the translated connections.name when that item exists, and then appends
    ''' connections.code in brackets. For example, name "Alpha" with code "XY-1" becomes "Alpha
    ''' (XY-1)".
    ''' </summary>
    Private Function GetShipName(ByVal ship As xml_node) As String

        Dim t As String

        t = translate.Languages.GetText(CStr(ship("properties.identification.name")))

        ' connections.name overrides the identification name outright whenever it is present.
        If Not ship("connections.name") Is Nothing Then
            t = translate.Languages.GetText(CStr(ship("connections.name")))
        End If

        If Not ship("connections.code") Is Nothing Then
            ' The code is appended after whichever name was chosen, so it shows even when the name
            ' came from the identification item.
            t = t & (" (" & ship("connections.code") & ")")
        End If

        Return t

    End Function

End Class
