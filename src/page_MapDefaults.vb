Partial Module module_map
	''' <summary>
	''' Holds three collections that the constructor creates empty, so callers can add to them
	''' without first checking for Nothing.
	''' </summary>
	Public Class MapGlobalParams
		Public Jumpgates As Collection
		Public Zonehighways As Collection
		Public Sechighways As Collection

		Public Sub New()
			Jumpgates = New Collection()
			Zonehighways = New Collection()
			Sechighways = New Collection()
		End Sub
	End Class
	Public Class Vector3
		Public x As Single
		Public y As Single
		Public z As Single

		''' <summary>
		''' With no arguments the vector is the origin (0, 0, 0).
		''' </summary>
		Public Sub New(Optional x As Single = 0, Optional y As Single = 0, Optional z As Single = 0)
			Me.x = x
			Me.y = y
			Me.z = z
		End Sub
	End Class
	Public Class Quaternion
		Public qx As Double
		Public qy As Double
		Public qz As Double
		Public qw As Double
		''' <summary>
		''' When the node is Nothing all four components are zero, which makes the squared length in
		''' GetMapVector zero; otherwise each component is read by name from the node.
		''' </summary>
		Sub New(ref_quaternion As xml_node)
			If ref_quaternion Is Nothing Then
				qx = 0
				qy = 0
				qz = 0
				qw = 0
			Else
				qx = ref_quaternion("qx")
				qy = ref_quaternion("qy")
				qz = ref_quaternion("qz")
				qw = ref_quaternion("qw")
			End If
		End Sub
		Sub New(qx As Single, qy As Single, qz As Single, qw As Single)
			Me.qx = qx
			Me.qy = qy
			Me.qz = qz
			Me.qw = qw
		End Sub

		''' <summary>
		''' Turns the quaternion into a direction on the flat map: y is always 0, x is minus the
		''' sine of the summed x and y angles scaled by the cosine of the z angle, and z is the
		''' cosine of that sum. For the all-zero quaternion, unit and test are 0, so the general
		''' branch runs and gives angles (0, 0, 0), so the result is (0, 0, 1).
		''' </summary>
		Function GetMapVector() As Vector3
			Dim sqw As Single = qw * qw
			Dim sqx As Single = qx * qx
			Dim sqy As Single = qy * qy
			Dim sqz As Single = qz * qz
			' If normalized is one, otherwise
			' Is correction factor
			Dim unit As Single = sqx + sqy + sqz + sqw
			' Comparing test against a fraction of unit, not a fixed number, lets the pole check
			' work the same way for quaternions that are not unit length.
			Dim test As Single = qx * qw - qy * qz

			Dim rotation = New Vector3(0, 0, 0)
			Dim v = New Vector3(0, 0, 1)
			' Above 0.4995 of the squared length, the rotation is treated as a pole: z is fixed at
			' 0, x at a quarter turn, and only y comes from atan2, with angles rounded to 5
			' places.
			If (test > 0.4995F * unit) Then
				rotation.y = Math.Round(2.0 * Math.Atan2(qy, qx), 5)
				rotation.x = Math.Round(Math.PI / 2.0, 5)
				rotation.z = 0.0
			ElseIf (test < -0.4995F * unit) Then
				' Singularity at south pole
				rotation.y = Math.Round(-2.0 * Math.Atan2(qy, qx), 5)
				rotation.x = Math.Round(-Math.PI / 2.0, 5)
				rotation.z = 0.0
			Else
				' The components are narrowed to Single before the general formulas run, and every
				' atan2 and asin argument is rounded to 6 places. For example, (0, 0, 0, 1) gives
				' y = atan2(0, -1) = π, with x and z both 0.
				Dim q = New Quaternion(CSng(qx), CSng(qy), CSng(qz), CSng(qw))
				rotation.y = Math.Atan2(Math.Round(2.0 * q.qx * q.qw + 2.0 * q.qy * q.qz, 6), Math.Round(1.0 - 2.0 * (q.qz * q.qz + q.qw * q.qw), 6))
				rotation.x = Math.Asin(Math.Round(2.0 * (q.qx * q.qz - q.qw * q.qy), 6))
				rotation.z = Math.Atan2(Math.Round(2.0 * q.qx * q.qy + 2.0 * q.qz * q.qw, 6), Math.Round(1.0 - 2.0 * (q.qy * q.qy + q.qz * q.qz), 6))
			End If

			' a and b are Single, so the angles are narrowed before the sine and cosine. Rounding
			' the results to 6 places makes the sine of a Single π come out as exactly 0, so (0,
			' 0, 0, 1) maps to (0, 0, -1).
			Dim a As Single = rotation.x + rotation.y
			Dim b As Single = rotation.z
			v.x = Math.Round(-Math.Sin(a) * Math.Cos(b), 6)
			v.y = 0
			v.z = Math.Round(Math.Cos(a), 6)
			Return v
		End Function
	End Class

	''' <summary>
	''' A plural boundaries child takes precedence, and each of its children is added. Otherwise a
	''' single boundary node is added. If neither exists, an empty collection is returned, never
	''' Nothing.
	''' </summary>
	Public Function GetRegionBoundaries(region As xml_node) As Collection
		Dim list As New Collection
		If region("boundaries") IsNot Nothing Then
			For Each n As xml_node In region("boundaries").Nodes()
				list.Add(n)
			Next
		ElseIf region("boundary") IsNot Nothing Then
			list.Add(region("boundary"))
		End If
		Return list
	End Function

	''' <summary>
	''' Fills three axis-aligned rectangles around the region position: a top view (XZ) and two side
	''' views (XY, YZ). Every size is multiplied by rotationCosine and rounded by CLng. An
	''' unrecognised class leaves the ByRef rectangles as the caller passed them.
	''' </summary>
	Private Sub GetRegionBoundaryProjections(regionX As Long, regionY As Long, regionZ As Long, rotationCosine As Single, boundary As xml_node, ByRef regionRectXZ As RectangleF, ByRef regionRectXY As RectangleF, ByRef regionRectYZ As RectangleF)
		Dim invert As Boolean = If(boundary("invert") = True, True, False)

		Select Case boundary("class")
			Case "sphere"
				' With r = 500, rotationCosine = 1 and the region at x = 1000, z = 2000, the top
				' view becomes (500, 1500, 1000, 1000).
				Dim radius As Long = CLng(boundary("size.r") * rotationCosine)
				regionRectXZ = New RectangleF(regionX - radius, regionZ - radius, radius * 2, radius * 2)
				regionRectXY = New RectangleF(regionX - radius, regionY - radius, radius * 2, radius * 2)
				regionRectYZ = New RectangleF(regionY - radius, regionZ - radius, radius * 2, radius * 2)
			Case "cylinder"
				Dim radius = CLng(boundary("size.r") * rotationCosine)
				Dim length = CLng(boundary("size.linear") * rotationCosine)
				regionRectXZ = New RectangleF(regionX - radius, regionZ - radius, radius * 2, radius * 2)
				' In the side views, the cylinder's length is centred on the region's y
				' coordinate.
				regionRectXY = New RectangleF(regionX - radius, regionY - length / 2, radius * 2, length)
				regionRectYZ = New RectangleF(regionY - length / 2, regionZ - radius, length, radius * 2)
			Case "box"
				' Box sizes act as half extents: sx = 100 at x = 0 spans -100 to 100.
				Dim sx As Long = CLng(boundary("size.x") * rotationCosine)
				Dim sy As Long = CLng(boundary("size.y") * rotationCosine)
				Dim sz As Long = CLng(boundary("size.z") * rotationCosine)
				regionRectXZ = New RectangleF(regionX - sx, regionZ - sz, sx * 2, sz * 2)
				regionRectXY = New RectangleF(regionX - sx, regionY - sy, sx * 2, sy * 2)
				regionRectYZ = New RectangleF(regionY - sy, regionZ - sz, sy * 2, sz * 2)
			Case "splinetube"
				' AddCurve fits a spline through the points, and GetBounds encloses that curve.
				' Inflate then adds r on every side, so each rectangle grows by 2r to cover the
				' tube's radius.
				Dim r As Long = 0
				Dim pointsXZ(-1) As Drawing.PointF
				Dim pointsXY(-1) As Drawing.PointF
				Dim pointsYZ(-1) As Drawing.PointF
				GetRegionSplinetubeData(regionX, regionY, regionZ, rotationCosine, boundary, r, pointsXZ, pointsXY, pointsYZ)

				Dim pathXZ = New Drawing2D.GraphicsPath()
				pathXZ.AddCurve(pointsXZ)
				regionRectXZ = pathXZ.GetBounds()
				regionRectXZ.Inflate(r, r)
				pathXZ.Dispose()

				Dim pathXY = New Drawing2D.GraphicsPath()
				pathXY.AddCurve(pointsXY)
				regionRectXY = pathXY.GetBounds()
				regionRectXY.Inflate(r, r)
				pathXY.Dispose()

				Dim pathYZ = New Drawing2D.GraphicsPath()
				pathYZ.AddCurve(pointsYZ)
				regionRectYZ = pathYZ.GetBounds()
				regionRectYZ.Inflate(r, r)
				pathYZ.Dispose()
		End Select
	End Sub
	''' <summary>
	''' Resets the outputs, then walks the boundary's children. A child named size sets the radius,
	''' and if there are several, the last one wins. Every other child is a point, appended to all
	''' three arrays so that equal indexes always refer to the same point.
	''' </summary>
	Private Sub GetRegionSplinetubeData(regionX As Long, regionY As Long, regionZ As Long, rotationCosine As Single, boundary As xml_node, ByRef r As Long, ByRef pointsXZ() As Drawing.PointF, ByRef pointsXY() As Drawing.PointF, ByRef pointsYZ() As Drawing.PointF)
		r = 0
		pointsXZ = New PointF(-1) {}
		pointsXY = New PointF(-1) {}
		pointsYZ = New PointF(-1) {}

		For Each n As xml_node In boundary.Nodes()
			If n.Name = "size" Then
				r = n("r")
			Else
				' ReDim Preserve with the old length as the new upper bound adds exactly one
				' element, which is then filled at Length - 1.
				ReDim Preserve pointsXZ(pointsXZ.Length)
				pointsXZ(pointsXZ.Length - 1).X = regionX + n("x") * rotationCosine
				pointsXZ(pointsXZ.Length - 1).Y = regionZ + n("z") * rotationCosine

				ReDim Preserve pointsXY(pointsXY.Length)
				pointsXY(pointsXY.Length - 1).X = regionX + n("x") * rotationCosine
				pointsXY(pointsXY.Length - 1).Y = regionY + n("y") * rotationCosine

				ReDim Preserve pointsYZ(pointsYZ.Length)
				pointsYZ(pointsYZ.Length - 1).X = regionY + n("y") * rotationCosine
				pointsYZ(pointsYZ.Length - 1).Y = regionZ + n("z") * rotationCosine
			End If
		Next
	End Sub

