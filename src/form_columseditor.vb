''' <summary>
''' Edits a working set of column definitions, held in ColumnsGroups, and previews how one sample
''' item's value would look in the selected column. ComboGroups picks a group, which fills
''' ComboItems with matching items and ListColumns with that group's columns. Picking a column loads
''' its attributes into the editor controls. Each control's change handler writes one attribute back
''' through SetParameter, which then rebuilds the list and the preview. mEventEnabled is the shared
''' guard that keeps handlers from firing while the code sets controls itself, so every programmatic
''' control update has to run with it False.
''' </summary>
Public Class Form_ColumsEditor
    Public ColumnsGroups As xml_node

    Private mSelectedGroupId As String = Nothing
    Private mSelectedColumnId As String = Nothing
    Private mSelectedColumn As xml_node = Nothing

    Private mEventEnabled As Boolean = False

    Private mSelectedItem As xml_node = Nothing

    ''' <summary>
    ''' List entry shared by the group combo, the item combo and the column list. Name is the
    ''' DisplayMember. Tag carries the backing xml_node for items and columns and is left empty for
    ''' groups.
    ''' </summary>
    Private Class comboItem
        Public id As String
        Private mName As String
        Private mTag As Object

        ''' <summary>
        ''' The stored text is passed through Languages.GetText on every read, so the list shows the
        ''' current language.
        ''' </summary>
        ReadOnly Property Name
            Get
                Return Languages.GetText(mName)
            End Get
        End Property

        ReadOnly Property Tag
            Get
                Return mTag
            End Get
        End Property


        Sub New(id As String, name As String, Optional tag As Object = Nothing)
            Me.id = id
            Me.mName = name
            Me.mTag = tag
        End Sub
    End Class


    ''' <summary>
    ''' Rebuilds ColumnsGroups from source as deep copies. Each child is re-added under its own "id"
    ''' key, which lets the rest of the form look groups and columns up by id and test them with
    ''' Contains. A set without a name is named "My Columns".
    ''' </summary>
    Private Sub SetColumnsGroups(source As xml_node)
        If source Is Nothing Then Return

        ColumnsGroups = New xml_node("columns")

        ColumnsGroups("name") = source("name")
        If ColumnsGroups("name") Is Nothing Then ColumnsGroups("name") = "My Columns"

        ColumnsGroups.Nodes.Clear()
        For Each group As xml_node In source.Nodes
            Dim nNode As xml_node = group.Clone(True)
            nNode.Nodes.Clear()
            For Each column As xml_node In group.Nodes
                nNode.Nodes.Add(column.Clone(True), column("id"))
            Next
            ColumnsGroups.Nodes.Add(nNode, nNode("id"))
        Next

        ' The flag has to be True before SelectedIndex is set below. Clearing the items leaves the
        ' index at -1, so setting it to 0 raises GroupChanged, which fills the item and column
        ' lists. This requires at least one group.
        mEventEnabled = True

        With ComboGroups
            .Items.Clear()
            .DisplayMember = "Name"
            For Each node As xml_node In ColumnsGroups.Nodes
                .Items.Add(New comboItem(node("id"), Languages.GetText(node("name"))))
            Next
            .SelectedIndex = 0
        End With


    End Sub

    ''' <summary>
    ''' Central writer for column attributes. It re-reads the selected column from the list, stores
    ''' the value, and then drops attributes that hold only their default, so the saved XML stays
    ''' minimal. Check boxes arrive as 0 or 1, and a value of 0 removes the attribute.
    ''' </summary>
    Private Sub SetParameter(paramId As String, value As Object)
        mSelectedColumn = Nothing
        If ListColumns.SelectedItem IsNot Nothing Then mSelectedColumn = ListColumns.SelectedItem.Tag

        If paramId Is Nothing Or mSelectedColumn Is Nothing Then Return
        ' The list is rebuilt below with the flag off, so reselecting the row does not fire
        ' ColumnChanged. That keeps the text box being typed in from being overwritten.
        mEventEnabled = False

        mSelectedColumn(paramId) = value
        Select Case paramId
            Case "hidden", "font_light"
                If value = 0 And mSelectedColumn.Attributes.Contains(paramId) Then mSelectedColumn.Attributes.Remove(paramId)
            Case "width"
                ' A width below 2 is not stored, so the default single-cell width never appears in
                ' the XML.
                If value < 2 Or (value > 3 And mSelectedColumn.Attributes.Contains(paramId)) Then mSelectedColumn.Attributes.Remove(paramId)
            Case "translate"
                If value = 0 Then
                    If mSelectedColumn.Attributes.Contains(paramId) Then mSelectedColumn.Attributes.Remove(paramId)
                    ' Turning translation off writes a fresh number format through SetDigits,
                    ' which calls back into this method for "format".
                    SetDigits()
                Else
                    ' A translated column keeps none of the number options, which matches
                    ' SetCheckers disabling those controls.
                    If mSelectedColumn.Attributes.Contains("bool") Then mSelectedColumn.Attributes.Remove("bool")
                    If mSelectedColumn.Attributes.Contains("fixed") Then mSelectedColumn.Attributes.Remove("fixed")
                    If mSelectedColumn.Attributes.Contains("format") Then mSelectedColumn.Attributes.Remove("format")
                End If
            Case "bool", "fixed"
                If value = 0 And mSelectedColumn.Attributes.Contains(paramId) Then mSelectedColumn.Attributes.Remove(paramId)
                SetDigits()
            Case "units", "prefix", "align"
                ' Empty text clears these three. An empty "align" means the right-aligned default
                ' used by the preview.
                If value = "" And mSelectedColumn.Attributes.Contains(paramId) Then mSelectedColumn.Attributes.Remove(paramId)
        End Select

        FillComboColumns()

        SetValuePreview()

        mEventEnabled = True
    End Sub

    ''' <summary>
    ''' Resets the preview box and the button and group-box states, then renders the selected item's
    ''' value with the selected column's width, font and alignment. It always leaves mEventEnabled
    ''' True when it returns, so callers must finish setting controls before calling it.
    ''' </summary>
    Private Sub SetValuePreview()
        mEventEnabled = False

        If ListColumns.Items.Count = 0 Then
            mSelectedColumn = Nothing
            mSelectedColumnId = Nothing
            ButtonRemove.Enabled = False
            ButtonTop.Enabled = False
            ButtonDown.Enabled = False

            TextName.Text = ""
            TextUnits.Text = ""
            TextAttribute.Text = ""
            TextPrefix.Text = ""

            GroupBox1.Enabled = False
            GroupBox2.Enabled = False
        Else
            ButtonRemove.Enabled = True
            ' Up is disabled on the first row and Down on the last. With 4 rows and row 3 selected
            ' (index 3), Down is off.
            ButtonTop.Enabled = (ListColumns.SelectedIndex <> 0)
            ButtonDown.Enabled = (ListColumns.SelectedIndex <> ListColumns.Items.Count - 1)

            GroupBox1.Enabled = True
            GroupBox2.Enabled = True
        End If

        TextValue.Text = ""
        TextValue.Width = uiSIZE_CELL_WIDTH
        TextValue.TextAlign = HorizontalAlignment.Right
        TextValue.BackColor = SystemColors.Control
        TextValue.Font = uiF_BOLD


        mEventEnabled = True

        If ListColumns.SelectedItem Is Nothing Or ComboItems.SelectedItem Is Nothing Then Return

        Dim column As xml_node = ListColumns.SelectedItem.Tag
        Dim item As xml_node = ComboItems.SelectedItem.Tag

        If item Is Nothing Or column Is Nothing Then Return

        Dim value As String = GetColumnValue(item, column)

        Dim isLight As Boolean = column("font_light")
        Dim columnWidth As Integer = column("width")
        Dim align As String = column("align")

        ' Width counts cells. A column width of 2 gives a box twice uiSIZE_CELL_WIDTH, and 0 keeps
        ' one cell.
        If columnWidth > 0 Then TextValue.Width = uiSIZE_CELL_WIDTH * columnWidth
        If isLight Then TextValue.Font = uiF_NORMAL

        Select Case align
            Case "left"
                TextValue.TextAlign = HorizontalAlignment.Left
            Case "center"
                TextValue.TextAlign = HorizontalAlignment.Center
        End Select

        ' With no value, the box keeps the Control background, which marks the item as having
        ' nothing for this column.
        If value Is Nothing Then Return

        TextValue.BackColor = SystemColors.Window
        TextValue.Text = value

    End Sub

    Private Sub Form_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Starts from the defaults' column set. The Restore and Load buttons later replace it
        ' through the same method.
        SetColumnsGroups(Military_Defaults("columns").Clone)
        Font = uiF_NORMAL

    End Sub

    ''' <summary>
    ''' Selecting another group forgets the selected column, so FillComboColumns selects the group's
    ''' first column.
    ''' </summary>
    Private Sub GroupChanged(sender As Object, e As EventArgs) Handles ComboGroups.SelectedIndexChanged
        If mEventEnabled = False Then Return
        mSelectedColumnId = Nothing
        FillItems()
        FillComboColumns()
    End Sub

    ''' <summary>
    ''' Collects sample items for the current column group. A defaults group links a "columns_group"
    ''' id to a "tags" value, and every child of each Military node carrying that tag becomes an
    ''' entry. Groups lacking either attribute are skipped, and setting index 0 at the end requires
    ''' at least one entry.
    ''' </summary>
    Private Sub FillItems()
        TextItem.Text = ""
        With ComboItems
            .Items.Clear()
            .DisplayMember = "Name"
            For Each group As xml_node In Military_Defaults!groups.Nodes
                Dim cmp As String = group("tags")
                Dim grp As String = group("columns_group")
                If cmp Is Nothing Or grp Is Nothing Then Continue For

                If Not grp = ComboGroups.SelectedItem.Id Then Continue For

                For Each node As xml_node In Military.Nodes
                    Dim nodetag As String = node("tags")
                    If nodetag Is Nothing Then Continue For
                    If nodetag = cmp Then
                        For Each item As xml_node In node.Nodes
                            Dim itemName As String = Languages.GetText(item("properties.identification.name"))
                            .Items.Add(New comboItem(item("id"), itemName, item))
                        Next
                    End If
                Next
            Next
            .SelectedIndex = 0
        End With
    End Sub

    ''' <summary>
    ''' Shows the selected item's XML by saving it to a temporary file, reading the text back and
    ''' deleting the file. This handler runs even while mEventEnabled is False.
    ''' </summary>
    Private Sub ItemChanged(sender As Object, e As EventArgs) Handles ComboItems.SelectedIndexChanged
        Dim item As xml_node = ComboItems.SelectedItem.tag
        If item Is Nothing Then Return

        Dim file As String = My.Computer.FileSystem.SpecialDirectories.Temp & "\item.tmp"
        NodeSave(item, file)
        TextItem.Text = My.Computer.FileSystem.ReadAllText(file)
        My.Computer.FileSystem.DeleteFile(file)
    End Sub


    ''' <summary>
    ''' Refills ListColumns from the current group, skipping the "name" and "id" columns, which are
    ''' not editable. Each entry shows its translated name plus ", units" when units are set. It
    ''' reselects mSelectedColumnId if that id is still present and otherwise falls back to the
    ''' first row.
    ''' </summary>
    Private Sub FillComboColumns()
        Dim Node As xml_node = ColumnsGroups.Nodes(ComboGroups.SelectedItem.Id)
        If Node Is Nothing Then Return
        With ListColumns
            .Items.Clear()
            .DisplayMember = "Name"
            Dim SelectIndex As Integer = 0
            Dim index As Integer = 0
            For Each column As xml_node In Node.Nodes
                If column("id") = "name" Or column("id") = "id" Then Continue For

                Dim columnName As String = Languages.GetText(column("name"))
                If column("units") IsNot Nothing Then columnName &= ", " & Languages.GetText(column("units"))

                ' index counts only listed rows, so it matches the list position even though
                ' "name" and "id" were skipped.
                If column("id") = mSelectedColumnId Then SelectIndex = index

                .Items.Add(New comboItem(column("id"), columnName, column))

                index += 1
            Next

            If mSelectedColumnId Is Nothing Then
                If .Items.Count = 0 Then
                    mSelectedColumn = Nothing
                    mSelectedColumnId = Nothing
                Else
                    .SelectedIndex = 0
                    mSelectedColumn = .SelectedItem.tag
                End If
            Else
                .SelectedIndex = SelectIndex
                ' With an empty list, SelectedIndex stays -1 and no row is chosen.
                If .Items.Count > 0 And .SelectedIndex = -1 Then .SelectedIndex = 0
            End If

            If .SelectedItem IsNot Nothing Then mSelectedColumn = Node.Nodes(.SelectedItem.Id)
            SetValuePreview()

        End With
    End Sub

    ''' <summary>
    ''' Loads every attribute of the newly selected column into the editor controls. The flag is
    ''' held off meanwhile, so each control assignment does not write itself back through
    ''' SetParameter.
    ''' </summary>
    Private Sub ColumnChanged(sender As Object, e As EventArgs) Handles ListColumns.SelectedIndexChanged
        If mEventEnabled = False Then Return
        mEventEnabled = False

        mSelectedColumnId = ListColumns.SelectedItem.Id
        mSelectedGroupId = ComboGroups.SelectedItem.Id

        Dim column As xml_node = ColumnsGroups.Nodes(mSelectedGroupId).Nodes(mSelectedColumnId)

        Dim columnWidth As Integer = column("width")
        Dim format As String = column("format")
        Dim align As String = column("align")

        ' A width that reads as 0, meaning not stored, is shown as one cell.
        If columnWidth = 0 Then columnWidth = 1

        TextName.Text = column("name")
        TextUnits.Text = column("units")
        CheckHidden.Checked = column("hidden")
        SelectorWidth.Value = columnWidth
        TextAttribute.Text = column("value")
        TextPrefix.Text = column("prefix")

        CheckTranslate.Checked = column("translate")
        CheckBool.Checked = column("bool")
        CheckFixed.Checked = column("fixed")
        CheckFontLight.Checked = column("font_light")

        ' This mapping must match AlignChanged: index 0 is left, 1 is center, and any other value
        ' is the right-aligned default at index 2.
        Select Case align
            Case "left"
                ComboAlign.SelectedIndex = 0
            Case "center"
                ComboAlign.SelectedIndex = 1
            Case Else
                ComboAlign.SelectedIndex = 2
        End Select

        ' Decimals are counted from the part after the first dot, capped at 10. "### ### ###
        ' ##0.##" splits into two parts, giving 2 decimals, and since it contains "0" the
        ' empty-for-zero box is cleared.
        Dim decimals As Integer = 0
        If format IsNot Nothing Then
            Dim arr() As String = format.Split({"."c})
            If arr.Length > 1 Then
                decimals = arr(1).Length
                If decimals > 10 Then decimals = 10
            End If

            If format.Contains("0") Then CheckEmpty.Checked = False Else CheckEmpty.Checked = True
        Else
            CheckEmpty.Checked = False
        End If

        SelectorDigits.Value = decimals

        ' SetCheckers runs after the boxes are checked, because it reads their states to enable or
        ' disable the others.
        SetCheckers()
        SetValuePreview()

        mEventEnabled = True
    End Sub

    ''' <summary>
    ''' Converts the combo position back to the stored text. The default index maps to "", which
    ''' SetParameter removes.
    ''' </summary>
    Private Sub AlignChanged(sender As Object, e As EventArgs) Handles ComboAlign.SelectedIndexChanged
        If mEventEnabled = False Then Return
        If mSelectedColumn Is Nothing Then Return

        Dim align As String

        Select Case ComboAlign.SelectedIndex
            Case 0
                align = "left"
            Case 1
                align = "center"
            Case Else
                align = ""
        End Select

        SetParameter("align", align)
    End Sub

    ''' <summary>
    ''' Cancel and Apply only set DialogResult and close. Neither copies ColumnsGroups anywhere.
    ''' </summary>
    Private Sub Cancel(sender As Object, e As EventArgs) Handles ButtonCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub Apply(sender As Object, e As EventArgs) Handles ButtonApply.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' Adds a column with the first free id. If "col1" and "col2" exist, the loop stops at 3 and
    ''' the new column gets "col3". New columns start translated, and the new id becomes the
    ''' selection, so the refill selects them.
    ''' </summary>
    Private Sub Add(sender As Object, e As EventArgs) Handles ButtonAdd.Click
        If mEventEnabled = False Then Return
        If mSelectedColumnId Is Nothing Then Return

        Dim group As xml_node = ColumnsGroups.Nodes(mSelectedGroupId)
        If group Is Nothing Then Return

        Dim index As Integer = 1

        Do Until group.Nodes.Contains("col" & index) = False
            index += 1
        Loop

        Dim node As New xml_node("column")
        Dim id As String = "col" & index
        node("id") = id
        node("name") = "New Column"
        node("translate") = 1

        group.Nodes.Add(node, id)

        mSelectedColumnId = id

        FillComboColumns()
    End Sub

    ''' <summary>
    ''' Removes the selected column by its id key, then clears the selection so the refill selects
    ''' the first remaining row.
    ''' </summary>
    Private Sub Remove(sender As Object, e As EventArgs) Handles ButtonRemove.Click
        If mEventEnabled = False Then Return
        If mSelectedColumnId Is Nothing Then Return

        Dim group As xml_node = ColumnsGroups.Nodes(mSelectedGroupId)
        If group Is Nothing Then Return

        If group.Nodes.Contains(mSelectedColumnId) = False Then Return

        group.Nodes.Remove(mSelectedColumnId)
        mSelectedColumnId = Nothing

        FillComboColumns()
    End Sub

    ''' <summary>
    ''' Takes the column out and re-adds it at a position computed from GetColumnIndex. That count
    ''' includes the hidden "name" and "id" columns, unlike the list rows.
    ''' </summary>
    Private Sub MoveTop(sender As Object, e As EventArgs) Handles ButtonTop.Click
        If mEventEnabled = False Then Return
        If ListColumns.SelectedItem Is Nothing Then Return

        Dim group As xml_node = ColumnsGroups.Nodes(mSelectedGroupId)
        If group Is Nothing Then Return

        If group.Nodes.Contains(mSelectedColumnId) = False Then Return

        Dim column As xml_node = ListColumns.SelectedItem.Tag
        Dim index As Integer = GetColumnIndex(column, group)
        group.Nodes.Remove(column("id"))
        group.Nodes.Add(column, column("id"), index - 1)

        FillComboColumns()
    End Sub

    ''' <summary>
    ''' Mirrors MoveTop but passes the position as the fourth argument of Add instead of the third.
    ''' </summary>
    Private Sub MoveDown(sender As Object, e As EventArgs) Handles ButtonDown.Click
        If mEventEnabled = False Then Return
        If ListColumns.SelectedItem Is Nothing Then Return

        Dim group As xml_node = ColumnsGroups.Nodes(mSelectedGroupId)
        If group Is Nothing Then Return

        If group.Nodes.Contains(mSelectedColumnId) = False Then Return

        Dim column As xml_node = ListColumns.SelectedItem.Tag
        Dim index As Integer = GetColumnIndex(column, group)
        group.Nodes.Remove(column("id"))
        group.Nodes.Add(column, column("id"), Nothing, index)

        FillComboColumns()
    End Sub

    ''' <summary>
    ''' Returns the column's one-based position among all of the group's children, including "name"
    ''' and "id". For the third child it returns 3, and for a missing id it returns the child count.
    ''' </summary>
    Private Function GetColumnIndex(column As xml_node, group As xml_node) As Integer
        Dim index As Integer = 0

        For Each node As xml_node In group.Nodes
            index += 1
            If node("id") = column("id") Then Exit For
        Next

        Return index
    End Function

    ''' <summary>
    ''' Replaces every edit with a fresh copy of the column defaults, then refreshes the column
    ''' list.
    ''' </summary>
    Private Sub Restore(sender As Object, e As EventArgs) Handles ButtonRestore.Click
        If mEventEnabled = False Then Return
        Dim defaults As xml_node = GetMilitaryDefaults()
        SetColumnsGroups(defaults("columns"))

        FillComboColumns()
    End Sub

    ''' <summary>
    ''' Saves a copy in which each group loses its "name" attribute. The working set is not
    ''' stripped. When NodeSave leaves a file name in LastNodeSaveFileName, that name becomes the
    ''' set's name and the variable is cleared.
    ''' </summary>
    Private Sub Save(sender As Object, e As EventArgs) Handles ButtonSave.Click
        If mEventEnabled = False Or ColumnsGroups Is Nothing Then Return
        Dim saveNode As xml_node = ColumnsGroups.Clone(True)
        For Each node As xml_node In saveNode.Nodes
            node.Attributes.Remove("name")
        Next

        NodeSave(saveNode)
        If LastNodeSaveFileName IsNot Nothing Then
            ColumnsGroups("name") = LastNodeSaveFileName
            LastNodeSaveFileName = Nothing
        End If
    End Sub

    ''' <summary>
    ''' LoadColumns returning Nothing is treated as a failed load. The current set is then left
    ''' unchanged.
    ''' </summary>
    Private Sub LoadFile(sender As Object, e As EventArgs) Handles ButtonLoad.Click
        Dim xml As xml_node = LoadColumns()

        If xml Is Nothing Then
            MsgBox("Unable to load file!", vbExclamation, Me.Text)
            Return
        End If
        SetColumnsGroups(xml)

    End Sub

    ''' <summary>
    ''' Enforces that translate, bool and fixed exclude one another, with translate checked first.
    ''' Translated columns also lose the digit and empty-for-zero controls. Bool and fixed keep
    ''' empty-for-zero.
    ''' </summary>
    Private Sub SetCheckers()
        CheckTranslate.Enabled = True
        CheckBool.Enabled = True
        CheckFixed.Enabled = True
        LabelDigits.Enabled = True
        SelectorDigits.Enabled = True
        CheckEmpty.Enabled = True

        If CheckTranslate.Checked Then
            CheckBool.Enabled = False
            CheckFixed.Enabled = False
            LabelDigits.Enabled = False
            SelectorDigits.Enabled = False
            CheckEmpty.Enabled = False
        ElseIf CheckBool.Checked Then
            CheckTranslate.Enabled = False
            CheckFixed.Enabled = False
            LabelDigits.Enabled = False
            SelectorDigits.Enabled = False
        ElseIf CheckFixed.Checked Then
            CheckTranslate.Enabled = False
            CheckBool.Enabled = False
            LabelDigits.Enabled = False
            SelectorDigits.Enabled = False
        End If
    End Sub

    Private Sub TranslateChanged(sender As Object, e As EventArgs) Handles CheckTranslate.CheckedChanged
        If mEventEnabled = False Then Return
        CheckBool.Enabled = Not CheckTranslate.Checked
        CheckFixed.Enabled = Not CheckTranslate.Checked
        LabelDigits.Enabled = Not CheckTranslate.Checked
        SelectorDigits.Enabled = Not CheckTranslate.Checked
        CheckEmpty.Enabled = Not CheckTranslate.Checked

        ' CInt(True) is -1 in Visual Basic, so negating it stores 1 for checked and 0 for
        ' unchecked.
        SetParameter("translate", -CInt(CheckTranslate.Checked))

    End Sub

    Private Sub BoolChanged(sender As Object, e As EventArgs) Handles CheckBool.CheckedChanged
        If mEventEnabled = False Then Return
        CheckTranslate.Enabled = Not CheckBool.Checked
        CheckFixed.Enabled = Not CheckBool.Checked
        LabelDigits.Enabled = Not CheckBool.Checked
        SelectorDigits.Enabled = Not CheckBool.Checked

        SetParameter("bool", -CInt(CheckBool.Checked))

    End Sub

    Private Sub FixedChanged(sender As Object, e As EventArgs) Handles CheckFixed.CheckedChanged
        If mEventEnabled = False Then Return
        CheckTranslate.Enabled = Not CheckFixed.Checked
        CheckBool.Enabled = Not CheckFixed.Checked
        LabelDigits.Enabled = Not CheckFixed.Checked
        SelectorDigits.Enabled = Not CheckFixed.Checked

        SetParameter("fixed", -CInt(CheckFixed.Checked))

    End Sub

    Private Sub HiddenChanged(sender As Object, e As EventArgs) Handles CheckHidden.CheckedChanged
        If mEventEnabled = False Then Return
        SetParameter("hidden", -CInt(CheckHidden.Checked))
    End Sub

    Private Sub FontLightChanged(sender As Object, e As EventArgs) Handles CheckFontLight.CheckedChanged
        If mEventEnabled = False Then Return
        SetParameter("font_light", -CInt(CheckFontLight.Checked))
    End Sub


    Private Sub NameChanged(sender As Object, e As EventArgs) Handles TextName.TextChanged
        If mEventEnabled = False Then Return
        SetParameter("name", TextName.Text.Trim)
    End Sub
    Private Sub UnitsChanged(sender As Object, e As EventArgs) Handles TextUnits.TextChanged
        If mEventEnabled = False Then Return
        SetParameter("units", TextUnits.Text.Trim)
    End Sub

    Private Sub AttributeChanged(sender As Object, e As EventArgs) Handles TextAttribute.TextChanged
        If mEventEnabled = False Then Return
        SetParameter("value", TextAttribute.Text.Trim)
    End Sub
    Private Sub PrefixChanged(sender As Object, e As EventArgs) Handles TextPrefix.TextChanged
        If mEventEnabled = False Then Return
        SetParameter("prefix", TextPrefix.Text.Trim)
    End Sub

    Private Sub WidthChanged(sender As Object, e As EventArgs) Handles SelectorWidth.ValueChanged
        If mEventEnabled = False Then Return
        SetParameter("width", SelectorWidth.Value)
    End Sub

    ''' <summary>
    ''' Both the digit count and the empty-for-zero box feed the same format string, so either
    ''' change rebuilds it.
    ''' </summary>
    Private Sub DigitsChanged(sender As Object, e As EventArgs) Handles SelectorDigits.ValueChanged, CheckEmpty.CheckedChanged
        If mEventEnabled = False Then Return
        SetDigits()
    End Sub

    ''' <summary>
    ''' Builds a grouped number format from the controls. The base ends in "0" so a zero shows, and
    ''' the empty-for-zero option uses "#" instead so a zero shows blank. With 2 digits and that
    ''' option off, the result is "### ### ### ##0.##". Bool and fixed columns get no decimal part.
    ''' </summary>
    Private Sub SetDigits()
        Dim format As String = "### ### ### ##0"

        If CheckEmpty.Checked Then format = "### ### ### ###"
        If CheckFixed.Checked = False And CheckBool.Checked = False And SelectorDigits.Value <> 0 Then
            format &= "." & StrDup(CInt(SelectorDigits.Value), "#")
        End If

        SetParameter("format", format)
    End Sub

End Class
