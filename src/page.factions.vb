''' <summary>
''' Builds and paints a scrollable, filterable list of factions inside a panel, with factions
''' grouped under their primary race, race-less factions listed loose at the top, and an optional
''' coalitions group. GetFactionGroups rebuilds mGroups from the faction data and the filter mask,
''' reusing collapse states saved in mGroupsState. Painting then walks mGroups into an off-screen
''' buffer, handing each entry to Paint_Group, Paint_Faction or Paint_Coalition; these share a ByRef
''' vertical cursor and record clickable regions in mTrackedItems. Selecting a faction clears the
''' coalition selection and the reverse, and SetSelection expands a faction's group and scrolls it
''' to the middle of the view.
''' </summary>
Public Class page_FactionList : Inherits ui_Page_Template


    ''' <summary>
    ''' Selected faction; the Coalition setter clears it, so it is never set together with
    ''' mCoalition through the properties.
    ''' </summary>
    Private mFaction As xml_node
    Private mCoalition As xml_node
    Private mComplex As xml_node
    ''' <summary>
    ''' Last mask passed to Filtering, or Nothing when the filter is empty; Update reuses it so a
    ''' rebuild keeps the current filter.
    ''' </summary>
    Private mFilterMask As String = Nothing


    ''' <summary>
    ''' Attaches the template's handlers to the panel, scroll bar and filter box. It falls back to
    ''' black on white when there is no panel and zeroes the scroll range until a paint sizes it.
    ''' mGroupsState must exist before GetFactionGroups, which looks up each race key in it.
    ''' </summary>
    Public Sub New(ByVal listContainer As Panel, ByVal listScroll As myVScrollBar, ByVal listFilter As TextBox)

        Container = listContainer
        Scroll = listScroll
        Filter = listFilter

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

        If Scroll IsNot Nothing Then

            listScroll.Value = 0
            listScroll.Maximum = 0
            listScroll.Minimum = 0

            AddHandler Scroll.ValueChanged, AddressOf Scrolling
            AddHandler Scroll.Scrolling, AddressOf Scrolling
        End If

        If Filter IsNot Nothing Then
            ' The text is cleared before TextChanged is hooked, so construction does not trigger
            ' FilterChanged.
            Filter.Text = ""
            AddHandler Filter.TextChanged, AddressOf FilterChanged
        End If

        mGroupsState = New Collection

        GetFactionGroups(module_faction.Factions)

        ' Painting only calls UpdateScroll while this flag is set.
        mEventEnabled = True
    End Sub


    Public Property Faction As xml_node
        Get
            Return mFaction
        End Get
        Set(ByVal value As xml_node)

            ' The repaint happens only when nothing was selected or the id differs. The coalition
            ' is cleared so at most one kind of row shows as selected.
            mEventEnabled = True

            If mFaction Is Nothing OrElse Not (mFaction("id") = value("id")) Then

                mFaction = value
                mCoalition = Nothing
                Painting()

            End If

        End Set
    End Property

    Public Property Coalition As xml_node
        Get
            Return mCoalition
        End Get
        Set(ByVal value As xml_node)

            ' Mirrors the Faction setter: a different coalition id repaints and clears the faction
            ' selection.
            mEventEnabled = True

            If mCoalition Is Nothing OrElse Not (mCoalition("id") = value("id")) Then

                mCoalition = value
                mFaction = Nothing
                Painting()

            End If

        End Set
    End Property


    Public Property Complex As xml_node
        Get
            Return mComplex
        End Get
        Set(ByVal value As xml_node)

            ' Looks for the entry with id "player" under the complex's universe.factions and keeps
            ' its coalition value. The value stays Nothing when there is no such entry or it has
            ' no coalition. Nothing is repainted here.
            mComplex = value
            mPlayerCoalition = Nothing

            If mComplex IsNot Nothing AndAlso mComplex("universe.factions") IsNot Nothing Then

                For Each item As xml_node In mComplex("universe.factions").Nodes

                    If item("id") = "player" Then
                        If item("coalition") Is Nothing Then
                            Exit For
                        Else
                            mPlayerCoalition = item("coalition")
                            Return
                        End If
                    End If

                Next

            End If

        End Set
    End Property

    ''' <summary>
    ''' Draws into a BufferedGraphics sized to the panel's DisplayRectangle and renders it in one
    ''' step. The cursor dy starts at the top padding minus the scroll value: with Padding.Top 4 and
    ''' Scroll.Value 100, the first row sits at y = -96, and only rows crossing the visible clip are
    ''' drawn. When the loop ends, dy is just past the last row, which UpdateScroll uses to size the
    ''' range. Calls from another thread are re-dispatched through Container.Invoke.
    ''' </summary>
    Protected Overrides Sub Painting()


        If Container IsNot Nothing AndAlso Not Container.InvokeRequired Then

            Dim POSITION As Long = 0

            If Scroll IsNot Nothing Then POSITION = Scroll.Value

            Dim dy As Integer, dx As Integer

            dy = Container.Padding.Top - POSITION
            dx = Container.Padding.Left

            InitTrackedItems()

            Dim BufferedGraphics As BufferedGraphics
            Dim GraphicsBuffered As Graphics
            Dim containerGraphics As Graphics = Nothing

            ' If the graphics or the buffer cannot be created, the paint is skipped and only the
            ' container graphics are released.
            Try
                containerGraphics = Container.CreateGraphics
                BufferedGraphics = BufferedGraphicsManager.Current.Allocate(containerGraphics, DirectCast(Container, ScrollableControl).DisplayRectangle)
                GraphicsBuffered = BufferedGraphics.Graphics
            Catch ex As Exception
                If containerGraphics IsNot Nothing Then containerGraphics.Dispose()
                Return
            End Try

            Dim gridPen As New Pen(Color.LightGray, 1)

            GraphicsBuffered.Clear(mBackColor)

            If mGroups IsNot Nothing Then
                For Each item In mGroups
                    If TypeOf (item) Is ui_draw.uiGROUP Then
                        If item.Id = "coalitions" Then
                            Paint_Coalition(GraphicsBuffered, dx, dy, item)
                        Else
                            Paint_Group(GraphicsBuffered, dx, dy, item)
                        End If
                    ElseIf TypeOf (item) Is xml_node Then
                        Paint_Faction(GraphicsBuffered, dx, dy, item)
                    End If
                Next
            End If

            BufferedGraphics.Render(containerGraphics)

            gridPen.Dispose()
            GraphicsBuffered.Dispose()
            BufferedGraphics.Dispose()
            containerGraphics.Dispose()

            If mEventEnabled Then UpdateScroll(POSITION, dy)

        ElseIf Container IsNot Nothing Then
            Container.Invoke(New PaintDelegate(AddressOf Painting))
        End If

    End Sub

    ''' <summary>
    ''' Every caption advances the caller's dy, even when it is off-screen, so later rows keep their
    ''' positions. Children of an expanded, non-empty group are drawn recursively, indented by
    ''' uiSIZE_CELL_HEIGHT. The collapser part is always tracked with the group as its Tag. Text and
    ''' column parts are tracked only when they carry a tip.
    ''' </summary>
    Private Sub Paint_Group(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal group As ui_draw.uiGROUP)

        ' The width of 1 only serves the visibility test; the real width is set once the row is
        ' known to be visible.
        Dim rect As Rectangle = ui_draw.uiGetRectangle(dx, dy, 1, ui_draw.uiSIZE_GROUP_HEIGHT)

        If Not System.Drawing.RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty() Then

            ' The row stretches to 5 pixels short of the right edge of the drawing area.
            rect.Width = g.VisibleClipBounds.Width - dx - 5

            ' The caption is the translated race name plus the item count, for example "name (3)"
            ' for three factions.
            Dim text As String = module_translate.Languages.GetText(group.Tag("name")) & " (" & group.Items.Count & ")"
            Dim arr = ui_draw.uiDraw_GroupCaption(True, text, Nothing, group.Collapsed, g, rect, ui_draw.uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

            For Each item In arr
                Select Case item.Style

                    Case ui_draw.uiSTYLES_TRACKED_ITEM.Text, ui_draw.uiSTYLES_TRACKED_ITEM.GroupColumn, ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser

                        If item.Style = ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser Then
                            item.Tag = group
                            mTrackedItems.Add(item)
                        ElseIf item.Tip.Length Then
                            item.ToolTip = New System.Windows.Forms.ToolTip
                            mTrackedItems.Add(item)
                        End If
                End Select
            Next

        End If

        dy += ui_draw.uiSIZE_GROUP_HEIGHT

        If g Is Nothing Or (Not group.Collapsed And group.Items.Count <> 0) Then

            For Each item In group.Items

                If TypeOf (item) Is ui_draw.uiGROUP Then
                    Paint_Group(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, item)
                ElseIf TypeOf (item) Is xml_node Then
                    Paint_Faction(g, dx + ui_draw.uiSIZE_CELL_HEIGHT, dy, item)
                End If

            Next

        End If

    End Sub

    ''' <summary>
    ''' The search check runs before the visibility test, so a faction outside the view still
    ''' reports where it is. Adding Scroll.Value turns the view-relative dy into a content position:
    ''' dy 40 with scroll 200 records 240.
    ''' </summary>
    Private Sub Paint_Faction(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal faction As xml_node)

        Dim rect As Rectangle = ui_draw.uiGetRectangle(dx, dy, 1, ui_draw.uiSIZE_GROUP_HEIGHT)

        If mItemForSearch IsNot Nothing AndAlso mItemForSearch.Id = faction("id") Then
            mItemForSearch.Position = dy + If(Scroll Is Nothing, 0, Scroll.Value)
            mItemForSearch.Founded = True
        End If

        If Not System.Drawing.RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty() Then


            rect.Width = g.VisibleClipBounds.Width - dx - 5

            Dim selected = False

            If mFaction IsNot Nothing AndAlso (mFaction("id") = faction("id")) Then
                selected = True
            End If

            Dim text As String = GetFactionName(faction("id"), Nothing)
            Dim textColor As Color = ui_draw.uiGetFactionColor(faction("id"), True)
            Dim textFont As Font = ui_draw.uiF_NORMAL

            ' The player's own faction is shown in bold.
            If faction("id") = "player" Then
                textFont = ui_draw.uiF_BOLD
            End If

            Dim arr = ui_draw.uiDraw_GroupItem(True, text, Nothing, g, rect, textFont, mBackColor, textColor, False, False, False, selected, Nothing, Nothing, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

            For Each item In arr
                Select Case item.Style

                    ' The text part is retagged as a Faction item carrying the node, so
                    ' hit-testing can tell which faction the pointer is over.
                    Case ui_draw.uiSTYLES_TRACKED_ITEM.Text

                        item.Selected = selected
                        item.Tag = faction
                        item.Style = ui_draw.uiSTYLES_TRACKED_ITEM.Faction

                        If item.Tip.Length Then
                            item.ToolTip = New System.Windows.Forms.ToolTip
                        End If
                        mTrackedItems.Add(item)

                    Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupColumn

                        If item.Tip.Length Then
                            item.ToolTip = New System.Windows.Forms.ToolTip
                            mTrackedItems.Add(item)
                        End If

                    ' Checkbox parts are tracked with the faction as Tag and the tip "enabled".
                    Case ui_draw.uiSTYLES_TRACKED_ITEM.CheckBox

                        item.Tag = faction
                        item.Tip = "enabled"
                        mTrackedItems.Add(item)
                End Select
            Next

        End If

        ' rect keeps the height it was built with, so each faction row advances by
        ' uiSIZE_GROUP_HEIGHT.
        dy += rect.Height

    End Sub

    ''' <summary>
    ''' The header count and the rows come from Coalitions itself, not from group.Items. The indent
    ''' is applied by bumping the ByVal dx once, so the caller's dx is unchanged. Each coalition row
    ''' advances dy whether or not it is visible.
    ''' </summary>
    Private Sub Paint_Coalition(ByVal g As Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal group As ui_draw.uiGROUP)

        Dim rect As Rectangle = ui_draw.uiGetRectangle(dx, dy, 1, ui_draw.uiSIZE_GROUP_HEIGHT)

        If Not System.Drawing.RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty() Then

            rect.Width = g.VisibleClipBounds.Width - dx - 5

            ' The caption text is a translation lookup followed by the number of coalitions.
            Dim text As String = module_translate.Languages.GetText("{1001,11803}") & " (" & Coalitions.Count & ")"
            Dim arr = ui_draw.uiDraw_GroupCaption(True, text, Nothing, group.Collapsed, g, rect, ui_draw.uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)

            For Each item In arr
                Select Case item.Style

                    Case ui_draw.uiSTYLES_TRACKED_ITEM.Text, ui_draw.uiSTYLES_TRACKED_ITEM.GroupColumn, ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser

                        If item.Style = ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser Then
                            item.Tag = group
                            mTrackedItems.Add(item)
                        ElseIf item.Tip.Length Then
                            item.ToolTip = New System.Windows.Forms.ToolTip
                            mTrackedItems.Add(item)
                        End If
                End Select
            Next

        End If

        dy += ui_draw.uiSIZE_GROUP_HEIGHT

        dx += ui_draw.uiSIZE_CELL_HEIGHT

        If Not group.Collapsed Then

            For Each item As xml_node In Coalitions

                rect = ui_draw.uiGetRectangle(dx, dy, 1, ui_draw.uiSIZE_GROUP_HEIGHT)

                If Not System.Drawing.RectangleF.Intersect(g.VisibleClipBounds, rect).IsEmpty() Then

                    Dim selected As Boolean = False
                    Dim BACK_COLOR As Color = mBackColor

                    If mCoalition IsNot Nothing AndAlso (mCoalition("id") = item("id")) Then
                        selected = True
                    End If

                    rect.Width = g.VisibleClipBounds.Width - dx - 5

                    Dim text As String = module_translate.Languages.GetText(item("name"))

                    ' A coalition without a translated name shows its id. The player's coalition
                    ' gets a translated marker appended in parentheses.
                    If text Is Nothing Then text = item("id")
                    If mPlayerCoalition IsNot Nothing AndAlso (mPlayerCoalition = item("id")) Then text = text & " (" & module_translate.Languages.GetText("{20203,101}") & ")"

                    Dim textColor As Color = ui_draw.uiGetCoalitionColor(item("id"), mPlayerCoalition)
                    Dim arr = ui_draw.uiDraw_GroupItem(True, text, Nothing, g, rect, ui_draw.uiF_NORMAL, BACK_COLOR, textColor, False, False, False, selected, Nothing, Nothing, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)

                    For Each it In arr

                        Select Case it.Style

                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Text

                                it.Selected = selected
                                it.Tag = item

                                ' The text part becomes a Coalition item tagged with the coalition
                                ' node, the counterpart of the Faction retagging in Paint_Faction.
                                it.Style = ui_draw.uiSTYLES_TRACKED_ITEM.Coalition
                                If it.Tip.Length Then
                                    it.ToolTip = New System.Windows.Forms.ToolTip
                                End If
                                mTrackedItems.Add(it)

                        End Select
                    Next

                End If

                dy += ui_draw.uiSIZE_GROUP_HEIGHT

            Next

        End If

    End Sub


    ''' <summary>
    ''' Clearing Filter.Text raises TextChanged, which is wired to FilterChanged. Without a filter
    ''' box, the groups are rebuilt directly with no mask. It then expands the first top-level group
    ''' that reports holding the faction and paints with mItemForSearch set, so Paint_Faction
    ''' records the row position. Finally it centers that row: position 500, inner height 300 and
    ''' row height 20 give 500 - (300 - 20) / 2 = 360, clamped to the scroll range.
    ''' </summary>
    Public Sub SetSelection(ByVal factionId As String)

        If Filter IsNot Nothing Then
            Filter.Text = ""
        Else
            GetFactionGroups(module_faction.Factions, Nothing)
        End If


        If mGroups IsNot Nothing And Scroll IsNot Nothing Then

            Dim find = False

            mItemForSearch = New ui_Page_Template.SearchingGroupItem(factionId)

            For Each item In mGroups
                If TypeOf (item) Is ui_draw.uiGROUP Then
                    find = CType(item, ui_draw.uiGROUP).ExpandItemGroup(factionId, Nothing, Nothing)
                End If
                If find Then Exit For
            Next

            ' The field is set directly rather than through the Faction setter; the repaint
            ' follows explicitly.
            mFaction = module_faction.Factions(factionId)

            Painting()

            Dim ch = Container.Height - Container.Padding.Top - Container.Padding.Bottom


            Dim pos As Long = mItemForSearch.Position - ((ch - ui_draw.uiSIZE_GROUP_HEIGHT) / 2)

            If pos < Scroll.Minimum Then pos = Scroll.Minimum
            If pos > Scroll.Maximum Then pos = Scroll.Maximum

            Scroll.Value = pos
            ' Cleared so later paints stop recording positions for this id.
            mItemForSearch = Nothing

        End If

    End Sub

    ''' <summary>
    ''' An empty mask counts as no filter. While a filter is active, each group's State is forced to
    ''' False. Its earlier State is saved in RestoreToState only if nothing is saved yet, so later
    ''' keystrokes keep the state from before filtering began. Clearing the filter copies the saved
    ''' states back and empties RestoreToState.
    ''' </summary>
    Protected Overrides Sub Filtering(ByVal mask As String)

        If mask.Length = 0 Then mask = Nothing

        mFilterMask = mask

        ' restore to the collapsed status before filtering was applied
        If mask Is Nothing Then

            For Each item As ui_Page_Template.GroupState In mGroupsState
                If item.RestoreToState IsNot Nothing Then
                    item.State = item.RestoreToState
                    item.RestoreToState = Nothing
                End If
            Next

            ' first time applied filtering
        Else
            For Each item As ui_Page_Template.GroupState In mGroupsState
                If item.RestoreToState Is Nothing Then item.RestoreToState = item.State
                item.State = False
            Next
        End If


        GetFactionGroups(module_faction.Factions, mask)

        Painting()

    End Sub

    ''' <summary>
    ''' Rebuilds from the current faction data with the last mask, then repaints.
    ''' </summary>
    Public Sub Update()
        GetFactionGroups(module_faction.Factions, mFilterMask)
        Painting()
    End Sub

    ''' <summary>
    ''' For each race, it reuses or creates a group keyed "race_" plus the race id, carrying over
    ''' its saved state. It fills the group with the source factions whose primaryrace matches and
    ''' that pass CheckFilterMask, sorted by key. Races with no matching factions are left out.
    ''' Factions with no primaryrace are then taken from module_faction.Factions rather than from
    ''' source and placed ahead of the race groups.
    ''' </summary>
    Public Sub GetFactionGroups(ByVal source As Collection, Optional ByVal mask As String = Nothing)

        mGroups = New Collection


        If source IsNot Nothing Then

            Dim counter As Long = 0

            ' The mask is lowercased once here; the name and id comparisons below lowercase the
            ' other side.
            If mask IsNot Nothing Then mask = mask.ToLower()

            Dim sorted2 As New SortedList(Of String, ui_draw.uiGROUP)

            For Each raceItem As xml_node In module_faction.Races

                Dim key As String = "race_" & raceItem("id")
                Dim state As Boolean = False

                If mGroupsState.Contains(key) Then state = mGroupsState(key).state

                SetGroup(key, state, True)


                Dim grp As ui_draw.uiGROUP = mGroups(key)
                grp.Tag = raceItem

                Dim skey As String = raceItem("id")

                ' With text sorting, races are ordered by translated name, and the appended id
                ' keeps two races with the same name from clashing as SortedList keys.
                If uiSORT_METHOD = enumSortMethod.text Then
                    skey = module_translate.Languages.GetText(raceItem("name")) & "_" & raceItem("id")
                End If

                Dim sorted As New SortedList(Of String, xml_node)

                For Each item As xml_node In source

                    Dim facId As String = item("id")

                    If Not (item("primaryrace") = raceItem("id")) Then Continue For

                    Dim factionName As String = module_translate.Languages.GetText(item("name"))

                    If factionName Is Nothing Then factionName = item("id")
                    ' With text sorting, the key becomes "name_id", for example "Alpha_f1" instead
                    ' of "f1", so factions list alphabetically by display name.
                    If uiSORT_METHOD = enumSortMethod.text Then facId = factionName & "_" & item("id")

                    If main.CheckFilterMask(mask, item, factionName) Then
                        counter += 1
                        sorted.Add(facId, item)
                    End If
                Next


                For Each item In sorted
                    grp.Items.Add(item.Value, item.Value("id"))
                Next

                ' Any nonzero count passes; empty race groups are never added to sorted2.
                If grp.Items.Count Then
                    sorted2.Add(skey, grp)
                End If

            Next

            ' Whatever SetGroup put into mGroups is discarded, and the groups are added back in
            ' sorted-key order, keyed by group Id.
            mGroups.Clear()
            For Each item In sorted2
                mGroups.Add(item.Value, item.Value.Id)
            Next

            If module_faction.Factions IsNot Nothing Then

                Dim sorted As New SortedList(Of String, xml_node)

                For Each item As xml_node In module_faction.Factions

                    If item("primaryrace") IsNot Nothing Then Continue For

                    Dim facId As String = item("id")
                    Dim factionName As String = module_translate.Languages.GetText(item("name"))

                    If factionName Is Nothing Then factionName = item("id")
                    If uiSORT_METHOD = enumSortMethod.text Then facId = factionName & "_" & item("id")

                    If mask IsNot Nothing Then
                        ' A mask like "id=abc" matches ids containing the text after the first
                        ' "=", trimmed. Any other mask must appear in the lowercased display name.
                        If mask.Contains("id=") Then
                            If Not item("id").ToLower.Contains(mask.Split("=")(1).Trim()) Then
                                Continue For
                            End If
                        ElseIf Not (factionName.ToLower.Contains(mask)) Then
                            Continue For
                        End If
                    End If

                    sorted.Add(facId, item)
                Next

                ' Walking the sorted list backwards and inserting each entry before position 1
                ' leaves them in ascending order at the front. For a, b, c with race groups
                ' present: c goes first, then b before c, then a before b, giving a, b, c followed
                ' by the race groups.
                For Each item In sorted.Reverse
                    Dim xnode As xml_node = item.Value
                    If mGroups.Count = 0 Then mGroups.Add(xnode, xnode("id")) Else mGroups.Add(xnode, xnode("id"), 1)
                Next

            End If

            ' add coalitions
            If globalVenturesEnabled And Coalitions.Count > 0 And mask Is Nothing Then

                Dim key As String = "coalitions"
                Dim state As Boolean = False

                If mGroupsState.Contains(key) Then state = mGroupsState(key).state

                SetGroup(key, state, True)

                Dim grp As ui_draw.uiGROUP = mGroups(key)

            End If


        End If

    End Sub


End Class
