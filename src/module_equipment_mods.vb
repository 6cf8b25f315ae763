Module module_equipment_mods

    Public EquipmentMods As xml_node = Nothing
    Public EquipmentMods_Defaults As xml_node = Nothing
    Private mEquipmentsLock As New Object

    ''' <summary>
    ''' Fills both shared roots. The defaults are loaded first and separately, so a failure reading
    ''' the library still leaves them loaded. Any exception clears both roots to Nothing. The
    ''' function returns True even in that case, so callers must test the roots for Nothing rather
    ''' than trust the result.
    ''' </summary>
    Function load_EquipmentMods() As Boolean
        Try
            'load equipment mods defaults
            EquipmentMods_Defaults = GetEquipmentModsDefaults()

            '-----------------------------------------------------
            'load equipment modifications
            Dim xmlRules = New xml_rules("equipmentmods")
            ' The group names passed as Collector are the four child groups that the code below
            ' reads back by name: weapon, engine, ship and shield.
            Dim groups As IList(Of String) = {"", "weapon", "engine", "ship", "shield"}
            xmlRules.Collector = groups
            ' Element 1 of the parse result is taken as the library root. Its children are the
            ' named group nodes.
            EquipmentMods = parse_xml_data(data_GetData(data_GetDataFile("libraries\equipmentmods"), True), xmlRules, Nothing)(1)

            Dim collection As Collection
            ' Each group's node collection goes through Extensions_Add_Diffs for its own path and is then
            ' assigned back, so the group node holds the collection after that call.
            collection = EquipmentMods("weapon").Nodes
            Extensions_Add_Diffs(collection, "/equipmentmods/weapon", "libraries\equipmentmods", groups, False, False, "id", Nothing, 2, Nothing, Nothing)
            EquipmentMods("weapon").Nodes = collection

            collection = EquipmentMods("engine").Nodes
            Extensions_Add_Diffs(collection, "/equipmentmods/engine", "libraries\equipmentmods", groups, False, False, "id", Nothing, 2, Nothing, Nothing)
            EquipmentMods("engine").Nodes = collection

            collection = EquipmentMods("ship").Nodes
            Extensions_Add_Diffs(collection, "/equipmentmods/ship", "libraries\equipmentmods", groups, False, False, "id", Nothing, 2, Nothing, Nothing)
            EquipmentMods("ship").Nodes = collection

            collection = EquipmentMods("shield").Nodes
            Extensions_Add_Diffs(collection, "/equipmentmods/shield", "libraries\equipmentmods", groups, False, False, "id", Nothing, 2, Nothing, Nothing)
            EquipmentMods("shield").Nodes = collection

        Catch ex As Exception
            EquipmentMods = Nothing
            EquipmentMods_Defaults = Nothing
        End Try

        Return True

    End Function
    ''' <summary>
    ''' Reads the embedded defaults resource. The result is Nothing when parsing yields nothing.
    ''' Otherwise it is element 1, whose children are class nodes keyed by id, and each class node's
    ''' children are its effect definitions keyed by effect id.
    ''' </summary>
    Private Function GetEquipmentModsDefaults() As xml_node
        '----------------------------------------------------------------------------------
        'returns default equipment modification effects from resources
        '----------------------------------------------------------------------------------

        'load default equipmentMods library
        '----------------------------------------------------------------------------------
        Dim xmlRules = New xml_rules("resources")
        Dim groups As IList(Of String) = {"", "effects"}
        xmlRules.Collector = groups
        Dim res = parse_xml_data(My.Resources.equipmentmods_defaults, xmlRules, Nothing)
        If res Is Nothing OrElse res.Count = 0 Then Return Nothing
        Return CType(res(1), xml_node)

    End Function
    ''' <summary>
    ''' Builds a tree of class groups holding quality groups holding matching modification nodes. A
    ''' class or quality group with no item that passes the mask is left out, and the function
    ''' returns Nothing when nothing remains. Each call builds new uiGROUP objects, so results never
    ''' pile up across calls.
    ''' </summary>
    Function GetEquipmentModsList(Optional mask As String = Nothing, Optional mGroupsState As Collection = Nothing) As Collection
        '--------------------------------------------------------------------------------
        'returns defined equipments list (libraries\equipmentmods)
        '   grouped by modification class and quality
        '   returned collection of uiGROUP (class groups containing quality groups)
        '   uiGROUP.item contains modification xml_node
        '--------------------------------------------------------------------------------

        If EquipmentMods Is Nothing Or EquipmentMods_Defaults Is Nothing Then Return Nothing

        Dim timer As New Stopwatch()
        timer.Start()

        Dim equipmentsLists As New Collection
        ' Keys are localized "index_id" texts, so classes come out sorted by that translated
        ' string. SortedList.Add throws if two classes produce the same text.
        Dim customGroups As New SortedList(Of String, uiGROUP) 'own class+qualities
        ' Maps a class id to a SortedList of its quality groups, keyed by "index_qualityId".
        Dim classGroups As New Collection 'own quality

        '--------------------------------------------------------------------------------
        SyncLock mEquipmentsLock
            '--------------------------------------------------------------------------------

            'classes
            For Each eqClass As xml_node In EquipmentMods_Defaults.Nodes

                Dim classId As String = eqClass("id")
                Dim state As Boolean = True
                ' Takes the previous state value from mGroupsState for a group with the same id.
                ' Groups that are not found there start as True.
                If mGroupsState IsNot Nothing AndAlso mGroupsState.Contains(classId) Then state = mGroupsState.Item(classId).state
                Dim equipClass As New uiGROUP(classId, state, eqClass, Nothing)
                customGroups.Add(Languages.GetText(eqClass("index").ToString & "_" & classId), equipClass)

                'quality
                Dim qualityGroups As New SortedList(Of String, uiGROUP)
                For Each eqQuality As xml_node In eqClass.Nodes

                    Dim qualityId As String = eqQuality("id")
                    state = True
                    If mGroupsState IsNot Nothing AndAlso mGroupsState.Contains(qualityId) Then state = mGroupsState.Item(qualityId).state
                    Dim equipQuality As New uiGROUP(qualityId, state, eqQuality, Nothing)
                    If Not classGroups.Contains(classId) Then
                        classGroups.Add(New SortedList(Of String, uiGROUP), classId)
                    End If
                    classGroups.Item(classId).Add(eqQuality("index").ToString & "_" & qualityId, equipQuality)

                Next

            Next

            ' Walks classes in sorted order and fills each quality group with the modifications
            ' whose group node name equals the class id and whose item node name equals the
            ' quality id.
            For Each eqClass As KeyValuePair(Of String, uiGROUP) In customGroups

                Dim groupTag As xml_node = eqClass.Value.Tag
                Dim itemsGroup As SortedList(Of String, uiGROUP) = classGroups.Item(eqClass.Value.Id)

                For Each eqQuality As KeyValuePair(Of String, uiGROUP) In itemsGroup

                    Dim itemTag As xml_node = eqQuality.Value.Tag
                    Dim itemsModifications As New SortedList(Of String, xml_node)

                    'load equipment modifications by ware group
                    For Each eqGroupNode As xml_node In EquipmentMods.Nodes
                        If eqGroupNode.Name = groupTag("id") Then

                            'process items by quality
                            For Each eqItemNode As xml_node In eqGroupNode.Nodes
                                If eqItemNode.Name = itemTag("id") Then

                                    'get ware group index
                                    Dim wareGroup As xml_node = module_ware.Wares(eqItemNode("ware"))
                                    Dim itemKey As String = eqItemNode("ware")

                                    'set name for ware attached to modification
                                    eqItemNode("name") = Languages.GetText(wareGroup("shortname"))
                                    If eqItemNode("name") Is Nothing Then
                                        Dim wareName = Languages.GetText(wareGroup("name"))
                                        If wareName.Contains("(") Then
                                            wareName = wareName.Split("(")(0).Trim
                                        End If
                                        eqItemNode("name") = wareName
                                    End If

                                    'set sorted item key
                                    If uiSORT_METHOD = uiSortMethods.Name Then
                                        ' With sort method Name the key is "quality_name_ware", for
                                        ' example "2_Name_wareid", so items sort by quality and
                                        ' then name. Otherwise items sort by ware id alone. A
                                        ' duplicate key makes Add throw.
                                        itemKey = eqItemNode("quality").ToString & "_" & eqItemNode("name") & "_" & eqItemNode("ware")
                                    End If

                                    itemsModifications.Add(itemKey, eqItemNode)

                                End If
                            Next

                        End If
                    Next

                    If itemsModifications.Count > 0 Then

                        For Each item As KeyValuePair(Of String, xml_node) In itemsModifications

                            Dim itemNode As xml_node = item.Value
                            ' Only items that pass the text mask are added. They are keyed by ware
                            ' id inside the quality group.
                            If CheckFilterMask(mask, itemNode, Languages.GetText(itemNode("name"))) Then
                                eqQuality.Value.Items.Add(item.Value, item.Value("ware"))
                            End If

                        Next

                    End If

                    If eqQuality.Value.Items.Count > 0 Then
                        eqClass.Value.Items.Add(eqQuality.Value, eqQuality.Value.Id)
                    End If

                Next

                If eqClass.Value.Items.Count > 0 Then
                    equipmentsLists.Add(eqClass.Value, eqClass.Value.Id)
                End If

            Next

        End SyncLock

        ' An empty result is reported as Nothing, the same as when the roots are not loaded.
        If equipmentsLists.Count = 0 Then equipmentsLists = Nothing

        timer.Stop()

        Return equipmentsLists

    End Function

    ''' <summary>
    ''' Returns the first modification, in group order and then item order, whose ware attribute
    ''' equals id. Empty or Nothing ids give Nothing without a search.
    ''' </summary>
    Public Function GetEquipmentMod(id As String) As xml_node
        '-----------------------------------------------------------------------------
        'return equipment modifications root node
        '-----------------------------------------------------------------------------

        If id Is Nothing OrElse id.Length = 0 Then Return Nothing

        SyncLock mEquipmentsLock
            If EquipmentMods Is Nothing Then Return Nothing
            For Each equipGroup As xml_node In EquipmentMods.Nodes
                For Each equip As xml_node In equipGroup.Nodes
                    If equip("ware") = id Then Return equip
                Next
            Next
        End SyncLock

        'not found
        Return Nothing

    End Function
    ''' <summary>
    ''' Searches each defaults class for an effect with this id and returns the definition from the
    ''' first class that has one.
    ''' </summary>
    Public Function GetEquipmentModEffect(id As String) As xml_node
        '-----------------------------------------------------------------------------
        'return equipment modifications effect definition
        '-----------------------------------------------------------------------------

        If id Is Nothing OrElse id.Length = 0 Then Return Nothing

        SyncLock mEquipmentsLock
            For Each effect As xml_node In EquipmentMods_Defaults.Nodes
                If effect.Nodes.Contains(id) Then Return effect.Nodes.Item(id)
            Next
        End SyncLock

        Return Nothing

    End Function
    ''' <summary>
    ''' Turns a raw factor into signed percent text and a colour. Multiplicative effects show their
    ''' distance from 1: 1.2 gives "+20.00%" and 0.95 gives "-5.00%". Green means the change is
    ''' good. The negative flag means a rising value is bad, so 1.2 on a negative effect turns red.
    ''' uiColors False picks brighter shades (LimeGreen, Red, WhiteSmoke).
    ''' </summary>
    Public Function GetEquipmentModEffectParams(effectId As String, value As Single, Optional uiColors As Boolean = True) As Object
        '------------------------------------------------------------------------------
        'return effect calculated value and color (if uiColors=True - return uiColors, if false - visible (active) colors)
        'example: {"-5.00%"; Color.DarkRed} for weapon_damage_factor 0.95
        '------------------------------------------------------------------------------

        Dim effect As xml_node = GetEquipmentModEffect(effectId)

        ' These flags come from the effect definition's attributes. Absolute prints the raw value
        ' after its sign. Noncalc prints the value itself as a percent, signed by its own sign.
        Dim negative As Boolean = effect("negative")
        Dim absolute As Boolean = effect("absolute")
        Dim noncalc As Boolean = effect("noncalc")

        Dim fvalue As String = Nothing
        Dim fcolor As Color = Color.Green
        If uiColors = False Then fcolor = Color.LimeGreen

        'greater than 1 (1 itself only for absolute and noncalc)
        If value > 1 OrElse (value = 1 AndAlso (absolute OrElse noncalc)) Then
            If absolute Then
                fvalue = "+" & value.ToString
            Else
                If noncalc Then
                    If value < 0 Then
                        fvalue = Format(value, "###.#0%").Trim
                    Else
                        fvalue = "+" & Format(value, "###.#0%").Trim
                    End If
                Else
                    fvalue = "+" & Format(value - 1, "###.#0%").Trim
                End If
            End If

            If negative = True Then
                fcolor = Color.DarkRed
                If uiColors = False Then fcolor = Color.Red
            End If

            ' For noncalc effects the colour ignores the direction of the value and depends only
            ' on the negative flag.
            If noncalc = True Then
                If negative = True Then
                    fcolor = Color.DarkRed
                    If uiColors = False Then fcolor = Color.Red
                Else
                    fcolor = Color.Green
                    If uiColors = False Then fcolor = Color.LimeGreen
                End If
            End If

            'less 1
        ElseIf value < 1 Then
            If absolute Then
                fvalue = If(value < 0, "", "+") & value.ToString
            Else
                If noncalc Then
                    If value < 0 Then
                        fvalue = Format(value, "###.#0%").Trim
                    Else
                        fvalue = "+" & Format(value, "###.#0%").Trim
                    End If
                Else
                    fvalue = "-" & Format(1 - value, "###.#0%").Trim
                End If
            End If

            If negative = False Then
                fcolor = Color.DarkRed
                If uiColors = False Then fcolor = Color.Red
            End If

            If noncalc = True Then
                If negative = True Then
                    fcolor = Color.DarkRed
                    If uiColors = False Then fcolor = Color.Red
                Else
                    fcolor = Color.Green
                    If uiColors = False Then fcolor = Color.LimeGreen
                End If
            End If
            'no change or not a number
        Else
            fcolor = Color.Black
            If uiColors = False Then fcolor = Color.WhiteSmoke
            fvalue = "0"

        End If

        'return value + color
        Return New Object() {fvalue, fcolor}

    End Function
    ''' <summary>
    ''' Returns {colour, quality caption, type caption, mk caption}. Qualities 1 to 3 pick fixed
    ''' caption references and a quality colour. Any other quality leaves the captions empty and the
    ''' colour black. A "color" attribute on the node always wins over the quality colour.
    ''' </summary>
    Public Function GetEquipmentModVisibleData(equipMod As xml_node, Optional uiColors As Boolean = True) As Object
        '------------------------------------------------------------------------
        'return color, quality, type name and mk name
        '------------------------------------------------------------------------

        If equipMod Is Nothing Then Return Nothing

        'set colors
        Dim eq_color As Color = Color.Black
        If equipMod("color") IsNot Nothing Then eq_color = equipMod("color")

        'set visual states
        Dim q_camption As String = ""
        Dim t_camption As String = ""
        Dim n_camption As String = ""
        If equipMod IsNot Nothing AndAlso equipMod("quality") IsNot Nothing Then
            Select Case equipMod("quality")
                '-------------------------------------------------------------------------------------
                Case 1
                    q_camption = "{20110,1001}"
                    t_camption = "{20111,101}"
                    If uiColors Then eq_color = Color.Green Else eq_color = Color.LimeGreen
                    n_camption = "{20110,1002}" 'MK1
                '-------------------------------------------------------------------------------------
                Case 2
                    q_camption = "{20110,1101}"
                    t_camption = "{20111,201}"
                    If uiColors Then eq_color = Color.Blue Else eq_color = Color.Blue
                    n_camption = "{20110,1102}" 'Mk2
                '-------------------------------------------------------------------------------------
                Case 3
                    q_camption = "{20110,1201}"
                    t_camption = "{20111,301}"
                    If uiColors Then eq_color = Color.MediumOrchid Else eq_color = Color.MediumOrchid
                    n_camption = "{20110,1202}" 'Mk3
                    '-------------------------------------------------------------------------------------
            End Select

            ' Applied after the quality switch so that the node's own colour overrides the quality
            ' colour.
            If equipMod("color") IsNot Nothing Then eq_color = equipMod("color")

        End If

        Return New Object() {eq_color, q_camption, t_camption, n_camption}

    End Function
    ''' <summary>
    ''' Builds a display copy of an installed modification. It clones the node, fills in name,
    ''' colour and caption attributes from the matching library entry, and adds one "effect" child
    ''' for each attribute that is a known effect of the group. The result is Nothing when the group
    ''' or ware is not found.
    ''' </summary>
    Public Function GetShipModificationParams(modification As xml_node, Optional groupId As String = Nothing, Optional uiColors As Boolean = True) As xml_node
        '------------------------------------------------------------------------------------
        'returns updated to actual values for base modification
        'modification - main tag class (weapons/engines/ships/shields/misc..)
        '   it contains 
        '   params: ware, class, name, group, groupIndex, mkName, nameColor, typeName, quality
        '   subnodes: effect name="{name}" value="{value}" data="{data}" valueColor="{valueColor}"...following attributes
        '------------------------------------------------------------------------------------

        If EquipmentMods Is Nothing Or modification Is Nothing Then Return Nothing

        'default groupId
        If groupId Is Nothing Then groupId = modification.Name

        ' Stays Nothing unless a library entry with the same ware exists in the group.
        Dim changes As xml_node = Nothing
        '------------------------------------------------------------------------------------
        SyncLock mEquipmentsLock
            '------------------------------------------------------------------------------------

            If EquipmentMods(groupId) IsNot Nothing Then

                'find equipmentMods node
                Dim equipMod As xml_node = Nothing
                For Each equip As xml_node In EquipmentMods(groupId).Nodes
                    If equip("ware") = modification("ware") Then
                        equipMod = equip
                        Exit For
                    End If
                Next

                'found
                If equipMod IsNot Nothing Then

                    ' Array elements go as follows: 0 becomes nameColor, 1 becomes typeName and 2
                    ' becomes mkName. Element 3 is not used here.
                    Dim equip_visibleParams = GetEquipmentModVisibleData(equipMod, uiColors)

                    'prepare return params
                    changes = modification.Clone(True, True)
                    changes.Name = groupId
                    changes("ware") = equipMod("ware")
                    changes("class") = "modification"
                    changes("name") = equipMod("name")
                    changes("mkName") = equip_visibleParams(2)
                    changes("nameColor") = equip_visibleParams(0)
                    changes("typeName") = equip_visibleParams(1)
                    changes("quality") = equipMod("quality")

                    'create effects list
                    '------------------------------------------------------------------------------------------
                    For Each attrib As xml_attribute In modification.Attributes

                        Dim group As xml_node = Nothing
                        ' Attributes such as ware or quality are skipped because they are not
                        ' effect ids in the defaults class for this group. group and groupIndex
                        ' are rewritten with the same values on each matching attribute.
                        If EquipmentMods_Defaults.Nodes.Contains(groupId) = False Then Continue For
                        group = EquipmentMods_Defaults.Nodes(groupId)
                        If group.Nodes.Contains(attrib.Name) = False Then Continue For
                        changes("group") = group("name")
                        changes("groupIndex") = group("index")

                        'process modification effects list with defined values
                        If group.Nodes.Contains(attrib.Name) Then

                            ' The raw attribute value is kept in "value", while "data" holds the
                            ' formatted text and "valueColor" the colour from
                            ' GetEquipmentModEffectParams.
                            Dim eq_ParamsValues = GetEquipmentModEffectParams(attrib.Name, attrib.Value, uiColors)
                            Dim newEffect = New xml_node("effect")
                            newEffect("name") = group.Nodes(attrib.Name)("name")
                            newEffect("value") = attrib.Value
                            newEffect("data") = eq_ParamsValues(0).ToString
                            newEffect("valueColor") = eq_ParamsValues(1)

                            'mark equipment main effect
                            If attrib.Name = equipMod.Name Then newEffect("mainEffect") = 1

                            changes.Nodes.Add(newEffect, attrib.Name)

                        End If

                    Next

                    'end create effects list

                End If

            End If

        End SyncLock

        Return changes

    End Function
    ''' <summary>
    ''' Turns a modification into tooltip lines: a caption line, then the main effect, then the
    ''' other effects. It reads "data", "valueColor" and "mainEffect" from the passed node's own
    ''' children, so it expects a node shaped like GetShipModificationParams output. changes is used
    ''' only for the caption and as an existence check.
    ''' </summary>
    Public Function GetModificationExclamation(modification As xml_node, groupId As String) As Collection
        '-------------------------------------------------------------------------------------------------
        'return all params list
        '-------------------------------------------------------------------------------------------------

        If modification Is Nothing Then Return Nothing

        Dim result As New Collection
        Dim data As ToolTipInfoString = Nothing

        '-------------------------------------------------------------------------------------------------
        Dim equipMod_visibleParams = GetEquipmentModVisibleData(GetEquipmentMod(modification("ware")), True)
        Dim changes As xml_node = GetShipModificationParams(modification, groupId, True)
        ' Returns Nothing when the ware is unknown in the library or in the group, because either
        ' call then yields Nothing.
        If changes Is Nothing Or equipMod_visibleParams Is Nothing Then Return Nothing
        '-------------------------------------------------------------------------------------------------

        For Each mod_effect As xml_node In modification.Nodes

            Dim attrName = Languages.GetText(mod_effect("name"))
            Dim attrValue As String = mod_effect("data")
            ' When the attribute is absent, the comparison with 1 is False, so the line counts as
            ' an ordinary effect.
            Dim mainEffect As Boolean = (mod_effect("mainEffect") = 1)

            'add item
            data = New ToolTipInfoString
            data.IsGroupCaption = mainEffect
            data.Caption = attrName
            data.CaptionColor = Color.Black
            data.SignState = uiSTYLES_STATE_ICON.NONE
            data.Status = attrValue
            data.StatusColor = mod_effect("valueColor")

            If mainEffect Then
                ' Inserting before position 1 of the one-based Collection moves the main effect to
                ' the top. With effects A (main), B and C the list becomes A, B, C.
                result.Add(data, Nothing, 1)
            Else
                result.Add(data)
            End If

        Next

        'add main caption
        data = New ToolTipInfoString
        data.IsGroupCaption = True
        ' The caption is also inserted at position 1 below, so it ends up above the main effect,
        ' giving the order caption, A, B, C. Its text joins the mk caption reference and the name
        ' before the single translation call.
        data.Caption = Languages.GetText(changes("mkName") & " " & changes("name"))
        data.SignState = uiSTYLES_STATE_ICON.NONE
        data.CaptionColor = equipMod_visibleParams(0)
        result.Add(data, Nothing, 1)

        Return result

    End Function

End Module
