Partial Public Class page_Map
    Inherits ui_Page_Template


#Region "Definitions"

    'Handle a relocated station


#End Region


#Region "RelocatedStation"

    ''' <summary>
    ''' Queues a semi-transparent, player-coloured SVG of the station being relocated, centred on
    ''' mMouseLocation, into mRenderBuffer under the key "relocated_station"; nothing is queued when
    ''' either the sector or mRelocatedStation is Nothing.
    ''' </summary>
    Private Sub SetRelocatedStationRender(sector As xml_node)
        If sector Is Nothing Or mRelocatedStation Is Nothing Then Exit Sub
        ' Both Not operators act on the map.fullview value; for a Boolean value the test reduces
        ' to drawing only when it is True.
        If Not CBool(Not sector("map.fullview")) Then
            ' Alpha 200 of 255 keeps the map partly visible through the preview.
            Dim imageColor As Color = Color.FromArgb(200, GetFactionColor("player"))
            Dim colorize As String() = New String() {"black"}

            'calc scale
            Dim scaleFaktor As Single = CSng(sector("map.scale")) / 400

            If scaleFaktor < 1 Then scaleFaktor = 1
            If scaleFaktor > 2 Then scaleFaktor = 2

            Dim width As Integer = 40 / scaleFaktor
            Dim height As Integer = 40 / scaleFaktor
            Dim x As Integer = mMouseLocation.X
            Dim y As Integer = mMouseLocation.Y
            ' Halving is floating-point and the result is rounded back to Integer with
            ' round-half-to-even, so with x = 100 and width 27 the left edge is 100 - 13.5 = 86.5,
            ' which becomes 86.
            Dim rect As New Rectangle(x - (width / 2), y - (height / 2), width, height)
            ' A VB Collection rejects a duplicate key, so "relocated_station" must not already be
            ' in mRenderBuffer when this runs.
            mRenderBuffer.Add(New RenderSvg(mRelocatedStationSvgId, rect, 0, imageColor, False, colorize, "relocated_station"), "relocated_station")

        End If
    End Sub


#End Region


#Region "Item check methods"


    ''' <summary>
    ''' Pixel-accurate hit test for a ship icon: items narrower than 27 px, or ships without an icon
    ''' SVG, count as hit outright; otherwise the icon is drawn white on black, rotated by the
    ''' ship's yaw, and a pure black pixel at (x, y) means the point missed the shape.
    ''' </summary>
    Private Function CheckShipTrackItemMouseOver(ByVal trackedItem As uiTRACKED_ITEM, ByVal x As Integer, ByVal y As Integer) As Boolean
        Dim result As Boolean = True

        If trackedItem.TrackRect.Width < 27 Then Return True
        Dim nodeShip As xml_node = trackedItem.Tag
        Dim svgShip As svg = GetShipIconSVG(nodeShip)
        If svgShip Is Nothing Then Return result

        Dim yaw As Single = nodeShip("offset.position.yaw")

        ' The bitmap reaches from the origin to TrackRect's right and bottom edges so TrackRect
        ' and (x, y) can be used without translating; GetPixel throws if x or y is negative or at
        ' or beyond TrackRect.Right or TrackRect.Bottom.
        Using tmpImage As New Bitmap(trackedItem.TrackRect.X + trackedItem.TrackRect.Width, trackedItem.TrackRect.Y + trackedItem.TrackRect.Height, Imaging.PixelFormat.Format24bppRgb)
            Using g As Graphics = Graphics.FromImage(tmpImage)
                g.Clear(Color.Black)
                uiDRAW_SVG(True, svgShip, ImageLayout.Zoom, g, trackedItem.TrackRect, Color.Black, Color.White, True, Nothing, yaw, False, Nothing)
            End Using

            ' For a non-named colour, Color.Name gives the ARGB hex, and the 24bpp format always
            ' reports alpha ff, so "ff000000" is exactly the untouched black background.
            If tmpImage.GetPixel(x, y).Name = "ff000000" Then
                result = False
            End If
        End Using

        Return result
    End Function


    ''' <summary>
    ''' Compares two region collections by their "name" entries, ignoring order; returns False if
    ''' either is Nothing, True for two empty collections, and False at once when the counts differ.
    ''' </summary>
    Private Function RegionsEqual(ByVal regions1 As Collection, ByVal regions2 As Collection) As Boolean
        If regions1 Is Nothing Or regions2 Is Nothing Then Return False
        If regions1.Count <> regions2.Count Then Return False

        Dim result As Boolean = True
        Dim names1 As String() = New String() {}
        Dim names2 As String() = New String() {}

        For i As Integer = 1 To regions1.Count
            ' Both arrays grow by one element per region, so after the loop they hold the names in
            ' collection order, indexed from 0.
            ReDim Preserve names1(names1.Length), names2(names2.Length)
            names1(names1.Length - 1) = regions1(i)("name")
            names2(names2.Length - 1) = regions2(i)("name")
        Next

        ' Only names1 is checked against names2 (an exact, case-sensitive match), so with equal
        ' counts the lists {A, A} and {A, B} compare as equal.
        For Each region1 As String In names1
            If Not names2.Contains(region1) Then
                result = False
                Exit For
            End If
        Next

        Return result
    End Function


