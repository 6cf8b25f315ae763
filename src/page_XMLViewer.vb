''' <summary>
''' Draws an xml_node tree on a panel as indented, syntax-coloured markup, with one row for each
''' opening tag, text child and closing tag, and keeps the vertical and horizontal scroll bars in
''' step with it. Painting works out the scrolled origin, draws into an off-screen buffer through
''' the recursive Paint_Node, and then sizes the scroll ranges from the widest visible row and the
''' final row position. Paint_Node gets each tag's coloured pieces from GetNodeString and records
''' collapsers and clickable names and values as tracked items for the inherited mouse handling.
''' Collapse state lives in mGroups, keyed by each node's dotted path, and is cleared whenever Item
''' is replaced.
''' </summary>
Public Class page_XMLViewer
    Inherits ui_Page_Template
    Public Sub New(ByVal containerPanel As Panel, ByVal vertical_scroll As myVScrollBar, ByVal horizontal_scroll As HScrollBar, ByVal inputBox As TextBox)
        Container = containerPanel
        Scroll = vertical_scroll
        mHScroll = horizontal_scroll
        mForeColor = Color.Black
        mBackColor = Color.White
        If Not Container Is Nothing Then
            mForeColor = Container.ForeColor
            mBackColor = Container.BackColor
            ' Route the panel's paint and mouse events to the base page's handlers, so drawing and
            ' hit-testing of tracked items happen on this panel; MouseUp is overridden below.
            AddHandler Container.Paint, AddressOf Paint
            AddHandler Container.MouseMove, AddressOf MouseMove
            AddHandler Container.MouseLeave, AddressOf MouseLeave
            AddHandler Container.MouseWheel, AddressOf MouseWheel
            AddHandler Container.MouseClick, AddressOf MouseClick
            AddHandler Container.MouseDoubleClick, AddressOf MouseDoubleClick
            AddHandler Container.MouseDown, AddressOf MouseDown
            AddHandler Container.MouseUp, AddressOf MouseUp
        End If
        If Not Scroll Is Nothing Then
            With Scroll
                ' Start with an empty range; Painting sets the real range once the content has
                ' been measured.
                .Value = 0
                .Maximum = 0
                .Minimum = 0
            End With
            ' Both a value change and live dragging repaint through Scrolling.
            AddHandler Scroll.ValueChanged, AddressOf Scrolling
            AddHandler Scroll.Scrolling, AddressOf Scrolling
        End If
        If Not mHScroll Is Nothing Then
            With mHScroll
                .Value = 0
                .Maximum = 0
                .Minimum = 0
            End With
        End If
        mGroupsState = New Collection
        mGroups = New Collection
        mEventEnabled = True
    End Sub
    Public Property Item As xml_node
        Get
            Return mItem
        End Get
        Set(ByVal value As xml_node)
            mItem = value
            ' A new tree drops all collapse state, so groups are rebuilt as expanded on the next
            ' paint.
            mGroups.Clear() : mGroupsState.Clear()
            Me.Painting()
        End Set
    End Property
    Private mItem As xml_node
    Private colorNodeText As Color = Color.Blue
    Private colorAttributeName As Color = Color.Red
    Private colorAttributeValue As Color = Color.SlateBlue
    ''' <summary>
    ''' Widest visible row measured during the current paint, in pixels from the content origin; it
    ''' feeds the horizontal scroll range.
    ''' </summary>
    Private mMaxDX As Integer = 0
    Private WithEvents mHScroll As HScrollBar
    Protected Overrides Sub Painting()
        If Container Is Nothing Then Return
        Dim scrollDY As Long = 0
        If Not Scroll Is Nothing Then scrollDY = Scroll.Value
        ' Content origin is the padding minus the scroll offsets, so scrolling moves rows up and
        ' left, possibly to negative coordinates that Paint_Node then skips drawing.
        Dim dy As Integer = Container.Padding.Top - scrollDY
        Dim dx As Integer = Container.Padding.Left - mHScroll.Value
        InitTrackedItems()
        Dim bufferedGraphics As BufferedGraphics
        Dim g As Graphics
        Dim containerGraphics As Graphics = Nothing
        Try
            containerGraphics = Container.CreateGraphics
            ' Draw off-screen and render once; if the surface cannot be created the paint is
            ' abandoned without touching the scroll bars.
            bufferedGraphics = BufferedGraphicsManager.Current.Allocate(containerGraphics, Container.DisplayRectangle)
            g = bufferedGraphics.Graphics
        Catch ex As Exception
            If containerGraphics IsNot Nothing Then containerGraphics.Dispose()
            Return
        End Try
        Dim p As Pen = New Pen(Color.LightGray, 1)
        'Clear
        mMaxDX = 0
        g.Clear(mBackColor)
        'Draw
        If mItem IsNot Nothing Then
            ' dy is passed by reference and comes back as the y just below the last row, which
            ' UpdateScroll uses together with the starting offset.
            Paint_Node(g, dx, dy, Me.Item)
        End If
        bufferedGraphics.Render(containerGraphics)
        Dim w As Integer = g.VisibleClipBounds.Width
        p.Dispose() : g.Dispose() : bufferedGraphics.Dispose() : containerGraphics.Dispose()
        ' Horizontal range is how far the widest row overflows the visible width, plus one cell of
        ' margin; e.g. rows up to 900 px in a 600 px view with 4 px padding and 20 px cells give
        ' 900 - 600 + 4 + 20 = 324.
        Dim MaxDX = mMaxDX - w + Container.Padding.Left + uiSIZE_CELL_HEIGHT
        ' Skipped while the horizontal bar itself triggers the repaint (see HScroll_Scroll),
        ' because mMaxDX is not collected then.
        If mEventEnabled = True Then
            If MaxDX >= 0 Then
                mHScroll.Maximum = MaxDX
            Else
                mHScroll.Maximum = 0
            End If
            UpdateScroll(scrollDY, dy)
        End If
    End Sub
    ''' <summary>
    ''' Draws one node and, when it is expanded, its subtree, moving dy down one cell height per
    ''' row; tabs is the indent in pixels, which grows by 12 per level, and parent is the dotted
    ''' path of the enclosing node.
    ''' </summary>
    Private Sub Paint_Node(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal node As xml_node, Optional ByVal parent As String = Nothing, Optional tabs As Integer = 0)
        Dim rect As Rectangle
        Dim textRect As RectangleF
        Dim tracked As uiTRACKED_ITEM
        Dim name As String = node.Name
        Dim group As uiGROUP = Nothing
        Dim collapsed As Boolean = False
        Dim brush As SolidBrush = New SolidBrush(mForeColor)
        Dim x As Single = dx + tabs
        Dim dx_txt As Single
        Dim p As Pen = New Pen(Color.Black, 1)
        Dim drawText As Boolean = True
        Dim drawRect As Boolean = False
        Dim isVisible As Boolean = False
        Dim node_dx As Integer = 0
        ' A row counts as on screen when any part of its cell overlaps the view vertically; only
        ' such rows add to mMaxDX.
        If dy + uiSIZE_CELL_HEIGHT > 0 And dy < g.VisibleClipBounds.Height Then isVisible = True 'Check if the next painted node is visible
        ' Macro nodes are keyed by their name attribute instead of the tag, so different macros
        ' keep separate collapse state.
        If name = "macro" Then name = node.Item("name")
        ' The full dotted path is the group key, so siblings with the same path share one collapse
        ' state.
        If parent IsNot Nothing Then name = parent & "." & name

        If node.Nodes.Count <> 0 Then
            ' Reuse the stored collapsed flag so collapse state survives repaints and scrolling.
            If mGroups.Contains(name) Then collapsed = mGroups(name).Collapsed
            SetGroup(name, collapsed, True)
            group = mGroups(name)

            'COLLAPSER
            rect = uiGetRectangle(dx, dy, 12, uiSIZE_CELL_HEIGHT)
            If RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty = False Then
                ' The collapser is drawn and registered only when visible; its tracked item
                ' carries the group so a click can toggle it.
                tracked = uiDRAW_Collapser(True, collapsed, g, rect, mBackColor)
                tracked.BackColor = mBackColor : tracked.Tag = group
                mTrackedItems.Add(tracked)
            End If

        End If

        x = dx + uiSIZE_CELL_HEIGHT + tabs
        node_dx = uiSIZE_CELL_HEIGHT + tabs
        Dim node_str As Collection = GetNodeString(node)
        For Each textPart As nodeText In node_str
            ' A leading space marks a gap: 5 px is added first, and a part that is only a space
            ' then draws nothing.
            If Left(textPart.Text, 1) = " " Then
                x += 5 : node_dx += 5
            End If
            If textPart.Text = "" Or textPart.Text = " " Then Continue For
            dx_txt = g.MeasureString(textPart.Text.Trim, textPart.Font).Width
            textRect = New RectangleF(x, dy, dx_txt, uiSIZE_CELL_HEIGHT)
            rect = uiGetRectangle(x, dy, dx_txt + 1, uiSIZE_CELL_HEIGHT)
            ' Text outside the view is measured and stepped over, but it is not drawn and not made
            ' clickable.
            If RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty = False And drawText = True Then
                brush.Color = textPart.Color : g.DrawString(textPart.Text.Trim, textPart.Font, brush, textRect, uiSF_CENTER)


                If textPart.Clickable Then
                    tracked = New uiTRACKED_ITEM
                    tracked.TrackRect = uiGetRectangle(x, dy, dx_txt + 1, uiSIZE_CELL_HEIGHT)
                    tracked.Tag = textPart.Text.Trim : tracked.ForeColor = textPart.Color
                    ' Parts that contain braces get a tooltip whose text is looked up through
                    ' Languages.GetText.
                    If textPart.Text.Contains("{") And textPart.Text.Contains("}") Then tracked.Tip = Languages.GetText(textPart.Text.Trim) : tracked.ToolTip = New ToolTip
                    tracked.Style = uiSTYLES_TRACKED_ITEM.ClipboardText
                    mTrackedItems.Add(tracked)
                End If


            End If
            If drawRect = True Then g.DrawRectangle(p, rect)
            ' Step by the box width less 4 so that consecutive parts sit tightly together; node_dx
            ' tracks the same advance measured from dx.
            x += rect.Width - 4
            node_dx += rect.Width - 4
        Next
        ' Extra 2 px of margin only for rows whose top lies inside the view.
        If dy >= 0 And dy <= g.VisibleClipBounds.Height Then node_dx += 2
        If isVisible = True And mEventEnabled = True Then
            If node_dx > mMaxDX Then mMaxDX = node_dx
        End If
        If drawRect = True Then
            p.Color = Color.Red
            rect = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT + tabs, dy, node_dx, uiSIZE_CELL_HEIGHT)
            g.DrawRectangle(p, rect)
        End If

        ' A collapsed parent shows a bold ellipsis after its tag in place of its children, and the
        ' width including the ellipsis counts toward mMaxDX.
        If node.Nodes.Count <> 0 And Not group Is Nothing Then
            If group.Collapsed = True Then
                'DRAW SIMPLE "...":
                dx_txt = g.MeasureString("...", uiF_BOLD).Width
                x += 5
                textRect = New RectangleF(x, dy, dx_txt, uiSIZE_CELL_HEIGHT)
                If RectangleF.Intersect(g.VisibleClipBounds, textRect).IsEmpty = False And drawText = True Then
                    brush.Color = Color.Black : g.DrawString("...", uiF_BOLD, brush, textRect, uiSF_CENTER)

                End If
                node_dx += 5 + dx_txt
                rect = uiGetRectangle(textRect.X, textRect.Y, textRect.Width, textRect.Height)
                If drawRect = True Then g.DrawRectangle(p, rect)
                x += rect.Width - 2
                If isVisible = True And mEventEnabled = True Then
                    If node_dx - 2 > mMaxDX Then mMaxDX = node_dx - 2
                End If
            End If
        End If


        ' Header row done; the next row starts one cell lower.
        dy += uiSIZE_CELL_HEIGHT

        ' group is always set when there are children, and AndAlso stops group from being read for
        ' leaf nodes.
        If node.Nodes.Count <> 0 AndAlso group.Collapsed = False Then

            For Each sother In node.Nodes
                If TypeOf sother Is xml_node Then
                    ' Children indent by 12 px and inherit this node's path; dy advances through
                    ' the shared reference.
                    Paint_Node(g, dx, dy, DirectCast(sother, xml_node), name, tabs + 12)
                Else
                    ' Children that are not nodes are shown as a self-closing tag around their
                    ' text, one row each, e.g. hello becomes <hello/>; they are not clickable and
                    ' do not affect mMaxDX.
                    Dim str As String = Replace("<%s/>", "%s", sother.ToString)

                    dx_txt = g.MeasureString(str.Trim, uiF_NORMAL).Width
                    textRect = New RectangleF(dx + uiSIZE_CELL_HEIGHT + tabs, dy, dx_txt, uiSIZE_CELL_HEIGHT)

                    If RectangleF.Intersect(g.VisibleClipBounds, textRect).IsEmpty = False And drawText = True Then
                        brush.Color = colorNodeText : g.DrawString(str.Trim, uiF_NORMAL, brush, textRect, uiSF_CENTER)

                    End If
                    dy += uiSIZE_CELL_HEIGHT
                End If
            Next
            ' The closing row uses the raw tag name, even for macros whose key came from their
            ' name attribute; collapsed nodes get no closing row.
            Dim sf As String = Replace("</%s>", "%s", node.Name)
            dx_txt = g.MeasureString(sf.Trim, uiF_NORMAL).Width
            textRect = New RectangleF(dx + uiSIZE_CELL_HEIGHT + tabs, dy, dx_txt, uiSIZE_CELL_HEIGHT)

            If RectangleF.Intersect(g.VisibleClipBounds, textRect).IsEmpty = False And drawText = True Then
                brush.Color = colorNodeText : g.DrawString(sf.Trim, uiF_NORMAL, brush, textRect, uiSF_CENTER)
            End If
            rect = uiGetRectangle(textRect.X, textRect.Y, textRect.Width, textRect.Height)
            If drawRect = True Then g.DrawRectangle(p, rect)
            dy = dy + uiSIZE_CELL_HEIGHT
        End If

        brush.Dispose() : p.Dispose()

    End Sub
    Public Sub Update()
        Painting()
    End Sub
    Protected Overrides Sub MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        If e.Button = MouseButtons.Right Then
            If Not mItem Is Nothing Then
                Dim mname As String = Nothing
                ' A right-click hands the whole displayed tree to NodeSave.
                NodeSave(mItem, Nothing, False, Nothing, mname, True)
            End If
        End If
    End Sub
    Private Class nodeText
        Public Text As String : Public Font As Font : Public Color As Color : Public Clickable As Boolean
        Public Sub New(ByVal txt As String, Optional ByVal fnt As Font = Nothing, Optional ByVal clr As Color = Nothing, Optional ByVal isClickable As Boolean = False)
            ' Defaults are black text in the main form's font.
            Me.Color = Drawing.Color.Black : Me.Font = Form_Main.Font
            Me.Text = txt : If Not fnt Is Nothing Then Me.Font = fnt
            ' An omitted Color argument arrives as Color.Empty, which keeps the black default.
            If Not clr.IsEmpty Then Me.Color = clr
            Me.Clickable = isClickable
        End Sub
    End Class
    ''' <summary>
    ''' Splits a node's opening tag into coloured pieces in drawing order; e.g. a node item with
    ''' attribute a=1 and children yields &lt;, item, space, a, =, quote, 1, quote, " &gt;". Tag
    ''' names and attribute names and values are clickable.
    ''' </summary>
    Public Function GetNodeString(ByVal node As xml_node) As Collection
        Dim coll As Collection = New Collection
        coll.Add(New nodeText("<", , colorNodeText))
        coll.Add(New nodeText(node.Name, , colorNodeText, True))
        If node.Attributes.Count <> 0 Then
            For Each att As xml_attribute In node.Attributes
                coll.Add(New nodeText(" "))
                coll.Add(New nodeText(att.Name, , colorAttributeName, True))
                coll.Add(New nodeText("=", , mForeColor))
                coll.Add(New nodeText(Chr(34), , colorNodeText))
                ' Plain values print as text, with a null value shown as NOTHING; a nested
                ' xml_node prints as its class and name items, any other Collection as COLLECTION,
                ' and a lookup that throws as OBJECT.
                If TypeOf att.Value IsNot xml_node And TypeOf att.Value IsNot Collection Then
                    If TypeOf att.Value Is String Then
                        coll.Add(New nodeText(att.Value, , colorAttributeValue, True))
                    ElseIf att.Value Is Nothing Then
                        coll.Add(New nodeText("NOTHING", , colorAttributeValue, True))
                    Else : coll.Add(New nodeText(att.Value.ToString, , colorAttributeValue, True))
                    End If
                Else
                    Try
                        Dim type As String = att.Value.GetType.Name
                        If type = "xml_node" Then
                            coll.Add(New nodeText(att.Value("class") & ":" & att.Value("name"), , colorAttributeValue, True))
                        Else
                            coll.Add(New nodeText(type.ToUpper, , colorAttributeValue, True))
                        End If
                    Catch ex As Exception
                        coll.Add(New nodeText("OBJECT", , colorAttributeValue, True))
                    End Try
                End If
                coll.Add(New nodeText(Chr(34), , colorNodeText))
            Next
        End If
        ' Leaf nodes close in place; the leading space before the terminator, added only after
        ' attributes, becomes a 5 px gap in Paint_Node.
        If node.Nodes.Count = 0 Then
            If node.Attributes.Count = 0 Then
                coll.Add(New nodeText("/>", , colorNodeText))
            Else : coll.Add(New nodeText(" />", , colorNodeText))
            End If
        Else
            If node.Attributes.Count = 0 Then
                coll.Add(New nodeText(">", , colorNodeText))
            Else : coll.Add(New nodeText(" >", , colorNodeText))
            End If

        End If
        Return coll
    End Function
    Public Sub HScroll_Scroll(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles mHScroll.Scroll
        ' Repaint with event work suppressed, so dragging the horizontal bar does not rewrite its
        ' own Maximum or the vertical scroll state.
        mEventEnabled = False
        Painting()
        mEventEnabled = True
    End Sub
End Class
