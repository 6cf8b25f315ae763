' A popup list window that draws caller-supplied items, tracks hover over them and reports which
' one was clicked. SetList must come first; ShowDropList then sizes and positions the window and
' shows it without activating it. Painting then redraws every item into an off-screen buffer and
' rebuilds mTrackedItems, the hit regions that the mouse-move and click handlers test. The mouse
' wheel, the top and bottom scroller strips and holdTimer all move mListScrollPosition by one cell
' height, clamped to [0, mListScrollMaximum], and repaint. A click on a hovered item closes the
' list without ListClosed and raises SelectedIndexChanged; leaving the window closes it with
' ListClosed.
Partial Public Class Form_DropList
	Inherits Form

	''' <summary>
	''' One entry of the list: Name is drawn in ForeColor, and Index is reported on selection. Tag,
	''' when not Nothing, replaces the SetList tag in SelectedIndexChanged.
	''' </summary>
	Public Class DropListItem
		Public Name As String
		Public Index As Integer

		Public ForeColor As Color
		Public Tag As Object
	End Class

	Private Class ContentItem
		Public Item As DropListItem
		Public Rect As Rectangle
		Public MouseOver As Boolean
	End Class

	''' <summary>
	''' Combined with SWP_NOACTIVATE in ShowDropList, so SetWindowPos moves and sizes the popup but
	''' leaves its z-order alone.
	''' </summary>
	Const SWP_NOZORDER As Integer = &H4

	Const SWP_NOACTIVATE As Integer = &H10

	''' <summary>
	''' Called with SW_SHOWNA, so the popup appears without taking focus from the caller's window.
	''' </summary>
	Private Declare Function ShowWindow Lib "user32" (ByVal hwnd As Integer, ByVal nCmdShow As Integer) As Boolean

	Private Declare Function SetWindowPos Lib "user32" (ByVal hwnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Long

	''' <summary>
	''' Holds the DropListItem entries to draw; Painting iterates it and SetListHeight sizes the
	''' window from its Count.
	''' </summary>
	Private mList As New Collection

	''' <summary>
	''' Hit regions for the items visible in the last Painting pass only; scrolled-out items have no
	''' entry, so they cannot be hovered or clicked.
	''' </summary>
	Private mTrackedItems As New Collection


	'*********************************************************************************
	'* Name: SetList
	'* Type: SUB
	'*
	'*
	'*
	'*
	'*********************************************************************************
	Public Sub SetList(list As Collection, selectedIndex As Integer, tag As Object)
		' Keeps the caller's Collection reference, so later changes to it appear at the next
		' repaint. ShowDropList reads its Count, so this must run first.
		mList = list
		mSelectedIndex = selectedIndex
		mTag = tag
		If mList Is Nothing Then
		Else
			mSelectedIndex = selectedIndex
		End If

	End Sub


	'*********************************************************************************
	'* Name: ShowDropList
	'* Type: SUB
	'*
	'*
	'*
	'*
	'*********************************************************************************
	Public Sub ShowDropList(minListWidth As Integer, x As Integer, y As Integer)
		Me.Font = uiF_NORMAL

		' Must run before SetWindowPos, which uses mDropHeight. With a null or empty list,
		' mDropHeight keeps its previous value.
		SetListHeight(y)

		mDropWidth = minListWidth

		If mDropWidth < minListWidth - 1 Then mDropWidth = minListWidth - 1

		' Only the right edge of the primary screen is checked. Example: working width 1920, width
		' 300, x 1800 gives x = 1620.
		If x + mDropWidth > Screen.PrimaryScreen.WorkingArea.Width() Then
			x = Screen.PrimaryScreen.WorkingArea.Width() - mDropWidth
		End If

		Dim hwnd As Integer
		hwnd = Me.Handle
		SetWindowPos(Me.Handle, 0, x, y, mDropWidth, mDropHeight, SWP_NOACTIVATE Or SWP_NOZORDER)
		ShowWindow(hwnd, SW_SHOWNA)

		' Forces a Paint, so Painting builds mTrackedItems before the synthetic mouse move below
		' tests them.
		Me.Refresh()

		'* point to the first item in list
		Cursor.Position = New System.Drawing.Point(x + 10, Me.Top + 10)
		' The cursor is placed 10 px into the window and the move handler is called directly, so
		' the first item is highlighted at once without waiting for a real mouse event.
		Dim clientPos As System.Drawing.Point = Me.PointToClient(Cursor.Position)
		Dim args As New MouseEventArgs(Nothing, Nothing, clientPos.X, clientPos.Y, Nothing)
		Me_MouseMove(Me, args)

	End Sub

	'*********************************************************************************
	'* Name: CloseList
	'* Type: SUB
	'*
	'*
	'*
	'*
	'*********************************************************************************
	Public Sub CloseList(Optional RaiseCloseEvent As Boolean = True)

		'* focuses will be in correct state
		Me.Hide()

		' Selection calls this with False, so the caller gets only SelectedIndexChanged and not
		' ListClosed as well.
		If RaiseCloseEvent Then
			RaiseEvent ListClosed()
		End If

	End Sub

	'*********************************************************************************
	'* Name: Me_HandleDestroyed
	'* Type: SUB
	'*
	'*
	'*
	'*
	'*********************************************************************************
	Private Sub Me_HandleDestroyed(sender As Object, e As EventArgs) Handles Me.HandleDestroyed
		' Destroying the handle closes the list and raises ListClosed.
		CloseList()
	End Sub

	'*********************************************************************************
	'* Name: Me_Paint
	'* Type: SUB
	'*
	'*
	'*
	'*
	'*********************************************************************************
	Private Sub Me_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
		Painting()
	End Sub

	'*********************************************************************************
	'* Name: Me_MouseMove
	'* Type: SUB
	'*
	'*
	'*
	'*
	'*********************************************************************************
	Private Sub Me_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
		' mEventEnabled is cleared only while UpdateScroll runs. This handler draws straight onto
		' the window instead of invalidating, so highlights are painted over the buffered output.
		If mEventEnabled And (mTrackedItems Is Nothing) = False Then
			Dim g As Graphics = Me.CreateGraphics()

			' The scroller strips overlap the first and last visible items, so a pointer over a
			' scroller must not highlight the item beneath it.
			Dim noFocus As Boolean = False
			If (mScrollerTop Is Nothing) = False Then
				If mScrollerTop.DrawRect.Contains(e.X, e.Y) Then noFocus = True
			End If

			If (mScrollerBottom Is Nothing) = False Then
				If mScrollerBottom.DrawRect.Contains(e.X, e.Y) Then noFocus = True
			End If

			' Only changes of state redraw an item: it is highlighted when the pointer enters and
			' drawn normal when it leaves. A tooltip is shown one row below the pointer for 3000
			' ms.
			For Each i As uiTRACKED_ITEM In mTrackedItems
				If i.TrackRect.Contains(e.X, e.Y) And noFocus = False Then
					If i.Focused = False Then
						Select Case i.Style
							Case uiSTYLES_TRACKED_ITEM.Text
								uiDRAW_Text(i.Tag.Name, g, i.DrawRect, i.Tag.ForeColor, BackColor, uiF_NORMAL, uiSF_LEFT, False, True)
								i.Focused = True
						End Select

						If i.ToolTip Is Nothing = False Then
							i.ToolTip.Show(i.Tip, Me, e.X, e.Y + i.TrackRect.Height, 3000)
						End If
					End If
				Else
					If i.Focused Then
						Select Case i.Style
							Case uiSTYLES_TRACKED_ITEM.Text
								uiDRAW_Text(i.Tag.Name, g, i.DrawRect, i.Tag.ForeColor, BackColor, uiF_NORMAL, uiSF_LEFT, False, False)
								If i.ToolTip Is Nothing = False Then
									i.ToolTip.Hide(Me)
								End If
						End Select
						i.Focused = False
					End If
				End If
			Next

			If (mScrollerTop Is Nothing) = False Then

				' The hover zone is one cell height tall from the scroller's top. The highlight
				' flag passed along is whether the pointer is inside DrawRect itself.
				Dim r As Rectangle = uiGetRectangle(mScrollerTop.DrawRect.Left, mScrollerTop.DrawRect.Top, mScrollerTop.DrawRect.Width, uiSIZE_CELL_HEIGHT)
				If r.Contains(e.X, e.Y) Then
					UIDraw_DropListScroller(uiSTYLES_TRACKED_ITEM.DropListScrollerTop, g, mScrollerTop.DrawRect, mScrollerTop.DrawRect.Contains(e.X, e.Y))
				End If
			End If

			If (mScrollerBottom Is Nothing) = False Then

				If e.Button = Windows.Forms.MouseButtons.Right AndAlso Debugger.IsAttached Then
					Debugger.Break()
				End If

				' For the bottom scroller the one-cell zone is anchored to the bottom edge of its
				' DrawRect.
				Dim r As Rectangle = uiGetRectangle(mScrollerBottom.DrawRect.Left, mScrollerBottom.DrawRect.Top + mScrollerBottom.DrawRect.Height - uiSIZE_CELL_HEIGHT, mScrollerBottom.DrawRect.Width, uiSIZE_CELL_HEIGHT)
				If r.Contains(e.X, e.Y) Then
					UIDraw_DropListScroller(uiSTYLES_TRACKED_ITEM.DropListScrollerBottom, g, mScrollerBottom.DrawRect, mScrollerBottom.DrawRect.Contains(e.X, e.Y))

				End If
			End If


			' The border is redrawn last so that item text drawn above cannot cover the 1 px
			' frame.
			Dim p As New Pen(SystemColors.HotTrack, 1)
			Dim rect As New Rectangle(0, 0, Me.Width - 1, Me.Height - 1)
			g.DrawRectangle(p, rect)
			p.Dispose()

			g.Dispose()
		End If
	End Sub

	'*********************************************************************************
	'* Name: Me_MouseLeave
	'* Type: SUB
	'*
	'*
	'*
	'*
	'*********************************************************************************
	Private Sub Me_MouseLeave(sender As Object, e As EventArgs) Handles Me.MouseLeave
		' Any exit of the pointer from the window closes the list and raises ListClosed.
		CloseList()
	End Sub

	'*********************************************************************************
	'* Name: Me_MouseClick
	'* Type: SUB
	'*
	'*
	'*
	'*
	'*********************************************************************************
	Private Sub Me_MouseClick(sender As Object, e As MouseEventArgs) Handles Me.MouseClick

		If mEventEnabled And (mTrackedItems Is Nothing) = False Then
			For Each i As uiTRACKED_ITEM In mTrackedItems
				' An item must already be Focused by a prior mouse move, so a click that arrives
				' without one does nothing.
				If i.TrackRect.Contains(e.X, e.Y) And i.Focused Then

					If i.ToolTip Is Nothing = False Then
						i.ToolTip.Hide(Me)
					End If

					Select Case i.Style
						Case uiSTYLES_TRACKED_ITEM.Text
							' The window is hidden before the event is raised. The item's own Tag
							' takes precedence over the tag given to SetList.
							CloseList(False)
							If i.Tag.Tag Is Nothing Then
								RaiseEvent SelectedIndexChanged(mTag, CType(i.Tag.Index, Integer))
							Else
								RaiseEvent SelectedIndexChanged(i.Tag.Tag, CType(i.Tag.Index, Integer))
							End If
					End Select
				End If
			Next
		End If

	End Sub

	'*********************************************************************************
	'* Name: Me_MouseWheel
	'* Type: SUB
	'*
	'*
	'*
	'*
	'*********************************************************************************
	Private Sub Me_MouseWheel(sender As Object, e As MouseEventArgs) Handles Me.MouseWheel
		' Each wheel event moves exactly one cell, whatever the size of Delta. Example: cell 20,
		' position 30, maximum 40, scrolling down gives 50, which is clamped to 40.
		If mEventEnabled = False Then Exit Sub

		Dim position As Long = mListScrollPosition
		If e.Delta < 0 Then
			position += uiSIZE_CELL_HEIGHT
		ElseIf e.Delta > 0 Then
			position -= uiSIZE_CELL_HEIGHT
		End If

		If position < 0 Then position = 0
		If position > mListScrollMaximum Then position = mListScrollMaximum

		mListScrollPosition = CType(position, Integer)

		Painting()

		' Painting rebuilt the tracked items and shifted them under the pointer, so hover is
		' checked again.
		Me_MouseMove(sender, e)
	End Sub

	'*********************************************************************************
	'* Name: SetListHeight
	'* Type: SUB
	'*
	'*
	'*
	'*
	'*********************************************************************************
	Private Sub SetListHeight(top As Integer)
		If mList Is Nothing Then Exit Sub
		If mList.Count = 0 Then Exit Sub

		' The +2 leaves room for the 1 px border on top and bottom. Example: 8 items of 20 px give
		' 162; if only 120 px remain below top, the height is 120, then mDropMaxHeight caps it
		' further.
		Dim height As Integer = mList.Count * uiSIZE_CELL_HEIGHT + 2
		Dim available As Integer = Screen.PrimaryScreen.WorkingArea.Height() - top

		If height > available Then height = available
		If height > mDropMaxHeight Then height = mDropMaxHeight

		mDropHeight = height

	End Sub

	'*********************************************************************************
	'* Name: Painting
	'* Type: SUB
	'*
	'*
	'*
	'*
	'*********************************************************************************
	Private Sub Painting()

		' Starting at minus the scroll offset puts scrolled-past items above the top edge. dx = 1
		' skips the left border.
		Dim dy As Integer = 0 - mListScrollPosition
		Dim dx As Integer = 1

		' Old tooltips are disposed and the hit list is emptied, so it reflects only this pass.
		InitTrackedItems()

		Dim myG2 As BufferedGraphics
		Dim myG As Graphics
		Dim target As Graphics = Nothing

		' If the buffer cannot be allocated, the repaint is skipped silently.
		Try
			target = Me.CreateGraphics
			myG2 = BufferedGraphicsManager.Current.Allocate(target, Me.DisplayRectangle)
			myG = myG2.Graphics
		Catch ex As Exception
			If target IsNot Nothing Then target.Dispose()
			Exit Sub
		End Try


		myG.Clear(Me.BackColor)

		For Each item As DropListItem In Me.mList
			Paint_ListItem(myG, dx, dy, item)
		Next

		' dy now equals the content height minus the scroll offset, which is the bottom of the
		' last item relative to the window. Paint_Scrollers compares it with the inner height.
		mListHeight = dy

		' UpdateScroll clears mEventEnabled before it may call Painting again, so the nested pass
		' skips this block and cannot recurse.
		If mEventEnabled Then
			UpdateScroll(dy)
		End If
		' The scrollers are drawn after the items so they overlay the first and last rows.
		Paint_Scrollers(myG)

		Dim p As New Pen(SystemColors.HotTrack, 1)
		Dim rect As New Rectangle(0, 0, Me.Width - 1, Me.Height - 1)
		myG.DrawRectangle(p, rect)

		myG2.Render(target)
		p.Dispose()

		myG.Dispose()
		myG2.Dispose()
		target.Dispose()
	End Sub

	'*********************************************************************************
	'* Name: Paint_ListItem
	'* Type: SUB
	'*
	'*
	'*
	'*
	'*********************************************************************************
	Private Sub Paint_ListItem(g As Graphics, dx As Integer, ByRef dy As Integer, item As DropListItem)

		Dim uiItem As uiTRACKED_ITEM = Nothing

		' Width 1 is used only for the visibility test; it is widened to the inner width before
		' drawing.
		Dim rect As Rectangle = uiGetRectangle(dx, dy, 1, uiSIZE_CELL_HEIGHT)

		If RectangleF.Intersect(g.VisibleClipBounds(), rect).IsEmpty = False Then
			rect.Width = g.VisibleClipBounds().Width - dx - 1
			uiItem = uiDRAW_Text(item.Name, g, rect, item.ForeColor, BackColor, uiF_NORMAL, uiSF_LEFT, False, False)

			uiItem.Tag = item
			uiItem.TrackRect = uiItem.DrawRect

			' A ToolTip is created only for items that have tip text; InitTrackedItems disposes it
			' at the next repaint.
			If uiItem.Tip.Length <> 0 Then
				uiItem.ToolTip = New ToolTip
			End If

			mTrackedItems.Add(uiItem)
		End If

		' dy is ByRef and advances for every item, visible or not, so the total content height
		' accumulates.
		dy += rect.Height
	End Sub

	'*********************************************************************************
	'* Name: Paint_Scrollers
	'* Type: SUB
	'*
	'*
	'*
	'*
	'*********************************************************************************
	Private Sub Paint_Scrollers(g As Graphics)
		' The top strip is 12 px high at y = 1 and appears only once the list has been scrolled
		' down.
		Dim rect As Rectangle = uiGetRectangle(1, 1, g.VisibleClipBounds().Width - 2, 12)

		If mListScrollPosition > 0 Then
			mScrollerTop = UIDraw_DropListScroller(uiSTYLES_TRACKED_ITEM.DropListScrollerTop, g, rect, False)
		Else
			mScrollerTop = Nothing
		End If

		' Example: a clip height of 162 shows the bottom strip when mListHeight > 160, with its
		' top at 149.
		If mListHeight > g.VisibleClipBounds().Height - 2 Then
			Dim top As Integer = g.VisibleClipBounds().Height - 1 - 12
			rect = uiGetRectangle(1, top, g.VisibleClipBounds().Width - 2, 12)
			mScrollerBottom = UIDraw_DropListScroller(uiSTYLES_TRACKED_ITEM.DropListScrollerBottom, g, rect, False)
		Else
			mScrollerBottom = Nothing
		End If

	End Sub

	'*********************************************************************************
	'* Name: InitTrackedItems
	'* Type: SUB
	'*
	'*
	'*
	'*
	'*********************************************************************************
	Private Sub InitTrackedItems()
		Dim item As uiTRACKED_ITEM

		If mTrackedItems Is Nothing = False Then
			For Each item In mTrackedItems
				If item.ToolTip Is Nothing = False Then
					' A tooltip that is still showing is hidden before disposal, so none stays on
					' screen after the list is redrawn.
					If item.ToolTip.Active Then item.ToolTip.Hide(Me)
					item.ToolTip.Dispose()
				End If
			Next
		Else
			mTrackedItems = New Collection
		End If

		mTrackedItems.Clear()

	End Sub

	'*********************************************************************************
	'* Name: UpdateScroll
	'* Type: SUB
	'*
	'*
	'*
	'*
	'*********************************************************************************
	Protected Sub UpdateScroll(dy As Integer)
		' Example: 10 items of 20 px give a total of 200; a window 102 high leaves 100 visible, so
		' the maximum is 100. A stored position of 120 is then clamped to 100 and repainted.
		Dim visibleHeight As Integer = Me.Height - 2

		Dim totalHeight As Long = dy + mListScrollPosition
		mEventEnabled = False

		If totalHeight > visibleHeight Then
			mListScrollMaximum = totalHeight - visibleHeight
		Else
			mListScrollMaximum = 0
		End If

		If mListScrollPosition > mListScrollMaximum Then
			mListScrollPosition = mListScrollMaximum
			Painting()
		End If
		mEventEnabled = True

	End Sub

	'*********************************************************************************
	'* Name: Form_DropList_MouseDown
	'* Type: SUB
	'*
	'*
	'*
	'*
	'*********************************************************************************
	Private Sub Form_DropList_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
		' A press on a scroller scrolls one cell at once and arms holdTimer with a 400 ms first
		' delay. timerProcces 1 means up and 2 means down.
		If Not mScrollerTop Is Nothing Then
			If mScrollerTop.DrawRect.Contains(e.X, e.Y) Then
				Dim position As Long = mListScrollPosition

				position -= uiSIZE_CELL_HEIGHT
				If position < 0 Then position = 0
				If position > mListScrollMaximum Then position = mListScrollMaximum
				mListScrollPosition = CType(position, Integer)

				Painting()
				Me_MouseMove(sender, e)

				'initial Hold
				timerProcces = 1
				holdTimer.Interval = 400
				holdTimer.Start()

			End If
		End If
		If Not mScrollerBottom Is Nothing Then
			If mScrollerBottom.DrawRect.Contains(e.X, e.Y) Then
				Dim position As Long = mListScrollPosition

				position += uiSIZE_CELL_HEIGHT
				If position < 0 Then position = 0
				If position > mListScrollMaximum Then position = mListScrollMaximum
				mListScrollPosition = CType(position, Integer)

				Painting()
				Me_MouseMove(sender, e)

				'initial Hold
				timerProcces = 2
				holdTimer.Interval = 400
				holdTimer.Start()
			End If
		End If
	End Sub


	'*********************************************************************************
	'* Name: Form_DropList_MouseUp
	'* Type: SUB
	'*
	'*
	'*
	'*
	'*********************************************************************************
	Private Sub Form_DropList_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
		'Stop Hold
		holdTimer.Stop()
		' Releasing the button stops the repeat; timerProcces 0 marks that no hold is active.
		timerProcces = 0
	End Sub

	'*********************************************************************************
	'* Name: holdTimer_Tick
	'* Type: SUB
	'*
	'*
	'*
	'*
	'*********************************************************************************
	Private Sub holdTimer_Tick(sender As Object, e As EventArgs) Handles holdTimer.Tick
		' Any value other than 1 scrolls down; the timer is only started with 1 or 2.
		If timerProcces = 1 Then
			Dim position As Long = mListScrollPosition

			position -= uiSIZE_CELL_HEIGHT
			If position < 0 Then position = 0
			If position > mListScrollMaximum Then position = mListScrollMaximum
			mListScrollPosition = CType(position, Integer)

			Painting()
		Else
			Dim position As Long = mListScrollPosition

			position += uiSIZE_CELL_HEIGHT
			If position < 0 Then position = 0
			If position > mListScrollMaximum Then position = mListScrollMaximum
			mListScrollPosition = CType(position, Integer)

			Painting()
		End If

		' After the first 400 ms tick the interval drops to 100 ms, so holding a scroller repeats
		' faster.
		holdTimer.Interval = 100
	End Sub

End Class
