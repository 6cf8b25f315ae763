' Draws a scrollable, filterable list of build modules on a panel, grouped by class, and lets the
' user set a count per module and choose turret and shield equipment per slot. The constructor
' hooks the panel, scroll bar and filter box, builds the module groups with GetBuildmodulesGroups,
' and then builds the default-equipment rows with SetDefaultMilitarySettings, which needs those
' groups to exist. Painting walks the groups through nested Paint_ methods. These share a running
' dy passed ByRef, the mNextItemIsOdd stripe flag, and mTrackedItems, where each hoverable or
' clickable area is registered with a tag array. The override handlers read those tag arrays by
' position, change a module xml_node's add_amount attribute or its "connections" child, and
' repaint. Filtering and Update rebuild the groups before repainting, and the save, open and
' remove buttons write, read or clear the same "connections" entries through an xml settings file.
Imports System.Windows.Forms
''' <summary>
''' Group states from mGroupsState are passed on as the collapsed flag throughout this class, so
''' True means collapsed and False means expanded.
''' </summary>
Public Class page_ModulesList : Inherits ui_Page_Template

    ''' <summary>
    ''' Last mask given to Filtering, or Nothing when no filter is active. Update passes it back to
    ''' GetBuildmodulesGroups so that a refresh keeps the current filter.
    ''' </summary>
    Private mFilterMask As String = Nothing
    ''' <summary>
    ''' Sort order shared by the products, food, dock and defence sections. The sort buttons flip it
    ''' between Amount and Name in GroupButtonClicked, and each section's caption offers the button
    ''' for the order not in use.
    ''' </summary>
    Private mSortProducts As uiSortMethods = uiSortMethods.Amount
    ''' <summary>
    ''' Tag array of the droplist that is open, set in DropList_Activate and read by
    ''' DropListSelectChanged. It stays Nothing when the tag did not have four elements, and a later
    ''' selection then does nothing.
    ''' </summary>
    Private mDropListObjects As Object = Nothing
    ''' <summary>
    ''' Root of the generated default-equipment rows, with one child per distinct capacity found in
    ''' the modules' military statistics. The constructor builds it once, and
    ''' Paint_DefaultSettingsPanel draws it.
    ''' </summary>
    Private mDefaultMilitarySettings As xml_node = Nothing
#Region "Public Methods"

    ''' <summary>
    ''' Any of container, scroll and filter may be Nothing; only the ones given get handlers. The
    ''' order matters: the state collections come first, then the groups, then the default settings,
    ''' and mEventEnabled is set last.
    ''' </summary>
    Public Sub New(ByVal container As Panel, ByVal scroll As myVScrollBar, ByVal filter As TextBox)
        Call MyBase.New()
        Me.Container = container
        Me.Scroll = scroll
        Me.Filter = filter
        ' Fallback colors used when no container is given; otherwise the panel's own colors
        ' replace them just below.
        mForeColor = Color.Black
        mBackColor = Color.White
        If Not Me.Container Is Nothing Then
            mForeColor = Me.Container.ForeColor
            mBackColor = Me.Container.BackColor
            '...Events
            AddHandler Me.Container.Paint, AddressOf Me.Paint
            AddHandler Me.Container.MouseMove, AddressOf Me.MouseMove
            AddHandler Me.Container.MouseLeave, AddressOf Me.MouseLeave
            AddHandler Me.Container.MouseWheel, AddressOf Me.MouseWheel
            AddHandler Me.Container.MouseClick, AddressOf Me.MouseClick
        End If
        If Not Me.Scroll Is Nothing Then
            ' The range starts at zero. After each pass, Painting hands the final content bottom
            ' to UpdateScroll.
            scroll.Value = 0
            scroll.Maximum = 0
            scroll.Minimum = 0
            '...Events
            AddHandler Me.Scroll.ValueChanged, AddressOf Me.Scrolling
            AddHandler Me.Scroll.Scrolling, AddressOf Me.Scrolling
        End If
        If Not Me.Filter Is Nothing Then
            ' The text is cleared before the TextChanged handler is attached, so this reset does
            ' not reach FilterChanged.
            Me.Filter.Text = ""
            '...Events
            AddHandler Me.Filter.TextChanged, AddressOf Me.FilterChanged
        End If

        '...States
        mEnabledWares = New Collection
        ' Created before GetBuildmodulesGroups, which calls mGroupsState.Contains for every class
        ' and module and needs the collection to exist.
        mGroupsState = New Collection

        '...Prepare Data
        GetBuildmodulesGroups(Buildmodules)
        ' Must run after GetBuildmodulesGroups, because it walks mGroups to find the modules whose
        ' military components supply the default rows. Setting mEventEnabled afterwards keeps the
        ' scroll update in Painting off until all this data exists.
        SetDefaultMilitarySettings()

        '...Enable FilterEvent
        mEventEnabled = True
    End Sub

    ''' <summary>
    ''' Redraws the whole page on each call. Content is laid out from the top, with dy shifted by
    ''' the scroll value. Each Paint_ method advances dy by the height it covers whether or not its
    ''' rows are visible, and only rows that meet the clip bounds are drawn and tracked. Example: a
    ''' top padding of 4 and a scroll value of 120 start dy at -116, so the first rows fall above
    ''' the visible area and are skipped.
    ''' </summary>
    Protected Overrides Sub Painting()
        If Not Container Is Nothing Then
            Dim scrolled As Long = 0
            If Not Me.Scroll Is Nothing Then scrolled = Me.Scroll.Value
            Dim dy As Integer = Container.Padding.Top - scrolled
            Dim dx As Integer = Container.Padding.Left

            ' Runs before any of the draw methods below add their hit areas to mTrackedItems in
            ' this pass.
            Call InitTrackedItems()

            Dim buffer As BufferedGraphics
            Dim g As Graphics
            Dim target As Graphics = Nothing
            ' Rows are drawn into an off-screen buffer, which is rendered to the panel in one
            ' step, so the partly drawn list never shows.
            Try
                target = Container.CreateGraphics
                buffer = BufferedGraphicsManager.Current.Allocate(target, Container.DisplayRectangle)
                g = buffer.Graphics
            Catch e As Exception
                If Not target Is Nothing Then target.Dispose()
                ' If the graphics or the buffer cannot be created, the pass ends here, so neither
                ' the tracked items nor the scroll range are refreshed.
                Exit Sub
            End Try
            Dim linepen As New Pen(Color.LightGray, 1)

            g.Clear(mBackColor)

            If Not mGroups Is Nothing Then
                '...Paint SET ARRAY
                Paint_DefaultSettingsPanel(g, dx, dy)
                For Each item In mGroups
                    If TypeOf item Is uiGROUP Then
                        ' Groups without a tag are skipped. A String tag marks a class group drawn
                        ' by Paint_Group, and an xml_node tag is drawn directly only when its
                        ' class is production.
                        If CType(item, uiGROUP).Tag Is Nothing Then Continue For
                        If TypeOf CType(item, uiGROUP).Tag Is xml_node Then
                            If CType(CType(item, uiGROUP).Tag, xml_node)("class").ToLower = "production" Then
                                Paint_Buildmodule(g, dx, dy, CType(item, uiGROUP).Tag)
                            End If
                        ElseIf TypeOf CType(item, uiGROUP).Tag Is String Then
                            Paint_Group(g, dx, dy, CType(item, uiGROUP))
                        End If
                    End If
                Next
            End If

            '...Darstellung aktualisieren
            buffer.Render(target)

            '...Objekte freigeben
            linepen.Dispose()
            g.Dispose()
            buffer.Dispose()
            target.Dispose()

            ' dy now holds the bottom of all content in scrolled coordinates. It is passed on only
            ' once construction has finished.
            If mEventEnabled Then
                UpdateScroll(scrolled, dy)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Draws the collapsible default-equipment section. Its caption carries remove, save and open
    ''' buttons for the settings file. When expanded, it shows one row per child of
    ''' mDefaultMilitarySettings, each with an equipment droplist and an apply button. dy advances
    ''' by one group height per row, drawn or not, so the scroll height stays correct.
    ''' </summary>
    Private Sub Paint_DefaultSettingsPanel(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer)

        ' A width of 1 is enough for the visibility test; the real width is set only when the
        ' caption is visible.
        Dim rect As Rectangle = uiGetRectangle(dx, dy, 1, uiSIZE_GROUP_HEIGHT)
        Dim groupId As String = "default_military_settings"
        ' The section starts collapsed unless a state was saved for this id earlier.
        Dim groupcollapsed As Boolean = True

        If mGroupsState.Contains(groupId) Then
            groupcollapsed = CType(mGroupsState(groupId), ui_Page_Template.GroupState).state
        End If
        '...Set Group Entry
        Call SetGroup(groupId, groupcollapsed, True)

        If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
            rect.Width = g.VisibleClipBounds.Width - dx - 5

            ' The caption shows the settings file name once a file has been opened or saved;
            ' otherwise it shows a plain label.
            Dim captiontext As String = Languages.GetText("{1001,2661}")
            Dim captionkeyButtons() As String = {"button_remove", "button_save", "button_open"}
            If Not BuildmoduleSettingsFile Is Nothing Then
                captiontext = Languages.GetText("{1001,2679}: ") & BuildmoduleSettingsFile.Name
                captionkeyButtons = {"button_remove", "button_save", "button_open"}
            End If
            Dim track() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, captiontext, Nothing, groupcollapsed, g, rect, uiF_BOLD, mBackColor, mForeColor, False, True, captionkeyButtons)
            For Each ti As uiTRACKED_ITEM In track
                Select Case ti.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        ' The collapser is tagged with the mGroups entry looked up right after
                        ' SetGroup registered this id.
                        ti.Tag = mGroups(groupId)
                        Call mTrackedItems.Add(ti)
                    Case uiSTYLES_TRACKED_ITEM.Text
                        ' Plain text areas are tracked only when they have a tooltip to show;
                        ' without one they take no part in hover handling.
                        If ti.Tip.Length = 0 Then Continue For
                        ti.ToolTip = New ToolTip
                        Call mTrackedItems.Add(ti)
                    Case uiSTYLES_TRACKED_ITEM.SVGButton
                        Select Case ti.Tag
                            Case "button_remove"
                                '...Remover-Button
                                ti.Tag = {ti.Tag, mGroups, BuildmoduleSettingsFile}
                                ti.Tip = Languages.GetText("{1001,9405}: {1001,2679}").Trim
                                ti.ToolTip = New ToolTip
                                Call mTrackedItems.Add(ti)
                            Case "button_open"
                                '...Open-Button
                                ti.Tag = {ti.Tag, mGroups, BuildmoduleSettingsFile}
                                ti.Tip = Languages.GetText("{1001,8966}: {1001,2679}").Trim
                                ti.ToolTip = New ToolTip
                                Call mTrackedItems.Add(ti)
                            Case "button_save"
                                '...Save-Button
                                ti.Tag = {ti.Tag, mGroups, BuildmoduleSettingsFile}
                                ti.Tip = Languages.GetText("{1001,8967}: {1001,2679}").Trim
                                ti.ToolTip = New ToolTip
                                Call mTrackedItems.Add(ti)
                            Case "button_add"
                                '...Adder-Button
                                ti.Tag = {ti.Tag, mGroups, BuildmoduleSettingsFile}
                                ti.Tip = "Fill turrets groups"
                                ti.ToolTip = New ToolTip
                                Call mTrackedItems.Add(ti)
                        End Select
                End Select
            Next

        End If

        ' The caption height is added even when the caption was off-screen, so the rows below keep
        ' their positions.
        dy += uiSIZE_GROUP_HEIGHT
        ' Rows below the caption start on the base back color and then alternate with
        ' mEvenBackColor.
        mNextItemIsOdd = True

        ' Rows exist only when the section is expanded and the settings node has been built.
        If groupcollapsed = False And Not mDefaultMilitarySettings Is Nothing Then

            '...get max column width
            Dim mincolumnwidth As Integer = 0
            For Each item As xml_node In mDefaultMilitarySettings.Nodes
                Dim stringsize As SizeF = g.MeasureString(Languages.GetText(item("name")), uiF_NORMAL)
                Dim size As Integer = CInt(stringsize.Width + uiSIZE_CELL_HEIGHT)
                If size > mincolumnwidth Then mincolumnwidth = size
            Next

            For Each ditem As xml_node In mDefaultMilitarySettings.Nodes
                ' Rows are indented by one group height and end 5 pixels short of the right edge,
                ' like the captions.
                rect = uiGetRectangle(dx + uiSIZE_GROUP_HEIGHT, dy, g.VisibleClipBounds.Width - dx - 5 - uiSIZE_GROUP_HEIGHT, uiSIZE_GROUP_HEIGHT)
                If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
                    Dim captiontext As String = Languages.GetText(ditem("name"))
                    ' The row shows the empty-choice label until its macro attribute holds a macro
                    ' that GetMacro can resolve.
                    Dim cellvalue As String = Languages.GetText("{1001,7906}")
                    Dim cellmacroid As xml_node = Nothing
                    Dim itemmacro As String = Nothing
                    Dim keyButtons() As String = {"button_apply"}

                    Dim itembackcolor As Color = mBackColor
                    If Not mNextItemIsOdd Then itembackcolor = mEvenBackColor

                    ' A macro attribute that GetMacro cannot resolve is treated as empty: the
                    ' label stays, and no macro goes to the apply button.
                    If Not ditem("macro") Is Nothing Then
                        cellmacroid = GetMacro(ditem("macro"))
                        If Not cellmacroid Is Nothing Then
                            cellvalue = Languages.GetText(cellmacroid("properties.identification.name"))
                            itemmacro = ditem("macro")
                        End If
                    End If

                    Dim tracked() As uiTRACKED_ITEM = uiDraw_GroupItem(True, captiontext, Nothing, g, rect, uiF_NORMAL, itembackcolor, mForeColor, False, False, False, False, keyButtons, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                    For Each ti As uiTRACKED_ITEM In tracked
                        Select Case ti.Style
                            Case uiSTYLES_TRACKED_ITEM.Text
                                ' The droplist replaces the text cell to the right of the name
                                ' column and takes the remaining width.
                                Dim textrectangle As Rectangle = uiGetRectangle(ti.DrawRect.X + mincolumnwidth, ti.DrawRect.Y, ti.DrawRect.Width - mincolumnwidth, ti.DrawRect.Height)
                                Dim droplist As uiTRACKED_ITEM = uiDRAW_DropList(cellvalue, g, textrectangle, mForeColor, itembackcolor, False, True)
                                If Not droplist.Tip.Length = 0 Then droplist.ToolTip = New ToolTip
                                ' These are the four elements DropList_Activate requires: the
                                ' shown label, the settings node twice (once as the connection and
                                ' once as the group), and its tags as the type string.
                                droplist.Tag = {cellvalue, ditem, ditem, ditem("tags")}
                                Call mTrackedItems.Add(droplist)
                            Case uiSTYLES_TRACKED_ITEM.SVGButton
                                ' The apply button carries {tags, groups collection, macro}. The
                                ' button_apply case in GroupButtonClicked checks for this
                                ' three-element form before filling every module.
                                Dim buttontag() As Object = {ditem("tags"), mGroups, itemmacro}
                                ti.Tag = {ti.Tag, buttontag}
                                ti.BackColor = itembackcolor
                                ti.Tip = Languages.GetText("{1004,56}").Trim
                                ti.ToolTip = New ToolTip
                                Call mTrackedItems.Add(ti)
                        End Select
                    Next
                End If

                dy += uiSIZE_GROUP_HEIGHT

                mNextItemIsOdd = Not mNextItemIsOdd
            Next
        End If
    End Sub
    ''' <summary>
    ''' Draws a class caption with its item count. When the group is expanded, it also draws the
    ''' child groups, indented by one cell height and recursing for nested groups. dy accumulates
    ''' across the recursion through ByRef.
    ''' </summary>
    Private Sub Paint_Group(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal group As uiGROUP)
        Dim rect As Rectangle = uiGetRectangle(dx, dy, 1, uiSIZE_GROUP_HEIGHT)

        If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then

            rect.Width = g.VisibleClipBounds.Width - dx - 5

            ' The count is appended in parentheses: a group with 3 items turns " (%1)" into " (3)"
            ' after the translated name.
            Dim captiontext As String = Languages.GetText(group.Tag) & Replace(" (%1)", "%1", group.Items.Count)

            Dim track() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, captiontext, Nothing, group.collapsed, g, rect, uiF_BOLD, mGroupBackColor, mForeColor, False, True)
            For Each ti As uiTRACKED_ITEM In track
                Select Case ti.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        ti.Tag = group
                        Call mTrackedItems.Add(ti)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        If ti.Tip.Length = 0 Then Continue For
                        ti.ToolTip = New ToolTip
                        Call mTrackedItems.Add(ti)
                End Select
            Next
        End If

        dy += uiSIZE_GROUP_HEIGHT
        ' Children are drawn only when the group is expanded and not empty. An xml_node tag marks
        ' a module, and a String tag marks a nested group.
        If g Is Nothing Or (group.Collapsed = False And group.Items.Count <> 0) Then
            For Each item In group.Items
                If TypeOf item Is uiGROUP Then
                    If TypeOf CType(item, uiGROUP).Tag Is xml_node Then
                        Paint_Buildmodule(g, dx + uiSIZE_CELL_HEIGHT, dy, CType(item, uiGROUP))
                    ElseIf TypeOf CType(item, uiGROUP).Tag Is String Then
                        Paint_Group(g, dx + uiSIZE_CELL_HEIGHT, dy, CType(item, uiGROUP))
                    End If
                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' Draws one module: a caption with its count, a note column that depends on its class, and
    ''' edit and add buttons. When the module is expanded, it then draws the sections that apply to
    ''' its class. The add_amount attribute holds one less than the displayed count, and the figures
    ''' shown here and in the sections are scaled by that count.
    ''' </summary>
    Private Sub Paint_Buildmodule(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal group As uiGROUP)
        Dim buildmodule As xml_node = group.Tag
        Dim rect As Rectangle
        rect = New Rectangle

        '...erste Zeile
        rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        '...Set Group Entry
        Dim groupcollapsed As Boolean = True
        ' An existing state is kept; otherwise the module is registered as collapsed.
        If mGroupsState.Contains(group.Id) Then
            groupcollapsed = CType(mGroupsState(group.Id), ui_Page_Template.GroupState).state
        Else
            Call SetGroup(group.Id, groupcollapsed, True)
        End If

        Dim column As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_LEFT, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH)
        Dim columns() As uiGROUP_COLUMN = Nothing

        Dim captionKeyButtons() As String = Nothing


        If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then

            Dim captiontext As String = Languages.GetText(buildmodule("properties.identification.name"))

            ' add_amount counts extra copies, so 0 means one module. Example: add_amount 2 gives
            ' the caption "3 × " followed by the name.
            Dim add_amount As Integer = buildmodule("add_amount") + 1
            captiontext = add_amount.ToString & " × " & captiontext
            columns = Nothing
            column.Text = ""

            '...Note Column
            Dim addnote As String = Nothing
            ' The note column sums up the module by class. Classes not listed here leave it empty,
            ' and then no column is drawn.
            Select Case buildmodule("class")
                Case "production"
                    ' A production module lists the names of its product wares joined by ", ", and
                    ' the combined string is then passed through Languages.GetText.
                    Dim fabricwares As Collection = GetFabricWares(buildmodule)
                    If Not fabricwares Is Nothing AndAlso fabricwares.Count <> 0 Then
                        Dim warelist As String = ""
                        For Each waretem As xml_node In fabricwares
                            If warelist.Length = 0 Then
                                warelist = waretem("name")
                            Else
                                warelist &= ", " & waretem("name")
                            End If
                        Next
                        warelist = Languages.GetText(warelist)
                        column.Text = warelist
                    End If
                    addnote = Languages.GetText("{1001,3106}: {20102,1001}").Trim
                Case "habitation"
                    '...Population
                    Dim race As xml_node = Races(buildmodule("properties.workforce.race"))
                    ' Workforce capacity is multiplied by the module count. Example: a capacity of
                    ' 250 with add_amount 1 shows 500 and the race name. The format's spaces group
                    ' thousands, and Trim removes the blanks that empty leading groups leave, so
                    ' 1250 shows as "1 250".
                    Dim text As String = Format(buildmodule("properties.workforce.capacity") * add_amount, "### ### ### ##0").Trim & Replace(" (%1)", "%1", Languages.GetText(race("name")))
                    column.Text = text
                    addnote = Languages.GetText("{1001,3106}: {20109,6701}").Trim
                Case "storage"
                    ' Storage text takes the color of the cargo transport type and names that type
                    ' from WaresDefaults.
                    column.ForeColor = ui_WareTransportColor(buildmodule("properties.cargo.tags"))
                    column.Text = Format(buildmodule("properties.cargo.max") * add_amount, "### ### ### ##0").Trim & Replace(" (%1)", "%1", Languages.GetText(WaresDefaults("transports").Nodes(buildmodule("properties.cargo.tags"))("name")))
                    addnote = Languages.GetText("{1001,3106}: {1001,1400}").Trim
                Case "dockarea", "pier"
                    If buildmodule("class") = "dockarea" Then
                        addnote = Languages.GetText("{1001,3106}: {20104,79901}").Trim
                    Else
                        addnote = Languages.GetText("{1001,3106}: {20104,71101}").Trim
                    End If
                    column.Text = GetDockInfo(CStr(buildmodule("name")), Nothing, add_amount)

                Case "defencemodule"
                    addnote = Languages.GetText("{1001,3106}: {20104,49901}").Trim
                    column.Text = GetDefenceInfo(CStr(buildmodule("name")), Nothing, add_amount)
                Case "radar"
                    ' The radar value is divided by 1000 before formatting. This class sets no add
                    ' note, so its buttons get no tooltip.
                    column.Text = Format(GetStationRadarInfo(CStr(buildmodule("name")), Nothing, False) / 1000, "### ### ### ##0").Trim & Languages.GetText(" {1001,108}")
            End Select
            If column.Text.Length > 0 Then columns = {column}

            ' Both buttons carry {key, module node}. The edit key leads to the count dialog in
            ' GroupButtonClicked, which reads the module node as the first element.
            captionKeyButtons = {"button_edit", "button_add"}
            Dim track() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, captiontext, columns, groupcollapsed, g, rect, uiF_BOLD, mGroupBackColor, mForeColor, False, False, captionKeyButtons)
            For Each ti As uiTRACKED_ITEM In track
                Select Case ti.Style
                    Case uiSTYLES_TRACKED_ITEM.CheckBox

                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        ti.Tag = group
                        Call mTrackedItems.Add(ti)
                    Case uiSTYLES_TRACKED_ITEM.Text
                        If ti.Tip.Length = 0 Then Continue For
                        ti.ToolTip = New ToolTip
                        Call mTrackedItems.Add(ti)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        If ti.Tip.Length = 0 Then Continue For
                        ti.ToolTip = New ToolTip
                        Call mTrackedItems.Add(ti)
                    Case uiSTYLES_TRACKED_ITEM.SVGButton
                        Select Case ti.Tag
                            Case "button_add"
                                '...Adder-Button
                                ti.Tag = {ti.Tag, buildmodule}
                                If Not addnote Is Nothing Then
                                    ti.Tip = addnote
                                    ti.ToolTip = New ToolTip
                                End If
                                Call mTrackedItems.Add(ti)
                            Case "button_edit"
                                '...Editor-Button
                                ti.Tag = {ti.Tag, buildmodule}
                                ' The edit tooltip is attached only when the class produced an add
                                ' note.
                                If Not addnote Is Nothing Then
                                    ti.Tip = Languages.GetText("{1001,3105}: {1001,1202}").Trim
                                    ti.ToolTip = New ToolTip
                                End If
                                Call mTrackedItems.Add(ti)
                        End Select
                End Select
            Next
        End If

        ' The caption height is added whether or not the caption was drawn. Child sections start
        ' one cell height further right.
        dy += rect.Height
        dx += uiSIZE_CELL_HEIGHT
        If group.Collapsed = False Then
            ' Each section's state id is the module id plus its own suffix, so sections open and
            ' close independently for each module.
            Select Case buildmodule("class")
                Case "production"
                    Call Paint_Products(g, dx, dy, buildmodule, group.Id & "_balance")
                Case "habitation"
                    Call Paint_Food(g, dx, dy, buildmodule, group.Id & "_food")
                Case "dockarea", "pier"
                    Call Paint_Docks(g, dx, dy, buildmodule, group.Id & "_dock")
            End Select
            ' Dock and pier modules skip the defence section; all other classes get it when they
            ' have defence parts.
            If (buildmodule("class") <> "dockarea" And buildmodule("class") <> "pier") Then
                Call Paint_Defences(g, dx, dy, buildmodule, group.Id & "_defences")
            End If
            Call Paint_Military(g, dx, dy, buildmodule, buildmodule, group.Id & "_military")
            ' The restriction section appears only when the module name resolves to a ware through
            ' GetWareByRef.
            Dim ware As xml_node = GetWareByRef(buildmodule("name"))
            If Not ware Is Nothing Then
                Call Paint_Restriction(g, dx, dy, ware, group.Id & "_restriction")
            End If
            Call Paint_Description(g, dx, dy, group.Tag, group.Id & "_description")
        End If
    End Sub
    ''' <summary>
    ''' Draws the module's ware balance. The caption's columns depend on the collapse state; below
    ''' it come one row per ware, with amount and price scaled by the module count, and a total row.
    ''' The caption, rows and total share two column objects, whose text and colors are overwritten
    ''' before each draw.
    ''' </summary>
    Private Sub Paint_Products(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal buildmodule As xml_node, ByVal groupId As String)
        If buildmodule Is Nothing Or groupId Is Nothing Then Exit Sub

        '...get columns
        Dim countcolumn As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH)
        Dim pricecolumn As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH)
        Dim columns() As uiGROUP_COLUMN = {countcolumn, pricecolumn}
        Dim captionKeyButtons() As String = Nothing

        ' The section starts expanded (False) when no state has been saved for this id.
        Dim state As Boolean = False
        If mGroupsState.Contains(groupId) Then
            state = CType(mGroupsState(groupId), ui_Page_Template.GroupState).state
        Else
            Call SetGroup(groupId, state, True)
        End If
        Dim g_balance As New uiGROUP(groupId, state)

        Dim add_amount As Integer = buildmodule("add_amount") + 1
        ' The balance is fetched in the shared sort order, so the rows follow the sort button.
        Dim buildmoduleBalance As Collection = GetModuleBalance(buildmodule, mSortProducts, 3600, 0, 1)
        ' The total is GetBalanceTotalPrice, which counts only enabled wares, multiplied by the
        ' module count.
        Dim buildmoduleTotalPrice As Long = GetBalanceTotalPrice(buildmoduleBalance) * add_amount

        Dim rect As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        mNextItemIsOdd = True ' Start Odd Color on next item
        If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
            rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
            If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
                '...text
                If state Then
                    countcolumn.Text = Format(buildmoduleTotalPrice, "### ### ##0").Trim & Languages.GetText(" {1001,101}")
                    countcolumn.Format = uiSF_RIGHT
                    countcolumn.Font = uiF_BOLD
                    countcolumn.ForeColor = Color.Gray
                    If buildmoduleTotalPrice > 0 Then countcolumn.ForeColor = Color.Green
                    If buildmoduleTotalPrice < 0 Then countcolumn.ForeColor = Color.DarkRed
                    columns = {countcolumn}
                Else
                    countcolumn.Text = Languages.GetText("{1001,1202}").Trim & " / " & Languages.GetText("{1001,102}")
                    pricecolumn.Text = Languages.GetText("{1001,2980}")
                    '...sorting-buttons
                    If mSortProducts = uiSortMethods.Amount Then
                        captionKeyButtons = {"button_sort_name"}
                    ElseIf mSortProducts = uiSortMethods.Name Then
                        captionKeyButtons = {"button_sort_amount"}
                    End If
                End If
                Dim track() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, Languages.GetText("{1001,2004}").Trim, columns, g_balance.Collapsed, g, rect, uiF_BOLD, mGroupBackColor, mForeColor, , , captionKeyButtons)
                For Each ti As uiTRACKED_ITEM In track
                    Select Case ti.Style
                        Case uiSTYLES_TRACKED_ITEM.CheckBox
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            ti.Tag = g_balance
                            Call mTrackedItems.Add(ti)
                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                            If ti.Tip.Length = 0 Then Continue For
                            ti.ToolTip = New ToolTip
                            Call mTrackedItems.Add(ti)
                        Case uiSTYLES_TRACKED_ITEM.SVGButton
                            ' The sort button's tag ends in "sort_amount". GroupButtonClicked
                            ' recognises that two-element form and flips mSortProducts, whatever
                            ' the button's own key is.
                            Dim butontag() As Object = {"balance", "sort_amount"}
                            ti.Tag = {ti.Tag, butontag}
                            ti.BackColor = mBackColor
                            Call mTrackedItems.Add(ti)
                    End Select
                Next
            End If
        End If

        ' The caption height counts even when the caption is off-screen; rows follow only when the
        ' section is expanded.
        dy += rect.Height
        '   if collapsed-> exit
        If g_balance.Collapsed Then Exit Sub
        '   if not collapsed->set Column back transparent and increment dx
        countcolumn.Font = uiF_BOLD
        countcolumn.Format = uiSF_RIGHT
        countcolumn.BackColor = mBackColor
        pricecolumn.Font = uiF_BOLD
        pricecolumn.Format = uiSF_RIGHT
        pricecolumn.BackColor = mBackColor
        dx += uiSIZE_CELL_HEIGHT
        '   Scan items and enter next rectangle, with incremented dy,
        '       row color will be changed through OddColor
        '       Text - price color depends on value(negative or positive)
        '       tint BuildMosule balance price to display total Balance price difference
        For Each wareitem As xml_node In buildmoduleBalance
            rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
            If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
                Dim itembackcolor As Color = mBackColor
                If Not mNextItemIsOdd Then itembackcolor = mEvenBackColor
                Dim wareName As String = Languages.GetText(wareitem("name"))
                Dim wareAmount As Single = wareitem("amount")
                Dim warePrice As Single = wareitem("price")
                ' The ware name is drawn in the color of its transport type; the amount and price
                ' columns get their own colors below.
                Dim transportcolor As Color = ui_WareTransportColor(Wares(wareitem("id"))("transport"))

                Dim foreColor As Color = Color.Gray
                '...set amount
                If wareAmount = CInt(wareAmount) Then
                    countcolumn.Text = Format(CInt(Math.Abs(wareAmount)) * add_amount, "### ### ##0").Trim
                Else
                    countcolumn.Text = Format(Math.Round(Math.Abs(wareAmount), 1) * add_amount, "### ### ##0.0").Trim
                End If
                '...set price
                If warePrice = CInt(warePrice) Then
                    pricecolumn.Text = Format(CInt(Math.Abs(warePrice)) * add_amount, "### ### ##0").Trim
                Else
                    pricecolumn.Text = Format(Math.Round(Math.Abs(warePrice), 1) * add_amount, "### ### ##0.0").Trim
                End If
                '...set fore color
                If wareAmount > 0 Then foreColor = Color.Green
                If wareAmount < 0 Then
                    foreColor = Color.DarkRed
                    countcolumn.Text = "-" & countcolumn.Text
                    pricecolumn.Text = "-" & pricecolumn.Text
                End If
                '...no buttons
                captionKeyButtons = Nothing
                '...change back and fore colors and fonts to match row
                countcolumn.ForeColor = foreColor
                countcolumn.BackColor = itembackcolor
                pricecolumn.ForeColor = foreColor
                pricecolumn.BackColor = itembackcolor
                '... draw column and store trackings
                Dim tracked() As uiTRACKED_ITEM = uiDraw_GroupItem(True, wareName, columns, g, rect, uiF_NORMAL, itembackcolor, transportcolor, , , , , captionKeyButtons, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                For Each ti As uiTRACKED_ITEM In tracked
                    Select Case ti.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupColumn
                            If ti.Tip.Length = 0 Then Continue For
                            ti.ToolTip = New ToolTip
                            Call mTrackedItems.Add(ti)
                        Case uiSTYLES_TRACKED_ITEM.Text
                            ' The name cell is retagged as a Ware carrying the Wares entry, and it
                            ' is tracked even without a tooltip.
                            ti.Tag = Wares(wareitem("id"))
                            ti.Style = uiSTYLES_TRACKED_ITEM.Ware
                            If Not ti.Tip.Length = 0 Then ti.ToolTip = New ToolTip
                            Call mTrackedItems.Add(ti)
                    End Select
                Next
            End If
            dy += rect.Height
            mNextItemIsOdd = Not mNextItemIsOdd 'Toggle Odd-Color state
        Next
        '   Draw sum rectangle with black(gray) text to display the sum of all products
        '   use dx from prev
        rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
            Dim itembackcolor As Color = mBackColor
            If Not mNextItemIsOdd Then itembackcolor = mEvenBackColor
            Dim foreColor As Color = Color.Gray
            '...set amount
            If buildmoduleTotalPrice = CInt(buildmoduleTotalPrice) Then
                countcolumn.Text = Format(CInt(Math.Abs(buildmoduleTotalPrice)), "### ### ##0").Trim
            Else
                countcolumn.Text = Format(Math.Round(Math.Abs(buildmoduleTotalPrice), 1), "### ### ##0.0").Trim
            End If
            '...set color
            If buildmoduleTotalPrice > 0 Then foreColor = Color.Green
            If buildmoduleTotalPrice < 0 Then
                foreColor = Color.DarkRed
                countcolumn.Text = "-" & countcolumn.Text
            End If
            countcolumn.ForeColor = foreColor
            countcolumn.BackColor = itembackcolor
            '...change back and fore colors and fonts to match row
            columns = {countcolumn}
            '... draw column and store trackings
            Dim tracked() As uiTRACKED_ITEM = uiDraw_GroupItem(True, Languages.GetText("{1001,2442}"), columns, g, rect, uiF_BOLD, itembackcolor, mForeColor, , , , , Nothing, uiSF_RIGHT, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
            For Each ti As uiTRACKED_ITEM In tracked
                Select Case ti.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        If ti.Tip.Length = 0 Then Continue For
                        ti.ToolTip = New ToolTip
                        Call mTrackedItems.Add(ti)
                End Select
            Next

        End If


        '   decrement and return sum dy
        dx -= uiSIZE_CELL_HEIGHT
        ' dy moves past the total row whether or not it was drawn.
        dy += rect.Height
    End Sub
    ''' <summary>
    ''' Uses the same layout as Paint_Products, but the rows come from the food use of the module's
    ''' workforce capacity and race. Amount, price and total are scaled by the module count in the
    ''' same way.
    ''' </summary>
    Private Sub Paint_Food(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal buildmodule As xml_node, ByVal groupId As String)
        If buildmodule Is Nothing Or groupId Is Nothing Then Exit Sub

        '...get columns
        Dim countcolumn As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH)
        Dim pricecolumn As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH)
        Dim columns() As uiGROUP_COLUMN = {countcolumn, pricecolumn}
        Dim captionKeyButtons() As String = Nothing

        ' Starts expanded (False) when no state has been saved for this id.
        Dim state As Boolean = False
        If mGroupsState.Contains(groupId) Then
            state = CType(mGroupsState(groupId), ui_Page_Template.GroupState).state
        Else
            Call SetGroup(groupId, state, True)
        End If
        Dim g_food As New uiGROUP(groupId, state)

        Dim add_amount As Integer = buildmodule("add_amount") + 1
        ' The consumption list uses the shared sort order, so the sort button in this caption
        ' reorders these rows as well.
        Dim buildmoduleBalance As Collection = GetFoodConsumption(buildmodule("properties.workforce.capacity"), buildmodule("properties.workforce.race"), False, mSortProducts, 3600)
        ' As for production, only wares that are enabled in mEnabledWares count towards the total.
        Dim buildmoduleTotalPrice As Long = GetBalanceTotalPrice(buildmoduleBalance) * add_amount

        Dim rect As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        mNextItemIsOdd = True ' Start Odd Color on next item
        If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
            rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
            If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
                '...text
                If state Then
                    ' When collapsed, the caption carries only the total, colored by its sign.
                    countcolumn.Text = Format(buildmoduleTotalPrice, "### ### ##0").Trim & Languages.GetText(" {1001,101}")
                    countcolumn.Format = uiSF_RIGHT
                    countcolumn.Font = uiF_BOLD
                    countcolumn.ForeColor = Color.Gray
                    If buildmoduleTotalPrice > 0 Then countcolumn.ForeColor = Color.Green
                    If buildmoduleTotalPrice < 0 Then countcolumn.ForeColor = Color.DarkRed
                    columns = {countcolumn}
                Else
                    countcolumn.Text = Languages.GetText("{1001,1202}").Trim & " / " & Languages.GetText("{1001,102}")
                    pricecolumn.Text = Languages.GetText("{1001,2980}")
                    '...sorting-buttons
                    If mSortProducts = uiSortMethods.Amount Then
                        captionKeyButtons = {"button_sort_name"}
                    ElseIf mSortProducts = uiSortMethods.Name Then
                        captionKeyButtons = {"button_sort_amount"}
                    End If
                End If
                Dim track() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, Languages.GetText("{1001,8411}").Trim, columns, g_food.Collapsed, g, rect, uiF_BOLD, mGroupBackColor, mForeColor, , , captionKeyButtons)
                For Each ti As uiTRACKED_ITEM In track
                    Select Case ti.Style
                        Case uiSTYLES_TRACKED_ITEM.CheckBox
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            ti.Tag = g_food
                            Call mTrackedItems.Add(ti)
                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                            If ti.Tip.Length = 0 Then Continue For
                            ti.ToolTip = New ToolTip
                            Call mTrackedItems.Add(ti)
                        Case uiSTYLES_TRACKED_ITEM.SVGButton
                            Dim butontag() As Object = {"balance", "sort_amount"}
                            ti.Tag = {ti.Tag, butontag}
                            ti.BackColor = mBackColor
                            Call mTrackedItems.Add(ti)
                    End Select
                Next
            End If
        End If

        ' The caption height counts whether or not the caption was drawn; food rows follow only
        ' when the section is expanded.
        dy += rect.Height
        '   if collapsed-> exit
        If g_food.Collapsed Then Exit Sub
        '   if not collapsed->set Column back transparent and increment dx
        countcolumn.Font = uiF_BOLD
        countcolumn.Format = uiSF_RIGHT
        countcolumn.BackColor = mBackColor
        pricecolumn.Font = uiF_BOLD
        pricecolumn.Format = uiSF_RIGHT
        pricecolumn.BackColor = mBackColor
        dx += uiSIZE_CELL_HEIGHT
        '   Scan items and enter next rectangle, with incremented dy,
        '       row color will be changed through OddColor
        '       Text - price color depends on value(negative or positive)
        '       tint BuildMosule balance price to display total Balance price difference
        For Each wareitem As xml_node In buildmoduleBalance
            rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
            If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
                Dim itembackcolor As Color = mBackColor
                If Not mNextItemIsOdd Then itembackcolor = mEvenBackColor
                Dim wareName As String = Languages.GetText(wareitem("name"))
                Dim wareAmount As Single = wareitem("amount")
                Dim warePrice As Single = wareitem("price")
                Dim transportcolor As Color = ui_WareTransportColor(Wares(wareitem("id"))("transport"))

                Dim foreColor As Color = Color.Gray
                '...set amount
                If wareAmount = CInt(wareAmount) Then
                    countcolumn.Text = Format(CInt(Math.Abs(wareAmount)) * add_amount, "### ### ##0").Trim
                Else
                    countcolumn.Text = Format(Math.Round(Math.Abs(wareAmount), 1) * add_amount, "### ### ##0.0").Trim
                End If
                '...set price
                If warePrice = CInt(warePrice) Then
                    pricecolumn.Text = Format(CInt(Math.Abs(warePrice)) * add_amount, "### ### ##0").Trim
                Else
                    pricecolumn.Text = Format(Math.Round(Math.Abs(warePrice), 1) * add_amount, "### ### ##0.0").Trim
                End If
                '...set fore color
                If wareAmount > 0 Then foreColor = Color.Green
                If wareAmount < 0 Then
                    foreColor = Color.DarkRed
                    countcolumn.Text = "-" & countcolumn.Text
                    pricecolumn.Text = "-" & pricecolumn.Text
                End If
                '...no buttons
                captionKeyButtons = Nothing
                '...change back and fore colors and fonts to match row
                countcolumn.ForeColor = foreColor
                countcolumn.BackColor = itembackcolor
                pricecolumn.ForeColor = foreColor
                pricecolumn.BackColor = itembackcolor
                '... draw column and store trackings
                Dim tracked() As uiTRACKED_ITEM = uiDraw_GroupItem(True, wareName, columns, g, rect, uiF_NORMAL, itembackcolor, transportcolor, , , , , captionKeyButtons, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                For Each ti As uiTRACKED_ITEM In tracked
                    Select Case ti.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupColumn
                            If ti.Tip.Length = 0 Then Continue For
                            ti.ToolTip = New ToolTip
                            Call mTrackedItems.Add(ti)
                        Case uiSTYLES_TRACKED_ITEM.Text
                            ' The name cell becomes a Ware item carrying the Wares entry.
                            ti.Tag = Wares(wareitem("id"))
                            ti.Style = uiSTYLES_TRACKED_ITEM.Ware
                            If Not ti.Tip.Length = 0 Then ti.ToolTip = New ToolTip
                            Call mTrackedItems.Add(ti)
                    End Select
                Next
            End If
            dy += rect.Height
            mNextItemIsOdd = Not mNextItemIsOdd 'Toggle Odd-Color state
        Next
        '   Draw sum rectangle with black(gray) text to display the sum of all products
        '   use dx from prev
        rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
            Dim itembackcolor As Color = mBackColor
            If Not mNextItemIsOdd Then itembackcolor = mEvenBackColor
            Dim foreColor As Color = Color.Gray
            '...set amount
            If buildmoduleTotalPrice = CInt(buildmoduleTotalPrice) Then
                countcolumn.Text = Format(CInt(Math.Abs(buildmoduleTotalPrice)), "### ### ##0").Trim
            Else
                countcolumn.Text = Format(Math.Round(Math.Abs(buildmoduleTotalPrice), 1), "### ### ##0.0").Trim
            End If
            '...set color
            If buildmoduleTotalPrice > 0 Then foreColor = Color.Green
            If buildmoduleTotalPrice < 0 Then
                foreColor = Color.DarkRed
                countcolumn.Text = "-" & countcolumn.Text
            End If
            countcolumn.ForeColor = foreColor
            countcolumn.BackColor = itembackcolor
            '...change back and fore colors and fonts to match row
            columns = {countcolumn}
            '... draw column and store trackings
            Dim tracked() As uiTRACKED_ITEM = uiDraw_GroupItem(True, Languages.GetText("{1001,2442}"), columns, g, rect, uiF_BOLD, itembackcolor, mForeColor, , , , , Nothing, uiSF_RIGHT, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
            For Each ti As uiTRACKED_ITEM In tracked
                Select Case ti.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        If ti.Tip.Length = 0 Then Continue For
                        ti.ToolTip = New ToolTip
                        Call mTrackedItems.Add(ti)
                End Select
            Next
        End If


        '   decrement and return sum dy
        dx -= uiSIZE_CELL_HEIGHT
        dy += rect.Height
    End Sub
    ''' <summary>
    ''' Lists the module's dock parts, with amount and volume multiplied by the module count. When
    ''' there are no parts, nothing is drawn, not even the caption.
    ''' </summary>
    Private Sub Paint_Docks(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal buildmodule As xml_node, ByVal groupId As String)
        If buildmodule Is Nothing Or groupId Is Nothing Then Exit Sub

        '...get columns
        Dim countcolumn As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH)
        Dim volumecolumn As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH)
        Dim columns() As uiGROUP_COLUMN = {countcolumn, volumecolumn}
        Dim captionKeyButtons() As String = Nothing

        Dim dockparts As Collection = GetDockParts(buildmodule, mSortProducts)
        ' Leaving here also leaves dy unchanged, so the next section takes this place.
        If dockparts Is Nothing OrElse dockparts.Count = 0 Then Exit Sub

        ' Starts expanded (False) when no state has been saved.
        Dim state As Boolean = False
        If mGroupsState.Contains(groupId) Then
            state = CType(mGroupsState(groupId), ui_Page_Template.GroupState).state
        Else
            Call SetGroup(groupId, state, True)
        End If
        Dim g_waresidgroup As New uiGROUP(groupId, state)

        Dim add_amount As Integer = buildmodule("add_amount") + 1

        Dim rect As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        mNextItemIsOdd = True ' Start Odd Color on next item
        If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
            rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
            If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
                countcolumn.Text = Languages.GetText("{1001,1202}").Trim
                volumecolumn.Text = Languages.GetText("{1001,1407}").Trim
                '...sorting-buttons
                If g_waresidgroup.Collapsed = False Then
                    If mSortProducts = uiSortMethods.Amount Then
                        captionKeyButtons = {"button_sort_name"}
                    ElseIf mSortProducts = uiSortMethods.Name Then
                        captionKeyButtons = {"button_sort_amount"}
                    End If
                End If

                Dim track() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, Languages.GetText("{1001,7949}").Trim, columns, g_waresidgroup.Collapsed, g, rect, uiF_BOLD, mGroupBackColor, mForeColor, , True, captionKeyButtons)
                For Each ti As uiTRACKED_ITEM In track
                    Select Case ti.Style
                        Case uiSTYLES_TRACKED_ITEM.CheckBox
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            ti.Tag = g_waresidgroup
                            Call mTrackedItems.Add(ti)
                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                            If ti.Tip.Length = 0 Then Continue For
                            ti.ToolTip = New ToolTip
                            Call mTrackedItems.Add(ti)
                        Case uiSTYLES_TRACKED_ITEM.SVGButton
                            Dim butontag() As Object = {"balance", "sort_amount"}
                            ti.Tag = {ti.Tag, butontag}
                            ti.BackColor = mBackColor
                            Call mTrackedItems.Add(ti)
                    End Select
                Next
            End If
        End If

        dy += rect.Height
        '   if collapsed-> exit
        If g_waresidgroup.Collapsed Then Exit Sub
        '   if not collapsed->set Column back transparent and increment dx
        countcolumn.Font = uiF_BOLD
        countcolumn.Format = uiSF_RIGHT
        countcolumn.BackColor = mBackColor
        volumecolumn.Font = uiF_BOLD
        volumecolumn.Format = uiSF_RIGHT
        volumecolumn.BackColor = mBackColor
        dx += uiSIZE_CELL_HEIGHT
        '   Scan items and enter next rectangle, with incremented dy,
        '       row color will be changed through OddColor
        For Each wareitem As xml_node In dockparts
            rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
            If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
                Dim wareName As String = Languages.GetText(wareitem("name"))

                Dim itembackcolor As Color = mBackColor
                If Not mNextItemIsOdd Then itembackcolor = mEvenBackColor

                ' Both figures are multiplied by the count. Example: a part with amount 2 and
                ' volume 500 and add_amount 1 shows 4 and "1 000".
                countcolumn.Text = Format(wareitem("amount") * add_amount, "### ### ##0").Trim
                countcolumn.BackColor = itembackcolor
                volumecolumn.Text = Format(wareitem("volume") * add_amount, "### ### ##0").Trim
                volumecolumn.BackColor = itembackcolor
                '... draw column and store trackings
                Dim tracked() As uiTRACKED_ITEM = uiDraw_GroupItem(True, wareName, columns, g, rect, uiF_NORMAL, itembackcolor, mForeColor, , , , , Nothing, , uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                For Each ti As uiTRACKED_ITEM In tracked
                    Select Case ti.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                            If ti.Tip.Length = 0 Then Continue For
                            ti.ToolTip = New ToolTip
                            Call mTrackedItems.Add(ti)
                    End Select
                Next
            End If
            dy += rect.Height
            mNextItemIsOdd = Not mNextItemIsOdd 'Toggle Odd-Color state
        Next
    End Sub
    ''' <summary>
    ''' Lists the module's defence parts in the same layout as Paint_Docks, but the section starts
    ''' collapsed by default. Nothing is drawn when GetDefenceParts returns no parts.
    ''' </summary>
    Private Sub Paint_Defences(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal buildmodule As xml_node, ByVal groupId As String)
        If buildmodule Is Nothing Or groupId Is Nothing Then Exit Sub

        '...get columns
        Dim countcolumn As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH)
        Dim volumecolumn As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH)
        Dim columns() As uiGROUP_COLUMN = {countcolumn, volumecolumn}
        Dim captionKeyButtons() As String = Nothing

        Dim defencelist As Collection = GetDefenceParts(buildmodule, mSortProducts)
        If defencelist Is Nothing OrElse defencelist.Count = 0 Then Exit Sub

        ' True means collapsed, unlike the False default of the dock section.
        Dim state As Boolean = True
        If mGroupsState.Contains(groupId) Then
            state = CType(mGroupsState(groupId), ui_Page_Template.GroupState).state
        Else
            Call SetGroup(groupId, state, True)
        End If
        Dim g_waresidgroup As New uiGROUP(groupId, state)

        Dim add_amount As Integer = buildmodule("add_amount") + 1

        Dim rect As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        mNextItemIsOdd = True ' Start Odd Color on next item
        If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
            rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

            If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
                countcolumn.Text = Languages.GetText("{1001,1202}").Trim
                volumecolumn.Text = Languages.GetText("{1001,1407}").Trim
                '...sorting-buttons
                If g_waresidgroup.Collapsed = False Then
                    If mSortProducts = uiSortMethods.Amount Then
                        captionKeyButtons = {"button_sort_name"}
                    ElseIf mSortProducts = uiSortMethods.Name Then
                        captionKeyButtons = {"button_sort_amount"}
                    End If
                End If
                Dim track() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, Languages.GetText("{1021,4}").Trim, columns, g_waresidgroup.Collapsed, g, rect, uiF_BOLD, mGroupBackColor, mForeColor, , True, captionKeyButtons)
                For Each ti As uiTRACKED_ITEM In track
                    Select Case ti.Style
                        Case uiSTYLES_TRACKED_ITEM.CheckBox
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            ti.Tag = g_waresidgroup
                            Call mTrackedItems.Add(ti)
                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                            If ti.Tip.Length = 0 Then Continue For
                            ti.ToolTip = New ToolTip
                            Call mTrackedItems.Add(ti)
                        Case uiSTYLES_TRACKED_ITEM.SVGButton
                            Dim butontag() As Object = {"balance", "sort_amount"}
                            ti.Tag = {ti.Tag, butontag}
                            ti.BackColor = mBackColor
                            Call mTrackedItems.Add(ti)
                    End Select
                Next
            End If
        End If

        dy += rect.Height
        '   if collapsed-> exit
        If g_waresidgroup.Collapsed Then Exit Sub
        '   if not collapsed->set Column back transparent and increment dx
        countcolumn.Font = uiF_BOLD
        countcolumn.Format = uiSF_RIGHT
        countcolumn.BackColor = mBackColor
        volumecolumn.Font = uiF_BOLD
        volumecolumn.Format = uiSF_RIGHT
        volumecolumn.BackColor = mBackColor
        dx += uiSIZE_CELL_HEIGHT
        '   Scan items and enter next rectangle, with incremented dy,
        '       row color will be changed through OddColor
        For Each wareitem As xml_node In defencelist
            rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
            If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
                Dim itembackcolor As Color = mBackColor
                If Not mNextItemIsOdd Then itembackcolor = mEvenBackColor
                Dim wareName As String = Languages.GetText(wareitem("name"))

                countcolumn.Text = Format(wareitem("amount") * add_amount, "### ### ##0").Trim
                ' The volume column shows the item's volume passed through Languages.GetText,
                ' unscaled. Only an item whose id is dock_xs gets a formatted number multiplied by
                ' the count instead.
                volumecolumn.Text = Languages.GetText(wareitem("volume"))

                countcolumn.BackColor = itembackcolor
                volumecolumn.BackColor = itembackcolor
                If wareitem("id") = "dock_xs" Then volumecolumn.Text = Format(wareitem("volume") * add_amount, "### ### ##0").Trim
                '... draw column and store trackings
                Dim tracked() As uiTRACKED_ITEM = uiDraw_GroupItem(True, wareName, columns, g, rect, uiF_NORMAL, itembackcolor, mForeColor, , , , , Nothing, , uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                For Each ti As uiTRACKED_ITEM In tracked
                    Select Case ti.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                            If ti.Tip.Length = 0 Then Continue For
                            ti.ToolTip = New ToolTip
                            Call mTrackedItems.Add(ti)
                    End Select
                Next
            End If
            dy += rect.Height
            mNextItemIsOdd = Not mNextItemIsOdd 'Toggle Odd-Color state
        Next
    End Sub
    ''' <summary>
    ''' Shows the licences a ware needs: a collapsible caption, then one row per licence in its
    ''' faction's color, with the minimum relation in the column. When the ware has no licences,
    ''' nothing is drawn and dy is unchanged.
    ''' </summary>
    Private Sub Paint_Restriction(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal ware As xml_node, ByVal groupId As String)
        If ware Is Nothing Or groupId Is Nothing Then Exit Sub

        Dim licences As Collection = GetWareLicences(ware)
        If licences Is Nothing OrElse licences.Count = 0 Then Exit Sub

        Dim rect As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        '...get columns
        Dim countcolumn As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH)
        Dim columns() As uiGROUP_COLUMN

        ' Starts collapsed when no state has been saved.
        Dim state As Boolean = True
        If mGroupsState.Contains(groupId) Then
            state = CType(mGroupsState(groupId), ui_Page_Template.GroupState).state
        Else
            Call SetGroup(groupId, state, True)
        End If
        Dim g_waresidgroup As New uiGROUP(groupId, state)

        If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
            countcolumn.Text = Languages.GetText("{1001,2429}")
            columns = {countcolumn}

            Dim track() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, Languages.GetText("{1001,62}"), columns, g_waresidgroup.collapsed, g, rect, uiF_BOLD, mGroupBackColor, mForeColor, , True)
            For Each ti As uiTRACKED_ITEM In track
                Select Case ti.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        ti.Tag = g_waresidgroup
                        Call mTrackedItems.Add(ti)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        If ti.Tip.Length = 0 Then Continue For
                        ti.ToolTip = New ToolTip
                        Call mTrackedItems.Add(ti)
                End Select
            Next
        End If

        dy += rect.Height
        '   if collapsed-> exit
        If g_waresidgroup.Collapsed Then Exit Sub
        '   if not collapsed->set Column back transparent and increment dx
        countcolumn.Format = uiSF_RIGHT
        countcolumn.Font = uiF_BOLD
        countcolumn.BackColor = mBackColor
        ' Rows reuse the caption rectangle, moved one cell height right and narrowed by the same
        ' amount; only Y changes from row to row.
        rect.X += +uiSIZE_CELL_HEIGHT
        rect.Width -= uiSIZE_CELL_HEIGHT
        '   Scan items and enter next rectangle, with incremented dy
        Dim sortList As New SortedList(Of String, xml_node)
        '...get sort list
        For Each wareLictem As xml_node In licences
            ' The sort key is the type and faction joined by "_". With the global name sort, the
            ' translated faction short name and licence name go in front. Each key must be unique,
            ' because SortedList.Add throws on a repeated key.
            Dim grouptag As String = wareLictem("type") & "_" & wareLictem("faction")
            Select Case uiSORT_METHOD
                Case uiSortMethods.Name
                    Dim faction As xml_node = CType(Factions(wareLictem("faction")), xml_node)
                    grouptag = Languages.GetText(faction("shortname")) & " " & Languages.GetText(wareLictem("name")) & "_" & grouptag
            End Select
            sortList.Add(grouptag, wareLictem)
        Next

        '...draw sorted items
        For Each entry As KeyValuePair(Of String, xml_node) In sortList
            Dim wareLictem As xml_node = entry.Value
            rect.Y = dy
            If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
                Dim faction As xml_node = CType(Factions(wareLictem("faction")), xml_node)
                ' The faction color is built from its r, g and b attributes, each of which
                ' Color.FromArgb requires to be in 0 to 255.
                Dim foreColor As Color = Color.FromArgb(faction("color.r"), faction("color.g"), faction("color.b"))
                Dim itemcaption As String = Languages.GetText(faction("shortname")) & " " & Languages.GetText(wareLictem("name"))

                countcolumn.Text = ui_GetRelation(wareLictem("minrelation"))
                columns = {countcolumn}
                Dim tracked() As uiTRACKED_ITEM = uiDraw_GroupItem(True, itemcaption, columns, g, rect, uiF_NORMAL, mBackColor, foreColor, , , , , , , uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                For Each ti As uiTRACKED_ITEM In tracked
                    Select Case ti.Style
                        Case uiSTYLES_TRACKED_ITEM.Text
                            ti.Tag = wareLictem
                            ' The text cell is retagged as a Licence item carrying the licence
                            ' node, and it is tracked even without a tooltip.
                            ti.Style = uiSTYLES_TRACKED_ITEM.Licence
                            If Not ti.Tip.Length = 0 Then ti.ToolTip = New ToolTip
                            Call mTrackedItems.Add(ti)
                        Case uiSTYLES_TRACKED_ITEM.GroupColumn
                            If ti.Tip.Length = 0 Then Continue For
                            ti.ToolTip = New ToolTip
                            Call mTrackedItems.Add(ti)
                    End Select
                Next
            End If
            ' Each row advances dy even when off-screen. The stripe flag is not used here, so all
            ' rows have the base back color.
            dy += rect.Height
        Next

    End Sub
    ''' <summary>
    ''' Shows the module description as wrapped text under a collapsible caption, followed by a
    ''' separator line.
    ''' </summary>
    Private Sub Paint_Description(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal buildmodule As xml_node, ByVal groupId As String)
        If buildmodule Is Nothing Or groupId Is Nothing Then Exit Sub

        Dim textpen As New SolidBrush(mForeColor)
        Dim linepen As New Pen(Color.LightGray, 1)
        Dim rect As Rectangle
        rect = New Rectangle

        Dim gTitle As String = Languages.GetText(buildmodule("properties.identification.description")).Trim
        If Not gTitle Is Nothing Then

            '...Set Group Entry
            rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
            ' Starts collapsed when no state has been saved.
            Dim groupcollapsed As Boolean = True
            If mGroupsState.Contains(groupId) Then
                groupcollapsed = CType(mGroupsState(groupId), ui_Page_Template.GroupState).state
            Else
                Call SetGroup(groupId, groupcollapsed, True)
            End If
            Dim g_description As New uiGROUP(groupId, groupcollapsed)

            If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
                Dim track() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, Languages.GetText("{1001,2404}"), Nothing, g_description.Collapsed, g, rect, uiF_BOLD, mGroupBackColor, mForeColor, , True)
                For Each ti As uiTRACKED_ITEM In track
                    Select Case ti.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            ti.Tag = g_description
                            Call mTrackedItems.Add(ti)
                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                            If ti.Tip.Length = 0 Then Continue For
                            ti.ToolTip = New ToolTip
                            Call mTrackedItems.Add(ti)
                    End Select
                Next
            End If

            dy += rect.Height

            If g_description.Collapsed = False Then
                '...Description Text
                Dim textwidth As Integer = CInt(g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT)
                Dim size As SizeF = g.MeasureString(gTitle, uiF_NORMAL, textwidth, uiSF_LEFT)
                rect = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, textwidth, Fix(size.Height) + 3)
                If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
                    Dim ti As uiTRACKED_ITEM = uiDRAW_Text(gTitle, g, rect, mForeColor, mBackColor)
                    ti.Tag = gTitle
                    ' The text block is tracked under the ClipboardText style with the full text
                    ' as its tag, even when it has no tooltip.
                    ti.Style = uiSTYLES_TRACKED_ITEM.ClipboardText
                    If Not ti.Tip.Length = 0 Then ti.ToolTip = New ToolTip
                    Call mTrackedItems.Add(ti)
                End If
                dy += rect.Height

                '...Separator
                g.DrawLine(linepen, rect.X, rect.Y + rect.Height + 1, rect.X + rect.Width, rect.Y + rect.Height + 1)
                dy += 3
            End If
        End If

        textpen.Dispose()
        linepen.Dispose()
    End Sub
    ''' <summary>
    ''' Draws a module's turret and shield slots, grouped by size. It shows a caption, then for each
    ''' size group a numbered heading and up to two rows, one for turrets and one for shields. Each
    ''' row has a "current / max" count, an equipment droplist, and increase and decrease buttons.
    ''' On every call, the component is cloned and merged with the module's saved connections by
    ''' SortingMilitary.
    ''' </summary>
    Private Sub Paint_Military(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal connection As xml_node, ByVal macro As xml_node, ByVal groupId As String)
        If connection Is Nothing Or macro Is Nothing Then Exit Sub

        Dim component As xml_node = GetComponentMilitary(macro("component.ref"))
        If component Is Nothing Then Exit Sub
        ' SortingMilitary writes amounts and macros into this Clone result rather than into
        ' component itself.
        Dim componentMilitary As xml_node = component.Clone(True, True)
        If componentMilitary Is Nothing OrElse componentMilitary.nodes.count = 0 Then Exit Sub

        Dim rect As Rectangle = Nothing
        Dim track As uiTRACKED_ITEM = Nothing

        Dim countColumn As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH)
        Dim columns() As uiGROUP_COLUMN = {countColumn}
        Dim keyButtons() As String = {"button_increase", "button_decrease"}

        ' The collapse state comes from the mGroups entry rather than from mGroupsState, and
        ' defaults to collapsed.
        Dim collapsed As Boolean = True
        If mGroups.Contains(groupId) Then
            collapsed = CType(mGroups(groupId), uiGROUP).Collapsed
        End If

        '...Set Group Entry
        Call SetGroup(groupId, collapsed, True)

        '...collapser Button
        rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
            Dim tracked() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, Languages.GetText("{1001,7901}"), Nothing, collapsed, g, rect, uiF_BOLD, mGroupBackColor, mForeColor, , True)
            For Each ti As uiTRACKED_ITEM In tracked
                track = ti
                Select Case ti.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        '...Collapser-Button
                        ti.Tag = mGroups(groupId)
                        Call mTrackedItems.Add(ti)
                End Select
            Next
        End If
        dy += rect.Height

        '   exit if collapsed
        mNextItemIsOdd = True ' Start Odd Color on next item
        ' The stripe flag is reset before the collapse check, so it starts fresh even when no rows
        ' follow.
        If collapsed Then Exit Sub

        Dim sortedgroups As New SortedList(Of String, xml_node)
        Dim groupstypes As New Collection

        Call SortingMilitary(connection, componentMilitary, sortedgroups, groupstypes)

        '...draw group items
        For Each group As KeyValuePair(Of String, xml_node) In sortedgroups
            Dim groupitem As xml_node = group.Value
            Select Case groupitem.Name
                Case "statistics"

                Case Else

                    ' Headings are indented by one group height, and the item rows below them by
                    ' two.
                    rect = uiGetRectangle(dx + uiSIZE_GROUP_HEIGHT, dy, g.VisibleClipBounds.Width - dx - 5 - uiSIZE_GROUP_HEIGHT, uiSIZE_GROUP_HEIGHT)

                    ' SortingMilitary sets index to 0, and it counts up per size for every
                    ' heading, drawn or not. This gives the running number put into the heading text.
                    groupstypes(groupitem("type"))("index") += 1
                    If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
                        ' The heading fills the %s of a translated pattern with the size prefix
                        ' and the running number. Example: a prefix "L" at index 2 gives "L2".
                        Dim prefix As String = Replace(Languages.GetText("{1001,8398}"), "%s", groupitem("prefix") & groupstypes(groupitem("type"))("index").ToString)

                        Call uiDraw_GroupItem(True, prefix, Nothing, g, rect, uiF_BOLD, mEvenBackColor, mForeColor, , , , , Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                    End If
                    dy += rect.Height
                    '...draw items

                    Dim caption As String = Nothing
                    Dim type As String = Nothing
                    Dim value As String = Nothing
                    Dim buttonTag As String = Nothing
                    Dim buttonMacro As String = Nothing
                    ' Pass 1 handles turrets and pass 2 shields. A pass is skipped when its max is
                    ' missing or zero, so a group with shield slots only gets a single row.
                    For i As Integer = 1 To 2
                        Select Case i

                            Case 1 'Get Turrets
                                If groupitem("turrets_max") Is Nothing OrElse groupitem("turrets_max") = 0 Then Continue For
                                type = "turret." & groupitem("type")
                                caption = "turrets_amount"
                                Dim cur As Integer = 0
                                If Not groupitem("turrets_amount") Is Nothing Then cur = groupitem("turrets_amount")
                                value = "turrets_max"
                                ' The current count comes from the merge in SortingMilitary, and
                                ' is 0 when no saved connection matched. Example: 2 filled slots
                                ' out of 4 show "2 / 4".
                                countColumn.Text = (cur.ToString & " / " & groupitem("turrets_max"))
                                Dim macroitem As xml_node = GetMacro(groupitem("turrets_macro"))
                                buttonMacro = groupitem("turrets_macro")
                                ' The droplist label is the empty-choice text unless the stored
                                ' macro resolves through GetMacro.
                                buttonTag = Languages.GetText("{1001,7906}")
                                If Not macroitem Is Nothing Then buttonTag = Languages.GetText(macroitem("properties.identification.name"))

                            Case 2 'Get Shields
                                If groupitem("shields_max") Is Nothing OrElse groupitem("shields_max") = 0 Then Continue For
                                type = "shield." & groupitem("type")
                                caption = "shields_amount"
                                Dim cur As Integer = 0
                                If Not groupitem("shields_amount") Is Nothing Then cur = groupitem("shields_amount")
                                value = "shields_max"
                                countColumn.Text = (cur.ToString & " / " & groupitem("shields_max"))
                                Dim macroitem As xml_node = GetMacro(groupitem("shields_macro"))
                                buttonMacro = groupitem("shields_macro")
                                buttonTag = Languages.GetText("{1001,7906}")
                                If Not macroitem Is Nothing Then buttonTag = Languages.GetText(macroitem("properties.identification.name"))

                        End Select
                        rect = uiGetRectangle(dx + uiSIZE_GROUP_HEIGHT * 2, dy, g.VisibleClipBounds.Width - dx - 5 - uiSIZE_GROUP_HEIGHT * 2, uiSIZE_GROUP_HEIGHT)
                        If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
                            Dim tracked() As uiTRACKED_ITEM = uiDraw_GroupItem(True, type, columns, g, rect, uiF_NORMAL, mBackColor, mForeColor, , , , , keyButtons, , uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                            For Each ti As uiTRACKED_ITEM In tracked
                                track = ti
                                Select Case ti.Style
                                    Case uiSTYLES_TRACKED_ITEM.Text
                                        ' The droplist covers the text cell and carries {label,
                                        ' module, size group, type}, the four elements
                                        ' DropList_Activate expects.
                                        Dim drop As uiTRACKED_ITEM = uiDRAW_DropList(buttonTag, g, ti.DrawRect, mForeColor, mBackColor, False, True)
                                        If Not drop.Tip.Length = 0 Then drop.ToolTip = New ToolTip
                                        Dim droptag() As Object = {buttonTag, connection, groupitem, type}
                                        drop.Tag = droptag
                                        Call mTrackedItems.Add(drop)
                                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                                        If ti.Tip.Length = 0 Then Continue For
                                        ti.ToolTip = New ToolTip
                                        Call mTrackedItems.Add(ti)
                                    Case uiSTYLES_TRACKED_ITEM.SVGButton
                                        ' The button tag order is {type, amount attribute name,
                                        ' size group, module, max attribute name, macro}. The
                                        ' increase and decrease cases in GroupButtonClicked read
                                        ' it by these positions.
                                        Dim butontag() As Object = {type, caption, groupitem, connection, value, buttonMacro}
                                        ' Tooltips are not set while mHoldButton is on; the tag is
                                        ' updated either way.
                                        If Not mHoldButton Then
                                            If ti.Tag = "button_decrease" Then ti.Tip = Languages.GetText("{1001,6702}").Trim
                                            If ti.Tag = "button_increase" Then ti.Tip = Languages.GetText("{1001,3106}").Trim
                                            ti.ToolTip = New ToolTip
                                        End If
                                        ti.Tag = {ti.Tag, butontag}
                                        ti.BackColor = mBackColor
                                        Call mTrackedItems.Add(ti)
                                End Select
                            Next
                        End If
                        dy += rect.Height
                        mNextItemIsOdd = Not mNextItemIsOdd ' Toggle Odd Color on next item
                    Next
            End Select
        Next


    End Sub
#End Region
    ''' <summary>
    ''' Applies a filter text; an empty string becomes Nothing, which clears the filter.
    ''' </summary>
    Protected Overrides Sub Filtering(ByVal mask As String)
        If mask.Length = 0 Then mask = Nothing

        '...Set GroupsState to Filtering State
        mFilterMask = mask
        ' Clearing the filter puts back every state that was saved when filtering began.
        If mask Is Nothing Then
            '...Restore Groupstate
            For Each ws As GroupState In mGroupsState
                If Not ws.RestoreToState Is Nothing Then
                    ws.State = ws.RestoreToState
                    ws.RestoreToState = Nothing
                End If
            Next
        Else
            '...Set collapsed State and update if items founded
            For Each ws As GroupState In mGroupsState
                If ws.RestoreToState Is Nothing Then ws.RestoreToState = ws.State
                ws.State = False
            Next
        End If
        '...Reset GroupsStates
        Call GetBuildmodulesGroups(Buildmodules, mask)

        '...Update List
        Call Painting()
    End Sub
    ''' <summary>
    ''' Rebuilds the groups with the current filter mask and repaints, so a change to the module
    ''' data shows without losing the filter.
    ''' </summary>
    Public Sub Update()
        '...update Groups
        Call GetBuildmodulesGroups(Buildmodules, mFilterMask)

        '...draw page
        Call Painting()
    End Sub

