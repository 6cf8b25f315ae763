Partial Module module_map

    ''' <summary>
    ''' Get sector state for map tooltip as collection of rows
    ''' Return proper table row for map tooltip
    ''' </summary>
    ''' <param name="sector"></param>
    ''' <param name="analizedWareId"></param>
    ''' <param name="checkRelation">If True then show only if embargo or status known</param>
    ''' <param name="relations">Relations are needed if checkRelation</param>
    Public Function GetSectorAnalizeExclamation(ByVal sector As xml_node, ByVal analizedWareId As String, ByVal checkRelation As Boolean, ByVal relations As Collection, ByVal showOffers As Boolean) As Collection
        ' Both inputs are required. The caller gets Nothing rather than an empty collection, so it
        ' has to handle a Nothing result.
        If sector Is Nothing Or analizedWareId Is Nothing Then Return Nothing

        ' sectorValue only changes when trade data is found. It decides the sign on the header
        ' row, so a sector with mining data only keeps 0 and gets no sign.
        Dim tti As New ui_draw.ToolTipInfoString, result As New Collection, sectorValue As Long = 0
        ' If no relations collection is passed, the relation filter is dropped and every sector is
        ' analysed without it.
        If checkRelation And relations Is Nothing Then checkRelation = False

        'obchod
        Dim trade As xml_node = GetSectorAnalyzerWare(sector, analizedWareId, checkRelation, relations)
        ' In offers mode the analyzer ware node is replaced by the ware's entry under
        ' analyzer.offers. If that entry is missing, trade becomes Nothing and only the mining or
        ' placeholder rows follow.
        If showOffers Then
            trade = sector("analyzer.offers")
            If trade.Nodes.Contains(analizedWareId) Then trade = trade.Nodes(analizedWareId) Else trade = Nothing
        End If

        'minings
        Dim minings As Collection = GetSectorAnalyzerMinings(sector)

        'analyze
        If trade IsNot Nothing Then
            If Not showOffers Then

                'sector demand - supply
                sectorValue = trade("amount")
                ' The format has only # placeholders, so a zero balance gives an empty gray
                ' status. The sign is dropped by Abs and added back below, so -12500 is shown as
                ' "-12 500" in dark red.
                Dim statusColor As Color = Color.Gray, status As String = Format(Math.Abs(sectorValue), "### ### ### ###").Trim
                If sectorValue > 0 Then
                    status = "+" & status
                    statusColor = Color.Green
                End If
                If sectorValue < 0 Then
                    status = "-" & status
                    statusColor = Color.DarkRed
                End If
                ' The group caption shows how many manufacturers and consumers there are, for
                ' example "(3)" for 2 manufacturers plus 1 consumer.
                Dim number As Integer = trade("manufacturers") + trade("consumers")
                tti = New ui_draw.ToolTipInfoString With {.IsGroupCaption = True, .Caption = module_translate.Languages.GetText("{1001,2004}") & " (" & number & "): ", .SignState = uiSTYLES_STATE_ICON.NONE, .Status = status, .StatusColor = statusColor}
                result.Add(tti)

                'production
                If trade("manufacturers") > 0 Then
                    ' The format ends in ##0, so a zero debit still shows "0". A plus sign is
                    ' added only for a positive debit.
                    tti = New ui_draw.ToolTipInfoString With {.IsGroupCaption = False, .Caption = Space(4) & module_translate.Languages.GetText("{1001,1600}") & " (" & trade("manufacturers") & ")", .SignState = uiSTYLES_STATE_ICON.NONE, .Status = Format(Math.Abs(trade("debit")), "### ### ### ##0").Trim, .StatusColor = Color.Black}
                    If trade("debit") > 0 Then tti.Status = "+" & tti.Status
                    result.Add(tti)
                End If

                'consumption
                If trade("consumers") > 0 Then
                    ' Abs removes the sign before formatting. A minus is put back only when credit
                    ' is negative, so a zero or positive credit shows no sign.
                    tti = New ui_draw.ToolTipInfoString With {.IsGroupCaption = False, .Caption = Space(4) & module_translate.Languages.GetText("{1001,1609}") & " (" & trade("consumers") & ")", .SignState = uiSTYLES_STATE_ICON.NONE, .Status = Format(Math.Abs(trade("credit")), "### ### ### ##0").Trim, .StatusColor = Color.Black}
                    If trade("credit") < 0 Then tti.Status = "-" & tti.Status
                    result.Add(tti)
                End If
            Else
                'active offers markets
                Dim offerBalance As Integer = trade("sell") - trade("buy")
                sectorValue = offerBalance
                tti = New ui_draw.ToolTipInfoString With {.IsGroupCaption = True, .Caption = module_translate.Languages.GetText("{1001,1113}") & " (" & trade("offers") & "):", .SignState = uiSTYLES_STATE_ICON.NONE}
                ' In a single-line If, each group of statements joined by colons belongs to its
                ' own branch. This gives three cases: green with a plus, dark red with a minus, or
                ' gray "0".
                If offerBalance > 0 Then tti.Status = "+" & Format(offerBalance, "### ### ### ##0").Trim : tti.StatusColor = Color.Green Else If offerBalance < 0 Then tti.Status = "-" & Format(offerBalance * -1, "### ### ### ##0").Trim : tti.StatusColor = Color.DarkRed Else tti.Status = Format(offerBalance, "### ### ### ##0").Trim : tti.StatusColor = Color.Gray
                result.Add(tti)

                'sell offer
                If Not trade("sell") = 0 Then
                    tti = New ui_draw.ToolTipInfoString With {.IsGroupCaption = False, .Caption = Space(4) & module_translate.Languages.GetText("{1001,8308}") & " (" & trade("sellers") & ")", .SignState = uiSTYLES_STATE_ICON.NONE}
                    tti.Status = "+" & Format(trade("sell"), "### ### ### ##0").Trim
                    tti.StatusColor = Color.Black
                    result.Add(tti)

                    'sell offer price
                    tti = New ui_draw.ToolTipInfoString With {.IsGroupCaption = False, .Caption = Space(4) & module_translate.Languages.GetText("{1041,10070}"), .SignState = uiSTYLES_STATE_ICON.NONE}
                    ' Prices are stored in hundredths, so min_sell_price 12345 is priced as
                    ' 123.45. The deviation comes from GetDiscount for that ware and price.
                    Dim discountNumber As Single = module_ware.GetDiscount(trade("id"), trade("min_sell_price") / 100)
                    ' The percent format multiplies by 100, so 0.15 becomes "15%". Negative values
                    ' already carry a minus, so only positive ones need a plus.
                    Dim discount As String = Format(discountNumber, "##0%")
                    If discountNumber > 0 Then discount = "+" & discount
                    tti.Status = Format(trade("min_sell_price") / 100, "### ### ### ##0.00").Trim & " " & module_translate.Languages.GetText("{1001,101}") & " (" & discount & ")"
                    tti.StatusColor = Color.Black
                    ' For a sell offer, a price below the reference is good for the buyer and
                    ' shows green. A price above it shows dark red.
                    If discountNumber < 0 Then tti.StatusColor = Color.Green Else If discountNumber > 0 Then tti.StatusColor = Color.DarkRed
                    result.Add(tti)
                End If

                'buy offer
                If Not trade("buy") = 0 Then
                    tti = New ui_draw.ToolTipInfoString With {.IsGroupCaption = False, .Caption = Space(4) & module_translate.Languages.GetText("{1001,8309}") & " (" & trade("buyers") & ")", .SignState = uiSTYLES_STATE_ICON.NONE}
                    tti.Status = "-" & Format(trade("buy"), "### ### ### ##0").Trim
                    tti.StatusColor = Color.Black
                    result.Add(tti)

                    'buy offer price
                    tti = New ui_draw.ToolTipInfoString With {.IsGroupCaption = False, .Caption = Space(4) & module_translate.Languages.GetText("{1041,10059}"), .SignState = uiSTYLES_STATE_ICON.NONE}
                    ' The buy price works the same way as the sell price, using max_buy_price in
                    ' hundredths.
                    Dim discountNumber As Single = module_ware.GetDiscount(trade("id"), trade("max_buy_price") / 100)
                    Dim discount As String = Format(discountNumber, "##0%")
                    If discountNumber > 0 Then discount = "+" & discount
                    tti.Status = Format(trade("max_buy_price") / 100, "### ### ### ##0.00").Trim & " " & module_translate.Languages.GetText("{1001,101}") & " (" & discount & ")"
                    tti.StatusColor = Color.Black
                    ' The colours are the reverse of the sell row. A buy price above the reference
                    ' shows green and one below shows dark red.
                    If discountNumber > 0 Then tti.StatusColor = Color.Green Else If discountNumber < 0 Then tti.StatusColor = Color.DarkRed
                    result.Add(tti)
                End If
            End If
        End If

        'minner
        If minings IsNot Nothing AndAlso minings.Contains(analizedWareId) Then
            tti = New ui_draw.ToolTipInfoString With {.IsGroupCaption = True, .Caption = module_translate.Languages.GetText("{1001,8616}:"), .SignState = uiSTYLES_STATE_ICON.NONE}
            ' Yield 1 shows black and yield 2 shows green. Any other value, including a missing
            ' one, falls to the gray text.
            Select Case minings(analizedWareId)("yield")
                Case 1
                    tti.Status = module_translate.Languages.GetText("{1001,2854}")
                    tti.StatusColor = Color.Black
                Case 2
                    tti.Status = module_translate.Languages.GetText("{1001,2855}")
                    tti.StatusColor = Color.Green
                Case Else
                    tti.Status = module_translate.Languages.GetText("{1001,2853}")
                    tti.StatusColor = Color.Gray
            End Select
            result.Add(tti)
        End If

        'empty
        If result.Count = 0 Then
            tti = New ui_draw.ToolTipInfoString With {.IsGroupCaption = False, .Caption = module_translate.Languages.GetText("{1001,39}"), .SignState = uiSTYLES_STATE_ICON.NONE}
            result.Add(tti)
        End If

        'sectorname
        Dim sectorName As String = GetSectorName(sector)

        'result state
        tti = New ui_draw.ToolTipInfoString With {.IsGroupCaption = True, .Caption = sectorName}
        ' The header sign follows sectorValue, which is amount in balance mode and sell minus buy
        ' in offers mode. The select_ variants mark that the value comes from offers.
        If sectorValue = 0 Then
            tti.SignState = ui_draw.SignState.none
        ElseIf sectorValue > 0 Then
            tti.SignState = ui_draw.SignState.add
            If showOffers Then tti.SignState = ui_draw.SignState.select_add
        Else
            tti.SignState = ui_draw.SignState.remove
            If showOffers Then tti.SignState = ui_draw.SignState.select_remove
        End If
        ' The ware id must exist in module_ware.Wares. The header status shows the ware's
        ' translated name, coloured by its transport class.
        tti.Status = module_translate.Languages.GetText(module_ware.Wares(analizedWareId)("name"))
        tti.StatusColor = ui_draw.ui_WareTransportColor(module_ware.Wares(analizedWareId)("transport"))
        ' The third argument is Before = 1, so the header row is inserted at the front of the
        ' 1-based Collection, above every row added earlier.
        result.Add(tti, , 1)

        ' Rows are returned in this order: the sector header, then the trade or offer group, then
        ' mining, or the placeholder alone.
        Return result
    End Function

End Module
