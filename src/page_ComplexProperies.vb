Imports System.ComponentModel
Imports DDS.PictureDDS

Partial Public Class page_ComplexProperies
    Inherits ui_Page_Template

    Public Event NameChanged As NameChangedEventHandler
    Public Event MilitaryChanged As MilitaryChangedEventHandler

    ''' <summary>
    ''' Item currently shown on the page; its "class" value picks both how the Item setter prepares
    ''' state and which painter Painting calls.
    ''' </summary>
    Private mItem As xml_node 'selected item

    ''' <summary>
    ''' Complex that owns the shown item, looked up by the item's "key". It stays unchanged when a
    ''' ship is selected.
    ''' </summary>
    Private WithEvents mActiveComplex As xml_node

    ''' <summary>
    ''' Per-item data caches. The Item setter clears all three before it fills the ones that apply
    ''' to the new selection.
    ''' </summary>
    Private mShipInfo As xml_node = Nothing
    Private mUniverse As xml_node = Nothing
    Private mComponentStation As xml_node = Nothing

    ''' <summary>
    ''' Sort orders for the products, balance and cargo groups. The click handling elsewhere changes
    ''' them through the sort buttons that the group captions register.
    ''' </summary>
    Private mSortProducts As uiSortMethods = uiSortMethods.Amount
    Private mSortBalance As uiSortMethods = uiSortMethods.Balance
    Private mSortCargo As uiSortMethods = uiSortMethods.Amount

    Private mDropListObjects As Object = Nothing

    ''' <summary>
    ''' Reset to Nothing every time a new item is assigned.
    ''' </summary>
    Private mDefaultMilitarySettings As Collection = Nothing

    Public Sub New(container As Panel, scroll As myVScrollBar, filter As TextBox)
        Me.Container = container
        Me.Scroll = scroll
        Me.Filter = filter

        mForeColor = Color.Black
        mBackColor = Color.White
        If Me.Container IsNot Nothing Then
            mForeColor = Me.Container.ForeColor
            mBackColor = Me.Container.BackColor
            ' All drawing and hit-testing happen on the container itself, so its paint and mouse
            ' events are routed to this page.
            AddHandler Me.Container.Paint, AddressOf Paint
            AddHandler Me.Container.MouseMove, AddressOf MouseMove
            AddHandler Me.Container.MouseLeave, AddressOf MouseLeave
            AddHandler Me.Container.MouseWheel, AddressOf MouseWheel
            AddHandler Me.Container.MouseClick, AddressOf MouseClick
        End If
        If Me.Scroll IsNot Nothing Then
            ' The scroll range starts empty; UpdateScroll sets the real range after the first full
            ' paint.
            scroll.Value = 0
            scroll.Maximum = 0
            scroll.Minimum = 0
            AddHandler Me.Scroll.ValueChanged, AddressOf Scrolling
            AddHandler Me.Scroll.Scrolling, AddressOf Scrolling
        End If
        If Me.Filter IsNot Nothing Then
            ' The filter is cleared before the TextChanged handler is attached, so this initial
            ' write never reaches FilterChanged.
            Me.Filter.Text = ""
            AddHandler Me.Filter.TextChanged, AddressOf FilterChanged
        End If
        ' Group collapse states and the ware list start empty. Groups are added on first paint
        ' through SetGroup.
        mGroupsState = New Collection
        mGroups = New Collection
        mEnabledWares = New Collection

        ' Enabled only after all handlers and collections exist.
        mEventEnabled = True
    End Sub

    ''' <summary>
    ''' Returns the active complex. Assigning a value has no effect.
    ''' </summary>
    Public Property Complex As Object
        Get
            Complex = mActiveComplex
        End Get
        Set(value As Object)

        End Set
    End Property

    Public Property Item As xml_node
        Get
            Item = mItem
        End Get
        Set(value As xml_node)
            ' Assigning an item resets the cached ship, galaxy, module-station and military data,
            ' fills the filter box with a display name, and repaints at once.
            mItem = value

            mShipInfo = Nothing
            mUniverse = Nothing
            mComponentStation = Nothing

            mDefaultMilitarySettings = Nothing

            If mItem IsNot Nothing Then
                ' Held False while the filter text is written, and checked by Painting before it
                ' touches the scroll range.
                mEventEnabled = False
                Dim name As String = Nothing
                Select Case mItem.Item("class")
                    Case "complex"
                        mActiveComplex = GetComplexByItemKey(mItem("key"))
                        If Filter IsNot Nothing Then
                            name = Languages.GetText(mItem("name"))
                            Filter.Enabled = True
                        End If
                    Case "station"
                        mActiveComplex = GetComplexByItemKey(mItem("key"))
                        If Filter IsNot Nothing Then
                            name = Languages.GetText(mItem("name"))
                            ' Virtual stations show a short name and keep the filter editable.
                            ' Built stations show the full name plus their code, and the filter is
                            ' locked.
                            If Item("connection") = "virtual" Then
                                name = GetStationName(mItem, False, False, False)
                                Filter.Enabled = True
                            Else
                                name = GetStationName(mItem, False, True, True)

                                If mItem("code") IsNot Nothing Then
                                    name = name & " (" & mItem("code") & ")"
                                End If
                                Filter.Enabled = False
                            End If
                        End If
                    Case Else
                        ' Any class containing "ship_", and spacesuits, count as ships. Their
                        ' galaxy and ship info are resolved once here and reused by Paint_Ship.
                        If mItem("class").Contains("ship_") OrElse Item("class") = "spacesuit" Then
                            mUniverse = GetObjectGalaxy(mItem)
                            mShipInfo = GetShipInfo(mItem, mUniverse, mForeColor, True, Nothing, False)
                            If Filter IsNot Nothing Then
                                name = Languages.GetText(GetShipNameParams(mItem, True)(0))
                                If mItem("code") IsNot Nothing Then
                                    name = name & " (" & mItem("code") & ")"
                                End If
                                Filter.Enabled = False
                            End If
                        Else

                            ' Every other class is treated as a module. The station shown is the
                            ' complex's player station picked by its "selected_station" entry.
                            mActiveComplex = GetComplexByItemKey(mItem("key"))
                            mComponentStation = GetPlayerStations(mActiveComplex)(mActiveComplex("selected_station"))
                            If Filter IsNot Nothing Then
                                name = Languages.GetText(mItem("name"))
                                Filter.Enabled = False
                            End If
                        End If
                End Select
                If Filter IsNot Nothing Then
                    Filter.Text = name
                End If
                mEventEnabled = True
            Else
                If Filter IsNot Nothing Then
                    mEventEnabled = False
                    Filter.Text = ""
                    Filter.Enabled = False
                    mEventEnabled = True
                End If
            End If
            ' Repaints even when the item is Nothing, which clears the panel to the background
            ' colour.
            Painting()
        End Set
    End Property

