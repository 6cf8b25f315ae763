Class page_DiplomacyList
    Inherits ui_Page_Template

    ''' <summary>
    ''' Root of the loaded save tree. Painting reads "universe.player.diplomacy" and "universe" from
    ''' it, so agent rows can only be drawn once Complex has been set to a non-null node.
    ''' </summary>
    Dim mComplex As xml_node = Nothing
    ''' <summary>
    ''' Active search text, or Nothing when no filter applies; Filtering turns an empty mask into
    ''' Nothing, so an empty string is never stored here.
    ''' </summary>
    Dim mFilterMask As String = Nothing

    ''' <summary>
    ''' Each handler is attached only when its control was supplied, so the page can be built
    ''' without a scrollbar or filter box. Default colours are black on white and are replaced by
    ''' the container's own colours when there is one.
    ''' </summary>
    Public Sub New(ByVal container As Panel, ByVal scroll As myVScrollBar, ByVal filter As TextBox)
        Me.Container = container
        Me.Scroll = scroll
        Me.Filter = filter

        mForeColor = Color.Black
        mBackColor = Color.White


        If Not Container Is Nothing Then
            mForeColor = Container.ForeColor
            mBackColor = Container.BackColor

            AddHandler Container.Paint, AddressOf Paint
            AddHandler Container.MouseMove, AddressOf MouseMove
            AddHandler Container.MouseLeave, AddressOf MouseLeave
            AddHandler Container.MouseWheel, AddressOf MouseWheel
            AddHandler Container.MouseClick, AddressOf MouseClick
        End If

        If Not Scroll Is Nothing Then
            ' The scroll range starts collapsed to zero; it only grows when Painting calls
            ' UpdateScroll after the first full pass.
            scroll.Value = 0
            scroll.Maximum = 0
            scroll.Minimum = 0

            AddHandler Scroll.ValueChanged, AddressOf Scrolling
            AddHandler Scroll.Scrolling, AddressOf Scrolling
        End If

        If Not Filter Is Nothing Then
            ' The filter box is cleared before TextChanged is hooked, so this reset does not start
            ' a filter pass.
            Filter.Text = ""

            AddHandler Filter.TextChanged, AddressOf FilterChanged
        End If

        ' Group states live for the page's whole lifetime and are passed to every GetDiplomacyList
        ' call, so expand and collapse choices survive each list rebuild.
        mGroupsState = New Collection
        mEventEnabled = True
    End Sub

    ''' <summary>
    ''' Rebuilds the grouped list from the current tree, filter and group states, then repaints. The
    ''' Complex setter calls it whenever a new tree arrives.
    ''' </summary>
    Public Sub Update()
        mGroups = module_diplomacy.GetDiplomacyList(mComplex, mFilterMask, mGroupsState)

        Painting()
    End Sub

    ''' <summary>
    ''' Before filtering starts, each group's State is saved in RestoreToState and State is forced
    ''' to False; clearing the filter puts the saved value back. Example: State True, typing "a"
    ''' gives Restore True and State False; typing "ab" keeps Restore True; clearing gives State
    ''' True and Restore Nothing.
    ''' </summary>
    Protected Overrides Sub Filtering(ByVal mask As String)
        If mask.Length = 0 Then mask = Nothing

        mFilterMask = mask

        If mask Is Nothing Then
            For Each state As GroupState In mGroupsState
                If Not state.RestoreToState Is Nothing Then
                    state.State = state.RestoreToState
                    state.RestoreToState = Nothing
                End If
            Next
        Else
            For Each state As GroupState In mGroupsState
                ' Saving only when nothing is saved yet stops a second keystroke from overwriting
                ' the real state with the False set on the first one.
                If state.RestoreToState Is Nothing Then
                    state.RestoreToState = state.State
                End If
                state.State = False
            Next
        End If

        ' The list is rebuilt after the states change, so GetDiplomacyList sees the forced or
        ' restored State values.
        mGroups = module_diplomacy.GetDiplomacyList(mComplex, mFilterMask, mGroupsState)

        Painting()
    End Sub

    ''' <summary>
    ''' Setting a new tree clears the selection and re-enables events before rebuilding, so the
    ''' scroll range is recalculated for the new content.
    ''' </summary>
    Public Property Complex As Object
        Get
            Return mComplex
        End Get
        Set(value As Object)
            mComplex = value

            mEventEnabled = True
            mSelectedItem = Nothing
            Update()
        End Set
    End Property

    ''' <summary>
    ''' Repaints only when the id actually changes. A current value of Nothing always counts as a
    ''' change, so assigning the first id always redraws.
    ''' </summary>
    Public Property SelectedItemId As String
        Get
            Return mSelectedItem
        End Get
        Set(value As String)
            mEventEnabled = True

            If mSelectedItem Is Nothing OrElse Not mSelectedItem = value Then
                mSelectedItem = value

                Painting()
            End If
        End Set
    End Property


    '--------------------------------------------------------------------------------------------
    ' ÐÈÑÎÂÀÍÜÅ ÑÏÈÑÊÀ ÃÐÓÏÏ Î×ÈËÎÊ
    '--------------------------------------------------------------------------------------------
    Protected Overrides Sub Painting()
        ' Redraws the whole list on every call into an off-screen buffer. Y starts at the top
        ' padding minus the scroll offset and grows by each row's height, drawn or not. Example:
        ' padding 4 and scroll value 100 start Y at -96, so rows above the viewport get negative
        ' positions and are skipped by the clip tests.
        Dim Top As Long
        Dim X As Integer
        Dim Y As Integer
        Dim BG As BufferedGraphics
        Dim G As Graphics
        Dim screenG As Graphics = Nothing
        Dim pen As Pen
        Dim obj As Object

        If Container Is Nothing Then
            Return
        End If

        '--- ïîëó÷àåì ñìåùåíèå îò ïîëîæåíèÿ nskòàí êîíòðîëà
        Top = 0
        If Not Scroll Is Nothing Then
            Top = Scroll.Value
        End If
        Y = Container.Padding.Top - Top
        X = Container.Padding.Left

        '--- íà÷èíàåì çàíîâî ôîðìèðîâàòü ñïèñîê îò÷åòîâ
        InitTrackedItems()

        '--- ñîçäàåì íîâûé âèðòóàëüíûé ãðàôè÷åñêèé èíòåðôåéñ
        Try
            ' Any exception while allocating the buffer abandons the whole pass silently, before
            ' anything is drawn or the scroll range is updated.
            screenG = Container.CreateGraphics()
            BG = BufferedGraphicsManager.Current.Allocate(screenG, Container.DisplayRectangle)
            G = BG.Graphics
        Catch ex As Exception
            If Not screenG Is Nothing Then screenG.Dispose()
            Return
        End Try

        pen = New Pen(Color.LightGray, 1)

        '--- î÷èùàåì ðàáî÷óþ îáëàñòü ÏÀÍÅËÈ
        G.Clear(mBackColor)

        '--- âûâîäèì çíà÷åíèå âëèÿíèÿ èãðîêà
        Paint_Player_Influence(G, X, Y)

        ' The list mixes group objects and bare nodes. A group without a tag is skipped together
        ' with all its items; a bare node is drawn as a top-level row with no group id.
        If Not mGroups Is Nothing Then
            '--- ïðîõîäèì êîëëåêöèþ ãðóïïèðîâêè ëó÷øåé âîçìîæíîñòè
            For Each obj In mGroups
                If TypeOf obj Is uiGROUP Then
                    If obj.tag Is Nothing Then Continue For

                    Paint_Group(G, X, Y, obj)              '--- âûâîäèì îäíó ãðóïïó ëó÷øåé âîçìîæíîñòè
                ElseIf TypeOf obj Is xml_node Then
                    Paint_Items(G, X, Y, obj, Nothing)
                End If
            Next
        End If

        '--- îòîáðàæàåì íà ýêðàíå íîâîå èçîáðàæåíèå ïàíåëè
        BG.Render(screenG)

        pen.Dispose()
        G.Dispose()
        BG.Dispose()
        screenG.Dispose()

        '--- âûâîäèì èíôîðìàöèþ î îáùåé âûñîòå ïàíåëè
        If mEventEnabled Then
            ' UpdateScroll gets both the offset and the final Y, which together give the total
            ' content height.
            UpdateScroll(Top, Y)
        End If
    End Sub

    ''' <summary>
    ''' Draws the header row showing the player's influence. When there is no tree or no diplomacy
    ''' node it returns without moving dy, so the groups start at the top.
    ''' </summary>
    Private Sub Paint_Player_Influence(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer)
        If mComplex Is Nothing Then Return

        Dim player As xml_node = mComplex.item("universe.player.diplomacy")
        If player Is Nothing Then Return

        ' Example: influence 25 shows the label, ": ", GetInfluenceInfo(25), then " (25)".
        Dim playerInfluence As Integer = player.item("influence")

        ' The test rectangle is only 1 px wide, so the intersection effectively checks vertical
        ' visibility; the width is widened to the visible area minus the indent and a 5 px margin
        ' only after the test passes.
        Dim R As Rectangle = uiGetRectangle(dx, dy, 1, uiSIZE_GROUP_HEIGHT)
        ' An off-screen header jumps past the drawing but still advances dy and resets the row
        ' parity, keeping the layout identical.
        If System.Drawing.RectangleF.Intersect(g.VisibleClipBounds, R).IsEmpty Then GoTo FINISH

        '--- ðèñóåì ãðàíèöó ãðóïïû ëó÷øåé âîçìîæíîñòè
        R.Width = g.VisibleClipBounds.Width - dx - 5
        Dim State As String = Languages.GetText("{1001,12847}")

        Dim StateText As String = GetInfluenceInfo(playerInfluence)
        StateText = StateText & " (" & playerInfluence & ")"

        uiDraw_GroupItem(True, State & ": " & StateText, Nothing, g, R, uiF_BOLD, mBackColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
FINISH:
        dy += uiSIZE_GROUP_HEIGHT
        ' The first row after the header always starts as odd, so it uses the base background
        ' colour.
        mNextItemIsOdd = True
    End Sub

    ''' <summary>
    ''' Draws one group caption, then its children when expanded, recursing into subgroups with one
    ''' more cell of indent per level. dy is passed by reference, so every nested call moves the
    ''' shared cursor.
    ''' </summary>
    Private Sub Paint_Group(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal group As uiGROUP)
        Dim R As Rectangle = uiGetRectangle(dx, dy, 1, uiSIZE_GROUP_HEIGHT)
        Dim Columns As uiGROUP_COLUMN() = Nothing
        Dim State As String
        ' The column is six cells plus 4 px wide; Paint_Action uses the same width, so the header
        ' lines up with the cost column of action rows.
        Dim Width As Integer = uiSIZE_CELL_HEIGHT * 6 + 3 + 1

        Dim Column As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, Width, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        ' The group is registered on every pass, whether or not its caption is visible.
        SetGroup(group.tag.Name, group.Collapsed, False)

        ' Agent groups use a fixed caption and event groups use the node's name; any other group
        ' also gets a column header. The count is Items.Count, which includes subgroups as well as
        ' rows.
        Select Case group.tag.Name
            Case "agents"
                State = Languages.GetText("{1001,12817}") & " (" & group.Items.Count & ")"
                Columns = Nothing

            Case "events"
                State = Languages.GetText(group.tag("name")) & " (" & group.Items.Count & ")"
                Columns = Nothing

            Case Else
                State = Languages.GetText(group.tag("name")) & " (" & group.Items.Count & ")"

                Column.Text = Languages.GetText("{1001,12815}")
                Columns = {Column}
        End Select

        Dim trackedItem As uiTRACKED_ITEM
        If Not System.Drawing.RectangleF.Intersect(g.VisibleClipBounds, R).IsEmpty Then
            '--- ðèñóåì ãðàíèöó ãðóïïû ëó÷øåé âîçìîæíîñòè
            R.Width = g.VisibleClipBounds.Width - dx - 5
            Dim Items() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, State, Columns, group.Collapsed, g, R, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            ' Only three kinds of caption parts are tracked. The collapser is tagged with the
            ' group so a click can toggle it, while text and column parts are kept only when they
            ' carry a tip, each with its own ToolTip.
            For Each trackedItem In Items
                Select Case trackedItem.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        trackedItem.Tag = group
                        mTrackedItems.Add(trackedItem)

                    Case uiSTYLES_TRACKED_ITEM.Text
                        If trackedItem.Tip.Length = 0 Then Continue For

                        trackedItem.ToolTip = New ToolTip
                        mTrackedItems.Add(trackedItem)

                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        If trackedItem.Tip.Length = 0 Then Continue For

                        trackedItem.ToolTip = New ToolTip
                        mTrackedItems.Add(trackedItem)
                End Select
            Next
        End If

        ' The caption height is added even when the caption is off-screen, so later rows keep
        ' their correct positions.
        dy += uiSIZE_GROUP_HEIGHT
        mNextItemIsOdd = True

        '--- âûâîäèì ýëåìåíòû ãðóïïû, åñëè â ãðóïïå òîëüêî îäèí ýëåìåíò
        If g Is Nothing Or (Not group.Collapsed And group.Items.Count <> 0) Then
            For Each item In group.Items
                If TypeOf item Is uiGROUP Then
                    '--- ðåêóðñèîííûé âûçîâ ïîäãðóïïû
                    Paint_Group(g, dx + uiSIZE_CELL_HEIGHT, dy, item)
                ElseIf TypeOf item Is xml_node Then
                    '--- âûâîä ýëåìåíòà
                    Paint_Items(g, dx + uiSIZE_CELL_HEIGHT, dy, item, group.Id)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Chooses the row painter by node name. Any other node name draws nothing and does not move
    ''' dy, so it takes no space in the list.
    ''' </summary>
    Private Sub Paint_Items(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal item As xml_node, ByVal groupId As String)
        Select Case item.Name
            Case "component"
                '--- âûâîäèì ñòðîêó ïðåäìåòà
                Paint_Agent(g, dx, dy, item, groupId)

            Case "action"
                '--- âûâîäèì ñòðîêó ïðåäìåòà
                Paint_Action(g, dx, dy, item, groupId)

            Case "event"
                Paint_Event(g, dx, dy, item, groupId)
        End Select
    End Sub

    ''' <summary>
    ''' Draws one action row: the localized name in the colour from GetActionColor, plus a
    ''' right-aligned column with the influence-cost text.
    ''' </summary>
    Private Sub Paint_Action(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal item As xml_node, ByVal groupId As String)
        Dim R As Rectangle = uiGetRectangle(dx, dy, 1, uiSIZE_GROUP_HEIGHT)
        Dim Column As uiGROUP_COLUMN
        Dim Width As Integer = uiSIZE_CELL_HEIGHT * 6 + 3 + 1

        Column = New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_RIGHT, mGroupBackColor, mForeColor, Width, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim Columns() As uiGROUP_COLUMN = {Column}

        ' A row counts as selected when its id equals the selected id.
        Dim Selected As Boolean = mSelectedItem = item("id")
        Dim backColor As Color = mBackColor

        '--- îïðåäåëÿåì ïîçèöèþ ýëåìåíòà â ãðóïïå åñëè ýòî ðåæèì ïîèñêà
        If Not mItemForSearch Is Nothing AndAlso mItemForSearch.Id = item("id") Then
            mItemForSearch.Position = dy
            mItemForSearch.Founded = True
        End If

        If Not System.Drawing.RectangleF.Intersect(g.VisibleClipBounds, R).IsEmpty Then
            '--- çàïîëíÿåì öâåòîì ôîíà ñòðîêè ïðåäìåòà
            backColor = mBackColor
            If Not mNextItemIsOdd Then backColor = mEvenBackColor

            '--- ðèñóåì ñòðîêó îòâåòà íà âîçäåéñòâèå äèïëîìàòèè
            R.Width = g.VisibleClipBounds.Width - dx - 5
            Dim text As String = Languages.GetText(item("name"))
            Dim fColor As Color = GetActionColor(item, mForeColor)

            Column.BackColor = backColor
            Column.Text = ""
            ' The influence cost is read as an Integer and turned into display text by the same
            ' GetInfluenceInfo used for the player header.
            Dim influence As Integer = item("cost.influence")
            Column.Text = GetInfluenceInfo(influence)
            Dim Items() As uiTRACKED_ITEM = uiDraw_GroupItem(True, text, Columns, g, R, uiF_NORMAL, backColor, fColor, False, False, False, Selected, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
            ' The column part is kept only when it has a tip. The text part is always kept,
            ' re-styled as Ware and tagged with the node, so clicks on action, event and agent
            ' rows are handled the same way.
            For Each trackedItem As uiTRACKED_ITEM In Items
                Select Case trackedItem.style
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                        If Not trackedItem.Tip.Length = 0 Then
                            trackedItem.ToolTip = New ToolTip
                            mTrackedItems.Add(trackedItem)
                        End If

                    Case uiSTYLES_TRACKED_ITEM.Text
                        '--- ýòè äàííûå íå íóæíû íàì â ýëåìåíòå
                        trackedItem.Selected = Selected
                        trackedItem.Tag = item
                        trackedItem.Style = uiSTYLES_TRACKED_ITEM.Ware

                        If Not trackedItem.Tip.Length = 0 Then
                            trackedItem.ToolTip = New ToolTip
                        End If
                        mTrackedItems.Add(trackedItem)
                End Select
            Next
        End If

        ' Parity flips once per row. After the header sets it to True, the first row gets the base
        ' colour, the second gets mEvenBackColor, and so on.
        mNextItemIsOdd = Not mNextItemIsOdd
        dy += R.Height
    End Sub

    ''' <summary>
    ''' Same layout as an action row but with no column; only the text part is tracked, tagged with
    ''' the event node.
    ''' </summary>
    Private Sub Paint_Event(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal item As xml_node, ByVal groupId As String)
        Dim R As Rectangle = uiGetRectangle(dx, dy, 1, uiSIZE_GROUP_HEIGHT)
        Dim backColor As Color = mBackColor
        Dim selected As Boolean = mSelectedItem = item("id")

        '--- îïðåäåëÿåì ïîçèöèþ ýëåìåíòà â ãðóïïå åñëè ýòî ðåæèì ïîèñêà
        If Not mItemForSearch Is Nothing AndAlso mItemForSearch.Id = item("id") Then
            mItemForSearch.Position = dy
            mItemForSearch.Founded = True
        End If

        If Not System.Drawing.RectangleF.Intersect(g.VisibleClipBounds, R).IsEmpty Then
            '--- çàïîëíÿåì öâåòîì ôîíà ñòðîêè ïðåäìåòà
            If Not mNextItemIsOdd Then backColor = mEvenBackColor

            R.Width = g.VisibleClipBounds.Width - dx - 5

            '--- ðèñóåì ñòðîêó child module
            Dim text As String = Languages.GetText(item("name"))
            Dim fColor As Color = GetActionColor(item, mForeColor)

            '--- âûâîäèì ñîáûòèå íà ýêðàí
            Dim Items() As uiTRACKED_ITEM = uiDraw_GroupItem(True, text, Nothing, g, R, uiF_NORMAL, backColor, fColor, False, False, False, selected, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
            For Each trackedItem As uiTRACKED_ITEM In Items
                Select Case trackedItem.style
                    Case uiSTYLES_TRACKED_ITEM.Text
                        '--- ýòè äàííûå íå íóæíû íàì â ýëåìåíòå
                        trackedItem.Selected = selected
                        trackedItem.Tag = item
                        trackedItem.Style = uiSTYLES_TRACKED_ITEM.Ware

                        If Not trackedItem.Tip.Length = 0 Then
                            trackedItem.ToolTip = New ToolTip
                        End If
                        mTrackedItems.Add(trackedItem)
                End Select
            Next
        End If

        dy += R.Height
        mNextItemIsOdd = Not mNextItemIsOdd
    End Sub

    ''' <summary>
    ''' Draws an agent as a two-line entry: a bold name row with the rank icon and a status label on
    ''' its right, then a ship line unless the agent is killed. Agent data comes from
    ''' GetAgentAnalyzer over the "universe" node.
    ''' </summary>
    Private Sub Paint_Agent(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal item As xml_node, ByVal groupId As String)
        Dim R As Rectangle = uiGetRectangle(dx, dy, 1, uiSIZE_GROUP_HEIGHT)
        ' The status box is twelve cells wide and 3 px shorter than a row, and sits at the name
        ' row's top. Its X is moved to the row's right edge once the row is drawn, and it shrinks
        ' to fit its text at the end.
        Dim rStatus As Rectangle = uiGetRectangle(dx, dy, uiSIZE_CELL_HEIGHT * 12, uiSIZE_GROUP_HEIGHT - 3)
        Dim backColor As Color = mBackColor
        Dim agent As xml_node = GetAgentAnalyzer(item, mComplex.item("universe"))

        Dim selected As Boolean = mSelectedItem = item("id")

        '--- îïðåäåëÿåì ïîçèöèþ ýëåìåíòà â ãðóïïå åñëè ýòî ðåæèì ïîèñêà
        If Not mItemForSearch Is Nothing AndAlso mItemForSearch.Id = item("id") Then
            mItemForSearch.Position = dy
            mItemForSearch.Founded = True
        End If

        If Not System.Drawing.RectangleF.Intersect(g.VisibleClipBounds, R).IsEmpty Then
            '--- çàïîëíÿåì öâåòîì ôîíà ñòðîêè ïðåäìåòà
            If Not mNextItemIsOdd Then backColor = mEvenBackColor

            '--- ðèñóåì ñòðîêó íàïàäàþùåãî àãåíòà
            R.Width = g.VisibleClipBounds.Width - dx - 5

            '--- ðèñóåì ñòðîêó child module
            Dim text As String = Languages.GetText(item("name"))
            Dim ratingIcon As String = agent("icon")

            ' The rank icon is passed as an {icon, colour} pair, the same shape used for the ship
            ' status further down.
            Dim rstatus_icon As Object = New Object() {ratingIcon, Color.Black}

            Dim Items() As uiTRACKED_ITEM = uiDraw_GroupItem(True, text, Nothing, g, R, uiF_BOLD, backColor, mForeColor, False, False, False, selected, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, rstatus_icon, Nothing, False)
            For Each trackedItem As uiTRACKED_ITEM In Items
                Select Case trackedItem.Style
                    Case uiSTYLES_TRACKED_ITEM.Text
                        rStatus.X = R.X + R.Width - rStatus.Width
                        '--- ýòè äàííûå íå íóæíû íàì â ýëåìåíòå
                        trackedItem.Selected = selected
                        trackedItem.Tag = item
                        ' The tracked text area is narrowed by the status box width, so the status
                        ' label is not part of the row's hit area.
                        trackedItem.DrawRect.Width -= rStatus.Width
                        trackedItem.Style = uiSTYLES_TRACKED_ITEM.Ware

                        If Not trackedItem.Tip.Length = 0 Then
                            trackedItem.ToolTip = New ToolTip
                        End If
                        mTrackedItems.Add(trackedItem)

                    Case uiSTYLES_TRACKED_ITEM.SVGButton
                        ' The rank icon gets a tooltip only when a rank level exists. Its text is
                        ' the localized level name followed by the rank, for example "name (3)",
                        ' and its tag is Nothing.
                        If agent("rank_level") Is Nothing Then Continue For

                        trackedItem.Tag = Nothing
                        trackedItem.Tip = Languages.GetText(agent("rank_level.name")) & " (" & agent("rank") & ")"
                        trackedItem.ToolTip = New ToolTip
                        mTrackedItems.Add(trackedItem)
                End Select
            Next
        End If


        '--- íèæíÿÿ ñòðîêà ïðèãëàøåíèÿ íàïàäàþùåãî ñïèñêà
        dy += R.Height - 3
        mNextItemIsOdd = Not mNextItemIsOdd
        R.Y = dy

        '--- âûâîä èìåíè êîðàáëÿ
        If Not agent("status") = AgentStatus.Killed Then
            If Not System.Drawing.RectangleF.Intersect(g.VisibleClipBounds, R).IsEmpty Then
                '--- çàïîëíÿåì öâåòîì ôîíà ñòðîêè ïðåäìåòà
                If Not agent("ship") Is Nothing Then
                    Dim ship As xml_node = agent("ship")

                    '--- âûâîäèì ñòðîêó ñî ññûëêîé íà êîðàáëü
                    Dim strShip As Object = GetShipNameParams(ship, True)
                    Dim text As String = Languages.GetText(strShip(0)) & " (" & ship("code") & ")"
                    Dim ShipFullStatus As String = strShip(4)

                    Dim shipStatus As Object = New Object() {ShipFullStatus, mForeColor}

                    Dim Items() As uiTRACKED_ITEM = uiDraw_GroupItem(True, text, Nothing, g, R, uiF_NORMAL, backColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, shipStatus, Nothing, True)
                    For Each trackedItem As uiTRACKED_ITEM In Items
                        Select Case trackedItem.Style
                            Case uiSTYLES_TRACKED_ITEM.Text
                                '--- ýòè äàííûå íå íóæíû íàì â ýëåìåíòå
                                trackedItem.Tag = ship
                                trackedItem.Style = uiSTYLES_TRACKED_ITEM.Ware

                                If Not trackedItem.Tip.Length = 0 Then
                                    trackedItem.ToolTip = New ToolTip
                                    mTrackedItems.Add(trackedItem)
                                End If
                        End Select
                    Next
                Else
                    ' Without a ship, a fixed localized text is drawn and nothing is tracked, so
                    ' the line cannot be clicked.
                    Dim text As String = Languages.GetText("{1001,12917}")  '"Êîðàáëü íå íàçíà÷åí"

                    uiDraw_GroupItem(True, text, Nothing, g, R, uiF_NORMAL, backColor, mForeColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                End If
            End If

            ' The ship line's height is added even when it is off-screen, keeping later rows in
            ' place.
            dy += R.Height
        End If

        '--- Âûâîäèì ñòàòóñ àãåíòà
        If Not System.Drawing.RectangleF.Intersect(g.VisibleClipBounds, rStatus).IsEmpty Then
            Dim text As String = ""
            Dim foreColor As Color = mForeColor

            ' Each known status gets its own text and colour. Any other value leaves the text
            ' empty in the normal foreground colour.
            Select Case agent("status")
                Case AgentStatus.None
                    text = Languages.GetText("{1001,12908}")
                    foreColor = Color.Blue
                Case AgentStatus.Action
                    text = Languages.GetText("{1001,12909}")
                    foreColor = Color.Green
                Case AgentStatus.Events
                    text = Languages.GetText("{1001,12910}")
                    foreColor = Color.Green
                Case AgentStatus.Injure
                    text = Languages.GetText("{1001,12916}")
                    foreColor = Color.Orange
                Case AgentStatus.NoShip
                    text = Languages.GetText("{1001,12919}")
                    foreColor = Color.Red
                Case AgentStatus.Killed
                    text = Languages.GetText("{1001,12945}")
                    foreColor = Color.DarkRed
            End Select

            ' A selected agent's status uses the highlight colours, so it blends into the
            ' highlighted name row.
            If selected Then
                backColor = SystemColors.Highlight
                foreColor = SystemColors.HighlightText
            End If

            ' The box is shrunk to the measured text width plus 10, keeping its right edge.
            ' Example: X 400 and width 240 with text 70.4 wide gives Fix 70, width 80 and X 400 +
            ' 240 - 80 = 560.
            Dim size As SizeF = g.MeasureString(text, uiF_BOLD, rStatus.Width, uiSF_LEFT)
            rStatus.X = rStatus.X + rStatus.Width - (Fix(size.Width) + 10)
            rStatus.Width = Fix(size.Width) + 10
            uiDRAW_Text(text, g, rStatus, foreColor, backColor, uiF_BOLD, uiSF_RIGHT, False, False)
        End If
    End Sub
End Class