End Module
''' <summary>
''' Draws a single collapsible group listing every map_Defaults entry, one row per entry, with id,
''' sunlight, economy and security columns, and records the drawn caption and rows as tracked items.
''' </summary>
Public Class page_MapDefaults
	Inherits ui_Page_Template
	''' <summary>
	''' The scroll bar starts with a zero range; Painting later sizes it through UpdateScroll. The
	''' container's paint, mouse and wheel events, and the scroll bar's value and scrolling events,
	''' are routed to this page.
	''' </summary>
	Public Sub New(container As Panel, scroll As myVScrollBar)
		Me.Container = container
		Me.Scroll = scroll

		Me.mForeColor = Me.mForeColor
		Me.mBackColor = Me.mForeColor

		If Me.Container IsNot Nothing Then
			Me.mForeColor = Me.Container.ForeColor
			Me.mBackColor = Me.Container.BackColor
			AddHandler Me.Container.Paint, AddressOf Paint
			AddHandler Me.Container.MouseMove, AddressOf MouseMove
			AddHandler Me.Container.MouseLeave, AddressOf MouseLeave
			AddHandler Me.Container.MouseWheel, AddressOf MouseWheel
			AddHandler Me.Container.MouseClick, AddressOf MouseClick
		End If

		If Me.Scroll IsNot Nothing Then
			scroll.Value = 0
			scroll.Maximum = 0
			scroll.Minimum = 0
			AddHandler Me.Scroll.ValueChanged, AddressOf Scrolling
			AddHandler Me.Scroll.Scrolling, AddressOf Scrolling
		End If

		Me.mGroups = New Collection
		Me.mEventEnabled = True
	End Sub
	Protected Overrides Sub Painting()
		If Me.Container Is Nothing Then Exit Sub

		Dim scrollValue As Long = 0
		If Me.Scroll IsNot Nothing Then scrollValue = Me.Scroll.Value

		' Subtracting the scroll value moves the content up as the bar moves down.
		Dim y As Integer = Me.Container.Padding.Top - scrollValue
		Dim x As Integer = Me.Container.Padding.Left

		InitTrackedItems()

		Dim bufferedGraphics As Drawing.BufferedGraphics
		Dim g As Drawing.Graphics
		Dim targetGraphics As Drawing.Graphics = Nothing

		' If the buffer cannot be allocated, the whole paint is skipped without an error.
		Try
			targetGraphics = Me.Container.CreateGraphics()
			bufferedGraphics = BufferedGraphicsManager.Current.Allocate(targetGraphics, Me.Container.DisplayRectangle)

			g = bufferedGraphics.Graphics
		Catch ex As Exception
			If targetGraphics IsNot Nothing Then targetGraphics.Dispose()
			Exit Sub
		End Try
		Dim p As New Pen(Color.LightGray, 1)

		g.Clear(Me.mBackColor)

		Dim m_tracked_item As uiTRACKED_ITEM = Nothing

		Dim item_rect As Rectangle = Nothing

		Dim uiSECURITY As New uiGROUP_COLUMN("security", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
		Dim uiECONOMY As New uiGROUP_COLUMN("economy", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
		Dim uiSUNLIGHT As New uiGROUP_COLUMN("sunlight", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
		Dim uiID As New uiGROUP_COLUMN("id", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH * 2, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
		' The array order sets the column layout: id (double width), then sunlight, economy and
		' security.
		Dim columns() As uiGROUP_COLUMN = New uiGROUP_COLUMN() {uiID, uiSUNLIGHT, uiECONOMY, uiSECURITY}

		Dim group_key As String = "mapdefaults"
		' The group is created only once under its key, so its Collapsed state persists across
		' repaints.
		If Not Me.mGroups.Contains(group_key) Then
			Me.mGroups.Add(New uiGROUP(group_key, False, Nothing, Nothing), group_key)
		End If

		If map_Defaults IsNot Nothing Then
			item_rect = uiGetRectangle(x, y, CInt(g.VisibleClipBounds.Width - x - 5), uiSIZE_GROUP_HEIGHT)
			' The caption is drawn only when it intersects the visible area, but y advances either
			' way.
			If Not RectangleF.Intersect(g.VisibleClipBounds, item_rect).IsEmpty Then
				Dim items_rect() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, "mapdefaults.xml", columns, Me.mGroups(group_key).Collapsed, g, item_rect, uiF_BOLD, Me.mGroupBackColor, Me.mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
				' The tracked caption carries its uiGROUP in Tag.
				items_rect(0).Tag = Me.mGroups(group_key)
				Me.mTrackedItems.Add(items_rect(0))
			End If
			y += item_rect.Height
			' Caption cells are centred; row cells switch to right alignment, except the id, which
			' is left-aligned.
			If Not Me.mGroups(group_key).Collapsed Then
				uiSECURITY.Format = uiSF_RIGHT
				uiSECURITY.BackColor = Me.mBackColor
				uiECONOMY.Format = uiSF_RIGHT
				uiECONOMY.BackColor = Me.mBackColor
				uiSUNLIGHT.Format = uiSF_RIGHT
				uiSUNLIGHT.BackColor = Me.mBackColor
				uiID.Format = uiSF_LEFT
				uiID.BackColor = Me.mBackColor

				' Rows are indented by one cell height relative to the caption.
				item_rect.X += uiSIZE_CELL_HEIGHT
				item_rect.Width -= uiSIZE_CELL_HEIGHT
				For Each n As map_Default In map_Defaults
					item_rect.Y = y
					' Rows outside the clip are skipped, but y still advances, so the final y is
					' the full content height.
					If Not RectangleF.Intersect(g.VisibleClipBounds, item_rect).IsEmpty Then
						uiSECURITY.Text = CStr(n.Security)
						uiECONOMY.Text = CStr(n.Economy)
						uiSUNLIGHT.Text = CStr(n.Sunlight)
						uiID.Text = n.Id
						m_tracked_item = uiDraw_GroupItem(True, n.Name, columns, g, item_rect, uiF_BOLD, Me.mBackColor, Me.mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)(0)
						' Only rows with a non-empty tip become tracked items, each given its own
						' ToolTip.
						If m_tracked_item.Tip.Length <> 0 Then
							m_tracked_item.ToolTip = New ToolTip
							Me.mTrackedItems.Add(m_tracked_item)
						End If
					End If
					y += item_rect.Height
				Next
			End If
		End If


		' The buffer is copied to the screen before the drawing objects are disposed.
		bufferedGraphics.Render()

		p.Dispose()
		g.Dispose()
		bufferedGraphics.Dispose()
		targetGraphics.Dispose()


		' The scroll bar is resized from the final y only while mEventEnabled is set.
		If Me.mEventEnabled Then UpdateScroll(scrollValue, y)
	End Sub

End Class
