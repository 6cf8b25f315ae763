Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class page_ComplexList
    Inherits ui_Page_Template

    ''' <summary>
    ''' Draws one module group as a caption row and, when the group is expanded, one child row for
    ''' each matching station connection. dy is ByRef, so the caller's cursor moves down by the
    ''' caption height plus whatever each child painter adds. dx is ByVal, so the indent added below
    ''' affects only this group's children.
    ''' </summary>
    Private Sub Paint_Modules(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal group As uiGROUP, ByVal station As xml_node)
        Dim gListItem As xml_node = group.Tag
        Dim rcLocation As Rectangle
        Dim bCollapsed As Boolean, nPowerX As Integer
        Dim sGroupId As String
        Dim aColumns() As uiGROUP_COLUMN, aStyles() As String, aStates() As uiSTYLES_STATE_ICON
        Dim buildModuleGroupSign As uiSTYLES_STATE_ICON
        Dim sCaption As String
        Dim aTrackedItems() As uiTRACKED_ITEM
        Dim xx As uiTRACKED_ITEM

        ' The row runs to 5 pixels short of the visible right edge. Drawing is skipped when the
        ' row lies outside the clip, but dy still advances further down, so rows below keep their
        ' positions while scrolling.
        rcLocation = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        bCollapsed = False
        sGroupId = group.Id
        bCollapsed = group.Collapsed

        Call SetGroup(sGroupId, bCollapsed)
        ' Resets the alternating row shading so that each group's first child row starts odd,
        ' whatever parity the previous group ended on.
        mNextItemIsOdd = True

        If Not RectangleF.Intersect(g.VisibleClipBounds, rcLocation).IsEmpty Then
            ' The double result is rounded into an Integer. For example, a cell width of 50 gives
            ' 50 × 1.5 + 4 = 79. The same width is used for the value columns in Paint_Control and
            ' Paint_Account, so their columns line up.
            nPowerX = uiSIZE_CELL_WIDTH * 1.5 + 3 + 1
            Dim columnproduction As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_LEFT, mGroupBackColor, mForeColor, nPowerX, uiSTYLES_STATE_ICON.NONE)
            aColumns = {columnproduction}
            aStyles = Nothing
            buildModuleGroupSign = GetBuildGroupSign(station, gListItem)
            ' The caption is "amount × name". Trim removes padding around the name only.
            sCaption = gListItem("amount") & " × " & gListItem("name").Trim
            ' Any nonzero result marks the caption with an asterisk and adds a remove button. The
            ' drawing call returns that button as an SVGButton tracked item.
            If module_Station.HasVirtualModules(station, gListItem("id")) <> 0 Then
                sCaption &= "*"
                aStyles = {"button_remove"}
            End If
            ' Dock and defence info is recomputed into the node on every paint. This overwrites
            ' any stored value, so the column follows the current calculator nodes.
            If gListItem("id") = "dock" Then gListItem("info") = GetDockInfo(Nothing, station("calculator.docks").Nodes, 1)
            If gListItem("id") = "defencemodule" Then gListItem("info") = GetDefenceInfo(Nothing, station("calculator.defences").Nodes, 1)

            If IsNumeric(gListItem("info")) Then
                ' The spaces in the pattern are literal group separators and Trim strips the
                ' unused leading ones. For example, 1234567 becomes "1 234 567". Storage groups
                ' also get a unit suffix.
                columnproduction.Text = Format(gListItem("info"), "### ### ### ### ##0").Trim

                If gListItem("id") = "storage" Then columnproduction.Text &= Languages.GetText(" {1001,110}")
            Else
                columnproduction.Text = gListItem("info")
            End If
            ' Build module groups keep their column but with a single blank, so the column cell is
            ' still drawn without any value.
            If gListItem("id").Contains("buildmodule") Then
                columnproduction.Text = " "
            End If
            If gListItem("id") = "welfaremodule" Then
                ' Welfare groups pass no columns at all, so only the caption is drawn.
                aColumns = Nothing

            End If
            ' Radar text is centred. An expanded group shows a fixed label. A collapsed group
            ' shows the analyzer value divided by 1000 with a unit suffix, so 40000 shows as "40"
            ' plus the suffix.
            If gListItem("id") = "radar" Then
                columnproduction.Format = uiSF_CENTER
                If Not group.Collapsed Then
                    columnproduction.Text = Languages.GetText("{1001,2426}")
                Else
                    columnproduction.Text = Format(Analyzer_Station_Radar(station) / 1000, "### ### ### ##0").Trim & Languages.GetText(" {1001,108}")
                End If

            End If
            aStates = Nothing
            ' A state icon is set only when the loadout trigger fires and the node carries a
            ' militarySign. Otherwise aStates stays Nothing.
            If GetExclamationTrigger(station, exclamationParameter.Loadout) Then
                If gListItem("militarySign") IsNot Nothing Then aStates = {CType(gListItem("militarySign"), uiSTYLES_STATE_ICON)}

                Dim Exclamations As Collection = gListItem("exclamations")
            End If

            ' The caption drawer returns the interactive pieces it drew. Only those with behaviour
            ' go into mTrackedItems: the collapser with its group, text or column items with a
            ' non-empty tip given a ToolTip, and the SVG button. Checkboxes are ignored.
            aTrackedItems = uiDraw_GroupCaption(True, sCaption, aColumns, bCollapsed, g, rcLocation, uiF_BOLD, mGroupBackColor, mForeColor, False, False, aStyles, False, False, False, buildModuleGroupSign, , aStates)
            For Each xx In aTrackedItems
                Select Case xx.Style
                    Case uiSTYLES_TRACKED_ITEM.CheckBox

                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        xx.Tag = group
                        mTrackedItems.Add(xx)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        If xx.Tip.Length = 0 Then

                        Else
                            xx.ToolTip = New ToolTip
                            mTrackedItems.Add(xx)
                        End If
                    Case uiSTYLES_TRACKED_ITEM.SVGButton
                        ' The button's own tag is wrapped together with the group and station, so
                        ' whoever reads the tracked item gets all three from one Tag.
                        xx.Tag = {xx.Tag, group, station}
                        xx.Tip = Languages.GetText("{1001,6702}: {1001,8023}").Trim
                        xx.ToolTip = New ToolTip
                        mTrackedItems.Add(xx)
                End Select
            Next

        End If
        ' Runs whether or not the caption was visible, so layout does not depend on scrolling. The
        ' dx indent equals one cell height.
        dy += rcLocation.Height
        dx += uiSIZE_CELL_HEIGHT
        If Not group.Collapsed Then
            ' The workforce effect is passed only to production rows. A station flagged with
            ' workunused = 1 forces it to zero.
            Dim Efficiency As Single = CSng(station("calculator.workforces.effect"))
            If station("workunused") = 1 Then Efficiency = 0



            ' A connection belongs to the group when either its macro or its class equals the
            ' group id. Parity flips after every matching connection, even one whose class has no
            ' painter here, so shading can skip a step.
            For Each Item As xml_node In station("connections").Nodes
                If Item("macro") = gListItem("id") Or Item("class") = gListItem("id") Then
                    Select Case Item("class")
                        Case "production"
                            Call Paint_Production(g, dx, dy, Item, Efficiency, station)
                        Case "buildmodule"
                            Call Paint_Buildmodule(g, dx, dy, Item, station)
                        Case "habitation"
                            Call Paint_Habitation(g, dx, dy, Item, station)
                        Case "storage"
                            Call Paint_Storage(g, dx, dy, Item, station)
                        Case "dock"
                            Call Paint_Dock(g, dx, dy, Item, station)
                        Case "defencemodule"
                            Call Paint_Defence(g, dx, dy, Item, station)
                        Case "welfaremodule"
                            Call Paint_Welfaremodule(g, dx, dy, Item, station)
                        Case "radar"
                            Call Paint_RadarModules(g, dx, dy, Item, station)
                    End Select
                    mNextItemIsOdd = Not mNextItemIsOdd
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Draws the manager row, then the account rows when a manager exists, then the ship trader row
    ''' when the station has build modules. Nothing is drawn and dy is left unchanged when the
    ''' station or its control node is missing.
    ''' </summary>
    Private Sub Paint_Control(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal station As xml_node, ByVal complex As xml_node)
        Dim rcLocation As Rectangle
        Dim npccolumn As uiGROUP_COLUMN
        Dim columns() As uiGROUP_COLUMN
        Dim personNode As xml_node
        Dim xx() As uiTRACKED_ITEM, zz As uiTRACKED_ITEM
        Dim nPowerX As Integer
        Dim bManagerAvailable As Boolean

        If station Is Nothing Then Return
        If station("control") Is Nothing Then Return

        rcLocation = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        bManagerAvailable = False

        nPowerX = uiSIZE_CELL_WIDTH * 1.5 + 3 + 1
        npccolumn = New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, nPowerX, uiSTYLES_STATE_ICON.NONE)
        columns = Nothing

        ' Manager presence is found before the visibility check, so the account rows are still
        ' painted when the manager row is scrolled out of view.
        personNode = GetStationManager(station)
        If personNode IsNot Nothing Then bManagerAvailable = True
        If Not RectangleF.Intersect(g.VisibleClipBounds, rcLocation).IsEmpty Then
            Dim title As String = Languages.GetText("{30188,22}")
            Dim state As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.NONE
            Dim PCNode As xml_node = Nothing
            ' With no manager, a red placeholder text and the NoManager icon are shown. Otherwise
            ' GetPersonInfo fills both the display name and PCNode, which later feeds the tooltip.
            If personNode Is Nothing Then
                state = uiSTYLES_STATE_ICON.NoManager
                npccolumn.Text = Languages.GetText("{1001,2687}")
                npccolumn.ForeColor = Color.Red
            Else
                Dim sPilot As String = "???"

                Call GetPersonInfo(personNode, sPilot, PCNode)
                npccolumn.Text = sPilot
                npccolumn.ForeColor = Color.Black
            End If
            columns = {npccolumn}
            xx = uiDraw_GroupItem(True, title, columns, g, rcLocation, uiF_NORMAL, mBackColor, mForeColor, False, False, False, False, , , state, , , True)
            For Each zz In xx
                Select Case zz.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        ' Only the value column is tracked, and only when GetPersonInfo returned a
                        ' PCNode. Tag is cleared so the tracked item carries just the tooltip
                        ' callback.
                        If PCNode IsNot Nothing Then
                            Call SetNPCTooltipCallback(zz, PCNode)
                            zz.Tag = Nothing
                            mTrackedItems.Add(zz)
                        End If



                End Select
            Next
        End If
        dy += rcLocation.Height

        If bManagerAvailable Then Call Paint_Account(g, dx, dy, station, complex)
        ' The ship trader row reuses the same column object, so its text and colour are
        ' overwritten here rather than carried over from the manager row.
        If StationHasBuildmodules(station) Then
            rcLocation = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

            If Not RectangleF.Intersect(g.VisibleClipBounds, rcLocation).IsEmpty Then
                Dim title As String = Languages.GetText("{20208,30501}")
                personNode = GetStationShiptrader(station)

                Dim state As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.NONE
                Dim PCNode As xml_node = Nothing
                If personNode Is Nothing Then
                    state = uiSTYLES_STATE_ICON.NoManager
                    npccolumn.Text = Languages.GetText("{1001,2687}")
                    npccolumn.ForeColor = Color.Red
                Else
                    bManagerAvailable = True
                    Dim sPilot As String = "???"

                    Call GetPersonInfo(personNode, sPilot, PCNode)
                    npccolumn.Text = sPilot
                    npccolumn.ForeColor = Color.Black
                End If
                columns = {npccolumn}
                xx = uiDraw_GroupItem(True, title, columns, g, rcLocation, uiF_NORMAL, mBackColor, mForeColor, False, False, False, False, , , state, , , True)
                For Each zz In xx
                    Select Case zz.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupColumn
                            If PCNode IsNot Nothing Then
                                Call SetNPCTooltipCallback(zz, PCNode)
                                zz.Tag = Nothing
                                mTrackedItems.Add(zz)
                            End If

                    End Select
                Next
            End If
            dy += rcLocation.Height
        End If
    End Sub

    ''' <summary>
    ''' Draws the account balance row, then a build storage funds row when the analyzer finds one.
    ''' Each row advances dy by its height.
    ''' </summary>
    Private Sub Paint_Account(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal station As xml_node, ByVal complex As xml_node)
        Dim rcLocation As Rectangle
        Dim npccolumn As uiGROUP_COLUMN
        Dim columns() As uiGROUP_COLUMN
        Dim nAmount As Long, BuildStorage As xml_node
        Dim nPowerX As Integer
        Dim title As String
        Dim xx() As uiTRACKED_ITEM, zz As uiTRACKED_ITEM

        nPowerX = uiSIZE_CELL_WIDTH * 1.5 + 3 + 1
        npccolumn = New uiGROUP_COLUMN("", uiF_BOLD, uiSF_CENTER, mBackColor, mForeColor, nPowerX, uiSTYLES_STATE_ICON.NONE)
        columns = Nothing

        rcLocation = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        ' Returning here leaves dy unchanged and skips the build storage row. It returns when there
        ' is no station, or when there is no account node and account.own is not 1.
        If station Is Nothing OrElse (station("account") Is Nothing AndAlso Not station("account.own") = 1) Then Return
        If Not RectangleF.Intersect(g.VisibleClipBounds, rcLocation).IsEmpty Then

            title = Languages.GetText("{1001,9437}")
            Dim state As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.NONE

            Dim Exclamations As Collection = GetStationAccountExclamations(station)

            npccolumn.Text = Format(station("account.amount"), "### ### ### ### ### ##0").Trim & Languages.GetText(" {1001,101}")

            ' Case 0 is tested first, so a zero balance is red with the NoManager icon even if the
            ' minimum is higher. For example, a balance of 500 with a minimum of 1000 is orange
            ' with an exclamation icon. Balances at or above the minimum are green.
            Select Case station("account.amount")
                Case 0
                    npccolumn.ForeColor = Color.Red
                    state = uiSTYLES_STATE_ICON.NoManager
                Case Is < station("account.min")
                    npccolumn.ForeColor = Color.Orange
                    state = uiSTYLES_STATE_ICON.ProductionExclamation
                Case Else
                    npccolumn.ForeColor = Color.Green
            End Select
            columns = {npccolumn}
            xx = uiDraw_GroupItem(True, title, columns, g, rcLocation, uiF_NORMAL, mBackColor, mForeColor, False, False, False, False, , , state, , , True)
            For Each zz In xx
                Select Case zz.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        ' The balance column is tracked only when exclamations exist. Its style is
                        ' switched to Text and its ToolTip is activated once the state callback is
                        ' set.
                        If Exclamations IsNot Nothing Then
                            Call SetStateTooltipCallback(zz, station, Exclamations)
                            zz.Style = uiSTYLES_TRACKED_ITEM.Text
                            zz.ToolTip.Active = True
                            zz.Tag = Nothing
                            mTrackedItems.Add(zz)
                        End If



                End Select
            Next
        End If
        dy += rcLocation.Height
        BuildStorage = Analyzer_Station_Buildstorage(station, complex)
        If BuildStorage IsNot Nothing Then
            rcLocation = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
            If Not RectangleF.Intersect(g.VisibleClipBounds, rcLocation).IsEmpty Then
                ' Val reads the leading number from the account text, so text that does not start
                ' with a number shows as 0. This row is drawn but not tracked, so it has no
                ' tooltip.
                nAmount = CLng(Val(BuildStorage("account")))
                npccolumn.Text = Format(nAmount, "### ### ### ### ### ##0").Trim & Languages.GetText(" {1001,101}")
                title = Languages.GetText("{1001,9438}")
                columns = {npccolumn}
                Call uiDraw_GroupItem(True, title, columns, g, rcLocation, uiF_NORMAL, mBackColor, mForeColor, False, False, False, False, , , uiSTYLES_STATE_ICON.NONE, , , True)
            End If
            dy += rcLocation.Height
        End If
    End Sub

End Class
