' Draws the module rows of a station list: production modules, habitation modules and storage
' modules. Each painter builds a row rectangle at (dx, dy) and draws only when that rectangle
' touches the visible clip. It hands caption and columns to a ui_draw group routine, then turns
' the returned tracked items into entries in mTrackedItems, tagged with the module's connection
' node for click and tooltip handling. Row colour alternates on mNextItemIsOdd, and mSelectedItem
' compared with the connection's key marks the selected row. Each painter advances the ByRef dy
' past the space it used, so modules stack one under another.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

Partial Public Class page_ComplexList
    Inherits ui_Page_Template

    ''' <summary>
    ''' Draws one production module, with one sub-row per ware its macro lists, then moves dy past
    ''' all those sub-rows. station and connection are passed on to the production, exclamation and
    ''' build-info lookups.
    ''' </summary>
    Private Sub Paint_Production(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal connection As xml_node, ByVal stationEffect As Single, ByVal station As xml_node)
        ' Spans from dx to 5 pixels short of the clip's right edge and is one group height tall.
        ' For multi-ware modules this is only the first sub-row; the full height is added to dy at
        ' the end.
        Dim r As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        ' Counts the ware sub-rows. Outside the visible clip it is counted without drawing.
        Dim count As Integer = 0
        ' Only rows touching the visible clip are drawn. The Else branch repeats the row counting,
        ' so dy advances by the same amount whether or not the row was painted and later rows keep
        ' their positions.
        If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
            '== item background color ==
            Dim bc As Color = mBackColor
            ' Alternating background: the even colour is used when the next item is not odd.
            If Not mNextItemIsOdd Then bc = mEvenBackColor
            Dim macro As xml_node = GetMacro(connection("macro"))
            ' An unknown macro leaves the method before dy is changed, so the next module starts
            ' at this same dy.
            If macro Is Nothing Then Exit Sub
            Dim wareCollection As Collection = GetFabricWares(macro)
            ' Half of one and a half cell widths, plus one; for example, a cell width of 100 gives
            ' Fix(75) + 1 = 76. Two of these sit side by side as the percentage column and the
            ' amount column.
            Dim width As Integer = Fix(uiSIZE_CELL_WIDTH * 1.5 / 2) + 1
            ' These first instances are used only by the research-module branch. The ware loop
            ' creates fresh columns on each pass, so each sub-row owns its own column objects.
            Dim ware As New uiGROUP_COLUMN("", uiF_BOLD,
                                           uiSF_RIGHT, bc, Color.Green,
                                           width, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim efficiency As New uiGROUP_COLUMN("", uiF_BOLD,
                                           uiSF_RIGHT, mBackColor, Color.Green,
                                           width, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim columns() As Array = Nothing
            ' Supplies the caption, status text, status colour and SignState used below.
            Dim ttInfo As ToolTipInfoString = GetModuleExclamation(connection)
            Dim fc As Color = mForeColor
            If connection("virtual") = 1 Then fc = Color.Blue
            Dim moduleHullSaturation As Single = GetModuleHullState(connection)
            Dim enabled As Boolean = connection("enabled")
            Dim saturation As Single = 1
            ' Production amounts are requested over a volume of 3600, which the trailing comment
            ' calls 1 hour.
            Dim volume As Single = 3600 '1 hour
            Dim prodAmount As Integer = 0
            ' Passed to uiDraw_GroupMultiItem; it is cleared only for a module in the building
            ' state.
            Dim progsummary As Boolean = True
            Dim caption As String
            Dim ttWaiting As Collection = Nothing
            Dim ttStorage As Collection = Nothing
            If Not wareCollection Is Nothing Then
                Dim cind As Integer = 0
                ' One slot per ware; each slot will hold a column array for that sub-row.
                ReDim columns(wareCollection.Count - 1)
                For Each ware1 As xml_node In wareCollection
                    ' Counted before the state check, so a non-producing module leaves the loop
                    ' with count = 1, the same value the off-screen branch gives it.
                    count += 1
                    Dim ware_id As String = ware1("id")
                    ware = New uiGROUP_COLUMN("", uiF_BOLD,
                                              uiSF_RIGHT, bc, Color.Green,
                                              width, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                    efficiency = New uiGROUP_COLUMN("", uiF_BOLD,
                                              uiSF_RIGHT, bc, Color.Green,
                                              width, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                    '=== show production info ===
                    prodAmount = GetModuleProduction(station, connection, ware_id, volume)
                    ' Only the first element of the effects result is shown, as a whole
                    ' percentage: 0.85 becomes "85%".
                    saturation = GetFabricProductionEffects_New(station, connection, ware_id)(0)
                    ware.Text = Format(saturation, "##0%")
                    ' The percentage colour follows the module hull rather than production: 0 is
                    ' red, above 0 and below 1 is orange, and 1 or more is green.
                    Select Case moduleHullSaturation
                        Case 0
                            ware.ForeColor = Color.Red
                        Case Is < 1
                            ware.ForeColor = Color.Orange
                        Case Else
                            ware.ForeColor = Color.Green
                    End Select
                    ' The literal spaces in the format act as thousands separators, so 12500 shows
                    ' as "+12 500". Trim removes any spaces left in front of small numbers.
                    efficiency.Text = "+" & Format(prodAmount, "### ### ##0").Trim
                    ' A disabled module is greyed, including the caption colour. The hull check
                    ' further down can still turn the caption orange.
                    If Not enabled Then
                        ware.ForeColor = SystemColors.ControlDark
                        efficiency.ForeColor = SystemColors.ControlDark
                        fc = SystemColors.ControlDark
                    End If
                    ' Only a producing module shows per-ware figures. Each column is tagged with
                    ' its ware id, so the GroupColumn handling below can look up that ware's
                    ' waiting and storage tooltips.
                    If connection("state") = "producing" Then
                        ware.Tag = ware_id
                        efficiency.Tag = ware_id
                        columns(cind) = {ware, efficiency}
                    Else
                        ' Any other state collapses to one wide status cell of cell width × 1.5 +
                        ' 4 (154 for a cell width of 100). The state cannot change inside the
                        ' loop, so this runs on the first ware while cind is 0; the array shrinks
                        ' to one slot and the loop ends.
                        ware.Width = uiSIZE_CELL_WIDTH * 1.5 + 3 + 1
                        ware.ForeColor = ttInfo.StatusColor
                        ware.Text = ttInfo.Status
                        ' A module still being built is drawn without the progress summary.
                        If connection("state") = "building" Then
                            progsummary = False
                        End If
                        ReDim columns(0)
                        columns(cind) = {ware}
                        Exit For
                    End If
                    cind += 1
                Next
            ElseIf connection("macro") = "landmarks_player_hq_01_research_macro" Then
                ReDim columns(0)
                count = 1
                ' Precedence is: an exclamation status first, then a blank cell when no research
                ' is set, otherwise the current-research label. All three use one cell two
                ' half-widths wide plus 3.
                If ttInfo.SignState <> 0 Then
                    ware.ForeColor = ttInfo.StatusColor
                    ware.Text = ttInfo.Status
                    ware.Width = width * 2 + 3
                    columns(0) = {ware}
                ElseIf connection("research") Is Nothing Then
                    ware.ForeColor = Color.Blue
                    ware.Text = " "
                    ware.Width = width * 2 + 3
                    columns(0) = {ware}
                Else
                    'show current research
                    ware.ForeColor = Color.Blue
                    ware.Text = Languages.GetText("{1001,7400}")
                    ware.Width = width * 2 + 3
                    columns(0) = {ware}
                End If
            End If
            caption = ttInfo.Caption
            ' Appends the hull as a truncated percentage unless the module is being built: 0.734
            ' gives Fix(73.4) = 73, so the caption ends with "73%)". This runs after the enabled
            ' check, so a damaged, disabled module gets an orange caption.
            If moduleHullSaturation < 1 And Not connection("state") = "building" Then
                caption &= " (" & Languages.GetText("{1001,1}: ") & Fix(moduleHullSaturation * 100) & "%)"
                fc = Color.Orange
            End If
            Dim sVStateSign() As ui_draw.uiSTYLES_STATE_ICON = Nothing
            Dim sVtooltip As Collection = Nothing
            ' When loadout info exists, it supplies a single state sign for the row and the
            ' exclamation collection used for the AddSign tooltip. Otherwise no sign is passed.
            Dim buildInfo As xml_node = GetBuildmoduleLoadoutInfo(connection, station, Nothing)
            If Not buildInfo Is Nothing Then
                ReDim sVStateSign(0)
                sVStateSign(0) = buildInfo("sign")
                sVtooltip = buildInfo("exclamations")
            End If
            Dim SELECTED As Boolean = (mSelectedItem = connection("key"))
            Dim sTipDescription As String() = GetModuleButtons(connection)
            ' Draws the row or rows and returns the hit areas it produced; the loop below decides
            ' which ones are kept.
            Dim trackedItems() As uiTRACKED_ITEM = ui_draw.uiDraw_GroupMultiItem(True, caption, columns,
                                                 g, r, uiF_BOLD,
                                                 bc, fc, False,
                                                 progsummary, enabled, SELECTED,
                                                 sTipDescription, Nothing, ttInfo.SignState, sVStateSign)
            ' An item is stored only when it needs a click or a tooltip. Tags are rewritten so the
            ' handlers can reach the module's connection.
            For Each trackItem In trackedItems
                Select Case trackItem.Style
                    Case uiSTYLES_TRACKED_ITEM.Text
                        trackItem.Tag = connection
                        trackItem.ForeColor = fc
                        trackItem.Style = uiSTYLES_TRACKED_ITEM.StationModule
                        ' A nonzero tip length counts as True, so a tooltip object is created only
                        ' when there is tip text.
                        If trackItem.Tip.Length Then trackItem.ToolTip = New System.Windows.Forms.ToolTip()
                        mTrackedItems.Add(trackItem)
                    Case uiSTYLES_TRACKED_ITEM.SVGButton
                        Select Case trackItem.Tag
                            Case "button_copy"
                                trackItem.Tip = Languages.GetText("{1001,7947}").Trim ' "Copy Module"
                                trackItem.ToolTip = New System.Windows.Forms.ToolTip()
                            Case "button_remove"
                                trackItem.Tip = Languages.GetText("{1001,6702}: {1001,56}").Trim
                                trackItem.ToolTip = New System.Windows.Forms.ToolTip()
                        End Select
                        ' Stores the button name and the connection as a two-element array, so a
                        ' handler can tell copy from remove and also knows which module to act on.
                        trackItem.Tag = {trackItem.Tag, connection}
                        mTrackedItems.Add(trackItem)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        Dim column As uiGROUP_COLUMN = trackItem.Tag
                        ' Columns without a ware-id tag, such as status and research cells, get no
                        ' production tooltip and are not tracked.
                        If column Is Nothing OrElse column.Tag Is Nothing Then Continue For
                        ' Reset before each call so that collections from the previous column
                        ' cannot be attached to this one if the lookup leaves them unset.
                        ttWaiting = Nothing
                        ttStorage = Nothing
                        Call GetFabricProductionInfo(station, connection, column.Tag, ttWaiting, ttStorage)
                        ' The percentage column is the only one whose text contains "%", so it
                        ' gets the waiting tooltip; the "+amount" column gets the storage tooltip.
                        ' A column whose collection is empty is not tracked.
                        If column.Text.Contains("%") Then
                            If Not ttWaiting Is Nothing Then
                                SetStateTooltipCallback(trackItem, connection, ttWaiting)
                                ' Once the callback is set, the item becomes a plain tooltip area
                                ' with no tag.
                                trackItem.Style = uiSTYLES_TRACKED_ITEM.Text
                                trackItem.ToolTip.Active = True
                                trackItem.Tag = Nothing
                                mTrackedItems.Add(trackItem)
                            End If
                        Else
                            If Not ttStorage Is Nothing Then
                                SetStateTooltipCallback(trackItem, connection, ttStorage)
                                trackItem.Style = uiSTYLES_TRACKED_ITEM.Text
                                trackItem.ToolTip.Active = True
                                trackItem.Tag = Nothing
                                mTrackedItems.Add(trackItem)
                            End If
                        End If
                    Case uiSTYLES_TRACKED_ITEM.CheckBox
                        ' The checkbox carries the connection, and its tip "enabled" identifies
                        ' which flag a click toggles.
                        trackItem.Tag = connection
                        trackItem.Tip = "enabled"
                        mTrackedItems.Add(trackItem)
                    Case uiSTYLES_TRACKED_ITEM.AddSign
                        ' The sign is tracked only when loadout info gave exclamations and a
                        ' ToolTip exists after the callback is set.
                        If Not sVtooltip Is Nothing Then
                            SetStateTooltipCallback(trackItem, connection, sVtooltip)
                            trackItem.Style = uiSTYLES_TRACKED_ITEM.StationMilitary
                            If Not trackItem.ToolTip Is Nothing Then
                                trackItem.ToolTip.Active = True
                                mTrackedItems.Add(trackItem)
                            End If
                        End If
                End Select
            Next trackItem
        Else
            ' Off-screen path: repeats the macro and ware lookup only to count rows, with no
            ' drawing or tracking.
            Dim macro As xml_node = GetMacro(connection("macro"))
            If macro Is Nothing Then Exit Sub
            Dim wareCollection As Collection = GetFabricWares(macro)
            If Not wareCollection Is Nothing Then
                count = wareCollection.Count
                ' Mirrors the drawn case: a producing module takes one row per ware and any other
                ' state takes one row. An empty ware list counts 0.
                If count > 0 AndAlso Not connection("state") = "producing" Then count = 1
            ElseIf connection("macro") = "landmarks_player_hq_01_research_macro" Then
                count = 1
            End If
        End If
        ' Sub-rows are stacked with a 1-pixel gap between them: three rows of height h advance dy
        ' by 3h + 2.
        dy += (r.Height * count) + 1 * (count - 1)
    End Sub
    ''' <summary>
    ''' Draws a habitation module as a single row showing the race name and capacity. dy always
    ''' advances by one row height, even when the row is off-screen.
    ''' </summary>
    Private Sub Paint_Habitation(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal connection As xml_node, ByVal station As xml_node)
        Dim r As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
            '== item background color ==
            Dim bc As Color = mBackColor
            If Not mNextItemIsOdd Then bc = mEvenBackColor
            ' Same half-column width as in the production rows, e.g. 76 for a cell width of 100.
            Dim width As Integer = Fix(uiSIZE_CELL_WIDTH * 1.5 / 2) + 1
            Dim ware As New uiGROUP_COLUMN("", uiF_BOLD,
                                           uiSF_RIGHT, bc, mForeColor,
                                           width, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim capa As New uiGROUP_COLUMN("", uiF_BOLD,
                                           uiSF_RIGHT, bc, Color.Green,
                                           width, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim columns() As ui_draw.uiGROUP_COLUMN = Nothing
            Dim fc As Color = mForeColor

            If connection("virtual") = 1 Then fc = Color.Blue
            Dim enabled As Boolean = connection("enabled")
            ' The caption is the localized module name, not the exclamation caption used for
            ' production rows.
            Dim caption As String = Languages.GetText(connection("name"))
            Dim moduleHullSaturation As Single = GetModuleHullState(connection)
            ' Unlike production rows, the hull percentage is appended in every state and the
            ' caption colour stays unchanged.
            If moduleHullSaturation < 1 Then caption &= " (" & Languages.GetText("{1001,1}: ") & Fix(moduleHullSaturation * 100) & "%)"
            Dim SELECTED As Boolean = (mSelectedItem = connection("key"))
            ' The race is looked up by the connection's race value, and its localized name fills
            ' the first column.
            Dim race As xml_node = Races(connection("race"))

            ' The literal space separates thousands: 1500 becomes "1 500".
            capa.Text = Format(connection("capacity"), "### ##0").Trim
            ware.Text = Languages.GetText(race("name"))
            columns = {ware, capa}
            Dim sTipDescription As String() = GetModuleButtons(connection)

            If Not enabled Then
                ware.ForeColor = SystemColors.ControlDark
                capa.ForeColor = SystemColors.ControlDark
                fc = SystemColors.ControlDark
            End If

            Dim sVStateSign() As ui_draw.uiSTYLES_STATE_ICON = Nothing
            Dim sVtooltip As Collection = Nothing
            Dim buildInfo As xml_node = GetBuildmoduleLoadoutInfo(connection, station, Nothing)
            If Not buildInfo Is Nothing Then
                ReDim sVStateSign(0)
                sVStateSign(0) = buildInfo("sign")
                sVtooltip = buildInfo("exclamations")
            End If
            ' Single-row variant of the group drawing. The state-sign array is passed near the
            ' end, and the returned items are filtered below.
            Dim trackedItems() As uiTRACKED_ITEM = ui_draw.uiDraw_GroupItem(True, caption, columns,
                                                 g, r, uiF_BOLD,
                                                 bc, fc, False,
                                                 True, enabled, SELECTED,
                                                 sTipDescription, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing,
                                                 sVStateSign, True)
            For Each trackItem In trackedItems
                Select Case trackItem.Style
                    Case uiSTYLES_TRACKED_ITEM.Text
                        trackItem.Tag = connection
                        trackItem.ForeColor = fc
                        trackItem.Style = uiSTYLES_TRACKED_ITEM.StationModule
                        If trackItem.Tip.Length Then trackItem.ToolTip = New System.Windows.Forms.ToolTip()
                        mTrackedItems.Add(trackItem)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        'capacity
                        If trackItem.Tip.Length = 0 Then Continue For
                        trackItem.ToolTip = New System.Windows.Forms.ToolTip()
                        mTrackedItems.Add(trackItem)
                    Case uiSTYLES_TRACKED_ITEM.CheckBox
                        trackItem.Tag = connection
                        trackItem.Tip = "enabled"
                        mTrackedItems.Add(trackItem)
                    Case uiSTYLES_TRACKED_ITEM.AddSign
                        If Not sVtooltip Is Nothing Then
                            SetStateTooltipCallback(trackItem, connection, sVtooltip)
                            trackItem.Style = uiSTYLES_TRACKED_ITEM.StationMilitary
                            If Not trackItem.ToolTip Is Nothing Then
                                trackItem.ToolTip.Active = True
                                mTrackedItems.Add(trackItem)
                            End If
                        End If
                    Case uiSTYLES_TRACKED_ITEM.SVGButton
                        Select Case trackItem.Tag
                            Case "button_copy"
                                trackItem.Tip = Languages.GetText("{1001,7947}").Trim ' "Copy Module"
                                trackItem.ToolTip = New System.Windows.Forms.ToolTip()
                            Case "button_remove"
                                trackItem.Tip = Languages.GetText("{1001,6702}: {1001,56}").Trim
                                trackItem.ToolTip = New System.Windows.Forms.ToolTip()
                        End Select
                        trackItem.Tag = {trackItem.Tag, connection}
                        mTrackedItems.Add(trackItem)
                End Select
            Next trackItem
        End If
        ' Always exactly one row, whether drawn or not.
        dy += r.Height
    End Sub
    ''' <summary>
    ''' Draws a storage module as a single row: a fill bar in the colour of its cargo type, then its
    ''' capacity.
    ''' </summary>
    Private Sub Paint_Storage(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal connection As xml_node, ByVal station As xml_node)
        Dim r As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
            '== item background color ==
            Dim bc As Color = mBackColor
            If Not mNextItemIsOdd Then bc = mEvenBackColor
            Dim ttInfo As ToolTipInfoString = GetModuleExclamation(connection)
            Dim width As Integer = Fix(uiSIZE_CELL_WIDTH * 1.5 / 2) + 1
            Dim ware As New uiGROUP_COLUMN("", uiF_BOLD,
                                           uiSF_RIGHT, bc, Color.Green,
                                           width, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim capa As New uiGROUP_COLUMN("", uiF_BOLD,
                                           uiSF_RIGHT, bc, mForeColor,
                                           width, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim columns() As ui_draw.uiGROUP_COLUMN = {ware, capa}
            Dim fc As Color = mForeColor

            If connection("virtual") = 1 Then fc = Color.Blue
            Dim enabled As Boolean = connection("enabled")
            Dim caption As String = Languages.GetText(connection("name"))
            Dim moduleHullSaturation As Single = GetModuleHullState(connection)
            If moduleHullSaturation < 1 Then caption &= " (" & Languages.GetText("{1001,1}: ") & Fix(moduleHullSaturation * 100) & "%)"
            Dim SELECTED As Boolean = (mSelectedItem = connection("key"))

            ' The literal spaces separate thousands: 1250000 becomes "1 250 000".
            capa.Text = Format(connection("capacity"), "### ### ##0").Trim
            'boxes seperator
            ware.Text = "progressbar"
            ' Bar and capacity share the colour of the cargo transport type.
            ware.ForeColor = ui_WareTransportColor(connection("cargo"))
            capa.ForeColor = ware.ForeColor
            Dim sTipDescription As String() = GetModuleButtons(connection)

            ' A disabled module greys both columns, and the bar drawn later reads ware.ForeColor,
            ' so it is grey as well.
            If Not enabled Then
                ware.ForeColor = SystemColors.ControlDark
                capa.ForeColor = SystemColors.ControlDark
                fc = SystemColors.ControlDark
            End If

            Dim sVStateSign() As ui_draw.uiSTYLES_STATE_ICON = Nothing
            Dim sVtooltip As Collection = Nothing
            Dim buildInfo As xml_node = GetBuildmoduleLoadoutInfo(connection, station, Nothing)
            If Not buildInfo Is Nothing Then
                ReDim sVStateSign(0)
                sVStateSign(0) = buildInfo("sign")
                sVtooltip = buildInfo("exclamations")
            End If
            Dim trackedItems() As uiTRACKED_ITEM = ui_draw.uiDraw_GroupItem(True, caption, columns,
                                                 g, r, uiF_BOLD,
                                                 bc, fc, False,
                                                 True, enabled, SELECTED,
                                                 sTipDescription, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing,
                                                 sVStateSign, True)
            For Each trackItem In trackedItems
                Select Case trackItem.Style
                    Case uiSTYLES_TRACKED_ITEM.Text
                        trackItem.Tag = connection
                        trackItem.ForeColor = fc
                        trackItem.Style = uiSTYLES_TRACKED_ITEM.StationModule
                        If trackItem.Tip.Length Then trackItem.ToolTip = New System.Windows.Forms.ToolTip()
                        mTrackedItems.Add(trackItem)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        'capacity
                        If trackItem.Tag.text = "progressbar" Then
                            ' The bar is painted after uiDraw_GroupItem returns, on top of that
                            ' column's DrawRect. The marker column is not added to mTrackedItems.
                            Paint_StorageProgressbar(g, connection, trackItem.DrawRect, ware.ForeColor)
                        Else
                            If trackItem.Tip.Length = 0 Then Continue For
                            trackItem.ToolTip = New System.Windows.Forms.ToolTip()
                            mTrackedItems.Add(trackItem)
                        End If
                    Case uiSTYLES_TRACKED_ITEM.CheckBox
                        trackItem.Tag = connection
                        trackItem.Tip = "enabled"
                        mTrackedItems.Add(trackItem)
                    Case uiSTYLES_TRACKED_ITEM.AddSign
                        If Not sVtooltip Is Nothing Then
                            SetStateTooltipCallback(trackItem, connection, sVtooltip)
                            trackItem.Style = uiSTYLES_TRACKED_ITEM.StationMilitary
                            If Not trackItem.ToolTip Is Nothing Then
                                trackItem.ToolTip.Active = True
                                mTrackedItems.Add(trackItem)
                            End If
                        End If
                    Case uiSTYLES_TRACKED_ITEM.SVGButton
                        Select Case trackItem.Tag
                            Case "button_copy"
                                trackItem.Tip = Languages.GetText("{1001,7947}").Trim ' "Copy Module"
                                trackItem.ToolTip = New System.Windows.Forms.ToolTip()
                            Case "button_remove"
                                trackItem.Tip = Languages.GetText("{1001,6702}: {1001,56}").Trim
                                trackItem.ToolTip = New System.Windows.Forms.ToolTip()
                        End Select
                        trackItem.Tag = {trackItem.Tag, connection}
                        mTrackedItems.Add(trackItem)
                End Select
            Next trackItem
        End If
        ' Always exactly one row, whether drawn or not.
        dy += r.Height
    End Sub

End Class
