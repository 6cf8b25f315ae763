' Renders the map page's side info panel into an off-screen bitmap, which is stored as the
' "info_panel_layer" entry of the render buffer. Paint_InfoPanel chooses the content (settings, a
' station or a ship). Each painter returns where its content ends relative to the scroll offset,
' and that value then sizes the scrollbar. The ship painters share a cursor dy passed by
' reference, read ship data through the ShipInfo cache, and register clickable regions in
' mTrackedItems. That list is trimmed back to map-object items before each panel paint, so items
' from the previous paint do not pile up.
Partial Public Class page_Map
    Inherits ui_Page_Template

#Region "CLASS MEMBERS"

#End Region

#Region "INFO PANEL"
    ''' <summary>
    ''' Returns False only when events are enabled and the painted content ended above the panel
    ''' top, in which case the scroll position has been reset to zero. Otherwise it returns True.
    ''' Passing g only suppresses the immediate Rendering call at the end; drawing always goes to a
    ''' new bitmap.
    ''' </summary>
    Private Function Paint_InfoPanel(Optional g As Graphics = Nothing) As Boolean
        Dim result As Boolean = True

        ' The panel is built only when settings are open or an object is selected. Otherwise the
        ' Else branch hides the scrollbar and clears the visibility and hover flags.
        If mShowSettings Or Not mObjectInfo Is Nothing Then

            'Переменные.
            'Создаём изображение.		
            Dim img As New Bitmap(mStationInfoWidth, Me.Container.ClientRectangle.Height, Imaging.PixelFormat.Format24bppRgb)
            img.Tag = "non-movable"
            Dim gg As Graphics = Graphics.FromImage(img)

            'Настраиваем графику.
            gg.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
            gg.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

            'Объявляем переменные.
            Dim imm As Boolean = False  'Отрисовывание выполнено в общем буфере.
            Dim h As Integer = 0        'Высота изображения.

            'Очищаем элементы указывающие на объекты не относящиеся к карте.
            RemoveNoneMapTrackItems()

            'Проверяем на вызов в обычном режиме или для проверки надо ли перерисовывать.
            If g Is Nothing Then
                imm = True
            End If

            'Отрисовываем панель.
            If mShowSettings Then
                'Показ настроек.
                h = Paint_Settings(gg)
                mInfoPanelVisible = True
            Else
                'Показ объекта.
                If Not mObjectInfo Is Nothing Then
                    ' Any other class leaves h at 0 and mInfoPanelVisible unchanged.
                    If mObjectInfo.Item("class") = "station" Then
                        'Станция.
                        h = Paint_StationInfo(gg)
                        mInfoPanelVisible = True
                    ElseIf mObjectInfo.Item("class").Contains("ship_") Then
                        'Корабль.
                        h = Paint_ShipInfo(gg)
                        mInfoPanelVisible = True
                    End If
                End If
            End If

            'Позиция скролла.
            Dim scrollValue As Long = 0
            If Not Me.Scroll Is Nothing Then
                scrollValue = Me.Scroll.Value
            End If

            'Упорядочиваем скролл.
            Me.Scroll.Top = uiSIZE_CELL_HEIGHT + 1
            Me.Scroll.Height = Me.Container.ClientRectangle.Height - uiSIZE_CELL_HEIGHT
            Me.Scroll.Left = mStationInfoWidth - 14
            Me.Scroll.Visible = True
            ' Stored before the negative-height adjustment below, so it keeps the raw bottom
            ' offset returned by the painter.
            mStationInfoHeight = h

            'Обновляем позицию скролла.
            If Me.mEventEnabled Then
                ' A negative h means the content ends above the panel top, for example after the
                ' content shrank. The ship painter starts its cursor at minus the scroll, so with
                ' scroll 300 and h = -50, h becomes 250 (the content height), the scroll goes back
                ' to 0 and the function returns False.
                If h < 0 Then
                    h = scrollValue + h
                    scrollValue = 0
                    result = False
                End If

                'Обнавляем скролл.
                UpdateScroll(scrollValue, h)
            End If

            'Завершаем рисовать.		
            gg.Dispose()

            'Отрисовываем объем на экране.
            If Not mRenderBuffer Is Nothing Then
                'Удаляем предыдущий.
                If mRenderBuffer.Contains("info_panel_layer") Then mRenderBuffer.Remove("info_panel_layer")
                'Добавляем новый.
                mRenderBuffer.Add(img, "info_panel_layer")

                'Если нужно рисуем на экран.
                If imm Then Rendering()
            End If

        Else
            Me.Scroll.Visible = False
            mInfoPanelVisible = False
            mInfoPanelMouseOver = False
            mSettingsPanelMouseOver = False
        End If
        Return result
    End Function

    ''' <summary>
    ''' Rebuilds mTrackedItems as a new collection that keeps only map primary and secondary object
    ''' items. Every other style is dropped, including the clipboard and model links added by the
    ''' ship painter.
    ''' </summary>
    Private Sub RemoveNoneMapTrackItems()
        If Not mTrackedItems Is Nothing Then
            Dim tempColl As New Collection
            For Each item As uiTRACKED_ITEM In Me.mTrackedItems
                If item.Style = uiSTYLES_TRACKED_ITEM.MapPrimaryObject Or item.Style = uiSTYLES_TRACKED_ITEM.MapSecondaryObject Then
                    ' A galaxy item is stored under the key "galaxy_info". Collection keys must be
                    ' unique, so a second galaxy item in the list would make Add throw.
                    If Not item.Tag Is Nothing AndAlso item.Tag("class") = "galaxy" Then
                        tempColl.Add(item, "galaxy_info")
                    Else
                        tempColl.Add(item)
                    End If
                End If
            Next
            mTrackedItems = tempColl
        End If

    End Sub

    ''' <summary>
    ''' Hides every tracked tooltip on the container and sets it inactive, so it does not show while
    ''' Active stays False.
    ''' </summary>
    Private Sub HideAllTooltips()
        If Not mTrackedItems Is Nothing Then
            For Each item As uiTRACKED_ITEM In mTrackedItems
                If Not item.ToolTip Is Nothing Then
                    item.ToolTip.Hide(CType(Me.Container, IWin32Window))
                    item.ToolTip.Active = False
                End If
            Next
        End If

    End Sub

#Region "SHIPS"

    ''' <summary>
    ''' Returns a cached GetShipInfo result. The cache is rebuilt only when it is empty, or when its
    ''' properties.code or macro differs from the ship's code or macro. A null ship returns Nothing
    ''' and leaves the cache untouched, so the several painters of one ship share one build.
    ''' </summary>
    Private Function ShipInfo(ship As xml_node) As xml_node
        If ship Is Nothing Then Return Nothing
        If mShipInfo Is Nothing OrElse (Not mShipInfo.Item("properties.code") = ship.Item("code") Or Not mShipInfo.Item("macro") = ship.Item("macro")) Then
            mShipInfo = GetShipInfo(ship, mUniverse, mForeColor, False, mPlayerCoalition, False)
        End If
        Return mShipInfo
    End Function

    ''' <summary>
    ''' Clears the panel to black and starts the cursor at minus the scroll offset, so the returned
    ''' dh is the content bottom relative to the visible top. For example, scroll 100 and content
    ''' 600 pixels high return 500.
    ''' </summary>
    Private Function Paint_ShipInfo(g As Graphics) As Integer

        'Пустая кисть для очистки фона.
        Dim b As New SolidBrush(Color.Black)

        'Смещение при прокрутке.
        Dim scrollValue As Long = 0
        If Not Me.Scroll Is Nothing Then
            scrollValue = Me.Scroll.Value
        End If

        'Курсор отрисовки.
        Dim dh As Integer = -scrollValue
        Dim dx As Integer = 5

        'Рисуем фон.
        Dim rect As Rectangle = uiGetRectangle(0, 0, mStationInfoWidth, Container.ClientRectangle.Height)
        Dim watch As New Stopwatch
        watch.Start()
        g.FillRectangle(b, rect)

        'Рисуем информацию.
        Paint_Ship(g, dx, dh, mObjectInfo)
        watch.Stop()

        'Возвращаем итог.
        Return dh
    End Function

    ''' <summary>
    ''' dy first skips one cell row reserved for the caption, and each section then advances dy by
    ''' what it drew, so the call order is the vertical order on screen. The caption is painted last
    ''' at a fixed y of 0, unscrolled, so it covers any content scrolled beneath it.
    ''' </summary>
    Private Sub Paint_Ship(g As Graphics, dx As Integer, ByRef dy As Integer, ship As xml_node)
        Dim b_noOpacity As Color = Color.Transparent
        Dim b As Color = Color.WhiteSmoke
        dy += uiSIZE_CELL_HEIGHT

        Paint_Ship_GeneralInfo(g, dx, dy, ship)
        Paint_Ship_Ammunition(g, dx, dy, ship)
        Paint_Ship_Equipmnets(g, dx, dy, ship)
        Paint_Ship_Modifications(g, dx, dy, ship)
        Paint_Ship_Storage(g, dx, dy, ship)
        Paint_Subordinates(g, dx, dy, ship)
        Paint_Docked_Ships(g, dx, dy, ship)

        'Прорисовываем заголовок.
        Paint_Ship_Caption(g, dx, 0, ship)

    End Sub

    ''' <summary>
    ''' Draws a black bar with the ship icon (when its SVG is loaded), the bold ship code
    ''' right-aligned and the name filling the space between them. Without a code, the name uses
    ''' the full bar width after the icon.
    ''' </summary>
    Private Sub Paint_Ship_Caption(g As Graphics, dx As Integer, ByRef dy As Integer, ship As xml_node)
        ' Reads the cached info; without a properties node no caption is drawn.
        Dim ship_node As xml_node = ShipInfo(ship)("properties")
        If ship_node IsNot Nothing Then
            Dim r As Rectangle

            Dim brush As New SolidBrush(Color.Black)

            'background
            r = uiGetRectangle(0, 0, mStationInfoWidth, uiSIZE_CELL_HEIGHT + 1)
            g.FillRectangle(brush, r)

            'icon
            If SVGImages.Contains(ship_node("icon")) Then
                r = uiGetRectangle(dx, dy, uiSIZE_CELL_HEIGHT - 2, uiSIZE_CELL_HEIGHT - 2)
                Dim svg As svg
                svg = SVGImages(ship_node("icon"))
                uiDRAW_SVG(True, svg, ImageLayout.Zoom, g, r, mBackColor, ship_node("nameColor"), False, Nothing, 0, False, "black")
            End If

            'background
            r = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, mStationInfoWidth + 2 - uiSIZE_CELL_HEIGHT, uiSIZE_CELL_HEIGHT + 1)
            g.FillRectangle(brush, r)
            'ID
            Dim text As String
            If ship("code") IsNot Nothing Then
                text = ship("code")
                Dim textwidth = g.MeasureString(text, uiF_BOLD).Width + 1
                ' The code is right-aligned 2 pixels in from the panel edge; the name
                ' rectangle is then narrowed to end where the code begins.
                r = uiGetRectangle(mStationInfoWidth - textwidth - 2, dy, textwidth, uiSIZE_CELL_HEIGHT)
                uiDRAW_Text(text, g, r, ship_node("nameColor"), Color.Transparent, uiF_BOLD, uiSF_RIGHT, False, False)

                r.X = dx + uiSIZE_CELL_HEIGHT
                r.Width = CInt(mStationInfoWidth - textwidth - uiSIZE_CELL_HEIGHT - 2)
            End If

            text = ship_node("name")
            uiDRAW_Text(text, g, r, ship_node("nameColor"), Color.Transparent, uiF_BOLD, uiSF_LEFT, False, False)

            'text
            dy = dy + uiSIZE_CELL_HEIGHT + 3
            brush.Dispose()
            ' Drawn at dy - 4 to sit just under the caption bar; dy itself goes back to the
            ' caller and is discarded.
            Paint_Separator(g, dx, dy - 4)
        End If

    End Sub
    ''' <summary>
    ''' Draws the general section: a heading, the ID and model rows with clickable text, stats,
    ''' firepower, boarding values, the order and the crew. Rows outside the bitmap's visible clip
    ''' are not drawn, but dy still advances, so the layout stays the same at any scroll offset.
    ''' Nothing is drawn when the info has no properties node.
    ''' </summary>
    Private Sub Paint_Ship_GeneralInfo(g As Graphics, dx As Integer, ByRef dy As Integer, ship As xml_node)
        Dim info As xml_node = ShipInfo(ship)
        Dim prop As xml_node = info.Item("properties")
        Dim firePower As xml_node = info.Item("firepower")
        Dim order As xml_node = info.Item("order")
        Dim crew As xml_node = info.Item("crew")

        If Not prop Is Nothing Then
            'Прямоугольник и цвет для тултипа.
            Dim rect As New Rectangle
            ' The caption band at the top of the panel. A link overlapping it ends up covered by
            ' the caption painted later, so such a link is not registered as clickable.
            Dim rect_backGrnd As Rectangle = uiGetRectangle(dx, 0, mStationInfoWidth, uiSIZE_CELL_HEIGHT)
            Dim trackedItem As uiTRACKED_ITEM = Nothing

            'Наименование секции.
            rect = uiGetRectangle(dx, dy, mStationInfoWidth - dx, uiSIZE_CELL_HEIGHT)
            If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
                uiDRAW_Text(Languages.GetText("{1001,1111}"), g, rect, mForeColor, Color.Transparent, uiF_BOLD, uiSF_LEFT, False, False)
            End If

            'Сдвигаем курсор.
            dy += uiSIZE_CELL_HEIGHT

            'Разделитель.
            Paint_Separator(g, dx, dy)

            ' Leaves room for the scrollbar, so right-aligned values do not fall under it.
            Dim availableWidth As Integer = mStationInfoWidth - Scroll.Width - dx

            'ID.
            rect = uiGetRectangle(dx, dy, availableWidth, uiSIZE_CELL_HEIGHT)
            If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
                ' The value is right-aligned. With availableWidth 280, dx 5 and a 60-pixel ID, the
                ' box runs from x 225 to 285, and the "ID" label takes the 220 pixels to its left.
                Dim idWidth As Single = g.MeasureString(prop.Item("id"), uiF_NORMAL).Width + 2
                rect = uiGetRectangle(availableWidth - idWidth + dx, dy, idWidth, uiSIZE_CELL_HEIGHT)

                'Ссылка на копирование текста.
                trackedItem = uiDRAW_Text(prop.Item("id"), g, rect, mForeColor, mBackColor, uiF_NORMAL, uiSF_RIGHT, False, False)

                'Сохраняем Элемент.
                If Not trackedItem Is Nothing Then
                    If RectangleF.Intersect(rect_backGrnd, rect).IsEmpty Then
                        ' Registered as a clipboard item carrying the ID text; it stays in the
                        ' list until the next RemoveNoneMapTrackItems call.
                        trackedItem.Style = uiSTYLES_TRACKED_ITEM.ClipboardText
                        trackedItem.Tag = prop.Item("id")
                        trackedItem.Format = uiSF_RIGHT
                        mTrackedItems.Add(trackedItem)
                    End If
                End If

                rect.X = dx
                rect.Width = availableWidth - idWidth
                uiDRAW_Text("ID", g, rect, mForeColor, mBackColor, uiF_NORMAL, uiSF_LEFT, False, False)
                rect.X = dx + 12
                rect.Width = availableWidth - idWidth - 12
            End If

            dy += uiSIZE_CELL_HEIGHT

            'Владелец.
            Paint_String(g, dx, dy, Languages.GetText("{1001,9040}"), mForeColor, uiF_NORMAL, prop.Item("ownerName"), prop.Item("ownerColor"), uiF_NORMAL, Nothing, Nothing)

            'Тип
            rect = uiGetRectangle(dx, dy, availableWidth, uiSIZE_CELL_HEIGHT)
            If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
                Dim tpWidth As Single = g.MeasureString(prop.Item("model"), uiF_NORMAL).Width + 2
                rect = uiGetRectangle(availableWidth - tpWidth + dx, dy, tpWidth, uiSIZE_CELL_HEIGHT)

                'Ссылка на модель корабля.
                trackedItem = uiDRAW_Text(prop.Item("model"), g, rect, mForeColor, mBackColor, uiF_NORMAL, uiSF_RIGHT, False, False)

                'Сохраняем Элемент.
                If Not trackedItem Is Nothing Then
                    If RectangleF.Intersect(rect_backGrnd, rect).IsEmpty Then
                        trackedItem.Style = uiSTYLES_TRACKED_ITEM.ShipModelLink
                        ' The Tag is a two-element array holding the model name and the ship node.
                        trackedItem.Tag = {prop.Item("model"), ship}
                        trackedItem.Format = uiSF_RIGHT
                        mTrackedItems.Add(trackedItem)
                    End If
                End If

                rect.X = dx
                rect.Width = availableWidth - tpWidth
                uiDRAW_Text(Languages.GetText("{1001,94}"), g, rect, mForeColor, mBackColor, uiF_NORMAL, uiSF_LEFT, False, False)
                rect.X = dx + 12
                rect.Width = availableWidth - tpWidth - 12
            End If

            dy += uiSIZE_CELL_HEIGHT

            'Скорость.
            Paint_String(g, dx, dy, Languages.GetText("{1001,8051}"), mForeColor, uiF_NORMAL, Format(prop.Item("speed"), "### ### ### ##0").Trim & Languages.GetText(" {1001,113}"), mForeColor, uiF_NORMAL, Nothing, Nothing)
            'Скорость прыжка.
            Paint_String(g, dx, dy, Languages.GetText("{1001,8053}"), mForeColor, uiF_NORMAL, Format(prop.Item("travel"), "### ### ### ##0").Trim & Languages.GetText(" {1001,113}"), mForeColor, uiF_NORMAL, Nothing, Nothing)
            'Корпус.
            Paint_String(g, dx, dy, Languages.GetText("{1001,1}"), mForeColor, uiF_NORMAL, prop.Item("hull"), prop.Item("hullColor"), uiF_NORMAL, Nothing, Nothing)
            'Щит.
            If Not prop.Item("shield") Is Nothing Then Paint_String(g, dx, dy, Languages.GetText("{1001,2}"), mForeColor, uiF_NORMAL, prop.Item("shield"), prop.Item("shieldColor"), uiF_NORMAL, Nothing, Nothing)
            If Not prop.Item("pilotName") Is Nothing Then Paint_String(g, dx, dy, Languages.GetText("{1001,4847}"), mForeColor, uiF_NORMAL, prop.Item("pilotName"), prop.Item("pilotColor"), uiF_NORMAL, Nothing, Nothing)
            If Not prop.Item("pilot2Name") Is Nothing Then Paint_String(g, dx, dy, Languages.GetText("{1001,9403}"), mForeColor, uiF_NORMAL, prop.Item("pilot2Name"), prop.Item("pilot2Color"), uiF_NORMAL, Nothing, Nothing)

            If Not firePower Is Nothing Then
                ' The format pattern groups digits in threes separated by spaces, as in the speed
                ' rows above, and Trim removes the leading literal spaces left by short numbers,
                ' so 1234 shows as "1 234". Each firepower row is drawn only when its value
                ' exists.
                If Not firePower.Item("weapons_peak") Is Nothing Then Paint_String(g, dx, dy, Languages.GetText("{1001,9092}"), mForeColor, uiF_NORMAL, Format(firePower.Item("weapons_peak"), "### ### ### ##0").Trim & Languages.GetText(" {1001,119}"), mForeColor, uiF_NORMAL, Nothing, Nothing)
                If Not firePower.Item("weapons_sustained") Is Nothing Then Paint_String(g, dx, dy, Languages.GetText("{1001,9093}"), mForeColor, uiF_NORMAL, Format(firePower.Item("weapons_sustained"), "### ### ### ##0").Trim & Languages.GetText(" {1001,119}"), mForeColor, uiF_NORMAL, Nothing, Nothing)
                If Not firePower.Item("turrets_peak") Is Nothing Then Paint_String(g, dx, dy, Languages.GetText("{1001,8532}"), mForeColor, uiF_NORMAL, Format(firePower.Item("turrets_peak"), "### ### ### ##0").Trim & Languages.GetText(" {1001,119}"), mForeColor, uiF_NORMAL, Nothing, Nothing)
            End If

            If Not crew Is Nothing Then
                ' Boarding attack is shown only when it is above zero.
                If crew.Item("boarding_attack") > 0 Then
                    Paint_String(g, dx, dy, Languages.GetText("{1001,1325}"), mForeColor, uiF_NORMAL, Format(crew.Item("boarding_attack"), "### ### ### ##0").Trim, mForeColor, uiF_NORMAL, Nothing, Nothing)
                End If
                ' Boarding defence is shown only for ship_l and ship_xl ships whose owner is not
                ' the player.
                If Not ship.Item("owner") = "player" AndAlso (ship.Item("class") = "ship_l" Or ship.Item("class") = "ship_xl") Then
                    Paint_String(g, dx, dy, Languages.GetText("{1001,1324}"), mForeColor, uiF_NORMAL, Format(crew.Item("boarding_defence"), "### ### ### ##0").Trim, mForeColor, uiF_NORMAL, Nothing, Nothing)
                End If
            End If


            'Разделитель.
            Paint_Separator(g, dx, dy)
            'Цель.
            If Not order Is Nothing Then
                ' Without a target, the order is a plain row followed by a separator. With a
                ' target, it becomes a collapsible group, and the expanded group adds an indented
                ' target row and a separator.
                If order.Item("target") Is Nothing Then
                    Paint_String(g, dx, dy, Languages.GetText("{1001,8392}"), mForeColor, uiF_BOLD, order.Item("name"), mForeColor, uiF_NORMAL, Nothing, Nothing)
                    'Разделитель.
                    Paint_Separator(g, dx, dy)
                Else
                    'Группа.
                    Dim fso1 As Boolean = True
                    Dim fsi1 As String = "ship_order"
                    ' The group state defaults to True (collapsed, since children are drawn only
                    ' when it is False) until a stored state exists. SetGroup then records the
                    ' state under the group key.
                    If Me.mGroupsState.Contains(fsi1) Then fso1 = DirectCast(mGroupsState.Item(fsi1), Object).state
                    Me.SetGroup(fsi1, fso1, False)
                    Me.Paint_Group(g, dx, dy, fsi1, Languages.GetText("{1001,8392}"), fso1, Nothing, {order.Item("name"), mForeColor, uiF_NORMAL}, Nothing)
                    If Not fso1 Then
                        Me.Paint_String(g, dx + 14, dy, order.Item("target"), mForeColor, uiF_NORMAL, order.Item("targetName"), order.Item("targetColor"), uiF_NORMAL, Nothing, Nothing)

                        'Разделитель.
                        Paint_Separator(g, dx, dy)
                    End If
                End If
            End If

            'Состояние экипажа.
            If Not crew Is Nothing Then
                ' The crew value reads as amount over size, for example "12/20".
                Dim strCrew = crew.Item("amount").ToString & "/" & crew.Item("size").ToString

                ' With no crew positions, a plain row and a separator end the section. The Return
                ' skips nothing, because crew is the last block.
                If crew.Nodes.Count = 0 Then
                    Paint_String(g, dx, dy, Languages.GetText("{1001,80}"), mForeColor, uiF_BOLD, strCrew, mForeColor, uiF_NORMAL, Nothing, Nothing)
                    'Разделитель.
                    Paint_Separator(g, dx, dy)
                    Return
                End If

                Dim fso1 As Boolean = True
                Dim fsi1 As String = "ship_crew"
                If Me.mGroupsState.Contains(fsi1) Then fso1 = DirectCast(mGroupsState.Item(fsi1), Object).state
                Me.SetGroup(fsi1, fso1, False)
                Me.Paint_Group(g, dx, dy, fsi1, Languages.GetText("{1001,80}"), fso1, Nothing, {strCrew, mForeColor, uiF_NORMAL}, Nothing)
                If Not fso1 Then
                    ' Each crew position is drawn as a row indented 14 pixels under the group
                    ' header, showing its name and amount.
                    For Each position As xml_node In crew.Nodes
                        Me.Paint_String(g, dx + 14, dy, position.Item("name"), mForeColor, uiF_NORMAL, position.Item("amount"), mForeColor, uiF_NORMAL, Nothing, Nothing)
                    Next

                    'Разделитель.
                    Paint_Separator(g, dx, dy)
                End If
            End If
        End If
    End Sub


#End Region


#End Region

End Class
