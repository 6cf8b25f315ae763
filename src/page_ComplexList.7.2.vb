' Draws the station rows of the complex list and handles their buttons. It paints one build row,
' with a column for the station that builds it. Its buttons change workforce counts or open the
' exclamation drop list. It also works out the state signs for modules and module groups. Most
' handlers change attributes on a station xml_node, call module_Station.StationUpdate to
' recalculate, then call Painting to redraw. Group state is kept in mGroups and mGroupsState, the
' selection in mSelectedItem and the filter in mFilterMask. Group signs are cached as "sign" and
' "militarySign" on group nodes and are computed only while "sign" is absent.
Imports System.Drawing.Imaging
Imports System.Reflection.Emit
Imports System.Security.Cryptography.X509Certificates
Imports X4Builder.Form_DropList
Imports X4Builder.page_ComplexList

Partial Public Class page_ComplexList
    Inherits ui_Page_Template

    'обычная группа игровой сущности станции
    Private Sub Paint_Ship_Build(g As System.Drawing.Graphics, dx As Integer, ByRef dy As Integer, group As ui_draw.uiGROUP, complex As xml_node)
        ' group.Tag must hold the build module node. Its "builder" attribute, when present, is a
        ' key into the complex's "universe.analyzer.targets" collection.
        Dim buildmodule As xml_node = group.Tag
        Dim rect As Rectangle

        ' The builder column is one and a half cells wide plus 4 pixels. It starts with empty text
        ' and default colors, which are filled in only when a station builder is found.
        Dim ColAware As New ui_draw.uiGROUP_COLUMN("", ui_draw.uiF_NORMAL, ui_draw.uiSF_RIGHT, mBackColor, mForeColor, ui_draw.uiSIZE_CELL_WIDTH * 1.5 + 3 + 1, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim cols() As ui_draw.uiGROUP_COLUMN
        ' The row runs from dx to 5 pixels short of the right edge of the visible clip and is one
        ' group height tall. Rows outside the clip are not drawn but still take up their height.
        rect = ui_draw.uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, ui_draw.uiSIZE_GROUP_HEIGHT)
        'проверяем видимость
        If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
            'отрисовываем ячейки
            Dim backgroundcolor As Color = mBackColor
            ' Rows alternate background colors using mNextItemIsOdd, which is flipped at the end
            ' of every call, including rows that were not drawn.
            If Not mNextItemIsOdd Then backgroundcolor = mEvenBackColor

            'отрисовываем маркер
            Dim mcode As Object = module_ship.GetShipNameParams(buildmodule, True)

            Dim name As String = module_translate.Languages.GetText(mcode(1))
            Dim markercolor As Color = mcode(2)
            Dim icon As String = mcode(4)


            ' The sub-text triple passes the icon and marker color through to uiDraw_GroupItem,
            ' which draws them beside the name.
            Dim subtext As Object = {icon, markercolor, Nothing}
            Dim dop As xml_node = Nothing
            Dim txt As String = Nothing
            Dim fcolor As Color = mForeColor
            cols = Nothing


            If Not buildmodule.Item("builder") Is Nothing Then
                ' Builders are looked up by key in the complex's target list, so a builder key
                ' that has no target gives no column.
                Dim builders As Collection = complex("universe.analyzer.targets").Nodes
                'Если постройка была создана не в игре, а в конструкторе и к ней указана распределённая работа
                'то строитель, по умолчанию, отсутствует, потому проверяем его наличие
                If builders.Contains(buildmodule.Item("builder")) Then
                    Dim builder As xml_node = builders(buildmodule.Item("builder"))
                    ' Only a builder whose class is "station" fills the column. Any other builder
                    ' class leaves cols as Nothing, so the row is drawn with no builder column.
                    If builder.Item("class") = "station" Then
                        txt = module_Station.GetStationName(builder, True, True, True)
                        ' For a station named X with code ABC, the column text becomes "X (ABC)".
                        If Not builder.Item("code") Is Nothing Then txt &= " (" & builder.Item("code") & ")"
                        If Not builder.Item("owner") Is Nothing Then
                            ' fcolor copies the owner's faction color so that the tracked item's
                            ' Tag carries the same color drawn on screen. Without an owner, both
                            ' keep mForeColor.
                            ColAware.ForeColor = ui_draw.uiGetFactionColor(builder.Item("owner"), True)
                            fcolor = ColAware.ForeColor
                        End If
                        ColAware.Text = txt
                        ColAware.BackColor = backgroundcolor

                        cols = {ColAware}
                        dop = builder
                    End If
                End If
            End If

            ' uiDraw_GroupItem draws the row and returns the cells that can be hit-tested. Only
            ' some of them are added to mTrackedItems below.
            Dim iitems() As ui_draw.uiTRACKED_ITEM = ui_draw.uiDraw_GroupItem(True, name, cols, g, rect, ui_draw.uiF_NORMAL, backgroundcolor, markercolor, False, False, False, False, Nothing, Nothing, ui_draw.uiSTYLES_STATE_ICON.NONE, subtext, Nothing, True)
            'проверяем ячейки и добавляем элементы в массив отслеживаемых
            For Each iitem As ui_draw.uiTRACKED_ITEM In iitems
                Select Case iitem.Style
                    Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupColumn
                        ' When a builder station was found, the column becomes a MapTarget
                        ' carrying the text, the color and the builder node. It is tracked even
                        ' when it has no tip; a ToolTip is attached only when tip text exists.
                        If dop IsNot Nothing Then
                            iitem.Style = ui_draw.uiSTYLES_TRACKED_ITEM.MapTarget
                            iitem.Tag = {txt, fcolor, dop}
                            If iitem.Tip.Length <> 0 Then iitem.ToolTip = New ToolTip
                            mTrackedItems.Add(iitem)
                        Else
                            ' Without a builder, a column cell is tracked only when it has tip
                            ' text, and then as plain text with no Tag.
                            If iitem.Tip.Length <> 0 Then
                                iitem.Tag = Nothing
                                iitem.Style = ui_draw.uiSTYLES_TRACKED_ITEM.Text
                                iitem.ToolTip = New ToolTip
                                mTrackedItems.Add(iitem)
                            End If
                        End If
                    Case ui_draw.uiSTYLES_TRACKED_ITEM.Text
                        If iitem.Tip.Length <> 0 Then
                            iitem.ToolTip = New ToolTip
                            mTrackedItems.Add(iitem)
                        End If
                End Select
            Next
        End If
        ' dy is passed by reference, so the caller's vertical position moves down by one row even
        ' when the row was clipped. This keeps the rows below in the right place.
        dy += rect.Height
        mNextItemIsOdd = Not mNextItemIsOdd
    End Sub




    ''' <summary>
    ''' Expands the complex group and the station's own group, rebuilds the groups, selects the
    ''' station, then scrolls so the station row sits in the middle of the view.
    ''' </summary>
    Public Sub OpenStationGroup(station As xml_node)
        Dim ckey As String = Nothing
        ' A string "parent" is taken as the parent group key; otherwise the "complex" attribute
        ' names the group.
        If TypeOf (station("parent")) Is String Then
            ckey = station("parent")
        Else
            ckey = station("complex")
        End If
        Dim key As String = station("key")
        SetGroup(ckey, False, True)
        ' The station's own group is opened only if it already has a saved expand state.
        If mGroupsState.Contains(key) Then SetGroup(key, False, True)
        ' The groups are rebuilt with no filter mask, but mFilterMask is left unchanged.
        GetStationsGroups(Nothing)
        ' mItemForSearch must be set before Painting, because its Position is read right after
        ' Painting to work out the scroll target.
        mItemForSearch = New SearchingGroupItem(key)
        module_complex.GetComplexByStationKey(key).Item("selected_station") = key
        station.Item("selected") = True
        mSelectedItem = key
        Painting()
        Dim sheight As Integer = Container.Height - Container.Padding.Top - Container.Padding.Bottom
        ' The row is centered in the visible height. For example, Position 900, visible height 400
        ' and group height 20 give 900 - (400 - 20) / 2 = 710, which is then clamped to the scroll
        ' range.
        Dim newvpos As Long = System.Math.Round(mItemForSearch.Position - (sheight - ui_draw.uiSIZE_GROUP_HEIGHT) / 2)
        If newvpos < Me.Scroll.Minimum Then newvpos = Me.Scroll.Minimum
        If newvpos > Me.Scroll.Maximum Then newvpos = Me.Scroll.Maximum
        Scroll.Value = newvpos
        ' The search marker is cleared so that later paints do not look for the item again.
        mItemForSearch = Nothing
    End Sub

    Protected Overrides Sub Filtering(mask As String)
        ' An empty mask becomes Nothing, meaning no filter. It is stored so that Update can apply
        ' the same filter again.
        If mask.Length = 0 Then mask = Nothing
        GetStationsGroups(mask)
        mFilterMask = mask
        Painting()
    End Sub

    Public Sub Update()
        ' Rebuilds the groups with the last filter mask and repaints.
        GetStationsGroups(mFilterMask)
        Painting()
    End Sub

    'перерисовывает группы со станциями, чтобы пересчитать заново их знаки
    Public Sub UpdateStationGroupsSigns(station As xml_node)
        If station Is Nothing Then Return
        Dim stationgroupid As String = station("key")
        Dim buildgroupid As String = Nothing
        ' A node-valued "parent" means the group key comes from "complex"; otherwise "parent"
        ' itself is the key.
        If TypeOf (station("parent")) Is xml_node Then
            buildgroupid = station("complex")
        Else
            buildgroupid = station("parent")
        End If
        ' Nothing happens if the build group or the station group is not currently built.
        If mGroups.Contains(buildgroupid) Then
            Dim bgroup As ui_draw.uiGROUP = mGroups(buildgroupid)
            If bgroup.Items.Contains(stationgroupid) Then
                Dim stgroup As ui_draw.uiGROUP = bgroup.Items(stationgroupid)
                For Each item In stgroup.Items
                    If TypeOf (item) Is ui_draw.uiGROUP Then
                        Dim gr As ui_draw.uiGROUP = item
                        If (Not gr.Tag Is Nothing) AndAlso (TypeOf (gr.Tag) Is xml_node) Then
                            Dim n As xml_node = gr.Tag
                            ' Removing both cached sign attributes makes GetBuildGroupSign
                            ' recompute them on the next paint, because it only computes while
                            ' "sign" is missing.
                            n.RemoveAttributes("sign", "militarySign")
                        End If
                    End If
                Next
                Painting()
            End If
        End If
    End Sub

    Public Sub DeselectItems()
        mSelectedItem = Nothing
        Painting()
    End Sub

    Public Overrides Sub GroupButtonClicked(buttonId As String, obj() As Object)
        Dim n As xml_node = Nothing
        Dim ptr As String = Nothing
        ' obj is expected to hold the station node and a pointer string. Anything shorter is
        ' ignored.
        If Not obj Is Nothing AndAlso obj.Length > 1 Then
            n = obj(0)
            ptr = obj(1)
            If n Is Nothing And ptr Is Nothing Then Exit Sub
            ' Only station nodes are handled here.
            If n.Item("class") <> "station" Then Exit Sub 'для остальных типов кнопки обрабатывает строительная операция и ангары
            Select Case buttonId
                Case "button_increase", "button_decrease"
                    ' "workexist" is the station's total workforce. A step is kept within 0..max
                    ' and then capped by need. For example, a = 10, max 12 and need 8 give 8.
                    If ptr = "workexist" Then
                        Dim a As Long = n.Item(ptr)
                        Dim max As Long = n.Item("calculator.workforces.max")
                        Select Case buttonId
                            Case "button_increase"
                                a += 1
                            Case "button_decrease"
                                a -= 1
                        End Select
                        If a < 0 Then a = 0
                        If a > max Then a = max
                        If a > n.Item("calculator.workforces.need") Then a = n.Item("calculator.workforces.need")
                        n.Item(ptr) = a
                        ' While mHoldButton is set, the value still changes and repaints, but the
                        ' full station recalculation is skipped.
                        If Not mHoldButton Then
                            Dim measuretime As New Stopwatch
                            measuretime.Start()
                            'решено заменить updatelight() на наиболее простое обновление с пересчётом, так как
                            'мелкие косяки с невозможностью докупить заводы уже исправлены, а на время расчётов всегда можно посмотреть
                            'эффективность производства в ангарах
                            module_Station.StationUpdate(n, True, True, True)
                            measuretime.Stop()
                        End If
                        Painting()
                    ElseIf ptr.Contains("workexist") Then
                        'ptr будет содержать строку формата workexist ware_race
                        Dim ware As String = ptr.Split(" ")(1)
                        If Not n.Item("calculator.workforces") Is Nothing Then
                            Dim existworker As Long = n.Item("calculator.workforces").Nodes(ware)("value")
                            Dim maxworker As Long = n.Item("calculator.workforces").Nodes(ware)("amount")
                            Select Case buttonId
                                Case "button_increase"
                                    ' The per-ware count stays between 0 and its "amount". The
                                    ' station total "workexist" moves by one only when the
                                    ' per-ware count actually changes, so the two stay in step.
                                    If existworker < maxworker Then
                                        existworker += 1
                                        n.Item("workexist") += 1
                                    End If
                                Case "button_decrease"
                                    If existworker > 0 Then
                                        existworker -= 1
                                        n.Item("workexist") -= 1
                                    End If
                            End Select
                            n.Item("calculator.workforces").Nodes(ware)("value") = existworker
                            If Not mHoldButton Then
                                Dim measuretime As New Stopwatch
                                measuretime.Start()
                                'решено заменить updatelight() на наиболее простое обновление с пересчётом, так как
                                'мелкие косяки с невозможностью докупить заводы уже исправлены, а на время расчётов всегда можно посмотреть
                                'эффективность производства в ангарах
                                module_Station.StationUpdate(n, True, True, True)
                                measuretime.Stop()
                            End If
                            Painting()
                        End If
                    End If
                Case "button_exclam"
                    If ptr = "exclamations" Then
                        Dim items As New Collection
                        Dim select_item As Integer = 0
                        Dim maxtextlen As Integer = 0
                        ' Makes one drop-list entry for each exclamation text, with Index equal to
                        ' its position. Each text is measured with a fresh Graphics, and the
                        ' widest text plus 10 pixels sets the list width.
                        For i As Integer = 0 To module_Station.stationExclamationsText.Length - 1
                            Dim text As String = module_translate.Languages.GetText(module_Station.stationExclamationsText(i))
                            Dim widthtext As SizeF
                            Using gr As Graphics = Container.CreateGraphics
                                widthtext = gr.MeasureString(text, ui_draw.uiF_NORMAL)
                            End Using
                            Dim len As Single = widthtext.Width + 10
                            If len > maxtextlen Then maxtextlen = len
                            Dim item As New Form_DropList.DropListItem
                            item.Name = text
                            item.Index = i
                            item.ForeColor = mForeColor
                            ' Exclamations whose trigger is off for this station are shown in
                            ' gray.
                            If Not module_Station.GetExclamationTrigger(n, i) Then item.ForeColor = Color.Gray
                            items.Add(item)
                        Next
                        ' One more entry is added after the exclamations, with Index equal to the
                        ' exclamation count, so its index comes right after the last exclamation.
                        Dim item1 As New Form_DropList.DropListItem
                        With item1
                            .Name = module_translate.Languages.GetText("\({1026,8001}\)")
                            Dim widthtext As SizeF
                            Using gr As Graphics = Container.CreateGraphics
                                widthtext = gr.MeasureString(.Name, ui_draw.uiF_NORMAL)
                            End Using
                            Dim len As Single = widthtext.Width + 10
                            If len > maxtextlen Then maxtextlen = len
                            .Index = module_Station.stationExclamationsText.Length
                            .ForeColor = mForeColor
                        End With
                        items.Add(item1)
                        mDropList = New Form_DropList
                        ' The first entry is preselected, and the station node is handed to the
                        ' list along with the items.
                        mDropList.SetList(items, select_item, n)
                        mDropList.ShowDropList(maxtextlen, System.Windows.Forms.Cursor.Position.X, System.Windows.Forms.Cursor.Position.Y)
                    End If
                Case "button_edit"
                    If ptr = "workexist" Then
                        Dim a As Long = n.Item(ptr)
                        Dim max As Long = n.Item("calculator.workforces.max")
                        Dim caption As String = "{1001,3105}: {1001,9415}"
                        ' The workforce dialog is placed centered horizontally on the cursor and
                        ' 20 pixels below it. It gets the current value and max.
                        With Form_Workforce
                            .Left = System.Windows.Forms.Cursor.Position.X - Form_Workforce.Width / 2
                            .Top = System.Windows.Forms.Cursor.Position.Y + 20
                            If .ShowDialog(a, max, caption, 0) = Windows.Forms.DialogResult.OK Then
                                a = .Value
                                ' The station is recalculated and repainted only when the value
                                ' returned by the dialog differs from the stored one.
                                If Not n.Item(ptr) = a Then
                                    n.Item(ptr) = a
                                    'решено заменить updatelight() на наиболее простое обновление с пересчётом, так как
                                    'мелкие косяки с невозможностью докупить заводы уже исправлены, а на время расчётов всегда можно посмотреть
                                    'эффективность производства в ангарах
                                    module_Station.StationUpdate(n, True, True, True)
                                    Painting()
                                End If
                            End If
                        End With
                    End If
            End Select
        End If
    End Sub

    Public Overrides Sub GroupButtonDoubleClicked(buttonId As String, obj() As Object)
        Dim n As xml_node = Nothing
        Dim ptr As String = Nothing
        ' A missing or too-short obj makes the indexing throw, and the handler then exits quietly.
        Try
            n = obj(0)
            ptr = obj(1)
            If n Is Nothing And ptr Is Nothing Then Exit Sub
        Catch ex As Exception
            Exit Sub
        End Try

        If n.Item("class") <> "station" Then Exit Sub 'для остальных типов кнопки обабатывает строительная операция
        ' A double click jumps to the extremes. Increase sets max, still capped by need, so max 12
        ' with need 8 gives 8; decrease sets 0. It always recalculates, whatever mHoldButton says.
        If ptr = "workexist" Then
            Dim a As Long = n.Item(ptr)
            Dim max As Long = n.Item("calculator.workforces.max")
            Select Case buttonId
                Case "button_increase"
                    a = max
                Case "button_decrease"
                    a = 0
            End Select
            If a > n.Item("calculator.workforces.need") Then a = n.Item("calculator.workforces.need")
            n.Item(ptr) = a

            'решено заменить updatelight() на наиболее простое обновление с пересчётом, так как
            'мелкие косяки с невозможностью докупить заводы уже исправлены, а на время расчётов всегда можно посмотреть
            'эффективность производства в ангарах
            module_Station.StationUpdate(n, True, True, True)
            Painting()
        ElseIf ptr.Contains("workexist") Then
            'ptr будет содержать строку формата workexist ware_race
            Dim ware As String = ptr.Split(" ")(1)

            If Not n.Item("calculator.workforces") Is Nothing Then
                Dim existworker As Long = n.Item("calculator.workforces").Nodes(ware)("value")
                Dim maxworker As Long = n.Item("calculator.workforces").Nodes(ware)("amount")
                Select Case buttonId
                    Case "button_increase"
                        ' The total grows by the gap that fills this ware. For example, value 3
                        ' with amount 10 adds 7 to "workexist" and sets value to 10. Decrease
                        ' takes the ware's whole value off the total.
                        n.Item("workexist") += maxworker - existworker
                        existworker = maxworker
                    Case "button_decrease"
                        n.Item("workexist") -= existworker
                        existworker = 0
                End Select
                n.Item("calculator.workforces").Nodes(ware)("value") = existworker
                'решено заменить updatelight() на наиболее простое обновление с пересчётом, так как
                'мелкие косяки с невозможностью докупить заводы уже исправлены, а на время расчётов всегда можно посмотреть
                'эффективность производства в ангарах
                module_Station.StationUpdate(n, True, True, True)
                Painting()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing, meaning no buttons, for a null module or one in the "building" state.
    ''' Virtual modules (virtual = 1) also get a remove button.
    ''' </summary>
    Private Function GetModuleButtons(connection As xml_node) As String()
        Dim a() As String = Nothing
        If Not connection Is Nothing Then
            If Not connection.Item("state") = "building" Then
                If connection.Item("virtual") = 1 Then
                    a = {"button_copy", "button_remove"}
                Else
                    a = {"button_copy"}
                End If
            End If
        End If
        Return a
    End Function

    'Функция реализует проверку триггера отрисовки знаком в отладке
    'При необходимости фукция реализует проверку
    Private Function GetModuleExclamation(connection As xml_node) As ui_draw.ToolTipInfoString
        ' Starts with SignState -1 and green. A null connection returns this tip with no caption
        ' or status.
        Dim tip As New ui_draw.ToolTipInfoString
        tip.IsGroupCaption = False
        tip.SignState = -1
        tip.StatusColor = Color.Green
        If connection IsNot Nothing Then
            tip.Caption = module_translate.Languages.GetText(connection("name"))
            Select Case connection("state")
                ' A missing state counts as idle production: sign 0, shown in blue.
                Case Nothing '"production"' - имеется ли целенаправленное производство ( оно же - наработка )
                    tip.Status = module_translate.Languages.GetText("{1001,8814}")
                    tip.SignState = 0
                    tip.StatusColor = Color.Blue
                Case "producing" '"production"' - имеется ли целенаправленное производство ( оно же - наработка )
                    tip.Status = module_translate.Languages.GetText("{1001,1607}") '"Производство"
                    tip.SignState = 0
                Case "choosingitem"
                    tip.SignState = 4
                    tip.StatusColor = Color.Orange
                    tip.Status = module_translate.Languages.GetText("{1001,1606}") '"Ожидание работы"
                Case "waitingforresources"
                    tip.SignState = 2
                    tip.Status = module_translate.Languages.GetText("{1001,4231}") '"Ожидание ресурсов"
                    tip.StatusColor = Color.Red
                Case "building"
                    tip.SignState = -1
                    tip.Status = module_translate.Languages.GetText("{1001,8353}") '"Строительство"
                    tip.StatusColor = Color.Gray
                Case Else
                    Stop
            End Select
            'отдельно рисуем состояние "выключен"
            If Not connection("enabled") And (Not connection("state") = "building") Then
                tip.SignState = 14
                tip.Status = module_translate.Languages.GetText("{1001,8942}") '"Выключен"
                tip.StatusColor = Color.DarkGray
            End If
        End If
        Return tip
    End Function

    ''' <summary>
    ''' Works out the group's sign from the station's connections that match it, caches it on the
    ''' group node and returns the cached value.
    ''' </summary>
    Private Function GetBuildGroupSign(station As xml_node, group As xml_node) As ui_draw.uiSTYLES_STATE_ICON

        'проверяем - у всех ли модулей заводы выключены?
        Dim CheckOff As Boolean
        'знак станции
        Dim sign_computed_all As ui_draw.uiSTYLES_STATE_ICON
        'знак группы военных кораблей в станции
        Dim sign_computed_military_max As ui_draw.uiSTYLES_STATE_ICON
        'проверяем - есть ли в группе негражданские корабли
        Dim HasMilitary As Boolean

        ' The sign is computed only when the cached "sign" is missing; otherwise the stored value
        ' is returned as it is.
        If group("sign") Is Nothing Then
            CheckOff = False
            'рассматривается группа ТОЛЬКО обычных кораблей гражданских фракций
            sign_computed_all = ui_draw.uiSTYLES_STATE_ICON.NONE
            group.Item("militarySign") = ui_draw.uiSTYLES_STATE_ICON.NONE
            'рассматривается группа ТОЛЬКО боевых кораблей военных фракций
            sign_computed_military_max = ui_draw.uiSTYLES_STATE_ICON.NONE
            HasMilitary = False
            'рассчитываем знак группы обычных кораблей
            If Not station Is Nothing And Not group Is Nothing Then
                Dim ammuntag As String = module_Station.GetStationAmmunitionTags(station, Nothing)
                For Each connection As xml_node In station.Item("connections").Nodes
                    Dim condition As Boolean = False
                    ' Group ids that contain "macro" are matched against each connection's macro;
                    ' other ids are matched against its class.
                    If group.Item("id").Contains("macro") Then
                        condition = connection.Item("macro") = group.Item("id")
                    Else
                        condition = connection.Item("class") = group.Item("id")
                    End If

                    If condition Then
                        'формируем знак группы
                        Select Case connection.Item("state")
                            ' A missing state counts as Produced only for macro matches, and only
                            ' over NONE. A class-matched group ignores it.
                            Case Nothing '"production"' - имеется ли целенаправленное производство ( оно же - наработка )
                                If connection.Item("macro") = group("id") And sign_computed_all = ui_draw.uiSTYLES_STATE_ICON.NONE Then sign_computed_all = ui_draw.uiSTYLES_STATE_ICON.Produced
                            Case "producing" '"production"' - имеется ли целенаправленное производство ( оно же - наработка )
                                If sign_computed_all = ui_draw.uiSTYLES_STATE_ICON.NONE Then sign_computed_all = ui_draw.uiSTYLES_STATE_ICON.Produced
                            Case "choosingitem"
                                ' Priority order is WaitingForResources over everything,
                                ' NotWorking over NONE and Produced, and Produced over NONE.
                                ' Connections in the "building" state do not change the sign.
                                If sign_computed_all = ui_draw.uiSTYLES_STATE_ICON.NONE Or sign_computed_all = ui_draw.uiSTYLES_STATE_ICON.Produced Then sign_computed_all = ui_draw.uiSTYLES_STATE_ICON.NotWorking
                            Case "waitingforresources"
                                sign_computed_all = ui_draw.uiSTYLES_STATE_ICON.WaitingForResources
                            Case "building"
                            Case Else
                                Stop
                        End Select
                        'проверка на выключенные заводы
                        If Not connection.Item("enabled") And (Not connection.Item("state") = "building") Then CheckOff = True

                        'рассчитываем знак только военных построек
                        Dim mconn As xml_node = module_Station.GetBuildmoduleLoadoutInfo(connection, station, ammuntag)
                        If Not mconn Is Nothing Then
                            HasMilitary = True
                            If sign_computed_military_max < mconn.Item("sign") Then sign_computed_military_max = mconn.Item("sign")
                        End If
                    End If
                Next
            End If
            'проверка на выключенные заводы
            If (sign_computed_all = ui_draw.uiSTYLES_STATE_ICON.NONE Or sign_computed_all = ui_draw.uiSTYLES_STATE_ICON.Produced) And CheckOff Then
                sign_computed_all = ui_draw.uiSTYLES_STATE_ICON.Unused
            End If
            'устанавливаем знаки
            group.Item("sign") = sign_computed_all
            ' With no military connections, "militarySign" stays NONE as set above.
            If HasMilitary Then group.Item("militarySign") = sign_computed_military_max
        End If
        Return group.Item("sign")
    End Function


End Class
