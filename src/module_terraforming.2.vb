' Loads the terraforming library into one shared node tree, builds a grouped, filtered and sorted
' view of its projects, and draws that view as a scrollable list with collapsible group captions.
' load_Terraforming has to run first, because GetTerraformingList, the Project setter and painting
' all index Terraforming directly. page_TerraformingList keeps a filter mask and a per-group state
' collection. Whenever the filter or the data changes, it asks GetTerraformingList for a fresh
' collection. It then paints that collection through an off-screen buffer and records tracked
' items, so hover, click and tooltip handling can map screen areas back to groups and projects.
Imports System.Windows.Forms.ComboBox
Imports System.Windows.Forms.ComboBox.ObjectCollection
Imports System.Linq

Module module_terraforming

#Region "Declarations methods & variables"

    ''' <summary>
    ''' Shared root of the parsed library; it is set to Nothing when loading throws, and code that
    ''' then indexes it fails.
    ''' </summary>
    Public Terraforming As xml_node = Nothing

    ''' <summary>
    ''' Parses the library file, keeps element (1) of the parse result as the root, then merges
    ''' extension diffs into the stats and projects collections, matched by "id". Any exception
    ''' leaves Terraforming as Nothing. The function returns True in both cases, so callers must
    ''' check Terraforming to tell whether loading succeeded.
    ''' </summary>
    Function load_Terraforming()
        Try
            Dim rules = New xml_rules("terraforming")
            ' Dotted element paths handed to the parser with the rules; each project sub-list
            ' (conditions, effects, resources, deliveries and so on) is listed on its own under
            ' projects.project.
            rules.Collector = New String() {"",
                                            "stats",
                                            "stats.stat",
                                            "projectgroups",
                                            "projects",
                                            "projects.project.conditions",
                                            "projects.project.effects",
                                            "projects.project.resources",
                                            "projects.project.deliveries",
                                            "projects.project.sideeffects",
                                            "projects.project.removedprojects",
                                            "projects.project.blockedprojects",
                                            "projects.project.rebates"}
            ' If the parse result does not hold an xml_node at index 1, DirectCast throws and the
            ' Catch clears Terraforming.
            Terraforming = DirectCast(parse_xml_data(data_GetData(data_Files("libraries\terraforming")), rules, Nothing)(1), xml_node)
            ' The path list here is relative to the stats collection, and "id" is the key used to
            ' match extension entries to existing stats.
            Extensions_Add_Diffs(Terraforming("stats").Nodes,
                                 "/terraforming/stats",
                                 "libraries\terraforming",
                                 New String() {"",
                                     "stats",
                                     "stats.stat",
                                     "stat"},
                                 True, False, "id")
            ' Same merge for projects; paths are relative to a single project element.
            Extensions_Add_Diffs(Terraforming("projects").Nodes,
                                 "/terraforming/projects",
                                 "libraries\terraforming",
                                 New String() {"",
                                     "project.conditions",
                                     "project.effects",
                                     "project.resources",
                                     "project.deliveries",
                                     "project.sideeffects",
                                     "project.removedprojects",
                                     "project.blockedprojects",
                                     "project.rebates"},
                                 True, False, "id")
        Catch ex As Exception
            Terraforming = Nothing
        End Try
        Return True
    End Function

