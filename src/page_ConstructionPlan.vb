''' <summary>
''' Draws a construction plan as a scrolling list of rows in a panel and records the clickable and
''' tooltip regions of each row. The constructor attaches the panel's paint and mouse events, the
''' scrollbar and the filter box to handlers, and any of the three may be Nothing. Setting Plan
''' clears the selection and repaints. Painting resets the tracked items, draws into an off-screen
''' buffer through Paint_Plan, and then sizes the scrollbar from the height that pass reached. Row
''' backgrounds alternate through the mNextItemIsOdd flag.
''' </summary>
Public Class page_ConstructionPlan
	Inherits ui_Page_Template

	''' <summary>
	''' the construction plan
	''' </summary>
	Dim mPlan As xml_node = Nothing
	''' <summary>
	''' Colors default to black on white and are taken from the container only when one is given.
	''' </summary>
	Public Sub New(ByVal container As Panel, ByVal scroll As myVScrollBar, ByVal filter As TextBox)
		Me.Container = container
		Me.Scroll = scroll
		Me.Filter = filter
		'initialize color pack
		mForeColor = Color.Black
		mBackColor = Color.White
		If Me.Container IsNot Nothing Then
			mForeColor = Me.Container.ForeColor
			mBackColor = Me.Container.BackColor
			'add event handlers
			AddHandler Me.Container.Paint, AddressOf Paint
			AddHandler Me.Container.MouseMove, AddressOf MouseMove
			AddHandler Me.Container.MouseLeave, AddressOf MouseLeave
			AddHandler Me.Container.MouseWheel, AddressOf MouseWheel
			AddHandler Me.Container.MouseClick, AddressOf MouseClick
		End If
		If Me.Scroll IsNot Nothing Then
			' The scroll range starts empty and is widened later by UpdateScroll after each paint.
			scroll.Value = 0
			scroll.Maximum = 0
			scroll.Minimum = 0
			'add handlers
			AddHandler Me.Scroll.ValueChanged, AddressOf Scrolling
			AddHandler Me.Scroll.Scrolling, AddressOf Scrolling
		End If
		If Me.Filter IsNot Nothing Then
			Me.Filter.Text = ""
			AddHandler Me.Filter.TextChanged, AddressOf FilterChanged
		End If
		mEnabledWares = New Collection

		'create item groups
		mGroupsState = New Collection

		'enable events
		mEventEnabled = True
	End Sub
	''' <summary>
	''' construction plan
	''' </summary>
	Public Property Plan As xml_node
		Get
			Return mPlan
		End Get
		Set(ByVal value As xml_node)
			' The selection is cleared so that a key from the previous plan cannot highlight a row
			' of the new one.
			mSelectedItem = Nothing
			mPlan = value
			Me.Painting()
		End Set
	End Property
#Region "paint"
	''' <summary>
	''' painting the construction plan entries
	''' </summary>
	Protected Overrides Sub Painting()
		If Me.Container IsNot Nothing Then
			Dim scrollValue As Long = 0
			If Not Scroll Is Nothing Then scrollValue = Scroll.Value
			'set inital position on container
			Dim dy As Integer = Me.Container.Padding.Top - scrollValue
			Dim dx As Integer = Me.Container.Padding.Left
			'prepare tracked items
			InitTrackedItems()
			'try to create buffered graphics
			Dim bufferedGraphicSpace As BufferedGraphics
			Dim g As Graphics
			Dim targetGraphics As Graphics = Nothing
			' If the buffer cannot be allocated, the method returns without drawing or touching
			' the scrollbar.
			Try
				targetGraphics = Me.Container.CreateGraphics()
				bufferedGraphicSpace = BufferedGraphicsManager.Current.Allocate(targetGraphics, Me.Container.DisplayRectangle)
				g = bufferedGraphicSpace.Graphics
			Catch e As Exception
				If targetGraphics IsNot Nothing Then targetGraphics.Dispose()
				Exit Sub
			End Try
			'create pens
			Dim pen1 As New Pen(Color.LightGray, 1)

			g.Clear(mBackColor)
			'1) plan entries
			Paint_Plan(g, dx, dy)
			' Render bitmap 
			bufferedGraphicSpace.Render(targetGraphics)
			'dispose objects
			pen1.Dispose()
			g.Dispose()
			'and overlay buffer
			bufferedGraphicSpace.Dispose()
			targetGraphics.Dispose()
			' At this point dy lies just below the last row, so it gives the content height used
			' for the scroll range.
			If mEventEnabled Then
				'and update scroll properties
				UpdateScroll(scrollValue, dy)
			End If
		End If

	End Sub
	''' <summary>
	''' dy is passed ByRef so that Painting receives the final position after all rows.
	''' </summary>
	Private Sub Paint_Plan(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer)
		If Not mPlan Is Nothing Then
			mNextItemIsOdd = True
			For Each entry As xml_node In mPlan.Nodes
				If entry.Name = "entry" Then
					Dim rectItem As Rectangle = ui_draw.uiGetRectangle(dx,
																 dy,
																 g.VisibleClipBounds.Width - dx - 5,
																ui_draw.uiSIZE_GROUP_HEIGHT)
					'get intersction rectangle for current page and item
					Dim rectInt As RectangleF = RectangleF.Intersect(g.VisibleClipBounds, rectItem)
					' Off-screen rows are not drawn, but they still advance dy and the row parity
					' below. This keeps later rows in place and counts them toward the scroll
					' range.
					If rectInt.IsEmpty Then
						'step to next item
					Else
						Dim analyzer As xml_node = entry("analyzer")
						' A visible entry without an analyzer is not drawn but still advances dy
						' and the row parity.
						If analyzer Is Nothing Then
							' This branch advances dy itself and skips the shared advance at the
							' end of the loop, so the row is counted once.
							dy += rectItem.Height
							mNextItemIsOdd = Not mNextItemIsOdd
							'next item
							Continue For
						End If
						Dim s_label As String = analyzer("name")

						Dim sign As ui_draw.uiSTYLES_STATE_ICON = ui_draw.uiSTYLES_STATE_ICON.NONE
						If analyzer("sign") IsNot Nothing Then sign = analyzer("sign")

						Dim backColor As Color = mBackColor
						If mNextItemIsOdd = False Then backColor = mEvenBackColor

						' A row is highlighted when the stored selection equals the analyzer's
						' key.
						Dim bSelected As Boolean = (mSelectedItem = analyzer("key"))

						Dim items() As ui_draw.uiTRACKED_ITEM = ui_draw.uiDraw_GroupItem(True,
																																						 s_label,
																																						 Nothing,
																																						 g,
																																						 rectItem,
																																						 ui_draw.uiF_BOLD,
																																						 backColor,
																																						 mForeColor,
																																						 False, False, False,
																																						 bSelected,
																																						 Nothing, Nothing, sign,
																																						 Nothing, Nothing, True)

						' Text items get the analyzer as their Tag and are tracked as
						' StationModule. State images are tracked only when the analyzer has
						' exclamations and the tooltip callback created a tooltip.
						For Each item As ui_draw.uiTRACKED_ITEM In items
							Select Case item.Style
								'1) label
								Case ui_draw.uiSTYLES_TRACKED_ITEM.Text
									item.Tag = analyzer
									item.ForeColor = mForeColor
									item.BackColor = backColor
									item.Style = ui_draw.uiSTYLES_TRACKED_ITEM.StationModule
									'add the tooltip object, if available
									If (item.Tip.Length) Then item.ToolTip = New ToolTip()
									mTrackedItems.Add(item)
								Case ui_draw.uiSTYLES_TRACKED_ITEM.StateImage
									If analyzer("exclamations") IsNot Nothing Then
										SetStateTooltipCallback(item, entry, analyzer("exclamations"))
										item.Style = ui_draw.uiSTYLES_TRACKED_ITEM.StationMilitary
										If (item.ToolTip IsNot Nothing) Then
											item.ToolTip.Active = True
											mTrackedItems.Add(item)
										End If
									End If
							End Select
						Next
					End If
					'finally increase dy by item height
					dy += rectItem.Height
					mNextItemIsOdd = Not mNextItemIsOdd
				End If
			Next
		End If
	End Sub
#End Region

	''' <summary>
	''' Update simply triggers a full repaint.
	''' </summary>
	Public Overloads Sub Update()
		Me.Painting()
	End Sub
	''' <summary>
	''' repaint after an item was clicked
	''' </summary>
	Protected Overrides Sub EventItemClicked()
		Me.Painting()
	End Sub
#Region "tool tip"
	''' <summary>
	''' Drawing and sizing of the sign tooltips are handled entirely by ui_draw.
	''' </summary>
	Private Sub StationToolTip_Popup(ByVal sender As Object, ByVal e As System.Windows.Forms.PopupEventArgs)
		ui_draw.SignToolTip_Popup(sender, e)
	End Sub
	Private Sub StationToolTip_Draw(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawToolTipEventArgs)
		ui_draw.SignToolTip_Draw(sender, e)
	End Sub
#End Region
End Class
