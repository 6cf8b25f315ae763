Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class page_ComplexList
    Inherits ui_Page_Template


#Region "OwnPages"
    '
    '
    ' ОБРАБОТКА ГРУППЫ ОДИНАКОВЫХ КОРАБЛЕЙ
    Private Sub Paint_Ships_Group(g As Graphics, dx As Integer, ByRef dy As Integer, group As uiGROUP, caption As String, complex As xml_node, showExclamations As Boolean, Optional groupParam As String = Nothing, Optional GroupOkSignShow As Boolean = True)

        ' Check group
        If group Is Nothing Then Return

        ' Координаты заголовка
        Dim title_rect As New Rectangle

        ' Ширина второй колонки
        Dim c2_w As Integer = uiSIZE_CELL_WIDTH * 1.5 + 3 + 1

        ' Колонка заголовка
        Dim first_column As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mGroupBackColor, mForeColor, c2_w, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

        ' Дополнительные колонки
        Dim column_types() As uiGROUP_COLUMN = Nothing

        ' Прямоугольник заголовка
        title_rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        ' Определим состояние коллапсера группы
        Dim groupname As String = group.Id
        ' groupState True means collapsed, because the group's items below are drawn only when it
        ' is False. A group with no saved state therefore starts collapsed.
        Dim groupState As Boolean = True
        ' A state saved in mGroupsState under the group's Id overrides the default. A group keeps
        ' its collapsed or expanded state across repaints as long as its Id stays the same.
        If mGroupsState.Contains(groupname) Then groupState = mGroupsState(groupname).State
        ' SetGroup records the group under groupname before drawing, because the collapser item
        ' registered below takes mGroups(groupname) as its Tag.
        SetGroup(groupname, groupState, True)

        ' Если фрейм прокручиваем
        If RectangleF.Intersect(g.VisibleClipBounds, title_rect).IsEmpty Then

            ' Возможный знак восклицания
        Else

            ' Если видна - рисуем
            ' Определим знак рисования
            Dim drawExclamation = uiSTYLES_STATE_ICON.NONE
            ' This stays Nothing unless the exclamation result has a first element. It ends up in
            ' the third slot of the state image Tag and feeds the group tooltip.
            Dim group_Ship_Exclamation As Collection = Nothing

            ' Нужно ли высчитывать состояние кораблей группы
            If showExclamations Then

                ' Посчитаем количество восклицаний и цвет
                Dim exclamations = Nothing

                ' Составная группа с деревом кораблей
                If TypeOf group.Tag Is xml_node Then

                    ' Посчитаем по кораблям, на будущее, заодно
                    exclamations = GetShipsGroupExclamations(group.Tag, caption, 0)

                ElseIf TypeOf group.Tag Is String Then
                    ' Проверка анализа после расчета
                    ' Посчитаем состояния кораблей
                    Select Case group.Tag
                        ' Only these three string tags look for exclamations. Any other string
                        ' tag, such as "docked", leaves exclamations Nothing, so at most the OK
                        ' sign can be drawn.
                        Case "fleets", "unassigned", "lasertowers"
                            ' A value already stored on the complex node under
                            ' "analyzer.<tag>.exclamations" is used as it is; otherwise the
                            ' exclamations are counted from the group's items here. For example,
                            ' Tag "fleets" looks up "analyzer.fleets.exclamations".
                            If complex("analyzer." & group.Tag & ".exclamations") Is Nothing Then
                                ' Here the caption is passed translated, while the tree branch
                                ' above passes it untranslated.
                                exclamations = GetShipsGroupExclamations(group.Items, Languages.GetText(caption), 0)
                            Else
                                exclamations = complex("analyzer." & group.Tag & ".exclamations")
                            End If
                    End Select

                End If

                ' Рисуем
                If Not exclamations Is Nothing Then
                    ' The result is read as a pair: index 0 is the per-ship exclamation collection
                    ' and index 1 is the icon. When index 0 is Nothing, the icon is ignored and
                    ' stays NONE.
                    If Not exclamations(0) Is Nothing Then
                        group_Ship_Exclamation = exclamations(0)
                        drawExclamation = exclamations(1)
                    End If
                End If

                ' Вывод знака ОК, если требуется
                If drawExclamation = uiSTYLES_STATE_ICON.NONE Then
                    ' Тут просто если надо вывести во всех/никогда
                    If GroupOkSignShow Then
                        ' With GroupOkSignShow, a group without problems still shows the OK icon.
                        ' This can happen only when showExclamations is on.
                        drawExclamation = uiSTYLES_STATE_ICON.ShipOK
                    End If
                End If
            End If

            ' Требуется прорисовка
            Dim n As Integer = 0
            ' Groups whose Id contains "docked" count only real ships: items with no "ship" node,
            ' or whose ship is a diplomacy agent, are skipped. For example, three docked items,
            ' one of them an agent's simulacrum, give "(2)".
            If group.Id.Contains("docked") Then
                ' Подсчитаем реальное количество кораблей. симулакры не считаем.
                For Each ship_group As uiGROUP In group.Items
                    ' In docked groups the ship is the "ship" child of the item's Tag node, not
                    ' the Tag itself.
                    Dim ship As xml_node = ship_group.Tag("ship")
                    If ship Is Nothing Then Continue For
                    If Not ship("diplomacyagent") Is Nothing Then Continue For
                    n += 1
                Next
            Else
                ' Every other group counts all of its items, build entries included.
                n = group.Items.Count
            End If

            ' Напишем текст с количеством кораблей
            caption = Languages.GetText(caption).Trim & " (" & n & ")"

            ' Определяем колонки
            ' Добавим колонку состояний экипажа 
            If Not groupParam Is Nothing Then
                ' The extra header cell shows groupParam, which is the assignment name when called
                ' for subordinate groups.
                first_column.Text = groupParam
                column_types = {first_column}
            Else
                ' Without groupParam the caption row has no extra column.
                column_types = Nothing
            End If

            ' Рисуем прямоугольник
            Dim titles() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, caption, column_types, groupState, g, title_rect, uiF_BOLD, mGroupBackColor, mForeColor, False, False, Nothing, False, False, False, drawExclamation, Nothing, Nothing)

            ' Register active titles
            For t As Integer = 0 To titles.Length - 1
                ' Caption items are kept in mTrackedItems for later mouse and tooltip handling
                ' according to their style. Items of any style not listed here are dropped.
                Select Case titles(t).Style
                    Case uiSTYLES_TRACKED_ITEM.CheckBox
                        ' чекбокс не трекаем
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        ' сохраняем состояние таскаем
                        titles(t).Tag = mGroups(groupname)
                        ' The collapser carries the group record from mGroups, which lets a click
                        ' on it reach this group's state.
                        mTrackedItems.Add(titles(t))
                    Case uiSTYLES_TRACKED_ITEM.Text, uiSTYLES_TRACKED_ITEM.GroupColumn
                        ' Заголовок, если есть тултип, то зарегистрируем с тултипом, не двигается
                        If titles(t).Tip.Length = 0 Then Continue For
                        ' Text and column items are tracked only when they carry a tip, and each
                        ' gets its own ToolTip.
                        titles(t).ToolTip = New ToolTip
                        mTrackedItems.Add(titles(t))
                    Case uiSTYLES_TRACKED_ITEM.StateImage
                        ' Восклицание под обработку выделения
                        SetStateTooltipCallback(titles(t), New xml_node("exclamations"), "shipsGroupExclamation")
                        ' The style is switched after the callback is set, so later handling
                        ' treats the icon as a group exclamation and not as a plain state image.
                        titles(t).Style = uiSTYLES_TRACKED_ITEM.ShipsGroupEclamation

                        ' The Tag has three slots, with the ship exclamation collection in the
                        ' third; the first two stay empty for this style.
                        titles(t).Tag = {Nothing, Nothing, group_Ship_Exclamation}
                        ' Activated so the tooltip of the group icon is shown on hover.
                        titles(t).ToolTip.Active = True

                        mTrackedItems.Add(titles(t))

                End Select
            Next
        End If

        ' Строка заголовка - добавили
        dy = dy + title_rect.Height

        ' Подготовка внутренних дейстий
        ' Элементы группы рисуем только если это надо
        dx = dx + uiSIZE_CELL_HEIGHT

        ' Проверка состояния группы - если развернуто, рисуем кораблик
        If Not groupState Then

            ' Сортируем товары списка в объединенный список 
            Dim SortedItems As New SortedList(Of String, uiGROUP)

            ' Выберем, что будем сортировать - название или ID
            Dim SortBuffer As String = Nothing
            ' Running item index, appended to name keys of ships without a code so that ships with
            ' equal names still get distinct keys.
            Dim i As Integer = 0

            ' Собираем внепорядочный список
            For Each ship_group As uiGROUP In group.Items

                ' Получим идентификатор или название фабрики
                Dim ship As xml_node = ship_group.Tag

                ' Выбираем, что сортируем - ID или название 
                If uiSORT_METHOD = uiSortMethods.Id Then

                    ' Если сортируем по ид - то возьмем
                    ' его сразу как есть
                    SortBuffer = ship("macro") & "_" & ship("id")
                Else
                    ' Unnamed ships take element 0 of GetShipNameParams as their text key, and
                    ' named ships use their own name. Both are translated before sorting.
                    If ship("name") Is Nothing Then
                        Dim params = GetShipNameParams(ship, True)
                        SortBuffer = Languages.GetText(params(0))
                    Else
                        SortBuffer = Languages.GetText(ship("name"))
                    End If
                    ' В игре, если у фабрики строительства есть ID, то таки 
                    ' показываются одинаковые фабрики, как MK1, MK2, MK3
                    ' но явновыделены, в следующей строке
                    If Not ship("code") Is Nothing AndAlso ship("code").Length > 0 Then
                        ' A non-empty code is shown in brackets, for example "Trader (ABC)".
                        ' Without one, the running index is appended instead, giving "Trader_3".
                        SortBuffer = SortBuffer & " (" & ship("code") & ")"
                    Else
                        SortBuffer = SortBuffer & "_" & i
                    End If
                    ' Если корабли приписаны к флоту - то добавим в сортировку
                    If Not ship("fleetname") Is Nothing And Not ship("subordinates") Is Nothing Then
                        ' Only when both fleetname and subordinates are present does the fleet
                        ' name go first, so ships of one fleet sort next to each other.
                        SortBuffer = ship("fleetname") & "_" & SortBuffer
                    End If
                End If

                ' Добавим в список, под ключом подстановщика
                SortedItems.Add(SortBuffer & "_" & ship("id"), ship_group)
                ' The id is appended to every key under both sort methods; under the Id method the
                ' key becomes macro_id_id. SortedList.Add throws on a duplicate key, so the keys
                ' must stay unique.
                i = i + 1
            Next

            ' Рисуем кораблики в группе
            mNextItemIsOdd = True
            ' Passed to Paint_Ship_Group as showColumn, so ship rows show the location column by
            ' default.
            Dim showShipExclamations As Boolean = True

            ' Если рисуем докающиеся - то не пересчитываем экскламации
            If group.Tag.ToString = "docked" Then
                ' For a group whose Tag text is "docked", the ships lose both the location column
                ' and their state icons.
                showShipExclamations = False
                ' This also goes down into the nested groups drawn from each ship row.
                showExclamations = False
            End If

            ' SortedList enumerates in key order, so rows appear sorted by the keys built above,
            ' not in item order.
            For Each d In SortedItems

                ' Рисуем кораблик только если ему не назначено задание, если назначено - в группах
                Dim ship_group As uiGROUP = d.Value
                ' Here the Tag is read as the ship or build node itself.
                Dim ship As xml_node = ship_group.Tag

                ' Рисуем
                If ship.Name = "build" Then
                    ' Entries whose node is named "build" are drawn by Paint_Ship_Build. Both
                    ' paths advance dy through ByRef, so rows stack one under another.
                    Paint_Ship_Build(g, dx, dy, ship_group, complex)
                Else
                    ' A ship row may call back into Paint_Ships_Group for its docked and
                    ' subordinate groups, so the drawing recurses.
                    Paint_Ship_Group(g, dx, dy, ship_group, complex, showShipExclamations, showExclamations)
                End If
            Next

        End If

    End Sub

    ' ОБРАБОТКА ОТДЕЛЬНОГО КОРАБЛЯ
    Private Sub Paint_Ship_Group(g As Graphics,
                                 dx As Integer,
                                 ByRef dy As Integer,
                                 group As uiGROUP,
                                 complex As xml_node,
                                 showColumn As Boolean,
                                 showExclamations As Boolean)

        ' Проверим корректность
        If group Is Nothing Or complex Is Nothing Then Return

        ' Получим узел корабля (он либо напрямую, либо в shipif есть симулакр)
        Dim ship As xml_node = group.Tag
        ' When the Tag node has a "ship" child, that child is the ship drawn; otherwise the Tag
        ' node itself is used.
        If Not ship("ship") Is Nothing Then ship = ship("ship")

        ' Не будем рисовать подчиненный фантом/агента
        If Not ship("diplomacyagent") Is Nothing Then

            ' Но рисуем его в списке, если смотрим только агентов
            If Not group.Id.Contains("diplomacy") Then Exit Sub
        End If

        ' Запоминаем трекируемые компоненты в список
        Dim titleTrackedItems() As uiTRACKED_ITEM = Nothing

        ' Ширина второй колонки
        Dim c2_w As Integer = uiSIZE_CELL_WIDTH * 1.5 + 3 + 1

        ' Колонка текста по умолчанию
        Dim first_column As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_RIGHT, mBackColor, mForeColor, c2_w, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

        ' Колонак для группы кораблей
        Dim column_types() As uiGROUP_COLUMN = Nothing

        ' Ид группы
        Dim groupname As String = Nothing

        ' Состояние группы по умолчанию - нет
        Dim groupState As Boolean = True

        ' По умолчанию группы нет
        Dim group_caption As uiGROUP = Nothing

        ' Составная группа с деревом кораблей
        If group.Items.Count > 0 Then
            ' A ship that has items of its own is drawn as a collapsible caption, with the same
            ' saved-state lookup and collapsed default as group headers.
            groupname = group.Id
            If mGroupsState.Contains(groupname) Then groupState = mGroupsState(groupname).state
            SetGroup(groupname, groupState, True)
            ' A non-Nothing group_caption selects caption drawing below and allows the nested
            ' groups to be drawn after the row.
            group_caption = mGroups(groupname)
        End If

        ' Координаты заголовка
        Dim shiplist_rect As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        ' Если фрейм прокручиваем
        If RectangleF.Intersect(g.VisibleClipBounds, shiplist_rect).IsEmpty Then
        Else

            ' Если видна - рисуем

            ' Определим фоновые цвета, цвет текста делаем в фаби
            ' Но проверим, чтоб ночью можно было читать
            Dim backColor As Color = mBackColor
            ' The row background alternates by mNextItemIsOdd, which is flipped after every row,
            ' drawn or scrolled out.
            If Not mNextItemIsOdd Then backColor = mEvenBackColor

            ' Извлечем параметры названия
            Dim shipnameParams() = GetShipNameParams(ship, True)

            ' Получим текст имени, цвет и тултип с подчиненностью
            Dim s As String = Languages.GetText(shipnameParams(0))

            ' Element 2 of the name params is the name color and element 4 its tooltip text.
            Dim c As Color = shipnameParams(2)
            Dim c_tt As String = shipnameParams(4)

            ' fleetname reaches the drawing only for a ship that is not itself subordinate and for
            ' which GetShipSubordinatedCount gives a non-zero result.
            Dim fleetname As String = Nothing
            If ship("subordinate") Is Nothing Then
                If GetShipSubordinatedCount(ship) Then fleetname = ship("fleetname")
            End If

            ' Тултип
            Dim params() As Object = {c_tt, c, fleetname}

            ' The code is shown in brackets after the name, in the same form as in the sort key.
            If Not ship("code") Is Nothing Then
                If ship("code").Length > 0 Then
                    s = s & " (" & ship("code") & ")"
                End If
            End If

            ' Назначение корабля, показываем где он и какую работу
            ' выполняет, если это не станция где он приписан
            Dim obj As xml_node = ship
            ' obj is the map target of the location cell. Setting it to Nothing leaves that cell
            ' as plain text instead of a MapTarget.
            Dim tt As String = Nothing
            ' tc is the location text color stored with a target; it changes only when the station
            ' or ship target has an owner.
            Dim tc As Color = mForeColor
            Dim parent As xml_node = ship("parent")
            ' The visitor flag later switches the location text to the "visitor" faction color.
            Dim ShipIsVisitor As Boolean = False

            ' Если корабль на орбите - то не показываем
            ' его
            If Not parent Is Nothing Then
                ' The location text depends on the parent's class: a zone shows the sector of its
                ' own parent, a sector its name, a cluster its identification name, and an npc its
                ' name. Other classes leave it Nothing.
                Select Case parent("class")
                    Case "zone"
                        ' Проверим, если это посетитель - то 
                        ' укажем реальную станцию, а не название системы
                        tt = GetSectorName(parent("parent"))
                        ' A zone parent with venturer = 1 marks the ship as a visitor whose
                        ' location cell is not clickable.
                        If parent("venturer") = 1 Then

                            ' Если корабль - посетитель - то 
                            ' делаем рисование корабля неактивным
                            obj = Nothing
                            ShipIsVisitor = True
                        End If
                    Case "sector"
                        tt = GetSectorName(parent)
                    Case "cluster"
                        tt = Languages.GetText(parent("properties.identification.name"))
                        obj = Nothing
                    Case "npc"
                        tt = parent("name")
                        obj = Nothing
                End Select
            End If

            ' Выводим агента, если это его кораблик
            If Not ship("diplomacyagent") Is Nothing Then
                ' For an agent's ship, the location text becomes the matching agent's name from
                ' the player's diplomacy agents. The ship name then takes the default text color
                ' and the cell is drawn bold, but only when an agent matches.
                Dim diplomacy As xml_node = complex("universe.player.diplomacy.agents")
                If Not diplomacy Is Nothing Then
                    For Each x As xml_node In diplomacy.Nodes
                        If x("id") = ship("diplomacyagent") Then
                            tt = x("name")
                            obj = Nothing
                            c = mForeColor
                            params = {c_tt, c, fleetname}
                            first_column.Font = uiF_BOLD
                        End If
                    Next
                End If
            Else
                ' Ships that are not agents always get the normal font.
                first_column.Font = uiF_NORMAL
            End If

            ' Обычный текст, не посетителя
            ' Если шип посетителя - то выводим текст другим цветом
            first_column.ForeColor = mForeColor
            ' The visitor color is set before the target lookup, which may still replace it with
            ' an owner color.
            If ShipIsVisitor Then first_column.ForeColor = uiGetFactionColor("visitor", True)

            ' Если назначение и оно есть в анализаторе, то 
            'берем координаты оттуда
            If Not ship("connected") Is Nothing Then
                ' A ship with a "connected" value looks it up by key in the analyzer targets. A
                ' target found there replaces the location text with an assignment label.
                Dim d As Collection = complex("universe.analyzer.targets").Nodes
                If d.Contains(ship("connected")) Then
                    ' Взяли
                    Dim t As xml_node = d(ship("connected"))
                    Select Case t("class")
                        ' Station targets apply only to ships that are not agents, so an agent's
                        ' row keeps the agent name.
                        Case "station"
                            If ship("diplomacyagent") Is Nothing Then
                                tt = Languages.GetText("{1001,3249}: ") & GetStationName(t, True, True, True)
                                If Not t("code") Is Nothing Then tt = tt & " (" & t("code") & ")"
                                If Not t("owner") Is Nothing Then
                                    first_column.ForeColor = uiGetFactionColor(t("owner"), True)
                                    tc = first_column.ForeColor
                                End If
                                ' The station becomes the cell's map target, so clicking the cell
                                ' points to it.
                                obj = t
                            End If
                        ' A build storage gets a text and an owner color, but obj is Nothing, so
                        ' its cell is not clickable.
                        Case "buildstorage"
                            tt = Languages.GetText("{1001,3249}: ") & Languages.GetText(t("name"))
                            If Not t("code") Is Nothing Then tt = tt & " (" & t("code") & ")"
                            ' The owner's short name from Factions is placed in front of the
                            ' label.
                            If Not Factions(t("owner"))("shortname") Is Nothing Then tt = Languages.GetText(Factions(t("owner"))("shortname")) & " " & tt
                            If Not t("owner") Is Nothing Then
                                first_column.ForeColor = uiGetFactionColor(t("owner"), True)
                            End If
                            obj = Nothing
                        Case Else
                            ' Any class containing "ship_" is treated as a ship target and named
                            ' through GetShipNameParams.
                            If t("class").Contains("ship_") Then
                                Dim targetText() As Object = GetShipNameParams(t, True)
                                ' Here the label key and the ship name are translated together in
                                ' one call.
                                tt = Languages.GetText("{1001,3249}: " & targetText(0))
                                If Not t("code") Is Nothing Then tt = tt & " (" & t("code") & ")"
                                If Not t("owner") Is Nothing Then
                                    first_column.ForeColor = uiGetFactionColor(t("owner"), True)
                                    tc = first_column.ForeColor
                                End If
                                obj = t
                            End If
                    End Select
                End If
            End If

            ' Зададим название корабля
            first_column.Text = tt
            ' The location text goes into the column even when the column is then not shown.
            first_column.BackColor = backColor

            ' Создадии колонки группы
            If showColumn Then
                ' When showColumn is False the row is drawn without the location column.
                column_types = {first_column}
            Else
                column_types = Nothing
            End If

            ' Определим состояние корабля
            Dim drawExclamation As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.NONE
            ' Only element 1 of the ship exclamation params, the icon, is used here.
            If showExclamations Then
                ' Собираем информацию, пока рисуем
                drawExclamation = GetShipExcalamationsParams(ship, False)(1)
            End If

            ' Если корабль выделен - включим его в режим выделения
            Dim selected As Boolean = (ship("code") = mSelectedItem)
            ' A row is selected when its code equals mSelectedItem, and the result is written back
            ' onto the ship node as "selected".
            ship("selected") = selected

            ' Рисуем строку
            ' 1. Сбрасываем количество трекабельных элементов
            ' 2. Рисуем элемент
            If group_caption Is Nothing Then
                ' Рисуем одиночный элемент
                titleTrackedItems = uiDraw_GroupItem(True, s, column_types, g, shiplist_rect, uiF_NORMAL, _
                                                     backColor, c, False, False, False, selected, Nothing, Nothing, drawExclamation, params, Nothing, True)
            Else
                ' Рисуем тупо группу (к примеру с унлимитед снос страйкров, т.к. 60 строк не нужна)
                titleTrackedItems = uiDraw_GroupCaption(True, s, column_types, groupState, g, shiplist_rect, uiF_NORMAL, _
                                                        backColor, c, False, False, Nothing, selected, False, False, drawExclamation, params, Nothing)

            End If

            ' Делаем клик и тултипы для найденных итемов
            For t As Integer = 0 To titleTrackedItems.Length - 1
                ' Each tracked item from the row drawing is set up according to its style before
                ' it is tracked.
                Select Case titleTrackedItems(t).Style
                    Case uiSTYLES_TRACKED_ITEM.CheckBox
                        ' чекбокс не трекаем
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        ' тут заголовок, трекаем и двигаем его
                        titleTrackedItems(t).Tag = group_caption
                        ' The collapser carries the ship's group record, so a click can reach that
                        ' group's state.
                        mTrackedItems.Add(titleTrackedItems(t))
                    Case uiSTYLES_TRACKED_ITEM.Text
                        ' текст корабля, трекаем и двигаем его - это никогда не заголовок
                        ' те нельзя использовать ranged!
                        titleTrackedItems(t).Tag = ship
                        ' The text item becomes a Ship item carrying the ship node and the row
                        ' colors.
                        titleTrackedItems(t).ForeColor = c
                        titleTrackedItems(t).BackColor = backColor
                        titleTrackedItems(t).Style = uiSTYLES_TRACKED_ITEM.Ship
                        ' Зарегистрируем текст, если есть тултип, то выведем тултип
                        If titleTrackedItems(t).Tip.Length Then
                            ' The ToolTip is created only when there is a tip, but the item is
                            ' tracked either way.
                            titleTrackedItems(t).ToolTip = New ToolTip
                        End If
                        mTrackedItems.Add(titleTrackedItems(t))
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        ' Ячейка таблицы - требуется настройка
                        ' ячейку можно использовать ranged!
                        If Not obj Is Nothing Then
                            ' With a target, the cell becomes a MapTarget whose Tag holds the
                            ' text, the color and the target, and it is tracked even without a
                            ' tip.
                            titleTrackedItems(t).Style = uiSTYLES_TRACKED_ITEM.MapTarget
                            titleTrackedItems(t).Tag = {tt, tc, obj}
                            ' Зарегистрируем обычный текст таблицы
                            ' Зарегистрируем цель, если есть тултип, то выведем тултип
                            If titleTrackedItems(t).Tip.Length Then titleTrackedItems(t).ToolTip = New ToolTip
                            mTrackedItems.Add(titleTrackedItems(t))

                        Else
                            ' заголовок таблицы - преаратор
                            ' Если тултин пустой - то вообще пропустим
                            If titleTrackedItems(t).Tip.Length = 0 Then Continue For

                            ' Иначе настроим тултип
                            titleTrackedItems(t).Tag = Nothing
                            ' Without a target, the cell is tracked only as plain text, and only
                            ' when it has a tip.
                            titleTrackedItems(t).Style = uiSTYLES_TRACKED_ITEM.Text
                            titleTrackedItems(t).ToolTip = New ToolTip

                            ' Зарегистрируем содержимое таблицы
                            mTrackedItems.Add(titleTrackedItems(t))

                        End If
                    ' The SVG button becomes a ShipInfo item whose Tag holds the ship and the
                    ' complex.
                    Case uiSTYLES_TRACKED_ITEM.SVGButton

                        ' Настроим тултип и его вызов
                        SetStateTooltipCallback(titleTrackedItems(t), ship, "shipInfo")

                        ' Восклицание под обработку выделения
                        titleTrackedItems(t).Style = uiSTYLES_TRACKED_ITEM.ShipInfo
                        titleTrackedItems(t).Tag = {ship, complex}

                        titleTrackedItems(t).ToolTip.Active = True
                        mTrackedItems.Add(titleTrackedItems(t))

                    ' The state icon becomes a ShipStateExclamation item with the same Tag layout
                    ' as the info button.
                    Case uiSTYLES_TRACKED_ITEM.StateImage
                        ' Настроим тултип и его вызов
                        SetStateTooltipCallback(titleTrackedItems(t), ship, "shipStateExclamation")

                        ' Восклицание под обработку выделения
                        titleTrackedItems(t).Style = uiSTYLES_TRACKED_ITEM.ShipStateExclamation
                        titleTrackedItems(t).Tag = {ship, complex}

                        titleTrackedItems(t).ToolTip.Active = True
                        mTrackedItems.Add(titleTrackedItems(t))
                End Select
            Next
        End If
        ' Строка заголовка - добавили
        dy = dy + shiplist_rect.Height

        ' Закончили обработку конечных элементов
        ' И зебра на следующую, как бы мы не заходили, 
        ' но для одного элемента, рекурсивно, то нужно ее переключить
        mNextItemIsOdd = Not mNextItemIsOdd

        ' Подготовка внутренних дейстий
        ' Элементы группы рисуем только если это надо
        ' И только группу - те под нее сделаем
        If Not group_caption Is Nothing Then
            ' Будем рисовать группу корабля
            If Not groupState Then

                ' Рисуем все элементы
                For Each ship_group As uiGROUP In group.Items

                    ' Проверим тип суб корабля, если передалан - то укажем это
                    Select Case ship_group.Tag
                        ' The docked group is drawn one level deeper, with no extra column and no
                        ' OK sign.
                        Case "docked"
                            ' Стыкованные, визук
                            Paint_Ships_Group(g, dx + uiSIZE_CELL_HEIGHT, dy, ship_group, "{1001,3265}", complex, showExclamations, Nothing, False)
                            ' Striping restarts after each nested group, so the next row starts as
                            ' odd.
                            mNextItemIsOdd = True
                        ' The subordinated item holds one group per subordinate group, and each
                        ' one gets its own caption and assignment column.
                        Case "subordinated"
                            ' для всех групп (внутренняя сортировка)
                            For Each group_in_group As uiGROUP In ship_group.Items

                                ' Текст подчиненных
                                Dim s As String = Languages.GetText("{1001,8398}")
                                ' Every "%s" in the caption template is replaced,
                                ' case-sensitively, by the text whose key is built from the
                                ' group's "index" value.
                                s = Replace(s, "%s", Languages.GetText("{20401," & group_in_group.Tag("index") & "}"), 1, -1, CompareMethod.Binary)

                                ' Текст нада табличку или нет
                                Dim s2 As String = Languages.GetText(Assignments(group_in_group.Tag("assignmment"))("name"))

                                ' Стыкованные, визук, Последний  true - показать таблицу
                                Paint_Ships_Group(g, dx + uiSIZE_CELL_HEIGHT,
                                        dy, group_in_group, s, complex, showExclamations, s2, True)
                                ' Striping restarts after each subordinate group, as it does after
                                ' the docked group.
                                mNextItemIsOdd = True
                            Next
                    End Select
                Next
            End If
        End If

    End Sub

#End Region

End Class
