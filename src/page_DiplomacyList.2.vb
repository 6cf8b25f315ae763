''' <summary>
''' Shows a scrollable, filterable diplomacy list drawn straight onto a panel: a player-influence
''' header, then groups whose rows are agents, actions or events taken from the `xml_node` tree held
''' in `mComplex`. `Update` and `Filtering` rebuild `mGroups` through `GetDiplomacyList`, passing
''' the filter mask and the saved per-group states, and then call `Painting`. `Painting` walks
''' `mGroups` top to bottom through the `Paint_` methods, which share a running `dy` passed ByRef
''' and the `mNextItemIsOdd` stripe flag. Each drawn row adds hit regions to `mTrackedItems` for
''' mouse handling, and the final `dy` feeds the scrollbar update.
''' </summary>
Class page_DiplomacyList : Inherits ui_Page_Template

    ' Root component (univers , economylog, .. ) 
    Private mComplex As xml_node = Nothing
    'filtro sulla stringa
    Private mFilterMask As String = Nothing

    Public Sub New(ByVal containerPanel As Panel, ByVal scrollBar As myVScrollBar, ByVal filterBox As TextBox)
        ' Colors default to black on white and are taken from the container when one is given;
        ' mouse and paint events are only wired when the container exists.
        Container = containerPanel
        Scroll = scrollBar
        Filter = filterBox

        mForeColor = Color.Black
        mBackColor = Color.White
        If Container IsNot Nothing Then
            mForeColor = Container.ForeColor
            mBackColor = Container.BackColor

            AddHandler Container.Paint, AddressOf Paint
            AddHandler Container.MouseMove, AddressOf MouseMove
            AddHandler Container.MouseLeave, AddressOf MouseLeave
            AddHandler Container.MouseWheel, AddressOf MouseWheel
            AddHandler Container.MouseClick, AddressOf MouseClick
        End If

        ' The scroll range starts at zero; `Painting` later passes the content height on to
        ' `UpdateScroll`.
        If Scroll IsNot Nothing Then
            scrollBar.Value = 0
            scrollBar.Maximum = 0
            scrollBar.Minimum = 0
            '
            AddHandler Scroll.ValueChanged, AddressOf Scrolling
            AddHandler Scroll.Scrolling, AddressOf Scrolling
        End If

        If Filter IsNot Nothing Then
            ' The text is cleared before the handler is attached, so construction does not trigger
            ' a filter pass.
            Filter.Text = ""
            AddHandler Filter.TextChanged, AddressOf FilterChanged
        End If

        ' `Filtering` iterates this collection, so it must exist before any filter text can
        ' change.
        mGroupsState = New Collection
        mEventEnabled = True
    End Sub

    Public Sub Update() ' call when xmlroot is changed
        ' Uses the current mask and group states, so a new tree keeps the active filter.
        mGroups = GetDiplomacyList(mComplex, mFilterMask, mGroupsState)
        Painting()
    End Sub

    Protected Overrides Sub Filtering(ByVal mask As String)
        ' An empty mask is treated like no mask, so clearing the box restores the saved group
        ' states.
        If mask.Length = 0 Then mask = Nothing
        'filtro x tipologia
        mFilterMask = mask
        If mask Is Nothing Then
            For Each g As GroupState In mGroupsState
                If g.RestoreToState IsNot Nothing Then
                    g.State = g.RestoreToState
                    g.RestoreToState = Nothing
                End If
            Next
        Else
            ' The original state is saved only once per filtering session. Example: typing "a"
            ' saves each group's state and sets it False; typing "ab" then finds `RestoreToState`
            ' already set and keeps the original instead of overwriting it with False.
            For Each o As GroupState In mGroupsState
                If o.RestoreToState Is Nothing Then o.RestoreToState = o.State
                o.State = False
            Next
        End If

        mGroups = GetDiplomacyList(mComplex, mFilterMask, mGroupsState)
        Painting()
    End Sub

    Public Property Complex As Object
        Get
            Return mComplex
        End Get
        Set(value As Object)
            ' A new tree clears the selection and re-enables scroll updates before rebuilding.
            mComplex = value
            mEventEnabled = True
            mSelectedItem = Nothing
            Update()
        End Set
    End Property

    Public Property SelectedItemId As String
        Get
            Return mSelectedItem
        End Get
        Set(value As String)
            mEventEnabled = True
            ' Repaints only when the id changes or nothing was selected, which avoids redrawing on
            ' repeated clicks of the same row.
            If mSelectedItem Is Nothing OrElse mSelectedItem <> value Then
                mSelectedItem = value

                Painting()
            End If
        End Set
    End Property

    '
    Protected Overrides Sub Painting()
        If Container Is Nothing Then Exit Sub

        ' Rows start at the top padding shifted up by the scroll offset. Rows above the view get
        ' negative y and fail the clip test, but they still advance `dy`, so later rows keep their
        ' true positions.
        Dim currScroll As Long = 0
        If Scroll IsNot Nothing Then currScroll = Scroll.Value
        Dim dy As Integer = Container.Padding.Top - currScroll
        Dim dx As Integer = Container.Padding.Left

        ' Every draw pass rebuilds the hit regions, because each `Paint_` method appends to
        ' `mTrackedItems`.
        InitTrackedItems()

        Dim BufferG As BufferedGraphics
        Dim g As Graphics
        Dim cg As Graphics = Nothing
        ' The frame is drawn into an off-screen buffer and copied in one step. If the graphics or
        ' the buffer cannot be created, nothing is drawn this time.
        Try
            cg = Container.CreateGraphics
            BufferG = BufferedGraphicsManager.Current.Allocate(cg, Container.DisplayRectangle)
            g = BufferG.Graphics
        Catch ex As Exception
            If cg IsNot Nothing Then cg.Dispose()
            Exit Sub
        End Try
        '
        Dim pn As New Pen(Color.LightGray, 1)
        'set backColor
        g.Clear(mBackColor)

        Paint_Player_Influence(g, dx, dy)

        'GRUPPI
        If mGroups IsNot Nothing Then
            ' Top-level entries are either groups or bare item nodes. Groups without a `Tag` are
            ' skipped entirely, rows included.
            For Each o In mGroups
                If TypeOf o Is uiGROUP Then
                    If CType(o, uiGROUP).Tag IsNot Nothing Then Paint_Group(g, dx, dy, CType(o, uiGROUP))
                ElseIf TypeOf o Is xml_node Then
                    Paint_Items(g, dx, dy, CType(o, xml_node), Nothing)
                End If
            Next
        End If

        Using rg As Graphics = Container.CreateGraphics
            BufferG.Render(rg)
        End Using

        pn.Dispose()
        g.Dispose()
        BufferG.Dispose()
        cg.Dispose()

        ' When this runs, `dy` is just past the last row, so together with the starting offset it
        ' gives the content extent to the scrollbar.
        If mEventEnabled Then UpdateScroll(currScroll, dy)
    End Sub

    Private Sub Paint_Player_Influence(g As Graphics, dx As Integer, ByRef dy As Integer)
        If mComplex Is Nothing Then Exit Sub
        ' The header is drawn only when the tree has a `universe.player.diplomacy` node; otherwise
        ' `dy` is left unchanged.
        Dim pl As xml_node = mComplex("universe.player.diplomacy")

        If pl IsNot Nothing Then
            Dim influence As Integer = pl("influence")
            Dim r As Rectangle = uiGetRectangle(dx, dy, 1, uiSIZE_GROUP_HEIGHT)
            ' The one-pixel-wide rectangle is only used for the visibility test. Visible rows are
            ' then widened to the panel width minus the indent and a 5-pixel right margin.
            If RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty = False Then
                r.Width = g.VisibleClipBounds.Width - dx - 5
                Dim txt As String = Languages.GetText("{1001,12847}")
                Dim data As String = GetInfluenceInfo(influence)
                data &= " (" & influence & ")"
                uiDraw_GroupItem(True, txt + ": " + data, Nothing, g, r, uiF_BOLD, mBackColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
            End If

            dy += uiSIZE_GROUP_HEIGHT
            ' Resets striping so the first row after the header always uses the base back color.
            mNextItemIsOdd = True
        End If
    End Sub


    Private Sub Paint_Group(g As Graphics, dx As Integer, ByRef dy As Integer, group As uiGROUP)
        Dim r As Rectangle = uiGetRectangle(dx, dy, 1, uiSIZE_GROUP_HEIGHT)

        Dim columns As uiGROUP_COLUMN() = Nothing
        ' Width of six cells plus 4 pixels. Example: with a cell height of 20 it is 124 pixels.
        ' The same width is used for the cost column in `Paint_Action`, so the header lines up
        ' with the values.
        Dim WidthColumn As Integer = uiSIZE_CELL_HEIGHT * 6 + 3 + 1
        Dim cl_num As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, WidthColumn, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

        'imposto stato GROUP 
        SetGroup(group.Tag.Name, group.Collapsed, False)
        Dim caption As String
        ' Only groups other than "agents" and "events" get a column header, which matches
        ' `Paint_Action`, the only row type that draws a column.
        Select Case group.Tag.Name
            Case "agents"
                caption = Languages.GetText("{1001,12817}") & " (" & group.Items.Count & ")"
                columns = Nothing
            Case "events"
                caption = Languages.GetText(group.tag("name")) & " (" & group.Items.Count & ")"
                columns = Nothing
            Case Else
                caption = Languages.GetText(group.tag("name")) & " (" & group.Items.Count & ")"
                cl_num.Text = Languages.GetText("{1001,12815}")
                columns = {cl_num}
        End Select

        If RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty = False Then
            r.Width = g.VisibleClipBounds.Width - dx - 5
            Dim trItems As uiTRACKED_ITEM() = uiDraw_GroupCaption(True, caption, columns, group.Collapsed, g, r, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

            ' The collapser carries the group as its `Tag` so a click can find which group to
            ' toggle. Text and column cells are tracked only when they have tip text to show.
            For Each itm In trItems
                Select Case itm.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        itm.Tag = group
                        mTrackedItems.Add(itm)
                    Case uiSTYLES_TRACKED_ITEM.Text
                        If itm.Tip.Length Then
                            itm.ToolTip = New ToolTip
                            mTrackedItems.Add(itm)
                        End If
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        If itm.Tip.Length Then
                            itm.ToolTip = New ToolTip
                            mTrackedItems.Add(itm)
                        End If
                End Select
            Next
        End If

        dy += uiSIZE_GROUP_HEIGHT
        mNextItemIsOdd = True

        ' Children are drawn only when the group is expanded and not empty. They are indented by
        ' one cell height, and nested groups recurse with that extra indent.
        If g Is Nothing Or (group.Collapsed = False And group.Items.Count <> 0) Then
            For Each o In group.Items
                If TypeOf o Is uiGROUP Then
                    Paint_Group(g, dx + uiSIZE_CELL_HEIGHT, dy, CType(o, uiGROUP))
                ElseIf TypeOf o Is xml_node Then
                    Paint_Items(g, dx + uiSIZE_CELL_HEIGHT, dy, CType(o, xml_node), group.Id)
                End If
            Next
        End If
        '
    End Sub

    '
    Private Sub Paint_Items(g As Graphics, dx As Integer, ByRef dy As Integer, item As xml_node, groupId As String)
        ' Item nodes with any other name draw nothing and do not advance `dy`.
        Select Case item.Name
            Case "component" 'agenti
                Paint_Agent(g, dx, dy, item, groupId)
            Case "action"
                Paint_Action(g, dx, dy, item, groupId)
            Case "event"
                Paint_Event(g, dx, dy, item, groupId)
        End Select

    End Sub

    Private Sub Paint_Action(g As Graphics, dx As Integer, ByRef dy As Integer, item As xml_node, groupId As String)
        Dim r As Rectangle = uiGetRectangle(dx, dy, 1, uiSIZE_GROUP_HEIGHT)

        Dim WidthColumn As Integer = uiSIZE_CELL_HEIGHT * 6 + 3 + 1
        Dim cl_num As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_RIGHT, mGroupBackColor, mForeColor, WidthColumn, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim columns As uiGROUP_COLUMN() = {cl_num}

        ' A row counts as selected when its id equals the stored selection id.
        Dim selected As Boolean = (Me.mSelectedItem = CStr(item("id")))

        Dim bc As Color = mBackColor

        ' The search target's position is recorded before the visibility test, so it is found even
        ' while it is scrolled out of view.
        If mItemForSearch IsNot Nothing AndAlso mItemForSearch.Id = item("id") Then
            mItemForSearch.Position = dy
            mItemForSearch.Founded = True
        End If

        If RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty = False Then
            bc = mBackColor
            ' Odd rows keep the base color and even rows use `mEvenBackColor`; the flag flips
            ' after every row, visible or not.
            If mNextItemIsOdd = False Then bc = mEvenBackColor

            r.Width = g.VisibleClipBounds.Width - dx - 5
            Dim txt As String = Languages.GetText(item("name"))
            Dim fc As Color = GetActionColor(item, mForeColor)

            cl_num.BackColor = bc
            cl_num.Text = ""
            ' The influence cost is shown through `GetInfluenceInfo` in the right-hand column.
            Dim v As Integer = item("cost.influence")
            cl_num.Text = GetInfluenceInfo(v)

            Dim trItems As uiTRACKED_ITEM() = uiDraw_GroupItem(True, txt, columns, g, r, uiF_NORMAL, bc, fc, False, False, False, selected, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

            For Each itm In trItems
                Select Case itm.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        If itm.Tip.Length Then
                            itm.ToolTip = New ToolTip
                            mTrackedItems.Add(itm)
                        End If
                    ' The text cell is re-styled as `Ware` and tagged with the item node, so
                    ' clicks and hovers resolve to this action.
                    Case uiSTYLES_TRACKED_ITEM.Text
                        itm.Selected = selected
                        itm.Tag = item
                        itm.Style = uiSTYLES_TRACKED_ITEM.Ware
                        If itm.Tip.Length Then itm.ToolTip = New ToolTip
                        mTrackedItems.Add(itm)
                End Select
            Next
        End If

        mNextItemIsOdd = Not mNextItemIsOdd
        dy += r.Height
    End Sub

    ''' <summary>
    ''' Same layout as an action row, but with no column.
    ''' </summary>
    Private Sub Paint_Event(g As Graphics, dx As Integer, ByRef dy As Integer, item As xml_node, groupId As String)
        Dim r As Rectangle = uiGetRectangle(dx, dy, 1, uiSIZE_GROUP_HEIGHT)

        Dim bc As Color = mBackColor
        Dim selected As Boolean = (Me.mSelectedItem = CStr(item("id")))

        If mItemForSearch IsNot Nothing AndAlso mItemForSearch.Id = item("id") Then
            mItemForSearch.Position = dy
            mItemForSearch.Founded = True
        End If

        If RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty = False Then
            If mNextItemIsOdd = False Then bc = mEvenBackColor

            r.Width = g.VisibleClipBounds.Width - dx - 5
            Dim txt As String = Languages.GetText(item("name"))
            Dim fc As Color = GetActionColor(item, mForeColor)

            Dim trItems As uiTRACKED_ITEM() = uiDraw_GroupItem(True, txt, Nothing, g, r, uiF_NORMAL, bc, fc, False, False, False, selected, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

            For Each itm In trItems
                Select Case itm.Style
                    Case uiSTYLES_TRACKED_ITEM.Text
                        itm.Selected = selected
                        itm.Tag = item
                        itm.Style = uiSTYLES_TRACKED_ITEM.Ware
                        If itm.Tip.Length Then itm.ToolTip = New ToolTip
                        mTrackedItems.Add(itm)
                End Select
            Next
        End If

        dy += r.Height
        mNextItemIsOdd = Not mNextItemIsOdd
    End Sub

    ''' <summary>
    ''' Each agent takes two stacked lines: the name with an icon, then its ship or a no-ship text.
    ''' A status label sits at the right of the first line.
    ''' </summary>
    Private Sub Paint_Agent(g As Graphics, dx As Integer, ByRef dy As Integer, item As xml_node, groupId As String)
        Dim r As Rectangle = uiGetRectangle(dx, dy, 1, uiSIZE_GROUP_HEIGHT)
        ' The status box is twelve cells wide and 3 pixels shorter than a row. It is anchored at
        ' the block's starting `dy`, so it stays on the agent's first line.
        Dim rStatus As Rectangle = uiGetRectangle(dx, dy, uiSIZE_CELL_HEIGHT * 12, uiSIZE_GROUP_HEIGHT - 3)
        Dim bc As Color = mBackColor

        ' The icon, rank, ship and status all come from the analyzer node, not from the component
        ' itself.
        Dim agent As xml_node = GetAgentAnalyzer(item, mComplex("universe"))
        Dim selected As Boolean = (Me.mSelectedItem = CStr(item("id")))

        If mItemForSearch IsNot Nothing AndAlso mItemForSearch.Id = item("id") Then
            mItemForSearch.Position = dy
            mItemForSearch.Founded = True
        End If

        If RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty = False Then
            If mNextItemIsOdd = False Then bc = mEvenBackColor

            r.Width = g.VisibleClipBounds.Width - dx - 5
            Dim txt As String = Languages.GetText(item("name"))

            Dim img As String = agent("icon")
            Dim condIcon As Object = New Object() {img, Color.Black}

            Dim trItems As uiTRACKED_ITEM() = uiDraw_GroupItem(True, txt, Nothing, g, r, uiF_BOLD, bc, mForeColor, False, False, False, selected, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, condIcon, Nothing, False)

            For Each itm In trItems
                Select Case itm.Style
                    Case uiSTYLES_TRACKED_ITEM.Text
                        rStatus.X = r.X + r.Width - rStatus.Width
                        ''
                        itm.Selected = selected
                        itm.Tag = item
                        ' The text hit area is narrowed by the status width so hovering over the
                        ' status does not count as hovering over the name.
                        itm.DrawRect.Width -= rStatus.Width
                        itm.Style = uiSTYLES_TRACKED_ITEM.Ware
                        'tooltip
                        If itm.Tip.Length Then itm.ToolTip = New ToolTip
                        mTrackedItems.Add(itm) '    
                    Case uiSTYLES_TRACKED_ITEM.SVGButton
                        ' The rank button is tracked only when a rank level exists; its tip shows
                        ' the rank name and the rank value.
                        If agent("rank_level") IsNot Nothing Then
                            itm.Tag = Nothing
                            itm.Tip = Languages.GetText(agent("rank_level.name")) & " (" & agent("rank") & ")"
                            itm.ToolTip = New ToolTip
                            mTrackedItems.Add(itm)
                        End If
                End Select
            Next
        End If
        'colore FONDO AGENTE
        mNextItemIsOdd = Not mNextItemIsOdd

        'nave assegnata - 2nd block
        dy += r.Height - 3
        '
        r.Y = dy
        If RectangleF.Intersect(g.VisibleClipBounds, r).IsEmpty = False Then
            If agent("ship") IsNot Nothing Then
                Dim ship As xml_node = agent("ship")
                ' The result is indexed as an array: element 0 is the text key for the ship name
                ' and element 4 is the icon.
                Dim nm As Object = GetShipNameParams(ship, True)
                Dim txt As String = Languages.GetText(nm(0)) & " (" & ship("code") & ")"
                Dim img As String = nm(4)
                Dim condIcon As Object = New Object() {img, mForeColor}

                Dim trItems As uiTRACKED_ITEM() = uiDraw_GroupItem(True, txt, Nothing, g, r, uiF_NORMAL, bc, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, condIcon, Nothing, True)
                For Each itm In trItems
                    Select Case itm.Style
                        Case uiSTYLES_TRACKED_ITEM.Text
                            ' Tagging the ship node lets a click on this line resolve to the ship
                            ' rather than the agent.
                            itm.Tag = ship
                            itm.Style = uiSTYLES_TRACKED_ITEM.Ware
                            'tooltip
                            If itm.Tip.Length Then
                                itm.ToolTip = New ToolTip
                                mTrackedItems.Add(itm) '    
                            End If
                    End Select
                Next
            Else
                Dim txt As String = Languages.GetText("{1001,12917}")
                uiDraw_GroupItem(True, txt, Nothing, g, r, uiF_NORMAL, bc, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
            End If
        End If

        dy += r.Height

        'status 
        If RectangleF.Intersect(g.VisibleClipBounds, rStatus).IsEmpty = False Then
            Dim status As String = ""
            Dim statusColor As Color = mForeColor
            ' A status outside these five cases leaves an empty label in the fore color.
            Select Case agent("status")
                Case AgentStatus.None
                    status = Languages.GetText("{1001,12908}")
                    statusColor = Color.Blue
                Case AgentStatus.Action
                    status = Languages.GetText("{1001,12909}")
                    statusColor = Color.Green
                Case AgentStatus.Events
                    status = Languages.GetText("{1001,12910}")
                    statusColor = Color.Green
                Case AgentStatus.Injure
                    status = Languages.GetText("{1001,12916}")
                    statusColor = Color.Orange
                Case AgentStatus.NoShip
                    status = Languages.GetText("{1001,12919}")
                    statusColor = Color.Red
            End Select

            ' Selected agents use the system highlight colors so the label matches the highlighted
            ' name row.
            If selected Then
                bc = SystemColors.Highlight
                statusColor = SystemColors.HighlightText
            End If

            ' The box shrinks to the measured text width plus 10 while its right edge stays fixed.
            ' Example: X=100, Width=240 and a measured width of 57.6 give Width=67 and X=273.
            Dim dim_st As SizeF = g.MeasureString(status, uiF_BOLD, rStatus.Width, uiSF_LEFT)
            rStatus.X = rStatus.X + rStatus.Width - (Fix(dim_st.Width) + 10)
            rStatus.Width = Fix(dim_st.Width) + 10

            uiDRAW_Text(status, g, rStatus, statusColor, bc, uiF_BOLD, uiSF_RIGHT, False, False)
        End If
        '    
    End Sub
End Class
