''' <summary>
''' Draws a read-only property sheet for one terraforming project straight onto a host panel,
''' double-buffered and scrolled by an optional scroll bar. Setting Project, either to a node or to
''' an id looked up in Terraforming("projects"), resets the scroll and calls Painting. Painting lays
''' rows out from top to bottom: a title line, an optional description, then the sections in a fixed
''' order (properties, removed projects, conditions, effects, side effects, rebates, resources,
''' deliveries). Each section helper takes the running y offset ByRef, collapses through a string
''' group id kept in mGroups, and passes its hit regions to SetTrackedItems, which adds them to
''' mTrackedItems. The final offset goes to UpdateScroll, and mNextItemIsOdd is page-level state
''' that each section resets to stripe its rows.
''' </summary>
Public Class page_TerraformingProperties
  Inherits ui_Page_Template

  ''' <summary>
  ''' Colors start as black on white and are replaced by the container's own colors when there is
  ''' one. Without a container no events are wired, and Painting returns before drawing anything.
  ''' </summary>
  Public Sub New(container As Panel, scroll As myVScrollBar)
    Me.Container = container
    Me.Scroll = scroll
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

    ' The scroll bar starts with a zero range. Both its ValueChanged and Scrolling events go to
    ' the same Scrolling handler, so dragging and value changes are treated alike.
    If Me.Scroll IsNot Nothing Then
      scroll.Value = 0
      scroll.Maximum = 0
      scroll.Minimum = 0
      AddHandler Me.Scroll.ValueChanged, AddressOf Scrolling
      AddHandler Me.Scroll.Scrolling, AddressOf Scrolling
    End If

    ' Both group collections start empty. Each section calls SetGroup with its id before it reads
    ' mGroups(id).
    mGroupsState = New Collection
    mGroups = New Collection
    mEventEnabled = True

  End Sub

  ''' <summary>
  ''' Redraws the page at the current scroll position.
  ''' </summary>
  Public Overloads Sub Update()
    Painting()
  End Sub
  Private mProject As xml_node
  ''' <summary>
  ''' The getter returns the stored node as Object. The setter accepts either a project node or an
  ''' id string, which is resolved through Terraforming("projects").Nodes before it is used.
  ''' </summary>
  Public Property Project As Object
    Get
      Return mProject
    End Get
    Set(value As Object)
      If TypeOf (value) Is String Then
        value = Terraforming("projects").Nodes(value)
      End If
      ' Only a project with a different id replaces the current one and rewinds the scroll.
      ' Setting the same project again keeps the scroll position but still repaints.
      If mProject Is Nothing OrElse Not mProject("id") = value("id") Then
        mProject = CType(value, xml_node)
        ' mEventEnabled is cleared while Scroll.Value is reset. It is the same flag Painting
        ' checks before it calls UpdateScroll.
        mEventEnabled = False
        If Scroll IsNot Nothing Then Scroll.Value = 0
        mEventEnabled = True
      End If
      Painting()
    End Set
  End Property
  ''' <summary>
  ''' Content is drawn at a virtual origin shifted up by the scroll value. With a top padding of 5
  ''' and a scroll of 120, drawing starts at y = -115. Rows above the panel then fall outside
  ''' VisibleClipBounds and are skipped by each intersect test.
  ''' </summary>
  Protected Overrides Sub Painting()
    If Me.Container Is Nothing Then Exit Sub

    Dim iScrollValue As Long = 0
    If Scroll IsNot Nothing Then iScrollValue = Scroll.Value
    Dim iVirualDy As Integer = CType(Container.Padding.Top - iScrollValue, Integer)
    Dim iVirualDx As Integer = Container.Padding.Left

    ' Tracked items are rebuilt on every paint, because each section appends to mTrackedItems as
    ' it draws.
    InitTrackedItems()

    Dim buffer As BufferedGraphics
    Dim g As Graphics
    Dim containerGraphics As Graphics = Nothing
    ' If the panel graphics or the buffer cannot be created, whatever was obtained is released and
    ' the paint is abandoned. In that case nothing is drawn and the scroll range is not updated.
    Try
      containerGraphics = Container.CreateGraphics
      buffer = System.Drawing.BufferedGraphicsManager.Current.Allocate(containerGraphics, Container.DisplayRectangle)
      g = buffer.Graphics
    Catch ex As Exception
      If containerGraphics IsNot Nothing Then containerGraphics.Dispose()
      Exit Sub
    End Try
    Dim myGrayPen As New Pen(Color.LightGray, 1)

    g.Clear(mBackColor)

    ' The project painters move iVirualDy ByRef, so afterwards it marks the bottom of the whole
    ' content, including rows that were not drawn.
    If mProject IsNot Nothing Then Paint_Project(g, iVirualDx, iVirualDy, mProject)

    ' Everything is composed off-screen and copied to the panel in a single Render call, so
    ' partial frames never show.
    buffer.Render(containerGraphics)
    myGrayPen.Dispose()
    g.Dispose()
    buffer.Dispose()
    containerGraphics.Dispose()

    ' UpdateScroll gets the scroll value the paint started from and the end offset of the content.
    ' It is skipped while mEventEnabled is False.
    If mEventEnabled Then UpdateScroll(iScrollValue, iVirualDy)
  End Sub

  ''' <summary>
  ''' Draws the title line and the description, then calls each section in order. dy is shared ByRef
  ''' through the whole chain. dx is ByVal, so the indent a section adds to its own rows never
  ''' carries into the next section.
  ''' </summary>
  Private Sub Paint_Project(g As Graphics, dx As Integer, ByRef dy As Integer, project As xml_node)
    Dim iForeBrush As SolidBrush = New SolidBrush(mForeColor)
    Dim iGrayPen As Pen = New Pen(Color.LightGray, 1)
    Dim iRect As Rectangle
    Dim uiTrackedItems() As uiTRACKED_ITEM = Nothing
    Dim uiTrackedItem As uiTRACKED_ITEM = Nothing

    Dim uiColumn As uiGROUP_COLUMN = New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE)

    ' Row width is the visible width less the left offset and a 5-pixel right margin. Every row on
    ' the page uses this width.
    iRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_CELL_HEIGHT)
    ' A row is drawn and tracked only when it intersects the visible area. dy still grows by the
    ' row height either way, so the total height reported for scrolling stays correct.
    If Not RectangleF.Intersect(g.VisibleClipBounds, iRect).IsEmpty Then
      uiTrackedItem = uiDRAW_Text(Languages.GetText(project("name") & ":"), g, iRect, mForeColor, mBackColor, uiF_BOLD, uiSF_LEFT, False)
      ' The id is placed right after the name by moving the rectangle by the width the name's text
      ' actually took.
      iRect.X += uiTrackedItem.TrackRect.Width
      iRect.Width -= uiTrackedItem.TrackRect.Width

      ' The id is green, keeps the id as its Tag, and uses the ClipboardText style.
      uiTrackedItem = uiDRAW_Text(project("id"), g, iRect, Color.Green, mBackColor, uiF_NORMAL, uiSF_LEFT, False)
      uiTrackedItem.Tag = project("id")
      uiTrackedItem.Style = uiSTYLES_TRACKED_ITEM.ClipboardText
      mTrackedItems.Add(uiTrackedItem, Nothing, Nothing, Nothing)
    End If
    dy += iRect.Height

    ' The description group appears only when Languages.GetText returns something for the
    ' project's description.
    Dim iDescription As String = Languages.GetText(project("description"))
    'description
    If iDescription IsNot Nothing Then
      iRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
      Dim groupId As String = "description"
      SetGroup(groupId)
      If Not RectangleF.Intersect(g.VisibleClipBounds, iRect).IsEmpty Then
        ' The caption call returns an array. Element 0 is tagged with the group and is always
        ' registered. Element 1 is registered only when it has tip text.
        uiTrackedItems = uiDraw_GroupCaption(True, Languages.GetText("{1001,2404}"), Nothing, mGroups(groupId).Collapsed, g, iRect, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing)
        uiTrackedItems(0).Tag = mGroups(groupId)
        mTrackedItems.Add(uiTrackedItems(0), Nothing, Nothing, Nothing)
        If uiTrackedItems(1).Tip.Length Then
          uiTrackedItems(1).ToolTip = New ToolTip
          mTrackedItems.Add(uiTrackedItems(1), Nothing, Nothing, Nothing)
        End If
      End If
      dy += iRect.Height
      If Not mGroups(groupId).Collapsed AndAlso iDescription IsNot Nothing Then
        ' The description is indented by one cell height, and its width shrinks by the same
        ' amount. Its height is the measured wrapped height plus 3, so a measured 41.7 gives a
        ' 44-pixel row.
        Dim iW As Integer = g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT
        Dim iSize As SizeF = g.MeasureString(iDescription, uiF_NORMAL, iW, uiSF_LEFT)
        iRect = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, iW, Fix(iSize.Height) + 3)
        If Not RectangleF.Intersect(g.VisibleClipBounds, iRect).IsEmpty Then
          uiTrackedItem = uiDRAW_Text(iDescription, g, iRect, mForeColor, mBackColor, uiF_NORMAL, uiSF_LEFT, False)
          uiTrackedItem.Tag = iDescription
          uiTrackedItem.Style = uiSTYLES_TRACKED_ITEM.ClipboardText
          If uiTrackedItem.Tip.Length Then uiTrackedItem.ToolTip = New ToolTip
          mTrackedItems.Add(uiTrackedItem, Nothing, Nothing, Nothing)
        End If
        dy += iRect.Height
        ' A light gray rule is drawn 1 pixel below the description, and 3 more pixels are added
        ' before the next section.
        g.DrawLine(iGrayPen, iRect.X, iRect.Y + iRect.Height + 1, iRect.X + iRect.Width, iRect.Y + iRect.Height + 1)
        dy += 3
      End If
    End If


    ' Each section either returns at once when its data is absent or appends its header and rows
    ' below the current dy.
    Paint_ProjectInfo(g, dx, dy, project)
    Paint_Project_RemovedProjects(g, dx, dy, project)
    Paint_Project_Conditions(g, dx, dy, project)
    Paint_Project_Effects(g, dx, dy, project)
    Paint_Project_SideEffects(g, dx, dy, project)
    Paint_Project_Rebates(g, dx, dy, project)
    Paint_Project_Resources(g, dx, dy, project)
    Paint_Project_Deliveries(g, dx, dy, project)
    iForeBrush.Dispose()
    iGrayPen.Dispose()
  End Sub

  Private Sub Paint_ProjectInfo(g As Graphics, dx As Integer, ByRef dy As Integer, project As xml_node)
    ' The section is left out entirely, header included, when none of these fields is present and
    ' the repeat cooldown is missing or zero.
    If project("duration") Is Nothing And (project("repeatcooldown") Is Nothing OrElse project("repeatcooldown") = 0) And project("chance") Is Nothing And project("version") Is Nothing And project("research") Is Nothing Then Exit Sub

    Dim iForeBrush As SolidBrush = New SolidBrush(mForeColor)
    Dim iRect As Rectangle
    Dim uiTrackedItems() As uiTRACKED_ITEM = Nothing
    ' One column object is reused for every row: only its Text is changed before each draw. Its
    ' width is two cells plus 3 pixels.
    Dim uiColumn As uiGROUP_COLUMN = New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH * 2 + 3, uiSTYLES_STATE_ICON.NONE)
    Dim uiColumns() As uiGROUP_COLUMN = Nothing
    Dim iValue As Object = Nothing

    iRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
    Dim groupId As String = "properties"
    ' The header is laid out and counted even when it is off-screen, so the collapse state in
    ' mGroups is read the same way on every paint.
    SetGroup(groupId)
    If Not RectangleF.Intersect(g.VisibleClipBounds, iRect).IsEmpty Then
      uiTrackedItems = uiDraw_GroupCaption(True, Languages.GetText("{1001,1201}"), Nothing, mGroups(groupId).Collapsed, g, iRect, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing)
      SetTrackedItems(uiTrackedItems, groupId)
    End If
    dy += iRect.Height
    ' Rows under the header are indented by one cell height.
    dx += uiSIZE_CELL_HEIGHT

    If Not mGroups(groupId).Collapsed Then
      iValue = project("research")
      If iValue IsNot Nothing Then
        ' A research id that has no entry in Wares produces no row and adds no height.
        Dim iWare As xml_node = CType(Wares(iValue), xml_node)
        If iWare IsNot Nothing Then
          iRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
          If Not RectangleF.Intersect(g.VisibleClipBounds, iRect).IsEmpty Then
            uiColumn.Text = Languages.GetText(iWare("name"))
            uiColumns = {uiColumn}
            uiTrackedItems = uiDraw_GroupItem(True, Languages.GetText("{1001,3846}").Trim, uiColumns, g, iRect, uiF_NORMAL, mBackColor, mForeColor, False, False, False, False, Nothing)
            SetTrackedItems(uiTrackedItems, Nothing)
          End If
          dy += iRect.Height
        End If
      End If
      iValue = project("duration")
      If iValue IsNot Nothing Then
        iRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        If Not RectangleF.Intersect(g.VisibleClipBounds, iRect).IsEmpty Then
          ' Durations are formatted by ui_FormatTime; the value is passed exactly as read from the
          ' node.
          uiColumn.Text = ui_FormatTime(iValue, True)
          uiColumns = {uiColumn}
          uiTrackedItems = uiDraw_GroupItem(True, Languages.GetText("{1001,3813}").Trim, uiColumns, g, iRect, uiF_NORMAL, mBackColor, mForeColor, False, False, False, False, Nothing)
          SetTrackedItems(uiTrackedItems, Nothing)
        End If
        dy += iRect.Height
      End If
      iValue = project("repeatcooldown")
      ' A repeat cooldown of zero is treated like a missing one: it gets no row.
      If iValue IsNot Nothing AndAlso Not iValue = 0 Then
        iRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        If Not RectangleF.Intersect(g.VisibleClipBounds, iRect).IsEmpty Then
          uiColumn.Text = ui_FormatTime(iValue, True)
          If iValue = 0 Then uiColumn.Text = "---"
          uiColumns = {uiColumn}
          uiTrackedItems = uiDraw_GroupItem(True, Languages.GetText("{1001,3814}").Trim, uiColumns, g, iRect, uiF_NORMAL, mBackColor, mForeColor, False, False, False, False, Nothing)
          SetTrackedItems(uiTrackedItems, Nothing)
        End If
        dy += iRect.Height
      End If
      iValue = project("chance")
      If iValue IsNot Nothing Then
        iRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        If Not RectangleF.Intersect(g.VisibleClipBounds, iRect).IsEmpty Then
          ' The chance is shown as its raw value followed by a percent sign.
          uiColumn.Text = iValue.ToString & "%"
          uiColumns = {uiColumn}
          uiTrackedItems = uiDraw_GroupItem(True, Languages.GetText("{1001,3818}").Trim, uiColumns, g, iRect, uiF_NORMAL, mBackColor, mForeColor, False, False, False, False, Nothing)
          SetTrackedItems(uiTrackedItems, Nothing)
        End If
        dy += iRect.Height
      End If

    End If
    iForeBrush.Dispose()
  End Sub

  ''' <summary>
  ''' Lists each stat change as the stat name and a signed amount. When the change is zero, the
  ''' absolute value is shown instead.
  ''' </summary>
  Private Sub Paint_Project_Effects(g As Graphics, dx As Integer, ByRef dy As Integer, project As xml_node)
    If project("effects") Is Nothing OrElse project("effects").Nodes.Count = 0 Then Exit Sub

    Dim iForeBrush As SolidBrush = New SolidBrush(mForeColor)
    Dim iRect As Rectangle
    Dim uiTrackedItems() As uiTRACKED_ITEM = Nothing
    Dim uiColumn As uiGROUP_COLUMN = New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH * 2 + 3, uiSTYLES_STATE_ICON.NONE)
    Dim uiColumns() As uiGROUP_COLUMN = Nothing

    iRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
    Dim groupId As String = "effects"
    SetGroup(groupId)
    If Not RectangleF.Intersect(g.VisibleClipBounds, iRect).IsEmpty Then
      uiTrackedItems = uiDraw_GroupCaption(True, Languages.GetText("{1001,3811}"), uiColumns, mGroups(groupId).Collapsed, g, iRect, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing)
      SetTrackedItems(uiTrackedItems, groupId)
    End If
    dy += iRect.Height
    dx += uiSIZE_CELL_HEIGHT
    ' The first row after each header gets mBackColor and the following rows alternate with
    ' mEvenBackColor. The flag toggles for every counted row, on screen or not, so the stripes
    ' stay put while scrolling.
    mNextItemIsOdd = True

    If Not mGroups(groupId).Collapsed Then
      For Each effect As xml_node In project("effects").Nodes
        ' A zero change with no value takes no row, on screen or off.
        If CType(effect("change"), Integer) = 0 AndAlso effect("value") Is Nothing Then Continue For
        iRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        If Not RectangleF.Intersect(g.VisibleClipBounds, iRect).IsEmpty Then
          Dim iBackColor As Color = mBackColor
          If Not mNextItemIsOdd Then iBackColor = mEvenBackColor

          ' The stat is found by the effect's stat id in Terraforming("stats").
          Dim iStat As xml_node = CType(Terraforming("stats").Nodes(effect("stat")), xml_node)
          Dim iIsAdditive As Boolean = iStat("dynamic")
          Dim iChange As Integer = effect("change")
          ' Normally a negative change is dark red and a positive one is green. The colors swap
          ' for a stat marked dynamic that also has range nodes.
          If iChange < 0 Then
            ' The format groups digits in threes separated by spaces, so 1234567 becomes "1 234
            ' 567". Trim removes the spaces the mask leaves in front of short numbers, and the
            ' final 0 makes zero print as "0".
            uiColumn.Text = "-" & Format(Math.Abs(iChange), "### ### ### ### ##0").Trim
            If iIsAdditive And iStat.Nodes.Count > 0 Then 'для аддитивных есть диапазон, где изменение идет в положительную сторону, так что красный это скорее плохо, чем зеленый.
              uiColumn.ForeColor = Color.Green
            Else
              uiColumn.ForeColor = Color.DarkRed
            End If
          ElseIf iChange > 0 Then
            uiColumn.Text = "+" & Format(Math.Abs(iChange), "### ### ### ### ##0").Trim
            If iIsAdditive And iStat.Nodes.Count > 0 Then 'для аддитивных есть диапазон, где изменение идет в положительную сторону, так что красный это скорее плохо, чем зеленый.
              uiColumn.ForeColor = Color.DarkRed
            Else
              uiColumn.ForeColor = Color.Green
            End If
          Else
            ' When the change is zero, the row shows the stat's absolute value in the normal text
            ' color.
            uiColumn.Text = Format(effect("value"), "### ### ### ### ##0").Trim
            uiColumn.ForeColor = mForeColor
          End If
          uiColumn.BackColor = iBackColor

          uiColumns = {uiColumn}
          uiTrackedItems = uiDraw_GroupItem(True, Languages.GetText(iStat("name")).Trim, uiColumns, g, iRect, uiF_NORMAL, iBackColor, mForeColor, False, False, False, False, Nothing)
          SetTrackedItems(uiTrackedItems, Nothing)
        End If
        dy += iRect.Height
        mNextItemIsOdd = Not mNextItemIsOdd
      Next
    End If
    iForeBrush.Dispose()
  End Sub

  ''' <summary>
  ''' Shows each required stat range. A stat with range nodes is drawn as a strip of colored value
  ''' boxes; a stat without them shows its minimum as a number.
  ''' </summary>
  Private Sub Paint_Project_Conditions(g As Graphics, dx As Integer, ByRef dy As Integer, project As xml_node)
    If project("conditions") Is Nothing OrElse project("conditions").Nodes.Count = 0 Then Exit Sub

    Dim iForeBrush As SolidBrush = New SolidBrush(mForeColor)
    Dim iRect As Rectangle
    Dim uiTrackedItems() As uiTRACKED_ITEM = Nothing
    Dim uiTrackedItem As uiTRACKED_ITEM = Nothing
    Dim uiColumn As uiGROUP_COLUMN = New uiGROUP_COLUMN("", uiF_BOLD, uiSF_LEFT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH * 2 + 3, uiSTYLES_STATE_ICON.NONE)
    Dim uiColumns() As uiGROUP_COLUMN = Nothing

    iRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
    Dim groupId As String = "conditions"
    SetGroup(groupId)
    If Not RectangleF.Intersect(g.VisibleClipBounds, iRect).IsEmpty Then
      uiTrackedItems = uiDraw_GroupCaption(True, Languages.GetText("{1001,3810}"), uiColumns, mGroups(groupId).Collapsed, g, iRect, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing)
      SetTrackedItems(uiTrackedItems, groupId)
    End If
    dy += iRect.Height
    dx += uiSIZE_CELL_HEIGHT
    mNextItemIsOdd = True

    If Not mGroups(groupId).Collapsed Then
      For Each iCondition As xml_node In project("conditions").Nodes
        Dim iStat As xml_node = CType(Terraforming("stats").Nodes(iCondition("stat")), xml_node)
        ' iMaxValue is the highest range end, or -1 when the stat has no ranges.
        Dim iMaxValue As Integer = GetStatMaxValus(iStat)
        Dim iMin As Integer = 0
        Dim iMax As Integer = iMaxValue
        ' The min and max attributes are state numbers, which GetStatValue turns into the end
        ' value of the range with that state. For example, min=2 with the state-2 range ending at
        ' 6 gives iMin = 6. The minvalue and maxvalue attributes come afterwards and override
        ' these with raw numbers.
        If iCondition("min") IsNot Nothing Then iMin = GetStatValue(iStat, CInt(iCondition("min")))
        If iCondition("max") IsNot Nothing Then iMax = GetStatValue(iStat, CInt(iCondition("max")))
        If iCondition("minvalue") IsNot Nothing Then iMin = CInt(iCondition("minvalue"))
        If iCondition("maxvalue") IsNot Nothing Then iMax = CInt(iCondition("maxvalue"))

        iRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        ' The row height is saved here because iRect is reused for the value boxes below, and dy
        ' has to advance by the row, not by a box.
        Dim iHeight As Integer = iRect.Height
        If Not RectangleF.Intersect(g.VisibleClipBounds, iRect).IsEmpty Then
          Dim iBackColor As Color = mBackColor
          If Not mNextItemIsOdd Then iBackColor = mEvenBackColor

          ' With no ranges, the column shows the minimum as a number. Otherwise the column text is
          ' empty and the boxes fill it.
          If iMaxValue = -1 Then
            uiColumn.Text = Format(iMin, "### ### ### ### ##0").Trim
          Else
            uiColumn.Text = ""
          End If
          uiColumn.BackColor = iBackColor

          uiColumns = {uiColumn}
          uiTrackedItems = uiDraw_GroupItem(True, Languages.GetText(iStat("name")).Trim, uiColumns, g, iRect, uiF_NORMAL, iBackColor, mForeColor, False, False, False, False, Nothing)
          SetTrackedItems(uiTrackedItems, Nothing)

          If iMaxValue > 0 Then
            ' The boxes sit inside the value column's drawn rectangle, starting 5 pixels in. Each
            ' box is a square as tall as that rectangle.
            Dim iValueBoxRect As Rectangle = uiTrackedItems(0).DrawRect
            Dim ix As Integer = iValueBoxRect.X + 5
            ' Values run from 1 to the stat maximum. When iMax is nonzero, only values inside
            ' iMin..iMax get a box, so 4..6 draws three filled boxes. When iMax is 0, every value
            ' gets an empty box.
            For i As Integer = 1 To iMaxValue
              Dim iIsRange As Boolean = False
              ' The tooltip text is wrapped at about 40 characters. A box is registered only when
              ' a description was found for its value.
              Dim iTip As String = GetStatValueDescription(iStat, i, 40)
              If i >= iMin And i <= iMax Then iIsRange = True
              If Not iIsRange And iMax <> 0 Then Continue For

              iRect = uiGetRectangle(ix, iValueBoxRect.Y, iValueBoxRect.Height, iValueBoxRect.Height)
              uiTrackedItem = uiDRAW_Valuebox(iIsRange, g, iRect, iBackColor, GetStatValueColor(iStat, i))
              If iTip IsNot Nothing Then
                uiTrackedItem.Tip = iTip
                SetTrackedItems(New uiTRACKED_ITEM() {uiTrackedItem})
              End If
              ' Boxes are placed side by side with no gap between them.
              ix += iValueBoxRect.Height
            Next
          End If
        End If
        dy += iHeight
        mNextItemIsOdd = Not mNextItemIsOdd
      Next
    End If
    iForeBrush.Dispose()
  End Sub

  ''' <summary>
  ''' Lists rebates. A row with a ware shows an amount followed by the text looked up for
  ''' "{1001,101}" and takes the ware's transport color. A row with a ware group shows a percentage
  ''' in the normal color.
  ''' </summary>
  Private Sub Paint_Project_Rebates(g As Graphics, dx As Integer, ByRef dy As Integer, project As xml_node)
    If project("rebates") Is Nothing OrElse project("rebates").Nodes.Count = 0 Then Exit Sub

    Dim iForeBrush As SolidBrush = New SolidBrush(mForeColor)
    Dim iRect As Rectangle
    Dim uiTrackedItems() As uiTRACKED_ITEM = Nothing
    Dim uiColumn As uiGROUP_COLUMN = New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE)
    Dim uiColumns() As uiGROUP_COLUMN = Nothing

    iRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
    Dim groupId As String = "rebates"
    SetGroup(groupId)
    If Not RectangleF.Intersect(g.VisibleClipBounds, iRect).IsEmpty Then
      uiTrackedItems = uiDraw_GroupCaption(True, Languages.GetText("{1001,3820}"), uiColumns, mGroups(groupId).Collapsed, g, iRect, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing)
      SetTrackedItems(uiTrackedItems, groupId)
    End If
    dy += iRect.Height
    dx += uiSIZE_CELL_HEIGHT
    mNextItemIsOdd = True

    If Not mGroups(groupId).Collapsed Then
      ' The column was built with header styling. It is switched to right-aligned bold before the
      ' rows are drawn.
      uiColumn.Format = uiSF_RIGHT
      uiColumn.Font = uiF_BOLD
      uiColumn.BackColor = mBackColor

      For Each iResource As xml_node In project("rebates").Nodes
        iRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        If Not RectangleF.Intersect(g.VisibleClipBounds, iRect).IsEmpty Then
          Dim iBackColor As Color = mBackColor
          If Not mNextItemIsOdd Then iBackColor = mEvenBackColor

          Dim iCaption As String = ""
          Dim iTransportColor As Color = mForeColor
          Dim iValue As Integer = CType(iResource("value"), Integer)
          Dim iNeedDraw As Boolean = False

          If iResource("ware") IsNot Nothing Then
            Dim iWare As xml_node = CType(Wares(iResource("ware")), xml_node)
            iCaption = iWare("name")
            iTransportColor = ui_WareTransportColor(iWare("transport"))
            uiColumn.Text = Format(iValue, "### ### ### ### ##0").Trim & " " & Languages.GetText("{1001,101}").Trim()
            iNeedDraw = True
          End If

          ' The ware-group check comes second, so a rebate that has both attributes is shown as a
          ' ware group.
          If iResource("waregroup") IsNot Nothing Then
            Dim iWareGroup As xml_node = CType(WaresDefaults("groups").Nodes(iResource("waregroup")), xml_node)
            iCaption = iWareGroup("name")
            iTransportColor = mForeColor
            uiColumn.Text = Format(iValue, "### ### ### ### ##0").Trim & "%"
            iNeedDraw = True
          End If

          ' A rebate with neither a ware nor a ware group is not drawn.
          If Not iNeedDraw Then Continue For

          uiColumn.BackColor = iBackColor

          uiColumns = {uiColumn}
          uiTrackedItems = uiDraw_GroupItem(True, Languages.GetText(iCaption).Trim, uiColumns, g, iRect, uiF_NORMAL, iBackColor, iTransportColor, False, False, False, False, Nothing)

          SetTrackedItems(uiTrackedItems, Nothing)
        End If
        dy += iRect.Height
        mNextItemIsOdd = Not mNextItemIsOdd
      Next
    End If
    iForeBrush.Dispose()
  End Sub

  ''' <summary>
  ''' Lists side effects in two columns, change and chance, matching the two labels on the header. A
  ''' row is one of three kinds: a stat side effect, a project-only side effect, or a setback.
  ''' </summary>
  Private Sub Paint_Project_SideEffects(g As Graphics, dx As Integer, ByRef dy As Integer, project As xml_node)
    If project("sideeffects") Is Nothing OrElse project("sideeffects").Nodes.Count = 0 Then Exit Sub

    Dim iForeBrush As SolidBrush = New SolidBrush(mForeColor)
    Dim iRect As Rectangle
    Dim uiTrackedItems() As uiTRACKED_ITEM = Nothing
    Dim uiColumn1 As uiGROUP_COLUMN = New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE)
    Dim uiColumn2 As uiGROUP_COLUMN = New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE)
    Dim uiColumns() As uiGROUP_COLUMN = Nothing

    iRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
    Dim groupId As String = "sideeffects"
    SetGroup(groupId)
    If Not RectangleF.Intersect(g.VisibleClipBounds, iRect).IsEmpty Then
      uiColumn1.Text = Languages.GetText("{1001,3817}").Trim
      uiColumn2.Text = Languages.GetText("{1001,3818}").Trim
      uiColumns = {uiColumn1, uiColumn2}
      uiTrackedItems = uiDraw_GroupCaption(True, Languages.GetText("{1001,3812}"), uiColumns, mGroups(groupId).Collapsed, g, iRect, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing)
      SetTrackedItems(uiTrackedItems, groupId)
    End If
    dy += iRect.Height
    dx += uiSIZE_CELL_HEIGHT
    mNextItemIsOdd = True

    If Not mGroups(groupId).Collapsed Then
      ' Both columns switch from header styling to right-aligned bold before the rows are drawn.
      uiColumn1.Format = uiSF_RIGHT
      uiColumn1.Font = uiF_BOLD
      uiColumn1.BackColor = mBackColor
      uiColumn2.Format = uiSF_RIGHT
      uiColumn2.Font = uiF_BOLD
      uiColumn2.BackColor = mBackColor

      For Each iSideEffect As xml_node In project("sideeffects").Nodes
        ' A stat side effect with a zero or missing chance, or with a zero change and no value,
        ' takes no row, on screen or off.
        If iSideEffect("stat") IsNot Nothing AndAlso CType(iSideEffect("chance"), Integer) <= 0 Then Continue For
        If iSideEffect("stat") IsNot Nothing AndAlso CType(iSideEffect("change"), Integer) = 0 AndAlso iSideEffect("value") Is Nothing Then Continue For
        iRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        If Not RectangleF.Intersect(g.VisibleClipBounds, iRect).IsEmpty Then
          Dim iBackColor As Color = mBackColor
          If Not mNextItemIsOdd Then iBackColor = mEvenBackColor
          Dim iNeedDraw As Boolean = False
          Dim iCaption As String = ""

          If iSideEffect("stat") IsNot Nothing Then
            Dim iStat As xml_node = CType(Terraforming("stats").Nodes(iSideEffect("stat")), xml_node)
            iCaption = iStat("name")
            Dim iChange As Integer = CType(iSideEffect("change"), Integer)
            Dim iChance As Integer = CType(iSideEffect("chance"), Integer)
            ' Here a negative change is lime green and a positive one dark red. The chance column
            ' always takes the change column's color.
            If iChange < 0 Then
              uiColumn1.Text = "-" & Format(Math.Abs(iChange), "### ### ### ### ##0").Trim
              uiColumn1.ForeColor = Color.LimeGreen
            ElseIf iChange > 0 Then
              uiColumn1.Text = "+" & Format(Math.Abs(iChange), "### ### ### ### ##0").Trim
              uiColumn1.ForeColor = Color.DarkRed
            Else
              uiColumn1.Text = Format(iSideEffect("value"), "### ### ### ### ##0").Trim
              uiColumn1.ForeColor = mForeColor
            End If
            uiColumn2.Text = Format(iChance, "### ### ### ### ##0").Trim & "%"
            uiColumn2.ForeColor = uiColumn1.ForeColor

            ' When a linked project is found, the caption becomes the project name followed by the
            ' stat name inside the literal \( and \) sequences. The whole string then goes through
            ' Languages.GetText.
            If iSideEffect("project") IsNot Nothing Then
              Dim iProject As xml_node = CType(Terraforming("projects").Nodes(iSideEffect("project")), xml_node)
              If iProject IsNot Nothing Then
                iCaption = iProject("name") & " \(" & iCaption & "\)"
              End If
            End If
            iNeedDraw = True
          ElseIf iSideEffect("project") IsNot Nothing Then
            iCaption = iSideEffect("text")
            Dim iProject As xml_node = CType(Terraforming("projects").Nodes(iSideEffect("project")), xml_node)
            If iProject IsNot Nothing Then
              iCaption = iProject("name") & " \(" & iCaption & "\)"
            End If
            uiColumn1.Text = ""
            uiColumn2.Text = Format(iSideEffect("chance"), "### ### ### ### ##0").Trim & "%"
            uiColumn2.ForeColor = Color.DarkRed
            iNeedDraw = True
          ElseIf iSideEffect("setback") IsNot Nothing Then
            iCaption = "{1001,3817}"
            uiColumn1.Text = iSideEffect("setback")
            uiColumn1.ForeColor = Color.DarkRed
            uiColumn2.Text = iSideEffect("chance") & "%"
            uiColumn2.ForeColor = Color.DarkRed
            iNeedDraw = True
          End If

          ' Side effects that match none of the three kinds are not drawn.
          If Not iNeedDraw Then Continue For

          uiColumn1.BackColor = iBackColor
          uiColumn2.BackColor = iBackColor
          uiColumns = {uiColumn1, uiColumn2}
          uiTrackedItems = uiDraw_GroupItem(True, Languages.GetText(iCaption).Trim, uiColumns, g, iRect, uiF_NORMAL, iBackColor, mForeColor, False, False, False, False, Nothing)

          SetTrackedItems(uiTrackedItems, Nothing)
        End If
        dy += iRect.Height
        mNextItemIsOdd = Not mNextItemIsOdd
      Next
    End If
    iForeBrush.Dispose()
  End Sub

  ''' <summary>
  ''' Lists the resources to supply, with amounts and prices based on each ware's price.max,
  ''' followed by a total row. The section is left out entirely when the base cost works out to
  ''' zero.
  ''' </summary>
  Private Sub Paint_Project_Resources(g As Graphics, dx As Integer, ByRef dy As Integer, project As xml_node)
    If project("resources") Is Nothing OrElse project("resources").Nodes.Count = 0 Then Exit Sub

    Dim iForeBrush As SolidBrush = New SolidBrush(mForeColor)
    Dim iRect As Rectangle
    Dim uiTrackedItems() As uiTRACKED_ITEM = Nothing
    Dim uiColumnAmount As uiGROUP_COLUMN = New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE)
    Dim uiColumnPrice As uiGROUP_COLUMN = New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE)
    Dim uiColumns() As uiGROUP_COLUMN = Nothing
    ' The required price is read from the project node, and the base cost is the sum of price.max
    ' times amount over all resources.
    Dim needMoney As Long = project("resources.price")
    Dim projectPrice As Long = 0
    For Each reasource As xml_node In project("resources").Nodes
      Dim ware As xml_node = CType(Wares(reasource("ware")), xml_node)
      projectPrice += ware("price.max") * reasource("amount")
    Next
    If projectPrice = 0 Then Exit Sub
    Dim iMultiplier As Integer = 1
    ' Amounts are scaled by a whole-number multiplier so the listed cost approaches
    ' resources.price. For example, a required 1 000 000 over a base cost of 300 000 gives
    ' Fix(3.33) = 3, so amounts are tripled and 900 000 is listed. Without a required price, or
    ' with one below the base cost, the base amounts are shown.
    If needMoney > 0 Then iMultiplier = Math.Max(1, CInt(Fix(needMoney / projectPrice)))

    iRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
    Dim groupId As String = "resources"
    SetGroup(groupId)
    If Not RectangleF.Intersect(g.VisibleClipBounds, iRect).IsEmpty Then
      uiColumnAmount.Text = Languages.GetText("{1001,1202}")
      uiColumnPrice.Text = Languages.GetText("{1001,3284}")
      uiColumns = {uiColumnAmount, uiColumnPrice}
      uiTrackedItems = uiDraw_GroupCaption(True, Languages.GetText("{1001,7411}"), uiColumns, mGroups(groupId).Collapsed, g, iRect, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing)
      SetTrackedItems(uiTrackedItems, groupId)
    End If
    dy += iRect.Height
    dx += uiSIZE_CELL_HEIGHT
    mNextItemIsOdd = True

    If Not mGroups(groupId).Collapsed Then
      uiColumnAmount.Format = uiSF_RIGHT
      uiColumnAmount.Font = uiF_BOLD
      uiColumnAmount.BackColor = mBackColor
      uiColumnPrice.Format = uiSF_RIGHT
      uiColumnPrice.Font = uiF_BOLD
      uiColumnPrice.BackColor = mBackColor
      Dim iTotalPrice As Long = 0

      ' The total uses the same multiplier and the same price.max as the rows, so it equals the
      ' sum of the row prices.
      For Each iResource As xml_node In project("resources").Nodes
        ' The total counts every row, drawn or not.
        iTotalPrice += CLng(iResource("amount") * iMultiplier) * CType(Wares(iResource("ware")), xml_node)("price.max")
        iRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        If Not RectangleF.Intersect(g.VisibleClipBounds, iRect).IsEmpty Then
          Dim iBackColor As Color = mBackColor
          If Not mNextItemIsOdd Then iBackColor = mEvenBackColor

          Dim iWare As xml_node = CType(Wares(iResource("ware")), xml_node)
          Dim iTransportColor As Color = ui_WareTransportColor(iWare("transport"))

          ' For example, an amount of 50, a multiplier of 3 and a price.max of 200 give an amount
          ' of 150 and a price of 30 000.
          Dim iAmount As Long = iResource("amount") * iMultiplier
          Dim iPrice As Long = iAmount * iWare("price.max")

          uiColumnAmount.Text = Format(iAmount, "### ### ### ### ##0").Trim
          uiColumnPrice.Text = Format(iPrice, "### ### ### ### ##0").Trim & " " & Languages.GetText("{1001,101}").Trim
          uiColumnAmount.BackColor = iBackColor
          uiColumnPrice.BackColor = iBackColor

          uiColumns = {uiColumnAmount, uiColumnPrice}
          uiTrackedItems = uiDraw_GroupItem(True, Languages.GetText(iWare("name")).Trim, uiColumns, g, iRect, uiF_NORMAL, iBackColor, iTransportColor, False, False, False, False, Nothing)

          SetTrackedItems(uiTrackedItems, Nothing)
        End If
        dy += iRect.Height
        mNextItemIsOdd = Not mNextItemIsOdd
      Next
      ' The total row follows the last resource and takes the next stripe color. It has only the
      ' price column, and passes one extra alignment argument.
      iRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
      If Not RectangleF.Intersect(g.VisibleClipBounds, iRect).IsEmpty Then

        Dim iBackColor As Color = mBackColor
        If Not mNextItemIsOdd Then iBackColor = mEvenBackColor
        uiColumnPrice.Text = Format(iTotalPrice, "### ### ### ### ##0").Trim & " " & Languages.GetText("{1001,101}").Trim
        uiColumnPrice.BackColor = iBackColor
        uiColumns = {uiColumnPrice}
        uiTrackedItems = uiDraw_GroupItem(True, Languages.GetText("{1001,2442}").Trim, uiColumns, g, iRect, uiF_NORMAL, iBackColor, mForeColor, False, False, False, False, Nothing, uiSF_RIGHT)
        SetTrackedItems(uiTrackedItems, Nothing)
      End If
      dy += iRect.Height
      mNextItemIsOdd = Not mNextItemIsOdd
    End If

    iForeBrush.Dispose()
  End Sub

  ''' <summary>
  ''' Lists delivered wares with their amounts. Each ware is resolved from the delivery's macro
  ''' through GetWareByRef, and its name is colored by its transport type.
  ''' </summary>
  Private Sub Paint_Project_Deliveries(g As Graphics, dx As Integer, ByRef dy As Integer, project As xml_node)
    If project("deliveries") Is Nothing OrElse project("deliveries").Nodes.Count = 0 Then Exit Sub

    Dim iForeBrush As SolidBrush = New SolidBrush(mForeColor)
    Dim iRect As Rectangle
    Dim uiTrackedItems() As uiTRACKED_ITEM = Nothing
    Dim uiColumn As uiGROUP_COLUMN = New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH * 2 + 3, uiSTYLES_STATE_ICON.NONE)
    Dim uiColumns() As uiGROUP_COLUMN = Nothing

    iRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
    Dim groupId As String = "deliveries"
    SetGroup(groupId)
    If Not RectangleF.Intersect(g.VisibleClipBounds, iRect).IsEmpty Then

      uiColumn.Text = Languages.GetText("{1001,1202}")
      uiColumns = {uiColumn}
      uiTrackedItems = uiDraw_GroupCaption(True, Languages.GetText("{1001,8}"), uiColumns, mGroups(groupId).Collapsed, g, iRect, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing)
      SetTrackedItems(uiTrackedItems, groupId)
    End If
    dy += iRect.Height
    dx += uiSIZE_CELL_HEIGHT
    mNextItemIsOdd = True

    If Not mGroups(groupId).Collapsed Then
      uiColumn.Format = uiSF_RIGHT
      uiColumn.Font = uiF_BOLD
      uiColumn.BackColor = mBackColor

      For Each iDelivery As xml_node In project("deliveries").Nodes
        iRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        If Not RectangleF.Intersect(g.VisibleClipBounds, iRect).IsEmpty Then
          Dim iBackColor As Color = mBackColor
          If Not mNextItemIsOdd Then iBackColor = mEvenBackColor
          Dim iWare As xml_node = GetWareByRef(iDelivery("macro"))
          Dim iTransportColor As Color = ui_WareTransportColor(iWare("transport"))

          Dim iAmount As Long = CLng(iDelivery("amount"))
          uiColumn.Text = Format(iAmount, "### ### ### ### ##0").Trim
          uiColumn.BackColor = iBackColor

          uiColumns = {uiColumn}
          uiTrackedItems = uiDraw_GroupItem(True, Languages.GetText(iWare("name")).Trim, uiColumns, g, iRect, uiF_NORMAL, iBackColor, iTransportColor, False, False, False, False, Nothing)

          SetTrackedItems(uiTrackedItems, Nothing)
        End If
        dy += iRect.Height
        mNextItemIsOdd = Not mNextItemIsOdd
      Next
    End If
    iForeBrush.Dispose()
  End Sub

  ''' <summary>
  ''' Lists the names of the projects this project removes. These rows have no value columns.
  ''' </summary>
  Private Sub Paint_Project_RemovedProjects(g As Graphics, dx As Integer, ByRef dy As Integer, project As xml_node)
    If project("removedprojects") Is Nothing OrElse project("removedprojects").Nodes.Count = 0 Then Exit Sub

    Dim iForeBrush As SolidBrush = New SolidBrush(mForeColor)
    Dim iRect As Rectangle
    Dim uiTrackedItems() As uiTRACKED_ITEM = Nothing

    iRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
    Dim groupId As String = "removedprojects"
    SetGroup(groupId)
    If Not RectangleF.Intersect(g.VisibleClipBounds, iRect).IsEmpty Then
      uiTrackedItems = uiDraw_GroupCaption(True, Languages.GetText("{1001,3848}"), Nothing, mGroups(groupId).Collapsed, g, iRect, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing)
      SetTrackedItems(uiTrackedItems, groupId)
    End If
    dy += iRect.Height
    dx += uiSIZE_CELL_HEIGHT
    mNextItemIsOdd = True

    If Not mGroups(groupId).Collapsed Then

      For Each iRemovedProject As xml_node In project("removedprojects").Nodes
        ' Ids not found in the project list are skipped, on screen or off.
        If Not Terraforming("projects").Nodes.Contains(iRemovedProject("id")) Then Continue For
        iRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        If Not RectangleF.Intersect(g.VisibleClipBounds, iRect).IsEmpty Then
          Dim iBackColor As Color = mBackColor
          If Not mNextItemIsOdd Then iBackColor = mEvenBackColor
          Dim iRemovedProjectNode As xml_node = CType(Terraforming("projects").Nodes(iRemovedProject("id")), xml_node)
          uiTrackedItems = uiDraw_GroupItem(True, Languages.GetText(iRemovedProjectNode("name")).Trim, Nothing, g, iRect, uiF_NORMAL, iBackColor, mForeColor, False, False, False, False, Nothing)
          SetTrackedItems(uiTrackedItems, Nothing)
        End If
        dy += iRect.Height
        mNextItemIsOdd = Not mNextItemIsOdd
      Next
    End If
    iForeBrush.Dispose()
  End Sub

  ''' <summary>
  ''' Registers only the drawn items that have something to act on, chosen by their style.
  ''' Collapsers need a group id and get that group as their Tag. Column, text and value-box items
  ''' need tip text and get a new ToolTip. Items of any other style are dropped, and a Nothing or
  ''' empty array does nothing.
  ''' </summary>
  Private Sub SetTrackedItems(trackedItems() As uiTRACKED_ITEM, Optional group_Id As String = Nothing)
    If trackedItems Is Nothing OrElse trackedItems.Length = 0 Then Exit Sub

    For Each uiTrackedItem As uiTRACKED_ITEM In trackedItems
      Select Case uiTrackedItem.Style
        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
          If group_Id Is Nothing OrElse group_Id.Length = 0 Then Continue For
          uiTrackedItem.Tag = mGroups(group_Id)
          mTrackedItems.Add(uiTrackedItem, Nothing, Nothing, Nothing)

        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
          If uiTrackedItem.Tip.Length = 0 Then Continue For
          uiTrackedItem.ToolTip = New ToolTip
          mTrackedItems.Add(uiTrackedItem, Nothing, Nothing, Nothing)

        Case uiSTYLES_TRACKED_ITEM.ValueBox
          If uiTrackedItem.Tip.Length Then
            uiTrackedItem.ToolTip = New ToolTip
            mTrackedItems.Add(uiTrackedItem, Nothing, Nothing, Nothing)
          End If

      End Select
    Next
  End Sub

  ''' <summary>
  ''' Returns the largest range end of the stat, so ends 3, 7 and 5 give 7. A stat with no range
  ''' nodes gives -1, which Paint_Project_Conditions reads as a plain numeric stat.
  ''' </summary>
  Private Function GetStatMaxValus(stat As xml_node) As Integer
    Dim iResult As Integer = -1
    For Each range As xml_node In stat.Nodes
      If range("end") > iResult Then iResult = CInt(range("end"))
    Next
    Return iResult
  End Function
  ''' <summary>
  ''' Maps a state number to the end value of the first range with that state. It returns 0 when no
  ''' range matches.
  ''' </summary>
  Private Function GetStatValue(stat As xml_node, state As Integer) As Integer
    For Each range As xml_node In stat.Nodes
      If range("state") = state Then
        Return range("end")
      End If
    Next
    Return 0
  End Function
  ''' <summary>
  ''' Picks the r, g and b of the first range, in node order, whose end is at least the value. It
  ''' returns mForeColor when no range matches.
  ''' </summary>
  Private Function GetStatValueColor(stat As xml_node, value As Integer) As Color
    Dim valueBegin As Integer = 0
    For Each range As xml_node In stat.Nodes
      If value >= valueBegin And value <= range("end") Then
        Dim r As Integer = range("r")
        Dim g As Integer = range("g")
        Dim b As Integer = range("b")
        ' Pure white is turned into black. After that, any color with full red and green, such as
        ' (255, 255, 0), is returned as Gold.
        If r = 255 And g = 255 And b = 255 Then
          r = 0
          g = 0
          b = 0
        End If
        If r = 255 And g = 255 Then Return Color.Gold
        Return Color.FromArgb(r, g, b)
      End If
    Next
    Return mForeColor
  End Function
  ''' <summary>
  ''' Tooltip text for one stat value, as "value: description", wrapped to about lineLength
  ''' characters per line.
  ''' </summary>
  Private Function GetStatValueDescription(stat As xml_node, value As Integer, Optional lineLength As Integer = -1) As String
    ' Uses the first range whose end is at least the value and which has a description. It returns
    ' Nothing when no such range exists.
    Dim valueBegin As Integer = 0
    For Each range As xml_node In stat.Nodes
      If value >= valueBegin And value <= range("end") Then
        If range("description") IsNot Nothing Then
          Dim iResult As String = value.ToString & ": " & Languages.GetText(range("description")).Trim
          ' Zero or negative lineLength returns the text unwrapped; text no longer than the
          ' limit is also returned as is.
          If lineLength <= 0 Then
            Return iResult
          Else
            If iResult.Length > lineLength Then
              Dim iStart As Integer = 0
              Dim iWorkString As String = ""
              Dim iResultString As String = ""
              Dim iIndx As Integer
              ' Words are appended until the current chunk reaches lineLength characters, and
              ' the line breaks after that word, so a line can run past the limit. Once no space
              ' is left, the rest of the string, including any chunk not yet broken, becomes the
              ' last line. With 40, a 60-character text breaks at the first word end that brings
              ' the chunk to 40.
              Do
                ' InStr and Mid are 1-based. iStart is the position of the last space already
                ' added to the current chunk.
                iIndx = InStr(iStart + 1, iResult, " ")
                If iIndx = 0 Then
                  If iResultString.Length = 0 Then
                    iResultString = iResult.Trim
                  Else
                    iResultString &= vbCrLf & iResult.Trim
                  End If
                  Exit Do
                End If
                ' Adds the next word with its trailing space. For "aaa bbb ccc" with a limit of 5,
                ' the chunk reaches "aaa bbb " (8 characters), which becomes the first line, and
                ' "ccc" is left as the last line.
                iWorkString &= Strings.Mid(iResult, iStart + 1, iIndx - iStart)
                If iWorkString.Length >= lineLength Then
                  If iResultString.Length = 0 Then
                    iResultString = iWorkString.Trim
                  Else
                    iResultString &= vbCrLf & iWorkString.Trim
                  End If
                  ' The finished chunk is cut off the front of iResult, and scanning restarts from
                  ' the start of what remains.
                  iResult = Strings.Mid(iResult, iWorkString.Length + 1, iResult.Length)
                  iStart = 0
                  iWorkString = ""
                Else
                  iStart = iIndx
                End If
              Loop
              Return iResultString
            Else
              Return iResult
            End If
          End If
        End If
      End If
    Next
    Return Nothing
  End Function

End Class