#End Region


    ''' <summary>
    ''' Builds one uiGROUP per project group, filled with that group's projects that pass
    ''' CheckFilterMask. Groups and projects are ordered by id, or by localized name when sorting by
    ''' names. Groups left with no items are dropped, and Nothing is returned when none remain. An
    ''' empty mask becomes Nothing, and a non-empty mask is lowercased before matching.
    ''' </summary>
    Function GetTerraformingList(Optional ByVal mask As String = Nothing, Optional ByVal mGroupsState As Collection = Nothing) As Collection
        Dim sw = New Stopwatch
        sw.Start()

        Dim findList = New Collection
        Dim groups As Collection = Terraforming("projectgroups").Nodes
        Dim projects As Collection = Terraforming("projects").Nodes
        If (Not mask Is Nothing) AndAlso (mask.Length = 0) Then mask = Nothing
        If Not mask Is Nothing Then mask = mask.ToLower
        Dim tmp = New SortedList(Of String, uiGROUP)
        For Each group As xml_node In groups
            Dim groupId = CStr(group("id"))

            Dim groupState = True
            ' A group defaults to State True; a saved entry in mGroupsState keyed by the group id
            ' overrides that default.
            If (Not mGroupsState Is Nothing) AndAlso (mGroupsState.Contains(groupId)) Then groupState = mGroupsState.Item(groupId).state

            Dim newGroup = New uiGROUP(groupId, groupState, group, Nothing)
            Dim prjList = New SortedList(Of String, xml_node)
            For Each project As xml_node In projects
                ' Every project is scanned once per group, so the cost grows as groups times
                ' projects.
                If project("group") = groupId Then
                    Dim id = CStr(project("id"))
                    ' The name sort key is localized name, "_", id; for example "Alpha" and "p1"
                    ' give "Alpha_p1". The id suffix keeps keys distinct when names repeat,
                    ' because SortedList.Add throws on a duplicate key.
                    If uiSORT_METHOD = uiSORT_BY_NAMES Then id = Languages.GetText(project("name")) & "_" & id
                    prjList.Add(id, project)
                End If
            Next
            For Each project In prjList
                Dim prj = project.Value
                ' Projects are added in SortedList order, so the group's items come out already
                ' sorted.
                If CheckFilterMask(mask, prj, Languages.GetText(prj("name"))) Then newGroup.Items.Add(prj, prj("id"))
            Next

            ' The group sort key is built the same way, but only after the group has been filled.
            ' Items were added with the plain id.
            If uiSORT_METHOD = uiSORT_BY_NAMES Then groupId = Languages.GetText(group("name")) & "_" & group("id")
            tmp.Add(groupId, newGroup)
        Next
        For Each group_data In tmp
            Dim group = group_data.Value
            ' Keyed by the plain group id, in sorted order, so the later paint order follows the
            ' sort.
            If group.Items.Count > 0 Then findList.Add(group, group.Id, , )
        Next
        ' Callers receive Nothing instead of an empty collection; Painting tests for Nothing.
        If findList.Count = 0 Then findList = Nothing

        sw.Stop()
        Return findList
    End Function

End Module

    ''' <summary>
    ''' Owner-drawn terraforming project list. It reacts to container mouse and paint events, to the
    ''' scroll bar and to the filter box, and redraws from the collection in mGroups.
    ''' </summary>
    Public Class page_TerraformingList
        Inherits ui_Page_Template

        Private mProject As xml_node = Nothing
        Private mFilterMask As String = Nothing

        ''' <summary>
        ''' Each of the three controls may be Nothing, and its wiring is then skipped. Colors fall
        ''' back to black on white unless a container provides its own. The scroll range is reset to
        ''' zero until the first paint calls UpdateScroll.
        ''' </summary>
        Sub New(ByVal containerPanel As Panel, ByVal scrollBar As myVScrollBar, ByVal filterBox As TextBox)
            Me.Container = containerPanel
            Me.Scroll = scrollBar
            Me.Filter = filterBox

            mForeColor = Color.Black
            mBackColor = Color.White
            If Not Container Is Nothing Then
                mForeColor = Container.ForeColor
                mBackColor = Container.BackColor
                AddHandler Container.Paint, AddressOf Paint
                AddHandler Container.MouseMove, AddressOf MouseMove
                AddHandler Container.MouseLeave, AddressOf MouseLeave
                AddHandler Container.MouseWheel, AddressOf MouseWheel
                AddHandler Container.MouseClick, AddressOf MouseClick
            End If
            If Not Scroll Is Nothing Then
                scrollBar.Value = 0
                scrollBar.Maximum = 0
                scrollBar.Minimum = 0
                AddHandler Scroll.ValueChanged, New myVScrollBar.ValueChangedEventHandler(AddressOf Scrolling)
                AddHandler Scroll.Scrolling, New myVScrollBar.ScrollingEventHandler(AddressOf Scrolling)
            End If
            If Not Filter Is Nothing Then
                Filter.Text = ""
                AddHandler Filter.TextChanged, AddressOf FilterChanged
            End If

            ' Starts empty, so every group first uses the default State True.
            mGroupsState = New Collection
            mEventEnabled = True
        End Sub

        ''' <summary>
        ''' Rebuilds the list with the current mask and group states, then repaints.
        ''' </summary>
        Public Sub Update()
            mGroups = GetTerraformingList(mFilterMask, mGroupsState)
            Painting()
        End Sub

