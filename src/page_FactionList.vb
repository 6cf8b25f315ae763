Imports X4Builder.ui_draw
Imports X4Builder.ui_Page_Template
Imports X4Builder.x4Globals
Imports System.Math
Imports System.Drawing.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Builds and paints a scrollable list of factions: one group per race holding the factions whose
''' primaryrace matches it, factions with no race placed ahead of those groups, and an optional
''' alliances group. GetFactionGroups rebuilds mGroups from the faction data, the filter mask and
''' the saved expand states in mGroupsState. Painting then walks mGroups from top to bottom, passing
''' one vertical cursor ByRef through Paint_Group, Paint_Faction and Paint_Coalition. Only rows
''' inside the visible clip are drawn and recorded as tracked items for the mouse handlers.
''' SetSelection clears the filter, expands the group that holds the target, paints once to learn
''' the row's offset, then scrolls so that row sits in the middle.
''' </summary>
Public Class page_FactionList : Inherits ui_Page_Template

    'Implements All (required) members are:
    ' ----------------------------
    'End Sub New(XPanel As Panel, XScroll As myVScrollBar, XFilter As TextBox)
    ' ----------------------------
    'Public Property Complex() As xml_node
    ' ----------------------------
    'Public Sub GetFactionGroups(source As Collection, Optional mask As String = Nothing)

    Private mFaction As xml_node
    ''' <summary>
    ''' Selected alliance; the Faction and Coalition setters clear each other, so at most one of the
    ''' two is set through them.
    ''' </summary>
    Private mCoalition As xml_node
    ''' <summary>
    ''' Data set read only by the Complex setter, which takes from it the player's coalition id.
    ''' </summary>
    Private mComplex As xml_node
    ''' <summary>
    ''' Last filter applied, kept so that Update rebuilds with the same mask.
    ''' </summary>
    Private mFilterMask As String = Nothing
    '\_____________________________________________________________Initialization__________________________________________________________________
    '
    Public Sub New(XPanel As Panel, XScroll As myVScrollBar, XFilter As TextBox)
        ' These controls are stored in the base-class properties that Painting, SetSelection and
        ' Filtering read.
        Container = XPanel
        Scroll = XScroll
        Filter = XFilter

        ' Fallback colours, used when no panel is given.
        mForeColor = Color.Black
        mBackColor = Color.White
        If Container IsNot Nothing Then
            mForeColor = Container.ForeColor
            mBackColor = Container.BackColor
            ' All drawing and mouse input for the list go through the panel's events.
            AddHandler Container.Paint, AddressOf Paint
            AddHandler Container.MouseMove, AddressOf MouseMove
            AddHandler Container.MouseLeave, AddressOf MouseLeave
            AddHandler Container.MouseWheel, AddressOf MouseWheel
            AddHandler Container.MouseClick, AddressOf MouseClick
        End If

        If Scroll IsNot Nothing Then
            ' Range starts at zero; each paint passes its content end to UpdateScroll.
            XScroll.Value = 0
            XScroll.Maximum = 0
            XScroll.Minimum = 0

            AddHandler Scroll.ValueChanged, AddressOf Scrolling
            AddHandler Scroll.Scrolling, AddressOf Scrolling
        End If

        If Filter IsNot Nothing Then
            ' The text is cleared before the handler is attached, so building the page raises no
            ' FilterChanged.
            XFilter.Text = ""
            AddHandler Filter.TextChanged, AddressOf FilterChanged
        End If

        ' Must exist before GetFactionGroups, which looks up saved group states in it.
        mGroupsState = New Collection

        ' First build is unfiltered.
        GetFactionGroups(Factions)
        ' Set only after the first build, because Painting calls UpdateScroll only while this flag
        ' is True.
        mEventEnabled = True
    End Sub
    '\________________________________________________________________________________________________________________________________________
    '
    '\_____________________________________________________________Properties_______________________________________________________________________
    '
    Public Property Faction As xml_node
        Get
            Return mFaction
        End Get
        Set(value As xml_node)
            mEventEnabled = True
            ' Picking the same id again does nothing, so there is no repaint; a new faction clears
            ' any selected alliance.
            If mFaction Is Nothing OrElse Not mFaction.Item("id") = value.Item("id") Then
                mFaction = value
                mCoalition = Nothing
                Painting()
            End If
        End Set
    End Property
    Public Property Coalition As xml_node
        Get
            Return mCoalition
        End Get
        Set(value As xml_node)
            mEventEnabled = True
            ' Same rule as Faction: repaint only when the id changes, and a new alliance clears
            ' the selected faction.
            If mCoalition Is Nothing OrElse Not mCoalition.Item("id") = value.Item("id") Then
                mCoalition = value
                mFaction = Nothing
                Painting()
            End If
        End Set
    End Property
    Public Property Complex As xml_node
        Get
            Return mComplex
        End Get
        Set(value As xml_node)
            Dim XData As xml_node
            mComplex = value
            ' Reset first, so it stays Nothing when the data has no player faction or that faction
            ' has no coalition.
            mPlayerCoalition = Nothing
            If Not mComplex Is Nothing AndAlso Not mComplex.Item("universe.factions") Is Nothing Then
                For Each XData In mComplex.Item("universe.factions").Nodes()
                    If XData.Item("id") = "player" Then
                        If XData.Item("coalition") Is Nothing Then Exit For
                        mPlayerCoalition = XData.Item("coalition")
                        ' Stops at the first faction with id "player" that has a coalition.
                        Exit Property
                    End If
                Next
            End If
        End Set
    End Property

    '\________________________________________________________________________________________________________________________________________
    '
    '\______________________________________________________________Events__________________________________________________________________________
    '
    Protected Overrides Sub Painting()
        If Container Is Nothing Then Exit Sub

        ' Calls made from another thread are marshalled onto the panel's UI thread and run this
        ' same method there.
        If Container.InvokeRequired Then
            Dim LocalDelegate As New PaintDelegate(AddressOf Painting)
            Container.Invoke(LocalDelegate)
        Else
            Dim XScrollPos As Int64 = 0
            If Not Scroll Is Nothing Then
                XScrollPos = Scroll.Value
            End If
            ' dy is the vertical cursor: top padding minus scroll position. With padding 4 and
            ' scroll 100 it starts at -96, so rows above the viewport land at negative y and fail
            ' the clip test.
            Dim dy As Int32 = Container.Padding.Top - XScrollPos
            Dim dx As Int32 = Container.Padding.Left
            Dim MyBufferGraphics As BufferedGraphics
            Dim MyGraphics As Graphics
            Dim XTargetGraphics As Graphics = Nothing
            Dim XPen As Pen
            '
            InitTrackedItems()
            '
            Try
                ' If the buffer cannot be allocated, for example because the panel has no handle
                ' yet, nothing is drawn.
                XTargetGraphics = Container.CreateGraphics()
                MyBufferGraphics = BufferedGraphicsManager.Current.Allocate(XTargetGraphics, Container.DisplayRectangle)
                MyGraphics = MyBufferGraphics.Graphics
            Catch ex As Exception
                If XTargetGraphics IsNot Nothing Then XTargetGraphics.Dispose()
                Exit Sub
            End Try
            '
            XPen = New Pen(Color.LightGray, 1)
            '
            MyGraphics.Clear(mBackColor)
            '\___________________________________________________________
            '
            If Not mGroups Is Nothing Then
                ' Top-level entries are either groups or race-less faction nodes; the group with
                ' id "coalitions" has its own painter.
                For Each EnumerationItem In mGroups
                    If TypeOf EnumerationItem Is uiGROUP Then
                        If EnumerationItem.Id = "coalitions" Then
                            Paint_Coalition(MyGraphics, dx, dy, EnumerationItem)
                        Else
                            Paint_Group(MyGraphics, dx, dy, EnumerationItem)
                        End If
                    ElseIf TypeOf EnumerationItem Is xml_node Then
                        Paint_Faction(MyGraphics, dx, dy, EnumerationItem)
                    End If
                Next
            End If
            '
            Using XRenderGraphics As Graphics = Container.CreateGraphics()
                MyBufferGraphics.Render(XRenderGraphics)
            End Using
            XPen.Dispose()
            MyGraphics.Dispose()
            MyBufferGraphics.Dispose()
            XTargetGraphics.Dispose()
            '\___________________________________________________________
            '
            If mEventEnabled Then UpdateScroll(XScrollPos, dy)
        End If
    End Sub
    '\________________________________________________________________________________________________________________________________________
    '
    Private Sub Paint_Group(g As Graphics, dx As Int32, ByRef dy As Int32, group As uiGROUP)
        ' dy is ByRef, so every painter moves the one shared cursor that the next row starts from.
        Dim GroupRectangle As Rectangle = uiGetRectangle(dx, dy, 1, uiSIZE_GROUP_HEIGHT)
        '\___________________________________________________________
        '
        If Not RectangleF.Intersect(g.VisibleClipBounds, GroupRectangle).IsEmpty Then
            '\___________________________________________________________
            '
            GroupRectangle.Width = g.VisibleClipBounds.Width - dx - 5
            ' The count shows how many items the group holds after filtering.
            Dim XTitle As String = Languages.GetText(group.Tag("name")) & " (" & CStr(group.Items.Count) & ")"
            ' The collapser is tagged with its group so a click can find which group to toggle.
            Dim XTrackedItems() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, XTitle, Nothing, group.Collapsed, g, GroupRectangle, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim XTrackedItem As uiTRACKED_ITEM
            For Each XTrackedItem In XTrackedItems
                Select Case XTrackedItem.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        XTrackedItem.Tag = group
                        mTrackedItems.Add(XTrackedItem)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        ' Caption text and columns are tracked only when they carry a tooltip.
                        If XTrackedItem.Tip.Length = 0 Then Continue For
                        XTrackedItem.ToolTip = New ToolTip
                        mTrackedItems.Add(XTrackedItem)
                End Select
            Next
        End If
        ' Height is added even when the row is off screen, so the rows below keep correct offsets.
        dy = dy + uiSIZE_GROUP_HEIGHT
        '\___________________________________________________________
        '
        If g Is Nothing Or Not group.Collapsed And Not group.Items.Count = 0 Then

            For Each EnumerationItem In group.Items
                If TypeOf EnumerationItem Is uiGROUP Then
                    ' Nested groups recurse with the same cursor.
                    Paint_Group(g, dx + uiSIZE_CELL_HEIGHT, dy, EnumerationItem)
                ElseIf TypeOf EnumerationItem Is xml_node Then
                    Paint_Faction(g, dx + uiSIZE_CELL_HEIGHT, dy, EnumerationItem)
                End If
            Next
        End If
    End Sub
    '
    Private Sub Paint_Faction(g As Graphics, dx As Int32, ByRef dy As Int32, faction As xml_node)
        Dim GroupRectangle As Rectangle = uiGetRectangle(dx, dy, 1, uiSIZE_GROUP_HEIGHT)
        '\___________________________________________________________
        '
        If Not mItemForSearch Is Nothing AndAlso mItemForSearch.Id = faction.Item("id") Then
            mItemForSearch.Position = dy + If(Scroll Is Nothing, 0, Scroll.Value)
            mItemForSearch.Founded = True
        End If
        '\___________________________________________________________
        '
        If Not RectangleF.Intersect(g.VisibleClipBounds, GroupRectangle).IsEmpty Then
            '\___________________________________________________________
            '
            Dim XIsSelected As Boolean = False
            '
            GroupRectangle.Width = g.VisibleClipBounds.Width - dx - 5
            ' Selection is matched by id, not by node reference.
            If Not mFaction Is Nothing AndAlso mFaction.Item("id") = faction.Item("id") Then XIsSelected = True
            Dim XTitle As String = GetFactionName(faction.Item("id"), Nothing)
            Dim XTextColor As Color = uiGetFactionColor(faction.Item("id"), True)
            '
            Dim XFont As Font = uiF_NORMAL
            ' The player's own faction is shown in bold.
            If faction.Item("id") = "player" Then XFont = uiF_BOLD
            Dim XTrackedItems() As uiTRACKED_ITEM = uiDraw_GroupItem(True, XTitle, Nothing, g, GroupRectangle, XFont, mBackColor, XTextColor, False, False, False, XIsSelected, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
            Dim XTrackedItem As uiTRACKED_ITEM
            For Each XTrackedItem In XTrackedItems
                Select Case XTrackedItem.Style
                    Case uiSTYLES_TRACKED_ITEM.Text
                        XTrackedItem.Selected = XIsSelected
                        XTrackedItem.Tag = faction
                        ' Retyped from Text to Faction, so the click handling can tell a faction
                        ' row apart from group caption text.
                        XTrackedItem.Style = uiSTYLES_TRACKED_ITEM.Faction
                        If Not XTrackedItem.Tip.Length = 0 Then XTrackedItem.ToolTip = New ToolTip
                        mTrackedItems.Add(XTrackedItem)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        If XTrackedItem.Tip.Length = 0 Then Continue For
                        XTrackedItem.ToolTip = New ToolTip
                        mTrackedItems.Add(XTrackedItem)
                    Case uiSTYLES_TRACKED_ITEM.CheckBox
                        XTrackedItem.Tag = faction
                        ' A checkbox is tracked with the fixed tip "enabled" and the faction as
                        ' its tag.
                        XTrackedItem.Tip = "enabled"
                        mTrackedItems.Add(XTrackedItem)
                End Select

            Next

        End If
        ' The row's height equals uiSIZE_GROUP_HEIGHT, because the rectangle was built with that
        ' height.
        dy = dy + GroupRectangle.Height
    End Sub
    '
    Private Sub Paint_Coalition(g As Graphics, dx As Int32, ByRef dy As Int32, Group As uiGROUP)
        Dim GroupRectangle As Rectangle = uiGetRectangle(dx, dy, 1, uiSIZE_GROUP_HEIGHT)
        '\___________________________________________________________
        '
        If Not RectangleF.Intersect(g.VisibleClipBounds, GroupRectangle).IsEmpty Then
            '\___________________________________________________________
            '
            GroupRectangle.Width = g.VisibleClipBounds.Width - dx - 5
            ' The count covers every alliance, since alliances are not filtered.
            Dim XTitle As String = Languages.GetText("{1001,11803}") & " (" & CStr(Coalitions.Count) & ")"
            Dim XTrackedItems() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, XTitle, Nothing, Group.Collapsed, g, GroupRectangle, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim XTrackedItem As uiTRACKED_ITEM
            For Each XTrackedItem In XTrackedItems
                Select Case XTrackedItem.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        XTrackedItem.Tag = Group
                        mTrackedItems.Add(XTrackedItem)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        If XTrackedItem.Tip.Length = 0 Then Continue For
                        XTrackedItem.ToolTip = New ToolTip
                        mTrackedItems.Add(XTrackedItem)
                End Select
            Next
        End If
        dy = dy + uiSIZE_GROUP_HEIGHT
        ' Alliance rows are indented one cell height under the caption.
        dx = dx + uiSIZE_CELL_HEIGHT
        '\___________________________________________________________
        '
        If Not Group.Collapsed Then
            For Each EnumerationItem In Coalitions
                GroupRectangle = uiGetRectangle(dx, dy, 1, uiSIZE_GROUP_HEIGHT)
                ' Off-screen alliance rows skip all drawing but still move the cursor.
                If RectangleF.Intersect(g.VisibleClipBounds, GroupRectangle).IsEmpty Then
                    dy = dy + uiSIZE_GROUP_HEIGHT
                    Continue For
                End If
                '\___________________________________________________________
                '
                Dim XIsSelected As Boolean = False
                Dim XBackColor As Color = mBackColor
                '
                If Not mCoalition Is Nothing AndAlso mCoalition.Item("id") = EnumerationItem.Item("id") Then XIsSelected = True
                GroupRectangle.Width = g.VisibleClipBounds.Width - dx - 5

                Dim XTitle As String = Languages.GetText(EnumerationItem.Item("name"))
                ' The player's own alliance gets a suffix added to its name.
                If XTitle Is Nothing Then XTitle = EnumerationItem.Item("id")
                If Not mPlayerCoalition Is Nothing AndAlso mPlayerCoalition = EnumerationItem.Item("id") Then XTitle = XTitle & " (" & Languages.GetText("{20203,101}") & ")"
                ' The colour depends on how this alliance relates to the player's coalition.
                Dim XTextColor As Color = uiGetCoalitionColor(EnumerationItem.Item("id"), mPlayerCoalition)
                '
                Dim XTrackedItems() As uiTRACKED_ITEM = uiDraw_GroupItem(True, XTitle, Nothing, g, GroupRectangle, uiF_NORMAL, XBackColor, XTextColor, False, False, False, XIsSelected, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                Dim XTrackedItem As uiTRACKED_ITEM
                For Each XTrackedItem In XTrackedItems
                    Select Case XTrackedItem.Style
                        Case uiSTYLES_TRACKED_ITEM.Text
                            XTrackedItem.Selected = XIsSelected
                            XTrackedItem.Tag = EnumerationItem
                            ' Retyped so a click on this row is handled as picking an alliance.
                            XTrackedItem.Style = uiSTYLES_TRACKED_ITEM.Coalition
                            If Not XTrackedItem.Tip.Length = 0 Then XTrackedItem.ToolTip = New ToolTip
                            mTrackedItems.Add(XTrackedItem)
                    End Select
                Next
                '
                dy = dy + uiSIZE_GROUP_HEIGHT
            Next
        End If
    End Sub
    '\________________________________________________________________________________________________________________________________________
    '
    '\_____________________________________________________________Methods__________________________________________________________________________
    '
    Public Sub SetSelection(factionId As String)
        ' Clearing the filter raises TextChanged, which goes to FilterChanged from the
        ' constructor; with no filter box, the groups are rebuilt directly.
        If Not Filter Is Nothing Then
            Filter.Text = ""
        Else
            GetFactionGroups(Factions)
        End If
        '\___________________________________________________________
        '
        If Not mGroups Is Nothing And Not Scroll Is Nothing Then
            Dim XFounded As Boolean = False
            '
            mItemForSearch = New SearchingGroupItem(factionId)
            For Each XItem In mGroups
                ' Searching stops at the first group that reports it held and expanded the target.
                If TypeOf XItem Is uiGROUP Then XFounded = CType(XItem, uiGROUP).ExpandItemGroup(factionId, Nothing, "id")
                If XFounded Then Exit For
            Next
            '
            mFaction = Factions.Item(factionId)
            ' This paint fills in mItemForSearch.Position.
            Painting()
            '
            Dim XHeight As Int32 = Container.Height - Container.Padding.Top - Container.Padding.Bottom
            ' Centres the row. With a client height of 400, a row height of 20 and a row at 1000,
            ' the value is 1000 - (380 / 2) = 810.
            Dim XScrollValue As Int64 = mItemForSearch.Position - ((XHeight - uiSIZE_GROUP_HEIGHT) / 2)
            ' Clamped to the range the last paint gave the scrollbar.
            If XScrollValue < Scroll.Minimum Then XScrollValue = Scroll.Minimum
            If XScrollValue > Scroll.Maximum Then XScrollValue = Scroll.Maximum
            Scroll.Value = XScrollValue
            '
            mItemForSearch = Nothing
            '\___________________________________________________________
        End If
    End Sub
    '
    Protected Overrides Sub Filtering(mask As String)
        ' An empty mask counts as no filter.
        If mask.Length = 0 Then mask = Nothing
        mFilterMask = mask
        '\___________________________________________________________
        '
        If mask Is Nothing Then
            ' Once the filter is removed, each group returns to the state saved before filtering
            ' began.
            For Each EnumerationItem As GroupState In mGroupsState
                If Not EnumerationItem.RestoreToState Is Nothing Then
                    EnumerationItem.State = EnumerationItem.RestoreToState
                    EnumerationItem.RestoreToState = Nothing
                End If
            Next
        Else
            For Each EnumerationItem As GroupState In mGroupsState
                ' The state is saved only once, so later keystrokes do not overwrite it with the
                ' forced filter state.
                If EnumerationItem.RestoreToState Is Nothing Then EnumerationItem.RestoreToState = EnumerationItem.State
                ' While a filter is active, every saved group state is forced to False.
                EnumerationItem.State = False
            Next
        End If
        '\___________________________________________________________
        '
        GetFactionGroups(Factions, mask)
        Painting()
    End Sub
    '
    Public Sub Update()
        ' Rebuilds with the current mask, so outside changes to the faction data appear without
        ' losing the filter.
        GetFactionGroups(Factions, mFilterMask)
        Painting()
    End Sub
    '
    Public Sub GetFactionGroups(source As Collection, Optional mask As String = Nothing)
        ' With no source, the list stays empty and nothing is painted.
        mGroups = New Collection
        If source Is Nothing Then Exit Sub
        '\___________________________________________________________
        '
        Dim GroupDrawer As uiGROUP
        Dim itemTop As Int64 = 0
        Dim TrackingGroupId As String
        '\___________________________________________________________
        'Note: Do not remake to "resource" group render, since Ventures race shares vendors races resources.
        '
        If Not mask Is Nothing Then mask = mask.ToLower
        '\___________________________________________________________
        '
        Dim XGroup As New SortedList(Of String, uiGROUP)
        '
        For Each EnumerationItem As xml_node In Races
            Dim groupName As String = "race_" & EnumerationItem.Item("id")
            Dim groupState As Boolean = False
            ' A group keeps the state it had in earlier builds; new groups start as False.
            If mGroupsState.Contains(groupName) Then groupState = mGroupsState(groupName).state
            '
            SetGroup(groupName, groupState, True)
            ' SetGroup places the group in mGroups under this name, and it is read back from
            ' there.
            GroupDrawer = CType(mGroups(groupName), uiGROUP)
            ' The race node is the tag; Paint_Group takes the caption from its "name".
            GroupDrawer.Tag = EnumerationItem
            '\___________________________________
            Dim XSortingKey As String = EnumerationItem.Item("id")
            If uiSORT_METHOD = uiSortMethods.Name Then
                XSortingKey = Languages.GetText(EnumerationItem.Item("name")) & "_" & EnumerationItem.Item("id")
            End If
            '\___________________________________
            Dim ySource As New SortedList(Of String, xml_node)
            For Each Faction As xml_node In source
                ' A faction appears only under the race named in its primaryrace.
                If Not Faction.Item("primaryrace") = EnumerationItem.Item("id") Then Continue For
                Dim XText As String = Languages.GetText(Faction.Item("name"))
                If XText Is Nothing Then XText = Faction.Item("id")
                Dim itemKey As String = Faction.Item("id")
                If uiSORT_METHOD = uiSortMethods.Name Then itemKey = XText & "_" & Faction.Item("id")

                ' Race factions are filtered by main.CheckFilterMask, using the translated name or
                ' the id as its text.
                If main.CheckFilterMask(mask, Faction, XText) Then
                    itemTop = itemTop + 1
                    ySource.Add(itemKey, Faction)
                End If
            Next
            '\___________________________________
            For Each yItem In ySource
                ' Items are keyed by faction id, so ExpandItemGroup can look them up.
                GroupDrawer.Items.Add(yItem.Value, yItem.Value.Item("id"))
            Next
            '\___________________________________
            If GroupDrawer.Items.Count Then
                XGroup.Add(XSortingKey, GroupDrawer)
            End If
        Next
        '\___________________________________________________________
        '
        mGroups.Clear()
        '
        For Each EnumerationItem In XGroup
            mGroups.Add(EnumerationItem.Value, EnumerationItem.Value.Id)
        Next
        '\___________________________________________________________
        '
        'Insert factiones withou race
        If Not Factions Is Nothing Then
            Dim yXGroup As New SortedList(Of String, xml_node)
            '
            For Each Faction As xml_node In Factions
                If Not Faction.Item("primaryrace") Is Nothing Then Continue For
                '
                Dim XSortingKey As String = Faction.Item("id")
                Dim XText As String = Languages.GetText(Faction.Item("name"))
                If XText Is Nothing Then XText = Faction.Item("id")
                If uiSORT_METHOD = uiSortMethods.Name Then XSortingKey = XText & "_" & Faction.Item("id")
                '
                If Not mask Is Nothing Then
                    ' A mask such as "id=ven" gives FId "ven" and keeps factions whose id contains
                    ' it; any other mask is matched against the name.
                    If mask.Contains("id=") Then
                        Dim FId As String = mask.Split("=")(1).Trim
                        If Not Faction.Item("id").ToLower.Contains(FId) Then Continue For
                    ElseIf Not XText.ToLower.Contains(mask) Then
                        Continue For
                    End If
                End If

                yXGroup.Add(XSortingKey, Faction)

            Next

            ' Each is inserted before position 1, so the list is walked in reverse: c, then b,
            ' then a gives a, b, c, ahead of the race groups.
            For Each yItem In yXGroup.Reverse()
                Dim Faction As xml_node = yItem.Value
                If mGroups.Count = 0 Then
                    mGroups.Add(Faction, Faction.Item("id"))
                Else
                    mGroups.Add(Faction, Faction.Item("id"), 1) 'Relaese 1.37 (Restore All race and other factions)
                End If
            Next
        End If
        '\___________________________________________________________
        'Insert Coalitions
        If main.globalVenturesEnabled And Coalitions.Count > 0 And mask Is Nothing Then
            TrackingGroupId = "coalitions"
            Dim XState As Boolean = False
            ' As with races, the group keeps its earlier state, and Painting sends the
            ' "coalitions" id to Paint_Coalition.
            If mGroupsState.Contains(TrackingGroupId) Then XState = mGroupsState(TrackingGroupId).state
            SetGroup(TrackingGroupId, XState, True)
            GroupDrawer = mGroups(TrackingGroupId)
        End If
        '\___________________________________________________________
        '
    End Sub
    '\________________________________________________________________________________________________________________________________________
End Class
