Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Math


Partial Public Class page_Map
    Inherits ui_Page_Template

#Region "Page Properties"

#End Region

#Region "Station Relocation"

    ''' <summary>
    ''' Converts the stored mouse pixel into sector coordinates. It takes the offset from the
    ''' sector's map node, scales it by map.scale times map.rk, and adds the centre of
    ''' map.sizeRect. Y is negated because screen Y grows downward. Example: mouse (110,90),
    ''' node (100,100), scale 2, rk 1.5 gives a factor of 3. With sizeRect (0,0,200,100) the
    ''' centre is (100,50), so the new point is x = 10*3+100 = 130 and y = 10*3+50 = 80.
    ''' </summary>
    Private Sub SetStationLocation(sector As xml_node)
        Dim scale As Single = sector("map.scale") * sector("map.rk")

        Dim node_x = CInt(sector("map.x"))
        Dim node_y = CInt(sector("map.y"))

        Dim rect As RectangleF = sector("map.sizeRect")
        Dim rx = rect.X + rect.Width / 2
        Dim ry = rect.Y + rect.Height / 2

        Dim newx As Single = (mMouseLocation.X - node_x) * scale + rx
        Dim newy As Single = -(mMouseLocation.Y - node_y) * scale + ry
        RaiseEvent StatonRelocated(mRelocatedStation, sector, New PointF(newx, newy))

    End Sub


#End Region

#Region "Info Panel"
    ''' <summary>
    ''' Renders the settings, station or ship panel into a fresh bitmap and stores it in the
    ''' render buffer. The g argument is only checked for Nothing: when omitted, Rendering is
    ''' called afterwards. Returns False when the content had been scrolled past its end and the
    ''' scroll position was reset.
    ''' </summary>
    Private Function Paint_InfoPanel(Optional g As Graphics = Nothing) As Boolean
        Dim scroll_value As Long = 0
        Dim info_panel_size As Integer
        Dim repaint = True


        If mShowSettings Or ((mObjectInfo IsNot Nothing)) Then
            ' The panel is as tall as the container's client area; the painters scroll content
            ' inside it by starting at a negative y.
            Dim fullpanel = New Bitmap(mStationInfoWidth, Container.ClientRectangle.Height, PixelFormat.Format24bppRgb)
            fullpanel.Tag = "non-movable"

            Dim fg = Graphics.FromImage(fullpanel)
            fg.CompositingQuality = CompositingQuality.HighQuality
            fg.SmoothingMode = SmoothingMode.AntiAlias

            Dim painttofullpanel As Boolean = False
            info_panel_size = 0
            ' Drops non-map tracked items before painting, so the clickable items the painters
            ' add below come only from this paint.
            RemoveNoneMapTrackItems()

            If g Is Nothing Then
                painttofullpanel = True
            End If
            If mShowSettings Then
                info_panel_size = Paint_Settings(fg)
                mInfoPanelVisible = True
            ElseIf mObjectInfo IsNot Nothing Then
                ' A class matching neither test paints nothing and leaves info_panel_size at
                ' 0.
                If (mObjectInfo("class") = "station") Then
                    info_panel_size = Paint_StationInfo(fg)
                    mInfoPanelVisible = True
                ElseIf (mObjectInfo("class").Contains("ship_")) Then
                    info_panel_size = Paint_ShipInfo(fg)
                    mInfoPanelVisible = True
                End If
            End If

            If Scroll IsNot Nothing Then
                Dim x = Scroll.Value
                scroll_value = Scroll.Value
            End If
            ' The scroll bar starts below the caption row, which stays fixed at the top of the
            ' panel.
            Scroll.Top = uiSIZE_CELL_HEIGHT + 1
            Scroll.Height = Container.ClientRectangle.Height - uiSIZE_CELL_HEIGHT
            Scroll.Left = mStationInfoWidth - 14
            Scroll.Visible = True

            mStationInfoHeight = info_panel_size

            ' Painters start at dy = -scroll value and return the final dy, so a negative
            ' result means the view is scrolled below the end of the content. Example: scroll
            ' 500 with a 300-pixel-high content returns -200. The size then becomes 500 +
            ' (-200) = 300, the scroll value becomes 0, and False is returned.
            If mEventEnabled = True Then
                If info_panel_size < 0 Then
                    info_panel_size = scroll_value + info_panel_size
                    scroll_value = 0
                    repaint = False
                End If
                UpdateScroll(scroll_value, info_panel_size)
            End If
            fg.Dispose()
            ' VB Collection keys must be unique, so the old layer is removed before the new
            ' bitmap is added under the same key.
            If mRenderBuffer IsNot Nothing Then
                If mRenderBuffer.Contains("info_panel_layer") Then
                    CType(mRenderBuffer("info_panel_layer"), Image).Dispose()
                    mRenderBuffer.Remove("info_panel_layer")
                End If
                mRenderBuffer.Add(fullpanel, "info_panel_layer")
                If painttofullpanel = True Then
                    Rendering()
                End If
            End If
            ' If the scroll range has collapsed to zero while an offset was still applied, the
            ' scroll bar is reset and the panel repainted with no Graphics. That also triggers
            ' Rendering. The recursion ends because the next call reads a scroll value of 0.
            If Scroll.Minimum = 0 And Scroll.Maximum = 0 And scroll_value > 0 Then
                Scroll.Value = 0
                scroll_value = 0
                Paint_InfoPanel()
            End If
        Else
            ' Nothing is selected and settings are off, so the scroll bar and panel state are
            ' turned off and the old layer is left as it was.
            Scroll.Visible = False
            mInfoPanelVisible = False
            mInfoPanelMouseOver = False
            mSettingsPanelMouseOver = False
        End If

        Return repaint
    End Function
    ''' <summary>
    ''' Rebuilds mTrackedItems keeping only MapPrimaryObject and MapSecondaryObject items. This
    ''' discards the clipboard and model-link items from the previous panel paint. A map item
    ''' whose Tag class is "galaxy" is stored under the key "galaxy_info" so it can be looked up
    ''' by key.
    ''' </summary>
    Private Sub RemoveNoneMapTrackItems()
        If mTrackedItems IsNot Nothing Then
            Dim col = New Collection
            For Each item As uiTRACKED_ITEM In mTrackedItems
                If (item.Style = uiSTYLES_TRACKED_ITEM.MapPrimaryObject Or item.Style = uiSTYLES_TRACKED_ITEM.MapSecondaryObject) Then
                    If ((item.Tag IsNot Nothing) AndAlso (item.Tag("class") = "galaxy")) Then
                        col.Add(item, "galaxy_info")
                    Else
                        col.Add(item)
                    End If
                End If
            Next
            mTrackedItems = col
        End If
    End Sub

    ''' <summary>
    ''' Hides and deactivates the tooltip of every tracked item that has one, relative to the
    ''' page container.
    ''' </summary>
    Private Sub HideAllTooltips()
        If mTrackedItems IsNot Nothing Then
            For Each item As uiTRACKED_ITEM In mTrackedItems
                If item.ToolTip IsNot Nothing Then
                    item.ToolTip.Hide(Container)
                    item.ToolTip.Active = False
                End If
            Next
        End If
    End Sub
#End Region

#Region "Ships"
    ''' <summary>
    ''' Returns cached ship details, recomputing them only when there is no cache or the cached
    ''' code or macro differs from the given ship. Returns Nothing for a Nothing ship.
    ''' </summary>
    Private Function ShipInfo(ship As xml_node) As xml_node
        If ship Is Nothing Then Return Nothing

        If mShipInfo Is Nothing OrElse (Not mShipInfo("properties.code") = ship("code") Or Not mShipInfo("macro") = ship("macro")) Then
            mShipInfo = module_ship.GetShipInfo(ship, mUniverse, mForeColor, False, mPlayerCoalition, False)
        End If
        Return mShipInfo
    End Function
    ''' <summary>
    ''' Clears the whole panel to black, then lays out the ship sections starting at -scroll
    ''' value. Returns the final dy, the bottom of the content relative to the visible top,
    ''' which Paint_InfoPanel uses to size the scroll range.
    ''' </summary>
    Private Function Paint_ShipInfo(g As Graphics) As Integer
        Dim brush As New SolidBrush(Color.Black)
        Dim scroll_value As Long = 0

        If Scroll IsNot Nothing Then
            scroll_value = Scroll.Value
        End If
        Dim dy As Integer = -scroll_value
        Dim dx = 5

        Dim rect As Rectangle = uiGetRectangle(0, 0, mStationInfoWidth, Container.ClientRectangle.Height)
        Dim sw = New Stopwatch
        sw.Start()
        g.FillRectangle(brush, rect)
        brush.Dispose()
        Paint_Ship(g, dx, dy, mObjectInfo)
        sw.Stop()

        Return dy
    End Function

    ''' <summary>
    ''' Each section advances dy by reference, so the call order is the vertical order. The
    ''' first cell height is reserved for the caption.
    ''' </summary>
    Private Sub Paint_Ship(g As Graphics, dx As Integer, ByRef dy As Integer, ship As xml_node)
        Dim dark = Color.Transparent
        Dim lightdark = Color.WhiteSmoke

        dy += uiSIZE_CELL_HEIGHT

        Paint_Ship_GeneralInfo(g, dx, dy, ship)
        Paint_Ship_Ammunition(g, dx, dy, ship)
        Paint_Ship_Equipmnets(g, dx, dy, ship)
        Paint_Ship_Modifications(g, dx, dy, ship)
        Paint_Ship_Storage(g, dx, dy, ship)
        Paint_Subordinates(g, dx, dy, ship)
        Paint_Docked_Ships(g, dx, dy, ship)

        ' The caption is painted last, at a fixed y of 0, so it covers any content scrolled
        ' under the top row. Passing the literal 0 ByRef means its dy change is discarded.
        Paint_Ship_Caption(g, dx, 0, ship)

    End Sub

    Private Sub Paint_Ship_Caption(g As Graphics, dx As Integer, ByRef dy As Integer, ship As xml_node)
        Dim product As xml_node = ShipInfo(ship).Item("properties")

        If Not product Is Nothing Then

            'Очищаем прямоугольную область.
            Dim rect As New Rectangle
            'Кисть для очистки фона.
            Dim b As New SolidBrush(Color.Black)
            ' The header row is cleared one pixel taller than a cell so that content painted
            ' earlier does not show through the caption.
            rect = uiGetRectangle(0, 0, mStationInfoWidth, uiSIZE_CELL_HEIGHT + 1)
            g.FillRectangle(b, rect)


            'Изображение товара.
            If SVGImages.Contains(product.Item("icon")) Then
                rect = uiGetRectangle(dx, dy, uiSIZE_CELL_HEIGHT - 2, uiSIZE_CELL_HEIGHT - 2)
                uiDRAW_SVG(True, DirectCast(SVGImages(product.Item("icon")), svg), ImageLayout.Zoom, g, rect, mBackColor, product.Item("nameColor"), False, Nothing, 0.0F, False, New String() {"black"})
            End If

            'Прямоугольник текста ID.
            rect = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, mStationInfoWidth + 2 - uiSIZE_CELL_HEIGHT, uiSIZE_CELL_HEIGHT + 1)
            g.FillRectangle(b, rect)

            'ID/КОД корабля.
            If Not ship.Item("code") Is Nothing Then
                Dim txt As String = ship.Item("code")
                Dim txtW As Single = (g.MeasureString(txt, uiF_BOLD).Width) + 1
                rect = uiGetRectangle(mStationInfoWidth - txtW - 2, dy, txtW, uiSIZE_CELL_HEIGHT)
                uiDRAW_Text(txt, g, rect, product.Item("nameColor"), Color.Transparent, uiF_BOLD, uiSF_RIGHT, False, False)
                rect.X = dx + uiSIZE_CELL_HEIGHT
                ' The name then takes only the space left of the ID, so the two never overlap.
                ' Without a code, the name uses the rectangle set above.
                rect.Width = mStationInfoWidth - txtW - uiSIZE_CELL_HEIGHT - 2
            End If

            'Название производимого товара.
            uiDRAW_Text(product.Item("name"), g, rect, product.Item("nameColor"), Color.Transparent, uiF_BOLD, uiSF_LEFT, False, False)

            'Сдвигаем курсор.
            dy += uiSIZE_CELL_HEIGHT + 3
            b.Dispose()

            'Разделитель.
            Paint_Separator(g, dx, dy - 4)

        End If
    End Sub

    ''' <summary>
    ''' Paints the header, ID, owner, model, speed, travel, hull, shield, pilots, firepower,
    ''' boarding, order and crew rows. Rows outside the visible clip are not drawn, but dy still
    ''' advances so later rows keep their positions.
    ''' </summary>
    Private Sub Paint_Ship_GeneralInfo(g As Graphics, dx As Integer, ByRef dy As Integer, ship As xml_node)
        Dim ship_info = ShipInfo(ship)
        Dim ship_node As xml_node = ship_info("properties")
        Dim firepower_root As xml_node = ship_info("firepower")
        Dim orders_root As xml_node = ship_info("order")
        Dim crew_root As xml_node = ship_info("crew")

        Dim mRect, orect As Rectangle
        Dim ti As uiTRACKED_ITEM
        ' orect is the caption band at the top of the panel. Items overlapping it are drawn
        ' but not tracked, because the caption painted afterwards covers them.
        orect = uiGetRectangle(dx, 0, mStationInfoWidth, uiSIZE_CELL_HEIGHT)
        ti = Nothing

        If ship_node IsNot Nothing Then
            Dim textwidth As Single

            'caption
            mRect = uiGetRectangle(dx, dy, mStationInfoWidth - dx, uiSIZE_CELL_HEIGHT)
            If Not RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty Then uiDRAW_Text(Languages.GetText("{1001,1111}"), g, mRect, mForeColor, Color.Transparent, uiF_BOLD, uiSF_LEFT, False, False)
            dy += uiSIZE_CELL_HEIGHT
            Paint_Separator(g, dx, dy)

            ' Right-aligned values end before the scroll bar, so they are not drawn underneath
            ' it.
            Dim mWidth = mStationInfoWidth - Scroll.Width - dx
            'ID
            mRect = uiGetRectangle(dx, dy, mWidth, uiSIZE_CELL_HEIGHT)

            If Not RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty Then
                textwidth = g.MeasureString(ship_node("id"), uiF_NORMAL).Width + 2
                mRect = uiGetRectangle(mWidth - textwidth + dx, dy, textwidth, uiSIZE_CELL_HEIGHT)
                ti = uiDRAW_Text(ship_node("id"), g, mRect, mForeColor, mBackColor, uiF_NORMAL, uiSF_RIGHT, False, False)
                If ti IsNot Nothing Then
                    'only add to tr if it does not intersert with tooltip area
                    If RectangleF.Intersect(orect, mRect).IsEmpty Then
                        ' Clicking the ID is tracked as clipboard text; Tag holds the ID
                        ' string.
                        ti.Style = uiSTYLES_TRACKED_ITEM.ClipboardText
                        ti.Tag = ship_node("id")
                        ti.Format = uiSF_RIGHT
                        mTrackedItems.Add(ti)
                    End If
                End If

                mRect.X = dx
                mRect.Width = mWidth - textwidth
                uiDRAW_Text("ID", g, mRect, mForeColor, mBackColor, uiF_NORMAL, uiSF_LEFT, False, False)

                mRect.X = dx + 12
                mRect.Width = mWidth - textwidth - 12
            End If
            dy += uiSIZE_CELL_HEIGHT

            Paint_String(g, dx, dy, Languages.GetText("{1001,9040}"), mForeColor, uiF_NORMAL, ship_node("ownerName"), ship_node("ownerColor"), uiF_NORMAL, Nothing, Nothing)

            mRect = uiGetRectangle(dx, dy, mWidth, uiSIZE_CELL_HEIGHT)

            'model
            If Not RectangleF.Intersect(g.VisibleClipBounds, mRect).IsEmpty Then
                textwidth = g.MeasureString(ship_node("model"), uiF_BOLD).Width + 2
                mRect = uiGetRectangle(mWidth - textwidth + dx, dy, textwidth, uiSIZE_CELL_HEIGHT)
                ti = uiDRAW_Text(ship_node("model"), g, mRect, ui_WareTransportColor("ship"), mBackColor, uiF_BOLD, uiSF_RIGHT, False, False)
                If ti IsNot Nothing Then
                    'only add to tr if it does not intersert with tooltip area
                    If RectangleF.Intersect(orect, mRect).IsEmpty Then
                        ti.Style = uiSTYLES_TRACKED_ITEM.ShipModelLink
                        ' The model link carries both the model text and the ship node, so a
                        ' handler has the ship as well as the model name.
                        ti.Tag = New Object() {ship_node("model"), ship}
                        ti.Format = uiSF_RIGHT
                        mTrackedItems.Add(ti)
                    End If
                End If

                mRect.X = dx
                mRect.Width = mWidth - textwidth
                uiDRAW_Text(Languages.GetText("{1001,94}"), g, mRect, mForeColor, mBackColor, uiF_NORMAL, uiSF_LEFT, False, False)

                mRect.X = dx + 12
                mRect.Width = mWidth - textwidth - 12
            End If
            dy += uiSIZE_CELL_HEIGHT

            'speed
            Paint_String(g, dx, dy, Languages.GetText("{1001,8051}"), mForeColor, uiF_NORMAL, Format(ship_node("speed"), "### ### ### ##0").Trim & Languages.GetText(" {1001,113}"), mForeColor, uiF_NORMAL, Nothing, Nothing)

            'travel
            Paint_String(g, dx, dy, Languages.GetText("{1001,8053}"), mForeColor, uiF_NORMAL, Format(ship_node("travel"), "### ### ### ##0").Trim & Languages.GetText(" {1001,113}"), mForeColor, uiF_NORMAL, Nothing, Nothing)

            'Hull
            Paint_String(g, dx, dy, Languages.GetText("{1001,1}"), mForeColor, uiF_NORMAL, ship_node("hull"), ship_node("hullColor"), uiF_NORMAL, Nothing, Nothing)

            'Shield
            If ship_node("shield") IsNot Nothing Then Paint_String(g, dx, dy, Languages.GetText("{1001,2}"), mForeColor, uiF_NORMAL, ship_node("shield"), ship_node("shieldColor"), uiF_NORMAL, Nothing, Nothing)

            'pilot
            If ship_node("pilotName") IsNot Nothing Then Paint_String(g, dx, dy, Languages.GetText("{1001,4847}"), mForeColor, uiF_NORMAL, ship_node("pilotName"), ship_node("pilotColor"), uiF_NORMAL, Nothing, Nothing)

            'pilot
            If ship_node("pilot2Name") IsNot Nothing Then Paint_String(g, dx, dy, Languages.GetText("{1001,9403}"), mForeColor, uiF_NORMAL, ship_node("pilot2Name"), ship_node("pilot2Color"), uiF_NORMAL, Nothing, Nothing)

            ' Each firepower row is shown only when that value exists in the details.
            If firepower_root IsNot Nothing Then
                If firepower_root("weapons_peak") IsNot Nothing Then Paint_String(g, dx, dy, Languages.GetText("{1001,9092}"), mForeColor, uiF_NORMAL, Format(firepower_root("weapons_peak"), "### ### ### ##0").Trim & Languages.GetText(" {1001,119}"), mForeColor, uiF_NORMAL, Nothing, Nothing)
                If firepower_root("weapons_sustained") IsNot Nothing Then Paint_String(g, dx, dy, Languages.GetText("{1001,9093}"), mForeColor, uiF_NORMAL, Format(firepower_root("weapons_sustained"), "### ### ### ##0").Trim & Languages.GetText(" {1001,119}"), mForeColor, uiF_NORMAL, Nothing, Nothing)
                If firepower_root("turrets_peak") IsNot Nothing Then Paint_String(g, dx, dy, Languages.GetText("{1001,8532}"), mForeColor, uiF_NORMAL, Format(firepower_root("turrets_peak"), "### ### ### ##0").Trim & Languages.GetText(" {1001,119}"), mForeColor, uiF_NORMAL, Nothing, Nothing)
            End If

            If crew_root IsNot Nothing Then
                'boarding
                If crew_root("boarding_attack") > 0 Then Paint_String(g, dx, dy, Languages.GetText("{1001,1325}"), mForeColor, uiF_NORMAL, Format(crew_root("boarding_attack"), "### ### ### ##0").Trim, mForeColor, uiF_NORMAL, Nothing, Nothing)

                'boarding protection
                If Not ship("owner") = "player" AndAlso (ship("class") = "ship_l" Or ship("class") = "ship_xl") Then Paint_String(g, dx, dy, Languages.GetText("{1001,1324}"), mForeColor, uiF_NORMAL, Format(crew_root("boarding_defence"), "### ### ### ##0").Trim, mForeColor, uiF_NORMAL, Nothing, Nothing)
            End If

            Paint_Separator(g, dx, dy)

            'order
            If orders_root IsNot Nothing Then
                ' Without a target the order is a single row. With a target it becomes a
                ' collapsible group whose target row is drawn only when the group state is
                ' False. The state defaults to True when none is stored, so the group starts
                ' collapsed.
                If orders_root("target") Is Nothing Then
                    'order
                    Paint_String(g, dx, dy, Languages.GetText("{1001,8392}"), mForeColor, uiF_BOLD, orders_root("name"), mForeColor, uiF_NORMAL, Nothing, Nothing)
                    Paint_Separator(g, dx, dy)
                Else
                    Dim showgoods As Boolean = True
                    Dim grp As String = "ship_order"
                    If mGroupsState.Contains(grp) Then showgoods = mGroupsState(grp).state
                    SetGroup(grp, showgoods, False)
                    Paint_Group(g, dx, dy, grp, Languages.GetText("{1001,8392}"), showgoods, Nothing, {orders_root("name"), mForeColor, uiF_NORMAL}, Nothing)

                    If Not showgoods Then
                        Paint_String(g, dx + 14, dy, orders_root("target"), mForeColor, uiF_NORMAL, orders_root("targetName"), orders_root("targetColor"), uiF_NORMAL, Nothing, Nothing)

                        Paint_Separator(g, dx, dy)
                    End If
                End If
            End If

            'crew
            If crew_root IsNot Nothing Then
                ' Summary text is amount over size, for example "12/20".
                Dim ct = crew_root("amount").ToString & "/" & crew_root("size").ToString
                ' With no child nodes the crew is a plain row. Otherwise it is a "ship_crew"
                ' group with the same collapsed default as the order group.
                If crew_root.Nodes.Count = 0 Then
                    'no crew
                    Paint_String(g, dx, dy, Languages.GetText("{1001,80}"), mForeColor, uiF_BOLD, ct, mForeColor, uiF_NORMAL, Nothing, Nothing)
                    Paint_Separator(g, dx, dy)
                Else
                    Dim showgoods As Boolean = True
                    Dim grp As String = "ship_crew"
                    If mGroupsState.Contains(grp) Then showgoods = mGroupsState(grp).state
                    SetGroup(grp, showgoods, False)
                    Paint_Group(g, dx, dy, grp, Languages.GetText("{1001,80}"), showgoods, Nothing, {ct, mForeColor, uiF_NORMAL}, Nothing)

                    If Not showgoods Then
                        ' One indented row per child node, showing its name and amount.
                        For Each skill_node As xml_node In crew_root.Nodes
                            Paint_String(g, dx + 14, dy, skill_node("name"), mForeColor, uiF_NORMAL, skill_node("amount"), mForeColor, uiF_NORMAL, Nothing, Nothing)
                        Next
                        Paint_Separator(g, dx, dy)
                    End If
                End If
            End If

        End If

    End Sub

#End Region
End Class