#End Region


#Region "Events"


    ''' <summary>
    ''' Hover highlighting for the info panel's tracked items: an item the mouse enters is redrawn
    ''' highlighted once and flagged Selected, and an item it leaves is redrawn plain and unflagged,
    ''' so each item repaints only when its hover state changes.
    ''' </summary>
    Private Sub MouseMoveOverInfoPanel(ByVal e As System.Windows.Forms.MouseEventArgs)
        uiGetRectangle(0, 0, mStationInfoWidth + Me.Scroll.Width, Me.Container.Height)

        ' The Graphics draws straight onto the container outside a paint cycle and is disposed
        ' after the loop; Continue For only skips to the next item, so it never bypasses the
        ' Dispose.
        Dim g As Graphics = Container.CreateGraphics

        For Each trackedItem As uiTRACKED_ITEM In mTrackedItems
            If trackedItem.TrackRect.Contains(e.Location) Then
                If Not trackedItem.Selected Then
                    Select Case trackedItem.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            Dim collapsed As Boolean = True
                            ' A group that has no entry in mGroupsState is drawn as collapsed.
                            If mGroupsState.Contains(trackedItem.Tag) Then collapsed = mGroupsState(trackedItem.Tag).state
                            uiDRAW_Collapser(True, collapsed, g, trackedItem.DrawRect, mBackColor, True)
                        Case uiSTYLES_TRACKED_ITEM.CheckBox
                            Select Case trackedItem.Tag
                                Case "mSettingsShowLasertower"
                                    uiDRAW_Checkbox(True, mSettingsShowLasertower, g, trackedItem.DrawRect, mBackColor, True)
                                Case "mSettingsShowWreck"
                                    uiDRAW_Checkbox(True, mSettingsShowWreck, g, trackedItem.DrawRect, mBackColor, True)
                                Case "mSettingsShowShips"
                                    uiDRAW_Checkbox(True, mSettingsShowShips, g, trackedItem.DrawRect, mBackColor, True)
                                Case "mSettingsHighways"
                                    uiDRAW_Checkbox(True, mSettingsHighways, g, trackedItem.DrawRect, mBackColor, True)
                                Case "mSettingsHighwaysGuidance"
                                    uiDRAW_Checkbox(True, mSettingsHighwaysGuidance, g, trackedItem.DrawRect, mBackColor, True)
                                Case "mSettingsTradeRelation"
                                    uiDRAW_Checkbox(True, mSettingsTradeRelation, g, trackedItem.DrawRect, mBackColor, True)
                                Case "mSettingsAnalize"
                                    uiDRAW_Checkbox(True, mSettingsAnalize, g, trackedItem.DrawRect, mBackColor, True)
                                Case "mSettingsPoliticalMap"
                                    uiDRAW_Checkbox(True, mSettingsPoliticalMap, g, trackedItem.DrawRect, mBackColor, True)
                                Case "mSettingsShowKhaakStation"
                                    uiDRAW_Checkbox(True, mSettingsShowKhaakStation, g, trackedItem.DrawRect, mBackColor, True)
                                Case "mSettingsShowFactionColor"
                                    uiDRAW_Checkbox(True, mSettingsShowFactionColor, g, trackedItem.DrawRect, mBackColor, True)
                                Case "mSettingsShowResourceAreas"
                                    uiDRAW_Checkbox(True, mSettingsShowResourceAreas, g, trackedItem.DrawRect, mBackColor, True)
                                Case "mSettingsShowImportedAreas"
                                    uiDRAW_Checkbox(True, mSettingsShowImportedAreas, g, trackedItem.DrawRect, mBackColor, True)
                                Case "mSettingsShowAbandonedShips"
                                    uiDRAW_Checkbox(True, mSettingsShowAbandonedShips, g, trackedItem.DrawRect, mBackColor, True)
                                Case Else
                                    ' Exclamation tags are split on spaces: the second word picks
                                    ' the player or NPC dictionary and the third word is its key;
                                    ' any other second word skips the item without marking it
                                    ' Selected.
                                    If trackedItem.Tag.Contains("exclamations") Then
                                        Dim tmp As String() = trackedItem.Tag.Split(" ")
                                        Dim exclamations As Boolean
                                        Select Case tmp(1)
                                            Case "player"
                                                ' The dictionary value is turned into its string
                                                ' form and then converted back to Boolean for the
                                                ' checkbox state.
                                                exclamations = stationExclamationsPlayer(tmp(2)).ToString
                                            Case "npc"
                                                exclamations = stationExclamationsNPC(tmp(2)).ToString
                                            Case Else
                                                Continue For
                                        End Select
                                        uiDRAW_Checkbox(True, exclamations, g, trackedItem.DrawRect, mBackColor, True)
                                    End If
                            End Select

                        Case uiSTYLES_TRACKED_ITEM.Ware
                            ' mFocusedWare is set on hover and is not cleared when the pointer
                            ' leaves the ware.
                            mFocusedWare = trackedItem.Tag("id")
                            Paint_Filter_Ware(g, trackedItem.DrawRect, trackedItem.Tag, True)

                        Case uiSTYLES_TRACKED_ITEM.ClipboardText
                            uiDRAW_Text(trackedItem.Tag, g, trackedItem.DrawRect, trackedItem.ForeColor, mBackColor, trackedItem.Font, trackedItem.Format, True, False)

                        Case uiSTYLES_TRACKED_ITEM.ShipModelLink
                            ' For ship model links the Tag is indexable, and its first element is
                            ' the text that gets drawn.
                            uiDRAW_Text(trackedItem.Tag(0), g, trackedItem.DrawRect, trackedItem.ForeColor, mBackColor, trackedItem.Font, trackedItem.Format, True, False)
                    End Select
                    trackedItem.Selected = True
                End If

            ElseIf trackedItem.Selected Then
                Select Case trackedItem.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        Dim collapsed As Boolean = True
                        If mGroupsState.Contains(trackedItem.Tag) Then collapsed = mGroupsState(trackedItem.Tag).state
                        uiDRAW_Collapser(True, collapsed, g, trackedItem.DrawRect, mBackColor, False)
                    Case uiSTYLES_TRACKED_ITEM.CheckBox
                        Select Case trackedItem.Tag
                            Case "mSettingsShowLasertower"
                                uiDRAW_Checkbox(True, mSettingsShowLasertower, g, trackedItem.DrawRect, mBackColor, False)
                            Case "mSettingsShowWreck"
                                uiDRAW_Checkbox(True, mSettingsShowWreck, g, trackedItem.DrawRect, mBackColor, False)
                            Case "mSettingsShowShips"
                                uiDRAW_Checkbox(True, mSettingsShowShips, g, trackedItem.DrawRect, mBackColor, False)
                            Case "mSettingsHighways"
                                uiDRAW_Checkbox(True, mSettingsHighways, g, trackedItem.DrawRect, mBackColor, False)
                            Case "mSettingsHighwaysGuidance"
                                uiDRAW_Checkbox(True, mSettingsHighwaysGuidance, g, trackedItem.DrawRect, mBackColor, False)
                            Case "mSettingsTradeRelation"
                                uiDRAW_Checkbox(True, mSettingsTradeRelation, g, trackedItem.DrawRect, mBackColor, False)
                            Case "mSettingsAnalize"
                                uiDRAW_Checkbox(True, mSettingsAnalize, g, trackedItem.DrawRect, mBackColor, False)
                            Case "mSettingsPoliticalMap"
                                uiDRAW_Checkbox(True, mSettingsPoliticalMap, g, trackedItem.DrawRect, mBackColor, False)
                            Case "mSettingsShowKhaakStation"
                                uiDRAW_Checkbox(True, mSettingsShowKhaakStation, g, trackedItem.DrawRect, mBackColor, False)
                            Case "mSettingsShowFactionColor"
                                uiDRAW_Checkbox(True, mSettingsShowFactionColor, g, trackedItem.DrawRect, mBackColor, False)
                            Case "mSettingsShowResourceAreas"
                                uiDRAW_Checkbox(True, mSettingsShowResourceAreas, g, trackedItem.DrawRect, mBackColor, False)
                            Case "mSettingsShowImportedAreas"
                                uiDRAW_Checkbox(True, mSettingsShowImportedAreas, g, trackedItem.DrawRect, mBackColor, False)
                            Case "mSettingsShowAbandonedShips"
                                uiDRAW_Checkbox(True, mSettingsShowAbandonedShips, g, trackedItem.DrawRect, mBackColor, False)
                            Case Else
                                If trackedItem.Tag.Contains("exclamations") Then
                                    Dim tmp As String() = trackedItem.Tag.Split(" ")
                                    Dim exclamations As Boolean
                                    Select Case tmp(1)
                                        Case "player"
                                            exclamations = stationExclamationsPlayer(tmp(2)).ToString
                                        Case "npc"
                                            exclamations = stationExclamationsNPC(tmp(2)).ToString
                                        Case Else
                                            Continue For
                                    End Select
                                    uiDRAW_Checkbox(True, exclamations, g, trackedItem.DrawRect, mBackColor, False)
                                End If
                        End Select

                    Case uiSTYLES_TRACKED_ITEM.Ware
                        Paint_Filter_Ware(g, trackedItem.DrawRect, trackedItem.Tag, False)

                    Case uiSTYLES_TRACKED_ITEM.ClipboardText
                        uiDRAW_Text(trackedItem.Tag, g, trackedItem.DrawRect, trackedItem.ForeColor, mBackColor, trackedItem.Font, trackedItem.Format, False, False)

                    Case uiSTYLES_TRACKED_ITEM.ShipModelLink
                        uiDRAW_Text(trackedItem.Tag(0), g, trackedItem.DrawRect, trackedItem.ForeColor, mBackColor, trackedItem.Font, trackedItem.Format, False, False)
                End Select
                trackedItem.Selected = False
            End If
        Next

        g.Dispose()
    End Sub


    ''' <summary>
    ''' Clears all shared tracking state and redraws the map before hiding tooltips, so no sector or
    ''' object highlight remains after the pointer leaves.
    ''' </summary>
    Protected Overrides Sub MouseLeave(sender As System.Object, e As System.EventArgs)
        mTrackedSectorObject = Nothing
        mTrackedSector = Nothing
        mTrackedMapRectange = Nothing
        Rendering()
        If TrackedResourceAreaToolTip IsNot Nothing AndAlso TrackedResourceAreaToolTip.Active Then TrackedResourceAreaToolTip.Hide(Container)
        If TrackedRegionsToolTip IsNot Nothing AndAlso TrackedRegionsToolTip.Active Then TrackedRegionsToolTip.Hide(Container)
        ' When mTrackedItems is Nothing the method returns here, and the map info label and the
        ' relocated station are then left unchanged.
        If mTrackedItems Is Nothing Then Exit Sub
        For Each trackedItem As uiTRACKED_ITEM In mTrackedItems
            If trackedItem.ToolTip IsNot Nothing Then trackedItem.ToolTip.Hide(Container)
        Next
        ' Besides being hidden, the galaxy_info tooltip is deactivated, so it stays silent until
        ' something reactivates it.
        If mTrackedItems.Contains("galaxy_info") Then mTrackedItems("galaxy_info").ToolTip.Active = False
        Form_Main.Label_MapInfo.Text = ""

        ' Leaving the map ends a relocation by setting RelocatedStation to Nothing through the
        ' property, not the field.
        If mRelocatedStation IsNot Nothing Then RelocatedStation = Nothing
    End Sub


    ''' <summary>
    ''' Only left presses are handled, and only while mEventEnabled is True.
    ''' </summary>
    Protected Overrides Sub MouseDown(sender As System.Object, e As System.Windows.Forms.MouseEventArgs)
        If Not mEventEnabled OrElse e.Button <> MouseButtons.Left Then Exit Sub

        Dim infoRect As Rectangle = uiGetRectangle(0, 0, mStationInfoWidth + Me.Scroll.Width, Me.Container.Height)
        ' `Or` evaluates both sides; the press is recorded unless it lands inside the info panel
        ' while that panel is visible.
        If Not infoRect.Contains(e.Location) Or Not mInfoPanelVisible Then
            mMouseLocation = e.Location
            mMouseChangeOffset = True
            mMouseMoveStartPos = e.Location
        End If
    End Sub


#End Region


End Class
