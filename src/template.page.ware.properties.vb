''' <summary>
''' Draws a scrollable, double-buffered sheet of properties for one ware node onto a host panel, and
''' records the regions it draws as tracked items so the page's mouse handlers can react to them.
''' Setting Ware, either to a node or to an id string, resolves the node, rebuilds the product list,
''' resets the scroll bar and repaints; Update rebuilds the list and repaints for the current ware.
''' Painting allocates an off-screen buffer over the panel. Paint_Ware then draws the header rows
''' and passes a shared ByRef vertical cursor through Paint_Price, Paint_Production (with
''' Paint_Method for each production entry), Paint_Restriction, Paint_Illegal, Paint_Sources and
''' Paint_Products, which add their row heights whether or not a row is visible. The final cursor
''' goes to UpdateScroll, collapsible sections live by name in mGroups, and mNextItemIsOdd is shared
''' row-parity state that sections reset before drawing their rows.
''' </summary>
Public Class page_WareProperties

    Inherits ui_Page_Template


    ''' <summary>
    ''' Nothing until Ware is first assigned; while it is Nothing, Painting only clears the
    ''' background and Update does nothing.
    ''' </summary>
    Private mWare As xml_node  ' The ware node
    ''' <summary>
    ''' Items from GetWareProducts for mWare, rebuilt by the Ware setter when the ware changes and
    ''' by Update. Paint_Products and Paint_Products_Group draw only uiGROUP and xml_node entries
    ''' and skip any other type.
    ''' </summary>
    Private mProductList As Collection


#Region "class management"

    ''' <summary>
    ''' Both the panel and the scroll bar may be Nothing. Colors start as black on white and are
    ''' replaced by the panel's own colors when a panel is given, so the page matches its host.
    ''' </summary>
    Public Sub New(container As Panel, scroll As myVScrollBar)
        Me.Container = container
        Me.Scroll = scroll

        mForeColor = Drawing.Color.Black
        mBackColor = Drawing.Color.White

        If Me.Container IsNot Nothing Then
            mForeColor = Me.Container.ForeColor
            mBackColor = Me.Container.BackColor
            ' Routing the panel's paint and mouse events to the page lets it redraw itself and
            ' hit-test the tracked items collected during the last paint.
            AddHandler Me.Container.Paint, AddressOf Paint
            AddHandler Me.Container.MouseMove, AddressOf MouseMove
            AddHandler Me.Container.MouseLeave, AddressOf MouseLeave
            AddHandler Me.Container.MouseWheel, AddressOf MouseWheel
            AddHandler Me.Container.MouseClick, AddressOf MouseClick
        End If

        If Me.Scroll IsNot Nothing Then
            ' The scroll range collapses to zero, so no scrolling is possible until a paint has
            ' measured the content. ValueChanged and Scrolling both lead to the same handler.
            scroll.Value = 0
            scroll.Maximum = 0
            scroll.Minimum = 0
            AddHandler Me.Scroll.ValueChanged, AddressOf Scrolling
            AddHandler Me.Scroll.Scrolling, AddressOf Scrolling
        End If

        ' The group collections start empty and are filled lazily by SetGroup and the Paint_
        ' methods. mEventEnabled starts True so the first paint updates the scroll bar.
        mGroupsState = New Collection
        mGroups = New Collection
        mEventEnabled = True

    End Sub

    ''' <summary>
    ''' The property is untyped on purpose: it takes either an xml_node or a String id. A string is
    ''' looked up in Wares first. Assigning a ware with the same "id" as the current one does
    ''' nothing: there is no product rebuild, no scroll reset and no repaint.
    ''' </summary>
    Public Property Ware()
        Get
            Return mWare
        End Get
        Set(w)

            ' A string id that Wares does not know leaves w unresolved, and reading w("id") on the
            ' next line then depends on what that lookup returned.
            If TypeOf (w) Is String Then w = Wares(w)
            ' Wares are compared by their "id" value, not by reference, so a different node object
            ' with the same id counts as unchanged.
            If mWare Is Nothing OrElse Not mWare("id") = w("id") Then
                mWare = w
                ' The product list must be rebuilt before Painting, because Paint_Products reads
                ' mProductList directly.
                mProductList = GetWareProducts(mWare)

                ' Setting Scroll.Value to 0 can raise ValueChanged into Scrolling. While
                ' mEventEnabled is False, any Painting reached that way skips UpdateScroll at its
                ' end. The Painting on the following lines runs with events enabled and sets the
                ' final range.
                mEventEnabled = False
                If Scroll IsNot Nothing Then Scroll.Value = 0
                mEventEnabled = True
                Painting()
            End If
        End Set
    End Property

#End Region


