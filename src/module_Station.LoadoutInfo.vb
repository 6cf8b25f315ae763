' Builds and caches a per-station weapons summary under the station's analyzer.loadout node, and
' rebuilds it only when that node is missing or was built for another interface language. The
' rebuild walks the station's connection nodes and asks GetBuildmoduleLoadoutInfo for each one's
' loadout, passing the ammunition tags from GetStationAmmunitionTags. It merges their weapon
' groups, per-group statistics and tooltip warnings into one tree. It then reorders groups and
' lines, derives an overall status sign and tooltip lines, and refreshes calculator.equipments
' with counts and missile capacity. A second helper finds the weapon group that holds a line bound
' to a given connection, holding mSyncLock while it searches.
Partial Module module_Station

    ''' <summary>
    ''' Загружает в узел loadout информацию о текущих вооружений базы, её структуру (дерево)
    ''' </summary>
    ''' <param name="station">Текщая база</param>
    ''' <returns>Сформированный узер analyzer.loadout</returns>
    Public Function GetStationLoadoutInfo(station As xml_node) As xml_node
        ' A null station yields Nothing, and no analyzer nodes are created.
        If station Is Nothing Then Return Nothing
        ' The cached tree is returned untouched unless it is missing or its language differs,
        ' because captions inside it are localized text fetched at build time.
        If station("analyzer.loadout") Is Nothing Or
            Not (station("analyzer.loadout.language") = Languages.Current) Then
            ' The path is created step by step so that the CType below always finds a node to
            ' fill.
            If station("analyzer") Is Nothing Then station.Nodes.add(New xml_node("analyzer"))
            If station("analyzer.loadout") Is Nothing Then station("analyzer").Nodes.add(New xml_node("loadout"))

            ' GetStationAmmunitionTags fills missiles, and missileslots sums ammunition_capacity
            ' over all modules; that sum decides at the end whether any missile nodes are
            ' produced.
            Dim missiles As New Collection, missileslots As Integer = 0
            Dim missiletags = GetStationAmmunitionTags(station, missiles)
            ' Сформируем узер
            Dim Loadout = CType(station("analyzer.loadout"), xml_node)
            ' Clearing both attributes and children makes each rebuild start from empty, so the
            ' counters summed below do not add onto the previous build.
            Loadout.Attributes.Clear()
            Loadout.Nodes.Clear()
            Loadout("sign") = uiSTYLES_STATE_ICON.MilitaryNone
            Loadout("language") = Languages.Current
            ' statistics is built locally and attached to Loadout only when it has entries, but it
            ' is still read later for the equipment counts.
            Dim statistics As New xml_node("statistics")

            Dim Exclamation = New ToolTipInfoString
            ' Warnings are keyed by Ref(0) & "_" & Ref(1), so equal warnings from different
            ' modules collapse into one entry whose Tag holds the combined count; the SortedList
            ' also fixes their display order by key.
            Dim Exclamations As New SortedList(Of String, ToolTipInfoString)
            ' Пробегаем по каждой связи постройки с базой
            ' чтобы собрать общее оружие
            If station("connections") IsNot Nothing Then
                For Each bcnode As xml_node In station("connections").Nodes
                    ' A connection that yields no loadout is skipped entirely.
                    Dim bcloadout As xml_node = GetBuildmoduleLoadoutInfo(bcnode, Nothing, missiletags)
                    If bcloadout Is Nothing Then Continue For
                    Dim bcStatistics As xml_node = bcloadout("statistics")
                    Dim bcMilitaryInfo As xml_node = bcloadout("militaryinfo")
                    ' Пробегаем каждую статистику боевой информации постройки
                    ' собираем информацию об общей статистики
                    If bcStatistics IsNot Nothing Then
                        For Each military As xml_node In bcStatistics.Nodes
                            ' Statistics from different modules that map to the same connection ID
                            ' share one group, and the first occurrence supplies its name and
                            ' index.
                            Dim id As String = GetMilitaryConnectionID(military("tags"))
                            Dim mGroup As xml_node = Nothing
                            If statistics.Nodes.Contains(id) Then
                                mGroup = statistics.Nodes(id)
                            Else
                                mGroup = New xml_node(military("name"))
                                mGroup("id") = id
                                mGroup("name") = military("name")
                                mGroup("index") = military("index")
                                statistics.Nodes.add(mGroup, id)
                            End If
                            ' Example: modules reporting max 4 with amount 3 and max 2 with amount
                            ' 2 for the same ID give max 6 and amount 5.
                            mGroup("max") += military("max")
                            mGroup("amount") += military("amount")
                        Next
                    End If
                    ' Мы не собираем ячейки в отдельную категорию т.к 
                    ' каждая база может иметь свои собственные типы вооружений
                    ' Пробегаем по каждой связи менеджера вооружения постройки
                    ' собираем информацию о вспомогательных средствах
                    ' убираем различия между одинаковыми группами и собираем атрибуты
                    If bcMilitaryInfo IsNot Nothing AndAlso bcMilitaryInfo.Nodes.count > 0 Then
                        ' Собираем общую ёмкость ракет на базе
                        If bcMilitaryInfo("ammunition_capacity") IsNot Nothing Then missileslots += bcMilitaryInfo("ammunition_capacity")
                        ' Groups from different modules are matched by node name.
                        For Each negroup As xml_node In bcMilitaryInfo.Nodes
                            ' Такая группа уже есть
                            If Loadout.Nodes.Contains(negroup.Name) Then
                                ' For an already known group, the incoming attributes and lines
                                ' are folded into the existing one.
                                Dim lgroup As xml_node = Loadout.Nodes(negroup.Name)
                                For Each xAttr As xml_attribute In negroup.Attributes
                                    Select Case xAttr.Name
                                        ' Destroyed is always taken, while Wrecked and
                                        ' AmmunitionOut only replace a sign that compares lower,
                                        ' so escalation follows the numeric order of the
                                        ' uiSTYLES_STATE_ICON values.
                                        Case "sign"
                                            Select Case xAttr.Value
                                                Case Is = uiSTYLES_STATE_ICON.MilitaryDestroyed
                                                    Loadout("sign") = uiSTYLES_STATE_ICON.MilitaryDestroyed
                                                Case uiSTYLES_STATE_ICON.MilitaryWrecked
                                                    If Loadout("sign") < uiSTYLES_STATE_ICON.MilitaryWrecked Then
                                                        Loadout("sign") = uiSTYLES_STATE_ICON.MilitaryWrecked
                                                    End If
                                                Case uiSTYLES_STATE_ICON.MilitaryAmmunitionOut
                                                    If Loadout("sign") < uiSTYLES_STATE_ICON.MilitaryAmmunitionOut Then
                                                        Loadout("sign") = uiSTYLES_STATE_ICON.MilitaryAmmunitionOut
                                                    End If
                                            End Select
                                        Case "exclamations"
                                            ' Each item is a ToolTipInfoString, and a Nothing item
                                            ' becomes an empty one. For a repeated key the Tag
                                            ' counts are added (Tags 2 and 3 give 5), and the
                                            ' caption is rebuilt from the total and Ref(1).
                                            For Each item In CType(xAttr.Value, Collection)
                                                Dim tmp As ToolTipInfoString = If(item Is Nothing, New ToolTipInfoString, CType(item, ToolTipInfoString))
                                                Dim tmpkey As String = tmp.Ref(0) & "_" & tmp.Ref(1)
                                                If Exclamations.ContainsKey(tmpkey) Then
                                                    Dim exinfo = Exclamations(tmpkey)
                                                    exinfo.Tag = CInt(exinfo.Tag) + CInt(tmp.Tag)
                                                    exinfo.Caption = (exinfo.Tag + " × ") & tmp.Ref(1)
                                                    Exclamations(tmpkey) = exinfo
                                                Else
                                                    Exclamations.Add(tmpkey, tmp)
                                                End If
                                            Next
                                        ' index is overwritten rather than summed, so the last
                                        ' module seen sets the group's position.
                                        Case "index"
                                            lgroup(xAttr.Name) = xAttr.Value
                                        Case Else
                                            ' Any other numeric attribute is treated as a counter
                                            ' and summed; non-numeric ones keep the first module's
                                            ' value.
                                            If IsNumeric(xAttr.Value) Then
                                                lgroup(xAttr.Name) += xAttr.Value
                                            End If
                                    End Select
                                Next xAttr
                                For Each newgroup As xml_node In negroup.Nodes
                                    ' Lines are matched by macro: a repeated macro adds its amount
                                    ' and properly, and a new macro adds the line keyed by that
                                    ' macro.
                                    If lgroup.Nodes.Contains(newgroup("macro")) Then
                                        Dim macro As xml_node = lgroup.Nodes(newgroup("macro"))
                                        macro("amount") += newgroup("amount")
                                        macro("properly") += newgroup("properly")
                                    Else
                                        lgroup.Nodes.add(newgroup, newgroup("macro"))
                                    End If
                                Next newgroup
                            Else
                                ' A new group is stored with its attributes as delivered and keyed
                                ' by name, so later modules merge into it; here only sign and
                                ' exclamations are read.
                                Loadout.Nodes.add(negroup, negroup.Name)
                                For Each xAttr As xml_attribute In negroup.Attributes
                                    Select Case xAttr.Name
                                        Case "sign"
                                            Select Case xAttr.Value
                                                Case Is = uiSTYLES_STATE_ICON.MilitaryDestroyed
                                                    Loadout("sign") = uiSTYLES_STATE_ICON.MilitaryDestroyed
                                                Case uiSTYLES_STATE_ICON.MilitaryWrecked
                                                    If Loadout("sign") < uiSTYLES_STATE_ICON.MilitaryWrecked Then
                                                        Loadout("sign") = uiSTYLES_STATE_ICON.MilitaryWrecked
                                                    End If
                                                Case uiSTYLES_STATE_ICON.MilitaryAmmunitionOut
                                                    If Loadout("sign") < uiSTYLES_STATE_ICON.MilitaryAmmunitionOut Then
                                                        Loadout("sign") = uiSTYLES_STATE_ICON.MilitaryAmmunitionOut
                                                    End If
                                            End Select
                                        Case "exclamations"
                                            For Each item In CType(xAttr.Value, Collection)
                                                Dim tmp As ToolTipInfoString = If(item Is Nothing, New ToolTipInfoString, CType(item, ToolTipInfoString))
                                                Dim tmpkey As String = tmp.Ref(0) & "_" & tmp.Ref(1)
                                                If Exclamations.ContainsKey(tmpkey) Then
                                                    Dim exinfo = Exclamations(tmpkey)
                                                    exinfo.Tag = CInt(exinfo.Tag) + CInt(tmp.Tag)
                                                    exinfo.Caption = (exinfo.Tag + " × ") & tmp.Ref(1)
                                                    Exclamations(tmpkey) = exinfo
                                                Else
                                                    Exclamations.Add(tmpkey, tmp)
                                                End If
                                            Next
                                    End Select
                                Next xAttr
                            End If
                        Next negroup
                    End If
                Next bcnode

                ' Сортируем по индексу
                Dim sortedGroups As New SortedList(Of Integer, xml_node)
                ' Each group's lines are reordered first, and then the groups themselves are
                ' ordered by index.
                For Each group As xml_node In Loadout.Nodes
                    Dim sortedLines As New SortedList(Of String, xml_node)
                    For Each line As xml_node In group.Nodes
                        ' Sorted by type, then name; the macro keeps the key unique, as lines
                        ' with different macros may share type and name.
                        sortedLines.Add(line("type") & " " & line("name") & " " & line("macro"), line)
                    Next
                    ' Lines are re-added keyed by macro so that lookups by macro keep working.
                    group.Nodes.Clear()
                    ' Добавляем в отcортированном порядке
                    For Each item As KeyValuePair(Of String, xml_node) In sortedLines
                        Dim line = item.Value
                        group.Nodes.add(line, line("macro"))
                    Next item
                    ' Добавияем группу в отсортированном порядке
                    Dim indexstring As String = group("index")
                    ' indexstring is converted to an Integer key, so indexes 2 and 10 sort as 2
                    ' then 10. A group whose index repeats one already taken breaks into the
                    ' debugger and is left out of the rebuilt Loadout.
                    If sortedGroups.ContainsKey(indexstring) = False Then
                        sortedGroups.Add(indexstring, group)
                    Else
                        Debugger.Break()
                    End If
                Next group

                ' Очищаем и собираем вновь узер боевых единиц, но с учётом порядка индексов
                Loadout.Nodes.Clear()
                For Each group As KeyValuePair(Of Integer, xml_node) In sortedGroups
                    ' Groups are re-added without a key, in ascending index order.
                    Loadout.Nodes.add(group.Value)
                Next group

                ' Merged warnings are moved into a Collection in key order and stored on Loadout.
                If Exclamations.Count > 0 Then
                    Dim lExclamations As New Collection
                    For Each exc As KeyValuePair(Of String, ToolTipInfoString) In Exclamations
                        lExclamations.Add(exc.Value)
                    Next exc
                    Loadout("exclamations") = lExclamations
                End If
                ' The sign becomes OK only when nothing escalated it, at least one group exists
                ' and no warnings were collected.
                If Loadout("sign") = uiSTYLES_STATE_ICON.MilitaryNone AndAlso
                    Loadout.Nodes.Count > 0 AndAlso Loadout("exclamations") Is Nothing Then
                    Loadout("sign") = uiSTYLES_STATE_ICON.MilitaryOK
                End If
                If Loadout("exclamations") IsNot Nothing Then
                    Exclamation = New ToolTipInfoString
                    Exclamation.Caption = Languages.GetText("{1001,9413}:")
                    Exclamation.CaptionColor = Color.Black
                    Exclamation.IsGroupCaption = True
                    Exclamation.SignState = Loadout("sign")
                    ' Collection.Add with Before = 1 puts the warnings header first, and the
                    ' header carries the overall sign.
                    CType(Loadout("exclamations"), Collection).Add(Exclamation, Nothing, 1)
                End If
                ' Информация по статистики
                If Loadout("exclamations") Is Nothing Then Loadout("exclamations") = New Collection
                Dim lsysts As Collection = CType(Loadout("exclamations"), Collection)
                ' Собираем информацию об общем состоянии и диапазоне
                Exclamation = New ToolTipInfoString
                Exclamation.Caption = Languages.GetText("{1001,7935}:")
                Exclamation.CaptionColor = Color.Black
                Exclamation.IsGroupCaption = True
                Exclamation.SignState = uiSTYLES_STATE_ICON.Info
                ' With no statistics, the header carries a status text in place of the lines that
                ' would follow it.
                If statistics.Nodes.Count = 0 Then
                    Exclamation.Status = Languages.GetText("{1001,7936}")
                    Exclamation.StatusColor = Color.Black
                End If
                lsysts.Add(Exclamation)

                If statistics.Nodes.Count > 0 Then
                    Dim tempNodes As New SortedList(Of String, xml_node)
                    Dim statSign As Boolean = True
                    For Each node As xml_node In statistics.Nodes
                        ' The key is a string, so indexes sort as text: index 10 comes before
                        ' index 2. The nodes are re-added keyed by id for the equipment lookup
                        ' further down.
                        tempNodes.Add(node("index") & "_" & node("id"), node)
                    Next node
                    statistics.Nodes.Clear()
                    For Each node As KeyValuePair(Of String, xml_node) In tempNodes
                        Dim val As xml_node = node.Value
                        statistics.Nodes.add(val, val("id"))
                    Next node
                    ' Добавляем строки статистики групп в подсказку
                    For Each node As xml_node In statistics.Nodes
                        ' A missing amount, or an amount below max, marks the station as not fully
                        ' armed; a single such line is enough to demote the sign.
                        If node("amount") Is Nothing OrElse node("amount") < node("max") Then statSign = False
                        Exclamation = New ToolTipInfoString
                        Exclamation.Caption = node("name")
                        Exclamation.CaptionColor = Color.Black
                        Exclamation.IsGroupCaption = False
                        Exclamation.SignState = uiSTYLES_STATE_ICON.NONE
                        ' Shown as amount over max, for example 5 / 6.
                        Exclamation.Status = node("amount") & " / " & node("max")
                        Exclamation.StatusColor = Color.Black
                        lsysts.Add(Exclamation)
                    Next
                    ' Only MilitaryOK is demoted to MilitaryNone, so warning signs stay as they
                    ' are.
                    If statSign = False And Loadout("sign") = uiSTYLES_STATE_ICON.MilitaryOK Then
                        Loadout("sign") = uiSTYLES_STATE_ICON.MilitaryNone
                    End If
                    Loadout("statistics") = statistics
                Else
                    ' With no statistics the sign is cleared to NONE, whatever the groups had set.
                    Loadout("sign") = uiSTYLES_STATE_ICON.NONE
                End If
            End If
            ' Собираем для состояния связи базы
            ' Порядок элементов
            ' Собираем отображение всех элементов по порядку
            Dim cEquip As xml_node = station("calculator.equipments")
            If cEquip IsNot Nothing Then
                ' The old missiles entry is removed first so repeated rebuilds do not pile it up;
                ' it is added back below only when there is missile capacity.
                cEquip.RemoveSubNodes("missiles")
                ' Проставляем кол-во по вооружению
                If (statistics.Nodes.Count > 0) Then
                    For Each eqGroup As xml_node In cEquip.Nodes
                        ' An equipment group is updated only when a statistic's ID equals tags &
                        ' "." & id; it then receives that statistic's max as volume and its
                        ' amount.
                        Dim tmpID As String = eqGroup("tags") & "." & eqGroup("id")
                        If tmpID IsNot Nothing AndAlso statistics.Nodes.Contains(tmpID) Then
                            Dim node As xml_node = CType(statistics.Nodes(tmpID), xml_node)
                            Dim tmpAm As Integer = node("amount")
                            Dim tmpMax As Integer = node("max")
                            eqGroup("volume") = tmpMax
                            eqGroup("amount") = tmpAm
                        End If
                    Next eqGroup
                End If
            End If

            ' Missile data is produced only when some module reported ammunition_capacity.
            If missileslots > 0 Then
                ' The Umissiles summary also needs at least one collected missile, which the
                ' equipment entry below does not.
                If missiles.Count > 0 Then
                    Dim Umissiles As New xml_node("missiles")
                    Umissiles("name") = Languages.GetText("{1001,2800}") ' Ракеты
                    Umissiles("capacity") = missileslots
                    Umissiles("amount") = 0
                    Umissiles("properly") = 0
                    For Each item As xml_node In missiles
                        Umissiles("amount") += item("amount")
                        Umissiles("properly") += item("properly")
                    Next item
                    ' Какой-то ущербный вариант, но для обработки галерей позволим
                    If Umissiles("amount") < Umissiles("properly") Then Umissiles("amount") = Umissiles("properly")
                    Umissiles.Nodes = missiles
                    ' It is added after the sorting pass, so it is not reordered, and it is placed
                    ' by the position argument 1 rather than by a key.
                    Loadout.Nodes.add(Umissiles, , 1)
                End If
                ' Добавляем к загрузке ракет, если они вообще могут быть на базе
                If cEquip IsNot Nothing Then
                    ' This entry keeps localization keys unresolved, unlike the Umissiles name,
                    ' and its volume is the total slot count.
                    Dim xru As New xml_node("missiles")
                    xru("id") = "missiles"
                    xru("name") = "{1001,9061}" ' Турельные ячейки ракет
                    xru("shortname") = "{1001,1304}" ' Ракеты
                    xru("index") = 1
                    xru("amount") = 1
                    xru("volume") = missileslots
                    cEquip.Nodes.add(xru, "missiles")
                End If
            End If
        End If
        ' The same node is returned whether it was reused from the cache or rebuilt.
        Return CType(station("analyzer.loadout"), xml_node)
    End Function

    ''' <summary>
    ''' Returns the first group, in Nodes order, that holds a line whose connection attribute equals
    ''' the argument. It returns Nothing when no line matches or either argument is Nothing.
    ''' </summary>
    Private Function GetMilitaryGroupByConnnection(groups As xml_node, connection As String) As xml_node
        If (groups Is Nothing) Or (connection Is Nothing) Then Return Nothing
        Dim result As xml_node = Nothing
        SyncLock mSyncLock
            For Each group As xml_node In groups.Nodes
                For Each line As xml_node In group.Nodes
                    If line("connection") = connection Then
                        result = group
                        ' Exit For leaves only the inner loop, so the check below is what ends the
                        ' outer one.
                        Exit For
                    End If
                Next line
                If result IsNot Nothing Then
                    Exit For
                End If
            Next group
        End SyncLock
        Return result
    End Function

End Module
