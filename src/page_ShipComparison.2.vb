' Builds a scrollable side-by-side comparison of ships: each statistic gets a collapsible group,
' and each selected ship gets a row with a proportional bar in every group. SetShip and RemoveShip
' change the keyed mShips collection, then call PrepareShips to rebuild the per-statistic maxima
' in mShipsStatistics, then call Painting to redraw. Painting draws every group into an off-screen
' buffer in a fixed order. One y position is passed by reference through the group painters and
' Paint_ShipValue, so each item starts where the previous one ended. Every painter appends its hit
' areas to mTrackedItems, and the final y goes to UpdateScroll.
Imports System.Windows.Forms

Public Class page_ShipComparison : Inherits ui_Page_Template

    ''' <summary>
    ''' Ships under comparison, keyed by each node's "key" value. The Collection order is the row
    ''' order inside every group, and each node's "index" value is kept equal to its 1-based
    ''' position here.
    ''' </summary>
    Private mShips As Collection
    ''' <summary>
    ''' Holds the largest value among the ships in mShips for each compared statistic, under names
    ''' such as hull_max or speed_max. It stays Nothing until PrepareShips first runs, and that
    ''' always happens before any ship can be painted.
    ''' </summary>
    Private mShipsStatistics As xml_node


    ''' <summary>
    ''' Either argument may be Nothing. Without a container nothing is hooked up and Painting does
    ''' nothing. Without a scroll bar the page always paints from offset zero.
    ''' </summary>
    Public Sub New(ByVal container As Panel, ByVal scroll As myVScrollBar)
        Me.Container = container
        Me.Scroll = scroll

        mForeColor = System.Drawing.Color.Black
        mBackColor = System.Drawing.Color.White
        ' The default black-on-white colours are replaced by the container's own colours only when
        ' a container was given.
        If Me.Container IsNot Nothing Then
            mForeColor = Me.Container.ForeColor
            mBackColor = Me.Container.BackColor
            ' The container's paint and mouse events are routed to this page here, once per
            ' instance; the handlers are not removed anywhere in this class.
            AddHandler Me.Container.Paint,
                New PaintEventHandler(AddressOf Me.Paint)
            AddHandler Me.Container.MouseMove,
                New MouseEventHandler(AddressOf Me.MouseMove)
            AddHandler Me.Container.MouseLeave,
                New EventHandler(AddressOf Me.MouseLeave)
            AddHandler Me.Container.MouseWheel,
                New MouseEventHandler(AddressOf Me.MouseWheel)
            AddHandler Me.Container.MouseClick,
                New MouseEventHandler(AddressOf Me.MouseClick)

        End If

        If Me.Scroll IsNot Nothing Then
            ' The scroll range starts empty because no content has been measured yet. Each
            ' Painting later hands the drawn height to UpdateScroll.
            scroll.Value = 0
            scroll.Maximum = 0
            scroll.Minimum = 0
            ' Both the committed value change and the live thumb drag go to the same handler, so
            ' the page follows the thumb while it is still moving.
            AddHandler Me.Scroll.ValueChanged,
                New myVScrollBar.ValueChangedEventHandler(AddressOf Scrolling)
            AddHandler Me.Scroll.Scrolling,
                New myVScrollBar.ScrollingEventHandler(AddressOf Scrolling)
        End If

        ' mShips must exist before SetShip or RemoveShip runs, because both call Contains on it
        ' without checking for Nothing.
        mGroups = New Collection
        mGroupsState = New Collection
        mShips = New Collection

        ' While this flag is true, every Painting ends by calling UpdateScroll with the measured
        ' height.
        mEventEnabled = True

    End Sub

    ''' <summary>
    ''' Adds a ship to the comparison, or re-inserts one already present at the same row position. A
    ''' present ship is removed and added back after position index-1, which returns it to the slot
    ''' its index records. Example: with five ships and index 3, it is removed (four left) and added
    ''' after item 2, ending third again. A new ship gets index Count+1 and is placed after the
    ''' current last item. Nodes without a "key" value are ignored.
    ''' </summary>
    Public Sub SetShip(ByVal ship As xml_node)

        If ship IsNot Nothing AndAlso ship("key") IsNot Nothing Then
            Dim idx As Integer = 0
            If mShips.Contains(ship("key")) Then
                idx = ship("index") - 1
                mShips.Remove(ship("key"))
                ' An index below 1 gives a negative position, which is raised to 0 here.
                If idx < 0 Then idx = 0
            Else
                idx = mShips.Count
                ship("index") = idx + 1
            End If
            ' Marks the node itself as being compared; RemoveShip clears the same value.
            ship("comparison") = 1
            ' The fourth argument of Collection.Add is After, so idx is the 1-based item the ship
            ' is placed behind. The key keeps the same ship from being listed twice.
            mShips.Add(ship, ship("key"), , idx)
            ' Maxima must be rebuilt before painting, because every bar is scaled against them.
            PrepareShips()
            Me.Painting()
        End If

    End Sub

    ''' <summary>
    ''' Drops a ship from the comparison by key. It then renumbers every remaining node's "index" to
    ''' match its 1-based position again, which SetShip relies on when it re-inserts a ship.
    ''' Example: removing the second of three ships gives the former third ship index 2. The
    ''' renumbering, the rebuild of the maxima and the repaint run even when the key was not in the
    ''' list.
    ''' </summary>
    Public Sub RemoveShip(ByVal ship As xml_node)

        If ship IsNot Nothing AndAlso ship("key") IsNot Nothing Then
            If mShips.Contains(ship("key")) Then
                ' Setting the value to Nothing clears the mark that SetShip put on the node.
                ship("comparison") = Nothing
                mShips.Remove(ship("key"))
            End If
            If mShips.Count > 0 Then
                ' Positions are 1-based, matching the Collection indexer used by SetShip.
                For idx As Integer = 1 To mShips.Count
                    CType(mShips(idx), xml_node)("index") = idx
                Next idx
            End If
            PrepareShips()
            Me.Painting()
        End If

    End Sub

    '*********************************************************************************************************************

    Protected Overrides Sub Painting()

        ' Redraws the whole page on every call. When the view is scrolled down, drawing starts at
        ' a negative y. The painters skip anything outside the visible clip but still advance y,
        ' so off-screen groups keep their layout.
        If Me.Container IsNot Nothing Then

            Dim vScrollValue As Long = 0
            If Me.Scroll IsNot Nothing Then
                vScrollValue = Me.Scroll.Value
            End If

            ' Example: with the scroll bar at 120, drawing starts at y = -120, so content 120
            ' pixels down appears at the top edge of the panel.
            Dim pY As Integer = -vScrollValue
            Dim pX As Integer = Me.Container.Padding.Left

            ' Must run before the group painters, which append their hit areas to mTrackedItems as
            ' they draw.
            Me.InitTrackedItems()
            Dim myBuffer As BufferedGraphics
            Dim myGraphics As Graphics
            Dim myContainerGraphics As Graphics = Nothing
            ' Everything is drawn into an off-screen buffer sized to the container's display
            ' rectangle. It reaches the screen in one Render call instead of group by group. If
            ' creating the graphics or the buffer throws, the frame is skipped after releasing
            ' whatever was already created.
            Try
                myContainerGraphics = Me.Container.CreateGraphics
                myBuffer = BufferedGraphicsManager.Current.Allocate(
                           myContainerGraphics, Me.Container.DisplayRectangle)
                myGraphics = myBuffer.Graphics
            Catch ex As Exception
                If myContainerGraphics IsNot Nothing Then myContainerGraphics.Dispose()
                Return
            End Try

            Dim mPenLine As New Pen(Color.LightGray, 1)
            ' The buffer is cleared even with no ships, so removing the last ship leaves a blank
            ' page rather than stale rows.
            myGraphics.Clear(mBackColor)

            If Me.mShips IsNot Nothing AndAlso Me.mShips.Count > 0 Then

                ' The call order below is the top-to-bottom layout. Each painter gets pY by
                ' reference and leaves it at the first free line under its group, so moving a call
                ' moves that group on screen.
                Me.Paint_Hull(myGraphics, pX, pY)
                Me.Paint_Shield(myGraphics, pX, pY)
                Me.Paint_Radar(myGraphics, pX, pY)

                Me.Paint_Speed(myGraphics, pX, pY)
                Me.Paint_Acceleration(myGraphics, pX, pY)
                Me.Paint_Boost(myGraphics, pX, pY)
                Me.Paint_Travel(myGraphics, pX, pY)
                Me.Paint_Yaw(myGraphics, pX, pY)
                Me.Paint_Pitch(myGraphics, pX, pY)
                Me.Paint_Roll(myGraphics, pX, pY)

                ' From here through Paint_Ship_M, each group is drawn only when its maximum key
                ' exists in mShipsStatistics. Such a group takes no space at all when that key is
                ' unset.
                Me.Paint_Container(myGraphics, pX, pY)
                Me.Paint_Solid(myGraphics, pX, pY)
                Me.Paint_Liquid(myGraphics, pX, pY)
                Me.Paint_Condensate(myGraphics, pX, pY)

                Me.Paint_Dock_S(myGraphics, pX, pY)
                Me.Paint_Dock_M(myGraphics, pX, pY)

                Me.Paint_Ship_S(myGraphics, pX, pY)
                Me.Paint_Ship_M(myGraphics, pX, pY)

                Me.Paint_Crew(myGraphics, pX, pY)
                Me.Paint_Unit(myGraphics, pX, pY)
                Me.Paint_Missile(myGraphics, pX, pY)
                Me.Paint_Deployable(myGraphics, pX, pY)

                Me.Paint_Сountermeasure(myGraphics, pX, pY)

            End If

            ' Only after Render does the frame become visible; the graphics objects and the buffer
            ' are released afterwards.
            myBuffer.Render(myContainerGraphics)
            mPenLine.Dispose()
            myGraphics.Dispose()
            myBuffer.Dispose()
            myContainerGraphics.Dispose()
            ' pY now equals the content height minus the scroll value. Example: starting at 120
            ' and ending at 780 means 900 pixels of content, and UpdateScroll receives both
            ' numbers.
            If Me.mEventEnabled Then UpdateScroll(vScrollValue, pY)

        End If

    End Sub

    ''' <summary>
    ''' Draws the hull group: a translated, collapsible caption row and, when expanded, one row per
    ''' ship. Every group painter in this class follows the same pattern. They differ only in the
    ''' group ID, the caption text key, the ship value and maximum that are read, and the units key.
    ''' </summary>
    Private Sub Paint_Hull(g As Graphics,
                           dx As Integer, ByRef dy As Integer)

        Dim mRect As New Rectangle
        ' The caption spans from dx to 5 pixels short of the visible width and is one group height
        ' tall.
        mRect = uiGetRectangle(dx, dy,
                               g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim trackedItem As uiTRACKED_ITEM
        Dim trackedItems As uiTRACKED_ITEM()
        Dim ID As String = "hull"
        Dim sCaption As String

        ' Called on every paint, whether or not the caption is visible, and before mGroups(ID) is
        ' read below.
        Me.SetGroup(ID, Nothing, True)

        ' An off-screen caption is not drawn and produces no tracked items, but dy is still
        ' advanced below so later groups keep their positions.
        If Not RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty Then

            sCaption = module_translate.Languages.GetText("{1001,1}")

            ' The group's current Collapsed flag is handed to the caption drawing, which returns
            ' the interactive pieces it drew.
            trackedItems = uiDraw_GroupCaption(True, sCaption, Nothing, Me.mGroups(ID).Collapsed,
                                               g, mRect,
                                               uiF_BOLD, mGroupBackColor, mForeColor,
                                               False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            ' Only two kinds of caption pieces are kept. The collapser is tagged with its group
            ' object. Text or column pieces are kept only when they carry a tip, and they get a
            ' ToolTip.
            For idx As Integer = 0 To trackedItems.Length - 1
                trackedItem = trackedItems(idx)
                Select Case trackedItem.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        trackedItem.Tag = Me.mGroups(ID)
                        Me.mTrackedItems.Add(trackedItem)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        ' Tip.Length is used as a Boolean, so a zero length counts as false and
                        ' such pieces are not tracked.
                        If trackedItem.Tip.Length Then
                            trackedItem.ToolTip = New ToolTip
                            Me.mTrackedItems.Add(trackedItem)
                        End If
                End Select
            Next idx

        End If
        ' Advanced outside the visibility test, so the layout is the same whether or not the
        ' caption was drawn.
        dy += mRect.Height
        If Not Me.mGroups(ID).Collapsed Then
            ' Reset for each group, so the first row of every group uses the plain background and
            ' the shading alternates from there.
            Me.mNextItemIsOdd = True
            ' Rows are indented by one cell height. Each Paint_ShipValue call moves dy down by one
            ' row plus the 3-pixel separator.
            For Each ship As xml_node In Me.mShips
                ' properties.hull.max is the fallback. statistics.hull_max takes precedence when
                ' present. hull_max in PrepareShips is built with the same fallback.
                Dim shipValue As Single = ship("properties.hull.max")
                If ship("statistics.hull_max") IsNot Nothing Then
                    shipValue = ship("statistics.hull_max")
                End If
                ' The value is passed as a Single. The units key {1001,118} labels both the row
                ' figure and the maximum shown in the bar's tip, and the shield group uses the
                ' same key.
                Me.Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, Me.GetShipName(ship), shipValue, Me.mShipsStatistics("hull_max"),
                                   "{1001,118}", ship)
                Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
            Next
        End If

    End Sub

    ''' <summary>
    ''' Shield group. Each row shows statistics.shield scaled against shield_max, which PrepareShips
    ''' takes from the same key, so the ship with the most shield gets a full bar.
    ''' </summary>
    Private Sub Paint_Shield(g As Graphics,
                           dx As Integer, ByRef dy As Integer)

        Dim mRect As New Rectangle
        mRect = uiGetRectangle(dx, dy,
                               g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim trackedItem As uiTRACKED_ITEM
        Dim trackedItems As uiTRACKED_ITEM()
        Dim ID As String = "shield"
        Dim sCaption As String

        Me.SetGroup(ID, Nothing, True)

        If Not RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty Then

            sCaption = module_translate.Languages.GetText("{1001,2}")

            trackedItems = uiDraw_GroupCaption(True, sCaption, Nothing, Me.mGroups(ID).Collapsed,
                                               g, mRect,
                                               uiF_BOLD, mGroupBackColor, mForeColor,
                                               False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            For idx As Integer = 0 To trackedItems.Length - 1
                trackedItem = trackedItems(idx)
                Select Case trackedItem.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        trackedItem.Tag = Me.mGroups(ID)
                        Me.mTrackedItems.Add(trackedItem)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        If trackedItem.Tip.Length Then
                            trackedItem.ToolTip = New ToolTip
                            Me.mTrackedItems.Add(trackedItem)
                        End If
                End Select
            Next idx

        End If
        dy += mRect.Height
        ' A collapsed group keeps only its caption height; no rows or separators are added below
        ' it.
        If Not Me.mGroups(ID).Collapsed Then
            Me.mNextItemIsOdd = True
            For Each ship As xml_node In Me.mShips
                Me.Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, Me.GetShipName(ship), ship("statistics.shield"), Me.mShipsStatistics("shield_max"),
                                   "{1001,118}", ship)
                Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
            Next
        End If

    End Sub

    ''' <summary>
    ''' Radar group. A row uses statistics.radar_range_max when present and properties.radar.range
    ''' otherwise, the same choice PrepareShips makes when building radar_range_max.
    ''' </summary>
    Private Sub Paint_Radar(g As Graphics,
                           dx As Integer, ByRef dy As Integer)

        Dim mRect As New Rectangle
        mRect = uiGetRectangle(dx, dy,
                               g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim trackedItem As uiTRACKED_ITEM
        Dim trackedItems As uiTRACKED_ITEM()
        Dim ID As String = "radar"
        Dim sCaption As String

        Me.SetGroup(ID, Nothing, True)

        If Not RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty Then

            sCaption = module_translate.Languages.GetText("{1001,2426}")

            trackedItems = uiDraw_GroupCaption(True, sCaption, Nothing, Me.mGroups(ID).Collapsed,
                                               g, mRect,
                                               uiF_BOLD, mGroupBackColor, mForeColor,
                                               False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            For idx As Integer = 0 To trackedItems.Length - 1
                trackedItem = trackedItems(idx)
                Select Case trackedItem.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        trackedItem.Tag = Me.mGroups(ID)
                        Me.mTrackedItems.Add(trackedItem)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        If trackedItem.Tip.Length Then
                            trackedItem.ToolTip = New ToolTip
                            Me.mTrackedItems.Add(trackedItem)
                        End If
                End Select
            Next idx

        End If
        dy += mRect.Height
        If Not Me.mGroups(ID).Collapsed Then
            Me.mNextItemIsOdd = True
            For Each ship As xml_node In Me.mShips
                Dim shipValue As Single = ship("properties.radar.range")
                If ship("statistics.radar_range_max") IsNot Nothing Then
                    shipValue = ship("statistics.radar_range_max")
                End If
                ' Both the value and the maximum are divided by 1000, which shrinks the printed
                ' figures but leaves the bar ratio unchanged. Example: 25000 prints as 25 against
                ' a maximum of 40000 shown as 40, and the bar fills 25/40 of the track.
                Me.Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, Me.GetShipName(ship), (shipValue / 1000), Me.mShipsStatistics("radar_range_max") / 1000,
                                   "{1001,108}", ship)
                Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
            Next
        End If

    End Sub

    ''' <summary>
    ''' Crew group, drawn without a units key.
    ''' </summary>
    Private Sub Paint_Crew(g As Graphics,
                           dx As Integer, ByRef dy As Integer)

        Dim mRect As New Rectangle
        mRect = uiGetRectangle(dx, dy,
                               g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim trackedItem As uiTRACKED_ITEM
        Dim trackedItems As uiTRACKED_ITEM()
        Dim ID As String = "crew"
        Dim sCaption As String

        Me.SetGroup(ID, Nothing, True)

        If Not RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty Then

            sCaption = module_translate.Languages.GetText("{1001,8057}")

            trackedItems = uiDraw_GroupCaption(True, sCaption, Nothing, Me.mGroups(ID).Collapsed,
                                               g, mRect,
                                               uiF_BOLD, mGroupBackColor, mForeColor,
                                               False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            For idx As Integer = 0 To trackedItems.Length - 1
                trackedItem = trackedItems(idx)
                Select Case trackedItem.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        trackedItem.Tag = Me.mGroups(ID)
                        Me.mTrackedItems.Add(trackedItem)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        If trackedItem.Tip.Length Then
                            trackedItem.ToolTip = New ToolTip
                            Me.mTrackedItems.Add(trackedItem)
                        End If
                End Select
            Next idx

        End If
        dy += mRect.Height
        If Not Me.mGroups(ID).Collapsed Then
            Me.mNextItemIsOdd = True
            For Each ship As xml_node In Me.mShips
                ' The row prints properties.people.capacity plus one, so a capacity of 9 prints
                ' 10. The bar is scaled by crew_max, which PrepareShips reads from
                ' properties.statistics.max.capacity.crew, a different key.
                Me.Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, Me.GetShipName(ship), ship("properties.people.capacity") + 1, Me.mShipsStatistics("crew_max"),
                                   Nothing, ship)
                Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
            Next
        End If

    End Sub

    ''' <summary>
    ''' Units group: statistics.units against unit_max, with no units key. If no ship has a unit
    ''' count, unit_max stays unset, converts to 0 as the Double parameter, and the row shows only
    ''' the bare track.
    ''' </summary>
    Private Sub Paint_Unit(g As Graphics,
                       dx As Integer, ByRef dy As Integer)

        Dim mRect As New Rectangle
        mRect = uiGetRectangle(dx, dy,
                               g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim trackedItem As uiTRACKED_ITEM
        Dim trackedItems As uiTRACKED_ITEM()
        Dim ID As String = "unit"
        Dim sCaption As String

        Me.SetGroup(ID, Nothing, True)

        If Not RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty Then

            sCaption = module_translate.Languages.GetText("{1001,8061}")

            trackedItems = uiDraw_GroupCaption(True, sCaption, Nothing, Me.mGroups(ID).Collapsed,
                                               g, mRect,
                                               uiF_BOLD, mGroupBackColor, mForeColor,
                                               False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            For idx As Integer = 0 To trackedItems.Length - 1
                trackedItem = trackedItems(idx)
                Select Case trackedItem.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        trackedItem.Tag = Me.mGroups(ID)
                        Me.mTrackedItems.Add(trackedItem)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        If trackedItem.Tip.Length Then
                            trackedItem.ToolTip = New ToolTip
                            Me.mTrackedItems.Add(trackedItem)
                        End If
                End Select
            Next idx

        End If
        dy += mRect.Height
        If Not Me.mGroups(ID).Collapsed Then
            Me.mNextItemIsOdd = True
            For Each ship As xml_node In Me.mShips
                Me.Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, Me.GetShipName(ship), ship("statistics.units"), Me.mShipsStatistics("unit_max"),
                                   Nothing, ship)
                Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
            Next
        End If


    End Sub

    ''' <summary>
    ''' Missiles group: statistics.missiles scaled by missile_max. Unlike the storage and dock
    ''' groups, it is drawn even when no ship has missiles.
    ''' </summary>
    Private Sub Paint_Missile(g As Graphics,
                           dx As Integer, ByRef dy As Integer)

        Dim mRect As New Rectangle
        mRect = uiGetRectangle(dx, dy,
                               g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim trackedItem As uiTRACKED_ITEM
        Dim trackedItems As uiTRACKED_ITEM()
        Dim ID As String = "missile"
        Dim sCaption As String

        Me.SetGroup(ID, Nothing, True)

        If Not RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty Then

            sCaption = module_translate.Languages.GetText("{1001,8062}")

            trackedItems = uiDraw_GroupCaption(True, sCaption, Nothing, Me.mGroups(ID).Collapsed,
                                               g, mRect,
                                               uiF_BOLD, mGroupBackColor, mForeColor,
                                               False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            For idx As Integer = 0 To trackedItems.Length - 1
                trackedItem = trackedItems(idx)
                Select Case trackedItem.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        trackedItem.Tag = Me.mGroups(ID)
                        Me.mTrackedItems.Add(trackedItem)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        If trackedItem.Tip.Length Then
                            trackedItem.ToolTip = New ToolTip
                            Me.mTrackedItems.Add(trackedItem)
                        End If
                End Select
            Next idx

        End If
        dy += mRect.Height
        If Not Me.mGroups(ID).Collapsed Then
            Me.mNextItemIsOdd = True
            For Each ship As xml_node In Me.mShips
                Me.Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, Me.GetShipName(ship), ship("statistics.missiles"), Me.mShipsStatistics("missile_max"),
                                   Nothing, ship)
                Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
            Next
        End If

    End Sub

    ''' <summary>
    ''' Deployables group, laid out like missiles, using statistics.deployables against
    ''' deployable_max.
    ''' </summary>
    Private Sub Paint_Deployable(g As Graphics,
                           dx As Integer, ByRef dy As Integer)

        Dim mRect As New Rectangle
        mRect = uiGetRectangle(dx, dy,
                               g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim trackedItem As uiTRACKED_ITEM
        Dim trackedItems As uiTRACKED_ITEM()
        Dim ID As String = "deployable"
        Dim sCaption As String

        Me.SetGroup(ID, Nothing, True)

        If Not RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty Then

            sCaption = module_translate.Languages.GetText("{1001,8064}")

            trackedItems = uiDraw_GroupCaption(True, sCaption, Nothing, Me.mGroups(ID).Collapsed,
                                               g, mRect,
                                               uiF_BOLD, mGroupBackColor, mForeColor,
                                               False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            For idx As Integer = 0 To trackedItems.Length - 1
                trackedItem = trackedItems(idx)
                Select Case trackedItem.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        trackedItem.Tag = Me.mGroups(ID)
                        Me.mTrackedItems.Add(trackedItem)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        If trackedItem.Tip.Length Then
                            trackedItem.ToolTip = New ToolTip
                            Me.mTrackedItems.Add(trackedItem)
                        End If
                End Select
            Next idx

        End If
        dy += mRect.Height
        If Not Me.mGroups(ID).Collapsed Then
            Me.mNextItemIsOdd = True
            For Each ship As xml_node In Me.mShips
                Me.Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, Me.GetShipName(ship), ship("statistics.deployables"), Me.mShipsStatistics("deployable_max"),
                                   Nothing, ship)
                Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
            Next
        End If

    End Sub

    ''' <summary>
    ''' Countermeasures group, the last one Painting calls, so the dy it leaves becomes the final pY
    ''' there.
    ''' </summary>
    Private Sub Paint_Сountermeasure(g As Graphics,
                           dx As Integer, ByRef dy As Integer)

        Dim mRect As New Rectangle
        mRect = uiGetRectangle(dx, dy,
                               g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim trackedItem As uiTRACKED_ITEM
        Dim trackedItems As uiTRACKED_ITEM()
        Dim ID As String = "countermeasure"
        Dim sCaption As String

        Me.SetGroup(ID, Nothing, True)

        If Not RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty Then

            sCaption = module_translate.Languages.GetText("{1001,8063}")

            trackedItems = uiDraw_GroupCaption(True, sCaption, Nothing, Me.mGroups(ID).Collapsed,
                                               g, mRect,
                                               uiF_BOLD, mGroupBackColor, mForeColor,
                                               False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            For idx As Integer = 0 To trackedItems.Length - 1
                trackedItem = trackedItems(idx)
                Select Case trackedItem.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        trackedItem.Tag = Me.mGroups(ID)
                        Me.mTrackedItems.Add(trackedItem)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        If trackedItem.Tip.Length Then
                            trackedItem.ToolTip = New ToolTip
                            Me.mTrackedItems.Add(trackedItem)
                        End If
                End Select
            Next idx

        End If
        dy += mRect.Height
        If Not Me.mGroups(ID).Collapsed Then
            Me.mNextItemIsOdd = True
            For Each ship As xml_node In Me.mShips
                Me.Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, Me.GetShipName(ship), ship("statistics.countermeasures"), Me.mShipsStatistics("countermeasure_max"),
                                   Nothing, ship)
                Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
            Next
        End If

    End Sub

    ''' <summary>
    ''' Speed group. Each row shows statistics.speed, but the scale is speed_max, the largest
    ''' properties.statistics.max.engine.forward among the ships. A ship whose current value equals
    ''' that maximum gets a full bar.
    ''' </summary>
    Private Sub Paint_Speed(g As Graphics,
                           dx As Integer, ByRef dy As Integer)

        Dim mRect As New Rectangle
        mRect = uiGetRectangle(dx, dy,
                               g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim trackedItem As uiTRACKED_ITEM
        Dim trackedItems As uiTRACKED_ITEM()
        Dim ID As String = "speed"
        Dim sCaption As String

        Me.SetGroup(ID, Nothing, True)

        If Not RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty Then

            sCaption = module_translate.Languages.GetText("{1001,8051}")

            trackedItems = uiDraw_GroupCaption(True, sCaption, Nothing, Me.mGroups(ID).Collapsed,
                                               g, mRect,
                                               uiF_BOLD, mGroupBackColor, mForeColor,
                                               False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            For idx As Integer = 0 To trackedItems.Length - 1
                trackedItem = trackedItems(idx)
                Select Case trackedItem.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        trackedItem.Tag = Me.mGroups(ID)
                        Me.mTrackedItems.Add(trackedItem)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        If trackedItem.Tip.Length Then
                            trackedItem.ToolTip = New ToolTip
                            Me.mTrackedItems.Add(trackedItem)
                        End If
                End Select
            Next idx

        End If
        dy += mRect.Height
        If Not Me.mGroups(ID).Collapsed Then
            Me.mNextItemIsOdd = True
            For Each ship As xml_node In Me.mShips
                Me.Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, Me.GetShipName(ship), ship("statistics.speed"), Me.mShipsStatistics("speed_max"),
                                   "{1001,113}", ship)
                Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
            Next
        End If

    End Sub
    ''' <summary>
    ''' Acceleration group: statistics.acceleration against the largest
    ''' properties.statistics.max.engine.acceleration, labelled with units key {1001,111}.
    ''' </summary>
    Private Sub Paint_Acceleration(g As Graphics,
                           dx As Integer, ByRef dy As Integer)

        Dim mRect As New Rectangle
        mRect = uiGetRectangle(dx, dy,
                               g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim trackedItem As uiTRACKED_ITEM
        Dim trackedItems As uiTRACKED_ITEM()
        Dim ID As String = "acceleration"
        Dim sCaption As String

        Me.SetGroup(ID, Nothing, True)

        If Not RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty Then

            sCaption = module_translate.Languages.GetText("{1001,8069}")

            trackedItems = uiDraw_GroupCaption(True, sCaption, Nothing, Me.mGroups(ID).Collapsed,
                                               g, mRect,
                                               uiF_BOLD, mGroupBackColor, mForeColor,
                                               False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            For idx As Integer = 0 To trackedItems.Length - 1
                trackedItem = trackedItems(idx)
                Select Case trackedItem.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        trackedItem.Tag = Me.mGroups(ID)
                        Me.mTrackedItems.Add(trackedItem)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        If trackedItem.Tip.Length Then
                            trackedItem.ToolTip = New ToolTip
                            Me.mTrackedItems.Add(trackedItem)
                        End If
                End Select
            Next idx

        End If
        dy += mRect.Height
        If Not Me.mGroups(ID).Collapsed Then
            Me.mNextItemIsOdd = True
            For Each ship As xml_node In Me.mShips
                Me.Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, Me.GetShipName(ship), ship("statistics.acceleration"), Me.mShipsStatistics("acceleration_max"),
                                   "{1001,111}", ship)
                Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
            Next
        End If

    End Sub

    ''' <summary>
    ''' Boost group, scaled by boost_max from properties.statistics.max.engine.boost and printed
    ''' with the same units key as speed and travel.
    ''' </summary>
    Private Sub Paint_Boost(g As Graphics,
                           dx As Integer, ByRef dy As Integer)

        Dim mRect As New Rectangle
        mRect = uiGetRectangle(dx, dy,
                               g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim trackedItem As uiTRACKED_ITEM
        Dim trackedItems As uiTRACKED_ITEM()
        Dim ID As String = "boost"
        Dim sCaption As String

        Me.SetGroup(ID, Nothing, True)

        If Not RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty Then

            sCaption = module_translate.Languages.GetText("{1001,8052}")

            trackedItems = uiDraw_GroupCaption(True, sCaption, Nothing, Me.mGroups(ID).Collapsed,
                                               g, mRect,
                                               uiF_BOLD, mGroupBackColor, mForeColor,
                                               False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            For idx As Integer = 0 To trackedItems.Length - 1
                trackedItem = trackedItems(idx)
                Select Case trackedItem.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        trackedItem.Tag = Me.mGroups(ID)
                        Me.mTrackedItems.Add(trackedItem)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        If trackedItem.Tip.Length Then
                            trackedItem.ToolTip = New ToolTip
                            Me.mTrackedItems.Add(trackedItem)
                        End If
                End Select
            Next idx

        End If
        dy += mRect.Height
        If Not Me.mGroups(ID).Collapsed Then
            Me.mNextItemIsOdd = True
            For Each ship As xml_node In Me.mShips
                Me.Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, Me.GetShipName(ship), ship("statistics.boost"), Me.mShipsStatistics("boost_max"),
                                   "{1001,113}", ship)
                Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
            Next
        End If

    End Sub
    ''' <summary>
    ''' Travel group, scaled by travel_max from properties.statistics.max.engine.travel.
    ''' </summary>
    Private Sub Paint_Travel(g As Graphics,
                           dx As Integer, ByRef dy As Integer)

        Dim mRect As New Rectangle
        mRect = uiGetRectangle(dx, dy,
                               g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim trackedItem As uiTRACKED_ITEM
        Dim trackedItems As uiTRACKED_ITEM()
        Dim ID As String = "travel"
        Dim sCaption As String

        Me.SetGroup(ID, Nothing, True)

        If Not RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty Then

            sCaption = module_translate.Languages.GetText("{1001,8053}")

            trackedItems = uiDraw_GroupCaption(True, sCaption, Nothing, Me.mGroups(ID).Collapsed,
                                               g, mRect,
                                               uiF_BOLD, mGroupBackColor, mForeColor,
                                               False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            For idx As Integer = 0 To trackedItems.Length - 1
                trackedItem = trackedItems(idx)
                Select Case trackedItem.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        trackedItem.Tag = Me.mGroups(ID)
                        Me.mTrackedItems.Add(trackedItem)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        If trackedItem.Tip.Length Then
                            trackedItem.ToolTip = New ToolTip
                            Me.mTrackedItems.Add(trackedItem)
                        End If
                End Select
            Next idx

        End If
        dy += mRect.Height
        If Not Me.mGroups(ID).Collapsed Then
            Me.mNextItemIsOdd = True
            For Each ship As xml_node In Me.mShips
                Me.Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, Me.GetShipName(ship), ship("statistics.travel"), Me.mShipsStatistics("travel_max"),
                                   "{1001,113}", ship)
                Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
            Next
        End If

    End Sub

    ''' <summary>
    ''' Yaw group. Only the maximum is converted from radians to degrees here; the ship's
    ''' statistics.yaw is passed as stored.
    ''' </summary>
    Private Sub Paint_Yaw(g As Graphics,
                           dx As Integer, ByRef dy As Integer)

        Dim mRect As New Rectangle
        mRect = uiGetRectangle(dx, dy,
                               g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim trackedItem As uiTRACKED_ITEM
        Dim trackedItems As uiTRACKED_ITEM()
        Dim ID As String = "yaw"
        Dim sCaption As String

        Me.SetGroup(ID, Nothing, True)

        If Not RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty Then

            sCaption = module_translate.Languages.GetText("{1001,8054}")

            trackedItems = uiDraw_GroupCaption(True, sCaption, Nothing, Me.mGroups(ID).Collapsed,
                                               g, mRect,
                                               uiF_BOLD, mGroupBackColor, mForeColor,
                                               False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            For idx As Integer = 0 To trackedItems.Length - 1
                trackedItem = trackedItems(idx)
                Select Case trackedItem.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        trackedItem.Tag = Me.mGroups(ID)
                        Me.mTrackedItems.Add(trackedItem)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        If trackedItem.Tip.Length Then
                            trackedItem.ToolTip = New ToolTip
                            Me.mTrackedItems.Add(trackedItem)
                        End If
                End Select
            Next idx

        End If
        dy += mRect.Height
        If Not Me.mGroups(ID).Collapsed Then
            Me.mNextItemIsOdd = True
            ' Computed once per group, not per row. Example: a yaw_max of 0.5 gives about 28.65,
            ' and a ship value of 14.3 then fills half the track.
            Dim maxYawAngle As Double = Me.mShipsStatistics("yaw_max") * 180 / Math.PI
            For Each ship As xml_node In Me.mShips
                Me.Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, Me.GetShipName(ship), ship("statistics.yaw"), maxYawAngle,
                                   "{1001,117}", ship)
                Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
            Next
        End If

    End Sub

    ''' <summary>
    ''' Pitch group, built like yaw, with pitch_max converted by 180/π before it scales the bars.
    ''' </summary>
    Private Sub Paint_Pitch(g As Graphics,
                       dx As Integer, ByRef dy As Integer)

        Dim mRect As New Rectangle
        mRect = uiGetRectangle(dx, dy,
                               g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim trackedItem As uiTRACKED_ITEM
        Dim trackedItems As uiTRACKED_ITEM()
        Dim ID As String = "pitch"
        Dim sCaption As String

        Me.SetGroup(ID, Nothing, True)

        If Not RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty Then

            sCaption = module_translate.Languages.GetText("{1001,8055}")

            trackedItems = uiDraw_GroupCaption(True, sCaption, Nothing, Me.mGroups(ID).Collapsed,
                                               g, mRect,
                                               uiF_BOLD, mGroupBackColor, mForeColor,
                                               False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            For idx As Integer = 0 To trackedItems.Length - 1
                trackedItem = trackedItems(idx)
                Select Case trackedItem.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        trackedItem.Tag = Me.mGroups(ID)
                        Me.mTrackedItems.Add(trackedItem)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        If trackedItem.Tip.Length Then
                            trackedItem.ToolTip = New ToolTip
                            Me.mTrackedItems.Add(trackedItem)
                        End If
                End Select
            Next idx

        End If
        dy += mRect.Height
        If Not Me.mGroups(ID).Collapsed Then
            Me.mNextItemIsOdd = True
            ' Example: a pitch_max of about 0.785 becomes about 45, so a stored pitch of 30 fills
            ' roughly two thirds of the bar.
            Dim maxPitchAngle As Double = Me.mShipsStatistics("pitch_max") * 180 / Math.PI
            For Each ship As xml_node In Me.mShips
                Me.Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, Me.GetShipName(ship), ship("statistics.pitch"), maxPitchAngle,
                                   "{1001,117}", ship)
                Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
            Next
        End If

    End Sub

    ''' <summary>
    ''' Roll group, with the same radian-to-degree conversion applied to roll_max.
    ''' </summary>
    Private Sub Paint_Roll(g As Graphics,
                           dx As Integer, ByRef dy As Integer)

        Dim mRect As New Rectangle
        mRect = uiGetRectangle(dx, dy,
                               g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim trackedItem As uiTRACKED_ITEM
        Dim trackedItems As uiTRACKED_ITEM()
        Dim ID As String = "roll"
        Dim sCaption As String

        Me.SetGroup(ID, Nothing, True)

        If Not RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty Then

            sCaption = module_translate.Languages.GetText("{1001,8056}")

            trackedItems = uiDraw_GroupCaption(True, sCaption, Nothing, Me.mGroups(ID).Collapsed,
                                               g, mRect,
                                               uiF_BOLD, mGroupBackColor, mForeColor,
                                               False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            For idx As Integer = 0 To trackedItems.Length - 1
                trackedItem = trackedItems(idx)
                Select Case trackedItem.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        trackedItem.Tag = Me.mGroups(ID)
                        Me.mTrackedItems.Add(trackedItem)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        If trackedItem.Tip.Length Then
                            trackedItem.ToolTip = New ToolTip
                            Me.mTrackedItems.Add(trackedItem)
                        End If
                End Select
            Next idx

        End If
        dy += mRect.Height
        If Not Me.mGroups(ID).Collapsed Then
            Me.mNextItemIsOdd = True
            Dim maxRollAngle As Double = Me.mShipsStatistics("roll_max") * 180 / Math.PI
            For Each ship As xml_node In Me.mShips
                Me.Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, Me.GetShipName(ship), ship("statistics.roll"), maxRollAngle,
                                   "{1001,117}", ship)
                Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
            Next
        End If

    End Sub

    ''' <summary>
    ''' Container storage group. When container_max is unset, the whole group is skipped, including
    ''' the SetGroup call and the caption height. No space is reserved for it and the groups below
    ''' move up.
    ''' </summary>
    Private Sub Paint_Container(g As Graphics,
                           dx As Integer, ByRef dy As Integer)

        If Me.mShipsStatistics("container_max") IsNot Nothing Then

            Dim mRect As New Rectangle
            mRect = uiGetRectangle(dx, dy,
                                   g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

            Dim trackedItem As uiTRACKED_ITEM
            Dim trackedItems As uiTRACKED_ITEM()
            Dim ID As String = "container"
            Dim sCaption As String

            Me.SetGroup(ID, Nothing, True)

            If Not RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty Then

                sCaption = module_translate.Languages.GetText("{1001,8058}")

                trackedItems = uiDraw_GroupCaption(True, sCaption, Nothing, Me.mGroups(ID).Collapsed,
                                                   g, mRect,
                                                   uiF_BOLD, mGroupBackColor, mForeColor,
                                                   False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                For idx As Integer = 0 To trackedItems.Length - 1
                    trackedItem = trackedItems(idx)
                    Select Case trackedItem.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            trackedItem.Tag = Me.mGroups(ID)
                            Me.mTrackedItems.Add(trackedItem)
                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                            If trackedItem.Tip.Length Then
                                trackedItem.ToolTip = New ToolTip
                                Me.mTrackedItems.Add(trackedItem)
                            End If
                    End Select
                Next idx

            End If
            dy += mRect.Height
            If Not Me.mGroups(ID).Collapsed Then
                Me.mNextItemIsOdd = True
                For Each ship As xml_node In Me.mShips
                    ' The scale is the larger of properties.statistics.max.capacity.container and
                    ' statistics.container across all ships. Example: capacities of 500 and 800
                    ' give 800, so a current 600 fills three quarters of the track.
                    Me.Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, Me.GetShipName(ship), ship("statistics.container"), Me.mShipsStatistics("container_max"),
                                       "{1001,110}", ship)
                    Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
                Next
            End If

        End If

    End Sub
    ''' <summary>
    ''' Solid storage group, shown only when solid_max is set and scaled the same way as container
    ''' storage.
    ''' </summary>
    Private Sub Paint_Solid(g As Graphics,
                       dx As Integer, ByRef dy As Integer)

        If Me.mShipsStatistics("solid_max") IsNot Nothing Then

            Dim mRect As New Rectangle
            mRect = uiGetRectangle(dx, dy,
                                   g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

            Dim trackedItem As uiTRACKED_ITEM
            Dim trackedItems As uiTRACKED_ITEM()
            Dim ID As String = "solid"
            Dim sCaption As String

            Me.SetGroup(ID, Nothing, True)

            If Not RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty Then

                sCaption = module_translate.Languages.GetText("{1001,8059}")

                trackedItems = uiDraw_GroupCaption(True, sCaption, Nothing, Me.mGroups(ID).Collapsed,
                                               g, mRect,
                                               uiF_BOLD, mGroupBackColor, mForeColor,
                                               False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                For idx As Integer = 0 To trackedItems.Length - 1
                    trackedItem = trackedItems(idx)
                    Select Case trackedItem.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            trackedItem.Tag = Me.mGroups(ID)
                            Me.mTrackedItems.Add(trackedItem)
                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                            If trackedItem.Tip.Length Then
                                trackedItem.ToolTip = New ToolTip
                                Me.mTrackedItems.Add(trackedItem)
                            End If
                    End Select
                Next idx

            End If
            dy += mRect.Height
            If Not Me.mGroups(ID).Collapsed Then
                Me.mNextItemIsOdd = True
                For Each ship As xml_node In Me.mShips
                    Me.Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, Me.GetShipName(ship), ship("statistics.solid"), Me.mShipsStatistics("solid_max"),
                                        "{1001,110}", ship)
                    Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
                Next
            End If

        End If

    End Sub

    ''' <summary>
    ''' Liquid storage group, skipped entirely when liquid_max is unset.
    ''' </summary>
    Private Sub Paint_Liquid(g As Graphics,
                       dx As Integer, ByRef dy As Integer)

        If Me.mShipsStatistics("liquid_max") IsNot Nothing Then

            Dim mRect As New Rectangle
            mRect = uiGetRectangle(dx, dy,
                                   g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

            Dim trackedItem As uiTRACKED_ITEM
            Dim trackedItems As uiTRACKED_ITEM()
            Dim ID As String = "liquid"
            Dim sCaption As String

            Me.SetGroup(ID, Nothing, True)

            If Not RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty Then

                sCaption = module_translate.Languages.GetText("{1001,8060}")

                trackedItems = uiDraw_GroupCaption(True, sCaption, Nothing, Me.mGroups(ID).Collapsed,
                                               g, mRect,
                                               uiF_BOLD, mGroupBackColor, mForeColor,
                                               False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                For idx As Integer = 0 To trackedItems.Length - 1
                    trackedItem = trackedItems(idx)
                    Select Case trackedItem.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            trackedItem.Tag = Me.mGroups(ID)
                            Me.mTrackedItems.Add(trackedItem)
                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                            If trackedItem.Tip.Length Then
                                trackedItem.ToolTip = New ToolTip
                                Me.mTrackedItems.Add(trackedItem)
                            End If
                    End Select
                Next idx

            End If
            dy += mRect.Height
            If Not Me.mGroups(ID).Collapsed Then
                Me.mNextItemIsOdd = True
                For Each ship As xml_node In Me.mShips
                    Me.Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, Me.GetShipName(ship), ship("statistics.liquid"), Me.mShipsStatistics("liquid_max"),
                                                "{1001,110}", ship)
                    Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
                Next
            End If

        End If

    End Sub

    ''' <summary>
    ''' Condensate storage group. Its caption uses the text key {20109,9801} rather than one from
    ''' the 1001 set, while its rows share the storage units key.
    ''' </summary>
    Private Sub Paint_Condensate(g As Graphics,
                       dx As Integer, ByRef dy As Integer)

        If Me.mShipsStatistics("condensate_max") IsNot Nothing Then

            Dim mRect As New Rectangle
            mRect = uiGetRectangle(dx, dy,
                                   g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

            Dim trackedItem As uiTRACKED_ITEM
            Dim trackedItems As uiTRACKED_ITEM()
            Dim ID As String = "condensate"
            Dim sCaption As String

            Me.SetGroup(ID, Nothing, True)

            If Not RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty Then

                sCaption = module_translate.Languages.GetText("{20109,9801}")

                trackedItems = uiDraw_GroupCaption(True, sCaption, Nothing, Me.mGroups(ID).Collapsed,
                                               g, mRect,
                                               uiF_BOLD, mGroupBackColor, mForeColor,
                                               False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                For idx As Integer = 0 To trackedItems.Length - 1
                    trackedItem = trackedItems(idx)
                    Select Case trackedItem.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            trackedItem.Tag = Me.mGroups(ID)
                            Me.mTrackedItems.Add(trackedItem)
                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                            If trackedItem.Tip.Length Then
                                trackedItem.ToolTip = New ToolTip
                                Me.mTrackedItems.Add(trackedItem)
                            End If
                    End Select
                Next idx

            End If
            dy += mRect.Height
            If Not Me.mGroups(ID).Collapsed Then
                Me.mNextItemIsOdd = True
                For Each ship As xml_node In Me.mShips
                    Me.Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, Me.GetShipName(ship), ship("statistics.condensate"), Me.mShipsStatistics("condensate_max"),
                                        "{1001,110}", ship)
                    Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
                Next
            End If

        End If

    End Sub

    ''' <summary>
    ''' Small dock group. It appears only when some ship's statistics.dock_s made dock_s_max set,
    ''' and its rows carry no units key.
    ''' </summary>
    Private Sub Paint_Dock_S(g As Graphics,
                       dx As Integer, ByRef dy As Integer)

        If Me.mShipsStatistics("dock_s_max") IsNot Nothing Then

            Dim mRect As New Rectangle
            mRect = uiGetRectangle(dx, dy,
                                   g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

            Dim trackedItem As uiTRACKED_ITEM
            Dim trackedItems As uiTRACKED_ITEM()
            Dim ID As String = "dock_s"
            Dim sCaption As String

            Me.SetGroup(ID, Nothing, True)

            If Not RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty Then

                sCaption = module_translate.Languages.GetText("{1001,8525}")

                trackedItems = uiDraw_GroupCaption(True, sCaption, Nothing, Me.mGroups(ID).Collapsed,
                                               g, mRect,
                                               uiF_BOLD, mGroupBackColor, mForeColor,
                                               False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                For idx As Integer = 0 To trackedItems.Length - 1
                    trackedItem = trackedItems(idx)
                    Select Case trackedItem.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            trackedItem.Tag = Me.mGroups(ID)
                            Me.mTrackedItems.Add(trackedItem)
                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                            If trackedItem.Tip.Length Then
                                trackedItem.ToolTip = New ToolTip
                                Me.mTrackedItems.Add(trackedItem)
                            End If
                    End Select
                Next idx

            End If
            dy += mRect.Height
            If Not Me.mGroups(ID).Collapsed Then
                Me.mNextItemIsOdd = True
                For Each ship As xml_node In Me.mShips
                    Me.Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, Me.GetShipName(ship), ship("statistics.dock_s"), Me.mShipsStatistics("dock_s_max"),
                                       Nothing, ship)
                    Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
                Next
            End If

        End If

    End Sub

    ''' <summary>
    ''' Medium dock group, following the same rule with statistics.dock_m and dock_m_max.
    ''' </summary>
    Private Sub Paint_Dock_M(g As Graphics,
                       dx As Integer, ByRef dy As Integer)

        If Me.mShipsStatistics("dock_m_max") IsNot Nothing Then

            Dim mRect As New Rectangle
            mRect = uiGetRectangle(dx, dy,
                                   g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

            Dim trackedItem As uiTRACKED_ITEM
            Dim trackedItems As uiTRACKED_ITEM()
            Dim ID As String = "dock_m"
            Dim sCaption As String

            Me.SetGroup(ID, Nothing, True)

            If Not RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty Then

                sCaption = module_translate.Languages.GetText("{1001,8524}")

                trackedItems = uiDraw_GroupCaption(True, sCaption, Nothing, Me.mGroups(ID).Collapsed,
                                               g, mRect,
                                               uiF_BOLD, mGroupBackColor, mForeColor,
                                               False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                For idx As Integer = 0 To trackedItems.Length - 1
                    trackedItem = trackedItems(idx)
                    Select Case trackedItem.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            trackedItem.Tag = Me.mGroups(ID)
                            Me.mTrackedItems.Add(trackedItem)
                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                            If trackedItem.Tip.Length Then
                                trackedItem.ToolTip = New ToolTip
                                Me.mTrackedItems.Add(trackedItem)
                            End If
                    End Select
                Next idx

            End If
            dy += mRect.Height
            If Not Me.mGroups(ID).Collapsed Then
                Me.mNextItemIsOdd = True
                For Each ship As xml_node In Me.mShips
                    Me.Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, Me.GetShipName(ship), ship("statistics.dock_m"), Me.mShipsStatistics("dock_m_max"),
                                       Nothing, ship)
                    Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
                Next
            End If

        End If

    End Sub

    ''' <summary>
    ''' Small-ship capacity group. The maximum comes only from
    ''' properties.statistics.max.capacity.ship_s while the rows show statistics.ship_s, so a ship
    ''' without that statistic prints 0 with an empty bar.
    ''' </summary>
    Private Sub Paint_Ship_S(g As Graphics,
                       dx As Integer, ByRef dy As Integer)

        If Me.mShipsStatistics("ship_s_max") IsNot Nothing Then

            Dim mRect As New Rectangle
            mRect = uiGetRectangle(dx, dy,
                                   g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

            Dim trackedItem As uiTRACKED_ITEM
            Dim trackedItems As uiTRACKED_ITEM()
            Dim ID As String = "ship_s"
            Dim sCaption As String

            Me.SetGroup(ID, Nothing, True)

            If Not RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty Then

                sCaption = module_translate.Languages.GetText("{1001,8527}")

                trackedItems = uiDraw_GroupCaption(True, sCaption, Nothing, Me.mGroups(ID).Collapsed,
                                                   g, mRect,
                                                   uiF_BOLD, mGroupBackColor, mForeColor,
                                                   False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                For idx As Integer = 0 To trackedItems.Length - 1
                    trackedItem = trackedItems(idx)
                    Select Case trackedItem.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            trackedItem.Tag = Me.mGroups(ID)
                            Me.mTrackedItems.Add(trackedItem)
                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                            If trackedItem.Tip.Length Then
                                trackedItem.ToolTip = New ToolTip
                                Me.mTrackedItems.Add(trackedItem)
                            End If
                    End Select
                Next idx

            End If
            dy += mRect.Height
            If Not Me.mGroups(ID).Collapsed Then
                Me.mNextItemIsOdd = True
                For Each ship As xml_node In Me.mShips
                    Me.Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, Me.GetShipName(ship), ship("statistics.ship_s"), Me.mShipsStatistics("ship_s_max"),
                                                   Nothing, ship)
                    Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
                Next
            End If

        End If

    End Sub

    ''' <summary>
    ''' Medium-ship capacity group, mirroring Paint_Ship_S with the ship_m keys.
    ''' </summary>
    Private Sub Paint_Ship_M(g As Graphics,
                       dx As Integer, ByRef dy As Integer)

        If Me.mShipsStatistics("ship_m_max") IsNot Nothing Then

            Dim mRect As New Rectangle
            mRect = uiGetRectangle(dx, dy,
                                   g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

            Dim trackedItem As uiTRACKED_ITEM
            Dim trackedItems As uiTRACKED_ITEM()
            Dim ID As String = "ship_m"
            Dim sCaption As String

            Me.SetGroup(ID, Nothing, True)

            If Not RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty Then

                sCaption = module_translate.Languages.GetText("{1001,8526}")

                trackedItems = uiDraw_GroupCaption(True, sCaption, Nothing, Me.mGroups(ID).Collapsed,
                                               g, mRect,
                                               uiF_BOLD, mGroupBackColor, mForeColor,
                                               False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                For idx As Integer = 0 To trackedItems.Length - 1
                    trackedItem = trackedItems(idx)
                    Select Case trackedItem.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            trackedItem.Tag = Me.mGroups(ID)
                            Me.mTrackedItems.Add(trackedItem)
                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                            If trackedItem.Tip.Length Then
                                trackedItem.ToolTip = New ToolTip
                                Me.mTrackedItems.Add(trackedItem)
                            End If
                    End Select
                Next idx

            End If
            dy += mRect.Height
            If Not Me.mGroups(ID).Collapsed Then
                Me.mNextItemIsOdd = True
                For Each ship As xml_node In Me.mShips
                    Me.Paint_ShipValue(g, dx + uiSIZE_CELL_HEIGHT, dy, Me.GetShipName(ship), ship("statistics.ship_m"), Me.mShipsStatistics("ship_m_max"),
                                                   Nothing, ship)
                    Me.mNextItemIsOdd = Not Me.mNextItemIsOdd
                Next
            End If

        End If

    End Sub

    ''' <summary>
    ''' Draws a 1-pixel light grey line one pixel into a 3-pixel strip under a row. It always moves
    ''' dy by 3, so every row occupies its own height plus 3 whether visible or not.
    ''' </summary>
    Private Sub Paint_Separator(g As Graphics,
                             dx As Integer, ByRef dy As Integer)

        Dim mPenLine As New Pen(Color.LightGray, 1)

        Dim mRect As New Rectangle
        mRect = uiGetRectangle(dx, dy,
                               g.VisibleClipBounds.Width - dx - 5, 3)

        If Not RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty Then
            g.DrawLine(mPenLine,
                       mRect.X, mRect.Y + 1,
                       mRect.X + mRect.Width, mRect.Y + 1)
        End If
        dy += 3
        mPenLine.Dispose()

    End Sub

    ''' <summary>
    ''' Draws one ship's row: a remove button, the ship name, and a bar. The navy track fills the
    ''' rest of the width, a steel-blue overlay is sized by shipValue/maxValue, and the formatted
    ''' value is printed right-aligned on top. dy moves by the row height and then by
    ''' Paint_Separator, one group height plus 3 per row.
    ''' </summary>
    Private Sub Paint_ShipValue(g As Graphics,
                           dx As Integer, ByRef dy As Integer,
                           shipName As String, shipValue As Double, maxValue As Double, valueUnits As String,
                           ship As xml_node)

        Dim mRect As New Rectangle
        Dim item As uiTRACKED_ITEM

        ' Format groups digits by threes with literal spaces and keeps at most one decimal; Trim
        ' removes the spaces left ahead of short numbers. Example: 12345.67 becomes "12 345.7"
        ' (decimal mark per culture), followed by the translated units text.
        Dim menuItem As String = Format(shipValue, "### ### ### ### ##0.#").Trim & " " & module_translate.Languages.GetText(valueUnits)
        Dim buttonColumn As New uiGROUP_COLUMN(menuItem, uiF_BOLD, uiSF_RIGHT,
                                                mBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

        Dim columns As uiGROUP_COLUMN() = {buttonColumn}
        Dim states As String() = {"button_remove"}
        ' Navy paints the full track and SteelBlue the filled part. Both brushes are disposed at
        ' the end whether or not the row was visible.
        Dim primaryBrush As SolidBrush = New SolidBrush(Color.Navy)
        Dim secondaryBrush As SolidBrush = New SolidBrush(Color.SteelBlue)

        mRect = uiGetRectangle(dx, dy,
                                   g.VisibleClipBounds.Width - dx - 5,
                                   uiSIZE_GROUP_HEIGHT)

        ' A row outside the visible clip draws nothing and adds no tracked items, yet dy still
        ' advances below.
        If RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty = False Then

            ' Odd rows keep the page background and even rows take mEvenBackColor, following the
            ' flag the group painter flips after each row.
            Dim fillColor As Color = Me.mBackColor
            If Not Me.mNextItemIsOdd Then
                fillColor = Me.mEvenBackColor
            End If
            Using fillBrush As New SolidBrush(fillColor)
                g.FillRectangle(fillBrush, mRect)
            End Using

            ' The 16-pixel remove icon is centred in a cell-height band. Example: with a cell
            ' height of 24, it sits 4 pixels below the row top.
            Dim selRect = uiGetRectangle(mRect.X, mRect.Y + (uiSIZE_CELL_HEIGHT - 16) / 2, 16, 16)
            Dim svgStates As String() = {"white"}
            ' The icon is drawn on the row's own fill colour, so it blends with the odd/even
            ' shading.
            item = uiDRAW_SVG(True, module_svg.SVGImages.Item("button_remove"), ImageLayout.Zoom, g,
                              selRect, fillColor, Nothing,
                              False, svgStates, 0, False, Nothing)
            item.Tip = module_translate.Languages.GetText("{1001,4804}")
            item.ToolTip = New ToolTip
            ' The tag pairs whatever the icon drawing stored with the ship node, so the tracked
            ' button carries the ship it belongs to.
            item.Tag = {item.Tag, ship}
            Me.mTrackedItems.Add(item)
            ' The name cell starts one cell height to the right, past the button, and is two cell
            ' widths wide.
            mRect.X += uiSIZE_CELL_HEIGHT
            mRect.Width = uiSIZE_CELL_WIDTH * 2
            ' GetShipName already returns translated text; it goes through GetText once more here
            ' before drawing.
            shipName = module_translate.Languages.GetText(shipName)
            ' The name becomes a tracked text item holding both the shown name and the ship node.
            ' A tooltip is attached only when the drawing call set a non-empty tip.
            item = uiDRAW_Text(shipName, g, mRect, mForeColor, fillColor, uiF_NORMAL, uiSF_LEFT, False, False)
            If item.Tip.Length Then item.ToolTip = New ToolTip
            item.Tag = {shipName, ship}
            Me.mTrackedItems.Add(item)

            ' The bar takes whatever width remains after the name cell. Example: with a visible
            ' width of 800, dx 30, the name cell ending at 254 and a cell height of 24, rec is 800
            ' - 30 - 254 + 24 = 540.
            Dim rec As Integer = g.VisibleClipBounds.Width - dx - (mRect.X + mRect.Width) + uiSIZE_CELL_HEIGHT
            mRect = uiGetRectangle(mRect.X + mRect.Width, dy, rec, uiSIZE_GROUP_HEIGHT)
            g.FillRectangle(primaryBrush, mRect)
            ' A zero or negative maximum leaves only the navy track and never reaches the division
            ' below. Otherwise a tracked item over the whole track shows the maximum and its units
            ' as a tip.
            If maxValue > 0 Then
                item = New uiTRACKED_ITEM
                item.Style = uiSTYLES_TRACKED_ITEM.Text
                item.TrackRect = mRect
                item.Tip = module_translate.Languages.GetText("{1001,19}: ")
                item.Tip &= (Format(maxValue, "### ### ### ### ##0.#").Trim & " " &
                                module_translate.Languages.GetText(valueUnits)).Trim
                item.ToolTip = New ToolTip
                Me.mTrackedItems.Add(item)
                ' The overlay width is the track width times the ratio, converted back to an
                ' Integer. Example: 540 * (300 / 600) gives 270.
                mRect.Width = mRect.Width * (shipValue / maxValue)
                g.FillRectangle(secondaryBrush, mRect)
            End If
            ' The text box is reset to the full track less 5 pixels, so the value aligns to the
            ' track's end rather than the end of the filled part.
            mRect.Width = rec - 5
            uiDRAW_Text(menuItem, g, mRect, Color.WhiteSmoke, Color.Transparent,
                        uiF_BOLD, uiSF_RIGHT, False, False)

        End If
        ' mRect still has the group height here even when the row was off-screen, so every row
        ' advances by the same amount.
        dy += mRect.Height
        Me.Paint_Separator(g, dx, dy)

        primaryBrush.Dispose()
        secondaryBrush.Dispose()

    End Sub

    ''' <summary>
    ''' Repaints from outside without rebuilding the maxima. Changed ship data only affects the
    ''' scales after SetShip or RemoveShip runs PrepareShips.
    ''' </summary>
    Public Sub Update()
        Me.Painting()
    End Sub

    ''' <summary>
    ''' Rebuilds mShipsStatistics as a running maximum per statistic over all ships in mShips. A key
    ''' is written only when a ship's value compares greater than the current entry, and a missing
    ''' entry compares as the default of the other value's type. So with numeric values, a key stays
    ''' unset until some ship exceeds 0. The storage, dock and ship painters rely on this: an unset
    ''' key hides their whole group.
    ''' </summary>
    Private Sub PrepareShips()

        ' A fresh node is made on every call, so maxima of removed ships do not linger; with no
        ' ships it stays empty.
        Me.mShipsStatistics = New xml_node("statistics")
        If Me.mShips IsNot Nothing AndAlso Me.mShips.Count <> 0 Then
            For Each ship As xml_node In Me.mShips
                ' Hull and radar use the same fallback as their painters, so each bar and its
                ' scale read from the same source.
                Dim hullValue As Object = ship("statistics.hull_max")
                If hullValue Is Nothing Then hullValue = ship("properties.hull.max")
                If hullValue > Me.mShipsStatistics("hull_max") Then Me.mShipsStatistics("hull_max") = hullValue
                If ship("statistics.shield") > Me.mShipsStatistics("shield_max") Then Me.mShipsStatistics("shield_max") = ship("statistics.shield")
                Dim radarValue As Object = ship("statistics.radar_range_max")
                If radarValue Is Nothing Then radarValue = ship("properties.radar.range")
                If radarValue > Me.mShipsStatistics("radar_range_max") Then Me.mShipsStatistics("radar_range_max") = radarValue
                ' The crew maximum is read from properties.statistics.max.capacity.crew, not from
                ' the people capacity the crew rows print.
                If ship("properties.statistics.max.capacity.crew") > Me.mShipsStatistics("crew_max") Then Me.mShipsStatistics("crew_max") = ship("properties.statistics.max.capacity.crew")
                If ship("statistics.units") > Me.mShipsStatistics("unit_max") Then Me.mShipsStatistics("unit_max") = ship("statistics.units")
                If ship("statistics.missiles") > Me.mShipsStatistics("missile_max") Then Me.mShipsStatistics("missile_max") = ship("statistics.missiles")
                If ship("statistics.countermeasures") > Me.mShipsStatistics("countermeasure_max") Then Me.mShipsStatistics("countermeasure_max") = ship("statistics.countermeasures")
                If ship("statistics.deployables") > Me.mShipsStatistics("deployable_max") Then Me.mShipsStatistics("deployable_max") = ship("statistics.deployables")

                ' Engine maxima come from the properties.statistics.max.engine branch, while the
                ' painters print statistics.speed, statistics.acceleration and the like. Each bar
                ' therefore shows a current value against the highest rated value among the ships.
                If ship("properties.statistics.max.engine.forward") > Me.mShipsStatistics("speed_max") Then Me.mShipsStatistics("speed_max") = ship("properties.statistics.max.engine.forward")
                If ship("properties.statistics.max.engine.acceleration") > Me.mShipsStatistics("acceleration_max") Then Me.mShipsStatistics("acceleration_max") = ship("properties.statistics.max.engine.acceleration")
                If ship("properties.statistics.max.engine.boost") > Me.mShipsStatistics("boost_max") Then Me.mShipsStatistics("boost_max") = ship("properties.statistics.max.engine.boost")
                If ship("properties.statistics.max.engine.travel") > Me.mShipsStatistics("travel_max") Then Me.mShipsStatistics("travel_max") = ship("properties.statistics.max.engine.travel")
                ' Yaw, pitch and roll maxima are stored as read here; Paint_Yaw, Paint_Pitch and
                ' Paint_Roll convert them to degrees.
                If ship("properties.statistics.max.engine.yaw") > Me.mShipsStatistics("yaw_max") Then Me.mShipsStatistics("yaw_max") = ship("properties.statistics.max.engine.yaw")
                If ship("properties.statistics.max.engine.pitch") > Me.mShipsStatistics("pitch_max") Then Me.mShipsStatistics("pitch_max") = ship("properties.statistics.max.engine.pitch")
                If ship("properties.statistics.max.engine.roll") > Me.mShipsStatistics("roll_max") Then Me.mShipsStatistics("roll_max") = ship("properties.statistics.max.engine.roll")

                ' Storage maxima are updated from both the rated capacity and the current
                ' statistic, so each ends as the largest of either across all ships. Example:
                ' rated 500 and 800 with a current 900 gives 900.
                If ship("properties.statistics.max.capacity.container") > Me.mShipsStatistics("container_max") Then Me.mShipsStatistics("container_max") = ship("properties.statistics.max.capacity.container")
                If ship("properties.statistics.max.capacity.solid") > Me.mShipsStatistics("solid_max") Then Me.mShipsStatistics("solid_max") = ship("properties.statistics.max.capacity.solid")
                If ship("properties.statistics.max.capacity.liquid") > Me.mShipsStatistics("liquid_max") Then Me.mShipsStatistics("liquid_max") = ship("properties.statistics.max.capacity.liquid")
                If ship("properties.statistics.max.capacity.condensate") > Me.mShipsStatistics("condensate_max") Then Me.mShipsStatistics("condensate_max") = ship("properties.statistics.max.capacity.condensate")
                If ship("statistics.container") > Me.mShipsStatistics("container_max") Then Me.mShipsStatistics("container_max") = ship("statistics.container")
                If ship("statistics.solid") > Me.mShipsStatistics("solid_max") Then Me.mShipsStatistics("solid_max") = ship("statistics.solid")
                If ship("statistics.liquid") > Me.mShipsStatistics("liquid_max") Then Me.mShipsStatistics("liquid_max") = ship("statistics.liquid")
                If ship("statistics.condensate") > Me.mShipsStatistics("condensate_max") Then Me.mShipsStatistics("condensate_max") = ship("statistics.condensate")

                If ship("statistics.ship_xs") > Me.mShipsStatistics("ship_xs_max") Then Me.mShipsStatistics("ship_xs_max") = ship("statistics.ship_xs")
                ' Small and medium ship maxima use only the rated capacity, while the dock maxima
                ' use only the current statistic.
                If ship("properties.statistics.max.capacity.ship_s") > Me.mShipsStatistics("ship_s_max") Then Me.mShipsStatistics("ship_s_max") = ship("properties.statistics.max.capacity.ship_s")
                If ship("properties.statistics.max.capacity.ship_m") > Me.mShipsStatistics("ship_m_max") Then Me.mShipsStatistics("ship_m_max") = ship("properties.statistics.max.capacity.ship_m")
                If ship("statistics.dock_xs") > Me.mShipsStatistics("dock_xs_max") Then Me.mShipsStatistics("dock_xs_max") = ship("statistics.dock_xs")
                If ship("statistics.dock_s") > Me.mShipsStatistics("dock_s_max") Then Me.mShipsStatistics("dock_s_max") = ship("statistics.dock_s")
                If ship("statistics.dock_m") > Me.mShipsStatistics("dock_m_max") Then Me.mShipsStatistics("dock_m_max") = ship("statistics.dock_m")
            Next ship
        End If

    End Sub

    ''' <summary>
    ''' Builds the display name. It starts with the translated identification name, replaced by the
    ''' translated connections.name when that exists. Then connections.code is appended in
    ''' parentheses when present: name Alpha with code K-7 gives "Alpha (K-7)". Without either
    ''' connection value, the identification name is used alone.
    ''' </summary>
    Private Function GetShipName(ship As xml_node) As String

        Dim name As String = module_translate.Languages.GetText(ship("properties.identification.name"))

        If ship("connections.name") IsNot Nothing Then
            name = module_translate.Languages.GetText(ship("connections.name"))
        End If

        If ship("connections.code") IsNot Nothing Then
            ' The code is appended as stored, without translation.
            name &= (" (" & ship("connections.code") & ")")
        End If

        Return name

    End Function

End Class
