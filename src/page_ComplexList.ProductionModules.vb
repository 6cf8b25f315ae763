Imports System.Runtime.CompilerServices
Imports System.Windows.Forms.VisualStyles

Partial Public Class page_ComplexList
    Inherits ui_Page_Template

    Private Sub Paint_Production(ByVal g As Graphics, ByVal dx As Integer, _
                                 ByRef dy As Integer, ByVal connection As xml_node, ByVal stationEffect As Single, ByVal station As xml_node)
        ' The row spans from dx to 5 pixels short of the visible width, and intersecting it with
        ' the clip bounds lets off-screen rows skip all drawing and tooltip setup.
        Dim r As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        ' Counts the sub-rows (one per produced ware), which sets how far dy advances at the end.
        Dim items As Integer = 0
        Dim bounds As RectangleF = RectangleF.Intersect(g.VisibleClipBounds, r)
        If Not bounds.IsEmpty Then
            Dim backColor As Color = Me.mBackColor
            ' Rows alternate background colours, and a row uses the even colour whenever
            ' mNextItemIsOdd is false.
            If Not Me.mNextItemIsOdd Then backColor = Me.mEvenBackColor
            Dim macro As xml_node = GetMacro(connection("macro"))
            If macro IsNot Nothing Then
                Dim fabrics As Collection = GetFabricWares(macro)

                ' Each of the two value columns is half of one and a half cells, plus one pixel;
                ' for a cell width of 100 that is Fix(75) + 1 = 76.
                Dim labelWidth As Integer = Fix(uiSIZE_CELL_WIDTH * 1.5 / 2) + 1
                Dim moduleCapacity As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, backColor, Color.Green, labelWidth, uiSTYLES_STATE_ICON.NONE)
                Dim capacity As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, Me.mBackColor, Color.Green, labelWidth, uiSTYLES_STATE_ICON.NONE)
                Dim cols As Array() = Nothing
                Dim exclamation As ToolTipInfoString = GetModuleExclamation(connection)
                Dim fakecolor As Color = Me.mForeColor
                ' Virtual connections get a blue caption unless a later step recolours it grey for
                ' disabled or orange for damaged.
                If connection("virtual") = 1 Then fakecolor = Color.Blue

                Dim hs As Single = GetModuleHullState(connection)
                Dim isEnabled As Boolean = connection("enabled")

                Dim stationEfficiency As Single = 1.0F
                ' The same interval is passed to GetModuleProduction for every ware, so all output
                ' figures in the row share one time base.
                Dim productionInterval As Single = 3600.0F
                ' isProducing stays True unless the module is in the "building" state, and it is
                ' handed to uiDraw_GroupMultiItem.
                Dim connectionAllocated As Integer = 0, isProducing As Boolean = True
                Dim states As Collection = Nothing
                Dim globalStates As Collection = Nothing
                If fabrics IsNot Nothing Then
                    Dim fi As Integer = 0
                    ' cols holds one entry per ware, and each entry is an array of columns that
                    ' becomes one sub-row of the drawn group.
                    ReDim cols(fabrics.Count - 1)
                    For Each fab As xml_node In fabrics
                        items += 1
                        Dim id As String = fab("id")

                        ' Fresh column objects are built for every ware because each one is stored
                        ' in cols and keeps its own text, colour and tag.
                        moduleCapacity = New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, backColor, Color.Green, labelWidth, uiSTYLES_STATE_ICON.NONE)
                        capacity = New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, backColor, Color.Green, labelWidth, uiSTYLES_STATE_ICON.NONE)

                        connectionAllocated = GetModuleProduction(station, connection, id, productionInterval)
                        ' Only the first element of the production effects is used, formatted as a
                        ' percentage; an efficiency of 1.25 shows as "125%".
                        stationEfficiency = GetFabricProductionEffects_New(station, connection, id)(0)
                        moduleCapacity.Text = Format(stationEfficiency, "##0%")
                        ' The efficiency colour follows hull state: 0 gives red, anything below 1
                        ' gives orange, and a full hull gives green.
                        Select Case hs
                            Case = 0.0F
                                moduleCapacity.ForeColor = Color.Red
                            Case < 1.0F
                                moduleCapacity.ForeColor = Color.Orange
                            Case Else
                                moduleCapacity.ForeColor = Color.Green
                        End Select

                        ' The format uses spaces as literal group separators, so Trim removes the
                        ' unused leading ones; 12345 becomes "+12 345".
                        capacity.Text = "+" + Format(connectionAllocated, "### ### ##0").Trim
                        ' Disabled modules override the hull colours and the caption colour with
                        ' the system grey.
                        If Not isEnabled Then
                            moduleCapacity.ForeColor = SystemColors.ControlDark
                            capacity.ForeColor = SystemColors.ControlDark
                            fakecolor = SystemColors.ControlDark
                        End If

                        ' In a producing module both columns are tagged with the ware id, which
                        ' the GroupColumn handling below uses to fetch that ware's production
                        ' states for the tooltip.
                        If connection("state") = "producing" Then
                            moduleCapacity.Tag = id
                            capacity.Tag = id
                            cols(fi) = {moduleCapacity, capacity}
                        Else
                            ' In a module that is not producing, a single wider column replaces
                            ' the value pair and shows the exclamation status in its colour.
                            moduleCapacity.Width = uiSIZE_CELL_WIDTH * 1.5 + 3 + 1
                            moduleCapacity.ForeColor = exclamation.StatusColor
                            moduleCapacity.Text = exclamation.Status
                            If connection("state") = "building" Then isProducing = False
                            ' The loop then stops, so this module shows just one status sub-row
                            ' and items stays at 1, counted on the first pass.
                            ReDim cols(0)
                            cols(fi) = {moduleCapacity}
                            Exit For
                        End If
                        fi += 1

                    Next


                ElseIf connection("macro") = "landmarks_player_hq_01_research_macro" Then
                    ReDim cols(0)
                    items = 1
                    ' The status text takes priority whenever the exclamation carries a sign state
                    ' other than the default.
                    If exclamation.SignState <> Nothing Then
                        moduleCapacity.ForeColor = exclamation.StatusColor
                        moduleCapacity.Text = exclamation.Status
                        ' The column spans both value columns plus the 3-pixel gap between them.
                        moduleCapacity.Width = labelWidth * 2 + 3
                        cols(0) = {moduleCapacity}
                    Else
                        ' With no research assigned, the column is drawn blank; otherwise it shows
                        ' a localized label.
                        If connection("research") Is Nothing Then
                            moduleCapacity.ForeColor = Color.Blue
                            moduleCapacity.Text = " "
                            moduleCapacity.Width = labelWidth * 2 + 3
                            cols(0) = {moduleCapacity}
                        Else
                            moduleCapacity.ForeColor = Color.Blue
                            moduleCapacity.Text = Languages.GetText("{1001,7400}")
                            moduleCapacity.Width = labelWidth * 2 + 3
                            cols(0) = {moduleCapacity}
                        End If
                    End If


                End If

                Dim caption As String = exclamation.Caption
                ' The hull percentage is truncated, so hs = 0.734 appends "(…: 73%)"; modules
                ' still being built are left out.
                If hs < 1.0F And Not connection("state") = "building" Then
                    caption += " (" + Languages.GetText("{1001,1}: ") + CStr(Fix(hs * 100)) + "%)"
                    ' Orange is set after the disabled grey, so a damaged module shows an orange
                    ' caption even when it is disabled.
                    fakecolor = Color.Orange
                End If

                Dim buildmoduleStates() As uiSTYLES_STATE_ICON = Nothing
                Dim buildmoduleExclamations As Collection = Nothing
                ' When build-module loadout info exists, its sign becomes the single state icon
                ' for the row, and its exclamations feed the add-sign tooltip.
                Dim buildmoduleInfo As xml_node = GetBuildmoduleLoadoutInfo(connection, station, Nothing)
                If buildmoduleInfo IsNot Nothing Then
                    buildmoduleStates = {CType(buildmoduleInfo("sign"), uiSTYLES_STATE_ICON)}
                    buildmoduleExclamations = buildmoduleInfo("exclamations")
                End If
                ' The row is drawn as selected when its connection key equals the page's selected
                ' item.
                Dim selected As Boolean = mSelectedItem = connection("key")
                Dim button() As String = GetModuleButtons(connection)
                Dim tis() As uiTRACKED_ITEM = uiDraw_GroupMultiItem(True, caption, cols, g, r, uiF_BOLD, backColor, fakecolor, False, _
            isProducing, isEnabled, selected, button, Nothing, exclamation.SignState, buildmoduleStates)
                ' Each drawn element comes back as a tracked item, and only the items added to
                ' mTrackedItems take part in later hover and click handling.
                For Each ti As uiTRACKED_ITEM In tis
                    Select Case ti.Style
                        ' The caption item is retagged with the connection as a StationModule; it
                        ' gets a ToolTip only when the draw call produced tip text.
                        Case = uiSTYLES_TRACKED_ITEM.Text
                            ti.Tag = connection
                            ti.ForeColor = fakecolor
                            ti.Style = uiSTYLES_TRACKED_ITEM.StationModule
                            If ti.Tip.Length <> 0 Then ti.ToolTip = New ToolTip
                            Me.mTrackedItems.Add(ti)
                        Case uiSTYLES_TRACKED_ITEM.SVGButton
                            ' The tip is chosen from the button name before the tag is replaced,
                            ' because the Select reads that name.
                            Select Case ti.Tag
                                Case "button_copy"
                                    ti.Tip = Languages.GetText("{1001,7947}").Trim
                                    ti.ToolTip = New ToolTip
                                Case "button_remove"
                                    ti.Tip = Languages.GetText("{1001,6702}: {1001,56}").Trim
                                    ti.ToolTip = New ToolTip
                            End Select
                            ' The tag becomes a pair of button name and connection, so a click can
                            ' tell which module the button belongs to.
                            ti.Tag = {ti.Tag, connection}
                            Me.mTrackedItems.Add(ti)
                        Case = uiSTYLES_TRACKED_ITEM.GroupColumn
                            ' Columns with no ware tag, such as status or research columns, get no
                            ' tooltip and are not tracked.
                            Dim col As uiGROUP_COLUMN = ti.Tag
                            If col Is Nothing OrElse col.Tag Is Nothing Then Exit Select
                            ' The state collections are reset before each call so a column never
                            ' shows states left over from the previous ware.
                            states = Nothing
                            globalStates = Nothing
                            Call module_modules.GetFabricProductionInfo(station, connection, col.Tag, states, globalStates)
                            ' The percentage column shows the module's own production states, and
                            ' the output column shows the station-wide states for the same ware.
                            If col.Text.Contains("%") Then
                                If states Is Nothing Then Exit Select
                                Call SetStateTooltipCallback(ti, connection, states)
                                ti.Style = uiSTYLES_TRACKED_ITEM.Text
                                ti.ToolTip.Active = True
                                ' After the callback is attached, the item is treated as plain
                                ' text and the column reference is dropped from its tag.
                                ti.Tag = Nothing
                                Me.mTrackedItems.Add(ti)
                            Else
                                If globalStates Is Nothing Then Exit Select
                                Call SetStateTooltipCallback(ti, connection, globalStates)
                                ti.Style = uiSTYLES_TRACKED_ITEM.Text
                                ti.ToolTip.Active = True
                                ti.Tag = Nothing
                                Me.mTrackedItems.Add(ti)
                            End If
                        Case = uiSTYLES_TRACKED_ITEM.CheckBox
                            ti.Tag = connection
                            ' The checkbox carries the connection and the "enabled" tip.
                            ti.Tip = "enabled"
                            Me.mTrackedItems.Add(ti)
                        Case uiSTYLES_TRACKED_ITEM.AddSign
                            ' The add sign is tracked only when exclamations exist and a tooltip
                            ' was attached; it is restyled as StationMilitary.
                            If buildmoduleExclamations IsNot Nothing Then
                                Call SetStateTooltipCallback(ti, connection, buildmoduleExclamations)
                                ti.Style = uiSTYLES_TRACKED_ITEM.StationMilitary
                                If ti.ToolTip IsNot Nothing Then
                                    ti.ToolTip.Active = True
                                    Me.mTrackedItems.Add(ti)
                                End If
                            End If
                    End Select
                Next
            Else
                Exit Sub
            End If
        Else
            ' Off screen the sub-rows are counted as a drawn row has them.
            Dim macro As xml_node = GetMacro(connection("macro"))
            If macro Is Nothing Then Exit Sub
            Dim fabrics As Collection = GetFabricWares(macro)
            If fabrics IsNot Nothing Then
                items = fabrics.Count
                If items > 0 AndAlso connection("state") <> "producing" Then items = 1
            End If
        End If
        ' dy moves one row height per sub-row plus one pixel between sub-rows; 3 wares at height
        ' 24 give 24 × 3 + 2 = 74.
        If items = 0 Then items = 1
        dy += (r.Height * items) + (1 * (items - 1))
