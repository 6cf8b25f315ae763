' Builds tooltip line collections for a map sector: one summarising the sector's overall ware
' balance, and one detailing a single ware's production, consumption, trade offers and mining
' yield. Both functions follow the same shape. They gather analyzer nodes through the
' GetSectorAnalyzer helpers and turn each figure into a ToolTipInfoString with a sign prefix and
' colour. They add a single placeholder line when nothing was added, and finally insert a
' sector-name caption at the front. The relations collection is only passed on as active when
' checkRelation is set and the collection exists.
Imports System.Data.OleDb
Imports System.Math

Partial Module module_map

    ' ----------------------------------------------- WARE ANALYSIS ----------------------------------------------------------


	Public Function GetSectorBalanceExclamations(ByVal sector As xml_node, ByVal checkRelation As Boolean, ByVal relations As Collection) As Collection
		' A missing sector yields Nothing rather than an empty collection, so callers must check
		' for it.
		If sector Is Nothing Then Return Nothing
		Dim newtip As New ToolTipInfoString
		Dim retval As Collection = Nothing

		Dim ret As New Collection

		' some tipo of check - if we need to consider relations or not
		If checkRelation = True And relations Is Nothing Then checkRelation = False

		' for all child nodes
		retval = GetSectorAnalyzerBalance(sector, checkRelation, relations)
		' Each item returned by the balance analyzer is a node with "name" (a text key) and
		' "amount". The group caption is added whenever at least one node came back, even if every
		' amount later proves zero, and in that case the placeholder below is not added.
		If retval IsNot Nothing AndAlso retval.Count > 0 Then

			newtip = New ToolTipInfoString
			newtip.IsGroupCaption = True
			newtip.Caption = Languages.GetText("{1001,2004}:")
			newtip.SignState = ttSignState.Cross
			ret.Add(newtip)

			For Each pair As xml_node In retval
				' we do not show 0 values
				If pair("amount") <> 0 Then
					newtip = New ToolTipInfoString
					newtip.IsGroupCaption = False
					newtip.Caption = Space(4) + Languages.GetText(pair("name"))
					newtip.SignState = ttSignState.Cross
					' The amount is formatted as its absolute value and the sign is added
					' separately. Trim removes the leading spaces left by the pattern's unused
					' digit groups, so -1500 becomes "1 500" and then "-1 500" in dark red.
					newtip.Status = Format(Abs(pair("amount")), "### ### ### ##0").Trim
					newtip.StatusColor = Color.Gray
					If pair("amount") > 0 Then
						newtip.StatusColor = Color.Green
						newtip.Status = "+" + newtip.Status
					ElseIf pair("amount") < 0 Then
						newtip.StatusColor = Color.DarkRed
						newtip.Status = "-" + newtip.Status
					Else
						newtip.StatusColor = Color.DarkGray
					End If
					ret.Add(newtip)
				End If
			Next
		End If

		' Placeholder line so the tooltip does not consist of the sector caption alone.
		If ret.Count = 0 Then
			newtip = New ToolTipInfoString
			newtip.IsGroupCaption = False
			newtip.Caption = Languages.GetText("{1001,39}")
			newtip.SignState = ttSignState.Cross
			ret.Add(newtip)
		End If

			Dim name As String = GetSectorName(sector)

			newtip = New ToolTipInfoString
			newtip.IsGroupCaption = True
			newtip.Caption = name
			newtip.SignState = ttSignState.BigSectorBalance
			' Before:=1 inserts the sector name ahead of everything built above, so it is the
			' first line of the returned collection.
			ret.Add(newtip, , 1)
            Return ret

	End Function

	Public Function GetSectorAnalizeExclamation(ByVal sector As xml_node, ByVal analizedWareId As String, ByVal checkRelation As Boolean, ByVal relations As Collection) As Collection
		If sector Is Nothing Or analizedWareId Is Nothing Then Return Nothing
		Dim newtip As New ToolTipInfoString
		Dim ret As New Collection
		' Stays 0 when the analyzer returns nothing. The final caption icon is chosen from this
		' value, so a missing analysis shows the neutral sector sign.
		Dim value As Long = Nothing

		' some tipo of check - if we need to consider relations or not
		If checkRelation = True And relations Is Nothing Then checkRelation = False

		Dim analysis As xml_node = GetSectorAnalyzerWare(sector, analizedWareId, checkRelation, relations)
		' Mining data is keyed by ware id and read independently of the ware analysis, so a sector
		' with a mining entry for this ware gets a yield line even without analysis data.
		Dim fact As Collection = GetSectorAnalyzerMinings(sector)
		If analysis IsNot Nothing Then
			value = analysis("amount")

			Dim c As Color = Color.Gray
			' Unlike the other figures, this pattern has no trailing 0, so an amount of exactly 0
			' formats to an empty status shown in gray.
			Dim text As String = Format(Abs(value), "### ### ### ###").Trim
			If value > 0 Then
				text = "+" + text
				c = Color.LimeGreen
			End If
			If value < 0 Then
				text = "-" + text
				c = Color.DarkRed
			End If

			' The header count is producers plus consumers, e.g. 3 manufacturers and 2 consumers
			' give "(5)".
			Dim total As Integer = analysis("manufacturers") + analysis("consumers")

			' for all child nodes
			newtip = New ToolTipInfoString
			newtip.IsGroupCaption = True
			newtip.Caption = Languages.GetText("{1001,2004}") + " (" & total & "): "
			newtip.SignState = ttSignState.Cross
			newtip.Status = text
			newtip.StatusColor = c
			ret.Add(newtip)

			If analysis("manufacturers") > 0 Then
				newtip = New ToolTipInfoString
				newtip.IsGroupCaption = False
				newtip.Caption = Space(4) + Languages.GetText("{1001,1600}") + " (" & analysis("manufacturers") & ")"
				newtip.SignState = ttSignState.Cross
				' Debit is the manufacturers' figure. Only a positive value gets an explicit plus,
				' and the colour stays black either way.
				newtip.Status = (Format(Abs(analysis("debit")), "### ### ### ##0").Trim)
				If analysis("debit") > 0 Then
					newtip.Status = "+" + newtip.Status
				End If
				newtip.StatusColor = Color.Black
				ret.Add(newtip)
			End If

			If analysis("consumers") > 0 Then
				newtip = New ToolTipInfoString
				newtip.IsGroupCaption = False
				newtip.Caption = Space(4) + Languages.GetText("{1001,1609}") + " (" & analysis("consumers") & ")"
				newtip.SignState = ttSignState.Cross
				' Credit is the consumers' figure. Only a negative value gets a minus prefix.
				newtip.Status = (Format(Abs(analysis("credit")), "### ### ### ##0").Trim)
				If analysis("credit") < 0 Then
					newtip.Status = "-" + newtip.Status
				End If
				newtip.StatusColor = Color.Black
				ret.Add(newtip)
			End If

            If analysis("offers") > 0 Then
                newtip = New ToolTipInfoString
				' Net trade is sell minus buy. For example, sell 300 and buy 500 give sca -200,
				' shown as "-200" in dark red. The value is negated before formatting so the minus
				' is not printed twice.
				Dim sca As Integer = analysis("sell") - analysis("buy")
				newtip.IsGroupCaption = True
				newtip.Caption = Languages.GetText("{1001,1113}") + " (" & analysis("offers") & "):"
				newtip.SignState = ttSignState.Cross
				If sca > 0 Then
					newtip.Status = "+" + Format(sca, "### ### ### ##0").Trim
					newtip.StatusColor = Color.LimeGreen
				ElseIf sca < 0 Then
					newtip.Status = "-" + Format((sca * -1), "### ### ### ##0").Trim
					newtip.StatusColor = Color.DarkRed
				Else
					newtip.Status = Format(sca, "### ### ### ##0").Trim
					newtip.StatusColor = Color.Gray
				End If
				ret.Add(newtip)

                ' Sell and buy rows appear only for nonzero volumes. Their signs are fixed ("+"
                ' for sell, "-" for buy) rather than taken from the value.
                If Not analysis("sell") = 0 Then
                    newtip = New ToolTipInfoString
                    newtip.IsGroupCaption = False
                    newtip.Caption = Space(4) + Languages.GetText("{1001,8308}") + " (" & analysis("sellers") & ")"
                    newtip.SignState = ttSignState.Cross
                    newtip.Status = "+" + Format(analysis("sell"), "### ### ### ##0").Trim
                    newtip.StatusColor = Color.Black
                    ret.Add(newtip)
                End If

                If Not analysis("buy") = 0 Then
					newtip = New ToolTipInfoString
					newtip.IsGroupCaption = False
                    newtip.Caption = Space(4) + Languages.GetText("{1001,8309}") + " (" & analysis("buyers") & ")"
                    newtip.SignState = ttSignState.Cross
                    newtip.Status = "-" + Format(analysis("buy"), "### ### ### ##0").Trim
					newtip.StatusColor = Color.Black
					ret.Add(newtip)
				End If
            End If
        End If

		' we need to check also if the factories
		If Not fact Is Nothing AndAlso fact.Contains(analizedWareId) Then
            newtip = New ToolTipInfoString
            newtip.IsGroupCaption = True
            newtip.Caption = Languages.GetText("{1001,8616}:")
            newtip.SignState = ttSignState.Cross
            ' A yield of 1 and a yield of 2 each select their own label. Any other value falls to
            ' the third label, shown in gray.
            Dim type As Object = fact(analizedWareId)("yield")
            If type = 1 Then
                newtip.Status = Languages.GetText("{1001,2854}")
                newtip.StatusColor = Color.Black
            ElseIf type = 2 Then
                newtip.Status = Languages.GetText("{1001,2855}")
                newtip.StatusColor = Color.Green
            Else
                newtip.Status = Languages.GetText("{1001,2853}")
                newtip.StatusColor = Color.Gray
            End If
            ret.Add(newtip)


        End If

        ' if we do not have records.....
        If ret.Count = 0 Then
			' Placeholder when neither analysis nor mining data produced a line.
			newtip = New ToolTipInfoString
			newtip.IsGroupCaption = False
			newtip.Caption = Languages.GetText("{1001,39}")
			newtip.SignState = ttSignState.Cross
			ret.Add(newtip)
		End If

		Dim name As String = GetSectorName(sector)

		newtip = New ToolTipInfoString
		newtip.IsGroupCaption = True
		newtip.Caption = name
		' The icon follows the net amount: 0 gives the neutral icon, positive gives up, and
		' negative gives down.
		If value = 0 Then
			newtip.SignState = ttSignState.BigSector
		ElseIf value > 0 Then
			newtip.SignState = ttSignState.BigSectorUp
		Else
			newtip.SignState = ttSignState.BigSectorDown
		End If

		' The caption's status names the analysed ware, coloured by its transport value. Both are
		' looked up in Wares by the same id.
		newtip.Status = Languages.GetText(Wares(analizedWareId)("name"))
		newtip.StatusColor = ui_WareTransportColor(Wares(analizedWareId)("transport"))
		' Inserted at position 1, so the sector caption precedes the analysis and mining lines.
		ret.Add(newtip, , 1)
		Return ret

	End Function

   
End Module