#Region "Implements filter for page"

        ''' <summary>
        ''' Expects a non-null mask; an empty one means no filter. While a filter is active, each
        ''' group's State is saved once into RestoreToState and then set to False. Clearing the
        ''' filter restores it. Example: State True, type "a" gives Restore True and State False.
        ''' Typing "ab" keeps Restore True. Clearing gives State True and Restore Nothing.
        ''' </summary>
        Protected Overrides Sub Filtering(ByVal mask As String)
            If mask.Length = 0 Then mask = Nothing
            mFilterMask = mask
            If mask Is Nothing Then
                For Each group As GroupState In mGroupsState
                    If Not group.RestoreToState Is Nothing Then
                        group.State = group.RestoreToState
                        group.RestoreToState = Nothing
                    End If
                Next
            Else
                For Each group As GroupState In mGroupsState
                    If group.RestoreToState Is Nothing Then group.RestoreToState = group.State
                    group.State = False
                Next
            End If
            mGroups = GetTerraformingList(mFilterMask, mGroupsState)
            Painting()
        End Sub

#End Region

        ''' <summary>
        ''' Accepts either a project node or a project id string; a string is looked up among the
        ''' loaded projects. It repaints only when the id differs from the current selection.
        ''' </summary>
        Public Property Project As Object
            Get
                Return mProject
            End Get
            Set(ByVal value As Object)
                mEventEnabled = True
                If TypeOf value Is String Then value = Terraforming("projects").Nodes(value)
                If (mProject Is Nothing) OrElse (Not mProject("id") = value("id")) Then
                    mProject = value
                    Painting()
                End If
            End Set
        End Property


