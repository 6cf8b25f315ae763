Imports System.IO

Partial Public Class page_ComplexList
    Inherits ui_Page_Template

    Public Event ExclamationsUpdated As ExclamationsUpdatedEventHandler

    Private mFilterMask As String 'filter with splited filter to words (this masks using free search in names)
    Private mProcessingComplexKey As String
    Private mProcessingOperation As String
    Private mNeedUpdateGroups As Boolean = True
    Private mSyncLock As New Object


    ''' <summary>
    ''' The container, scroll bar and filter box may each be Nothing; without a container the
    ''' colours stay black on white, no mouse or key events are wired and Painting exits at once.
    ''' </summary>
    Public Sub New(ByVal container As Panel, ByVal scroll As myVScrollBar, ByVal filter As TextBox)
        MyBase.New()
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
            AddHandler Me.Container.MouseDoubleClick, AddressOf MouseDoubleClick
            AddHandler Me.Container.MouseDown, AddressOf MouseDown
            AddHandler Me.Container.MouseUp, AddressOf MouseUp
            AddHandler Me.Container.KeyUp, AddressOf KeyUp
            AddHandler Me.Container.KeyDown, AddressOf KeyDown
            AddHandler Me.Container.LostFocus, AddressOf Me.LostFocus
        End If


        ' The scroll range starts at zero; UpdateScroll resizes it after each paint from the
        ' height actually drawn.
        If Me.Scroll IsNot Nothing Then
            'scroll (vertical; scroll function)
            scroll.Value = 0
            scroll.Maximum = 0
            scroll.Minimum = 0
            AddHandler Me.Scroll.ValueChanged, AddressOf Me.Scrolling
            AddHandler Me.Scroll.Scrolling, AddressOf Me.Scrolling
        End If

        If Me.Filter IsNot Nothing Then
            'filter
            Me.Filter.Text = ""
            ' The text is cleared before the handler is attached, so this reset does not raise
            ' FilterChanged.
            AddHandler Me.Filter.TextChanged, AddressOf Me.FilterChanged
        End If


        ' Both collections must exist before GetStationsGroups fills them; mFilterMask is still
        ' Nothing here, so the first build uses no filter.
        mGroupsState = New Collection
        mGroups = New Collection
        GetStationsGroups(mFilterMask)

        ' Set last, so Painting only adjusts the scroll bar once construction has finished.
        mEventEnabled = True
    End Sub

    Public WriteOnly Property NeedUpdateGroups As Boolean
        Set(value As Boolean)
            mNeedUpdateGroups = value
        End Set
    End Property

    ''' <summary>
    ''' Setting the key rebuilds the groups when mNeedUpdateGroups is True and then repaints;
    ''' Paint_Complex compares this key with each complex's "key" to decide which header is shown as
    ''' selected.
    ''' </summary>
    Public Property SelectedItemKey() As String
        Get
            Return mSelectedItem
        End Get
        Set(value As String)
            mSelectedItem = value
            If mNeedUpdateGroups Then GetStationsGroups(mFilterMask)
            Painting()
        End Set
    End Property

    ''' <summary>
    ''' Each assignment repaints at once, so the header buttons reflect the new processing state
    ''' immediately.
    ''' </summary>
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


    ''' <summary>
    ''' Calls from another thread are marshalled to the container's thread by invoking this same
    ''' method and returning. The real drawing runs under mSyncLock into an off-screen buffer that
    ''' is then rendered to the container. The running y is passed by reference through
    ''' Paint_Complex, and its final value is used to resize the scroll bar.
    ''' </summary>
    Protected Overrides Sub Painting()
        If Me.Container Is Nothing Then Exit Sub
        If Me.Container.InvokeRequired Then
            Me.Container.Invoke(New PaintDelegate(AddressOf Painting))
            Exit Sub
        End If


        Dim _watch As New Stopwatch
        _watch.Start()

        'Для исключения повторного вызова, отличного от основного потока программы
        SyncLock mSyncLock

            'current scroll position
            Dim scrollv As Int64 = 0 'scroll position
            If Me.Scroll IsNot Nothing Then
                scrollv = Me.Scroll.Value
            End If


            ' Example: with a top padding of 5 and a scroll value of 120, y starts at -115, so the
            ' first header is laid out above the visible area and only rows that intersect the
            ' clip are drawn.
            Dim y As Integer = Me.Container.Padding.Top - scrollv 'top empty padding and current scrolling position
            Dim dx As Integer = Me.Container.Padding.Left    'left empty padding


            'tracked items
            InitTrackedItems()


            'create buffer for double, tripple,...-buffering
            Dim graphicsContext As BufferedGraphicsContext = BufferedGraphicsManager.Current
            Dim bufGraphics As BufferedGraphics
            Dim DrawArea As Graphics
            Dim containerGraphics As Graphics = Nothing
            ' If the buffer cannot be allocated, the pass ends without drawing or updating the
            ' scroll bar; leaving the SyncLock block through Exit Sub still releases the lock.
            Try
                containerGraphics = Me.Container.CreateGraphics()
                bufGraphics = graphicsContext.Allocate(containerGraphics, Me.Container.DisplayRectangle)
                DrawArea = bufGraphics.Graphics
            Catch ex As Exception
                'weird fix
                If containerGraphics IsNot Nothing Then containerGraphics.Dispose()
                Exit Sub
            End Try

            'grid pen
            Dim mPen As New Pen(Color.LightGray, 1)

            ' Every pass repaints the whole area from scratch over the background colour.
            DrawArea.Clear(mBackColor)


            'draw visible lines
            If mGroups IsNot Nothing Then
                ' Only uiGROUP entries whose Tag has a "class" of "complex" (compared in lower
                ' case) are drawn; any other entry is skipped and takes up no height.
                For Each group In mGroups
                    'group of station
                    If TypeOf group Is uiGROUP AndAlso group.Tag IsNot Nothing AndAlso group.Tag("class").ToLower = "complex" Then
                        Paint_Complex(DrawArea, dx, y, group)
                    End If
                Next
            End If

            'end of draw
            bufGraphics.Render(containerGraphics)
            'dispose
            mPen.Dispose()
            ' The buffer and its Graphics are disposed after every render, and a new one is
            ' allocated on the next paint.
            DrawArea.Dispose()
            bufGraphics.Dispose()
            containerGraphics.Dispose()

            ' After the loop, y lies just below the last laid-out row, so together with the
            ' starting scroll value it gives the content height.
            If mEventEnabled Then UpdateScroll(scrollv, y)


            _watch.Stop()

        End SyncLock
    End Sub

    ''' <summary>
    ''' The complex header is drawn first, then, if the complex is expanded, its stations in item
    ''' order and then its ship sub-groups in a fixed order. dy is ByRef and is advanced by every
    ''' row, including rows outside the clip, so later rows and the scroll height stay correct. dx
    ''' is ByVal, so the indent added here does not carry over to the next complex.
    ''' </summary>
    Private Sub Paint_Complex(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal group As uiGROUP)
        Dim x As Integer 'current coord

        'complex data
        Dim complex As xml_node = group.Tag


        'coord of the group rect
        Dim mGroupRect As New Rectangle
        ' The header spans from the current indent to 5 pixels short of the right edge of the
        ' visible clip.
        mGroupRect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

        'set this group id to groupstate (if not exists) and get this type collapse state
        Dim key As String = complex("key")
        SetGroup(key, Nothing, True)

        'draw icons on the left
        Dim btns() As String = Nothing

        ' The search target's Position is taken from dy, which already includes the padding and
        ' minus the scroll value, so the scroll value is added back; it is recorded even when
        ' the header is off-screen.
        If Me.mItemForSearch IsNot Nothing AndAlso Me.mItemForSearch.Id = complex("key") Then
            Me.mItemForSearch.Founded = True
            Me.mItemForSearch.Position = dy + If(Me.Scroll Is Nothing, 0, Me.Scroll.Value)
        End If

        'draw the visible group rect and icons
        If RectangleF.Intersect(g.VisibleClipBounds, mGroupRect).IsEmpty = False Then
            'group holder
            Dim name As String = GetComplexName(complex, True)

            ' The "selected" flag is stored on the complex node itself and is refreshed only while
            ' its header is visible.
            If Me.mSelectedItem IsNot Nothing AndAlso Me.mSelectedItem = complex("key") Then
                complex("selected") = True
            Else
                complex("selected") = False
            End If


            ' A complex that is being processed gets no buttons (btns stays Nothing). Other
            ' complexes always get import-plan, add and remove. Import and save are added only
            ' when no complex at all is processing, and save-as only when the complex has a
            ' "save_file". Example: an idle complex that has a save file shows six buttons; while
            ' another complex is processing, it shows three.
            If Not Me.mProcessingComplexKey = complex("key") Then
                'buttons
                btns = {"button_plan_import", "button_add", "button_remove"}
                If (Me.mProcessingComplexKey Is Nothing OrElse Me.mProcessingComplexKey.Length = 0) Then
                    ' In VB, ReDim to the current Length adds exactly one slot, which the next
                    ' line fills.
                    ReDim Preserve btns(btns.Length)
                    btns(btns.Length - 1) = "button_import"
                    ReDim Preserve btns(btns.Length)
                    btns(btns.Length - 1) = "button_save"
                    If complex("save_file") IsNot Nothing Then
                        ReDim Preserve btns(btns.Length)
                        btns(btns.Length - 1) = "button_save_as"
                    End If
                End If
            End If

            ' The caption routine returns one tracked item per drawn part; the loop below tags
            ' each part by its style so it can be found later in mTrackedItems.
            Dim draw() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, name, Nothing, Me.mGroups(key).Collapsed, g, mGroupRect, uiF_BOLD, mGroupBackColor, mForeColor, False, True, btns, complex("selected"), False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            For Each drawitem As uiTRACKED_ITEM In draw
                Select Case drawitem.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        'nothing
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        'tag for collapser (test if group collapsed)
                        drawitem.Tag = mGroups(key)
                        'add to tracked items
                        mTrackedItems.Add(drawitem)
                    ' The text part is tagged with the complex node and restyled as Complex, so it
                    ' is stored as a complex row rather than plain text.
                    Case uiSTYLES_TRACKED_ITEM.Text
                        drawitem.Tag = complex
                        drawitem.ForeColor = mForeColor
                        drawitem.BackColor = mGroupBackColor
                        drawitem.Style = uiSTYLES_TRACKED_ITEM.Complex
                        'tooltip
                        If drawitem.Tip.Length Then
                            ' Length is converted to Boolean, so any non-empty tip creates a
                            ' tooltip.
                            drawitem.ToolTip = New ToolTip
                        End If
                        'add to tracked items
                        mTrackedItems.Add(drawitem)
                    ' Each button's tip is built from the button id in its Tag, before that Tag is
                    ' replaced below by the id paired with the complex.
                    Case uiSTYLES_TRACKED_ITEM.SVGButton
                        Select Case drawitem.Tag
                            Case "button_add"
                                drawitem.Tip = Languages.GetText("{1001,3106}: {1001,3}").Trim 'Shift + LButton
                            Case "button_remove"
                                drawitem.Tip = Languages.GetText("{1001,6702}: {20102,1011}").Trim 'Ctrl + LButton
                            Case "button_save"
                                ' A complex that has never been saved shows its name; otherwise
                                ' only the file name part of "save_file" is shown, without the
                                ' folder.
                                If complex("save_file") Is Nothing Then
                                    drawitem.Tip = Languages.GetText("{1001,8967}: ") & complex("name")
                                Else
                                    Dim aa As New FileInfo(complex("save_file"))
                                    drawitem.Tip = Languages.GetText("{1001,8967}: ") & aa.Name
                                    aa = Nothing
                                End If
                                ' The shortcut line is added by replacing "%s" with a binary
                                ' comparison, so only a lower-case "%s" in the localized text is
                                ' replaced.
                                drawitem.Tip &= vbCr & Replace(Languages.GetText("{1001,2673}"), "%s", "Ctrl + S", , , CompareMethod.Binary)
                            Case "button_save_as"
                                drawitem.Tip = Languages.GetText("{1001,8968}: ") & complex("name") 'сохранить как
                                drawitem.Tip &= vbCr & Replace(Languages.GetText("{1001,2673}"), "%s", "Ctrl + Shift + S", , , CompareMethod.Binary)
                            Case "button_import"
                                drawitem.Tip = Languages.GetText("{1001,405}").Trim
                                drawitem.Tip &= vbCr & Replace(Languages.GetText("{1001,2673}"), "%s", "Ctrl + I", , , CompareMethod.Binary)
                            Case "button_plan_import"
                                drawitem.Tip = Languages.GetText("{1001,7971}").Trim
                            Case Else
                                'тултип нужно задавать принудительно post logic
                                drawitem.Tip = Nothing
                        End Select

                        'tag of button = [tagid, station] where tagid - id of action in button and station - tag
                        drawitem.Tag = {drawitem.Tag, complex}


                        'tooltip
                        If drawitem.Tip IsNot Nothing Then
                            ' Buttons whose tip was cleared in the Case Else branch get no tooltip
                            ' object.
                            drawitem.ToolTip = New ToolTip
                        End If
                        'add to tracked items
                        mTrackedItems.Add(drawitem)
                    ' The checkbox is tagged with the complex and marked by the literal tip
                    ' "enabled" instead of a localized tip.
                    Case uiSTYLES_TRACKED_ITEM.CheckBox
                        'tags for checkbox
                        drawitem.Tag = complex
                        drawitem.BackColor = mGroupBackColor
                        drawitem.Tip = "enabled"
                        'add to tracked items
                        mTrackedItems.Add(drawitem)
                End Select
            Next
        End If
        ' The height is added even when the header was not drawn, so off-screen complexes still
        ' take up their space.
        dy += mGroupRect.Height 'group name
        ' Child rows are indented by one cell height; this change is local because dx is passed by
        ' value.
        dx += uiSIZE_CELL_HEIGHT




        'if group is expand then draw stations
        'draw only if not collapsed
        If Not mGroups(key).Collapsed Then

            ' Ship sub-groups are collected first and drawn only after all stations, always in the
            ' order fleets, unassigned, diplomacy, laser towers, constructed, whatever their order
            ' in group.Items; if a tag appears twice, the last one wins.
            Dim fleets As uiGROUP = Nothing
            Dim unassigned As uiGROUP = Nothing
            Dim constructed As uiGROUP = Nothing
            Dim lasertower As uiGROUP = Nothing
            Dim diplomacys As uiGROUP = Nothing

            ' Items tagged with an xml_node are stations and are drawn where they occur; items
            ' with any other Tag type are ignored.
            For Each subgroup As uiGROUP In group.Items
                If TypeOf subgroup.Tag Is xml_node Then
                    'ships in station
                    Paint_Station(g, dx, dy, subgroup, complex)
                ElseIf TypeOf subgroup.Tag Is String Then
                    'group in group
                    Select Case subgroup.Tag
                        Case "fleets"
                            fleets = subgroup
                        Case "unassigned"
                            unassigned = subgroup
                        Case "diplomacyships"
                            diplomacys = subgroup
                        Case "constructed"
                            constructed = subgroup
                        Case "lasertowers"
                            lasertower = subgroup
                    End Select
                End If
            Next

            'drawing fleet ships
            If fleets IsNot Nothing Then
                Paint_Ships_Group(g, dx, dy, fleets, "{1001,8326}", complex, True, Nothing, True)  '"Fleets"
            End If

            'drawing unassigned ships
            If unassigned IsNot Nothing Then
                Paint_Ships_Group(g, dx, dy, unassigned, "{1001,8327}", complex, True, Nothing, True)  '"Unassigned"
            End If

            'drawing diplomacyship ships
            If diplomacys IsNot Nothing Then
                Paint_Ships_Group(g, dx, dy, diplomacys, "{1001,12918}: {1001,12817}", complex, True, Nothing, True)  'diplomacy ship
            End If

            'drawing laser tower
            If lasertower IsNot Nothing Then
                Paint_Ships_Group(g, dx, dy, lasertower, "{20221,1041}", complex, True, Nothing, True)  '"Laser tower"
            End If

            'drawing constructed ships
            If constructed IsNot Nothing Then
                ' Constructed ships are drawn last, and this is the only sub-group call that
                ' passes False as the final argument.
                Paint_Ships_Group(g, dx, dy, constructed, "{1001,8328}", complex, True, Nothing, False)  '"Constructed ships"
            End If
        End If
    End Sub

End Class