End Sub

    Private Sub Paint_Habitation(ByVal g As Graphics, ByVal dx As Integer, _
                                 ByRef dy As Integer, ByVal connection As xml_node, ByVal station As xml_node)
        ' Habitation rows use the same full-width rectangle and clip test as production rows, but
        ' always occupy a single line.
        Dim r As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        Dim bounds As RectangleF = RectangleF.Intersect(g.VisibleClipBounds, r)
        If Not bounds.IsEmpty Then
            Dim backColor As Color = Me.mBackColor
            If Not Me.mNextItemIsOdd Then backColor = Me.mEvenBackColor

            Dim labelWidth As Integer = Fix(uiSIZE_CELL_WIDTH * 1.5 / 2) + 1
            Dim moduleCapacity As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, backColor, Me.mForeColor, labelWidth, uiSTYLES_STATE_ICON.NONE)
            Dim capacity As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, backColor, Color.Green, labelWidth, uiSTYLES_STATE_ICON.NONE)
            Dim cols() As uiGROUP_COLUMN = Nothing
            Dim fakecolor As Color = Me.mForeColor
            If connection("virtual") = 1 Then fakecolor = Color.Blue

            Dim isEnabled As Boolean = connection("enabled")

            ' The caption is the localized module name, with the truncated hull percentage
            ' appended below a full hull; unlike in production rows, the caption colour is not
            ' changed for damage.
            Dim caption As String = Languages.GetText(connection("name"))
            Dim hs As Single = GetModuleHullState(connection)
            If hs < 1.0F Then
                caption += " (" + Languages.GetText("{1001,1}: ") + CStr(Fix(hs * 100)) + "%)"
            End If

            Dim selected As Boolean = mSelectedItem = connection("key")

            ' The race node is looked up from the connection's race key, and its localized name
            ' fills the first column.
            Dim race As xml_node = Races.Item(connection("race"))
            ' The "### ##0" format with Trim turns a capacity of 1500 into "1 500".
            capacity.Text = Format(connection("capacity"), "### ##0").Trim
            moduleCapacity.Text = Languages.GetText(race("name"))
            cols = {moduleCapacity, capacity}

            Dim button() As String = GetModuleButtons(connection)
            ' Disabled modules grey both columns and the caption.
            If Not isEnabled Then
                moduleCapacity.ForeColor = SystemColors.ControlDark
                capacity.ForeColor = SystemColors.ControlDark
                fakecolor = SystemColors.ControlDark
            End If

            Dim buildmoduleStates() As uiSTYLES_STATE_ICON = Nothing
            Dim buildmoduleExclamations As Collection = Nothing
            Dim buildmoduleInfo As xml_node = GetBuildmoduleLoadoutInfo(connection, station, Nothing)
            If buildmoduleInfo IsNot Nothing Then
                buildmoduleStates = {CType(buildmoduleInfo("sign"), uiSTYLES_STATE_ICON)}
                buildmoduleExclamations = buildmoduleInfo("exclamations")
            End If
            ' The group is drawn as producing with no state icon, so only the build-module state
            ' appears beside it.
            Dim tis() As uiTRACKED_ITEM = uiDraw_GroupItem(True, caption, cols, g, r, uiF_BOLD, backColor, fakecolor, False, _
            True, isEnabled, selected, button, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, buildmoduleStates, True)
            For Each ti As uiTRACKED_ITEM In tis
                Select Case ti.Style
                    Case = uiSTYLES_TRACKED_ITEM.Text
                        ti.Tag = connection
                        ti.ForeColor = fakecolor
                        ti.Style = uiSTYLES_TRACKED_ITEM.StationModule
                        If ti.Tip.Length <> 0 Then ti.ToolTip = New ToolTip
                        Me.mTrackedItems.Add(ti)
                    ' Value columns are tracked only when the draw call gave them tip text.
                    Case = uiSTYLES_TRACKED_ITEM.GroupColumn
                        If ti.Tip.Length = 0 Then Exit Select
                        ti.ToolTip = New ToolTip
                        Me.mTrackedItems.Add(ti)
                    Case = uiSTYLES_TRACKED_ITEM.CheckBox
                        ti.Tag = connection
                        ti.Tip = "enabled"
                        Me.mTrackedItems.Add(ti)
                    Case uiSTYLES_TRACKED_ITEM.SVGButton
                        Select Case ti.Tag
                            Case "button_copy"
                                ti.Tip = Languages.GetText("{1001,7947}").Trim
                                ti.ToolTip = New ToolTip
                            Case "button_remove"
                                ti.Tip = Languages.GetText("{1001,6702}: {1001,56}").Trim
                                ti.ToolTip = New ToolTip
                        End Select
                        ' Replacing the button tag with the name and connection pair must come
                        ' after the Select that reads the name.
                        ti.Tag = {ti.Tag, connection}
                        Me.mTrackedItems.Add(ti)
                    Case uiSTYLES_TRACKED_ITEM.AddSign
                        If buildmoduleExclamations IsNot Nothing Then
                            Call SetStateTooltipCallback(ti, connection, buildmoduleExclamations)
                            ti.Style = uiSTYLES_TRACKED_ITEM.StationMilitary
                            If ti.ToolTip IsNot Nothing Then
                                ti.ToolTip.Active = True
                                Me.mTrackedItems.Add(ti)
                            End If
                        End If
                End Select
            Next

        End If

        ' dy advances one row whether or not the row was visible, so rows below keep their
        ' positions while scrolling.
        dy += r.Height
    End Sub

    Private Sub Paint_Storage(ByVal g As Graphics, ByVal dx As Integer, _
                              ByRef dy As Integer, ByVal connection As xml_node, ByVal station As xml_node)
        Dim r As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        Dim bounds As RectangleF = RectangleF.Intersect(g.VisibleClipBounds, r)
        If Not bounds.IsEmpty Then
            Dim backColor As Color = Me.mBackColor
            If Not Me.mNextItemIsOdd Then backColor = Me.mEvenBackColor
            Dim exclamation As ToolTipInfoString = GetModuleExclamation(connection)



            ' Storage rows pair a fill bar with the capacity, using the same column widths as the
            ' other module rows.
            Dim labelWidth As Integer = Fix(uiSIZE_CELL_WIDTH * 1.5 / 2) + 1
            Dim moduleCapacity As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, backColor, Color.Green, labelWidth, uiSTYLES_STATE_ICON.NONE)
            Dim capacity As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, backColor, Me.mForeColor, labelWidth, uiSTYLES_STATE_ICON.NONE)
            Dim cols() As uiGROUP_COLUMN = {moduleCapacity, capacity}
            Dim fakecolor As Color = Me.mForeColor
            If connection("virtual") = 1 Then fakecolor = Color.Blue

            Dim isEnabled As Boolean = connection("enabled")

            Dim caption As String = Languages.GetText(connection("name"))
            Dim hs As Single = GetModuleHullState(connection)
            If hs < 1.0F Then
                caption += " (" + Languages.GetText("{1001,1}: ") + CStr(Fix(hs * 100)) + "%)"
            End If

            Dim selected As Boolean = mSelectedItem = connection("key")

            ' The capacity is grouped with literal spaces and trimmed; 2500000 shows as "2 500
            ' 000".
            capacity.Text = Format(connection("capacity"), "### ### ##0").Trim
            ' "progressbar" is a marker text: the GroupColumn handling below recognises it and
            ' paints a fill bar in that column's rectangle.
            moduleCapacity.Text = "progressbar"

            ' The bar and the capacity take the colour of the cargo's transport type, so both
            ' match.
            moduleCapacity.ForeColor = ui_WareTransportColor(connection("cargo"))
            capacity.ForeColor = moduleCapacity.ForeColor

            Dim button() As String = GetModuleButtons(connection)
            ' Grey for disabled modules is set after the cargo colour, so the progress bar below
            ' is also painted grey.
            If Not isEnabled Then
                moduleCapacity.ForeColor = SystemColors.ControlDark
                capacity.ForeColor = SystemColors.ControlDark
                fakecolor = SystemColors.ControlDark
            End If

            Dim buildmoduleStates() As uiSTYLES_STATE_ICON = Nothing
            Dim buildmoduleExclamations As Collection = Nothing
            Dim buildmoduleInfo As xml_node = GetBuildmoduleLoadoutInfo(connection, station, Nothing)
            If buildmoduleInfo IsNot Nothing Then
                buildmoduleStates = {CType(buildmoduleInfo("sign"), uiSTYLES_STATE_ICON)}
                buildmoduleExclamations = buildmoduleInfo("exclamations")
            End If
            Dim tis() As uiTRACKED_ITEM = uiDraw_GroupItem(True, caption, cols, g, r, uiF_BOLD, backColor, fakecolor, False, _
            True, isEnabled, selected, button, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, buildmoduleStates, True)
            For Each ti As uiTRACKED_ITEM In tis
                Select Case ti.Style
                    Case uiSTYLES_TRACKED_ITEM.Text
                        ti.Tag = connection
                        ti.ForeColor = fakecolor
                        ti.Style = uiSTYLES_TRACKED_ITEM.StationModule
                        If ti.Tip.Length <> 0 Then ti.ToolTip = New ToolTip
                        Me.mTrackedItems.Add(ti)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        ' The marker column is painted with Paint_StorageProgressbar in its drawn
                        ' rectangle, using the column's current colour, and is not tracked.
                        If ti.Tag.text = "progressbar" Then
                            Call Me.Paint_StorageProgressbar(g, connection, ti.DrawRect, moduleCapacity.ForeColor)
                            Exit Select
                        End If
                        ' Other value columns are tracked only when they carry tip text.
                        If ti.Tip.Length = 0 Then Exit Select
                        ti.ToolTip = New ToolTip
                        Me.mTrackedItems.Add(ti)
                    Case uiSTYLES_TRACKED_ITEM.CheckBox
                        ti.Tag = connection
                        ti.Tip = "enabled"
                        Me.mTrackedItems.Add(ti)
                    Case uiSTYLES_TRACKED_ITEM.SVGButton
                        Select Case ti.Tag
                            Case "button_copy"
                                ti.Tip = Languages.GetText("{1001,7947}").Trim
                                ti.ToolTip = New ToolTip
                            Case "button_remove"
                                ti.Tip = Languages.GetText("{1001,6702}: {1001,56}").Trim
                                ti.ToolTip = New ToolTip
                        End Select
                        ' The button tag is replaced with the name and connection pair, as in the
                        ' other row painters, after the tip has been chosen.
                        ti.Tag = {ti.Tag, connection}
                        Me.mTrackedItems.Add(ti)
                    Case uiSTYLES_TRACKED_ITEM.AddSign
                        ' Build-module exclamations become a StationMilitary tooltip item, tracked
                        ' only once a ToolTip is attached.
                        If buildmoduleExclamations IsNot Nothing Then
                            Call SetStateTooltipCallback(ti, connection, buildmoduleExclamations)
                            ti.Style = uiSTYLES_TRACKED_ITEM.StationMilitary
                            If ti.ToolTip IsNot Nothing Then
                                ti.ToolTip.Active = True
                                Me.mTrackedItems.Add(ti)
                            End If
                        End If
                End Select
            Next


        End If
        ' Like habitation rows, storage rows always move dy by exactly one row height.
        dy += r.Height
    End Sub
End Class
