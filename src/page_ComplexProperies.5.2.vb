' Paints two collapsible military sections of a properties page: one for a module reached through
' a connection node, and one for a station's loadout statistics. Each method draws a caption row
' with a collapser and registers it with its mGroups entry. When that entry's Collapsed flag is
' False, it then draws one row per turret, shield or statistic entry. Each row carries a drop list
' and SVG buttons, added to mTrackedItems with tag arrays that hold the nodes and keys that later
' input handling reads. Both methods move the shared dy down by every row's height, even for rows
' outside the clip, so the next section starts below them, and they reset and alternate
' mNextItemIsOdd.
Partial Public Class page_ComplexProperies
    Inherits ui_Page_Template

    ''' <summary>
    ''' Draws the module's military group under the caption: one numbered sub-group per sorted
    ''' entry, then up to two rows (turrets, then shields) showing "amount / max", a drop list with
    ''' the mounted macro's name, and increase/decrease buttons. Nothing is drawn, and dy is not
    ''' moved, if the connection, its macro, the component or the component's child nodes are
    ''' missing.
    ''' </summary>
    Private Sub Paint_Module_Military(g As Graphics, dx As Integer, ByRef dy As Integer, connection As xml_node)

        If connection IsNot Nothing Then
            ' The connection's "macro" attribute selects the module macro, whose "component.ref"
            ' in turn selects the military component data.
            Dim [module] As xml_node = main.GetMacro(connection("macro"))
            If [module] IsNot Nothing Then
                Dim byComponent As xml_node = main.GetComponentMilitary([module]("component.ref"))
                ' Nodes.Count is used as a Boolean, so a component with no children draws nothing;
                ' AndAlso keeps Nodes from being read when the lookup returned Nothing.
                If byComponent IsNot Nothing AndAlso byComponent.Nodes.Count Then
                    Dim data As xml_node = byComponent.Clone(True, True)

                    ' #### DRAW GROUP
                    If data IsNot Nothing Then
                        Dim dRect As New Rectangle
                        Dim gci As ui_draw.uiTRACKED_ITEM = Nothing
                        ' This single column is reused for every row: its Text is overwritten
                        ' before each row is drawn, and gc holds this same object, so the row
                        ' shows the latest text.
                        Dim c1 As New ui_draw.uiGROUP_COLUMN("", ui_draw.uiF_BOLD, ui_draw.uiSF_RIGHT, mBackColor, mForeColor, ui_draw.uiSIZE_CELL_WIDTH, ui_draw.uiSTYLES_STATE_ICON.NONE)
                        Dim gc As ui_draw.uiGROUP_COLUMN() = New ui_draw.uiGROUP_COLUMN() {c1}
                        ' The button names passed to the row renderer come back as each SVG
                        ' button's initial Tag, which the tooltip checks below compare against.
                        Dim gib As String() = New String() {
                            "button_increase",
                            "button_decrease"
                            }
                        Dim expanded As Boolean = True
                        Dim cKey As String = "module_military"
                        ' The variable takes the group's Collapsed flag, and the rows below are
                        ' drawn only when that flag is False. When the key is not yet in mGroups
                        ' it starts True, so this pass skips the rows.
                        If (mGroups.Contains(cKey)) Then
                            expanded = mGroups(cKey).Collapsed
                        End If
                        Me.SetGroup(cKey, expanded)

                        ' GROUP Captions!
                        dRect = ui_draw.uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, ui_draw.uiSIZE_GROUP_HEIGHT)
                        ' Drawing and tracking happen only when the caption touches the visible
                        ' clip, but dy still advances afterwards, so the positions of later rows
                        ' do not depend on scrolling.
                        If Not RectangleF.Intersect(g.VisibleClipBounds, dRect).IsEmpty Then
                            Dim giA As ui_draw.uiTRACKED_ITEM() = ui_draw.uiDraw_GroupCaption(True,
                                                                                                Languages.GetText("{1001,7901}"),
                                                                                                Nothing,
                                                                                                expanded, g, dRect, ui_draw.uiF_BOLD, mGroupBackColor, mForeColor)

                            For Each gci In giA
                                Select Case gci.Style
                                    Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser
                                        ' The collapser's tag is the mGroups entry itself, which
                                        ' lets a click on it toggle this group's stored state.
                                        gci.Tag = mGroups(cKey)
                                        mTrackedItems.Add(gci)

                                End Select
                            Next
                        End If

                        dy += dRect.Height
                        ' Row shading restarts after each caption, so the first row of the section
                        ' always gets the same parity.
                        mNextItemIsOdd = True

                        ' Draw data
                        If Not expanded Then

                            Dim mByIndex As New SortedList(Of String, xml_node)
                            Dim mByType As New Collection
                            ' SortingMilitary fills mByIndex with the entries in display order and
                            ' mByType with per-type records whose "index" value numbers the
                            ' entries of each type.
                            SortingMilitary(
                                connection,
                                data,
                                mByIndex,
                                mByType
                                )

                            ' SortedList enumerates in key order, so the order of the keys that
                            ' SortingMilitary chose sets the order of the sub-groups on screen.
                            For Each itm As KeyValuePair(Of String, xml_node) In mByIndex
                                Dim mitem As xml_node = itm.Value

                                ' Paint Child Node
                                If mitem.Name <> "statistics" Then

                                    ' #### GROUP
                                    dRect = ui_draw.uiGetRectangle(dx + ui_draw.uiSIZE_GROUP_HEIGHT, dy, g.VisibleClipBounds.Width - dx - 5 - ui_draw.uiSIZE_GROUP_HEIGHT, ui_draw.uiSIZE_GROUP_HEIGHT)
                                    ' Increase Index:
                                    mByType(mitem("type"))("index") += 1
                                    ' The type counter is raised before this visibility test, so
                                    ' entries scrolled out of view still use up their numbers.
                                    ' Later visible entries therefore keep the same label at every
                                    ' scroll position.
                                    If Not RectangleF.Intersect(g.VisibleClipBounds, dRect).IsEmpty Then

                                        ' The localized caption's "%s" becomes the entry's prefix
                                        ' plus its per-type number. For example, prefix "T" and
                                        ' counter 2 give "T2".
                                        Dim gText As String = Replace(Languages.GetText("{1001,8398}"), "%s", mitem("prefix") & mByType(mitem("type"))("index").ToString)

                                        ui_draw.uiDraw_GroupItem(
                                                        True,
                                                        gText,
                                                        Nothing,
                                                        g, dRect,
                                                        ui_draw.uiF_BOLD, mEvenBackColor, mForeColor
                                                        )


                                    End If
                                    ' Sub-group caption height is added whether or not it was
                                    ' drawn.
                                    dy += dRect.Height
                                    ' These five values describe the row being built: k1 is the
                                    ' caption and type key, k2 and k3 are the attribute names for
                                    ' the amount and maximum, k4 is the display text for the drop
                                    ' list, and k5 is the mounted macro id. Both cases set all
                                    ' five before the row is drawn.
                                    Dim k1 As String = Nothing
                                    Dim k2 As String = Nothing
                                    Dim k3 As String = Nothing
                                    Dim k4 As String = Nothing
                                    Dim k5 As String = Nothing
                                    ' Pass 1 builds the turret row and pass 2 the shield row. A
                                    ' pass whose maximum is missing or zero skips the row
                                    ' entirely, so dy does not move for it.
                                    For kt = 1 To 2
                                        Select Case kt
                                            Case 1

                                                If mitem("turrets_max") Is Nothing Then Continue For
                                                If mitem("turrets_max") = 0 Then Continue For

                                                k1 = "turret." & mitem("type")
                                                k2 = "turrets_amount"

                                                ' A missing amount counts as 0. For example, no
                                                ' turrets_amount and turrets_max "4" gives the
                                                ' column text "0 / 4".
                                                Dim amount = 0
                                                If mitem("turrets_amount") IsNot Nothing Then
                                                    amount = CInt(mitem("turrets_amount"))
                                                End If

                                                k3 = "turrets_max"
                                                c1.Text = amount.ToString & " / " & mitem("turrets_max")

                                                Dim vMacro As xml_node = main.GetMacro(mitem("turrets_macro"))
                                                k5 = mitem("turrets_macro")
                                                ' The drop list shows the default localized text
                                                ' unless the mounted macro resolves, in which case
                                                ' it shows that macro's identification name.
                                                k4 = Languages.GetText("{1001,7906}")
                                                If vMacro IsNot Nothing Then
                                                    k4 = Languages.GetText(vMacro("properties.identification.name"))
                                                End If

                                            Case 2
                                                If mitem("shields_max") Is Nothing Then Continue For
                                                If mitem("shields_max") = 0 Then Continue For

                                                k1 = "shield." & mitem("type")
                                                k2 = "shields_amount"

                                                Dim amount = 0
                                                If mitem("shields_amount") IsNot Nothing Then
                                                    amount = CInt(mitem("shields_amount"))
                                                End If

                                                k3 = "shields_max"
                                                c1.Text = amount.ToString & " / " & mitem("shields_max")

                                                Dim vMacro As xml_node = main.GetMacro(mitem("shields_macro"))
                                                k5 = mitem("shields_macro")
                                                ' Same fallback as the turret pass: default text
                                                ' unless the shield macro resolves to a named node.
                                                k4 = Languages.GetText("{1001,7906}")
                                                If vMacro IsNot Nothing Then
                                                    k4 = Languages.GetText(vMacro("properties.identification.name"))
                                                End If

                                        End Select


                                        ' #### ITEM
                                        dRect = ui_draw.uiGetRectangle(dx + (ui_draw.uiSIZE_GROUP_HEIGHT * 2), dy, g.VisibleClipBounds.Width - dx - 5 - (ui_draw.uiSIZE_GROUP_HEIGHT * 2), ui_draw.uiSIZE_GROUP_HEIGHT)
                                        ' The item row is indented two group heights. It is culled
                                        ' like the captions, but dy still advances below.
                                        If Not RectangleF.Intersect(g.VisibleClipBounds, dRect).IsEmpty Then

                                            ' DRAW GROUP
                                            Dim caption As String = k1
                                            Dim arr As ui_draw.uiTRACKED_ITEM() =
                                                ui_draw.uiDraw_GroupItem(
                                                                    True,
                                                                    caption,
                                                                    gc,
                                                                    g, dRect,
                                                                    ui_draw.uiF_NORMAL, mBackColor, mForeColor, False, False, False, False, gib
                                                                    )


                                            ' Apply Tags:
                                            For Each uiItem As ui_draw.uiTRACKED_ITEM In arr
                                                Select Case uiItem.Style

                                                    Case ui_draw.uiSTYLES_TRACKED_ITEM.Text
                                                        Dim picker As ui_draw.uiTRACKED_ITEM
                                                        ' The text cell returned by the renderer is not
                                                        ' tracked itself; a drop list is drawn over its
                                                        ' rectangle and tracked in its place.
                                                        picker = ui_draw.uiDRAW_DropList(k4, g,
                                                                                    uiItem.DrawRect, mForeColor, mBackColor, , True)

                                                        ' A tooltip object is attached only when the drop
                                                        ' list produced a non-empty tip.
                                                        If picker.Tip.Length Then
                                                            picker.ToolTip = New ToolTip
                                                        End If

                                                        ' Apply Tag
                                                        picker.Tag = {k4,
                                                                      connection,
                                                                      mitem,
                                                                      k1
                                                                    }

                                                        mTrackedItems.Add(picker)
                                                        Continue For

                                                    Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupColumn

                                                        ' Value columns are tracked only when they carry a
                                                        ' tip, because tracking them exists only to show
                                                        ' that tooltip.
                                                        If uiItem.Tip.Length = 0 Then Continue For
                                                        uiItem.ToolTip = New ToolTip

                                                        ' Apply Tag
                                                        mTrackedItems.Add(uiItem)
                                                        Continue For

                                                    Case ui_draw.uiSTYLES_TRACKED_ITEM.SVGButton

                                                        ' Set Tags:
                                                        Dim listData As Object() = New Object() {
                                                                                    k1,      ' 0 = Type
                                                                                    k2,      ' 1 = Current Amount
                                                                                    mitem,     ' 2 = Node Item
                                                                                    connection,  ' 3 = Node Connection
                                                                                    k3,  '            max
                                                                                    k5  '            macro
                                                                                    }


                                                        ' NOTE: Avoid Tooltips on FastChanging (Mouse Pressed) Buttons!
                                                        If Not mHoldButton Then
                                                            ' These comparisons read the button name that the
                                                            ' renderer put in Tag, so they must run before Tag
                                                            ' is wrapped into an array below.
                                                            If uiItem.Tag = "button_decrease" Then
                                                                uiItem.Tip = Languages.GetText("{1001,6702}").Trim
                                                            End If

                                                            If uiItem.Tag = "button_increase" Then
                                                                uiItem.Tip = Languages.GetText("{1001,3106}").Trim
                                                            End If

                                                            uiItem.ToolTip = New ToolTip
                                                        End If
                                                        ' The tag becomes a pair of the button name and
                                                        ' listData, so a handler can tell increase from
                                                        ' decrease and still reach the row's data.
                                                        uiItem.Tag = {uiItem.Tag, listData}
                                                        uiItem.BackColor = mBackColor

                                                        ' Apply Tag
                                                        mTrackedItems.Add(uiItem)
                                                        Continue For
                                                End Select
                                            Next

                                        End If
                                        dy += dRect.Height
                                        ' Parity toggles once per pass, including passes drawn
                                        ' outside the clip, but not for skipped passes.
                                        mNextItemIsOdd = Not mNextItemIsOdd
                                    Next
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws the station's military statistics: a caption row, then one row per statistics child
    ''' showing "name (amount / max):", a drop list with the default military setting for that
    ''' entry, and an apply button. It returns without drawing, and without moving dy, when the
    ''' station, its loadout info, or a non-empty "statistics" node is missing.
    ''' </summary>
    Private Sub Paint_Station_Military(g As Graphics, dx As Integer, ByRef dy As Integer, station As xml_node)
        ' Draw Military Statistics Data
        If station Is Nothing Then Return
        Dim dataNode As xml_node = module_Station.GetStationLoadoutInfo(station)
        If dataNode Is Nothing Then Return
        If dataNode("statistics") Is Nothing Then Return
        Dim dataMilitary As xml_node = dataNode("statistics")
        If dataMilitary.Nodes.Count = 0 Then Return
        Dim dRect As New Rectangle
        Dim gci As ui_draw.uiTRACKED_ITEM = Nothing
        Dim c1 As New ui_draw.uiGROUP_COLUMN("", ui_draw.uiF_BOLD, ui_draw.uiSF_RIGHT, mBackColor, mForeColor, ui_draw.uiSIZE_CELL_WIDTH, ui_draw.uiSTYLES_STATE_ICON.NONE)
        Dim gc As ui_draw.uiGROUP_COLUMN() = New ui_draw.uiGROUP_COLUMN() {c1}
        Dim gib As String() = New String() {
                        "button_apply"
                        }
        ' As in the module section, this holds the Collapsed flag of mGroups("station_military"),
        ' and rows are drawn only when it is False.
        Dim expanded As Boolean = True
        Dim cKey As String = "station_military"
        If (mGroups.Contains(cKey)) Then
            expanded = mGroups(cKey).Collapsed
        End If
        Me.SetGroup(cKey, expanded)

        ' GROUP Captions!
        dRect = ui_draw.uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, ui_draw.uiSIZE_GROUP_HEIGHT)
        If Not RectangleF.Intersect(g.VisibleClipBounds, dRect).IsEmpty Then
            Dim giA As ui_draw.uiTRACKED_ITEM() = ui_draw.uiDraw_GroupCaption(True,
                                                                                Languages.GetText("{1004,56}: {1001,7901}"),
                                                                                Nothing,
                                                                                expanded, g, dRect, ui_draw.uiF_BOLD, mGroupBackColor, mForeColor)

            For Each gci In giA
                Select Case gci.Style
                    Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser
                        gci.Tag = mGroups(cKey)
                        mTrackedItems.Add(gci)

                End Select
            Next
        End If

        dy += dRect.Height
        mNextItemIsOdd = True

        ' Draw data
        If Not expanded Then


            ' Align Text
            Dim tSize As SizeF
            ' The first pass measures every row caption so the drop lists can start at one common
            ' x offset. For example, captions 120 and 150 pixels wide give textMx = 150 plus the
            ' cell height, and every row uses that.
            Dim textMx As Integer = 0
            For Each gProd As xml_node In dataMilitary.Nodes
                Dim text As String = "" &
                            " (" & gProd("amount").ToString & " / " & gProd("max").ToString & "):"
                tSize = g.MeasureString(gProd("name") & text, ui_draw.uiF_NORMAL)
                Dim width As Integer = tSize.Width + ui_draw.uiSIZE_CELL_HEIGHT
                If width > textMx Then
                    textMx = width
                End If
            Next
            ' #### ITEM
            For Each gProd As xml_node In dataMilitary.Nodes
                ' Each row is indented one group height under the caption and culled against the
                ' clip, like the module rows.
                dRect = ui_draw.uiGetRectangle(dx + ui_draw.uiSIZE_GROUP_HEIGHT, dy, g.VisibleClipBounds.Width - dx - 5 - ui_draw.uiSIZE_GROUP_HEIGHT, ui_draw.uiSIZE_GROUP_HEIGHT)
                If Not RectangleF.Intersect(g.VisibleClipBounds, dRect).IsEmpty Then
                    ' Set BACKCOLOR
                    Dim cBack As Color = mBackColor
                    ' Rows alternate between mBackColor and mEvenBackColor according to
                    ' mNextItemIsOdd, which restarts at True after the caption.
                    If Not mNextItemIsOdd Then
                        cBack = mEvenBackColor
                    End If

                    Dim text As String = "" &
                            " (" & gProd("amount").ToString & " / " & gProd("max").ToString & "):"


                    ' Ge Default Settings
                    Dim caption As String = gProd("name") & text

                    Dim defaultText As String = Languages.GetText("{1001,7906}")
                    Dim defaultMacro As String = Nothing

                    ' The statistic's id is the key into mDefaultMilitarySettings. When it has an
                    ' entry, that entry's localized name and macro replace the default text and
                    ' the Nothing macro.
                    Dim macroID As String = gProd("id")
                    If mDefaultMilitarySettings IsNot Nothing Then
                        If mDefaultMilitarySettings.Contains(macroID) Then
                            Dim settings As xml_node = mDefaultMilitarySettings(macroID)
                            defaultText = Languages.GetText(settings("name"))
                            defaultMacro = settings("macro")
                        End If
                    End If


                    Dim arr As ui_draw.uiTRACKED_ITEM() =
                                    ui_draw.uiDraw_GroupItem(
                                                        True,
                                                        caption,
                                                        Nothing,
                                                        g, dRect,
                                                        ui_draw.uiF_NORMAL, cBack, mForeColor, False, False, False, False, gib
                                                        )


                    ' Apply Tags:
                    For Each uiItem As ui_draw.uiTRACKED_ITEM In arr
                        Select Case uiItem.Style

                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Text
                                ' DropList ComboBox (Avoid to Tip from Textbox!)
                                Dim r As Rectangle = ui_draw.uiGetRectangle(uiItem.DrawRect.X + textMx,
                                                        uiItem.DrawRect.Y,
                                                        uiItem.DrawRect.Width - textMx,
                                                        uiItem.DrawRect.Height)

                                Dim picker As ui_draw.uiTRACKED_ITEM
                                picker = ui_draw.uiDRAW_DropList(defaultText,
                                                               g,
                                                               r,
                                                               mForeColor, cBack, , True)

                                If picker.Tip.Length Then
                                    picker.ToolTip = New ToolTip
                                End If

                                ' Set Tags
                                picker.Tag = {
                                                    defaultText,   ' Translated Name
                                                    station,                ' Connection
                                                    station,                ' Consumer. Station -or- Module
                                                    macroID                 ' Macro ID
                                            }
                                mTrackedItems.Add(picker)
                                Continue For

                            Case ui_draw.uiSTYLES_TRACKED_ITEM.SVGButton

                                ' Set Tags:
                                Dim listData As Object() = New Object() {
                                                            macroID,         ' 0
                                                            station,       ' 1 = Station
                                                            defaultMacro,       ' 2 = Module Macro
                                                            macroID   ' 3 = Module ID-Key for Group
                                                            }

                                ' As in the module buttons, the original button name is kept as
                                ' the first element of the pair.
                                uiItem.Tag = {uiItem.Tag, listData}
                                uiItem.BackColor = cBack

                                ' Unlike the module buttons, the apply button always gets its
                                ' tooltip, without checking mHoldButton.
                                uiItem.Tip = Languages.GetText("{1004,56}").Trim
                                uiItem.ToolTip = New ToolTip

                                ' Apply Tag
                                mTrackedItems.Add(uiItem)
                                Continue For
                        End Select
                    Next

                End If
                ' This advance matches dRect.Height, because each row rectangle is one group
                ' height tall. It runs for hidden rows too.
                dy += ui_draw.uiSIZE_GROUP_HEIGHT
                mNextItemIsOdd = Not mNextItemIsOdd
            Next


        End If
    End Sub

End Class
