' Builds and caches the tooltip lines that describe a station in the station list.
' GetStationExclamations reads the station's connected modules and groups them into build modules,
' production modules and processing modules. For the production modules it also totals each
' product's output. It then puts workforce, headquarters, manager and ship-trader lines and a
' header line in front, and works out one overall state icon for the header. The result is stored
' under the station's "analyzer.exclamations" node together with the five option flags. A later
' call with the same flags returns that stored collection without rebuilding it.
Partial Module module_Station

#Region "Exclamations"


    ''' <summary>
    ''' Gibt die Expanded Infos zurück, die für die Stationsliste benötigt werden
    ''' </summary>
    ''' <param name="station"></param>
    ''' <param name="withDisabledModules"></param>
    ''' <returns></returns>
    Public Function GetStationExclamations(station As xml_node _
                                           , Optional factionheadquarters As Boolean = True _
                                           , Optional workforce As Boolean = True _
                                           , Optional control As Boolean = True _
                                           , Optional addFactionShortName As Boolean = True _
                                           , Optional withDisabledModules As Boolean = False) As Collection

        ' A missing station gives Nothing rather than an empty collection, so callers must test
        ' the result before using it.
        If station Is Nothing Then Return Nothing

        ' The lines are rebuilt when no cache exists or when any of the five stored flags differs
        ' from the arguments. Otherwise execution falls straight through to the final Return.
        If station("analyzer.exclamations") Is Nothing OrElse
            (Not station("analyzer.exclamations.factionheadquarters") = factionheadquarters Or
               Not station("analyzer.exclamations.workforce") = workforce Or
               Not station("analyzer.exclamations.control") = control Or
               Not station("analyzer.exclamations.addFactionShortName") = addFactionShortName Or
               Not station("analyzer.exclamations.withDisabledModules") = withDisabledModules) Then

            ' The "analyzer" and "exclamations" nodes are created on demand, so the flag writes
            ' below always have a target node.
            If station("analyzer") Is Nothing Then station.Nodes.Add(New xml_node("analyzer"))

            If station("analyzer.exclamations") Is Nothing Then station("analyzer").Nodes.Add(New xml_node("exclamations"))

            ' The flags are saved before rebuilding, and the next call compares against them to
            ' decide whether the cache is still valid.
            station("analyzer.exclamations.factionheadquarters") = factionheadquarters
            station("analyzer.exclamations.workforce") = workforce
            station("analyzer.exclamations.control") = control
            station("analyzer.exclamations.addFactionShortName") = addFactionShortName
            station("analyzer.exclamations.withDisabledModules") = withDisabledModules
            ' Old lines are removed, and the new collection replaces them at the end of this
            ' branch.
            station("analyzer.exclamations").Nodes.Clear()

            ' The same tiList variable is filled in and added again for each module-group line.
            ' The later sections assign a New instance first.
            Dim tiList As ToolTipInfoString = Nothing
            Dim tiLines = New Collection
            Dim captionColor As Color = Color.LimeGreen
            ' The overall header icon starts as Produced. Waiting-for-resources and a missing
            ' manager or trader overwrite it directly, while choosing-item and workforce change it
            ' only when it is Undefined.
            Dim signState As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.Produced

            Dim xmlBM As xml_node = Nothing
            If station("connections") IsNot Nothing Then

                ' Each group has its own collection keyed by module macro, and its own counter.
                ' The counters count modules, not distinct macros, so three modules of one macro
                ' give a count of 3 and a single line "3 x name".
                Dim dictBMn As New Collection
                Dim bmCount As Integer = 0

                Dim dictBMp As New Collection
                Dim buildproduktionCount As Integer = 0

                Dim dictBMr As New Collection
                Dim buildProcessingCount As Integer = 0

                Dim product As xml_node = Nothing

                For Each xmlBuildmodule As xml_node In station("connections").Nodes

                    ' Only connections of class "production" or "buildmodule" take part.
                    ' Everything else, such as storage or habitats, is skipped.
                    If Not xmlBuildmodule("class") = "production" And Not xmlBuildmodule("class") = "buildmodule" Then Continue For

                    ' Disabled modules are counted only when withDisabledModules is True.
                    If Not xmlBuildmodule("enabled") And Not withDisabledModules Then Continue For

                    Dim state As String = xmlBuildmodule("state")

                    ' Modules still under construction are left out of every group and count.
                    If state = "building" Then Continue For

                    ' A production module with no state attribute is treated as producing, so its
                    ' output is still summed.
                    If xmlBuildmodule("class") = "production" And xmlBuildmodule("state") Is Nothing Then

                        state = "producing"

                    End If

                    ' The macro id is the grouping key, so identical modules collapse into one
                    ' line with an amount.
                    Dim mid As String = xmlBuildmodule("macro")

                    Select Case xmlBuildmodule("class")

                        Case "buildmodule"

                            ' The first module of a macro creates the group entry. Later ones only
                            ' raise its amount.
                            If dictBMn.Contains(mid) Then

                            Else
                                xmlBM = New xml_node("buildmodule")
                                xmlBM("id") = mid
                                xmlBM("name") = Languages.GetText(xmlBuildmodule("name"))
                                xmlBM("sign") = uiSTYLES_STATE_ICON.Produced

                                dictBMn.Add(xmlBM, mid)
                            End If

                            ' The entry is fetched by key in both cases, so xmlBM always points to
                            ' the stored node before the increment.
                            xmlBM = dictBMn(mid)

                            xmlBM("amount") += 1
                            bmCount += 1

                        Case "production"

                            ' The module type comes from the macro definition, not from the
                            ' connection node. It decides between the production and processing
                            ' groups.
                            Dim type As String = GetMacro(mid)("properties.identification.type")
                            Dim fabWares As Collection = GetFabricWares(xmlBuildmodule)

                            Select Case type

                                Case "moduletypes_production"

                                    If dictBMp.Contains(mid) Then

                                    Else
                                        xmlBM = New xml_node("buildmodule")
                                        xmlBM("id") = mid
                                        xmlBM("name") = Languages.GetText(xmlBuildmodule("name"))
                                        xmlBM("sign") = uiSTYLES_STATE_ICON.Produced
                                        dictBMp.Add(xmlBM, mid)
                                    End If
                                    buildproduktionCount += 1
                                    xmlBM = dictBMp(mid)

                                Case "moduletypes_processing"

                                    If dictBMr.Contains(mid) Then

                                    Else
                                        xmlBM = New xml_node("buildmodule")
                                        xmlBM("id") = mid
                                        xmlBM("name") = Languages.GetText(xmlBuildmodule("name"))
                                        xmlBM("sign") = uiSTYLES_STATE_ICON.Produced
                                        dictBMr.Add(xmlBM, mid)
                                    End If
                                    buildProcessingCount += 1
                                    xmlBM = dictBMr(mid)

                                ' Modules of any other type are skipped before their amount is
                                ' raised, although their group counter was never touched either.
                                Case Else
                                    Continue For

                            End Select

                            ' For production and processing modules the amount is raised here,
                            ' after the group is chosen, and before the state is checked.
                            xmlBM("amount") += 1

                            ' The sign is read once, before the state handling, so the
                            ' choosingitem test sees the value as it was before this module.
                            Dim sign As uiSTYLES_STATE_ICON = CInt(xmlBM("sign"))

                            Select Case state

                                Case "producing"
                                    ' A producing module with no fabric wares still counts toward
                                    ' amount but adds no product lines.
                                    If fabWares Is Nothing Then Continue For

                                    ' Each ware becomes a child "product" node of the module
                                    ' entry, keyed by ware id, so the same ware from several
                                    ' modules of one macro is summed. For example, two modules
                                    ' each returning 120 give an amount of 240.
                                    For Each ware As xml_node In fabWares
                                        Dim fabid As String = ware("id")

                                        If Not xmlBM.Nodes.Contains(fabid) Then
                                            product = New xml_node("product")
                                            product("id") = fabid
                                            product("name") = Languages.GetText(ware("name"))
                                            product("amount") = 0
                                            xmlBM.Nodes.Add(product, fabid)
                                        End If

                                        product = xmlBM.Nodes(fabid)
                                        ' The production figure is requested from
                                        ' GetModuleProduction with 3600 as the time argument and
                                        ' added to the running total.
                                        product("amount") += GetModuleProduction(station, xmlBuildmodule, fabid, 3600)
                                    Next

                                ' Choosing an item changes the module and header icons only when
                                ' they are still Undefined, so it never replaces a state set
                                ' earlier.
                                Case "choosingitem"
                                    If sign = uiSTYLES_STATE_ICON.Undefined Then
                                        xmlBM("sign") = uiSTYLES_STATE_ICON.NotWorking

                                    End If

                                    ' Foreign stations always raise the header icon. Player
                                    ' stations raise it only when the player's exclamation trigger
                                    ' for this case is switched on.
                                    If Not station("owner") = "player" OrElse GetExclamationTrigger(station, exclamationParameter.ProdChoosingItem) Then
                                        If signState = uiSTYLES_STATE_ICON.Undefined Then
                                            signState = uiSTYLES_STATE_ICON.NotWorking
                                        End If

                                    End If

                                ' Waiting for resources overwrites the module icon and, under the
                                ' same owner and trigger rule, the header icon, whatever state was
                                ' set before.
                                Case "waitingforresources"
                                    xmlBM("sign") = uiSTYLES_STATE_ICON.WaitingForResources

                                    If Not station("owner") = "player" OrElse
                                            GetExclamationTrigger(station, exclamationParameter.ProdWaitingForResources) Then
                                        signState = uiSTYLES_STATE_ICON.WaitingForResources

                                    End If

                            End Select

                    End Select

                Next

                'Items Productions on top
                If bmCount > 0 Then

                    ' Each group starts with a caption line that shows the module count and has no
                    ' icon.
                    tiList.IsGroupCaption = True
                    tiList.Caption = Languages.GetText("{1001, 2439}") & " (" & bmCount & ") : "
                    tiList.SignState = uiSTYLES_STATE_ICON.NONE
                    tiLines.Add(tiList)

                    ' Entries are sorted by name before output, so the line order does not depend
                    ' on connection order.
                    SortBalance(dictBMn, uiSortMethods.Name)

                    For Each xml As xml_node In dictBMn

                        tiList.IsGroupCaption = False
                        tiList.SignState = xml("sign")
                        tiList.Caption = xml("name")

                        ' The count prefix appears only for two or more modules, so a single
                        ' module shows just its name.
                        If xml("amount") > 1 Then tiList.Caption = xml("amount").ToString & " x " & xml("name")

                        ' Module lines are indented four spaces under their group caption.
                        tiList.Caption = Space(4) & tiList.Caption
                        tiLines.Add(tiList)
                    Next

                End If

                ' buildproduction, production
                If buildproduktionCount > 0 Then

                    tiList.IsGroupCaption = True
                    ' The production group's caption line follows the same layout as the
                    ' build-module group.
                    tiList.Caption = Languages.GetText("{1001,1106}") & " (" & buildproduktionCount & "):"
                    tiList.SignState = uiSTYLES_STATE_ICON.NONE
                    tiLines.Add(tiList)

                    SortBalance(dictBMp, uiSortMethods.Name)

                    For Each xml As xml_node In dictBMp
                        tiList.IsGroupCaption = False
                        tiList.SignState = xml("sign")
                        tiList.Caption = xml("name")
                        If xml("amount") > 1 Then tiList.Caption = xml("amount").ToString & " x " & xml("name")
                        tiList.Caption = Space(4) & tiList.Caption

                        'Bestimmt anzahl erzeugte Waren
                        Dim p = xml.Nodes

                        ' The number of distinct products decides the layout. With none the line
                        ' has no status, with one the figure goes on the module line, and with
                        ' several each product gets its own line.
                        Select Case p.Count

                            Case 0
                                tiList.Status = Nothing
                                tiLines.Add(tiList)

                            Case 1
                                product = p(1)
                                Dim v As Single = product("amount")

                                If v > 0 Then

                                    ' The spaces in the pattern group digits in threes, and Trim
                                    ' drops separators left before short numbers. So 1234567
                                    ' becomes "+1 234 567" and 240 becomes "+240".
                                    tiList.Status = "+" & Format(v, "### ### ### ##0").Trim

                                    tiList.StatusColor = Color.LimeGreen

                                ElseIf v = 0 Then
                                    ' A zero total shows a grey 0.
                                    tiList.Status = 0
                                    tiList.StatusColor = Color.Gray
                                Else
                                    ' Negative totals are formatted from their absolute value with
                                    ' a "-" in front, so -1500 reads "-1 500" in dark red.
                                    tiList.Status = "-" & Format(-v, "### ### ### ##0").Trim
                                    tiList.StatusColor = Color.DarkRed
                                End If
                                tiLines.Add(tiList)

                            ' Several products end the module line with ":" and list each product
                            ' below it, sorted by name.
                            Case Is > 1

                                SortBalance(p, uiSortMethods.Name)
                                tiList.Caption &= ":"
                                tiList.Status = Nothing
                                tiLines.Add(tiList)

                                For Each product In p
                                    Dim name As String = product("name")
                                    Dim v As Single = product("amount")

                                    tiList.IsGroupCaption = False
                                    tiList.SignState = uiSTYLES_STATE_ICON.NONE
                                    tiList.Caption = name

                                    ' Product lines are indented six spaces, two more than their
                                    ' module line.
                                    tiList.Caption = Space(6) & tiList.Caption

                                    If v > 0 Then

                                        tiList.Status = "+" & Format(v, "### ### ### ##0").Trim

                                        tiList.StatusColor = Color.LimeGreen

                                    ElseIf v = 0 Then
                                        tiList.Status = 0
                                        tiList.StatusColor = Color.Gray
                                    Else
                                        tiList.Status = "-" & Format(-v, "### ### ### ##0").Trim
                                        tiList.StatusColor = Color.DarkRed
                                    End If

                                    tiLines.Add(tiList)
                                Next
                        End Select

                    Next

                End If

                'Item Processing without Productions
                If buildProcessingCount > 0 Then

                    tiList.IsGroupCaption = True
                    ' The processing group repeats the production layout. It resets Status on the
                    ' caption, since it may still hold a product figure from the group before.
                    tiList.Caption = Languages.GetText("{1001,9621}") & " (" & buildProcessingCount & "):"
                    tiList.SignState = uiSTYLES_STATE_ICON.NONE
                    tiList.Status = Nothing
                    tiLines.Add(tiList)

                    SortBalance(dictBMr, uiSortMethods.Name)

                    For Each xml As xml_node In dictBMr
                        tiList.IsGroupCaption = False
                        tiList.SignState = xml("sign")
                        tiList.Caption = xml("name")
                        If xml("amount") > 1 Then tiList.Caption = xml("amount").ToString & " x " & xml("name")
                        tiList.Caption = Space(4) & tiList.Caption

                        'Bestimmt anzahl erzeugte Waren
                        Dim p = xml.Nodes

                        ' Same product layout as the production group: no status, an inline
                        ' figure, or one sub-line per product.
                        Select Case p.Count

                            Case 0
                                tiList.Status = Nothing
                                tiLines.Add(tiList)

                            Case 1
                                product = p(1)
                                Dim v As Single = product("amount")

                                If v > 0 Then

                                    tiList.Status = "+" & Format(v, "### ### ### ##0").Trim

                                    tiList.StatusColor = Color.LimeGreen

                                ElseIf v = 0 Then
                                    tiList.Status = 0
                                    tiList.StatusColor = Color.Gray
                                Else
                                    tiList.Status = "-" & Format(-v, "### ### ### ##0").Trim
                                    tiList.StatusColor = Color.DarkRed
                                End If
                                tiLines.Add(tiList)

                            Case Is > 1

                                SortBalance(p, uiSortMethods.Name)
                                tiList.Caption &= ":"
                                tiList.Status = Nothing
                                tiLines.Add(tiList)

                                For Each product In p
                                    Dim name As String = product("name")
                                    Dim v As Single = product("amount")

                                    tiList.IsGroupCaption = False
                                    tiList.SignState = uiSTYLES_STATE_ICON.NONE
                                    tiList.Caption = name

                                    tiList.Caption = Space(6) & tiList.Caption

                                    If v > 0 Then

                                        tiList.Status = "+" & Format(v, "### ### ### ##0").Trim

                                        tiList.StatusColor = Color.LimeGreen

                                    ElseIf v = 0 Then
                                        tiList.Status = 0
                                        tiList.StatusColor = Color.Gray
                                    Else
                                        tiList.Status = "-" & Format(-v, "### ### ### ##0").Trim
                                        tiList.StatusColor = Color.DarkRed
                                    End If

                                    tiLines.Add(tiList)
                                Next
                        End Select

                    Next

                End If

            End If

            'Workforce
            If workforce Then

                ' A workforce line appears only when the station needs workers.
                If station("calculator.workforces.need") > 0 Then

                    tiList = New ToolTipInfoString
                    tiList.IsGroupCaption = False
                    tiList.Caption = Languages.GetText("{1001,9415}")
                    ' The status reads "existing / needed", grouped in threes like the product
                    ' figures.
                    tiList.Status = Format(station("workexist"), "### ### ##0").Trim & " / " & Format(station("calculator.workforces.need"), "### ### ##0").Trim
                    tiList.SignState = uiSTYLES_STATE_ICON.NONE

                    ' A met requirement shows green and clears the line's icon.
                    If station("workexist") >= station("calculator.workforces.need") Then

                        tiList.StatusColor = Color.LimeGreen
                        tiList.SignState = 0

                    Else
                        ' A shortfall is appended as a signed difference. For example, 300 workers
                        ' against 500 needed gives "(-200)".
                        tiList.Caption &= " (" & (station("workexist") - station("calculator.workforces.need")) & ")"

                        ' No workers at all shows red, and a partial shortfall shows orange. Both
                        ' use the exclamation icon.
                        If station("workexist") = 0 Then
                            tiList.StatusColor = Color.Red
                            tiList.SignState = uiSTYLES_STATE_ICON.ProductionExclamation
                        Else
                            tiList.StatusColor = Color.Orange
                            tiList.SignState = uiSTYLES_STATE_ICON.ProductionExclamation
                        End If

                        ' The header icon changes only when the workforce trigger is set and no
                        ' other state has been set.
                        If GetExclamationTrigger(station, exclamationParameter.Workforces) Then
                            If signState = uiSTYLES_STATE_ICON.Undefined Then signState = uiSTYLES_STATE_ICON.ProductionExclamation
                        End If
                    End If

                    ' A station marked workunused shows the line grey with the Unused icon,
                    ' overriding the colours above.
                    If station("workunused") = 1 Then
                        tiList.StatusColor = Color.Gray
                        tiList.SignState = uiSTYLES_STATE_ICON.Unused
                    End If

                    ' Before:=1 inserts the line at the front. Since every later line is also
                    ' inserted at 1, the final order is header, manager, ship trader,
                    ' headquarters, workforce, then the module groups.
                    tiLines.Add(tiList, , 1)

                End If


            End If

            ' The global faction list is the default. It is replaced by the station galaxy's own
            ' list when that galaxy carries one, and it is used for the relation colour.
            Dim xmlFactions As Collection = Factions
            Dim xmlGalaxy As xml_node = GetStationGalaxy(station)

            If xmlGalaxy IsNot Nothing AndAlso xmlGalaxy("factions") IsNot Nothing Then
                xmlFactions = xmlGalaxy("factions").Nodes
            End If

            ' The headquarters line needs both the option flag and the station's own headquarters
            ' attribute.
            If factionheadquarters AndAlso station("factionheadquarters") Then

                tiList = New ToolTipInfoString
                tiList.IsGroupCaption = False
                tiList.Caption = Languages.GetText("{20208,10601}")
                tiList.Status = station("factionrepresentative")
                tiList.StatusColor = ui_GetRelationColor(station("owner"), xmlFactions)
                tiList.SignState = uiSTYLES_STATE_ICON.Info

                tiLines.Add(tiList, , 1)

            End If

            'Control
            If Not mIsDefaulGalaxy And
               station("connection") = "space" Then

                ' Manager checks run only outside the default galaxy, for stations in space with a
                ' parent node and with productions.
                If control AndAlso
                                TypeOf station("parent") Is xml_node AndAlso
                                StationHasProductions(station, True) Then

                    ' A missing ship trader matters only for stations that have build modules.
                    If (StationHasBuildmodules(station) And
                        GetStationShiptrader(station) Is Nothing) Then

                        tiList = New ToolTipInfoString
                        tiList.IsGroupCaption = False
                        tiList.Caption = Languages.GetText("{20208,30501}")
                        tiList.Status = Languages.GetText("{1001,2687}")
                        tiList.StatusColor = Color.Red
                        tiList.SignState = uiSTYLES_STATE_ICON.NoManager
                        tiLines.Add(tiList, , 1)

                        ' A set trigger overwrites the header icon without checking its current
                        ' value, so it takes precedence over production states.
                        If GetExclamationTrigger(station, exclamationParameter.ShipTrader) Then
                            signState = uiSTYLES_STATE_ICON.NoManager
                        End If

                    End If

                    ' A missing manager gets its own line and follows the same trigger rule as the
                    ' ship trader.
                    If GetStationManager(station) Is Nothing Then

                        tiList = New ToolTipInfoString
                        tiList.IsGroupCaption = False
                        tiList.Caption = Languages.GetText("{20208,30301}")
                        tiList.Status = Languages.GetText("{1001,2687}")
                        tiList.StatusColor = Color.Red
                        tiList.SignState = uiSTYLES_STATE_ICON.NoManager
                        tiLines.Add(tiList, , 1)

                        If GetExclamationTrigger(station, exclamationParameter.Manager) Then
                            signState = uiSTYLES_STATE_ICON.NoManager
                        End If

                    End If

                End If
            End If

            ' ToolTipInfo

            'Label
            Dim caption = GetStationName(station, addFactionShortName, True, True)

            ' The header caption is built from the station name plus its code and a headquarters
            ' marker, when present.
            If station("code") IsNot Nothing Then caption &= " (" & station("code") & ")"
            If station("factionheadquarters") = True Then caption &= " - " & Languages.GetText("{1001,9808}")

            Dim status = ""
            ' Only stations whose connection is "virtual" get a status text on the header.
            If station("connection") = "virtual" Then status = Languages.GetText("\({1021,8002}\)").Trim

            'MapIcon
            Dim owner As String = station("owner")

            ' The owner's faction colour is used for the caption, the status and the map symbol
            ' alike.
            Dim factionColor As Color = uiGetFactionColor(owner, True)
            Dim mapparams = GetStationMapParams(station)

            tiList = New ToolTipInfoString
            tiList.IsGroupCaption = True
            tiList.Caption = caption
            tiList.CaptionColor = factionColor
            tiList.Status = status
            tiList.StatusColor = factionColor
            ' The header is the one line that carries the overall state gathered above.
            tiList.SignState = CInt(signState)
            ' mapparams(1) is the first entry, since Collection indexes start at 1. It is passed
            ' with the faction colour for drawing the symbol.
            tiList.SvgParams = New Object() {mapparams(1), factionColor}

            ' Inserted last at index 1, the header always ends up as the first line.
            tiLines.Add(tiList, , 1)

            ' The new collection becomes the cached content for the flags stored above.
            station("analyzer.exclamations").Nodes = tiLines

        End If

        ' Both the rebuilt path and the cached path return the collection held on the station
        ' node.
        Return station("analyzer.exclamations").Nodes

    End Function

#End Region

End Module
