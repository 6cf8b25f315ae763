Partial Module module_Station

    ''' <summary>
    ''' Return the galaxy of the given station or civil ship.
    ''' </summary>
    Public Function GetStationGalaxy(ByVal station As xml_node) As xml_node

        'set mark
        mIsDefaulGalaxy = True

        'checks
        If station Is Nothing OrElse Not station("class") = "station" Then Return Nothing 'error

        'parent is undefined > use DEFAULT as parrent
        'station in default galaxy do not have parent or parent is the galaxy and not zone
        If station("parent") Is Nothing Or Not TypeOf station("parent") Is xml_node Then
            Return GalaxyDefaults
        End If

        'get galaxy node
        If station("parent")("class") = "zone" Then
            ' Four parent levels above the parent zone is the node treated as the galaxy. If that
            ' node is missing or marked default, GalaxyDefaults is returned and the mark stays
            ' True.
            Dim zone As xml_node = station("parent")("parent")("parent")("parent")
            If zone Is Nothing OrElse zone("default") Then
                Return GalaxyDefaults
            Else
                ' This line is only reached when "default" is not set, so the mark is cleared here
                ' for this non-default galaxy.
                mIsDefaulGalaxy = zone("default")
                Return zone
            End If
        Else
            Return GalaxyDefaults
        End If

    End Function


    ''' <summary>
    ''' Return string collection with tooltip info about ware balance (exclamation position id=1). groups {1}.n, values {1}.n.0
    ''' </summary>
    Public Function GetStationAnalizeExclamation(ByVal station As xml_node, ByVal analizedWareId As String, Optional ByVal checkRelation As Boolean = False, Optional ByVal relations As Collection = Nothing) As Collection
        If station Is Nothing Or analizedWareId Is Nothing Then Return Nothing

        Dim infoString As New ui_draw.ToolTipInfoString
        Dim info As New Collection
        Dim balance As Long = 0
        Dim isBarDefined As Boolean = False

        'set relation state
        If checkRelation And relations Is Nothing Then checkRelation = False


        'check relations only for player
        Dim isCheckAllowed As Boolean = True
        ' If the owner has no entry in relations, or no "player" entry, relation stays 0 and the
        ' check stays allowed. Only a relation below -10 hides the balance and offer rows.
        If checkRelation And Not relations Is Nothing AndAlso Not station("owner") Is Nothing Then
            'check relations for player
            Dim relation As Single = 0
            If relations.Contains(station("owner")) Then
                For Each faction As xml_node In relations(station("owner"))("relations").Nodes
                    If faction("faction") = "player" Then relation = ui_GetRelation(faction("relation")) : Exit For
                Next
            End If

            'check if exclamation is allowed
            If relation < -10 Then
                isCheckAllowed = False
            End If
        End If

        ' When the check is not allowed, info stays empty. The "no balance" row and the station
        ' caption are still added.
        If isCheckAllowed Then

            'ware has balance
            If station("calculator.balance").Nodes.Contains(analizedWareId) Then
                'get balance values
                Dim balanceNode As xml_node = station("calculator.balance").Nodes(analizedWareId)
                ' balance drives the caption sign below. It stays 0 when the ware has no balance
                ' entry or the check is not allowed.
                balance = balanceNode("amount") 'amount without supply and demand

                'set info string
                If balance <> 0 Then
                    'amount
                    Dim col As Color = Color.Gray
                    ' Trim removes the leading spaces left by unused digit groups, so 1234567
                    ' shows as "+1 234 567". The zero case is excluded by the If above, so this
                    ' format never has to print 0.
                    Dim info1 As String = Format(Math.Abs(balance), "### ### ### ###").Trim
                    If balance > 0 Then
                        info1 = "+" & info1
                        col = Color.LimeGreen
                    End If
                    If balance < 0 Then
                        info1 = "-" & info1
                        col = Color.DarkRed
                    End If
                    'set object
                    infoString = New ui_draw.ToolTipInfoString
                    infoString.IsGroupCaption = True
                    infoString.Caption = Languages.GetText("{1001,2004}:")
                    infoString.SignState = uiSTYLES_STATE_ICON.NONE
                    infoString.Status = info1
                    infoString.StatusColor = col
                    info.Add(infoString)

                    'wares total debit
                    infoString = New ui_draw.ToolTipInfoString
                    infoString.IsGroupCaption = False
                    infoString.Caption = Space(4) & Languages.GetText("{1001,1600}")
                    infoString.SignState = uiSTYLES_STATE_ICON.NONE 'no sign for hilghlight, debit has negative sing left from basic value

                    'set string
                    Dim infoStr As String = Format(Math.Abs(balanceNode("debit")), "### ### ### ##0").Trim
                    If balanceNode("debit") > 0 Then infoStr = "+" & infoStr 'allways zero or negative by designe
                    infoString.Status = infoStr 'zero really is debit of zero
                    infoString.StatusColor = Color.Black
                    info.Add(infoString) 'collection of string info


                    'wares total credit
                    infoString = New ui_draw.ToolTipInfoString
                    infoString.IsGroupCaption = False
                    infoString.Caption = Space(4) & Languages.GetText("{1001,1609}")
                    infoString.SignState = uiSTYLES_STATE_ICON.NONE 'no sign for hilghlight, credit has positive sing left from basic value

                    'set string
                    infoStr = Format(Math.Abs(balanceNode("credit")), "### ### ### ##0").Trim
                    If balanceNode("credit") < 0 Then infoStr = "-" & infoStr 'allways zero or positive by designe
                    infoString.Status = infoStr 'zero really is credit of zero
                    infoString.StatusColor = Color.Black
                    info.Add(infoString) 'collection of string info

                End If

            End If

            'ware have buy offer
            If (Not station("offers.buy") Is Nothing AndAlso station("offers.buy").Nodes.Contains(analizedWareId)) Then
                'add group caption
                If isBarDefined = False Then
                    infoString = New ui_draw.ToolTipInfoString
                    infoString.IsGroupCaption = True
                    infoString.Caption = Languages.GetText("{1001,1113}:")
                    infoString.SignState = uiSTYLES_STATE_ICON.NONE 'set group sing
                    info.Add(infoString)
                    isBarDefined = True
                End If

                'get node
                Dim offerNode As xml_node = station("offers.buy").Nodes(analizedWareId)

                'amount
                infoString = New ui_draw.ToolTipInfoString
                infoString.IsGroupCaption = False
                infoString.Caption = Space(4) & Languages.GetText("{1001,2954}")
                infoString.SignState = uiSTYLES_STATE_ICON.NONE 'internal calculation no need to show sing

                'set string
                Dim amount As String = Format(offerNode("amount"), "### ### ### ##0").Trim
                ' Prices are kept in hundredths, so 12345 shows as 123.45 followed by the currency
                ' text.
                Dim price As String = Format(offerNode("price") / 100, "### ### ##0.#0").Trim & Languages.GetText("{1001,101}").Trim

                'get discount
                Dim discount As Single = GetDiscount(offerNode("id"), offerNode("price") / 100)
                ' The percent format multiplies by 100, so 0.15 shows as "15%". A negative value
                ' already carries its minus, and only a positive value gets "+" added.
                Dim discountStr As String = Format(discount, "##0%")

                'set color
                infoString.StatusColor = Color.Black
                ' For a buy offer a positive discount is shown green.
                If discount > 0 Then
                    discountStr = "+" & discountStr
                    infoString.StatusColor = Color.Green
                End If

                infoString.Status = amount & " x " & price & " (" & discountStr & ")" 'positive or zero by designe, do not add sing
                info.Add(infoString)

            End If

            'ware have sell offer
            If (Not station("offers.sell") Is Nothing AndAlso station("offers.sell").Nodes.Contains(analizedWareId)) Then
                'add group caption
                If isBarDefined = False Then
                    infoString = New ui_draw.ToolTipInfoString
                    infoString.IsGroupCaption = True
                    infoString.Caption = Languages.GetText("{1001,1113}:")
                    infoString.SignState = uiSTYLES_STATE_ICON.NONE
                    info.Add(infoString)
                    isBarDefined = True
                End If

                'get node
                Dim offerNode As xml_node = station("offers.sell").Nodes(analizedWareId)

                'amount
                infoString = New ui_draw.ToolTipInfoString
                infoString.IsGroupCaption = False
                infoString.Caption = Space(4) & Languages.GetText("{1001,2955}")
                infoString.SignState = uiSTYLES_STATE_ICON.NONE 'do not show sing with color

                'set string
                Dim amount As String = Format(offerNode("amount"), "### ### ### ##0").Trim
                Dim price As String = Format(offerNode("price") / 100, "### ### ##0.#0").Trim & Languages.GetText("{1001,101}").Trim

                'get discount
                Dim discount As Single = GetDiscount(offerNode("id"), offerNode("price") / 100)
                Dim discountStr As String = Format(discount, "##0%")

                'set color
                infoString.StatusColor = Color.Black
                ' For a sell offer the colouring is reversed: a negative discount is green and a
                ' positive one stays black.
                If discount > 0 Then
                    discountStr = "+" & discountStr
                ElseIf discount < 0 Then
                    infoString.StatusColor = Color.Green
                End If

                infoString.Status = amount & " x " & price & " (" & discountStr & ")" 'positive or zero by designe, do not add sing
                info.Add(infoString)

            End If

        End If

        'add empty row
        If info.Count = 0 Then
            infoString = New ui_draw.ToolTipInfoString 'ware have no balance
            infoString.IsGroupCaption = False
            infoString.Caption = Languages.GetText("{1001,39}")
            infoString.SignState = uiSTYLES_STATE_ICON.NONE
            info.Add(infoString)
        End If

        'get caption for tooltip in form X owner, location.macro, (code)
        Dim caption As String = GetStationName(station, True, True, True)
        If Not station("code") Is Nothing Then
            caption &= " (" & station("code") & ")"
        End If
        ' The caption ends with a colon whether or not a code is present.
        caption &= ":"

        Dim captionColor As Color = uiGetFactionColor(station("owner"), True)
        ' Item 1 of these params is passed to the background image together with the caption
        ' colour.
        Dim stationUiParams As Object = GetStationMapParams(station)

        infoString = New ui_draw.ToolTipInfoString
        infoString.IsGroupCaption = True
        infoString.Caption = caption
        infoString.CaptionColor = captionColor

        'set sign
        If balance = 0 Then
            ' A missing balance entry and a skipped check give the same sign as a real zero
            ' balance.
            infoString.SignState = ui_draw.uiSTYLES_STATE_ICON.Unused
        ElseIf balance > 0 Then
            infoString.SignState = ui_draw.uiSTYLES_STATE_ICON.BalancePlus
        Else
            infoString.SignState = ui_draw.uiSTYLES_STATE_ICON.BalanceMinus
        End If


        ' analizedWareId must be a key of Wares. This is not checked here, unlike the balance and
        ' offer lookups.
        infoString.Status = Languages.GetText(Wares(analizedWareId)("name")) 'set ware name as station notes
        infoString.StatusColor = ui_WareTransportColor(Wares(analizedWareId)("transport"))

        'set background item svg image (uses RaceID as param)
        infoString.SvgParams = {stationUiParams(1), captionColor}

        ' Inserted before item 1, so the station caption is always the first row.
        info.Add(infoString, , 1) 'insert as first item

        Return info

    End Function

    ''' <summary>
    ''' Return string collection with tooltip info about all wares balance. groups {1}.n, values {1}.n.0
    ''' </summary>
    Public Function GetStationBalanceExclamations(ByVal station As xml_node) As Collection
        If station Is Nothing Then Return Nothing

        Dim infoString As New ui_draw.ToolTipInfoString
        Dim info As New Collection
        Dim balance As Long = 0

        'get values
        If Not station("calculator.balance") Is Nothing AndAlso station("calculator.balance").Nodes.Count > 0 Then

            'get all wares balance to ware name sorted list
            Dim producers As New SortedList(Of String, xml_node)
            Dim consumers As New SortedList(Of String, xml_node)
            Dim mixed As New SortedList(Of String, xml_node)
            Dim stored As New SortedList(Of String, xml_node)

            'separate producers and consumers
            For Each wareBalance As xml_node In station("calculator.balance").Nodes
                'add ware to list
                producers.Add(Languages.GetText(wareBalance("name")), wareBalance) 'temporary add to production list

                ' Each ware goes into exactly one of consumers, mixed or stored. Debit above zero
                ' with no credit means consumer, debit above zero with credit means mixed, and
                ' debit of zero or below means stored. Keys are translated names, so two wares
                ' with the same name make SortedList.Add throw.
                If wareBalance("debit") > 0 Then
                    If wareBalance("credit") = 0 Then
                        consumers.Add(Languages.GetText(wareBalance("name")), wareBalance) 'produce only consumable wares
                    Else
                        mixed.Add(Languages.GetText(wareBalance("name")), wareBalance)
                    End If
                Else
                    stored.Add(Languages.GetText(wareBalance("name")), wareBalance) 'produce all other balance wares to production
                End If
            Next

            'convert sorted list to tooltip string object
            For i = 1 To 3
                Dim currentList As SortedList(Of String, xml_node) = Nothing
                Dim groupName As String = ""

                ' Group order in the tooltip follows this case order: consumers, then mixed, then
                ' stored. Each group is sorted by ware name.
                Select Case i
                    Case 1
                        currentList = consumers : groupName = Languages.GetText("{1001,46}:")
                    Case 2
                        currentList = mixed : groupName = Languages.GetText("{1001,6100}:")
                    Case 3
                        currentList = stored : groupName = Languages.GetText("{1001,41}:")
                End Select

                'there is not wares in linst
                If currentList.Count = 0 Then Continue For

                'set group caption
                infoString = New ui_draw.ToolTipInfoString
                infoString.IsGroupCaption = True
                infoString.Caption = groupName
                infoString.SignState = uiSTYLES_STATE_ICON.NONE 'do not use highlight
                info.Add(infoString)


                'set balance values, the sorted list do not support descendent element change (do not assign a Value to an XmlNodei type Key)
                For Each balanceEntry As KeyValuePair(Of String, xml_node) In currentList
                    Dim wareBalance As xml_node = balanceEntry.Value
                    infoString = New ui_draw.ToolTipInfoString
                    infoString.IsGroupCaption = False
                    infoString.Caption = Space(4) & balanceEntry.Key
                    infoString.SignState = uiSTYLES_STATE_ICON.NONE 'do not use highlight

                    infoString.Status = Format(Math.Abs(wareBalance("amount")), "### ### ### ##0").Trim
                    infoString.StatusColor = Color.Gray

                    ' The ware id lets a row be matched back to its ware.
                    infoString.Tag = wareBalance("id")

                    ' A zero amount gets no sign and is shown dark gray.
                    Select Case wareBalance("amount")
                        Case Is > 0
                            infoString.StatusColor = Color.Green
                            infoString.Status = "+" & infoString.Status
                        Case Is < 0
                            infoString.StatusColor = Color.DarkRed
                            infoString.Status = "-" & infoString.Status
                        Case Else
                            infoString.StatusColor = Color.DarkGray
                    End Select

                    ' Only the mixed group shows the parts. A debit of 200 with a credit of -150
                    ' adds " (200 | 150)".
                    If i = 2 Then infoString.Status &= " (" & Format(wareBalance("debit"), "### ### ### ##0").Trim & " | " & Format(Math.Abs(wareBalance("credit")), "### ### ### ##0").Trim & ")"

                    info.Add(infoString)
                Next

            Next

        End If

        If info.Count = 0 Then
            infoString = New ui_draw.ToolTipInfoString 'ware have no balance
            infoString.IsGroupCaption = False
            infoString.Caption = Languages.GetText("{1001,39}")
            infoString.SignState = uiSTYLES_STATE_ICON.NONE
            info.Add(infoString)
        End If


        'get item exclamation for the ware
        'calculation with price deviation, reserves, etc
        Dim tradeNotification As ui_draw.ToolTipInfoString = Nothing
        ' Item 1 of the returned collection is used. When it is Nothing an empty row is inserted
        ' instead, so the balance rows always start at position 2.
        Dim notify = GetStationExclamations(station, True, True, True, True, False)(1) 'position 1 is tradeNotification
        If notify Is Nothing Then
            tradeNotification = New ui_draw.ToolTipInfoString
        Else
            tradeNotification = notify
        End If

        info.Add(tradeNotification, , 1) 'position 1 it the balance info

        Return info

    End Function


    ''' <summary>
    ''' Return string collection with tooltip info about the station workforce exclamations. groups {1}.n.0
    ''' </summary>
    Public Function GetStationWorkforceExclamations(ByVal station As xml_node) As Collection
        If station Is Nothing Then Return Nothing

        Dim infoString As New ui_draw.ToolTipInfoString
        Dim info As New Collection

        'get calculator workforce
        Dim calcWorkforce As xml_node = station("calculator.workforces")

        'get exclamations
        infoString.IsGroupCaption = True
        infoString.Caption = Languages.GetText("{1001,8412}")
        infoString.Status = station("workexist")
        infoString.SignState = uiSTYLES_STATE_ICON.NONE
        ' Zero is tested first, so zero workers with a non-zero need show red, not orange. Less
        ' than the need shows orange, and need or more shows green.
        Select Case station("workexist")
            Case 0 : infoString.StatusColor = Color.Red
            Case Is < calcWorkforce("need") : infoString.StatusColor = Color.Orange
            Case Else : infoString.StatusColor = Color.Green
        End Select
        ' When nothing is needed, gray overrides the colour chosen above.
        If calcWorkforce("need") = 0 Then infoString.StatusColor = Color.Gray
        info.Add(infoString)

        infoString.IsGroupCaption = True
        infoString.Caption = Languages.GetText("{1001,8413}")
        infoString.Status = calcWorkforce("need")
        infoString.SignState = uiSTYLES_STATE_ICON.NONE
        If calcWorkforce("need") = 0 Then
            infoString.StatusColor = Color.Gray
        Else
            infoString.StatusColor = Color.Black
        End If
        info.Add(infoString)

        infoString.IsGroupCaption = True
        infoString.Caption = Languages.GetText("{1001,2451}")
        infoString.Status = calcWorkforce("max")
        infoString.SignState = uiSTYLES_STATE_ICON.NONE
        ' Same colour rules as the workers row, this time comparing capacity with the need.
        Select Case calcWorkforce("max")
            Case 0 : infoString.StatusColor = Color.Red
            Case Is < calcWorkforce("need") : infoString.StatusColor = Color.Orange
            Case Else : infoString.StatusColor = Color.Green
        End Select
        If calcWorkforce("need") = 0 Then infoString.StatusColor = Color.Gray
        info.Add(infoString)


        'return
        Return info

    End Function


End Module
