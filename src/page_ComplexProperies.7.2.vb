' Paints two parts of a ship's property page from the page's mShipInfo node: four stock groups
' (units, countermeasures, missiles, deployables) and one equipment group with several sub-lists.
' Every group follows the same sequence. It reads the collapsed state kept in mGroups, or defaults
' to collapsed, and re-registers it with SetGroup. It draws a caption only where it meets the
' visible clip and records the caption's collapser as a tracked item. It advances dy by the
' caption height and, if the group is expanded, paints one Paint_Group_Item row per child node.
' Because dy is ByRef, the caption heights added here carry back to the caller.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports Microsoft
Imports Microsoft.Win32

Partial Public Class page_ComplexProperies
    Inherits ui_Page_Template

    ''' <summary>
    ''' Paints the stock groups in a fixed order: units, countermeasures, missiles, then
    ''' deployables. A group whose node is absent is skipped entirely and adds nothing to dy, so
    ''' later groups move up to fill its place.
    ''' </summary>
    Private Sub Paint_Ship_Ammunition(g As Graphics, dx As Integer, ByRef dy As Integer, ship As xml_node)


        Dim data As xml_node = mShipInfo
        ' These lookups feed the Is Nothing tests below, which decide whether each group is
        ' painted at all.
        Dim units As xml_node = data("units")
        Dim cm As xml_node = data("countermeasures")
        Dim msl As xml_node = data("missiles")
        Dim dep As xml_node = data("deployable")
        Dim rc As Rectangle
        Dim tc As ui_draw.uiTRACKED_ITEM = Nothing

        ' Caption column holding a localized label two cells wide on the group back color. It is
        ' the same instance passed to all four captions.
        Dim column As New ui_draw.uiGROUP_COLUMN(Languages.GetText("{1001,1202}"), ui_draw.uiF_NORMAL, ui_draw.uiSF_CENTER, mGroupBackColor, mForeColor, ui_draw.uiSIZE_CELL_WIDTH * 2, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim columns() As ui_draw.uiGROUP_COLUMN = {column}

        ' This single value column is reused for every row of every group. Its Text is overwritten
        ' just before each Paint_Group_Item call, so a row shows only its own amount.
        Dim column_value As New ui_draw.uiGROUP_COLUMN("", ui_draw.uiF_BOLD, ui_draw.uiSF_RIGHT, mBackColor, mForeColor, ui_draw.uiSIZE_CELL_WIDTH * 2, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim columns_value() As ui_draw.uiGROUP_COLUMN = {column_value}

        '.Units
        '---------------------------------------------------

        If Not (units Is Nothing) Then

            ' Defaults to collapsed, so a group seen for the first time starts closed. An existing
            ' mGroups entry keeps its stored Collapsed value across repaints.
            Dim grp_collapsed As Boolean = True
            Dim grp_name As String = "ship_units"
            If Me.mGroups.Contains(grp_name) Then
                grp_collapsed = Me.mGroups(grp_name).Collapsed
            End If
            ' Runs on every paint so the group exists in mGroups before the collapser's Tag looks
            ' it up by name below.
            Me.SetGroup(grp_name, grp_collapsed, True)

            '.Desciption
            rc = ui_draw.uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, ui_draw.uiSIZE_GROUP_HEIGHT)
            ' Caption drawing and tracked-item registration happen only when the caption rectangle
            ' overlaps the visible clip. dy still advances afterwards either way, so the layout of
            ' everything below stays the same whether or not this caption was drawn.
            If RectangleF.Intersect(g.VisibleClipBounds, rc).IsEmpty = False Then
                ' The caption reads as the localized label followed by stock over capacity. For
                ' example, amount 3 and max 5 give "label (3/5)".
                Dim grptext As String = Languages.GetText("{1001,8}") & " (" & units("amount").ToString & "/" & units("max").ToString & ")"
                Dim ctrl() As ui_draw.uiTRACKED_ITEM = ui_draw.uiDraw_GroupCaption(True, grptext, columns, grp_collapsed, g, rc, ui_draw.uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                ' Of the items the caption returns, only the GroupCollapser is kept. Its Tag
                ' carries this group's mGroups entry along with the tracked area.
                For Each tc In ctrl
                    Select Case tc.Style
                        Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser
                            tc.Tag = Me.mGroups(grp_name)
                            Me.mTrackedItems.Add(tc)
                    End Select
                Next
            End If
            ' Advances by the caption height regardless of culling, so the first row, if any,
            ' starts directly below the caption.
            dy = dy + rc.Height
            ' Resets the flag before this group's first row, so each group starts in the same
            ' state however many rows the previous group painted.
            Me.mNextItemIsOdd = True

            If grp_collapsed = False Then
                ' Rows are indented by one cell height and show each child's name, with its amount
                ' right-aligned in column_value.
                For Each item As xml_node In units.Nodes
                    column_value.Text = item("amount")
                    Me.Paint_Group_Item(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, item("name"), mForeColor, ui_draw.uiF_NORMAL, columns_value, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing)
                Next
            End If

        End If


        '.Countermeasres
        '---------------------------------------------------

        If Not (cm Is Nothing) Then

            ' Same sequence as the units group, under its own key. Group keys must stay distinct
            ' because mGroups holds one collapsed state per key.
            Dim grp_collapsed As Boolean = True
            Dim grp_name As String = "ship_countermeasure"
            If Me.mGroups.Contains(grp_name) Then
                grp_collapsed = Me.mGroups(grp_name).Collapsed
            End If
            Me.SetGroup(grp_name, grp_collapsed, True)

            '.Desciption
            rc = ui_draw.uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, ui_draw.uiSIZE_GROUP_HEIGHT)
            If RectangleF.Intersect(g.VisibleClipBounds, rc).IsEmpty = False Then
                ' The caption shows countermeasure stock as amount over max, built the same way as
                ' the units caption.
                Dim grptext As String = Languages.GetText("{20215,1701}") & " (" & cm("amount").ToString & "/" & cm("max").ToString & ")"
                Dim ctrl() As ui_draw.uiTRACKED_ITEM = ui_draw.uiDraw_GroupCaption(True, grptext, columns, grp_collapsed, g, rc, ui_draw.uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                For Each tc In ctrl
                    Select Case tc.Style
                        Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser
                            tc.Tag = Me.mGroups(grp_name)
                            Me.mTrackedItems.Add(tc)
                    End Select
                Next
            End If
            dy = dy + rc.Height
            Me.mNextItemIsOdd = True

            If grp_collapsed = False Then
                ' Each countermeasure child paints as one row of name and amount; nothing is
                ' painted when the group is collapsed.
                For Each item As xml_node In cm.Nodes
                    column_value.Text = item("amount")
                    Me.Paint_Group_Item(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, item("name"), mForeColor, ui_draw.uiF_NORMAL, columns_value, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing)
                Next
            End If

        End If


        '.Missiles
        '---------------------------------------------------

        If Not (msl Is Nothing) Then

            ' Missiles group, with the same sequence and its own key.
            Dim grp_collapsed As Boolean = True
            Dim grp_name As String = "ship_missiles"
            If Me.mGroups.Contains(grp_name) Then
                grp_collapsed = Me.mGroups(grp_name).Collapsed
            End If
            Me.SetGroup(grp_name, grp_collapsed, True)

            '.Desciption
            rc = ui_draw.uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, ui_draw.uiSIZE_GROUP_HEIGHT)
            If RectangleF.Intersect(g.VisibleClipBounds, rc).IsEmpty = False Then
                Dim grptext As String = Languages.GetText("{20215,1901}") & " (" & msl("amount").ToString & "/" & msl("max").ToString & ")"
                Dim ctrl() As ui_draw.uiTRACKED_ITEM = ui_draw.uiDraw_GroupCaption(True, grptext, columns, grp_collapsed, g, rc, ui_draw.uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                For Each tc In ctrl
                    Select Case tc.Style
                        Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser
                            tc.Tag = Me.mGroups(grp_name)
                            Me.mTrackedItems.Add(tc)
                    End Select
                Next
            End If
            dy = dy + rc.Height
            Me.mNextItemIsOdd = True

            If grp_collapsed = False Then
                ' One row per missile child, showing its name and amount.
                For Each item As xml_node In msl.Nodes
                    column_value.Text = item("amount")
                    Me.Paint_Group_Item(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, item("name"), mForeColor, ui_draw.uiF_NORMAL, columns_value, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing)
                Next
            End If

        End If

        '.Deployable
        '---------------------------------------------------

        If Not (dep Is Nothing) Then

            ' Deployables group, the last of the four; it follows the same sequence with its own
            ' key.
            Dim grp_collapsed As Boolean = True
            Dim grp_name As String = "ship_deployable"
            If Me.mGroups.Contains(grp_name) Then
                grp_collapsed = Me.mGroups(grp_name).Collapsed
            End If
            Me.SetGroup(grp_name, grp_collapsed, True)

            '.Desciption
            rc = ui_draw.uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, ui_draw.uiSIZE_GROUP_HEIGHT)
            If RectangleF.Intersect(g.VisibleClipBounds, rc).IsEmpty = False Then
                Dim grptext As String = Languages.GetText("{1001,1332}") & " (" & dep("amount").ToString & "/" & dep("max").ToString & ")"
                Dim ctrl() As ui_draw.uiTRACKED_ITEM = ui_draw.uiDraw_GroupCaption(True, grptext, columns, grp_collapsed, g, rc, ui_draw.uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                For Each tc In ctrl
                    Select Case tc.Style
                        Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser
                            tc.Tag = Me.mGroups(grp_name)
                            Me.mTrackedItems.Add(tc)
                    End Select
                Next
            End If
            dy = dy + rc.Height
            Me.mNextItemIsOdd = True

            If grp_collapsed = False Then
                ' One row per deployable child, showing its name and amount.
                For Each item As xml_node In dep.Nodes
                    column_value.Text = item("amount")
                    Me.Paint_Group_Item(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, item("name"), mForeColor, ui_draw.uiF_NORMAL, columns_value, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing)
                Next
            End If

        End If

    End Sub

    ''' <summary>
    ''' Paints a single collapsible equipment group. When expanded, it lists engines, thrusters,
    ''' shields, weapons, turrets, shield groups and software in that order, flagging any entry
    ''' whose serviceable count differs from its amount.
    ''' </summary>
    Private Sub Paint_Ship_Equipmnets(g As Graphics, dx As Integer, ByRef dy As Integer, ship As xml_node)
        Dim data As xml_node = Me.mShipInfo
        ' The equipments summary node is not part of the emptiness test below. Its absence only
        ' leaves the caption without a state icon.
        Dim equipments As xml_node = Me.mShipInfo("equipments")
        Dim engines As xml_node = data("engines")
        Dim truster As xml_node = data("truster")
        Dim shields As xml_node = data("shields")
        Dim weapons As xml_node = data("weapons")
        Dim turrets As xml_node = data("groupTurrets")
        Dim fighterdef As xml_node = data("groupShields")
        Dim software As xml_node = data("software")

        ' When all seven lists are absent, nothing is drawn and dy is left unchanged.
        If engines Is Nothing And truster Is Nothing And shields Is Nothing And weapons Is Nothing And turrets Is Nothing And fighterdef Is Nothing And software Is Nothing Then Return

        Dim rc As Rectangle
        Dim tc As ui_draw.uiTRACKED_ITEM = Nothing

        ' Caption column whose text is filled in only when the caption is actually drawn.
        Dim column As New ui_draw.uiGROUP_COLUMN("", ui_draw.uiF_BOLD, ui_draw.uiSF_RIGHT, mGroupBackColor, mForeColor, ui_draw.uiSIZE_CELL_WIDTH * 2, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim columns() As ui_draw.uiGROUP_COLUMN = {column}

        Dim column_value As New ui_draw.uiGROUP_COLUMN("", ui_draw.uiF_BOLD, ui_draw.uiSF_RIGHT, mBackColor, mForeColor, ui_draw.uiSIZE_CELL_WIDTH * 2, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim columns_value() As ui_draw.uiGROUP_COLUMN = {column_value}

        ' This single state variable serves first the caption icon and then each row's icon. Each
        ' row assigns it before painting, so the caption's value never leaks into a row.
        Dim state As ui_draw.uiSTYLES_STATE_ICON = ui_draw.uiSTYLES_STATE_ICON.NONE

        Dim grp_collapsed As Boolean = True
        Dim grp_name As String = "ship_equipments"
        If Me.mGroups.Contains(grp_name) Then
            grp_collapsed = Me.mGroups(grp_name).Collapsed
        End If
        Me.SetGroup(grp_name, grp_collapsed, True)

        rc = ui_draw.uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, ui_draw.uiSIZE_GROUP_HEIGHT)
        If RectangleF.Intersect(g.VisibleClipBounds, rc).IsEmpty = False Then

            column.Text = Languages.GetText("{1001,1311}")

            If equipments Is Nothing = False Then
                ' The caption is flagged as not working when the summary amount and serviceable
                ' values differ. For example, amount 4 and serviceable 3 flag it; equal values
                ' leave it NONE.
                If Not equipments("amount") = equipments("serviceable") Then
                    state = ui_draw.uiSTYLES_STATE_ICON.NotWorking
                End If
            End If
            Dim ctrl() As ui_draw.uiTRACKED_ITEM = ui_draw.uiDraw_GroupCaption(True, Languages.GetText("{1001,9413}"), columns, grp_collapsed, g, rc, ui_draw.uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, state, Nothing, Nothing)
            For Each tc In ctrl
                Select Case tc.Style
                    Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser
                        tc.Tag = Me.mGroups(grp_name)
                        Me.mTrackedItems.Add(tc)
                End Select
            Next
        End If
        ' As in the stock groups, dy advances by the caption height even when the caption was
        ' culled.
        dy = dy + rc.Height
        Me.mNextItemIsOdd = True

        ' A collapsed group ends after its caption, and dy has already been moved past it.
        If grp_collapsed = True Then Return

        Dim name As String

        If Not (engines Is Nothing) Then
            For Each engine As xml_node In engines.Nodes
                ' Builds the row label as count times name, for example "2 × name".
                name = engine("amount").ToString & " × " & engine("name")
                ' Val turns an empty or non-numeric serviceable value into 0. For example,
                ' serviceable "1" and amount "2" show "1/2".
                column_value.Text = Val(engine("serviceable")).ToString & "/" & engine("amount").ToString
                ' The test compares the raw values, not the Val result. So a row such as "1/2", or
                ' one with an empty serviceable value, takes the else branch.
                If engine("serviceable") = engine("amount") Then
                    ' ForeColor must be set on every row because column_value is shared. Without
                    ' this reset, an orange row would tint every row after it.
                    column_value.ForeColor = mForeColor
                    state = ui_draw.uiSTYLES_STATE_ICON.NONE
                Else
                    ' A mismatched row gets a dark orange count and the NotWorking icon. In the
                    ' example above, "1/2" is painted this way.
                    column_value.ForeColor = System.Drawing.Color.DarkOrange
                    state = ui_draw.uiSTYLES_STATE_ICON.NotWorking
                End If
                Me.Paint_Group_Item(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, name, mForeColor, ui_draw.uiF_NORMAL, columns_value, state, Nothing)
            Next
        End If


        ' Thrusters use the same label, count and colour rules as engines.
        If Not (truster Is Nothing) Then
            For Each thrust As xml_node In truster.Nodes
                name = thrust("amount").ToString & " × " & thrust("name")
                column_value.Text = Val(thrust("serviceable")).ToString & "/" & thrust("amount").ToString
                If thrust("serviceable") = thrust("amount") Then
                    column_value.ForeColor = mForeColor
                    state = ui_draw.uiSTYLES_STATE_ICON.NONE
                Else
                    column_value.ForeColor = System.Drawing.Color.DarkOrange
                    state = ui_draw.uiSTYLES_STATE_ICON.NotWorking
                End If
                Me.Paint_Group_Item(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, name, mForeColor, ui_draw.uiF_NORMAL, columns_value, state, Nothing)
            Next
        End If

        ' Shields use the same label, count and colour rules as engines.
        If Not (shields Is Nothing) Then
            For Each shield As xml_node In shields.Nodes
                name = shield("amount").ToString & " × " & shield("name")
                column_value.Text = Val(shield("serviceable")).ToString & "/" & shield("amount").ToString
                If shield("serviceable") = shield("amount") Then
                    column_value.ForeColor = mForeColor
                    state = ui_draw.uiSTYLES_STATE_ICON.NONE
                Else
                    column_value.ForeColor = System.Drawing.Color.DarkOrange
                    state = ui_draw.uiSTYLES_STATE_ICON.NotWorking
                End If
                Me.Paint_Group_Item(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, name, mForeColor, ui_draw.uiF_NORMAL, columns_value, state, Nothing)
            Next
        End If

        ' Weapons use the same label, count and colour rules as engines.
        If Not (weapons Is Nothing) Then
            For Each weapon As xml_node In weapons.Nodes
                name = weapon("amount").ToString & " × " & weapon("name")
                column_value.Text = Val(weapon("serviceable")).ToString & "/" & weapon("amount").ToString
                If weapon("serviceable") = weapon("amount") Then
                    column_value.ForeColor = mForeColor
                    state = ui_draw.uiSTYLES_STATE_ICON.NONE
                Else
                    column_value.ForeColor = System.Drawing.Color.DarkOrange
                    state = ui_draw.uiSTYLES_STATE_ICON.NotWorking
                End If
                Me.Paint_Group_Item(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, name, mForeColor, ui_draw.uiF_NORMAL, columns_value, state, Nothing)
            Next
        End If

        ' Turret groups use the same label, count and colour rules as engines.
        If Not (turrets Is Nothing) Then
            For Each turret As xml_node In turrets.Nodes
                name = turret("amount").ToString & " × " & turret("name")
                column_value.Text = Val(turret("serviceable")).ToString & "/" & turret("amount").ToString
                If turret("serviceable") = turret("amount") Then
                    column_value.ForeColor = mForeColor
                    state = ui_draw.uiSTYLES_STATE_ICON.NONE
                Else
                    column_value.ForeColor = System.Drawing.Color.DarkOrange
                    state = ui_draw.uiSTYLES_STATE_ICON.NotWorking
                End If
                Me.Paint_Group_Item(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, name, mForeColor, ui_draw.uiF_NORMAL, columns_value, state, Nothing)
            Next
        End If


        ' Entries from the groupShields node use the same label, count and colour rules as
        ' engines.
        If Not (fighterdef Is Nothing) Then
            For Each fighter As xml_node In fighterdef.Nodes
                name = fighter("amount").ToString & " × " & fighter("name")
                column_value.Text = Val(fighter("serviceable")).ToString & "/" & fighter("amount").ToString
                If fighter("serviceable") = fighter("amount") Then
                    column_value.ForeColor = mForeColor
                    state = ui_draw.uiSTYLES_STATE_ICON.NONE
                Else
                    column_value.ForeColor = System.Drawing.Color.DarkOrange
                    state = ui_draw.uiSTYLES_STATE_ICON.NotWorking
                End If
                Me.Paint_Group_Item(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, name, mForeColor, ui_draw.uiF_NORMAL, columns_value, state, Nothing)
            Next
        End If

        If Not (software Is Nothing) Then
            For Each sw As xml_node In software.Nodes
                ' Software rows pass no columns and the NONE icon, so they show only the name,
                ' with no count cell or serviceability check.
                Me.Paint_Group_Item(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, sw("name"), mForeColor, ui_draw.uiF_NORMAL, Nothing, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing)
            Next
        End If
    End Sub
End Class
