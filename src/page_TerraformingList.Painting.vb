Imports System.Drawing
Imports System.Windows.Forms
Partial Class page_TerraformingList

  ''' <summary>
  ''' Draws the terraforming page into an off-screen buffer and records the clickable regions.
  ''' Painting walks mGroups top to bottom and passes a running y offset by reference through
  ''' Paint_Group and Paint_Project, so each row starts where the previous one ended. Rows outside
  ''' the visible clip are not drawn but still advance the offset, so the final offset reflects the
  ''' full content height for UpdateScroll. mProject, the selected node set through Project, marks
  ''' its row as selected, and mNextItemIsOdd alternates the row backgrounds within each group.
  ''' </summary>
  Private mProject As xml_node = Nothing

  Private mFilterMask As String = Nothing

  Public Property Project()
    Get
      Return mProject
    End Get
    Set(value)
      mEventEnabled = True
      If TypeOf value Is String Then
        ' A string is looked up as a project id in the loaded projects collection.
        value = module_terraforming.Terraforming("projects").Nodes(value)
      End If
      ' Repaints only when the id changes; setting the same project again does nothing.
      If (mProject Is Nothing) OrElse (mProject("id") <> value("id"))
        mProject = value
        Painting()
      End If
    End Set
  End Property

  Protected Overrides Sub Painting()
    If Container Is Nothing Then Exit Sub
    Dim _scroll_value As Long = 0
    If Scroll IsNot Nothing Then
      _scroll_value = Scroll.Value
    End If
    ' The offset starts at the top padding minus the scroll value; e.g. padding 4 and scroll 100
    ' put the first row at -96, above the view.
    Dim _pageoffset As Integer = Container.Padding.Top - _scroll_value
    Dim _margin = Container.Padding.Left
    ' Hit areas are rebuilt on every paint, so they always match the current layout.
    InitTrackedItems()
    Dim bufgraphics As BufferedGraphics
    Dim g As Graphics
    Dim containergraphics As Graphics = Nothing
    Try
      ' Drawing goes into a buffer the size of the display rectangle, which Render then copies to
      ' the panel in one step.
      containergraphics = Container.CreateGraphics
      bufgraphics = BufferedGraphicsManager.Current.Allocate(containergraphics, Container.DisplayRectangle)
      g = bufgraphics.Graphics
    Catch ex As Exception
      If containergraphics IsNot Nothing Then containergraphics.Dispose()
      ' inactive mdi window can throw a "NullReferenceException" and others
      Exit Sub
    End Try
    Dim p As New Pen(Color.LightGray, 1)
    g.Clear(mBackColor)
    If mGroups IsNot Nothing Then
      For Each group In mGroups
        If TypeOf (group) Is uiGROUP Then
          ' A group without a Tag is neither drawn nor counted in the offset.
          If group.tag IsNot Nothing Then
            Paint_Group(g, _margin, _pageoffset, group)
          End If
        ElseIf TypeOf (group) Is xml_node Then
          Dim project As xml_node = CType(group, xml_node)
          Paint_Project(g, _margin, _pageoffset, project, Nothing)
        End If
      Next
    End If
    bufgraphics.Render(containergraphics)
    p.Dispose()
    g.Dispose()
    bufgraphics.Dispose()
    containergraphics.Dispose()
    If mEventEnabled Then
      ' Receives the offset after the last row, which shows how far the content extends.
      UpdateScroll(_scroll_value, _pageoffset)
    End If
  End Sub

  Private Sub Paint_Group(g As Graphics, dx As Integer, ByRef dy As Integer, group As uiGROUP)
    Dim ti As uiTRACKED_ITEM() = Nothing
    Dim r As Rectangle = uiGetRectangle(dx, dy, 1, uiSIZE_GROUP_HEIGHT)
    ' The group is registered even when its caption lies off screen.
    SetGroup(group.Id, group.Collapsed, False)
    If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
      r.Width = g.VisibleClipBounds.Width - dx - 5
      Dim t = Languages.GetText(group.Tag("name")).Trim & " (" & group.Items.Count & ")"
      ti = uiDraw_GroupCaption(True, t, Nothing, group.Collapsed, g, r, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
      ' The caption carries its group so that a click on it can be mapped back; the second item is
      ' tracked only when it has tip text.
      ti(0).Tag = group
      mTrackedItems.Add(ti(0))
      If ti(1).Tip.Length
        ti(1).ToolTip = New ToolTip
        mTrackedItems.Add(ti(1))
      End If
    End If
    dy += uiSIZE_GROUP_HEIGHT
    ' The first project in each group uses the plain background, then the colors alternate: plain,
    ' even, plain.
    mNextItemIsOdd = True
    ' Children are laid out only for a group that is not collapsed and has items.
    If g Is Nothing Or (Not group.Collapsed And group.Items.Count <> 0) Then
      For Each item In group.Items
        If TypeOf item Is uiGROUP Then
          Paint_Group(g, dx + uiSIZE_CELL_HEIGHT, dy, item)
        ElseIf TypeOf (item) Is xml_node Then
          Dim project As xml_node = CType(item, xml_node)
          Paint_Project(g, dx + uiSIZE_CELL_HEIGHT, dy, project, group.Id)
        End If
      Next
    End If
  End Sub

  Private Sub Paint_Project(g As Graphics, dx As Integer, ByRef dy As Integer, project As xml_node, groupId As String)
    Dim r As Rectangle = uiGetRectangle(dx, dy, 1, uiSIZE_GROUP_HEIGHT)
    ' The search target's offset is recorded whether or not its row is visible.
    If mItemForSearch IsNot Nothing AndAlso mItemForSearch.Id = project("id") Then
      mItemForSearch.Position = dy
      mItemForSearch.Founded = True
    End If
    If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
      Dim c = mBackColor
      If Not mNextItemIsOdd Then
        c = mEvenBackColor
      End If
      r.Width = g.VisibleClipBounds.Width - dx - 5
      Dim mSelected As Boolean = False
      Dim mColumns As uiGROUP_COLUMN() = Nothing
      If mProject IsNot Nothing AndAlso mProject("id") = project("id") Then
        mSelected = True
      End If

      Dim ti = uiDraw_GroupItem(True, Languages.GetText(project("name")), mColumns, g, r, uiF_NORMAL, c, mForeColor, False, False, False, mSelected, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
      For i As Integer = 0 To ti.Length - 1
        Dim item As uiTRACKED_ITEM = ti(i)
        ' Text cells are changed to Ware style and tagged with the project, so a click resolves to
        ' the node.
        If item.Style = uiSTYLES_TRACKED_ITEM.Text Then
          item.Selected = mSelected
          item.Tag = project
          item.Style = uiSTYLES_TRACKED_ITEM.Ware
          If item.Tip.Length Then
              item.ToolTip = New ToolTip
            End If
            mTrackedItems.Add(item)
        ElseIf item.Style = uiSTYLES_TRACKED_ITEM.GroupColumn Then
          If item.Tip.Length Then
            item.ToolTip = New ToolTip
            mTrackedItems.Add(item)
          End If
        ElseIf item.Style = uiSTYLES_TRACKED_ITEM.CheckBox Then
          item.Tag = project
          item.Tip = "enabled"
          mTrackedItems.Add(item)
        End If
      Next
    End If
    ' The offset always advances by the row height, whether or not the row was drawn.
    dy += r.Height
    mNextItemIsOdd = Not mNextItemIsOdd
  End Sub

End Class
