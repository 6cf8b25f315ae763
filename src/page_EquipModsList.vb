Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D

''' <summary>
''' Lists equipment modifications in nested, collapsible groups, draws them into the container with
''' double buffering, and keeps hit areas in mTrackedItems for the mouse handlers.
''' </summary>
Public Class page_EquipModsList : Inherits ui_Page_Template
	''' <summary>
	''' The selected modification node; its "ware" value is what decides which row is highlighted.
	''' </summary>
	Private mEquipMod As xml_node = Nothing
	''' <summary>
	''' Nothing means no filter: Filtering turns empty text into Nothing before storing it here.
	''' </summary>
	Private mFilterMask As String = Nothing

	''' <summary>
	''' Hooks painting and mouse events on the container and value events on the scroll bar. The
	''' scroll bar is reset to an empty 0..0 range until the first paint sets its size.
	''' </summary>
	Public Sub New(container As Panel, scroll As myVScrollBar, filter As TextBox)
		MyBase.New
		Me.Container = container
		Me.Scroll = scroll
		Me.Filter = filter

		mForeColor = Color.Black
		mBackColor = Color.White
		If (Me.Container IsNot Nothing) Then
			mForeColor = Me.Container.ForeColor
			mBackColor = Me.Container.BackColor
			AddHandler Me.Container.Paint, AddressOf Me.Paint
			AddHandler Me.Container.MouseMove, AddressOf Me.MouseMove
			AddHandler Me.Container.MouseLeave, AddressOf Me.MouseLeave
			AddHandler Me.Container.MouseWheel, AddressOf Me.MouseWheel
			AddHandler Me.Container.MouseClick, AddressOf Me.MouseClick
		End If

		If (Me.Scroll IsNot Nothing) Then
			scroll.Value = 0
			scroll.Maximum = 0
			scroll.Minimum = 0
			AddHandler Me.Scroll.ValueChanged, AddressOf Me.Scrolling
			AddHandler Me.Scroll.Scrolling, AddressOf Me.Scrolling
		End If

		If (Me.Filter IsNot Nothing) Then
			Me.Filter.Text = ""
			AddHandler Me.Filter.TextChanged, AddressOf Me.FilterChanged
		End If
		' Group open or closed states that persist across list rebuilds; GetEquipmentModsList
		' reads this collection and Filtering edits it.
		mGroupsState = New Collection

		mEventEnabled = True
	End Sub

	''' <summary>
	''' Rebuilds the grouped list with the current filter mask and redraws it.
	''' </summary>
	Public Overloads Sub Update()
		mGroups = module_equipment_mods.GetEquipmentModsList(mFilterMask, mGroupsState)
		Painting
	End Sub

	''' <summary>
	''' While a filter is active, every group is collapsed and its earlier state is saved. Clearing
	''' the filter brings those states back, so a group that was open before typing is open again
	''' afterwards.
	''' </summary>
	Protected Overrides Sub Filtering(mask As String)
		If (mEventEnabled) Then
			If (mask.Length = 0) Then
				mask = Nothing
			End If

			mFilterMask = mask
			'collapse/expand groups
			If (mask Is Nothing) Then
				'restore to previos state
				For Each g As ui_Page_Template.GroupState In mGroupsState
					If (g.RestoreToState IsNot Nothing) Then
						g.State = g.RestoreToState
						g.RestoreToState = Nothing
					End If
				Next
			Else
				For Each g As ui_Page_Template.GroupState In mGroupsState
					' The state is saved only once, so typing a second character does not
					' overwrite the saved state with the collapsed one.
					If (g.RestoreToState Is Nothing) Then g.RestoreToState = g.State
					g.State = False
				Next
			End If

			mGroups = module_equipment_mods.GetEquipmentModsList(mFilterMask, mGroupsState)
			Me.Painting
		End If
	End Sub

	''' <summary>
	''' Accepts either a ware id string, which is looked up, or a node.
	''' </summary>
	Public Property EquipmentMod()
		Get
			Return mEquipMod
		End Get
		Set(value)
			mEventEnabled = True

			If (TypeOf value Is String) Then value = module_equipment_mods.GetEquipmentMod(value)
			If (value IsNot Nothing) Then
				' Redraws only when the ware differs from the current selection. A lookup that
				' returns Nothing keeps the old selection.
				If ((mEquipMod Is Nothing) OrElse (Not (mEquipMod("ware") = value("ware")))) Then
					mEquipMod = value
					Me.Painting
				End If
			End If
		End Set
	End Property

	''' <summary>
	''' dy starts at the top padding minus the scroll offset, so rows above the view get negative
	''' positions. Every row advances dy by reference, so after the loop dy marks the bottom of the
	''' whole content, and UpdateScroll receives it.
	''' </summary>
	Protected Overrides Sub Painting()
		If (Me.Container IsNot Nothing) Then
			Dim mScrollValue As Long = 0
			If (Scroll IsNot Nothing) Then mScrollValue = Scroll.Value
			Dim dy As Integer = Me.Container.Padding.Top - mScrollValue
			Dim dx As Integer = Me.Container.Padding.Left
			InitTrackedItems

			Dim bg As BufferedGraphics
			Dim g As Graphics
			Dim cg As Graphics = Nothing
			Try
				'get graphics
				cg = Me.Container.CreateGraphics
				bg = BufferedGraphicsManager.Current.Allocate(cg, Me.Container.DisplayRectangle)
				g = bg.Graphics
			Catch ex As Exception
				If cg IsNot Nothing Then cg.Dispose
				Exit Sub
			End Try

			Dim gridPen As New Pen(Color.LightGray, 1)
			g.Clear(mBackColor)

			If mGroups IsNot Nothing Then
				For Each item In mGroups
					If TypeOf item Is ui_draw.uiGROUP Then
						' Groups without a tag are neither drawn nor given any height.
						If item.tag IsNot Nothing Then Paint_Group(g, dx, dy, item)
					ElseIf (TypeOf item Is xml_node) Then
						Paint_EquipmentMod(g, dx, dy, item, Nothing)
					End If
				Next
			End If

			'to container
			bg.Render(cg)
			'free
			gridPen.Dispose
			g.Dispose
			bg.Dispose
			cg.Dispose
			'make scroll
			If (mEventEnabled) Then UpdateScroll(mScrollValue, dy)
		End If
	End Sub
	''' <summary>
	''' The caption is drawn only when it meets the visible area, but dy always advances, so later
	''' rows stay in position. Children are indented by one cell height per level.
	''' </summary>
	Private Sub Paint_Group(g As Graphics, dx As Integer, ByRef dy As Integer, group As ui_draw.uiGROUP)
		Dim items() As ui_draw.uiTRACKED_ITEM = Nothing
		Dim r As Rectangle = ui_draw.uiGetRectangle(dx, dy, 1, ui_draw.uiSIZE_GROUP_HEIGHT)

		Me.SetGroup(group.Id, group.Collapsed, False)

		If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
			r.Width = g.VisibleClipBounds.Width - dx - 5
			' The count covers leaf modifications at every depth: a group holding 2 mods and a
			' subgroup with 3 mods shows "(5)".
			Dim text As String = Languages.GetText(group.Tag("name")).Trim & " (" & GetGroupItemsCount(group) & ")"
			items = ui_draw.uiDraw_GroupCaption(True, text, Nothing, group.Collapsed, g, r, ui_draw.uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
			' The caption's hit area carries the group, so a click on it can be traced back to the
			' group.
			items(0).Tag = group
			mTrackedItems.Add(items(0), Nothing, Nothing)
			If (items(1).Tip.Length <> 0) Then
				items(1).ToolTip = New ToolTip
				mTrackedItems.Add(items(1), Nothing, Nothing)
			End If
		End If

		dy += ui_draw.uiSIZE_GROUP_HEIGHT
		' Row striping restarts at the first row under each caption.
		mNextItemIsOdd = True
		If ((Not group.Collapsed) And (group.Items.Count <> 0)) Then
			For Each item In group.Items
				If TypeOf item Is ui_draw.uiGROUP Then
					Paint_Group(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, item)
				ElseIf TypeOf item Is xml_node Then
					Paint_EquipmentMod(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, item, group.Id)
				End If
			Next
		End If
	End Sub
	''' <summary>
	''' The search position is recorded before the visibility test. This lets SetSelection find rows
	''' that are currently scrolled out of view.
	''' </summary>
	Private Sub Paint_EquipmentMod(g As Graphics, dx As Integer, ByRef dy As Integer, equipMod As xml_node, groupId As String)
		'check searching
		Dim r As Rectangle = ui_draw.uiGetRectangle(dx, dy, 1, ui_draw.uiSIZE_GROUP_HEIGHT)
		If mItemForSearch IsNot Nothing AndAlso mItemForSearch.Id = equipMod("ware") Then
			mItemForSearch.Position = dy + If(Scroll Is Nothing, 0, Scroll.Value)
			mItemForSearch.Founded = True
		End If

		If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
			Dim backColor As Color = mBackColor
			' Rows alternate between the plain back color and mEvenBackColor.
			If Not mNextItemIsOdd Then backColor = mEvenBackColor
			r.Width = g.VisibleClipBounds.Width - dx - 5
			Dim selected As Boolean = False

			Dim columns() As ui_draw.uiGROUP_COLUMN = {New ui_draw.uiGROUP_COLUMN("", ui_draw.uiF_NORMAL, ui_draw.uiSF_RIGHT, backColor, mForeColor, ui_draw.uiSIZE_CELL_WIDTH * 2 + 3, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)}

			'check if selected
			Dim mod_data = module_equipment_mods.GetEquipmentModVisibleData(equipMod, True)
			columns(0).Text = Languages.GetText(mod_data(1))
			' Rows are matched by "ware" rather than by node identity, so a newly built list still
			' highlights the same mod.
			If Not mEquipMod Is Nothing AndAlso mEquipMod("ware") = equipMod("ware") Then selected = True
			Dim items() As ui_draw.uiTRACKED_ITEM = ui_draw.uiDraw_GroupItem(True, Languages.GetText(mod_data(2) & " " & equipMod("name")), columns, g, r, ui_draw.uiF_NORMAL, backColor, mod_data(0), False, False, False, selected, Nothing, Nothing, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
			For Each item In items
				Select Case item.Style
					Case ui_draw.uiSTYLES_TRACKED_ITEM.Text
						item.Selected = selected
						item.Tag = equipMod
						' Text hit areas are restyled as Modification and carry the node, which
						' sets them apart from other text items.
						item.Style = ui_draw.uiSTYLES_TRACKED_ITEM.Modification
						If (item.Tip.Length <> 0) Then item.ToolTip = New ToolTip
						mTrackedItems.Add(item, Nothing, Nothing)
					Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupColumn
						If (item.Tip.Length <> 0) Then
							item.ToolTip = New ToolTip
							mTrackedItems.Add(item, Nothing, Nothing)
						End If
					Case ui_draw.uiSTYLES_TRACKED_ITEM.CheckBox
						item.Tag = equipMod
						item.Tip = "enabled"
						mTrackedItems.Add(item, Nothing, Nothing)
				End Select
			Next
		End If

		' dy advances even when the row was not drawn, so positions stay the same whatever the
		' scroll offset.
		dy += r.Height
		mNextItemIsOdd = Not (mNextItemIsOdd)
	End Sub
	''' <summary>
	''' Recursive count of xml_node leaves. Nested uiGROUP entries are counted through their own
	''' items.
	''' </summary>
	Private Function GetGroupItemsCount(group As ui_draw.uiGROUP) As Integer
		GetGroupItemsCount = 0

		For Each item In group.Items
			If (TypeOf item Is ui_draw.uiGROUP) Then
				GetGroupItemsCount += GetGroupItemsCount(item)
			ElseIf (TypeOf item Is xml_node) Then
				GetGroupItemsCount += 1
			End If
		Next
	End Function

	''' <summary>
	''' Clears the filter with events off, then runs Filtering once with empty text to drop the mask
	''' and restore saved group states. It then rebuilds the
	''' unfiltered list, expands the group holding Id and paints once to learn the row position.
	''' Finally it scrolls so that the row sits near the middle of the view.
	''' </summary>
	Public Sub SetSelection(Id As String)
		If Filter IsNot Nothing Then
			mEventEnabled = False
			Filter.Text = ""
			mEventEnabled = True
			Filtering("")
		End If

		mGroups = module_equipment_mods.GetEquipmentModsList(Nothing, mGroupsState)
		'check processed
		If ((mGroups IsNot Nothing) And (Scroll IsNot Nothing)) Then
			Dim expand As Boolean = False
			mItemForSearch = New SearchingGroupItem(Id)
			Dim item As xml_node = Nothing
			For Each group In mGroups
				If TypeOf group Is ui_draw.uiGROUP Then
					' The first group for which ExpandItemGroup returns True ends the loop, and
					' the node it returns becomes the selection.
					expand = CType(group, ui_draw.uiGROUP).ExpandItemGroup(Id, item, "ware")
				End If

				If expand Then
					If item Is Nothing Then Exit For
					mEquipMod = item
					Exit For
				End If
			Next
			Painting
			'to make selection visible need to scroll on selection
			Dim h As Integer = Me.Container.Height - Me.Container.Padding.Top - Container.Padding.Bottom
			' Centers the row: with h = 400 and a group height of 20, a row at position 600 gives
			' 600 - 190 = 410. The result is then clamped to the scroll bar's range.
			Dim mSelectionPosition As Long = mItemForSearch.Position - (h - ui_draw.uiSIZE_GROUP_HEIGHT) / 2
			If (mSelectionPosition < Scroll.Minimum) Then mSelectionPosition = Scroll.Minimum
			If (mSelectionPosition > Scroll.Maximum) Then mSelectionPosition = Scroll.Maximum
			Scroll.Value = mSelectionPosition
			' Cleared so that later paints stop recording search positions.
			mItemForSearch = Nothing
		End If
	End Sub
End Class ' page_EquipModsList
