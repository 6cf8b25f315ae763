Imports X4Builder.DDS

Public Class page_WareProperties : Inherits ui_Page_Template

    ''' <summary>
    ''' Node of the ware currently shown; every section reads its keys, and Paint_Products_Ware
    ''' compares its id to mark the matching product row as selected.
    ''' </summary>
    Private mWare As xml_node
    ''' <summary>
    ''' Ordered mix of uiGROUP and xml_node entries built by GetWareProducts; Paint_Products walks
    ''' it, recursing into groups. It is rebuilt on every ware change and on every Update call.
    ''' </summary>
    Private mProductList As Collection
    ''' <summary>
    ''' Picture of the ware's component, loaded once per ware change rather than per paint; the Ware
    ''' setter and Dispose release it before it is replaced or dropped.
    ''' </summary>
    Private mWareBMP As Bitmap = Nothing


    ''' <summary>
    ''' Wires the page to a host panel and scrollbar, either of which may be Nothing; each missing
    ''' one simply leaves its handlers unattached. Painting is not called here, so nothing shows
    ''' until a ware is assigned.
    ''' </summary>
    Public Sub New(container As Panel, scroll As myVScrollBar)

        'Keep references on the objects
        Me.Container = container
        Me.Scroll = scroll

        ' Fallback colours used only when no container is given; otherwise they are replaced just
        ' below with the panel's own colours.
        mForeColor = Color.Black
        mBackColor = Color.White
        'Set default color if Container exists
        If Me.Container IsNot Nothing Then
            ' Taking the panel's colours means the cleared backbuffer and all plain text match the
            ' surrounding form.
            mForeColor = Me.Container.ForeColor
            mBackColor = Me.Container.BackColor

            'Set Paint event
            AddHandler Me.Container.Paint, AddressOf Me.Paint

            'Set mouse handlers
            AddHandler Me.Container.MouseMove, AddressOf Me.MouseMove
            ' MouseMove and MouseLeave are wired along with the click handler so hover tooltips
            ' and clicks can act on mTrackedItems.
            AddHandler Me.Container.MouseLeave, AddressOf Me.MouseLeave
            ' Wheel input goes to the page, not only the scrollbar, so scrolling works while the
            ' pointer is over the content.
            AddHandler Me.Container.MouseWheel, AddressOf Me.MouseWheel
            AddHandler Me.Container.MouseClick, AddressOf Me.MouseClick
        End If

        ' The scroll handlers are attached only after the range has been zeroed, so that reset
        ' cannot raise them.
        If Me.Scroll IsNot Nothing Then
            ' The range starts empty and stays so until UpdateScroll runs after the first full
            ' paint with mEventEnabled set.
            scroll.Value = 0
            scroll.Maximum = 0
            scroll.Minimum = 0

            'Set scrolling event
            AddHandler Me.Scroll.ValueChanged, AddressOf Me.Scrolling
            ' ValueChanged and Scrolling share one handler, so moving the thumb and setting Value
            ' in code take the same path.
            AddHandler Me.Scroll.Scrolling, AddressOf Me.Scrolling
        End If

        'Init references
        mGroupsState = New Collection
        ' mGroups holds live uiGROUP objects keyed by strings such as "ware_price". It outlives a
        ' ware change, so collapse states carry over to the next ware. mGroupsState holds the
        ' initial states read by the price, production and restriction sections.
        mGroups = New Collection

        'Enable event at startup
        mEventEnabled = True
    End Sub

    ''' <summary>
    ''' Releases only the cached picture. The field is not cleared, so the object should not be
    ''' painted again after this call.
    ''' </summary>
    Public Sub Dispose()
        If mWareBMP IsNot Nothing Then mWareBMP.Dispose()
    End Sub

    '-----------------------------------------------------------------------------------------------------------------------------------------
    Public Property Ware As Object
        Get
            ' Returns the xml_node even though the property is typed Object; a string id given to
            ' the setter is never kept.
            Return mWare
        End Get
        Set(value As Object)
            'Get the ware from id
            If TypeOf value Is String Then value = Wares.Item(value)
            'Is the same ?
            If mWare Is Nothing OrElse Not mWare.Item("id") = value("id") Then
                ' Everything below runs only when the id differs from the current ware's, so
                ' assigning the same ware again neither reloads the picture nor moves the scroll.
                mWare = value
                ' Under the single-line If, both the Dispose and the reset run only when a picture
                ' exists. The old bitmap is freed before the next one is loaded.
                If mWareBMP IsNot Nothing Then mWareBMP.Dispose() : mWareBMP = Nothing
                ' The picture comes from the component.ref key. The description section checks for
                ' Nothing before drawing it, so a ware without a loadable picture still lays out.
                mWareBMP = DDS_GetBitmap(mWare.Item("component.ref"))
                ' The product list is rebuilt here because it depends only on the ware; Painting
                ' itself never recomputes it.
                mProductList = GetWareProducts(mWare)

                'Reset the Scroll
                mEventEnabled = False
                ' The flag is off while the scroll value is reset, so any paint triggered by that
                ' change skips UpdateScroll. It is turned back on before the explicit Painting
                ' below, which then sets the range for the new content.
                If Me.Scroll IsNot Nothing Then Me.Scroll.Value = 0
                mEventEnabled = True

                ' Called directly rather than through Invalidate, so the page redraws at once with
                ' the new ware.
                Painting()
            End If
        End Set
    End Property

    '-----------------------------------------------------------------------------------------------------------------------------------------
    'Paint:         call on Painting
    '-----------------------------------------------------------------------------------------------------------------------------------------
    Protected Overrides Sub Painting()

        ' Without a container nothing is drawn, and the scrollbar is not updated either.
        If Me.Container IsNot Nothing Then
            'Is called by a thread ?
            If Me.Container.InvokeRequired Then
                ' Invoke is synchronous: the calling thread waits while Painting re-enters on the
                ' UI thread, where InvokeRequired is False.
                Me.Container.Invoke(New PaintDelegate(AddressOf Painting))
            Else
                'get the scroll value
                Dim _scroll As Long = 0
                ' Value is read before layout starts; every section draws relative to it.
                If Me.Scroll IsNot Nothing Then _scroll = Me.Scroll.Value

                ' dy is the running y of the next row. It starts above the padding by the scroll
                ' offset and is handed ByRef through every Paint_ method, each adding its own row
                ' heights. Example: Padding.Top 5 and scroll 120 give dy = -115, so the first 120
                ' pixels of content fall above the visible area.
                Dim _dy As Integer = Me.Container.Padding.Top - _scroll
                ' dx is the left edge for top-level rows; nested sections get dx plus one or more
                ' uiSIZE_CELL_HEIGHT indents.
                Dim _dx As Integer = Me.Container.Padding.Left

                'Reset tacked item
                InitTrackedItems()

                ' Drawing goes to an off-screen buffer that is rendered in one step, so partially
                ' drawn rows never appear on screen.
                Dim _backbuffer As BufferedGraphics
                Dim _g As Graphics
                Dim _screen As Graphics = Nothing
                Try
                    ' Any failure while allocating the buffer leaves the method before anything is
                    ' drawn and before UpdateScroll, so the previous image and scroll range stay
                    ' as they were.
                    _screen = Me.Container.CreateGraphics()
                    _backbuffer = BufferedGraphicsManager.Current.Allocate(_screen, Me.Container.DisplayRectangle)
                    _g = _backbuffer.Graphics
                Catch ex As Exception
                    If _screen IsNot Nothing Then _screen.Dispose()
                    Exit Sub
                End Try

                'Declare used pen 
                Dim _penGrey As New Pen(Color.LightGray, 1) : _g.Clear(mBackColor)

                'Draw the ware
                If mWare IsNot Nothing Then Paint_Ware(_g, _dx, _dy, mWare)

                'Draw content
                _backbuffer.Render(_screen)

                'Dispose used variable 
                _penGrey.Dispose()
                ' The Graphics is released before its buffer, which owns it.
                _g.Dispose()
                _backbuffer.Dispose()
                _screen.Dispose()

                'Set scrollbar
                If mEventEnabled Then UpdateScroll(_scroll, _dy)
            End If
        End If
    End Sub

    '-----------------------------------------------------------------------------------------------
    '  DRAWING SECTIONS
    '-----------------------------------------------------------------------------------------------
    Private Sub Paint_Ware(g As Graphics, dx As Integer, ByRef dy As Integer, ware As xml_node)
        ' Shared Paint_ pattern: each row builds a rectangle at dy, draws only if it meets
        ' VisibleClipBounds, and always adds its height to dy. Skipping the height for off-screen
        ' rows would shift everything below and corrupt the final dy passed to UpdateScroll.
        Dim _foreBrush As New SolidBrush(mForeColor)
        Dim _penGrey As New Pen(Color.LightGray, 1)

        ' uiTRACKED_ITEM results from the draw helpers are added to mTrackedItems. That list is
        ' cleared by InitTrackedItems at the start of each paint, so only rows drawn in this pass
        ' can be hovered or clicked.
        Dim _gtis As uiTRACKED_ITEM() = Nothing
        Dim _gti As uiTRACKED_ITEM = Nothing
        Dim _rect As New Rectangle

        'Draw the name of the ware
        _rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_CELL_HEIGHT)
        ' Clipping uses the full-width rectangle, so a line that is only partly visible is still
        ' drawn.
        If Not RectangleF.Intersect(g.VisibleClipBounds, _rect).IsEmpty Then
            ' The name gets a trailing colon before lookup; the returned TrackRect width is then
            ' used to place the id directly after it.
            _gti = uiDRAW_Text(Languages.GetText(ware.Item("name") & ":"), g, _rect, mForeColor, mBackColor, uiF_BOLD, uiSF_LEFT, False, False)
            ' The rectangle is moved right and narrowed by the width of the drawn name. Example:
            ' name width 140 at X 10 moves the id to X 150 and shortens the available width by
            ' 140.
            _rect.X += _gti.TrackRect.Width : _rect.Width -= _gti.TrackRect.Width
            'with the id 
            _gti = uiDRAW_Text(ware.Item("id"), g, _rect, Color.Green, mBackColor, uiF_NORMAL, uiSF_LEFT, False, False)
            ' The id text is tagged with its own value and styled ClipboardText, so the mouse code
            ' can treat it as copyable text.
            _gti.Tag = ware.Item("id")
            _gti.Style = uiSTYLES_TRACKED_ITEM.ClipboardText
            mTrackedItems.Add(_gti)
        End If
        ' Outside the If: the height is added whether or not the line was visible.
        dy += _rect.Height


        'Draw the faction if exists
        If Not ware.Item("factoryname") Is Nothing Then
            'Draw name
            _rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_CELL_HEIGHT)
            ' Same label-then-value layout as the name line. The value rectangle starts at dx plus
            ' the label's TrackRect width, and both share dy.
            If Not RectangleF.Intersect(g.VisibleClipBounds, _rect).IsEmpty Then
                _gti = uiDRAW_Text(Languages.GetText("{20102,1001}:"), g, _rect, mForeColor, mBackColor, uiF_BOLD, uiSF_LEFT, False, False)
                'Draw the value
                _rect = uiGetRectangle(dx + _gti.TrackRect.Width, dy, g.VisibleClipBounds.Width - dx - 5 - _gti.TrackRect.Width, uiSIZE_CELL_HEIGHT)
                uiDRAW_Text(Languages.GetText(ware.Item("factoryname")), g, _rect, mForeColor, mBackColor, uiF_NORMAL, uiSF_LEFT, False, False)
            End If
            dy += _rect.Height
        End If

        'Draw the transport type if exists
        If Not ware.Item("transport") Is Nothing Then
            'Draw name
            _rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_CELL_HEIGHT)
            If Not RectangleF.Intersect(g.VisibleClipBounds, _rect).IsEmpty Then
                _gti = uiDRAW_Text(Languages.GetText("{1001,63}:"), g, _rect, mForeColor, mBackColor, uiF_BOLD, uiSF_LEFT, False, False)
                'Draw the value
                _rect = uiGetRectangle(dx + _gti.TrackRect.Width, dy, g.VisibleClipBounds.Width - dx - 5 - _gti.TrackRect.Width, uiSIZE_CELL_HEIGHT)

                ' The transport key indexes WaresDefaults("transports") for a display name; the
                ' same key gives the text colour through ui_WareTransportColor, so transport
                ' classes are colour-coded here as in the ingredient and product rows.
                Dim _ware_transport As xml_node = WaresDefaults("transports").Nodes(ware.Item("transport"))
                Dim _color As Color = ui_WareTransportColor(ware.Item("transport"))
                uiDRAW_Text(Languages.GetText(_ware_transport.Item("name")), g, _rect, _color, mBackColor, uiF_NORMAL, uiSF_LEFT, False, False)
            End If
            dy += _rect.Height
        End If


        'Draw the volume if exists
        If Not ware.Item("volume") Is Nothing AndAlso Not ware.Item("volume") = 0 Then
            'Draw name
            _rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_CELL_HEIGHT)
            If Not RectangleF.Intersect(g.VisibleClipBounds, _rect).IsEmpty Then
                _gti = uiDRAW_Text(Languages.GetText("{1001,1407}:"), g, _rect, mForeColor, mBackColor, uiF_BOLD, uiSF_LEFT, False, False)
                'Draw the value
                _rect = uiGetRectangle(dx + _gti.TrackRect.Width, dy, g.VisibleClipBounds.Width - dx - 5 - _gti.TrackRect.Width, uiSIZE_CELL_HEIGHT)
                ' The mask groups digits in threes, and Trim strips the leading blanks left when
                ' the number is shorter than the mask; e.g. 1234 becomes "1 234". The localised
                ' unit text is appended after one space.
                Dim _volume As String = Format(ware.Item("volume"), "### ### ##0").Trim & " " & Languages.GetText("{1001,110}").Trim
                uiDRAW_Text(_volume, g, _rect, mForeColor, mBackColor, uiF_NORMAL, uiSF_LEFT, False, False)
            End If
            dy += _rect.Height
        End If


        'Draw the description if exists
        If Not ware.Item("description") Is Nothing Then

            ' The description key is looked up first; the result is compared with the raw key to
            ' see whether a translation was found.
            Dim _txtDesc As String = Languages.GetText(ware.Item("description"))
            'Specific for satellite
            If _txtDesc = ware.Item("description") AndAlso Not ware.Item("component.ref") Is Nothing Then
                Dim _id As String = ware.Item("component.ref")
                If Ships.Contains(_id) Then
                    Dim _ship As xml_node = Ships.Item(_id)
                    If Not _ship.Item("properties.identification.description") Is Nothing Then _txtDesc = Languages.GetText(_ship.Item("properties.identification.description"))
                End If
            End If

            ' Group headers use uiSIZE_GROUP_HEIGHT rather than the cell height of the plain lines
            ' above.
            _rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
            Dim _key As String = "description"
            ' Registers the "description" key in mGroups before mGroups(_key) is read just below;
            ' the price, production and restriction sections pass a state read from mGroupsState,
            ' while this one passes Nothing.
            SetGroup(_key, Nothing, True)
            'Draw the group
            If Not RectangleF.Intersect(g.VisibleClipBounds, _rect).IsEmpty Then
                ' The caption has no extra columns; its collapse arrow reflects the stored
                ' Collapsed flag of the group.
                _gtis = uiDraw_GroupCaption(True, Languages.GetText("{1001,2404}"), Nothing, mGroups(_key).Collapsed, g, _rect, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                ' The first returned item is tagged with the group and always tracked, so a click
                ' on it can reach the group. The second is tracked only when it has a tip, since
                ' both statements after Then fall under the single-line If.
                _gtis(0).Tag = mGroups(_key)
                mTrackedItems.Add(_gtis(0))
                If _gtis(1).Tip.Length Then _gtis(1).ToolTip = New ToolTip : mTrackedItems.Add(_gtis(1))
            End If
            ' The header height counts even when the group is collapsed; only its content below is
            ' skipped.
            dy += _rect.Height

            'Draw the text
            If Not mGroups(_key).Collapsed Then
                'draw the ware
                If mWareBMP IsNot Nothing Then
                    ' Centres the picture across the visible width and drops it 10 pixels below
                    ' the header. Example: width 600, bitmap 200, dx 10 gives X = 10 + 200 = 210.
                    _rect = uiGetRectangle(dx + (g.VisibleClipBounds.Width - mWareBMP.Width) / 2, dy + 10, mWareBMP.Width, mWareBMP.Height)
                    If Not RectangleF.Intersect(g.VisibleClipBounds, _rect).IsEmpty Then g.DrawImage(mWareBMP, _rect)
                    ' Adds the picture height plus 20: the 10-pixel top gap and an equal gap below
                    ' the picture.
                    dy += _rect.Height + 20
                End If

                Dim _text As String = _txtDesc
                ' The text is indented one cell, and its width is the remaining visible width, so
                ' MeasureString wraps at the same width the text is later drawn in.
                Dim _width As Integer = g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT
                Dim _size As SizeF = g.MeasureString(_text, uiF_NORMAL, _width, uiSF_LEFT)
                ' The measured height is truncated and 3 pixels are added, so a wrapped block gets
                ' a rectangle tall enough for all its lines.
                _rect = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, _width, Fix(_size.Height) + 3)
                If Not RectangleF.Intersect(g.VisibleClipBounds, _rect).IsEmpty Then
                    _gti = uiDRAW_Text(_text, g, _rect, mForeColor, mBackColor, uiF_NORMAL, uiSF_LEFT, False, False)
                    ' The full description is the tag, so a ClipboardText action copies the whole
                    ' text, not just a visible part.
                    _gti.Tag = _text
                    _gti.Style = uiSTYLES_TRACKED_ITEM.ClipboardText
                    If _gti.Tip.Length Then _gti.ToolTip = New ToolTip
                    mTrackedItems.Add(_gti)
                End If
                dy += _rect.Height

                ' The grey rule sits one pixel below the text rectangle, and the extra 3 pixels of
                ' dy keep the next section clear of it.
                g.DrawLine(_penGrey, _rect.X, _rect.Y + _rect.Height + 1, _rect.X + _rect.Width, _rect.Y + _rect.Height + 1)
                dy += 3
            End If
        End If

        'Paint prices
        Paint_Price(g, dx, dy, ware)

        'Paint production
        Paint_Production(g, dx, dy, ware)

        'Paint restriction
        Paint_Restriction(g, dx, dy, ware)

        'Paint faction that consider it as Illegal
        Paint_Illegal(g, dx, dy, ware)

        'Paint sources
        Paint_Sources(g, dx, dy, ware)

        'Paint products
        Paint_Products(g, dx, dy)

        _foreBrush.Dispose()
        _penGrey.Dispose()
    End Sub


    ''' <summary>
    ''' Shows min, average and max price rows under one collapsible group. Min and max also show the
    ''' GetDiscount result for that price as a percentage. The section is skipped when the ware has
    ''' no price node.
    ''' </summary>
    Private Sub Paint_Price(g As Graphics, dx As Integer, ByRef dy As Integer, ware As xml_node)
        Dim _gtis As uiTRACKED_ITEM() = Nothing
        Dim _gti As uiTRACKED_ITEM = Nothing
        Dim _rect As New Rectangle

        If Not ware.Item("price") Is Nothing Then

            _rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
            Dim _key As String = "ware_price"
            Dim _state As Boolean = False
            ' The initial collapse state comes from mGroupsState when that key has a saved entry;
            ' otherwise the group starts expanded (False).
            If mGroupsState.Contains(_key) Then _state = mGroupsState(_key).state
            SetGroup(_key, _state, True)

            'Draw the groupd header
            Dim _groupColumn As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            ' The column object is created outside the visibility test because the item rows below
            ' reuse it even when the header is off-screen.
            If Not RectangleF.Intersect(g.VisibleClipBounds, _rect).IsEmpty Then
                _groupColumn.Text = Languages.GetText("{1001,37}")
                _gtis = uiDraw_GroupCaption(True, Languages.GetText("{1001,2808}"), {_groupColumn}, mGroups(_key).Collapsed, g, _rect, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                ' Collapser items get the group as their tag so a click can toggle it; column and
                ' text items are tracked only for their tooltips.
                For Each _gti In _gtis
                    Select Case _gti.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            _gti.Tag = mGroups(_key)
                            mTrackedItems.Add(_gti)
                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                            If _gti.Tip.Length Then _gti.ToolTip = New ToolTip : mTrackedItems.Add(_gti)
                    End Select
                Next
            End If
            dy += _rect.Height

            'Draw the group items
            If Not mGroups(_key).Collapsed Then

                ' The caption column is restyled in place for the value rows: right-aligned, bold,
                ' on the plain background.
                _groupColumn.Format = uiSF_RIGHT
                _groupColumn.Font = uiF_BOLD
                _groupColumn.BackColor = mBackColor

                'Draw the item min
                _rect = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT, uiSIZE_GROUP_HEIGHT)
                If Not RectangleF.Intersect(g.VisibleClipBounds, _rect).IsEmpty Then
                    ' "##0%" multiplies by 100, so a discount of 0.15 shows as "15%". The min row
                    ' shows the plain percentage in brackets, and the max row adds a leading "+".
                    Dim _discount As Single = GetDiscount(ware.Item("id"), ware.Item("price.min"))
                    Dim _sdiscount As String = " (" & Format(_discount, "##0%").Trim & ")"
                    ' Example: min 8 900 and discount 0.15 give "8 900 (15%)".
                    _groupColumn.Text = Format(ware.Item("price.min"), "### ### ##0").Trim & _sdiscount
                    uiDraw_GroupItem(True, Languages.GetText("{1041,10070}"), {_groupColumn}, g, _rect, uiF_NORMAL, mBackColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                End If
                dy += _rect.Height

                'Draw the item avg
                _rect.Y = dy
                If Not RectangleF.Intersect(g.VisibleClipBounds, _rect).IsEmpty Then
                    ' The average row shows the price alone, with no discount part.
                    _groupColumn.Text = Format(ware.Item("price.average"), "### ### ##0").Trim
                    uiDraw_GroupItem(True, Languages.GetText("{1001,2980}"), {_groupColumn}, g, _rect, uiF_NORMAL, mBackColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                End If
                dy += _rect.Height

                'Draw the item max
                _rect.Y = dy
                If Not RectangleF.Intersect(g.VisibleClipBounds, _rect).IsEmpty Then
                    Dim _discount As Single = GetDiscount(ware.Item("id"), ware.Item("price.max"))
                    Dim _sdiscount As String = " (+" & Format(_discount, "##0%").Trim & ")"
                    _groupColumn.Text = Format(ware.Item("price.max"), "### ### ##0").Trim & _sdiscount
                    uiDraw_GroupItem(True, Languages.GetText("{1001,3284}"), {_groupColumn}, g, _rect, uiF_NORMAL, mBackColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                End If
                dy += _rect.Height
            End If
        End If
    End Sub


    ''' <summary>
    ''' Draws a production group only when at least one recipe has child nodes. It sorts the recipes
    ''' and hands each to Paint_Method, indented one cell, which carries the same ByRef dy.
    ''' </summary>
    Private Sub Paint_Production(g As Graphics, dx As Integer, ByRef dy As Integer, ware As xml_node)
        Dim _gtis As uiTRACKED_ITEM() = Nothing
        Dim _gti As uiTRACKED_ITEM = Nothing
        Dim _rect As New Rectangle

        Dim _productions As Collection = ware.GetNodes("production", True)
        ' A Nothing or empty collection leaves dy unchanged and draws no header.
        If Not _productions Is Nothing AndAlso _productions.Count Then

            'check if there is production
            Dim _hasProduction As Boolean = False
            For Each _method As xml_node In _productions
                ' Both the flag and the Exit For sit under the single-line If; the loop stops at
                ' the first recipe that has content.
                If _method.Nodes.Count > 0 Then _hasProduction = True : Exit For
            Next

            If _hasProduction Then
                _rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
                Dim _key As String = "ware_production"
                Dim _state As Boolean = False
                If mGroupsState.Contains(_key) Then _state = mGroupsState(_key).state
                SetGroup(_key, _state, True)

                'Draw the Group
                If Not RectangleF.Intersect(g.VisibleClipBounds, _rect).IsEmpty Then
                    Dim _groupColumnT As New uiGROUP_COLUMN(Languages.GetText("{1001,1202}"), uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                    Dim _groupColumnQ As New uiGROUP_COLUMN(Languages.GetText("{1001,24}"), uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                    _gtis = uiDraw_GroupCaption(True, Languages.GetText("{1001,2408}"), {_groupColumnQ, _groupColumnT}, mGroups(_key).Collapsed, g, _rect, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                    For Each _gti In _gtis
                        Select Case _gti.Style
                            Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                                _gti.Tag = mGroups(_key)
                                mTrackedItems.Add(_gti)
                            Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                                If _gti.Tip.Length Then _gti.ToolTip = New ToolTip : mTrackedItems.Add(_gti)
                        End Select
                    Next
                End If
                dy += _rect.Height

                'Draw all production methods
                If Not mGroups(_key).Collapsed Then
                    'sort the technologies
                    Dim _list As New SortedList(Of String, xml_node)
                    ' Recipes are keyed by their method id, or by localised name plus "_" plus id
                    ' when sorting by texts. The id suffix keeps two recipes with the same display
                    ' name apart, but two recipes with the same method id would make
                    ' SortedList.Add throw.
                    For Each _method As xml_node In _productions
                        Dim _key2 As String = _method.Item("method")
                        If uiSORT_METHOD = uiSortMethods.Name Then
                            _key2 = Languages.GetText(_method.Item("name")) & "_" & _method.Item("method")
                        End If
                        _list.Add(_key2, _method)
                    Next

                    'Draw all methods
                    For Each de As KeyValuePair(Of String, xml_node) In _list
                        ' Recipes are indented one cell under the production header. dy is passed
                        ' ByRef so each recipe continues where the previous one ended.
                        Paint_Method(g, dx + uiSIZE_CELL_HEIGHT, dy, de.Value)
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws one recipe as its own collapsible group: a caption with amount and time columns, then
    ''' optional ingredient, secondary and effect blocks, each with a header and alternately shaded
    ''' rows.
    ''' </summary>
    Private Sub Paint_Method(g As Graphics, dx As Integer, ByRef dy As Integer, method As xml_node)
        ' A recipe without child nodes draws nothing and leaves dy unchanged.
        If method.Nodes.Count Then

            Dim _gtis As uiTRACKED_ITEM() = Nothing
            Dim _rect As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

            ' Both column objects are reused: first in the caption, then with new text and colours
            ' for every row below.
            Dim _groupColumnT As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_RIGHT, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim _groupColumnQ As New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim _groupColumns As uiGROUP_COLUMN()
            Dim _groupKey As String = "ware_method_" & method.Item("method")
            ' The group is created once per method id and then kept in mGroups. Its Collapsed
            ' state persists across repaints and is shared by every ware whose recipe uses the
            ' same method id.
            If Not mGroups.Contains(_groupKey) Then mGroups.Add(New uiGROUP(_groupKey, False, Nothing, Nothing), _groupKey)

            'Draw the Group of method
            If Not RectangleF.Intersect(g.VisibleClipBounds, _rect).IsEmpty Then
                Dim _color As Color = Color.Green
                Dim _text As String = Languages.GetText(method.Item("name"))
                ' When the method id is also a faction id, the caption takes that faction's RGB
                ' colour and appends the method's default name in brackets; otherwise it stays
                ' green with the recipe name only.
                If Factions.Contains(method.Item("method")) Then
                    'Get the color of the faction
                    Dim _faction As xml_node = Factions.Item(method.Item("method"))
                    ' Color.FromArgb with three arguments needs each component in 0–255, otherwise
                    ' it throws.
                    _color = Color.FromArgb(_faction.Item("color.r"), _faction.Item("color.g"), _faction.Item("color.b"))
                    _text += " (" & Languages.GetText(WaresDefaults("methods").Nodes(method.Item("method"))("name")) & ")"
                End If

                ' Unlike the other number columns, this one is not trimmed, so the mask's leading
                ' blanks remain inside the right-aligned cell.
                _groupColumnQ.Text = Format(method.Item("amount"), "### ### ##0")
                _groupColumnT.Text = ui_FormatTime(method.Item("time"), True)
                ' Time goes before amount here, while the production header lists quantity before
                ' time.
                _groupColumns = {_groupColumnT, _groupColumnQ}
                _gtis = uiDraw_GroupCaption(True, _text, _groupColumns, mGroups(_groupKey).Collapsed, g, _rect, uiF_BOLD, mGroupBackColor, _color, False, False, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                For Each _gti In _gtis
                    Select Case _gti.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            _gti.Tag = mGroups(_groupKey)
                            mTrackedItems.Add(_gti)
                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                            If _gti.Tip.Length Then _gti.ToolTip = New ToolTip : mTrackedItems.Add(_gti)
                    End Select
                Next
            End If
            dy += _rect.Height

            'Draw all items
            If Not mGroups(_groupKey).Collapsed Then

                'Draw the primary wares
                If (Not method.Item("primary") Is Nothing) AndAlso Not method.Item("primary").Nodes.Count = 0 Then

                    'Reset the height
                    _rect = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT, uiSIZE_GROUP_HEIGHT)

                    'Draw the header
                    mNextItemIsOdd = True
                    If Not RectangleF.Intersect(g.VisibleClipBounds, _rect).IsEmpty Then
                        _gtis = uiDraw_GroupItem(True, Languages.GetText("{1001,1611}:"), Nothing, g, _rect, uiF_BOLD, mBackColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                        For Each _gti In _gtis
                            Select Case _gti.Style
                                Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                                    If _gti.Tip.Length Then _gti.ToolTip = New ToolTip : mTrackedItems.Add(_gti)
                            End Select
                        Next
                    End If
                    dy += _rect.Height

                    'Draw all wares for method
                    _groupColumnQ.BackColor = mBackColor
                    ' The input rows are indented one further cell beneath their header.
                    _rect.X += uiSIZE_CELL_HEIGHT : _rect.Width -= uiSIZE_CELL_HEIGHT

                    'sort the wares
                    Dim _list As New SortedList(Of String, xml_node)
                    ' Ingredients are keyed by ware id, or by localised name plus "_" plus id when
                    ' sorting by texts. A ware listed twice in one block would make SortedList.Add
                    ' throw.
                    For Each _method As xml_node In method.Item("primary").Nodes
                        Dim _key As String = _method.Item("ware")
                        Dim _name As String = Languages.GetText(Wares.Item(_key)("name"))
                        If uiSORT_METHOD = uiSortMethods.Name Then
                            _key = _name & "_" & _key
                        End If

                        _list.Add(_key, _method)
                    Next

                    'Draw all
                    For Each de As KeyValuePair(Of String, xml_node) In _list
                        Dim _node As xml_node = de.Value

                        'Draw the item
                        _rect.Y = dy
                        If Not RectangleF.Intersect(g.VisibleClipBounds, _rect).IsEmpty Then
                            'Determine the color first 
                            Dim _backColor As Color = mBackColor : If Not mNextItemIsOdd Then _backColor = mEvenBackColor

                            'Get the ware node
                            Dim _ware_node As xml_node = Wares.Item(_node.Item("ware"))

                            ' Inputs are consumed, so the amount gets a leading minus and a dark
                            ' red colour; e.g. amount 40 shows as "-40".
                            _groupColumnQ.Text = "-" & Format(_node.Item("amount"), "### ### ##0").Trim
                            ' The foreground and background are reassigned on every row because
                            ' the column object is shared with the caption and the previous row.
                            _groupColumnQ.ForeColor = Color.DarkRed
                            _groupColumnQ.BackColor = _backColor
                            _groupColumns = {_groupColumnQ}
                            ' The ware name is coloured by its transport class, as in the
                            ' transport line at the top of the page.
                            _gtis = uiDraw_GroupItem(True, Languages.GetText(_ware_node.Item("name")), _groupColumns, g, _rect, uiF_NORMAL, _backColor, ui_WareTransportColor(_ware_node.Item("transport")), False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                            For Each _gti In _gtis
                                Select Case _gti.Style
                                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                                        If _gti.Tip.Length Then _gti.ToolTip = New ToolTip : mTrackedItems.Add(_gti)
                                    Case uiSTYLES_TRACKED_ITEM.Text
                                        'Can we select this ware ?
                                        _gti.Tag = _ware_node
                                        _gti.Style = uiSTYLES_TRACKED_ITEM.Ware
                                        If _gti.Tip.Length Then _gti.ToolTip = New ToolTip
                                        mTrackedItems.Add(_gti)
                                End Select
                            Next
                        End If
                        dy += _rect.Height
                        ' Flipped outside the visibility test, so the stripe pattern does not
                        ' depend on which rows were drawn.
                        mNextItemIsOdd = Not mNextItemIsOdd
                    Next
                End If


                'Draw the secondary wares
                If (Not method.Item("secondary") Is Nothing) AndAlso Not method.Item("secondary").Nodes.Count = 0 Then

                    'Reset the height
                    _rect = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT, uiSIZE_GROUP_HEIGHT)

                    'Draw the header
                    mNextItemIsOdd = True
                    If Not RectangleF.Intersect(g.VisibleClipBounds, _rect).IsEmpty Then
                        _gtis = uiDraw_GroupItem(True, Languages.GetText("{1001,1612}:"), Nothing, g, _rect, uiF_BOLD, mBackColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                        For Each _gti In _gtis
                            Select Case _gti.Style
                                Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                                    If _gti.Tip.Length Then _gti.ToolTip = New ToolTip : mTrackedItems.Add(_gti)
                            End Select
                        Next
                    End If
                    dy += _rect.Height

                    'Draw all wares for method
                    _groupColumnQ.BackColor = mBackColor
                    ' The secondary block repeats the primary layout, key rules and negative
                    ' dark-red amounts, reading the "secondary" node instead.
                    _rect.X += uiSIZE_CELL_HEIGHT : _rect.Width -= uiSIZE_CELL_HEIGHT

                    'sort the wares
                    Dim _list As New SortedList(Of String, xml_node)
                    For Each _method As xml_node In method.Item("secondary").Nodes
                        Dim _key As String = _method.Item("ware")
                        Dim _name As String = Languages.GetText(Wares.Item(_key)("name"))
                        If uiSORT_METHOD = uiSortMethods.Name Then
                            _key = _name & "_" & _key
                        End If

                        _list.Add(_key, _method)
                    Next

                    'Draw all
                    For Each de As KeyValuePair(Of String, xml_node) In _list
                        Dim _node As xml_node = de.Value

                        'Draw the item
                        _rect.Y = dy
                        If Not RectangleF.Intersect(g.VisibleClipBounds, _rect).IsEmpty Then
                            'Determine the color first 
                            Dim _backColor As Color = mBackColor : If Not mNextItemIsOdd Then _backColor = mEvenBackColor

                            'Get the ware node
                            Dim _ware_node As xml_node = Wares.Item(_node.Item("ware"))

                            _groupColumnQ.Text = "-" & Format(_node.Item("amount"), "### ### ##0").Trim
                            _groupColumnQ.ForeColor = Color.DarkRed
                            _groupColumnQ.BackColor = _backColor
                            _groupColumns = {_groupColumnQ}
                            _gtis = uiDraw_GroupItem(True, Languages.GetText(_ware_node.Item("name")), _groupColumns, g, _rect, uiF_NORMAL, _backColor, ui_WareTransportColor(_ware_node.Item("transport")), False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                            For Each _gti In _gtis
                                Select Case _gti.Style
                                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                                        If _gti.Tip.Length Then _gti.ToolTip = New ToolTip : mTrackedItems.Add(_gti)
                                    Case uiSTYLES_TRACKED_ITEM.Text
                                        'Can we select this ware ?
                                        _gti.Tag = _ware_node
                                        _gti.Style = uiSTYLES_TRACKED_ITEM.Ware
                                        If _gti.Tip.Length Then _gti.ToolTip = New ToolTip
                                        mTrackedItems.Add(_gti)
                                End Select
                            Next
                        End If
                        dy += _rect.Height
                        mNextItemIsOdd = Not mNextItemIsOdd
                    Next
                End If

                'Draw the effects
                If (Not method.Item("effects") Is Nothing) AndAlso Not method.Item("effects").Nodes.Count = 0 Then

                    'Reset the height
                    _rect = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT, uiSIZE_GROUP_HEIGHT)

                    'Draw the header
                    mNextItemIsOdd = True
                    If Not RectangleF.Intersect(g.VisibleClipBounds, _rect).IsEmpty Then
                        _gtis = uiDraw_GroupItem(True, Languages.GetText("{1001,1320}:"), Nothing, g, _rect, uiF_BOLD, mBackColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                        For Each _gti In _gtis
                            Select Case _gti.Style
                                Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                                    If _gti.Tip.Length Then _gti.ToolTip = New ToolTip : mTrackedItems.Add(_gti)
                            End Select
                        Next
                    End If
                    dy += _rect.Height

                    'Draw all effects for method
                    _groupColumnQ.BackColor = mBackColor
                    ' Effect rows are indented one cell under their header like the ware rows, but
                    ' are not sorted: they keep their node order.
                    _rect.X += uiSIZE_CELL_HEIGHT : _rect.Width -= uiSIZE_CELL_HEIGHT

                    'Draw all effects
                    For Each _method As xml_node In method.Item("effects").Nodes

                        'Draw the item
                        _rect.Y = dy
                        If Not RectangleF.Intersect(g.VisibleClipBounds, _rect).IsEmpty Then
                            'Determine the color first 
                            Dim _backColor As Color = mBackColor : If Not mNextItemIsOdd Then _backColor = mEvenBackColor
                            ' The type text picks both the label and the sign. "work" and any
                            ' other type show a signed percentage, e.g. 0.25 becomes "+25%";
                            ' "sunlight" shows an unsigned "25%". Any type other than these two
                            ' keeps its raw type text as the label.
                            Dim _desc As String = _method.Item("type")
                            Select Case _desc
                                Case "work" : _desc = Languages.GetText("{1001,77}")
                                    _groupColumnQ.Text = Format(_method.Item("product"), "+##0%").Trim
                                Case "sunlight" : _desc = Languages.GetText("{1001,2412} \({1001,19}\)")
                                    _groupColumnQ.Text = Format(_method.Item("product"), "##0%").Trim
                                Case Else 'bonus
                                    _groupColumnQ.Text = Format(_method.Item("product"), "+##0%").Trim
                            End Select

                            ' Effect values are always green, whatever their sign.
                            _groupColumnQ.ForeColor = Color.Green
                            _groupColumnQ.BackColor = _backColor
                            _groupColumns = {_groupColumnQ}
                            If _desc = "work" Then _desc = Languages.GetText("{1001,77}")
                            _gtis = uiDraw_GroupItem(True, _desc, _groupColumns, g, _rect, uiF_NORMAL, _backColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                            For Each _gti In _gtis
                                Select Case _gti.Style
                                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                                        If _gti.Tip.Length Then _gti.ToolTip = New ToolTip : mTrackedItems.Add(_gti)
                                End Select
                            Next
                        End If
                        dy += _rect.Height
                        mNextItemIsOdd = Not mNextItemIsOdd
                    Next
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Lists the licences that restrict this ware, one row per faction and licence. Each row shows
    ''' the required relation in a right-aligned column. Nothing is drawn when GetWareLicences
    ''' returns Nothing or an empty collection.
    ''' </summary>
    Private Sub Paint_Restriction(g As Graphics, dx As Integer, ByRef dy As Integer, ware As xml_node)
        Dim _gtis As uiTRACKED_ITEM() = Nothing
        Dim _gti As uiTRACKED_ITEM = Nothing
        Dim _rect As Rectangle = Nothing
        Dim _licences As Collection = GetWareLicences(ware)
        If Not _licences Is Nothing AndAlso _licences.Count Then
            _rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)

            Dim _groupColumn As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim _gca As uiGROUP_COLUMN()
            Dim _key As String = "ware_restriction"
            Dim _state As Boolean = False
            ' As with prices, the initial state comes from mGroupsState, defaulting to expanded.
            If mGroupsState.Contains(_key) Then _state = mGroupsState(_key).state
            SetGroup(_key, _state, True)

            'Draw the groupd header
            If Not RectangleF.Intersect(g.VisibleClipBounds, _rect).IsEmpty Then
                _groupColumn.Text = Languages.GetText("{1001,2429}")
                _gca = {_groupColumn}
                _gtis = uiDraw_GroupCaption(True, Languages.GetText("{1001,62}"), _gca, mGroups(_key).Collapsed, g, _rect, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                For Each _gti In _gtis
                    Select Case _gti.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            _gti.Tag = mGroups(_key)
                            mTrackedItems.Add(_gti)
                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                            If _gti.Tip.Length Then _gti.ToolTip = New ToolTip : mTrackedItems.Add(_gti)
                    End Select
                Next
            End If
            dy += _rect.Height

            'Draw the group items
            If Not mGroups(_key).Collapsed Then

                _groupColumn.Format = uiSF_RIGHT
                _groupColumn.Font = uiF_BOLD
                _groupColumn.BackColor = mBackColor

                ' Rows are indented by one cell relative to the header rectangle, which is reused
                ' here.
                _rect.X += uiSIZE_CELL_HEIGHT : _rect.Width -= uiSIZE_CELL_HEIGHT

                'sort the licence
                Dim _list As New SortedList(Of String, xml_node)
                For Each _licence As xml_node In _licences
                    ' The base key is type plus faction, so each licence type per faction sorts
                    ' once; a repeated pair would make SortedList.Add throw. With text sorting,
                    ' the visible label is prefixed so rows sort as they read.
                    Dim _key2 As String = _licence.Item("type") & "_" & _licence.Item("faction")
                    If uiSORT_METHOD = uiSortMethods.Name Then
                        Dim _faction As xml_node = Factions.Item(_licence.Item("faction"))
                        _key2 = Languages.GetText(_faction.Item("shortname")) & " " & Languages.GetText(_licence.Item("name")) & "_" & _key2
                    End If
                    _list.Add(_key2, _licence)
                Next

                'Draw all licence 
                For Each de As KeyValuePair(Of String, xml_node) In _list
                    Dim _licence As xml_node = de.Value

                    'Determine the location
                    _rect.Y = dy

                    'Draw the item
                    If Not RectangleF.Intersect(g.VisibleClipBounds, _rect).IsEmpty Then

                        ' Factions.Item is called without a Contains check, so every licence's
                        ' faction id is expected to exist.
                        Dim _faction As xml_node = Factions.Item(_licence.Item("faction"))
                        ' Row colour comes from uiGetFactionColor, not from the raw RGB keys used
                        ' by the method and illegal sections.
                        Dim _forecolor As Color = uiGetFactionColor(_faction.Item("id"), True)
                        Dim _text As String = Languages.GetText(_faction.Item("shortname")) & " " & Languages.GetText(_licence.Item("name"))

                        ' The column shows the minimum relation converted to text by
                        ' ui_GetRelation.
                        _groupColumn.Text = ui_GetRelation(_licence.Item("minrelation"))
                        _gca = {_groupColumn}
                        _gtis = uiDraw_GroupItem(True, _text, _gca, g, _rect, uiF_NORMAL, mBackColor, _forecolor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                        For Each _gti In _gtis
                            Select Case _gti.Style
                                Case uiSTYLES_TRACKED_ITEM.GroupColumn
                                    If _gti.Tip.Length Then _gti.ToolTip = New ToolTip : mTrackedItems.Add(_gti)
                                Case uiSTYLES_TRACKED_ITEM.Text
                                    'Can we select this ware ?
                                    _gti.Tag = _licence
                                    ' The name item is restyled as Licence and tagged with the
                                    ' licence node, so the mouse code can tell it apart from a
                                    ' ware link.
                                    _gti.Style = uiSTYLES_TRACKED_ITEM.Licence
                                    If _gti.Tip.Length Then _gti.ToolTip = New ToolTip
                                    mTrackedItems.Add(_gti)
                            End Select
                        Next
                    End If
                    dy += _rect.Height
                Next
            End If
        End If
    End Sub


    ''' <summary>
    ''' Lists where the ware can be obtained, one shaded row per source with a type. The rows are
    ''' sorted by the localised type text.
    ''' </summary>
    Private Sub Paint_Sources(g As Graphics, dx As Integer, ByRef dy As Integer, ware As xml_node)
        If Not ware.Item("sources") Is Nothing AndAlso Not ware.Item("sources").Nodes.Count = 0 Then

            Dim _gtis As uiTRACKED_ITEM() = Nothing
            Dim _rect As Rectangle = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
            Dim _key As String = "ware_sources"
            ' Registered with Nothing as its state, like the description and illegal groups;
            ' mGroupsState is not consulted here.
            SetGroup(_key, Nothing, True)

            'Draw the Group header
            mNextItemIsOdd = True
            If Not RectangleF.Intersect(g.VisibleClipBounds, _rect).IsEmpty Then
                _gtis = uiDraw_GroupCaption(True, Languages.GetText("{1001,9615}"), Nothing, mGroups(_key).Collapsed, g, _rect, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                For Each _gti In _gtis
                    Select Case _gti.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            _gti.Tag = mGroups(_key)
                            mTrackedItems.Add(_gti)
                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                            If _gti.Tip.Length Then _gti.ToolTip = New ToolTip : mTrackedItems.Add(_gti)
                    End Select
                Next
            End If
            dy += _rect.Height

            'Draw the group items
            If Not mGroups(_key).Collapsed Then
                _rect.X += uiSIZE_CELL_HEIGHT : _rect.Width -= uiSIZE_CELL_HEIGHT

                'sort the sources
                Dim _list As New SortedList(Of String, xml_node)
                For Each _source As xml_node In ware.Item("sources").Nodes
                    ' Sources without a type are skipped. Two sources with the same localised type
                    ' would make SortedList.Add throw.
                    If Not _source.Item("type") Is Nothing Then
                        _list.Add(Languages.GetText(_source.Item("type")), _source)
                    End If
                Next

                'Draw all sources
                For Each de As KeyValuePair(Of String, xml_node) In _list
                    Dim _source As xml_node = de.Value

                    'Determine the location
                    _rect.Y = dy

                    'Draw the item
                    If Not RectangleF.Intersect(g.VisibleClipBounds, _rect).IsEmpty Then
                        Dim _backColor As Color = mBackColor : If Not mNextItemIsOdd Then _backColor = mEvenBackColor
                        _gtis = uiDraw_GroupItem(True, Languages.GetText(_source.Item("type")), Nothing, g, _rect, uiF_NORMAL, _backColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                        For Each _gti In _gtis
                            Select Case _gti.Style
                                Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                                    If _gti.Tip.Length Then _gti.ToolTip = New ToolTip : mTrackedItems.Add(_gti)
                            End Select
                        Next
                    End If
                    dy += _rect.Height
                    mNextItemIsOdd = Not mNextItemIsOdd
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws the "used by" tree from mProductList: subgroups through Paint_Products_Group and wares
    ''' through Paint_Products_Ware, both indented one cell.
    ''' </summary>
    Private Sub Paint_Products(g As Graphics, dx As Integer, ByRef dy As Integer)
        Dim _gtis As uiTRACKED_ITEM() = Nothing
        Dim _gti As uiTRACKED_ITEM = Nothing
        Dim _rect As Rectangle = Nothing

        'No product, so there is nothing to draw.
        If mProductList.Count = 0 Then Exit Sub

        ' Starting at False means the toggle before the first entry makes it odd, giving the first
        ' row the plain background.
        _rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT) : mNextItemIsOdd = False

        Dim _key As String = "products"
        ' Created once with Collapsed False and kept in mGroups, so this group starts expanded and
        ' keeps its state across wares.
        If Not mGroups.Contains(_key) Then mGroups.Add(New uiGROUP(_key, False, Nothing, Nothing), _key)

        'Draw the Group header
        If Not RectangleF.Intersect(g.VisibleClipBounds, _rect).IsEmpty Then
            _gtis = uiDraw_GroupCaption(True, Languages.GetText("{1001,2430}"), Nothing, mGroups(_key).Collapsed, g, _rect, uiF_BOLD, mGroupBackColor, mForeColor, False, False, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            For Each _gti In _gtis
                Select Case _gti.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        _gti.Tag = mGroups(_key)
                        mTrackedItems.Add(_gti)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        If _gti.Tip.Length Then _gti.ToolTip = New ToolTip : mTrackedItems.Add(_gti)
                End Select
            Next
        End If
        dy += _rect.Height


        'Draw the group
        If Not mGroups(_key).Collapsed Then
            For Each _obj In mProductList
                'inverse the next item 
                mNextItemIsOdd = Not mNextItemIsOdd

                If TypeOf _obj Is uiGROUP Then
                    Paint_Products_Group(g, dx + uiSIZE_CELL_HEIGHT, dy, _obj)
                    ' Reset after a subgroup so the next top-level ware again starts with the
                    ' plain background, whatever the subgroup drew.
                    mNextItemIsOdd = False
                ElseIf TypeOf _obj Is xml_node Then
                    Paint_Products_Ware(g, dx + uiSIZE_CELL_HEIGHT, dy, _obj)
                End If
            Next
        End If
    End Sub


    ''' <summary>
    ''' Draws a product subgroup caption with the result of WareInGroup in brackets, then its items
    ''' recursively one cell deeper. Each subgroup keeps its own Collapsed flag on the uiGROUP
    ''' object.
    ''' </summary>
    Private Sub Paint_Products_Group(g As Graphics, dx As Integer, ByRef dy As Integer, group As uiGROUP)
        ' Width 1 is enough for the visibility test, which depends on the vertical position; the
        ' real width is set only when the row is drawn.
        Dim _rect As Rectangle = uiGetRectangle(dx, dy, 1, uiSIZE_GROUP_HEIGHT)
        Dim _gtis As uiTRACKED_ITEM() = Nothing
        Dim _gti As uiTRACKED_ITEM = Nothing

        If Not RectangleF.Intersect(g.VisibleClipBounds, _rect).IsEmpty Then
            _rect.Width = g.VisibleClipBounds.Width - dx - 5
            Dim _text As String = Languages.GetText(group.Tag("name")) & " (" & WareInGroup(group, False) & ")"
            _gtis = uiDraw_GroupCaption(True, _text, Nothing, group.Collapsed, g, _rect, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            For Each _gti In _gtis
                Select Case _gti.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        ' The collapser is tagged with the uiGROUP object itself, so a toggle
                        ' changes the same object GetWareProducts placed in the list.
                        _gti.Tag = group
                        mTrackedItems.Add(_gti)
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        If _gti.Tip.Length Then _gti.ToolTip = New ToolTip : mTrackedItems.Add(_gti)
                End Select
            Next
        End If
        ' The caption height is added outside the visibility test, like every other row.
        dy += uiSIZE_GROUP_HEIGHT

        'Draw the group items
        If g Is Nothing Or (Not group.Collapsed And group.Items.Count <> 0) Then
            ' Alternation restarts inside each subgroup, so its first item is drawn on the plain
            ' background.
            mNextItemIsOdd = False
            For Each _obj In group.Items

                'inverse the next item 
                mNextItemIsOdd = Not mNextItemIsOdd

                If TypeOf _obj Is uiGROUP Then
                    Paint_Products_Group(g, dx + uiSIZE_CELL_HEIGHT, dy, _obj)
                    mNextItemIsOdd = False
                ElseIf TypeOf _obj Is xml_node Then
                    Paint_Products_Ware(g, dx + uiSIZE_CELL_HEIGHT, dy, _obj)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Draws one product ware row with its transport colour and alternating shading. The row is
    ''' marked selected when it is the ware this page shows.
    ''' </summary>
    Private Sub Paint_Products_Ware(g As Graphics, dx As Integer, ByRef dy As Integer, ware As xml_node)
        Dim _rect As Rectangle = uiGetRectangle(dx, dy, 1, uiSIZE_GROUP_HEIGHT)

        If Not RectangleF.Intersect(g.VisibleClipBounds, _rect).IsEmpty Then
            Dim _backColor As Color = mBackColor : If Not mNextItemIsOdd Then _backColor = mEvenBackColor
            _rect.Width = g.VisibleClipBounds.Width - dx - 5
            Dim _selected As Boolean = False
            ' The selection is matched by id, not by reference.
            If Not mWare Is Nothing AndAlso mWare.Item("id") = ware.Item("id") Then _selected = True

            Dim _ware_transport As xml_node = WaresDefaults("transports").Nodes(ware.Item("transport"))
            Dim _forecolor As Color = ui_WareTransportColor(ware.Item("transport"))
            Dim _gtis As uiTRACKED_ITEM() = uiDraw_GroupItem(True, Languages.GetText(ware.Item("name")), Nothing, g, _rect, uiF_NORMAL, _backColor, _forecolor, False, False, False, _selected, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
            For Each _gti In _gtis
                Select Case _gti.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        If _gti.Tip.Length Then _gti.ToolTip = New ToolTip : mTrackedItems.Add(_gti)
                    Case uiSTYLES_TRACKED_ITEM.Text
                        ' The row is tagged with its own node and styled Ware, so a click can act
                        ' on that product.
                        _gti.Tag = ware 'selected ware is ware
                        _gti.Style = uiSTYLES_TRACKED_ITEM.Ware
                        If _gti.Tip.Length Then _gti.ToolTip = New ToolTip
                        mTrackedItems.Add(_gti)
                End Select
            Next
        End If
        dy += _rect.Height
    End Sub


    ''' <summary>
    ''' Lists the factions that consider the ware illegal. GetWareIllegalFactions returns
    ''' space-separated faction ids; a Nothing result skips the section.
    ''' </summary>
    Private Sub Paint_Illegal(g As Graphics, dx As Integer, ByRef dy As Integer, ware As xml_node)
        Dim _gtis As uiTRACKED_ITEM() = Nothing
        Dim _gti As uiTRACKED_ITEM = Nothing
        Dim _rect As New Rectangle

        Dim _illegal As String = GetWareIllegalFactions(ware)
        If Not _illegal Is Nothing Then
            _rect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
            Dim _key As String = "illegal"
            SetGroup(_key, Nothing, True)
            'Draw the group
            If Not RectangleF.Intersect(g.VisibleClipBounds, _rect).IsEmpty Then
                _gtis = uiDraw_GroupCaption(True, Languages.GetText("{1001,2437}"), Nothing, mGroups(_key).Collapsed, g, _rect, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                ' As in the description group, the first returned item always takes the group tag,
                ' and the second is tracked only when it has a tip.
                _gtis(0).Tag = mGroups(_key)
                mTrackedItems.Add(_gtis(0))
                If _gtis(1).Tip.Length Then _gtis(1).ToolTip = New ToolTip : mTrackedItems.Add(_gtis(1))
            End If
            dy += _rect.Height

            'Draw the text
            If Not mGroups(_key).Collapsed Then
                _rect.X += uiSIZE_CELL_HEIGHT : _rect.Width -= uiSIZE_CELL_HEIGHT

                'Sort the Illegal faction by name 
                Dim _list As New SortedList(Of String, xml_node)

                'get all factions who consider the ware as illlegal
                Dim _ar As String() = _illegal.Split(" "c)

                ' Ids not found in Factions are skipped rather than drawn. Empty pieces from
                ' consecutive spaces are skipped too, unless an empty id is itself in Factions.
                For Each _id As String In _ar
                    If Factions.Contains(_id) Then
                        Dim _faction As xml_node = Factions.Item(_id)
                        Dim _key2 As String = Languages.GetText(_faction.Item("name"))
                        ' The key is the localised faction name with the short name in brackets
                        ' when there is one. It is also the displayed text, so two factions that
                        ' share the same label would make SortedList.Add throw.
                        If Not _faction.Item("shortname") Is Nothing Then _key2 += " (" & Languages.GetText(_faction.Item("shortname")) & ")"
                        If _key2 Is Nothing Then _key2 = _faction.Item("id")
                        _list.Add(_key2, _faction)
                    End If
                Next

                'Draw all section, items
                For Each de As KeyValuePair(Of String, xml_node) In _list
                    'Determine the location
                    _rect.Y = dy

                    'Draw the item
                    If Not RectangleF.Intersect(g.VisibleClipBounds, _rect).IsEmpty Then
                        Dim _text As String = de.Key
                        Dim _faction As xml_node = de.Value
                        ' The row colour comes straight from the faction's RGB keys, which must
                        ' each be 0–255 for Color.FromArgb.
                        Dim _color As Color = Color.FromArgb(_faction.Item("color.r"), _faction.Item("color.g"), _faction.Item("color.b"))
                        _gtis = uiDraw_GroupItem(True, _text, Nothing, g, _rect, uiF_NORMAL, mBackColor, _color, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                        For Each _gti In _gtis
                            ' Every returned item becomes a FactionLink tagged with the faction
                            ' node, not only the text item, so the whole row refers to that
                            ' faction.
                            _gti.Style = uiSTYLES_TRACKED_ITEM.FactionLink
                            _gti.Tag = _faction
                            If _gti.Tip.Length Then _gti.ToolTip = New ToolTip
                            mTrackedItems.Add(_gti)
                        Next
                    End If
                    dy += _rect.Height
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the product list for the same ware and repaints. Unlike the Ware setter, it keeps
    ''' the scroll position and the cached picture.
    ''' </summary>
    Public Sub Update()
        If mWare IsNot Nothing Then
            mProductList = GetWareProducts(mWare)
            Painting()
        End If
    End Sub
End Class
