' Handles mouse interaction for the map page: pixel-exact hit testing of ship icons,
' order-independent comparison of region collections, hover highlighting in the info panel, and
' clearing hover state when the pointer leaves or starting a drag when the left button goes down.
' Hover highlighting works through the shared mTrackedItems list, where each item's Selected flag
' records whether it is currently drawn highlighted, so redraws happen only on enter and leave
' transitions. MouseLeave resets the tracked map object, sector and rectangle and re-renders,
' while MouseDown records the press position and raises mMouseChangeOffset.
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D

Partial Public Class page_Map
    Inherits ui_Page_Template

    ''' <summary>
    ''' Returns True by default, so a track rectangle narrower than 27 pixels, or a ship with no
    ''' icon, counts as hit anywhere inside it. For wider rectangles the icon is drawn white on
    ''' black at its real rotation, and the pixel under the cursor decides the result. The bitmap
    ''' only covers up to the rectangle's right and bottom edges, so x and y must lie inside that
    ''' area or GetPixel throws.
    ''' </summary>
    Private Function CheckShipTrackItemMouseOver(trackedItem As ui_draw.uiTRACKED_ITEM, x As Integer, y As Integer) As Boolean
        Dim result As Boolean = True
        If trackedItem.TrackRect.Width >= 27 Then
            Dim ship As xml_node = CType(trackedItem.Tag, xml_node)
            Dim icon As svg = module_ship.GetShipIconSVG(ship)
            If icon IsNot Nothing Then
                ' The yaw is passed to the SVG draw call so the tested silhouette matches the
                ' icon's orientation on the map.
                Dim yaw As Single = CSng(ship("offset.position.yaw"))
                ' Sizing the bitmap to X+Width by Y+Height lets the icon be drawn at the
                ' rectangle's own coordinates and the mouse point be used without translation,
                ' e.g. a 30x30 rectangle at (100,50) gives a 130x80 bitmap.
                Using bmp As New Bitmap(trackedItem.TrackRect.X + trackedItem.TrackRect.Width, trackedItem.TrackRect.Y + trackedItem.TrackRect.Height, PixelFormat.Format24bppRgb)
                    Using gr As Graphics = Graphics.FromImage(bmp)
                        gr.Clear(Color.Black)
                        ui_draw.uiDRAW_SVG(True, icon, ImageLayout.Zoom, gr, trackedItem.TrackRect, Color.Black, Color.White, True, Nothing, yaw, False, Nothing)
                    End Using
                    ' A colour read back from a bitmap has its ARGB hex as its Name, so "ff000000"
                    ' is the opaque black background left by Clear. Any pixel the icon touched,
                    ' including anti-aliased grey edges, counts as a hit.
                    If bmp.GetPixel(x, y).Name = "ff000000" Then
                        result = False
                    End If
                End Using
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns False if either collection is Nothing or their counts differ; otherwise it is True
    ''' when every "name" of the first collection also appears among the names of the second,
    ''' regardless of order. Duplicates are not counted, so names {A,A,B} against {A,B,B} compare as
    ''' equal.
    ''' </summary>
    Private Function RegionsEqual(regions1 As Collection, regions2 As Collection) As Boolean
        Dim result As Boolean
        If regions1 Is Nothing Or regions2 Is Nothing Then
            result = False
        ElseIf regions1.Count <> regions2.Count Then
            result = False
        Else
            Dim equal As Boolean = True
            Dim names1 As String() = New String() {}
            Dim names2 As String() = New String() {}
            ' VB Collection indices start at 1, and indexing both collections with the same i is
            ' valid only because the counts were already checked to be equal.
            For i As Integer = 1 To regions1.Count
                ' Each pass grows the arrays by one slot: length 0 gives upper bound 0 and length
                ' 1, and the new name goes into the last slot.
                ReDim Preserve names1(names1.Length)
                ReDim Preserve names2(names2.Length)
                names1(names1.Length - 1) = CStr(regions1(i)("name"))
                names2(names2.Length - 1) = CStr(regions2(i)("name"))
            Next
            For Each name As String In names1
                If Not names2.Contains(name) Then
                    equal = False
                    Exit For
                End If
            Next
            result = equal
        End If
        Return result
    End Function

    ''' <summary>
    ''' Draws directly on the container's graphics rather than through a full render. An item under
    ''' the cursor that is not yet Selected is redrawn highlighted and marked Selected. A Selected
    ''' item no longer under the cursor is redrawn plain and unmarked. All other items are left
    ''' untouched.
    ''' </summary>
    Private Sub MouseMoveOverInfoPanel(e As MouseEventArgs)
        ui_draw.uiGetRectangle(0, 0, mStationInfoWidth + Scroll.Width, Container.Height)
        ' The Graphics object is disposed at the end of the method.
        Dim g As Graphics = Container.CreateGraphics()
        For Each item As ui_draw.uiTRACKED_ITEM In mTrackedItems
            If item.TrackRect.Contains(e.Location) Then
                If Not item.Selected Then
                    Select Case item.Style
                        Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser
                            ' A group with no entry in mGroupsState is drawn as if its state were
                            ' True.
                            Dim state As Boolean = True
                            If mGroupsState.Contains(CStr(item.Tag)) Then
                                state = CBool(mGroupsState(item.Tag).state)
                            End If
                            ui_draw.uiDRAW_Collapser(True, state, g, item.DrawRect, mBackColor, True)
                        Case ui_draw.uiSTYLES_TRACKED_ITEM.CheckBox
                            ' A checkbox Tag holds the name of the setting field whose current
                            ' value gives the drawn check state.
                            Select Case item.Tag
                                Case "mSettingsShowLasertower"
                                    ui_draw.uiDRAW_Checkbox(True, mSettingsShowLasertower, g, item.DrawRect, mBackColor, True)
                                Case "mSettingsShowWreck"
                                    ui_draw.uiDRAW_Checkbox(True, mSettingsShowWreck, g, item.DrawRect, mBackColor, True)
                                Case "mSettingsShowShips"
                                    ui_draw.uiDRAW_Checkbox(True, mSettingsShowShips, g, item.DrawRect, mBackColor, True)
                                Case "mSettingsHighways"
                                    ui_draw.uiDRAW_Checkbox(True, mSettingsHighways, g, item.DrawRect, mBackColor, True)
                                Case "mSettingsHighwaysGuidance"
                                    ui_draw.uiDRAW_Checkbox(True, mSettingsHighwaysGuidance, g, item.DrawRect, mBackColor, True)
                                Case "mSettingsTradeRelation"
                                    ui_draw.uiDRAW_Checkbox(True, mSettingsTradeRelation, g, item.DrawRect, mBackColor, True)
                                Case "mSettingsAnalize"
                                    ui_draw.uiDRAW_Checkbox(True, mSettingsAnalize, g, item.DrawRect, mBackColor, True)
                                Case "mSettingsPoliticalMap"
                                    ui_draw.uiDRAW_Checkbox(True, mSettingsPoliticalMap, g, item.DrawRect, mBackColor, True)
                                Case "mSettingsShowKhaakStation"
                                    ui_draw.uiDRAW_Checkbox(True, mSettingsShowKhaakStation, g, item.DrawRect, mBackColor, True)
                                Case "mSettingsShowFactionColor"
                                    ui_draw.uiDRAW_Checkbox(True, mSettingsShowFactionColor, g, item.DrawRect, mBackColor, True)
                                Case "mSettingsShowResourceAreas"
                                    ui_draw.uiDRAW_Checkbox(True, mSettingsShowResourceAreas, g, item.DrawRect, mBackColor, True)
                                Case "mSettingsShowImportedAreas"
                                    ui_draw.uiDRAW_Checkbox(True, mSettingsShowImportedAreas, g, item.DrawRect, mBackColor, True)
                                Case "mSettingsShowAbandonedShips"
                                    ui_draw.uiDRAW_Checkbox(True, mSettingsShowAbandonedShips, g, item.DrawRect, mBackColor, True)
                                Case Else
                                    ' Tags such as "exclamations player 3" pick a flag string by
                                    ' the second word and a zero-based character by the third.
                                    ' That character is converted with CBool, so it must be a
                                    ' digit or otherwise convertible: "1" gives True and "0" gives
                                    ' False.
                                    If item.Tag.Contains("exclamations") Then
                                        Dim parts As String() = item.Tag.Split(" ")
                                        Dim exclamations As String
                                        Dim isChecked As Boolean
                                        Select Case parts(1)
                                            Case "player"
                                                exclamations = module_Station.stationExclamationsPlayer
                                            Case "npc"
                                                exclamations = module_Station.stationExclamationsNPC
                                            Case Else
                                                ' An unknown owner skips the rest of this item,
                                                ' including setting Selected, so it is checked again
                                                ' on the next mouse move.
                                                Continue For
                                        End Select
                                        isChecked = CBool(exclamations(CInt(parts(2))).ToString())
                                        ui_draw.uiDRAW_Checkbox(True, isChecked, g, item.DrawRect, mBackColor, True)
                                    End If
                            End Select
                        Case ui_draw.uiSTYLES_TRACKED_ITEM.Ware
                            ' Hovering a ware also stores its id in mFocusedWare. The leave branch
                            ' below does not clear it.
                            mFocusedWare = CStr(item.Tag("id"))
                            Paint_Filter_Ware(g, item.DrawRect, CType(item.Tag, xml_node), True)
                        Case ui_draw.uiSTYLES_TRACKED_ITEM.ClipboardText
                            ui_draw.uiDRAW_Text(CStr(item.Tag), g, item.DrawRect, item.ForeColor, mBackColor, item.Font, item.Format, True, False)
                        Case ui_draw.uiSTYLES_TRACKED_ITEM.ShipModelLink
                            ' The Tag here is indexable, and its first element is the text
                            ' displayed for the link.
                            ui_draw.uiDRAW_Text(CStr(item.Tag(0)), g, item.DrawRect, item.ForeColor, mBackColor, item.Font, item.Format, True, False)
                    End Select
                    ' Marking the item Selected after drawing means further moves inside the same
                    ' rectangle cause no redraw.
                    item.Selected = True
                End If
            ElseIf item.Selected Then
                Select Case item.Style
                    Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser
                        Dim state As Boolean = True
                        If mGroupsState.Contains(CStr(item.Tag)) Then
                            state = CBool(mGroupsState(item.Tag).state)
                        End If
                        ui_draw.uiDRAW_Collapser(True, state, g, item.DrawRect, mBackColor, False)
                    Case ui_draw.uiSTYLES_TRACKED_ITEM.CheckBox
                        Select Case item.Tag
                            Case "mSettingsShowLasertower"
                                ui_draw.uiDRAW_Checkbox(True, mSettingsShowLasertower, g, item.DrawRect, mBackColor, False)
                            Case "mSettingsShowWreck"
                                ui_draw.uiDRAW_Checkbox(True, mSettingsShowWreck, g, item.DrawRect, mBackColor, False)
                            Case "mSettingsShowShips"
                                ui_draw.uiDRAW_Checkbox(True, mSettingsShowShips, g, item.DrawRect, mBackColor, False)
                            Case "mSettingsHighways"
                                ui_draw.uiDRAW_Checkbox(True, mSettingsHighways, g, item.DrawRect, mBackColor, False)
                            Case "mSettingsHighwaysGuidance"
                                ui_draw.uiDRAW_Checkbox(True, mSettingsHighwaysGuidance, g, item.DrawRect, mBackColor, False)
                            Case "mSettingsTradeRelation"
                                ui_draw.uiDRAW_Checkbox(True, mSettingsTradeRelation, g, item.DrawRect, mBackColor, False)
                            Case "mSettingsAnalize"
                                ui_draw.uiDRAW_Checkbox(True, mSettingsAnalize, g, item.DrawRect, mBackColor, False)
                            Case "mSettingsPoliticalMap"
                                ui_draw.uiDRAW_Checkbox(True, mSettingsPoliticalMap, g, item.DrawRect, mBackColor, False)
                            Case "mSettingsShowKhaakStation"
                                ui_draw.uiDRAW_Checkbox(True, mSettingsShowKhaakStation, g, item.DrawRect, mBackColor, False)
                            Case "mSettingsShowFactionColor"
                                ui_draw.uiDRAW_Checkbox(True, mSettingsShowFactionColor, g, item.DrawRect, mBackColor, False)
                            Case "mSettingsShowResourceAreas"
                                ui_draw.uiDRAW_Checkbox(True, mSettingsShowResourceAreas, g, item.DrawRect, mBackColor, False)
                            Case "mSettingsShowImportedAreas"
                                ui_draw.uiDRAW_Checkbox(True, mSettingsShowImportedAreas, g, item.DrawRect, mBackColor, False)
                            Case "mSettingsShowAbandonedShips"
                                ui_draw.uiDRAW_Checkbox(True, mSettingsShowAbandonedShips, g, item.DrawRect, mBackColor, False)
                            Case Else
                                If item.Tag.Contains("exclamations") Then
                                    Dim parts As String() = item.Tag.Split(" ")
                                    Dim exclamations As String
                                    Dim isChecked As Boolean
                                    Select Case parts(1)
                                        Case "player"
                                            exclamations = module_Station.stationExclamationsPlayer
                                        Case "npc"
                                            exclamations = module_Station.stationExclamationsNPC
                                        Case Else
                                            ' As in the enter branch, an unknown owner skips the
                                            ' item, so Selected stays True here.
                                            Continue For
                                    End Select
                                    isChecked = CBool(exclamations(CInt(parts(2))).ToString())
                                    ui_draw.uiDRAW_Checkbox(True, isChecked, g, item.DrawRect, mBackColor, False)
                                End If
                        End Select
                    Case ui_draw.uiSTYLES_TRACKED_ITEM.Ware
                        Paint_Filter_Ware(g, item.DrawRect, CType(item.Tag, xml_node), False)
                    Case ui_draw.uiSTYLES_TRACKED_ITEM.ClipboardText
                        ui_draw.uiDRAW_Text(CStr(item.Tag), g, item.DrawRect, item.ForeColor, mBackColor, item.Font, item.Format, False, False)
                    Case ui_draw.uiSTYLES_TRACKED_ITEM.ShipModelLink
                        ui_draw.uiDRAW_Text(CStr(item.Tag(0)), g, item.DrawRect, item.ForeColor, mBackColor, item.Font, item.Format, False, False)
                End Select
                item.Selected = False
            End If
        Next
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Clears the tracked map object, sector and rectangle and re-renders so hover highlights
    ''' vanish. Rendering runs even when mTrackedItems is Nothing. Then every tooltip is hidden and
    ''' the map info label is emptied.
    ''' </summary>
    Protected Overrides Sub MouseLeave(sender As Object, e As EventArgs)
        mTrackedSectorObject = Nothing
        mTrackedSector = Nothing
        mTrackedMapRectange = Nothing
        Rendering()
        If mTrackedItems IsNot Nothing Then
            For Each item As ui_draw.uiTRACKED_ITEM In mTrackedItems
                If item.ToolTip IsNot Nothing Then
                    item.ToolTip.Hide(Container)
                End If
            Next
            If mTrackedItems.Contains("galaxy_info") Then
                ' The "galaxy_info" tooltip is also deactivated, not just hidden, so it cannot
                ' reappear until something reactivates it.
                mTrackedItems("galaxy_info").ToolTip.Active = False
            End If
            My.Forms.Form_Main.Label_MapInfo.Text = ""
            If mRelocatedStation IsNot Nothing Then
                ' Assigning through the RelocatedStation property rather than the field cancels
                ' any station relocation in progress when the pointer leaves.
                RelocatedStation = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only a left press with events enabled is handled. It records the press point and raises
    ''' mMouseChangeOffset when the press falls outside the info panel strip or the panel is hidden.
    ''' For example, with mStationInfoWidth 300 and a 17-pixel scroll bar, presses at x below 317
    ''' are ignored while the panel is visible.
    ''' </summary>
    Protected Overrides Sub MouseDown(sender As Object, e As MouseEventArgs)
        If mEventEnabled AndAlso e.Button = MouseButtons.Left Then
            If Not ui_draw.uiGetRectangle(0, 0, mStationInfoWidth + Scroll.Width, Container.Height).Contains(e.Location) Or Not mInfoPanelVisible Then
                mMouseLocation = e.Location
                mMouseChangeOffset = True
                mMouseMoveStartPos = e.Location
            End If
        End If
    End Sub

End Class
