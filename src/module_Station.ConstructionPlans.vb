' Turns a station's module connections into a portable plan node, reads such plans from an XML
' file, and rebuilds stations from them inside a complex. GetConstructionPlan writes one entry per
' module, with its macro, its turret and shield upgrade groups and an analyzer node for display.
' It also adds a leading patches node that lists the extensions the macros come from.
' ReadContructionPlans parses a file into the same shape. ImportConstructionPlans reads entries
' and groups back through GetMacro and GetComponentMilitary to create connections, then adds the
' stations to the complex.
Imports System.IO
Imports System.Drawing
Imports System.Math
Imports System.Xml
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Partial Module module_Station

    ''' <summary>
    ''' Returns Nothing when the station or its connections are missing. Otherwise it returns a plan
    ''' with a fresh uppercased id and a translated name, and one entry per usable connection keyed
    ''' by the uppercased connection key.
    ''' </summary>
    Public Function GetConstructionPlan(ByVal station As xml_node) As xml_node
        If station Is Nothing OrElse station("connections") Is Nothing Then Return Nothing

        Dim sw As New Stopwatch : sw.Start()
        Dim cplan As xml_node = New xml_node("plan")
        cplan("id") = module_complex.GetNewKey.ToUpper
        cplan("name") = module_translate.Languages.GetText(CStr(station("name")))
        If station("note") IsNot Nothing Then cplan("description") = station("note")

        ' Keyed by the patch string so each extension is listed once; the Contains check comes
        ' first because Collection.Add throws on a duplicate key.
        Dim ext_patch As New Microsoft.VisualBasic.Collection

        For Each conn As xml_node In station("connections").Nodes
            ' Disabled connections and this one macro are left out of the plan; connections whose
            ' macro cannot be found are dropped at 25.
            If Not conn("enabled") OrElse conn("macro") = "landmarks_player_hq_01_research_macro" Then Continue For
            Dim m As xml_node = GetMacro(CStr(conn("macro")))
            If m Is Nothing Then Continue For
            If m("patch") IsNot Nothing AndAlso Not ext_patch.Contains(CStr(m("patch"))) Then ext_patch.Add(m("patch"), CStr(m("patch")))
            Dim sec_entry As xml_node = New xml_node("entry")

            sec_entry("macro") = conn("macro")

            Dim component_milit As xml_node = GetComponentMilitary(CStr(m("component.ref")))
            Dim milit_stat As xml_node = New xml_node("statistics")
            ' Starts as NONE. It becomes MilitaryNone when the component has military data and
            ' MilitaryOK once any turret or shield upgrade is counted, and it may be lowered again
            ' at 144.
            Dim m_sign_state As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.NONE

            If component_milit IsNot Nothing AndAlso component_milit.Nodes.Count <> 0 Then
                m_sign_state = uiSTYLES_STATE_ICON.MilitaryNone

                ' One statistic per military entry with amount reset to 0, keyed by node name; the
                ' lookups at 70 and 77 expect keys built from the group type plus ".turret" or
                ' ".shield".
                For Each node_statistic As xml_node In component_milit.Nodes("statistics").Nodes
                    Dim stat As xml_node = New xml_node(node_statistic.Name)
                    stat("name") = module_translate.Languages.GetText(CStr(node_statistic("name")))
                    stat("index") = node_statistic("index")
                    stat("max") = node_statistic("max")
                    stat("amount") = 0
                    milit_stat.Nodes.Add(stat, stat.Name)
                Next
            End If

            If conn("connections") IsNot Nothing AndAlso Not conn("connections").Nodes.Count = 0 Then
                Dim sec_upgrade_tur As New Microsoft.VisualBasic.Collection
                Dim sec_upgrade_shl As New Microsoft.VisualBasic.Collection

                For Each upgrade_node As xml_node In conn("connections").Nodes
                    ' Upgrades without a string macro are skipped; patches of upgrade macros are
                    ' collected like module patches.
                    If upgrade_node("macro") Is Nothing OrElse Not TypeOf upgrade_node("macro") Is String Then Continue For

                    Dim upgrade_m As xml_node = GetMacro(CStr(upgrade_node("macro")))
                    If upgrade_m IsNot Nothing AndAlso upgrade_m("patch") IsNot Nothing AndAlso Not ext_patch.Contains(CStr(upgrade_m("patch"))) Then ext_patch.Add(upgrade_m("patch"), CStr(upgrade_m("patch")))

                    ' An upgrade counts only if its connection belongs to a military group of the
                    ' module's component.
                    Dim mgr As xml_node = GetMilitaryGroupByConnnection(component_milit, CStr(upgrade_node("connection")))
                    If mgr Is Nothing Then Continue For

                    Dim sec As String = Nothing
                    Dim key_token As String = Nothing
                    Dim collection As Microsoft.VisualBasic.Collection = Nothing

                    ' Only turret, missileturret and shieldgenerator upgrades are counted and
                    ' grouped; any other kind is skipped here.
                    Select Case upgrade_node.Name
                        Case "turret", "missileturret"
                            sec = "turrets"
                            collection = sec_upgrade_tur

                            Dim node_stat As xml_node = milit_stat.Nodes(mgr("type") & ".turret")
                            node_stat("amount") += 1
                            m_sign_state = uiSTYLES_STATE_ICON.MilitaryOK
                        Case "shieldgenerator"
                            sec = "shields"
                            collection = sec_upgrade_shl

                            Dim node_stat As xml_node = milit_stat.Nodes(mgr("type") & ".shield")
                            node_stat("amount") += 1
                            m_sign_state = uiSTYLES_STATE_ICON.MilitaryOK
                        Case Else : Continue For
                    End Select

                    Dim sec_group As xml_node = Nothing
                    key_token = CStr(mgr("id"))

                    ' Upgrades are merged per group id and kind. The first creates the node with
                    ' its own macro, the second sets exact to 2, and later ones add 1. Three
                    ' turrets in group G give one turrets node with group G and exact 3. A single
                    ' upgrade has no exact, which import reads as 1. Later upgrades in a group do
                    ' not change the stored macro.
                    If collection.Contains(key_token) Then
                        sec_group = collection(key_token)

                        If sec_group("exact") Is Nothing Then
                            sec_group("exact") = 2
                        Else
                            sec_group("exact") += 1
                        End If

                    Else
                        sec_group = New xml_node(sec)
                        sec_group("macro") = upgrade_node("macro")
                        sec_group("group") = key_token
                        collection.Add(sec_group, key_token)
                    End If
                Next

                ' Shield groups are written before turret groups.
                If sec_upgrade_tur.Count > 0 Or sec_upgrade_shl.Count > 0 Then
                    Dim sec_upgrades As New xml_node("upgrades")
                    sec_upgrades.Nodes.Add(New xml_node("groups"), "groups")

                    Dim node_groups As xml_node = sec_upgrades("groups")

                    For Each group As xml_node In sec_upgrade_shl
                        node_groups.Nodes.Add(group)
                    Next

                    For Each group As xml_node In sec_upgrade_tur
                        node_groups.Nodes.Add(group)
                    Next
                    sec_entry.Nodes.Add(sec_upgrades)
                End If
            End If

            ' Tooltip lines for the analyzer node: one header plus one line per military
            ' statistic.
            Dim sec_calc As New Microsoft.VisualBasic.Collection
            If milit_stat.Nodes.Count > 0 Then
                ' Orders statistics by their index; a repeated index makes SortedList.Add throw.
                Dim sort As New SortedList(Of Integer, xml_node)
                For Each stat As xml_node In milit_stat.Nodes
                    sort.Add(stat("index"), stat)
                Next

                Dim tipln As ToolTipInfoString = Nothing
                Dim b_cc As Boolean = True

                For Each cc As KeyValuePair(Of Integer, xml_node) In sort
                    Dim node_stat As xml_node = cc.Value
                    ' b_cc stays True only if every statistic reaches its max; amount 2 with max 4
                    ' clears it.
                    If node_stat("amount") Is Nothing OrElse node_stat("amount") < node_stat("max") Then b_cc = False

                    tipln = New ToolTipInfoString With
                        {.Caption = node_stat("name"),
                        .CaptionColor = Color.Black,
                        .IsGroupCaption = True,
                        .SignState = uiSTYLES_STATE_ICON.NONE,
                        .Status = CInt(node_stat("amount")).ToString & " / " & node_stat("max"),
                        .StatusColor = Color.Black}
                    sec_calc.Add(tipln)
                Next

                ' If any statistic is below its max, a MilitaryOK state drops back to
                ' MilitaryNone.
                If Not b_cc And m_sign_state = uiSTYLES_STATE_ICON.MilitaryOK Then m_sign_state = uiSTYLES_STATE_ICON.MilitaryNone

                tipln = New ToolTipInfoString With
                        {.Caption = module_translate.Languages.GetText("{1001,7935}:"),
                        .CaptionColor = Color.Black,
                        .IsGroupCaption = True,
                        .SignState = uiSTYLES_STATE_ICON.Info}
                ' Inserted before index 1 so the header comes ahead of the statistic lines.
                sec_calc.Add(tipln, , 1)
            End If

            Dim analyzer As xml_node = New xml_node("analyzer")
            analyzer("class") = m("class")
            ' This uppercased key also keys the entry in the plan at 161, so two connections with
            ' the same key would make Add throw.
            analyzer("key") = conn("key").ToUpper
            analyzer("name") = module_translate.Languages.GetText(CStr(conn("name")))
            analyzer("sign") = m_sign_state
            analyzer("exclamations") = sec_calc
            sec_entry.Nodes.Add(analyzer)
            cplan.Nodes.Add(sec_entry, CStr(analyzer("key")))
        Next

        ' Each collected patch is resolved through ext.Extensions to its id, version and name.
        If ext_patch.Count > 0 Then
            Dim sec_ext As New xml_node("patches")

            For Each key_token As String In ext_patch
                Dim ext_info As ext.Extension = ext.Extensions(key_token)
                Dim sec_patch As New xml_node("patch")
                sec_patch("extension") = ext_info.Id
                sec_patch("version") = ext_info.Data("version")
                sec_patch("name") = ext_info.Data("name")
                sec_ext.Nodes.Add(sec_patch)
            Next

            ' Inserted at position 1 so patches come before the entries.
            cplan.Nodes.Add(sec_ext, "patches", 1)
        End If

        sw.Stop()
        Return cplan
    End Function
    ''' <summary>
    ''' Returns Undefined for a null path and Canceled when parsing gives nothing or an empty root.
    ''' On any exception it returns HasError and sets plans to Nothing. On Successfully, plans holds
    ''' the first parsed root.
    ''' </summary>
    Public Function ReadContructionPlans(ByVal filePath As String, ByRef plans As xml_node) As main.OperationStatus
        If filePath Is Nothing Then Return main.OperationStatus.Undefined
        Dim fi As IO.FileInfo

        Try
            fi = New IO.FileInfo(filePath)
            If fi Is Nothing Then Return main.OperationStatus.Canceled
            Dim xmltext As String = My.Computer.FileSystem.ReadAllText(fi.FullName)
            ' Offset and predecessor elements of entries are dropped while parsing, so imported
            ' plans carry no placement data.
            Dim xml_xr As New xml_rules("plans") With {.SkipNodes = {"plan.entry.offset", "plan.entry.predecessor"}, .Collector = {"", "plan", "plan.entry.upgrades.groups"}}
            Dim xmlresult As Microsoft.VisualBasic.Collection = module_xml.parse_xml_data(xmltext, xml_xr, Nothing)
            If xmlresult Is Nothing OrElse xmlresult.Count = 0 Then Return main.OperationStatus.Canceled

            plans = xmlresult.Item(1)
            If plans Is Nothing OrElse plans.Nodes.Count = 0 Then
                plans = Nothing
                Return main.OperationStatus.Canceled
            End If

        Catch ex As Exception
            plans = Nothing
            Return main.OperationStatus.HasError
        End Try
        Return main.OperationStatus.Successfully
    End Function
    ''' <summary>
    ''' Each non-empty plan becomes a new station. The function returns Incompatible as soon as a
    ''' macro or military group cannot be resolved. Stations are only added to the complex after
    ''' every plan is processed, so an early return adds none of them.
    ''' </summary>
    Public Function ImportConstructionPlans(
        ByVal plans As xml_node,
        ByVal complex As xml_node) As main.OperationStatus
        If plans Is Nothing Or complex Is Nothing Then Return main.OperationStatus.Canceled

        Dim sta_import As New Microsoft.VisualBasic.Collection
        For Each nplan As xml_node In plans.Nodes
            If nplan.Nodes.Count = 0 Then Continue For
            Dim sta As xml_node = GetNewStation()
            ' Blank or whitespace-only names and descriptions keep the values GetNewStation gave.
            If nplan("name") IsNot Nothing AndAlso Not nplan("name").Trim.Length = 0 Then sta("name") = nplan("name")
            If nplan("description") IsNot Nothing AndAlso Not nplan("description").Trim.Length = 0 Then sta("note") = nplan("description")

            For Each vl As xml_node In nplan.Nodes
                ' Every child other than patches is treated as an entry; the patches list is not
                ' used during import.
                If Not vl.Name = "patches" Then
                    Dim mc As xml_node = GetMacro(CStr(vl("macro")))
                    If mc Is Nothing Then Return main.OperationStatus.Incompatible
                    Dim conn As xml_node = StationAddConnection(sta, CStr(mc("name")), -1, False, True, False, 1)

                    If conn IsNot Nothing Then
                        ' Any connections placed under the new connection are removed, so only the
                        ' upgrades listed in the plan end up there.
                        conn.RemoveSubNodes({"connections"})

                        If vl("upgrades.groups") IsNot Nothing Then
                            Dim milit As xml_node = GetComponentMilitary(CStr(mc("component.ref")))
                            If milit IsNot Nothing Then
                                Dim sec_connections As New Microsoft.VisualBasic.Collection

                                For Each conn_group_need As xml_node In vl("upgrades.groups").Nodes
                                    mc = GetMacro(CStr(conn_group_need("macro")))
                                    If mc Is Nothing Then Return main.OperationStatus.Incompatible

                                    Dim sec_name As String = CStr(mc("class"))
                                    Dim name_macro As String = CStr(mc("name"))
                                    Dim count_need As Integer = 1
                                    ' Missing exact means 1, matching how GetConstructionPlan
                                    ' leaves exact off a single upgrade; Val turns unparsable text
                                    ' into 0.
                                    If conn_group_need("exact") IsNot Nothing Then count_need = CInt(Val(conn_group_need("exact")))
                                    Dim key_group As String = CStr(conn_group_need("group"))

                                    Dim gr_source As xml_node = Nothing
                                    ' The plan's group id must be a key among the component's
                                    ' military nodes, or the import fails.
                                    If milit.Nodes.Contains(key_group) Then gr_source = milit.Nodes.Item(key_group)
                                    If gr_source Is Nothing Then Return main.OperationStatus.Incompatible
                                    ' Takes the first matching connections in the group whose node
                                    ' name equals the plan group's name (turrets or shields). With
                                    ' exact 3 and five matches, the first three are used. With
                                    ' fewer matches, all are used and no error is raised.
                                    For Each stgroup As xml_node In gr_source.Nodes
                                        If stgroup.Name = conn_group_need.Name Then
                                            ' The connection node is named after the upgrade
                                            ' macro's class and records the macro and the target
                                            ' connection.
                                            Dim cg As New xml_node(sec_name)
                                            cg("macro") = name_macro
                                            cg("connection") = stgroup("connection")
                                            sec_connections.Add(cg)

                                            count_need -= 1
                                            If count_need = 0 Then Exit For
                                        End If
                                    Next
                                Next
                                If sec_connections.Count > 0 Then
                                    conn.Nodes.Add(New xml_node("connections"))
                                    ' The collected connection nodes become the children of the
                                    ' new connections node.
                                    conn("connections").Nodes = sec_connections
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            ' Each station is updated once here, and again at 281 only when its workforce values
            ' are set.
            StationUpdate(sta, True, True, True)
            sta_import.Add(sta)
        Next

        If sta_import.Count > 0 Then
            For Each sta As xml_node In sta_import
                ' workexist is set to the smaller of need and max, so need 120 with max 100 gives
                ' 100; stations whose max is 0 are left unchanged.
                If sta("calculator.workforces.need") IsNot Nothing Then
                    Dim iNeed As Integer = sta("calculator.workforces.need")
                    Dim iMaxim As Integer = sta("calculator.workforces.max")
                    If Not iMaxim = 0 Then
                        If iNeed < iMaxim Then
                            sta("workexist") = iNeed
                        Else
                            sta("workexist") = iMaxim
                        End If
                        StationUpdate(sta, True, True, True)
                    End If
                End If

                ' Each station gets the complex as parent and is added to its stations under its
                ' own key. SetComplexUpdate is called once after all stations have been added.
                sta("parent") = complex("key")
                complex("connections.stations").Nodes.add(sta, sta("key"))
            Next

            module_complex.SetComplexUpdate(complex, 3600.0F)
        End If

        Return main.OperationStatus.Successfully
    End Function

End Module
