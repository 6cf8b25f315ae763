' Paints one station's rows in a complex list: a header for each module group with its child rows
' when expanded, a block for the station manager and ship trader, and rows for the station account
' and build storage. Each routine takes a Graphics, a horizontal offset and a ByRef vertical
' cursor dy. A row is drawn only where it meets the visible clip bounds, but dy still advances by
' its height so the rows below keep their positions. Tracked items returned by the uiDraw_ helpers
' get their tags and tooltips and are collected in mTrackedItems. Paint_Control calls
' Paint_Account only when a station manager exists, and Paint_Modules passes each matching
' connection to the Paint_ routine for its class.
Partial Public Class page_ComplexList
    Inherits ui_Page_Template


    ''' <summary>
    ''' Draws the header for one module group, whose Tag holds the module node. Unless the group is
    ''' collapsed, it then draws every station connection that belongs to that group, indented by
    ''' one cell height.
    ''' </summary>
    Private Sub Paint_Modules(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal group As uiGROUP, ByVal station As xml_node)
        Dim module_ As xml_node = CType(group.Tag, xml_node)
        Dim rectGroup As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        Dim collapsed As Boolean = False

        collapsed = group.Collapsed
        ' The collapsed state is read once, and that value goes both to SetGroup and to the
        ' caption drawing below.
        SetGroup(group.Id, collapsed, False)


        ' The odd/even alternation of child rows restarts with each group; the child loop flips it
        ' after every matching connection.
        mNextItemIsOdd = True

        ' A clipped header skips only the drawing. Control still reaches noPaint, so dy advances
        ' and the children are still visited.
        If System.Drawing.RectangleF.Intersect(g.VisibleClipBounds, rectGroup).IsEmpty Then
            GoTo noPaint
        End If

        ' The info column is one and a half cell widths plus 4 wide.
        Dim fWidth As Integer = CInt(uiSIZE_CELL_WIDTH * 1.5 + 3 + 1)
        Dim column As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_LEFT, mGroupBackColor, mForeColor, fWidth, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim columns() As uiGROUP_COLUMN = New uiGROUP_COLUMN() {column}
        Dim captionParts() As String = Nothing

        Dim groupSignState As uiSTYLES_STATE_ICON = GetBuildGroupSign(station, module_)
        ' Gives a caption such as "3 × name", built from the amount and the trimmed name.
        Dim caption As String = module_("amount") & " × " & module_("name").Trim()

        ' A non-zero virtual module count adds an asterisk to the caption and passes a
        ' "button_remove" caption part to the drawing helper.
        If module_Station.HasVirtualModules(station, CStr(module_("id"))) <> 0 Then
            caption &= "*"
            captionParts = New String() {"button_remove"}
        End If

        ' Dock and defence groups recompute their info from the calculator collections and
        ' overwrite the module node's "info" value before it is shown.
        If module_("id") = "dock" Then module_("info") = GetDockInfo(Nothing, CType(station("calculator.docks").Nodes, Collection), 1)
        If module_("id") = "defencemodule" Then module_("info") = GetDefenceInfo(Nothing, CType(station("calculator.defences").Nodes, Collection), 1)

        ' Numeric info is grouped in threes with spaces, and Trim removes the spaces left by
        ' unused leading groups, so 1234567 becomes "1 234 567".
        If IsNumeric(module_("info")) Then
            column.Text = Format$(module_("info"), "### ### ### ### ##0").Trim()

            If module_("id") = "storage" Then column.Text &= Languages.GetText(" {1001,110}")

        Else
            column.Text = CType(module_("info"), String)
        End If

        ' Build module groups show a single space instead of the info value.
        If module_("id").Contains("buildmodule") Then
            column.Text = " "
        End If
        ' Welfare module headers are drawn with no column at all.
        If module_("id") = "welfaremodule" Then columns = Nothing

        ' An expanded radar group shows fixed localized text. A collapsed one shows the station
        ' radar value divided by 1000 plus a localized suffix, so 25000 shows as "25".
        If module_("id") = "radar" Then
            column.Format = uiSF_CENTER

            If group.Collapsed = False Then
                column.Text = Languages.GetText("{1001,2426}")
            Else
                column.Text = Format$(module_Station.Analyzer_Station_Radar(station) / 1000, "### ### ### ##0").Trim() & Languages.GetText(" {1001,108}")
            End If
        End If

        Dim stateFlags() As uiSTYLES_STATE_ICON = Nothing

        ' The state icon comes from the module's militarySign only when the loadout exclamation
        ' trigger fires for the station; otherwise stateFlags stays Nothing.
        If module_Station.GetExclamationTrigger(station, module_Station.exclamationParameter.Loadout) = True Then
            If Not module_("militarySign") Is Nothing Then stateFlags = New uiSTYLES_STATE_ICON() {CInt(module_("militarySign"))}
            Dim exclamations As Collection = module_("exclamations")
        End If

        Dim trackedItems() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, caption, columns, collapsed, g, rectGroup, uiF_BOLD, mGroupBackColor, mForeColor, False, False, captionParts, False, False, False, groupSignState, Nothing, stateFlags)

        ' The collapser is tagged with its group. Text and column items are kept only when their
        ' tip is non-empty. SVG buttons get a fixed localized tip.
        For Each uiItem As uiTRACKED_ITEM In trackedItems
            Select Case uiItem.Style
                Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                    uiItem.Tag = group
                    mTrackedItems.Add(uiItem)
                Case uiSTYLES_TRACKED_ITEM.Text, uiSTYLES_TRACKED_ITEM.GroupColumn
                    If uiItem.Tip.Length = 0 Then Continue For
                    uiItem.ToolTip = New ToolTip
                    mTrackedItems.Add(uiItem)

                Case uiSTYLES_TRACKED_ITEM.SVGButton
                    ' The tag becomes {original tag, group, station}, and code reading it must
                    ' unpack the elements in that order.
                    uiItem.Tag = New Object() {uiItem.Tag, group, station}
                    uiItem.Tip = Languages.GetText("{1001,6702}: {1001,8023}").Trim
                    uiItem.ToolTip = New ToolTip
                    mTrackedItems.Add(uiItem)

            End Select
        Next

' Both visible and clipped headers land here. dx is ByVal, so the one-cell indent applies only to
' the children drawn in this call.
noPaint:
        dy += rectGroup.Height
        dx += uiSIZE_CELL_HEIGHT

        If group.Collapsed = False Then
            ' Workforce effectiveness is passed only to production rows, and it is forced to 0
            ' when the station's workunused is 1.
            Dim workforceEffectiveness As Single = CType(station("calculator.workforces.effect"), Single)

            If station("workunused") = 1 Then workforceEffectiveness = 0

            For Each productionBuilding As xml_node In station("connections").Nodes

                ' A connection matches when its macro or its class equals the module id, so a
                ' group id can name either one macro or a whole class. A class outside the cases
                ' below draws nothing but still flips mNextItemIsOdd.
                If productionBuilding("macro") = module_("id") Or productionBuilding("class") = module_("id") Then

                    Select Case productionBuilding("class")
                        Case "production"
                            ' Every Paint_ routine takes dy ByRef and moves it past its own rows.
                            Paint_Production(g, dx, dy, productionBuilding, workforceEffectiveness, station)
                        Case "buildmodule"
                            Paint_Buildmodule(g, dx, dy, productionBuilding, station)
                        Case "habitation"
                            Paint_Habitation(g, dx, dy, productionBuilding, station)
                        Case "storage"
                            Paint_Storage(g, dx, dy, productionBuilding, station)
                        Case "dock"
                            Paint_Dock(g, dx, dy, productionBuilding, station)
                        Case "defencemodule"
                            Paint_Defence(g, dx, dy, productionBuilding, station)
                        Case "welfaremodule"
                            Paint_Welfaremodule(g, dx, dy, productionBuilding, station)
                        Case "radar"
                            Paint_RadarModules(g, dx, dy, productionBuilding, station)
                    End Select
                    mNextItemIsOdd = Not mNextItemIsOdd
                End If
            Next
        End If

    End Sub


    ''' <summary>
    ''' Draws the manager row, then the account rows if a manager exists, then a ship trader row if
    ''' the station has build modules. When the station or its control node is missing, nothing is
    ''' drawn and dy is not advanced.
    ''' </summary>
    Private Sub Paint_Control(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal station As xml_node, ByVal complex As xml_node)
        If station Is Nothing OrElse station("control") Is Nothing Then Exit Sub

        Dim rectItem As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        Dim hasWorker As Boolean = False

        Dim captionWidth As Integer = CInt(uiSIZE_CELL_WIDTH * 1.5 + 3 + 1)
        Dim column As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, captionWidth, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim columns() As uiGROUP_COLUMN = Nothing

        Dim stationManager As xml_node = module_Station.GetStationManager(station)
        If Not stationManager Is Nothing Then hasWorker = True

        If System.Drawing.RectangleF.Intersect(g.VisibleClipBounds, rectItem).IsEmpty = False Then
            Dim caption As String = Languages.GetText("{30188,22}")
            Dim rightState As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.NONE
            Dim rightTT As xml_node = Nothing

            ' A missing manager shows red localized text with the NoManager icon. Otherwise
            ' GetPersonInfo gets a starting name of "???" together with rightTT.
            If stationManager Is Nothing Then
                rightState = uiSTYLES_STATE_ICON.NoManager
                column.Text = Languages.GetText("{1001,2687}")
                column.ForeColor = Color.Red
            Else
                Dim name As String = "???"
                GetPersonInfo(stationManager, name, rightTT)

                column.Text = name
                column.ForeColor = Color.Black
            End If

            columns = New uiGROUP_COLUMN() {column}

            ' The column item is tracked only when rightTT was set; it gets an NPC tooltip
            ' callback and its Tag is cleared.
            Dim trackedItems() As uiTRACKED_ITEM = uiDraw_GroupItem(True, caption, columns, g, rectItem, uiF_NORMAL, mBackColor, mForeColor, False, False, False, False, Nothing, Nothing, rightState, Nothing, Nothing, True)

            For Each uiItem As uiTRACKED_ITEM In trackedItems
                Select Case uiItem.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        If Not rightTT Is Nothing Then
                            SetNPCTooltipCallback(uiItem, rightTT)
                            uiItem.Tag = Nothing
                            mTrackedItems.Add(uiItem)
                        End If
                End Select
            Next

        End If

        ' dy advances for the manager row even when that row is clipped.
        dy += rectItem.Height

        If hasWorker = True Then
            Paint_Account(g, dx, dy, station, complex)
        End If

        ' The ship trader row reuses the same column object. Both branches reset its text and
        ' colour, so nothing carries over from the manager row.
        If module_Station.StationHasBuildmodules(station) = True Then
            rectItem = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
            If System.Drawing.RectangleF.Intersect(g.VisibleClipBounds, rectItem).IsEmpty = False Then
                Dim caption As String = Languages.GetText("{20208,30501}")
                stationManager = module_Station.GetStationShiptrader(station)

                Dim rightState As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.NONE
                Dim rightTT As xml_node = Nothing

                If stationManager Is Nothing Then
                    rightState = uiSTYLES_STATE_ICON.NoManager
                    column.Text = Languages.GetText("{1001,2687}")
                    column.ForeColor = Color.Red
                Else
                    hasWorker = True

                    Dim name As String = "???"
                    GetPersonInfo(stationManager, name, rightTT)

                    column.Text = name
                    column.ForeColor = Color.Black
                End If

                columns = New uiGROUP_COLUMN() {column}

                Dim trackedItems() As uiTRACKED_ITEM = uiDraw_GroupItem(True, caption, columns, g, rectItem, uiF_NORMAL, mBackColor, mForeColor, False, False, False, False, Nothing, Nothing, rightState, Nothing, Nothing, True)

                For Each uiItem As uiTRACKED_ITEM In trackedItems
                    Select Case uiItem.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupColumn
                            If Not rightTT Is Nothing Then
                                SetNPCTooltipCallback(uiItem, rightTT)
                                uiItem.Tag = Nothing
                                mTrackedItems.Add(uiItem)
                            End If
                    End Select
                Next

            End If

            dy += rectItem.Height

        End If

    End Sub


    ''' <summary>
    ''' Draws the station account row and, when present, a build storage row. Everything, including
    ''' the dy advance, is skipped when the station is missing or has neither an account node nor
    ''' account.own = 1.
    ''' </summary>
    Private Sub Paint_Account(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal station As xml_node, ByVal complex As xml_node)
        Dim fWidth As Integer = CInt(uiSIZE_CELL_WIDTH * 1.5 + 3 + 1)
        Dim column As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_CENTER, mBackColor, mForeColor, fWidth, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim columns() As uiGROUP_COLUMN = Nothing
        Dim caption As String
        Dim rectItem As Rectangle

        rectItem = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        If station Is Nothing OrElse (station("account") Is Nothing AndAlso Not station("account.own") = 1) Then GoTo noPaint

        If System.Drawing.RectangleF.Intersect(g.VisibleClipBounds, rectItem).IsEmpty = False Then

            caption = Languages.GetText("{1001,9437}")

            Dim rightState As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.NONE
            Dim exclamations As Collection = module_Station.GetStationAccountExclamations(station)

            column.Text = Format$(station("account.amount"), "### ### ### ### ### ##0").Trim() & Languages.GetText(" {1001,101}")

            ' Zero is tested first, so a zero balance is red even when it is also below the
            ' minimum. With a minimum of 500: 0 is red with NoManager, 300 is orange with
            ' ProductionExclamation, and 800 is green.
            Select Case station("account.amount")
                Case 0
                    column.ForeColor = Color.Red
                    rightState = uiSTYLES_STATE_ICON.NoManager
                Case Is < station("account.min")
                    column.ForeColor = Color.Orange
                    rightState = uiSTYLES_STATE_ICON.ProductionExclamation
                Case Else
                    column.ForeColor = Color.Green
            End Select

            columns = New uiGROUP_COLUMN() {column}

            Dim trackedItems() As uiTRACKED_ITEM = uiDraw_GroupItem(True, caption, columns, g, rectItem, uiF_NORMAL, mBackColor, mForeColor, False, False, False, False, Nothing, Nothing, rightState, Nothing, Nothing, True)

            ' When exclamations exist, the column item gets a state tooltip callback, becomes a
            ' Text item with an active tooltip, and is tracked.
            For Each uiItem As uiTRACKED_ITEM In trackedItems
                Select Case uiItem.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        If Not exclamations Is Nothing Then
                            SetStateTooltipCallback(uiItem, station, exclamations)
                            uiItem.Style = uiSTYLES_TRACKED_ITEM.Text
                            uiItem.ToolTip.Active = True
                            uiItem.Tag = Nothing
                            mTrackedItems.Add(uiItem)
                        End If
                End Select
            Next
        End If

        dy += rectItem.Height

        ' The build storage row appears only when the analyzer returns a node, and its account is
        ' parsed with Val. That row is drawn without tracked items or tooltips.
        Dim buildStorage As xml_node = module_Station.Analyzer_Station_Buildstorage(station, complex)

        If Not buildStorage Is Nothing Then
            rectItem = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

            If System.Drawing.RectangleF.Intersect(g.VisibleClipBounds, rectItem).IsEmpty = False Then
                Dim credit As Long = Val(buildStorage("account"))
                column.Text = Format$(credit, "### ### ### ### ### ##0").Trim() & Languages.GetText(" {1001,101}")
                caption = Languages.GetText("{1001,9438}")
                columns = {column}

                uiDraw_GroupItem(True, caption, columns, g, rectItem, uiF_NORMAL, mBackColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
            End If

            dy += rectItem.Height

        End If

' Shared exit for the early skip, and no height is added on that path.
noPaint:
    End Sub


End Class
