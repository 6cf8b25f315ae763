' Draws a property page for a selected XML node (a complex, a station, a ship or spacesuit, or a
' station module) onto a host panel, and keeps a scroll bar and a filter text box in step with it.
' Assigning Item clears the cached per-item values, fills in those the node's class needs, sets
' the filter text while mEventEnabled is off, and then repaints. Painting draws the whole page
' into an off-screen buffer by calling one painter per section. Each painter moves the shared dy
' cursor down by reference and adds clickable areas to mTrackedItems, so the scroll range can be
' recomputed from where the cursor ends. The open or closed state of each group lives in mGroups,
' keyed by group name, so it survives repaints.
Imports System.Drawing.Drawing2D
Imports System.Text.Encoding

Partial Public Class page_ComplexProperies

    Inherits ui_Page_Template


    ''' <summary>
    ''' Colors fall back to black on white when there is no container. Event handlers are wired only
    ''' for the controls that are actually supplied, so any of the three arguments may be Nothing.
    ''' </summary>
    Public Sub New(container As Panel, scroll As myVScrollBar, filter As TextBox)

        Me.Container = container
        Me.Scroll = scroll
        Me.Filter = filter

        mForeColor = Color.Black
        mBackColor = Color.White

        If Not Me.Container Is Nothing Then
            mForeColor = Me.Container.ForeColor
            mBackColor = Me.Container.BackColor

            AddHandler Me.Container.Paint, AddressOf Paint
            AddHandler Me.Container.MouseMove, AddressOf MouseMove
            AddHandler Me.Container.MouseLeave, AddressOf MouseLeave
            AddHandler Me.Container.MouseWheel, AddressOf MouseWheel
            AddHandler Me.Container.MouseClick, AddressOf MouseClick
        End If

        If Not Me.Scroll Is Nothing Then

            ' The scroll range starts empty. Painting later passes the final cursor position to
            ' UpdateScroll, which is where the real range comes from.
            scroll.Value = 0
            scroll.Maximum = 0
            scroll.Minimum = 0

            ' Both ValueChanged and Scrolling go to the same handler, so dragging the thumb and
            ' setting the value programmatically behave the same way.
            AddHandler Me.Scroll.ValueChanged, AddressOf Scrolling
            AddHandler Me.Scroll.Scrolling, AddressOf Scrolling
        End If

        If Not Me.Filter Is Nothing Then
            Me.Filter.Text = ""
            AddHandler Me.Filter.TextChanged, AddressOf FilterChanged
        End If
        mGroupsState = New Collection
        mGroups = New Collection
        mEnabledWares = New Collection
        mEventEnabled = True
    End Sub

    ''' <summary>
    ''' Reading this returns the complex chosen by the most recent Item assignment (mActiveComplex).
    ''' </summary>
    Public Property Complex As Object
        Get
            Return mActiveComplex
        End Get
        Set

        End Set
    End Property

    Public Property Item As xml_node
        Get
            Return mItem
        End Get
        Set
            ' Every cached value derived from the previous item is dropped here. Only the branch
            ' below that matches the new node's class fills in the ones it needs, so values from
            ' the old item can't leak into the new one.
            mItem = Value
            mShipInfo = Nothing
            mUniverse = Nothing
            mComponentStation = Nothing
            mDefaultMilitarySettings = Nothing

            If Not Me.mItem Is Nothing Then
                ' The flag stays False while the filter box is changed, and it is restored
                ' afterwards. Painting checks it and skips UpdateScroll while it is False.
                mEventEnabled = False

                Dim filterText As String = Nothing
                ' Dispatches on the node's "class" attribute. Painting repeats the same four-way
                ' split: complex, station, ship or spacesuit, and anything else treated as a
                ' module.
                Select Case mItem("class")
                    Case "complex"
                        mActiveComplex = GetComplexByItemKey(mItem("key"))
                        If Not Filter Is Nothing Then
                            filterText = Languages.GetText(mItem("name"))
                            Filter.Enabled = True
                        End If

                    Case "station"
                        '
                        ' if a station is selected, show the complex
                        ' that it is located in
                        '
                        mActiveComplex = GetComplexByItemKey(mItem("key"))
                        If Not Filter Is Nothing Then
                            filterText = Languages.GetText(mItem("name"))
                            ' Stations with a "virtual" connection keep the filter enabled and use
                            ' the name without the sector. Other stations get the short name plus
                            ' the code, for example name "Alpha" with code "AB-1" gives "Alpha
                            ' (AB-1)", and the filter is locked.
                            If Item("connection") = "virtual" Then
                                filterText = GetStationName(mItem, False, False, False)
                                Filter.Enabled = True
                            Else
                                '
                                ' strip the sector, otherwise filtering may show
                                ' all stations with the same sector part
                                '
                                filterText = GetStationName(mItem, False, True, True)
                                If Not mItem("code") Is Nothing Then
                                    filterText = filterText & (" (" & mItem("code") & ")")
                                End If
                                Filter.Enabled = False
                            End If
                        End If

                    Case Else
                        ' Any class containing "ship_" anywhere, or exactly "spacesuit", counts as
                        ' a ship. The galaxy is looked up first because GetShipInfo takes it as an
                        ' argument.
                        If mItem("class").Contains("ship_") OrElse
                           Item("class") = "spacesuit" Then
                            '
                            ' analyze ship
                            '
                            mUniverse = GetObjectGalaxy(mItem)
                            mShipInfo = GetShipInfo(mItem, mUniverse, mForeColor, True, Nothing, False)
                            If Not Filter Is Nothing Then
                                ' The filter shows the translated first element of the ship's name
                                ' parameters, with the code appended when one exists.
                                Dim shipNameParams = GetShipNameParams(mItem, True)
                                filterText = Languages.GetText(shipNameParams(0))
                                If Not mItem("code") Is Nothing Then
                                    filterText = filterText & (" (" & mItem("code") & ")")
                                End If
                                Filter.Enabled = False
                            End If
                        Else
                            ' if a module is selected, show the selected
                            ' station from the complex that it is located in
                            '
                            mActiveComplex = GetComplexByItemKey(mItem("key"))
                            ' For a module, the component station is the entry in the complex's
                            ' player stations keyed by the complex's "selected_station" value.
                            mComponentStation = GetPlayerStations(mActiveComplex).Item(mActiveComplex("selected_station"))

                            If Not Filter Is Nothing Then
                                filterText = Languages.GetText(mItem("name"))
                                Filter.Enabled = False
                            End If

                        End If
                End Select

                ' The text is assigned once, after the Select, so each branch's choice is applied
                ' while events are still suppressed.
                If Not Filter Is Nothing Then Filter.Text = filterText

                mEventEnabled = True

            ElseIf Not Filter Is Nothing Then
                '
                ' No item
                '
                mEventEnabled = False
                ' With no item and a filter present, the box is cleared and disabled under the
                ' same event guard. With neither an item nor a filter, the code goes straight to
                ' painting an empty page.
                Filter.Text = ""
                Filter.Enabled = False
                mEventEnabled = True
            End If
            '
            ' update page
            '
            Painting()
        End Set
    End Property

    ''' <summary>
    ''' When called from a non-UI thread, the call re-enters itself through Invoke on the
    ''' container's thread and then takes the Else path.
    ''' </summary>
    Protected Overrides Sub Painting()
        If Me.Container Is Nothing Then Exit Sub

        If Me.Container.InvokeRequired Then
            Container.Invoke(New PaintDelegate(AddressOf Painting))

        Else
            ' dy starts at the top padding minus the scroll offset. For example, padding 5 and
            ' scroll value 40 give dy = -35, so content above the view is laid out at negative
            ' coordinates. Each painter advances dy by reference, so afterwards dy marks the
            ' bottom of the content.
            Dim scrollValue As Long = 0
            If Not Scroll Is Nothing Then scrollValue = Scroll.Value

            Dim dy As Integer = Container.Padding.Top - scrollValue
            Dim dx As Integer = Container.Padding.Left
            ' The tracked items are initialised before any painter runs, because each painter
            ' appends its hit areas to mTrackedItems during this pass.
            InitTrackedItems()

            '
            ' start drawing on a canvas that matches the
            ' real drawing area
            '
            Dim virtualBitMap As BufferedGraphics
            Dim g As Graphics
            Dim targetGraphics As Graphics = Nothing
            Try
                targetGraphics = Container.CreateGraphics()
                ' The buffer covers the container's display rectangle. If creating the graphics or
                ' the buffer throws, anything already created is disposed and the paint is
                ' abandoned without drawing.
                virtualBitMap = BufferedGraphicsManager.Current.Allocate(targetGraphics, Container.DisplayRectangle)
                g = virtualBitMap.Graphics

            Catch ex As Exception
                If Not targetGraphics Is Nothing Then targetGraphics.Dispose()
                Exit Sub
            End Try

            Dim pn As New Pen(Color.LightGray, 1)
            ' Clearing to the background color first ensures nothing from the previous frame
            ' remains in the buffer.
            g.Clear(mBackColor)

            If Not Me.mItem Is Nothing AndAlso
               TypeOf Me.mItem Is xml_node Then

                ' Complexes, stations and modules each get a description section after their main
                ' content; ships do not.
                Select Case Me.mItem("class")
                    Case "complex"
                        Paint_Complex(g, dx, dy, Me.Item)
                        Paint_Description(g, dx, dy, Me.Item, "description")

                    Case "station"
                        Paint_Station(g, dx, dy, Me.Item, mActiveComplex)
                        Paint_Description(g, dx, dy, Me.Item, "description")

                    Case Else
                        If Me.mItem("class").Contains("ship_") OrElse
                           Me.Item("class") = "spacesuit" Then
                            Paint_Ship(g, dx, dy, Me.mItem)

                        Else
                            Paint_Module(g, dx, dy, Me.Item)
                            Paint_Description(g, dx, dy, Me.Item, "description")

                        End If
                End Select
            End If

            ' The finished buffer is copied to the screen in a single step, so partial drawing is
            ' never visible. The GDI objects are released afterwards.
            virtualBitMap.Render(targetGraphics)

            pn.Dispose()
            g.Dispose()
            virtualBitMap.Dispose()
            targetGraphics.Dispose()
            ' A paint triggered while the Item setter is updating the filter leaves the scroll
            ' range as it was.
            If Not mEventEnabled Then Exit Sub

            UpdateScroll(scrollValue, dy)
        End If
    End Sub

    ''' <summary>
    ''' The complex balance is built sorted by mSortBalance, and nothing is drawn when it is Nothing
    ''' or empty. The same collection is then re-sorted by mSortProducts for the products section,
    ''' so the two sections can show different orders.
    ''' </summary>
    Private Sub Paint_Complex(g As Graphics, dx As Integer, ByRef dy As Integer, complexNode As xml_node)
        '
        ' first the balance for the complex
        '
        Dim Balance As Collection = ComplexBalance(complexNode, mSortBalance, 3600)
        If Balance Is Nothing OrElse Balance.Count = 0 Then Exit Sub

        '
        ' Balance
        '
        Paint_FullBalance(g, dx, dy, Balance, "balance", False)

        '
        ' products
        '
        SortBalance(Balance, mSortProducts)
        Paint_Products(g, dx, dy, Balance, "products")
    End Sub

    ''' <summary>
    ''' Sections are drawn in this order: the station header, the construction balance and money
    ''' when build modules exist, the full balance, the production sub-balance, the products, the
    ''' cargo, the build storage and the military section. Each one continues from the dy left by
    ''' the previous one.
    ''' </summary>
    Private Sub Paint_Station(g As Graphics, dx As Integer, ByRef dy As Integer,
                              station As xml_node, complexNode As xml_node)
        '
        ' first map: station icon and station name
        '
        Dim StationMapParams = GetStationMapParams(station)

        If Not StationMapParams Is Nothing Then
            Dim Name As String = GetStationName(station, False, True, True)
            If Not station("code") Is Nothing Then Name = Name & (" (" & station("code") & ")")
            Dim Color As Color = uiGetFactionColor(station("owner"), True)
            ' Paint_Group_Item receives the second map parameter, the owner's faction color and a
            ' Nothing third entry.
            Dim Param As Object = {
                StationMapParams(1),
                Color,
                Nothing}

            Paint_Group_Item(g, dx, dy, Name, Color, uiF_NORMAL, Nothing,
                             uiSTYLES_STATE_ICON.NONE, Param)
        End If

        '
        ' check for buildmodules
        ' in this case display construction balance first
        '
        Dim hasBuildModule = StationHasBuildmodules(station)
        ' Construction sections appear only for stations with build modules. The same flag also
        ' changes what Paint_FullBalance shows.
        If hasBuildModule Then
            Paint_ConstructionBalance(g, dx, dy, station,
                                      "balance_construction",
                                      "{1001,46} \({1001,7875}\)")
            Paint_ConstructionMoney(g, dx, dy, station,
                                    "money_construction",
                                    "{1001,2003} \({1001,7875}\)")
        End If


        '
        ' first the balance for the station
        '
        Dim Balance As Collection = GetStationBalance(station, mSortBalance, 3600, Nothing)

        ' All balance-based sections are skipped when the station balance is Nothing or empty. The
        ' cargo, build storage and military sections below are still drawn.
        If Not Balance Is Nothing AndAlso Balance.Count <> 0 Then
            '
            ' Balance
            ' energy cells only with build modules
            '
            Paint_FullBalance(g, dx, dy, Balance, "balance_full", hasBuildModule)
            '
            ' balance for productions, if build modules
            ' are present
            '
            If hasBuildModule Then
                Paint_SubBalance(g, dx, dy, Balance,
                                 "balance_production",
                                 "{1001,46} \({1001,1600}\)")
            End If
            '
            ' products
            '
            If station("economylog.money") Is Nothing Then
                SortBalance(Balance, mSortProducts)
                Paint_Products(g, dx, dy, Balance, "money_products")
            End If
        End If
        '
        ' storage
        '
        Paint_Cargo(g, dx, dy, station)
        '
        ' Paint build storage
        '
        Paint_Buildstorage(g, dx, dy, station, complexNode)
        '
        ' Military
        '
        Paint_Station_Military(g, dx, dy, station)
    End Sub

    ''' <summary>
    ''' Draws up to three levels: a "buildstorage" caption, a "buildstorage_storage" transport
    ''' subgroup, and one row per stored ware. Rows outside the visible clip are not drawn but still
    ''' advance dy and flip the odd/even parity, so the total height and row colors stay the same
    ''' whatever the scroll position.
    ''' </summary>
    Private Sub Paint_Buildstorage(g As Graphics, dx As Integer, ByRef dy As Integer,
                                   station As xml_node, complexNode As xml_node)

        Dim buildStorage As xml_node = Analyzer_Station_Buildstorage(station, complexNode)
        If buildStorage Is Nothing Then Return

        Dim r As Rectangle
        '
        ' Buildstorage and transport
        '
        Dim caption_column As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER,
                                                 mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH,
                                                 uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim group_columns As uiGROUP_COLUMN() = {caption_column
                }

        Dim buttons As String() = Nothing
        Dim collapsed As Boolean = False
        Dim GroupName As String = "buildstorage"
        ' The previous collapsed state is read before SetGroup is called, so a user's toggle
        ' persists across repaints. A group not yet in mGroups starts expanded.
        If mGroups.Contains(GroupName) Then
            collapsed = mGroups(GroupName).Collapsed
        End If
        SetGroup(GroupName, collapsed, True)

        r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        mNextItemIsOdd = True
        ' Drawing and hit-area registration happen only when the caption intersects the visible
        ' clip. dy still advances below whether or not the caption is visible.
        If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then

            caption_column.Text = Languages.GetText("{1001,1202}").Trim

            ' The button offers the other sort order: when sorted by amount it shows "sort by
            ' name", and the reverse. No button is shown while the group is collapsed.
            If Not collapsed Then
                If mSortCargo = uiSortMethods.Amount Then
                    buttons = {"button_sort_name"}

                ElseIf mSortCargo = uiSortMethods.Name Then
                    buttons = {"button_sort_amount"}

                End If
            End If

            Dim Caption As String = buildStorage("name")
            If Not Caption Is Nothing Then
                Caption = Languages.GetText(Caption)
            Else
                Stop
                Exit Sub
            End If

            For Each trackedItem As uiTRACKED_ITEM In uiDraw_GroupCaption(True,
                                       Caption, group_columns, collapsed, g, r, uiF_BOLD,
                                       mGroupBackColor, mForeColor, False,
                                       True, buttons, False, False, False,
                                       uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

                ' A collapser stores its mGroups entry in Tag so a click can toggle that group.
                ' Text and column items are kept only when they have a tip, and they get a
                ' tooltip. The sort button keeps its original Tag together with {"balance",
                ' "sort_cargo"}, and its back color is set to the page background.
                Select Case trackedItem.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        trackedItem.Tag = mGroups.Item(GroupName)
                        mTrackedItems.Add(trackedItem)

                    Case uiSTYLES_TRACKED_ITEM.GroupColumn,
                         uiSTYLES_TRACKED_ITEM.Text
                        If trackedItem.Tip.Length = 0 Then Continue For
                        trackedItem.ToolTip = New ToolTip
                        mTrackedItems.Add(trackedItem)

                    Case uiSTYLES_TRACKED_ITEM.SVGButton
                        Dim Params() As Object = {"balance", "sort_cargo"}
                        trackedItem.Tag = {trackedItem.Tag, Params}
                        trackedItem.BackColor = mBackColor
                        mTrackedItems.Add(trackedItem)
                End Select
            Next
        End If

        ' A collapsed caption ends the section before anything is indented or drawn beneath it.
        dy = dy + r.Height
        If collapsed Then Exit Sub

        ' Children are indented by one cell height. dx is passed by value, so the indentation does
        ' not affect the caller.
        dx = dx + uiSIZE_CELL_HEIGHT
        '
        ' Paint storage
        '
        collapsed = False
        GroupName = "buildstorage_storage"
        If mGroups.Contains(GroupName) Then
            collapsed = mGroups(GroupName).Collapsed
        End If

        ' An empty storage is forced to collapsed. It is then drawn as a plain item with no
        ' collapser, and the method exits before the row loop.
        If buildStorage.Nodes.Count = 0 Then
            '
            ' there are no ressources
            '
            collapsed = True
        End If

        SetGroup(GroupName, collapsed, True)
        '
        ' first the storage group
        '
        r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        mNextItemIsOdd = False
        If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then

            Dim TransportName As String = Languages.GetText(ui_WareTransportName(buildStorage("transport")))
            Dim TransportColor As Color = ui_WareTransportColor(buildStorage("transport"))
            caption_column.Font = uiF_BOLD
            caption_column.BackColor = mBackColor
            caption_column.Format = uiSF_RIGHT
            caption_column.Sign = uiSTYLES_STATE_ICON.NONE
            ' The same caption column is reused and reconfigured to show the capacity
            ' right-aligned in bold. For example, 1234567 is formatted with space groups, and
            ' after Trim it reads "1 234 567" followed by the translated unit.
            caption_column.Text = Format(buildStorage("capacity"), "### ### ### ##0").Trim & " " & Languages.GetText("{1001,110}")

            For Each trackedItem As uiTRACKED_ITEM In If(buildStorage.Nodes.Count > 0,
                                        uiDraw_GroupCaption(True, TransportName, group_columns, collapsed, g, r, uiF_BOLD,
                                                mBackColor, TransportColor, False, False, Nothing, False, False, False,
                                                uiSTYLES_STATE_ICON.NONE, Nothing, Nothing),
                                        uiDraw_GroupItem(True, TransportName, group_columns, g, r, uiF_BOLD,
                                                mBackColor, TransportColor, False, False, False, False,
                                                Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True))


                Select Case trackedItem.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        ' The collapser is registered only when there are wares to expand. This
                        ' matches the plain-item drawing chosen above for an empty storage.
                        If buildStorage.Nodes.Count > 0 Then
                            trackedItem.Tag = mGroups(GroupName)
                            trackedItem.BackColor = mBackColor
                            mTrackedItems.Add(trackedItem)
                        End If

                    Case uiSTYLES_TRACKED_ITEM.GroupColumn,
                         uiSTYLES_TRACKED_ITEM.Text
                        If trackedItem.Tip.Length = 0 Then Continue For
                        trackedItem.ToolTip = New ToolTip
                        mTrackedItems.Add(trackedItem)

                End Select
            Next
        End If
        '
        ' exit if this group is collapsed
        '
        dy = dy + r.Height
        If collapsed Then Exit Sub
        '
        ' now the individual products per storage
        '
        Dim storageNodes As Collection = buildStorage.Nodes
        ' Sorting by amount orders the rows by the "exist" value; any other sort setting orders
        ' them by name.
        Select Case mSortCargo
            Case uiSortMethods.Amount : SortBalance(storageNodes, uiSortMethods.Exist)
            Case Else : SortBalance(storageNodes, uiSortMethods.Name)
        End Select

        For Each storageItem As xml_node In storageNodes
            r = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT, uiSIZE_GROUP_HEIGHT)
            If RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
                dy = dy + r.Height
                mNextItemIsOdd = Not mNextItemIsOdd
                Continue For
            End If
            '
            ' Group with stock and transport color
            '
            Dim TransportColor As Color = ui_WareTransportColor(Wares(storageItem("id"))("transport"))
            Dim ProdColor As Color = mBackColor
            ' Rows alternate between the page background and mEvenBackColor. Parity was reset to
            ' False for the subgroup, so the first ware row uses mBackColor.
            If Not mNextItemIsOdd Then ProdColor = mEvenBackColor
            caption_column.Text = Format(storageItem("amount"), "### ### ##0").Trim
            caption_column.ForeColor = mForeColor
            caption_column.Sign = uiSTYLES_STATE_ICON.NONE
            caption_column.Font = uiF_NORMAL
            caption_column.BackColor = ProdColor
            ' A warning sign is shown when the ware's minimum is above its current stock, for
            ' example min 500 with exist 200. The number displayed is the "amount" value.
            If storageItem("min") > storageItem("exist") Then caption_column.Sign = uiSTYLES_STATE_ICON.Warning

            Dim Caption As String = Languages.GetText(storageItem("name")).Trim
            ' The tracked items this call returns are not kept, so ware rows add nothing to
            ' mTrackedItems.
            uiDraw_GroupItem(True, Caption,
                             group_columns, g, r, uiF_NORMAL, ProdColor,
                             TransportColor, False, False, False,
                             False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
            mNextItemIsOdd = Not mNextItemIsOdd
            dy = dy + r.Height
        Next
    End Sub


End Class
