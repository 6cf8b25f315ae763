' Builds tooltip rows for a station's account and food needs, reorders balance lists for display,
' and fills each build module's list of buildable ships. The two tooltip functions return a
' Collection of ui_draw.ToolTipInfoString rows, or Nothing when given no station. SortBalance
' replaces the caller's collection with a new one in the chosen order, keyed by id.
' SetBuildmodulesProducts resolves each build module's macro and passes it to
' SetBuildmoduleProducts, which writes the matching licensed ships under the module's
' buildprocessor node.
Partial Module module_Station

    ''' <summary>
    ''' Returns three group-caption rows in order: balance, minimum and maximum, each followed by
    ''' the translated credits suffix.
    ''' </summary>
    Public Function GetStationAccountExclamations(ByVal station As xml_node) As Collection

        If station Is Nothing Then Return Nothing

        Dim ToolTipInfoString As New ui_draw.ToolTipInfoString
        Dim ToolTipInfos As New Collection
        Dim text_credits As String = module_translate.Languages.GetText(" {1001,101}")

        'Account
        '-------
        ToolTipInfoString.IsGroupCaption = True
        ToolTipInfoString.Caption = module_translate.Languages.GetText("{1001,1908}")
        ' The pattern uses spaces as literal group separators, and unused leading placeholders
        ' leave only spaces, which Trim removes, so 1234567 becomes "1 234 567".
        ToolTipInfoString.Status = Format(station("account.amount"), "### ### ### ### ### ##0").Trim() & text_credits
        ToolTipInfoString.SignState = uiSTYLES_STATE_ICON.NONE
        ' Cases are tested in order, so a zero balance is red even when the minimum is higher;
        ' with a minimum of 1000, an amount of 500 is orange and 1500 is green.
        Select Case station("account.amount")
            Case 0
                ToolTipInfoString.StatusColor = Color.Red
            Case Is < station("account.min")
                ToolTipInfoString.StatusColor = Color.Orange
            Case Else
                ToolTipInfoString.StatusColor = Color.Green
        End Select
        ToolTipInfos.Add(ToolTipInfoString)

        ToolTipInfoString.IsGroupCaption = True
        ToolTipInfoString.Caption = module_translate.Languages.GetText("{1001,1909}")
        ToolTipInfoString.Status = Format(station("account.min"), "### ### ### ### ### ##0").Trim() & text_credits
        ToolTipInfoString.SignState = uiSTYLES_STATE_ICON.NONE
        ToolTipInfoString.StatusColor = Color.Black
        ToolTipInfos.Add(ToolTipInfoString)

        ToolTipInfoString.IsGroupCaption = True
        ToolTipInfoString.Caption = module_translate.Languages.GetText("{1001,1910}")
        ToolTipInfoString.Status = Format(station("account.max"), "### ### ### ### ### ##0").Trim() & text_credits
        ToolTipInfoString.SignState = uiSTYLES_STATE_ICON.NONE
        ToolTipInfoString.StatusColor = Color.Black
        ToolTipInfos.Add(ToolTipInfoString)

        Return ToolTipInfos
        'End: Account

    End Function

    ''' <summary>
    ''' Lists each food returned by GetFoodConsumption as a row and puts a total-cost caption row
    ''' first; amount and race are only passed through to that call.
    ''' </summary>
    Public Function GetStationFoodExclamations(ByVal station As xml_node, ByVal race As String, ByVal amount As Integer) As Collection

        If station Is Nothing Then Return Nothing

        'Food
        '----

        Dim ToolTipInfoString As New ui_draw.ToolTipInfoString
        Dim ToolTipInfos As New Collection

        'Results:
        '0: Amount
        '1: Price

        Dim foodconsume As Collection = GetFoodConsumption(amount, race, False, ui_draw.uiSortMethods.Name, 3600.0F)
        Dim total As Long = 0
        ' Stays Nothing when no consumption data is returned, so the total row then has no status
        ' text.
        Dim text_credits As String = Nothing

        If Not foodconsume Is Nothing Then

            For Each food As xml_node In foodconsume
                ToolTipInfoString.IsGroupCaption = False
                ToolTipInfoString.Caption = module_translate.Languages.GetText(food("name"))
                ToolTipInfoString.Status = "-" & Format(-food("amount"), "### ### ### ### ### ##0").Trim()
                ToolTipInfoString.SignState = uiSTYLES_STATE_ICON.NONE
                Select Case food("amount")
                    Case 0
                        ToolTipInfoString.StatusColor = Color.Gray
                    Case Else
                        ToolTipInfoString.StatusColor = Color.DarkRed
                End Select
                ToolTipInfos.Add(ToolTipInfoString)
                ' Prices are summed here and shown negated below, so prices of 120 and 80 give a
                ' total of 200, shown as "-200".
                total += food("price")
            Next
            text_credits = Format(-total, "### ### ### ### ### ##0").Trim() & " " & module_translate.Languages.GetText("{1001,101}")

        Else

            ' Placeholder row used in place of the food list when there is no consumption data.
            ToolTipInfoString.IsGroupCaption = False
            ToolTipInfoString.Caption = module_translate.Languages.GetText("{1001,39}")
            ToolTipInfoString.StatusColor = Color.Black
            ToolTipInfoString.SignState = uiSTYLES_STATE_ICON.NONE
            ToolTipInfos.Add(ToolTipInfoString)

        End If

        ToolTipInfoString.IsGroupCaption = True
        ToolTipInfoString.Caption = module_translate.Languages.GetText("{1001,8411}:")
        ToolTipInfoString.StatusColor = Color.Black
        ToolTipInfoString.Status = text_credits
        ToolTipInfoString.SignState = uiSTYLES_STATE_ICON.NONE
        ' Before index 1 inserts the total ahead of the food rows, so it becomes the first entry
        ' even though it is built last.
        ToolTipInfos.Add(ToolTipInfoString, , 1)

        Return ToolTipInfos
        'End: Food

    End Function

    ''' <summary>
    ''' Reorders balance by building a new Collection and assigning it to the ByRef argument, so the
    ''' caller's variable points at the new list and the original collection object is not
    ''' reordered. Id keeps the current order, and a Nothing list is ignored. Output items are keyed
    ''' by id, so a repeated key makes Collection.Add throw, except in the Name branch.
    ''' </summary>
    Public Sub SortBalance(ByRef balance As Collection, ByVal sort As ui_draw.uiSortMethods)


        If balance Is Nothing Then Return

        Select Case sort


            Case ui_draw.uiSortMethods.Id
            ' Entries fall into three groups, output in this order: both figures non-negative with
            ' at least one positive; one positive and one negative; both zero or below.
            Case ui_draw.uiSortMethods.Balance

                'Platz schaffen
                Dim balancedebit As New SortedList(Of Double, xml_node)
                Dim balancecredit As New SortedList(Of Double, xml_node)
                Dim balanceneutral As New SortedList(Of Double, xml_node)

                For Each bal As xml_node In balance

                    If (bal("debit") > 0.0 And bal("credit") = 0.0) Or
                       (bal("debit") = 0.0 And bal("credit") > 0.0) Or
                       (bal("debit") > 0.0 And bal("credit") > 0.0) Then

                        ' Negating the amount makes the ascending SortedList yield the largest
                        ' amounts first; the mixed group below uses the plain amount and so runs
                        ' smallest first.
                        Dim amount As Double = -bal("amount")
                        ' SortedList rejects duplicate keys, so equal amounts are nudged up by
                        ' 0.000001 until unique; two amounts of 5 get keys -5 and -4.999999, and
                        ' the entry seen first stays first.
                        Do While balancedebit.ContainsKey(amount)
                            amount += 0.000001
                        Loop
                        balancedebit.Add(amount, bal)

                    ElseIf (bal("debit") > 0.0 And bal("credit") < 0.0) Or
                           (bal("debit") < 0.0 And bal("credit") > 0.0) Then

                        Dim amount As Double = bal("amount")
                        Do While balancecredit.ContainsKey(amount)
                            amount += 0.000001
                        Loop
                        balancecredit.Add(amount, bal)

                    ElseIf bal("debit") <= 0.0 And bal("credit") <= 0.0 Then

                        Dim amount As Double = -bal("amount")
                        Do While balanceneutral.ContainsKey(amount)
                            amount += 0.000001
                        Loop
                        balanceneutral.Add(amount, bal)

                    End If

                Next

                balance = New Collection
                For Each entry As KeyValuePair(Of Double, xml_node) In balancedebit
                    balance.Add(entry.Value, entry.Value("id"))
                Next

                For Each entry As KeyValuePair(Of Double, xml_node) In balancecredit
                    balance.Add(entry.Value, entry.Value("id"))
                Next

                For Each entry As KeyValuePair(Of Double, xml_node) In balanceneutral
                    balance.Add(entry.Value, entry.Value("id"))
                Next

            Case ui_draw.uiSortMethods.Amount, ui_draw.uiSortMethods.Exist

                Dim param As String = "amount"
                ' Exist sorts by the exist value instead of amount, using the same grouping.
                If sort = ui_draw.uiSortMethods.Exist Then param = "exist"
                'Platz schaffen
                Dim balancedebit As New SortedList(Of Double, xml_node)
                Dim balancecredit As New SortedList(Of Double, xml_node)
                Dim balanceneutral As New SortedList(Of Double, xml_node)

                For Each bal As xml_node In balance

                    If bal(param) > 0 Then

                        ' Positive values are negated so that larger ones come first; 10, 3 and 7
                        ' come out as 10, 7, 3.
                        Dim amount As Double = -bal(param)
                        Do While balancedebit.ContainsKey(amount)
                            amount += 0.000001
                        Loop
                        balancedebit.Add(amount, bal)

                    ElseIf bal(param) = 0 Then

                        Dim amount As Double = bal(param)
                        Do While balanceneutral.ContainsKey(amount)
                            amount += 0.000001
                        Loop
                        balanceneutral.Add(amount, bal)

                    Else

                        ' Negative values are also negated, so the one nearest zero comes first
                        ' and -1 precedes -5.
                        Dim amount As Double = -bal(param)
                        Do While balancecredit.ContainsKey(amount)
                            amount += 0.000001
                        Loop
                        balancecredit.Add(amount, bal)

                    End If

                Next

                ' Output order is positive values, then zero, then negative values.
                balance = New Collection
                For Each entry As KeyValuePair(Of Double, xml_node) In balancedebit
                    Dim id As String = entry.Value("id")
                    ' Defence nodes get their volume appended to the key, so items that share an
                    ' id but differ in volume can be added as separate keyed entries.
                    If entry.Value.Name = "defence" Then id = entry.Value("id") & "_" & entry.Value("volume")
                    balance.Add(entry.Value, id)
                Next

                For Each entry As KeyValuePair(Of Double, xml_node) In balanceneutral
                    Dim id As String = entry.Value("id")
                    If entry.Value.Name = "defence" Then id = entry.Value("id") & "_" & entry.Value("volume")
                    balance.Add(entry.Value, id)
                Next

                For Each entry As KeyValuePair(Of Double, xml_node) In balancecredit
                    Dim id As String = entry.Value("id")
                    If entry.Value.Name = "defence" Then id = entry.Value("id") & "_" & entry.Value("volume")
                    balance.Add(entry.Value, id)
                Next

            Case ui_draw.uiSortMethods.Name

                Dim balancename As New SortedList(Of String, xml_node)
                For Each ware As xml_node In balance

                    ' The sort text is the translated name, prefixed by the index and an
                    ' underscore when an index exists, so indexed items sort by index first.
                    Dim text As String = module_translate.Languages.GetText(ware("name"))
                    If ware("index") IsNot Nothing Then text = ware("index") & "_" & text
                    ' Falls back to the id only when the translation yields Nothing and there is
                    ' no index.
                    If text Is Nothing Then text = ware("id")
                    Dim name As String = text
                    Dim doublename As Integer = 1
                    ' Repeated names get _1, _2 and so on as suffixes, so two "Hull" entries
                    ' become "Hull" and "Hull_1" and both stay in name order.
                    Do While balancename.ContainsKey(name)
                        name = text & "_" & doublename
                        doublename += 1
                    Loop
                    text = name
                    balancename.Add(text, ware)

                Next

                balance = New Collection
                For Each ware As KeyValuePair(Of String, xml_node) In balancename
                    Dim id As String = ware.Value("id")
                    If ware.Value.Name = "defence" Then id = ware.Value("id") & "_" & ware.Value("volume")
                    ' An item whose key is already taken is still added, without a key, so no
                    ' entry is dropped.
                    If Not balance.Contains(id) Then
                        balance.Add(ware.Value, id)
                    Else
                        balance.Add(ware.Value)
                    End If
                Next

        End Select

    End Sub

    ''' <summary>
    ''' Resolves each build module's macro, preferring module_modules.Buildmodules over
    ''' main.GetMacro, then fills that module's buildable ships.
    ''' </summary>
    Public Sub SetBuildmodulesProducts(ByVal station As xml_node)

        If station Is Nothing Then Return

        Dim stationbuildmodules As Collection = StationGetBuildmodules(station)
        If stationbuildmodules Is Nothing Then Return

        For Each buildmodule As xml_node In stationbuildmodules

            Dim buildmodule_macro As String = buildmodule("macro")

            Dim macromodule As xml_node = Nothing
            If module_modules.Buildmodules.Contains(buildmodule_macro) Then
                macromodule = module_modules.Buildmodules(buildmodule_macro)
            Else
                macromodule = main.GetMacro(buildmodule_macro)
            End If
            ' A macro found in neither source raises a runtime error, which stops the loop before
            ' the remaining modules are handled.
            If macromodule Is Nothing Then Error 11

            SetBuildmoduleProducts(station, buildmodule, macromodule)

        Next

    End Sub

    ''' <summary>
    ''' Gathers every ship whose class is among the component's builder classes and that is licensed
    ''' to the station's owner, and stores them as ship nodes under the connection's buildprocessor.
    ''' </summary>
    Private Sub SetBuildmoduleProducts(ByVal station As xml_node, ByVal connection As xml_node, ByVal component As xml_node)

        If station Is Nothing Or
            connection Is Nothing Or
            component Is Nothing Then Return

        If module_ship.Ships Is Nothing Then Return

        Dim owner As String = station("owner")

        If component("properties.builder.classes") Is Nothing Then Return
        ' Classes come from a space-separated list, and a ship qualifies only when its class
        ' equals one of the entries exactly.
        Dim classes As String() = component("properties.builder.classes").Split(" ")
        If classes.Length = 0 Then Return


        Dim shipmodules As New Collection
        For Each ship As xml_node In module_ship.Ships
            If classes.Contains(ship("class")) Then

                Dim ware As String = ship("ware")
                ' Ships without a ware or without licenses are skipped; Or evaluates both sides,
                ' which is harmless here because the Is Nothing tests do not throw.
                If ware Is Nothing Or ship("licenses") Is Nothing Then Continue For
                If ship("licenses").Nodes.Count = 0 Then Continue For
                If Not ship("licenses").Nodes.Contains(owner) Then Continue For
                ' The ware is the collection key, so only the first ship found for each ware is
                ' kept.
                If shipmodules.Contains(ware) Then Continue For

                Dim shipmodule As New xml_node("ship")
                shipmodule("class") = ship("class")
                shipmodule("id") = ware
                shipmodule("enabled") = True
                shipmodules.Add(shipmodule, ware)

            End If
        Next
        ' With no matching ship the connection is left unchanged, keeping any earlier
        ' buildprocessor content.
        If shipmodules.Count = 0 Then Return

        If connection("buildprocessor") Is Nothing Then connection.Nodes.Add(New xml_node("buildprocessor"))
        ' The buildprocessor's children are replaced wholesale by the new list rather than merged
        ' with it.
        connection("buildprocessor").Nodes = shipmodules

    End Sub

End Module