#Region "Select Wares Groups"

    ''' <summary>
    ''' Handles every caption and row button of the page, reading obj by its length. One element is
    ''' a module node. Two elements are either a groups collection with a file, or a sort tag ending
    ''' in "sort_amount". Three elements are the apply tag, and six are the military button tag,
    ''' with the size group at index 2. Tags with four or five elements, or more than six, are
    ''' ignored.
    ''' </summary>
    Public Overrides Sub GroupButtonClicked(ByVal buttonId As String, ByVal obj As Object())
        If obj Is Nothing Then Exit Sub

        Dim caption As String = Nothing
        Dim n As Object = Nothing

        Select Case obj.Length
            Case 1
                n = obj(0)
            Case 2
                n = obj(0)
                If TypeOf obj(1) Is String Then caption = obj(1)
                ' Two elements with neither a node nor a sort caption carry nothing to act on.
                If n Is Nothing And caption Is Nothing Then Exit Sub
            Case 3
                n = obj(0)
            Case 4, 5
                Exit Sub
            Case 6
                n = obj(2)
            Case Else
                Exit Sub
        End Select

        Select Case buttonId
            Case "button_increase"

                ' obj(1) and obj(4) hold attribute names, so the count and the max are read from
                ' the size group by name. The slot class is the part of the type before the first
                ' dot, for example "turret" from "turret.large".
                Dim count As Integer = n(obj(1))
                Dim c As String = obj(0).Split(".")(0)
                Dim macro As String = obj(5)
                ' Nothing is added when the count is at its maximum or when no macro has been
                ' chosen for the row.
                If count = n(obj(4)) OrElse macro Is Nothing Then Exit Sub
                Dim newCount As Integer = count + 1
                '...Add Group Item for selected Macro
                Dim connections As xml_node = obj(3)("connections")

                Dim positionCount As Integer = 0

                ' Slots of that class are numbered in node order, and the first newCount of them
                ' are filled if they are still empty. With 2 of 4 turrets set, increasing makes
                ' sure slots 1 to 3 hold the chosen macro.
                For Each citem As xml_node In n.Nodes
                    If CType(citem("tags"), String()).Contains(c) Then
                        positionCount += 1
                        '...Add item to group
                        Dim connectionid As String = citem("connection")
                        If positionCount <= newCount Then
                            If Not connections Is Nothing Then
                                If Not connections.Nodes.Contains(connectionid) Then
                                    Dim cname As String = c
                                    ' Shield entries are stored under the element name
                                    ' shieldgenerator, which is the name SortingMilitary counts
                                    ' and the save routine keeps.
                                    If c = "shield" Then cname = "shieldgenerator"
                                    Dim itm As New xml_node(cname)
                                    itm("macro") = macro
                                    itm("connection") = citem("connection")
                                    Call connections.Nodes.Add(itm, itm("connection"))
                                End If
                            End If
                        End If
                    End If
                Next
                Call Painting()
            Case "button_decrease"

                ' Decreasing at zero does nothing.
                Dim count As Integer = n(obj(1))
                Dim c As String = obj(0).Split(".")(0)
                If count = 0 Then Exit Sub
                Dim newCount As Integer = count - 1
                '...Remove Group Item List for selected Macro
                Dim samenodeL As xml_node = obj(3)
                Dim connections As xml_node = samenodeL("connections")
                Dim positionCount As Integer = 0

                ' Slots numbered past newCount lose their entries. With 3 of 4 filled, decreasing
                ' clears slot 3 and any slot after it.
                For Each citem As xml_node In n.Nodes
                    If CType(citem("tags"), String()).Contains(c) Then
                        positionCount += 1
                        '...remove item from group
                        Dim connectionid As String = citem("connection")
                        If positionCount > newCount Then
                            If Not connections Is Nothing Then
                                If connections.Nodes.Contains(connectionid) Then
                                    connections.Nodes.Remove(connectionid)
                                End If
                            End If
                        End If
                    End If
                Next
                ' A connections node that has become empty is removed from the module.
                If connections.Nodes.Count = 0 Then
                    samenodeL.RemoveSubNodes("connections")
                End If
                Call Painting()
            Case "button_edit"

                ' The dialog works on the displayed count, from 1 to 100, and the result is stored
                ' back minus one. Example: choosing 5 stores add_amount 4.
                Dim count As Integer = n("add_amount") + 1
                Dim maxCount As Integer = 100
                Dim minCount As Integer = 1
                With My.Forms.Form_Workforce
                    ' The dialog opens centred horizontally on the cursor and 20 pixels below it.
                    .Left = CInt(Cursor.Position.X - My.Forms.Form_Workforce.Width / 2)
                    .Top = Cursor.Position.Y + 20
                    If .ShowPan(count, maxCount, "{1001,3105}: {1001,1202}", minCount) = DialogResult.OK Then
                        count = CInt(CDbl(.Value) - 1)
                        ' Repaints only when the count has actually changed.
                        If Not n("add_amount") = count Then
                            n("add_amount") = count
                            Call Painting()
                        End If
                    End If
                End With

            Case "button_remove"
                Call RestoreDefaultBuildmodulesSettings(obj(0))
            Case "button_save"
                Call SaveBuildmodulesSettings(obj(0), obj(1))
            Case "button_open"
                Call LoadBuildmodulesSettings(obj(0))
            Case "button_import"
                Call FillBuildmodulesMilitary(obj(0))
            ' Apply needs the three-element tag, whose first element is the tags string of the
            ' default row.
            Case "button_apply"
                '...Set to selected item new ware
                If obj.Length <> 3 Then Exit Sub
                '...format goupId
                Dim formatedId As String() = obj(0).split(".")
                Dim wareId As String = Nothing
                For Each curString As String In formatedId
                    wareId = wareId & " " & curString
                Next
                wareId = wareId.Trim
                Call FillBuildmodulesMilitary(obj(1), wareId.Split(" "), obj(2))
            Case Else
                ' Sort buttons arrive under their own keys; the "sort_amount" caption flips the
                ' shared order and repaints.
                If caption = "sort_amount" Then
                    If mSortProducts = uiSortMethods.Amount Then
                        mSortProducts = uiSortMethods.Name
                    ElseIf mSortProducts = uiSortMethods.Name Then
                        mSortProducts = uiSortMethods.Amount
                    End If
                    Call Painting()
                End If
        End Select
    End Sub
    '...Drop List
    Protected Overrides Sub DropList_Activate(ByVal trackitem As uiTRACKED_ITEM, ByVal tag() As Object)
        ' Cleared first, so that an open that fails leaves no old target for
        ' DropListSelectChanged.
        mDropListObjects = Nothing
        ' Only the four-element tags built by the military rows and the default-setting rows open
        ' a list.
        If TypeOf tag Is Object() AndAlso tag.Length = 4 Then
            '...Get Buildmodule Connection and available ItemsList
            Dim grouptag As String = tag(0)
            Dim connection As xml_node = tag(1)
            Dim complex As xml_node = tag(2)
            Dim type As String = tag(3)
            Dim index As Integer = -1

            Dim collectiontag As String = Nothing
            ' For turret and shield rows, the connection id is taken from the tags of the first
            ' turret or shield entry of the size group, which may be a single node or a Collection
            ' of nodes.
            Select Case type.split(".")(0)
                Case "turret"
                    Dim turrets As Object = complex("turrets")
                    If TypeOf turrets Is Collection Then
                        collectiontag = GetMilitaryConnectionID(turrets(1)("tags"))
                    ElseIf TypeOf turrets Is xml_node Then
                        collectiontag = GetMilitaryConnectionID(turrets("tags"))
                    End If
                Case "shield"
                    Dim shields As Object = complex("shields")
                    If TypeOf shields Is Collection Then
                        collectiontag = GetMilitaryConnectionID(shields(1)("tags"))
                    ElseIf TypeOf shields Is xml_node Then
                        collectiontag = GetMilitaryConnectionID(shields("tags"))
                    End If
                Case Else
                    If type Is Nothing Then Exit Sub
            End Select

            ' Without such an id, the type's dot-separated parts are joined with spaces, so "a.b"
            ' becomes " a b".
            If collectiontag Is Nothing Then
                For Each it As String In type.split(".")
                    collectiontag &= " " & it
                Next
            End If

            ' index comes back as the position of the entry whose translated name equals the shown
            ' label, or stays -1.
            Call SetDropListItem({type, collectiontag, connection, grouptag}, index)

            '...Show DropList
            If Not mDropListItems Is Nothing Then
                mDropListObjects = tag
                Dim itemlist As New Collection
                ' Entries are keyed and indexed from 1 to Count, matching their positions in
                ' mDropListItems.
                For i As Integer = 1 To mDropListItems.Count
                    Dim itm As New Form_DropList.DropListItem
                    With itm
                        .Name = Languages.GetText(mDropListItems(i)("properties.identification.name"))
                        .Index = i
                        .ForeColor = mForeColor
                        .Tag = mDropListItems(i)
                    End With
                    itemlist.Add(itm, i)
                Next
                '...add empty item
                Dim emptyItem As New Form_DropList.DropListItem
                Dim macroitem As New xml_node("macro")
                macroitem("tag") = tag
                macroitem("class") = "empty"
                With emptyItem
                    .Name = Languages.GetText("{1001,7906}")
                    .Index = mDropListItems.Count + 1
                    .ForeColor = Color.Gray
                    .Tag = macroitem
                End With
                itemlist.Add(emptyItem, mDropListItems.Count + 1)

                mDropList = New Form_DropList()
                mDropList.SetList(itemlist, index, tag)
                ' The list opens just below the tracked cell, at the cell's width, in screen
                ' coordinates.
                Dim rect_ As Rectangle = Me.Container.RectangleToScreen(trackitem.TrackRect)
                mDropList.ShowDropList(rect_.Width, rect_.X, rect_.Y + trackitem.TrackRect.Height - 1)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Fills mDropListItems with the equipment macros that fit a slot; item must be {type,
    ''' connection id, module, label}. The first part of the type picks turrets or shields, and the
    ''' second part picks the size group under Equipment. Any other type leaves the list empty.
    ''' </summary>
    Protected Overrides Sub SetDropListItem(ByVal item As Object, ByRef selectedIndex As Integer)
        mDropListItems = New Collection
        If Not TypeOf item Is Object() Then Exit Sub
        If Not item.Length = 4 Then Exit Sub
        Dim type As String = item(0)
        ' Dots in the connection id become spaces before the compatibility test.
        Dim collectioid As String = Replace(item(1), ".", " ")
        Dim connection As xml_node = item(2)
        Dim grouptag As String = item(3)
        If type Is Nothing Or collectioid Is Nothing Or connection Is Nothing Then Exit Sub

        Dim macrogroup As xml_node = Nothing
        Select Case type.Split(".")(0)
            Case "turret"
                Dim turrets As xml_node = Equipment("turrets")
                If turrets Is Nothing Then Exit Sub
                For Each n As xml_node In turrets.Nodes
                    If n.Name = type.split(".")(1) Then
                        macrogroup = n
                        Exit For
                    End If
                Next
            Case "shield"
                Dim shields As xml_node = Equipment("shields")
                If shields Is Nothing Then Exit Sub
                For Each n As xml_node In shields.Nodes
                    If n.Name = type.split(".")(1) Then
                        macrogroup = n
                        Exit For
                    End If
                Next
            Case Else
                Exit Sub
        End Select
        If macrogroup Is Nothing Then Exit Sub

        '...Check all items
        Dim count As Integer = macrogroup.Nodes.Count
        For i As Integer = 1 To count
            ' The tag and connection attributes below are written on the Clone result, not on the
            ' Equipment entry.
            Dim macroitem As xml_node = macrogroup.Nodes(i).Clone
            Dim componenttags As String = macroitem("component.tags")
            Dim componentid As String = macroitem("component.ref")
            ' Macros whose component is not a known ware, or whose ware is tagged noblueprint or
            ' noplayerblueprint, are left out.
            If componentid Is Nothing OrElse Not Wares.Contains(componentid) Then Continue For

            Dim waretags As String = CType(Wares(componentid), xml_node)("tags")
            If Not waretags Is Nothing AndAlso (waretags.Contains("noblueprint") Or waretags.Contains("noplayerblueprint")) Then Continue For

            If IsEquipmentCompatible(collectioid, componenttags, "platformcollision component combat", False) Then
                ' The index is the position in mDropListItems, which holds only offered entries.
                If Languages.GetText(macroitem("properties.identification.name")) = grouptag Then selectedIndex = mDropListItems.Count + 1 'Get selected Index
                macroitem("tag") = type
                macroitem("connection") = connection
                mDropListItems.Add(macroitem)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Applies the chosen droplist entry to the target saved by DropList_Activate, then repaints.
    ''' </summary>
    Protected Overrides Sub DropListSelectChanged(ByVal item As Object, ByRef selectedIndex As Integer)
        If mDropListObjects Is Nothing OrElse Not mDropListObjects.Length = 4 Then Exit Sub
        Dim buildmodule As xml_node = mDropListObjects(1)
        Dim macroGroup As xml_node = mDropListObjects(2)

        ' Default-setting rows are nodes named with "default_". The choice is stored in their
        ' macro attribute, or the attribute is removed for the empty entry.
        If buildmodule.Name.Contains("default_") Then
            If Not item("class") = "empty" Then
                buildmodule("macro") = item("name")
            Else
                buildmodule.RemoveAttributes("macro")
            End If
        Else

            ' For module slots, the class is the part of the type before the first dot, and every
            ' slot of the size group with that tag gets the choice. Existing entries are renamed
            ' to the macro's class and get the new macro; missing entries are added, keyed by
            ' connection id.
            Dim grouptag As String = mDropListObjects(3).Split(".")(0)
            If Not item("class") = "empty" Then
                '...prepare components group
                If buildmodule("connections") Is Nothing Then
                    '...Create Group
                    buildmodule.Nodes.Add(New xml_node("connections"))
                End If

                Dim connections As xml_node = buildmodule("connections")

                For Each item2 As xml_node In macroGroup.Nodes
                    If CType(item2("tags"), String()).Contains(grouptag) Then
                        Dim connection As String = item2("connection")
                        If connections.Nodes.Contains(connection) Then
                            Dim itm As xml_node = connections.Nodes(connection)
                            itm("macro") = item("name")
                            itm.Name = item("class")
                        Else
                            '...Add item to group
                            Dim itm As New xml_node(item("class"))
                            itm("macro") = item("name")
                            itm("connection") = item2("connection")
                            Call connections.Nodes.Add(itm, itm("connection"))
                        End If
                    End If
                Next
            Else
                '...prepare components group
                If buildmodule("connections") Is Nothing Then
                    '...Create Group
                    buildmodule.Nodes.Add(New xml_node("connections"))
                End If

                Dim connections As xml_node = buildmodule("connections")

                '...Delete all items connections
                For Each macroitem As xml_node In macroGroup.Nodes
                    If CType(macroitem("tags"), String()).Contains(grouptag) Then
                        '...remove item from group
                        Dim connectionid As String = macroitem("connection")
                        If connections.Nodes.Contains(connectionid) Then connections.Nodes.Remove(connectionid)
                    End If
                Next
            End If
        End If

        Call Painting()
    End Sub
    ''' <summary>
    ''' Merges a module's saved connections into its military component and orders the size groups.
    ''' For each saved entry, the slot with the same connection id takes its macro. The group owning
    ''' that slot counts it in shields_amount or turrets_amount and keeps the last macro seen.
    ''' </summary>
    Private Sub SortingMilitary(ByVal connection As xml_node, ByVal military As xml_node, ByRef sortedGroups As SortedList(Of String, xml_node), ByRef groupsTypes As Collection)
        '...Add current equipment from connection to military
        If Not connection("connections") Is Nothing Then
            For Each connectionItem As xml_node In connection("connections").Nodes
                For Each group As xml_node In military.Nodes
                    For Each item As xml_node In group.Nodes
                        If item("connection") = connectionItem("connection") Then
                            item("macro") = connectionItem("macro")
                            Select Case connectionItem.Name
                                Case "shieldgenerator"
                                    group("shields_macro") = connectionItem("macro")
                                    group("shields_amount") += 1
                                Case "turret", "missileturret"
                                    group("turrets_macro") = connectionItem("macro")
                                    group("turrets_amount") += 1
                            End Select
                            ' Only the search through the current group's items stops here; the
                            ' other groups are still scanned for the same connection id.
                            Exit For
                        End If
                    Next
                Next
            Next
        End If

        '...Sorting groups
        sortedGroups = New SortedList(Of String, xml_node)
        groupsTypes = New Collection
        For Each groupitem As xml_node In military.Nodes
            Select Case groupitem.Name
                Case "statistics"
                    '...no need add count column for statistic
                Case Else
                    '...Draw item Caption
                    Dim prefix As String = Nothing
                    Select Case groupitem("type")
                        Case "extralarge"
                            prefix = Languages.GetText("{1001,48}")
                        Case "large"
                            prefix = Languages.GetText("{1001,49}")
                        Case "medium"
                            prefix = Languages.GetText("{1001,50}")
                        Case "small"
                            prefix = Languages.GetText("{1001,51}")
                    End Select
                    ' Size types not listed here get a Nothing prefix.
                    groupitem("prefix") = prefix
                    '...add amount column
                    If groupstypes.Contains(groupitem("type")) = False Then
                        '   Add new group attributes if group not in list
                        Dim attributes As New xml_node("group")
                        attributes("index") = 0
                        attributes("current") = 1
                        '   add attributes to position
                        groupstypes.add(attributes, groupitem("type"))
                    Else
                        '   increment current position
                        groupstypes(groupitem("type"))("current") += 1
                    End If
                    ' The key is the prefix plus a running number per size type, so two large
                    ' groups become prefix 1 and prefix 2 and keep their relative order. index
                    ' stays 0 here and is counted up by Paint_Military.
                    Dim itemposition As String = prefix & groupstypes(groupitem("type"))("current")
                    '...Sorting with position
                    sortedGroups.Add(itemposition, groupitem)
            End Select
        Next
    End Sub
