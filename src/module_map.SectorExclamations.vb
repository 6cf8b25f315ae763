Partial Module module_map

#Region "Shipyard/Wharves"

    ''' <summary>
    ''' Builds the sector tooltip as a Collection of ToolTipInfoString rows, adding population,
    ''' population bonus, sunlight, stations and minings in that order. Owner and title are inserted
    ''' at the front afterwards, so the final order is title, owner, population and the rest. A
    ''' missing sector returns Nothing.
    ''' </summary>
    Public Function GetSectorExclamations(ByVal sector As xml_node, ByVal checkRelation As Boolean, ByVal relations As Collection, Optional minings As Boolean = True) As Collection

        If sector Is Nothing Then Return Nothing
        Dim info As New ui_draw.ToolTipInfoString

        Dim result As New Collection

        Dim faction As xml_node = Nothing

        ' Relation filtering is only kept when a relations collection is supplied, so the station
        ' helper never gets checkRelation True together with a missing collection.
        If checkRelation And relations Is Nothing Then checkRelation = False

        ' Stations =====================================================================================================

        Dim unit As xml_node = Nothing

        Dim stations As xml_node = GetSectorAnalyzerStation(sector, checkRelation, relations)
        Dim sectorMinings As Collection = GetSectorAnalyzerMinings(sector)

        ' The value may come from the cache that GetSectorPopulation keeps in the sector node.
        Dim popu As Long = GetSectorPopulation(sector)
        Dim popstr As String = ""

        ' Values of 100,000,000 or more are shown in truncated millions, and values from 100,000
        ' up are shown in truncated thousands. For example, 2,345,678,901 becomes Fix(2345.67) =
        ' 2345, giving "2 345 M", and 5,000,000 gives "5 000 K". The spaces in the format are
        ' literal separators, and the unused leading groups leave padding that Trim removes.
        Select Case popu
            Case >= 1000000000
                popstr = Format(Fix(popu / 1000000), "### ### ### ### ### ### ##0").Trim + " M"
            Case >= 100000000
                popstr = Format(Fix(popu / 1000000), "### ### ### ### ### ### ##0").Trim + " M"
            Case >= 1000000
                popstr = Format(Fix(popu / 1000), "### ### ### ### ### ### ##0").Trim + " K"
            Case >= 100000
                popstr = Format(Fix(popu / 1000), "### ### ### ### ### ### ##0").Trim + " K"
            Case Else
                popstr = Format(popu, "### ### ### ### ### ### ##0").Trim
        End Select

        info = New ui_draw.ToolTipInfoString
        info.IsGroupCaption = False
        info.Caption = Languages.GetText("{1001,9041}")
        info.Status = popstr.Trim
        info.StatusColor = Color.Black
        info.SignState = uiSTYLES_STATE_ICON.NONE
        result.Add(info)

        ' The bonus is population divided by one billion, capped at 10 (1000%). The row is skipped
        ' below 0.01, that is, under ten million people. For example, 2.5e9 gives 2.5, and the
        ' percent format shows "+250%".
        Dim populationBonus As Single = popu / 1000000000.0
        If populationBonus > 10 Then populationBonus = 10
        If populationBonus < 0.01 Then
            ' niente
        Else
            info = New ui_draw.ToolTipInfoString
            info.IsGroupCaption = False
            info.Caption = Languages.GetText("{1001, 11296}")
            info.Status = "+" + Format(populationBonus, "### ### ##0%").Trim
            info.StatusColor = Color.Green
            info.SignState = uiSTYLES_STATE_ICON.NONE
            result.Add(info)
        End If


        ' Sunlight is only shown for sectors with a parent, the same condition GetSectorPopulation
        ' needs.
        If sector("parent") IsNot Nothing Then

            Dim sun As Single = GetSectorSunlight(sector)
            info = New ui_draw.ToolTipInfoString
            info.IsGroupCaption = False
            info.Caption = Languages.GetText("{1001, 2412}") ' sunlight:
            ' Above 1 is green and below 1 is dark red. Exactly 1 shows "100%" in black.
            Select Case sun
                Case Is > 1
                    info.Status = Format(sun, "#0%")
                    info.StatusColor = Color.Green
                Case Is < 1
                    ' At 1% or less the "#0%" format would round to "0%", so the raw percentage is
                    ' printed instead. For example, 0.005 gives 0.5 followed by "%".
                    If sun * 100 > 1 Then
                        info.Status = Format(sun, "#0%")
                    Else
                        info.Status = (sun * 100).ToString().Trim() + "%"
                    End If
                    info.StatusColor = Color.DarkRed
                Case Else
                    info.Status = Format(sun, "#0%")
                    info.StatusColor = Color.Black
            End Select
            info.SignState = uiSTYLES_STATE_ICON.NONE
            result.Add(info)

        End If

        If stations.Nodes.Count > 0 Then
            info = New ui_draw.ToolTipInfoString
            info.IsGroupCaption = True
            info.Caption = Languages.GetText("{1001, 4}: ") ' Stations
            info.SignState = uiSTYLES_STATE_ICON.NONE
            ' The header total is read from the sector's analyzer.stations.count value, not summed
            ' from the faction rows below.
            info.Status = Format(sector("analyzer.stations.count"), "### ### ##0").Trim
            info.StatusColor = Color.Black
            result.Add(info)

            ' The player's row is placed first and flagged as a group caption. The loop below
            ' skips it by id so it is not listed twice.
            If stations.Nodes.Contains("player") Then

                unit = stations.Nodes("player")
                info = New ui_draw.ToolTipInfoString
                info.IsGroupCaption = True
                info.Caption = Space(4) + Languages.GetText(unit("name"))
                info.CaptionColor = unit("color")
                info.SignState = uiSTYLES_STATE_ICON.NONE
                info.Status = Format(unit("amount"), "### ### ##0").Trim
                info.StatusColor = Color.Black
                result.Add(info)
            End If

            For Each unit In stations.Nodes

                If unit("id") = "player" Then Continue For
                info = New ui_draw.ToolTipInfoString
                info.IsGroupCaption = False
                info.Caption = Space(4) + Languages.GetText(unit("name"))
                info.CaptionColor = unit("color")
                info.SignState = uiSTYLES_STATE_ICON.NONE
                info.Status = Format(unit("amount"), "### ### ##0").Trim
                info.StatusColor = Color.Black
                result.Add(info)

            Next

        End If ' GetSectorAnalyzerStation

        ' Minings ======================================================================================================

        If minings And sectorMinings.Count > 0 Then

            info = New ui_draw.ToolTipInfoString
            info.IsGroupCaption = True
            info.Caption = Languages.GetText("{1001,8616}:") ' production
            info.SignState = uiSTYLES_STATE_ICON.NONE
            result.Add(info)

            ' Each ware's caption colour comes from its transport type, looked up in Wares by the
            ' mining entry's id.
            For Each unit In sectorMinings

                info = New ui_draw.ToolTipInfoString
                info.IsGroupCaption = False
                info.Caption = Space(4) + Languages.GetText(unit("name"))
                info.CaptionColor = ui_WareTransportColor(Wares(unit("id"))("transport"))
                info.SignState = uiSTYLES_STATE_ICON.NONE

                ' info.Status and info.StatusColor are passed so the helper can set the text and
                ' colour from the yield value.
                SetRegionYieldValueParams(unit("yield"), info.Status, info.StatusColor)
                result.Add(info)

            Next

        End If

        ' OWNER ========================================================================================================

        Dim ownerStr As String = Languages.GetText("{1001,9002}") ' none
        ' The owner shows the "none" text in gray unless the owner id is found in Factions.
        Dim ownerColor As Color = Color.Gray
        If sector("owner") IsNot Nothing AndAlso Factions.Contains(CStr(sector("owner"))) Then
            faction = Factions(sector("owner"))
            ownerStr = Languages.GetText(faction("name"))
            If faction("shortname") IsNot Nothing Then
                ownerStr = ownerStr + " (" + Languages.GetText(faction("shortname")) + ")"
            End If
            ownerColor = uiGetFactionColor(faction("id"), True)
            ' When the active complex carries its own universe.factions list, the matching node
            ' replaces the global one. Relations are then read from the complex's data, while the
            ' name and colour above stay from the global Factions entry.
            If Form_Main.mActiveComplex IsNot Nothing AndAlso Form_Main.mActiveComplex("universe.factions") IsNot Nothing Then
                For Each fact As xml_node In Form_Main.mActiveComplex("universe.factions").Nodes
                    If fact("id") = sector("owner") Then
                        faction = fact
                        Exit For
                    End If
                Next
            End If

            ' Show realtions
            If Not faction("id") = "player" AndAlso
                faction("relations") IsNot Nothing Then

                ' Relation stays 0 when the faction has no entry for the player, which shows as
                ' "[0]".
                Dim Relation As Single = 0
                For Each rel As xml_node In faction("relations").Nodes
                    If rel("faction") = "player" Then

                        Relation = ui_GetRelation(rel("relation"))
                        Exit For

                    End If
                Next ' rel
                ' Only positive values get an explicit plus, because CStr already supplies the
                ' minus. For example, 10 gives " [+10]" and -5 gives " [-5]".
                If Relation > 0 Then
                    ownerStr += " [+" & CStr(Relation) & "]"
                Else
                    ownerStr += " [" & CStr(Relation) & "]"
                End If
            End If
        End If
        info = New ui_draw.ToolTipInfoString
        info.IsGroupCaption = False
        info.Caption = Languages.GetText("{1001,2455}") ' OWNER
        info.Status = ownerStr
        info.StatusColor = ownerColor
        info.SignState = uiSTYLES_STATE_ICON.NONE
        ' Insertion at position 1 is valid here because the population row is always present, so
        ' the collection is never empty.
        result.Add(info,
            Before:=1)

        ' TITLE ========================================================================================================

        Dim TitleText As String = GetSectorName(sector)

        info = New ui_draw.ToolTipInfoString
        info.IsGroupCaption = True
        info.Caption = TitleText
        ' The title is the only row given SignState 19; every other row uses -1.
        info.SignState = 19
        result.Add(info,
            Before:=1)

        ' RETURN =======================================================================================================

        Return result

    End Function

    ''' <summary>
    ''' Returns 0 when there is no parent or no properties.worlds. Otherwise it sums the
    ''' maxpopulation of every planet and moon, in the parent system and its sibling systems, whose
    ''' part matches one of the sector's world entries, scaled by that entry's factor. The total is
    ''' stored in the sector's maxpopulation, so later calls return it through the early exit above.
    ''' </summary>
    Public Function GetSectorPopulation(sector As xml_node) As Long

        If sector Is Nothing OrElse
            sector("parent") Is Nothing Then Return 0

        If sector("properties.worlds") Is Nothing Then Return 0

        If sector("maxpopulation") IsNot Nothing Then Return sector("maxpopulation")

        Dim system As xml_node = sector("parent")

        Dim systems As New Collection
        If system("properties.system") IsNot Nothing Then
            ' Systems are keyed by name. The name check below keeps the parent system from being
            ' added a second time with the same key, which Collection.Add would reject.
            systems.Add(system, system("name"))
        End If
        If system("properties.identification.system") IsNot Nothing AndAlso
            system("parent") IsNot Nothing Then

            Dim galaxyNode As xml_node = system("parent")
            ' Siblings are the clusters under the same parent that share the parent system's
            ' identification.system value.
            For Each child As xml_node In galaxyNode("connections.clusters").Nodes
                If child("properties.identification.system") = system("properties.identification.system") AndAlso
                    Not child("name") = system("name") Then
                    If child("properties.system") IsNot Nothing Then
                        systems.Add(child, child("name"))
                    End If
                End If
            Next

        End If

        ' The running total is built directly in the sector node, starting from 0. This makes the
        ' node itself the cache.
        sector("maxpopulation") = 0

        For Each world As xml_node In sector("properties.worlds").Nodes

            Dim type As String = world("part")
            Dim mult As Single = 1
            ' The factor defaults to 1. For example, factor 0.5 with a matching planet of 4e9 and
            ' a matching moon of 2e9 adds 3e9.
            If world("factor") IsNot Nothing Then mult = world("factor")

            For Each systemNode As xml_node In systems

                Dim properties As xml_node = systemNode("properties.system")
                If properties("planets") IsNot Nothing Then

                    For Each child As xml_node In properties("planets").Nodes

                        ' Each matching body is counted once per world entry with that part. Two
                        ' world entries with the same part therefore add the body twice.
                        If child("part") = type AndAlso child("maxpopulation") IsNot Nothing Then
                            sector("maxpopulation") += child("maxpopulation") * mult
                        End If

                        If child("moons") IsNot Nothing Then
                            For Each subchild As xml_node In child("moons").Nodes
                                If subchild("part") = type AndAlso subchild("maxpopulation") IsNot Nothing Then
                                    sector("maxpopulation") += subchild("maxpopulation") * mult
                                End If
                            Next
                        End If

                    Next ' planets
                End If
            Next ' systems

        Next ' worlds

        Return sector("maxpopulation")

    End Function

    ''' <summary>
    ''' Lists the sector's balance figures per entry, one row for each non-zero amount, under a
    ''' header. It falls back to a single message row when nothing was added, and always puts the
    ''' sector title first. A missing sector returns Nothing.
    ''' </summary>
    Public Function GetSectorBalanceExclamations(ByVal sector As xml_node, ByVal checkRelation As Boolean, ByVal relations As Collection) As Collection

        If sector Is Nothing Then Return Nothing

        ' Same rule as in GetSectorExclamations: relation filtering is only kept when a relations
        ' collection is supplied.
        If checkRelation And relations Is Nothing Then checkRelation = False
        Return GetBalanceExclamations(GetSectorAnalyzerBalance(sector, checkRelation, relations), GetSectorName(sector))

    End Function

    ''' <summary>
    ''' One row per ware whose balance is not zero, under the balance header, headed by title.
    ''' </summary>
    Public Function GetBalanceExclamations(ByVal balances As Collection, ByVal title As String) As Collection

        Dim info As New ui_draw.ToolTipInfoString
        Dim result As New Collection
        If balances IsNot Nothing AndAlso
            balances.Count > 0 Then
            info = New ui_draw.ToolTipInfoString
            info.IsGroupCaption = True
            info.Caption = Languages.GetText("{1001,2004}:")
            info.SignState = uiSTYLES_STATE_ICON.NONE
            result.Add(info)

            For Each child As xml_node In balances
                ' Zero amounts are left out entirely.
                If Not child("amount") = 0 Then
                    info = New ui_draw.ToolTipInfoString
                    info.IsGroupCaption = False
                    info.Caption = Space(4) + Languages.GetText(child("name"))
                    info.SignState = uiSTYLES_STATE_ICON.NONE
                    ' The absolute value is formatted first, and the sign and colour are added
                    ' afterwards. For example, -1500 becomes "1 500", then "-1 500" in dark red.
                    info.Status = Format(Math.Abs(child("amount")), "### ### ### ##0").Trim
                    info.StatusColor = Color.Gray
                    Select Case child("amount")
                        Case Is > 0
                            info.StatusColor = Color.Green
                            info.Status = "+" + info.Status
                        Case Is < 0
                            info.StatusColor = Color.DarkRed
                            info.Status = "-" + info.Status
                        Case Else
                            info.StatusColor = Color.DarkGray
                    End Select
                    result.Add(info)
                End If
            Next
        End If

        ' nessuna info
        If result.Count = 0 Then
            ' This fallback row only appears when no balances came back. If balances exist but all
            ' are zero, the header stays alone and this row is not added.
            info = New ui_draw.ToolTipInfoString
            info.IsGroupCaption = False
            info.Caption = Languages.GetText("{1001,39}") ' Ok. tutto ok!
            info.SignState = uiSTYLES_STATE_ICON.NONE
            result.Add(info)
        End If

        ' title

        info = New ui_draw.ToolTipInfoString
        info.IsGroupCaption = True
        info.Caption = title
        info.SignState = 19
        ' The result always holds at least one row at this point, so inserting at position 1 is
        ' valid.
        result.Add(info,
            Before:=1)

        Return result

    End Function

#End Region

End Module
