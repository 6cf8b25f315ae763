Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Math
Imports System.Windows.Forms
Imports DDS


Partial Public Class page_Map
    Inherits ui_Page_Template

    ''' <summary>
    ''' Hit-tests the cursor against every tracked map item, picks at most one tooltip to show, sets
    ''' the map info line text and color, and redraws the map when the hovered sector or object
    ''' changes. The first loop marks items under the cursor as selected and records the hovered
    ''' station, ship, sector, resource regions and areas. Once a foreground object such as a
    ''' station, gate or ship claims the cursor, it sets Exit_Found. The steps after the loop handle
    ''' regions, areas, the sector and the galaxy tooltip only while Exit_Found is still False, so
    ''' foreground objects beat regions and areas, those beat the sector, and the sector beats the
    ''' galaxy tooltip. State carried between calls, such as mTrackedSector, mTrackedSectorObject,
    ''' TrackedRegions, TrackedAreas and the lazily created region and area tooltips, is what lets
    ''' each call detect a change.
    ''' </summary>
    Private Sub MouseMoveOverMap(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Square of side 2 * mRenderClusterSize centred on the cursor; with mRenderClusterSize 10
        ' and the cursor at (100, 50) it spans (90, 40) to (110, 60).
        mTrackedMapRectange = New Rectangle(e.X - mRenderClusterSize, e.Y - mRenderClusterSize, mRenderClusterSize * 2, mRenderClusterSize * 2)
        Dim TrackedSector As ui_draw.uiTRACKED_ITEM = Nothing
        Dim TrackedGalaxyMap As ui_draw.uiTRACKED_ITEM = Nothing
        ' Turns True once a foreground object, region or area claims the cursor; the sector and
        ' galaxy tooltips are then suppressed.
        Dim Exit_Found As Boolean = False
        ' Set when the hovered sector name or object id differs from the previous call, which
        ' forces a re-render.
        Dim ModifiedTooltipe As Boolean = False
        ' The single item whose tooltip is shown at the end; later, higher-priority steps may
        ' overwrite it.
        Dim ShowTooltipItem As ui_draw.uiTRACKED_ITEM = Nothing
        Dim StationTag As xml_node = Nothing
        Dim ObjectTag As xml_node = Nothing
        Dim TrackedRegionItems As Collection = New Collection
        Dim TrackedResourceArea As ui_draw.uiTRACKED_ITEM = Nothing
        Dim TrackedResourceAreas As Collection = New Collection
        ' Only the first ship under the cursor gets an active tooltip; later hovered ships are
        ' deactivated.
        Dim ShipFound As Boolean = False

        ' The station info panel plus the scroll bar at the left edge; while mObjectInfo is set,
        ' points inside it must not hit map items drawn underneath.
        Dim InfoPanelRectangle As Rectangle = ui_draw.uiGetRectangle(0, 0, mStationInfoWidth + Scroll.Width, Container.Height)

        ' The galaxy tooltip item is the fallback shown when nothing else is under the cursor.
        If mTrackedItems.Contains("galaxy_info") = True Then TrackedGalaxyMap = mTrackedItems("galaxy_info")

        ' Id of the hovered object, with name or key as a fallback; it is compared with
        ' mTrackedSectorObject to decide on a re-render.
        Dim TrackSectorId As String = Nothing

        For Each mItem As ui_draw.uiTRACKED_ITEM In mTrackedItems
            ' Only primary and secondary map objects are hit-tested, so entries such as
            ' galaxy_info are skipped.
            If mItem.Style <> ui_draw.uiSTYLES_TRACKED_ITEM.MapPrimaryObject And mItem.Style <> ui_draw.uiSTYLES_TRACKED_ITEM.MapSecondaryObject Then Continue For
            If mObjectInfo IsNot Nothing AndAlso InfoPanelRectangle.Contains(e.Location) Then Continue For

            Dim TrackItem As Boolean = False

            ' The bounding rectangle is a quick pre-check; polygons and ships then get an exact
            ' test, and an item counts only if both pass.
            If mItem.TrackRect.Contains(e.Location) = True Then
                If mItem.Polygon IsNot Nothing Then
                    ' Polygon items use an exact test, so a cursor in the rectangle's corners
                    ' outside the shape does not count.
                    TrackItem = PointInPolygon(mItem.Polygon, e.Location)
                ElseIf TypeOf mItem.Tag Is xml_node AndAlso mItem.Tag("class").Contains("ship_") Then
                    TrackItem = CheckShipTrackItemMouseOver(mItem, e.X, e.Y)
                Else
                    TrackItem = mItem.TrackRect.Contains(e.Location)
                End If
            End If

            If TrackItem = True Then
                If TypeOf mItem.Tag Is xml_node Then

                    ' With several overlapping hits, mLocalTrackedObject ends up as the last one
                    ' in collection order.
                    mLocalTrackedObject = mItem.Tag

                    ' Tooltip choice happens only on the transition into an item, so further moves
                    ' over the same item do not pick it again.
                    If mItem.Selected = False Then
                        mItem.Selected = True

                        'stoße tooltip
                        If mItem.ToolTip IsNot Nothing Then
                            If mItem.Tag Is Nothing Then
                                If Exit_Found = False Then
                                    Exit_Found = True
                                End If
                            Else
                                ' Foreground objects take the tooltip only while Exit_Found is
                                ' still False, and Exit_Found is set in the same iteration below,
                                ' so the first such hit keeps it. Ships check only ShipFound, so a
                                ' ship can still replace an earlier station.
                                Select Case mItem.Tag("class")
                                    Case "station", "highway", "gate", "anomaly", "object", "asteroid", "datavault"
                                        If Exit_Found = False Then
                                            ShowTooltipItem = mItem
                                        End If
                                    Case "ship_s", "ship_m", "ship_l", "ship_xl", "spacesuit", "ship_xs"
                                        If ShipFound = False Then
                                            ShowTooltipItem = mItem
                                        End If
                                End Select
                            End If
                        End If
                    End If

                    ' Records what each hit class contributes: foreground classes set Exit_Found
                    ' and TrackSectorId, while sectors, resource regions and areas are only
                    ' collected for the priority steps after the loop.
                    If mItem.Tag IsNot Nothing Then
                        Select Case mItem.Tag("class")
                            Case "highway", "gate", "anomaly", "object", "asteroid", "datavault"
                                Exit_Found = True
                                If mItem.ToolTip IsNot Nothing Then mItem.ToolTip.Active = True
                                If mItem.ToolTip IsNot Nothing Then mItem.ToolTip.Active = True
                                ' These objects are identified by id, or by name when they have no
                                ' id.
                                TrackSectorId = mLocalTrackedObject("id")
                                If TrackSectorId Is Nothing Then TrackSectorId = mLocalTrackedObject("name")
                            Case "station"
                                Exit_Found = True
                                ' Only the first station hit becomes StationTag, which drives the
                                ' info line and mLocalObject.
                                If StationTag Is Nothing And mItem.Tag("class") = "station" Then StationTag = mItem.Tag
                                If mItem.ToolTip IsNot Nothing Then mItem.ToolTip.Active = True
                                TrackSectorId = mLocalTrackedObject("id")
                                ' Stations fall back to key when they have no id.
                                If TrackSectorId Is Nothing Then TrackSectorId = mLocalTrackedObject("key")
                            Case "ship_s", "ship_m", "ship_l", "ship_xl", "spacesuit", "ship_xs"

                                If mItem.ToolTip IsNot Nothing Then
                                    If ShipFound = False Then
                                        mItem.ToolTip.Active = True
                                        Exit_Found = True

                                        ShipFound = True
                                        Dim ShipTag As xml_node = mItem.Tag
                                        ' A ship becomes ObjectTag, and so overrides StationTag as
                                        ' mLocalObject, only when it has no state and its macro is
                                        ' not a lasertower; ship_xs never does.
                                        If ShipTag("state") Is Nothing AndAlso Not ShipTag("macro").Contains("lasertower") Then ObjectTag = mItem.Tag
                                        If ShipTag("class") = "ship_xs" Then ObjectTag = Nothing
                                    Else
                                        mItem.ToolTip.Active = False
                                    End If
                                End If

                            Case "sector"
                                ' Only the first sector hit is kept.
                                If TrackedSector Is Nothing Then TrackedSector = mItem
                            Case "resourcearea"
                                ' Resource regions are only collected here; the exact shape test
                                ' happens after the loop.
                                TrackedRegionItems.Add(mItem)

                            Case "area"
                                ' TrackedResourceArea keeps the last area hit for the
                                ' main.distVersion < 9 path, and TrackedResourceAreas keeps every
                                ' area hit for the other path.
                                TrackedResourceArea = mItem
                                TrackedResourceAreas.Add(mItem)

                        End Select
                    End If
                End If
            Else
                ' Leaving an item hides its tooltip and clears Selected, so that entering it again
                ' runs the tooltip choice again.
                If mItem.Selected = True Then

                    If mItem.ToolTip IsNot Nothing Then mItem.ToolTip.Hide(Container)

                    mItem.Selected = False
                End If
                If mItem.Tag IsNot Nothing Then
                    If TypeOf mItem.Tag Is xml_node Then
                        If mItem.Tag("class") = "sector" Then
                            ' Deactivating the sector tooltip when the cursor is off the sector
                            ' lets the Active = False check further down show it again on
                            ' re-entry.
                            mItem.ToolTip.Active = False
                        End If
                    End If
                End If
            End If
        Next

        ' Collects the second child node of each region tag whose painted shape lies under the
        ' cursor.
        Dim RegionsChanged As Collection = New Collection
        ' Regions are considered only when no foreground object was hit.
        If Exit_Found = False Then
            For Each Region As ui_draw.uiTRACKED_ITEM In TrackedRegionItems
                If Region.TrackRect.Contains(e.Location) = True Then

                    ' The bitmap reaches the far corner of TrackRect, so map coordinates work
                    ' directly as pixel coordinates. TrackRect (200, 100, 50, 40) gives a 250 x
                    ' 140 bitmap, and GetPixel(e.X, e.Y) stays in range because the cursor is
                    ' inside the rectangle.
                    Using TrackImage As Bitmap = New Bitmap(Region.TrackRect.X + Region.TrackRect.Width, Region.TrackRect.Y + Region.TrackRect.Height, PixelFormat.Format24bppRgb)
                        Dim Masktag As xml_node = Region.Tag
                        Using TrackGraphic As Graphics = Graphics.FromImage(TrackImage)
                            ' The shape is painted white on black, so a white pixel under the
                            ' cursor means the cursor is inside the exact shape and not just
                            ' inside its bounding box.
                            TrackGraphic.Clear(Color.Black)
                            Select Case Masktag("type")
                                Case "ellipse"
                                    Using FillBrush As SolidBrush = New SolidBrush(Color.White)
                                        TrackGraphic.FillEllipse(FillBrush, Masktag("rectPaint"))
                                    End Using
                                Case "rectangle"
                                    Using FillBrush As SolidBrush = New SolidBrush(Color.White)
                                        TrackGraphic.FillRectangle(FillBrush, Masktag("rectPaint"))
                                    End Using
                                Case "curve"
                                    ' Curves are stroked with width r and round caps, so the hit
                                    ' zone is a band around the curve points.
                                    Using DrawPen As Pen = New Pen(Color.White, Masktag("r"))
                                        DrawPen.StartCap = LineCap.Round
                                        DrawPen.EndCap = LineCap.Round
                                        TrackGraphic.DrawCurve(DrawPen, Masktag("points"))
                                    End Using
                            End Select
                        End Using

                        If TrackImage.GetPixel(e.X, e.Y).Name = "ffffffff" Then
                            RegionsChanged.Add(Masktag.Nodes(1))
                        End If
                    End Using
                End If
            Next

            If RegionsChanged.Count <> 0 Then
                ' The tooltip is rebuilt only when it does not exist yet or the set of hit regions
                ' differs from the last call, so moving within the same regions does not reopen
                ' it.
                If TrackedRegionsToolTip Is Nothing OrElse RegionsEqual(RegionsChanged, TrackedRegions) = False Then
                    If TrackedRegionsToolTip Is Nothing Then
                        TrackedRegionsToolTip = New System.Windows.Forms.ToolTip
                        ' Owner-drawn tooltips are painted by StateToolTip_Popup and
                        ' StateToolTip_Draw; the handlers are attached once, when the tooltip is
                        ' created.
                        TrackedRegionsToolTip.OwnerDraw = True

                        AddHandler TrackedRegionsToolTip.Popup, AddressOf StateToolTip_Popup
                        AddHandler TrackedRegionsToolTip.Draw, AddressOf StateToolTip_Draw
                    End If
                    TrackedRegions = RegionsChanged
                    TrackedRegionsToolTip.Active = True
                    Exit_Found = True

                    ' A synthetic node of class resourcearea wraps the hit regions, so the tooltip
                    ' switch at the end routes it to GetRegionsExclamation.
                    Dim Regions As xml_node = New xml_node("regions")
                    Regions("class") = "resourcearea"
                    Regions.Nodes = TrackedRegions

                    ShowTooltipItem = New ui_draw.uiTRACKED_ITEM
                    ShowTooltipItem.Tag = Regions
                    ShowTooltipItem.ToolTip = TrackedRegionsToolTip
                End If
            End If
        End If

        ' When no region is under the cursor, the region tooltip is closed and the remembered set
        ' is cleared. Otherwise the regions keep blocking the lower-priority tooltips, even on
        ' moves where the tooltip was not rebuilt.
        If (TrackedRegions Is Nothing OrElse TrackedRegions.Count = 0) Or RegionsChanged.Count = 0 Then
            If TrackedRegionsToolTip IsNot Nothing AndAlso TrackedRegionsToolTip.Active = True Then
                TrackedRegionsToolTip.Hide(Container)
                TrackedRegionsToolTip.Active = False
            End If
            TrackedRegions = Nothing
        Else
            Exit_Found = True
        End If

        Dim HoveredResourceAreas As Collection = New Collection
        ' Two area modes: below main.distVersion 9 a single area is keyed by its position, and
        ' otherwise every area whose ellipse contains the cursor is collected.
        If main.distVersion < 9 Then
            If Exit_Found = False Then
                If TrackedResourceArea IsNot Nothing Then
                    Dim ctag As xml_node = TrackedResourceArea.Tag
                    ' CInt rounds each coordinate, so x 1200.6 and z -300.2 give the key
                    ' "1201_-300".
                    Dim TrackResource As String = CInt(ctag("x")).ToString & "_" & CInt(ctag("z")).ToString
                    ' The tooltip reopens only when the hovered area key changes.
                    If TrackedResourceAreaToolTip Is Nothing Or TrackedResourceAreaId <> TrackResource Then
                        If TrackedResourceAreaToolTip Is Nothing Then
                            TrackedResourceAreaToolTip = New System.Windows.Forms.ToolTip
                            TrackedResourceAreaToolTip.OwnerDraw = True

                            AddHandler TrackedResourceAreaToolTip.Popup, AddressOf StateToolTip_Popup
                            AddHandler TrackedResourceAreaToolTip.Draw, AddressOf StateToolTip_Draw
                        End If
                        TrackedResourceAreaToolTip.Active = True
                        Exit_Found = True

                        ShowTooltipItem = New ui_draw.uiTRACKED_ITEM
                        ShowTooltipItem.Tag = TrackedResourceArea.Tag
                        ShowTooltipItem.ToolTip = TrackedResourceAreaToolTip
                    End If
                    ' The key is stored on every call, so the next call compares against the area
                    ' hovered now.
                    TrackedResourceAreaId = TrackResource
                End If
            End If

            ' Any hovered area blocks the sector and galaxy tooltips, even if it did not reopen
            ' its tooltip; when no area is hovered, the area tooltip is closed.
            If TrackedResourceArea IsNot Nothing Then
                Exit_Found = True
            Else
                If TrackedResourceAreaToolTip IsNot Nothing AndAlso TrackedResourceAreaToolTip.Active = True Then
                    TrackedResourceAreaToolTip.Hide(Container)
                    TrackedResourceAreaToolTip.Active = False
                End If
            End If

        Else
            If Exit_Found = False And TrackedResourceAreas.Count <> 0 Then
                For Each Region As ui_draw.uiTRACKED_ITEM In TrackedResourceAreas
                    If Region.TrackRect.Contains(e.Location) = True Then

                        Using TrackImage As Bitmap = New Bitmap(Region.TrackRect.X + Region.TrackRect.Width, Region.TrackRect.Y + Region.TrackRect.Height, PixelFormat.Format24bppRgb)
                            Dim Masktag As xml_node = Region.Tag
                            Using TrackGraphic As Graphics = Graphics.FromImage(TrackImage)
                                TrackGraphic.Clear(Color.Black)
                                Using FillBrush As SolidBrush = New SolidBrush(Color.White)
                                    ' Areas are tested against the ellipse inscribed in their
                                    ' TrackRect, with the same white-on-black pixel test used for
                                    ' regions.
                                    TrackGraphic.FillEllipse(FillBrush, Region.TrackRect)
                                End Using
                            End Using

                            If TrackImage.GetPixel(e.X, e.Y).Name = "ffffffff" Then
                                HoveredResourceAreas.Add(Region.Tag)
                            End If
                        End Using
                    End If
                Next

                If HoveredResourceAreas.Count <> 0 Then

                    Dim NewToolTip As Boolean = False
                    ' NewToolTip turns True if any hit area key is new or any previously tracked
                    ' key is no longer hit. StaleAreaIds starts as a copy of the old keys and loses
                    ' each key that is hit again; with old {a, b} and new {a}, StaleAreaIds ends as
                    ' {b}, so the tooltip is rebuilt.
                    If TrackedAreas Is Nothing Then
                        NewToolTip = True
                    Else
                        Dim StaleAreaIds As Collection = New Collection
                        If TrackedAreas IsNot Nothing Then
                            For Each item As String In TrackedAreas
                                StaleAreaIds.Add(item, item)
                            Next
                        End If
                        For Each Area As xml_node In HoveredResourceAreas
                            Dim AreaId As String = CInt(Area("x")).ToString & "_" & CInt(Area("z")).ToString
                            If TrackedAreas.Contains(AreaId) = False Then
                                NewToolTip = True
                            Else
                                If StaleAreaIds.Contains(AreaId) = True Then StaleAreaIds.Remove(AreaId)
                            End If
                        Next
                        If StaleAreaIds.Count <> 0 Then
                            NewToolTip = True
                        End If
                    End If
                    If TrackedResourceAreaToolTip Is Nothing Or NewToolTip = True Then
                        If TrackedResourceAreaToolTip Is Nothing Then
                            TrackedResourceAreaToolTip = New System.Windows.Forms.ToolTip
                            TrackedResourceAreaToolTip.OwnerDraw = True

                            AddHandler TrackedResourceAreaToolTip.Popup, AddressOf StateToolTip_Popup
                            AddHandler TrackedResourceAreaToolTip.Draw, AddressOf StateToolTip_Draw
                        End If
                        TrackedResourceAreaToolTip.Active = True

                        Dim Regions As xml_node = New xml_node("areas")
                        Regions("class") = "area"
                        Regions.Nodes = TrackedRegions

                        ShowTooltipItem = New ui_draw.uiTRACKED_ITEM
                        ShowTooltipItem.Tag = Regions
                        ShowTooltipItem.ToolTip = TrackedResourceAreaToolTip
                        ' TrackedAreas is refilled with the current keys for the next comparison;
                        ' each key is also the collection key, so keys must be unique.
                        If TrackedAreas Is Nothing Then TrackedAreas = New Collection
                        TrackedAreas.Clear()
                        For Each Area As xml_node In HoveredResourceAreas
                            Dim AreaId As String = CInt(Area("x")).ToString & "_" & CInt(Area("z")).ToString
                            TrackedAreas.Add(AreaId, AreaId)
                        Next
                    End If
                    Exit_Found = True
                Else
                    If TrackedResourceAreaToolTip IsNot Nothing AndAlso TrackedResourceAreaToolTip.Active = True Then
                        TrackedResourceAreaToolTip.Hide(Container)
                        TrackedResourceAreaToolTip.Active = False
                    End If
                    TrackedAreas = Nothing
                End If

            End If
        End If
        ' The info line uses the default fore color normally, and blue while a station is being
        ' relocated on a galaxy map.
        Dim Title As String = ""
        Dim TitleColor As Color = Control.DefaultForeColor

        If mRelocatedStation Is Nothing Then
            If Exit_Found = True Then
                If StationTag IsNot Nothing Then
                    ' The analyze-offers hint sits between the non-analyze and station hints only
                    ' when mSettingsAnalyzeOffers is on.
                    If mSettingsAnalyzeOffers Then
                        Title = Languages.GetText(NonAnalyzeInfo) & Languages.GetText(AnalyzeOffersBest) & Languages.GetText(StationInfo)
                    Else
                        Title = Languages.GetText(NonAnalyzeInfo) & Languages.GetText(StationInfo)
                    End If
                End If
            Else
                ' When nothing in the foreground was hit, a hovered sector gives the station hints
                ' and an empty spot gives the general map hint.
                If TrackedSector IsNot Nothing Then
                    If mSettingsAnalyzeOffers Then
                        Title = Languages.GetText(NonAnalyzeInfo) & Languages.GetText(AnalyzeOffersBest) & Languages.GetText(StationInfo)
                    Else
                        Title = Languages.GetText(NonAnalyzeInfo) & Languages.GetText(StationInfo)
                    End If
                Else
                    Title = Languages.GetText(MapInfo)
                End If
            End If
            ' The settings hint is always appended, after a space only if text precedes it; with
            ' Exit_Found set but no station, the line shows only the settings hint.
            If Title.Length <> 0 Then Title = Title & " "
            Title = Title & Languages.GetText(SettingsInfo)
        ElseIf mUniverse IsNot Nothing AndAlso mUniverse("class") = "galaxy" Then
            TitleColor = Color.Blue
            If mUniverse("map.sectorViewMode") = False Then
                Title = Languages.GetText(RelocationStationGalaxyInfo)
            Else
                Title = Languages.GetText(RelocationStationSectorInfo)
            End If
        End If


        ' The sector tooltip yields to any foreground hit. Otherwise it is activated only on its
        ' change from inactive to active, so it is not reopened on every move.
        If TrackedSector IsNot Nothing Then
            If Exit_Found = True Then
                TrackedSector.ToolTip.Hide(Container)
                TrackedSector.ToolTip.Active = False
            Else
                If TrackedSector.ToolTip.Active = False Then
                    TrackedSector.DrawRect.Offset(5, 5)
                    TrackedSector.ToolTip.Active = True
                    TrackedSector.DrawRect.Offset(-5, -5)
                    ShowTooltipItem = TrackedSector
                End If
                Exit_Found = True
            End If

            ' A change of the hovered sector name flags a re-render.
            If mTrackedSector <> TrackedSector.Tag("name") Then
                ModifiedTooltipe = True
                mTrackedSector = TrackedSector.Tag("name")
            End If
        Else
            If mTrackedSector IsNot Nothing Then
                ModifiedTooltipe = True
                mTrackedSector = Nothing
            End If

        End If

        ' The galaxy tooltip is closed whenever something else claimed the cursor.
        If TrackedGalaxyMap IsNot Nothing Then
            If Exit_Found = True Then
                TrackedGalaxyMap.ToolTip.Hide(Container)
                TrackedGalaxyMap.ToolTip.Active = False
            End If
        End If

        ' mLocalObject is the first hovered station, unless a qualifying ship was hovered; then
        ' the ship and its id win.
        mLocalObject = StationTag
        If ObjectTag IsNot Nothing Then
            mLocalObject = ObjectTag
            TrackSectorId = ObjectTag("id")
        End If

        If mTrackedSectorObject <> TrackSectorId Then
            ModifiedTooltipe = True
        End If

        mTrackedSectorObject = TrackSectorId

        If TrackedSector IsNot Nothing Then
            SetRelocatedStationRender(TrackedSector.Tag)
        End If


        ' Redraws on every move while highway guidance or relocation is active, and otherwise only
        ' when the hovered sector or object changed.
        If mSettingsHighwaysGuidance = True Or ModifiedTooltipe = True Or mRelocatedStation IsNot Nothing Then
            Rendering()
        End If

        My.Forms.Form_Main.Label_MapInfo.Text = Title
        My.Forms.Form_Main.Label_MapInfo.ForeColor = TitleColor

        ' No tooltip is shown while a station is being relocated or when mTooltipEnabled is off.
        If mRelocatedStation Is Nothing AndAlso mTooltipEnabled = True Then

            ' The timeout is in milliseconds: 10 seconds normally and one hour when
            ' mSettingsAnalize is on.
            Dim ToolTipTimeout As Long = 10000
            If mSettingsAnalize = True Then ToolTipTimeout = 3600000

            ' The galaxy tooltip is the fallback when nothing claimed the cursor, and it is taken
            ' only on its change from inactive to active.
            If ShowTooltipItem Is Nothing And Exit_Found = False Then
                If TrackedGalaxyMap IsNot Nothing AndAlso TrackedGalaxyMap.ToolTip.Active = False Then
                    ShowTooltipItem = TrackedGalaxyMap
                    TrackedGalaxyMap.ToolTip.Active = True
                End If
            End If

            If ShowTooltipItem IsNot Nothing Then
                ' Keeps the item's DrawRect position; its size is replaced below with the measured
                ' tooltip size.
                Dim Inforect As Rectangle = ShowTooltipItem.DrawRect
                If ShowTooltipItem.Tag IsNot Nothing Then
                    Dim ToolTip As Collection = Nothing
                    ' Content is built per class; any other class reuses the content already
                    ' stored in the tooltip's Tag.
                    Select Case ShowTooltipItem.Tag("class")
                        Case "ship_s", "ship_m", "ship_l", "ship_xl", "spacesuit", "ship_xs"
                            ToolTip = GetShipToolTipExclamation(ShowTooltipItem.Tag, mGalaxyComplex("universe"), mPlayerCoalition)
                        Case "station"
                            ToolTip = GetStationToolTipExclamations(ShowTooltipItem.Tag)
                        Case "sector"
                            ToolTip = GetSectorToolTipExclamations(ShowTooltipItem.Tag)
                        Case "galaxy"
                            ToolTip = GetGalaxyToolTipExclamations(ShowTooltipItem.Tag)
                        Case "resourcearea"
                            ToolTip = GetRegionsExclamation(ShowTooltipItem.Tag.Nodes, TrackedSector.Tag)
                        Case "area"
                            If main.distVersion < 9 Then
                                ToolTip = GetResourceAreaExclamation(ShowTooltipItem.Tag)
                            Else
                                ToolTip = GetResourceAreasExclamation(HoveredResourceAreas)
                            End If
                        Case Else
                            ToolTip = ShowTooltipItem.ToolTip.Tag
                    End Select

                    If ToolTip IsNot Nothing Then
                        Dim tdatum As Collection = Nothing
                        ' The measured height is bounded by the container's client height minus
                        ' 10. When tdatum comes back with more than one entry, the Tag holds an
                        ' array of content, height and tdatum instead of the bare content.
                        Dim ItemSize As Size = ui_draw.ui_GetToolTipSize(ToolTip, Container.ClientRectangle.Height - 10, tdatum)
                        Inforect.Width = ItemSize.Width
                        Inforect.Height = ItemSize.Height
                        If tdatum IsNot Nothing AndAlso tdatum.Count > 1 Then
                            ShowTooltipItem.ToolTip.Tag = New Object() {ToolTip, ItemSize.Height, tdatum}
                        Else
                            ShowTooltipItem.ToolTip.Tag = ToolTip
                        End If
                    Else
                        ' With no content nothing is shown; the info line and the render have
                        ' already been updated by this point.
                        Return
                    End If
                End If

                ' The position moves past the info panel by mStationInfoWidth + 7 when the panel
                ' is visible, and then 5 pixels further right.
                If mInfoPanelVisible Then
                    Inforect.Offset(mStationInfoWidth + 7, 0)
                End If
                Inforect.Offset(5, 0)
                ' If the tooltip box would cover the cursor, it moves to the right edge of
                ' Container, 2 pixels in: with a client width of 1000 and a tooltip width of 300
                ' it is shown at x 698. It always sits 5 pixels from the top.
                If Inforect.Contains(e.Location) Then

                    ShowTooltipItem.ToolTip.Show("galaxy", Container, Container.ClientRectangle.Width - Inforect.Width - 2, 5, ToolTipTimeout)
                Else
                    ShowTooltipItem.ToolTip.Show("galaxy", Container, Inforect.X, 5, ToolTipTimeout)
                End If
            End If
        End If


    End Sub

End Class