#End Region
    ''' <summary>
    ''' Sums the price of each ware in the balance whose state in mEnabledWares is enabled. A ware
    ''' seen for the first time is registered as enabled, so a new balance counts in full. The
    ''' result is not scaled by the module count; callers multiply it.
    ''' </summary>
    Private Function GetBalanceTotalPrice(ByVal balance As Collection) As Long
        GetBalanceTotalPrice = 0
        For Each ware As xml_node In balance
            '...check enable all by default
            Dim enabled As Boolean = True
            '...check state exist
            Dim ItemId As String = ware("id")
            If Not mEnabledWares.Contains(ItemId) Then
                Dim newshipstate As New xml_node("ware_state")
                newshipstate("enabled") = enabled
                Call mEnabledWares.Add(newshipstate, ItemId)
            Else
                enabled = mEnabledWares(ItemId)("enabled")
            End If

            If enabled Then GetBalanceTotalPrice += ware("price")
        Next
    End Function
    ''' <summary>
    ''' Builds one default row per distinct capacity across all modules' military statistics, keyed
    ''' by the statistic's index and connection id. mGroups must already be filled. Modules without
    ''' a component ref, a military component or statistics are skipped.
    ''' </summary>
    Private Sub SetDefaultMilitarySettings()
        '...generate Default Military Settings
        mDefaultMilitarySettings = New xml_node("default_military_settings")
        Dim groupsList As New SortedList(Of String, xml_node)
        For Each group As uiGROUP In mGroups
            For Each citem As uiGROUP In group.Items
                Dim buildmodule As xml_node = citem.Tag
                If buildmodule Is Nothing OrElse buildmodule("component.ref") Is Nothing Then Continue For
                Dim component As xml_node = GetComponentMilitary(buildmodule("component.ref"))
                If component Is Nothing OrElse component("statistics") Is Nothing Then Continue For
                Dim componentStatistics As xml_node = component("statistics")
                For Each capacityItem As xml_node In componentStatistics.Nodes()
                    Dim capacityid As String = GetMilitaryConnectionID(capacityItem("tags"))
                    Dim listItemId As String = capacityItem("index") & "_" & capacityid
                    ' A statistic with the same index and connection id from another module adds
                    ' nothing.
                    If groupsList.ContainsKey(listItemId) Then Continue For 'Item already added
                    Dim string_tag As String = Nothing
                    ' When several of these tags match, the later check wins: advanced over
                    ' standard, and standard over boron.
                    If CType(capacityItem("tags"), String()).Contains("boron") Then string_tag = " \({20228,601}\)"
                    If CType(capacityItem("tags"), String()).Contains("standard") Then string_tag = " \({20228,101}\)"
                    If CType(capacityItem("tags"), String()).Contains("advanced") Then string_tag = " \({20228,801}\)"
                    Dim grouptag As String = capacityid
                    ' The "default_" prefix is what DropListSelectChanged tests to tell these rows
                    ' apart from module slots.
                    Dim groupId As String = "default_" & grouptag
                    Dim item As New xml_node(groupId)
                    item("id") = groupId
                    item("name") = capacityItem("name") & string_tag & ":"
                    item("tags") = grouptag
                    groupsList.Add(listItemId, item)
                Next
            Next
        Next
        ' Rows are added in key order, so the panel lists them sorted by the index text.
        For Each groupItem As KeyValuePair(Of String, xml_node) In groupsList
            Dim buildmodule As xml_node = groupItem.Value
            '...Add Item to Default Military Settings
            mDefaultMilitarySettings.Nodes.Add(buildmodule, buildmodule("id"))
        Next
    End Sub
