' Handles mouse movement over the map: it hit-tests the tracked map items under the cursor, picks
' one tooltip to show, sets the status label's text and colour, and re-renders when the hovered
' sector or object changes. MouseMoveOverMap walks mTrackedItems once and then applies priorities
' in order: map objects first, then resource regions tested pixel by pixel, then resource areas,
' then the hovered sector, then the "galaxy_info" item. The local flag ObjectTrackInfo carries "a
' higher-priority item is already tracked" through these stages. LastClickTracked names the one
' item whose tooltip is shown at the end. SetRelocatedStationRender queues a player-coloured icon
' at the mouse while a station is being relocated, and it is called before Rendering().
Imports System.Drawing.Imaging.ImageAttributes
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D

Partial Public Class page_Map
    Inherits ui_Page_Template
    ''' <summary>
    ''' Templates passed to Languages.GetText to build the status label text. The first two are used
    ''' when no station is being relocated; the last two are used while one is, chosen by
    ''' map.sectorViewMode.
    ''' </summary>
    Const SectorInfo As String = "{1005,5} = {1001,3200}, {1001,8939} = {1001,3202},"
    Const MapInfo As String = "{1007,10} = {1005,76}/{1005,77}, {1005,5} = {1001,3200},"
    Const RelocationStationGalaxyInfo As String = "{1001,8939} = {1001,3102}: {1001,11284}, {1007,10} = {1005,76}/{1005,77}"
    Const RelocationStationSectorInfo As String = "{1001,8939} = {1001,4803}: {1001,3}, {1007,10} = {1005,76}/{1005,77}"

    ''' <summary>
    ''' Besides the label and tooltips, this updates mTrackedMapRectange, mLocalTrackedObject,
    ''' mTrackedSector, mTrackedSectorObject, mLocalObject and the region and resource-area tooltip
    ''' fields. It ends early, without positioning a tooltip, if the content builder returns
    ''' Nothing.
    ''' </summary>
    Private Sub MouseMoveOverMap(ByVal e As MouseEventArgs)

        Dim cont As Boolean

        ' Square of side twice mRenderClusterSize centred on the cursor; for example, size 10 at
        ' (100,50) gives (90,40,20,20).
        mTrackedMapRectange = New Rectangle(e.X - mRenderClusterSize, e.Y - mRenderClusterSize, mRenderClusterSize * 2, mRenderClusterSize * 2)

        Dim RegionsTrackedItem As ui_draw.uiTRACKED_ITEM
        Dim GalaxyTrackedItem As ui_draw.uiTRACKED_ITEM
        Dim ObjectTrackInfo As Boolean
        Dim TrackedChanged As Boolean
        Dim AnyObjectTrackInfo As Boolean

        Dim LastClickTracked As ui_draw.uiTRACKED_ITEM
        Dim TrackedSector As xml_node
        Dim TrackedRelocation As xml_node

        Dim RegionsCollection As Collection
        Dim TrackedResourceArea As ui_draw.uiTRACKED_ITEM

        GalaxyTrackedItem = Nothing
        RegionsTrackedItem = Nothing
        ObjectTrackInfo = False
        TrackedChanged = False
        AnyObjectTrackInfo = False
        LastClickTracked = Nothing
        TrackedSector = Nothing
        TrackedRelocation = Nothing
        RegionsCollection = New Collection
        TrackedResourceArea = Nothing
        Dim ObjectInfoRect As Rectangle
        ' Left-hand strip covering the info panel plus the scrollbar, over the full container
        ' height.
        ObjectInfoRect = ui_draw.uiGetRectangle(0, 0, mStationInfoWidth + Scroll.Width, Container.Height)

        If mTrackedItems.Contains("galaxy_info") Then
            RegionsTrackedItem = mTrackedItems("galaxy_info")
        End If
        Dim TName As String
        TName = Nothing

        ' Only items styled as primary or secondary map objects take part in hit-testing.
        For Each TrackItem As ui_draw.uiTRACKED_ITEM In mTrackedItems
            If TrackItem.Style <> ui_draw.uiSTYLES_TRACKED_ITEM.MapPrimaryObject And TrackItem.Style <> ui_draw.uiSTYLES_TRACKED_ITEM.MapSecondaryObject Then
                Continue For
            End If

            ' While mObjectInfo is set, a cursor inside the panel strip skips every map object, so
            ' nothing behind the panel counts as hovered.
            If Not mObjectInfo Is Nothing Then

                If ObjectInfoRect.Contains(e.Location) Then
                    Continue For

                End If
            End If
            cont = False

            ' The bounding rectangle is a cheap pre-check. Polygons and ships then get a finer
            ' test; other items are hit by their rectangle alone.
            If TrackItem.TrackRect.Contains(e.Location) Then
                If TrackItem.Polygon IsNot Nothing Then
                    cont = PointInPolygon(TrackItem.Polygon, e.Location)
                ElseIf TypeOf TrackItem.Tag Is xml_node AndAlso TrackItem.Tag("class").Contains("ship_") Then
                    cont = CheckShipTrackItemMouseOver(TrackItem, e.X, e.Y)
                Else
                    cont = TrackItem.TrackRect.Contains(e.Location)
                End If
            Else
                cont = False
            End If

            If cont Then
                If TypeOf TrackItem.Tag Is xml_node Then
                    mLocalTrackedObject = TrackItem.Tag
                    ' An item becomes the tooltip candidate only when it goes from unselected to
                    ' selected, so resting on the same item does not re-show its tooltip on every
                    ' move. Among static objects the first newly selected one wins, because
                    ' ObjectTrackInfo is set below once any of them is processed;
                    ' AnyObjectTrackInfo does the same for ships.
                    If TrackItem.Selected = False Then


                        TrackItem.Selected = True
                        If TrackItem.ToolTip IsNot Nothing Then
                            If TrackItem.Tag Is Nothing Then
                                If ObjectTrackInfo = False Then
                                    ObjectTrackInfo = True
                                End If
                            Else
                                Select Case TrackItem.Tag("class")
                                    Case "station", "highway", "gate", "anomaly", "object", "asteroid", "datavault"
                                        If ObjectTrackInfo = False Then
                                            LastClickTracked = TrackItem
                                        End If
                                    Case "ship_s", "ship_m", "ship_l", "ship_xl", "spacesuit", "ship_xs"
                                        If AnyObjectTrackInfo = False Then
                                            LastClickTracked = TrackItem
                                        End If
                                End Select
                            End If
                        End If
                    End If


                    If TrackItem.Tag IsNot Nothing Then
                        Dim TrackClass As String
                        TrackClass = TrackItem.Tag("class")

                        Select Case TrackClass
                            Case "highway", "gate", "anomaly", "object", "asteroid", "datavault"
                                ObjectTrackInfo = True
                                If TrackItem.ToolTip IsNot Nothing Then
                                    TrackItem.ToolTip.Active = True
                                End If
                                If TrackItem.ToolTip IsNot Nothing Then
                                    TrackItem.ToolTip.Active = True
                                End If
                                ' TName identifies the hovered object for change detection at the
                                ' end, falling back to the name when there is no id.
                                TName = mLocalTrackedObject("id")
                                If TName Is Nothing Then
                                    TName = mLocalTrackedObject("name")
                                End If

                            Case "station"
                                ObjectTrackInfo = True
                                ' The first station under the cursor becomes TrackedSector, which
                                ' chooses the station status text and later becomes mLocalObject.
                                If TrackedSector Is Nothing And TrackClass = "station" Then
                                    TrackedSector = TrackItem.Tag
                                End If
                                If TrackItem.ToolTip IsNot Nothing Then
                                    TrackItem.ToolTip.Active = True
                                End If
                                TName = mLocalTrackedObject("id")
                                If TName Is Nothing Then
                                    TName = mLocalTrackedObject("key")
                                End If
                            Case "ship_s", "ship_m", "ship_l", "ship_xl", "spacesuit", "ship_xs"
                                If TrackItem.ToolTip IsNot Nothing Then

                                    ' Only the first ship under the cursor keeps an active
                                    ' tooltip; further overlapping ships have theirs deactivated.
                                    If AnyObjectTrackInfo = False Then
                                        TrackItem.ToolTip.Active = True
                                        ObjectTrackInfo = True
                                        AnyObjectTrackInfo = True
                                        Dim ShipNode As xml_node = TrackItem.Tag
                                        ' A ship with no state whose macro lacks "lasertower"
                                        ' becomes the relocation candidate. Its id later overrides
                                        ' TName and it becomes mLocalObject; ship_xs ships are
                                        ' never candidates.
                                        If ShipNode("state") Is Nothing AndAlso Not ShipNode("macro").Contains("lasertower") Then
                                            TrackedRelocation = TrackItem.Tag
                                        End If
                                        If ShipNode("class") = "ship_xs" Then
                                            TrackedRelocation = Nothing
                                        End If

                                    Else
                                        TrackItem.ToolTip.Active = False
                                    End If
                                End If
                            ' The first sector under the cursor is kept, every resourcearea is
                            ' collected for the pixel test, and for "area" the last one found
                            ' wins.
                            Case "sector"
                                If GalaxyTrackedItem Is Nothing Then
                                    GalaxyTrackedItem = TrackItem
                                End If
                            Case "resourcearea"
                                RegionsCollection.Add(TrackItem)
                            Case "area"
                                TrackedResourceArea = TrackItem
                        End Select
                    End If
                End If
            Else
                ' Leaving an item hides and deselects it. Sector tooltips are also deactivated, so
                ' they are reactivated further down when the cursor returns.
                If TrackItem.Selected = True Then

                    If TrackItem.ToolTip IsNot Nothing Then
                        TrackItem.ToolTip.Hide(Container)
                    End If
                    TrackItem.Selected = False

                End If
                If TrackItem.Tag IsNot Nothing Then
                    If TypeOf TrackItem.Tag Is xml_node Then
                        If TrackItem.Tag("class") = "sector" Then
                            TrackItem.ToolTip.Active = False
                        End If
                    End If
                End If
            End If

        Next
        Dim newCollect As Collection
        newCollect = New Collection

        ' Regions are only considered when no map object is tracked.
        If ObjectTrackInfo = False Then

            For Each ttt As ui_draw.uiTRACKED_ITEM In RegionsCollection

                If ttt.TrackRect.Contains(e.Location) Then
                    ' The bitmap extends to the bottom-right corner of the region's rectangle, so
                    ' mouse coordinates index it directly. The shape is painted white on black and
                    ' the pixel under the cursor decides the hit, which is exact for ellipses,
                    ' rectangles and thick rounded curves where the bounding rectangle is not.
                    Using bmp As New Bitmap(ttt.TrackRect.X + ttt.TrackRect.Width, ttt.TrackRect.Y + ttt.TrackRect.Height, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
                        Dim regNode As xml_node
                        regNode = ttt.Tag
                        Using gr As Graphics = Graphics.FromImage(bmp)
                            gr.Clear(Color.Black)
                            Select Case regNode("type")
                                Case "ellipse"
                                    Using brz = New SolidBrush(Color.White)
                                        gr.FillEllipse(brz, regNode("rectPaint"))
                                    End Using
                                Case "rectangle"
                                    Using brz = New SolidBrush(Color.White)
                                        gr.FillRectangle(brz, regNode("rectPaint"))
                                    End Using
                                Case "curve"
                                    Using pen As New Pen(Color.White, regNode("r"))
                                        pen.StartCap = LineCap.Round
                                        pen.EndCap = LineCap.Round
                                        gr.DrawCurve(pen, regNode("points"))
                                    End Using

                            End Select
                        End Using
                        ' Color.Name of opaque white is "ffffffff". Nodes(1) is the first child
                        ' because Collection is 1-based.
                        If bmp.GetPixel(e.X, e.Y).Name = "ffffffff" Then

                            newCollect.Add(regNode.Nodes(1))
                        End If

                    End Using
                End If


            Next
        End If


        If newCollect.Count <> 0 Then

            ' The region tooltip is rebuilt only when first created or when the set of regions
            ' under the cursor differs from last time; an unchanged set leaves LastClickTracked
            ' empty, so the open tooltip is not re-shown. The collected children are wrapped in a
            ' "regions" node of class resourcearea, which routes it to GetRegionsExclamation
            ' below.
            If TrackedRegionsToolTip Is Nothing OrElse RegionsEqual(newCollect, TrackedRegions) = False Then
                If TrackedRegionsToolTip Is Nothing Then
                    TrackedRegionsToolTip = New ToolTip
                    TrackedRegionsToolTip.OwnerDraw = True
                    AddHandler TrackedRegionsToolTip.Popup, AddressOf StateToolTip_Popup
                    AddHandler TrackedRegionsToolTip.Draw, AddressOf StateToolTip_Draw
                End If
                TrackedRegions = newCollect
                TrackedRegionsToolTip.Active = True
                ObjectTrackInfo = True
                Dim newRegion As New xml_node("regions")
                newRegion("class") = "resourcearea"
                newRegion.Nodes = TrackedRegions
                LastClickTracked = New ui_draw.uiTRACKED_ITEM
                LastClickTracked.Tag = newRegion
                LastClickTracked.ToolTip = TrackedRegionsToolTip
            End If
        End If


        ' When no region is under the cursor, the tooltip is hidden and the stored set cleared, so
        ' re-entering the same region counts as a change. While regions are shown, they suppress
        ' lower-priority tooltips.
        If (TrackedRegions Is Nothing OrElse TrackedRegions.Count = 0) Or newCollect.Count = 0 Then
            If TrackedRegionsToolTip IsNot Nothing Then
                If TrackedRegionsToolTip.Active = True Then
                    TrackedRegionsToolTip.Hide(Container)
                    TrackedRegionsToolTip.Active = False
                End If
            End If
            TrackedRegions = Nothing
        Else
            ObjectTrackInfo = True
        End If
        If ObjectTrackInfo = False Then
            If TrackedResourceArea IsNot Nothing Then
                Dim ra As xml_node
                ra = TrackedResourceArea.Tag
                ' Resource areas are keyed by x and z rounded with CInt, which rounds halves to
                ' even; x=12.6 and z=-3.2 give "13_-3". Their tooltip is re-shown only when this
                ' key changes.
                Dim rid As String = CInt(ra("x")).ToString & "_" & CInt(ra("z")).ToString
                If TrackedResourceAreaToolTip Is Nothing Or TrackedResourceAreaId <> rid Then


                    If TrackedResourceAreaToolTip Is Nothing Then
                        TrackedResourceAreaToolTip = New ToolTip
                        TrackedResourceAreaToolTip.OwnerDraw = True
                        AddHandler TrackedResourceAreaToolTip.Popup, AddressOf StateToolTip_Popup
                        AddHandler TrackedResourceAreaToolTip.Draw, AddressOf StateToolTip_Draw
                    End If
                    TrackedResourceAreaToolTip.Active = True
                    ObjectTrackInfo = True
                    LastClickTracked = New ui_draw.uiTRACKED_ITEM
                    LastClickTracked.Tag = TrackedResourceArea.Tag
                    LastClickTracked.ToolTip = TrackedResourceAreaToolTip
                End If
                TrackedResourceAreaId = rid
            End If
        End If

        ' An area under the cursor counts as tracked even when its tooltip was not re-shown, which
        ' keeps the sector tooltip suppressed. With no area, its tooltip is hidden.
        If TrackedResourceArea IsNot Nothing Then
            ObjectTrackInfo = True
        Else
            If Not TrackedResourceAreaToolTip Is Nothing Then
                If TrackedResourceAreaToolTip.Active = True Then
                    TrackedResourceAreaToolTip.Hide(Container)
                    TrackedResourceAreaToolTip.Active = False

                End If
            End If

        End If

        Dim si As String
        Dim ci As Color
        si = ""
        ci = Control.DefaultForeColor
        ' When objects are tracked, only a hovered station yields text; otherwise si stays empty
        ' and only SettingsInfo appears. NonAnalizeInfo is prefixed while analysis is off.
        If mRelocatedStation Is Nothing Then
            If ObjectTrackInfo = True Then
                If TrackedSector IsNot Nothing Then
                    si = Languages.GetText(StationInfo)

                    If mSettingsAnalize = False Then
                        si = Languages.GetText(NonAnalizeInfo) & si
                    End If
                End If
            ElseIf GalaxyTrackedItem IsNot Nothing Then
                si = Languages.GetText(SectorInfo)
                If mSettingsAnalize = False Then
                    si = Languages.GetText(NonAnalizeInfo) & si
                End If
            Else
                si = Languages.GetText(MapInfo)
            End If
            ' A non-zero Length converts to True, so the space is added only between two non-empty
            ' parts.
            If si.Length Then si = si & " "
            si = si & Languages.GetText(SettingsInfo)
        ElseIf Not mUniverse Is Nothing AndAlso mUniverse("class") = "galaxy" Then
            ci = System.Drawing.Color.Blue
            If mUniverse("map.sectorViewMode") = False Then
                si = Languages.GetText(RelocationStationGalaxyInfo)
            Else
                si = Languages.GetText(RelocationStationSectorInfo)
            End If
        End If
        ' The sector tooltip is hidden whenever something else is tracked; otherwise it is
        ' activated once and becomes the candidate. A different sector name flags a re-render.
        If GalaxyTrackedItem IsNot Nothing Then
            If ObjectTrackInfo = True Then
                GalaxyTrackedItem.ToolTip.Hide(Container)
                GalaxyTrackedItem.ToolTip.Active = False
            Else
                If Not GalaxyTrackedItem.ToolTip.Active Then
                    GalaxyTrackedItem.DrawRect.Offset(5, 5)
                    GalaxyTrackedItem.ToolTip.Active = True
                    GalaxyTrackedItem.DrawRect.Offset(-5, -5)

                    LastClickTracked = GalaxyTrackedItem
                End If
                ObjectTrackInfo = True
            End If
            If Not mTrackedSector = GalaxyTrackedItem.Tag("name") Then
                TrackedChanged = True
                mTrackedSector = GalaxyTrackedItem.Tag("name")
            End If
        Else
            ' Leaving all sectors also counts as a change.
            If Not mTrackedSector Is Nothing Then
                TrackedChanged = True
                mTrackedSector = Nothing
            End If
        End If
        ' The "galaxy_info" tooltip is hidden whenever anything else is tracked.
        If Not RegionsTrackedItem Is Nothing Then
            If ObjectTrackInfo = True Then
                RegionsTrackedItem.ToolTip.Hide(Container)
                RegionsTrackedItem.ToolTip.Active = False
            End If
        End If
        ' mLocalObject is the hovered station, replaced by the relocation candidate ship when
        ' there is one.
        mLocalObject = TrackedSector

        If TrackedRelocation IsNot Nothing Then
            mLocalObject = TrackedRelocation
            TName = TrackedRelocation("id")
        End If

        ' Comparing with the previous TName detects moving onto a different object; going from an
        ' object to none also counts.
        If mTrackedSectorObject <> TName Then
            TrackedChanged = True
        End If
        mTrackedSectorObject = TName
        If GalaxyTrackedItem IsNot Nothing Then
            SetRelocatedStationRender(GalaxyTrackedItem.Tag)

        End If
        ' Rendering runs on every move while highway guidance is on or a station is being
        ' relocated; otherwise it runs only on changes.
        If mSettingsHighwaysGuidance Or TrackedChanged Or Not mRelocatedStation Is Nothing Then
            Rendering()
        End If
        Form_Main.Label_MapInfo.Text = si
        Form_Main.Label_MapInfo.ForeColor = ci

        If mRelocatedStation Is Nothing Then
            If mTooltipEnabled = True Then
                Dim ts As Int64
                ' Durations are in milliseconds for ToolTip.Show: 10000000 \ 1000 = 10000, ten
                ' seconds. With analysis on it is one hour, 3,600,000.
                ts = 10000000 \ 1000
                If mSettingsAnalize Then
                    ts = 1 * 60 * 60 * 1000
                End If
                ' Falls back to the "galaxy_info" tooltip when nothing else is tracked and its
                ' tooltip is inactive.
                If LastClickTracked Is Nothing And ObjectTrackInfo = False Then
                    If Not RegionsTrackedItem Is Nothing Then
                        If RegionsTrackedItem.ToolTip.Active = False Then
                            LastClickTracked = RegionsTrackedItem
                            RegionsTrackedItem.ToolTip.Active = True

                        End If
                    End If
                End If
                If Not LastClickTracked Is Nothing Then
                    Dim c As Rectangle
                    c = LastClickTracked.DrawRect
                    If Not LastClickTracked.Tag Is Nothing Then
                        Dim cToolTip As Collection = Nothing
                        ' Content is rebuilt for known classes; any other class reuses what is
                        ' stored in ToolTip.Tag.
                        Select Case LastClickTracked.Tag("class")
                            Case "ship_s", "ship_m", "ship_l", "ship_xl", "spacesuit", "ship_xs"
                                cToolTip = GetShipToolTipExclamation(LastClickTracked.Tag, mGalaxyComplex("universe"), mPlayerCoalition)
                            Case "station"
                                cToolTip = GetStationToolTipExclamations(LastClickTracked.Tag)
                            Case "sector"
                                cToolTip = GetSectorToolTipExclamations(LastClickTracked.Tag)
                            Case "galaxy"
                                cToolTip = GetGalaxyToolTipExclamations(LastClickTracked.Tag)

                            Case "resourcearea"
                                cToolTip = GetRegionsExclamation(LastClickTracked.Tag.Nodes, GalaxyTrackedItem.Tag)
                            Case "area"
                                cToolTip = GetResourceAreaExclamation(LastClickTracked.Tag)

                            Case Else
                                cToolTip = LastClickTracked.ToolTip.Tag
                        End Select
                        ' With nothing to show, the tooltip state stays as it was; the label was
                        ' already updated above.
                        If cToolTip Is Nothing Then
                            Exit Sub
                        End If

                        Dim columns As Collection = Nothing
                        Dim h As Size
                        ' Measured with a maximum height of the client height minus 10, and
                        ' columns is filled by the call. With more than one column, Tag holds an
                        ' array of content, height and columns; otherwise it holds just the
                        ' content.
                        h = ui_draw.ui_GetToolTipSize(cToolTip, Container.ClientRectangle.Height - 10, columns)


                        c.Width = h.Width
                        c.Height = h.Height
                        If Not columns Is Nothing Then
                            If columns.Count > 1 Then
                                LastClickTracked.ToolTip.Tag = {cToolTip, h.Height, columns}
                            Else
                                LastClickTracked.ToolTip.Tag = cToolTip
                            End If
                        Else
                            LastClickTracked.ToolTip.Tag = cToolTip
                        End If

                    End If
                    ' The x position starts at the item's DrawRect.X and shifts right past the
                    ' info panel (its width plus 7) when visible, then by 5 more. The y position
                    ' is always 5.
                    If mInfoPanelVisible Then
                        c.Offset(0 + mStationInfoWidth + 7, 0)
                    End If


                    c.Offset(0 + 5, 0)
                    ' If the tooltip would cover the cursor, it goes to the right edge instead; a
                    ' client width of 1200 and a tooltip width of 300 give x 898.
                    If c.Contains(e.Location) Then

                        LastClickTracked.ToolTip.Show("galaxy", Container, (Container.ClientRectangle.Width - c.Width) - 2, 5, ts)
                        Return
                    End If
                    LastClickTracked.ToolTip.Show("galaxy", Container, c.X, 5, ts)
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Does nothing unless a relocation is in progress and the sector is in full view.
    ''' map.scale/400 is clamped to 1..2, so the icon size runs from 40 px down to 20; map.scale 600
    ''' gives 1.5, and 40/1.5 rounds to 27.
    ''' </summary>
    Private Sub SetRelocatedStationRender(ByVal sector As xml_node)
        If sector Is Nothing Or mRelocatedStation Is Nothing Then
            Return
        End If
        If Not sector("map.fullview") Then
            Return
        End If
        Dim uiCol As Color

        uiCol = Color.FromArgb(200, GetFactionColor("player"))
        Dim factor As Single = 0.0F
        Dim tintColorNames As String() = {"black"}
        Dim scale As Single = CSng(sector("map.scale")) / 400
        If scale < 1 Then scale = 1
        If scale > 2 Then scale = 2
        Dim width As Integer = 40 / scale
        Dim height As Integer = 40 / scale
        Dim MouseX As Integer = mMouseLocation.X
        Dim MouseY As Integer = mMouseLocation.Y
        ' Centred on the stored mouse location, not on an event. The half-size division is
        ' floating point and is rounded back to Integer.
        Dim bounds As New Rectangle(MouseX - width / 2, MouseY - height / 2, width, height)
        ' Queued under the key "relocated_station", tinted with the player faction colour at alpha
        ' 200.
        mRenderBuffer.Add(New RenderSvg(mRelocatedStationSvgId, bounds, factor, uiCol, False, tintColorNames, "relocated_station"), "relocated_station")
    End Sub

End Class
