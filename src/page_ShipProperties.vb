Partial Public Class page_ShipProperties
	Inherits ui_Page_Template

	''' <summary>
	''' The ship node being shown; the Ship setter compares its "macro" with the incoming node's
	''' "name" to decide whether anything has to be rebuilt.
	''' </summary>
	Private mShip As xml_node
	''' <summary>
	''' Filled from module_ship.GetShipEquipment each time a different ship is assigned.
	''' </summary>
	Private mShipEquipment As xml_node
	Private mShipModifications As Collection = Nothing
	Private mSelectedEngine As String
	Private mSelectedThruster As String
	Private mSelectedShield As String
	Private mSelectedMilitaryGroup As xml_node = Nothing
	''' <summary>
	''' Owned by this page: it is disposed before a new ship's bitmap replaces it and again in
	''' Dispose.
	''' </summary>
	Private mShipBMP As Bitmap = Nothing
	Private weaponItemSignsCount As Integer
	Private weaponSelectorLeft As Integer
	Private weaponSelectorWidth As Integer
	Private weaponDamagePeak As Single = 0
	Private weaponDamageSustained As Single = 0
	Private turretDamagePeak As Single = 0
	Private turretDamageSustained As Single = 0
	Private shieldCapacity As Single = 0
	Private shieldCapacityModifier As Single = 1

	''' <summary>
	''' Colours, the peak/sustained drop-list parameters and the mouse, paint and scroll wiring are
	''' set up once here; the mouse and paint handlers are attached only when a host panel is given.
	''' </summary>
	Public Sub New(hostPanel As Panel, scrollBar As myVScrollBar)

		Me.Container = hostPanel
		Me.Scroll = scrollBar

		mForeColor = Color.Black
		mBackColor = Color.White

		'---list_items_params
		mDropListItemParams = New Collection
		' Each parameter pairs a text key with a node path and is stored under that path, so
		' "params.peak" doubles as the default selection below.
		Dim xParam As New xml_node("list_item_param")
		xParam("name") = "{1001,9092}"
		xParam("node") = "params.peak"
		mDropListItemParams.Add(xParam, "params.peak")
		'peak
		xParam = New xml_node("list_item_param")
		xParam("name") = "{1001,9093}"
		xParam("node") = "params.sustained"
		mDropListItemParams.Add(xParam, "params.sustained")
		'sustained
		mDropListItemSelectedParam = "params.peak"

		'---set paint
		If Me.Container IsNot Nothing Then
			' The host panel's colours replace the black/white defaults; those defaults remain
			' only when there is no host panel.
			mForeColor = Me.Container.ForeColor
			mBackColor = Me.Container.BackColor
			AddHandler Me.Container.Paint, AddressOf Me.Paint

			AddHandler Me.Container.MouseMove, AddressOf Me.MouseMove
			AddHandler Me.Container.MouseLeave, AddressOf Me.MouseLeave
			AddHandler Me.Container.MouseWheel, AddressOf Me.MouseWheel
			AddHandler Me.Container.MouseClick, AddressOf Me.MouseClick
		End If

		'---set scroll
		If Me.Scroll IsNot Nothing Then
			' The scroll bar starts with an empty range until Painting passes the content height
			' to UpdateScroll.
			scrollBar.Value = 0
			scrollBar.Maximum = 0
			scrollBar.Minimum = 0
			' Dragging the thumb and changing the value both go to the same Scrolling handler.
			AddHandler Me.Scroll.ValueChanged, AddressOf Me.Scrolling
			AddHandler Me.Scroll.Scrolling, AddressOf Me.Scrolling
		End If

		' mGroups holds the per-group collapse state that the description caption reads on every
		' paint.
		mGroups = New Collection
		mGroupsState = New Collection
		mEventEnabled = True
	End Sub

	Public Sub Dispose()
		If mShipBMP IsNot Nothing Then mShipBMP.Dispose()
	End Sub

	Public Property Ship() As xml_node
		Get
			Return mShip
		End Get
		Set(value As xml_node)
			mEventEnabled = True
			' Re-assigning the ship that is already shown does nothing except re-enable events,
			' which avoids reloading the bitmap and rebuilding the groups.
			If mShip Is Nothing OrElse Not mShip("macro") = value("name") Then
				mShip = value
				mShipEquipment = module_ship.GetShipEquipment(mShip)

				If mShipBMP IsNot Nothing Then
					mShipBMP.Dispose()
					mShipBMP = Nothing
				End If
				' The bitmap is looked up by ship name, then by alias if the name yields nothing.
				mShipBMP = module_dds.DDS_GetBitmap(mShip("name"))
				If mShipBMP Is Nothing AndAlso mShip("alias") IsNot Nothing Then
					mShipBMP = module_dds.DDS_GetBitmap(mShip("alias"))
				End If

				' Events stay off through the scroll reset and the rebuild, so any paint triggered
				' meanwhile skips UpdateScroll; they are turned back on before the final Painting
				' sizes the scroll bar.
				mEventEnabled = False

				If Scroll IsNot Nothing Then
					Scroll.Value = 0
				End If
				CreateShip(value)
				GetShipMilitaryGroups(Nothing, True, True)

				mEventEnabled = True

				Painting()
			End If
		End Set
	End Property

	''' <summary>
	''' Drawing starts at minus the scroll value and Paint_Ship advances y by reference, so the
	''' final y is the content bottom in view coordinates; for example, a scroll of 120 and 900
	''' pixels of content leave y at 780.
	''' </summary>
	Protected Overrides Sub Painting()

		' Without a host panel there is no surface to draw on.
		If Container Is Nothing Then Exit Sub
		Dim s As Long = 0
		If Scroll IsNot Nothing Then s = Me.Scroll.Value

		Dim y As Integer = -s
		Dim x As Integer = Me.Container.Padding.Left

		' Hit areas are rebuilt on every paint because their positions move with the scroll
		' offset.
		InitTrackedItems()

		'---define offscreen graphic
		Dim buff As BufferedGraphicsContext
		Dim buffGraph As BufferedGraphics
		Dim g As Graphics
		Dim containerGraph As Graphics = Nothing
		' If the buffer cannot be allocated, the frame is simply skipped.
		Try
			buff = BufferedGraphicsManager.Current
			containerGraph = Me.Container.CreateGraphics
			buffGraph = buff.Allocate(containerGraph, Me.Container.DisplayRectangle)
			g = buffGraph.Graphics
		Catch ex As Exception
			If containerGraph IsNot Nothing Then containerGraph.Dispose()
			Exit Sub
		End Try

		Dim pnt As New Pen(Color.LightGray, 1)

		g.Clear(Me.mBackColor)

		If mShip IsNot Nothing Then
			Paint_Ship(g, x, y, mShip)
		End If

		'Draw screen
		buffGraph.Render(containerGraph)

		pnt.Dispose()

		g.Dispose()

		buffGraph.Dispose()
		containerGraph.Dispose()

		'---update scroll
		If mEventEnabled Then
			UpdateScroll(s, y)
		End If
	End Sub

	''' <summary>
	''' Draws the title row and the collapsible description group, then hands dy to properties,
	''' weapons, turrets and equipment in that order; each section starts where the previous one
	''' ended.
	''' </summary>
	Private Sub Paint_Ship(g As Graphics, dx As Integer, ByRef dy As Integer, shipNode As xml_node)
		SetShipModifications()

		'---define colors
		Dim foreBrush As New SolidBrush(Me.mForeColor)
		Dim pnt As New Pen(Color.LightGray, 1)

		'---lists 
		Dim items() As uiTRACKED_ITEM = Nothing
		Dim item As uiTRACKED_ITEM = Nothing

		'---rectangles
		Dim rect As New Rectangle

		'---group column
		Dim groupColumn As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_LEFT, Me.mBackColor, Color.Green, uiSIZE_CELL_WIDTH * 2, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
		Dim groupColumns() As uiGROUP_COLUMN = Nothing
		Dim groupButtons() As String = Nothing

		'---set control rectangle
		rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_CELL_HEIGHT)

		'---paint ship
		If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
			' The identification name is replaced by connections.name when one is present, and the
			' code is appended; for example, name "A" with code "B" becomes "A (B)".
			Dim text As String = Languages.GetText(CType(shipNode("properties.identification.name"), String))
			Dim textColor As Color = Me.mForeColor
			If shipNode("connections.name") IsNot Nothing Then
				text = Languages.GetText(CType(shipNode("connections.name"), String))
			End If
			If shipNode("connections.nameColor") IsNot Nothing Then
				textColor = shipNode("connections.nameColor")
			End If
			If shipNode("connections.code") IsNot Nothing Then
				text &= " (" & shipNode("connections.code") & ")"
			End If

			' The column shows the translated macro, and that macro is later copied to the
			' clipboard.
			groupColumn.Text = Languages.GetText(shipNode("macro"))
			groupColumns = {groupColumn}

			' The edit button appears only when "comparison" equals 1.
			If shipNode("comparison") = 1 Then
				groupButtons = {"button_add", "button_edit"}
			Else
				groupButtons = {"button_add"}
			End If

			Dim thumbnail As String = shipNode("properties.identification.icon")
			Dim imageParams As Object = {thumbnail, textColor, Nothing}
			items = uiDraw_GroupItem(True, text, groupColumns, g, rect, uiF_BOLD, Me.mBackColor, textColor, False,
																					 False, False, False, groupButtons, Nothing, uiSTYLES_STATE_ICON.NONE, imageParams, Nothing, True)

			'---track item
			For Each item In items
				' Text items are tracked only when they carry a tip, while the group column is
				' always tracked as copyable text holding the macro.
				Select Case item.Style
					Case uiSTYLES_TRACKED_ITEM.Text
						If item.Tip.Length = 0 Then Continue For
						item.ToolTip = New ToolTip
						mTrackedItems.Add(item)

					Case uiSTYLES_TRACKED_ITEM.GroupColumn
						If item.Tip.Length <> 0 Then item.ToolTip = New ToolTip

						item.Tag = shipNode("macro")
						item.Style = uiSTYLES_TRACKED_ITEM.ClipboardText
						mTrackedItems.Add(item)

					Case uiSTYLES_TRACKED_ITEM.SVGButton
						' Buttons tagged with "ship_" are never tracked; every other button gets a
						' tip and has its tag replaced by the pair {button name, current ship}.
						If item.Tag.Contains("ship_") Then
							'do nothing
						Else
							Select Case item.Tag
								Case "button_add"
									item.Tip = Languages.GetText("{1001,3700}: {1001,3701}")
								Case "button_edit"
									item.Tip = Languages.GetText("{1001,3700}: {1001,57}")
							End Select
							item.ToolTip = New ToolTip
							item.Tag = {item.Tag, mShip}
							mTrackedItems.Add(item)
						End If
				End Select
			Next

		End If

		'---adjust dy before drawing moving tab
		dy += rect.Height

		'---paint description
		Dim desc As String = Languages.GetText(shipNode("properties.identification.description"))
		' The whole description group, including the picture, is skipped when the translated
		' description is Nothing.
		If desc IsNot Nothing Then

			'---set control rectangle
			rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

			Dim uiGROUP_DESC As String = "description"
			Dim showDESC As Boolean = True
			' The stored Collapsed flag is passed back to SetGroup unchanged, and True is passed
			' when the group has not been registered yet.
			If mGroups.Contains(uiGROUP_DESC) Then
				showDESC = mGroups(uiGROUP_DESC).Collapsed
			End If
			SetGroup(uiGROUP_DESC, showDESC, True)

			'---paint caption rectangle
			If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then

				'---draw group caption
				items = uiDraw_GroupCaption(True, Languages.GetText("{1001,2404}"), Nothing, mGroups(uiGROUP_DESC).Collapsed,
																		g, rect, uiF_BOLD, Me.mGroupBackColor, Me.mForeColor, False, True, Nothing,
																		False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

				'---track items
				items(0).Tag = mGroups(uiGROUP_DESC)
				' The caption item carries the group object as its tag, while the second item is
				' tracked only when it has a tip.
				mTrackedItems.Add(items(0))
				If items(1).Tip.Length <> 0 Then
					items(1).ToolTip = New ToolTip
					mTrackedItems.Add(items(1))
				End If

			End If

			'---adjust dy before drawing moving tab
			dy += rect.Height

			'---draw description
			If Not mGroups(uiGROUP_DESC).Collapsed Then
				'---paint ship schema
				If mShipBMP IsNot Nothing Then
					'---set control rectangle
					rect = uiGetRectangle(dx + (g.VisibleClipBounds.Width - mShipBMP.Width) / 2, dy + 10, mShipBMP.Width, mShipBMP.Height)

					'---paint ship
					If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
						' The picture is centred with a 10-pixel top margin; for a width of 600, a
						' 400-pixel bitmap and dx 5, x is 105, and dy then grows by the height
						' plus 20.
						g.DrawImage(mShipBMP, rect)
					End If
					'---adjust dy before drawing moving tab
					dy += rect.Height + 20

				End If

				' This checks the raw node rather than the translated text, so the text block is
				' drawn only when the ship defines a description.
				If shipNode("properties.identification.description") IsNot Nothing Then
					' The width is reduced by a one-cell indent and the text is measured with
					' wrapping at that width; the rectangle is the measured height plus 3.
					Dim dxMsg As Integer = g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT
					Dim sizMsg As SizeF = g.MeasureString(desc, uiF_NORMAL, dxMsg, uiSF_LEFT)

					'---set control rectangle
					rect = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, dxMsg, Fix(sizMsg.Height) + 3)

					'---paint caption rectangle
					If Not RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty Then
						' The description is tracked as copyable text, with the full string kept
						' in its tag.
						item = uiDRAW_Text(desc, g, rect, Me.mForeColor, Me.mBackColor, uiF_NORMAL, uiSF_LEFT, False, False)
						item.Tag = desc
						item.Style = uiSTYLES_TRACKED_ITEM.ClipboardText
						If item.Tip.Length <> 0 Then
							item.ToolTip = New ToolTip
						End If
						mTrackedItems.Add(item)
					End If

					'---adjust dy before drawing moving tab
					dy += rect.Height

					'---draw horizontal line
					g.DrawLine(pnt, rect.X, rect.Y + rect.Height + 1, rect.X + rect.Width, rect.Y + rect.Height + 1)
					' The extra 3 pixels make room for the separator line drawn 1 pixel below the
					' text.
					dy += 3

				End If

			End If
		End If

		' Each section reads dy and advances it, so changing this order moves the sections on
		' screen.
		Paint_Properties(g, dx, dy)

		Paint_Ship_Weapons(g, dx, dy)

		Paint_Ship_Turrets(g, dx, dy)

		Paint_Equipment(g, dx, dy)

		foreBrush.Dispose()
		pnt.Dispose()
	End Sub

End Class
