Imports X4Builder.module_xml

Module module_equipment_mods

    '*****************************************************************************************************************************************
    ' Класс работы с модификторами оборудования
    '*****************************************************************************************************************************************

    ' Базее данных доступных модификаторов
    Public EquipmentMods As xml_node = Nothing
    Public EquipmentMods_Defaults As xml_node = Nothing

    ' Объект синхронизации загрузки/чтения данных
    Private mEquipmentsLock As New Object

    '
    ' Загрузка данных по модификаторам.
    '
    Public Function load_EquipmentMods() As Boolean
        Try

            ' Загрузка значений по умолчанию
            EquipmentMods_Defaults = GetEquipmentModsDefaults()

            ' Правила парсинга исходного XML кода
            Dim rules As New xml_rules("equipmentmods")
            ' The same collector list is passed to every diff call below, so diffs are parsed with
            ' the same element set as the base file.
            Dim collector As IList(Of String) = {"", "weapon", "engine", "ship", "shield"}
            rules.Collector = collector

            ' Чтение данных
            EquipmentMods = parse_xml_data(X4Builder.data.data_GetData(data.data_Files("libraries\equipmentmods")), rules, Nothing)(1)

            ' Загрузка данных из диффов
            Extensions_Add_Diffs(EquipmentMods("weapon").Nodes, "/equipmentmods/weapon", "libraries\equipmentmods", collector, False, False, "id", Nothing, 2, Nothing, Nothing)
            ' An exception in any of these calls, for example a missing group, falls to the Catch
            ' and clears both catalogues.
            Extensions_Add_Diffs(EquipmentMods("engine").Nodes, "/equipmentmods/engine", "libraries\equipmentmods", collector, False, False, "id", Nothing, 2, Nothing, Nothing)
            Extensions_Add_Diffs(EquipmentMods("ship").Nodes, "/equipmentmods/ship", "libraries\equipmentmods", collector, False, False, "id", Nothing, 2, Nothing, Nothing)
            Extensions_Add_Diffs(EquipmentMods("shield").Nodes, "/equipmentmods/shield", "libraries\equipmentmods", collector, False, False, "id", Nothing, 2, Nothing, Nothing)

        Catch ex As Exception
            ' Both are cleared together so the list functions refuse to run on half-loaded data.
            EquipmentMods = Nothing
            EquipmentMods_Defaults = Nothing

        End Try

        ' Returns True even after a failure. Callers must check EquipmentMods for Nothing.
        Return True
    End Function

    '
    ' Получение данных по модификаторам по умолчанию
    '
    Private Function GetEquipmentModsDefaults() As xml_node
        Dim rules As New xml_rules("resources")
        rules.Collector = {"", "effects"}
        Dim n = parse_xml_data(My.Resources.equipmentmods_defaults, rules, Nothing)
        ' An empty parse leaves the defaults as Nothing, which later makes GetEquipmentModsList
        ' return Nothing.
        If n Is Nothing OrElse n.Count = 0 Then Return Nothing

        Return n(1)
    End Function

    '
    ' Получение списка модификаторов оборудования. Если есть объект mask - то применяет фильтрацию
    '
    ' 08.08.2024 - добавлено отображение модификаций в группах с учетом значений по умолчанию
    '
    Public Function GetEquipmentModsList(Optional mask As String = Nothing, Optional mGroupsState As Collection = Nothing) As Collection
        ' Nothing here means loading failed or produced no defaults.
        If EquipmentMods Is Nothing Or EquipmentMods_Defaults Is Nothing Then Return Nothing

        ' Запуск таймера
        Dim sw As New Stopwatch
        sw.Start()

        ' Объект результата
        Dim res As New Collection

        ' Получаем данные по группам и их значениям по умолчанию
        Dim groups As New SortedList(Of String, uiGROUP)
        ' One sorted effect list per group id, filled in the first pass and consumed in the
        ' second.
        Dim modGroups As New Collection

        ' Синхронизация доступа
        SyncLock mEquipmentsLock

            ' Перебор значений по умолчанию
            For Each xmlEffectGroup As xml_node In EquipmentMods_Defaults.Nodes

                Dim modGroupId As String = xmlEffectGroup("id")
                Dim state As Boolean = True

                ' Проверяем, имеется ли сохранённое состояние для группы
                If Not mGroupsState Is Nothing Then
                    ' mGroupsState entries are read late-bound through .state. A group without a
                    ' saved entry starts expanded.
                    If mGroupsState.Contains(modGroupId) Then state = mGroupsState(modGroupId).state
                End If

                ' Создание объекта элемента списка
                Dim grp As New uiGROUP(modGroupId, state, xmlEffectGroup, Nothing)

                ' Добавление его в набор данных
                groups.Add(Languages.GetText(xmlEffectGroup("index").ToString & "_" & modGroupId), grp)

                ' Создаём новый список для разворота в дальнейшем
                Dim subgroups As New SortedList(Of String, uiGROUP)

                ' Перебор значений по умолчанию в группе, формирование под-групп
                For Each xmlEffect As xml_node In xmlEffectGroup.Nodes

                    Dim modGroupEffectId As String = xmlEffect("id")
                    state = True

                    ' Проверяем, имеется ли сохранённое состояние для группы
                    If Not mGroupsState Is Nothing Then
                        If mGroupsState.Contains(modGroupEffectId) Then state = mGroupsState(modGroupEffectId).state
                    End If

                    ' Создание объекта элемента списка
                    grp = New uiGROUP(modGroupEffectId, state, xmlEffect, Nothing)

                    ' Добавление его в набор данных
                    If Not modGroups.Contains(modGroupId) Then modGroups.Add(New SortedList(Of String, uiGROUP), modGroupId)
                    ' Effects sort by the string "index_id", so "10_x" comes before "2_x". A
                    ' repeated index and id pair throws.
                    modGroups(modGroupId).Add(xmlEffect("index").ToString & "_" & modGroupEffectId, grp)

                Next

            Next

            ' Перебор групп
            For Each grp As KeyValuePair(Of String, uiGROUP) In groups
                Dim xmlGroup As xml_node = grp.Value.Tag
                ' Indexing a Collection by a missing key throws, so every default group must hold
                ' at least one effect node to get an entry in modGroups.
                Dim modsEffects As SortedList(Of String, uiGROUP) = modGroups(grp.Value.Id)

                ' Перебор эффектов
                For Each grp_eff As KeyValuePair(Of String, uiGROUP) In modsEffects
                    Dim xmlEffect As xml_node = grp_eff.Value.Tag

                    ' Перебор значений
                    Dim effects As New SortedList(Of String, xml_node)
                    ' Catalogue groups are matched by element name against the group id, then
                    ' entries by element name against the effect id.
                    For Each xml_equip_g As xml_node In EquipmentMods.Nodes

                        ' Если значение принадлежит текущей группе - извлекаем его
                        If xml_equip_g.Name = xmlGroup("id") Then

                            For Each xml_equip As xml_node In xml_equip_g.Nodes

                                ' Извлекаем объекты, которые влияют на значение
                                If xml_equip.Name = xmlEffect("id") Then

                                    ' Берём данные ware для получения имени, данные собираются локально в
                                    ' объекте xml_equip
                                    Dim ware As xml_node = module_ware.Wares(CType(xml_equip("ware"), Object))

                                    ' Вытаскиваем имя модификатора
                                    Dim tRef As String = xml_equip("ware")
                                    ' The display name is written into the shared catalogue node.
                                    ' GetShipModificationParams copies "name" from this node, so
                                    ' it is only set after this list has been built at least once.
                                    xml_equip("name") = Languages.GetText(ware("shortname"))
                                    If xml_equip("name") Is Nothing Then
                                        Dim tName As String = Languages.GetText(ware("name"))
                                        ' Drops everything from the first bracket. For example,
                                        ' "Shield Mod (Mk1)" becomes "Shield Mod".
                                        If tName.Contains("(") Then tName = tName.Split("(")(0).Trim
                                        xml_equip("name") = tName
                                    End If

                                    ' Сортировка по наименованию назначения
                                    If uiSORT_METHOD = eSORT_METHOD.Status Then
                                        ' With status sorting the key becomes quality, name and
                                        ' ware, so an entry of quality 1 sorts before quality 2
                                        ' and equal qualities sort by name. Otherwise entries sort
                                        ' by ware id.
                                        tRef = xml_equip("quality").ToString & "_" & xml_equip("name") & "_" & xml_equip("ware")
                                    End If

                                    ' SortedList.Add throws on a duplicate key, so a ware may
                                    ' appear only once per effect, and under status sorting the
                                    ' quality, name and ware combination must be unique.
                                    effects.Add(tRef, xml_equip)
                                End If
                            Next
                        End If
                    Next

                    ' Если есть что показывать - делаем это, если нет - пропускаем
                    If effects.Count > 0 Then

                        For Each pair As KeyValuePair(Of String, xml_node) In effects
                            Dim xml_effect As xml_node = pair.Value

                            ' Проверка - если не попадает под фильтр - пропускаем
                            If Not main.CheckFilterMask(mask,
                                                        xml_effect,
                                                        Languages.GetText(xml_effect("name"))) Then
                                Continue For
                            End If

                            ' Добавляем в список
                            grp_eff.Value.Items.Add(pair.Value, pair.Value("ware"))

                        Next

                    End If

                    ' Если есть что показывать в списке - делаем это
                    If grp_eff.Value.Items.Count > 0 Then
                        ' A subgroup is kept only if at least one entry passed the filter, and a
                        ' group only if it has such a subgroup.
                        grp.Value.Items.Add(grp_eff.Value, grp_eff.Value.Id)
                    End If

                Next

                ' Добавляем только если в ней есть подгруппы
                If grp.Value.Items.Count > 0 Then res.Add(grp.Value, grp.Value.Id)

            Next

        End SyncLock

        ' Проверяем количество найденного - если ничего не найдено - возвращаем Nothing
        If res.Count = 0 Then res = Nothing

        ' Возведение в готовность
        sw.Stop()

        Return res
    End Function

    '
    ' Получение данных о модификации по определённому идентификатору
    '
    Public Function GetEquipmentMod(id As String) As xml_node
        If id Is Nothing OrElse id.Length = 0 Then Return Nothing

        ' Синхронизация доступа
        SyncLock mEquipmentsLock
            For Each group As xml_node In EquipmentMods.Nodes
                For Each xml_equip As xml_node In group.Nodes
                    ' The first group containing this ware wins when a ware appears in several
                    ' groups.
                    If xml_equip("ware") = id Then Return xml_equip
                Next
            Next
            Return Nothing
        End SyncLock
    End Function

    '
    ' Получение данных по эффекту
    '
    Public Function GetEquipmentModEffect(id As String) As xml_node
        If id Is Nothing OrElse id.Length = 0 Then Return Nothing

        ' Синхронизация доступа
        SyncLock mEquipmentsLock
            For Each xml_effect_group As xml_node In EquipmentMods_Defaults.Nodes
                ' Effect ids are searched across all default groups, and the first group holding
                ' the id wins.
                If xml_effect_group.Nodes.Contains(id) Then
                    Return xml_effect_group.Nodes(id)
                End If
            Next
            Return Nothing
        End SyncLock
    End Function

    '
    ' Возвращает значение эффекта (само значение) и цвет эффекта
    '
    Public Function GetEquipmentModEffectParams(effectId As String, value As Single, Optional uiColors As Boolean = True)
        Dim effect = GetEquipmentModEffect(effectId)

        Dim negative As Boolean = effect("negative")      ' Ухудшающий эффект
        Dim absolute As Boolean = effect("absolute")      ' Абсолютные значения
        Dim noncalc As Boolean = effect("noncalc")      ' Значения без процентов

        Dim res As String = Nothing
        Dim resColor As Color = Color.Green
        ' uiColors False selects the alternate palette. The same switch applies to every colour
        ' below.
        If uiColors = False Then resColor = Color.LimeGreen

        ' For ordinary effects the value is a multiplier around 1: 1.15 is shown as a 15% rise and
        ' 0.8 as a 20% drop. An absolute value is shown as is, and a noncalc value is already the
        ' fraction, so 0.05 shows as 5%.
        If value > 1 OrElse (value = 1 AndAlso (absolute OrElse noncalc)) Then

            ' Если формула абсолютная значит меняем значение на абсолютное
            If absolute Then
                res = "+" + value.ToString()

                ' Если значение в процентах - значит присваиваем абсолютное
            ElseIf noncalc Then
                If value < 0 Then
                    res = Format(value, "###.#0%").Trim()
                Else
                    res = "+" + Format(value, "###.#0%").Trim()
                End If

                ' Если значение в значений - значит присваиваем значение + (минус значение в формуле)
            Else
                res = "+" + Format(value - 1, "###.#0%").Trim()
            End If

            ' Если это ухудшающий эффект - меняем значения
            If negative Then
                resColor = Color.DarkRed
                If uiColors = False Then resColor = Color.Red
            End If

            ' Если это no calc - цвет зависит только от типа эффекта
            If noncalc Then
                If negative Then
                    resColor = Color.DarkRed
                    If uiColors = False Then resColor = Color.Red
                Else
                    resColor = Color.Green
                    If uiColors = False Then resColor = Color.LimeGreen
                End If
            End If

        ElseIf value < 1 Then

            ' Если формула абсолютная значит меняем значение на абсолютное
            If absolute Then
                res = If(value < 0, "", "+") + value.ToString()

                ' Если значение в процентах - значит присваиваем абсолютное
            ElseIf noncalc Then
                If value < 0 Then
                    res = Format(value, "###.#0%").Trim()
                Else
                    res = "+" + Format(value, "###.#0%").Trim()
                End If

                ' Если значение в значений - значит присваиваем - (минус значение в формуле)
            Else
                res = "-" + Format(1 - value, "###.#0%").Trim()
            End If

            ' Если это положительный эффект - меняем значения
            If negative = False Then
                resColor = Color.DarkRed
                If uiColors = False Then resColor = Color.Red
            End If

            ' Если это no calc - цвет зависит только от типа эффекта
            If noncalc Then
                If negative Then
                    resColor = Color.DarkRed
                    If uiColors = False Then resColor = Color.Red
                Else
                    resColor = Color.Green
                    If uiColors = False Then resColor = Color.LimeGreen
                End If
            End If

        Else

            ' Обнулённое значение
            resColor = Color.Black
            If uiColors = False Then resColor = Color.WhiteSmoke
            res = "0"

        End If

        ' Returns an untyped array: index 0 is the text and index 1 is the Color.
        Return {res, resColor}
    End Function

    '
    ' Получение данных по модификации, которые предназначены для показа пользователю (UI)
    '
    ' 31.07.2024 - добавлен статус элементов списка
    '
    Public Function GetEquipmentModVisibleData(equipMod As xml_node, Optional uiColors As Boolean = True)
        Dim nameColor As Color = Color.Black
        Dim typeName As String = ""
        Dim mkName As String = ""
        Dim statName As String = ""

        If equipMod Is Nothing OrElse equipMod("quality") Is Nothing Then
            Return {nameColor, typeName, mkName, statName}
        End If

        Select Case equipMod("quality")

            Case 1

                typeName = "{20110,1001}" ' Стандарт
                mkName = "{20111,101}" ' Мк1
                If uiColors Then nameColor = Color.Green Else nameColor = Color.LimeGreen
                statName = "{20110,1002}"

            Case 2

                typeName = "{20110,1101}" ' Модифицированый
                mkName = "{20111,201}" ' Мк2
                If uiColors Then nameColor = Color.Blue Else nameColor = Color.Blue
                statName = "{20110,1102}"

            Case 3

                typeName = "{20110,1201}" ' Элитный
                mkName = "{20111,301}" ' Мк3
                If uiColors Then nameColor = Color.MediumOrchid Else nameColor = Color.MediumOrchid
                statName = "{20110,1202}"

        End Select

        ' The order is colour, type, mark, status. GetShipModificationParams reads these by index,
        ' so the order must not change. A quality outside 1 to 3 gives black and empty strings.
        Return {nameColor, typeName, mkName, statName}
    End Function

    '
    ' Получение объекта с данными о модификаторе корабля
    '
    Public Function GetShipModificationParams(modification As xml_node, Optional groupId As String = Nothing, Optional uiColors As Boolean = True) As xml_node
        If EquipmentMods Is Nothing Or modification Is Nothing Then Return Nothing

        ' By default the modification's own element name is used as the catalogue group.
        If groupId Is Nothing Then groupId = modification.Name

        ' Синхронизация доступа
        SyncLock mEquipmentsLock

            Dim res As xml_node = Nothing

            If EquipmentMods(groupId) IsNot Nothing Then

                ' Первая группа - ищем модификацию
                Dim modEquipment As xml_node = Nothing
                For Each xml_equip As xml_node In EquipmentMods(groupId).Nodes
                    ' The first catalogue entry with the same ware wins. If there is none, the
                    ' result stays Nothing.
                    If xml_equip("ware") = modification("ware") Then
                        modEquipment = xml_equip
                        Exit For
                    End If
                Next

                ' Если модификация найдена
                If modEquipment IsNot Nothing Then

                    ' Данные по типу и модификации
                    Dim usVisibleData = GetEquipmentModVisibleData(modEquipment, uiColors)

                    ' Создание объекта
                    res = modification.Clone(True, True)
                    res("name") = modEquipment("name")
                    res("mkName") = usVisibleData(2)
                    res("nameColor") = usVisibleData(0)
                    res("typeName") = usVisibleData(1)
                    res("quality") = modEquipment("quality")

                    For Each attr As xml_attribute In modification.Attributes

                        If EquipmentMods_Defaults.Nodes.Contains(groupId) Then

                            Dim xmlEffectGroup As xml_node = EquipmentMods_Defaults.Nodes(groupId)

                            ' Данные о принадлежности к группе
                            If xmlEffectGroup.Nodes.Contains(attr.Name) Then

                                res("group") = xmlEffectGroup("name")
                                res("groupIndex") = xmlEffectGroup("index")

                                If xmlEffectGroup.Nodes.Contains(attr.Name) Then

                                    ' Добавление данного объекта в хвост
                                    Dim eValue = GetEquipmentModEffectParams(attr.Name, CType(attr.Value, Single), uiColors)
                                    Dim eNode As New xml_node("effect")
                                    eNode("name") = xmlEffectGroup.Nodes(attr.Name)("name")
                                    eNode("value") = attr.Value
                                    eNode("data") = eValue(0).ToString()
                                    eNode("valueColor") = eValue(1)

                                    ' Catalogue entries are named by their effect id, so this
                                    ' marks the effect the mod is primarily for.
                                    If attr.Name = modEquipment.Name Then
                                        eNode("mainEffect") = 1
                                    End If

                                    ' Effects are keyed by attribute name and follow the attribute
                                    ' order of the modification.
                                    res.Nodes.Add(eNode, attr.Name)

                                End If

                            End If
                        End If
                    Next

                End If

            End If

            Return res

        End SyncLock
    End Function

End Module
