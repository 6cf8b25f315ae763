' Draws a scrollable list of complexes into a panel and records the clickable regions of each
' header. The constructor wires the panel, scroll bar and filter box events and builds the group
' collection. The property setters change the selection or processing state and then repaint.
' Painting moves to the UI thread if needed and draws each group of class "complex" through
' Paint_Complex into an off-screen buffer. It then copies the buffer to the screen and passes the
' final vertical offset to UpdateScroll; Paint_Complex advances that shared offset through its
' ByRef dy while drawing headers, stations and ship subgroups.
Imports System.IO
Imports System.Text.RegularExpressions

Partial Public Class page_ComplexList : Inherits ui_Page_Template

    Private mSyncLock As Object = New Object()

    Public Sub New(container As Panel, scroll As myVScrollBar, filter As TextBox)
        Me.Container = container
        Me.Scroll = scroll
        Me.Filter = filter

        ' These colours are used when no container is given; otherwise the container's colours
        ' replace them below.
        mForeColor = Color.Black
        mBackColor = Color.White
        If (Not Me.Container Is Nothing) Then
            mForeColor = Me.Container.ForeColor
            mBackColor = Me.Container.BackColor

            AddHandler Me.Container.Paint, AddressOf Paint
            AddHandler Me.Container.MouseMove, AddressOf MouseMove
            AddHandler Me.Container.MouseLeave, AddressOf MouseLeave
            AddHandler Me.Container.MouseWheel, AddressOf MouseWheel
            AddHandler Me.Container.MouseClick, AddressOf MouseClick
            AddHandler Me.Container.MouseDoubleClick, AddressOf MouseDoubleClick
            AddHandler Me.Container.MouseDown, AddressOf MouseDown
            AddHandler Me.Container.MouseUp, AddressOf MouseUp
            AddHandler Me.Container.KeyUp, AddressOf KeyUp
            AddHandler Me.Container.KeyDown, AddressOf KeyDown
            ' The lambda adapts the event's signature to the parameterless LostFocus method.
            AddHandler Me.Container.LostFocus, Sub() LostFocus()
        End If

        If (Not Me.Scroll Is Nothing) Then
            ' The range is zeroed before the handlers are attached, so this reset never raises
            ' Scrolling.
            scroll.Value = 0
            scroll.Maximum = 0
            scroll.Minimum = 0

            AddHandler Me.Scroll.ValueChanged, AddressOf Scrolling
            AddHandler Me.Scroll.Scrolling, AddressOf Scrolling
        End If

        If (Not Me.Filter Is Nothing) Then
            ' The box is cleared before TextChanged is attached, so construction fires no filter
            ' event.
            Me.Filter.Text = ""

            AddHandler Me.Filter.TextChanged, AddressOf FilterChanged
        End If

        mGroupsState = New Collection()
        mGroups = New Collection()

        ' Groups are built from the current mask before anything can call Painting.
        GetStationsGroups(mFilterMask)

        ' This is set last; Painting calls UpdateScroll only while this flag is true.
        mEventEnabled = True
    End Sub

    Public WriteOnly Property NeedUpdateGroups() As Boolean
        Set(value As Boolean)
            ' The flag is only stored here; the next SelectedItemKey assignment reads it and
            ' rebuilds the groups before repainting.
            mNeedUpdateGroups = value
        End Set
    End Property

    Public Property SelectedItemKey() As String
        Get
            Return mSelectedItem
        End Get
        Set(value As String)
            mSelectedItem = value

            ' The flag is not cleared here, so every later selection rebuilds the groups while it
            ' stays true.
            If (mNeedUpdateGroups) Then GetStationsGroups(mFilterMask)

            Painting()
        End Set
    End Property

    Public WriteOnly Property ProcessingComplexKey() As String
        Set(value As String)
            mProcessingComplexKey = value

            Painting()
        End Set
    End Property

    Public WriteOnly Property ProcessingOperation() As String
        Set(value As String)
            mProcessingOperation = value

            Painting()
        End Set
    End Property

    Protected Overrides Sub Painting()
        If (Not Me.Container Is Nothing) Then
            ' Invoke below is synchronous, so a call from a worker thread returns only after the
            ' UI thread has painted.
            If (Not Me.Container.InvokeRequired) Then
                Dim t As Stopwatch = New Stopwatch()
                t.Start()

                Dim ds As Long = 0
                If (Not Me.Scroll Is Nothing) Then
                    ds = Me.Scroll.Value
                End If
                ' Content is shifted up by the scroll value: with top padding 4 and scroll 100,
                ' the first header starts at y = -96.
                Dim dy As Integer = Me.Container.Padding.Top - ds
                Dim dx As Integer = Me.Container.Padding.Left

                ' Called before any Paint_ method adds hit-test items to mTrackedItems during this
                ' pass.
                Call InitTrackedItems()

                Dim b As BufferedGraphics = Nothing
                Dim g As Graphics = Nothing
                Dim cg As Graphics = Nothing
                Try
                    cg = Me.Container.CreateGraphics
                    b = BufferedGraphicsManager.Current.Allocate(cg, CType(Me.Container, System.Windows.Forms.ScrollableControl).DisplayRectangle)
                    g = b.Graphics
                Catch ex As Exception
                    ' If the buffer cannot be allocated, the method returns without drawing or
                    ' updating the scroll bar.
                    If (cg IsNot Nothing) Then cg.Dispose()
                    Exit Sub
                End Try
                Dim p As Pen = New Pen(Color.LightGray, 1)
                g.Clear(Me.mBackColor)

                ' draw groups
                If (Not mGroups Is Nothing) Then
                    For Each o In mGroups
                        If (TypeOf (o) Is uiGROUP AndAlso o.Tag IsNot Nothing) Then
                            ' Only groups of class "complex" are drawn; other classes add no
                            ' height to dy.
                            Select Case o.Tag("class").ToLower
                                Case "complex"
                                    ' dy is passed ByRef, so each complex starts where the
                                    ' previous one, with its expanded children, ended.
                                    Paint_Complex(g, dx, dy, CType(o, uiGROUP))

                            End Select
                        End If
                    Next
                End If

                ' The buffer must be rendered before the graphics objects are disposed below.
                b.Render(cg)
                p.Dispose()
                g.Dispose()
                b.Dispose()
                cg.Dispose()

                If (Me.mEventEnabled) Then
                    ' dy now lies just below the last drawn row and, together with ds, gives the
                    ' extent that is passed to the scroll bar.
                    UpdateScroll(ds, dy)
                End If

                t.Stop()

                Debug.Print("page_ComplexList.Painting() execute [" + t.Elapsed.ToString + "]")
            Else
                Me.Container.Invoke(New PaintDelegate(AddressOf Painting))
            End If
        End If
    End Sub

    Private Sub Paint_Complex(g As Graphics, dx As Integer, ByRef dy As Integer, group As uiGROUP)
        Dim complex As xml_node = CType(group.Tag, xml_node)
        Dim r As Rectangle = New Rectangle()
        ' The header spans the visible width, less the indent and a 5-pixel margin.
        r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        Dim groupKey As String = CType(complex.Item("key"), String)

        Call SetGroup(groupKey, Nothing, True)

        Dim actions As String() = Nothing

        If (mItemForSearch IsNot Nothing AndAlso mItemForSearch.Id = complex.Item("key")) Then
            mItemForSearch.Founded = True
            ' The scroll value is added back to get a position within the content: dy = 150 with
            ' scroll 100 gives 250, whatever the current scroll.
            mItemForSearch.Position = dy + If(Scroll Is Nothing, 0, Scroll.Value)
        End If

        ' Off-screen headers are neither drawn nor registered for hit-testing, but dy still
        ' advances for them below.
        If (Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty) Then
            Dim name As String = module_complex.GetComplexName(complex, True)

            If (Not mSelectedItem Is Nothing AndAlso mSelectedItem = complex.Item("key")) Then
                ' The selection is stored on the node and also passed to the caption drawing.
                complex.Item("selected") = True
            Else
                complex.Item("selected") = False
            End If

            ' Here actions stays Nothing for the complex being processed, so its header shows no
            ' buttons.
            If (Not mProcessingComplexKey = complex.Item("key")) Then
                actions = New String() {"button_plan_import", "button_add", "button_remove"}

                If (mProcessingComplexKey Is Nothing OrElse mProcessingComplexKey.Length = 0) Then
                    ' VB ReDim takes the upper bound, so passing the current Length grows the
                    ' array by one slot; 3 items become 4, and index 3 is filled.
                    ReDim Preserve actions(actions.Length)
                    actions(actions.Length - 1) = "button_import"
                    ReDim Preserve actions(actions.Length)
                    actions(actions.Length - 1) = "button_save"
                    ' Save As is offered only once the complex has a save file.
                    If (complex.Item("save_file") IsNot Nothing) Then
                        ReDim Preserve actions(actions.Length)
                        actions(actions.Length - 1) = "button_save_as"
                    End If
                End If
            End If

            Dim items As uiTRACKED_ITEM() = uiDraw_GroupCaption(True, name, Nothing, mGroups(groupKey).Collapsed, g, r, uiF_BOLD, mGroupBackColor, mForeColor, False, True, actions, complex.Item("selected"), False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            For Each item In items
                Select Case item.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn

                    ' The collapser carries its uiGROUP, so a click on it can toggle that group's
                    ' Collapsed state.
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        item.Tag = mGroups(groupKey)
                        mTrackedItems.Add(item)

                    Case uiSTYLES_TRACKED_ITEM.Text
                        item.Tag = complex
                        item.ForeColor = mForeColor
                        item.BackColor = mGroupBackColor
                        item.Style = uiSTYLES_TRACKED_ITEM.Complex
                        ' A nonzero Tip length converts to True, so a tooltip is created only for
                        ' a non-empty tip.
                        If (item.Tip.Length) Then item.ToolTip = New ToolTip()
                        mTrackedItems.Add(item)

                    Case uiSTYLES_TRACKED_ITEM.SVGButton
                        Select Case item.Tag
                            Case "button_add"
                                item.Tip = Languages.GetText("{1001,3106}: {1001,3}").Trim

                            Case "button_remove"
                                item.Tip = Languages.GetText("{1001,6702}: {20102,1011}").Trim

                            Case "button_save"
                                ' With no save file, the tip shows the complex name; otherwise it
                                ' shows only the file name from the save_file path.
                                If (complex.Item("save_file") Is Nothing) Then
                                    item.Tip = Languages.GetText("{1001,8967}: ") & complex.Item("name")
                                Else
                                    Dim file As FileInfo = New FileInfo(complex.Item("save_file"))

                                    item.Tip = Languages.GetText("{1001,8967}: ") + file.Name
                                    file = Nothing
                                End If
                                item.Tip += vbCr + Replace(Languages.GetText("{1001,2673}"), "%s", "Ctrl + S")

                            Case "button_save_as"
                                item.Tip = Languages.GetText("{1001,8968}: ") & complex.Item("name")
                                item.Tip += vbCr + Replace(Languages.GetText("{1001,2673}"), "%s", "Ctrl + Shift + S")

                            Case "button_import"
                                item.Tip = Languages.GetText("{1001,405}").Trim
                                item.Tip += vbCr + Replace(Languages.GetText("{1001,2673}"), "%s", "Ctrl + I")

                            Case "button_plan_import"
                                item.Tip = Languages.GetText("{1001,7971}").Trim

                            Case Else
                                item.Tip = Nothing
                        End Select
                        ' The button's tag becomes a pair of its action name and the complex node,
                        ' so a click handler can get both.
                        item.Tag = {item.Tag, complex}
                        If (item.Tip IsNot Nothing) Then item.ToolTip = New ToolTip()
                        mTrackedItems.Add(item)

                    Case uiSTYLES_TRACKED_ITEM.CheckBox
                        item.Tag = complex
                        item.BackColor = mGroupBackColor
                        item.Tip = "enabled"
                        mTrackedItems.Add(item)
                End Select
            Next
        End If

        ' dy advances the caller past this header, while the dx indent is ByVal and only affects
        ' this complex's children.
        dy += r.Height
        dx += uiSIZE_CELL_HEIGHT

        If (Not mGroups(groupKey).Collapsed) Then
            Dim gc As uiGROUP = Nothing
            Dim gf As uiGROUP = Nothing
            Dim gco As uiGROUP = Nothing
            Dim glt As uiGROUP = Nothing
            Dim gd As uiGROUP = Nothing

            ' Stations are drawn in the order they appear; the string-tagged subgroups are only
            ' collected here.
            For Each gs As uiGROUP In group.Items
                If (TypeOf (gs.Tag) Is xml_node) Then
                    Call Paint_Station(g, dx, dy, gs, complex)

                ElseIf (TypeOf (gs.Tag) Is String) Then
                    Select Case gs.Tag
                        Case "fleets"
                            ' If two subgroups share a tag, the later one replaces the earlier.
                            gc = gs

                        Case "unassigned"
                            gf = gs

                        Case "diplomacyships"
                            gd = gs

                        Case "constructed"
                            gco = gs

                        Case "lasertowers"
                            glt = gs

                    End Select
                End If
            Next

            ' The ship subgroups are always drawn after all stations, in the fixed order fleets,
            ' unassigned, diplomacy ships, laser towers, constructed.
            If (Not gc Is Nothing) Then
                Call Paint_Ships_Group(g, dx, dy, gc, "{1001,8326}", complex, True, Nothing, True)
            End If
            If (Not gf Is Nothing) Then
                Call Paint_Ships_Group(g, dx, dy, gf, "{1001,8327}", complex, True, Nothing, True)
            End If
            If (Not gd Is Nothing) Then
                Call Paint_Ships_Group(g, dx, dy, gd, "{1001,12918}: {1001,12817}", complex, True, Nothing, True)
            End If
            If (Not glt Is Nothing) Then
                Call Paint_Ships_Group(g, dx, dy, glt, "{20221,1041}", complex, True, Nothing, True)
            End If
            If (Not gco Is Nothing) Then
                Call Paint_Ships_Group(g, dx, dy, gco, "{1001,8328}", complex, True, Nothing, False)
            End If
        End If
    End Sub

End Class
