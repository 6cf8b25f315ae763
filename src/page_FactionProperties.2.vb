''' <summary>
''' Draws a scrollable property sheet for either one faction or one coalition straight onto a
''' container panel, and records clickable regions for the mouse handlers. Assigning Faction,
''' Coalition or Complex stores the node and calls Painting. Painting allocates a back buffer,
''' clears it and hands a shared vertical cursor dy (ByRef) through Paint_Faction or Paint_Coalition
''' and their sub-painters, then copies the buffer to the screen and updates the scroll bar.
''' Collapsible group state lives in mGroups under fixed ids, so it survives repaints; mTrackedItems
''' is rebuilt on every paint. When a complex node is set, its "universe.factions" children override
''' the static faction data for diplomacy, relations and coalition membership.
''' </summary>
Public Class page_FactionProperties
    Inherits ui_Page_Template

#Region "class variables"
    ''' <summary>
    ''' Node of the faction on display. The Coalition setter clears it when it switches coalitions,
    ''' and the Faction setter clears mCoalition, so switching between the two kinds of view drops
    ''' the other one.
    ''' </summary>
    Private mFaction As xml_node
    ''' <summary>
    ''' Node of the coalition on display. Painting draws it only when it is not Nothing.
    ''' </summary>
    Private mCoalition As xml_node

    ''' <summary>
    ''' Game-state node whose "universe.factions" children are per-faction records. They take part
    ''' in diplomacy status, relation merging and coalition membership. When it is Nothing, those
    ''' sections fall back to static data or are skipped.
    ''' </summary>
    Private mComplex As xml_node
    ''' <summary>
    ''' The first "universe.factions" child with id "player", cached by the Complex setter.
    ''' Paint_Licences reads its "licences" to mark licences the player already owns.
    ''' </summary>
    Private mPlayerFaction As xml_node
#End Region

#Region "constructor"
    ''' <summary>
    ''' Hooks the page to the container's paint and mouse events and to both scroll bar events, and
    ''' starts with an empty scroll range. Either argument may be Nothing; in that case the matching
    ''' wiring is skipped, and every later use of Container or Scroll checks for Nothing first.
    ''' </summary>
    Sub New(containerPanel As Panel, scrollBar As myVScrollBar)

        ' background color (use container color as default)
        '
        Container = containerPanel
        ' Stored before any handler is attached, because Painting reads Container and Scroll as
        ' soon as it runs.
        Scroll = scrollBar

        ' Fallback colours for when no container is given. Otherwise they are replaced by the
        ' container's own colours just below.
        mForeColor = Color.Black
        mBackColor = Color.White

        ' get container colors
        '
        If Container IsNot Nothing Then
            mForeColor = Container.ForeColor
            mBackColor = Container.BackColor

            ' attach paint event handler
            '
            AddHandler Container.Paint, AddressOf Paint
            AddHandler Container.MouseMove, AddressOf MouseMove
            AddHandler Container.MouseLeave, AddressOf MouseLeave
            AddHandler Container.MouseWheel, AddressOf MouseWheel
            AddHandler Container.MouseClick, AddressOf MouseClick
        End If

        ' setup scroll bar
        '
        If Scroll IsNot Nothing Then
            ' Scroll and scrollBar are the same object here. The range starts at 0..0, so nothing
            ' can scroll until the first Painting call passes a content height to UpdateScroll.
            scrollBar.Value = 0
            scrollBar.Maximum = 0
            scrollBar.Minimum = 0

            ' Both the value change and the live drag route to the same Scrolling handler, so the
            ' page redraws either way.
            AddHandler Scroll.ValueChanged, AddressOf Scrolling
            AddHandler Scroll.Scrolling, AddressOf Scrolling
        End If

        ' data containers
        '
        mGroupsState = New Collection
        ' mGroups maps a group id ("description", "licences", "relations", "illegal",
        ' "coalition_command") to its uiGROUP. This lets the collapsed state persist between
        ' paints.
        mGroups = New Collection

        ' When this flag is True at the end of Painting, Painting also calls UpdateScroll. The
        ' Faction setter lowers it briefly while it resets the scroll position.
        mEventEnabled = True

    End Sub


#End Region

#Region "property accessors"
    ''' <summary>
    ''' Typed as Object so a caller can pass either a faction node or a faction id string. A string
    ''' is resolved through the Factions lookup before it is stored.
    ''' </summary>
    Public Property Faction As Object
        Get
            Return mFaction
        End Get

        Set(value As Object)

            mEventEnabled = True
            ' The flag is raised first so that the repaint at the end of the setter can refresh
            ' the scroll range.
            If TypeOf (value) Is String Then value = Factions(value)

            mFaction = value
            ' Showing a faction always drops any coalition, so Painting draws only Paint_Faction
            ' afterwards.
            mCoalition = Nothing

            ' The scroll position is reset to the top with the flag lowered, then the flag is
            ' raised again. The explicit Painting call below is therefore the one that measures
            ' content and calls UpdateScroll.
            mEventEnabled = False
            If Scroll IsNot Nothing Then Scroll.Value = 0
            mEventEnabled = True

            Painting()

        End Set
    End Property

    ''' <summary>
    ''' Repaints only when the coalition id changes. For example, assigning the coalition with the
    ''' same id twice leaves the view and its scroll position untouched the second time. A new
    ''' coalition clears the shown faction.
    ''' </summary>
    Public Property Coalition As xml_node
        Get
            Return mCoalition
        End Get

        Set(value As xml_node)

            mEventEnabled = True
            ' OrElse keeps the id comparison from running on the first assignment, when mCoalition
            ' is still Nothing.
            If mCoalition Is Nothing OrElse Not mCoalition("id") = value("id") Then
                mCoalition = value
                mFaction = Nothing
                Painting()
            End If

        End Set
    End Property

    ''' <summary>
    ''' Stores the game-state node and caches the player's faction and coalition from it. It then
    ''' re-assigns Faction, which repaints with the scroll reset to the top. Because the Faction
    ''' setter clears mCoalition, assigning Complex also drops a coalition that is on display.
    ''' </summary>
    Public Property Complex As xml_node
        Get
            Return mComplex
        End Get

        Set(value As xml_node)

            mComplex = value

            ' Both player caches are cleared before the scan, so a complex without a "player"
            ' entry, or a Nothing complex, leaves them Nothing instead of keeping values from an
            ' earlier complex.
            mPlayerFaction = Nothing
            mPlayerCoalition = Nothing
            If mComplex IsNot Nothing AndAlso mComplex("universe.factions") IsNot Nothing Then
                For Each n As xml_node In mComplex("universe.factions").Nodes
                    If n("id") = "player" Then
                        mPlayerFaction = n
                        ' mPlayerCoalition is only set when the player node has a
                        ' coalition. Otherwise it stays empty for this complex.
                        If n("coalition") IsNot Nothing Then
                            mPlayerCoalition = n("coalition")
                        End If
                        ' Only the first "player" entry is used.
                        Exit For
                    End If
                Next
            End If

            ' Self-assignment runs the Faction setter for its side effects: scroll reset,
            ' mCoalition cleared and a full repaint. The faction itself does not change.
            Faction = mFaction
        End Set
    End Property