#Region "paint"

    ''' <summary>
    ''' Draws the whole page into an off-screen buffer and copies it to the panel in one Render
    ''' call, so partial frames are never shown. Nothing happens without a panel.
    ''' </summary>
    Protected Overrides Sub Painting()
        If Container IsNot Nothing Then
            ' thread change
            If Container.InvokeRequired Then
                ' Invoke is synchronous, so by the time it returns, the UI thread has finished the
                ' repaint and this call can just exit.
                Container.Invoke(New PaintDelegate(AddressOf Painting))
                Exit Sub
            End If


            ' Remember Scrollbar value
            Dim scroll_value As Long = 0
            ' The scroll value shifts the start of the layout upward. With top padding 4 and
            ' scroll value 120, dy starts at -116, so rows above the view get negative y and are
            ' culled by the clip tests.
            If Scroll IsNot Nothing Then scroll_value = Scroll.Value


            ' Paint Okay - init coordinates
            Dim dy As Integer = Container.Padding.Top - scroll_value
            ' dx stays fixed for the page. Nested sections indent by passing dx plus
            ' uiSIZE_CELL_HEIGHT.
            Dim dx As Integer = Container.Padding.Left

            ' clean all tracked items
            InitTrackedItems()


            ' Get Buffered Graphics
            Dim bufferedGraphics As BufferedGraphics
            Dim g As Graphics
            Dim containerGraphics As Graphics = Nothing
            ' If allocation fails, the page is left unpainted this time, and the tracked items
            ' stay empty after InitTrackedItems, so nothing is clickable.
            Try

                containerGraphics = Container.CreateGraphics
                ' The buffer covers the panel's DisplayRectangle. Every Paint_ method takes its
                ' widths from g.VisibleClipBounds and culls rows against it.
                bufferedGraphics = BufferedGraphicsManager.Current.Allocate(containerGraphics, CType(Container, ScrollableControl).DisplayRectangle)
                g = bufferedGraphics.Graphics

            Catch ex As System.Exception
                If containerGraphics IsNot Nothing Then containerGraphics.Dispose()
                ' System.ArgumentException: 'width' and 'height' must be greater than zero
                Exit Sub
            End Try


            ' Ressources
            Dim p As New Pen(Color.LightGray, 1)


            ' Background
            g.Clear(mBackColor)

            ' The sections are drawn only when a ware is set; otherwise the page is just the
            ' cleared background.
            If mWare IsNot Nothing Then
                Paint_Ware(g, dx, dy, mWare)
            End If


            ' Render
            bufferedGraphics.Render(containerGraphics)


            ' Clean ressources
            p.Dispose()


            ' Clean graphical ressources
            g.Dispose()
            ' The buffer's Graphics is disposed before the buffer, and the panel Graphics last,
            ' after Render has used it.
            bufferedGraphics.Dispose()
            ' dy now holds the bottom of the content in view coordinates. Together with the value
            ' saved before painting, it lets UpdateScroll size the scroll range.
            containerGraphics.Dispose()

            ' Display Scrollbar acording panel size
            If mEventEnabled Then UpdateScroll(scroll_value, dy)
        End If
    End Sub

    ''' <summary>
    ''' Draws the one-line header rows (name with id, factory, transport, volume), then the
    ''' collapsible description, then the remaining sections in a fixed order. Every row advances dy
    ''' by its height even when culled, so later sections land at the same place at any scroll
    ''' position.
    ''' </summary>
    Private Sub Paint_Ware(g As Graphics, dx As Integer, ByRef dy As Integer, ware As xml_node)

        ' Drawing temp struct
        Dim b As New SolidBrush(mForeColor)
        ' This pen draws the separator line under the description text.
        Dim p As New Pen(Color.LightGray, 1)
        Dim t_group() As uiTRACKED_ITEM = Nothing
        Dim t As uiTRACKED_ITEM = Nothing
        Dim r As New Rectangle

        ' Name
        r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_CELL_HEIGHT)

        ' A row is drawn and tracked only if it intersects the visible clip. The dy advance below
        ' is outside the check, so culling never changes the layout.
        If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
            ' Draw text
            t = uiDRAW_Text(Languages.GetText(ware("name") & ":"), g, r, mForeColor, mBackColor, uiF_BOLD, uiSF_LEFT, False, False)

            ' Draw Code
            r.X += t.TrackRect.Width
            ' The id is drawn in green right after the bold name label. The rectangle is moved
            ' right by the label's measured width and narrowed by the same amount, so the right
            ' edge stays put.
            r.Width -= t.TrackRect.Width
            t = uiDRAW_Text(ware("id"), g, r, Color.Green, mBackColor, uiF_NORMAL, uiSF_LEFT, False, False)

            ' Track items
            t.Tag = ware("id")
            ' Only the id region is tracked, tagged with the id and styled ClipboardText; the name
            ' label gets no tracked item.
            t.Style = uiSTYLES_TRACKED_ITEM.ClipboardText
            mTrackedItems.Add(t)
        End If
        ' r is always one uiSIZE_CELL_HEIGHT row here, whether or not it was drawn.
        dy += r.Height


        ' factory
        If ware("factoryname") IsNot Nothing Then
            ' Draw Rect
            r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_CELL_HEIGHT)
            ' The factory row appears only when the ware has a "factoryname"; the label is bold
            ' and the translated factory name follows it.
            If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
                ' Draw text
                t = uiDRAW_Text(Languages.GetText("{20102,1001}:"), g, r, mForeColor, mBackColor, uiF_BOLD, uiSF_LEFT, False, False)

                ' draw value
                r = uiGetRectangle(dx + t.TrackRect.Width, dy, g.VisibleClipBounds.Width - dx - 5 - t.TrackRect.Width, uiSIZE_CELL_HEIGHT)
                uiDRAW_Text(Languages.GetText(ware("factoryname")), g, r, mForeColor, mBackColor, uiF_NORMAL, uiSF_LEFT, False, False)
            End If
            ' r is either the value rectangle or, if culled, the label rectangle. Both are
            ' uiSIZE_CELL_HEIGHT tall, so dy advances the same either way.
            dy += r.Height
        End If



        ' transport type
        If ware("transport") IsNot Nothing Then

            ' Draw Rect
            r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_CELL_HEIGHT)
            If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
                ' Draw Text
                t = uiDRAW_Text(Languages.GetText("{1001,63}:"), g, r, mForeColor, mBackColor, uiF_BOLD, uiSF_LEFT, False, False)

                ' Draw Value
                r = uiGetRectangle(dx + t.TrackRect.Width, dy, g.VisibleClipBounds.Width - dx - 5 - t.TrackRect.Width, uiSIZE_CELL_HEIGHT)
                ' The transport's display name comes from the "transports" defaults keyed by the
                ' ware's transport value. Its text color comes from ui_WareTransportColor, the
                ' same color used for ware names elsewhere on the page.
                Dim WaretransportDefaults As xml_node = WaresDefaults("transports").Nodes(ware("transport"))
                Dim color As Color = ui_WareTransportColor(ware("transport"))

                uiDRAW_Text(Languages.GetText(WaretransportDefaults("name")), g, r, color, mBackColor, uiF_NORMAL, uiSF_LEFT, False, False)
            End If

            dy += r.Height
        End If


        ' Volume
        If ware("volume") IsNot Nothing AndAlso Not ware("volume") = 0 Then

            ' Draw Rect
            r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_CELL_HEIGHT)
            ' The volume row is shown only when "volume" is present and not zero.
            If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
                ' Draw text
                t = uiDRAW_Text(Languages.GetText("{1001,1407}:"), g, r, mForeColor, mBackColor, uiF_BOLD, uiSF_LEFT, False, False)

                r = uiGetRectangle(dx + t.TrackRect.Width, dy, g.VisibleClipBounds.Width - dx - 5 - t.TrackRect.Width, uiSIZE_CELL_HEIGHT)
                ' The mask groups digits with spaces, so 1234567 becomes "1 234 567". A short
                ' number leaves the mask's literal spaces in front, e.g. 42 becomes "  42", which
                ' Trim removes.
                Dim s As String = Format(ware("volume"), "### ### ##0").Trim

                ' The unit text is appended after a single space, e.g. "1 234" followed by the
                ' unit.
                s = s & " " & Languages.GetText("{1001,110}").Trim

                uiDRAW_Text(s, g, r, mForeColor, mBackColor, uiF_NORMAL, uiSF_LEFT, False, False)
            End If
            dy += r.Height

        End If


        ' description
        If ware("description") IsNot Nothing Then
            ' When the translated description equals the raw value, GetText changed nothing. In
            ' that case, if the ware has a component.ref naming an entry in Ships, the text falls
            ' back to that entry's identification description, when it has one.
            Dim desc As String = Languages.GetText(ware("description"))
            If desc = ware("description") AndAlso ware("component.ref") IsNot Nothing Then
                ' Try to get ware desc from basecomponent
                Dim cref As String = ware("component.ref")

                If Ships.Contains(cref) Then
                    Dim c As xml_node = Ships(cref)
                    If c("properties.identification.description") IsNot Nothing Then
                        desc = Languages.GetText(c("properties.identification.description"))
                    End If
                End If
            End If

            ' Draw Rect
            r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
            ' SetGroup registers the fixed "description" key before mGroups(gname) is read below,
            ' so the lookup finds an entry even on the first paint.
            Dim gname As String = "description"

            SetGroup(gname, Nothing, True)
            ' Draw text
            If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
                ' The code relies on the caption returning at least two items. The first becomes
                ' the collapse toggle, tagged with the group and always tracked; the second is
                ' tracked only when it has tip text.
                t_group = uiDraw_GroupCaption(True, Languages.GetText("{1001,2404}"), Nothing, mGroups(gname).Collapsed, g, r, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

                t_group(0).Tag = mGroups(gname)
                mTrackedItems.Add(t_group(0))
                ' Tip.Length is used as a Boolean, so only a non-empty tip gets a ToolTip and
                ' tracking.
                If t_group(1).Tip.Length Then
                    t_group(1).ToolTip = New ToolTip
                    mTrackedItems.Add(t_group(1))
                End If

            End If
            dy += r.Height

            ' description text
            If Not mGroups(gname).Collapsed Then
                ' Draw description
                Dim w As Integer = g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT
                ' MeasureString wraps the text at width w, so the height covers every wrapped
                ' line. Fix drops the fraction and 3 pixels of padding are added, e.g. a measured
                ' 41.7 gives a 44-pixel block.
                Dim size As SizeF = g.MeasureString(desc, uiF_NORMAL, w, uiSF_LEFT)

                r = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, w, Fix(size.Height) + 3)
                ' The whole text block is drawn or culled as a unit; it is tracked as
                ' ClipboardText carrying the full description.
                If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
                    t = uiDRAW_Text(desc, g, r, mForeColor, mBackColor, uiF_NORMAL, uiSF_LEFT, False, False)
                    t.Tag = desc
                    t.Style = uiSTYLES_TRACKED_ITEM.ClipboardText
                    If t.Tip.Length Then t.ToolTip = New ToolTip
                    mTrackedItems.Add(t)
                End If

                ' separation border
                dy += r.Height
                ' The separator is drawn 1 pixel below the text block, and the extra 3 pixels of
                ' dy that follow keep the next section clear of it. It is drawn even when the
                ' block was culled, but then the clip hides it.
                g.DrawLine(p, r.X, r.Y + r.Height + 1, r.X + r.Width, r.Y + r.Height + 1)
                dy += 3
            End If

        End If


        ' Production
        Paint_Price(g, dx, dy, ware)
        ' The order of these calls sets the vertical order of the sections, since each one starts
        ' at the dy the previous one left behind. Paint_Products takes no ware because it reads
        ' mProductList.
        Paint_Production(g, dx, dy, ware)
        Paint_Restriction(g, dx, dy, ware)
        Paint_Illegal(g, dx, dy, ware)
        Paint_Sources(g, dx, dy, ware)
        Paint_Products(g, dx, dy)


        ' Clean up temp struct
        b.Dispose()
        p.Dispose()

    End Sub

    ''' <summary>
    ''' Draws the collapsible price group when the ware has "price": a caption with one header
    ''' column, then rows for the minimum, average and maximum prices with their values
    ''' right-aligned.
    ''' </summary>
    Private Sub Paint_Price(g As Graphics, dx As Integer, ByRef dy As Integer, ware As xml_node)

        ' Drawing temp variables
        Dim r As New Rectangle

        ' Primary Production
        If ware("price") IsNot Nothing Then

            ' groups caption
            r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
            Dim gname As String = "ware_price"
            Dim gstate As Boolean = False
            ' gstate defaults to False and is replaced by a remembered state from mGroupsState
            ' when one exists for this name, before the group is registered through SetGroup.
            If mGroupsState.Contains(gname) Then gstate = mGroupsState(gname).state
            SetGroup(gname, gstate, True)


            ' tempo struct
            Dim gcol0 As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim gcol As uiGROUP_COLUMN()


            If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
                gcol0.Text = Languages.GetText("{1001,37}")
                gcol = New uiGROUP_COLUMN() {gcol0}
                Dim t_group() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, Languages.GetText("{1001,2808}"), gcol, mGroups(gname).Collapsed, g, r, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

                ' Tracking list update                        
                For Each t As uiTRACKED_ITEM In t_group
                    ' Tracking rule shared by the group captions: the collapser is always tracked
                    ' and tagged with its group so clicks can toggle it, while column and text
                    ' items are tracked only when they carry tip text.
                    Select Case t.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            t.Tag = mGroups(gname)
                            mTrackedItems.Add(t)
                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                            If t.Tip.Length Then
                                t.ToolTip = New ToolTip
                                mTrackedItems.Add(t)
                            End If
                    End Select
                Next

            End If
            ' The caption's height is added whether or not it was drawn, and before the Collapsed
            ' check, so a collapsed group still takes one caption row.
            dy += r.Height

            ' Method export
            If Not mGroups(gname).Collapsed Then

                ' columns
                gcol0.Format = uiSF_RIGHT
                ' Changing the shared column here only affects value rows, because the caption was
                ' drawn with the earlier settings.
                gcol0.Font = uiF_BOLD
                gcol0.BackColor = mBackColor

                ' values
                r = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT, uiSIZE_GROUP_HEIGHT)
                ' Value rows are indented by one cell height and share one rectangle; only its Y
                ' moves from row to row.
                If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
                    ' GetDiscount compares the minimum price for this ware id. The "%" format
                    ' multiplies by 100, so a result of 0.2 shows as "(20%)" after the price.
                    Dim percent As Single = GetDiscount(ware("id"), ware("price.min"))
                    Dim p As String = " (" & Format(percent, "##0%").Trim & ")"
                    gcol0.Text = Format(ware("price.min"), "### ### ##0").Trim & p
                    gcol = New uiGROUP_COLUMN() {gcol0}
                    uiDraw_GroupItem(True, Languages.GetText("{1041,10070}"), gcol, g, r, uiF_NORMAL, mBackColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                End If
                dy += r.Height

                ' Each later price row reuses r and only moves its Y to the current dy.
                r.Y = dy
                If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
                    gcol0.Text = Format(ware("price.average"), "### ### ##0").Trim
                    gcol = New uiGROUP_COLUMN() {gcol0}
                    uiDraw_GroupItem(True, Languages.GetText("{1001,2980}"), gcol, g, r, uiF_NORMAL, mBackColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                End If
                dy += r.Height

                r.Y = dy
                If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
                    Dim percent As Single = GetDiscount(ware("id"), ware("price.max"))
                    ' The maximum row adds a literal "+" inside the parentheses, so 0.2 shows as
                    ' "(+20%)"; the minimum row adds no sign of its own.
                    Dim p As String = " (+" & Format(percent, "##0%").Trim & ")"
                    gcol0.Text = Format(ware("price.max"), "### ### ##0").Trim & p
                    gcol = New uiGROUP_COLUMN() {gcol0}
                    uiDraw_GroupItem(True, Languages.GetText("{1001,3284}"), gcol, g, r, uiF_NORMAL, mBackColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                End If
                dy += r.Height
            End If

        End If

    End Sub
    ''' <summary>
    ''' Draws the production group from the "production" nodes that GetNodes returns. It shows a
    ''' caption with two header columns and, when expanded, one Paint_Method block per production
    ''' entry, sorted.
    ''' </summary>
    Private Sub Paint_Production(g As Graphics, dx As Integer, ByRef dy As Integer, ware As xml_node)

        ' Drawing temp variables
        Dim r As New Rectangle

        ' Primary Production
        Dim prods As Collection = ware.GetNodes("production", True)
        If prods IsNot Nothing AndAlso prods.Count Then

            ' Verify if production methods has nodes
            Dim showp As Boolean = False
            ' The group is drawn only if at least one production entry has child nodes. If all are
            ' empty, nothing is drawn and dy does not move.
            For Each o As xml_node In prods
                If o.Nodes.Count > 0 Then
                    showp = True
                    Exit For
                End If
            Next

            If showp Then

                ' groups caption
                r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
                Dim gname As String = "ware_production"
                Dim gstate As Boolean = False
                If mGroupsState.Contains(gname) Then gstate = mGroupsState(gname).state
                SetGroup(gname, gstate, True)


                If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
                    ' tempo struct
                    Dim gcol1 As New uiGROUP_COLUMN(Languages.GetText("{1001,1202}"), uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                    Dim gcol0 As New uiGROUP_COLUMN(Languages.GetText("{1001,24}"), uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                    Dim gcol As uiGROUP_COLUMN() = {gcol0, gcol1}

                    Dim t_group() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, Languages.GetText("{1001,2408}"), gcol, mGroups(gname).Collapsed, g, r, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

                    ' Tracking list update                        
                    For Each t As uiTRACKED_ITEM In t_group
                        Select Case t.Style
                            Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                                t.Tag = mGroups(gname)
                                mTrackedItems.Add(t)
                            Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                                If t.Tip.Length Then
                                    t.ToolTip = New ToolTip
                                    mTrackedItems.Add(t)
                                End If
                        End Select
                    Next

                End If
                dy += r.Height

                ' Method export
                If Not mGroups(gname).Collapsed Then

                    ' Sort method
                    ' col 0 = method name
                    ' col 1 = amount
                    Dim rsort As New SortedList(Of String, xml_node)
                    ' The sort key is the "method" value. When uiSORT_METHOD is 0 it becomes the
                    ' translated name plus "_" plus the method, so the list sorts by display name
                    ' and the suffix keeps keys distinct. SortedList.Add throws if two entries
                    ' give the same key.
                    For Each m As xml_node In prods
                        Dim n As String = m("method")
                        If uiSORT_METHOD = 0 Then n = Languages.GetText(m("name")) & "_" & m("method")
                        rsort.Add(n, m)
                    Next

                    ' Draw
                    For Each part As KeyValuePair(Of String, xml_node) In rsort
                        Dim m As xml_node = part.Value
                        ' Each method block is indented one cell and advances dy through its own
                        ' ByRef parameter.
                        Paint_Method(g, dx + uiSIZE_CELL_HEIGHT, dy, m)
                    Next

                End If
            End If

        End If

    End Sub
    ''' <summary>
    ''' Draws one production method as a nested collapsible group: a caption with time and amount
    ''' columns, then the primary input wares, the secondary input wares and the effects, each list
    ''' under a bold subheading. A method with no child nodes draws nothing and adds no height.
    ''' </summary>
    Private Sub Paint_Method(g As Graphics, dx As Integer, ByRef dy As Integer, method As xml_node)

        If method.Nodes.Count Then

            ' Drawing temp variables
            Dim r As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

            ' tempo struct
            Dim gcol0 As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim gcol1 As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_RIGHT, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            ' The two columns are drawn in the order time then amount; the amount column is reused
            ' for the value column of each list below.
            Dim gcol As uiGROUP_COLUMN()

            ' set group if not existing
            Dim gname As String = "ware_method_" & method("method")
            ' The group is keyed by method id and created only once, so its Collapsed flag
            ' survives repaints and ware changes.
            If Not mGroups.Contains(gname) Then mGroups.Add(New uiGROUP(gname, False, Nothing, Nothing), gname)

            ' draw groups caption
            If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then

                Dim c As Color = Color.Green
                Dim textName As String = Languages.GetText(method("name"))

                ' A method whose id is also a faction id is colored with that faction's RGB. Its
                ' name gets the default method name from the "methods" defaults in parentheses.
                ' Other methods stay green.
                If Factions.Contains(method("method")) Then
                    Dim f As xml_node = Factions(method("method"))
                    ' Color.FromArgb throws ArgumentException unless each component is in 0 to
                    ' 255.
                    c = Color.FromArgb(f("color.r"), f("color.g"), f("color.b"))
                    textName = textName & " (" & Languages.GetText(WaresDefaults("methods").Nodes(method("method"))("name")) & ")"
                End If

                gcol0.Text = Format(method("amount"), "### ### ##0")
                gcol1.Text = ui_FormatTime(method("time"), True)
                gcol = {gcol1, gcol0}

                ' Unlike the top-level captions, the method caption uses the method color for its
                ' text.
                Dim t_group() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, textName, gcol, mGroups(gname).Collapsed, g, r, uiF_BOLD, mGroupBackColor, c, False, False, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

                ' Tracking list update                        
                For Each t As uiTRACKED_ITEM In t_group
                    Select Case t.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            t.Tag = mGroups(gname)
                            mTrackedItems.Add(t)
                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                            If t.Tip.Length Then
                                t.ToolTip = New ToolTip
                                mTrackedItems.Add(t)
                            End If
                    End Select
                Next

            End If
            dy += r.Height

            ' Method export
            If Not mGroups(gname).Collapsed Then

                ' route
                If method("primary") IsNot Nothing AndAlso Not method("primary").Nodes.Count = 0 Then

                    ' Drawing temp variables
                    r = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT, uiSIZE_GROUP_HEIGHT)

                    ' Row parity starts at True, so the first input row uses mBackColor and the
                    ' next uses mEvenBackColor, alternating from there.
                    mNextItemIsOdd = True
                    If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
                        ' The subheading has no columns; only its items with tip text are tracked.
                        Dim iid() As uiTRACKED_ITEM = uiDraw_GroupItem(True, Languages.GetText("{1001,1611}:"), Nothing, g, r, uiF_BOLD, mBackColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                        For Each i As uiTRACKED_ITEM In iid
                            Select Case i.Style
                                Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                                    If i.Tip.Length Then
                                        i.ToolTip = New ToolTip
                                        mTrackedItems.Add(i)
                                    End If
                            End Select
                        Next
                    End If
                    dy += r.Height

                    ' columns
                    gcol0.BackColor = mBackColor

                    ' values
                    r.X += uiSIZE_CELL_HEIGHT
                    ' Ware rows sit one more cell in from the subheading, and the rectangle keeps
                    ' this indent for every row of this list.
                    r.Width -= uiSIZE_CELL_HEIGHT

                    ' Sort method
                    ' col 0 = method name
                    ' col 1 = amount
                    Dim rsort As New SortedList(Of String, xml_node)
                    ' Keys are ware ids, or translated name plus "_" plus id when uiSORT_METHOD is
                    ' 0. Wares(n) is read for every entry, even when that key is not used.
                    For Each m As xml_node In method("primary").Nodes
                        Dim n As String = m("ware")
                        Dim wname As String = Languages.GetText(Wares(n)("name"))
                        If uiSORT_METHOD = 0 Then n = wname & "_" & n
                        rsort.Add(n, m)
                    Next

                    ' Draw
                    For Each part As KeyValuePair(Of String, xml_node) In rsort
                        Dim m As xml_node = part.Value

                        r.Y = dy

                        If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
                            Dim rowBack As Color = mBackColor
                            If Not mNextItemIsOdd Then rowBack = mEvenBackColor

                            Dim ware As xml_node = Wares(m("ware"))

                            ' Input amounts are shown as negative and in dark red, so an amount of
                            ' 40 reads "-40".
                            gcol0.Text = "-" & Format(m("amount"), "### ### ##0").Trim
                            gcol0.ForeColor = Color.DarkRed
                            gcol0.BackColor = rowBack
                            gcol = New uiGROUP_COLUMN() {gcol0}
                            ' The ware name's color comes from its transport type, the same as in
                            ' the header's transport row.
                            Dim t() As uiTRACKED_ITEM = uiDraw_GroupItem(True, Languages.GetText(ware("name")), gcol, g, r, uiF_NORMAL, rowBack, ui_WareTransportColor(ware("transport")), False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                            ' Tracking list update                        
                            For Each i As uiTRACKED_ITEM In t
                                Select Case i.Style
                                    ' The name region becomes a Ware link tagged with the ware
                                    ' node and is always tracked. A column cell is tracked only
                                    ' when it has tip text.
                                    Case uiSTYLES_TRACKED_ITEM.Text
                                        i.Tag = ware
                                        i.Style = uiSTYLES_TRACKED_ITEM.Ware
                                        If i.Tip.Length Then i.ToolTip = New ToolTip
                                        mTrackedItems.Add(i)
                                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                                        If i.Tip.Length Then
                                            i.ToolTip = New ToolTip
                                            mTrackedItems.Add(i)
                                        End If
                                End Select
                            Next

                        End If

                        ' dy and parity advance for culled rows too, so the row colors do not
                        ' shift as the view scrolls.
                        dy += r.Height
                        mNextItemIsOdd = Not mNextItemIsOdd
                    Next
                End If

                ' secondary
                If method("secondary") IsNot Nothing AndAlso Not method("secondary").Nodes.Count = 0 Then

                    ' Drawing temp variables
                    r = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT, uiSIZE_GROUP_HEIGHT)

                    ' The secondary list repeats the primary layout with its own subheading,
                    ' restarts parity at True, and also shows its amounts with "-" in dark red.
                    mNextItemIsOdd = True
                    If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
                        Dim iid() As uiTRACKED_ITEM = uiDraw_GroupItem(True, Languages.GetText("{1001,1612}:"), Nothing, g, r, uiF_BOLD, mBackColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                        For Each i As uiTRACKED_ITEM In iid
                            Select Case i.Style
                                Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                                    If i.Tip.Length Then
                                        i.ToolTip = New ToolTip
                                        mTrackedItems.Add(i)
                                    End If
                            End Select
                        Next
                    End If
                    dy += r.Height

                    ' columns
                    gcol0.BackColor = mBackColor

                    ' values
                    r.X += uiSIZE_CELL_HEIGHT
                    r.Width -= uiSIZE_CELL_HEIGHT

                    ' Sort method
                    ' col 0 = method name
                    ' col 1 = amount
                    Dim rsort As New SortedList(Of String, xml_node)
                    For Each m As xml_node In method("secondary").Nodes
                        Dim n As String = m("ware")
                        Dim wname = Languages.GetText(Wares(n)("name"))
                        If uiSORT_METHOD = 0 Then n = wname & "_" & n
                        rsort.Add(n, m)
                    Next

                    ' Draw
                    For Each part As KeyValuePair(Of String, xml_node) In rsort
                        Dim m As xml_node = part.Value

                        r.Y = dy
                        If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
                            Dim rowBack As Color = mBackColor
                            If Not mNextItemIsOdd Then rowBack = mEvenBackColor

                            Dim ware As xml_node = Wares(m("ware"))

                            gcol0.Text = "-" & Format(m("amount"), "### ### ##0").Trim
                            gcol0.ForeColor = Color.DarkRed
                            gcol0.BackColor = rowBack
                            gcol = New uiGROUP_COLUMN() {gcol0}
                            Dim t() As uiTRACKED_ITEM = uiDraw_GroupItem(True, Languages.GetText(ware("name")), gcol, g, r, uiF_NORMAL, rowBack, ui_WareTransportColor(ware("transport")), False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                            ' Tracking list update                        
                            For Each i As uiTRACKED_ITEM In t
                                Select Case i.Style
                                    Case uiSTYLES_TRACKED_ITEM.Text
                                        i.Tag = ware
                                        i.Style = uiSTYLES_TRACKED_ITEM.Ware
                                        If i.Tip.Length Then i.ToolTip = New ToolTip
                                        mTrackedItems.Add(i)
                                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                                        If i.Tip.Length Then
                                            i.ToolTip = New ToolTip
                                            mTrackedItems.Add(i)
                                        End If
                                End Select
                            Next
                        End If

                        dy += r.Height
                        mNextItemIsOdd = Not mNextItemIsOdd
                    Next
                End If

                ' effects
                If method("effects") IsNot Nothing AndAlso Not method("effects").Nodes.Count = 0 Then

                    ' Drawing temp variables
                    r = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT, uiSIZE_GROUP_HEIGHT)

                    ' Effects are drawn in their node order, with no sorting, and with green
                    ' values.
                    mNextItemIsOdd = True
                    If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
                        Dim iid() As uiTRACKED_ITEM = uiDraw_GroupItem(True, Languages.GetText("{1001,1320}:"), Nothing, g, r, uiF_BOLD, mBackColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                        For Each i As uiTRACKED_ITEM In iid
                            Select Case i.Style
                                Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                                    If i.Tip.Length Then
                                        i.ToolTip = New ToolTip
                                        mTrackedItems.Add(i)
                                    End If
                            End Select
                        Next
                    End If
                    dy += r.Height

                    ' columns
                    gcol0.BackColor = mBackColor

                    ' values
                    r.X += uiSIZE_CELL_HEIGHT
                    r.Width -= uiSIZE_CELL_HEIGHT

                    ' Draw
                    For Each e As xml_node In method("effects").Nodes

                        r.Y = dy

                        If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
                            Dim rowBack As Color = mBackColor
                            If Not mNextItemIsOdd Then rowBack = mEvenBackColor

                            ' The "work" and "sunlight" types get translated labels; any other
                            ' type is shown with its raw value.
                            Dim wname As String = e("type")
                            Select Case wname
                                Case "work"
                                    wname = Languages.GetText("{1001,77}")
                                    gcol0.Text = Format(e("product"), "+##0%").Trim
                                Case "sunlight"
                                    wname = Languages.GetText("{1001,2412} \({1001,19}\)")
                                    ' Sunlight is formatted without a sign, while other effects
                                    ' get "+". A product of 0.25 shows as "25%" for sunlight and
                                    ' "+25%" otherwise.
                                    gcol0.Text = Format(e("product"), "##0%").Trim
                                Case Else
                                    gcol0.Text = Format(e("product"), "+##0%").Trim
                            End Select
                            gcol0.ForeColor = Color.Green
                            gcol0.BackColor = rowBack
                            gcol = New uiGROUP_COLUMN() {gcol0}

                            If wname = "work" Then wname = Languages.GetText("{1001,77}")
                            Dim t() As uiTRACKED_ITEM = uiDraw_GroupItem(True, wname, gcol, g, r, uiF_NORMAL, rowBack, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                            ' Tracking list update                        
                            For Each i As uiTRACKED_ITEM In t
                                Select Case i.Style
                                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                                        If i.Tip.Length Then
                                            i.ToolTip = New ToolTip
                                            mTrackedItems.Add(i)
                                        End If
                                End Select
                            Next
                        End If

                        ' Height and parity advance even for culled effect rows.
                        dy += r.Height
                        mNextItemIsOdd = Not mNextItemIsOdd
                    Next
                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' Draws the restriction group from GetWareLicences when that returns a non-empty collection.
    ''' Each row shows the faction short name and licence name in the faction color, with a
    ''' right-aligned column built from ui_GetRelation of the licence's minimum relation.
    ''' </summary>
    Private Sub Paint_Restriction(g As Graphics, dx As Integer, ByRef dy As Integer, ware As xml_node)

        ' Get restricitons
        Dim lic As Collection = GetWareLicences(ware)
        If Not lic Is Nothing AndAlso Not lic.Count = 0 Then

            ' Drawing temp variables
            Dim r As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

            ' tempo struct
            Dim gcol0 As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim gcol As uiGROUP_COLUMN()

            Dim gname As String = "ware_restriction"
            Dim gstate As Boolean = False
            If mGroupsState.Contains(gname) Then gstate = mGroupsState(gname).state
            ' The initial group state is restored from mGroupsState the same way as in the price
            ' group.
            SetGroup(gname, gstate, True)

            If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
                gcol0.Text = Languages.GetText("{1001,2429}")
                gcol = New uiGROUP_COLUMN() {gcol0}
                Dim t_group() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, Languages.GetText("{1001,62}"), gcol, mGroups(gname).Collapsed, g, r, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

                ' Tracking list update                        
                For Each t As uiTRACKED_ITEM In t_group
                    Select Case t.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            t.Tag = mGroups(gname)
                            mTrackedItems.Add(t)
                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                            If t.Tip.Length Then
                                t.ToolTip = New ToolTip
                                mTrackedItems.Add(t)
                            End If
                    End Select
                Next

            End If
            dy += r.Height

            ' Method export
            If Not mGroups(gname).Collapsed Then

                ' columns
                gcol0.Format = uiSF_RIGHT
                gcol0.Font = uiF_BOLD
                ' The caption is drawn before this restyling, so it keeps the centered header
                ' look.
                gcol0.BackColor = mBackColor

                ' values
                r.X += uiSIZE_CELL_HEIGHT
                r.Width -= uiSIZE_CELL_HEIGHT

                ' Sort licence
                Dim rsort As New SortedList(Of String, xml_node)
                ' The base key is type plus "_" plus faction. With uiSORT_METHOD 0 it is prefixed
                ' by the displayed faction and licence name, so rows sort as shown. This branch
                ' needs Factions to know the faction, and a duplicate key makes SortedList.Add
                ' throw.
                For Each l As xml_node In lic
                    Dim n As String = l("type") & "_" & l("faction")
                    If uiSORT_METHOD = 0 Then
                        Dim fac As xml_node = Factions(l("faction"))
                        n = Languages.GetText(fac("shortname")) & " " & Languages.GetText(l("name")) & "_" & n
                    End If
                    rsort.Add(n, l)
                Next

                ' Draw
                For Each part As KeyValuePair(Of String, xml_node) In rsort
                    Dim l As xml_node = part.Value

                    r.Y = dy

                    If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then

                        Dim fac As xml_node = Factions(l("faction"))
                        ' The row text color comes from uiGetFactionColor for the faction id; the
                        ' method rows above read the faction RGB directly instead.
                        Dim c As Color = uiGetFactionColor(fac("id"), True)
                        Dim wname As String = Languages.GetText(fac("shortname")) & " " & Languages.GetText(l("name"))

                        gcol0.Text = ui_GetRelation(l("minrelation"))
                        gcol = New uiGROUP_COLUMN() {gcol0}
                        Dim t() As uiTRACKED_ITEM = uiDraw_GroupItem(True, wname, gcol, g, r, uiF_NORMAL, mBackColor, c, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                        ' Tracking list update                        
                        For Each i As uiTRACKED_ITEM In t
                            Select Case i.Style
                                ' The name region becomes a Licence link tagged with the licence
                                ' node and is always tracked.
                                Case uiSTYLES_TRACKED_ITEM.Text
                                    i.Tag = l
                                    i.Style = uiSTYLES_TRACKED_ITEM.Licence
                                    If i.Tip.Length Then i.ToolTip = New ToolTip
                                    mTrackedItems.Add(i)
                                Case uiSTYLES_TRACKED_ITEM.GroupColumn
                                    If i.Tip.Length Then
                                        i.ToolTip = New ToolTip
                                        mTrackedItems.Add(i)
                                    End If
                            End Select
                        Next

                    End If

                    ' Restriction rows do not toggle mNextItemIsOdd, and all of them draw on
                    ' mBackColor.
                    dy += r.Height
                Next
            End If

        End If
    End Sub
    ''' <summary>
    ''' Draws the sources group when the ware has child nodes under "sources": one row per source,
    ''' labelled with its translated type and sorted by that text.
    ''' </summary>
    Private Sub Paint_Sources(g As Graphics, dx As Integer, ByRef dy As Integer, ware As xml_node)

        ' Usage
        If ware("sources") IsNot Nothing AndAlso Not ware("sources").Nodes.Count = 0 Then

            ' Drawing temp variables
            Dim r As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

            ' group res
            Dim gname As String = "ware_sources"
            SetGroup(gname, Nothing, True)

            ' draw group caption
            mNextItemIsOdd = True
            ' Parity was reset to True just above, before the caption, so the first source row
            ' gets mBackColor.
            If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
                Dim t_group() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, Languages.GetText("{1001,9615}"), Nothing, mGroups(gname).Collapsed, g, r, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

                ' Tracking list update                        
                For Each t As uiTRACKED_ITEM In t_group
                    Select Case t.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            t.Tag = mGroups(gname)
                            mTrackedItems.Add(t)
                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                            If t.Tip.Length Then
                                t.ToolTip = New ToolTip
                                mTrackedItems.Add(t)
                            End If
                    End Select
                Next

            End If
            dy += r.Height

            ' Method export
            If Not mGroups(gname).Collapsed Then

                ' values
                r.X += uiSIZE_CELL_HEIGHT
                r.Width -= uiSIZE_CELL_HEIGHT

                ' Sort sources
                Dim rsort As New SortedList(Of String, xml_node)
                For Each s As xml_node In ware("sources").Nodes
                    ' Sources without a "type" are skipped. The translated type is the key, so two
                    ' sources whose type translates the same make Add throw.
                    If s("type") IsNot Nothing Then rsort.Add(Languages.GetText(s("type")), s)
                Next

                ' Draw
                For Each part As KeyValuePair(Of String, xml_node) In rsort
                    Dim s As xml_node = part.Value

                    ' Drawing temp variables
                    r.Y = dy

                    If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then

                        Dim rowBack As Color = mBackColor
                        If Not mNextItemIsOdd Then rowBack = mEvenBackColor

                        ' The source rows have no columns; only their items with tip text are
                        ' tracked.
                        Dim t() As uiTRACKED_ITEM = uiDraw_GroupItem(True, Languages.GetText(s("type")), Nothing, g, r, uiF_NORMAL, rowBack, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                        ' Tracking list update                        
                        For Each i As uiTRACKED_ITEM In t
                            Select Case i.Style
                                Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                                    If i.Tip.Length Then
                                        i.ToolTip = New ToolTip
                                        mTrackedItems.Add(i)
                                    End If
                            End Select
                        Next

                    End If

                    ' Height and parity advance even when a row is culled.
                    dy += r.Height
                    mNextItemIsOdd = Not mNextItemIsOdd
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws the available-products tree from mProductList under a collapsible caption. Groups and
    ''' wares are drawn recursively, each level indented by one cell.
    ''' </summary>
    Private Sub Paint_Products(g As Graphics, dx As Integer, ByRef dy As Integer)

        ' available products
        If mProductList.Count Then

            ' Drawing temp variables
            Dim r As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

            ' draw groups caption
            mNextItemIsOdd = False
            Dim gname As String = "products"
            ' The "products" group is created once and then reused, so its collapsed state
            ' persists across wares.
            If Not mGroups.Contains(gname) Then mGroups.Add(New uiGROUP(gname, False, Nothing, Nothing), gname)
            If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
                Dim t_group() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, Languages.GetText("{1001,2430}"), Nothing, mGroups(gname).Collapsed, g, r, uiF_BOLD, mGroupBackColor, mForeColor, False, False, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

                ' Tracking list update                        
                For Each t As uiTRACKED_ITEM In t_group
                    Select Case t.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            t.Tag = mGroups(gname)
                            mTrackedItems.Add(t)
                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                            If t.Tip.Length Then
                                t.ToolTip = New ToolTip
                                mTrackedItems.Add(t)
                            End If
                    End Select
                Next

            End If
            dy += r.Height

            ' Paint production groups
            If Not mGroups(gname).Collapsed Then
                ' Parity flips before each item. After a nested group it is reset to False, so the
                ' next top-level ware flips to True and starts on mBackColor again.
                For Each part As Object In mProductList
                    mNextItemIsOdd = Not mNextItemIsOdd
                    If TypeOf (part) Is uiGROUP Then
                        Paint_Products_Group(g, dx + uiSIZE_CELL_HEIGHT, dy, part)
                        mNextItemIsOdd = False
                    ElseIf TypeOf (part) Is xml_node Then
                        Paint_Products_Ware(g, dx + uiSIZE_CELL_HEIGHT, dy, part)
                    End If
                Next
            End If

        End If
    End Sub
    ''' <summary>
    ''' Draws one product group caption as the group's translated name followed by the WareInGroup
    ''' count in parentheses. If expanded and not empty, it then draws its items one cell further
    ''' in, recursing into subgroups.
    ''' </summary>
    Private Sub Paint_Products_Group(g As Graphics, dx As Integer, ByRef dy As Integer, group As uiGROUP)

        ' Drawing temp variables
        Dim r As Rectangle = uiGetRectangle(dx, dy, 1, uiSIZE_GROUP_HEIGHT)

        ' draw ware
        If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
            ' Drawing temp variables
            r.Width = g.VisibleClipBounds.Width - dx - 5
            ' The cull test above used a 1-pixel-wide rectangle, which checks only vertical
            ' visibility. The full width is set only once the row is known to be visible.
            Dim s As String = Languages.GetText(group.Tag("name")) & " (" & WareInGroup(group, False) & ")"

            ' Draw group caption
            Dim t_group() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, s, Nothing, group.Collapsed, g, r, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

            ' Tracking list update                        
            For Each t As uiTRACKED_ITEM In t_group
                Select Case t.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        ' The collapser carries this uiGROUP itself as its Tag, so toggling it
                        ' changes group.Collapsed for the next paint.
                        t.Tag = group
                        mTrackedItems.Add(t)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        If t.Tip.Length Then
                            t.ToolTip = New ToolTip
                            mTrackedItems.Add(t)
                        End If
                End Select
            Next
        End If

        ' increase y
        dy += uiSIZE_GROUP_HEIGHT

        ' recurse draw
        If g Is Nothing Or (Not group.Collapsed And group.Items.Count <> 0) Then
            ' Parity restarts at each nested level: the first child flips it to True and so uses
            ' mBackColor.
            mNextItemIsOdd = False
            For Each part As Object In group.Items
                mNextItemIsOdd = Not mNextItemIsOdd
                If TypeOf (part) Is uiGROUP Then
                    Paint_Products_Group(g, dx + uiSIZE_CELL_HEIGHT, dy, part)
                    mNextItemIsOdd = False
                ElseIf TypeOf (part) Is xml_node Then
                    Paint_Products_Ware(g, dx + uiSIZE_CELL_HEIGHT, dy, part)
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Draws a single product ware row, culled on vertical visibility like the group captions, as a
    ''' Ware link in its transport color on the current parity background.
    ''' </summary>
    Private Sub Paint_Products_Ware(g As Graphics, dx As Integer, ByRef dy As Integer, ware As xml_node)

        ' Drawing temp variables
        Dim r As Rectangle = uiGetRectangle(dx, dy, 1, uiSIZE_GROUP_HEIGHT)

        ' draw ware
        If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
            ' backcolor
            Dim rowBack As Color = mBackColor
            If Not mNextItemIsOdd Then rowBack = mEvenBackColor

            ' font
            Dim selected As Boolean = False
            ' The row for the ware currently shown is drawn as selected, which marks it within its
            ' own product list.
            If Not mWare Is Nothing AndAlso mWare("id") = ware("id") Then selected = True

            ' color
            Dim transport As xml_node = WaresDefaults("transports").Nodes(ware("transport"))
            Dim color As Color = ui_WareTransportColor(ware("transport"))

            ' Drawing temp variables
            r.Width = g.VisibleClipBounds.Width - dx - 5
            Dim t() As uiTRACKED_ITEM = uiDraw_GroupItem(True, Languages.GetText(ware("name")), Nothing, g, r, uiF_NORMAL, rowBack, color, False, False, False, selected, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

            ' Tracking list update                        
            For Each i As uiTRACKED_ITEM In t
                Select Case i.Style
                    Case uiSTYLES_TRACKED_ITEM.Text
                        i.Tag = ware
                        i.Style = uiSTYLES_TRACKED_ITEM.Ware
                        If i.Tip.Length Then i.ToolTip = New ToolTip
                        mTrackedItems.Add(i)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        If i.Tip.Length Then
                            i.ToolTip = New ToolTip
                            mTrackedItems.Add(i)
                        End If
                End Select
            Next
        End If

        ' increase y
        dy += r.Height
    End Sub

    ''' <summary>
    ''' Draws the illegal group when GetWareIllegalFactions returns a string. When expanded, it
    ''' shows one row per faction listed there, sorted by display name and colored with that
    ''' faction's RGB.
    ''' </summary>
    Private Sub Paint_Illegal(g As Graphics, dx As Integer, ByRef dy As Integer, ware As xml_node)

        ' Drawing temp structures
        Dim r As New Rectangle
        Dim t_group() As uiTRACKED_ITEM = Nothing

        ' Illegal factions
        Dim ilfs As String = GetWareIllegalFactions(ware)
        If Not ilfs Is Nothing Then

            ' Drawing temp variables
            r = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

            ' groups caption
            Dim gname As String = "illegal"
            ' The group is registered before mGroups(gname) is read for drawing and for the
            ' collapsed check.
            SetGroup(gname, Nothing, True)

            If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
                t_group = uiDraw_GroupCaption(True, Languages.GetText("{1001,2437}"), Nothing, mGroups(gname).Collapsed, g, r, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

                ' As in the description caption, the first two caption items are used by index:
                ' the toggle tagged with the group, and the second item only when it has tip text.
                t_group(0).Tag = mGroups(gname)
                mTrackedItems.Add(t_group(0))
                If t_group(1).Tip.Length Then
                    t_group(1).ToolTip = New ToolTip
                    mTrackedItems.Add(t_group(1))
                End If
            End If
            dy += r.Height

            ' Method export
            If Not mGroups(gname).Collapsed Then


                ' values
                r.X += uiSIZE_CELL_HEIGHT
                r.Width -= uiSIZE_CELL_HEIGHT

                ' Sort sources
                Dim rsort As New SortedList(Of String, xml_node)
                ' The string is split on single spaces, so "a b" gives two faction ids. Tokens not
                ' found in Factions, including empty ones from repeated spaces, are skipped.
                Dim fa() As String = ilfs.Split(New Char() {" "c})
                For Each s As String In fa
                    If Factions.Contains(s) Then
                        Dim fac As xml_node = Factions(s)
                        Dim n As String = Languages.GetText(fac("name"))
                        ' The display name and key is the translated name, plus the translated
                        ' short name in parentheses when there is one. Two factions with the same
                        ' display text make Add throw.
                        If fac("shortname") IsNot Nothing Then n = n & " (" & Languages.GetText(fac("shortname")) & ")"
                        If n Is Nothing Then n = fac("id")
                        rsort.Add(n, fac)
                    End If
                Next

                ' Draw
                For Each part As KeyValuePair(Of String, xml_node) In rsort
                    ' Drawing temp variables
                    r.Y = dy

                    If Not RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty Then
                        Dim name As String = part.Key
                        Dim fac As xml_node = part.Value
                        ' FromArgb takes the faction's RGB values and throws if any is outside 0
                        ' to 255.
                        Dim c As Color = Color.FromArgb(fac("color.r"), fac("color.g"), fac("color.b"))
                        t_group = uiDraw_GroupItem(True, name, Nothing, g, r, uiF_NORMAL, mBackColor, c, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                        ' Tracking list update                        
                        For Each i As uiTRACKED_ITEM In t_group
                            ' Every item returned for a faction row becomes a FactionLink tagged
                            ' with the faction node and is tracked whether or not it has a
                            ' tooltip.
                            i.Style = uiSTYLES_TRACKED_ITEM.FactionLink
                            i.Tag = fac
                            If i.Tip.Length Then i.ToolTip = New ToolTip
                            mTrackedItems.Add(i)
                        Next
                    End If

                    ' Illegal-faction rows do not alternate colors and advance by one row height
                    ' each, visible or not.
                    dy += r.Height
                Next
            End If
        End If
    End Sub

#End Region


    ''' <summary>
    ''' Rebuilds the product list and repaints the current ware but keeps the scroll position,
    ''' unlike the Ware setter. It does nothing when no ware is set.
    ''' </summary>
    Public Sub Update()
        If mWare IsNot Nothing Then
            mProductList = GetWareProducts(mWare)
            Painting()
        End If
    End Sub

End Class
