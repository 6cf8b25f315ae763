Imports System.ComponentModel

''' <summary>
''' Shows a borderless list window beside a caller-chosen point without taking focus, paints the
''' items from a caller-supplied Collection of DropListItem, and reports the clicked item through
''' SelectedIndexChanged. SetList must be called before ShowDropList, which sizes and places the
''' window from the list length and screen space. Painting redraws everything into a buffer and
''' rebuilds mTrackedItems, the per-paint list of visible item rectangles that the mouse handlers
''' test against. A shared pixel offset, mListScrollPosition, is changed by the wheel, by the arrow
''' strips and by a hold-repeat timer, and every change is followed by a repaint. Leaving the window
''' with the pointer hides it and raises ListClosed.
''' </summary>
Public Class Form_DropList
    ''' <summary>
    ''' Win32 values: SW_SHOWNA shows the window without activating it, and the SWP flags keep the
    ''' current z-order and skip activation, so the list can appear without taking focus from its
    ''' owner.
    ''' </summary>
    Private Const SW_SHOWNA = 8
    Private Const SWP_NOZORDER = &H4
    Private Const SWP_NOACTIVATE = &H10
    Private Declare Function ShowWindow Lib "user32" (ByVal hwnd As Integer, ByVal nCmdShow As Integer) As Boolean
    Private Declare Function SetWindowPos Lib "user32" (ByVal hwnd As IntPtr, ByVal hWndInsertAfter As IntPtr,
                                                        ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer,
                                                        ByVal wFlags As Integer) As Long


    ''' <summary>
    ''' One row of the list: Name is drawn in ForeColor, Index is what SelectedIndexChanged reports,
    ''' and a non-Nothing Tag replaces the SetList tag in that event; an xml_node Tag also drives
    ''' the compatibility marks and the right-hand value.
    ''' </summary>
    Public Class DropListItem
        Public Name As String
        Public Index As Integer
        Public ForeColor As Color
        Public Tag As Object
    End Class

    ''' <summary>
    ''' Holds one item with its rectangle and hover flag.
    ''' </summary>
    Private Class ContentItem
        Public Item As DropListItem = Nothing
        Public Rect As Rectangle
        Public MouseOver As Boolean
    End Class

    ''' <summary>
    ''' Must hold only DropListItem objects, because Painting enumerates it as that type.
    ''' </summary>
    Private mList As Collection = New Collection
    ''' <summary>
    ''' Pixel offset of the list's top edge above the window; it is kept between 0 and
    ''' mListScrollMaximum.
    ''' </summary>
    Private mListScrollPosition As Integer = 0
    ''' <summary>
    ''' Largest allowed scroll offset, which is the content height minus the inner window height, or
    ''' 0 when everything fits.
    ''' </summary>
    Private mListScrollMaximum As Integer = 0
    Private mScrollerTop As uiTRACKED_ITEM
    Private mScrollerBottom As uiTRACKED_ITEM
    ''' <summary>
    ''' Bottom of the last item relative to the window after the scroll offset is applied;
    ''' Paint_Scrollers compares it with the visible height.
    ''' </summary>
    Private mListHeight As Long = 0
    Private mSelectedIndex As Integer = 0
    Private mTag As Object = Nothing
    Private mDropWidth As Integer = Me.Width
    ''' <summary>
    ''' Ten rows plus one pixel of border at the top and one at the bottom.
    ''' </summary>
    Private mDropMaxHeight As Integer = uiSIZE_CELL_HEIGHT * 10 + 2
    Private mDropHeight As Integer = uiSIZE_CELL_HEIGHT
    ''' <summary>
    ''' Rebuilt on every Painting with only the rows that were actually drawn; the mouse handlers
    ''' hit-test against this collection.
    ''' </summary>
    Private mTrackedItems As Collection = New Collection
    ''' <summary>
    ''' Cleared while UpdateScroll runs, so that its nested Painting skips UpdateScroll and the
    ''' mouse handlers ignore input in the meantime.
    ''' </summary>
    Private mEventEnabled As Boolean = True
    ''' <summary>
    ''' Key looked up on each item's xml_node Tag to get the numeric value shown on the right of the
    ''' row.
    ''' </summary>
    Private mItemParams As String = Nothing
    ''' <summary>
    ''' Text key passed to Languages.GetText for the unit suffix that follows the value.
    ''' </summary>
    Private mItemParamsUnits As String = Nothing
    ''' <summary>
    ''' Repeats scrolling while an arrow strip is held down; it runs only between MouseDown on an
    ''' arrow and MouseUp.
    ''' </summary>
    Private WithEvents holdTimer As New Timer
    ''' <summary>
    ''' Hold direction: 0 is idle, 1 scrolls up and 2 scrolls down.
    ''' </summary>
    Private timerProcces As Integer = 0

    ''' <summary>
    ''' Only stores its arguments; nothing is drawn until ShowDropList or a paint runs, so the call
    ''' must come first.
    ''' </summary>
    Public Sub SetList(ByVal list As Collection, ByVal selectedIndex As Integer, ByVal tag As Object,
                       Optional ByVal itemParams As String = Nothing, Optional ByVal itemParamsUnits As String = Nothing)
        mList = list
        mSelectedIndex = selectedIndex
        mTag = tag
        mItemParams = itemParams
        mItemParamsUnits = itemParamsUnits

        If mList Is Nothing = False Then
            mSelectedIndex = selectedIndex
        End If
    End Sub

    ''' <summary>
    ''' Sets the height first because it depends on y, then places and shows the window at the width
    ''' the caller asked for.
    ''' </summary>
    Public Sub ShowDropList(ByVal minListWidth As Integer, ByVal x As Integer, ByVal y As Integer)
        Me.Font = uiF_NORMAL
        Me.SetListHeight(y)

        mDropWidth = minListWidth

        If mDropWidth < minListWidth - 1 Then mDropWidth = minListWidth - 1

        ' Pulls the window left so its right edge stays inside the primary screen's working area.
        If x + mDropWidth > Screen.PrimaryScreen.WorkingArea.Width Then x = Screen.PrimaryScreen.WorkingArea.Width - mDropWidth

        Dim windowHandle As Integer = CInt(Me.Handle)
        ' Moves and resizes the window in one call, and ShowWindow then makes it visible without
        ' activation, so the owner control keeps keyboard focus.
        Try
            SetWindowPos(Me.Handle, New IntPtr(0), x, y, mDropWidth, mDropHeight, SWP_NOACTIVATE Or SWP_NOZORDER)
            ShowWindow(windowHandle, SW_SHOWNA)
        Catch ex As TypeLoadException
            ' Without user32 (Mono on Linux) the form places and shows itself.
            Me.Show()
            Me.Location = New Point(x, y)
            Me.ClientSize = New Size(mDropWidth, mDropHeight)
        End Try
        Me.Refresh()

        Dim itemHeight As Integer = Me.Font.GetHeight + 4

        ' Puts the pointer inside the list, so that a later MouseLeave, which closes the list,
        ' happens only after the pointer has been over it.
        Cursor.Position = New Point(x + 10, Me.Top + 10)
        Dim e As MouseEventArgs

        ' Runs the hover pass once with the new pointer position, so the arrows and border are
        ' drawn before the user moves the mouse.
        Dim clientPos As Point = Me.PointToClient(Cursor.Position)
        e = New MouseEventArgs(MouseButtons.None, 0, clientPos.X, clientPos.Y, 0)
        Me_MouseMove(Me, e)
    End Sub

    Public Event SelectedIndexChanged(ByVal Tag As Object, ByVal selectedIndex As Integer)
    Public Event ListClosed()

    ''' <summary>
    ''' Hides the window without disposing it, so the same form can be filled and shown again.
    ''' Passing False suppresses ListClosed, which a selection click does because it reports through
    ''' SelectedIndexChanged instead.
    ''' </summary>
    Public Sub CloseList(Optional ByVal RaiseCloseEvent As Boolean = True)
        Me.Hide()
        If RaiseCloseEvent Then RaiseEvent ListClosed()
    End Sub

    ''' <summary>
    ''' Raises ListClosed also when the window handle goes away, so the owner learns that the list
    ''' is gone.
    ''' </summary>
    Private Sub Me_HandleDestroyed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.HandleDestroyed
        CloseList()
    End Sub

    Private Sub Me_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Me.Painting()
    End Sub

    ''' <summary>
    ''' Draws hover feedback straight onto the screen without a full repaint: only items whose hover
    ''' state changed are redrawn, then the arrow strips, then the border, which these direct draws
    ''' can paint over.
    ''' </summary>
    Private Sub Me_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        '   Disabled if event has been disabled or the tracked items collection hasn't been initialised.
        If mEventEnabled And mTrackedItems Is Nothing = False Then
            Dim mGraphics As Graphics = Me.CreateGraphics()
            ' True while the pointer is over either arrow strip, so the item under the strip is
            ' not highlighted at the same time.
            Dim scroller_pass As Boolean = False

            '   Check if the cursor has passed over a dropdown list scroller.
            If mScrollerTop Is Nothing = False AndAlso mScrollerTop.DrawRect.Contains(e.X, e.Y) Then scroller_pass = True
            If mScrollerBottom Is Nothing = False AndAlso mScrollerBottom.DrawRect.Contains(e.X, e.Y) Then scroller_pass = True

            Dim arg As uiTRACKED_ITEM
            '   Loop through each tracked item and determine if the cursor is over it.
            For Each arg In mTrackedItems
                ' The item's Focused flag records that it is drawn highlighted, so each item is
                ' redrawn only when the pointer enters or leaves it.
                If arg.TrackRect.Contains(e.X, e.Y) And Not scroller_pass Then
                    '   The tracking rectangle is within the cursor location.
                    If Not arg.Focused Then
                        '   The tracked item was not previously focused.

                        Select Case arg.Style
                            Case uiSTYLES_TRACKED_ITEM.Text
                                uiDRAW_Text(arg.Tag.Name, mGraphics, arg.DrawRect, arg.Tag.ForeColor, BackColor, uiF_NORMAL, uiSF_LEFT, False, True)
                                arg.Focused = True
                        End Select

                        If Not arg.ToolTip Is Nothing Then
                            arg.ToolTip.Show(arg.Tip, Me, e.X, e.Y + arg.TrackRect.Height, 3000)
                        End If

                    End If

                Else
                    '   The tracking rectangle is NOT within the cursor location.
                    If arg.Focused Then
                        '   The tracked item was previously focused.

                        Select Case arg.Style
                            Case uiSTYLES_TRACKED_ITEM.Text
                                uiDRAW_Text(arg.Tag.Name, mGraphics, arg.DrawRect, arg.Tag.ForeColor, BackColor, uiF_NORMAL, uiSF_LEFT, False, False)

                                If Not arg.ToolTip Is Nothing Then arg.ToolTip.Hide(Me)
                        End Select

                        arg.Focused = False
                    End If
                End If
            Next

            If mScrollerTop Is Nothing = False Then
                ' Band one cell high starting at the top of the up-arrow strip; the arrow is
                ' redrawn only while the pointer is inside this band.
                Dim rect11 As Rectangle = uiGetRectangle(mScrollerTop.DrawRect.Left, mScrollerTop.DrawRect.Top, mScrollerTop.DrawRect.Width, uiSIZE_CELL_HEIGHT)

                If rect11.Contains(e.X, e.Y) Then
                    '   Over the scroll up arrow.
                    Call UIDraw_DropListScroller(uiSTYLES_TRACKED_ITEM.DropListScrollerTop, mGraphics, mScrollerTop.DrawRect, mScrollerTop.DrawRect.Contains(e.X, e.Y))
                End If
            End If

            If mScrollerBottom Is Nothing = False Then
                ' Same band for the down arrow, measured upward from the bottom edge of its strip.
                Dim rect11 As Rectangle = uiGetRectangle(mScrollerBottom.DrawRect.Left, mScrollerBottom.DrawRect.Top + mScrollerBottom.DrawRect.Height - uiSIZE_CELL_HEIGHT, mScrollerBottom.DrawRect.Width, uiSIZE_CELL_HEIGHT)

                If rect11.Contains(e.X, e.Y) Then
                    '   Over the scroll down arrow.
                    Call UIDraw_DropListScroller(uiSTYLES_TRACKED_ITEM.DropListScrollerBottom, mGraphics, mScrollerBottom.DrawRect, mScrollerBottom.DrawRect.Contains(e.X, e.Y))
                End If
            End If

            ' The border is drawn again because the row and arrow draws above can cover the
            ' one-pixel frame.
            Dim Pen As New Pen(SystemColors.HotTrack, 1)
            Dim rect As New Rectangle(0, 0, Me.Width - 1, Me.Height - 1)
            mGraphics.DrawRectangle(Pen, rect)
            Pen.Dispose()
            mGraphics.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Any exit of the pointer closes the list and raises ListClosed.
    ''' </summary>
    Private Sub Me_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles Me.MouseLeave
        CloseList()
    End Sub

    ''' <summary>
    ''' Selects only an item that the hover pass has already marked Focused, so a click that arrives
    ''' without a prior MouseMove over that row does nothing.
    ''' </summary>
    Private Sub Me_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseClick
        ' Disabled if event has been disabled or the tracked items collection hasn't been initialised.
        If mEventEnabled And mTrackedItems Is Nothing = False Then

            Dim arg As uiTRACKED_ITEM
            '   Loop through each tracked item and determine if the cursor is over it.
            For Each arg In mTrackedItems
                If arg.TrackRect.Contains(e.X, e.Y) And arg.Focused Then
                    '   The tracking rectangle is within the cursor location and was already tracked.

                    If Not arg.ToolTip Is Nothing And Not Me.Container Is Nothing Then arg.ToolTip.Hide(Me.Container)

                    ' For a row the list is hidden first, without ListClosed, and then the
                    ' selection is reported.
                    Select Case arg.Style
                        Case uiSTYLES_TRACKED_ITEM.Text
                            '   A dropdown list item was clicked.
                            CloseList(False)

                            ' An item without its own Tag reports the tag given to SetList; one
                            ' with a Tag reports that Tag instead, together with the item's Index
                            ' rather than its position in the list.
                            If arg.Tag.Tag Is Nothing Then
                                RaiseEvent SelectedIndexChanged(mTag, arg.Tag.Index)
                            Else
                                RaiseEvent SelectedIndexChanged(arg.Tag.Tag, arg.Tag.Index)
                            End If
                    End Select
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each wheel event moves exactly one cell height, whatever the size of Delta.
    ''' </summary>
    Private Sub Me_MouseWheel(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseWheel
        If mEventEnabled Then
            Dim ni As Long = mListScrollPosition

            If e.Delta < 0 Then
                '   Mouse wheel downwards.
                ni = mListScrollPosition + uiSIZE_CELL_HEIGHT
            ElseIf e.Delta > 0 Then
                '   Mouse wheel upwards.
                ni = mListScrollPosition - uiSIZE_CELL_HEIGHT
            End If

            ' Keeps the offset between 0 and the maximum, e.g. with a maximum of 300 and an offset
            ' of 290, one downward notch stops at 300.
            If ni < 0 Then ni = 0
            If ni > mListScrollMaximum Then ni = mListScrollMaximum

            mListScrollPosition = ni
            Me.Painting()
            ' The rows have moved under a pointer that stayed still, so the hover pass runs again
            ' to highlight the row now under it.
            Me_MouseMove(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Leaves the current height unchanged for a list that is Nothing or empty.
    ''' </summary>
    Private Sub SetListHeight(ByVal top As Integer)
        If mList Is Nothing Then Exit Sub
        If mList.Count = 0 Then Exit Sub

        ' Example with a cell height of 20: 25 items give 502; with top 900 and a working-area
        ' height of 1040 only 140 fits below, so the height becomes 140 and the 202 cap is not
        ' needed.
        Dim l As Integer = mList.Count * uiSIZE_CELL_HEIGHT + 2
        Dim top_height As Integer = Screen.PrimaryScreen.WorkingArea.Height - top

        If l > top_height Then l = top_height
        If l > mDropMaxHeight Then l = mDropMaxHeight

        mDropHeight = l
    End Sub

    ''' <summary>
    ''' Full redraw: it clears the tracked items, draws every row into an off-screen buffer while
    ''' advancing dy, then records the end position, updates the scroll limits, draws the arrows and
    ''' border, and copies the buffer to the window in one step to avoid flicker.
    ''' </summary>
    Private Sub Painting()
        '   This is the main subroutine for paint the dropdown list.
        Dim dy As Integer = 0 - mListScrollPosition
        ' One-pixel left inset that keeps rows clear of the border.
        Dim dx = 1

        '   Clear any existing tracked items.
        Call InitTrackedItems()

        Dim bGraphics As BufferedGraphics
        Dim g As Graphics
        Dim targetGraphics As Graphics = Nothing

        ' If the buffer cannot be allocated, nothing is drawn and the tracked items stay empty, so
        ' clicks do nothing until the next successful paint.
        Try
            '   From this point we are in an error capture zone.
            targetGraphics = Me.CreateGraphics()
            bGraphics = BufferedGraphicsManager.Current.Allocate(targetGraphics, Me.DisplayRectangle)
            g = bGraphics.Graphics
        Catch ex As Exception
            '   If an error occurs, then just exit.
            If targetGraphics Is Nothing = False Then targetGraphics.Dispose()
            Exit Sub
        End Try

        g.Clear(BackColor)

        Dim item As DropListItem

        '   Main drawing loop.
        For Each item In mList
            ' Each call advances dy by one row height, so after the loop dy is the content height
            ' minus the scroll offset.
            Paint_ListItem(g, dx, dy, item)
        Next

        '   Store the height of the active doplist.
        mListHeight = dy

        '   Update the drop list scroll bars.
        If mEventEnabled Then UpdateScroll(dy)

        '   Draw the scrollers.
        Me.Paint_Scrollers(g)

        ' The frame is drawn last so that rows and arrows never cover it.
        Dim Pen As New Pen(SystemColors.HotTrack, 1)
        Dim rect As New Rectangle(0, 0, Me.Width - 1, Me.Height - 1)
        g.DrawRectangle(Pen, rect)

        bGraphics.Render()

        Pen.Dispose()
        g.Dispose()
        bGraphics.Dispose()
        targetGraphics.Dispose()
    End Sub

    ''' <summary>
    ''' Draws one row at dy and always advances dy, even for a row outside the visible area, so
    ''' off-screen rows still count toward the height used for scrolling. Only visible rows are
    ''' drawn and tracked.
    ''' </summary>
    Private Sub Paint_ListItem(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal item As DropListItem)
        '   Local variables.
        '   ----------------
        Dim TrackedItem As uiTRACKED_ITEM = Nothing
        Dim StartXPos As Integer = 0 ' hpos

        Dim xnode As xml_node = Nothing

        '   Ensure that the current item isn't above the top of the visibile palette.
        '   -----------------------------------------------------------------------
        Dim DrawRect As Rectangle = uiGetRectangle(dx, dy, 1, uiSIZE_CELL_HEIGHT)

        ' The test rectangle is only one pixel wide, so only the row's vertical position decides
        ' whether it is visible.
        If RectangleF.Intersect(g.VisibleClipBounds, DrawRect).IsEmpty = False Then
            '   Part of the drop list item is visible, so we can continue.


            '   If a ship class item then write the compitibility strings.

            If item.Tag Is Nothing = False AndAlso TypeOf item.Tag Is xml_node Then
                ' Compatibility marks are drawn only for xml_node tags whose "class" names a
                ' weapon, turret, launcher or missile.
                Dim item_class As String = item.Tag("class")

                If item_class Is Nothing = False Then

                    If item_class.Contains("weapon") Or item_class.Contains("turret") Or item_class.Contains("launcher") Or item_class.Contains("missile") Then

                        xnode = item.Tag
                        StartXPos = 20

                        Dim con_tags As String = Nothing

                        ' The tag string comes from "con_tags" with dots turned into spaces when
                        ' "connection" is a node, or from "connection" itself when it is a string.
                        If TypeOf xnode("connection") Is xml_node Then
                            If con_tags Is Nothing Then con_tags = Replace(xnode("con_tags"), ".", " ")
                        ElseIf TypeOf xnode("connection") Is String Then

                            con_tags = xnode("connection")
                        End If

                        ' The name moves right to make room for the marks: 20 pixels for the first
                        ' and 15 for each further one, e.g. three marks start the name at 50.
                        StartXPos += (uiDRAW_Military_Compatibility(g, dx + 5, dy, con_tags, xnode("properties.identification.makerrace"), False, True, False).Count - 1) * 15
                    End If
                End If
            End If


            '   Now the extra arguement text can be printed to the viewing pane.

            Dim tag_node As xml_node = Nothing
            Dim mod_width As Integer = 0

            If TypeOf item.Tag Is xml_node Then tag_node = item.Tag

            ' The value column appears only when an xml_node Tag exists, the key is set, and the
            ' node has a value for that key, which must convert to Integer.
            If tag_node Is Nothing = False And mItemParams Is Nothing = False AndAlso tag_node(mItemParams) Is Nothing = False Then

                ' The pattern groups digits in threes with spaces, e.g. 1234567 becomes "1 234
                ' 567"; the trim removes the leading blanks left by short numbers.
                Dim msg As String = Format(CInt(tag_node(mItemParams)), "### ### ##0").Trim

                If mItemParamsUnits Is Nothing = False Then msg &= " " & Languages.GetText(mItemParamsUnits).Trim

                '   Need to print the value followed by the unit display.
                mod_width = g.MeasureString(msg, uiF_NORMAL).Width + 1

                ' Right-aligns the value so that it ends one pixel inside the right border.
                DrawRect.X = Me.Width - dx - 1 - mod_width
                DrawRect.Width = Me.Width

                uiDRAW_Text(msg, g, DrawRect, Color.DarkGreen, Me.BackColor, uiF_NORMAL, uiSF_LEFT, False, False)
            End If


            '   Print the drop list item name.
            DrawRect.X = dx + StartXPos
            ' The name's width is reduced by the mark offset and the value width, so the name is
            ' clipped before it reaches the value text.
            DrawRect.Width = Me.Width - dx - 1 - StartXPos - mod_width

            TrackedItem = uiDRAW_Text(item.Name, g, DrawRect, item.ForeColor, Me.BackColor, uiF_NORMAL, uiSF_LEFT, False, False)
            TrackedItem.Tag = item
            ' The returned draw rectangle also becomes the hit-test rectangle for hover and click.
            TrackedItem.TrackRect = TrackedItem.DrawRect

            '   Add the tooltip (if required in the future).
            If TrackedItem.Tip.Length <> 0 Then TrackedItem.ToolTip = New ToolTip

            ' A row is added only when visible, so the hover and click loops never see off-screen
            ' rows.
            mTrackedItems.Add(TrackedItem)
        End If

        '   Increment the y position by the required amount.
        dy = dy + DrawRect.Height
    End Sub

    ''' <summary>
    ''' Arrow strips are 12 pixels high and sit one pixel inside the border; each field is set to
    ''' Nothing when its arrow is not needed, which also turns off hit-testing for it.
    ''' </summary>
    Private Sub Paint_Scrollers(ByVal g As Graphics)
        '   This subroutine will paint the scrollers and set the ydisplay scroll offset.

        Dim rect_width = g.VisibleClipBounds.Width - 2

        '   Create the scroll up arrow rectangle.
        Dim rect_scroll_up As Rectangle = uiGetRectangle(1, 1, rect_width, 12)

        '   Create the scroll up arrow.
        If mListScrollPosition > 0 Then
            '   The list is scrolled downwards, so draw then top scroller.
            mScrollerTop = UIDraw_DropListScroller(uiSTYLES_TRACKED_ITEM.DropListScrollerTop, g, rect_scroll_up, False)
        Else
            '   The list is not scrolled downwards, so no top scroller required.
            mScrollerTop = Nothing
        End If

        '   Create the scroll down arrow.
        If mListHeight > g.VisibleClipBounds.Height - 2 Then

            ' Places the bottom strip 12 pixels above the bottom border line.
            Dim ny As Integer = g.VisibleClipBounds.Height - 1 - 12

            '   Create the scroll down arrow rectangle.
            Dim rect_scroll_down As Rectangle = uiGetRectangle(1, ny, rect_width, 12)

            '   Create the scroll down arrow.
            mScrollerBottom = UIDraw_DropListScroller(uiSTYLES_TRACKED_ITEM.DropListScrollerBottom, g, rect_scroll_down, False)
        Else
            '   Don't draw the bottom arrow as their are no more items to present.
            mScrollerBottom = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Hides and disposes the tooltip of each old tracked item, then empties the collection so that
    ''' Painting starts with no rows.
    ''' </summary>
    Private Sub InitTrackedItems()
        If mTrackedItems Is Nothing = False Then
            Dim item As uiTRACKED_ITEM
            '   Clear any tool tips on the tracked items and dispose of it before removing the item from the tracked items collection.
            For Each item In mTrackedItems
                If Not item.ToolTip Is Nothing Then
                    If item.ToolTip.Active And Not Me.Container Is Nothing Then item.ToolTip.Hide(Me.Container)
                    item.ToolTip.Dispose()
                End If
            Next
        Else
            '   Create a new tracked items collection if the tracked item collection wan't previously instantiated.
            mTrackedItems = New Collection
        End If

        '   Remove all of the trackeditems along with their tooltips.
        mTrackedItems.Clear()
    End Sub

    ''' <summary>
    ''' Works out the scroll limit from the content height and pulls the offset back when the
    ''' content no longer reaches that far.
    ''' </summary>
    Protected Sub UpdateScroll(ByVal dy As Integer)
        '   Set the vertical scroller.
        Dim ybase As Integer = Me.Height - 2
        ' Adding the offset back to dy gives the full content height, e.g. dy 200 at offset 300
        ' gives 500.
        Dim ylimit As Long = dy + mListScrollPosition

        ' Stops the nested Painting below from calling UpdateScroll again and blocks mouse
        ' handling during the clamp.
        mEventEnabled = False

        ' Example: content 500 in a window 202 high gives an inner height of 200 and a maximum
        ' offset of 300.
        If ylimit > ybase Then
            mListScrollMaximum = ylimit - ybase
        Else
            mListScrollMaximum = 0
        End If

        ' Happens when the content has become shorter or the window taller; the list is repainted
        ' at the new, lower offset.
        If mListScrollPosition > mListScrollMaximum Then
            '   Move the scroll upwards as the form has become larger.
            mListScrollPosition = mListScrollMaximum
            Me.Painting()
        End If

        mEventEnabled = True
    End Sub

    ''' <summary>
    ''' Pressing an arrow strip scrolls one cell at once, then starts the timer with a 400 ms delay
    ''' before repeating.
    ''' </summary>
    Private Sub Form_DropList_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        If mScrollerTop Is Nothing = False AndAlso mScrollerTop.DrawRect.Contains(e.X, e.Y) Then
            '   Scroll upwards.
            Dim ni As Long = mListScrollPosition
            ni = mListScrollPosition - uiSIZE_CELL_HEIGHT

            If ni < 0 Then ni = 0
            If ni > mListScrollMaximum Then ni = mListScrollMaximum

            mListScrollPosition = ni
            Me.Painting()
            Me_MouseMove(sender, e)

            '   Start a timer to handle repeat through mouse down and up.
            timerProcces = 1
            holdTimer.Interval = 400
            holdTimer.Start()
        End If

        ' Both checks run, but the strips do not overlap, so at most one of them applies to a
        ' given press.
        If mScrollerBottom Is Nothing = False AndAlso mScrollerBottom.DrawRect.Contains(e.X, e.Y) Then
            '   Scroll downwards.
            Dim ni As Long = mListScrollPosition
            ni = mListScrollPosition + uiSIZE_CELL_HEIGHT

            If ni < 0 Then ni = 0
            If ni > mListScrollMaximum Then ni = mListScrollMaximum

            mListScrollPosition = ni
            Me.Painting()
            Me_MouseMove(sender, e)

            '   Start a timer to handle repeat through mouse down and up.
            timerProcces = 2
            holdTimer.Interval = 400
            holdTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Releasing the button anywhere in the window ends the repeat.
    ''' </summary>
    Private Sub Form_DropList_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
        holdTimer.Stop()
        timerProcces = 0
    End Sub

    ''' <summary>
    ''' Scrolls one cell per tick in the direction saved at MouseDown; unlike the wheel and
    ''' MouseDown paths, it does not rerun the hover pass.
    ''' </summary>
    Private Sub holdTimer_Tick(sender As Object, e As EventArgs) Handles holdTimer.Tick
        If timerProcces = 1 Then
            '   Scroll upwards.
            Dim ni As Long = mListScrollPosition
            ni = mListScrollPosition - uiSIZE_CELL_HEIGHT

            If ni < 0 Then ni = 0
            If ni > mListScrollMaximum Then ni = mListScrollMaximum

            mListScrollPosition = ni
            Me.Painting()
        Else
            '   Scroll downwards.
            Dim ni As Long = mListScrollPosition
            ni = mListScrollPosition + uiSIZE_CELL_HEIGHT

            If ni < 0 Then ni = 0
            If ni > mListScrollMaximum Then ni = mListScrollMaximum

            mListScrollPosition = ni
            Me.Painting()
        End If

        ' After the first 400 ms tick, repeats come every 100 ms until the button is released.
        holdTimer.Interval = 100
    End Sub
End Class
