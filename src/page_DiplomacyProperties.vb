Option Explicit On

''' <summary>
''' Draws the details of one diplomacy node into a host panel. The node can be an agent
''' ("component"), an action or an event, and it is drawn as stacked rows and collapsible groups.
''' The vertical position dy is passed ByRef through every paint routine, so each section starts
''' where the previous one ended. Its final value is used to size the scroll bar. Rows outside the
''' clip bounds are not drawn, but dy still advances past them, so positions stay correct while the
''' panel is scrolled.
''' </summary>
Class page_DiplomacyProperties : Inherits ui_Page_Template

    ''' <summary>
    ''' The node being shown. Its Name picks the layout in Paint_Items. When it is Nothing, a paint
    ''' only clears the panel.
    ''' </summary>
    Private mDiplomacyItem As xml_node
    ''' <summary>
    ''' Data root. Its "universe" entry is passed to GetAgentAnalyzer and GetShipDiplomacyInfo, so
    ''' agent pages need it to be set. Assigning it through Complex clears mDiplomacyItem.
    ''' </summary>
    Private mComplex As xml_node = Nothing

#Region "New"

    ''' <summary>
    ''' Connects the page to a host panel and an optional scroll bar. Colours default to black on
    ''' white, and the panel's own colours replace them when a panel is given. Without a panel,
    ''' Painting exits at once and nothing is ever drawn.
    ''' </summary>
    Public Sub New(ByVal container As System.Windows.Forms.Panel, ByVal scroll As myVScrollBar)

        Container = container
        Scroll = scroll

        ' 20200603 "colors" ####################
        mForeColor = Drawing.Color.Black
        ' These defaults apply only when no panel is supplied.
        mBackColor = Drawing.Color.White
        '################################

        If Not (Container Is Nothing) Then
            ' The panel's colours win over the defaults, so the page uses the same colours as its
            ' host.
            mForeColor = Container.ForeColor
            mBackColor = Container.BackColor
            ' Repaint, hover, leave, wheel and click events of the panel now reach this page.
            ' Those handlers are inherited, because this class does not declare them.
            AddHandler Container.Paint, AddressOf Paint
            AddHandler Container.MouseMove, AddressOf MouseMove
            AddHandler Container.MouseLeave, AddressOf MouseLeave
            AddHandler Container.MouseWheel, AddressOf MouseWheel
            AddHandler Container.MouseClick, AddressOf MouseClick
        End If

        If Not (Scroll Is Nothing) Then
            ' The scroll range starts empty (0 to 0). Painting calls UpdateScroll once the content
            ' height is known.
            scroll.Value = 0
            scroll.Maximum = 0
            scroll.Minimum = 0
            ' The ValueChanged and Scrolling events both go to the same Scrolling routine.
            AddHandler Scroll.ValueChanged, AddressOf Scrolling
            AddHandler Scroll.Scrolling, AddressOf Scrolling
        End If

        ' New collections for this page. SetGroup fills mGroups by group id, and the paint
        ' routines then read each group's Collapsed flag from it.
        mGroupsState = New Collection
        mGroups = New Collection

        ' While this flag is True, every Painting call ends by updating the scroll range.
        mEventEnabled = True

    End Sub

#End Region

    ''' <summary>
    ''' Public repaint entry. It redraws the current node at the current scroll offset.
    ''' </summary>
    Public Sub Update()
        Painting()
    End Sub

#Region "Properties"

    ''' <summary>
    ''' Typed as Object so callers can pass any value. Setting it converts the value into the
    ''' xml_node field.
    ''' </summary>
    Public Property Complex As Object
        Get
            Return mComplex
        End Get
        Set(value As Object)
            ' A new data root makes the shown node stale. Events are enabled again, the node is
            ' cleared, and the panel is repainted blank.
            mComplex = value
            mEventEnabled = True
            mDiplomacyItem = Nothing
            Update()
        End Set
    End Property


    ''' <summary>
    ''' Assigning a node repaints at once. Its Name ("component", "action" or "event") decides the
    ''' layout. Any other name leaves the panel blank.
    ''' </summary>
    Public Property DiplomacyItem As Object
        Get
            Return mDiplomacyItem
        End Get
        Set(value As Object)
            mDiplomacyItem = value
            Painting()
        End Set
    End Property

#End Region

#Region "Paint"

    ''' <summary>
    ''' Draws the whole page into an off-screen buffer and copies it to the panel in one step. dy
    ''' starts at the top padding minus the scroll offset. For example, padding 4 with an offset of
    ''' 120 starts drawing at y = -116, and rows above the view fail the clip tests. When drawing
    ''' ends, dy is the bottom edge of the content.
    ''' </summary>
    Protected Overrides Sub Painting()
        ' There is nowhere to draw without a host panel.
        If Container Is Nothing Then Exit Sub

        Dim scroll_value As Long = 0
        ' Without a scroll bar the offset stays 0, so the content always starts at the top
        ' padding.
        If Not (Scroll Is Nothing) Then scroll_value = Scroll.Value

        Dim dy As Integer = CInt(Container.Padding.Top - scroll_value)
        Dim dx As Integer = Container.Padding.Left

        ' Called before drawing because every paint routine below appends to mTrackedItems.
        InitTrackedItems()

        Dim buffer As BufferedGraphics
        Dim g As Graphics
        Dim targetGraphics As Graphics = Nothing
        Try
            ' If buffer allocation throws, this paint is skipped silently and the scroll range
            ' keeps its previous value.
            targetGraphics = Container.CreateGraphics
            buffer = BufferedGraphicsManager.Current.Allocate(targetGraphics, Container.DisplayRectangle)
            g = buffer.Graphics
        Catch ex As Exception
            If Not (targetGraphics Is Nothing) Then targetGraphics.Dispose()
            Exit Sub
        End Try

        Dim pen As New Pen(Color.LightGray, 1)

        ' clear back
        g.Clear(mBackColor)

        ' -----------------------------------------------------------

        If Not (mDiplomacyItem Is Nothing) Then
            ' Paint_Items moves dy down past everything it draws.
            Paint_Items(g, dx, dy)
        End If

        ' -----------------------------------------------------------

        buffer.Render(targetGraphics)
        ' The frame has been rendered to the panel, so the drawing objects are released here.
        pen.Dispose()
        g.Dispose()
        buffer.Dispose()
        targetGraphics.Dispose()

        ' UpdateScroll receives the offset used for this paint and the bottom edge of the content.
        If mEventEnabled Then UpdateScroll(scroll_value, dy)
    End Sub


    ''' <summary>
    ''' Dispatches on the node's element name. Each branch draws from the current dy and moves it
    ''' down. Unknown names draw nothing and leave dy unchanged.
    ''' </summary>
    Public Sub Paint_Items(g As Graphics, dx As Integer, ByRef dy As Integer)
        If mDiplomacyItem Is Nothing Then Exit Sub
        Select Case mDiplomacyItem.Name
            Case "component"
                Paint_Agent(g, dx, dy, mDiplomacyItem)
                Exit Sub
            Case "action"
                Paint_Action(g, dx, dy, mDiplomacyItem)
                Exit Sub
            Case "event"
                Paint_Event(g, dx, dy, mDiplomacyItem)
                Exit Sub
        End Select
    End Sub
#End Region

