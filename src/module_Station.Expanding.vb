' Sizes a station up to meet its own demands and builds a short report on the ships subordinate to
' it. SetStationExpanding reads the workforce, resource and storage options from the expandings
' node and runs them against a deep clone of the station, repeating until StationHasExpanding
' reports nothing left to add. The three Set…Expanding routines add modules to that clone and
' record what they added in a shared Collection keyed "factories", "habitations" and "storages".
' ApplyStationExpanding then replays that record onto the real station. GetStationSubordinatedInfo
' groups the station's subordinate ships into tooltip rows and rolls their state icons up into one
' overall sign.
Partial Module module_Station

#Region "Station Expanding"

    ''' <summary>
    ''' Returns the Collection of planned additions (Nothing when either argument is Nothing), and
    ''' also applies them to the passed station.
    ''' </summary>
    Public Function SetStationExpanding(station As xml_node, expandings As xml_node) As Collection
        If station Is Nothing Or expandings Is Nothing Then Return Nothing

        Dim sw As New Stopwatch
        sw.Start()


        'get available modules of station
        Dim workforcesEnabled As Boolean = False
        Dim habs As Collection = Nothing
        ' A workforce method of "default" is treated as "argon", and a missing method turns
        ' workforce expansion off, so habs stays Nothing and SetWorkforcesExpanding returns early.
        If Not expandings("workforces") Is Nothing Then
            workforcesEnabled = expandings("workforces.enabled")
            Dim race As String = expandings("workforces.method")
            Select Case race
                Case "default"
                    race = "argon"
                Case Else
                    If race Is Nothing Then workforcesEnabled = False
            End Select

            If workforcesEnabled Then habs = GetHabitations(race)

        End If

        Dim waresEnabled As Boolean = False
        If Not expandings("resources") Is Nothing Then
            waresEnabled = expandings("resources.enabled")
        End If

        Dim storagesEnabled As Boolean = False
        If Not expandings("storages") Is Nothing Then
            storagesEnabled = expandings("storages.enabled")
        End If

        Dim Expanding() As Boolean = {workforcesEnabled,
            waresEnabled,
            storagesEnabled}

        Dim modules As New Collection
        ' All simulation works on a deep clone, so a partly expanded state never reaches the
        ' caller's station until ApplyStationExpanding runs.
        Dim sim_Station As xml_node = station.Clone(True, True)


        Dim description As String = Languages.GetText("{30188,24}") & ":"
        Dim cnt = 0

        Do
            cnt += 1

            ' On the first pass workforces are settled before wares, so factory output is computed
            ' on a staffed station; every pass then runs wares, workforces and storages in that
            ' order.
            If cnt = 1 Then
                If workforcesEnabled Then SetWorkforcesExpanding(sim_Station, expandings, habs, modules)
            End If

            If waresEnabled Then SetWaresExpanding(sim_Station, expandings, modules)

            If workforcesEnabled Then SetWorkforcesExpanding(sim_Station, expandings, habs, modules)

            If storagesEnabled Then SetStoragesExpanding(sim_Station, expandings, modules)

            Expanding = {workforcesEnabled,
                    waresEnabled,
                    storagesEnabled}

        Loop While StationHasExpanding(sim_Station,
                                       Expanding(0), Expanding(1), Expanding(2),
                                       expandings)

        'clean modules
        If storagesEnabled Then
            ' Storages the analyzer reports with no child nodes are dropped from the plan, keyed
            ' by the storage id, so they are not built on the real station.
            Dim Storages As xml_node = Analyzer_Station_Storages(sim_Station, False)

            If Not Storages Is Nothing Then
                For Each Storage As xml_node In Storages.Nodes
                    If Storage.Nodes.Count = 0 Then
                        If Not modules Is Nothing Then
                            If modules.Contains("storages") Then
                                If modules("storages").Contains(Storage("id")) Then
                                    modules("storages").Remove(Storage("id"))
                                End If
                            End If
                        End If

                    End If
                Next
            End If
        End If


        'apply changes to original
        ApplyStationExpanding(station, modules, habs, CInt(sim_Station("calculator.workforces.need")))

        sw.Stop()
        Debug.WriteLine("A. SetStationExpanding = %1".Replace("%1", sw.ElapsedMilliseconds.ToString))

        Return modules

    End Function
    ''' <summary>
    ''' Adds factories to cover every enabled ware whose hourly balance is negative or absent, and
    ''' accumulates per-factory counts in modules("factories").
    ''' </summary>
    Private Sub SetWaresExpanding(station As xml_node,
                                  expandings As xml_node,
                                  ByRef modules As Collection)

        Dim xWares As xml_node = expandings("resources")
        If xWares Is Nothing Then Return
        If Not CBool(xWares("enabled")) Then Return

        ' Balance is taken over 3600 seconds and keyed by ware id, so amounts are per hour.
        Dim sb As Collection = GetStationBalance(station, ui_draw.uiSortMethods.None, 3600.0F, "id")

        Dim connectionChanged As Boolean = False

        For Each xWare As xml_node In xWares.Nodes
            If Not xWare("enabled") Then Continue For

            Dim Ware As String = xWare("id")

            ' A ware that has no balance entry is still handled, with a deficit of 1 unit per
            ' hour.
            If sb.Contains(Ware) AndAlso sb(Ware)("amount") >= 0 Then Continue For

            Dim xMethod As xml_node = CType(Wares(Ware), xml_node).Nodes(xWare("method"))
            Dim Factory As String = xMethod("factories")
            Dim AdditionalFactories As Single = 1
            Dim WareAmount As Integer = 1
            Dim FactoryAmount As Integer = 1

            Dim xFactory As xml_node = GetMacro(Factory)
            If xFactory IsNot Nothing Then
                If Not xFactory("properties.production.queue.amount") Is Nothing Then
                    FactoryAmount = xFactory("properties.production.queue.amount")
                End If
            End If

            If sb.Contains(Ware) Then
                WareAmount = -sb(Ware)("amount")
            End If

            ' Hourly output of one factory is amount × (3600 / time) × queue amount. For example,
            ' 20 units every 600 s with a queue of 2 gives 20 × 6 × 2 = 240 per hour; each "work"
            ' effect then scales this by (1 + product), but only when workforces are enabled.
            Dim FactoryProduction As Integer = Fix(xMethod("amount") * (3600 / xMethod("time")) * FactoryAmount)
            If expandings("workforces") IsNot Nothing AndAlso expandings("workforces.enabled") AndAlso Not xMethod("effects") Is Nothing Then
                For Each xEffect As xml_node In xMethod("effects").Nodes
                    If xEffect("type") = "work" Then FactoryProduction = Fix(FactoryProduction * (1 + xEffect("product")))
                Next
            End If

            ' Factory count is the ceiling of deficit / output, and never less than 1. For
            ' example, a deficit of 500 against 240 per hour gives 2.08, so Fix gives 2, which is
            ' below 2.08, so 3 factories are added.
            AdditionalFactories = WareAmount / FactoryProduction
            If AdditionalFactories > 1 Then
                If Fix(AdditionalFactories) < WareAmount / FactoryProduction Then
                    AdditionalFactories = Fix(AdditionalFactories) + 1
                Else
                    AdditionalFactories = Fix(AdditionalFactories)
                End If
            Else
                AdditionalFactories = 1
            End If

            StationAddConnection(station,
                                 Factory,
                                 -1,
                                 False, True, True,
                                 CInt(AdditionalFactories))

            connectionChanged = True

            If Not modules.Contains("factories") Then modules.Add(New Collection, "factories")
            Dim fcc As Collection = modules("factories")

            Dim xfc As xml_node = Nothing
            ' The first time a factory is seen it gets an entry holding a clone of its macro's
            ' connections; later passes only raise its amount.
            If Not fcc.Contains(Factory) Then
                xfc = New xml_node("factory")
                xfc("id") = Factory

                If xFactory IsNot Nothing AndAlso Not xFactory("connections") Is Nothing Then
                    xfc.Nodes.Add(xFactory("connections").Clone())
                End If

                fcc.Add(xfc, Factory)

            End If

            xfc = fcc(Factory)
            xfc("amount") += AdditionalFactories

        Next

        ' StationUpdate runs once after the loop rather than per ware, so the balance read at the
        ' top stays fixed for this pass.
        If connectionChanged Then
            StationUpdate(station, True, True, True)
        End If

    End Sub
    ''' <summary>
    ''' Adds habitations to the simulated station until its workforce capacity covers the workforce
    ''' need, using habs as a list of (macro, capacity) pairs.
    ''' </summary>
    Private Sub SetWorkforcesExpanding(station As xml_node,
                                            expandings As xml_node,
                                            habs As Collection,
                                            ByRef modules As Collection)

        If habs Is Nothing Then Return

        Dim xWorkforces As xml_node = expandings("workforces")

        If xWorkforces Is Nothing Then Return

        Dim isEnabled As Boolean = xWorkforces("enabled")
        Dim race As String = xWorkforces("method")

        ' A positive value means capacity is short. When it is zero or below, the sub can still
        ' mark the station changed if workexist is out of step with max or need, so the
        ' recalculation below still runs.
        Dim workforcesToAdd As Integer = station("calculator.workforces.need") - station("calculator.workforces.max")
        Dim connectionChanged As Boolean = False
        If isEnabled And workforcesToAdd <= 0 AndAlso station("workexist") < station("calculator.workforces.max") Then
            connectionChanged = True
        ElseIf Not isEnabled Or workforcesToAdd = 0 Then
            Exit Sub
        End If

        Select Case race
            Case "default"
                race = "argon"
        End Select

        If workforcesToAdd <= 0 And Not station("workexist") = station("calculator.workforces.need") Then connectionChanged = True

        Do Until workforcesToAdd <= 0

            ' Each outer pass adds one habitation: the first in list order whose capacity covers
            ' what remains, or the last entry if none does. For example, with (A,250),(B,1000) and
            ' 1500 missing, B is added twice, because A is too small at 1500 and again at 500.
            For x As Integer = 1 To habs.Count
                Dim hb As String = habs(x)(0)
                Dim capa As Integer = habs(x)(1)

                If capa < workforcesToAdd And x <> habs.Count Then Continue For

                StationAddConnection(station,
                                     hb,
                                     -1,
                                     False, True, True,
                                     1)

                connectionChanged = True

                workforcesToAdd -= capa

                If Not modules.Contains("habitations") Then modules.Add(New Collection, "habitations")
                Dim hbc As Collection = modules("habitations")
                Dim x_hb As xml_node = Nothing
                ' Only one record per race is kept here and it carries no count; the real count is
                ' derived again from the simulated need in ApplyStationExpanding.
                If hbc.Contains(race) Then
                    Exit For
                Else
                    x_hb = New xml_node("habitation")
                    x_hb("race") = race
                    hbc.Add(x_hb, race)

                End If

                Exit For

            Next

        Loop

        If connectionChanged Then
            ' workexist is aligned to the need so later checks see the workforce as settled.
            station("workexist") = station("calculator.workforces.need")
            StationUpdate(station, True, True, True)
        End If

    End Sub
    ''' <summary>
    ''' Adds one storage module for each enabled ware whose cargo limit_volume is below 1, and
    ''' accumulates the planned capacity per ware.
    ''' </summary>
    Private Sub SetStoragesExpanding(station As xml_node,
                                     expandings As xml_node,
                                     ByRef modules As Collection)
        Dim xStorages As xml_node = Nothing
        If Not expandings("storages") Is Nothing Then
            xStorages = expandings("storages")
        End If


        Dim Cargoes As xml_node = GetStationCargos(station, False)

        Dim connectionChanged As Boolean = True

        ' xStorages is used without a Nothing check; SetStationExpanding only calls this when the
        ' "storages" node exists.
        For Each xWare As xml_node In xStorages.Nodes
            If Not xWare("enabled") Then Continue For

            Dim ware As String = xWare("id")
            ' Storage options are looked up for the configured race first and then for "other"; a
            ' ware with neither is skipped.
            Dim methods As Collection = GetStorages(xStorages("race"), ware)
            If methods Is Nothing Then methods = GetStorages("other", ware)


            If Not Cargoes Is Nothing Then
                If Cargoes.Nodes.Contains(ware) Then
                    If Cargoes.Nodes(ware)("limit_volume") >= 1 Then
                        Continue For
                    End If
                End If
            End If

            If methods Is Nothing Then Continue For

            ' Only the first option is used during simulation: element 0 is the macro and element
            ' 1 is its capacity.
            Dim xMethod() As Object = methods(1)
            StationAddConnection(station, xMethod(0),
                                 -1,
                                 False, True, True,
                                 1)

            connectionChanged = True
            If Not modules.Contains("storages") Then
                modules.Add(New Collection, "storages")
            End If

            Dim storage As Collection = modules("storages")
            Dim xStorage As xml_node = Nothing
            If Not storage.Contains(ware) Then
                xStorage = New xml_node("storage")
                xStorage("id") = ware
                xStorage("race") = xStorages("race")

                storage.Add(xStorage, ware)
            End If

            xStorage = storage(ware)
            ' Capacity accumulates across passes; ApplyStationExpanding later turns this total
            ' back into concrete modules.
            xStorage("capacity") += xMethod(1)

        Next

        If connectionChanged Then
            StationUpdate(station, True, True, True)
        End If

    End Sub
    ''' <summary>
    ''' Replays the plan onto the real station: factories by stored amount, habitations by the
    ''' workforce gap, and storages by accumulated capacity.
    ''' </summary>
    Private Sub ApplyStationExpanding(station As xml_node,
                                      modules As Collection,
                                      habs As Collection,
                                      workforces As Integer)

        If station Is Nothing Or modules.Count = 0 Then Exit Sub

        ' The flag starts True, so the final workexist assignment and StationUpdate run whenever
        ' modules is non-empty.
        Dim StationHasChanged As Boolean = True

        'apply factories
        If modules.Contains("factories") Then
            For Each x_factory As xml_node In modules("factories")
                Dim factory As xml_node = StationAddConnection(station,
                                                    x_factory("id"),
                                                    -1,
                                                    False, True, True,
                                                    x_factory("amount"))

                ' The connections cloned during planning are attached to the real factory so its
                ' sub-connections match the simulated one.
                If Not x_factory("connections") Is Nothing Then
                    factory.Nodes.Add(x_factory("connections").Clone)
                End If

                StationHasChanged = True

            Next
        End If

        If modules.Contains("habitations") And Not habs Is Nothing Then
            Dim habitation As xml_node = modules("habitations")(1)
            ' The gap is the simulated need passed in minus the real station's current max, so
            ' habitations are chosen again here instead of copied from the simulation.
            Dim WorkforcesToAdd As Integer = workforces - station("calculator.workforces.max")


            If WorkforcesToAdd > 0 Then
                Do Until WorkforcesToAdd <= 0

                    For x As Integer = 1 To habs.Count
                        Dim hb As String = habs(x)(0)
                        Dim capa As Integer = habs(x)(1)

                        ' Uses the same selection as SetWorkforcesExpanding, and each added
                        ' capacity is summed onto the single recorded habitation entry.
                        If capa < WorkforcesToAdd And x <> habs.Count Then Continue For

                        StationAddConnection(station,
                                             hb,
                                             -1,
                                             False, True, True,
                                             1)

                        StationHasChanged = True

                        habitation("capacity") += capa
                        WorkforcesToAdd -= capa

                        Exit For

                    Next

                Loop
            End If

        End If

        If modules.Contains("storages") Then
            For Each x_storage As xml_node In modules("storages")
                Dim methods As Collection = GetStorages(x_storage("race"), x_storage("id"))
                If methods Is Nothing Then methods = GetStorages("other", x_storage("id"))
                ' The planned total is read, then the entry is reset to 0 and rebuilt from what is
                ' actually added.
                Dim capacity As Integer = x_storage("capacity")

                'apply capacity
                x_storage("capacity") = 0
                If capacity > 0 Then
                    Do Until capacity <= 0

                        For x As Integer = 1 To methods.Count
                            Dim hb As String = methods(x)(0)
                            Dim capa As Integer = methods(x)(1)

                            ' A module is taken when it covers the remainder, is the last option,
                            ' or the next option exceeds the remainder; for the last option the
                            ' first test is already True, so methods(x + 1) is never read. For
                            ' example, with (S,1000),(M,5000) and 3000 needed, S is chosen three
                            ' times.
                            If Not (capa < capacity And x <> methods.Count) OrElse CInt(methods(x + 1)(1)) > capacity Then

                                Dim fc_inst As xml_node = StationAddConnection(station,
                                                                    hb,
                                                                    -1,
                                                                    False, True, True,
                                                                    1)

                                ' Each storage gets its macro's connections cloned onto the new
                                ' instance, when the macro and its connections exist.
                                Dim hbm As xml_node = GetMacro(hb)
                                If Not hbm Is Nothing Then
                                    If Not hbm("connections") Is Nothing Then
                                        fc_inst.Nodes.Add(hbm("connections").Clone)
                                    End If
                                End If
                                StationHasChanged = True

                                capacity -= capa
                                x_storage("capacity") += capa

                                Exit For
                            End If

                        Next

                    Loop
                End If

            Next
        End If

        If StationHasChanged Then
            ' workexist is set to the simulated need so the real station matches the simulated
            ' one.
            station("workexist") = workforces
            StationUpdate(station, True, True, True)
        End If


    End Sub