#End Region

#Region "painting"
    ''' <summary>
    ''' Renders the whole page into an off-screen buffer and shows it in one step. When called from
    ''' a thread other than the container's, it re-invokes itself on the container's thread through
    ''' Invoke. With no container, it does nothing.
    ''' </summary>
    Protected Overrides Sub Painting()
        If Container IsNot Nothing Then
            If Container.InvokeRequired = False Then       ' call the method back in the control container
                '
                Dim scroll_value As Long = 0
                If Scroll IsNot Nothing Then scroll_value = Scroll.Value

                ' The cursor starts at the top padding minus the scroll offset. For example,
                ' padding 4 and scroll value 100 give dy = -96. Rows above the viewport then fail
                ' the visibility tests and are not drawn, but they still advance dy so the layout
                ' below stays in place.
                Dim dy As Integer = Container.Padding.Top - scroll_value
                Dim dx As Integer = Container.Padding.Left

                ' remove all items from tracked items
                '
                InitTrackedItems()

                ' get ready for painting
                '
                Dim g As Graphics
                Dim Buffer As BufferedGraphics
                Dim SourceGraphics As Graphics = Nothing

                ' If the buffer cannot be created, the method leaves before drawing, tracking or
                ' updating the scroll bar. It disposes the source graphics it may already hold.
                Try
                    SourceGraphics = Container.CreateGraphics
                    Buffer = BufferedGraphicsManager.Current.Allocate(SourceGraphics, Container.DisplayRectangle)
                    g = Buffer.Graphics
                Catch ex As Exception
                    ' BufferedGraphicsManager doesn't work in design mode
                    '
                    If SourceGraphics IsNot Nothing Then SourceGraphics.Dispose()
                    Exit Sub

                End Try

                Dim BarPen As New Pen(Color.LightGray, 1)

                ' clear background
                '
                g.Clear(mBackColor)

                ' paint faction data
                '
                If mFaction IsNot Nothing Then Paint_Faction(g, dx, dy, mFaction)
                ' The two checks are independent. Each setter clears the other node only in the
                ' cases described on the setters.
                If mCoalition IsNot Nothing Then Paint_Coalition(g, dx, dy, mCoalition)

                ' dispose graphic buffer
                '
                Using TargetGraphics As Graphics = Container.CreateGraphics
                    ' The back buffer goes to the screen in a single render, so the partly drawn
                    ' rows are never visible.
                    Buffer.Render(TargetGraphics)
                End Using
                BarPen.Dispose()
                g.Dispose()
                Buffer.Dispose()
                SourceGraphics.Dispose()

                ' When the flag is lowered, the scroll range is left as it was.
                If Not mEventEnabled Then Exit Sub

                ' update scroll bar
                '
                UpdateScroll(scroll_value, dy)

            Else
                Container.Invoke(New PaintDelegate(AddressOf Painting))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws the faction's header rows (name with id, primary race, police faction, diplomacy
    ''' status), then a collapsible description group, then licences, relations and illegal wares.
    ''' Every row advances dy by its height whether or not it was visible. Rows span the clip width
    ''' minus dx and a 5 pixel right margin.
    ''' </summary>
    Private Sub Paint_Faction(g As Graphics, dx As Integer, ByRef dy As Integer, faction As xml_node)
        Dim FontBrush As New SolidBrush(mForeColor)
        Dim TrackItem As uiTRACKED_ITEM = Nothing
        Dim RowRect As Rectangle = Nothing
        Dim BarPen As New Pen(Color.LightGray, 1)

        ' faction name
        '
        RowRect = uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), uiSIZE_CELL_HEIGHT)

        ' Only rows that intersect the visible clip are drawn and registered for the mouse.
        ' Off-screen rows skip all drawing work.
        If Not RectangleF.Intersect(g.VisibleClipBounds, RowRect).IsEmpty Then
            TrackItem = uiDRAW_Text(GetFactionName(faction("id"), Nothing) & ":", g, RowRect, mForeColor, mBackColor, uiF_BOLD, uiSF_LEFT, False, False)
            ' The id is placed directly after the bold label by shifting the rectangle right by
            ' the width the label actually took.
            RowRect.X += TrackItem.TrackRect.Width
            RowRect.Width -= TrackItem.TrackRect.Width

            TrackItem = uiDRAW_Text(faction("id"), g, RowRect, Color.Green, mBackColor, uiF_NORMAL, uiSF_LEFT, False, False)
            ' The id text is tracked with the ClipboardText style and tagged with the id string
            ' itself.
            TrackItem.Tag = faction("id")
            TrackItem.Style = uiSTYLES_TRACKED_ITEM.ClipboardText
            mTrackedItems.Add(TrackItem)
        End If
        ' Advanced even when the row was off-screen, so later rows keep their positions while
        ' scrolling.
        dy += RowRect.Height

        ' primary race
        '
        If faction("primaryrace") IsNot Nothing Then
            RowRect = uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), uiSIZE_CELL_HEIGHT)

            If Not RectangleF.Intersect(g.VisibleClipBounds, RowRect).IsEmpty Then
                ' The primaryrace value is a key into Races, and the displayed name is the
                ' localized text of that race's name.
                Dim race As xml_node = Races(faction("primaryrace"))
                Dim name As String = Languages.GetText(race("name"))

                TrackItem = uiDRAW_Text(Languages.GetText("{1001,2406}:"), g, RowRect, mForeColor, mBackColor, uiF_BOLD, uiSF_LEFT, False, False)
                ' The value column starts where the measured label ended and keeps the same right
                ' margin.
                RowRect = uiGetRectangle(dx + TrackItem.TrackRect.Width, dy, CInt(g.VisibleClipBounds.Width - dx - 5 - TrackItem.TrackRect.Width), uiSIZE_CELL_HEIGHT)
                uiDRAW_Text(name, g, RowRect, mForeColor, mBackColor, uiF_NORMAL, uiSF_LEFT, False, False)
            End If
            dy += RowRect.Height
        End If

        ' police faction
        '
        If faction("policefaction") IsNot Nothing Then
            RowRect = uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), uiSIZE_CELL_HEIGHT)

            If Not RectangleF.Intersect(g.VisibleClipBounds, RowRect).IsEmpty Then
                Dim police_faction As xml_node = Factions(faction("policefaction"))
                ' The police faction's name is coloured with that faction's own colour, so it
                ' reads like the other faction links.
                Dim police_color As Color = uiGetFactionColor(police_faction("id"), True)
                Dim police_name As String = GetFactionName(faction("policefaction"), Nothing)

                TrackItem = uiDRAW_Text(Languages.GetText("{1001,3213}:"), g, RowRect, mForeColor, mBackColor, uiF_BOLD, uiSF_LEFT, False, False)
                RowRect = uiGetRectangle(dx + TrackItem.TrackRect.Width, dy, CInt(g.VisibleClipBounds.Width - dx - 5 - TrackItem.TrackRect.Width), uiSIZE_CELL_HEIGHT)
                TrackItem = uiDRAW_Text(police_name, g, RowRect, police_color, mBackColor, uiF_NORMAL, uiSF_LEFT, False, False)
                ' Tagged with the police faction node under the FactionLink style, which marks it
                ' as a link to another faction.
                TrackItem.Tag = police_faction
                TrackItem.Style = uiSTYLES_TRACKED_ITEM.FactionLink
                mTrackedItems.Add(TrackItem)
            End If
            dy += RowRect.Height
        End If

        ' diplomacy
        '
        If DiplomacyEnabled And mComplex IsNot Nothing AndAlso mComplex("universe.factions") IsNot Nothing Then
            ' The default status text stays unless the complex entry for this faction has
            ' "diplomacy.active". The value 1 with no diplomacy children switches to a second
            ' text. The value 1 with children shows the name of the entry at index 1, coloured by
            ' its owner's faction colour. Any other value keeps the default.
            Dim faction_status As String = Languages.GetText("{1001,12813}")
            Dim faction_statuscolor As Color = mForeColor
            For Each n As xml_node In mComplex("universe.factions").Nodes
                ' Matches the complex record with the same id. The search stops at that record in
                ' every branch, so only one record is used.
                If n("id") = faction("id") And n("diplomacy.active") IsNot Nothing Then
                    If n("diplomacy.active") <> 1 Then
                        Exit For
                    ElseIf n("diplomacy").Nodes.Count = 0 Then
                        faction_status = Languages.GetText("{1001,12812}")
                        Exit For
                    Else
                        Dim relation As xml_node = n("diplomacy").Nodes(1)
                        faction_status = relation("name")
                        faction_statuscolor = uiGetFactionColor(relation("owner"), True)
                        Exit For
                    End If
                End If
            Next

            ' The status row is drawn for every faction once diplomacy is enabled and the complex
            ' has factions, even when no matching record was found.
            RowRect = uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), uiSIZE_CELL_HEIGHT)

            If Not RectangleF.Intersect(g.VisibleClipBounds, RowRect).IsEmpty Then
                TrackItem = uiDRAW_Text(Languages.GetText("{1001,12803}:"), g, RowRect, mForeColor, mBackColor, uiF_BOLD, uiSF_LEFT, False, False)
                RowRect = uiGetRectangle(dx + TrackItem.TrackRect.Width, dy, CInt(g.VisibleClipBounds.Width - dx - 5 - TrackItem.TrackRect.Width), uiSIZE_CELL_HEIGHT)
                uiDRAW_Text(faction_status, g, RowRect, faction_statuscolor, mBackColor, uiF_NORMAL, uiSF_LEFT, False, False)
            End If
            dy += RowRect.Height
        End If

        ' description (collapsable group)
        '
        If faction("description") IsNot Nothing Then
            ' The "description" group id is also used by Paint_Coalition, so collapsing the
            ' description in one view collapses it in the other.
            RowRect = uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), uiSIZE_GROUP_HEIGHT)

            ' check if group is already in memory
            Dim group_id As String = "description"

            ' The group is created only the first time it is seen. Later paints reuse the stored
            ' object and its Collapsed value.
            If Not mGroups.Contains(group_id) Then
                mGroups.Add(New uiGROUP(group_id, False, Nothing, Nothing), group_id)
            End If

            ' draw group caption
            '
            If Not RectangleF.Intersect(g.VisibleClipBounds, RowRect).IsEmpty Then

                ' The caption helper returns the regions it drew. The collapser is tagged with the
                ' group object so a click can reach that group's state. Column and text parts are
                ' tracked only when they carry a tip.
                Dim group_items() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, Languages.GetText("{1001,2404}"), Nothing, mGroups(group_id).Collapsed, g, RowRect, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                For Each item In group_items
                    Select Case item.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            item.Tag = mGroups(group_id)
                            mTrackedItems.Add(item)

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                            ' Tip.Length is used as a Boolean. A length of 0 is False, so parts
                            ' without a tip get no ToolTip and are not tracked.
                            If item.Tip.Length Then
                                item.ToolTip = New Windows.Forms.ToolTip()
                                mTrackedItems.Add(item)
                            End If
                    End Select
                Next
            End If
            dy += RowRect.Height

            ' description group items
            '
            If Not mGroups(group_id).Collapsed Then

                ' draw description
                '
                Dim maxwidth As Integer = g.VisibleClipBounds.Width - dx - 5 - 12
                Dim text As String = Languages.GetText(faction("description"))
                ' The text is measured with wrapping at maxwidth, so the row grows to fit the
                ' whole description.
                Dim szF As SizeF = g.MeasureString(text, uiF_NORMAL, maxwidth, uiSF_LEFT)

                ' The height is the measured height truncated plus 3. For example, 47.6 becomes
                ' 50.
                RowRect = uiGetRectangle(dx + 12, dy, maxwidth, Fix(szF.Height) + 3)
                If Not RectangleF.Intersect(g.VisibleClipBounds, RowRect).IsEmpty Then
                    TrackItem = uiDRAW_Text(text, g, RowRect, mForeColor, mBackColor, uiF_NORMAL, uiSF_LEFT, False, False)
                    TrackItem.Tag = text
                    TrackItem.Style = uiSTYLES_TRACKED_ITEM.ClipboardText
                    If TrackItem.Tip.Length Then
                        TrackItem.ToolTip = New Windows.Forms.ToolTip()
                    End If
                    mTrackedItems.Add(TrackItem)
                End If
                dy += RowRect.Height

                ' draw separator
                '
                g.DrawLine(BarPen, RowRect.X, dy + 1, RowRect.X + RowRect.Width, dy + 1)
                dy += 3
            End If

        End If

        ' paint faction functions
        '
        Paint_Licences(g, dx, dy, faction)
        Paint_Relations(g, dx, dy, faction)
        Paint_Illegal(g, dx, dy, faction)

        FontBrush.Dispose()
        BarPen.Dispose()

    End Sub

    ''' <summary>
    ''' Draws a collapsible table of the faction's licences with two value columns. Each row shows
    ''' ui_GetRelation of the minimum relation and the formatted price. An icon marks licences the
    ''' player already holds for this faction. Nothing is drawn when GetFactionLicences returns
    ''' Nothing.
    ''' </summary>
    Private Sub Paint_Licences(g As Graphics, dx As Integer, ByRef dy As Integer, faction As xml_node)
        Dim RowRect As Rectangle = Nothing
        Dim licences As Collection = GetFactionLicences(faction)

        If licences IsNot Nothing Then

            ' data columns
            '
            RowRect = uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), uiSIZE_GROUP_HEIGHT)

            ' The same two column objects serve first as centred caption headers and then,
            ' restyled, as right-aligned bold cells for every row. Their Text is overwritten
            ' before each row is drawn.
            Dim column1 As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim column2 As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim group_columns() As uiGROUP_COLUMN

            ' check if group is already in memory
            Dim group_id As String = "licences"

            If Not mGroups.Contains(group_id) Then
                mGroups.Add(New uiGROUP(group_id, False, Nothing, Nothing), group_id)
            End If

            ' draw group caption
            '
            If Not RectangleF.Intersect(g.VisibleClipBounds, RowRect).IsEmpty Then

                column1.Text = Languages.GetText("{1001,2429}")
                column2.Text = Languages.GetText("{1001,37}")
                group_columns = {column1, column2}

                Dim group_items() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, Languages.GetText("{1001,62}"), group_columns, mGroups(group_id).Collapsed, g, RowRect, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                For Each item In group_items
                    Select Case item.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            item.Tag = mGroups(group_id)
                            mTrackedItems.Add(item)

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                            If item.Tip.Length Then
                                item.ToolTip = New Windows.Forms.ToolTip()
                                mTrackedItems.Add(item)
                            End If
                    End Select
                Next
            End If
            ' The caption height is added even when the caption was off-screen. This keeps the
            ' rows below in place.
            dy += RowRect.Height

            If mGroups(group_id).Collapsed = False Then

                'change column text properties
                '
                column1.Format = uiSF_RIGHT
                column1.Font = uiF_BOLD
                column1.BackColor = mBackColor

                column2.Format = uiSF_RIGHT
                column2.Font = uiF_BOLD
                column2.BackColor = mBackColor

                ' move to next level
                '
                RowRect.X += uiSIZE_CELL_HEIGHT
                RowRect.Width -= uiSIZE_CELL_HEIGHT

                ' get sorted data
                '
                Dim d As New SortedList(Of String, xml_node)

                For Each item As xml_node In licences
                    Dim id As String = item("type")
                    Dim text As String = Languages.GetText(item("name"))

                    ' decide on sortmethod value (margin or name)
                    ' 
                    If text IsNot Nothing Then
                        ' With uiSORT_METHOD 0, the key is the localized name, an underscore and
                        ' the type. For example, name "B" with type "x" gives "B_x", so rows sort
                        ' by name. Otherwise the key is the bare type. In both cases
                        ' SortedList.Add throws on a repeated key.
                        If uiSORT_METHOD = 0 Then id = text & "_" & item("type")
                        d.Add(id, item)
                    End If
                Next

                For Each i As KeyValuePair(Of String, xml_node) In d
                    Dim licence As xml_node = i.Value

                    RowRect.Y = dy
                    If Not RectangleF.Intersect(g.VisibleClipBounds, RowRect).IsEmpty Then

                        Dim licence_name As String = Languages.GetText(licence("name"))
                        ' Rows are coloured with the owning faction's colour unless the hidden
                        ' check below turns them gray.
                        Dim licence_color As Color = uiGetFactionColor(faction("id"), True)
                        Dim licence_sign As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.NONE

                        ' check if player has licence
                        '
                        If mPlayerFaction IsNot Nothing AndAlso mPlayerFaction("licences") IsNot Nothing Then
                            For Each m As xml_node In mPlayerFaction("licences").Nodes
                                If m("type") = licence("type") AndAlso m("factions").Contains(faction("id")) Then
                                    licence_sign = uiSTYLES_STATE_ICON.Produced
                                    Exit For
                                End If
                            Next
                        End If

                        ' check if licence is hidden
                        '
                        If licence("tags") IsNot Nothing AndAlso licence("tags").Contains("hidden") Then
                            licence_color = Color.Gray
                            licence_sign = uiSTYLES_STATE_ICON.StationDisabled
                        End If

                        ' draw licence
                        '
                        column1.Text = ui_GetRelation(licence("minrelation"))
                        ' The custom format groups digits with spaces. For example, 1500000
                        ' becomes "1 500 000".
                        column2.Text = Format(licence("price"), "### ### ##0")
                        group_columns = {column1, column2}

                        ' draw row
                        ' 
                        Dim group_items() As uiTRACKED_ITEM = uiDraw_GroupItem(True, licence_name, group_columns, g,
                                                                               RowRect, uiF_NORMAL, mBackColor, licence_color,
                                                                               False, False, False, False, Nothing, Nothing, licence_sign, Nothing, Nothing, True)

                        For Each item In group_items
                            Select Case item.Style
                                Case uiSTYLES_TRACKED_ITEM.StateImage
                                    ' The state image gets a tip and is tracked only when no icon
                                    ' was chosen, that is, when the licence is neither owned nor
                                    ' hidden.
                                    If licence_sign = uiSTYLES_STATE_ICON.NONE Then
                                        item.ToolTip = New Windows.Forms.ToolTip()
                                        item.Tip = Languages.GetText("{10002,274}")
                                        mTrackedItems.Add(item)
                                    End If

                                Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                                    If item.Tip.Length Then
                                        item.ToolTip = New Windows.Forms.ToolTip()
                                        mTrackedItems.Add(item)
                                    End If

                                Case uiSTYLES_TRACKED_ITEM.CheckBox
                                    ' The check box is tagged with the faction node, not the
                                    ' licence, and is given the fixed tip "enabled".
                                    item.Tag = faction
                                    item.Tip = "enabled"
                                    mTrackedItems.Add(item)
                            End Select
                        Next
                    End If
                    ' Advanced for every sorted licence, visible or not.
                    dy += RowRect.Height
                Next

            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws a collapsible table of this faction's relations to every other known faction, with the
    ''' relation as a signed, colour-coded value and as the raw number. The data come from
    ''' GetFactionRelations, which merges static and complex data and fills the remaining factions
    ''' with 0.
    ''' </summary>
    Private Sub Paint_Relations(g As Graphics, dx As Integer, ByRef dy As Integer, faction As xml_node)
        Dim RowRect As Rectangle = Nothing
        Dim relations As xml_node = GetFactionRelations(faction)

        ' The merged list is shown only when the faction node itself has at least one relation
        ' entry. Incoming relations alone do not produce the group.
        If relations IsNot Nothing AndAlso faction("relations") IsNot Nothing AndAlso Not faction("relations").Nodes.Count = 0 Then

            ' data columns
            '
            RowRect = uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), uiSIZE_GROUP_HEIGHT)

            Dim column1 As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim column2 As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim group_columns() As uiGROUP_COLUMN

            ' check if group is already in memory
            Dim group_id As String = "relations"

            If Not mGroups.Contains(group_id) Then
                mGroups.Add(New uiGROUP(group_id, False, Nothing, Nothing), group_id)
            End If

            ' draw group caption
            '
            If Not RectangleF.Intersect(g.VisibleClipBounds, RowRect).IsEmpty Then

                column1.Text = Languages.GetText("{30002,111}")
                column2.Text = Languages.GetText("{1001,13}")
                group_columns = {column1, column2}

                Dim group_items() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, Languages.GetText("{1021,7}"), group_columns, mGroups(group_id).Collapsed, g, RowRect, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                For Each item In group_items

                    Select Case item.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            item.Tag = mGroups(group_id)
                            mTrackedItems.Add(item)

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                            If item.Tip.Length Then
                                item.ToolTip = New Windows.Forms.ToolTip()
                                mTrackedItems.Add(item)
                            End If
                    End Select
                Next
            End If
            dy += RowRect.Height

            ' group items
            '
            If mGroups(group_id).Collapsed = False Then

                'change column text properties
                '
                column1.Format = uiSF_RIGHT
                column1.Font = uiF_BOLD
                column1.BackColor = mBackColor

                column2.Format = uiSF_RIGHT
                ' The second column is switched to normal weight for rows, while the first stays
                ' bold.
                column2.Font = uiF_NORMAL
                column2.BackColor = mBackColor

                ' move to next level
                '
                RowRect.X += uiSIZE_CELL_HEIGHT
                RowRect.Width -= uiSIZE_CELL_HEIGHT

                ' get sorted list
                '
                Dim d As New SortedList(Of String, xml_node)
                For Each item As xml_node In relations.Nodes
                    Dim f As xml_node = Nothing
                    ' Relations to ids that are not in Factions are dropped, so only factions
                    ' known to the game get a row.
                    If Factions.Contains(item("faction")) Then f = Factions(item("faction"))

                    ' only show relationship if faction is in game
                    '
                    If f IsNot Nothing Then

                        Dim faction_id As String = item("faction")
                        Dim faction_name As String = Languages.GetText(f("name"))

                        ' decide on sortmethod value (margin or name)
                        ' 
                        If uiSORT_METHOD = 0 Then faction_id = faction_name & "_" & item("faction")

                        d.Add(faction_id, item)
                    End If
                Next

                For Each i As KeyValuePair(Of String, xml_node) In d
                    Dim relation As xml_node = i.Value
                    ' Looked up again from the sorted entry. Every key that reached d passed the
                    ' Factions.Contains check above.
                    Dim f As xml_node = Factions(relation("faction"))

                    If f IsNot Nothing Then
                        RowRect.Y = dy

                        If Not RectangleF.Intersect(g.VisibleClipBounds, RowRect).IsEmpty Then
                            Dim faction_name As String = GetFactionName(relation("faction"), Nothing)
                            Dim faction_color As Color = uiGetFactionColor(relation("faction"), True)

                            ' Colour bands: a value of -20 or less is red, a value above -20 up to
                            ' -10 is pale red, and anything above -10 is blue. For example, -25 is
                            ' red, -15 is pale red and -5 is blue.
                            Dim relation_factor As Single = ui_GetRelation(relation("relation"))
                            Dim relation_color As Color = Color.Black
                            If relation_factor <= -10.0 Then
                                If relation_factor > -20 Then
                                    relation_color = Color.FromArgb(245, 163, 163)
                                Else
                                    relation_color = Color.Red
                                End If
                            Else
                                relation_color = Color.Blue
                            End If

                            column1.Text = Format(relation_factor, "#0.0")
                            ' Positive values get an explicit plus sign. For example, 3.2 shows as
                            ' "+3.2", while 0 shows as "0.0" and negative values keep their own
                            ' minus sign.
                            If relation_factor > 0.0 Then column1.Text = "+" & column1.Text
                            ' The second column shows the stored relation value converted to
                            ' Single, next to the value from ui_GetRelation in the first column.
                            column2.Text = CSng(relation("relation"))
                            ' A locked relation greys the raw value and puts the Unused icon on
                            ' the first column. Otherwise the icon is cleared, because the column
                            ' objects carry over from the previous row.
                            If relation("locked") Then
                                column1.ForeColor = relation_color
                                column2.ForeColor = Color.Gray
                                column1.Sign = uiSTYLES_STATE_ICON.Unused
                            Else
                                column1.ForeColor = relation_color
                                column2.ForeColor = mForeColor
                                column1.Sign = uiSTYLES_STATE_ICON.NONE
                            End If
                            group_columns = {column1, column2}

                            ' draw row
                            ' 
                            Dim font As Font = uiF_NORMAL
                            ' The player's row is bold so it stands out in the list.
                            If relation("faction") = "player" Then font = uiF_BOLD

                            Dim group_items() As uiTRACKED_ITEM = uiDraw_GroupItem(True, faction_name, group_columns, g,
                                                                                  RowRect, font, mBackColor, faction_color,
                                                                                  False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                            For Each item In group_items
                                Select Case item.Style
                                    Case uiSTYLES_TRACKED_ITEM.StateImage
                                        item.ToolTip = New Windows.Forms.ToolTip()
                                        item.Tip = Languages.GetText("{10002,412}")
                                        mTrackedItems.Add(item)

                                    ' The faction caption is retagged with the faction node under
                                    ' the Faction style. It is always tracked, with or without a
                                    ' tip.
                                    Case uiSTYLES_TRACKED_ITEM.Text                 ' draw faction caption
                                        item.Tag = f
                                        item.Style = uiSTYLES_TRACKED_ITEM.Faction
                                        If item.Tip.Length Then
                                            item.ToolTip = New Windows.Forms.ToolTip()
                                        End If
                                        mTrackedItems.Add(item)

                                    Case uiSTYLES_TRACKED_ITEM.GroupColumn
                                        If item.Tip.Length Then
                                            item.ToolTip = New Windows.Forms.ToolTip()
                                            mTrackedItems.Add(item)
                                        End If

                                    Case uiSTYLES_TRACKED_ITEM.CheckBox            ' draw checkbox
                                        item.Tag = f
                                        item.Tip = "enabled"
                                        mTrackedItems.Add(item)

                                End Select
                            Next
                        End If

                        ' Advanced only for rows that went through the Factions lookup. The same
                        ' condition decides whether a row is drawn.
                        dy += RowRect.Height
                    End If
                Next

            End If

        End If
    End Sub

    ''' <summary>
    ''' Draws a collapsible list of the wares this faction treats as illegal. GetFactionIllegalWares
    ''' returns them as one space-separated string of ware ids. Rows are coloured by transport type
    ''' and sorted by localized name.
    ''' </summary>
    Private Sub Paint_Illegal(g As Graphics, dx As Integer, ByRef dy As Integer, faction As xml_node)
        Dim RowRect As Rectangle = Nothing
        Dim items As String = GetFactionIllegalWares(faction)

        If items IsNot Nothing Then

            ' group header
            '
            RowRect = uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), uiSIZE_GROUP_HEIGHT)

            ' check if group is already in memory
            Dim group_id As String = "illegal"

            If Not mGroups.Contains(group_id) Then
                mGroups.Add(New uiGROUP(group_id, False, Nothing, Nothing), group_id)
            End If

            ' draw group caption
            '
            If Not RectangleF.Intersect(g.VisibleClipBounds, RowRect).IsEmpty Then

                Dim group_items() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, Languages.GetText("{1001,2435}"), Nothing, mGroups(group_id).Collapsed, g, RowRect, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                For Each item In group_items
                    Select Case item.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            item.Tag = mGroups(group_id)
                            mTrackedItems.Add(item)

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                            If item.Tip.Length Then
                                item.ToolTip = New Windows.Forms.ToolTip()
                                mTrackedItems.Add(item)
                            End If
                    End Select
                Next
            End If
            dy += RowRect.Height

            ' group items
            '
            If mGroups(group_id).Collapsed = False Then

                ' add indent
                '
                RowRect.X += uiSIZE_CELL_HEIGHT
                ' Rows are indented by one cell height, like the other group lists.
                RowRect.Width -= uiSIZE_CELL_HEIGHT

                ' get sorted list
                '
                Dim d As New SortedList(Of String, xml_node)

                ' Ids that are not in Wares are skipped, and so are wares whose name text is
                ' Nothing. Two wares with the same localized name would make SortedList.Add throw.
                For Each id As String In items.Split(" ")
                    If Wares.Contains(id) Then
                        Dim ware As xml_node = Wares(id)
                        Dim name As String = Languages.GetText(ware("name"))

                        If name IsNot Nothing Then d.Add(name, ware)
                    End If
                Next

                For Each i As KeyValuePair(Of String, xml_node) In d
                    Dim ware As xml_node = i.Value

                    RowRect.Y = dy
                    If Not RectangleF.Intersect(g.VisibleClipBounds, RowRect).IsEmpty Then
                        ' The row colour comes from the ware's transport value.
                        Dim ware_color As Color = ui_WareTransportColor(ware("transport"))

                        ' draw row
                        ' 
                        Dim group_items() As uiTRACKED_ITEM = uiDraw_GroupItem(True, i.Key, Nothing, g,
                                                                               RowRect, uiF_NORMAL, mBackColor, ware_color,
                                                                               False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                        ' Every region of the row becomes a Ware item tagged with the ware node,
                        ' so the whole row is clickable as that ware.
                        For Each item In group_items
                            item.Style = uiSTYLES_TRACKED_ITEM.Ware
                            item.Tag = ware
                            If item.Tip.Length Then item.ToolTip = New Windows.Forms.ToolTip()
                            mTrackedItems.Add(item)
                        Next
                    End If

                    dy += RowRect.Height
                Next

            End If

        End If
    End Sub
#End Region

#Region "paint coalitions"
    ''' <summary>
    ''' Draws a coalition: its name coloured relative to the player's coalition, a collapsible
    ''' description, an optional relation line and a group listing the complex factions that belong
    ''' to it. It follows the same row and visibility rules as Paint_Faction.
    ''' </summary>
    Private Sub Paint_Coalition(g As Graphics, dx As Integer, ByRef dy As Integer, coalition As xml_node)

        Dim FontBrush As New SolidBrush(mForeColor)
        Dim TrackItem As uiTRACKED_ITEM = Nothing
        Dim RowRect As Rectangle = Nothing
        Dim BarPen As New Pen(Color.LightGray, 1)

        ' coalition name
        '
        RowRect = uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), uiSIZE_CELL_HEIGHT)

        If Not RectangleF.Intersect(g.VisibleClipBounds, RowRect).IsEmpty Then
            Dim name As String = Languages.GetText(coalition("name"))
            ' When the name text does not resolve, the coalition id is shown instead.
            If name Is Nothing Then name = coalition("id")
            ' The colour depends on how this coalition relates to the player's coalition cached by
            ' the Complex setter. It may be Nothing when the player has none.
            Dim c As Color = uiGetCoalitionColor(coalition("id"), mPlayerCoalition)

            uiDRAW_Text(name, g, RowRect, c, mBackColor, uiF_BOLD, uiSF_LEFT, False, False)
        End If
        dy += RowRect.Height

        ' description (collapsable group)
        '
        If coalition("description") IsNot Nothing Then
            RowRect = uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), uiSIZE_GROUP_HEIGHT)

            ' check if group is already in memory
            Dim group_id As String = "description"

            ' This shares the "description" group with Paint_Faction, so both views use one
            ' collapsed state.
            If Not mGroups.Contains(group_id) Then
                mGroups.Add(New uiGROUP(group_id, False, Nothing, Nothing), group_id)
            End If

            ' draw group caption
            '
            If Not RectangleF.Intersect(g.VisibleClipBounds, RowRect).IsEmpty Then

                Dim group_items() As uiTRACKED_ITEM = uiDraw_GroupCaption(True, Languages.GetText("{1001,2404}"), Nothing, mGroups(group_id).Collapsed, g, RowRect, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                For Each item In group_items
                    Select Case item.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            item.Tag = mGroups(group_id)
                            mTrackedItems.Add(item)

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                            If item.Tip.Length Then
                                item.ToolTip = New Windows.Forms.ToolTip()
                                mTrackedItems.Add(item)
                            End If
                    End Select
                Next
            End If
            dy += RowRect.Height

            ' description group items
            '
            If Not mGroups(group_id).Collapsed Then

                ' draw description
                '
                Dim maxwidth As Integer = g.VisibleClipBounds.Width - dx - 5 - 12
                Dim text As String = Languages.GetText(coalition("description"))
                Dim szF As SizeF = g.MeasureString(text, uiF_NORMAL, maxwidth, uiSF_LEFT)

                RowRect = uiGetRectangle(dx + 12, dy, maxwidth, Fix(szF.Height) + 3)
                If Not RectangleF.Intersect(g.VisibleClipBounds, RowRect).IsEmpty Then
                    TrackItem = uiDRAW_Text(text, g, RowRect, mForeColor, mBackColor, uiF_NORMAL, uiSF_LEFT, False, False)
                    TrackItem.Tag = text
                    TrackItem.Style = uiSTYLES_TRACKED_ITEM.ClipboardText
                    If TrackItem.Tip.Length Then
                        TrackItem.ToolTip = New Windows.Forms.ToolTip()
                    End If
                    mTrackedItems.Add(TrackItem)
                End If
                dy += RowRect.Height

                ' draw separator
                '
                g.DrawLine(BarPen, RowRect.X, dy + 1, RowRect.X + RowRect.Width, dy + 1)
                dy += 3
            End If

        End If

        ' relations
        '
        If coalition("relation") IsNot Nothing Then
            RowRect = uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), uiSIZE_CELL_HEIGHT)

            If Not RectangleF.Intersect(g.VisibleClipBounds, RowRect).IsEmpty Then
                ' The relation value is passed through Languages.GetText and drawn after a bold
                ' label, like the faction header rows.
                Dim text As String = Languages.GetText(coalition("relation"))

                TrackItem = uiDRAW_Text(Languages.GetText("{50101,11353}:"), g, RowRect, mForeColor, mBackColor, uiF_BOLD, uiSF_LEFT, False, False)
                RowRect = uiGetRectangle(dx + TrackItem.TrackRect.Width, dy, CInt(g.VisibleClipBounds.Width - dx - 5 - TrackItem.TrackRect.Width), uiSIZE_CELL_HEIGHT)
                TrackItem = uiDRAW_Text(text, g, RowRect, mForeColor, mBackColor, uiF_NORMAL, uiSF_LEFT, False, False)
            End If
            dy += RowRect.Height
        End If

        ' faction coalition users
        Paint_Coalition_Users(g, dx, dy, coalition)

        FontBrush.Dispose()
        BarPen.Dispose()
    End Sub

    ''' <summary>
    ''' Lists the complex factions whose "coalition" value equals this coalition's id, keyed and
    ''' sorted by display name, each with its team name in one wide column. Without a complex, or
    ''' with no members, nothing is drawn and dy is unchanged.
    ''' </summary>
    Private Sub Paint_Coalition_Users(g As Graphics, dx As Integer, ByRef dy As Integer, coalition As xml_node)
        If mComplex IsNot Nothing AndAlso mComplex("universe.factions") IsNot Nothing Then

            ' get all complex factions that are part of coalition
            '
            Dim relations As New SortedList(Of String, xml_node)
            For Each n As xml_node In mComplex("universe.factions").Nodes
                If n("coalition") IsNot Nothing AndAlso n("coalition") = coalition("id") Then
                    Dim relation_name As String = Nothing

                    ' Members without a name text, the id "player" or a visitor value are skipped.
                    ' A repeated name makes SortedList.Add throw.
                    If n("name") IsNot Nothing Then
                        relation_name = Languages.GetText(n("name"))

                    ElseIf n("id") = "player" Then
                        relation_name = GetFactionName("player", Nothing)

                    ElseIf n("visitor") IsNot Nothing Then
                        relation_name = n("visitor")
                    End If
                    ' Names are SortedList keys, so members are listed alphabetically by display
                    ' name.
                    If relation_name IsNot Nothing Then relations.Add(relation_name, n)
                End If
            Next

            ' all done if there is no command
            '
            If relations.Count = 0 Then Exit Sub
            ' Only a placeholder. It is replaced on the next assignment.
            Dim RowRect As New Rectangle(Nothing, Nothing, Nothing, Nothing)

            ' draw command group 
            '
            RowRect = uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), uiSIZE_GROUP_HEIGHT)

            ' column
            Dim column As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, mGroupBackColor, mForeColor, uiSIZE_CELL_WIDTH * 3, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
            Dim columns() As uiGROUP_COLUMN
            Dim group_items() As uiTRACKED_ITEM

            Dim group_id As String = "coalition_command"
            If Not mGroups.Contains(group_id) Then
                mGroups.Add(New uiGROUP(group_id, False, Nothing, Nothing), group_id)
            End If

            ' draw group caption
            '
            If Not RectangleF.Intersect(g.VisibleClipBounds, RowRect).IsEmpty Then

                ' column header
                '
                column.Text = Languages.GetText("{1001,11804}")

                columns = {column}
                group_items = uiDraw_GroupCaption(True, Languages.GetText("{50101,11397}"), columns, mGroups(group_id).Collapsed, g, RowRect, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                For Each item In group_items
                    Select Case item.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            item.Tag = mGroups(group_id)
                            mTrackedItems.Add(item)

                        Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                            If item.Tip.Length Then
                                item.ToolTip = New Windows.Forms.ToolTip()
                                mTrackedItems.Add(item)
                            End If
                    End Select
                Next
            End If
            dy += RowRect.Height
            ' dx is passed ByVal, so this indent affects only the member rows and not the caller's
            ' layout.
            dx += uiSIZE_CELL_HEIGHT

            ' group content
            '
            If Not mGroups(group_id).Collapsed Then
                columns = {column}

                ' change column text properties
                '
                column.BackColor = mBackColor
                column.ForeColor = mForeColor
                column.Format = uiSF_LEFT

                For Each i As KeyValuePair(Of String, xml_node) In relations
                    ' Member rows use the group height rather than the cell height used in other
                    ' lists.
                    RowRect = uiGetRectangle(dx, dy, CInt(g.VisibleClipBounds.Width - dx - 5), uiSIZE_GROUP_HEIGHT)

                    If Not RectangleF.Intersect(g.VisibleClipBounds, RowRect).IsEmpty Then
                        Dim n As xml_node = i.Value
                        Dim relation_name As String = i.Key
                        Dim relation_font As Font = uiF_NORMAL
                        Dim relation_teamname As String = n("teamname")
                        ' Members take the coalition's colour. The player's row uses the player
                        ' faction colour and a bold font instead.
                        Dim relation_color As Color = uiGetCoalitionColor(coalition("id"), mPlayerCoalition)
                        If n("id") = "player" Then
                            relation_color = uiGetFactionColor("player", True)
                            relation_font = uiF_BOLD
                        End If

                        ' draw group item
                        '
                        column.Text = relation_teamname
                        group_items = uiDraw_GroupItem(True, relation_name, columns, g,
                                RowRect, relation_font, mBackColor, relation_color,
                                False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                    End If

                    ' Advanced for every member, visible or not.
                    dy += RowRect.Height
                Next
            End If
        End If
    End Sub
#End Region

#Region "event handler"
    ''' <summary>
    ''' Public entry to force a repaint with the current faction or coalition, for example after the
    ''' underlying data changed.
    ''' </summary>
    Public Sub Update()
        Painting()
    End Sub
#End Region

#Region "getting relations"
    ''' <summary>
    ''' Collects the faction's licences that have a name and no "hidden" tag, keyed by licence id.
    ''' The player faction always yields Nothing, and so does a faction with no usable licences, so
    ''' callers only need to test for Nothing. Collection.Add throws if two licences share an id.
    ''' </summary>
    Private Function GetFactionLicences(faction As xml_node) As Collection
        If faction Is Nothing OrElse faction("licences") Is Nothing Then Return Nothing
        Dim l As New Collection

        ' player is a special case
        '
        If Not faction("id") = "player" Then
            For Each n As xml_node In faction("licences").Nodes
                If n("name") IsNot Nothing AndAlso
                    Not (n("tags") IsNot Nothing AndAlso n("tags").Contains("hidden")) Then
                    l.Add(n, n("id"))
                End If
            Next
        End If
        ' An empty result is turned into Nothing so Paint_Licences skips the whole group.
        If l.Count = 0 Then l = Nothing

        Return l
    End Function

    ''' <summary>
    ''' Builds a fresh "relations" node with one entry per other faction, each holding faction id,
    ''' relation value and an optional locked flag. The complex record replaces the static faction.
    ''' Its own relations are copied first. Incoming relations that other complex factions hold
    ''' toward it then overwrite those entries. Finally, every remaining known faction is filled
    ''' from its own outgoing relation or defaults to 0.0.
    ''' </summary>
    Private Function GetFactionRelations(sourceFaction As xml_node) As xml_node
        If sourceFaction Is Nothing Then Return Nothing

        ' update faction object with complex data
        '
        If mComplex IsNot Nothing AndAlso mComplex("universe.factions") IsNot Nothing Then
            For Each n As xml_node In mComplex("universe.factions").Nodes
                ' The loop has no Exit For, so if several complex records share the id, the last
                ' one replaces sourceFaction. From here on, all lookups read the complex record.
                If CStr(n("id")) = sourceFaction("id") Then sourceFaction = n
            Next
        End If

        ' initialize relations node
        '
        Dim sourceRelations As New xml_node("relations")

        ' add sourcefaction relations
        '
        If sourceFaction("relations") IsNot Nothing Then
            For Each node As xml_node In sourceFaction("relations").Nodes
                Dim n As New xml_node("relation")

                n("faction") = node("faction")
                n("relation") = node("relation")

                ' Entries copied from the source's own list are locked when the source's relations
                ' are locked.
                If sourceFaction("relations.locked") Then
                    n("locked") = 1
                End If

                ' A repeated target in the source's list replaces the earlier entry, so the last
                ' listed value wins.
                If Not sourceRelations.Nodes.Contains(n("faction")) Then
                    sourceRelations.Nodes.Add(n, n("faction"))
                Else
                    sourceRelations.Nodes.Remove(n("faction"))
                    sourceRelations.Nodes.Add(n, n("faction"))
                End If
            Next
        End If

        ' search all factions checking if source faction is relate to them
        '
        If mComplex IsNot Nothing AndAlso mComplex("universe.factions") IsNot Nothing Then
            For Each n As xml_node In mComplex("universe.factions").Nodes
                Dim faction_id As String = n("id")

                ' Only other factions' relations are examined here; the source's own list was
                ' handled above.
                If Not faction_id = sourceFaction("id") AndAlso n("relations") IsNot Nothing Then
                    For Each r As xml_node In n("relations").Nodes
                        If CStr(r("faction")) = sourceFaction("id") Then
                            ' The other faction's value toward the source wins. For example, if
                            ' the source lists B at 5 and complex B lists the source at -3, the
                            ' entry for B ends up at -3. The entry is locked if either side's
                            ' relations are locked.
                            If sourceRelations.Nodes.Contains(faction_id) Then
                                Dim w As xml_node = sourceRelations.Nodes(faction_id)

                                ' update sourcefaction relations
                                '
                                w("faction") = faction_id
                                w("relation") = r("relation")
                                If n("relations.locked") Or sourceFaction("relations.locked") Then w("locked") = 1
                            Else
                                ' add relation to sourcefaction relations
                                '
                                Dim w As New xml_node("relation")
                                w("faction") = faction_id
                                w("relation") = r("relation")
                                If n("relations.locked") Or sourceFaction("relations.locked") Then w("locked") = 1
                                sourceRelations.Nodes.Add(w, faction_id)
                            End If
                        End If
                    Next
                End If
            Next
        End If

        ' add all other factions with default value 0
        '
        For Each n As xml_node In Factions
            Dim faction_id As String = n("id")
            Dim faction_processed As Boolean = False

            If Not faction_id = sourceFaction("id") Then
                If sourceRelations.Nodes.Contains(faction_id) Then
                    ' An entry that already exists keeps its value and can only gain the locked
                    ' flag here.
                    If n("relations.locked") Or sourceFaction("relations.locked") Then
                        CType(sourceRelations.Nodes(faction_id), xml_node)("locked") = 1
                    End If

                Else
                    ' find all relations of faction and check if relation to source faction is explicilty set
                    '
                    If n("relations") IsNot Nothing Then
                        ' With no entry yet, the static faction's own relation toward the source
                        ' is used. If it lists the source more than once, the last listing
                        ' replaces the earlier ones.
                        For Each r As xml_node In n("relations").Nodes
                            If CStr(r("faction")) = sourceFaction("id") Then
                                Dim w As New xml_node("relation")
                                w("faction") = faction_id
                                w("relation") = r("relation")
                                If n("relations.locked") Or sourceFaction("relations.locked") Then w("locked") = 1
                                If sourceRelations.Nodes.Contains(faction_id) Then sourceRelations.Nodes.Remove(faction_id)
                                sourceRelations.Nodes.Add(w, faction_id)
                                faction_processed = True
                            End If
                        Next
                    End If

                    ' add all other factions with default value 0
                    '
                    If Not faction_processed AndAlso Not sourceRelations.Nodes.Contains(faction_id) Then
                        Dim w As New xml_node("relation")
                        w("faction") = faction_id
                        w("relation") = 0.0
                        If n("relations.locked") Or sourceFaction("relations.locked") Then w("locked") = 1
                        sourceRelations.Nodes.Add(w, faction_id)
                    End If

                End If
            End If
        Next

        ' done
        ' 
        Return sourceRelations

    End Function
#End Region

End Class