#Region "Implements user draw methods"

        ''' <summary>
        ''' Starts y at the top padding minus the scroll offset: padding 4 with scroll 100 gives ay
        ''' = -96. Each Paint_* call advances ay by reference, so its final value marks the content
        ''' bottom passed to UpdateScroll. Tracked items are reset before drawing. If the buffer
        ''' cannot be allocated, nothing is drawn.
        ''' </summary>
        Protected Overrides Sub Painting()
            If Container Is Nothing Then Return
            Dim dy As Long = 0
            If Not Scroll Is Nothing Then dy = Scroll.Value
            Dim ay As Integer = CInt(Container.Padding.Top - dy)
            Dim ax As Integer = Container.Padding.Left
            InitTrackedItems()
            Dim buffered As BufferedGraphics
            Dim gfx As Graphics
            Dim containerGfx As Graphics = Nothing
            Try
                containerGfx = Container.CreateGraphics
                buffered = BufferedGraphicsManager.Current.Allocate(containerGfx, Container.DisplayRectangle)
                gfx = buffered.Graphics
            Catch ex As Exception
                If Not containerGfx Is Nothing Then containerGfx.Dispose()
                Return
            End Try
            Dim linePen As New Pen(Color.LightGray, 1)
            gfx.Clear(mBackColor)
            If Not mGroups Is Nothing Then
                For Each group In mGroups
                    If TypeOf group Is uiGROUP Then
                        ' A group with no tag is neither drawn nor counted in height.
                        If group.tag Is Nothing Then Continue For
                        Paint_Group(gfx, ax, ay, group)
                    ElseIf TypeOf group Is xml_node Then
                        Paint_Project(gfx, ax, ay, group, Nothing)
                    End If
                Next
            End If
            buffered.Render(containerGfx)
            linePen.Dispose()
            gfx.Dispose()
            buffered.Dispose()
            containerGfx.Dispose()
            ' The scroll bar is recalculated only while events are enabled.
            If Not mEventEnabled Then Return
            UpdateScroll(dy, ay)
        End Sub

        ''' <summary>
        ''' Registers the group, then draws its caption only if the row intersects the visible clip.
        ''' Off-screen rows still advance dy, so positions and total height stay correct. Expanded
        ''' children are indented by one cell height, and nested groups recurse.
        ''' </summary>
        Private Sub Paint_Group(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal group As uiGROUP)
            Dim tris As uiTRACKED_ITEM() = Nothing
            Dim rec = uiGetRectangle(dx, dy, 1, uiSIZE_GROUP_HEIGHT)
            SetGroup(group.Tag.Name, group.Collapsed, False)
            If RectangleF.Intersect(g.VisibleClipBounds, rec).IsEmpty Then GoTo skip_draw_group
            rec.Width = g.VisibleClipBounds.Width - dx - 5
            Dim caption = Languages.GetText(group.Tag("name")).Trim & " (" & group.Items.Count & ")"
            tris = uiDraw_GroupCaption(True, caption, Nothing, group.Collapsed, g, rec, uiF_BOLD, mGroupBackColor, mForeColor, False, True,
                                       Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            ' The caption hit area carries the group so a click can find it; the second item is
            ' tracked only when it has tip text, with a non-zero length read as True.
            tris(0).Tag = group
            mTrackedItems.Add(tris(0))
            If tris(1).Tip.Length Then
                tris(1).ToolTip = New ToolTip
                mTrackedItems.Add(tris(1))
            End If
skip_draw_group:
            dy += uiSIZE_GROUP_HEIGHT
            ' Resets row alternation so each group's first child is drawn as an odd row.
            mNextItemIsOdd = True
            If (g Is Nothing) Or ((Not group.Collapsed) And (group.Items.Count <> 0)) Then
                For Each subItem In group.Items
                    If TypeOf subItem Is uiGROUP Then
                        Paint_Group(g, dx + uiSIZE_CELL_HEIGHT, dy, subItem)
                    ElseIf TypeOf subItem Is xml_node Then
                        Paint_Project(g, dx + uiSIZE_CELL_HEIGHT, dy, subItem, group.Id)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Records the search target's position before the visibility test, so a project outside
        ''' the view can still be found and scrolled to. The row is marked selected when its id
        ''' equals the current Project.
        ''' </summary>
        Private Sub Paint_Project(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal project As xml_node, ByVal groupId As String)
            Dim rec = uiGetRectangle(dx, dy, 1, uiSIZE_GROUP_HEIGHT)
            If (Not mItemForSearch Is Nothing) AndAlso (mItemForSearch.Id = project("id")) Then
                mItemForSearch.Position = dy
                mItemForSearch.Founded = True
            End If
            If RectangleF.Intersect(g.VisibleClipBounds, rec).IsEmpty Then GoTo skip_draw_item

            Dim backColor = mBackColor
            If Not mNextItemIsOdd Then backColor = mEvenBackColor
            rec.Width = g.VisibleClipBounds.Width - dx - 5
            Dim selected = False
            Dim colums_data As uiGROUP_COLUMN() = Nothing
            If (Not mProject Is Nothing) AndAlso (mProject("id") = project("id")) Then selected = True
            Dim tris = uiDraw_GroupItem(CBool(True), Languages.GetText(project("name")), colums_data, g, rec, uiF_NORMAL, backColor, mForeColor,
                                        False, False, False, selected, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
            ' Text items become Ware items tagged with the project, group columns are tracked only
            ' when they carry a tip, and check boxes are tagged with the project and given the tip
            ' "enabled".
            For Each tri In tris
                Select Case tri.Style
                    Case uiSTYLES_TRACKED_ITEM.Text
                        tri.Selected = selected
                        tri.Tag = project
                        tri.Style = uiSTYLES_TRACKED_ITEM.Ware
                        If tri.Tip.Length Then
                            tri.ToolTip = New ToolTip
                            mTrackedItems.Add(tri)
                        Else
                            mTrackedItems.Add(tri)
                        End If
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        If tri.Tip.Length Then
                            tri.ToolTip = New ToolTip
                            mTrackedItems.Add(tri)
                        End If
                    Case uiSTYLES_TRACKED_ITEM.CheckBox
                        tri.Tag = project
                        tri.Tip = "enabled"
                        mTrackedItems.Add(tri)
                End Select
            Next

skip_draw_item:
            ' Advances by the row height whether or not the row was drawn, and flips odd/even for
            ' the next sibling.
            dy += rec.Height
            mNextItemIsOdd = Not mNextItemIsOdd
        End Sub

#End Region

    End Class
