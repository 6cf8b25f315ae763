Imports System.Drawing.Drawing2D

''' <summary>
''' Base for list pages. A subclass's Painting override draws the rows and fills mTrackedItems with
''' hit regions. The mouse handlers here walk that collection to redraw hover states straight onto
''' the panel, show tooltips and route clicks. A page adds its own behaviour by overriding the empty
''' hooks (Painting, Filtering, SetDropListItem, DropListSelectChanged, DropList_Activate,
''' GroupColumnClicked, GroupButtonClicked and others), and the host listens to the four public
''' events. The handlers take Container and Scroll from their sender, so one instance works with
''' whichever panel and scroll bar are wired to it.
''' </summary>
Public Class ui_Page_Template
    ''' <summary>
    ''' Raised with the page itself after a wheel batch is applied, after a mouse move, click or
    ''' double click, and after Scrolling. MouseDown and MouseLeave never raise it.
    ''' </summary>
    Public Event GotFocus(sender As Object)
    ''' <summary>
    ''' Raised only from RaiseEvent_ItemClicked, which runs the EventItemClicked hook right after
    ''' it. The payload is whatever the tracked item carried: an xml_node for most styles, the
    ''' string "station_bar" for the stations bar, or a new map_object node for map targets.
    ''' </summary>
    Public Event ItemClicked(item As Object)
    ''' <summary>
    ''' Raised for checkbox toggles, SVG group button actions, double clicks and dlc hovering.
    ''' Hovering an item whose tooltip Tag is "dlc_info" sends the item's tag. Leaving that item, or
    ''' leaving a page whose id is "dlc_panel", sends Nothing, so listeners must accept Nothing.
    ''' </summary>
    Public Event ItemChanged(item As Object)
    ''' <summary>
    ''' buttonId is Tag(0) of the clicked SVG button. item is its payload, or {group, Tag(2)} when
    ''' the payload is a uiGROUP. button tells which mouse button was used, so a listener can treat
    ''' right clicks differently.
    ''' </summary>
    Public Event ButtonClicked(buttonId As String, item As Object, button As MouseButtons)

    ''' <summary>
    ''' Page id. The base class only compares it with "dlc_panel" in MouseLeave, to decide whether
    ''' leaving the panel clears the dlc hover state.
    ''' </summary>
    Protected mId As String
    ''' <summary>
    ''' Master switch for input. While it is False, Refresh, Paint, the mouse, scroll and filter
    ''' handlers do nothing, and wheel batches are thrown away. UpdateScroll clears it while
    ''' rewriting the scroll bar and then sets it to True whatever it held before.
    ''' </summary>
    Protected mEventEnabled As Boolean
    ''' <summary>
    ''' Hit regions (ui_draw.uiTRACKED_ITEM) of the current drawing, kept in the order they were
    ''' added. Every mouse handler walks all of them, so items with overlapping TrackRects all react
    ''' to the same pointer position. InitTrackedItems empties it before the page is drawn again.
    ''' </summary>
    Protected mTrackedItems As Collection
    ''' <summary>
    ''' Groups keyed by id, holding ui_draw.uiGROUP entries. SetGroup calls Contains and Add on it
    ''' without creating it, so it must be assigned before any SetGroup call. A right click on any
    ''' collapser sets Collapsed on every uiGROUP in it.
    ''' </summary>
    Protected mGroups As Collection
    ''' <summary>
    ''' Passed as SetGroup's addGroup argument when a collapser is left-clicked. When False, the
    ''' click still records the state in mGroupsState but never inserts a missing group into
    ''' mGroups.
    ''' </summary>
    Protected mAddNewGroups As Boolean = True
    ''' <summary>
    ''' Remembered collapsed flags keyed by group id, created on the first SetGroup call. It
    ''' survives rebuilding mGroups, so a later SetGroup call without a state brings back the flag
    ''' last stored for that id.
    ''' </summary>
    Protected mGroupsState As Collection
    Protected mForeColor As Color
    Protected mBackColor As Color
    ''' <summary>
    ''' Background used while hovering an SVG button whose tracked item has no BackColor. MouseLeave
    ''' also uses it for stations and station modules.
    ''' </summary>
    Protected mGroupBackColor As Color = SystemColors.Control
    Protected mItemForSearch As SearchingGroupItem
    ''' <summary>
    ''' Code of the last clicked ship, or "key" of the last clicked station, module or complex.
    ''' Station modules are drawn selected when their "key" equals it.
    ''' </summary>
    Protected mSelectedItem As String = Nothing
    ''' <summary>
    ''' Busy flag polled by AwaitUpdating, which blocks until it turns False.
    ''' </summary>
    Protected mUpdating As Boolean = False

    Public Container As Panel
    Public Scroll As myVScrollBar
    Public Filter As TextBox

    ''' <summary>
    ''' Auto-repeat timer for a held SVG group button. It exists only between a qualifying MouseDown
    ''' and the next MouseClick or MouseUp, which stop, dispose and clear it. Those handlers test
    ''' whether it is non-Nothing.
    ''' </summary>
    Private WithEvents holdTimer As Timer
    ''' <summary>
    ''' Debounce timer for the filter box. It is created by the first FilterChanged call and
    ''' disposed after it fires once.
    ''' </summary>
    Private WithEvents inputTimer As Timer
    ''' <summary>
    ''' Picker window currently open for a DropList item. WithEvents routes its SelectedIndexChanged
    ''' and ListClosed events to the handlers below. It is set back to Nothing when the list closes.
    ''' </summary>
    Protected WithEvents mDropList As Form_DropList
    Protected mDropListItemParams As Collection
    ''' <summary>
    ''' Passed unchanged to mDropList.SetList, together with mDropListItemSelectedParamUnits. The
    ''' base class never assigns either field, so both stay Nothing unless a subclass sets them.
    ''' </summary>
    Protected mDropListItemSelectedParam As String
    Protected mDropListItemSelectedParamUnits As String
    ''' <summary>
    ''' Candidate rows for the drop list being built, read with 1-based indexes. MouseClick reads it
    ''' right after calling SetDropListItem, so that override is where it gets filled for the
    ''' clicked item. If it is still Nothing after the call, MouseClick returns without opening a
    ''' list or raising GotFocus.
    ''' </summary>
    Protected mDropListItems As Collection
    ''' <summary>
    ''' True while a hold timer is armed. It is cleared together with the timer in MouseClick and
    ''' MouseUp.
    ''' </summary>
    Protected mHoldButton As Boolean
    ''' <summary>
    ''' Shift state latched from KeyDown and KeyUp. It is also cleared on LostFocus and by every SVG
    ''' button click.
    ''' </summary>
    Protected mShiftPressed As Boolean

    Protected mEnabledWares As Collection

    ' event roles 
    Protected mEvenBackColor As Color = Color.AliceBlue
    Protected mNextItemIsOdd As Boolean = True
    ''' <summary>
    ''' Collects wheel notches for 50 ms and then scrolls once. A fast flick of several notches
    ''' therefore becomes one jump and one repaint, instead of one per notch.
    ''' </summary>
    Private MouseWheelTimer As Timer
    ''' <summary>
    ''' Net notches in the current window, with the sign flipped from MouseEventArgs.Delta so that
    ''' positive means downwards. Three notches towards the user give +3; three away give -3.
    ''' </summary>
    Private MouseWheelDelta As Integer = 0
    ''' <summary>
    ''' Cleared while MouseWheelTimerComplete applies a batch, so wheel events that arrive meanwhile
    ''' are dropped rather than added to a total that is being used.
    ''' </summary>
    Private MouseWheelEnabled As Boolean = True
    ''' <summary>
    ''' Cool-down of 50 ms started after each batch. While it runs, MouseWheel ignores notches,
    ''' which limits scrolling to about one batch per 100 ms (50 ms collecting plus 50 ms locked).
    ''' </summary>
    Private MouseWheelLockTimer As Timer
    ''' <summary>
    ''' Coalition id of the player, or Nothing. Coalition rows compare it with their "id" to add a
    ''' suffix and choose a color, and ship tooltips receive it as an argument.
    ''' </summary>
    Protected mPlayerCoalition As String = Nothing

    ''' <summary>
    ''' Animation phase last chosen by Animator.
    ''' </summary>
    Private mAnimatorProccess As ui_draw.AnimatorProcess = ui_draw.AnimatorProcess.None
    ''' <summary>
    ''' Thread-pool task running either the spinner or the result flashing. AnimatorTaskStop waits
    ''' for it before any new phase starts.
    ''' </summary>
    Private mAnimatorTask As Task
    ''' <summary>
    ''' State icon set by Animator and switched on and off by AnimatorResult. Every change is
    ''' followed by a Painting call, so an override can draw the current value.
    ''' </summary>
    Private mAnimatorIcon As ui_draw.uiSTYLES_STATE_ICON
    ''' <summary>
    ''' Stop request checked once per frame by AnimatiorProcessing. AnimatorResult never reads it.
    ''' </summary>
    Private mAnimatorBreakFlag As Boolean
    ''' <summary>
    ''' Spinner rotation in degrees. It advances by 30 every 100 ms frame and wraps at 360, so a
    ''' full turn takes twelve frames, or 1.2 seconds.
    ''' </summary>
    Private mAnimatorAngle As Integer = 0

    Protected Delegate Sub PaintDelegate()
    Protected Delegate Sub UpdateDelegate()

    ''' <summary>
    ''' Search record: an id to look for, a position, and a found flag that starts False.
    ''' </summary>
    Protected Class SearchingGroupItem
        Public Id As String
        Public Position As Long
        Public Founded As Boolean

        Public Sub New(id As String)
            Me.Id = id
            Founded = False
        End Sub
    End Class

    ''' <summary>
    ''' Entry of mGroupsState. Id repeats the collection key, State holds the collapsed flag passed
    ''' to SetGroup, and RestoreToState starts as Nothing.
    ''' </summary>
    Protected Class GroupState
        Public Id As String
        Public State As Boolean
        Public RestoreToState As Object

        Public Sub New(id As String, state As Boolean)
            Me.Id = id
            Me.State = state
            RestoreToState = Nothing
        End Sub
    End Class

    ''' <summary>
    ''' Only the two wheel timers are created here. holdTimer and inputTimer are created on demand,
    ''' and the collections start as Nothing: InitTrackedItems and SetGroup create theirs lazily,
    ''' while mGroups has to be assigned before SetGroup is used.
    ''' </summary>
    Sub New()
        MouseWheelTimer = New Timer
        ' With a 50 ms window, four notches inside that time produce a single step of 4 ×
        ' SmallChange.
        MouseWheelTimer.Interval = 50
        AddHandler MouseWheelTimer.Tick, Sub() MouseWheelTimerComplete()
        MouseWheelLockTimer = New Timer
        MouseWheelLockTimer.Interval = 50
        AddHandler MouseWheelLockTimer.Tick, Sub() MouseWheelLockTimerComplete()
    End Sub

    ' EVENT ROLES 

    Private Sub DropList_SelectedIndexChanged(Tag As Object, selectedIndex As Integer) Handles mDropList.SelectedIndexChanged
        ' Passes the picker's choice to the DropListSelectChanged hook. The index is passed by
        ' reference, but nothing reads it after the call.
        DropListSelectChanged(Tag, selectedIndex)
    End Sub

    Private Sub DropList_ListClosed() Handles mDropList.ListClosed
        ' Repaints the page once the picker closes, then drops the reference so the next DropList
        ' click builds a new Form_DropList.
        Painting()
        mDropList = Nothing
    End Sub

    ''' <summary>
    ''' Called by MouseClick when a DropList item's Tag is an Object() array rather than an
    ''' xml_node. The page opens its own picker here; trackitem carries the TrackRect for placing
    ''' it, and tag is the array itself.
    ''' </summary>
    Protected Overridable Sub DropList_Activate(trackitem As ui_draw.uiTRACKED_ITEM, tag() As Object)
        ' nothing to do
    End Sub

    ''' <summary>
    ''' Called by MouseClick just before it reads mDropListItems. For part lists, the node's "tag"
    ''' attribute has just been set to the list kind, for example "engines". selectedIndex starts at
    ''' -1, and whatever the override leaves in it becomes the initial choice passed to SetList.
    ''' </summary>
    Protected Overridable Sub SetDropListItem(tag As Object, ByRef selectedIndex As Integer)
        ' nothing to do
    End Sub

    ''' <summary>
    ''' Receives the picker's tag and the chosen index when the user picks a row in mDropList.
    ''' </summary>
    Protected Overridable Sub DropListSelectChanged(tag As Object, ByRef selectedIndex As Integer)
        ' nothing to do
    End Sub

    ''' <summary>
    ''' Called with Tag(1) when an SVG button whose Tag(0) is "button_export" is clicked. The normal
    ''' ButtonClicked dispatch still follows it.
    ''' </summary>
    Protected Overridable Sub ExportButton_Click(tag As Object)
        ' nothing to do
    End Sub

    ''' <summary>
    '''     Hold button timer tick
    ''' </summary>
    Private Sub holderTimerTick(sender As Object, e As EventArgs)
        ' The timer's Tag is {method name, argument array}, set by MouseDown. Each tick therefore
        ' calls GroupButtonClicked(buttonId, payload) through late binding. Exceptions from that
        ' call are swallowed, so one failing repeat does not stop the later ticks.
        If sender.Tag IsNot Nothing And holdTimer IsNot Nothing Then
            Dim methodName As String = sender.Tag(0)
            Dim params As Object() = sender.Tag(1)
            Try
                CallByName(Me, methodName, CallType.Method, params)
            Catch ex As Exception ' do nothing
            End Try
        End If
        ' The first tick comes 400 ms after MouseDown, and then the interval drops to 40 ms.
        ' Holding for one second gives about 16 calls: one at 400 ms and fifteen more up to 1000
        ' ms.
        If holdTimer IsNot Nothing Then holdTimer.Interval = 40
    End Sub

    ''' <summary>
    '''     Filter input timer tick
    ''' </summary>
    Private Sub inputTimerTick(sender As Object, e As EventArgs)
        ' Filtering
        Filtering(Filter.Text.Trim)
        ' timer stop
        inputTimer.Stop()
        ' Disposing and clearing the timer tells FilterChanged that no wait is pending, so the
        ' next keystroke creates a new one.
        inputTimer.Dispose()
        inputTimer = Nothing
    End Sub

    ' PROTECTED ROLES
    Protected Overridable Sub GroupColumnClicked(item As ui_draw.uiGROUP_COLUMN)
        ' nothing to do
    End Sub

    ''' <summary>
    ''' Each notch adds to MouseWheelDelta. The first notch of a batch zeroes the total and starts
    ''' MouseWheelTimer; later notches inside the 50 ms window only add to it. Notches are dropped
    ''' while a batch is being applied or the lock timer runs, and a zero Delta changes nothing.
    ''' </summary>
    Protected Overridable Sub MouseWheel(sender As Object, e As MouseEventArgs)
        If MouseWheelEnabled And Not MouseWheelLockTimer.Enabled Then
            If Not MouseWheelTimer.Enabled Then
                MouseWheelDelta = 0
                MouseWheelTimer.Start()
            End If
            If e.Delta > 0 Then
                ' A positive Delta means the wheel turned away from the user. That lowers the
                ' scroll value and moves the list up.
                MouseWheelDelta -= 1
            ElseIf e.Delta < 0 Then
                MouseWheelDelta += 1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applies one batch: it stops the window timer, adds SmallChange × net notches to
    ''' Scroll.Value, clamps the result, repaints and starts the lock timer. With SmallChange 20,
    ''' Value 100 and a total of +3, the new value is 160, reduced to Maximum if Maximum is lower. A
    ''' total of -7 gives -40, which is raised to 0.
    ''' </summary>
    Private Sub MouseWheelTimerComplete()

        ' break other events
        MouseWheelEnabled = False
        ' stop timer
        MouseWheelTimer.Stop()

        ' With events disabled the total is discarded, but the lock timer below still starts.
        If mEventEnabled Then
            ' Without a scroll bar nothing moves, yet GotFocus is still raised.
            If Scroll IsNot Nothing Then
                ' get value
                Dim value As Long = Scroll.Value
                ' change value 
                value += Scroll.SmallChange * MouseWheelDelta
                ' check value
                If value < 0 Then value = 0
                ' The new value is computed as a Long and kept within 0..Maximum before it is
                ' assigned to the bar.
                If value > Scroll.Maximum Then value = Scroll.Maximum

                ' set value
                Scroll.Value = value

                ' paint event 
                Painting()
            End If

            RaiseEvent GotFocus(Me)
        End If

        ' start break timer
        MouseWheelLockTimer.Start()
        ' renew mouse wheel enabled
        MouseWheelEnabled = True
    End Sub

    ''' <summary>
    ''' The lock is simply this timer's Enabled flag, so stopping the timer after one 50 ms tick
    ''' lifts the lock.
    ''' </summary>
    Private Sub MouseWheelLockTimerComplete()
        MouseWheelLockTimer.Stop()
    End Sub

    ''' <summary>
    ''' Resizes the scroll range to content that ends at position + dy. Maximum becomes the part of
    ''' that height that does not fit in Container: with a Container 300 high and content ending at
    ''' 540, it is 240; content ending at 250 gives 0. LargeChange is one visible page, and
    ''' SmallChange is one group row, which MouseWheelTimerComplete multiplies by the notch count.
    ''' </summary>
    Protected Overridable Sub UpdateScroll(position As Long, dy As Integer)
        If Scroll IsNot Nothing And Container IsNot Nothing Then

            ' get list height
            Dim h As Integer = Container.Height

            ' renew params
            Dim newHeight As Long = dy + position
            ' disable scroll event
            mEventEnabled = False

            With Scroll
                ' set height
                If newHeight > h Then
                    ' renew scroll maximum
                    .Maximum = newHeight - h
                Else
                    ' Everything fits, so the bar has no range and Value is pulled down to 0
                    ' below.
                    .Maximum = 0
                End If
                ' valid scroll value
                If .Value > .Maximum Then
                    ' A value past the new end, left over after the content shrank, is pulled back
                    ' to Maximum and the page is repainted at that position.
                    .Value = .Maximum
                    ' repain event
                    Painting()
                End If
                ' renew scroll other params
                .LargeChange = h
                ' One wheel notch moves the list by one group row height.
                .SmallChange = ui_draw.uiSIZE_GROUP_HEIGHT
            End With

            ' enable scroll event
            mEventEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Clears the hit regions before the page is drawn again. Returns the SvgId of the item that
    ''' was focused, or "" if none was or the collection did not exist yet; the caller can use it to
    ''' find the same item after rebuilding. Every old tooltip is disposed, and any that is still
    ''' showing is hidden first.
    ''' </summary>
    Protected Function InitTrackedItems() As String
        InitTrackedItems = ""
        ' remove tooltips 
        If mTrackedItems IsNot Nothing Then
            For Each trackedItem As ui_draw.uiTRACKED_ITEM In mTrackedItems
                ' if tooltip exists 
                With trackedItem
                    If .ToolTip IsNot Nothing Then
                        ' Only tips still showing need hiding; every tip is disposed because its
                        ' tracked item is about to be dropped.
                        If .ToolTip.Active Then .ToolTip.Hide(Container)
                        .ToolTip.Dispose()
                    End If
                    ' test on focused
                    If .Focused Then
                        ' save id 
                        InitTrackedItems = .SvgId
                    End If
                End With
            Next
        Else
            ' First call: there is nothing to clean up, so this just creates the collection that
            ' the mouse handlers walk.
            mTrackedItems = New Collection
        End If
        ' renew mouse tracks
        mTrackedItems.Clear()
    End Function

    ''' <summary>
    ''' Records a group's collapsed flag and makes sure the group exists. For a known id with no
    ''' state passed, the saved flag is reused, so a rebuilt group returns as the user left it. A
    ''' passed state overwrites the saved one, and an unknown id starts with the given state or
    ''' False. A new uiGROUP is added only when mGroups lacks the id and addGroup is True; an
    ''' existing uiGROUP keeps its own Collapsed value.
    ''' </summary>
    Public Sub SetGroup(id As String, Optional groupState As Object = Nothing, Optional addGroup As Boolean = True)
        ' set state in list
        If mGroupsState Is Nothing Then mGroupsState = New Collection
        If mGroupsState.Contains(id) Then
            If groupState Is Nothing Then
                ' Late-bound read of the stored entry's State. The value also seeds the uiGROUP
                ' that may be created below.
                groupState = mGroupsState(id).State
            Else
                ' check type item
                If TypeOf mGroupsState(id) IsNot GroupState Then
                    mGroupsState.Remove(id)
                    mGroupsState.Add(
                        New GroupState(id, groupState),
                        id)
                End If
                ' save result
                mGroupsState(id).State = groupState
            End If
        Else
            ' New ids without a state default to False, the value a collapser click stores for an
            ' expanded group.
            If groupState Is Nothing Then groupState = False
            mGroupsState.Add(
                    New GroupState(id, groupState),
                    id)
        End If
        ' recreate in list
        If Not mGroups.Contains(id) And addGroup Then
            ' The two arguments after id and state are passed as Nothing.
            mGroups.Add(
                New ui_draw.uiGROUP(id, groupState, Nothing, Nothing),
                id)
        End If
    End Sub

    ''' <summary>
    ''' Public entry point so outside code can raise ItemChanged on behalf of this page.
    ''' </summary>
    Public Sub RaiseEvent_ItemChanged(item As Object)
        RaiseEvent ItemChanged(item)
    End Sub

    ''' <summary>
    ''' Every ItemClicked event goes through here, so an override of this method or of
    ''' EventItemClicked sees every click the base class reports.
    ''' </summary>
    Public Overridable Sub RaiseEvent_ItemClicked(item As Object)
        RaiseEvent ItemClicked(item)
        EventItemClicked()
    End Sub

    ''' <summary>
    ''' Hook run after ItemClicked has been raised; it is empty in the base class.
    ''' </summary>
    Protected Overridable Sub EventItemClicked()
    End Sub

    ''' <summary>
    ''' Even-odd ray test. It walks each edge (j, i), starting with the closing edge from the last
    ''' point back to the first, and flips the result whenever an edge crosses the pointer's row to
    ''' the left of the pointer. For the square (0,0), (10,0), (10,10), (0,10) and the point (5,5),
    ''' only the left edge at x 0 counts, so the result is True. A Nothing array or the point (0,0)
    ''' always returns False.
    ''' </summary>
    Protected Function PointInPolygon(points() As PointF,
                                      location As Point) As Boolean
        ' check points
        If points Is Nothing Or location.IsEmpty Then Return False
        Dim i As Integer
        Dim j As Integer
        ' check location
        PointInPolygon = False
        j = points.Count - 1
        For i = 0 To points.Count - 1
            ' The half-open test (one end strictly below the row, the other at or above it) counts
            ' a vertex lying exactly on the row only once. Because the two Y values must then
            ' differ, the division below never divides by zero.
            If (points(i).Y < location.Y And points(j).Y >= location.Y) Or
                    (points(j).Y < location.Y And points(i).Y >= location.Y) Then
                ' X at which the edge meets the pointer's row, found by linear interpolation along
                ' the edge.
                If points(i).X + (location.Y - points(i).Y) / (points(j).Y - points(i).Y) * (points(j).X - points(i).X) < location.X Then
                    PointInPolygon = Not PointInPolygon
                End If
            End If
            j = i
        Next
    End Function

    ''' <summary>
    ''' Maps each point p to location + (p.X × scaleX, p.Y × scaleY), so a shape defined around
    ''' (0,0) is stretched and moved into place. For example, (2,3) with scales 10 and 5 at location
    ''' (100,50) becomes (120,65). A Nothing array, a zero scale or the location (0,0) returns the
    ''' input array itself, unscaled.
    ''' </summary>
    Protected Function ScalePolygon(points() As PointF,
                                    location As Point,
                                    scaleX As Single,
                                    scaleY As Single) As PointF()
        ' check points
        If points Is Nothing Or scaleX = 0 Or scaleY = 0 Or location.IsEmpty Then Return points
        ' scale points
        Dim listOfPoints As New Collection
        For Each point As PointF In points
            ' create new location
            Dim np As New PointF
            np.X = location.X + point.X * scaleX
            np.Y = location.Y + point.Y * scaleY
            ' add in list 
            listOfPoints.Add(np)
        Next
        ' convert list to array
        Return listOfPoints.Cast(Of Object)().Select(Function(point) DirectCast(point, PointF)).ToArray
    End Function

    ''' <summary>
    ''' Blocks the calling thread until mUpdating is False, sleeping msec milliseconds between
    ''' checks. It returns at once if the flag is already clear, and it has no timeout.
    ''' </summary>
    Protected Sub AwaitUpdating(Optional msec As Integer = 5)
        While mUpdating
            Threading.Thread.Sleep(msec)
        End While
    End Sub

    ''' <summary>
    ''' Attaches an owner-drawn state tooltip to trackedItem. A Collection of exclamations supplies
    ''' the tip text from its first element's Caption (the collection is 1-based) and is kept in
    ''' ToolTip.Tag for drawing. A String becomes the tip itself, with no Tag. Any other type, or a
    ''' Nothing argument, leaves the item unchanged. Otherwise the item's Tag becomes the xml_node
    ''' and its Style becomes MapPrimaryObject.
    ''' </summary>
    Protected Overridable Sub SetStateTooltipCallback(ByRef trackedItem As ui_draw.uiTRACKED_ITEM,
                                                      tag As xml_node,
                                                      exclamations As Object)
        If trackedItem Is Nothing Or tag Is Nothing Or exclamations Is Nothing Then Exit Sub
        If TypeOf exclamations Is Collection Then
            trackedItem.ToolTip = New ToolTip
            trackedItem.Tip = exclamations(1).Caption
            trackedItem.ToolTip.Tag = exclamations
        ElseIf TypeOf exclamations Is String Then
            trackedItem.ToolTip = New ToolTip
            trackedItem.Tip = exclamations
            trackedItem.ToolTip.Tag = Nothing
        Else
            Exit Sub
        End If
        ' default params
        trackedItem.ToolTip.OwnerDraw = True
        ' The tooltip starts inactive, unlike the one SetNPCTooltipCallback creates.
        trackedItem.ToolTip.Active = False
        trackedItem.Tag = tag
        trackedItem.Style = ui_draw.uiSTYLES_TRACKED_ITEM.MapPrimaryObject
        ' set size 
        Dim popupArgs As New PopupEventArgs(Form_Main, Container, False, New Size)
        ui_draw.SignToolTip_Popup(trackedItem.ToolTip, popupArgs)
        trackedItem.DrawRect = ui_draw.uiGetRectangle(0, 0, popupArgs.ToolTipSize.Width, popupArgs.ToolTipSize.Height)
        ' new events 
        AddHandler trackedItem.ToolTip.Popup, AddressOf StateToolTip_Popup
        AddHandler trackedItem.ToolTip.Draw, AddressOf StateToolTip_Draw
    End Sub

    ''' <summary>
    ''' Both forward unchanged to ui_draw's sign tooltip handlers.
    ''' </summary>
    Protected Sub StateToolTip_Popup(sender As Object, e As PopupEventArgs)
        ui_draw.SignToolTip_Popup(sender, e)
    End Sub

    Protected Sub StateToolTip_Draw(sender As Object, e As DrawToolTipEventArgs)
        ui_draw.SignToolTip_Draw(sender, e)
    End Sub

    ''' <summary>
    ''' Same pattern for a person's skills. Only a node named "skills" is accepted. The tip text is
    ''' the literal "skills", and ToolTip.Tag holds the node for the owner-draw handlers. The tip is
    ''' created active, and the item's Style becomes StateImage.
    ''' </summary>
    Protected Overridable Sub SetNPCTooltipCallback(ByRef trackedItem As ui_draw.uiTRACKED_ITEM,
                                                    skills As xml_node)
        If trackedItem Is Nothing Or skills Is Nothing OrElse skills.Name <> "skills" Then Exit Sub
        trackedItem.Tip = "skills"
        trackedItem.ToolTip = New ToolTip
        trackedItem.ToolTip.OwnerDraw = True ' Owner draw
        trackedItem.ToolTip.Tag = skills
        trackedItem.ToolTip.Active = True
        trackedItem.Style = ui_draw.uiSTYLES_TRACKED_ITEM.StateImage
        ' set size 
        Dim popupArgs As New PopupEventArgs(Form_Main, Container, False, New Size)
        ui_draw.PersonToolTip_Popup(trackedItem.ToolTip, popupArgs)
        trackedItem.DrawRect = ui_draw.uiGetRectangle(0, 0, popupArgs.ToolTipSize.Width, popupArgs.ToolTipSize.Height)
        ' new events 
        AddHandler trackedItem.ToolTip.Popup, AddressOf NPCToolTip_Popup
        AddHandler trackedItem.ToolTip.Draw, AddressOf NPCToolTip_Draw
    End Sub

    ''' <summary>
    ''' Both forward unchanged to ui_draw's person tooltip handlers.
    ''' </summary>
    Protected Sub NPCToolTip_Popup(sender As Object, e As PopupEventArgs)
        ui_draw.PersonToolTip_Popup(sender, e)
    End Sub

    Protected Sub NPCToolTip_Draw(sender As Object, e As DrawToolTipEventArgs)
        ui_draw.PersonToolTip_Draw(sender, e)
    End Sub

    'PAINTING
    Private Sub Animator(proccess As ui_draw.AnimatorProcess,
                         Optional result As main.OperationStatus = main.OperationStatus.Undefined)
        ' Switches the state animation. Every phase first waits for any running animation task to
        ' finish. Processing then starts the spinner loop, and Result maps the status to an icon
        ' and starts flashing it. Wait shows the processing icon without motion, and None clears
        ' the icon, angle and flag and repaints.
        Select Case proccess
            Case ui_draw.AnimatorProcess.Processing
                AnimatorTaskStop()
                mAnimatorIcon = ui_draw.uiSTYLES_STATE_ICON.NONE
                mAnimatorAngle = 0
                mAnimatorProccess = proccess
                ' The loop runs on a thread-pool thread, so Painting overrides are called from
                ' that thread every 100 ms until the loop is stopped.
                mAnimatorTask = Task.Run(Sub()
                                             AnimatiorProcessing()
                                         End Sub)
            Case ui_draw.AnimatorProcess.Result
                AnimatorTaskStop()
                ' Successfully shows Produced and HasError shows NoManager. Any other status,
                ' Undefined included, shows Info.
                Select Case result
                    Case main.OperationStatus.Successfully
                        mAnimatorIcon = ui_draw.uiSTYLES_STATE_ICON.Produced
                    Case main.OperationStatus.HasError
                        mAnimatorIcon = ui_draw.uiSTYLES_STATE_ICON.NoManager
                    Case Else
                        mAnimatorIcon = ui_draw.uiSTYLES_STATE_ICON.Info
                End Select
                mAnimatorProccess = proccess
                mAnimatorTask = Task.Run(Sub()
                                             ' The lambda reads mAnimatorIcon when the task
                                             ' starts, which is the icon chosen just above.
                                             AnimatorResult(mAnimatorIcon)
                                         End Sub)
            Case ui_draw.AnimatorProcess.Wait
                AnimatorTaskStop()
                ' Wait draws a single frame and starts no task, so the icon stays until another
                ' phase replaces it.
                mAnimatorIcon = ui_draw.uiSTYLES_STATE_ICON.Proccessing
                mAnimatorProccess = proccess
                Painting()
            Case ui_draw.AnimatorProcess.None
                AnimatorTaskStop()
                mAnimatorIcon = ui_draw.uiSTYLES_STATE_ICON.NONE
                mAnimatorAngle = 0
                mAnimatorBreakFlag = False
                mAnimatorProccess = ui_draw.AnimatorProcess.None
                Painting()
        End Select
    End Sub

    ''' <summary>
    ''' Asks the running task to stop, then blocks until it ends. For the spinner that takes at most
    ''' one 100 ms frame. For AnimatorResult, which never checks the flag, it takes the full six
    ''' flashes, about three seconds. The flag is cleared afterwards so the next loop does not exit
    ''' immediately.
    ''' </summary>
    Private Sub AnimatorTaskStop()
        If mAnimatorTask IsNot Nothing Then
            mAnimatorBreakFlag = True
            mAnimatorTask.Wait()
            mAnimatorTask.Dispose()
            mAnimatorTask = Nothing
            mAnimatorBreakFlag = False
        End If
    End Sub

    ''' <summary>
    ''' Spinner loop: check the stop flag, repaint, advance the angle, sleep 100 ms, until
    ''' AnimatorTaskStop raises the flag.
    ''' </summary>
    Private Sub AnimatiorProcessing()
        While True
            ' check break flag 
            If mAnimatorBreakFlag Then Exit While
            ' animator image
            Painting()
            ' renew angle 
            mAnimatorAngle += 30
            ' The angle takes the values 0, 30, … 330 and then returns to 0. Because the step is
            ' 30, it lands exactly on 360 before wrapping.
            If mAnimatorAngle = 360 Then mAnimatorAngle = 0
            ' thread sleep 
            Threading.Thread.Sleep(100)
        End While
    End Sub

    ''' <summary>
    ''' Flashes the result icon in six 500 ms steps that alternate between the icon and NONE,
    ''' starting with the icon. The icon is therefore visible three times over about three seconds,
    ''' after which NONE is set and painted. A NONE argument does nothing.
    ''' </summary>
    Private Sub AnimatorResult(resultSign As ui_draw.uiSTYLES_STATE_ICON)
        If resultSign <> ui_draw.uiSTYLES_STATE_ICON.NONE Then
            Dim state As Boolean = True
            For i As Integer = 0 To 5
                ' thread sleep 
                Threading.Thread.Sleep(500)
                ' renew image 
                If state Then
                    mAnimatorIcon = resultSign
                Else
                    mAnimatorIcon = ui_draw.uiSTYLES_STATE_ICON.NONE
                End If
                ' repaint
                Painting()
                ' change flag state 
                state = Not state
            Next
            ' set none icon 
            mAnimatorIcon = ui_draw.uiSTYLES_STATE_ICON.NONE
            Painting()
        End If
    End Sub

    ''' <summary>
    ''' Main drawing hook. Refresh, Paint, scrolling, wheel batches, drop list closing, collapser
    ''' clicks, hold release and the animator all call it. The base draws nothing; the hit regions
    ''' the mouse handlers use are whatever an override puts into mTrackedItems.
    ''' </summary>
    Protected Overridable Sub Painting()
        ' nothing to do
    End Sub

    ' PUBLIC ROLES 
    Public Overridable Sub Refresh()
        ' Public repaint that respects the event switch.
        If mEventEnabled Then Me.Painting()
    End Sub

    ' EVENTS 
    Protected Sub Paint(sender As Object, e As PaintEventArgs)
        ' Paint handler. The panel being painted becomes Container before drawing, so later
        ' handlers use the panel that raised the event.
        If mEventEnabled Then
            Container = CType(sender, Panel)
            Painting()
        End If
    End Sub

    ''' <summary>
    ''' Hover tracking. For each tracked item, the pointer is tested against TrackRect. Entering an
    ''' item that is not focused redraws it highlighted (final drawing flag True), shows its tooltip
    ''' and marks it focused. Leaving a focused item redraws it plain, hides its tooltip and clears
    ''' the mark. Items whose state does not change are not redrawn. Drawing goes straight to a
    ''' Graphics from CreateGraphics, so a highlight lasts until the next Painting.
    ''' </summary>
    Protected Overridable Sub MouseMove(sender As Object, e As MouseEventArgs)
        If mEventEnabled Then
            ' focus on container
            Container = CType(sender, Panel)
            ' Taking focus lets the panel receive wheel and key events while the pointer is over
            ' it.
            Container.Focus()

            ' get graph
            Dim graph As Graphics = Container.CreateGraphics()
                ' test mouse over items
                If mTrackedItems IsNot Nothing Then
                    For Each trackItem As ui_draw.uiTRACKED_ITEM In mTrackedItems
                        ' test of location in rectsngle
                        If trackItem.TrackRect.Contains(e.Location) Then
                            ' item is focused
                            If Not trackItem.Focused Then
                                ' check style item
                                Select Case trackItem.Style
                                    ' Text items carry an array tag: element 0 is the caption, and
                                    ' element 1 is the payload that MouseClick reports.
                                    Case ui_draw.uiSTYLES_TRACKED_ITEM.Text
                                        If trackItem.Tag IsNot Nothing Then
                                            ui_draw.uiDRAW_Text(trackItem.Tag(0), graph, trackItem.DrawRect,
                                                           mForeColor, trackItem.BackColor,
                                                           ui_draw.uiF_NORMAL, ui_draw.uiSF_LEFT, True)
                                        End If
                                    ' Tag is a group object; only its Collapsed flag is read.
                                    Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser
                                        ui_draw.uiDRAW_Collapser(True, trackItem.Tag.Collapsed,
                                                             graph,
                                                             trackItem.DrawRect, trackItem.BackColor,
                                                             True)
                                    ' When Tip is set, it replaces the column's Text as the
                                    ' caption. If(..., New Color) uses an empty Color when the
                                    ' column's late-bound color is Nothing.
                                    Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupColumn
                                        If trackItem.Tag IsNot Nothing Then
                                            If trackItem.Tip IsNot Nothing Then
                                                ui_draw.uiDRAW_Text(trackItem.Tip,
                                                        graph,
                                                        trackItem.DrawRect,
                                                        (If(trackItem.Tag.ForeColor, New Color)),
                                                        (If(trackItem.Tag.BackColor, New Color)),
                                                        trackItem.Tag.Font,
                                                        trackItem.Tag.Format,
                                                        True)
                                            Else
                                                ui_draw.uiDRAW_Text(trackItem.Tag.Text,
                                                        graph,
                                                        trackItem.DrawRect,
                                                        (If(trackItem.Tag.ForeColor, New Color)),
                                                        (If(trackItem.Tag.BackColor, New Color)),
                                                        trackItem.Tag.Font,
                                                        trackItem.Tag.Format,
                                                        True)
                                            End If
                                        End If
                                    ' A ware with a "transport" attribute is colored by transport
                                    ' type instead of the item's ForeColor.
                                    Case ui_draw.uiSTYLES_TRACKED_ITEM.Ware
                                        Dim ware As xml_node = trackItem.Tag
                                        Dim warefc As Color = trackItem.ForeColor
                                        If ware("transport") IsNot Nothing Then warefc = ui_draw.ui_WareTransportColor(ware("transport"))
                                        ui_draw.uiDraw_GroupItem(True, Languages.GetText(ware("name")),
                                                                 Nothing, graph, trackItem.DrawRect,
                                                                 trackItem.Font, trackItem.BackColor, warefc,
                                                                 True, False, False, trackItem.Selected, Nothing, Nothing, , , , trackItem.withSepaarator)
                                    ' Element 2 of GetEquipmentModVisibleData is put in front of
                                    ' the node's name before translation. The trimmed result is
                                    ' drawn bold and right-aligned.
                                    Case ui_draw.uiSTYLES_TRACKED_ITEM.ModificationLink
                                        Dim modification As xml_node = trackItem.Tag
                                        Dim param As Object = GetEquipmentModVisibleData(modification, True)
                                        ui_draw.uiDRAW_Text(Languages.GetText(param(2) & " " & modification("name")).Trim,
                                                            graph, trackItem.DrawRect,
                                                            trackItem.ForeColor, trackItem.BackColor,
                                                            ui_draw.uiF_BOLD, ui_draw.uiSF_RIGHT, True)
                                    ' Element 0 of the same data supplies the text color, or an
                                    ' empty Color when it is Nothing. The item's Font, when set,
                                    ' replaces the normal font.
                                    Case ui_draw.uiSTYLES_TRACKED_ITEM.Modification
                                        Dim modification As xml_node = trackItem.Tag
                                        Dim param As Object = GetEquipmentModVisibleData(modification, True)
                                        ' create text 
                                        Dim text As String = Languages.GetText(param(2) & " " & modification("name")).Trim
                                        ' create font
                                        Dim font As Font = ui_draw.uiF_NORMAL
                                        If trackItem.Font IsNot Nothing Then font = trackItem.Font
                                        ' draw
                                        ui_draw.uiDraw_GroupItem(True, text, Nothing,
                                                                 graph, trackItem.DrawRect, font,
                                                                 trackItem.BackColor, (If(param(0), New Color)),
                                                                 True, False, False, trackItem.Selected, Nothing, trackItem.Format, , , , trackItem.withSepaarator)
                                    ' Weapons show their translated identification name and keep
                                    ' their Selected look while hovered.
                                    Case ui_draw.uiSTYLES_TRACKED_ITEM.Weapon
                                        Dim weapon As xml_node = trackItem.Tag
                                        ui_draw.uiDRAW_Text(Languages.GetText(weapon("properties.identification.name")),
                                                    graph, trackItem.DrawRect,
                                                    trackItem.ForeColor, trackItem.BackColor,
                                                    ui_draw.uiF_NORMAL, ui_draw.uiSF_LEFT,
                                                    True, trackItem.Selected)
                                    ' The tag is the text itself; clicking the item copies it to
                                    ' the clipboard.
                                    Case ui_draw.uiSTYLES_TRACKED_ITEM.ClipboardText
                                        ui_draw.uiDRAW_Text(trackItem.Tag, graph,
                                                        trackItem.DrawRect, trackItem.ForeColor, trackItem.BackColor,
                                                        trackItem.Font, trackItem.Format,
                                                        True)
                                    ' Faction and FactionLink share the name and color lookup by
                                    ' "id". A Faction is drawn as a group row, bold when its id is
                                    ' "player"; a FactionLink is drawn as left-aligned text.
                                    Case ui_draw.uiSTYLES_TRACKED_ITEM.Faction, ui_draw.uiSTYLES_TRACKED_ITEM.FactionLink
                                        Dim faction_item As xml_node = trackItem.Tag
                                        Dim faction As String = GetFactionName(faction_item("id"), Nothing)
                                        Dim colorf As Color = ui_draw.uiGetFactionColor(faction_item("id"), True)
                                        Dim fontf As Font = ui_draw.uiF_NORMAL
                                        If faction_item("id") = "player" Then fontf = ui_draw.uiF_BOLD
                                        Select Case trackItem.Style
                                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Faction
                                                ui_draw.uiDraw_GroupItem(True, faction, Nothing,
                                                         graph,
                                                         trackItem.DrawRect, fontf, trackItem.BackColor, colorf,
                                                         True, False, False, trackItem.Selected, , , , , , True)
                                            Case ui_draw.uiSTYLES_TRACKED_ITEM.FactionLink
                                                ui_draw.uiDRAW_Text(faction, graph,
                                                             trackItem.DrawRect, colorf, trackItem.BackColor,
                                                             ui_draw.uiF_NORMAL, ui_draw.uiSF_LEFT, True)

                                        End Select
                                    ' The player's own coalition gets a translated suffix in
                                    ' brackets. The color comes from uiGetCoalitionColor, which
                                    ' receives the player's coalition for comparison.
                                    Case ui_draw.uiSTYLES_TRACKED_ITEM.Coalition
                                        Dim coalition As xml_node = trackItem.Tag
                                        Dim colitem As String = Languages.GetText(coalition("name"))
                                        If colitem Is Nothing Then colitem = coalition("id")
                                        If mPlayerCoalition IsNot Nothing AndAlso mPlayerCoalition = coalition("id") Then
                                            ' get commander text
                                            colitem &= " (" & Languages.GetText("{20203,101}") & ")"
                                        End If
                                        Dim colcolor As Color = ui_draw.uiGetCoalitionColor(coalition("id"), mPlayerCoalition)
                                        ' draw group collapser
                                        ui_draw.uiDraw_GroupItem(True, colitem, Nothing,
                                                                 graph,
                                                                 trackItem.DrawRect, trackItem.Font, trackItem.BackColor,
                                                                 colcolor, True, , , trackItem.Selected, , , , , , True)
                                    ' A licence takes its color and short name from its faction,
                                    ' looked up in the shared factions collection by the licence's
                                    ' "faction" attribute. color.r, color.g and color.b must each
                                    ' be 0 to 255, or Color.FromArgb throws.
                                    Case ui_draw.uiSTYLES_TRACKED_ITEM.Licence
                                        Dim licence As xml_node = trackItem.Tag
                                        Dim faction As xml_node = factions(licence("faction"))
                                        Dim color_licence As Color = Color.FromArgb(faction("color.r"), faction("color.g"), faction("color.b"))
                                        Dim licence_title As String = Languages.GetText(faction("shortname")) &
                                                                " " & Languages.GetText(licence("name"))
                                        ' draw group widget 
                                        ui_draw.uiDraw_GroupItem(True, licence_title, Nothing,
                                                                 graph,
                                                                 trackItem.DrawRect, ui_draw.uiF_NORMAL, trackItem.BackColor,
                                                                 color_licence, True, , , trackItem.Selected, , , , , , True)
                                    ' Ship model links show element 1 of GetShipNameParams, bold
                                    ' and right-aligned.
                                    Case ui_draw.uiSTYLES_TRACKED_ITEM.ShipModelLink
                                        Dim shipitem As xml_node = trackItem.Tag
                                        Dim param() As Object = GetShipNameParams(shipitem, True)
                                        ui_draw.uiDRAW_Text(Languages.GetText(param(1)), graph, trackItem.DrawRect,
                                                            trackItem.ForeColor, trackItem.BackColor, ui_draw.uiF_BOLD,
                                                            ui_draw.uiSF_RIGHT, True)
                                    Case ui_draw.uiSTYLES_TRACKED_ITEM.Ship
                                        Dim shipitem As xml_node = trackItem.Tag
                                        ' create ship name 
                                        Dim itemText As String = Languages.GetText(shipitem("properties.identification.name"))
                                        ' When the identification name has no translation, element
                                        ' 0 of GetShipNameParams is used instead. A "code"
                                        ' attribute, if present, is then appended in brackets.
                                        If itemText Is Nothing Then
                                            Dim pshipname() As Object = GetShipNameParams(shipitem, True)
                                            itemText = Languages.GetText(pshipname(0))
                                        End If
                                        ' add code
                                        If shipitem("code") IsNot Nothing Then itemText &= " (" & shipitem("code") & ")"
                                        ' The selected look comes from the node's own "selected"
                                        ' attribute, not from trackItem.Selected.
                                        ui_draw.uiDraw_GroupItem(True, itemText, Nothing,
                                                                 graph, trackItem.DrawRect,
                                                                 ui_draw.uiF_NORMAL, trackItem.BackColor, trackItem.ForeColor,
                                                                 True, False, False, shipitem("selected"), Nothing, Nothing, , , , True)
                                    ' A DropList tag is either an xml_node, drawn according to its
                                    ' class, or an Object() array whose element 0 is the caption.
                                    ' Weapons, turrets, launchers and shields show the name of the
                                    ' equipment their "macro" refers to. When the lookup finds
                                    ' nothing they show an empty caption; the found node is passed
                                    ' on to the drawing call.
                                    Case ui_draw.uiSTYLES_TRACKED_ITEM.DropList
                                        If trackItem.Tag IsNot Nothing Then
                                            ' test type of dropdown
                                            If TypeOf trackItem.Tag Is xml_node Then
                                                ' A class outside the listed values draws nothing on
                                                ' hover.
                                                Select Case trackItem.Tag("class").ToLower.Trim
                                                    Case "engine", "shieldgenerator"
                                                        ui_draw.uiDRAW_DropList(Languages.GetText(trackItem.Tag("properties.identification.name")),
                                                                                graph, trackItem.DrawRect,
                                                                                mForeColor, trackItem.BackColor, True)
                                                    Case "weapon", "turret", "launcher"
                                                        Dim equipment_name As String = ""
                                                        Dim weapon As xml_node = GetMilitaryById(trackItem.Tag("macro"))
                                                        If weapon IsNot Nothing Then equipment_name = Languages.GetText(weapon("properties.identification.name"))
                                                        ui_draw.uiDRAW_DropList(equipment_name, graph,
                                                                            trackItem.DrawRect, mForeColor, trackItem.BackColor,
                                                                            True, , weapon)
                                                    Case "shield"
                                                        Dim equipment_name As String = ""
                                                        Dim shield As xml_node = GetShieldById(trackItem.Tag("macro"))
                                                        If shield IsNot Nothing Then equipment_name = Languages.GetText(shield("properties.identification.name"))
                                                        ui_draw.uiDRAW_DropList(equipment_name, graph,
                                                                            trackItem.DrawRect, mForeColor, trackItem.BackColor,
                                                                            True, , shield)
                                                    Case "list_item_param"
                                                        ' get xml item
                                                        Dim param_item As xml_node = trackItem.Tag
                                                        ui_draw.uiDRAW_DropList(Languages.GetText(param_item("name")).Trim,
                                                                            graph, trackItem.DrawRect,
                                                                            mForeColor, trackItem.BackColor, True)
                                                End Select
                                            ElseIf TypeOf trackItem.Tag Is Object() Then
                                                ui_draw.uiDRAW_DropList(trackItem.Tag(0),
                                                                        graph,
                                                                        trackItem.DrawRect, mForeColor, trackItem.BackColor,
                                                                        True)
                                            End If
                                        End If
                                    ' For SVG buttons, Tag(0) names the image in SVGImages. While
                                    ' hovered, the background is mGroupBackColor unless the item
                                    ' has its own BackColor, and ActiveColor, when set, replaces
                                    ' the foreground.
                                    Case ui_draw.uiSTYLES_TRACKED_ITEM.SVGButton
                                        ' test if svg exists 
                                        If trackItem.Tag IsNot Nothing Then
                                            ' get svg
                                            Dim svgButton As svg = SVGImages(trackItem.Tag(0))
                                            ' get brushes 
                                            Dim drawBackColor As Color = mGroupBackColor
                                            Dim drawForeColor As Color = trackItem.ForeColor
                                            ' create tool tip for button
                                            If trackItem.ToolTip Is Nothing Then
                                                ' Only the three sort buttons get a tooltip, built
                                                ' on the first hover. After that ToolTip is no
                                                ' longer Nothing, so the tip text is never rebuilt.
                                                Select Case svgButton.Id
                                                    Case "button_sort_name"
                                                        trackItem.Tip = Languages.GetText("{1001,2906}: {1001,2809}").Trim
                                                        trackItem.ToolTip = New ToolTip
                                                    Case "button_sort_amount"
                                                        trackItem.Tip = Languages.GetText("{1001,2906}: {1001,1202}").Trim
                                                        trackItem.ToolTip = New ToolTip
                                                    Case "button_sort_balance"
                                                        trackItem.Tip = Languages.GetText("{1001,2906}: {1001,2003}").Trim
                                                        trackItem.ToolTip = New ToolTip
                                                End Select
                                            End If
                                            ' renew back color 
                                            If trackItem.BackColor.IsEmpty = False Then drawBackColor = trackItem.BackColor
                                            ' renew active color 
                                            If trackItem.ActiveColor.IsEmpty = False Then drawForeColor = trackItem.ActiveColor
                                            ' create svg drawing
                                            ui_draw.uiDRAW_SVG(True, svgButton, ImageLayout.Zoom,
                                                     graph, trackItem.DrawRect,
                                                     drawBackColor, drawForeColor, True)
                                        End If
                                    ' Complexes show their name in bold, with the selected look
                                    ' taken from the node's "selected" attribute.
                                    Case ui_draw.uiSTYLES_TRACKED_ITEM.Complex
                                        ' test if complex exists 
                                        If trackItem.Tag IsNot Nothing Then
                                            Dim comples As xml_node = trackItem.Tag
                                            ' create text title 
                                            ui_draw.uiDRAW_Text(GetComplexName(comples, True), graph,
                                                                trackItem.DrawRect, trackItem.ForeColor, trackItem.BackColor,
                                                                ui_draw.uiF_BOLD, ui_draw.uiSF_LEFT, True,
                                                                comples("selected"))
                                        End If
                                    ' A station's caption gets its "code" in brackets when it has
                                    ' one.
                                    Case ui_draw.uiSTYLES_TRACKED_ITEM.Station
                                        If trackItem.Tag IsNot Nothing Then
                                            Dim station As xml_node = trackItem.Tag
                                            ' get station name
                                            Dim station_name As String = GetStationName(station, False, True, True)
                                            ' add code
                                            If station("code") IsNot Nothing Then station_name &= " (" & station("code") & ")"
                                            'create text title 
                                            ui_draw.uiDRAW_Text(station_name, graph,
                                                                trackItem.DrawRect, trackItem.ForeColor, trackItem.BackColor,
                                                                ui_draw.uiF_BOLD, ui_draw.uiSF_LEFT, True,
                                                                station("selected"))
                                        End If
                                    ' A checkbox's Tag is either the xml_node itself or {node,
                                    ' method name, raise flag}; in both cases Tip names the
                                    ' boolean attribute shown. Any other tag shape skips the rest
                                    ' of the loop body, so such an item is never marked focused.
                                    Case ui_draw.uiSTYLES_TRACKED_ITEM.CheckBox
                                        If trackItem.Tag IsNot Nothing Then
                                            ' define xml item 
                                            Dim item As xml_node = Nothing
                                            ' test what kind of tag is 
                                            If TypeOf trackItem.Tag Is xml_node Then
                                                item = trackItem.Tag
                                            ElseIf TypeOf trackItem.Tag Is Object() AndAlso trackItem.Tag.Length = 3 Then
                                                item = trackItem.Tag(0)
                                            Else 'skip name checkbox
                                                Continue For
                                            End If
                                            ' create state flag 
                                            Dim state As Boolean = item(trackItem.Tip)
                                            'draw check box
                                            ui_draw.uiDRAW_Checkbox(True, state, graph,
                                                                trackItem.DrawRect, trackItem.BackColor, True)
                                        End If
                                    ' A module below full hull gets its hull share appended as a
                                    ' whole percent, truncated by Fix: 0.876 shows 87%. Modules
                                    ' whose "state" is "building" show no share. The module is
                                    ' drawn selected when its "key" equals mSelectedItem.
                                    Case ui_draw.uiSTYLES_TRACKED_ITEM.StationModule
                                        If trackItem.Tag IsNot Nothing Then
                                            Dim module_item As xml_node = trackItem.Tag
                                            ' test is selected module
                                            Dim isSelected As Boolean = mSelectedItem = module_item("key")
                                            ' create module name 
                                            Dim moduleText As String = Languages.GetText(module_item("name"))
                                            ' get hul state 
                                            Dim moduleHull As Single = GetModuleHullState(module_item)
                                            ' add state in text 
                                            If moduleHull < 1 And Not module_item("state") = "building" Then moduleText &= " (" & Languages.GetText("{1001,1}: ") & Fix(moduleHull * 100) & "%)"
                                            ' create text title 
                                            ui_draw.uiDRAW_Text(moduleText, graph,
                                                                trackItem.DrawRect, trackItem.ForeColor, trackItem.BackColor,
                                                                ui_draw.uiF_BOLD, ui_draw.uiSF_LEFT, True,
                                                                isSelected)
                                        End If
                                    ' The tag is the bar's caption. It is drawn in the page's own
                                    ' colors rather than the item's.
                                    Case ui_draw.uiSTYLES_TRACKED_ITEM.StationsBar
                                        If trackItem.Tag IsNot Nothing Then
                                            ui_draw.uiDRAW_Text(trackItem.Tag,
                                                            graph, trackItem.DrawRect, mForeColor, mBackColor,
                                                            ui_draw.uiF_BOLD, ui_draw.uiSF_LEFT,
                                                            True)
                                        End If
                                    ' Sector names are drawn right-aligned in the page's
                                    ' foreground color.
                                    Case ui_draw.uiSTYLES_TRACKED_ITEM.Sector
                                        If trackItem.Tag IsNot Nothing Then
                                            Dim sector As xml_node = trackItem.Tag
                                            ui_draw.uiDRAW_Text(Languages.GetText(sector("properties.identification.name")),
                                                            graph,
                                                             trackItem.DrawRect, mForeColor, trackItem.BackColor,
                                                             ui_draw.uiF_NORMAL, ui_draw.uiSF_RIGHT,
                                                             True)
                                        End If
                                    ' Map targets carry {caption, color, target node}. The node is
                                    ' used only when the item is clicked.
                                    Case ui_draw.uiSTYLES_TRACKED_ITEM.MapTarget
                                        If trackItem.Tag IsNot Nothing Then
                                            Dim target As String = trackItem.Tag(0)
                                            Dim forecolor_target As Color = trackItem.Tag(1)
                                            ui_draw.uiDRAW_Text(target,
                                                            graph,
                                                             trackItem.DrawRect, forecolor_target, trackItem.BackColor,
                                                             ui_draw.uiF_NORMAL, ui_draw.uiSF_RIGHT,
                                                             True)
                                        End If
                                End Select
                                ' test on tooltip
                                If trackItem.ToolTip IsNot Nothing Then
                                    ' Value boxes show their tip below the pointer, offset by the
                                    ' item's height, for ten seconds.
                                    If trackItem.Style = ui_draw.uiSTYLES_TRACKED_ITEM.ValueBox Then
                                        ' get tip
                                        Dim tip As String = trackItem.Tip
                                        ' show hint
                                        trackItem.ToolTip.Show(tip, Container, e.X, e.Y + trackItem.TrackRect.Height, 10000)
                                    ElseIf trackItem.Style = ui_draw.uiSTYLES_TRACKED_ITEM.ShipInfo Or
                                            trackItem.Style = ui_draw.uiSTYLES_TRACKED_ITEM.ShipStateExclamation Or
                                            trackItem.Style = ui_draw.uiSTYLES_TRACKED_ITEM.ShipsGroupEclamation Then
                                        ' Ship tooltips are rebuilt on every hover. ShipInfo calls
                                        ' GetShipToolTipExclamation with Tag(0) and the "universe"
                                        ' of Tag(1). ShipStateExclamation takes the first element
                                        ' of GetShipExcalamationsParams, and a ships group uses
                                        ' the collection in Tag(2).
                                        Dim ttp_x As Integer = e.X
                                        Dim ttp_y As Integer = e.Y + trackItem.TrackRect.Height
                                        If trackItem.Tag IsNot Nothing Then
                                            ' get tooltip list 
                                            Dim toolTipList As Collection = Nothing
                                            Select Case trackItem.Style
                                                Case ui_draw.uiSTYLES_TRACKED_ITEM.ShipInfo
                                                    toolTipList = GetShipToolTipExclamation(trackItem.Tag(0), trackItem.Tag(1)("universe"), mPlayerCoalition)
                                                Case ui_draw.uiSTYLES_TRACKED_ITEM.ShipStateExclamation
                                                    toolTipList = GetShipExcalamationsParams(trackItem.Tag(0), False)(0)
                                                Case ui_draw.uiSTYLES_TRACKED_ITEM.ShipsGroupEclamation
                                                    toolTipList = trackItem.Tag(2)
                                            End Select
                                            ' validate tooltips list 
                                            If toolTipList Is Nothing OrElse toolTipList.Count = 0 Then Continue For
                                            ' define tooltip params 
                                            Dim tooltip_column As Collection = Nothing
                                            ' An empty or missing list has already skipped to the
                                            ' next item without setting Focused, so the list is
                                            ' rebuilt on every mouse move over that item. When the
                                            ' pointer's Y is greater than the working-area height
                                            ' left below it, the tip moves to Y 0. For example,
                                            ' with a working area 1000 high and the pointer at Y
                                            ' 600, only 400 is left, so the tip goes to the top.
                                            Dim work_area As Rectangle = My.Computer.Screen.WorkingArea
                                            Dim tooltip_height As Integer = work_area.Height - e.Y
                                            If e.Y > tooltip_height Then
                                                ttp_y = 0
                                                tooltip_height = e.Y
                                            End If
                                            ' The list is measured against the container height
                                            ' minus 10 pixels, and tooltip_column is read back
                                            ' afterwards for the column split.
                                            Dim toolTipSize As Size = ui_draw.ui_GetToolTipSize(toolTipList, Container.ClientRectangle.Height - 10, tooltip_column)
                                            Dim tooltip_rect As New Rectangle(ttp_x, ttp_y, toolTipSize.Width, toolTipSize.Height)
                                            ' With more than one column, the owner-draw handler
                                            ' receives {list, height, columns}; otherwise it
                                            ' receives the bare collection.
                                            If tooltip_column IsNot Nothing AndAlso tooltip_column.Count > 1 Then
                                                trackItem.ToolTip.Tag = {toolTipList, toolTipSize.Height, tooltip_column}
                                            Else
                                                trackItem.ToolTip.Tag = toolTipList
                                            End If
                                        End If
                                        ' show tooltip
                                        trackItem.ToolTip.Show(trackItem.Tip, Container, ttp_x, ttp_y, 3000)
                                    Else
                                        ' For other styles, a station node (class "station") that
                                        ' is not drawn as StationMilitary gets its exclamation
                                        ' list from GetStationExclamations. It is placed and
                                        ' stored in ToolTip.Tag by the same rules as the ship
                                        ' tips.
                                        Dim ttp_x As Integer = e.X
                                        Dim ttp_y As Integer = e.Y + trackItem.TrackRect.Height
                                        ' test containers 
                                        If trackItem.Tag IsNot Nothing AndAlso
                                                TypeOf trackItem.Tag Is xml_node AndAlso
                                                trackItem.Tag("class") = "station" And Not trackItem.Style = ui_draw.uiSTYLES_TRACKED_ITEM.StationMilitary Then
                                            ' get tooltip list 
                                            Dim toolTipList As Collection = GetStationExclamations(trackItem.Tag, False, True, True, False, False)
                                            ' validate tooltips list 
                                            If toolTipList Is Nothing OrElse toolTipList.Count = 0 Then Continue For
                                            ' define tooltip params 
                                            Dim tooltip_column As Collection = Nothing
                                            Dim work_area As Rectangle = My.Computer.Screen.WorkingArea
                                            Dim tooltip_height As Integer = work_area.Height - e.Y
                                            If e.Y > tooltip_height Then
                                                ttp_y = 0
                                                tooltip_height = e.Y
                                            End If
                                            Dim toolTipSize As Size = ui_draw.ui_GetToolTipSize(toolTipList, Container.ClientRectangle.Height - 10, tooltip_column)
                                            Dim tooltip_rect As New Rectangle(ttp_x, ttp_y, toolTipSize.Width, toolTipSize.Height)
                                            If tooltip_column IsNot Nothing AndAlso tooltip_column.Count > 1 Then
                                                trackItem.ToolTip.Tag = {toolTipList, toolTipSize.Height, tooltip_column}
                                            Else
                                                trackItem.ToolTip.Tag = toolTipList
                                            End If
                                        End If
                                        ' show tooltip
                                        If TypeOf trackItem.ToolTip.Tag Is String AndAlso trackItem.ToolTip.Tag = "dlc_info" Then
                                            ' renew position 
                                            ttp_y = e.Y + ui_draw.uiSIZE_CELL_HEIGHT
                                            ' show tooltip 
                                            trackItem.ToolTip.Show(trackItem.Tip, Container, ttp_x, ttp_y, 3000)
                                            ' write this id dlc connection is checked
                                            RaiseEvent ItemChanged(trackItem.Tag)
                                        Else
                                            ' A tip whose Tag is the string "dlc_info" was shown
                                            ' one cell height below the pointer and reported the
                                            ' item's tag through ItemChanged. Every other tip is
                                            ' shown here, below the item, for three seconds.
                                            trackItem.ToolTip.Show(trackItem.Tip, Container, ttp_x, ttp_y, 3000)
                                        End If
                                    End If
                                End If
                                ' set focus
                                trackItem.Focused = True
                            End If
                        ElseIf trackItem.Focused Then
                            ' check style item
                            Select Case trackItem.Style
                                ' Leaving a focused item repaints it with the same calls used on
                                ' entry, but with the highlight flag set to False.
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.Text
                                    If trackItem.Tag IsNot Nothing Then
                                        ui_draw.uiDRAW_Text(trackItem.Tag(0), graph, trackItem.DrawRect,
                                                           mForeColor, trackItem.BackColor,
                                                           ui_draw.uiF_NORMAL, ui_draw.uiSF_LEFT, False)
                                    End If
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser
                                    ui_draw.uiDRAW_Collapser(True, trackItem.Tag.Collapsed,
                                                             graph,
                                                             trackItem.DrawRect, trackItem.BackColor,
                                                             False)
                                ' The column is redrawn with its Tip or its Text, exactly as on
                                ' entry.
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupColumn
                                    If trackItem.Tag IsNot Nothing Then
                                        If trackItem.Tip IsNot Nothing Then
                                            ui_draw.uiDRAW_Text(trackItem.Tip,
                                                    graph,
                                                    trackItem.DrawRect,
                                                    (If(trackItem.Tag.ForeColor, New Color)),
                                                    (If(trackItem.Tag.BackColor, New Color)),
                                                    trackItem.Tag.Font,
                                                    trackItem.Tag.Format,
                                                    False)
                                        Else
                                            ui_draw.uiDRAW_Text(trackItem.Tag.Text,
                                                    graph,
                                                    trackItem.DrawRect,
                                                    (If(trackItem.Tag.ForeColor, New Color)),
                                                    (If(trackItem.Tag.BackColor, New Color)),
                                                    trackItem.Tag.Font,
                                                    trackItem.Tag.Format,
                                                    False)
                                        End If
                                    End If
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.Ware
                                    Dim ware As xml_node = trackItem.Tag
                                    Dim warefc As Color = trackItem.ForeColor
                                    If ware("transport") IsNot Nothing Then warefc = ui_draw.ui_WareTransportColor(ware("transport"))
                                    ui_draw.uiDraw_GroupItem(True, Languages.GetText(ware("name")),
                                                             Nothing, graph, trackItem.DrawRect,
                                                             trackItem.Font, trackItem.BackColor, warefc,
                                                             False, False, False, trackItem.Selected, Nothing, Nothing, , , , trackItem.withSepaarator)
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.ModificationLink
                                    Dim modification As xml_node = trackItem.Tag
                                    Dim param As Object = GetEquipmentModVisibleData(modification, True)
                                    ui_draw.uiDRAW_Text(Languages.GetText(param(2) & " " & modification("name")).Trim,
                                                            graph, trackItem.DrawRect,
                                                            trackItem.ForeColor, trackItem.BackColor,
                                                            ui_draw.uiF_BOLD, ui_draw.uiSF_RIGHT, False)
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.Modification
                                    Dim modification As xml_node = trackItem.Tag
                                    Dim param As Object = GetEquipmentModVisibleData(modification, True)
                                    ' create text 
                                    Dim text As String = Languages.GetText(param(2) & " " & modification("name"))
                                    ' create font
                                    Dim font As Font = ui_draw.uiF_NORMAL
                                    If trackItem.Font IsNot Nothing Then font = trackItem.Font
                                    ' draw
                                    ui_draw.uiDraw_GroupItem(True, text, Nothing,
                                                             graph, trackItem.DrawRect, font,
                                                             trackItem.BackColor, (If(param(0), New Color)),
                                                             False, False, False, trackItem.Selected, Nothing, trackItem.Format, , , , trackItem.withSepaarator)
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.Weapon
                                    Dim weapon As xml_node = trackItem.Tag
                                    ui_draw.uiDRAW_Text(Languages.GetText(weapon("properties.identification.name")),
                                                    graph, trackItem.DrawRect,
                                                    trackItem.ForeColor, trackItem.BackColor,
                                                    ui_draw.uiF_NORMAL, ui_draw.uiSF_LEFT,
                                                    False, trackItem.Selected)
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.ClipboardText
                                    ui_draw.uiDRAW_Text(trackItem.Tag, graph,
                                                        trackItem.DrawRect, trackItem.ForeColor, trackItem.BackColor,
                                                        trackItem.Font, trackItem.Format,
                                                        False)
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.Faction, ui_draw.uiSTYLES_TRACKED_ITEM.FactionLink
                                    Dim faction_item As xml_node = trackItem.Tag
                                    Dim faction As String = GetFactionName(faction_item("id"), Nothing)
                                    Dim colorf As Color = ui_draw.uiGetFactionColor(faction_item("id"), True)
                                    Dim fontf As Font = ui_draw.uiF_NORMAL
                                    If faction_item("id") = "player" Then fontf = ui_draw.uiF_BOLD
                                    Select Case trackItem.Style
                                        Case ui_draw.uiSTYLES_TRACKED_ITEM.Faction
                                            ui_draw.uiDraw_GroupItem(True, faction, Nothing,
                                                         graph,
                                                         trackItem.DrawRect, fontf, trackItem.BackColor, colorf,
                                                         False, False, False, trackItem.Selected, , , , , , True)
                                        Case ui_draw.uiSTYLES_TRACKED_ITEM.FactionLink
                                            ui_draw.uiDRAW_Text(faction, graph,
                                                         trackItem.DrawRect, colorf, trackItem.BackColor,
                                                         ui_draw.uiF_NORMAL, ui_draw.uiSF_LEFT, False)
                                    End Select
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.Coalition
                                    Dim coalition As xml_node = trackItem.Tag
                                    Dim colitem As String = Languages.GetText(coalition("name"))
                                    If colitem Is Nothing Then colitem = coalition("id")
                                    If mPlayerCoalition IsNot Nothing AndAlso mPlayerCoalition = coalition("id") Then
                                        ' get commander text
                                        colitem &= " (" & Languages.GetText("{20203,101}") & ")"
                                    End If
                                    Dim colcolor As Color = ui_draw.uiGetCoalitionColor(coalition("id"), mPlayerCoalition)
                                    ' draw group collapser
                                    ui_draw.uiDraw_GroupItem(True, colitem, Nothing,
                                                             graph,
                                                             trackItem.DrawRect, trackItem.Font, trackItem.BackColor,
                                                             colcolor, False, , , trackItem.Selected, , , , , , True)
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.Licence
                                    Dim licence As xml_node = trackItem.Tag
                                    Dim faction As xml_node = factions(licence("faction"))
                                    Dim color_licence As Color = Color.FromArgb(faction("color.r"), faction("color.g"), faction("color.b"))
                                    Dim licence_title As String = Languages.GetText(faction("shortname")) &
                                                                " " & Languages.GetText(licence("name"))
                                    ' draw group widget 
                                    ui_draw.uiDraw_GroupItem(True, licence_title, Nothing,
                                                             graph,
                                                             trackItem.DrawRect, ui_draw.uiF_NORMAL, trackItem.BackColor,
                                                             color_licence, False, , , trackItem.Selected, , , , , , True)
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.ShipModelLink
                                    Dim shipitem As xml_node = trackItem.Tag
                                    Dim param() As Object = GetShipNameParams(shipitem, True)
                                    ui_draw.uiDRAW_Text(Languages.GetText(param(1)), graph, trackItem.DrawRect,
                                                            trackItem.ForeColor, trackItem.BackColor, ui_draw.uiF_BOLD,
                                                            ui_draw.uiSF_RIGHT, False)
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.Ship
                                    Dim shipitem As xml_node = trackItem.Tag
                                    ' create ship name 
                                    Dim itemText As String = Languages.GetText(shipitem("properties.identification.name"))
                                    If itemText Is Nothing Then
                                        Dim pshipname() As Object = GetShipNameParams(shipitem, True)
                                        itemText = Languages.GetText(pshipname(0))
                                    End If
                                    ' add code
                                    If shipitem("code") IsNot Nothing Then itemText &= " (" & shipitem("code") & ")"
                                    ui_draw.uiDraw_GroupItem(True, itemText, Nothing,
                                                             graph, trackItem.DrawRect,
                                                             ui_draw.uiF_NORMAL, trackItem.BackColor, trackItem.ForeColor,
                                                             False, False, False, shipitem("selected"), Nothing, Nothing, , , , True)

                                ' The plain redraw leaves the sixth argument out and passes True
                                ' as the seventh instead, for every drop list class.
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.DropList
                                    If trackItem.Tag IsNot Nothing Then
                                        ' test type of dropdown
                                        If TypeOf trackItem.Tag Is xml_node Then
                                            Select Case trackItem.Tag("class").ToLower.Trim
                                                Case "engine", "shieldgenerator"
                                                    ui_draw.uiDRAW_DropList(Languages.GetText(trackItem.Tag("properties.identification.name")),
                                                                                graph, trackItem.DrawRect,
                                                                                mForeColor, trackItem.BackColor, , True)
                                                Case "weapon", "turret", "launcher"
                                                    Dim equipment_name As String = ""
                                                    Dim weapon As xml_node = GetMilitaryById(trackItem.Tag("macro"))
                                                    If weapon IsNot Nothing Then equipment_name = Languages.GetText(weapon("properties.identification.name"))
                                                    ui_draw.uiDRAW_DropList(equipment_name, graph,
                                                                            trackItem.DrawRect, mForeColor, trackItem.BackColor,
                                                                            , True, weapon)
                                                Case "shield"
                                                    Dim equipment_name As String = ""
                                                    Dim shield As xml_node = GetShieldById(trackItem.Tag("macro"))
                                                    If shield IsNot Nothing Then equipment_name = Languages.GetText(shield("properties.identification.name"))
                                                    ui_draw.uiDRAW_DropList(equipment_name, graph,
                                                                            trackItem.DrawRect, mForeColor, trackItem.BackColor,
                                                                            , True, shield)
                                                Case "list_item_param"
                                                    ' get xml item
                                                    Dim param_item As xml_node = trackItem.Tag
                                                    ui_draw.uiDRAW_DropList(Languages.GetText(param_item("name")).Trim,
                                                                            graph, trackItem.DrawRect,
                                                                            mForeColor, trackItem.BackColor, , True)
                                            End Select
                                        ElseIf TypeOf trackItem.Tag Is Object() Then
                                            ui_draw.uiDRAW_DropList(trackItem.Tag(0),
                                                                    graph,
                                                                    trackItem.DrawRect, mForeColor, trackItem.BackColor,
                                                                    , True)
                                        End If
                                    End If
                                ' Unlike on entry, the plain redraw uses the item's BackColor and
                                ' ForeColor directly, with no mGroupBackColor or ActiveColor
                                ' substitution.
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.SVGButton
                                    ' test if svg exists 
                                    If trackItem.Tag IsNot Nothing Then
                                        ' get svg
                                        Dim svgButton As svg = SVGImages(trackItem.Tag(0))
                                        ui_draw.uiDRAW_SVG(True, svgButton, ImageLayout.Zoom,
                                                 graph, trackItem.DrawRect,
                                                 trackItem.BackColor, trackItem.ForeColor, False)
                                    End If
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.Complex
                                    ' test if complex exists 
                                    If trackItem.Tag IsNot Nothing Then
                                        Dim comples As xml_node = trackItem.Tag
                                        ' create text title 
                                        ui_draw.uiDRAW_Text(GetComplexName(comples, True), graph,
                                                            trackItem.DrawRect, trackItem.ForeColor, trackItem.BackColor,
                                                            ui_draw.uiF_BOLD, ui_draw.uiSF_LEFT, False,
                                                            comples("selected"))
                                    End If
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.Station
                                    If trackItem.Tag IsNot Nothing Then
                                        Dim station As xml_node = trackItem.Tag
                                        ' get station name
                                        Dim station_name As String = GetStationName(station, False, True, True)
                                        ' add code
                                        If station("code") IsNot Nothing Then station_name &= " (" & station("code") & ")"
                                        ' create text title 
                                        ui_draw.uiDRAW_Text(station_name, graph,
                                                            trackItem.DrawRect, trackItem.ForeColor, trackItem.BackColor,
                                                            ui_draw.uiF_BOLD, ui_draw.uiSF_LEFT, False,
                                                            station("selected"))
                                    End If
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.CheckBox
                                    If trackItem.Tag IsNot Nothing Then
                                        ' define xml item 
                                        Dim item As xml_node = Nothing
                                        ' test what kind of tag is 
                                        If TypeOf trackItem.Tag Is xml_node Then
                                            item = trackItem.Tag
                                        ElseIf TypeOf trackItem.Tag Is Object() AndAlso trackItem.Tag.Length = 3 Then
                                            item = trackItem.Tag(0)
                                        Else 'skip name checkbox
                                            Continue For
                                        End If
                                        ' create state flag 
                                        Dim state As Boolean = item(trackItem.Tip)
                                        'draw check box
                                        ui_draw.uiDRAW_Checkbox(True, state, graph,
                                                                trackItem.DrawRect, trackItem.BackColor, False)
                                    End If
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.StationModule
                                    If trackItem.Tag IsNot Nothing Then
                                        Dim module_item As xml_node = trackItem.Tag
                                        ' test is selected module
                                        Dim isSelected As Boolean = mSelectedItem = module_item("key")
                                        ' create module name 
                                        Dim moduleText As String = Languages.GetText(module_item("name"))
                                        ' get hul state 
                                        Dim moduleHull As Single = GetModuleHullState(module_item)
                                        ' add state in text 
                                        If moduleHull < 1 And Not module_item("state") = "building" Then moduleText &= " (" & Languages.GetText("{1001,1}: ") & Fix(moduleHull * 100) & "%)"
                                        ' create text title 
                                        ui_draw.uiDRAW_Text(moduleText, graph,
                                                           trackItem.DrawRect, trackItem.ForeColor, trackItem.BackColor,
                                                           ui_draw.uiF_BOLD, ui_draw.uiSF_LEFT, False,
                                                           isSelected)
                                    End If
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.StationsBar
                                    If trackItem.Tag IsNot Nothing Then
                                        ui_draw.uiDRAW_Text(trackItem.Tag,
                                                        graph, trackItem.DrawRect, mForeColor, mBackColor,
                                                        ui_draw.uiF_BOLD, ui_draw.uiSF_LEFT,
                                                        False)
                                    End If
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.Sector
                                    If trackItem.Tag IsNot Nothing Then
                                        Dim sector As xml_node = trackItem.Tag
                                        ui_draw.uiDRAW_Text(Languages.GetText(sector("properties.identification.name")),
                                                        graph,
                                                         trackItem.DrawRect, mForeColor, trackItem.BackColor,
                                                         ui_draw.uiF_NORMAL, ui_draw.uiSF_RIGHT,
                                                         False)
                                    End If
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.MapTarget
                                    If trackItem.Tag IsNot Nothing Then
                                        Dim target As String = trackItem.Tag(0)
                                        Dim forecolor_target As Color = trackItem.Tag(1)
                                        ui_draw.uiDRAW_Text(target,
                                                        graph,
                                                         trackItem.DrawRect, forecolor_target, trackItem.BackColor,
                                                         ui_draw.uiF_NORMAL, ui_draw.uiSF_RIGHT,
                                                         False)
                                    End If
                            End Select
                            ' test on tooltip 
                            If trackItem.ToolTip IsNot Nothing Then
                                ' Hiding the tip of a "dlc_info" item also reports Nothing through
                                ' ItemChanged, ending the dlc hover state started on entry.
                                trackItem.ToolTip.Hide(Container)
                                ' raise dlc filter 
                                If TypeOf trackItem.ToolTip.Tag Is String AndAlso trackItem.ToolTip.Tag = "dlc_info" Then
                                    RaiseEvent ItemChanged(Nothing)
                                End If
                            End If
                            ' reset focused
                            trackItem.Focused = False
                        End If
                    Next
                End If
                ' dispose graph
                graph.Dispose()

            ' raise Got Focus event
            RaiseEvent GotFocus(Me)
        End If
    End Sub

    ''' <summary>
    ''' When the pointer leaves the panel, every focused item is cleared, whatever its position: it
    ''' is redrawn plain and its tooltip is hidden. Unlike MouseMove, this takes no focus and raises
    ''' no GotFocus.
    ''' </summary>
    Protected Overridable Sub MouseLeave(sender As Object, e As EventArgs)
        If mEventEnabled Then
            ' focus on container
            Container = CType(sender, Panel)

            ' get graph
            Dim graph As Graphics = Container.CreateGraphics()
                ' test mouse over items
                If mTrackedItems IsNot Nothing Then
                    For Each trackItem As ui_draw.uiTRACKED_ITEM In mTrackedItems
                        ' reset focused 
                        If trackItem.Focused Then
                            ' check style item
                            Select Case trackItem.Style
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.Text
                                    If trackItem.Tag IsNot Nothing Then
                                        ui_draw.uiDRAW_Text(trackItem.Tag(0), graph, trackItem.DrawRect,
                                                           mForeColor, trackItem.BackColor,
                                                           ui_draw.uiF_NORMAL, ui_draw.uiSF_LEFT, False)
                                    End If
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser
                                    ui_draw.uiDRAW_Collapser(True, trackItem.Tag.Collapsed,
                                                             graph,
                                                             trackItem.DrawRect, trackItem.BackColor,
                                                             False)
                                ' Here the column always shows Tag.Text, even when a Tip replaced
                                ' it on hover.
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupColumn
                                    If trackItem.Tag IsNot Nothing Then
                                        ui_draw.uiDRAW_Text(trackItem.Tag.Text,
                                                graph,
                                                trackItem.DrawRect,
                                                (If(trackItem.Tag.ForeColor, New Color)),
                                                (If(trackItem.Tag.BackColor, New Color)),
                                                trackItem.Tag.Font,
                                                trackItem.Tag.Format,
                                                False)
                                    End If
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.Ware
                                    Dim ware As xml_node = trackItem.Tag
                                    Dim warefc As Color = trackItem.ForeColor
                                    If ware("transport") IsNot Nothing Then warefc = ui_draw.ui_WareTransportColor(ware("transport"))
                                    ui_draw.uiDraw_GroupItem(True, Languages.GetText(ware("name")),
                                                             Nothing, graph, trackItem.DrawRect,
                                                             trackItem.Font, trackItem.BackColor, warefc,
                                                             False, False, False, trackItem.Selected, Nothing, Nothing, , , , trackItem.withSepaarator)
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.ModificationLink
                                    Dim modification As xml_node = trackItem.Tag
                                    Dim param As Object = GetEquipmentModVisibleData(modification, True)
                                    ui_draw.uiDRAW_Text(Languages.GetText(param(2) & " " & modification("name")).Trim,
                                                            graph, trackItem.DrawRect,
                                                            trackItem.ForeColor, trackItem.BackColor,
                                                            ui_draw.uiF_BOLD, ui_draw.uiSF_RIGHT, False)
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.Modification
                                    Dim modification As xml_node = trackItem.Tag
                                    Dim param As Object = GetEquipmentModVisibleData(modification, True)
                                    ' create text 
                                    Dim text As String = Languages.GetText(param(2) & " " & modification("name"))
                                    ' create font
                                    Dim font As Font = ui_draw.uiF_NORMAL
                                    If trackItem.Font IsNot Nothing Then font = trackItem.Font
                                    ' draw
                                    ui_draw.uiDraw_GroupItem(True, text, Nothing,
                                                             graph, trackItem.DrawRect, font,
                                                             trackItem.BackColor, (If(param(0), New Color)),
                                                             False, False, False, trackItem.Selected, Nothing, trackItem.Format, , , , trackItem.withSepaarator)
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.Weapon
                                    Dim weapon As xml_node = trackItem.Tag
                                    ui_draw.uiDRAW_Text(Languages.GetText(weapon("properties.identification.name")),
                                                    graph, trackItem.DrawRect,
                                                    trackItem.ForeColor, trackItem.BackColor,
                                                    ui_draw.uiF_NORMAL, ui_draw.uiSF_LEFT,
                                                    False, trackItem.Selected)
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.ClipboardText
                                    ui_draw.uiDRAW_Text(trackItem.Tag, graph,
                                                        trackItem.DrawRect, trackItem.ForeColor, trackItem.BackColor,
                                                        trackItem.Font, trackItem.Format,
                                                        False)
                                ' Faction and FactionLink are matched here. The caption is the
                                ' node's translated "name" plus its "shortname" in brackets, and
                                ' its color comes from the node's color.r, color.g and color.b
                                ' instead of uiGetFactionColor.
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.Faction, ui_draw.uiSTYLES_TRACKED_ITEM.FactionLink
                                    Dim faction_item As xml_node = trackItem.Tag
                                    Dim faction As String = Languages.GetText(faction_item("name"))
                                    If faction_item("shortname") IsNot Nothing Then
                                        faction &= " (" & Languages.GetText(faction_item("shortname")) & ")"
                                    End If
                                    If faction Is Nothing Then faction = faction_item("id")
                                    Dim colorf As Color = Color.FromArgb(faction_item("color.r"), faction_item("color.g"), faction_item("color.b"))
                                    Select Case trackItem.Style
                                        Case ui_draw.uiSTYLES_TRACKED_ITEM.Faction
                                            ui_draw.uiDraw_GroupItem(True, faction, Nothing,
                                                         graph,
                                                         trackItem.DrawRect, ui_draw.uiF_NORMAL, trackItem.BackColor, colorf,
                                                         False, False, False, trackItem.Selected, , , , , , True)
                                        Case ui_draw.uiSTYLES_TRACKED_ITEM.FactionLink
                                            ui_draw.uiDRAW_Text(faction, graph,
                                                         trackItem.DrawRect, colorf, trackItem.BackColor,
                                                         ui_draw.uiF_NORMAL, ui_draw.uiSF_LEFT, False, False)
                                    End Select
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.Coalition
                                    Dim coalition As xml_node = trackItem.Tag
                                    Dim colitem As String = Languages.GetText(coalition("name"))
                                    If colitem Is Nothing Then colitem = coalition("id")
                                    If mPlayerCoalition IsNot Nothing AndAlso mPlayerCoalition = coalition("id") Then
                                        ' get commander text
                                        colitem &= " (" & Languages.GetText("{20203,101}") & ")"
                                    End If
                                    Dim colcolor As Color = ui_draw.uiGetCoalitionColor(coalition("id"), mPlayerCoalition)
                                    ' draw group collapser
                                    ui_draw.uiDraw_GroupItem(True, colitem, Nothing,
                                                             graph,
                                                             trackItem.DrawRect, trackItem.Font, trackItem.BackColor,
                                                             colcolor, False, , , trackItem.Selected, , , , , , True)
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.Licence
                                    Dim licence As xml_node = trackItem.Tag
                                    Dim faction As xml_node = factions(licence("faction"))
                                    Dim color_licence As Color = Color.FromArgb(faction("color.r"), faction("color.g"), faction("color.b"))
                                    Dim licence_title As String = Languages.GetText(faction("shortname")) &
                                            " " & Languages.GetText(licence("name"))
                                    ' draw group widget 
                                    ui_draw.uiDraw_GroupItem(True, licence_title, Nothing,
                                                             graph,
                                                             trackItem.DrawRect, ui_draw.uiF_NORMAL, trackItem.BackColor,
                                                             color_licence, False, , , trackItem.Selected, , , , , , True)
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.ShipModelLink
                                    Dim shipitem As xml_node = trackItem.Tag
                                    Dim param() As Object = GetShipNameParams(shipitem, True)
                                    ui_draw.uiDRAW_Text(Languages.GetText(param(1)), graph, trackItem.DrawRect,
                                                        trackItem.ForeColor, trackItem.BackColor, ui_draw.uiF_BOLD,
                                                        ui_draw.uiSF_RIGHT, False)
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.Ship
                                    Dim shipitem As xml_node = trackItem.Tag
                                    ' create ship name 
                                    Dim itemText As String = Languages.GetText(shipitem("properties.identification.name"))
                                    If itemText Is Nothing Then
                                        Dim pshipname() As Object = GetShipNameParams(shipitem, True)
                                        itemText = Languages.GetText(pshipname(0))
                                    End If
                                    ' add code
                                    If shipitem("code") IsNot Nothing Then itemText &= " (" & shipitem("code") & ")"
                                    ui_draw.uiDraw_GroupItem(True, itemText, Nothing,
                                                             graph, trackItem.DrawRect,
                                                             ui_draw.uiF_NORMAL, trackItem.BackColor, trackItem.ForeColor,
                                                             False, False, False, shipitem("selected"),
                                                             Nothing, Nothing, , , , True)

                                Case ui_draw.uiSTYLES_TRACKED_ITEM.DropList
                                    If trackItem.Tag IsNot Nothing Then
                                        ' test type of dropdown
                                        If TypeOf trackItem.Tag Is xml_node Then
                                            Select Case trackItem.Tag("class").ToLower.Trim
                                                Case "engine", "shieldgenerator"
                                                    ui_draw.uiDRAW_DropList(Languages.GetText(trackItem.Tag("properties.identification.name")),
                                                                            graph, trackItem.DrawRect,
                                                                            mForeColor, trackItem.BackColor)
                                                Case "weapon", "turret", "launcher"
                                                    Dim equipment_name As String = ""
                                                    Dim weapon As xml_node = GetMilitaryById(trackItem.Tag("macro"))
                                                    If weapon IsNot Nothing Then equipment_name = Languages.GetText(weapon("properties.identification.name"))
                                                    ui_draw.uiDRAW_DropList(equipment_name, graph,
                                                                            trackItem.DrawRect, mForeColor, trackItem.BackColor,
                                                                            , True, weapon)
                                                Case "shield"
                                                    Dim equipment_name As String = ""
                                                    Dim shield As xml_node = GetShieldById(trackItem.Tag("macro"))
                                                    If shield IsNot Nothing Then equipment_name = Languages.GetText(shield("properties.identification.name"))
                                                    ui_draw.uiDRAW_DropList(equipment_name, graph,
                                                                            trackItem.DrawRect, mForeColor, trackItem.BackColor,
                                                                            , True, shield)
                                                Case "list_item_param"
                                                    ' get xml item
                                                    Dim param_item As xml_node = trackItem.Tag
                                                    ui_draw.uiDRAW_DropList(Languages.GetText(param_item("name")).Trim,
                                                                            graph, trackItem.DrawRect,
                                                                            mForeColor, trackItem.BackColor, , True)
                                            End Select
                                        ElseIf TypeOf trackItem.Tag Is Object() Then
                                            ui_draw.uiDRAW_DropList(trackItem.Tag(0),
                                                                    graph,
                                                                    trackItem.DrawRect, mForeColor, trackItem.BackColor,
                                                                    , True)
                                        End If
                                    End If
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.SVGButton
                                    ' test if svg exists 
                                    If trackItem.Tag IsNot Nothing Then
                                        ' get svg
                                        Dim svgButton As svg = SVGImages(trackItem.Tag(0))
                                        ui_draw.uiDRAW_SVG(True, svgButton, ImageLayout.Zoom,
                                                 graph, trackItem.DrawRect,
                                                 trackItem.BackColor, trackItem.ForeColor, False)
                                    End If
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.Complex
                                    ' test if complex exists 
                                    If trackItem.Tag IsNot Nothing Then
                                        Dim comples As xml_node = trackItem.Tag
                                        ' create text title 
                                        ui_draw.uiDRAW_Text(GetComplexName(comples, True), graph,
                                                            trackItem.DrawRect, trackItem.ForeColor, trackItem.BackColor,
                                                            ui_draw.uiF_BOLD, ui_draw.uiSF_LEFT, False,
                                                            comples("selected"))
                                    End If
                                ' Stations are redrawn here in the page's foreground color on
                                ' mGroupBackColor, not in the item's own colors.
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.Station
                                    If trackItem.Tag IsNot Nothing Then
                                        Dim station As xml_node = trackItem.Tag
                                        ' get station name
                                        Dim station_name As String = GetStationName(station, False, True, True)
                                        ' add code
                                        If station("code") IsNot Nothing Then station_name &= " (" & station("code") & ")"
                                        ' create text title 
                                        ui_draw.uiDRAW_Text(station_name, graph,
                                                            trackItem.DrawRect, mForeColor, mGroupBackColor,
                                                            ui_draw.uiF_BOLD, ui_draw.uiSF_LEFT, False,
                                                            station("selected"))
                                    End If
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.CheckBox
                                    If trackItem.Tag IsNot Nothing Then
                                        ' define xml item 
                                        Dim item As xml_node = Nothing
                                        ' test what kind of tag is 
                                        If TypeOf trackItem.Tag Is xml_node Then
                                            item = trackItem.Tag
                                        ElseIf TypeOf trackItem.Tag Is Object() AndAlso trackItem.Tag.Length = 3 Then
                                            item = trackItem.Tag(0)
                                        Else 'skip name checkbox
                                            Continue For
                                        End If
                                        ' create state flag 
                                        Dim state As Boolean = item(trackItem.Tip)
                                        'draw check box
                                        ui_draw.uiDRAW_Checkbox(True, state, graph,
                                                                trackItem.DrawRect, trackItem.BackColor, False)
                                    End If
                                ' Modules here also use the page colors; as on hover, modules whose
                                ' state is "building" show no hull share.
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.StationModule
                                    If trackItem.Tag IsNot Nothing Then
                                        Dim module_item As xml_node = trackItem.Tag
                                        ' test is selected module
                                        Dim isSelected As Boolean = mSelectedItem = module_item("key")
                                        ' create module name 
                                        Dim moduleText As String = Languages.GetText(module_item("name"))
                                        ' get hul state 
                                        Dim moduleHull As Single = GetModuleHullState(module_item)
                                        ' add state in text 
                                        If moduleHull < 1 And Not module_item("state") = "building" Then moduleText &= " (" & Languages.GetText("{1001,1}: ") & Fix(moduleHull * 100) & "%)"
                                        ' create text title 
                                        ui_draw.uiDRAW_Text(moduleText, graph,
                                                           trackItem.DrawRect, mForeColor, mGroupBackColor,
                                                           ui_draw.uiF_BOLD, ui_draw.uiSF_LEFT, False,
                                                           isSelected)
                                    End If
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.StationsBar
                                    If trackItem.Tag IsNot Nothing Then
                                        ui_draw.uiDRAW_Text(trackItem.Tag,
                                                        graph, trackItem.DrawRect, mForeColor, mBackColor,
                                                        ui_draw.uiF_BOLD, ui_draw.uiSF_LEFT,
                                                        False)
                                    End If
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.Sector
                                    If trackItem.Tag IsNot Nothing Then
                                        Dim sector As xml_node = trackItem.Tag
                                        ui_draw.uiDRAW_Text(Languages.GetText(sector("properties.identification.name")),
                                                        graph,
                                                         trackItem.DrawRect, mForeColor, trackItem.BackColor,
                                                         ui_draw.uiF_NORMAL, ui_draw.uiSF_RIGHT,
                                                         False)
                                    End If
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.MapTarget
                                    If trackItem.Tag IsNot Nothing Then
                                        Dim target As String = trackItem.Tag(0)
                                        Dim forecolor_target As Color = trackItem.Tag(1)
                                        ui_draw.uiDRAW_Text(target,
                                                        graph,
                                                         trackItem.DrawRect, forecolor_target, trackItem.BackColor,
                                                         ui_draw.uiF_NORMAL, ui_draw.uiSF_RIGHT,
                                                         False)
                                    End If
                            End Select
                            ' test on tooltip 
                            If trackItem.ToolTip IsNot Nothing Then trackItem.ToolTip.Hide(Container)
                            ' reset focused
                            trackItem.Focused = False
                        End If
                    Next
                End If
                ' dispose graph
                graph.Dispose()
        End If

        ' zero dlc connection while mouse is leave
        If mId = "dlc_panel" Then
            ' This runs even with events disabled: leaving a page whose id is "dlc_panel" always
            ' reports Nothing through ItemChanged.
            RaiseEvent ItemChanged(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Click dispatch. Any hold timer is torn down first and the page is repainted. Then every
    ''' tracked item whose TrackRect contains the pointer reacts according to its style, and
    ''' GotFocus is raised at the end. DropList paths that find nothing to show return early,
    ''' skipping the remaining items and GotFocus.
    ''' </summary>
    Protected Overridable Sub MouseClick(sender As Object, e As MouseEventArgs)
        ' stop hold timer
        If holdTimer IsNot Nothing Then
            ' WinForms raises MouseClick before MouseUp, so the hold timer is normally stopped
            ' here.
            holdTimer.Stop()
            holdTimer.Dispose()
            holdTimer = Nothing
            mHoldButton = False
            ' repaint event
            Painting()
        End If

        ' test event enabled 
        If mEventEnabled Then
            ' focus on container
            Container = CType(sender, Panel)
            Container.Focus()

            If mTrackedItems IsNot Nothing Then
                For Each trackitem As ui_draw.uiTRACKED_ITEM In mTrackedItems
                    ' is contains
                    If trackitem.TrackRect.Contains(e.Location) Then
                        Select Case trackitem.Style
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Text
                                ' Only an array tag reacts; its element 1 is the ItemClicked
                                ' payload.
                                If trackitem.Tag IsNot Nothing AndAlso TypeOf trackitem.Tag Is Array Then
                                    RaiseEvent_ItemClicked(trackitem.Tag(1))
                                End If
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser
                                ' A right click collapses every uiGROUP in mGroups without
                                ' recording it in mGroupsState. A group that is rebuilt later
                                ' through SetGroup without a state therefore gets its earlier
                                ' saved flag back. With no mGroups the click does nothing, not
                                ' even a repaint.
                                If e.Button = MouseButtons.Right Then
                                    ' update group 
                                    If mGroups IsNot Nothing Then
                                        For Each group In mGroups
                                            If TypeOf group Is ui_draw.uiGROUP Then
                                                group.Collapsed = True
                                            End If
                                        Next
                                    Else
                                        Continue For
                                    End If
                                    ' recreate events 
                                    Painting()
                                Else
                                    ' renew collapsed 
                                    trackitem.Tag.Collapsed = Not trackitem.Tag.Collapsed
                                    ' save collapsed 
                                    SetGroup(trackitem.Tag.Id,
                                             trackitem.Tag.Collapsed,
                                             mAddNewGroups)
                                    ' renew events 
                                    Painting()
                                End If
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupColumn
                                ' Clicking a column header passes its column object to
                                ' GroupColumnClicked; a column without a tag is ignored.
                                If trackitem.Tag Is Nothing Then Continue For
                                GroupColumnClicked(trackitem.Tag)
                            ' These styles all carry an xml_node and report it unchanged through
                            ' ItemClicked.
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Ware, ui_draw.uiSTYLES_TRACKED_ITEM.Modification, ui_draw.uiSTYLES_TRACKED_ITEM.ModificationLink, ui_draw.uiSTYLES_TRACKED_ITEM.Weapon
                                Dim ware As xml_node = trackitem.Tag
                                RaiseEvent_ItemClicked(ware)
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.ClipboardText
                                ' Clipboard.SetText throws for empty text or a busy clipboard.
                                ' Either case is ignored, and nothing is copied.
                                Try
                                    Clipboard.SetText(trackitem.Tag)
                                Catch ex As Exception
                                End Try
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Faction, ui_draw.uiSTYLES_TRACKED_ITEM.FactionLink
                                Dim factionInst As xml_node = trackitem.Tag
                                RaiseEvent_ItemClicked(factionInst)
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Coalition
                                Dim coalitionInst As xml_node = trackitem.Tag
                                RaiseEvent_ItemClicked(coalitionInst)
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Licence
                                Dim licenceInst As xml_node = trackitem.Tag
                                RaiseEvent_ItemClicked(licenceInst)
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.ShipModelLink
                                Dim shipInst As xml_node = trackitem.Tag
                                RaiseEvent_ItemClicked(shipInst)
                            ' The ship's "code" is stored in mSelectedItem before the click is
                            ' reported.
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Ship
                                Dim shipInst As xml_node = trackitem.Tag
                                ' renew selected ship 
                                mSelectedItem = shipInst("code")
                                RaiseEvent_ItemClicked(shipInst)
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.DropList
                                ' Start DropList
                                ' get track object item 
                                If trackitem.Tag IsNot Nothing Then
                                    ' test type of dropdown
                                    If TypeOf trackitem.Tag Is xml_node Then
                                        ' The node's "class" chooses the part list. The exception
                                        ' is a node whose "name" contains "thruster": it is
                                        ' treated as a thruster whatever its class, so an
                                        ' engine-class node named "x_thruster_1" gets the
                                        ' thrusters list.
                                        Dim tagClass As String = trackitem.Tag("class")
                                        ' create dropdown type
                                        Dim tagType As String = ""
                                        If trackitem.Tag("name").Contains("thruster") Then tagClass = "thruster"

                                        ' Class to list kind: engine→engines, thruster→thrusters,
                                        ' shieldgenerator→shields, weapon→weapons, turret→turrets,
                                        ' launcher→missiles, shield→group_shield. Any other class
                                        ' leaves tagType empty.
                                        Select Case tagClass.ToLower.Trim
                                            Case "engine"
                                                tagType = "engines"
                                            Case "thruster"
                                                tagType = "thrusters"
                                            Case "shieldgenerator"
                                                tagType = "shields"
                                            Case "weapon"
                                                tagType = "weapons"
                                            Case "turret"
                                                tagType = "turrets"
                                            Case "launcher"
                                                tagType = "missiles"
                                            Case "shield"
                                                tagType = "group_shield"
                                        End Select

                                        ' create list of variants
                                        Dim selected_dl_item As Integer = -1
                                        Dim dropListData As Collection = Nothing

                                        ' For engines, thrusters and shields, the list kind is
                                        ' written into the node's "tag" attribute before
                                        ' SetDropListItem runs; the attribute stays on the tracked
                                        ' node. Each candidate becomes a row with its translated
                                        ' identification name, an Index equal to its 1-based
                                        ' position, and that position as its collection key.
                                        If tagType = "engines" Or tagType = "thrusters" Or tagType = "shields" Then
                                            trackitem.Tag("tag") = tagType
                                            ' create drop list 
                                            SetDropListItem(trackitem.Tag, selected_dl_item)
                                            ' test coll
                                            If mDropListItems Is Nothing Then Exit Sub
                                            ' create drop list
                                            dropListData = New Collection
                                            For i = 1 To mDropListItems.Count
                                                Dim dlItem As New Form_DropList.DropListItem
                                                With dlItem
                                                    .Name = Languages.GetText(mDropListItems(i)("properties.identification.name"))
                                                    .Index = i
                                                    .ForeColor = mForeColor
                                                    .Tag = mDropListItems(i)
                                                End With
                                                dropListData.Add(dlItem, i)
                                            Next
                                            ' add empty 
                                            Dim dlItem_ As New Form_DropList.DropListItem
                                            ' A final gray row carries a new "macro" node of class
                                            ' "empty" with the list kind and the slot's
                                            ' "connection". With 5 candidates, this row gets Index
                                            ' and key 6.
                                            Dim empty_part As New xml_node("macro")
                                            empty_part("tag") = tagType
                                            empty_part("connection") = trackitem.Tag("connection")
                                            empty_part("class") = "empty"
                                            With dlItem_
                                                .Name = Languages.GetText("{1001,7906}")
                                                .Index = mDropListItems.Count + 1
                                                .ForeColor = Color.Gray
                                                .Tag = empty_part
                                            End With
                                            dropListData.Add(dlItem_, mDropListItems.Count + 1)
                                        End If

                                        ' Weapons, turrets, missiles and group shields build the
                                        ' same rows. Missiles get no empty row, so their list
                                        ' holds exactly the candidates.
                                        If tagType = "weapons" Or tagType = "turrets" Or tagType = "missiles" Or tagType = "group_shield" Then
                                            trackitem.Tag("tag") = tagType

                                            ' create drop list 
                                            SetDropListItem(trackitem.Tag, selected_dl_item)
                                            ' test coll
                                            If mDropListItems Is Nothing Then Exit Sub
                                            ' create drop list
                                            dropListData = New Collection
                                            For i = 1 To mDropListItems.Count
                                                Dim dlItem As New Form_DropList.DropListItem
                                                With dlItem
                                                    .Name = Languages.GetText(mDropListItems(i)("properties.identification.name"))
                                                    .Index = i
                                                    .ForeColor = mForeColor
                                                    .Tag = mDropListItems(i)
                                                End With
                                                dropListData.Add(dlItem, i)
                                            Next
                                            ' add empty 
                                            If Not tagType = "missiles" Then
                                                Dim dlItem_ As New Form_DropList.DropListItem
                                                Dim empty_part As New xml_node("macro")
                                                empty_part("tag") = tagType
                                                empty_part("connection") = trackitem.Tag("connection")
                                                empty_part("class") = "empty"
                                                With dlItem_
                                                    .Name = Languages.GetText("{1001,7906}")
                                                    .Index = mDropListItems.Count + 1
                                                    .ForeColor = Color.Gray
                                                    .Tag = empty_part
                                                End With
                                                dropListData.Add(dlItem_, mDropListItems.Count + 1)
                                            End If
                                        End If

                                        ' Parameter lists use each candidate's "name" field and
                                        ' add no empty row. tagType stays empty, so SetList
                                        ' receives "" as the list kind.
                                        If tagClass = "list_item_param" Then
                                            ' create drop list 
                                            SetDropListItem(trackitem.Tag, selected_dl_item)
                                            ' test coll
                                            If mDropListItems Is Nothing Then Exit Sub
                                            ' create drop list
                                            dropListData = New Collection
                                            For i = 1 To mDropListItems.Count
                                                Dim dlItem As New Form_DropList.DropListItem
                                                With dlItem
                                                    .Name = Languages.GetText(mDropListItems(i)("name"))
                                                    .Index = i
                                                    .ForeColor = mForeColor
                                                    .Tag = mDropListItems(i)
                                                End With
                                                dropListData.Add(dlItem, i)
                                            Next
                                        End If

                                        ' prepare listOfProgramms
                                        If dropListData Is Nothing Then Exit Sub

                                        ' get track rect  
                                        mDropList = New Form_DropList
                                        ' SetList receives the rows, the initial index, the list
                                        ' kind, and the selected parameter name and units.
                                        mDropList.SetList(dropListData, selected_dl_item, tagType,
                                                          mDropListItemSelectedParam, mDropListItemSelectedParamUnits)
                                        Dim rect As Rectangle = Container.RectangleToScreen(trackitem.TrackRect)
                                        ' The picker is as wide as the item and opens in screen
                                        ' coordinates one pixel above the item's bottom edge, so
                                        ' the two overlap by one pixel.
                                        mDropList.ShowDropList(rect.Width, rect.X, rect.Y + trackitem.TrackRect.Height - 1)
                                        ' End DropList
                                    ElseIf TypeOf trackitem.Tag Is Object() Then
                                        ' Array tags leave the picker to the page's
                                        ' DropList_Activate override.
                                        DropList_Activate(trackitem, trackitem.Tag)
                                    End If
                                End If
                            ' SVG buttons carry {button id, payload[, extra]}, and Shift is
                            ' cleared first. The payload type then chooses the reaction. An
                            ' xml_node raises ButtonClicked and calls GroupButtonClicked with a
                            ' one-element array. An Object() calls GroupButtonClicked with itself
                            ' and, unless the id is "button_exclam", raises ItemChanged with its
                            ' first element. A uiGROUP raises ButtonClicked with {group, Tag(2)}.
                            ' Anything else raises ButtonClicked, and a Collection with an extra
                            ' element also calls GroupButtonClicked with {payload, extra}.
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.SVGButton
                                ' test if 
                                If trackitem.Tag IsNot Nothing Then
                                    ' clear shirt flag
                                    mShiftPressed = False
                                    ' get tag 
                                    Dim obj As Object = trackitem.Tag(1)
                                    ' get source
                                    If TypeOf trackitem.Tag(0) Is String Then
                                        ' check for clear command
                                        If trackitem.Tag(0) = "button_export" Then
                                            ' The export hook runs in addition to the dispatch
                                            ' below, not instead of it.
                                            ExportButton_Click(obj)
                                        End If
                                        ' test what 
                                        If TypeOf obj Is xml_node Then
                                            ' raise button clicked
                                            RaiseEvent ButtonClicked(trackitem.Tag(0), obj, e.Button)
                                            ' raise group button clicked
                                            GroupButtonClicked(trackitem.Tag(0), {trackitem.Tag(1)})
                                        ElseIf TypeOf obj Is Object() Then
                                            ' raise group button clicked
                                            GroupButtonClicked(trackitem.Tag(0), trackitem.Tag(1))
                                            ' check data to update scheme
                                            If Not trackitem.Tag(0) = "button_exclam" Then RaiseEvent ItemChanged(obj(0))
                                        ElseIf TypeOf obj Is ui_draw.uiGROUP Then
                                            ' raise button clicked
                                            RaiseEvent ButtonClicked(trackitem.Tag(0), {obj, trackitem.Tag(2)}, e.Button)
                                        Else
                                            ' raise button clicked
                                            RaiseEvent ButtonClicked(trackitem.Tag(0), obj, e.Button)
                                            ' test on nested item 
                                            If TypeOf obj Is Collection AndAlso trackitem.Tag.Length > 2 Then
                                                ' raise group button clicked
                                                GroupButtonClicked(trackitem.Tag(0), {trackitem.Tag(1), trackitem.Tag(2)})
                                            End If
                                        End If
                                    End If
                                End If
                            ' Stations, modules and complexes store their "key" in mSelectedItem,
                            ' which decides which module looks selected in the next drawing.
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Station, ui_draw.uiSTYLES_TRACKED_ITEM.StationModule, ui_draw.uiSTYLES_TRACKED_ITEM.Complex
                                If trackitem.Tag IsNot Nothing Then
                                    Dim station As xml_node = trackitem.Tag
                                    mSelectedItem = station("key")
                                    RaiseEvent_ItemClicked(trackitem.Tag)
                                End If
                            ' A checkbox flips the boolean attribute named by Tip. A node tag then
                            ' reports the node through ItemChanged. A three-element tag first
                            ' calls the public method named in element 1 through CallByName, when
                            ' one is given, and raises ItemChanged only when element 2 is True.
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.CheckBox
                                ' test Tag 
                                If trackitem.Tag IsNot Nothing Then
                                    ' define xml item 
                                    Dim item As xml_node = Nothing
                                    ' test what kind of tag is 
                                    If TypeOf trackitem.Tag Is xml_node Then
                                        item = trackitem.Tag
                                        ' renew state
                                        item(trackitem.Tip) = Not item(trackitem.Tip)
                                        ' raise event 
                                        RaiseEvent ItemChanged(item)
                                    ElseIf TypeOf trackitem.Tag Is Object() AndAlso trackitem.Tag.Length = 3 Then
                                        item = trackitem.Tag(0)
                                        ' renew state
                                        item(trackitem.Tip) = Not item(trackitem.Tip)
                                        ' raise command if exits 
                                        If trackitem.Tag(1) IsNot Nothing Then CallByName(Me, trackitem.Tag(1), CallType.Method)
                                        ' raise event 
                                        If trackitem.Tag(2) Then RaiseEvent ItemChanged(item)
                                    Else 'skip name checkbox
                                        Continue For
                                    End If
                                End If
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.StationsBar
                                ' The stations bar reports the fixed string "station_bar" instead
                                ' of a node.
                                RaiseEvent_ItemClicked("station_bar")
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Sector
                                Dim sector As xml_node = trackitem.Tag
                                RaiseEvent_ItemClicked(sector)
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.MapTarget
                                ' The node in Tag(2) is wrapped in a new "node" of class
                                ' "map_object", stored in its "target" attribute, and the wrapper
                                ' is what gets reported.
                                If trackitem.Tag IsNot Nothing Then
                                    ' create map_object node
                                    Dim target As xml_node = trackitem.Tag(2)
                                    Dim map_object As New xml_node("node")
                                    map_object("class") = "map_object"
                                    map_object("target") = target
                                    RaiseEvent_ItemClicked(map_object)
                                End If
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Clickable
                                If trackitem.Tag IsNot Nothing Then
                                    RaiseEvent_ItemClicked(trackitem.Tag)
                                End If
                            ' Styles not listed, such as ValueBox and the ship tooltip styles, do
                            ' nothing on click.
                            Case Else
                        End Select
                    End If
                Next
            End If

            ' raise Got Focus event
            RaiseEvent GotFocus(Me)
        End If
    End Sub

    ''' <summary>
    ''' Only SVG buttons whose payload is an Object() react to a double click:
    ''' GroupButtonDoubleClicked receives the id and array, then ItemChanged reports element 0.
    ''' WinForms raises MouseClick for the first click of the pair, so GroupButtonClicked has
    ''' already run once by then.
    ''' </summary>
    Protected Overridable Sub MouseDoubleClick(sender As Object, e As MouseEventArgs)
        If mEventEnabled Then
            ' focus on container 
            Container = CType(sender, Panel)
            Container.Focus()

            If mTrackedItems IsNot Nothing Then
                For Each trackitem As ui_draw.uiTRACKED_ITEM In mTrackedItems
                    ' is contains
                    If trackitem.TrackRect.Contains(e.Location) Then
                        Select Case trackitem.Style
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.SVGButton
                                ' test if 
                                If trackitem.Tag IsNot Nothing Then
                                    ' get tag 
                                    Dim obj As Object = trackitem.Tag(1)
                                    ' get source
                                    If TypeOf trackitem.Tag(0) Is String AndAlso TypeOf obj Is Object() Then
                                        ' Replace to group button 
                                        GroupButtonDoubleClicked(trackitem.Tag(0), trackitem.Tag(1))
                                        ' renew params
                                        RaiseEvent ItemChanged(obj(0))
                                    End If
                                End If
                        End Select
                    End If
                Next
            End If

            ' raise Got Focus event
            RaiseEvent GotFocus(Me)
        End If
    End Sub

    ''' <summary>
    ''' Arms auto-repeat for SVG buttons whose payload is an Object() starting with an xml_node.
    ''' Other buttons and styles do nothing here, and no GotFocus is raised.
    ''' </summary>
    Protected Overridable Sub MouseDown(sender As Object, e As MouseEventArgs)
        If mEventEnabled Then
            ' focus on container 
            Container = CType(sender, Panel)
            Container.Focus()

            If mTrackedItems IsNot Nothing Then
                For Each trackitem As ui_draw.uiTRACKED_ITEM In mTrackedItems
                    ' is contains
                    If trackitem.TrackRect.Contains(e.Location) Then
                        Select Case trackitem.Style
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.SVGButton
                                ' test if 
                                If trackitem.Tag IsNot Nothing Then
                                    ' get tag 
                                    Dim obj As Object = trackitem.Tag(1)
                                    ' get source
                                    If TypeOf trackitem.Tag(0) Is String And TypeOf obj Is Object() _
                                            AndAlso TypeOf obj(0) Is xml_node Then
                                        ' enable click button flag
                                        mHoldButton = True
                                        ' set hold button to command for some seconds 
                                        If holdTimer IsNot Nothing Then
                                            holdTimer.Stop()
                                            holdTimer.Dispose()
                                        End If
                                        holdTimer = New Timer
                                        AddHandler holdTimer.Tick, AddressOf holderTimerTick
                                        Dim params() As Object = {trackitem.Tag(0), trackitem.Tag(1)}
                                        ' The tick handler calls GroupButtonClicked by name, with
                                        ' params spread as its two arguments. This works because
                                        ' that method is Public.
                                        holdTimer.Tag = {"GroupButtonClicked", params}
                                        ' The first repeat comes after 400 ms, so a normal click
                                        ' is released before any tick and only MouseClick acts.
                                        holdTimer.Interval = 400
                                        holdTimer.Start()
                                    End If
                                End If
                        End Select
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Releasing the button stops the auto-repeat and repaints. This covers releases that produce
    ''' no MouseClick, such as releasing outside the panel.
    ''' </summary>
    Protected Overridable Sub MouseUp(sender As Object, e As MouseEventArgs)
        ' stop hold timer
        If holdTimer IsNot Nothing Then
            holdTimer.Stop()
            holdTimer.Dispose()
            holdTimer = Nothing
            mHoldButton = False
            ' repaint event
            Painting()
        End If
    End Sub

    Protected Overridable Sub KeyDown(sender As Object, e As KeyEventArgs)
        ' Shift is latched on the first KeyDown that has it held; repeated KeyDowns change
        ' nothing.
        If e.Shift And Not mShiftPressed Then mShiftPressed = True
    End Sub

    Protected Overridable Sub KeyUp(sender As Object, e As KeyEventArgs)
        ' The latch is cleared once a KeyUp arrives with Shift no longer held.
        If Not e.Shift And mShiftPressed Then mShiftPressed = False
    End Sub

    Protected Sub LostFocus()
        ' Losing focus clears the latch, since the matching KeyUp may go to another control.
        If mShiftPressed Then mShiftPressed = False
    End Sub

    ''' <summary>
    '''     Event on scrollling page.
    ''' </summary>
    Protected Overridable Sub Scrolling(sender As Object)
        ' Scroll bar handler. The sender becomes Scroll before repainting, so Painting reads the
        ' new value. GotFocus is raised only when a Container is known.
        If mEventEnabled Then
            ' get Scroll item
            Scroll = CType(sender, myVScrollBar)
            ' repaint event
            Painting()
            ' focus on container 
            If Container IsNot Nothing Then
                Container.Focus()
                ' raise Got Focus event
                RaiseEvent GotFocus(Me)
            End If
        End If
    End Sub

    ''' <summary>
    '''     Event on filtering list.
    ''' </summary>
    Protected Sub FilterChanged(sender As Object, e As EventArgs)
        ' Debounce: the first change creates a 200 ms timer, and each further change restarts it.
        ' Filtering therefore runs once, 200 ms after the last keystroke, with the trimmed text;
        ' typing "arg" quickly produces a single Filtering("arg").
        If mEventEnabled Then
            If inputTimer Is Nothing And Filter IsNot Nothing Then
                inputTimer = New Timer
                AddHandler inputTimer.Tick, AddressOf inputTimerTick
                inputTimer.Interval = 200
                inputTimer.Start()
            ElseIf inputTimer IsNot Nothing Then
                inputTimer.Stop()
                inputTimer.Start()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Receives the trimmed filter text, which is "" when the box is cleared or holds only spaces.
    ''' The base does nothing.
    ''' </summary>
    Protected Overridable Sub Filtering(mask As String)
    End Sub

    ''' <summary>
    ''' Called from clicks and from the hold timer's repeats, so an override may run many times for
    ''' one press. It is Public so CallByName can reach it.
    ''' </summary>
    Public Overridable Sub GroupButtonClicked(buttonId As String, obj() As Object)
    End Sub

    ''' <summary>
    ''' Called from MouseDoubleClick with the button id and its Object() payload.
    ''' </summary>
    Public Overridable Sub GroupButtonDoubleClicked(buttonId As String, obj() As Object)
    End Sub

End Class
