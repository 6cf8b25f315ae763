Partial Public Class page_ComplexList
  Inherits ui_Page_Template


  ''' <summary>
  ''' Paints one storage cell and registers its hover tooltip. The cell is filled in the row's
  ''' alternating colour, and a frame inset by 4 pixels is drawn in the given colour. The total
  ''' volume of the stored wares then fills part of that frame. For example, a 200-pixel cell gives
  ''' a 192-pixel frame; with capacity 1000 and a load of 250 the bar is 48 pixels wide.
  ''' </summary>
  Private Sub Paint_StorageProgressbar(g As Graphics, storage As xml_node, rectPaint As Rectangle, color As Color)
    Dim backColor As Color = Me.mBackColor

    If Not Me.mNextItemIsOdd Then
      backColor = Me.mEvenBackColor
    End If

    Dim brush1 As New SolidBrush(backColor)
    Dim penBorder As New Pen(color, 1)
    Dim brush2 As New SolidBrush(color)
    g.FillRectangle(brush1, rectPaint)

    ' The same brush is reused with the base back colour, so the inside of the frame keeps that
    ' colour on both odd and even rows and only the 4-pixel margin alternates.
    brush1.Color = Me.mBackColor
    rectPaint.X += 4
    rectPaint.Width -= 8
    rectPaint.Y += 4
    rectPaint.Height -= 8
    g.FillRectangle(brush1, rectPaint)
    g.DrawRectangle(penBorder, rectPaint)

    ' Capacity is the denominator of the bar ratio further down.
    Dim capacity As Long = CLng(storage("capacity"))
    ' The load stays 0 when the storage has no wares node, so such a storage gets neither a
    ' tooltip nor a filled bar.
    Dim currLoad As Long = 0

    Dim wareList As New Collection
    ' Everything about the tooltip is built only in this branch, so a storage without wares is
    ' never added to mTrackedItems.
    If storage("wares") IsNot Nothing Then
      For Each xwares As xml_node In storage("wares").Nodes
        Dim wareID As String = xwares("id")
        ' A fresh node per ware combines the stored amount with the name and unit volume looked up
        ' in the global Wares table by id.
        Dim nwares As New xml_node("ware")
        nwares("id") = wareID
        nwares("name") = Wares(wareID)("name")
        nwares("amount") = xwares("amount")
        nwares("volume") = Wares(wareID)("volume") * xwares("amount")
        ' The ware id is used as the Collection key, so each id may appear only once per storage;
        ' a second Add with the same key raises an ArgumentException.
        wareList.Add(nwares, wareID)
        ' The load is counted in volume, not pieces: for example, 30 units of a ware with volume
        ' 10 add 300 to currLoad.
        currLoad += Wares(wareID)("volume") * xwares("amount")
      Next

      ' sort by name

      SortBalance(wareList, ui_draw.uiSortMethods.Name)

      Dim tipItems As New Collection

      For Each nwares As xml_node In wareList
        Dim TTS As New ui_draw.ToolTipInfoString
        TTS.IsGroupCaption = False
        TTS.Caption = Languages.GetText(nwares("name"))
        TTS.SignState = ui_draw.uiSTYLES_STATE_ICON.NONE
        ' Spaces in the format act as literal group separators and unused # places drop out,
        ' leaving leading blanks that Trim removes. 1234567 becomes "1 234 567". Math.Abs makes
        ' negative amounts show without a sign.
        TTS.Status = Format(Math.Abs(nwares("amount")), "### ### ### ##0").Trim
        TTS.StatusColor = color
        tipItems.Add(TTS)
      Next

      ' caption

      Dim ttsCaption As New ui_draw.ToolTipInfoString
      ttsCaption.IsGroupCaption = True
      ttsCaption.Caption = Languages.GetText(storage("name")) & ":"
      ttsCaption.SignState = ui_draw.uiSTYLES_STATE_ICON.NCLASS
      ' The caption is inserted before index 1, so it ends up first, above the name-sorted ware
      ' lines.
      tipItems.Add(ttsCaption, , 1)

      ' tooltip

      Dim tipStorage As New ui_draw.uiTRACKED_ITEM
      ' Index 1 is the caption inserted just above, so the tracked item's tip text is the storage
      ' name followed by a colon.
      tipStorage.Tip = tipItems(1).Caption
      tipStorage.Tag = storage
      tipStorage.ToolTip = New ToolTip()
      tipStorage.ToolTip.OwnerDraw = True
      ' The owner-drawn tooltip carries its line list in Tag. The Popup and Draw handlers hooked
      ' up below are given this same ToolTip.
      tipStorage.ToolTip.Tag = tipItems
      tipStorage.TrackRect = rectPaint
      ' The popup handler is called once by hand with synthetic event args. The ToolTipSize it
      ' leaves in those args becomes the tracked item's draw rectangle before any real hover
      ' happens.
      Dim toolTipArgs As New PopupEventArgs(My.Forms.Form_Main, Me.Container, False, Nothing)
      ui_draw.SignToolTip_Popup(tipStorage.ToolTip, toolTipArgs)
      tipStorage.DrawRect = ui_draw.uiGetRectangle(0, 0, toolTipArgs.ToolTipSize.Width, toolTipArgs.ToolTipSize.Height)
      AddHandler tipStorage.ToolTip.Popup, AddressOf StationToolTip_Popup
      AddHandler tipStorage.ToolTip.Draw, AddressOf StationToolTip_Draw
      ' The storage tooltip is inserted at the front of mTrackedItems rather than appended, with
      ' no key.
      Me.mTrackedItems.Add(tipStorage, Nothing, 1)
    End If

    ' balance bar

    If currLoad > 0 Then
      ' The inset frame width is scaled by the load ratio, so the bar starts at the frame's left
      ' edge.
      rectPaint.Width = CInt((currLoad / capacity) * rectPaint.Width)
      g.FillRectangle(brush2, rectPaint)
    End If

    ' Both brushes and the pen are created on every paint, so they are released here.
    brush1.Dispose()
    penBorder.Dispose()
    brush2.Dispose()
  End Sub

  ''' <summary>
  ''' Paints one dock row of fixed group height and registers its interactive parts in
  ''' mTrackedItems. dy is ByRef and always grows by the row height, even when the row lies outside
  ''' the visible clip and is skipped. This keeps every later row at the same position whether or
  ''' not earlier rows were drawn.
  ''' </summary>
  Private Sub Paint_Dock(g As Graphics, dx As Integer, ByRef dy As Integer, connection As xml_node, station As xml_node)
    Dim ddy As Integer = ui_draw.uiSIZE_GROUP_HEIGHT
    ' The row spans from dx to 5 pixels short of the visible clip width.
    Dim rectDraw As Rectangle = ui_draw.uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), ddy)
    If RectangleF.Intersect(g.VisibleClipBounds, rectDraw).IsEmpty Then
      dy += rectDraw.Height : Return
    End If

    Dim backColor As Color = Me.mBackColor
    If Not Me.mNextItemIsOdd Then
      backColor = Me.mEvenBackColor
    End If

    ' The info column is one and a half cells wide, truncated, plus 4 pixels. For example, a cell
    ' width of 40 gives 60 + 3 + 1 = 64.
    Dim lw As Integer = CInt(Fix(ui_draw.uiSIZE_CELL_WIDTH * 1.5) + 3 + 1)

    Dim cols() As ui_draw.uiGROUP_COLUMN = Nothing

    Dim s As New ui_draw.uiGROUP_COLUMN("", ui_draw.uiF_BOLD, ui_draw.uiSF_RIGHT, backColor, Me.mForeColor, lw, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
    ' ReDim Preserve on a Nothing array creates a one-element array that holds the single info
    ' column.
    ReDim Preserve cols(0)
    cols(cols.Length - 1) = s

    Dim itemColor As Color = Me.mForeColor
    ' Virtual connections are drawn in blue. The disabled check further down comes later and
    ' overrides this with the dimmed colour.
    If connection("virtual") = 1 Then
      itemColor = Color.Blue
    End If
    Dim iEnabled As Boolean = connection("enabled")
    ' A row is selected when its connection key equals the page's stored selected item.
    Dim iSelected As Boolean = Me.mSelectedItem = connection("key")
    Dim buildTitle As String = Languages.GetText(connection("name")).Trim
    Dim hullState As Single = GetModuleHullState(connection)
    ' The hull percentage is appended only for damaged modules and is truncated, not rounded. For
    ' example, 0.876 shows as 87%.
    If hullState < 1 Then
      buildTitle &= " (" & Languages.GetText("{1001,1}: ") & CStr(Fix(hullState * 100)) & "%)"
    End If

    s.Text = GetDockInfo(connection("macro"), Nothing, 1)

    Dim buttons() As String = GetModuleButtons(connection)

    If iEnabled = False Then
      s.ForeColor = SystemColors.ControlDark
      itemColor = SystemColors.ControlDark
    End If

    Dim states() As ui_draw.uiSTYLES_STATE_ICON = Nothing
    Dim exclamations As Collection = Nothing

    ' Loadout info is optional; when it exists it supplies the single state icon and the list of
    ' exclamations used by the AddSign tooltips.
    Dim buildInfo As xml_node = GetBuildmoduleLoadoutInfo(connection, station, Nothing)
    If buildInfo IsNot Nothing Then
      ReDim Preserve states(0)
      states(0) = buildInfo("sign")
      exclamations = buildInfo("exclamations")
    End If

    ' The shared drawing routine paints the row and returns one tracked item per clickable or
    ' hoverable part. Each part is then tagged and registered according to its style.
    Dim trackedItems() As ui_draw.uiTRACKED_ITEM = ui_draw.uiDraw_GroupItem(True, buildTitle, cols, g, rectDraw, ui_draw.uiF_BOLD, backColor, itemColor, False, True, iEnabled, iSelected, buttons, Nothing, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, states, True)
    For Each t As ui_draw.uiTRACKED_ITEM In trackedItems
      Select Case t.Style
        ' Text parts are re-styled as station modules and tagged with the connection. A ToolTip is
        ' created only when the tip string is not empty, because a non-zero Length converts to
        ' True.
        Case ui_draw.uiSTYLES_TRACKED_ITEM.Text
          t.Tag = connection
          t.ForeColor = itemColor
          t.Style = ui_draw.uiSTYLES_TRACKED_ITEM.StationModule
          If t.Tip.Length Then t.ToolTip = New ToolTip
          Me.mTrackedItems.Add(t)
        ' Column parts are registered only when they carry a tip; otherwise they are dropped.
        Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupColumn
          If t.Tip.Length Then
            t.ToolTip = New ToolTip
            Me.mTrackedItems.Add(t)
          End If
        Case ui_draw.uiSTYLES_TRACKED_ITEM.CheckBox
          t.Tag = connection
          ' "enabled" is a fixed marker string in Tip, not display text; the connection in Tag
          ' identifies which module the checkbox belongs to.
          t.Tip = "enabled"
          Me.mTrackedItems.Add(t)
        Case ui_draw.uiSTYLES_TRACKED_ITEM.SVGButton
          ' The button name in Tag must be read here, before the next step replaces Tag with an
          ' array pairing that name with the connection.
          Select Case t.Tag
            Case "button_copy"
              t.Tip = Languages.GetText("{1001,7947}").Trim
              t.ToolTip = New ToolTip
            Case "button_remove"
              t.Tip = Languages.GetText("{1001,6702}: {1001,56}").Trim
              t.ToolTip = New ToolTip
          End Select
          t.Tag = New Object() {t.Tag, connection}
          Me.mTrackedItems.Add(t)
        Case ui_draw.uiSTYLES_TRACKED_ITEM.AddSign
          ' Without exclamations the state sign is neither given a tooltip nor registered.
          If exclamations Is Nothing Then Continue For
          SetStateTooltipCallback(t, connection, exclamations)
          t.Style = ui_draw.uiSTYLES_TRACKED_ITEM.StationMilitary
          ' The sign is kept only if SetStateTooltipCallback attached a ToolTip to it; that
          ' tooltip is then switched on.
          If t.ToolTip IsNot Nothing Then
            t.ToolTip.Active = True
            Me.mTrackedItems.Add(t)
          End If
      End Select
    Next

    dy += rectDraw.Height
    dx += ui_draw.uiSIZE_CELL_HEIGHT
  End Sub

  ''' <summary>
  ''' Paints one defence module row in the same layout as a dock row. The info column text comes
  ''' from GetDefenceInfo, and the title is not trimmed. dy likewise always advances by the row
  ''' height, even for off-screen rows.
  ''' </summary>
  Private Sub Paint_Defence(g As Graphics, dx As Integer, ByRef dy As Integer, connection As xml_node, station As xml_node)
    Dim ddy As Integer = ui_draw.uiSIZE_GROUP_HEIGHT - 0
    Dim rectDraw As Rectangle = ui_draw.uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), ddy)
    If RectangleF.Intersect(g.VisibleClipBounds, rectDraw).IsEmpty Then
      dy += rectDraw.Height : Return
    End If

    Dim backColor As Color = Me.mBackColor
    If Not Me.mNextItemIsOdd Then
      backColor = Me.mEvenBackColor
    End If

    Dim sdThumbnailInfo As String = GetDefenceInfo(connection("macro"), Nothing, 1)
    ' Same column width as the dock row: one and a half cells, truncated, plus 4 pixels.
    Dim sdThumbnailInfoWidth As Integer = CInt(Fix(ui_draw.uiSIZE_CELL_WIDTH * 1.5) + 3 + 1)

    Dim cols() As ui_draw.uiGROUP_COLUMN = Nothing

    Dim s As New ui_draw.uiGROUP_COLUMN("", ui_draw.uiF_BOLD, ui_draw.uiSF_RIGHT, backColor, Me.mForeColor, sdThumbnailInfoWidth, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
    ReDim Preserve cols(0)
    cols(cols.Length - 1) = s

    Dim itemColor As Color = Me.mForeColor
    If connection("virtual") = 1 Then
      itemColor = Color.Blue
    End If
    Dim iEnabled As Boolean = connection("enabled")
    Dim iSelected As Boolean = Me.mSelectedItem = connection("key")
    Dim buildTitle As String = Languages.GetText(connection("name"))
    Dim hullState As Single = GetModuleHullState(connection)
    ' Same truncated hull suffix as the dock row, shown only below full hull.
    If hullState < 1 Then
      buildTitle &= " (" & Languages.GetText("{1001,1}: ") & CStr(Fix(hullState * 100)) & "%)"
    End If

    s.Text = sdThumbnailInfo

    Dim buttons() As String = GetModuleButtons(connection)

    If iEnabled = False Then
      s.ForeColor = SystemColors.ControlDark
      itemColor = SystemColors.ControlDark
    End If

    Dim states() As ui_draw.uiSTYLES_STATE_ICON = Nothing
    Dim exclamations As Collection = Nothing

    ' The loadout sign and exclamations are looked up the same way as for docks, and they drive
    ' the AddSign handling further down.
    Dim buildInfo As xml_node = GetBuildmoduleLoadoutInfo(connection, station, Nothing)
    If buildInfo IsNot Nothing Then
      ReDim Preserve states(0)
      states(0) = buildInfo("sign")
      exclamations = buildInfo("exclamations")
    End If

    Dim trackedItems() As ui_draw.uiTRACKED_ITEM = ui_draw.uiDraw_GroupItem(True, buildTitle, cols, g, rectDraw, ui_draw.uiF_BOLD, backColor, itemColor, False, True, iEnabled, iSelected, buttons, Nothing, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, states, True)
    For Each t As ui_draw.uiTRACKED_ITEM In trackedItems
      Select Case t.Style
        Case ui_draw.uiSTYLES_TRACKED_ITEM.Text
          t.Tag = connection
          t.ForeColor = itemColor
          t.Style = ui_draw.uiSTYLES_TRACKED_ITEM.StationModule
          If t.Tip.Length Then t.ToolTip = New ToolTip
          Me.mTrackedItems.Add(t)
        Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupColumn
          If t.Tip.Length Then
            t.ToolTip = New ToolTip
            Me.mTrackedItems.Add(t)
          End If
        Case ui_draw.uiSTYLES_TRACKED_ITEM.CheckBox
          t.Tag = connection
          t.Tip = "enabled"
          Me.mTrackedItems.Add(t)
        Case ui_draw.uiSTYLES_TRACKED_ITEM.SVGButton
          ' The button name is read before Tag is overwritten with the name and connection pair.
          Select Case t.Tag
            Case "button_copy"
              t.Tip = Languages.GetText("{1001,7947}").Trim
              t.ToolTip = New ToolTip
            Case "button_remove"
              t.Tip = Languages.GetText("{1001,6702}: {1001,56}").Trim
              t.ToolTip = New ToolTip
          End Select
          t.Tag = New Object() {t.Tag, connection}
          Me.mTrackedItems.Add(t)
        Case ui_draw.uiSTYLES_TRACKED_ITEM.AddSign
          ' State signs are registered only when exclamations exist and a ToolTip was attached.
          If exclamations Is Nothing Then Continue For
          SetStateTooltipCallback(t, connection, exclamations)
          t.Style = ui_draw.uiSTYLES_TRACKED_ITEM.StationMilitary
          If t.ToolTip IsNot Nothing Then
            t.ToolTip.Active = True
            Me.mTrackedItems.Add(t)
          End If
      End Select
    Next

    dy += rectDraw.Height
  End Sub

  ''' <summary>
  ''' Paints one build module row. Unlike docks and defence, the title comes from the caption of
  ''' GetModuleExclamation, and that result's SignState is passed to the drawing routine as the
  ''' row's sign icon.
  ''' </summary>
  Private Sub Paint_Buildmodule(g As Graphics, dx As Integer, ByRef dy As Integer, connection As xml_node, station As xml_node)
    Dim ddy As Integer = ui_draw.uiSIZE_GROUP_HEIGHT - 0
    Dim rectDraw As Rectangle = ui_draw.uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), ddy)
    If RectangleF.Intersect(g.VisibleClipBounds, rectDraw).IsEmpty Then
      dy += rectDraw.Height : Return
    End If

    Dim backColor As Color = Me.mBackColor
    If Not Me.mNextItemIsOdd Then
      backColor = Me.mEvenBackColor
    End If

    Dim sdThumbnailInfo As String = GetBuildmoduleInfo(connection("macro"))
    Dim sdThumbnailInfoWidth As Integer = CInt(Fix(ui_draw.uiSIZE_CELL_WIDTH * 1.5) + 3 + 1)

    Dim cols() As ui_draw.uiGROUP_COLUMN = Nothing

    Dim s As New ui_draw.uiGROUP_COLUMN("", ui_draw.uiF_BOLD, ui_draw.uiSF_RIGHT, backColor, Me.mForeColor, sdThumbnailInfoWidth, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
    ReDim Preserve cols(0)
    cols(cols.Length - 1) = s

    ' The exclamation result supplies both the row title and the sign icon, so it is fetched
    ' before the title is assembled.
    Dim tsExclamation As ui_draw.ToolTipInfoString = GetModuleExclamation(connection)
    Dim itemColor As Color = Me.mForeColor
    If connection("virtual") = 1 Then
      itemColor = Color.Blue
    End If
    Dim iEnabled As Boolean = connection("enabled")
    Dim iSelected As Boolean = Me.mSelectedItem = connection("key")
    Dim buildTitle As String = tsExclamation.Caption
    Dim hullState As Single = GetModuleHullState(connection)
    ' The hull suffix is appended to the exclamation caption, not to the plain module name.
    If hullState < 1 Then
      buildTitle &= " (" & Languages.GetText("{1001,1}: ") & CStr(Fix(hullState * 100)) & "%)"
    End If

    s.Text = sdThumbnailInfo

    Dim buttons() As String = GetModuleButtons(connection)

    If iEnabled = False Then
      s.ForeColor = SystemColors.ControlDark
      itemColor = SystemColors.ControlDark
    End If

    Dim states() As ui_draw.uiSTYLES_STATE_ICON = Nothing
    Dim exclamations As Collection = Nothing

    Dim buildInfo As xml_node = GetBuildmoduleLoadoutInfo(connection, station, Nothing)
    If buildInfo IsNot Nothing Then
      ReDim Preserve states(0)
      states(0) = buildInfo("sign")
      exclamations = buildInfo("exclamations")
    End If

    ' The sign argument here is tsExclamation.SignState, whereas the other row painters pass NONE.
    Dim trackedItems() As ui_draw.uiTRACKED_ITEM = ui_draw.uiDraw_GroupItem(True, buildTitle, cols, g, rectDraw, ui_draw.uiF_BOLD, backColor, itemColor, False, True, iEnabled, iSelected, buttons, Nothing, tsExclamation.SignState, Nothing, states, True)
    For Each t As ui_draw.uiTRACKED_ITEM In trackedItems
      Select Case t.Style
        Case ui_draw.uiSTYLES_TRACKED_ITEM.Text
          t.Tag = connection
          t.ForeColor = itemColor
          t.Style = ui_draw.uiSTYLES_TRACKED_ITEM.StationModule
          If t.Tip.Length Then t.ToolTip = New ToolTip
          Me.mTrackedItems.Add(t)
        Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupColumn
          If t.Tip.Length Then
            t.ToolTip = New ToolTip
            Me.mTrackedItems.Add(t)
          End If
        Case ui_draw.uiSTYLES_TRACKED_ITEM.CheckBox
          t.Tag = connection
          t.Tip = "enabled"
          Me.mTrackedItems.Add(t)
        Case ui_draw.uiSTYLES_TRACKED_ITEM.SVGButton
          ' Tag still holds the button name at this point; it is replaced with the name and
          ' connection pair just after.
          Select Case t.Tag
            Case "button_copy"
              t.Tip = Languages.GetText("{1001,7947}").Trim
              t.ToolTip = New ToolTip
            Case "button_remove"
              t.Tip = Languages.GetText("{1001,6702}: {1001,56}").Trim
              t.ToolTip = New ToolTip
          End Select
          t.Tag = New Object() {t.Tag, connection}
          Me.mTrackedItems.Add(t)
        Case ui_draw.uiSTYLES_TRACKED_ITEM.AddSign
          ' As in the other rows, the state sign needs exclamations and an attached ToolTip to be
          ' registered.
          If exclamations Is Nothing Then Continue For
          SetStateTooltipCallback(t, connection, exclamations)
          t.Style = ui_draw.uiSTYLES_TRACKED_ITEM.StationMilitary
          If t.ToolTip IsNot Nothing Then
            t.ToolTip.Active = True
            Me.mTrackedItems.Add(t)
          End If
      End Select
    Next

    dy += rectDraw.Height
  End Sub

  ''' <summary>
  ''' Paints one welfare module row with no info column. The registered text, checkbox and button
  ''' parts always get the base back colour, whichever alternating colour the row itself was drawn
  ''' with.
  ''' </summary>
  Private Sub Paint_Welfaremodule(g As Graphics, dx As Integer, ByRef dy As Integer, connection As xml_node, station As xml_node)
    Dim ddy As Integer = ui_draw.uiSIZE_GROUP_HEIGHT
    Dim rectDraw As Rectangle = ui_draw.uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), ddy)
    If RectangleF.Intersect(g.VisibleClipBounds, rectDraw).IsEmpty Then
      dy += rectDraw.Height : Return
    End If

    Dim backColor As Color = Me.mBackColor
    If Not Me.mNextItemIsOdd Then
      backColor = Me.mEvenBackColor
    End If

    Dim itemColor As Color = Me.mForeColor
    If connection("virtual") = 1 Then
      itemColor = Color.Blue
    End If
    Dim iEnabled As Boolean = connection("enabled")
    Dim iSelected As Boolean = Me.mSelectedItem = connection("key")
    Dim buildTitle As String = Languages.GetText(connection("name")).Trim
    Dim hullState As Single = GetModuleHullState(connection)
    If hullState < 1 Then
      buildTitle &= " (" & Languages.GetText("{1001,1}: ") & CStr(Fix(hullState * 100)) & "%)"
    End If

    Dim buttons() As String = GetModuleButtons(connection)

    ' Only the item colour is dimmed here, since there is no column whose fore colour would need
    ' changing.
    If iEnabled = False Then
      itemColor = SystemColors.ControlDark
    End If

    Dim states() As ui_draw.uiSTYLES_STATE_ICON = Nothing
    Dim exclamations As Collection = Nothing

    Dim buildInfo As xml_node = GetBuildmoduleLoadoutInfo(connection, station, Nothing)
    If buildInfo IsNot Nothing Then
      ReDim Preserve states(0)
      states(0) = buildInfo("sign")
      exclamations = buildInfo("exclamations")
    End If

    ' Nothing is passed for the columns, so the title and buttons take the whole row.
    Dim trackedItems() As ui_draw.uiTRACKED_ITEM = ui_draw.uiDraw_GroupItem(True, buildTitle, Nothing, g, rectDraw, ui_draw.uiF_BOLD, backColor, itemColor, False, True, iEnabled, iSelected, buttons, Nothing, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, states, True)
    For Each t As ui_draw.uiTRACKED_ITEM In trackedItems
      Select Case t.Style
        Case ui_draw.uiSTYLES_TRACKED_ITEM.Text
          t.Tag = connection
          t.ForeColor = itemColor
          ' The text part's back colour is forced to the base colour instead of the row's
          ' alternating colour.
          t.BackColor = Me.mBackColor
          t.Style = ui_draw.uiSTYLES_TRACKED_ITEM.StationModule
          If t.Tip.Length Then t.ToolTip = New ToolTip
          Me.mTrackedItems.Add(t)
        Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupColumn
          If t.Tip.Length Then
            t.ToolTip = New ToolTip
            Me.mTrackedItems.Add(t)
          End If
        Case ui_draw.uiSTYLES_TRACKED_ITEM.CheckBox
          t.Tag = connection
          ' The checkbox gets the base back colour as well, so it matches the text part.
          t.BackColor = Me.mBackColor
          t.Tip = "enabled"
          Me.mTrackedItems.Add(t)
        Case ui_draw.uiSTYLES_TRACKED_ITEM.SVGButton
          ' The button name is read before Tag becomes the name and connection pair.
          Select Case t.Tag
            Case "button_copy"
              t.Tip = Languages.GetText("{1001,7947}").Trim
              t.ToolTip = New ToolTip
            Case "button_remove"
              t.Tip = Languages.GetText("{1001,6702}: {1001,56}").Trim
              t.ToolTip = New ToolTip
          End Select
          t.Tag = New Object() {t.Tag, connection}
          ' Buttons also keep the base back colour, matching the other parts of this row.
          t.BackColor = Me.mBackColor
          Me.mTrackedItems.Add(t)
        Case ui_draw.uiSTYLES_TRACKED_ITEM.AddSign
          ' A sign with no exclamations is skipped, and one is kept only if a ToolTip was
          ' attached.
          If exclamations Is Nothing Then Continue For
          SetStateTooltipCallback(t, connection, exclamations)
          t.Style = ui_draw.uiSTYLES_TRACKED_ITEM.StationMilitary
          If t.ToolTip IsNot Nothing Then
            t.ToolTip.Active = True
            Me.mTrackedItems.Add(t)
          End If
      End Select
    Next

    ' The row height is added only after drawing; the off-screen exit above adds the same height,
    ' so following rows line up either way.
    dy += rectDraw.Height
  End Sub


End Class