#End Region

#Region "SubodinatedInfo"

    ''' <summary>
    ''' Returns Nothing when either argument is Nothing; otherwise a "subodinatedInfo" node with an
    ''' overall sign and tooltip rows.
    ''' </summary>
    Public Function GetStationSubordinatedInfo(station As xml_node,
                                               complex As xml_node) As xml_node
        If station Is Nothing Or complex Is Nothing Then Return Nothing

        Dim subordinates As xml_node = Analyzer_Subordinates_Ships(station, complex)

        Dim subordinatedInfo As xml_node = Nothing

        Dim detailCount As Integer = 0
        Dim toolTip As ToolTipInfoString = Nothing
        Dim toolTips As New Collection
        Dim sign As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.ShipOK
        If Not subordinates Is Nothing AndAlso subordinates.Nodes.Count <> 0 Then
            For Each nodeGroup As xml_node In subordinates.Nodes
                ' Empty groups add neither a row nor any count.
                If nodeGroup.Nodes.Count = 0 Then Continue For

                detailCount += nodeGroup.Nodes.Count

                ' The result is used as a pair: element 0 is the group's exclamation tooltips and
                ' element 1 its state icon.
                Dim groupOutput = GetShipsGroupExclamations(nodeGroup, Languages.GetText("{1001,1503}"), 0)

                Dim tmpToolTips As Collection = groupOutput(0)

                ' The %s in the caption template is replaced by the text for the group index, then
                ' the ship count is appended, as in "Name (3)".
                Dim caption As String = Replace(Languages.GetText("{1001,8398}"), "%s", Languages.GetText("{20401," & nodeGroup("index").ToString & "}")).Trim &
                    " (" & nodeGroup.Nodes.Count.ToString & ")"

                Dim status As String = Languages.GetText(module_ship.Assignments(nodeGroup("assignmment"))("name"))
                Dim groupSign As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.ShipOK
                ' A group shows the returned icon only when it has exclamations and the icon is
                ' not NONE; otherwise it shows ShipOK.
                If Not tmpToolTips Is Nothing Then
                    If tmpToolTips.Count > 0 Then
                        If groupOutput(1) = uiSTYLES_STATE_ICON.NONE Then
                            groupSign = uiSTYLES_STATE_ICON.ShipOK
                        Else
                            groupSign = groupOutput(1)
                        End If
                    End If
                End If
                ' The overall sign is the highest group sign under the enum's ordering.
                If sign < groupSign Then sign = groupSign

                toolTip = New ToolTipInfoString
                toolTip.IsGroupCaption = True
                toolTip.Caption = caption
                toolTip.SignState = groupSign
                toolTip.Status = status
                toolTip.StatusColor = Color.Black
                toolTips.Add(toolTip)

            Next
            ' The summary row with the total ship count is inserted at position 1, so it always
            ' comes before the group rows.
            toolTip = New ToolTipInfoString
            toolTip.IsGroupCaption = True
            toolTip.Caption = Languages.GetText("{1001,1503}:")
            toolTip.SignState = sign
            toolTip.Status = detailCount
            toolTip.StatusColor = Color.Black
            toolTips.Add(toolTip, Before:=1)

            subordinatedInfo = New xml_node("subodinatedInfo")
            subordinatedInfo("sign") = sign
            subordinatedInfo("exclamations") = toolTips


        Else
            ' With no subordinates, a single summary row with ShipNone and a count of 0 is
            ' returned.
            sign = uiSTYLES_STATE_ICON.ShipNone
            toolTip = New ToolTipInfoString
            toolTip.IsGroupCaption = True
            toolTip.Caption = Languages.GetText("{1001,1503}:")
            toolTip.SignState = sign
            toolTip.Status = detailCount
            toolTip.StatusColor = Color.Black
            toolTips.Add(toolTip)

            subordinatedInfo = New xml_node("subodinatedInfo")
            subordinatedInfo("sign") = sign
            subordinatedInfo("exclamations") = toolTips

        End If

        Return subordinatedInfo

    End Function
#End Region

End Module
