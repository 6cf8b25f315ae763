' Draws a scrollable, filterable list of ships, arranged in collapsible groups, onto a panel using
' a memory buffer. The constructor wires the panel, scroll bar and filter box events and builds
' the group tree from module_ship.Ships. Every rebuild goes through GetShipGroups, which passes
' the shared mGroupsState so group states carry over. Painting walks the tree through Paint_Group
' and Paint_Ship; both advance one vertical offset by reference and register tracked items for the
' drawn rows. SetSelection rebuilds the tree, expands the path to a ship, paints once to learn the
' ship's position, and then scrolls so the ship is centred.
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D

Public Class page_ShipList : Inherits ui_Page_Template

    Private mShip As xml_node

#Region "Initialization"

    ''' <summary>
    ''' Handlers are attached only for controls that are supplied, so any of the three may be
    ''' Nothing. Colours fall back to black on white when there is no container.
    ''' </summary>
    Public Sub New(ByVal container As Panel, ByVal scroll As myVScrollBar, ByVal filter As TextBox)

        Me.Container = container
        Me.Scroll = scroll
        Me.Filter = filter

        mForeColor = Color.Black
        mBackColor = Color.White

        If Me.Container IsNot Nothing Then
            mForeColor = Me.Container.ForeColor
            mBackColor = Me.Container.BackColor
            AddHandler Me.Container.Paint, AddressOf Paint
            AddHandler Me.Container.MouseMove, AddressOf MouseMove
            AddHandler Me.Container.MouseLeave, AddressOf MouseLeave
            AddHandler Me.Container.MouseWheel, AddressOf MouseWheel
            AddHandler Me.Container.MouseClick, AddressOf MouseClick
        End If

        If Me.Scroll IsNot Nothing Then
            scroll.Value = 0L
            scroll.Maximum = 0L
            scroll.Minimum = 0L
            AddHandler Me.Scroll.ValueChanged, AddressOf Scrolling
            AddHandler Me.Scroll.Scrolling, AddressOf Scrolling
        End If

        If Me.Filter IsNot Nothing Then
            ' The text is cleared before the TextChanged handler is attached, so this does not
            ' trigger filtering.
            Me.Filter.Text = ""
            AddHandler Me.Filter.TextChanged, AddressOf FilterChanged
        End If

        mGroupsState = New Collection

        GetShipGroups(module_ship.Ships)

        mEventEnabled = True

    End Sub

#End Region

#Region "Properties"

    Public Property Ship() As xml_node
        Get
            Return mShip
        End Get
        Set(ByVal sl As xml_node)
            mEventEnabled = True
            ' Repaints only when the new ship's name differs from the current one, so assigning
            ' the same ship again draws nothing.
            If mShip Is Nothing OrElse Not mShip("name") = sl("name") Then
                mShip = sl
                Painting()
            End If
        End Set
    End Property

#End Region

