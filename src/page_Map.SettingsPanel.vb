Partial Public Class page_Map
    Inherits ui_Page_Template

    ' ======== VARIABLES ========

    ' quick settings


    ' ======== FUNCTIONS =========

    Private Sub Paint_Settings_Caption(g As Graphics, dx As Integer, ByRef dy As Integer)
        ' Draws the black caption bar at the top of the settings block and moves dy past it; dy is
        ' ByRef, so the caller's layout cursor continues below the bar.
        Dim text As String = Languages.GetText("{1001,2679}")
        ' The first fill is one pixel taller than a text row, so the black bar also covers the
        ' line just below the caption; the second fill sets the rect used for the text.
        Dim rect As Rectangle = uiGetRectangle(dx, dy, mStationInfoWidth + 2, uiSIZE_CELL_HEIGHT + 1)
        Dim brush As New SolidBrush(Color.Black)

        g.FillRectangle(brush, rect)
        rect = uiGetRectangle(dx, dy, mStationInfoWidth + 2, uiSIZE_CELL_HEIGHT)
        g.FillRectangle(brush, rect)

            uiDRAW_Text(text,
                        g, rect,
                        Color.WhiteSmoke, Color.Black,
                        uiF_BOLD,
                        uiSF_LEFT,
                        False, False)

        ' The extra pixel matches the taller fill; the separator then sits 4 pixels above the new
        ' dy, at the bottom edge of the bar.
        dy = dy + uiSIZE_CELL_HEIGHT + 1
        brush.Dispose()

        Paint_Separator(g, dx, dy - 4)
    End Sub

    ''' <summary>
    ''' Draws one checkbox row: background, a checkbox 5 px in from dx, then the localized label one
    ''' cell height further right. The checkbox is added to mTrackedItems with the given tag so a
    ''' click can be matched to the setting. dy always advances one cell height, even when the row
    ''' is outside the clip, so the rows below keep their positions.
    ''' </summary>
    Private Sub Paint_Settings_Option(g As Graphics, dx As Integer, ByRef dy As Integer,
                                      text As String,
                                      tag As String,
                                      checked As Boolean
                                                      )
        ' The row rect is inset 2 px top and bottom; it serves both as the background area and as
        ' the visibility test.
        Dim rect As Rectangle = uiGetRectangle(dx, dy + 2, mStationInfoWidth - dx, uiSIZE_CELL_HEIGHT - 4)
        Dim trackedItem As uiTRACKED_ITEM = Nothing

        ' A band from y 0 to one cell height; controls whose rect overlaps it are drawn but not
        ' added to mTrackedItems.
        Dim rectStrechedCell As Rectangle = uiGetRectangle(dx, 0, mStationInfoWidth, uiSIZE_CELL_HEIGHT)
        Dim brush As New SolidBrush(mBackColor)

        If RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty = False Then
            g.FillRectangle(brush, rect)
            rect.X += 5
            ' The checkbox box is cell height minus 5 wide; with a 24 px cell it is 19 px wide and
            ' starts 5 px into the row.
            rect.Width = uiSIZE_CELL_HEIGHT - 5

            trackedItem = uiDRAW_Checkbox(True, checked, g, rect, mBackColor)
            If trackedItem IsNot Nothing Then
                If RectangleF.Intersect(rectStrechedCell, rect).IsEmpty Then
                    trackedItem.Tag = tag
                    mTrackedItems.Add(trackedItem)
                End If
            End If

            ' The label starts one cell height after the checkbox start and ends 4 px short of the
            ' panel width.
            rect.X += uiSIZE_CELL_HEIGHT
            rect.Width = mStationInfoWidth - uiSIZE_CELL_HEIGHT - 4 - dx

            g.FillRectangle(brush, rect)
            uiDRAW_Text(Languages.GetText(text),
                        g, rect,
                        mForeColor, mBackColor,
                        uiF_NORMAL,
                        uiSF_LEFT,
                        False, False)
        End If

        dy += +uiSIZE_CELL_HEIGHT

        brush.Dispose()
    End Sub

    ''' <summary>
    ''' Draws each ware group as a header row with a collapser and a centered bold name, followed by
    ''' one indented row per ware when the group is expanded. The open or closed state is read from
    ''' mGroupsState and pushed back through SetGroup on every paint. dy advances for every row,
    ''' visible or not.
    ''' </summary>
    Private Sub Paint_Filter_Groups(g As Graphics, dx As Integer, ByRef dy As Integer)
        If mWaresGroups Is Nothing Then Exit Sub

        Dim rect As Rectangle = Nothing
        Dim trackedItem As uiTRACKED_ITEM = Nothing

        Dim rectStrechedCell As Rectangle = uiGetRectangle(dx, 0, mStationInfoWidth, uiSIZE_CELL_HEIGHT)
        Dim groupState As Boolean = True
        Dim groupId As String = Nothing

        For Each ware_group As uiGROUP In mWaresGroups
            groupState = True
            groupId = ware_group.Id
            ' True means collapsed, and ware rows are drawn only when it is False; a group with no
            ' stored state starts collapsed.
            If mGroupsState.Contains(groupId) Then groupState = mGroupsState(groupId).state
            SetGroup(groupId, groupState, False)

            ' The collapser fills a 12 px strip at the left, inset 2 px vertically; ware rows
            ' below are indented by the same 12 px.
            rect = uiGetRectangle(dx, dy + 2, 12, uiSIZE_CELL_HEIGHT - 4)

            If RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty = False Then
                trackedItem = uiDRAW_Collapser(True, groupState, g, rect, Color.Transparent)
                If trackedItem IsNot Nothing Then
                    If RectangleF.Intersect(rectStrechedCell, rect).IsEmpty Then
                        trackedItem.Tag = groupId
                        mTrackedItems.Add(trackedItem)
                    End If
                End If
            End If

            ' The name is centered over the full row width, so it is drawn over the collapser
            ' strip as well.
            rect = uiGetRectangle(dx, dy, mStationInfoWidth - dx, uiSIZE_CELL_HEIGHT)

            If RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty = False Then
                uiDRAW_Text(Languages.GetText(ware_group.Tag("name")),
                        g, rect,
                        Color.WhiteSmoke, Color.Transparent,
                        uiF_BOLD,
                        uiSF_CENTER, False, False)
            End If

            dy = dy + uiSIZE_CELL_HEIGHT

            Paint_Separator(g, dx, dy)

            ' Items.Count converts to Boolean, so this holds only for an expanded group with at
            ' least one ware; empty groups get no second separator.
            If Not groupState And ware_group.Items.Count Then
                For Each ware As xml_node In ware_group.Items
                    rect = uiGetRectangle(dx + 12, dy, mStationInfoWidth - dx - 12, uiSIZE_CELL_HEIGHT)
                    ' Paint_Filter_Ware returns Nothing for rows outside the clip, so those rows
                    ' register nothing but still advance dy.
                    trackedItem = Paint_Filter_Ware(g, rect, ware)
                    If trackedItem IsNot Nothing Then
                        If RectangleF.Intersect(rectStrechedCell, rect).IsEmpty Then
                            mTrackedItems.Add(trackedItem)
                        End If
                    End If

                    dy += uiSIZE_CELL_HEIGHT
                Next
                Paint_Separator(g, dx, dy)
            End If

        Next
    End Sub

    ''' <summary>
    ''' Draws one ware name and returns its tracked item, styled Ware and carrying the xml_node as
    ''' Tag so a hit can be traced back to the ware. It returns Nothing when rectPaint is outside
    ''' the visible clip. The analyzed-ware look takes precedence over the mouse-over underline.
    ''' </summary>
    Private Function Paint_Filter_Ware(g As Graphics, rectPaint As Rectangle, ware As xml_node, Optional mouseOver As Boolean = False) As uiTRACKED_ITEM
        Dim item As uiTRACKED_ITEM = Nothing

        Dim text As String = Languages.GetText(ware("name"))

        Dim fontput As Font = uiF_NORMAL
        Dim foreColor = Color.WhiteSmoke

        ' And does not short-circuit, so ware("id") is read even when analysis is off.
        If mSettingsAnalize And ware("id") = mAnalizedWareId Then
            foreColor = SystemColors.HotTrack
            fontput = uiF_BOLD
        Else
            If mouseOver Then
                fontput = uiF_UNDERLINE
            End If
        End If

        If RectangleF.Intersect(g.VisibleClipBounds, rectPaint).IsEmpty = False Then
            item = uiDRAW_Text(text, g, rectPaint,
                       foreColor, mBackColor,
                       fontput,
                       uiSF_LEFT, False, False)
            item.Style = uiSTYLES_TRACKED_ITEM.Ware
            item.Tag = ware
        End If
        Return item
    End Function

    ''' <summary>
    ''' Draws the collapsible warning-options block for "player" or "npc"; any other target draws
    ''' nothing and leaves dy unchanged. The header uses the same collapser scheme as the ware
    ''' groups. When the block is expanded, it lists five checkboxes whose states come from the
    ''' flags in the matching station string.
    ''' </summary>
    Private Sub Paint_Exclamations_Options(g As Graphics, dx As Integer, ByRef dy As Integer,
                                           target As String
                                                      )
        Dim exclamationsState As String
        Dim exclamationsCaption As String
        Dim exclamationsHidden() As Integer = Nothing

        Select Case target
            Case "player"
                exclamationsState = stationExclamationsPlayer
                exclamationsCaption = "{1001,8342}: {1021,10002}"
            Case "npc"
                exclamationsState = stationExclamationsNPC
                exclamationsCaption = "{1001,8342}: {1001,44}"
            Case Else
                Exit Sub
        End Select

        Dim rect As Rectangle = uiGetRectangle(dx, dy + 2, mStationInfoWidth - dx, uiSIZE_CELL_HEIGHT - 4)
        Dim trackedItem As uiTRACKED_ITEM = Nothing

        Dim rectStrechedCell As Rectangle = uiGetRectangle(dx, 0, mStationInfoWidth, uiSIZE_CELL_HEIGHT)
        Dim brush As New SolidBrush(mBackColor)


        Dim groupState As Boolean = True
        ' For target "npc" the group id is "exclamations npc"; option checkboxes extend it with
        ' their index, for example "exclamations npc 3".
        Dim groupId As String = "exclamations " & target
        If mGroupsState.Contains(groupId) Then groupState = mGroupsState(groupId).state
        SetGroup(groupId, groupState, False)


        If RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty = False Then

            g.FillRectangle(brush, rect)
            rect.X += 5
            rect.Width = uiSIZE_CELL_HEIGHT - 5

            trackedItem = uiDRAW_Collapser(True, groupState, g, rect, mBackColor)
            If trackedItem IsNot Nothing Then
                If RectangleF.Intersect(rectStrechedCell, rect).IsEmpty Then
                    trackedItem.Tag = groupId
                    mTrackedItems.Add(trackedItem)
                End If
            End If
            rect.X += uiSIZE_CELL_HEIGHT
            rect.Width = mStationInfoWidth - rect.X

            uiDRAW_Text(Languages.GetText(exclamationsCaption),
                        g, rect,
                        mForeColor, mBackColor,
                        uiF_NORMAL,
                        uiSF_LEFT,
                        False, False)
        End If

        ' dy moves past the header even when it was clipped, so the options below stay in place.
        dy += uiSIZE_CELL_HEIGHT

        If groupState = False Then

            For i As Integer = 0 To 4

                If exclamationsHidden IsNot Nothing Then
                    If exclamationsHidden.Contains(i) Then Continue For
                End If

                Dim text As String = Languages.GetText(stationExclamationsText(i))
                Dim state As Boolean = True
                ' Each character of the state string is one option flag, converted from text to
                ' Boolean; indexes past the end default to checked. For example, "10" gives option
                ' 0 checked, option 1 unchecked and options 2 to 4 checked.
                If i <= exclamationsState.Length - 1 Then
                    state = exclamationsState(i).ToString
                End If

                ' Option rows are indented by one cell height plus 5 px, which puts their
                ' checkboxes under the header's label.
                rect = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT + 5, dy + 2, mStationInfoWidth - dx - uiSIZE_CELL_HEIGHT - 5, uiSIZE_CELL_HEIGHT - 4)

                If RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty = False Then
                    g.FillRectangle(brush, rect)
                    rect.Width = uiSIZE_CELL_HEIGHT - 5

                    trackedItem = uiDRAW_Checkbox(True, state, g, rect, mBackColor)
                    If trackedItem IsNot Nothing Then
                        If RectangleF.Intersect(rectStrechedCell, rect).IsEmpty Then
                            trackedItem.Tag = groupId & " " & i.ToString
                            mTrackedItems.Add(trackedItem)
                        End If
                    End If

                    rect.X += uiSIZE_CELL_HEIGHT
                    ' The label runs from its own X to the panel width.
                    rect.Width = mStationInfoWidth - rect.X

                    uiDRAW_Text(text,
                        g, rect,
                        mForeColor, mBackColor,
                        uiF_NORMAL,
                        uiSF_LEFT,
                        False, False)
                End If

                dy += uiSIZE_CELL_HEIGHT
            Next
        End If

        brush.Dispose()
    End Sub

End Class