#Region "Painting"
    Protected Overrides Sub Painting()
        If Me.Container Is Nothing Then Exit Sub

        ' Calls from a worker thread are marshalled onto the container's UI thread, and the nested
        ' call does the drawing.
        If Me.Container.InvokeRequired Then
            Dim d As New PaintDelegate(AddressOf Painting)
            Me.Container.Invoke(d)
            Exit Sub
        End If

        Dim dy As Long = 0
        If Me.Scroll IsNot Nothing Then
            dy = Me.Scroll.Value
        End If

        ' Despite its name, dx is the running vertical position. It starts at the top padding
        ' minus the scroll offset. With Padding.Top 5 and scroll value 120 it starts at -115, so
        ' rows above the view land at negative y and are clipped. ddx is the horizontal indent.
        Dim dx As Integer = Me.Container.Padding.Top - dy
        Dim ddx As Integer = Me.Container.Padding.Left

        ' Tracked items are rebuilt on every paint, so only rows drawn in this pass react to the
        ' mouse.
        InitTrackedItems()

        Dim tBufferGraphics As BufferedGraphics
        Dim tGraphics As Graphics
        Dim tContainerGraphics As Graphics = Nothing
        Try
            ' Everything is drawn into an off-screen buffer the size of the display rectangle and
            ' rendered in one step to avoid flicker. If the buffer cannot be allocated, nothing is
            ' drawn and the scroll range is left as it was.
            tContainerGraphics = Me.Container.CreateGraphics()
            tBufferGraphics = BufferedGraphicsManager.Current.Allocate(tContainerGraphics, CType(Me.Container, ScrollableControl).DisplayRectangle)
            tGraphics = tBufferGraphics.Graphics
        Catch ex As Exception
            If tContainerGraphics IsNot Nothing Then tContainerGraphics.Dispose()
            Exit Sub
        End Try

        Dim pen As New Pen(Color.LightGray, 1)

        tGraphics.Clear(mBackColor)

        If mItem IsNot Nothing AndAlso TypeOf mItem Is xml_node Then
            ' Each painter advances dx by reference, so the description is always placed below
            ' whatever the class-specific painter drew.
            Select Case mItem.Item("class")
                Case "complex"
                    Paint_Complex(tGraphics, ddx, dx, Me.Item)

                    Paint_Description(tGraphics, ddx, dx, Me.Item, "description")
                Case "station"
                    Paint_Station(tGraphics, ddx, dx, Me.Item, mActiveComplex)

                    Paint_Description(tGraphics, ddx, dx, Me.Item, "description")
                Case Else
                    If mItem("class").Contains("ship_") OrElse Item("class") = "spacesuit" Then
                        Paint_Ship(tGraphics, ddx, dx, mItem)
                    Else
                        Paint_Module(tGraphics, ddx, dx, Me.Item)
                        Paint_Description(tGraphics, ddx, dx, Item, "description")
                    End If
            End Select

        End If

        tBufferGraphics.Render(tContainerGraphics)
        pen.Dispose()
        tGraphics.Dispose()
        tBufferGraphics.Dispose()
        tContainerGraphics.Dispose()

        ' Skipped while the Item setter is filling the filter. Otherwise the final dx, which is
        ' the total content height offset, sets the scroll range.
        If mEventEnabled = False Then Exit Sub

        UpdateScroll(dy, dx)
    End Sub

    Private Sub Paint_Complex(g As Graphics, dx As Integer, ByRef dy As Integer, complex As xml_node)
        ' An empty or missing balance draws nothing for the complex, not even the products group.
        Dim balance As Collection = ComplexBalance(complex, mSortBalance, 3600)
        If balance Is Nothing Then Exit Sub
        If balance.Count = 0 Then Exit Sub

        Paint_FullBalance(g, dx, dy, balance, "balance", False)

        ' The balance group is drawn in mSortBalance order. The same collection is then reordered
        ' by mSortProducts before the products group uses it.
        SortBalance(balance, mSortProducts)
        Paint_Products(g, dx, dy, balance, "products")
    End Sub

    Private Sub Paint_Station(g As Graphics, dx As Integer, ByRef dy As Integer, station As xml_node, complex As xml_node)
        Dim mapParams As Object
        Dim hasBuildmodules As Boolean
        Dim balance As Collection

        ' The station caption is drawn only when map parameters exist. It uses the owner faction's
        ' colour, and map parameter index 1 is passed in the extends array.
        mapParams = GetStationMapParams(station)
        If mapParams IsNot Nothing Then
            Dim s As String
            s = GetStationName(station, False, True, True)
            If station("code") IsNot Nothing Then
                s = s & " (" & station("code") & ")"
            End If
            Dim fc As Color
            fc = uiGetFactionColor(station("owner"), True)

            Dim extends As Object = New Object() {mapParams(1), fc, Nothing}
            Paint_Group_Item(g, dx, dy, s, fc, uiF_NORMAL, Nothing, uiSTYLES_STATE_ICON.NONE, extends, True)
        End If

        ' Construction balance and construction money groups appear only for stations that have
        ' build modules. The same flag is passed to the full balance and enables the production
        ' sub-balance.
        hasBuildmodules = StationHasBuildmodules(station)
        If hasBuildmodules = True Then
            Paint_ConstructionBalance(g, dx, dy, station, "balance_construction", "{1001,46} \({1001,7875}\)")
            Paint_ConstructionMoney(g, dx, dy, station, "money_construction", "{1001,2003} \({1001,7875}\)")
        End If

        balance = GetStationBalance(station, mSortBalance, 3600, Nothing)
        If balance IsNot Nothing AndAlso balance.Count <> 0 Then

            Paint_FullBalance(g, dx, dy, balance, "balance_full", hasBuildmodules)

            If hasBuildmodules = True Then
                Paint_SubBalance(g, dx, dy, balance, "balance_production", "{1001,46} \({1001,1600}\)")
            End If

            ' The products summary is shown only when the station has no "economylog.money" value.
            If station("economylog.money") Is Nothing Then
                SortBalance(balance, mSortProducts)
                Paint_Products(g, dx, dy, balance, "money_products")
            End If
        End If

        ' Cargo, build storage and military are painted in this order, each starting where the
        ' previous one left dy.
        Paint_Cargo(g, dx, dy, station)

        Paint_Buildstorage(g, dx, dy, station, complex)

        Paint_Station_Military(g, dx, dy, station)

    End Sub

    Private Sub Paint_Buildstorage(g As Graphics, dx As Integer, ByRef dy As Integer, station As xml_node, complex As xml_node)
        ' Stations without a build storage analysis get no build storage group, and dy is left
        ' unchanged.
        Dim analyzer As xml_node = Analyzer_Station_Buildstorage(station, complex)

        If analyzer Is Nothing Then Exit Sub

        Dim rectGroup As Rectangle
        ' One right-hand column object is reused and restyled for the caption, the storage header
        ' and every ware row.
        Dim column As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim columns As uiGROUP_COLUMN() = {column}
        Dim trackedItems As uiTRACKED_ITEM()

        Dim keywords As String() = Nothing
        Dim state As Boolean = False

        Dim idGroup As String = "buildstorage"

        ' Collapse state survives repaints through mGroups keyed by group id. A group seen for the
        ' first time starts expanded.
        If mGroups.Contains(idGroup) Then
            state = mGroups(idGroup).Collapsed
        End If
        SetGroup(idGroup, state, True)

        ' Groups span the visible width minus the indent and a 5-pixel margin.
        rectGroup = uiGetRectangle(dx, dy, CType(g.VisibleClipBounds.Width - dx - 5, Integer), uiSIZE_GROUP_HEIGHT)

        mNextItemIsOdd = True
        ' Only groups that intersect the visible area are drawn and registered for clicks. dy
        ' still advances for hidden groups, so the layout and scroll height stay the same.
        If RectangleF.Intersect(g.VisibleClipBounds, rectGroup).IsEmpty = False Then
            Dim text As String

            column.Text = Languages.GetText("{1001,1202}").Trim()

            ' The sort button offers the other order: while sorted by amount it shows the name
            ' button, and the reverse. It appears only while the group is expanded.
            If state = False Then
                If mSortCargo = uiSortMethods.Amount Then
                    keywords = New String() {"button_sort_name"}
                ElseIf mSortCargo = uiSortMethods.Name Then
                    keywords = New String() {"button_sort_amount"}
                End If
            End If
            text = analyzer("name")
            If text Is Nothing Then
                'Name not found, the group caption is drawn without a name
                text = ""
            Else
                text = Languages.GetText(text)
            End If

            trackedItems = uiDraw_GroupCaption(True, text, columns, state, g, rectGroup, uiF_BOLD, mGroupBackColor, mForeColor, False, True, keywords, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

            For Each ti As uiTRACKED_ITEM In trackedItems
                Select Case ti.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        ti.Tag = mGroups(idGroup)
                        mTrackedItems.Add(ti, Nothing, Nothing, Nothing)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        If ti.Tip.Length > 0 Then
                            ti.ToolTip = New ToolTip
                            mTrackedItems.Add(ti, Nothing, Nothing, Nothing)
                        End If
                    Case uiSTYLES_TRACKED_ITEM.SVGButton
                        ' The button's own tag is wrapped together with the pair {"balance",
                        ' "sort_cargo"}, which identifies this as the cargo sort toggle when it is
                        ' clicked.
                        Dim tag(1) As Object
                        tag(0) = "balance"
                        tag(1) = "sort_cargo"
                        ti.Tag = New Object() {ti.Tag, tag}
                        ti.BackColor = mBackColor
                        mTrackedItems.Add(ti, Nothing, Nothing, Nothing)
                End Select
            Next
        End If

        dy = dy + rectGroup.Height
        If state = False Then

            'CHECK IF BUILDING AREA PROVIDES INVENTORY
            dx = dx + uiSIZE_CELL_HEIGHT

            idGroup = "buildstorage_storage"
            state = False

            If mGroups.Contains(idGroup) Then
                state = mGroups(idGroup).Collapsed
            End If
            ' An empty storage is always treated as collapsed. It is then drawn as a plain item
            ' without a collapser, at 375, and no ware rows follow.
            If analyzer.Nodes.Count = 0 Then
                state = True
            End If
            SetGroup(idGroup, state, True)
            rectGroup = uiGetRectangle(dx, dy, CType(g.VisibleClipBounds.Width - dx - 5, Integer), uiSIZE_GROUP_HEIGHT)
            ' False here makes the first ware row use mEvenBackColor.
            mNextItemIsOdd = False

            Dim text As String
            Dim tcolor As Color

            If RectangleF.Intersect(g.VisibleClipBounds, rectGroup).IsEmpty = False Then
                text = Languages.GetText(ui_WareTransportName(analyzer("transport")))
                tcolor = ui_WareTransportColor(analyzer("transport"))

                column.Font = uiF_BOLD
                column.BackColor = mBackColor
                column.Format = uiSF_RIGHT
                column.Sign = uiSTYLES_STATE_ICON.NONE
                ' The capacity is grouped in thousands with spaces and then trimmed. For example,
                ' 1234567 becomes "1 234 567" followed by the unit text.
                column.Text = Format(analyzer("capacity"), "### ### ### ##0").Trim & " " & Languages.GetText("{1001,110}")

                If analyzer.Nodes.Count > 0 Then
                    trackedItems = uiDraw_GroupCaption(True, text, columns, state, g, rectGroup, uiF_BOLD, mBackColor, tcolor, False, False, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                Else
                    trackedItems = uiDraw_GroupItem(True, text, columns, g, rectGroup, uiF_BOLD, mBackColor, tcolor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                End If

                For Each ti As uiTRACKED_ITEM In trackedItems
                    Select Case ti.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            If analyzer.Nodes.Count > 0 Then
                                ti.Tag = mGroups(idGroup)
                                ti.BackColor = mBackColor
                                mTrackedItems.Add(ti, Nothing, Nothing, Nothing)
                            End If
                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                            If ti.Tip.Length > 0 Then
                                ti.ToolTip = New ToolTip
                                mTrackedItems.Add(ti, Nothing, Nothing, Nothing)
                            End If
                    End Select
                Next
            End If

            dy = dy + rectGroup.Height
            ' A collapsed or empty storage ends the group after its header line.
            If state = True Then Exit Sub

            'RENDER WARES IN STORAGE
            Dim bcolor As Color
            Dim amount As String

            Dim nodes As Collection = analyzer.Nodes
            ' Sorting by amount uses the Exist order on the storage nodes, and any other setting
            ' sorts by name.
            Select Case mSortCargo
                Case uiSortMethods.Amount
                    SortBalance(nodes, uiSortMethods.Exist)
                Case Else
                    SortBalance(nodes, uiSortMethods.Name)
            End Select

            For Each storage As xml_node In nodes
                ' Ware rows are indented one more cell height than the storage header.
                rectGroup = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, CType(g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT, Integer), uiSIZE_GROUP_HEIGHT)
                If RectangleF.Intersect(g.VisibleClipBounds, rectGroup).IsEmpty = False Then
                    ' The text colour comes from the transport type of the ware, looked up by the
                    ' row's "id".
                    tcolor = ui_WareTransportColor(Wares(storage("id"))("transport"))
                    bcolor = mBackColor
                    If mNextItemIsOdd = False Then bcolor = mEvenBackColor

                    amount = Format(storage("amount"), "### ### ##0").Trim()
                    column.Text = amount
                    column.ForeColor = mForeColor
                    column.Sign = uiSTYLES_STATE_ICON.NONE
                    column.Font = uiF_NORMAL
                    column.BackColor = bcolor
                    ' A warning icon marks wares whose required minimum exceeds the stock on hand.
                    ' For example, min 100 with exist 40 shows the icon.
                    If storage("min") > storage("exist") Then
                        column.Sign = uiSTYLES_STATE_ICON.Warning
                    End If

                    Dim wareName As String
                    wareName = Languages.GetText(storage("name")).Trim()

                    uiDraw_GroupItem(True, wareName, columns, g, rectGroup, uiF_NORMAL, bcolor, tcolor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                End If
                dy = dy + rectGroup.Height
                ' The stripe flag toggles for every row, including rows scrolled out of view, so
                ' each ware keeps the same background while scrolling.
                mNextItemIsOdd = Not mNextItemIsOdd
            Next
        End If

    End Sub


#End Region

End Class
