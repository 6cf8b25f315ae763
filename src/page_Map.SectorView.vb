Imports System.Drawing.Drawing2D

Partial Public Class page_Map
	Inherits ui_Page_Template

	''' <summary>
	''' Queues the drawing of one sector into mRenderBuffer and registers hover items in
	''' mTrackedItems. It draws directly on g only for highlight markers. In fullview it draws
	''' resource areas, highway gates, jump gates, objects, asteroids, stations and ships at their
	''' sector positions. In galaxy view it places up to four station icons in fixed slots around
	''' the sector point and records them under map.galaxyViewStations. Positions are derived from
	''' the sector's map.x/map.y plus the current mouse drag offset.
	''' </summary>
	Private Sub Paint_Sector(g As System.Drawing.Graphics, dx As Integer, ByRef dy As Integer, sector As xml_node)

		' Debug switch: when set, fullview also queues a yellow outline of the sector's projected
		' extent.
		Dim testRegionFullview As Boolean = False
		' Passed to every SVG draw call alongside the icon, so all icons are filtered the same
		' way.
		Dim excludeFilter() As String = {"black"}
		Dim regionTrackedItem As uiTRACKED_ITEM
		Dim sectorCenterX As Single
		Dim sectorCenterY As Single
		Dim bkColor As Color = Drawing.Color.Blue
		' Collects the screen rectangles already used by gates, objects and asteroids in this
		' paint. The default-galaxy station placement later tests against them to find a free
		' spot.
		Dim selectedObjects As New Collection
		' Both flags come from the sector node. fullview selects the detailed sector layout, and
		' map.visible gates all drawing below.
		Dim fullview As Boolean = sector("map.fullview")
		Dim outputview As Boolean = sector("map.visible")
		Dim rectSector As Rectangle
		Dim sectorMapX As Integer
		Dim sectorMapY As Integer
		Dim xSector As Integer
		Dim ySector As Integer
		' Multiplier that grows icon size with zoom. It stays 1 in galaxy view and is clamped to
		' 1..2 in fullview.
		Dim iconScale As Single = 1.0F
		Dim scaleSector As Single = 1.0F
		Dim scaleRect As RectangleF
		Dim zoneList As Collection
		Dim sectorSize As Size
		' Slot counter for station placement. In fullview it is reset for each zone. In galaxy
		' view it runs across all zones of the sector, so the four slots are shared by the whole
		' sector.
		Dim galaxyViewStationCount As Integer = 0
		Dim offsetSectorX As Integer = 0
		Dim offsetSectorY As Integer = 0

		' Screen centre of the drawing area, used as the vanishing point when objects above or
		' below the plane are pushed out by GetEclipticOffset.
		sectorCenterX = g.VisibleClipBounds.Width / 2
		sectorCenterY = g.VisibleClipBounds.Height / 2

		' precompute some things

		Dim areaClipRect As RectangleF = g.VisibleClipBounds

		' These pens and brushes are created once per call and reused by every item. whiteBorder
		' has its colour and width changed for each resource area.
		Dim blackLine As New Pen(Color.Gray, 1)
		Dim whiteBorder As New Pen(Color.White, 1)
		' brushBorder is the brush of whiteBorder itself rather than a separate object, so setting
		' its colour below affects that same pen's brush.
		Dim brushBorder As SolidBrush = whiteBorder.Brush
		Dim brushError As New SolidBrush(Color.Gray)

		' render connections
		If outputview AndAlso Not (fullview = False And mSettingsAnalize = True) Then

			' render regions on parent sector / or object path on fullview)
			If sector("connections.zones") IsNot Nothing Then

				Dim sectorObject As xml_node
				Dim parentSector As xml_node

				' The parent node holds the region and sector-highway connections. Zones, stations
				' and ships are read from the sector itself.
				parentSector = sector("parent")

				rectSector = sector("map.rectPaint")
				sectorMapX = sector("map.x")
				sectorMapY = sector("map.y")
				' The first scale feeds iconScale below. In fullview it is then replaced by
				' GetSectorFullViewScale before any position is converted.
				scaleSector = GetSectorScale(sector)
				sectorSize = sector("map.size")

				Dim resourceAreaSizePx As Integer
				Dim scaleStiationSize As Single

				' set picturebox size for object icons
				If fullview Then
					' Example: a sector scale of 600 gives iconScale 1.5, so icons shrink to
					' 40/1.5 ≈ 27 px. Any scale up to 400 keeps iconScale at 1 and icons at 40 px.
					iconScale = scaleSector / 400

					If iconScale < 1 Then iconScale = 1
					If iconScale > 2 Then iconScale = 2

					' Assigning a Single to an Integer rounds to the nearest pixel, so 26.67
					' becomes 27.
					xSector = 40 / iconScale
					ySector = 40 / iconScale

					' Zones are taken in Y order in fullview, so overlapping icons are queued in a
					' consistent back-to-front order.
					zoneList = SortSectorZonesByY(sector)
					scaleSector = GetSectorFullViewScale(sector)
					scaleRect = sector("map.sizeRect")

					' Shifts the origin from the sector centre to the corner of the scaled
					' bounding rectangle. The result is in screen pixels because it is divided by
					' the fullview scale.
					offsetSectorX = ((-sectorSize.Width / 2) - scaleRect.X) / scaleSector
					offsetSectorY = ((-sectorSize.Height / 2) - scaleRect.Y) / scaleSector


					' render bounding box on connection attached parent sector
					Dim testRect As Rectangle
					Dim testPath As GraphicsPath
					Dim testRenderPath As RenderPath
					If testRegionFullview Then
						' The outline is centred on map.x/map.y and sized by the sector extent
						' divided by the fullview scale.
						testRect = New Rectangle(sectorMapX - sectorSize.Width / scaleSector / 2, sectorMapY - sectorSize.Height / scaleSector / 2, sectorSize.Width / scaleSector, sectorSize.Height / scaleSector)

						testPath = New GraphicsPath
						testPath.StartFigure()
						testPath.AddRectangle(testRect)

						testRenderPath = New RenderPath(New Pen(Color.Yellow, 1), testPath, Nothing, "test", Nothing)
						mRenderBuffer.Add(testRenderPath)

					End If
				Else
					' In galaxy view the icon size follows the sector's painted rectangle. For
					' example, a 64 px wide sector gives 20 px icons.
					xSector = rectSector.Width / 3.2
					ySector = rectSector.Height / 3.2

					zoneList = sector("connections.zones").Nodes
					' Resets the galaxy-view station list on every paint, so it always reflects
					' only the stations placed in this pass.
					sector("map.galaxyViewStationsCount") = 0

					' The map child must exist before the galaxyViewStations node can be added
					' under it.
					If sector("map.galaxyViewStations") Is Nothing Then sector("map").Nodes.Add(New xml_node("galaxyViewStations"))
					sector("map.galaxyViewStations").Nodes.Clear()

					' render khaak station in galaxyview
					sector("map.showKhaak") = mSettingsShowKhaakStation

				End If

				' Pixels per world unit. Example: with a scale of 400, an object 20000 units from
				' the centre lands 50 px from the sector origin.
				scaleStiationSize = 1.0F / scaleSector

				' Acts as the zoom threshold for ships. Icons of 40 px give 27 here and ships draw
				' as icons. Icons of 27 px give 18 here and ships draw as 4 px dots unless forced.
				resourceAreaSizePx = ySector / 1.5

				' Adds the sector's screen position and the current drag offset. The Y part is
				' subtracted because world Z grows upward while screen Y grows downward.
				offsetSectorX = sectorMapX + mMouseMoveOffsetX + offsetSectorX
				offsetSectorY = sectorMapY + mMouseMoveOffsetY - offsetSectorY

				Dim drawWareIcon As Boolean

				Dim regionRect As RectangleF
				Dim resourceRect As Rectangle
				Dim drawRect As Rectangle
				Dim regionX As Single
				Dim regionY As Single

				Dim resourcecolor As Color
				Dim transportwares As Collection

				If fullview Then

					' render sector wares on fullview
					drawWareIcon = mSettingsShowImportedAreas
					' A sector without a code has no resourceareas list of its own, so it falls
					' back to the parent's resource regions.
					If sector("code") Is Nothing Then drawWareIcon = False

					If drawWareIcon = False Then

						If mSettingsShowResourceAreas Then ' draw resourceareas in default color
							If parentSector("connections.regions") IsNot Nothing Then
								' Every parent region that carries at least one resource entry is
								' projected into this sector and drawn by its boundary shapes.
								For Each sectorObject In parentSector("connections.regions").Nodes
									If sectorObject("resources") IsNot Nothing Then
										If sectorObject("resources").Nodes.Count <> 0 Then
											' get onscreen rectangle
											regionRect = RegionToSectorProjection(sector, sectorObject) ' gets resource area projection in sectorcoords
											If Not regionRect.IsEmpty Then

												' subtract translated objects
												regionRect.X -= sector("offset.position.x")
												' World Z maps to screen Y, so the region's Z offset
												' is removed here and its Y is negated during
												' scaling.
												regionRect.Y -= sector("offset.position.z")

												' scale object
												regionRect.X = regionRect.X * scaleStiationSize
												regionRect.Y = regionRect.Y * -scaleStiationSize
												regionRect.Width = regionRect.Width * scaleStiationSize
												regionRect.Height = regionRect.Height * scaleStiationSize

												' translate galaxy move
												regionRect.Offset(offsetSectorX, offsetSectorY - regionRect.Height)

												If Not regionRect.IsEmpty Then


													' create ondisplay rectangle
													resourceRect = New Rectangle(regionRect.X, regionRect.Y, regionRect.Width, regionRect.Height)

													' Centre of the region on screen, relative to the
													' sector's own offset. Boundary shapes are drawn
													' around this point.
													regionX = offsetSectorX + (sectorObject("offset.position.x") - sector("offset.position.x")) * scaleStiationSize
													regionY = offsetSectorY - (sectorObject("offset.position.z") - sector("offset.position.z")) * scaleStiationSize

													transportwares = New Collection
													For Each sectorWare As xml_node In sectorObject("resources").Nodes
														Dim ware As String = sectorWare("ware")
														Dim wareTransport As String = module_ware.Wares(ware)("transport")
														' Each transport type is added once, keyed by
														' itself, so the count below is the number of
														' distinct transport kinds.
														If Not transportwares.Contains(wareTransport) Then transportwares.Add(wareTransport, wareTransport)
													Next

													' One solid or liquid kind picks its colour at alpha
													' 50. Any other single kind skips the region
													' entirely via Continue For. Two or more kinds are
													' shown in magenta.
													If transportwares.Count = 1 Then
														Select Case transportwares(1)
															Case "solid"
																resourcecolor = Color.FromArgb(50, Color.Sienna)
															Case "liquid"
																resourcecolor = Color.FromArgb(50, Color.SteelBlue)
															Case Else
																Continue For
														End Select
													Else
														resourcecolor = Color.FromArgb(50, Color.Magenta)
													End If

													' The shared pen and brush are recoloured per region
													' with round caps and joins. Splinetubes then draw
													' as thick rounded strokes.
													whiteBorder.Color = resourcecolor
													whiteBorder.StartCap = Drawing2D.LineCap.Round
													whiteBorder.EndCap = Drawing2D.LineCap.Round
													brushBorder.Color = resourcecolor

													whiteBorder.LineJoin = Drawing2D.LineJoin.Round

													Dim objectWidth, objectHeight As Single

													objectWidth = 0
													objectHeight = 0

													Dim resourceBoundaries As Collection = GetRegionBoundaries(sectorObject)
													Dim objectSize As Integer = 0
													' A region can have several boundaries. Each one
													' becomes its own path and its own tracked item, all
													' using the same resourceRect.
													For Each resourceObject As xml_node In resourceBoundaries
														Dim regionObject As New xml_node("region")
														regionObject("class") = "resourcearea"
														Dim objectRect As New GraphicsPath
														Select Case resourceObject("class")
															Case "cylinder", "sphere"
																' size.r is a radius. It is doubled for the diameter
																' and divided by the scale to get pixels, and the
																' shape is centred on regionX/regionY.
																objectWidth = resourceObject("size.r") / scaleSector * 2
																objectHeight = objectWidth

																drawRect = New Rectangle(regionX - objectWidth / 2, regionY - objectHeight / 2, objectWidth, objectHeight)
																objectRect.StartFigure()
																objectRect.AddEllipse(drawRect)
																regionObject("type") = "ellipse"
																regionObject("rectPaint") = drawRect
																' Filled shapes use a zero pen width, so they add
																' nothing to the hover-box inflation below.
																whiteBorder.Width = 0

															Case "box"
																objectWidth = resourceObject("size.x") / scaleSector * 2
																objectHeight = resourceObject("size.z") / scaleSector * 2

																drawRect = New Rectangle(regionX - objectWidth / 2, regionY - objectHeight / 2, objectWidth, objectHeight)
																objectRect.StartFigure()
																objectRect.AddRectangle(drawRect)
																regionObject("type") = "rectangle"
																regionObject("rectPaint") = drawRect
																whiteBorder.Width = 0

															Case "splinetube"
																Dim angle As Single
																' Point offsets are multiplied by the cosine of the
																' region's rotation, in degrees. At rotation 0 the
																' factor is 1; at 60 degrees the points are pulled
																' halfway toward the centre.
																angle = Math.Cos(sectorObject("rotation") * (Math.PI / 180))
																Dim sectorRadius As Long = 0
																Dim regionPoints() As System.Drawing.PointF = {}

																For Each boundary As xml_node In resourceObject.Nodes
																	If boundary.Name = "size" Then
																		' The size child sets the tube's diameter in pixels,
																		' which later becomes the pen width. All other
																		' children are curve points.
																		sectorRadius = boundary("r") / scaleSector * 2

																	Else

																		' The array grows by one element for each point
																		' while keeping the existing ones, so points stay in
																		' file order.
																		ReDim Preserve regionPoints(regionPoints.Length)
																		regionPoints(regionPoints.Length - 1).X = regionX + boundary("x") * angle / scaleSector
																		regionPoints(regionPoints.Length - 1).Y = regionY - boundary("z") * angle / scaleSector

																	End If
																Next

																' The tube is drawn as a curve stroked with a pen as
																' wide as its diameter. Example: r = 800 at scale
																' 400 gives a 4 px wide stroke.
																whiteBorder.Width = sectorRadius

																objectRect.StartFigure()
																objectRect.AddCurve(regionPoints)
																regionObject("type") = "curve"
																regionObject("r") = sectorRadius
																regionObject("points") = regionPoints

														End Select

														' extend button bounding box by polyline size
														If whiteBorder.Width > objectSize Then objectSize = whiteBorder.Width

														' The hover box is resourceRect grown by half the widest
														' stroke so far, once, however many boundaries there are.
														Dim hoverRect As Rectangle = Rectangle.Inflate(resourceRect, objectSize / 2, objectSize / 2)

														mRenderBuffer.Add(New RenderPath(whiteBorder, objectRect, sectorObject("name"), "region", hoverRect))
														objectRect.Dispose()

														' Hover items are built only when exclamations are
														' being refreshed and no station is being dragged.
														' The tooltip tag wraps the region node.
														If mUpdateExcalamations And mRelocatedStation Is Nothing Then
															regionObject.Nodes.Add(sectorObject)
															regionTrackedItem = New uiTRACKED_ITEM With {.Style = uiSTYLES_TRACKED_ITEM.MapSecondaryObject, .TrackRect = hoverRect, .Tag = regionObject}
															mTrackedItems.Add(regionTrackedItem)
														End If

													Next

												End If
											End If
										End If
									End If
								Next

							End If
						End If
					Else

						' scale rect and radius
						If mSettingsShowResourceAreas Then
							' Area rectangles are ResourceAreaSize wide and high in world units,
							' converted to pixels by the sector scale.
							Dim scaledObjectRadius As Single = ResourceAreaSize / scaleSector ' size.r and size.x/y /z are radiuses, ui needs boundingbox

							If sector("resourceareas") IsNot Nothing Then
								For Each sectorObject In sector("resourceareas").Nodes

									If mSettingsAnalize And mAnalizedWareId IsNot Nothing Then
										If sectorObject("yieldid") IsNot Nothing Then
											' Only yield ids made of exactly five
											' underscore-separated parts are filtered. The third
											' part must match the analysed ware, and ids of other
											' shapes are always kept.
											Dim yieldParts() As String = sectorObject("yieldid").Split("_")
											If yieldParts.Length = 5 Then
												If yieldParts(2) <> mAnalizedWareId Then Continue For
											End If
										End If

									End If

									' Older data lists resources per area and is coloured by its
									' transport mix. Newer data derives size and ware from the
									' yield id.
									If main.distVersion < 9 Then
										'resourceareas have storyobject ids; prior to 9.00 they were "resource_ware_X_Z"
										' now they have 97488_resource_ship_s_01_676_-208

										Dim areaTransportWares As Collection
										areaTransportWares = New Collection
										For Each resourceType As xml_node In sectorObject.Nodes
											Dim resourceWareId As String
											Dim resourceTransport As String
											resourceWareId = resourceType("id")
											resourceTransport = module_ware.Wares(resourceWareId)("transport")
											If Not areaTransportWares.Contains(resourceTransport) Then areaTransportWares.Add(resourceTransport, resourceTransport)
										Next

										Dim areaColor As Color
										If areaTransportWares.Count = 1 Then
											Select Case areaTransportWares(1)
												Case "solid"
													areaColor = Color.FromArgb(50, Color.Sienna)
												Case "liquid"
													areaColor = Color.FromArgb(50, Color.SteelBlue)
												Case Else
													Continue For
											End Select
										Else
											areaColor = Color.FromArgb(50, Color.Magenta)
										End If

										' draw resourceareas here with graphicspath cilinder / instead of resources
										Dim resourceAreaName As String = CInt(sectorObject("x")).ToString & "_" & CInt(sectorObject("z")).ToString
										' Places the square's top-left corner at x minus half the
										' area size and at z plus half the size, because screen Y
										' is inverted.
										regionX = offsetSectorX + (sectorObject("x") - ResourceAreaSize / 2) / scaleSector
										regionY = offsetSectorY - (sectorObject("z") + ResourceAreaSize / 2) / scaleSector
										drawRect = New Rectangle(regionX, regionY, scaledObjectRadius, scaledObjectRadius)

										Dim objectRect As New GraphicsPath
										objectRect.StartFigure()
										objectRect.AddRectangle(drawRect)
										' The RenderPath is named x_z, using the area's integer
										' coordinates.
										mRenderBuffer.Add(New RenderPath(New Pen(areaColor), objectRect, resourceAreaName, "area"))

									Else
										' start + end
										Dim yieldType As String = sectorObject("yieldid")
										' Newer areas without a yield id cannot be sized or
										' coloured, so they are skipped.
										If yieldType Is Nothing Then Continue For

										Dim areaColor As Color
										' Returns a pair: a node holding the area radius, and the
										' ware id. A missing node skips the area.
										Dim yieldObject As Object = GetRegionYieldParams(yieldType)
										Dim io As xml_node = yieldObject(0)
										If io Is Nothing Then Continue For

										' Writes the diameter into the shared ResourceAreaSize
										' member, so the value persists after this call.
										ResourceAreaSize = io("size") * 2 ' radius vs. diameter
										scaledObjectRadius = ResourceAreaSize / scaleSector

										Dim wareId As String = yieldObject(1)
										Dim wareTransport As String = module_ware.Wares(wareId)("transport")
										' In newer data an area has one ware, so an unknown
										' transport kind is shown in magenta rather than skipped.
										Select Case wareTransport
											Case "solid"
												areaColor = Color.FromArgb(50, Color.Sienna)
											Case "liquid"
												areaColor = Color.FromArgb(50, Color.SteelBlue)
											Case Else
												areaColor = Color.FromArgb(50, Color.Magenta)
										End Select

										Dim resourceAreaName As String = CInt(sectorObject("x")).ToString & "_" & CInt(sectorObject("z")).ToString
										regionX = offsetSectorX + (sectorObject("x") - ResourceAreaSize / 2) / scaleSector
										regionY = offsetSectorY - (sectorObject("z") + ResourceAreaSize / 2) / scaleSector
										drawRect = New Rectangle(regionX, regionY, scaledObjectRadius, scaledObjectRadius)

										Dim objectRect As New GraphicsPath
										objectRect.StartFigure()
										objectRect.AddEllipse(drawRect)
										mRenderBuffer.Add(New RenderPath(New Pen(areaColor), objectRect, resourceAreaName, "area"))
									End If

									' Uses the area node itself as the tooltip tag together with
									' its on-screen square.
									If mUpdateExcalamations And mRelocatedStation Is Nothing Then
										regionTrackedItem = New uiTRACKED_ITEM With {.Style = uiSTYLES_TRACKED_ITEM.MapSecondaryObject, .TrackRect = drawRect, .Tag = sectorObject}
										mTrackedItems.Add(regionTrackedItem)
									End If

								Next
							End If
						End If
					End If

					' render sechighways in galaxyview
					If parentSector("connections.sechighways") IsNot Nothing And Not mSettingsAnalize Then

						For Each sectorObject In parentSector("connections.sechighways").Nodes

							' A highway is considered only when both its entry and exit point have
							' a resolved destination.
							If sectorObject("entrypoint.destination") Is Nothing Or sectorObject("exitpoint.destination") Is Nothing Then Continue For

							' A highway whose ends both lie in this sector gets both an entry icon
							' and an exit icon.
							If sectorObject("entrypoint.destination")("parent")("name") = sector("name") Then

								' entrypoint is inside sector; draw entrygate there

								Dim targetObject As xml_node = sectorObject("entrypoint.destination")
								Dim svgImage As svg = SVGImages("entrygate")
								' Gate position is the destination's offset scaled into pixels,
								' with no zone offset added.
								Dim gateX As Single = offsetSectorX + (targetObject("offset.position.x") * scaleStiationSize)
								Dim gateY As Single = offsetSectorY - (targetObject("offset.position.z") * scaleStiationSize)
								drawRect = New Rectangle(gateX - xSector / 2, gateY - ySector / 2, xSector, ySector)
								' Registers the gate's rectangle so stations placed later in the
								' default galaxy avoid it.
								selectedObjects.Add(drawRect)

								Dim sectorBuffer As RenderSectorObject
								Dim itemName As String = sectorObject("id")
								If itemName Is Nothing Then itemName = sectorObject("name")
								' Render entries are keyed by the id, falling back to the name
								' when the node has no id.
								sectorBuffer = New RenderSectorObject(itemName)
								sectorBuffer.AddSvgImage(svgImage.Id, drawRect, Nothing, Nothing, True, excludeFilter)
								mRenderBuffer.Add(sectorBuffer)


								' The tooltip text is rebuilt when a refresh is requested or none
								' has been cached on the node yet.
								If mUpdateExcalamations Or sectorObject("map.localExclamation") Is Nothing Then
									If mRelocatedStation Is Nothing Then
										regionTrackedItem = uiDRAW_SVG(True, svgImage, ImageLayout.Zoom, Nothing, drawRect, Color.Transparent, Nothing, True, excludeFilter)

										If sectorObject("map") Is Nothing Then sectorObject.Nodes.Add(New xml_node("map"))

										Dim factionColor As Drawing.Color = Drawing.Color.Black
										' The entry gate's tooltip is coloured by the owner of the
										' sector at the exit end and names that sector.
										factionColor = GetFactionColor(sectorObject("exitpoint.destination")("parent")("owner"))
										sectorObject("map.localExclamation") = module_map.getMapObjectExclamations(sectorObject("entrypoint.properties.identification.name"), sectorObject("exitpoint.destination")("parent")("properties.identification.name"), factionColor, Nothing)

										SetStateTooltipCallback(regionTrackedItem, sectorObject, sectorObject("map.localExclamation"))
										' The hover polygon is the SVG's outline scaled from image
										' size to the drawn rectangle and moved to its corner.
										regionTrackedItem.Polygon = ScalePolygon(svgImage.TrackedPolygon, drawRect.Location, drawRect.Width / svgImage.Width, drawRect.Height / svgImage.Height)
										mTrackedItems.Add(regionTrackedItem)
									End If
								End If

							End If

							' The exit gate is drawn but given no hover item or tooltip.
							If sectorObject("exitpoint.destination")("parent")("name") = sector("name") Then

								' exitpoint is inside sector; draw exitgate there

								Dim targetObject As xml_node = sectorObject("exitpoint.destination")
								Dim svgImage As svg = SVGImages("exitgate")
								Dim gateX As Single = offsetSectorX + (targetObject("offset.position.x") * scaleStiationSize)
								Dim gateY As Single = offsetSectorY - (targetObject("offset.position.z") * scaleStiationSize)
								drawRect = New Rectangle(gateX - xSector / 2, gateY - ySector / 2, xSector, ySector)
								selectedObjects.Add(drawRect)

								Dim sectorBuffer As RenderSectorObject
								Dim itemName As String = sectorObject("id")
								If itemName Is Nothing Then itemName = sectorObject("name")
								sectorBuffer = New RenderSectorObject(itemName)
								sectorBuffer.AddSvgImage(svgImage.Id, drawRect, Nothing, Nothing, True, excludeFilter)
								mRenderBuffer.Add(sectorBuffer)

							End If

						Next
					End If
				End If

				' render stations / gates of zones
				For Each zone As xml_node In zoneList

					If fullview Then

						' render jumpgates / accelarators in fullview
						If zone("connections.gates") IsNot Nothing Then
							For Each objectGate As xml_node In zone("connections.gates").Nodes

								' set gate image
								Dim svgImage As svg
								' The accelerator flag selects the accelerator image; any other
								' value shows a jump gate.
								If objectGate("properties.gate.accelerator") = 1 Then
									svgImage = SVGImages("accelerator")
								Else
									svgImage = SVGImages("jumpgate")
								End If

								' Gate positions add the zone offset to the gate's own offset
								' before scaling.
								Dim gateX As Single = offsetSectorX + (zone("offset.position.x") + objectGate("offset.position.x")) * scaleStiationSize
								Dim gateY As Single = offsetSectorY - (zone("offset.position.z") + objectGate("offset.position.z")) * scaleStiationSize


								drawRect = New Rectangle(gateX - xSector / 2, gateY - ySector / 2, xSector, ySector)
								' A gate is kept only if its centre lies inside the visible area;
								' the rectangle test that follows is applied in addition.
								If g.VisibleClipBounds.Contains(New PointF(gateX, gateY)) Then

									If Not RectangleF.Intersect(g.VisibleClipBounds, drawRect).IsEmpty Then

										selectedObjects.Add(drawRect)

										Dim sectorBuffer As RenderSectorObject
										Dim itemName As String = objectGate("id")
										If itemName Is Nothing Then itemName = objectGate("name")
										sectorBuffer = New RenderSectorObject(itemName)
										sectorBuffer.AddSvgImage(svgImage.Id, drawRect, Nothing, Nothing, True, excludeFilter)
										' Gate entries are added with their item name as a key,
										' unlike the highway gates above.
										mRenderBuffer.Add(sectorBuffer, itemName)

										If mUpdateExcalamations Or objectGate("map.localExclamation") Is Nothing Then
											If mRelocatedStation Is Nothing Then

												regionTrackedItem = uiDRAW_SVG(True, svgImage, ImageLayout.Zoom, Nothing, drawRect, Color.Transparent, Nothing, True, excludeFilter)

												If objectGate("map") Is Nothing Then objectGate.Nodes.Add(New xml_node("map"))

												Dim factionColor As Drawing.Color = Drawing.Color.Gray
												Dim destinationstation As String = Nothing
												Dim stationname As String
												stationname = objectGate("properties.identification.name")
												If objectGate("destination") IsNot Nothing Then
													' If the node three parents above the destination is
													' hidden, the tooltip shows only a fixed text id and
													' stays gray with no destination. Gates without any
													' destination get the same fixed text.
													If CType(objectGate("destination")("parent")("parent")("parent"), xml_node)("hidden") Then
														stationname = "{20001, 704}" ' unbekannt
													Else
														' A visible destination colours the tooltip by the
														' owner two parents up and names that sector.
														factionColor = GetFactionColor(objectGate("destination")("parent")("parent")("owner"))
														destinationstation = GetSectorName(objectGate("destination")("parent")("parent"))
													End If
												Else
													stationname = "{20001, 704}" ' unbekannt
												End If

												objectGate("map.localExclamation") = module_map.getMapObjectExclamations(stationname, destinationstation, factionColor, objectGate("code"))

												SetStateTooltipCallback(regionTrackedItem, objectGate, objectGate("map.localExclamation"))
												regionTrackedItem.Polygon = ScalePolygon(svgImage.TrackedPolygon, drawRect.Location, drawRect.Width / svgImage.Width, drawRect.Height / svgImage.Height)
												mTrackedItems.Add(regionTrackedItem)
											End If
										End If
									End If
								End If

							Next
						End If

						' render objects of zones
						If zone("connections.objects") IsNot Nothing Then
							Dim svgImage As svg = Nothing
							For Each sectorObject In zone("connections.objects").Nodes
								' search hook to hide object
								If mSearchEnabled AndAlso sectorObject("map.search.enabled") = 0 Then Continue For

								' The first element is the image key and the second is the tooltip
								' text id. Keys without a loaded image fall back to the unknown
								' icon.
								Dim svgParams() As String = GetObjectParams(sectorObject)

								If SVGImages.Contains(svgParams(0)) Then
									svgImage = SVGImages(svgParams(0))
								Else
									svgImage = SVGImages("unknown")
								End If

								Dim gateX As Single = offsetSectorX + (zone("offset.position.x") + sectorObject("offset.position.x")) * scaleStiationSize
								Dim gateY As Single = offsetSectorY - (zone("offset.position.z") + sectorObject("offset.position.z")) * scaleStiationSize
								' Height above the plane is scaled into pixels and multiplied by a
								' small negative factor. Objects above or below the plane
								' therefore get a nonzero shift.
								Dim objectZ As Single = (zone("offset.position.y") + sectorObject("offset.position.y")) * scaleStiationSize * -0.0016666
								Dim offsetEcliptX As Single = 0
								Dim offsetEcliptY As Single = 0

								drawRect = New Rectangle(gateX - xSector / 2, gateY - ySector / 2, xSector, ySector)
								If objectZ <> 0 Then
									' Returns an X/Y pixel shift that moves the icon away from its
									' plane position. The plane point stays at gateX/gateY.
									Dim EcliptLine = GetEclipticOffset(gateX, gateY, objectZ, sectorCenterX, sectorCenterY)
									offsetEcliptX = EcliptLine(0)
									offsetEcliptY = EcliptLine(1)
									drawRect.Offset(offsetEcliptX, offsetEcliptY)
								End If

								' Visibility is tested at the shifted position, because that is
								' where the icon is drawn.
								If g.VisibleClipBounds.Contains(New PointF(gateX + offsetEcliptX, gateY + offsetEcliptY)) Then

									If Not RectangleF.Intersect(g.VisibleClipBounds, drawRect).IsEmpty Then
										selectedObjects.Add(drawRect)

										' Only data vaults with an owner, in a universe that has a
										' factions list, get a relation colour. Every other object
										' uses the colour returned for no owner.
										If sectorObject("owner") Is Nothing Or mUniverse("factions") Is Nothing Or svgParams(0) <> "datavault" Then
											bkColor = ui_GetRelationColor(Nothing, Nothing)
										Else
											bkColor = ui_GetRelationColor(sectorObject("owner"), mUniverse("factions").Nodes)
										End If

										Dim sectorBuffer As RenderSectorObject
										Dim itemName As String = sectorObject("id")
										If itemName Is Nothing Then itemName = sectorObject("name")
										sectorBuffer = New RenderSectorObject(itemName)

										' Above the plane the icon is queued first, then a gray
										' stem and a 4 px dot at the plane point, so the stem
										' draws over the icon. Below the plane the order is
										' reversed and the icon covers the stem.
										If objectZ > 0 Then
											sectorBuffer.AddSvgImage(svgImage.Id, drawRect, Nothing, bkColor, True, excludeFilter)
											Dim objectRect As New GraphicsPath
											objectRect.StartFigure()
											objectRect.AddLine(gateX + offsetEcliptX, gateY + offsetEcliptY, gateX, gateY)
											objectRect.StartFigure()
											objectRect.AddEllipse(gateX - 2, gateY - 2, 4, 4)
											sectorBuffer.AddPath(blackLine, objectRect, Nothing)
											objectRect.Dispose()

										ElseIf objectZ < 0 Then
											Dim objectRect As New GraphicsPath
											objectRect.StartFigure()
											objectRect.AddLine(gateX + offsetEcliptX, gateY + offsetEcliptY, gateX, gateY)
											objectRect.StartFigure()
											objectRect.AddEllipse(gateX - 2, gateY - 2, 4, 4)
											sectorBuffer.AddPath(blackLine, objectRect, Nothing)
											objectRect.Dispose()
											sectorBuffer.AddSvgImage(svgImage.Id, drawRect, Nothing, bkColor, True, excludeFilter)

										Else
											sectorBuffer.AddSvgImage(svgImage.Id, drawRect, Nothing, bkColor, True, excludeFilter)
										End If
										mRenderBuffer.Add(sectorBuffer, itemName)

										If mUpdateExcalamations Or sectorObject("map.localExclamation") Is Nothing Then
											If mRelocatedStation Is Nothing Then

												regionTrackedItem = uiDRAW_SVG(True, svgImage, ImageLayout.Zoom, Nothing, drawRect, Color.Transparent, bkColor, True, excludeFilter)

												If sectorObject("map") Is Nothing Then sectorObject.Nodes.Add(New xml_node("map"))

												' The tooltip text id gets the object's code
												' appended in parentheses when it has one.
												Dim exclamationId As String = svgParams(1)
												If sectorObject("code") IsNot Nothing Then
													exclamationId = exclamationId & " (" & sectorObject("code") & ")"
												End If

												sectorObject("map.localExclamation") = module_map.getMapObjectExclamations(exclamationId, Nothing, Nothing, sectorObject("code"))
												SetStateTooltipCallback(regionTrackedItem, sectorObject, sectorObject("map.localExclamation"))
												regionTrackedItem.Polygon = ScalePolygon(svgImage.TrackedPolygon, drawRect.Location, drawRect.Width / svgImage.Width, drawRect.Height / svgImage.Height)
												mTrackedItems.Add(regionTrackedItem)
											End If
										End If
									End If
								End If

							Next

						End If

						' render asteroidfield
						If zone("connections.asteroids") IsNot Nothing Then

							' render asteroidbelts / clusters
							Dim svgImage As svg = SVGImages("asteroid")

							For Each sectorObject In zone("connections.asteroids").Nodes
								Dim gateX As Single = offsetSectorX + (zone("offset.position.x") + sectorObject("offset.position.x")) * scaleStiationSize
								' The asteroid's zone offset is read under an uppercase Z key; the
								' object's own offset uses lowercase.
								Dim gateY As Single = offsetSectorY - (zone("offset.position.Z") + sectorObject("offset.position.z")) * scaleStiationSize

								drawRect = New Rectangle(gateX - xSector / 2, gateY - ySector / 2, xSector, ySector)
								If g.VisibleClipBounds.Contains(New PointF(gateX, gateY)) Then

									If Not RectangleF.Intersect(g.VisibleClipBounds, drawRect).IsEmpty Then

										selectedObjects.Add(drawRect)

										Dim sectorBuffer As RenderSectorObject
										Dim itemName As String = sectorObject("id")
										If itemName Is Nothing Then itemName = sectorObject("name")
										sectorBuffer = New RenderSectorObject(itemName)
										sectorBuffer.AddSvgImage(svgImage.Id, drawRect, Nothing, Nothing, True, excludeFilter)
										mRenderBuffer.Add(sectorBuffer, itemName)

										If mUpdateExcalamations Or sectorObject("map.localExclamation") Is Nothing Then
											If mRelocatedStation Is Nothing Then

												regionTrackedItem = uiDRAW_SVG(True, svgImage, ImageLayout.Zoom, Nothing, drawRect, Color.Transparent, Nothing, True, excludeFilter)
												' The tooltip falls back to a fixed text id when the
												' field has no identification name.
												Dim asteroidname As String = "{20001, 801}" ' asteroiden
												If sectorObject("properties.identification.name") IsNot Nothing Then asteroidname = sectorObject("properties.identification.name")

												If sectorObject("map") Is Nothing Then sectorObject.Nodes.Add(New xml_node("map"))

												sectorObject("map.localExclamation") = module_map.getMapObjectExclamations(asteroidname, Nothing, Nothing, sectorObject("code"))
												SetStateTooltipCallback(regionTrackedItem, sectorObject, sectorObject("map.localExclamation"))
												regionTrackedItem.Polygon = ScalePolygon(svgImage.TrackedPolygon, drawRect.Location, drawRect.Width / svgImage.Width, drawRect.Height / svgImage.Height)
												mTrackedItems.Add(regionTrackedItem)
											End If
										End If
									End If
								End If

							Next
						End If
					End If

					' render stations
					If mSettingsShowAbandonedShips = False Then
						If zone("connections.stations") IsNot Nothing Then

							Dim myPoint As New Point
							Dim stationList As Collection
							If fullview Then

								' set first screen position
								galaxyViewStationCount = 0
								stationList = SortZoneStationsByY(zone)
							Else
								stationList = zone("connections.stations").Nodes
							End If

							For Each sectorObject In stationList

								' The station currently being relocated is skipped here and drawn
								' elsewhere.
								If mRelocatedStation IsNot Nothing AndAlso sectorObject("key") = mRelocatedStation("key") Then Continue For


								If mSearchEnabled AndAlso sectorObject("map.search.enabled") = 0 Then Continue For

								Dim svgParams() As String = GetStationMapParams(sectorObject)
								Dim macro As String = svgParams(0)
								Dim macroClass As String = svgParams(1)
								Dim scaleStation As Single = 1

								Dim objectCenter As New PointF

								Dim objectCenterX As Single = 0
								Dim objectCenterY As Single = 0
								Dim objectZ As Single = 0
								Dim offsetEcliptX As Single = 0
								Dim offsetEcliptY As Single = 0
								Dim factionColor As Color
								Dim svgImage As svg = Nothing

								' get macro size
								If Not fullview Then
									' Galaxy view shows only stations with a map type. Defence
									' stations appear only when the khaak setting is on and both
									' owner and class are khaak.
									If macro Is Nothing OrElse macro.Length = 0 OrElse (macro = "defence" AndAlso (mSettingsShowKhaakStation = False OrElse (sectorObject("owner") <> "khaak" Or macroClass <> "khaak"))) Then Continue For

									' In galaxy view a factory is shown only if it is a faction
									' headquarters.
									If macro = "factory" And sectorObject("factionheadquarters") Is Nothing Then Continue For
								Else

									' In fullview, shipyards, wharfs and docks are 1.6 times icon
									' size, trade, defence and pirate stations 1.3 times, and
									' headquarters 1.9 times. All stations use size 1 in the
									' default galaxy.
									Select Case macro
										Case "wharf", "shipyard", "equipmentdock"
											scaleStation = 1.6
										Case "defence", "tradestation", "piratebase"
											scaleStation = 1.3

									End Select

									If sectorObject("factionheadquarters") IsNot Nothing Then
										scaleStation = 1.9
									End If

									If mUniverse("class") = "galaxy" AndAlso (mUniverse("default") = "1" Or mUniverse("default") = 1) Then
										scaleStation = 1.0F
									End If

								End If

								' The map class picks the image, and the factory image is the
								' fallback when no such image is loaded.
								If macro IsNot Nothing AndAlso SVGImages.Contains(macroClass) Then
									svgImage = SVGImages(macroClass)
								Else
									svgImage = SVGImages("factory")
								End If

								' render stations of zones
								Dim factionList As Collection = Factions
								If mUniverse IsNot Nothing AndAlso mUniverse("factions") IsNot Nothing Then factionList = mUniverse("factions").Nodes

								' Faction colours apply only in fullview with the faction-colour
								' setting on and the political map off. Otherwise the colour is
								' the relation to the owner, using the universe's faction list
								' when it has one.
								If mSettingsPoliticalMap = False And fullview And mSettingsShowFactionColor Then
									If sectorObject("owner") IsNot Nothing AndAlso Factions.Contains(sectorObject("owner")) Then
										Dim factionObject As xml_node = Factions(sectorObject("owner"))
										factionColor = Color.FromArgb(factionObject("color.r"), factionObject("color.g"), factionObject("color.b"))
									Else
										factionColor = Color.Gray
									End If
								Else
									factionColor = ui_GetRelationColor(sectorObject("owner"), factionList)
								End If

								' Headquarters are always yellow, whatever colour was chosen
								' above.
								If sectorObject("factionheadquarters") = True Then factionColor = Color.Yellow

								regionTrackedItem = Nothing

								' precaclcualte draw position
								Dim stationPosition As xml_node = Nothing
								Dim objectRect As Rectangle
								Dim extObjectCenter As Object
								Dim nodeBuffer2 As xml_node = Nothing

								If fullview Then

									' calculate screen position
									If sectorObject("map.position") Is Nothing Then
										If sectorObject("map") Is Nothing Then sectorObject.Nodes.Add(New xml_node("map"))
										If sectorObject("map.position") Is Nothing Then sectorObject("map").Nodes.Add(New xml_node("position"))
										stationPosition = sectorObject("map.position")
										stationPosition("x") = zone("offset.position.x") + sectorObject("offset.position.x")
										stationPosition("y") = zone("offset.position.z") + sectorObject("offset.position.z")
										stationPosition("z") = zone("offset.position.y") + sectorObject("offset.position.y")

									Else
										stationPosition = sectorObject("map.position")
									End If

									objectCenterX = offsetSectorX + stationPosition("x") * scaleStiationSize
									objectCenterY = offsetSectorY - stationPosition("y") * scaleStiationSize
									' Same height scaling as for objects. A nonzero result shifts
									' the icon off the plane below.
									objectZ = (stationPosition("z") * scaleStiationSize * -0.0016666)

									' The scaled icon is centred on the station point. Example: 40
									' px icons at scale 1.6 give a 64 px square.
									objectRect = New Rectangle(objectCenterX - (xSector * scaleStation) / 2, objectCenterY - (ySector * scaleStation) / 2, xSector * scaleStation, ySector * scaleStation)

									' Stations register their rectangle for collision unless they
									' are cached as sector-view, and always after the map was
									' moved.
									If (sectorObject("map") Is Nothing OrElse sectorObject("map.view") <> "sector") Or mMapMoved Then

										If mUniverse("class") = "galaxy" AndAlso (mUniverse("default") = "1" Or mUniverse("default") = 1) Then
											' In the default galaxy, only the first already-used
											' rectangle that overlaps this station is considered.
											' The station is moved onto a six-cell ring around
											' that rectangle's corner.
											For Each areaBuffer As Object In selectedObjects

												' search free spot
												Dim controlrect As Rectangle = areaBuffer
												If Not RectangleF.Intersect(controlrect, objectRect).IsEmpty Then
													' no free assign space; increment cell
													Select Case galaxyViewStationCount
														Case 0
															' Only cell 0 sets the ring anchor, so later cells
															' reuse the corner found for the first overlap.
															' Example: anchor (100,200) puts cell 0 at (100,162)
															' and cell 1 at (133,181).
															myPoint = controlrect.Location
															objectRect.X = myPoint.X
															objectRect.Y = myPoint.Y - 40 + 2
														Case 1
															objectRect.X = myPoint.X + 33.333333333333336
															objectRect.Y = myPoint.Y - 20 + 1
														Case 2
															objectRect.X = myPoint.X + 33.333333333333336
															objectRect.Y = myPoint.Y + 20 - 1
														Case 3
															objectRect.X = myPoint.X
															objectRect.Y = myPoint.Y + 40 - 2
														Case 4
															objectRect.X = myPoint.X - 33.333333333333336
															objectRect.Y = myPoint.Y + 20 - 1
														Case 5
															objectRect.X = myPoint.X - 33.333333333333336
															objectRect.Y = myPoint.Y - 20 + 1
														Case Else
															objectRect.X = 0
															objectRect.Y = 0
													End Select

													galaxyViewStationCount += 1
													' After cell 5 the counter wraps to 1, so the ring
													' cycles through cells 1 to 5 without choosing a new
													' anchor.
													If galaxyViewStationCount = 6 Then
														galaxyViewStationCount = 1
														Exit For
													End If
													Exit For
												End If
											Next
											' Stations in the default galaxy are always drawn
											' flat, with no height shift.
											objectZ = 0
										End If


										selectedObjects.Add(objectRect)

									End If

									If objectZ <> 0 Then

										extObjectCenter = GetEclipticOffset(objectCenterX, objectCenterY, objectZ, sectorCenterX, sectorCenterY)
										offsetEcliptX = extObjectCenter(0)
										offsetEcliptY = extObjectCenter(1)
										objectRect.Offset(offsetEcliptX, offsetEcliptY)

									End If

									' Stores the final rectangle on the node. The offer sign
									' placement below reads it back.
									sectorObject("map.rectPaint") = objectRect

								Else

									' scale an rotate galazyview
									If mSettingsAnalize And mAnalizedWareId IsNot Nothing Then
										' Galaxy view draws no stations while a ware is being
										' analysed.
										Continue For
									Else

										' Slots are reassigned when the sector asks for a redraw,
										' the station was last placed outside galaxy view, or the
										' map moved. Otherwise the cached rectangle is reused.
										If sector("map.needGalaxyViewRedraw") Or sectorObject("map") Is Nothing OrElse sectorObject("map.view") <> "galaxy" Or mMapMoved Then
											If sectorObject("map") Is Nothing Then sectorObject.Nodes.Add(New xml_node("map"))

											galaxyViewStationCount = galaxyViewStationCount + 1
											' Slot offsets are in half-icon units around the
											' sector point, clockwise from upper left. A fifth or
											' later station keeps a zero offset and sits on the
											' sector point.
											Select Case galaxyViewStationCount
												Case 1
													objectCenter.X = -1.05
													objectCenter.Y = -2.1
												Case 2
													objectCenter.X = 1.05
													objectCenter.Y = -2.1
												Case 3
													objectCenter.X = 1.05
													objectCenter.Y = 2.1
												Case 4
													objectCenter.X = -1.05
													objectCenter.Y = 2.1
											End Select

											' Example: with 20 px icons, slot 1 is centred 10.5 px
											' left of and 21 px above map.x/map.y.
											objectCenterX = sectorMapX + (((xSector * objectCenter.X) / 2))
											objectCenterY = sectorMapY + (((ySector * objectCenter.Y) / 2))
											objectRect = New Rectangle(objectCenterX - (xSector) / 2, objectCenterY - (ySector) / 2, xSector, ySector)

											sectorObject("map.rectPaint") = objectRect
											sectorObject("map.view") = "galaxy"

										Else
											objectRect = sectorObject("map.rectPaint")
										End If

										' Each placed station is also recorded with its rectangle,
										' slot offset, image, colour and node, for use outside
										' this method.
										sector("map.galaxyViewStationsCount") = sector("map.galaxyViewStationsCount") + 1
										nodeBuffer2 = New xml_node("station")
										nodeBuffer2("rectPaint") = objectRect
										nodeBuffer2("offsetX") = objectCenter.X
										nodeBuffer2("offsetY") = objectCenter.Y
										nodeBuffer2("svg") = svgImage
										nodeBuffer2("color") = factionColor
										nodeBuffer2("tag") = sectorObject
										sector("map.galaxyViewStations").Nodes.Add(nodeBuffer2)


									End If

								End If

								' Visibility is tested at the station's shifted centre and then
								' against its whole rectangle.
								If g.VisibleClipBounds.Contains(New PointF(objectCenterX + offsetEcliptX, objectCenterY + offsetEcliptY)) Then

									If Not RectangleF.Intersect(g.VisibleClipBounds, objectRect).IsEmpty Then

										Dim stationName As String = sectorObject("id")
										If stationName Is Nothing Then stationName = sectorObject("key")
										Dim sectorBuffer As RenderSectorObject = New RenderSectorObject(stationName)

										' The station whose info is open is drawn white,
										' overriding every colour chosen above.
										If mObjectInfo IsNot Nothing AndAlso mObjectInfo("key") = sectorObject("key") Then
											factionColor = Color.White
										End If

										If objectZ > 0 Then
											sectorBuffer.AddSvgImage(svgImage.Id, objectRect, Nothing, factionColor, True, excludeFilter)
											Dim objectInfoPlaneRect As New GraphicsPath
											objectInfoPlaneRect.StartFigure()
											objectInfoPlaneRect.AddLine(objectCenterX + offsetEcliptX, objectCenterY + offsetEcliptY, objectCenterX, objectCenterY)
											objectInfoPlaneRect.StartFigure()
											objectInfoPlaneRect.AddEllipse(objectCenterX - 2, objectCenterY - 2, 4, 4)
											sectorBuffer.AddPath(blackLine, objectInfoPlaneRect, Nothing)
											objectInfoPlaneRect.Dispose()

										ElseIf objectZ < 0 Then
											Dim objectInfoPlaneRect As New GraphicsPath
											objectInfoPlaneRect.StartFigure()
											objectInfoPlaneRect.AddLine(objectCenterX + offsetEcliptX, objectCenterY + offsetEcliptY, objectCenterX, objectCenterY)
											objectInfoPlaneRect.StartFigure()
											objectInfoPlaneRect.AddEllipse(objectCenterX - 2, objectCenterY - 2, 4, 4)
											sectorBuffer.AddPath(blackLine, objectInfoPlaneRect, Nothing)
											objectInfoPlaneRect.Dispose()
											sectorBuffer.AddSvgImage(svgImage.Id, objectRect, Nothing, factionColor, True, excludeFilter)

										Else
											sectorBuffer.AddSvgImage(svgImage.Id, objectRect, Nothing, factionColor, True, excludeFilter)
										End If

										If fullview Then
											' set sign toolips for offers / ships / stations
											Dim onlyStationExclamations As Collection = GetStationToolTipExclamations(sectorObject)

											Dim signType As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.NONE

											' The station's first tooltip exclamation sets the
											' default sign when the station has any.
											If onlyStationExclamations IsNot Nothing Then signType = onlyStationExclamations(1).SignState

											' With offer analysis on, the sign instead reflects
											' the analysed ware's buy and sell offers at this
											' station. Stations without any such offer get no
											' sign.
											If mSettingsAnalize And mAnalizedWareId IsNot Nothing And mSettingsAnalyzeOffers Then

												Dim buyAmount As Integer = 0
												Dim sellAmount As Integer = 0
												Dim priceLevel As Boolean = True
												Dim analyzing As Boolean = False
												If sectorObject("offers.buy") IsNot Nothing AndAlso sectorObject("offers.buy").Nodes.Contains(AnalizedWareId) Then

													Dim iso As xml_node = sectorObject("offers.buy").Nodes(AnalizedWareId)
													buyAmount = iso("amount")
													' An offer priced exactly at max_buy_price or
													' min_sell_price clears priceLevel, which selects
													' the coloured sign instead of the gray one.
													If iso("price") = max_buy_price Then priceLevel = False
													analyzing = True

												End If

												If sectorObject("offers.sell") IsNot Nothing AndAlso sectorObject("offers.sell").Nodes.Contains(AnalizedWareId) Then
													Dim iso As xml_node = sectorObject("offers.sell").Nodes(AnalizedWareId)
													sellAmount = iso("amount")
													If iso("price") = min_sell_price Then priceLevel = False
													analyzing = True
												End If

												If analyzing Then
													' Example: sell 500 and buy 200, with the buy at the
													' limit price, gives OfferPlus. The same amounts at
													' normal prices give OfferPlusGray.
													If sellAmount >= buyAmount Then
														signType = uiSTYLES_STATE_ICON.OfferPlusGray
														If Not priceLevel Then
															signType = uiSTYLES_STATE_ICON.OfferPlus
														End If
													Else
														signType = uiSTYLES_STATE_ICON.OfferMinusGray
														If Not priceLevel Then
															signType = uiSTYLES_STATE_ICON.OfferMinus
														End If
													End If
													' With the best-offers setting, only offers at a
													' limit price keep a sign.
													If priceLevel And mSettingsAnalyzeOffersBest Then
														signType = uiSTYLES_STATE_ICON.NONE
													End If
												Else
													signType = uiSTYLES_STATE_ICON.NONE
												End If
											End If

											' The default universe never shows signs.
											If mUniverse IsNot Nothing AndAlso mUniverse("default") Then
												signType = uiSTYLES_STATE_ICON.NONE
											End If

											' NONE, Unused and Info draw nothing; every other sign
											' type gets an icon.
											If signType = uiSTYLES_STATE_ICON.NONE Or signType = uiSTYLES_STATE_ICON.Unused Or signType = uiSTYLES_STATE_ICON.Info Then

											Else
												Dim rectPaint As Rectangle = sectorObject("map.rectPaint")
												Dim signScale As Single = 1 / iconScale
												' Places a 14 px sign at the icon's lower right, 14
												' px in from the right edge and 18 px up from the
												' bottom. Coordinates are divided by the sign scale
												' before being passed.
												Dim signRect As Rectangle = uiGetRectangle((rectPaint.X + rectPaint.Width - 14 * signScale) / signScale, (rectPaint.Y + rectPaint.Height - 18 * signScale) / signScale, 14, 14)

												sectorBuffer.addSign(signType, signRect, signScale)
											End If
										End If

										mRenderBuffer.Add(sectorBuffer, stationName)

										' Unlike gates and objects, station hover items are
										' created only on an explicit refresh, not merely when a
										' tooltip is missing.
										If mUpdateExcalamations And mRelocatedStation Is Nothing Then

											regionTrackedItem = uiDRAW_SVG(True, svgImage, ImageLayout.Zoom, Nothing, objectRect, Color.Transparent, factionColor, True, excludeFilter)
											If regionTrackedItem IsNot Nothing Then
												Dim objectName As String = sectorObject("id")
												If objectName Is Nothing Then objectName = sectorObject("key")

												' recreate sign toolips after hover
												If mFullUpdateExclamations And sectorObject("analyzer.exclamations") IsNot Nothing Then
													' On a full update the cached exclamations are
													' dropped so they are rebuilt when the station is
													' next hovered.
													sectorObject("analyzer").RemoveSubNodes(New String() {"exclamations"})
												End If

												SetStateTooltipCallback(regionTrackedItem, sectorObject, objectName)
												regionTrackedItem.Polygon = ScalePolygon(svgImage.TrackedPolygon, objectRect.Location, objectRect.Width / svgImage.Width, objectRect.Height / svgImage.Height)
												mTrackedItems.Add(regionTrackedItem, , 1)
											End If
										End If


										If mHighlightObject IsNot Nothing AndAlso mHighlightObject("key") = sectorObject("key") Then
											' The highlight marker is drawn straight onto g during
											' this call, while everything else is only queued.
											Paint_Target_Location(g, objectRect)
										End If
									End If


								End If

							Next
						End If
					End If

					' Ships are drawn only in fullview, with the ship setting on and no station
					' being relocated.
					If fullview And mRelocatedStation Is Nothing AndAlso mSettingsShowShips = True Then
						' draw ships at parent zone
						If zone("connections.ships") IsNot Nothing Then
							If zone("connections.ships").Nodes.Count > 0 Then

								Dim objectCollection As Collection = zone("connections.ships").Nodes
								Dim i As Integer = 0
								' Ships are prepared in batches as large as the processor count.
								' Each batch is awaited before its results are drawn on this
								' thread in list order.
								Dim totalresults As Integer = System.Environment.ProcessorCount
								Dim taskList As List(Of Task(Of Object)) = New List(Of Task(Of Object))

								' i is 1-based and advances inside the batch. Example: 10 ships on
								' 4 cores give batches 1–4, 5–8 and 9–10. The loop ends once i
								' passes the count.
								Do While i <= objectCollection.Count
									For t = 1 To (totalresults)
										i = i + 1
										If i <= objectCollection.Count Then
											Dim resultRowTask As Task(Of Object)

											Dim shipNode As xml_node = objectCollection(i)

											' Paint_Ship_SectorView runs for each ship on its own
											' task. All drawing and tracking happens below, after
											' WaitAll.
											resultRowTask = New Task(Of Object)(AddressOf Paint_Ship_SectorView, shipNode)

											' Start the Task.
											resultRowTask.Start()

											' Add Task to List of Tasks
											taskList.Add(resultRowTask)
										End If
									Next

									If taskList.Count > 0 Then
										Threading.Tasks.Task.WaitAll(taskList.ToArray())

										For Each resultRowTask In taskList
											' Parse and collect returned result

											Dim ship As Object
											' A result is a 12-element array of flags, image,
											' rectangle, colour, scale, centre, height shift and
											' ship node. Nothing is returned for ships that should
											' not be drawn.
											ship = resultRowTask.Result
											If ship IsNot Nothing Then
												Dim forceIcon As Boolean = ship(0)
												Dim shipHighlighted As Boolean = ship(1)
												Dim svgImage As svg = ship(2)
												Dim shipRect As Rectangle = ship(3)
												Dim areaColor As Color = ship(4)
												Dim shipRotation As Single = ship(5)
												Dim objectCenterX As Single = ship(6)
												Dim objectCenterY As Single = ship(7)
												Dim objectChangeZ As Single = ship(8)
												Dim objectChangeX As Single = ship(9)
												Dim objectChangeY As Single = ship(10)
												Dim controlShip As xml_node = ship(11)

												' At small zoom ships become 4 px squares in their
												' colour at the shifted centre. The hover box is
												' that same square.
												If resourceAreaSizePx < 27 And Not forceIcon Then
													' small icons; draw as dots
													shipRect = New Rectangle(objectCenterX - 2, objectCenterY - 2, 4, 4)
													shipRect.Offset(objectChangeX, objectChangeY)

													Dim shipPath As New GraphicsPath
													shipPath.StartFigure()
													shipPath.AddRectangle(shipRect)
													Dim shipPen As New Pen(areaColor)
													mRenderBuffer.Add(New RenderPath(shipPen, shipPath, controlShip("id"), Nothing))
													shipPen.Dispose()
													shipPath.Dispose()

													regionTrackedItem = New uiTRACKED_ITEM
													regionTrackedItem.DrawRect = shipRect
													regionTrackedItem.TrackRect = shipRect

												Else
													' A forced icon at small zoom is drawn flat, with no
													' height stem.
													If resourceAreaSizePx < 27 Then
														objectChangeZ = 0
													End If

													Dim sectorImage As RenderSectorObject = New RenderSectorObject(controlShip("id"))

													' Uses the same layering as objects and stations:
													' the stem is drawn over icons above the plane and
													' under icons below it.
													If objectChangeZ > 0 Then
														sectorImage.AddSvgImage(svgImage.Id, shipRect, shipRotation, areaColor, True, excludeFilter)

														Dim objectRect As New GraphicsPath
														objectRect.StartFigure()
														objectRect.AddLine(objectCenterX + objectChangeX, objectCenterY + objectChangeY, objectCenterX, objectCenterY)
														objectRect.StartFigure()
														objectRect.AddEllipse(objectCenterX - 2, objectCenterY - 2, 4, 4)
														sectorImage.AddPath(blackLine, objectRect, Nothing)
														objectRect.Dispose()

													ElseIf objectChangeZ < 0 Then

														Dim objectRect As New GraphicsPath
														objectRect.StartFigure()
														objectRect.AddLine(objectCenterX + objectChangeX, objectCenterY + objectChangeY, objectCenterX, objectCenterY)
														objectRect.StartFigure()
														objectRect.AddEllipse(objectCenterX - 2, objectCenterY - 2, 4, 4)
														sectorImage.AddPath(blackLine, objectRect, Nothing)
														objectRect.Dispose()

														sectorImage.AddSvgImage(svgImage.Id, shipRect, shipRotation, areaColor, True, excludeFilter)
													Else
														sectorImage.AddSvgImage(svgImage.Id, shipRect, shipRotation, areaColor, True, excludeFilter)
													End If

													mRenderBuffer.Add(sectorImage, controlShip("id"))

													regionTrackedItem = uiDRAW_SVG(True, svgImage, ImageLayout.Zoom, Nothing, shipRect, Color.Transparent, areaColor, True, excludeFilter, shipRotation)

												End If

												If shipHighlighted Then
													Paint_Target_Location(g, shipRect)
												End If

												' Ship hover items are added on every paint, without
												' checking the exclamation refresh flag, and use the
												' ship id as the tooltip key.
												If regionTrackedItem IsNot Nothing Then
													SetStateTooltipCallback(regionTrackedItem, controlShip, CStr(controlShip("id")))
													mTrackedItems.Add(regionTrackedItem, , 1)
												End If

											End If

											resultRowTask.Dispose()
										Next

										taskList.Clear()
									End If
								Loop

								objectCollection = Nothing
								taskList = Nothing
							End If
						End If
					End If

				Next

			End If

			' The shared pens and brushes are released only when the sector was drawn, since they
			' are all used inside this branch.
			blackLine.Dispose()
			brushError.Dispose()
			whiteBorder.Dispose()
			brushBorder.Dispose()

		End If

	End Sub

	''' <summary>
	''' Lays out one ship of a zone in sector full view; Paint_Sector runs it on a task per ship and
	''' draws the results itself. The ship's zone and sector give the same layout that Paint_Sector
	''' uses for stations and objects. Returns Nothing for a ship that is not drawn (not in space,
	''' or left out by the search); otherwise found by the search, highlighted, icon, icon
	''' rectangle, colour, rotation, plane point x and y, height, shift x and y, and the ship.
	''' </summary>
	Private Function Paint_Ship_SectorView(state As Object) As Object
		Dim ship As xml_node = state
		If ship Is Nothing OrElse ship("connection") <> "space" Then Return Nothing
		If mSearchEnabled AndAlso ship("map.search.enabled") = 0 Then Return Nothing
		Dim zone As xml_node = ship("parent")
		If zone Is Nothing OrElse zone("parent") Is Nothing Then Return Nothing
		Dim sector As xml_node = zone("parent")

		Dim iconScale As Single = GetSectorScale(sector) / 400
		If iconScale < 1 Then iconScale = 1
		If iconScale > 2 Then iconScale = 2
		Dim iconSize As Integer = 40 / iconScale

		Dim scaleSector As Single = GetSectorFullViewScale(sector)
		Dim sectorSize As Size = sector("map.size")
		Dim scaleRect As RectangleF = sector("map.sizeRect")
		Dim offsetSectorX As Integer = ((-sectorSize.Width / 2) - scaleRect.X) / scaleSector
		Dim offsetSectorY As Integer = ((-sectorSize.Height / 2) - scaleRect.Y) / scaleSector
		offsetSectorX = sector("map.x") + mMouseMoveOffsetX + offsetSectorX
		offsetSectorY = sector("map.y") + mMouseMoveOffsetY - offsetSectorY
		Dim scaleStiationSize As Single = 1.0F / scaleSector

		Dim objectCenterX As Single = offsetSectorX + (zone("offset.position.x") + ship("offset.position.x")) * scaleStiationSize
		Dim objectCenterY As Single = offsetSectorY - (zone("offset.position.z") + ship("offset.position.z")) * scaleStiationSize
		Dim objectChangeZ As Single = (zone("offset.position.y") + ship("offset.position.y")) * scaleStiationSize * -0.0016666
		Dim objectChange() As Single = {0, 0}
		Dim shipRect As New Rectangle(objectCenterX - iconSize / 2, objectCenterY - iconSize / 2, iconSize, iconSize)
		If objectChangeZ <> 0 Then
			objectChange = GetEclipticOffset(objectCenterX, objectCenterY, objectChangeZ, Container.ClientRectangle.Width / 2, Container.ClientRectangle.Height / 2)
			shipRect.Offset(objectChange(0), objectChange(1))
		End If

		Dim svgImage As svg = GetShipIconSVG(ship)
		If svgImage Is Nothing Then svgImage = SVGImages("unknown")
		Dim found As Boolean = mSearchEnabled AndAlso ship("map.search.enabled") = 1
		Dim highlighted As Boolean = mHighlightObject IsNot Nothing AndAlso mHighlightObject Is ship
		Dim rotation As Single = ship("offset.position.yaw")

		Return New Object() {found, highlighted, svgImage, shipRect, GetFactionColor(ship("owner")), rotation,
							 objectCenterX, objectCenterY, objectChangeZ, objectChange(0), objectChange(1), ship}
	End Function

End Class