#Region "Save/Open Buildmodules Settings"
    ''' <summary>
    ''' Writes the turret, shield generator and missile turret entries of every module that has any
    ''' into a "buildmodules" xml tree, then saves the tree through NodeSave. Each such module gets
    ''' one "component" node with its group, class and id. Modules without such entries are left
    ''' out, and nothing is saved when no module qualifies.
    ''' </summary>
    Private Sub SaveBuildmodulesSettings(ByVal groups As Collection, ByVal fi As IO.FileInfo)
        If groups Is Nothing Then Exit Sub

        Dim buildmodulesRoot As New xml_node("buildmodules")
        For Each group As uiGROUP In groups
            If group.Items Is Nothing Then Continue For
            For Each item As uiGROUP In group.Items
                If item.Tag Is Nothing OrElse Not TypeOf item.Tag Is xml_node Then Continue For
                Dim buildmodule As xml_node = item.Tag
                If buildmodule("connections") Is Nothing OrElse buildmodule("connections").Nodes.Count <= 0 Then Continue For
                Dim connections As xml_node = buildmodule("connections")
                Dim buildmodulesGroup As New xml_node("component")
                buildmodulesGroup("group") = group.Id
                buildmodulesGroup("class") = buildmodule("class")
                ' group and id are what LoadBuildmodulesSettings uses to find the module again.
                buildmodulesGroup("id") = buildmodule("name")

                For Each connection As xml_node In connections.Nodes
                    Select Case connection.Name
                        Case "turret", "shieldgenerator", "missileturret"
                            buildmodulesGroup.Nodes.Add(connection)
                    End Select
                Next
                If buildmodulesGroup.Nodes.Count > 0 Then buildmodulesRoot.Nodes.Add(buildmodulesGroup, buildmodulesGroup("id"))
            Next
        Next
        Dim timer As New Stopwatch
        timer.Start()

        If buildmodulesRoot.Nodes.Count > 0 Then
            Dim filename As String = Nothing
            If Not fi Is Nothing Then filename = fi.FullName
            ' filename is Nothing when no file has been loaded or saved yet.
            If NodeSave(buildmodulesRoot, filename, True, Languages.GetText("{1001,8967}: {1001,2679}").Trim, Nothing, True) Then
                ' On success, the saved path becomes the current settings file shown in the panel
                ' caption, and the shared name is cleared.
                If Not LastNodeSaveFileName Is Nothing Then
                    BuildmoduleSettingsFile = New IO.FileInfo(LastNodeSaveFileName)
                    LastNodeSaveFileName = Nothing
                End If
            End If
        End If
        timer.Stop()
        Call Painting()
    End Sub
    ''' <summary>
    ''' Removes turret, shield generator and missile turret entries from every module, and drops
    ''' connections nodes that end up empty.
    ''' </summary>
    Private Sub RestoreDefaultBuildmodulesSettings(ByVal groups As Collection, Optional ByVal update As Boolean = True)
        If groups Is Nothing Then Exit Sub

        For Each group As uiGROUP In groups
            If group.Items Is Nothing Then Continue For
            For Each item As uiGROUP In group.Items
                If item.Tag Is Nothing OrElse Not TypeOf item.Tag Is xml_node Then Continue For
                Dim buildmodule As xml_node = item.Tag
                ' Keys are collected first and removed afterwards, so the node collection is not
                ' changed while it is being enumerated.
                Dim buttons As New Collection
                Dim connections As xml_node = buildmodule("connections")
                If Not connections Is Nothing AndAlso connections.Nodes.Count > 0 Then
                    '...collect buttons
                    For Each connection As xml_node In connections.Nodes
                        Select Case connection.Name
                            Case "turret", "shieldgenerator", "missileturret"
                                buttons.Add(connection("connection"))
                        End Select
                    Next
                    If buttons.Count > 0 Then
                        '...remove buttons
                        For Each button As String In buttons
                            connections.Nodes.Remove(button)
                        Next
                    End If
                End If
                If Not connections Is Nothing AndAlso connections.Nodes.Count = 0 Then buildmodule.RemoveSubNodes("connections")
            Next
        Next

        ' With update False, the file reference and the repaint are left to the caller, as
        ' LoadBuildmodulesSettings does.
        If update Then
            BuildmoduleSettingsFile = Nothing
            Call Painting()
        End If
    End Sub
    ''' <summary>
    ''' Reads a settings file chosen by the user and replaces the modules' equipment entries with
    ''' its contents; cancelling the dialog or an empty parse changes nothing.
    ''' </summary>
    Private Sub LoadBuildmodulesSettings(ByVal groups As Collection)
        If mGroupsState Is Nothing Then Exit Sub
        Dim settingsFile As IO.FileInfo = SelectSettingsFile()
        If settingsFile Is Nothing Then Exit Sub
        Dim settingsFileContent As String = My.Computer.FileSystem.ReadAllText(settingsFile.FullName)
        Dim rules As New xml_rules("buildmodules")
        ' Parsing collects "component" elements under the "buildmodules" root, and the first
        ' parsed root is used.
        rules.Collector = {"", "component"}
        Dim buildmodulesRoot As xml_node = Nothing
        Dim groupslist As Collection = parse_xml_data(settingsFileContent, rules, Nothing)
        If groupslist Is Nothing OrElse groupslist.Count = 0 Then Exit Sub
        buildmodulesRoot = groupslist(1)
        If buildmodulesRoot Is Nothing Then Exit Sub
        '...Reset ALL
        Call RestoreDefaultBuildmodulesSettings(groups, False)

        For Each n As xml_node In buildmodulesRoot.Nodes
            If n.Nodes.Count = 0 Then Continue For
            Dim groupId As String = n("group")
            If groupId Is Nothing Then Continue For
            Dim buildmoduleId As String = n("id")
            Dim buildmoduleItems As Collection = Nothing

            ' A module is found by the file's group id and module id. Entries that name a group or
            ' module not in the current list are skipped.
            If groups.Contains(groupId) Then
                buildmoduleItems = groups(groupId).Items
            End If
            If buildmoduleItems Is Nothing OrElse Not buildmoduleItems.Contains(buildmoduleId) Then Continue For
            Dim buildmodule As xml_node = buildmoduleItems(buildmoduleId).Tag
            If buildmodule Is Nothing Then Exit Sub
            Dim buildmoduleConnections As xml_node = buildmodule("connections")
            If buildmoduleConnections Is Nothing Then
                buildmoduleConnections = New xml_node("connections")
                buildmodule.Nodes.Add(buildmoduleConnections)
            End If
            For Each connectionGroup As xml_node In n.Nodes
                Dim connectionId As String = connectionGroup("connection")
                ' Entries are keyed by connection id, and an entry from the file replaces an
                ' existing one with the same id.
                If buildmoduleConnections.Nodes.Contains(connectionId) Then buildmoduleConnections.Nodes.Remove(connectionId)
                '...add and clone nodes
                buildmoduleConnections.Nodes.Add(connectionGroup.Clone(True, True), connectionGroup("connection"))
            Next
        Next
        ' Disposed only after its entries have been cloned into the modules.
        Call buildmodulesRoot.Dispose()
        BuildmoduleSettingsFile = settingsFile
        Call Painting()
    End Sub
    ''' <summary>
    ''' Returns the chosen xml file, or Nothing when the dialog is cancelled; the Using block
    ''' disposes the dialog.
    ''' </summary>
    Private Function SelectSettingsFile() As IO.FileInfo
        Dim filename As IO.FileInfo = Nothing
        Using scheme As New OpenFileDialog()
        Dim filter As String = "Xml File|*.xml"
        With scheme
            .Title = Languages.GetText("{1001,8966}: {1001,2679}").Trim
            .CheckFileExists = True
            .Multiselect = False
            .Filter = filter
            .FilterIndex = 1
            .DefaultExt = "xml"
            .RestoreDirectory = True
            If .ShowDialog() = Windows.Forms.DialogResult.OK Then filename = New IO.FileInfo(.FileName)
        End With
        End Using

        Return filename
    End Function
    ''' <summary>
    ''' Fills module slots in one of two modes. Without connectionTags, every turret and shield slot
    ''' of every module gets a random compatible macro of its size. With connectionTags, only slots
    ''' whose tags contain all the given tags change: they get itemMacro, or lose their entry when
    ''' itemMacro is Nothing.
    ''' </summary>
    Private Sub FillBuildmodulesMilitary(ByVal groups As Collection, Optional ByVal connectionTags() As String = Nothing, Optional ByVal itemMacro As String = Nothing)
        If groups Is Nothing Then Exit Sub

        Dim selectedComponent As xml_node = Nothing
        ' An itemMacro that GetMacro cannot resolve ends the whole call without a repaint.
        If Not itemMacro Is Nothing Then
            selectedComponent = GetMacro(itemMacro)
            If selectedComponent Is Nothing Then Exit Sub
        End If

        For Each group As uiGROUP In groups
            If group.Items Is Nothing Then Continue For
            For Each item As uiGROUP In group.Items
                Dim buildmodule As xml_node = item.Tag
                If buildmodule Is Nothing Then Continue For
                '...Scan for project modules
                Dim unusedcomponent As New Collection
                Dim component As xml_node = GetComponentMilitary(buildmodule("component.ref"))
                If component Is Nothing Then Continue For
                For Each n As xml_node In component.Nodes
                    ' Statistics is not a slot group.
                    If n.Name = "statistics" Then Continue For
                    For Each n2 As xml_node In n.Nodes
                        '...connection item
                        If connectionTags Is Nothing Then
                            '...replace macro
                            Dim type As String = Nothing
                            Dim buildmoduletaglist As String = Nothing
                            ' A slot counts as a turret if its tags contain "turret", otherwise as
                            ' a shield if they contain "shield"; other slots are skipped.
                            If n2("tags").Contains("turret") Then
                                type = "turret." & n("type")
                                buildmoduletaglist = n2("tags")
                            ElseIf n2("tags").Contains("shield") Then
                                type = "shield." & n("type")
                                buildmoduletaglist = n2("tags")
                            End If

                            If type Is Nothing Then Continue For

                            Dim complexList As xml_node = Nothing
                            Select Case type.Split(".")(0)
                                Case "turret"
                                    Dim equp As xml_node = CType(X4Builder.Equipment("turrets"), xml_node)
                                    If equp Is Nothing Then Exit Sub
                                    For Each n3 As xml_node In equp.Nodes
                                        If n3.Name = type.Split(".")(1) Then
                                            complexList = n3
                                            Exit For
                                        End If
                                    Next
                                Case "shield"
                                    Dim equp As xml_node = CType(X4Builder.Equipment("shields"), xml_node)
                                    If equp Is Nothing Then Exit Sub
                                    For Each n3 As xml_node In equp.Nodes
                                        If n3.Name = type.Split(".")(1) Then
                                            complexList = n3
                                            Exit For
                                        End If
                                    Next
                                Case Else
                                    Exit Sub
                            End Select

                            If complexList Is Nothing OrElse complexList.Nodes.Count = 0 Then Continue For


                            ' A macro is picked for each slot separately, so slots in one group
                            ' may get different macros.
                            selectedComponent = GetRandomItem(complexList.Nodes, buildmoduletaglist)
                            If selectedComponent Is Nothing Then Continue For
                            Dim newComponent As New xml_node(selectedComponent("class"))
                            newComponent("macro") = selectedComponent("name")
                            newComponent("connection") = n2("connection")
                            ' New entries are staged and applied after the scan, replacing any
                            ' entry already at the same connection id.
                            unusedcomponent.Add(newComponent)
                        Else
                            '...Check tags
                            Dim isTagsCorrect As Boolean = True
                            Dim connectionItemTags As String() = CType(n2("tags"), String())
                            For Each tg As String In connectionTags
                                If Not connectionItemTags.Contains(tg) Then
                                    isTagsCorrect = False
                                    Exit For
                                End If
                            Next
                            If isTagsCorrect = True Then
                                '...tags correct. Add or Remove component
                                If itemMacro Is Nothing Then
                                    '...Remove Macro
                                    Dim connections As xml_node = buildmodule("connections")
                                    If Not connections Is Nothing Then
                                        '...Delete all items connections
                                        If connections.Nodes.Contains(n2("connection")) Then connections.Nodes.Remove(n2("connection"))
                                        If connections.Nodes.Count = 0 Then buildmodule.RemoveSubNodes("connections")
                                    End If
                                Else
                                    '...Add or change
                                    Dim connections As xml_node = buildmodule("connections")
                                    If connections Is Nothing Then
                                        connections = New xml_node("connections")
                                        buildmodule.Nodes.Add(connections)
                                    End If
                                    If connections.Nodes.Contains(n2("connection")) Then
                                        '...connection exist
                                        CType(connections.Nodes(n2("connection")), xml_node)("macro") = selectedComponent("name")
                                    Else
                                        '...connection not exists
                                        Dim itm As New xml_node(selectedComponent("class"))
                                        itm("macro") = selectedComponent("name")
                                        itm("connection") = n2("connection")
                                        connections.Nodes.Add(itm, n2("connection"))
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next
                '...Apply changes
                If unusedcomponent.Count <> 0 Then
                    Dim connections As xml_node = buildmodule("connections")

                    If connections Is Nothing Then
                        connections = New xml_node("connections")
                        buildmodule.Nodes.Add(connections)
                    End If
                    For Each unusedcomponentitem As xml_node In unusedcomponent
                        Dim connectionid As String = unusedcomponentitem("connection")
                        If connections.Nodes.Contains(connectionid) Then connections.Nodes.Remove(connectionid)
                        connections.Nodes.Add(unusedcomponentitem, connectionid)
                    Next
                End If
            Next
        Next

        '...Reload Buildmodules
        Call Painting()
    End Sub
    ''' <summary>
    ''' Picks a random compatible macro from items for the given slot tags. Draws are made with
    ''' replacement and stop after count + 1 tries, so Nothing can come back even when a compatible
    ''' entry exists.
    ''' </summary>
    Private Function GetRandomItem(ByVal items As Collection, ByVal tags As String) As xml_node
        If items Is Nothing Or tags Is Nothing Then Return Nothing

        Dim count As Integer = items.Count

        Dim selectedItem As xml_node = Nothing
        Dim attempt As Integer = 0
        Do
            attempt += 1
            ' Rnd is in [0,1), so Ceiling gives 1 to count, and a draw of exactly 0 is mapped to
            ' 1. Example: a count of 4 and Rnd 0.3 give 1.2, rounded up to 2.
            Dim selectedPosition As Integer = CInt(Math.Ceiling(Rnd() * count))
            If selectedPosition = 0 Then selectedPosition = 1
            Dim _newequipment As xml_node = items(selectedPosition)
            '...Check Collection Filters
            Dim complexitemtags As String = _newequipment("component.tags")
            Dim componentid As String = _newequipment("component.ref")
            If componentid Is Nothing OrElse Not Wares.Contains(componentid) Then Continue Do

            Dim waretags As String = CType(Wares(componentid), xml_node)("tags")
            If Not waretags Is Nothing AndAlso (waretags.Contains("noblueprint") Or waretags.Contains("noplayerblueprint")) Then Continue Do

            ' Unknown wares, blueprint-restricted wares and incompatible components lead to
            ' another draw.
            If Not IsEquipmentCompatible(tags, complexitemtags, "platformcollision component", True) Then Continue Do

            selectedItem = _newequipment
        Loop Until selectedItem IsNot Nothing Or attempt > count
        If selectedItem Is Nothing Then
            Return Nothing
        End If

        Return selectedItem
    End Function
#End Region
#Region "GetBuildModules Groups"
    ''' <summary>
    ''' Rebuilds mGroups from the module list. There is one group per module class, or per
    ''' identification type for production modules whose type is a known group, and each group holds
    ''' the modules that pass the filter mask. Groups with no matching module are left out.
    ''' </summary>
    Private Sub GetBuildmodulesGroups(ByVal source As Collection, Optional mask As String = Nothing)
        If source Is Nothing Then Exit Sub

        ' mGroups is cleared and used as a lookup while building, then cleared again and refilled
        ' in sorted order.
        If mGroups Is Nothing Then mGroups = New Collection
        mGroups.Clear()

        Dim groupstate As Boolean = False

        '...load all rootgroup items
        Dim oneLevelItems As New SortedList(Of String, xml_node)
        For Each item As xml_node In source
            '--------------hide wrong
            If item("hidden") = True Then Continue For
            Dim tag As String = item("name")
            ' With the global name sort, the key starts with the translated name, which for
            ' production modules is the name of their first product; otherwise the key is the
            ' internal name. The internal name stays in the key so that two modules with the same
            ' translated name do not clash, because SortedList.Add throws on a duplicate key.
            If uiSORT_METHOD = uiSortMethods.Name Then
                If item("class") = "production" Then
                    Dim finalwares As xml_node = GetFabricWares(item)(1)
                    tag = Languages.GetText(finalwares("name")) & "_" & item("name")
                Else
                    tag = Languages.GetText(item("properties.identification.name")) & "_" & item("name")
                End If
            End If

            oneLevelItems.Add(tag, item)
        Next

        Dim groupsList As New SortedList(Of String, uiGROUP)
        For Each o As KeyValuePair(Of String, xml_node) In oneLevelItems
            Dim item As xml_node = o.Value
            Dim itemClass As String = item("class")
            Dim identificationType As String = item("properties.identification.type")
            If item("class") = "production" And Not identificationType Is Nothing Then
                If ComplexDefaults("modules")("groups").Nodes.Contains(identificationType) Then itemClass = identificationType
            End If

            ' Class groups default to collapsed unless a state was saved for them.
            groupstate = True
            If mGroupsState.Contains(itemClass) Then groupstate = CBool(mGroupsState(itemClass).state)
            '...Set Group Entry
            Call SetGroup(itemClass, groupstate, True)
            Dim g As uiGROUP = mGroups(itemClass)

            g.Tag = ComplexDefaults("modules")("groups").Nodes(itemClass)("name")

            ' Groups sort by their configured index text, then by translated name.
            Dim groupindex As String = ComplexDefaults("modules")("groups").Nodes(itemClass)("index") & "_" & Languages.GetText(g.Tag)

            Dim id As String = item("name")
            Dim name As String = Languages.GetText(item("properties.identification.name"))

            '...Check FilterMask
            If CheckFilterMask(mask, item, name) Then
                groupstate = True
                ' Module entries also default to collapsed unless a state was saved for them.
                If mGroupsState.Contains(id) Then groupstate = CBool(mGroupsState(id).state)
                Dim gi As New uiGROUP(id, groupstate, item)
                g.Items.Add(gi, id)
                ' A group enters the sorted list the first time it receives a matching module.
                If Not groupsList.ContainsKey(groupindex) And g.Items.Count <> 0 Then
                    groupsList.Add(groupindex, g)
                End If
            End If

        Next

        '...add all groups to collection
        mGroups.Clear()
        ' The final order follows groupsList, not the order of the module list.
        For Each group As KeyValuePair(Of String, uiGROUP) In groupsList
            Dim g As uiGROUP = group.Value
            mGroups.Add(g, g.Id)
        Next
    End Sub
#End Region
End Class