#Region "Painting"

    Protected Overrides Sub Painting()

        If Container Is Nothing Then Return

        Dim lScrollPosition As Long = 0
        If Scroll IsNot Nothing Then lScrollPosition = Scroll.Value
        ' dy starts in client coordinates. With a top padding of 4 and a scroll value of 100,
        ' drawing begins at -96. Rows above the view are still walked, so dy ends at the bottom of
        ' all content.
        Dim dy As Integer = Container.Padding.Top - lScrollPosition
        Dim dx As Integer = Container.Padding.Left

        InitTrackedItems()

        Dim lMemoryBuffer As BufferedGraphics
        Dim lMemoryGraphics As Graphics
        Dim lContainerGraphics As Graphics = Nothing
        Dim lPenBorder As Pen

        Try
            lContainerGraphics = Container.CreateGraphics
            lMemoryBuffer = BufferedGraphicsManager.Current.Allocate(lContainerGraphics, Container.DisplayRectangle)
            lMemoryGraphics = lMemoryBuffer.Graphics
        Catch ex As Exception
            If lContainerGraphics IsNot Nothing Then lContainerGraphics.Dispose()
            Return
        End Try

        lPenBorder = New Pen(Color.LightGray, 1)

        lMemoryGraphics.Clear(mBackColor)

        '   draw list
        If mGroups IsNot Nothing Then
            For Each item In mGroups

                If TypeOf item Is uiGROUP Then
                    ' A top-level group with no Tag is skipped entirely, including its children
                    ' and its height.
                    If CType(item, uiGROUP).Tag IsNot Nothing Then Paint_Group(lMemoryGraphics, dx, dy, item)

                ElseIf TypeOf item Is xml_node Then
                    Paint_Ship(lMemoryGraphics, dx, dy, CType(item, xml_node))
                End If

            Next
        End If

        lMemoryBuffer.Render(lContainerGraphics)

        lPenBorder.Dispose()
        lMemoryGraphics.Dispose()
        lMemoryBuffer.Dispose()
        lContainerGraphics.Dispose()

        ' The final dy marks the bottom of the content in client coordinates and is passed to
        ' UpdateScroll with the position used for this frame.
        If Not mEventEnabled Then Return
        UpdateScroll(lScrollPosition, dy)

    End Sub

    Private Sub Paint_Group(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal group As uiGROUP)

        Dim lTrackedItems() As uiTRACKED_ITEM = Nothing
        Dim lRectangle As Rectangle = uiGetRectangle(dx, dy, 1L, uiSIZE_GROUP_HEIGHT)

        SetGroup(group.Tag.Name, group.Collapsed, False)

        ' Only rows that intersect the visible clip are drawn and tracked. dy still advances
        ' below, so hidden rows keep their place.
        If Not RectangleF.Intersect(g.VisibleClipBounds, lRectangle).IsEmpty Then
            lRectangle.Width = g.VisibleClipBounds.Width - dx - 5
            lTrackedItems = uiDraw_GroupCaption(True, Languages.GetText(group.Tag!name) & " (" & ShipsInGroup(group) & ")", Nothing, group.Collapsed, g, lRectangle, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            lTrackedItems(0).Tag = group
            mTrackedItems.Add(lTrackedItems(0))
            ' The second tracked item is registered, with a tooltip, only when it has tip text.
            If lTrackedItems(1).Tip.Length Then
                lTrackedItems(1).ToolTip = New ToolTip
                mTrackedItems.Add(lTrackedItems(1))
            End If
        End If

        dy = dy + uiSIZE_GROUP_HEIGHT

        ' VB reads this as (g Is Nothing) Or ((Not Collapsed) And (Count <> 0)), so children are
        ' walked when the group is expanded and non-empty.
        If g Is Nothing Or Not group.Collapsed And group.Items.Count <> 0 Then

            mNextItemIsOdd = False

            For Each item In group.Items

                ' Striping toggles for each child and restarts after a nested group. For ships A
                ' and B, then a subgroup, then ship C, the flag is True, False, reset, True. A and
                ' C get the plain back colour and B gets the even colour.
                mNextItemIsOdd = Not mNextItemIsOdd

                If TypeOf item Is uiGROUP Then
                    Paint_Group(g, dx + uiSIZE_CELL_HEIGHT, dy, item)
                    mNextItemIsOdd = False

                ElseIf TypeOf item Is xml_node Then
                    Paint_Ship(g, dx + uiSIZE_CELL_HEIGHT, dy, item)
                End If
            Next

        End If

    End Sub

    Private Sub Paint_Ship(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal ship As xml_node)

        Dim lTrackedItems() As uiTRACKED_ITEM = Nothing
        Dim lRectangle As Rectangle = uiGetRectangle(dx, dy, 1L, uiSIZE_GROUP_HEIGHT)

        ' During SetSelection, the matching ship's position is stored in content coordinates by
        ' adding the scroll value back to dy.
        If mItemForSearch IsNot Nothing AndAlso mItemForSearch.Id = ship!name Then
            mItemForSearch.Position = dy + If(Scroll Is Nothing, 0, Scroll.Value)
            mItemForSearch.Founded = True
        End If

        If Not RectangleF.Intersect(g.VisibleClipBounds, lRectangle).IsEmpty Then

            Dim lBkColor As Color = mBackColor
            If Not mNextItemIsOdd Then lBkColor = mEvenBackColor
            lRectangle.Width = g.VisibleClipBounds.Width - dx - 5
            Dim lSelected As Boolean = False
            If mShip IsNot Nothing AndAlso mShip!name = ship!name Then lSelected = True
            Dim lIcon As String = ship("properties.identification.icon")
            lTrackedItems = uiDraw_GroupItem(True, Languages.GetText(ship("properties.identification.name")), Nothing, g, lRectangle, uiF_NORMAL, lBkColor, Color.DarkCyan, False, False, False, lSelected, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, New Object() {lIcon, Color.DarkCyan, Nothing}, Nothing, True)
            ' Only the text parts are kept. They are retyped as Ship items that carry the node and
            ' its selected state.
            For Each lItem In lTrackedItems
                Select Case lItem.Style
                    Case uiSTYLES_TRACKED_ITEM.Text
                        lItem.Selected = lSelected
                        lItem.Tag = ship
                        lItem.Style = uiSTYLES_TRACKED_ITEM.Ship
                        If lItem.Tip.Length Then lItem.ToolTip = New ToolTip
                        mTrackedItems.Add(lItem)
                End Select
            Next
        End If

        dy = dy + lRectangle.Height

    End Sub

#End Region

#Region "Public Functions"

    Public Sub SetSelection(ByVal ship As xml_node)

        ' Clearing the box raises TextChanged only when it held text. The list is rebuilt
        ' unfiltered either way.
        If Filter IsNot Nothing Then Filter.Text = ""

        GetShipGroups(module_ship.Ships)

        If mGroups Is Nothing Or Scroll Is Nothing Then Return

        Dim lText As String = ship!name
        ' A node with no name is searched by its macro value instead.
        If lText Is Nothing Then lText = ship!macro

        Dim lResult As Boolean = False
        mItemForSearch = New SearchingGroupItem(lText)

        Dim lItem As xml_node = Nothing

        For Each item In mGroups
            ' Top-level groups are tried in order. The first that reports success expands the path
            ' and returns the node in lItem.
            If TypeOf item Is uiGROUP Then lResult = CType(item, uiGROUP).ExpandItemGroup(lText, lItem, Nothing)
            If lResult Then Exit For
        Next

        mShip = lItem

        ' This paint fills in mItemForSearch.Position, so it must run before the centring step.
        Painting()


        Dim lClientHeight As Integer = Container.Height - Container.Padding.Top - Container.Padding.Bottom
        ' Centres the row. With the ship at 500, a client height of 300 and a group height of 20,
        ' the target is 500 - 140 = 360, which is then clamped to the scroll range.
        Dim lPosition As Long = mItemForSearch.Position - (lClientHeight - uiSIZE_GROUP_HEIGHT) / 2

        If lPosition < Scroll.Minimum Then lPosition = Scroll.Minimum
        If lPosition > Scroll.Maximum Then lPosition = Scroll.Maximum
        Scroll.Value = lPosition

        ' Clearing the search item stops later paints from recording positions.
        mItemForSearch = Nothing

    End Sub

#End Region

#Region "Data Info"

    Private mFilterMask As String = Nothing

    ''' <summary>
    ''' An empty mask means no filter. Applying a filter saves each group's State once, so later
    ''' keystrokes keep the value from before filtering, and then forces State to False. Clearing
    ''' the filter restores the saved values and forgets them.
    ''' </summary>
    Protected Overrides Sub Filtering(ByVal mask As String)
        If mask.Length = 0 Then mask = Nothing
        mFilterMask = mask
        If mask Is Nothing Then
            For Each state As GroupState In mGroupsState
                If state.RestoreToState IsNot Nothing Then
                    state.State = CBool(state.RestoreToState)
                    state.RestoreToState = Nothing
                End If
            Next
        Else
            For Each state As GroupState In mGroupsState
                If state.RestoreToState Is Nothing Then state.RestoreToState = state.State
                state.State = False
            Next
        End If
        GetShipGroups(module_ship.Ships, mask)
        Painting()

    End Sub

    ''' <summary>
    ''' Rebuilds with the mask last given to Filtering, so a refresh keeps the current filter.
    ''' </summary>
    Public Sub Update()
        GetShipGroups(module_ship.Ships, mFilterMask)
        Painting()
    End Sub

    Private Sub GetShipGroups(ByVal source As Collection, Optional ByVal mask As String = Nothing)
        Dim lStopWatch As Stopwatch = New Stopwatch
        lStopWatch.Start()
        ' mGroupsState is passed to the list builder so that per-group states carry into the new
        ' tree.
        mGroups = module_ship.GetShipsList(source, mGroupsState, mask)
        lStopWatch.Stop()

    End Sub

    ''' <summary>
    ''' Counts ship nodes recursively and does not count group nodes themselves. A group holding 2
    ''' ships and a subgroup of 3 ships reports 5.
    ''' </summary>
    Private Function ShipsInGroup(ByVal group As uiGROUP) As Integer
        Dim lResult As Integer = 0
        If group.Items.Count Then
            For Each item In group.Items
                If TypeOf item Is uiGROUP Then
                    lResult = lResult + ShipsInGroup(item)
                ElseIf TypeOf item Is xml_node Then
                    lResult = lResult + 1
                End If
            Next
        End If
        Return lResult
    End Function

#End Region

End Class