#Region "Paint Agent"

    ''' <summary>
    ''' Draws an agent. First comes a header row with name, icon and id. Then come the groups
    ''' "agent_info" (rank, negotiation and espionage levels), "agent_ship" (only when the agent has
    ''' a ship) and "agent_actions" (archived, then active entries). Computed values come from
    ''' GetAgentAnalyzer, using mComplex("universe"). Raw values such as name, id and experience
    ''' counters are read from the agent node itself.
    ''' </summary>
    Public Sub Paint_Agent(g As Graphics, dx As Integer, ByRef dy As Integer, agent As xml_node)
        If agent Is Nothing Then Exit Sub

        Dim tracked_items As uiTRACKED_ITEM() = Nothing

        ' Placeholder rectangle. It is replaced by the full-width header rectangle below.
        Dim rectItem As Rectangle = uiGetRectangle(dx, dy, 1, uiSIZE_GROUP_HEIGHT)
        Dim etColor As Color = mBackColor

        Dim agent_analyzer As xml_node = GetAgentAnalyzer(agent, mComplex("universe"))

        ' Two reusable column templates: caption_f is green, left-aligned and one and a half cells
        ' wide; caption_l is right-aligned and one cell wide. Later rows overwrite their text,
        ' colours, format and width in place, so each row must set every property it relies on.
        Dim caption_f As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_LEFT, mBackColor, Color.Green, CInt(uiSIZE_CELL_WIDTH * 1.5), uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim caption_l As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_RIGHT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim caption_cols As uiGROUP_COLUMN() = Nothing

        ' The header is one cell high and spans the visible width minus a 5-pixel margin.
        rectItem = uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), uiSIZE_CELL_HEIGHT)
        If Not RectangleF.Intersect(g.VisibleClipBounds, rectItem).IsEmpty Then
            Dim etitle As String = agent("name")
            ' The header icon is taken from the analyzer, drawn in the page's foreground colour.
            Dim icons As Object = New Object() {agent_analyzer("icon"), mForeColor, Nothing}

            caption_f.Text = agent("id")
            caption_cols = {caption_f}
            ' The draw call returns the row's pieces as tracked items. The title text is kept only
            ' when it has a tooltip. The id column is always kept, changed to a ClipboardText item
            ' and tagged with the agent id.
            tracked_items = uiDraw_GroupItem(True, etitle, caption_cols, g, rectItem, uiF_BOLD, mBackColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, icons, Nothing, True)
            For Each ti As uiTRACKED_ITEM In tracked_items
                Select Case ti.Style
                    Case uiSTYLES_TRACKED_ITEM.Text
                        If ti.Tip.Length <> 0 Then
                            ti.ToolTip = New ToolTip
                            mTrackedItems.Add(ti)
                        End If
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        If ti.Tip.Length <> 0 Then ti.ToolTip = New ToolTip
                        ti.Tag = agent("id")
                        ti.Style = uiSTYLES_TRACKED_ITEM.ClipboardText
                        mTrackedItems.Add(ti)
                End Select
            Next
        End If

        ' The header advances dy by a group height, although its rectangle is only a cell high.
        dy += uiSIZE_GROUP_HEIGHT
        rectItem.Y = dy

        Dim group_Id As String = ""

        ' ----------------------------------------------------------------------------------------
        group_Id = "agent_info"
        ' Makes sure mGroups holds an entry for this id before its Collapsed flag is read below.
        SetGroup(group_Id, Nothing, True)
        If Not RectangleF.Intersect(g.VisibleClipBounds, rectItem).IsEmpty Then
            ' The caption is drawn with the current collapsed state. SetTrackedItems tags the
            ' collapser item with this group's object.
            tracked_items = uiDraw_GroupCaption(True, Languages.GetText("{1001,12818}"), Nothing, CBool(mGroups(group_Id).Collapsed), g, rectItem, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            SetTrackedItems(tracked_items, group_Id)
        End If

        dy += uiSIZE_GROUP_HEIGHT
        ' Striping restarts in each group. The first row uses mBackColor, and later rows alternate
        ' with mEvenBackColor.
        mNextItemIsOdd = False

        ' In a collapsed group, the rows are neither drawn nor counted in dy.
        If Not mGroups(group_Id).Collapsed Then

            ' Child rows are indented by one cell height and shortened by the same amount. The
            ' change is undone after the loop so the next group starts at the left edge.
            rectItem.X += uiSIZE_CELL_HEIGHT
            rectItem.Width -= uiSIZE_CELL_HEIGHT

            caption_f.ForeColor = mForeColor
            caption_f.BackColor = mBackColor
            caption_f.Format = uiSF_LEFT
            caption_f.Text = ""
            caption_cols = {caption_f}

            ' Three fixed rows: 0 is rank, 1 is negotiation, 2 is espionage. Each row shows the
            ' level's text followed by the number in brackets. For example, negotiation experience
            ' 250 gives the level text followed by " (250)".
            For nnn = 0 To 2
                rectItem.Y = dy

                Dim itemColor As Color = mBackColor
                If mNextItemIsOdd Then itemColor = mEvenBackColor

                If RectangleF.Intersect(g.VisibleClipBounds, rectItem).IsEmpty = False Then
                    caption_f.BackColor = itemColor

                    Dim title As String = Nothing
                    Dim itr As Integer = 0

                    Select Case nnn
                        Case 0
                            ' The rank row takes its number from the analyzer. The two skill rows
                            ' take theirs from the agent's own experience counters.
                            Dim x As xml_node = agent_analyzer("rank_level")
                            title = Languages.GetText("{1001,12819}")
                            If x IsNot Nothing Then caption_f.Text = Languages.GetText(CStr(x("name"))) & " (" & agent_analyzer("rank") & ")"

                        Case 1
                            Dim x As xml_node = agent_analyzer("negotiation_level")
                            title = Languages.GetText("{1001,12820}")
                            ' itr is an Integer, so the experience value is converted from the
                            ' node when it is assigned.
                            itr = agent("diplomacy_exp_negotiation")
                            caption_f.Text = Languages.GetText(CStr(x("name"))) & " (" & itr & ")"

                        Case 2
                            Dim x As xml_node = agent_analyzer("espionage_level")
                            title = Languages.GetText("{1001,12821}")
                            itr = agent("diplomacy_exp_espionage")
                            caption_f.Text = Languages.GetText(CStr(x("name"))) & " (" & itr & ")"
                    End Select

                    tracked_items = uiDraw_GroupItem(True, title, caption_cols, g, rectItem, uiF_NORMAL, itemColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                    SetTrackedItems(tracked_items, group_Id)
                End If

                ' dy advances even for rows outside the clip, so the rows below keep their
                ' positions.
                dy += uiSIZE_GROUP_HEIGHT
                mNextItemIsOdd = Not mNextItemIsOdd
            Next

            ' Undoes the child indent before the ship group is laid out.
            rectItem.X -= uiSIZE_CELL_HEIGHT
            rectItem.Width += uiSIZE_CELL_HEIGHT

        End If

        ' ------------------------------------------------------------------
        ' agent ship 
        ' ------------------------------------------------------------------
        If Not (agent_analyzer("ship") Is Nothing) Then

            ' The ship group appears only when the analyzer found a ship for the agent.
            group_Id = "agent_ship"
            SetGroup(group_Id, Nothing, True)
            rectItem.Y = dy
            Dim ship As xml_node = agent_analyzer("ship")
            If Not RectangleF.Intersect(g.VisibleClipBounds, rectItem).IsEmpty Then
                caption_l.BackColor = mGroupBackColor
                caption_l.ForeColor = mForeColor
                caption_l.Format = uiSF_CENTER
                caption_l.Text = Languages.GetText("{1001,1618}")
                ' The ship caption has a centred column heading two thirds of a cell wide.
                caption_l.Width = CInt(uiSIZE_CELL_WIDTH / 1.5)

                caption_cols = {caption_l}
                Dim title As String = Languages.GetText("{1001,12918}")
                tracked_items = uiDraw_GroupCaption(True, title, caption_cols, CBool(mGroups(group_Id).Collapsed), g, rectItem, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                SetTrackedItems(tracked_items, group_Id)
            End If

            dy += uiSIZE_GROUP_HEIGHT
            mNextItemIsOdd = False

            If Not mGroups(group_Id).Collapsed Then

                rectItem.X += uiSIZE_CELL_HEIGHT
                rectItem.Width -= uiSIZE_CELL_HEIGHT

                caption_f.BackColor = mBackColor
                caption_f.Format = uiSF_LEFT
                caption_f.Text = ""

                ' From here on, caption_l is the right-aligned bonus column of the prestige, speed
                ' and firepower rows.
                caption_l.Format = uiSF_RIGHT

                ' GetShipDiplomacyInfo returns the ship's name, code, model, icon and the
                ' prestige, speed and firepower blocks, each with a bonus, plus the cap
                ' maxdurationreduction.
                Dim shipDiplomacy As xml_node = GetShipDiplomacyInfo(ship, mComplex("universe"), mForeColor)
                ' icons holds the ship icon and colour. Only row 0 uses it; every later row sets
                ' it to Nothing.
                Dim icons As Object() = {shipDiplomacy("icon"), mForeColor}

                ' Adds up the bonus of each of rows 2 to 4 as that row is drawn. Row 5 shows the
                ' sum, limited by the cap.
                Dim prestigeBonus As Single = 0

                ' Six rows: 0 name and code with the icon, 1 model, 2 prestige, 3 speed, 4
                ' firepower, 5 total duration reduction against its cap.
                For n = 0 To 5
                    rectItem.Y = dy

                    Dim itemColor As Color = mBackColor
                    If mNextItemIsOdd Then itemColor = mEvenBackColor

                    If n = 2 Then
                        caption_l.Width = CInt(uiSIZE_CELL_WIDTH / 1.5)
                        ' Makes room for the bonus column: the value column shrinks by
                        ' that column's width plus a 2-pixel gap.
                        caption_f.Width -= (caption_l.Width + 2)
                        caption_cols = {caption_f, caption_l}
                    End If

                    If RectangleF.Intersect(g.VisibleClipBounds, rectItem).IsEmpty = False Then
                        caption_f.BackColor = itemColor
                        caption_l.BackColor = itemColor

                        Dim title As String = Nothing

                        Select Case n
                            Case 0
                                ' Row 0 draws only the title and icon, with no value columns.
                                title = shipDiplomacy("name") & " (" & shipDiplomacy("code") & ")"
                                caption_cols = Nothing

                            Case 1
                                title = Languages.GetText("{1001,94}")
                                caption_f.Text = shipDiplomacy("model")
                                caption_cols = {caption_f}
                                icons = Nothing

                            Case 2
                                Dim p As xml_node = shipDiplomacy("prestige")
                                ' Bonuses are fractions. The "##0%" format multiplies them by 100,
                                ' so 0.15 prints as "15%".
                                prestigeBonus += p("bonus")

                                title = Languages.GetText("{1001,12920}")
                                caption_f.Text = p("level") & " (" & p("prestige") & ")"
                                caption_l.Text = Format(p("bonus"), "##0%")
                                icons = Nothing

                            Case 3
                                Dim p As xml_node = shipDiplomacy("speed")
                                prestigeBonus += p("bonus")

                                title = Languages.GetText("{1001,8053}")
                                ' The speed value is shown with digit groups separated by spaces,
                                ' followed by its unit text.
                                caption_f.Text = Format(p("speed"), "### ### ###") & " " & Languages.GetText("{1001,113}")
                                caption_l.Text = Format(p("bonus"), "##0%")
                                icons = Nothing

                            Case 4
                                Dim p As xml_node = shipDiplomacy("firepower")
                                prestigeBonus += p("bonus")

                                title = Languages.GetText("{1001,9093}")
                                caption_f.Text = Format(p("dps"), "### ### ###") & " " & Languages.GetText("{1001,118}")
                                caption_l.Text = Format(p("bonus"), "##0%")
                                icons = Nothing

                            Case 5
                                ' The cap is read from the ship info as a fraction, like the
                                ' bonuses.
                                Dim maxReduction As Single = shipDiplomacy("maxdurationreduction")
                                ' Worked case: bonuses 0.10 + 0.05 + 0.20 make 0.35. With a cap of
                                ' 0.25, the right column shows "25%" and the left shows the cap.
                                If prestigeBonus > maxReduction Then prestigeBonus = maxReduction

                                title = Languages.GetText("{1001,24}:")
                                caption_f.Text = Languages.GetText("{1001,19}: ") & Format(maxReduction, "##0%")
                                caption_l.Text = Format(prestigeBonus, "##0%")
                                icons = Nothing
                        End Select

                        ' Only row 0 is drawn with an icon, because every later case set icons to
                        ' Nothing.
                        tracked_items = uiDraw_GroupItem(True, title, caption_cols, g, rectItem, uiF_NORMAL, itemColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, icons, Nothing, True)

                        SetTrackedItems(tracked_items, group_Id)
                    End If

                    dy += uiSIZE_GROUP_HEIGHT
                    mNextItemIsOdd = Not mNextItemIsOdd
                Next

                rectItem.X -= uiSIZE_CELL_HEIGHT
                rectItem.Width += uiSIZE_CELL_HEIGHT

            End If

        End If

        ' ------------------------------------------------------------------
        ' agent active and archived actions and events
        ' ------------------------------------------------------------------

        If Not (agent_analyzer("actions") Is Nothing) Or
           Not (agent_analyzer("events") Is Nothing) Then

            ' The group header is drawn only when the actions node has entries under "active" or
            ' "archive".
            Dim agentActions As xml_node = agent_analyzer("actions")
            Dim agentEvents As xml_node = agent_analyzer("events")

            If agentActions("active").Nodes.Count > 0 Or agentActions("archive").Nodes.Count > 0 Then

                group_Id = "agent_actions"
                SetGroup(group_Id, Nothing, True)
                rectItem.Y = dy

                If Not RectangleF.Intersect(g.VisibleClipBounds, rectItem).IsEmpty Then
                    caption_l.BackColor = mGroupBackColor
                    caption_l.ForeColor = mForeColor
                    caption_l.Format = uiSF_CENTER
                    ' The right-hand caption heads the status column that each entry row fills
                    ' below.
                    caption_l.Text = Languages.GetText("{1001,12904}")
                    caption_l.Width = CInt(uiSIZE_CELL_WIDTH / 1.5)

                    caption_cols = {caption_l}
                    Dim title As String = Languages.GetText("{1001,5700}")
                    tracked_items = uiDraw_GroupCaption(True, title, caption_cols, CBool(mGroups(group_Id).Collapsed), g, rectItem, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                    SetTrackedItems(tracked_items, group_Id)
                End If

                dy += uiSIZE_GROUP_HEIGHT
                mNextItemIsOdd = False

                ' Archived and active entries share one group, and events inside those lists
                ' appear in it too.
                If Not mGroups(group_Id).Collapsed Then

                    rectItem.X += uiSIZE_CELL_HEIGHT
                    rectItem.Width -= uiSIZE_CELL_HEIGHT

                    Dim agnt_action As xml_node = Nothing
                    caption_cols = {caption_l}
                    ' Pass 1 draws the archive and pass 2 the active list, so finished entries
                    ' appear above running ones. An empty list is skipped.
                    For nat = 1 To 2
                        Select Case nat
                            Case 1
                                agnt_action = agentActions("archive")
                                If agnt_action.Nodes.Count = 0 Then Continue For
                            Case 2
                                agnt_action = agentActions("active")
                                If agnt_action.Nodes.Count = 0 Then Continue For
                        End Select

                        For Each xn As xml_node In agnt_action.Nodes

                            Dim actionEvent As xml_node = Nothing
                            ' Each entry refers by id to a definition in the shared Diplomacy
                            ' tables. If the class is unknown or the definition is missing, the
                            ' entry is skipped and dy does not move.
                            Select Case xn("class")
                                Case "diplomacy_action"
                                    If Diplomacy("actions").Nodes.Contains(xn("action")) Then
                                        actionEvent = Diplomacy("actions").Nodes(xn("action"))
                                    End If
                                Case "diplomacy_event"
                                    If Diplomacy("events").Nodes.Contains(xn("event")) Then
                                        actionEvent = Diplomacy("events").Nodes(xn("event"))
                                        ' Event rows get one more cell of indent, so they sit nested
                                        ' under the preceding action. The entry removes that
                                        ' indent again at its end.
                                        rectItem.X += uiSIZE_CELL_HEIGHT
                                        rectItem.Width -= uiSIZE_CELL_HEIGHT
                                    End If
                            End Select
                            If actionEvent Is Nothing Then Continue For

                            rectItem.Y = dy

                            Dim itemColor As Color = mBackColor
                            If mNextItemIsOdd Then itemColor = mEvenBackColor

                            If RectangleF.Intersect(g.VisibleClipBounds, rectItem).IsEmpty = False Then

                                ' The row title is the text of the definition's name, not of the
                                ' entry itself.
                                Dim action_text As String = Languages.GetText(CStr(actionEvent("name")))
                                ' conclusion is Nothing while the entry has no result yet. Such an
                                ' entry keeps the default status text.
                                Dim conclusion As String = xn("conclusion")
                                ' GetActionColor picks the title colour from the entry.
                                ' Paint_Action uses the same rule for its header.
                                Dim foreColor As Color = GetActionColor(xn, mForeColor)

                                caption_l.ForeColor = mForeColor
                                ' Default status text in bold, in the foreground colour. It stays
                                ' unless the conclusion is "success" or "failed".
                                caption_l.Text = Languages.GetText("{1039,5}")
                                caption_l.BackColor = itemColor
                                caption_l.Format = uiSF_RIGHT
                                caption_l.Font = uiF_BOLD
                                caption_cols = {caption_l}

                                Dim isActive As Boolean = True

                                If Not conclusion Is Nothing Then
                                    ' "success" turns the status green. It marks an action's row
                                    ' inactive, while an event's row stays active. "failed" turns
                                    ' the status orange and keeps the row active. Any other value
                                    ' keeps the default text.
                                    Select Case conclusion
                                        Case "success"
                                            caption_l.Text = Languages.GetText("{1037,2008}")
                                            caption_l.ForeColor = Color.Green
                                            isActive = CBool(xn("class") = "diplomacy_event")
                                        Case "failed"
                                            caption_l.Text = Languages.GetText("{1037,2007}")
                                            caption_l.ForeColor = Color.Orange
                                            isActive = True
                                    End Select
                                End If

                                tracked_items = uiDraw_GroupItem(True, action_text, caption_cols, g, rectItem, uiF_BOLD, itemColor, foreColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, isActive)
                                SetTrackedItems(tracked_items, group_Id)

                                ' Only successful actions get two sub-rows showing the negotiation
                                ' and espionage experience recorded on the entry.
                                If (conclusion = "success") And CBool(Not (xn("class") = "diplomacy_event")) Then
                                    caption_l.Font = uiF_NORMAL
                                    caption_l.ForeColor = mForeColor
                                    caption_cols = {caption_l}

                                    ' Each sub-row starts 3 pixels less than a row height below
                                    ' the previous one. If the row height were 20, the sub-rows
                                    ' would start 17 and 34 pixels below the action row.
                                    dy += rectItem.Height - 3
                                    rectItem.Y = dy

                                    If Not RectangleF.Intersect(g.VisibleClipBounds, rectItem).IsEmpty Then
                                        action_text = Languages.GetText("{1001,12820}")
                                        ' CInt rounds the stored value, so a fractional experience
                                        ' prints as a whole number.
                                        caption_l.Text = CStr(CInt(xn("agent.negotiation")))
                                        uiDraw_GroupItem(True, action_text, caption_cols, g, rectItem, uiF_NORMAL, itemColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, False)
                                    End If

                                    dy += rectItem.Height - 3
                                    rectItem.Y = dy

                                    If Not RectangleF.Intersect(g.VisibleClipBounds, rectItem).IsEmpty Then
                                        action_text = Languages.GetText("{1001,12821}")
                                        caption_l.Text = CStr(CInt(xn("agent.espionage")))
                                        uiDraw_GroupItem(True, action_text, caption_cols, g, rectItem, uiF_NORMAL, itemColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                                    End If

                                End If
                            End If

                            If CBool(xn("class") = "diplomacy_event") Then
                                ' Removes the extra event indent added when the entry was
                                ' classified.
                                rectItem.X -= uiSIZE_CELL_HEIGHT
                                rectItem.Width += uiSIZE_CELL_HEIGHT
                            End If


                            ' Every listed entry advances one group height. Successful actions
                            ' have already added their sub-rows above this.
                            dy += uiSIZE_GROUP_HEIGHT
                            mNextItemIsOdd = Not mNextItemIsOdd

                        Next
                    Next

                    ' Undoes the group indent after both lists are drawn.
                    rectItem.X -= uiSIZE_CELL_HEIGHT
                    rectItem.Width += uiSIZE_CELL_HEIGHT

                End If
            End If
        End If

    End Sub
#End Region

#Region "Paint Action"

    ''' <summary>
    ''' Draws an action definition. It shows a header with name and id, and an optional uniqueness
    ''' notice. Then come the collapsible groups "description", "agent_risk" (success chance, risk,
    ''' required experience, risk text), "action_reward" and "action_cost" (influence, money, one
    ''' ware, wares matched by tags). Shadows hides any inherited member of the same name.
    ''' </summary>
    Public Shadows Sub Paint_Action(g As Graphics, dx As Integer, ByRef dy As Integer, action As xml_node)
        If action Is Nothing Then Exit Sub

        Dim tracked_items As uiTRACKED_ITEM() = Nothing
        Dim rectItem As Rectangle = uiGetRectangle(dx, dy, 1, uiSIZE_GROUP_HEIGHT)
        Dim etColor As Color = mBackColor

        Dim caption_f As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_LEFT, mBackColor, Color.Green, CInt(uiSIZE_CELL_WIDTH * 1.5), uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim caption_l As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_RIGHT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim caption_cols As uiGROUP_COLUMN() = Nothing

        Dim group_Id As String = Nothing
        Dim isActive As Boolean = True

        rectItem = uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), uiSIZE_CELL_HEIGHT)
        If Not RectangleF.Intersect(g.VisibleClipBounds, rectItem).IsEmpty Then
            Dim actionTitle As String = Languages.GetText(CStr(action("name")))
            ' The header title is coloured by the same GetActionColor rule used for an agent's
            ' entries.
            Dim foreColor As Color = GetActionColor(action, mForeColor)

            caption_f.Text = action("id")
            caption_cols = {caption_f}
            ' The header's tracked items are handled as in Paint_Agent: the id column becomes a
            ' ClipboardText item tagged with the action id.
            tracked_items = uiDraw_GroupItem(True, actionTitle, caption_cols, g, rectItem, uiF_BOLD, mBackColor, foreColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
            For Each ti As uiTRACKED_ITEM In tracked_items
                Select Case ti.Style
                    Case uiSTYLES_TRACKED_ITEM.Text
                        If ti.Tip.Length <> 0 Then
                            ti.ToolTip = New ToolTip
                            mTrackedItems.Add(ti)
                        End If
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        If ti.Tip.Length <> 0 Then ti.ToolTip = New ToolTip
                        ti.Tag = action("id")
                        ti.Style = uiSTYLES_TRACKED_ITEM.ClipboardText
                        mTrackedItems.Add(ti)
                End Select
            Next
        End If

        ' dy moves past the header even when it was not visible.
        dy += uiSIZE_GROUP_HEIGHT

        ' 20200918 ********************
        If CBool(action("unique")) Then
            ' Notice line for a unique action, indented one cell and drawn orange-red. The ElseIf
            ' branch shows the faction-exclusive notice only for actions that are not unique, so
            ' at most one notice appears.
            rectItem = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, CInt(g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT), uiSIZE_GROUP_HEIGHT)
            If Not RectangleF.Intersect(g.VisibleClipBounds, rectItem).IsEmpty Then
                tracked_items = uiDraw_GroupItem(True, Languages.GetText("{1001,12912}"), Nothing, g, rectItem, uiF_NORMAL, etColor, Color.OrangeRed, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                ' No group id is passed, so SetTrackedItems drops any collapser item, and only
                ' tooltip text is kept.
                SetTrackedItems(tracked_items)
            End If
            dy += uiSIZE_GROUP_HEIGHT
        ElseIf CBool(action("params.param.isfactionexclusive")) Then
            rectItem = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, CInt(g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT), uiSIZE_GROUP_HEIGHT)
            If Not RectangleF.Intersect(g.VisibleClipBounds, rectItem).IsEmpty Then
                tracked_items = uiDraw_GroupItem(True, Languages.GetText("{1001,12913}"), Nothing, g, rectItem, uiF_NORMAL, etColor, Color.OrangeRed, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                SetTrackedItems(tracked_items)
            End If
            dy += uiSIZE_GROUP_HEIGHT
        End If


        Dim pen As New Pen(Color.LightGray, 1)

        ' ----------------------------------------------------------------------------------------
        Dim desc As String = Languages.GetText(CStr(action("description")))
        ' When the lookup gives Nothing, the whole description group, header included, is left
        ' out.
        If Not desc Is Nothing Then
            rectItem = uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), uiSIZE_GROUP_HEIGHT)
            group_Id = "description"
            isActive = True
            ' SetGroup's second argument is the group's existing Collapsed flag when the id is
            ' already known. Otherwise it is True here, and False for the other groups of this
            ' page.
            If mGroups.Contains(group_Id) Then isActive = CBool(mGroups(group_Id).Collapsed)
            SetGroup(group_Id, isActive, True)
            If Not RectangleF.Intersect(g.VisibleClipBounds, rectItem).IsEmpty Then
                tracked_items = uiDraw_GroupCaption(True, Languages.GetText("{1001,2404}"), Nothing, CBool(mGroups(group_Id).Collapsed), g, rectItem, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                SetTrackedItems(tracked_items, group_Id)
            End If

            ' dy moves past the group header whether or not the header was visible.
            dy += rectItem.Height
            If Not mGroups(group_Id).Collapsed Then
                ' ----------------------------------------

                Dim ti_desc As uiTRACKED_ITEM = Nothing

                ' Width of the indented text. MeasureString wraps to this width, and the box is
                ' the measured height plus 3 pixels, so every wrapped line fits.
                Dim itemWidth As Integer = CInt(g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT)

                Dim tsf As SizeF = g.MeasureString(desc, uiF_NORMAL, itemWidth, uiSF_LEFT)

                rectItem = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, itemWidth, CInt(Fix(tsf.Height) + 3))
                If Not RectangleF.Intersect(g.VisibleClipBounds, rectItem).IsEmpty Then
                    ti_desc = uiDRAW_Text(desc, g, rectItem, mForeColor, mBackColor, uiF_NORMAL, uiSF_LEFT, False, False)
                    ' The full description text is the clipboard content of this text item.
                    ti_desc.Tag = desc
                    ti_desc.Style = uiSTYLES_TRACKED_ITEM.ClipboardText

                    If ti_desc.Tip.Length <> 0 Then ti_desc.ToolTip = New ToolTip
                    mTrackedItems.Add(ti_desc)
                End If


                dy += rectItem.Height
                ' A light grey line one pixel below the text box closes the section. dy then moves
                ' 3 more pixels past it.
                g.DrawLine(pen, rectItem.X, rectItem.Y + rectItem.Height + 1, rectItem.X + rectItem.Width, rectItem.Y + rectItem.Height + 1)
                dy += 3

            End If
        End If

        ' ----------------------------------------------------------------------------------------
        caption_f.ForeColor = mForeColor
        ' From here, caption_f is a right-aligned value column in the normal foreground colour for
        ' all remaining rows.
        caption_f.Format = uiSF_RIGHT

        rectItem = uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), uiSIZE_GROUP_HEIGHT)
        group_Id = "agent_risk"
        isActive = False
        ' Same collapse-state handling as the description group, but a new risk group starts with
        ' False.
        If mGroups.Contains(group_Id) Then isActive = CBool(mGroups(group_Id).Collapsed)
        SetGroup(group_Id, isActive, True)
        If Not RectangleF.Intersect(g.VisibleClipBounds, rectItem).IsEmpty Then
            tracked_items = uiDraw_GroupCaption(True, Languages.GetText("{1001,2961}"), Nothing, CBool(mGroups(group_Id).Collapsed), g, rectItem, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            SetTrackedItems(tracked_items, group_Id)
        End If

        dy += rectItem.Height
        ' Striping here starts with the even colour, unlike the agent groups.
        mNextItemIsOdd = True

        If Not mGroups(group_Id).Collapsed Then

            ' Three rows: 1 success chance from "success.chance", 2 risk level from "agent.risk",
            ' 3 required experience, whose title depends on "agent.type".
            Dim title As String = Nothing
            caption_cols = {caption_f}

            ' 1 action success chance
            ' 2 agent risk
            ' 3 agent experience
            For n = 1 To 3
                ' Each row's rectangle is rebuilt at the current dy, indented one cell.
                rectItem = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, CInt(g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT), uiSIZE_GROUP_HEIGHT)

                Dim itemColor As Color = mBackColor
                If mNextItemIsOdd Then itemColor = mEvenBackColor
                caption_f.BackColor = itemColor

                If RectangleF.Intersect(g.VisibleClipBounds, rectItem).IsEmpty = False Then
                    caption_f.BackColor = itemColor

                    Select Case n
                        Case 1
                            title = Languages.GetText("{1001,12826}")
                            Dim chance As Integer = CInt(action("success.chance"))
                            ' GetSuccessChanceInfo turns the integer chance into the text shown in
                            ' the value column.
                            caption_f.Text = GetSuccessChanceInfo(chance)

                        Case 2
                            title = Languages.GetText("{1001,12827}")
                            Dim risk As String = CStr(action("agent.risk"))
                            caption_f.Text = GetAgentRiskInfo(risk)

                        Case 3
                            Dim exp As Integer = CInt(action("agent.experience"))
                            Select Case action("agent.type")
                                Case "negotiation"
                                    title = Languages.GetText("{1001,12914}")
                                Case "espionage"
                                    title = Languages.GetText("{1001,12915}")
                                Case Else
                                    ' Any agent type other than negotiation or espionage gets a
                                    ' placeholder title, and the row is still drawn.
                                    title = "**undefined**"
                            End Select
                            caption_f.Text = GetAgentExperienceInfo(exp)
                    End Select

                    tracked_items = uiDraw_GroupItem(True, title, caption_cols, g, rectItem, uiF_NORMAL, itemColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                    SetTrackedItems(tracked_items, group_Id)
                End If

                ' dy advances for every row, visible or not.
                dy += rectItem.Height
                mNextItemIsOdd = Not mNextItemIsOdd

            Next

            ' description of the risk
            Dim actDescription As String = GetAgentRiskDescription(CStr(action("agent.risk")))

            ' The risk description comes after the three rows. It is measured, wrapped and closed
            ' with a rule, like the description group.
            rectItem = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, CInt(g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT), uiSIZE_GROUP_HEIGHT)

            Dim BackColor As Color = mBackColor
            If mNextItemIsOdd Then BackColor = mEvenBackColor
            caption_f.BackColor = BackColor

            ' Measuring at the indented width gives the height of the wrapped text. The box is
            ' that height plus 3 pixels.
            Dim spfr As SizeF = g.MeasureString(actDescription, uiF_NORMAL, rectItem.Width, uiSF_LEFT)
            rectItem = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, rectItem.Width, CInt(Fix(spfr.Height) + 3))

            If Not RectangleF.Intersect(g.VisibleClipBounds, rectItem).IsEmpty Then
                uiDRAW_Text(actDescription, g, rectItem, mForeColor, mBackColor, uiF_NORMAL, uiSF_LEFT, False, False)
            End If
            dy += rectItem.Height

            ' A line under the risk text, then 3 pixels of space before the next group.
            g.DrawLine(pen, rectItem.X, rectItem.Y + rectItem.Height + 1, rectItem.X + rectItem.Width, rectItem.Y + rectItem.Height + 1)
            dy += 3

        End If

        ' ------------------------------------------------------------------

        rectItem = uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), uiSIZE_GROUP_HEIGHT)
        group_Id = "action_reward"
        isActive = False
        ' Same collapse-state handling as the risk group.
        If mGroups.Contains(group_Id) Then isActive = CBool(mGroups(group_Id).Collapsed)
        SetGroup(group_Id, isActive, True)
        If Not RectangleF.Intersect(g.VisibleClipBounds, rectItem).IsEmpty Then
            tracked_items = uiDraw_GroupCaption(True, Languages.GetText("{1001,8807}"), Nothing, CBool(mGroups(group_Id).Collapsed), g, rectItem, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            SetTrackedItems(tracked_items, group_Id)
        End If

        dy += rectItem.Height
        If Not mGroups(group_Id).Collapsed Then

            ' The reward is free text only. It is wrapped and measured like the description.
            Dim reward As String = Languages.GetText(CStr(action("reward.text")))

            ' ---------------------------------------
            rectItem = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, CInt(g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT), uiSIZE_GROUP_HEIGHT)

            Dim itemColor As Color = mBackColor
            ' Striping continues from the state left by the risk rows.
            If mNextItemIsOdd Then itemColor = mEvenBackColor
            caption_f.BackColor = itemColor

            Dim spfr As SizeF = g.MeasureString(reward, uiF_NORMAL, rectItem.Width, uiSF_LEFT)
            rectItem = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, rectItem.Width, CInt(Fix(spfr.Height) + 3))

            If Not RectangleF.Intersect(g.VisibleClipBounds, rectItem).IsEmpty Then
                uiDRAW_Text(reward, g, rectItem, mForeColor, mBackColor, uiF_NORMAL, uiSF_LEFT, False, False)
            End If

            dy += rectItem.Height
            ' A line under the reward text, then 3 pixels of space.
            g.DrawLine(pen, rectItem.X, rectItem.Y + rectItem.Height + 1, rectItem.X + rectItem.Width, rectItem.Y + rectItem.Height + 1)
            dy += 3

        End If

        ' ------------------------------------------------------------------

        rectItem = uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), uiSIZE_GROUP_HEIGHT)
        group_Id = "action_cost"
        isActive = False
        ' Same collapse-state handling as the other groups.
        If mGroups.Contains(group_Id) Then isActive = CBool(mGroups(group_Id).Collapsed)
        SetGroup(group_Id, isActive, True)
        If Not RectangleF.Intersect(g.VisibleClipBounds, rectItem).IsEmpty Then
            tracked_items = uiDraw_GroupCaption(True, Languages.GetText("{1001,12828}"), Nothing, CBool(mGroups(group_Id).Collapsed), g, rectItem, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            SetTrackedItems(tracked_items, group_Id)
        End If

        dy += rectItem.Height
        If Not mGroups(group_Id).Collapsed Then
            caption_cols = {caption_f}

            ' cost.influence
            ' cost.money
            ' cost.wares

            Dim ctext As String = ""

            Dim int_cost As Integer = 0

            ' nextLine is passed as the last argument of the cost row draws. It becomes False only
            ' when more than one ware matches the tags.
            Dim nextLine As Boolean = True
            Dim tagWares As Collection = Nothing
            Dim itemColor As Color = mBackColor
            ' Four possible rows: 1 influence, 2 money, 3 a single ware from "cost.wares.ware", 4
            ' wares matched by "cost.wares.tags". Rows 3 and 4 are skipped with Continue For when
            ' their data is missing, so neither dy nor the stripe moves for them.
            For n = 1 To 4
                Select Case n
                    Case 1
                        int_cost = CInt(action("cost.influence"))
                        ctext = Languages.GetText("{1001,12815}")
                        ' GetInfluenceInfo turns the influence cost into display text. Event
                        ' options use the same helper.
                        caption_f.Text = GetInfluenceInfo(int_cost)

                    Case 2
                        int_cost = CInt(action("cost.money"))
                        ctext = Languages.GetText("{1001,2808}")
                        ' The trailing "0" in the format makes a zero cost print as "0" instead of
                        ' blank.
                        caption_f.Text = Format(int_cost, "### ### ### ##0") & " " & Languages.GetText("{1001,101}")

                    Case 3
                        Dim wareId As String = CStr(action("cost.wares.ware.ware"))

                        ' An action without a single-ware cost has no row 3.
                        If wareId Is Nothing Then Continue For

                        ctext = Languages.GetText("{1001,2811}")
                        ' Wares is looked up by ware id. The ware's name text is shown, with the
                        ' amount in front when one is given, for example "5 × " followed by the
                        ' name.
                        Dim ware As xml_node = Wares(wareId)

                        caption_f.Text = Languages.GetText(CStr(ware("name")))
                        If Not (action("cost.wares.ware.amount") Is Nothing) Then
                            caption_f.Text = action("cost.wares.ware.amount") & " × " & caption_f.Text
                        End If

                    Case 4
                        Dim tags As String = CStr(action("cost.wares.tags"))
                        If Not (tags Is Nothing) Then

                            ' GetWaresByTags returns the matching wares as a Collection. Only the
                            ' first match goes in this row; the rest are drawn after the loop.
                            tagWares = GetWaresByTags(tags)

                            ' no wares with specified tags
                            If tagWares.Count = 0 Then
                                ' An empty match counts as no tags. Clearing tagWares also skips
                                ' the extra rows after the loop.
                                tagWares = Nothing
                                Continue For
                            End If

                            ctext = Languages.GetText("{1001,12829}")
                            ' VB Collections are 1-based, so index 1 is the first match.
                            caption_f.Text = Languages.GetText(CStr(tagWares(1)))
                            If tagWares.Count > 1 Then nextLine = False
                        Else
                            Continue For
                        End If
                End Select

                rectItem.Y = dy

                itemColor = mBackColor
                If mNextItemIsOdd Then itemColor = mEvenBackColor
                caption_f.BackColor = itemColor

                ' The row rectangle is rebuilt at the current dy, indented one cell like the other
                ' child rows.
                rectItem = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, CInt(g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT), uiSIZE_GROUP_HEIGHT)

                If RectangleF.Intersect(g.VisibleClipBounds, rectItem).IsEmpty = False Then
                    tracked_items = uiDraw_GroupItem(True, ctext, caption_cols, g, rectItem, uiF_NORMAL, itemColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, nextLine)
                    SetTrackedItems(tracked_items, group_Id)
                End If

                ' Every row that got past the Continue For checks advances dy and flips the
                ' stripe, even when it is outside the clip.
                dy += uiSIZE_GROUP_HEIGHT
                mNextItemIsOdd = Not mNextItemIsOdd

            Next

            ' Tag matches from the second on are drawn as untitled rows, 3 pixels shorter,
            ' starting 3 pixels higher, in the tag row's colour. Three matches give two extra
            ' rows. dy first steps back 3 pixels, then moves by 2 × (group height − 3).
            If Not tagWares Is Nothing AndAlso tagWares.Count > 1 Then

                dy -= 3
                For n = 2 To tagWares.Count
                    rectItem = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, CInt(g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT), uiSIZE_GROUP_HEIGHT)

                    If RectangleF.Intersect(g.VisibleClipBounds, rectItem).IsEmpty = False Then
                        caption_f.Text = Languages.GetText(CStr(tagWares(n)))
                        tracked_items = uiDraw_GroupItem(True, "", caption_cols, g, rectItem, uiF_NORMAL, itemColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, nextLine)
                        SetTrackedItems(tracked_items, group_Id)
                    End If

                    dy += uiSIZE_GROUP_HEIGHT - 3

                Next
                ' A line under the last extra ware, then 3 pixels of space.
                g.DrawLine(pen, rectItem.X, dy + 1, rectItem.X + rectItem.Width, dy + 1)
                dy += 3

            End If

        End If

        ' The pen was used only for section lines. It is released once all groups are drawn.
        pen.Dispose()
    End Sub
#End Region

#Region "Paint Event"

    ''' <summary>
    ''' Draws an event. It shows a header with name and id, the optional description group, and then
    ''' one collapsible group per option. Each option group shows agent risk, influence cost, money
    ''' cost and any ware costs. Option ids are used directly as group ids in mGroups, so each
    ''' option keeps its own Collapsed flag across repaints.
    ''' </summary>
    Public Shadows Sub Paint_Event(g As Graphics, dx As Integer, ByRef dy As Integer, eventItem As xml_node)
        If eventItem Is Nothing Then Exit Sub

        Dim tracked_items As uiTRACKED_ITEM() = Nothing
        Dim rectItem As Rectangle = uiGetRectangle(dx, dy, 1, uiSIZE_GROUP_HEIGHT)
        Dim etColor As Color = mBackColor

        Dim caption_f As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_LEFT, mBackColor, Color.Green, CInt(uiSIZE_CELL_WIDTH * 1.5), uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim caption_l As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_RIGHT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim caption_cols As uiGROUP_COLUMN() = Nothing

        Dim group_Id As String = Nothing
        Dim isActive As Boolean = True

        Dim eventTitle As String = Nothing

        rectItem = uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), uiSIZE_CELL_HEIGHT)
        If Not RectangleF.Intersect(g.VisibleClipBounds, rectItem).IsEmpty Then
            ' eventTitle is reused below as the title of each option row.
            eventTitle = Languages.GetText(CStr(eventItem("name")))
            caption_f.Text = eventItem("id")
            caption_cols = {caption_f}
            tracked_items = uiDraw_GroupItem(True, eventTitle, caption_cols, g, rectItem, uiF_BOLD, mBackColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
            For Each ti As uiTRACKED_ITEM In tracked_items
                Select Case ti.Style
                    Case uiSTYLES_TRACKED_ITEM.Text
                        If ti.Tip.Length <> 0 Then
                            ti.ToolTip = New ToolTip
                            mTrackedItems.Add(ti)
                        End If
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        If ti.Tip.Length <> 0 Then ti.ToolTip = New ToolTip
                        ' The id column becomes a ClipboardText item tagged with the event id, as
                        ' in the other header rows.
                        ti.Tag = eventItem("id")
                        ti.Style = uiSTYLES_TRACKED_ITEM.ClipboardText
                        mTrackedItems.Add(ti)
                End Select
            Next
        End If

        dy += uiSIZE_GROUP_HEIGHT

        Dim pen As New Pen(Color.LightGray, 1)

        ' ----------------------------------------------------------------------------------------
        Dim desc As String = Languages.GetText(CStr(eventItem("description")))
        ' As for actions, a Nothing description leaves out the whole group.
        If Not desc Is Nothing Then
            rectItem = uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), uiSIZE_GROUP_HEIGHT)
            group_Id = "description"
            isActive = True
            If mGroups.Contains(group_Id) Then isActive = CBool(mGroups(group_Id).Collapsed)
            ' The description group uses the same id, "description", as on action pages, so both
            ' page types share its collapse state in mGroups.
            SetGroup(group_Id, isActive, True)
            If Not RectangleF.Intersect(g.VisibleClipBounds, rectItem).IsEmpty Then
                tracked_items = uiDraw_GroupCaption(True, Languages.GetText("{1001,2404}"), Nothing, CBool(mGroups(group_Id).Collapsed), g, rectItem, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                SetTrackedItems(tracked_items, group_Id)
            End If

            ' dy moves past the group header whether or not the header was visible.
            dy += rectItem.Height
            If Not mGroups(group_Id).Collapsed Then
                ' ----------------------------------------

                Dim ti_desc As uiTRACKED_ITEM = Nothing

                Dim itemWidth As Integer = CInt(g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT)

                Dim tsf As SizeF = g.MeasureString(desc, uiF_NORMAL, itemWidth, uiSF_LEFT)

                ' The box is the measured height of the wrapped text plus 3 pixels, indented one
                ' cell.
                rectItem = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, itemWidth, CInt(Fix(tsf.Height) + 3))
                If Not RectangleF.Intersect(g.VisibleClipBounds, rectItem).IsEmpty Then
                    ti_desc = uiDRAW_Text(desc, g, rectItem, mForeColor, mBackColor, uiF_NORMAL, uiSF_LEFT, False, False)
                    ' The full description is the clipboard content of this text item.
                    ti_desc.Tag = desc
                    ti_desc.Style = uiSTYLES_TRACKED_ITEM.ClipboardText

                    If ti_desc.Tip.Length <> 0 Then ti_desc.ToolTip = New ToolTip
                    mTrackedItems.Add(ti_desc)
                End If


                dy += rectItem.Height
                ' A line under the description, then 3 pixels of space.
                g.DrawLine(pen, rectItem.X, rectItem.Y + rectItem.Height + 1, rectItem.X + rectItem.Width, rectItem.Y + rectItem.Height + 1)
                dy += 3

            End If
        End If


        ' -----------------------------------------------------------------------------------

        If Not eventItem("options") Is Nothing Then

            ' One group per child of "options", in document order.
            For Each xn As xml_node In eventItem("options").Nodes

                rectItem = uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), uiSIZE_GROUP_HEIGHT)

                ' The option's id becomes the group id. Its caption is the text of the option's
                ' name.
                group_Id = xn("id")
                isActive = False
                If mGroups.Contains(group_Id) Then isActive = CBool(mGroups(group_Id).Collapsed)
                ' An option seen for the first time starts with False. After that, its stored
                ' Collapsed flag is passed back in.
                SetGroup(group_Id, isActive, True)
                If Not RectangleF.Intersect(g.VisibleClipBounds, rectItem).IsEmpty Then
                    tracked_items = uiDraw_GroupCaption(True, Languages.GetText(CStr(xn("name"))), Nothing, CBool(mGroups(group_Id).Collapsed), g, rectItem, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                    SetTrackedItems(tracked_items, group_Id)
                End If

                dy += rectItem.Height
                ' The rows below test Not mNextItemIsOdd. Starting at True gives the first row
                ' mBackColor, the second mEvenBackColor, and so on.
                mNextItemIsOdd = True

                ' In a collapsed option, none of its rows are drawn or counted in dy.
                If Not mGroups(group_Id).Collapsed Then
                    caption_f.ForeColor = mForeColor
                    caption_f.Format = uiSF_RIGHT
                    caption_cols = {caption_f}

                    ' agent risk
                    ' influence cost
                    ' money cost
                    ' wares cost
                    rectItem = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, CInt(g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT), uiSIZE_GROUP_HEIGHT)

                    ' Row 1: agent risk of this option, through the same GetAgentRiskInfo used for
                    ' actions.
                    If Not RectangleF.Intersect(g.VisibleClipBounds, rectItem).IsEmpty Then

                        Dim itemColor As Color = mBackColor
                        If Not mNextItemIsOdd Then itemColor = mEvenBackColor
                        eventTitle = Languages.GetText("{1001,12827}")
                        caption_f.Text = GetAgentRiskInfo(CStr(xn("agent.risk")))
                        caption_f.BackColor = itemColor

                        tracked_items = uiDraw_GroupItem(True, eventTitle, caption_cols, g, rectItem, uiF_NORMAL, itemColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                        SetTrackedItems(tracked_items, group_Id)
                    End If

                    ' dy and the stripe move for each fixed row, visible or not.
                    dy += rectItem.Height
                    mNextItemIsOdd = Not mNextItemIsOdd

                    rectItem = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, CInt(g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT), uiSIZE_GROUP_HEIGHT)
                    If Not RectangleF.Intersect(g.VisibleClipBounds, rectItem).IsEmpty Then

                        Dim itemColor As Color = mBackColor
                        If Not mNextItemIsOdd Then itemColor = mEvenBackColor

                        ' Row 2: influence cost of the option.
                        Dim influence As Integer = CInt(xn("cost.influence"))
                        eventTitle = Languages.GetText("{1001,12815}")
                        caption_f.Text = GetInfluenceInfo(influence)
                        caption_f.BackColor = itemColor

                        tracked_items = uiDraw_GroupItem(True, eventTitle, caption_cols, g, rectItem, uiF_NORMAL, itemColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                        SetTrackedItems(tracked_items, group_Id)
                    End If

                    dy += rectItem.Height
                    mNextItemIsOdd = Not mNextItemIsOdd

                    rectItem = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, CInt(g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT), uiSIZE_GROUP_HEIGHT)
                    If Not RectangleF.Intersect(g.VisibleClipBounds, rectItem).IsEmpty Then

                        Dim itemColor As Color = mBackColor
                        If Not mNextItemIsOdd Then itemColor = mEvenBackColor

                        ' Row 3: money cost, formatted like the action cost so that zero prints as
                        ' "0".
                        Dim money As Integer = CInt(xn("cost.money"))
                        eventTitle = Languages.GetText("{1001,2808}")
                        caption_f.Text = Format(money, "### ### ### ##0") & " " & Languages.GetText("{1001,101}")
                        caption_f.BackColor = itemColor

                        tracked_items = uiDraw_GroupItem(True, eventTitle, caption_cols, g, rectItem, uiF_NORMAL, itemColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                        SetTrackedItems(tracked_items, group_Id)
                    End If

                    dy += rectItem.Height
                    mNextItemIsOdd = Not mNextItemIsOdd

                    ' cost -- wares
                    If Not (xn("cost.wares") Is Nothing) AndAlso xn("cost.wares").Nodes.Count > 0 Then

                        ' The child nodes of "cost.wares" are the individual ware entries, read by
                        ' 1-based index below.
                        Dim costWares As Collection = xn("cost.wares").Nodes
                        Dim nextLine As Boolean = True

                        Dim itemColor As Color = mBackColor
                        If Not mNextItemIsOdd Then itemColor = mEvenBackColor
                        ' All ware rows of one option share one stripe colour, and the stripe flag
                        ' is not flipped for them.
                        caption_f.BackColor = itemColor

                        For n = 1 To costWares.Count

                            rectItem = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT, dy, CInt(g.VisibleClipBounds.Width - dx - 5 - uiSIZE_CELL_HEIGHT), uiSIZE_GROUP_HEIGHT)

                            ' nextLine is False for every ware except the last, and is passed as
                            ' the row's last draw argument.
                            If n < costWares.Count Then
                                nextLine = False
                            Else
                                nextLine = True
                            End If

                            If Not RectangleF.Intersect(g.VisibleClipBounds, rectItem).IsEmpty Then
                                Dim wareEx As xml_node = costWares(n)

                                eventTitle = ""
                                If n = 1 Then eventTitle = Languages.GetText("{1001,2811}")

                                ' Each cost entry holds a ware id, which is looked up in Wares to
                                ' get its name.
                                Dim ware As xml_node = Wares(wareEx("ware"))
                                caption_f.Text = Languages.GetText(CStr(ware("name")))
                                If Not (wareEx("amount") Is Nothing) Then
                                    ' The amount, when present, goes in front of the name, for
                                    ' example "3 × " followed by the ware name.
                                    caption_f.Text = wareEx("amount") & " × " & caption_f.Text
                                End If

                                tracked_items = uiDraw_GroupItem(True, eventTitle, caption_cols, g, rectItem, uiF_NORMAL, itemColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, nextLine)
                                SetTrackedItems(tracked_items, group_Id)

                            End If

                            ' Ware rows advance one cell height minus 3, and the last one adds the
                            ' 3 back. Two wares therefore move dy by 2 × cell height − 3.
                            dy += uiSIZE_CELL_HEIGHT - 3
                            If nextLine Then dy += 3
                        Next

                    End If

                End If
            Next
        End If

        ' Releases the pen used for the description line.
        pen.Dispose()

    End Sub
#End Region

#Region "Set tracked items"

    ''' <summary>
    ''' Sorts a draw call's tracked items into mTrackedItems. A collapser is kept only when a group
    ''' id is given, and it is tagged with that group's object. Text and column items are kept only
    ''' when they have a tooltip, and they then get a ToolTip instance. Items of any other style are
    ''' dropped.
    ''' </summary>
    Private Sub SetTrackedItems(trackedItems As uiTRACKED_ITEM(), Optional group_Id As String = Nothing)
        ' Nothing or an empty array adds nothing.
        If trackedItems Is Nothing Then Exit Sub
        If trackedItems.Length = 0 Then Exit Sub

        For Each ti As uiTRACKED_ITEM In trackedItems
            Select Case ti.Style
                Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                    ' A collapser without a group would have nothing to toggle, so it is not
                    ' tracked.
                    If group_Id Is Nothing OrElse group_Id.Length = 0 Then
                        Continue For
                    End If

                    ' mGroups(group_Id) must already exist. Every caller ensures this by calling
                    ' SetGroup before drawing the caption.
                    ti.Tag = mGroups(group_Id)
                    mTrackedItems.Add(ti)

                Case uiSTYLES_TRACKED_ITEM.Text, uiSTYLES_TRACKED_ITEM.GroupColumn
                    ' Text and column items without a tooltip need no hover handling, so they are
                    ' left out.
                    If ti.Tip.Length <> 0 Then
                        ti.ToolTip = New ToolTip
                        mTrackedItems.Add(ti)
                    End If
            End Select
        Next
    End Sub

#End Region
End Class
