''' <summary>
''' Shows equipment mods as a scrollable, filterable list of collapsible groups painted onto a
''' panel, with hit-test items recorded for the mouse handlers. Filtering and Update rebuild the
''' group list from module_equipment_mods, and Painting lays it out top to bottom through
''' Paint_Group and Paint_EquipmentMod, which recurse and share a ByRef vertical cursor. The filter
''' saves each group's state in mGroupsState and puts it back when the filter is cleared.
''' SetSelection clears the filter, expands the group holding a given "ware" id, and repaints so the
''' row's position is known before the scroll bar is set to centre it.
''' </summary>
Public Class page_EquipModsList
  Inherits ui_Page_Template

  Private mEquipMod As xml_node = Nothing
  Private mFilterMask As String = Nothing

  Public Sub New(container As Panel, scroll As myVScrollBar, filter As TextBox)
    MyBase.New()

    Me.Container = container
    Me.Scroll = scroll
    Me.Filter = filter

    mForeColor = Color.Black
    mBackColor = Color.White

    If Me.Container IsNot Nothing Then
      mForeColor = Me.Container.ForeColor
      mBackColor = Me.Container.BackColor

      AddHandler Me.Container.Paint, AddressOf Paint
      AddHandler Me.Container.MouseMove, AddressOf MouseMove
      AddHandler Me.Container.MouseLeave, AddressOf MouseLeave
      AddHandler Me.Container.MouseWheel, AddressOf MouseWheel
      AddHandler Me.Container.MouseClick, AddressOf MouseClick
    End If

    If Me.Scroll IsNot Nothing Then
      ' The range starts empty and is set later by UpdateScroll from the painted content height.
      scroll.Value = 0
      scroll.Maximum = 0
      scroll.Minimum = 0

      AddHandler Me.Scroll.ValueChanged, AddressOf Scrolling
      AddHandler Me.Scroll.Scrolling, AddressOf Scrolling
    End If

    If Me.Filter IsNot Nothing Then
      ' The text is cleared before the handler is attached, so this does not start a filter pass.
      Me.Filter.Text = ""
      AddHandler Me.Filter.TextChanged, AddressOf FilterChanged
    End If

    mGroupsState = New Collection
    mEventEnabled = True
  End Sub

  Public Sub Update()
    mGroups = module_equipment_mods.GetEquipmentModsList(mFilterMask, mGroupsState)
    Painting()
  End Sub

  ''' <summary>
  ''' Ignored while mEventEnabled is False, so SetSelection can clear the filter box and then call
  ''' this once itself.
  ''' </summary>
  Protected Overrides Sub Filtering(mask As String)
    If mEventEnabled = False Then Return
    ' An empty mask becomes Nothing, so an empty filter and no filter reach GetEquipmentModsList
    ' the same way.
    If mask.Length = 0 Then mask = Nothing
    mFilterMask = mask

    If mask Is Nothing Then
      For Each state As GroupState In mGroupsState
        If state.RestoreToState IsNot Nothing Then
          state.State = state.RestoreToState
          state.RestoreToState = Nothing
        End If
      Next

    Else
      For Each state As GroupState In mGroupsState
        ' The state is saved only the first time, so later keystrokes do not overwrite it with the
        ' forced False set below.
        If state.RestoreToState Is Nothing Then state.RestoreToState = state.State
        state.State = False
      Next
    End If

    mGroups = module_equipment_mods.GetEquipmentModsList(mFilterMask, mGroupsState)
    Painting()
  End Sub

  Public Property EquipmentMod() As Object
    Get
      Return mEquipMod
    End Get
    Set(value As Object)
      mEventEnabled = True
      ' A string is looked up as a mod id, and an unknown id leaves the selection unchanged.
      If TypeOf value Is String Then value = module_equipment_mods.GetEquipmentMod(CStr(value))
      If value Is Nothing Then Return
      ' Mods are compared by their "ware" value, so choosing the current mod again does not
      ' repaint.
      If mEquipMod IsNot Nothing AndAlso mEquipMod("ware") = value("ware") Then Return
      mEquipMod = value
      Painting()
    End Set
  End Property

  Protected Overrides Sub Painting()
    If Container Is Nothing Then Exit Sub

    Dim scrollValue As Long = 0
    If Scroll IsNot Nothing Then scrollValue = Scroll.Value

    ' The cursor starts at the top padding, moved up by the scroll offset, so rows above the view
    ' get negative positions.
    Dim dy As Integer = CInt(Container.Padding.Top - scrollValue)
    Dim dx As Integer = CInt(Container.Padding.Left)

    ' The hit-test list is rebuilt on each paint, because row positions change with scrolling and
    ' collapsing.
    InitTrackedItems()

    Dim buffCtrl As BufferedGraphics
    Dim g As Graphics
    Dim targetG As Graphics = Nothing
    Try
      targetG = Container.CreateGraphics()
      buffCtrl = BufferedGraphicsManager.Current.Allocate(targetG, Container.DisplayRectangle)
      g = buffCtrl.Graphics
    Catch ex As Exception
      If targetG IsNot Nothing Then targetG.Dispose()
      Exit Sub
    End Try

    Dim gridPen As New Pen(Color.LightGray, 1)

    g.Clear(mBackColor)

    If mGroups IsNot Nothing Then
      For Each item In mGroups
        If TypeOf item Is uiGROUP Then
          If item.tag IsNot Nothing Then Paint_Group(g, CInt(dx), dy, CType(item, uiGROUP))

        ElseIf TypeOf item Is xml_node Then
          Paint_EquipmentMod(g, dx, dy, CType(item, xml_node), Nothing)

        End If
      Next
    End If

    buffCtrl.Render(targetG)
    gridPen.Dispose()
    g.Dispose()
    buffCtrl.Dispose()
    targetG.Dispose()

    ' At this point dy is the bottom of the content, which UpdateScroll uses to size the scroll
    ' range. This is skipped while SetSelection is clearing the filter.
    If mEventEnabled Then UpdateScroll(scrollValue, dy)
  End Sub

  Private Sub Paint_Group(g As Graphics, dx As Integer, ByRef dy As Integer, group As uiGROUP)
    Dim TrIt_GRIcons As uiTRACKED_ITEM() = Nothing
    Dim groupRECT As Rectangle = uiGetRectangle(dx, dy, 1, uiSIZE_GROUP_HEIGHT)
    Dim groupCaption As String

    SetGroup(group.Id, group.Collapsed, False)
    ' Off-screen headers are not drawn, but dy still advances below, so the rows after them stay
    ' in place.
    If Not RectangleF.Intersect(g.VisibleClipBounds, groupRECT).IsEmpty Then
      groupRECT.Width = CInt(g.VisibleClipBounds.Width - dx - 5)

      groupCaption = Languages.GetText(CStr(group.tag("name"))).Trim & " (" & CStr(GetGroupItemsCount(group)) & ")"
      TrIt_GRIcons = uiDraw_GroupCaption(True, groupCaption, Nothing, group.Collapsed, g, groupRECT, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
      ' The caption's first hit item carries the group so mouse handlers can tell which group was
      ' hit. The second is kept only if it has tip text.
      TrIt_GRIcons(0).Tag = group : mTrackedItems.Add(TrIt_GRIcons(0))

      If TrIt_GRIcons(1).Tip.Length <> 0 Then
        TrIt_GRIcons(1).ToolTip = New ToolTip
        mTrackedItems.Add(TrIt_GRIcons(1))
      End If
    End If

    ' Striping restarts after each header, so the first row under a group uses mBackColor.
    dy += uiSIZE_GROUP_HEIGHT : mNextItemIsOdd = True

    If group.Collapsed = False And group.Items.Count <> 0 Then
      For Each item In group.Items
        If TypeOf item Is uiGROUP Then
          ' Each nesting level is indented by one cell height.
          Paint_Group(g, dx + uiSIZE_CELL_HEIGHT, dy, CType(item, uiGROUP))

        ElseIf TypeOf item Is xml_node Then
          Paint_EquipmentMod(g, dx + uiSIZE_CELL_HEIGHT, dy, CType(item, xml_node), group.Id)
        End If
      Next
    End If
  End Sub

  Private Sub Paint_EquipmentMod(g As Graphics, dx As Integer, ByRef dy As Integer, equipMod As xml_node, groupId As String)
    Dim bounds As Rectangle = uiGetRectangle(dx, dy, 1, uiSIZE_GROUP_HEIGHT)
    Dim backColor As Color = mBackColor
    Dim TrIt_GRIcons_Row As uiTRACKED_ITEM()

    ' The search position is recorded before the visibility test, so a target row outside the view
    ' is still found. It is stored in content coordinates by adding back the scroll value.
    If mItemForSearch IsNot Nothing AndAlso mItemForSearch.Id = equipMod("ware") Then
      mItemForSearch.Position = dy + If(Scroll Is Nothing, 0, Scroll.Value) : mItemForSearch.Founded = True
    End If

    If RectangleF.Intersect(g.VisibleClipBounds, bounds).IsEmpty = False Then
      If mNextItemIsOdd = False Then backColor = mEvenBackColor

      bounds.Width = CInt(g.VisibleClipBounds.Width - dx - 5)

      Dim ItemisSelected As Boolean = False
      ' There is one right-aligned column, two cells plus 3 px wide, holding the text from
      ' ModVisibleData(1).
      Dim column As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_RIGHT, backColor, mForeColor, uiSIZE_CELL_WIDTH * 2 + 3, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
      Dim columns As uiGROUP_COLUMN() = New uiGROUP_COLUMN() {column}
      Dim ModVisibleData = GetEquipmentModVisibleData(equipMod, True)

      column.Text = Languages.GetText(ModVisibleData(1))

      If mEquipMod IsNot Nothing AndAlso mEquipMod("ware") = equipMod("ware") Then ItemisSelected = True
      Dim equipModData = Languages.GetText(ModVisibleData(2) & " " & equipMod("name"))
      TrIt_GRIcons_Row = uiDraw_GroupItem(True, equipModData, columns, g, bounds, uiF_NORMAL, backColor, ModVisibleData(0), False, False, False, ItemisSelected, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

      For Each TrIt In TrIt_GRIcons_Row
        Select Case TrIt.Style
          Case uiSTYLES_TRACKED_ITEM.Text
            TrIt.Selected = ItemisSelected
            TrIt.tag = equipMod
            ' Text hits are restyled as Modification and tagged with the node, so clicks resolve
            ' to this mod.
            TrIt.Style = uiSTYLES_TRACKED_ITEM.Modification
            If TrIt.Tip.Length <> 0 Then TrIt.ToolTip = New ToolTip
            mTrackedItems.Add(TrIt)

          Case uiSTYLES_TRACKED_ITEM.GroupColumn
            If TrIt.Tip.Length = 0 Then Continue For
            TrIt.ToolTip = New ToolTip
            mTrackedItems.Add(TrIt)

          Case uiSTYLES_TRACKED_ITEM.CheckBox
            TrIt.tag = equipMod : TrIt.Tip = "enabled"
            mTrackedItems.Add(TrIt)
        End Select
      Next
    End If

    ' Every row advances the cursor and flips the odd/even stripe, drawn or not.
    dy += bounds.Height : mNextItemIsOdd = Not mNextItemIsOdd
  End Sub

  ''' <summary>
  ''' Counts xml_node leaves recursively. A group with 2 mods and a subgroup of 3 mods gives 5.
  ''' Items of other types are not counted.
  ''' </summary>
  Private Function GetGroupItemsCount(group As uiGROUP) As Integer
    Dim ret As Integer = 0
    For Each item In group.Items
      If TypeOf item Is uiGROUP Then
        ret += GetGroupItemsCount(CType(item, uiGROUP))

      ElseIf TypeOf item Is xml_node Then
        ret += 1
      End If
    Next

    Return ret
  End Function

  Public Sub SetSelection(Id As String)
    If Me.Filter IsNot Nothing Then
      ' Events are off while the box is cleared, so the TextChanged path does not filter.
      ' Filtering("") then runs once and restores the saved group states.
      mEventEnabled = False : Me.Filter.Text = ""
      mEventEnabled = True
      Filtering("")
    End If

    mGroups = module_equipment_mods.GetEquipmentModsList(Nothing, mGroupsState)
    If mGroups IsNot Nothing And Me.Scroll IsNot Nothing Then
      Dim founded_data As xml_node = Nothing, fdata As Boolean = False

      mItemForSearch = New SearchingGroupItem(Id)

      For Each group In mGroups
        ' ExpandItemGroup searches by "ware". The first group that reports a match ends the loop,
        ' and the mod is selected only if a node came back.
        If TypeOf group Is uiGROUP Then fdata = DirectCast(group, uiGROUP).ExpandItemGroup(Id, founded_data, "ware")
        If fdata Then
          If founded_data Is Nothing Then Exit For
          mEquipMod = founded_data
          Exit For
        End If
      Next

      ' This paint fills in mItemForSearch.Position and, with events on, refreshes the scroll
      ' range before the value is set.
      Painting()

      Dim countItemsOnForm = CInt((Me.Container.Height - Me.Container.Padding.Top) - Me.Container.Padding.Bottom)
      ' This centres the row in the visible height. For example, at position 1000 with 380 px
      ' visible and 20 px rows, the value is 1000 − 180 = 820. It is then clamped to the scroll
      ' range.
      Dim scrollValue As Long = CLng(mItemForSearch.Position - ((countItemsOnForm - uiSIZE_GROUP_HEIGHT) / 2))
      If scrollValue < Me.Scroll.Minimum Then scrollValue = Me.Scroll.Minimum
      If scrollValue > Me.Scroll.Maximum Then scrollValue = Me.Scroll.Maximum
      Me.Scroll.Value = scrollValue
      ' The search target is cleared so later paints stop recording its position.
      mItemForSearch = Nothing
    End If
  End Sub
End Class
