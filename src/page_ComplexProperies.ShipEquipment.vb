Imports System.Drawing.Drawing2D

Partial Public Class page_ComplexProperies
    Inherits ui_Page_Template

#Region "Ship - Specific"

    ''' <summary>
    ''' Draws up to four collapsible ammunition groups stacked downward from dy, always in the order
    ''' units, countermeasures, missiles, deployables. Each caption shows its amount and max. When a
    ''' group is expanded, each child entry gets one row with its name and amount. dy is ByRef, so
    ''' the caller carries on below the last group drawn here.
    ''' </summary>
    Private Sub Paint_Ship_Ammunition(g As Graphics, dx As Integer, ByRef dy As Integer, ship As xml_node)
        Dim cur_cargo = mShipInfo
        ' These four children decide which groups exist. Any that is absent is skipped by its If
        ' block below and does not move dy.
        Dim units = cur_cargo("units")
        Dim countermeasures = cur_cargo("countermeasures")
        Dim missiles = cur_cargo("missiles")
        Dim deployable = cur_cargo("deployable")

        With g
            Dim r As New Rectangle
            Dim ti As ui_draw.uiTRACKED_ITEM = Nothing
            ' Caption column shared by all four ammunition captions. It is a centred cell two cell
            ' widths wide in the group colours, and its label comes from the language table.
            Dim gcmd As New ui_draw.uiGROUP_COLUMN(Languages.GetText("{1001,1202}"), ui_draw.uiF_NORMAL, ui_draw.uiSF_CENTER, mGroupBackColor, mForeColor, ui_draw.uiSIZE_CELL_WIDTH * 2, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim gco() As ui_draw.uiGROUP_COLUMN = {gcmd}
            ' Value column for item rows, bold and right-aligned on the normal background. Its
            ' text is overwritten for every entry before the row is painted, so it only shows the
            ' current entry's amount.
            Dim gcc As New ui_draw.uiGROUP_COLUMN("", ui_draw.uiF_BOLD, ui_draw.uiSF_RIGHT, mBackColor, mForeColor, ui_draw.uiSIZE_CELL_WIDTH * 2, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim gc() As ui_draw.uiGROUP_COLUMN = {gcc}

            '------------
            'Units
            If units IsNot Nothing Then
                'group title
                Dim _c As Boolean = True
                ' Each group has its own key, so its collapsed state is kept across repaints. A
                ' group seen for the first time starts collapsed because _c defaults to True.
                Dim _key = "ship_units"
                If mGroups.Contains(_key) Then _c = mGroups(_key).Collapsed
                ' SetGroup runs on every paint with the current state. mGroups(_key) is read below
                ' as the collapser's tag, so this call must leave an entry under the key.
                SetGroup(_key, _c, True)
                ' The caption spans from dx to five pixels short of the visible width. For a
                ' 400-wide clip and a dx of 10, it is 385 wide and one group height tall.
                r = ui_draw.uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, ui_draw.uiSIZE_GROUP_HEIGHT)
                ' Only captions that overlap the visible area are painted. dy still advances below
                ' either way, so the rows keep the same positions whether or not earlier captions
                ' were painted.
                If RectangleF.Intersect(.VisibleClipBounds, r).IsEmpty = False Then
                    'paint text/caption/collapser
                    Dim t As String = Languages.GetText("{1001,8}") & " (" & units("amount").ToString & "/" & units("max").ToString & ")"
                    ' The caption text is the label plus the amount and max in brackets, for
                    ' example " (12/20)" for 12 of 20. The call returns the tracked areas it drew.
                    Dim til As ui_draw.uiTRACKED_ITEM() = ui_draw.uiDraw_GroupCaption(True, t, gco, _c, g, r, ui_draw.uiF_BOLD,
                                                                                      mGroupBackColor, mForeColor, False, True, Nothing,
                                                                                      False, False, False, ui_draw.uiSTYLES_STATE_ICON.None,
                                                                                      Nothing, Nothing)

                    'possible tcollapser? gather this info or draw it:? - TC line starts here
                    For i = 0 To til.Length - 1
                        ti = til(i)
                        ' Of the returned areas, only the collapser is kept. It is tagged with
                        ' this group's entry and added to mTrackedItems, so that list only gains
                        ' collapsers for captions painted on this pass.
                        Select Case ti.Style
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser
                                ti.Tag = mGroups(_key)
                                mTrackedItems.Add(ti)
                        End Select
                    Next
                End If
                ' Moves past the caption height whether or not it was painted.
                dy += r.Height
                ' Resets the odd/even flag, so the first row under every caption starts the
                ' alternation in the same state.
                mNextItemIsOdd = True
                'draw items
                If _c = False Then
                    ' Rows exist only when the group is expanded. Each child entry becomes one row
                    ' indented by one cell height from the caption, with its name on the left and
                    ' its amount in the value column.
                    For Each entry As xml_node In units.Nodes
                        ' The value column takes this entry's amount just before its row is
                        ' painted.
                        gcc.Text = entry("amount")
                        Paint_Group_Item(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, entry("name"), mForeColor, ui_draw.uiF_NORMAL, gc, ui_draw.uiSTYLES_STATE_ICON.None, Nothing, True)
                    Next
                End If
            End If
            'Countermeasures
            If countermeasures IsNot Nothing Then
                'group title
                Dim _c As Boolean = True
                ' Countermeasures use the same layout as units under their own key, so they
                ' collapse independently.
                Dim _key = "ship_countermeasure"
                If mGroups.Contains(_key) Then _c = mGroups(_key).Collapsed
                SetGroup(_key, _c, True)
                r = ui_draw.uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, ui_draw.uiSIZE_GROUP_HEIGHT)
                If RectangleF.Intersect(.VisibleClipBounds, r).IsEmpty = False Then
                    'paint text/caption/collapser
                    Dim t As String = Languages.GetText("{20215,1701}") & " (" & countermeasures("amount").ToString & "/" & countermeasures("max").ToString & ")"
                    ' The caption shows the countermeasure amount against its max in brackets.
                    Dim til As ui_draw.uiTRACKED_ITEM() = ui_draw.uiDraw_GroupCaption(True, t, gco, _c, g, r, ui_draw.uiF_BOLD,
                                                                                      mGroupBackColor, mForeColor, False, True, Nothing,
                                                                                      False, False, False, ui_draw.uiSTYLES_STATE_ICON.None,
                                                                                      Nothing, Nothing)

                    'possible tcollapser? gather this info or draw it:? - TC line starts here
                    For i = 0 To til.Length - 1
                        ti = til(i)
                        Select Case ti.Style
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser
                                ti.Tag = mGroups(_key)
                                mTrackedItems.Add(ti)
                        End Select
                    Next
                End If
                ' The caption height is added even when it is off screen, so the missiles and
                ' deployables keep their places.
                dy += r.Height
                mNextItemIsOdd = True
                'draw items
                If _c = False Then
                    ' When expanded, each countermeasure entry is painted as a name row with its
                    ' amount.
                    For Each entry As xml_node In countermeasures.Nodes
                        gcc.Text = entry("amount")
                        Paint_Group_Item(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, entry("name"), mForeColor, ui_draw.uiF_NORMAL, gc, ui_draw.uiSTYLES_STATE_ICON.None, Nothing, True)
                    Next
                End If
            End If
            'Missiles
            If missiles IsNot Nothing Then
                'group title
                Dim _c As Boolean = True
                ' Missiles have their own key and collapsed state, with the same caption and row
                ' layout as the groups above.
                Dim _key = "ship_missiles"
                If mGroups.Contains(_key) Then _c = mGroups(_key).Collapsed
                SetGroup(_key, _c, True)
                r = ui_draw.uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, ui_draw.uiSIZE_GROUP_HEIGHT)
                ' An off-screen missile caption is skipped, and its collapser is not tracked on
                ' this pass.
                If RectangleF.Intersect(.VisibleClipBounds, r).IsEmpty = False Then
                    'paint text/caption/collapser
                    Dim t As String = Languages.GetText("{20215,1901}") & " (" & missiles("amount").ToString & "/" & missiles("max").ToString & ")"
                    Dim til As ui_draw.uiTRACKED_ITEM() = ui_draw.uiDraw_GroupCaption(True, t, gco, _c, g, r, ui_draw.uiF_BOLD,
                                                                                      mGroupBackColor, mForeColor, False, True, Nothing,
                                                                                      False, False, False, ui_draw.uiSTYLES_STATE_ICON.None,
                                                                                      Nothing, Nothing)

                    'possible tcollapser? gather this info or draw it:? - TC line starts here
                    For i = 0 To til.Length - 1
                        ti = til(i)
                        Select Case ti.Style
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser
                                ti.Tag = mGroups(_key)
                                mTrackedItems.Add(ti)
                        End Select
                    Next
                End If
                dy += r.Height
                mNextItemIsOdd = True
                'draw items
                If _c = False Then
                    ' An expanded group with no child entries shows only its caption.
                    For Each entry As xml_node In missiles.Nodes
                        gcc.Text = entry("amount")
                        Paint_Group_Item(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, entry("name"), mForeColor, ui_draw.uiF_NORMAL, gc, ui_draw.uiSTYLES_STATE_ICON.None, Nothing, True)
                    Next
                End If
            End If
            'deployable
            If deployable IsNot Nothing Then
                'group title
                Dim _c As Boolean = True
                ' Deployables are the last ammunition group, so dy after this block is where the
                ' caller continues.
                Dim _key = "ship_deployable"
                If mGroups.Contains(_key) Then _c = mGroups(_key).Collapsed
                SetGroup(_key, _c, True)
                r = ui_draw.uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, ui_draw.uiSIZE_GROUP_HEIGHT)
                If RectangleF.Intersect(.VisibleClipBounds, r).IsEmpty = False Then
                    'paint text/caption/collapser
                    Dim t As String = Languages.GetText("{1001,1332}") & " (" & deployable("amount").ToString & "/" & deployable("max").ToString & ")"
                    ' The caption pairs the deployable label with its amount and max, like the
                    ' other ammunition captions.
                    Dim til As ui_draw.uiTRACKED_ITEM() = ui_draw.uiDraw_GroupCaption(True, t, gco, _c, g, r, ui_draw.uiF_BOLD,
                                                                                      mGroupBackColor, mForeColor, False, True, Nothing,
                                                                                      False, False, False, ui_draw.uiSTYLES_STATE_ICON.None,
                                                                                      Nothing, Nothing)

                    'possible tcollapser? gather this info or draw it:? - TC line starts here
                    For i = 0 To til.Length - 1
                        ti = til(i)
                        Select Case ti.Style
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser
                                ti.Tag = mGroups(_key)
                                mTrackedItems.Add(ti)
                        End Select
                    Next
                End If
                dy += r.Height
                mNextItemIsOdd = True
                'draw items
                If _c = False Then
                    ' Each deployable entry becomes one indented row showing its amount.
                    For Each entry As xml_node In deployable.Nodes
                        gcc.Text = entry("amount")
                        Paint_Group_Item(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, entry("name"), mForeColor, ui_draw.uiF_NORMAL, gc, ui_draw.uiSTYLES_STATE_ICON.None, Nothing, True)
                    Next
                End If
            End If
        End With


    End Sub
    ''' <summary>
    ''' Draws one collapsible equipment group. When expanded, it lists engines, thrusters, shields,
    ''' weapons, turret groups, shield groups and software in that fixed order, with no sub-captions
    ''' between them. Each non-software row shows "amount × name" and a serviceable/amount cell,
    ''' drawn in dark orange with a NotWorking icon when the two differ.
    ''' </summary>
    Private Sub Paint_Ship_Equipmnets(g As Graphics, dx As Integer, ByRef dy As Integer, ship As xml_node)
        Dim cur_ship = mShipInfo

        ' The equipments node only feeds the caption's warning icon. It takes no part in the early
        ' exit check below.
        Dim equipmnets = mShipInfo("equipments")
        Dim engines = cur_ship("engines")
        Dim truster = cur_ship("truster")
        Dim shields = cur_ship("shields")
        Dim weapons = cur_ship("weapons")

        Dim groupTurrets = cur_ship("groupTurrets")
        Dim groupShields = cur_ship("groupShields")
        Dim software = cur_ship("software")

        ' When none of the seven lists exist, nothing is drawn and dy is left unchanged. If any
        ' one exists, the whole group appears, even if it has no entries.
        If engines Is Nothing And truster Is Nothing And shields Is Nothing And weapons Is Nothing And groupTurrets Is Nothing And groupShields Is Nothing And software Is Nothing Then Exit Sub

        With g
            '---------
            'Equipment
            Dim r As New Rectangle
            Dim ti As ui_draw.uiTRACKED_ITEM = Nothing
            ' gce0 is the caption column in the group colours. gce1 is the row column on the
            ' normal background, reused for every row, with its text and colour reset each time.
            Dim gce0 As New ui_draw.uiGROUP_COLUMN("", ui_draw.uiF_BOLD, ui_draw.uiSF_RIGHT, mGroupBackColor, mForeColor, ui_draw.uiSIZE_CELL_WIDTH * 2, ui_draw.uiSTYLES_STATE_ICON.None, Nothing, Nothing)
            Dim gce01() As ui_draw.uiGROUP_COLUMN = {gce0}
            Dim gce1 As New ui_draw.uiGROUP_COLUMN("", ui_draw.uiF_BOLD, ui_draw.uiSF_RIGHT, mBackColor, mForeColor, ui_draw.uiSIZE_CELL_WIDTH * 2, ui_draw.uiSTYLES_STATE_ICON.None, Nothing, Nothing)
            Dim gce2() As ui_draw.uiGROUP_COLUMN = {gce1}
            ' si starts as None and first decides the caption's icon. The row loops later
            ' overwrite it per entry, so the caption decision must be made before any row is
            ' drawn.
            Dim si As ui_draw.uiSTYLES_STATE_ICON = ui_draw.uiSTYLES_STATE_ICON.None

            '------------------
            'X4 - Equipmentlist
            'group title
            Dim _c As Boolean = True
            ' Single key for the whole equipment group. All seven lists collapse together.
            Dim _key = "ship_equipments"
            If mGroups.Contains(_key) Then _c = mGroups(_key).Collapsed
            SetGroup(_key, _c, True)
            r = ui_draw.uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, ui_draw.uiSIZE_GROUP_HEIGHT)
            If RectangleF.Intersect(.VisibleClipBounds, r).IsEmpty = False Then
                ' The caption column text is set only when the caption is actually painted.
                gce0.Text = Languages.GetText("{1001,1311}")
                ' The caption is flagged NotWorking when the equipments totals differ. For
                ' example, amount 10 with serviceable 9 shows the warning. Without an equipments
                ' node the icon stays None.
                If equipmnets IsNot Nothing AndAlso Not equipmnets("amount") = equipmnets("serviceable") Then si = ui_draw.uiSTYLES_STATE_ICON.NotWorking
                Dim til As ui_draw.uiTRACKED_ITEM() = ui_draw.uiDraw_GroupCaption(True, Languages.GetText("{1001,9413}"), gce01, _c, g, r, ui_draw.uiF_BOLD,
                                                                                   mGroupBackColor, mForeColor, False, True, Nothing,
                                                                                  False, False, False, si,
                                                                                  Nothing, Nothing)
                'possible tcollapser? gather this info or draw it:? - TC line starts here
                For i = 0 To til.Length - 1
                    ti = til(i)
                    Select Case ti.Style
                        Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser
                            ti.Tag = mGroups(_key)
                            mTrackedItems.Add(ti)
                    End Select
                Next
            End If
            ' dy advances by the caption height even when the caption was skipped as off screen.
            dy += r.Height
            ' Resets the alternation once for the whole group, so all the lists share one run of
            ' odd and even rows.
            mNextItemIsOdd = True
            'draw items
            If _c = False Then
                ' Engines come first among the expanded rows, and each entry is one row.
                If engines IsNot Nothing Then
                    Dim s As String
                    For Each entry As xml_node In engines.Nodes
                        ' The row label puts the count before the name, for example "2 × "
                        ' followed by the engine name.
                        s = entry("amount").ToString & " × " & entry("name")
                        ' Val reads the leading number of the serviceable value, so text with no
                        ' leading digits shows as 0. With serviceable 1 and amount 2, the cell
                        ' reads "1/2".
                        gce1.Text = Val(entry("serviceable")).ToString & "/" & entry("amount").ToString
                        ' Both branches set the colour and the icon, so nothing from a previous
                        ' row carries over. 1 of 2 serviceable draws dark orange with the
                        ' NotWorking icon, while 2 of 2 uses the normal colour and no icon.
                        If entry("serviceable") = entry("amount") Then
                            gce1.ForeColor = mForeColor
                            si = ui_draw.uiSTYLES_STATE_ICON.None
                        Else
                            gce1.ForeColor = Color.DarkOrange
                            si = ui_draw.uiSTYLES_STATE_ICON.NotWorking
                        End If
                        Paint_Group_Item(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, s, mForeColor, ui_draw.uiF_NORMAL,
                                         gce2, si,
                                         Nothing, True)
                    Next
                End If
                ' Thrusters are read from the truster child and use the same row format as
                ' engines.
                If truster IsNot Nothing Then
                    Dim s As String
                    For Each entry As xml_node In truster.Nodes
                        s = entry("amount").ToString & " × " & entry("name")
                        gce1.Text = Val(entry("serviceable")).ToString & "/" & entry("amount").ToString
                        If entry("serviceable") = entry("amount") Then
                            gce1.ForeColor = mForeColor
                            si = ui_draw.uiSTYLES_STATE_ICON.None
                        Else
                            gce1.ForeColor = Color.DarkOrange
                            si = ui_draw.uiSTYLES_STATE_ICON.NotWorking
                        End If
                        Paint_Group_Item(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, s, mForeColor, ui_draw.uiF_NORMAL,
                                         gce2, si,
                                         Nothing, True)
                    Next
                End If
                ' Shield rows follow the thrusters, using the same serviceable check and
                ' colouring.
                If shields IsNot Nothing Then
                    Dim s As String
                    For Each entry As xml_node In shields.Nodes
                        s = entry("amount").ToString & " × " & entry("name")
                        gce1.Text = Val(entry("serviceable")).ToString & "/" & entry("amount").ToString
                        If entry("serviceable") = entry("amount") Then
                            gce1.ForeColor = mForeColor
                            si = ui_draw.uiSTYLES_STATE_ICON.None
                        Else
                            gce1.ForeColor = Color.DarkOrange
                            si = ui_draw.uiSTYLES_STATE_ICON.NotWorking
                        End If
                        Paint_Group_Item(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, s, mForeColor, ui_draw.uiF_NORMAL,
                                         gce2, si,
                                         Nothing, True)
                    Next
                End If
                ' Weapon rows use the same amount × name label and serviceable cell.
                If weapons IsNot Nothing Then
                    Dim s As String
                    For Each entry As xml_node In weapons.Nodes
                        s = entry("amount").ToString & " × " & entry("name")
                        gce1.Text = Val(entry("serviceable")).ToString & "/" & entry("amount").ToString
                        If entry("serviceable") = entry("amount") Then
                            gce1.ForeColor = mForeColor
                            si = ui_draw.uiSTYLES_STATE_ICON.None
                        Else
                            gce1.ForeColor = Color.DarkOrange
                            si = ui_draw.uiSTYLES_STATE_ICON.NotWorking
                        End If
                        Paint_Group_Item(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, s, mForeColor, ui_draw.uiF_NORMAL,
                                         gce2, si,
                                         Nothing, True)
                    Next
                End If
                ' Turret groups are listed after the individual weapons, with the same warning
                ' when not all are serviceable.
                If groupTurrets IsNot Nothing Then
                    Dim s As String
                    For Each entry As xml_node In groupTurrets.Nodes
                        s = entry("amount").ToString & " × " & entry("name")
                        gce1.Text = Val(entry("serviceable")).ToString & "/" & entry("amount").ToString
                        If entry("serviceable") = entry("amount") Then
                            gce1.ForeColor = mForeColor
                            si = ui_draw.uiSTYLES_STATE_ICON.None
                        Else
                            gce1.ForeColor = Color.DarkOrange
                            si = ui_draw.uiSTYLES_STATE_ICON.NotWorking
                        End If
                        Paint_Group_Item(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, s, mForeColor, ui_draw.uiF_NORMAL,
                                         gce2, si,
                                         Nothing, True)
                    Next
                End If
                ' Shield groups follow the turret groups, with the same row format.
                If groupShields IsNot Nothing Then
                    Dim s As String
                    For Each entry As xml_node In groupShields.Nodes
                        s = entry("amount").ToString & " × " & entry("name")
                        gce1.Text = Val(entry("serviceable")).ToString & "/" & entry("amount").ToString
                        If entry("serviceable") = entry("amount") Then
                            gce1.ForeColor = mForeColor
                            si = ui_draw.uiSTYLES_STATE_ICON.None
                        Else
                            gce1.ForeColor = Color.DarkOrange
                            si = ui_draw.uiSTYLES_STATE_ICON.NotWorking
                        End If
                        Paint_Group_Item(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, s, mForeColor, ui_draw.uiF_NORMAL,
                                         gce2, si,
                                         Nothing, True)
                    Next
                End If
                ' Software rows show only the name. No column array is passed, so there is no
                ' value cell, and the icon is always None.
                If software IsNot Nothing Then
                    For Each entry As xml_node In software.Nodes
                        Paint_Group_Item(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, entry("name"), mForeColor, ui_draw.uiF_NORMAL,
                                         Nothing, ui_draw.uiSTYLES_STATE_ICON.None,
                                         Nothing, True)
                    Next
                End If
            End If

        End With

    End Sub


#End Region


End Class
