''' <summary>
''' Renders either a faction or a coalition on the container panel as stacked rows and collapsible
''' groups, laid out top to bottom by a running y offset. Rows that land inside the visible area are
''' also added to mTrackedItems for mouse handling. Each setter clears the other selection, so
''' mFaction and mCoalition are never both set by these setters.
''' </summary>
Public Class page_FactionProperties
    Inherits X4Builder.ui_Page_Template
    ''' <summary>
    ''' Selected faction node. It is set by the Faction property and cleared when a different
    ''' coalition is assigned.
    ''' </summary>
    Private mFaction As xml_node
    ''' <summary>
    ''' Selected coalition node. It is cleared whenever Faction is assigned, and that includes the
    ''' reassignment done by the Complex setter.
    ''' </summary>
    Private mCoalition As xml_node
    ''' <summary>
    ''' Loaded universe. Its "universe.factions" list supplies the diplomacy state, player licences,
    ''' merged relations and coalition members. When it is Nothing, those parts of the page are
    ''' skipped.
    ''' </summary>
    Private mComplex As xml_node
    ''' <summary>
    ''' The first entry with id "player" found in mComplex, used to mark licences the player already
    ''' holds. It is reset to Nothing on every Complex assignment before the search runs.
    ''' </summary>
    Private mPlayerFaction As xml_node

    ''' <summary>
    ''' Colours start as black on white and are replaced by the container's own colours when a
    ''' container exists. Without a container nothing is ever painted, because Painting checks for
    ''' one first.
    ''' </summary>
    Sub New(ByVal container As Windows.Forms.Panel, ByVal scroll As myVScrollBar)
        Me.Container = container : Me.Scroll = scroll
        Me.mForeColor = System.Drawing.Color.Black
        Me.mBackColor = System.Drawing.Color.White

        'Initialize events
        If Me.Container IsNot Nothing Then
            Me.mForeColor = Me.Container.ForeColor
            Me.mBackColor = Me.Container.BackColor
            AddHandler Me.Container.Paint, AddressOf Paint
            AddHandler Me.Container.MouseMove, AddressOf Me.MouseMove
            AddHandler Me.Container.MouseLeave, AddressOf Me.MouseLeave
            AddHandler Me.Container.MouseWheel, AddressOf Me.MouseWheel
            AddHandler Me.Container.MouseClick, AddressOf Me.MouseClick
        End If
        If Me.Scroll IsNot Nothing Then
            ' Value and range are reset to zero so nothing is scrollable before the first paint.
            ' Both ValueChanged and Scrolling are routed to the same Scrolling handler.
            scroll.Value = 0
            scroll.Maximum = 0
            scroll.Minimum = 0
            AddHandler Scroll.ValueChanged, AddressOf Scrolling
            AddHandler Scroll.Scrolling, AddressOf Scrolling
        End If
        ' Group collapse states are kept in mGroups for the whole life of the page. A group
        ' collapsed while one faction is shown stays collapsed after another faction is selected.
        Me.mGroupsState = New Collection
        Me.mGroups = New Collection
        Me.mEventEnabled = True
    End Sub

    ''' <summary>
    ''' Accepts a faction node, or an id string that is looked up in Factions. Every assignment
    ''' clears the coalition, rewinds the scroll to the top and repaints, even when the same faction
    ''' is assigned again.
    ''' </summary>
    Public Property Faction As Object
        Get
            Return mFaction
        End Get
        Set(ByVal value As Object)
            Me.mEventEnabled = True

            If TypeOf value Is String Then value = Factions(value)
            Me.mFaction = value
            Me.mCoalition = Nothing

            'Update scroll
            Me.mEventEnabled = False
            If Me.Scroll IsNot Nothing Then Me.Scroll.Value = 0
            Me.mEventEnabled = True

            'Paint
            Painting()
        End Set
    End Property

    ''' <summary>
    ''' Unlike Faction, this keeps the scroll position. It does nothing at all when the new
    ''' coalition has the same id as the current one.
    ''' </summary>
    Public Property Coalition As xml_node
        Get
            Return mCoalition
        End Get
        Set(ByVal value As xml_node)
            Me.mEventEnabled = True

            ' The comparison reads value("id"), so value is used as a node here. The first
            ' assignment always passes because mCoalition starts as Nothing.
            If mCoalition Is Nothing OrElse Not mCoalition("id") = value("id") Then
                Me.mCoalition = value
                Me.mFaction = Nothing
                'Paint
                Painting()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stores the universe, finds its player faction, then reassigns mFaction through the Faction
    ''' setter to repaint. That reassignment also clears mCoalition and rewinds the scroll, so a
    ''' coalition on display is dropped whenever Complex changes.
    ''' </summary>
    Public Property Complex As xml_node
        Get
            Return mComplex
        End Get
        Set(ByVal value As xml_node)
            Me.mComplex = value

            'Reset player settings
            Me.mPlayerFaction = Nothing
            Me.mPlayerCoalition = Nothing

            'Initialize values
            If Me.mComplex IsNot Nothing AndAlso Me.mComplex("universe.factions") IsNot Nothing Then
                ' The search stops at the first "player" entry.
                For Each faction As xml_node In Me.mComplex("universe.factions").Nodes
                    If faction("id") = "player" Then
                        Me.mPlayerFaction = faction
                        'Get player coalition
                        If faction("coalition") IsNot Nothing Then
                            ' mPlayerCoalition is overwritten only when the player entry has a
                            ' coalition. If there is no player entry, or it has no coalition, it
                            ' stays Nothing.
                            Me.mPlayerCoalition = faction("coalition")
                        End If
                        Exit For
                    End If
                Next
            End If

            'Refresh view
            Me.Faction = Me.mFaction
        End Set
    End Property

    ''' <summary>
    ''' Draws the whole page into an off-screen buffer, then copies it to the panel in one step.
    ''' InitTrackedItems runs before any Paint_ method, because those methods add this paint's
    ''' clickable and tooltip items to mTrackedItems. The y offset is passed by reference through
    ''' the Paint_ methods, which add the height of every row, visible or not. Its final value
    ''' therefore reflects the full content height and is handed to UpdateScroll, unless events are
    ''' disabled.
    ''' </summary>
    Protected Overrides Sub Painting()
        If Me.Container IsNot Nothing Then
            ' A call made on another thread is re-run on the control's thread through Invoke, and
            ' the current call returns.
            If Me.Container.InvokeRequired Then
                Me.Container.Invoke(New PaintDelegate(AddressOf Painting))
                Exit Sub
            End If

            'Set clipping
            Dim vScroll As Long = 0
            ' The content start is the top padding minus the scroll value. Example: padding top 4
            ' and scroll value 120 give a start of -116, so content 120 pixels down lands on the
            ' padding line.
            If Me.Scroll IsNot Nothing Then vScroll = Me.Scroll.Value

            'Starting points
            Dim vDY As Integer = Me.Container.Padding.Top - vScroll
            Dim vDX As Integer = Me.Container.Padding.Left

            'Initialize tracking
            Me.InitTrackedItems()

            'Create a pen
            Dim vPen As System.Drawing.Pen = New System.Drawing.Pen(Drawing.Color.LightGray, 1)

            'Get graphics
            Dim vBuffer As System.Drawing.BufferedGraphics
            Dim vGraphics As System.Drawing.Graphics
            Dim vContainerGraphics As System.Drawing.Graphics = Nothing
            Try
                vContainerGraphics = Me.Container.CreateGraphics
                ' The buffer covers the container's DisplayRectangle. Its VisibleClipBounds are
                ' what every row is tested against to decide whether it is drawn and tracked.
                vBuffer = Drawing.BufferedGraphicsManager.Current.Allocate(vContainerGraphics, Me.Container.DisplayRectangle)
                vGraphics = vBuffer.Graphics
            Catch ex As Exception 'Just in case anything happens with the graphics
                ' If the buffer cannot be allocated, the panel keeps its previous image and the
                ' scroll range is not recalculated.
                If vContainerGraphics IsNot Nothing Then vContainerGraphics.Dispose()
                Exit Sub
            End Try

            'Clear canvas
            vGraphics.Clear(Me.mBackColor)

            'Paint faction
            If mFaction IsNot Nothing Then Paint_Faction(vGraphics, vDX, vDY, mFaction)

            'Paint coalition
            If mCoalition IsNot Nothing Then Paint_Coalition(vGraphics, vDX, vDY, mCoalition)

            'Flush graphics
            vBuffer.Render(vContainerGraphics)

            'Cleanup
            vPen.Dispose()
            vGraphics.Dispose()
            vBuffer.Dispose()
            vContainerGraphics.Dispose()

            'Update scroll
            If Me.mEventEnabled = True Then UpdateScroll(vScroll, vDY)
        End If
    End Sub

#Region "Painting"
    ''' <summary>
    ''' Stacks the faction rows in a fixed order: name and id, race, police faction, diplomacy
    ''' state, description group, then the licences, relations and illegal wares groups, each
    ''' continuing from the dy the previous one left. Every row's height is added to dy whether or
    ''' not it intersected the visible bounds, so rows below keep the same position at any scroll
    ''' value.
    ''' </summary>
    Private Sub Paint_Faction(ByVal g As Drawing.Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal faction As xml_node)
        'Create a solid brush & pen
        Dim vBrush As New System.Drawing.SolidBrush(mForeColor)
        Dim vPen As New System.Drawing.Pen(Drawing.Color.LightGray, 1)

        'Initialize variables
        Dim tracked As uiTRACKED_ITEM = Nothing
        Dim vRectDraw As New Drawing.Rectangle

        'Get Faction Name
        vRectDraw = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_CELL_HEIGHT)
        If Not Drawing.RectangleF.Intersect(g.VisibleClipBounds, vRectDraw).IsEmpty Then
            ' The name is drawn with a trailing colon, and the id starts right after the measured
            ' width of that text. The id is tracked as ClipboardText, tagged with the id.
            tracked = uiDRAW_Text(GetFactionName(faction("id"), Nothing) & ":", g, vRectDraw, Me.mForeColor, mBackColor, uiF_BOLD, uiSF_LEFT, False, False)
            vRectDraw.X += tracked.TrackRect.Width : vRectDraw.Width -= tracked.TrackRect.Width
            tracked = uiDRAW_Text(faction("id"), g, vRectDraw, Drawing.Color.Green, mBackColor, uiF_NORMAL, uiSF_LEFT, False, False)
            tracked.Tag = faction("id")
            tracked.Style = uiSTYLES_TRACKED_ITEM.ClipboardText
            Me.mTrackedItems.Add(tracked)
        End If
        dy += vRectDraw.Height

        'Get Faction Race
        If faction("primaryrace") IsNot Nothing Then
            vRectDraw = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_CELL_HEIGHT)
            If Not Drawing.RectangleF.Intersect(g.VisibleClipBounds, vRectDraw).IsEmpty Then
                ' Races and Factions are indexed directly with the stored id; only the presence of
                ' the attribute is checked beforehand.
                Dim vRace As xml_node = Races(faction("primaryrace"))
                Dim vRaceName As String = Languages.GetText(vRace("name"))
                tracked = uiDRAW_Text(Languages.GetText("{1001,2406}:"), g, vRectDraw, Me.mForeColor, mBackColor, uiF_BOLD, uiSF_LEFT, False, False)
                ' The value rectangle starts where the bold label ended: the label's tracked width
                ' is added to x and subtracted from the width. Example: with dx 4, visible width
                ' 300 and a label 60 wide, the value gets x 64 and width 300 - 4 - 5 - 60 = 231.
                vRectDraw = uiGetRectangle(dx + tracked.TrackRect.Width, dy, g.VisibleClipBounds.Width - dx - 5 - tracked.TrackRect.Width, uiSIZE_CELL_HEIGHT)
                uiDRAW_Text(vRaceName, g, vRectDraw, Me.mForeColor, mBackColor, uiF_NORMAL, uiSF_LEFT, False, False)
            End If
            dy += vRectDraw.Height
        End If

        'Get Faction Police
        If faction("policefaction") IsNot Nothing Then
            vRectDraw = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_CELL_HEIGHT)
            If Not Drawing.RectangleF.Intersect(g.VisibleClipBounds, vRectDraw).IsEmpty Then
                Dim vPolice As xml_node = Factions(faction("policefaction"))
                Dim vPoliceColor As Drawing.Color = uiGetFactionColor(vPolice("id"), True)
                Dim vPoliceName As String = GetFactionName(faction("policefaction"), Nothing)
                tracked = uiDRAW_Text(Languages.GetText("{1001,3213}:"), g, vRectDraw, Me.mForeColor, mBackColor, uiF_BOLD, uiSF_LEFT, False, False)
                vRectDraw = uiGetRectangle(dx + tracked.TrackRect.Width, dy, g.VisibleClipBounds.Width - dx - 5 - tracked.TrackRect.Width, uiSIZE_CELL_HEIGHT)
                tracked = uiDRAW_Text(vPoliceName, g, vRectDraw, vPoliceColor, mBackColor, uiF_NORMAL, uiSF_LEFT, False, False)
                ' Among the race and police rows, only the police name is tracked: as a
                ' FactionLink tagged with the police faction node.
                tracked.Tag = vPolice : tracked.Style = uiSTYLES_TRACKED_ITEM.FactionLink
                Me.mTrackedItems.Add(tracked)
            End If
            dy += vRectDraw.Height
        End If

        'Get Faction Diplomacy Status
        If DiplomacyEnabled And Me.mComplex IsNot Nothing AndAlso Me.mComplex("universe.factions") IsNot Nothing Then
            ' This row appears only when diplomacy is enabled and a universe is loaded. The text
            ' stays at the default label unless this faction's universe entry has diplomacy.active
            ' equal to 1. In that case it shows a fixed label when the diplomacy node has no
            ' children. Otherwise it shows the name of child Nodes(1), coloured by that child's
            ' owner faction.
            Dim vDiplomacyState As String = Languages.GetText("{1001,12813}") 'Undefined state
            Dim vDiplomacyStateColor As System.Drawing.Color = Me.mForeColor
            For Each present As xml_node In Me.mComplex("universe.factions").Nodes
                If present("id") = faction("id") And present("diplomacy.active") IsNot Nothing Then
                    If present("diplomacy.active") = 1 Then
                        If present("diplomacy").Nodes.Count = 0 Then
                            vDiplomacyState = Languages.GetText("{1001,12812}")
                        Else
                            Dim vState As xml_node = present("diplomacy").Nodes(1)
                            vDiplomacyState = vState("name")
                            vDiplomacyStateColor = uiGetFactionColor(vState("owner"), True)
                        End If
                    End If
                    ' The loop stops at the first entry with this id that has diplomacy.active,
                    ' whatever that value is.
                    Exit For
                End If
            Next

            'Paint state
            vRectDraw = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_CELL_HEIGHT)
            If Not Drawing.RectangleF.Intersect(g.VisibleClipBounds, vRectDraw).IsEmpty Then
                tracked = uiDRAW_Text(Languages.GetText("{1001,12803}:"), g, vRectDraw, Me.mForeColor, mBackColor, uiF_BOLD, uiSF_LEFT, False, False)
                vRectDraw = uiGetRectangle(dx + tracked.TrackRect.Width, dy, g.VisibleClipBounds.Width - dx - 5 - tracked.TrackRect.Width, uiSIZE_CELL_HEIGHT)
                uiDRAW_Text(vDiplomacyState, g, vRectDraw, vDiplomacyStateColor, mBackColor, uiF_NORMAL, uiSF_LEFT, False, False)
            End If
            dy += vRectDraw.Height
        End If

        'Get Faction Description
        If faction("description") IsNot Nothing Then
            ' The group key "description" is also used by Paint_Coalition, so collapsing the
            ' description here collapses it on coalition pages too.
            vRectDraw = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
            Dim vGroup As String = "description"
            'Initialize group
            If Not Me.mGroups.Contains(vGroup) Then Me.mGroups.Add(New uiGROUP(vGroup, False, Nothing, Nothing), vGroup)
            If Not Drawing.RectangleF.Intersect(g.VisibleClipBounds, vRectDraw).IsEmpty Then
                'Get Caption
                For Each tracked In uiDraw_GroupCaption(True, Languages.GetText("{1001,2404}"), Nothing, mGroups(vGroup).Collapsed, g, vRectDraw, uiF_BOLD, Me.mGroupBackColor, Me.mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                    ' The caption returns several tracked items. The collapser is tagged with its
                    ' uiGROUP, so a click on it can reach that group's Collapsed state. Text and
                    ' column items are kept only when their tip is non-empty: in a single-line If,
                    ' both the ToolTip assignment and the Add depend on the condition.
                    Select Case tracked.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            tracked.Tag = Me.mGroups(vGroup)
                            Me.mTrackedItems.Add(tracked)
                        Case uiSTYLES_TRACKED_ITEM.Text, uiSTYLES_TRACKED_ITEM.GroupColumn
                            If tracked.Tip.Length <> 0 Then tracked.ToolTip = New ToolTip : Me.mTrackedItems.Add(tracked)
                    End Select
                Next
            End If
            dy += vRectDraw.Height

            'Draw group
            If Not Me.mGroups(vGroup).Collapsed Then
                ' The text width leaves 5 pixels on the right and a 12 pixel indent. MeasureString
                ' wraps at that width, so the height covers every wrapped line. Example: a
                ' measured height of 47.6 becomes Fix 47 plus 3, a 50 pixel row.
                Dim vDit As Integer = g.VisibleClipBounds.Width - dx - 5 - 12
                Dim vDescription As String = Languages.GetText(faction("description"))
                Dim vHeight As SizeF = g.MeasureString(vDescription, uiF_NORMAL, vDit, uiSF_LEFT)
                vRectDraw = uiGetRectangle(dx + 12, dy, vDit, Fix(vHeight.Height) + 3)
                If Not Drawing.RectangleF.Intersect(g.VisibleClipBounds, vRectDraw).IsEmpty Then
                    tracked = uiDRAW_Text(vDescription, g, vRectDraw, Me.mForeColor, mBackColor, uiF_NORMAL, uiSF_LEFT, False, False)
                    tracked.Tag = vDescription : tracked.Style = uiSTYLES_TRACKED_ITEM.ClipboardText
                    If tracked.Tip.Length <> 0 Then tracked.ToolTip = New ToolTip
                    Me.mTrackedItems.Add(tracked)
                End If
                ' The separator is drawn one pixel below the text, and dy then moves 3 more pixels
                ' so the next group starts past it.
                dy += vRectDraw.Height : g.DrawLine(vPen, vRectDraw.X, dy + 1, vRectDraw.X + vRectDraw.Width, dy + 1) : dy += 3
            End If
        End If

        'Get Faction Paint Licences
        Paint_Licences(g, dx, dy, faction)

        'Get Faction Relations
        Paint_Relations(g, dx, dy, faction)

        'Get Faction Illegal wares
        Paint_Illegal(g, dx, dy, faction)

        'Release objects
        vBrush.Dispose()
        vPen.Dispose()
    End Sub

    ''' <summary>
    ''' Draws a caption with two columns, then one row per licence, sorted according to
    ''' uiSORT_METHOD. When GetFactionLicences returns Nothing, not even the caption is drawn and dy
    ''' is unchanged.
    ''' </summary>
    Private Sub Paint_Licences(ByVal g As Drawing.Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal faction As xml_node)
        'Declare drawing rectangle
        Dim vRectDraw As New Drawing.Rectangle

        'Get known faction licences
        Dim vFactionLicences As Collection = GetFactionLicences(faction)

        'Make sure at least one licence exists for this faction
        If vFactionLicences Is Nothing Then Exit Sub

        'Draw caption
        vRectDraw = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        ' The two column objects are reused. They are first styled for the caption, then restyled
        ' after it, and their text is replaced on every row.
        Dim vColPrice As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, Me.mGroupBackColor, Me.mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim vColMinRep As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, Me.mGroupBackColor, Me.mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim vGroup As String = "licences"
        If Not Me.mGroups.Contains(vGroup) Then Me.mGroups.Add(New uiGROUP(vGroup, False, Nothing, Nothing), vGroup)
        If Not Drawing.RectangleF.Intersect(g.VisibleClipBounds, vRectDraw).IsEmpty Then
            vColPrice.Text = Languages.GetText("{1001,2429}")
            vColMinRep.Text = Languages.GetText("{1001,37}")
            For Each tracked As uiTRACKED_ITEM In uiDraw_GroupCaption(True, Languages.GetText("{1001,62}"), New uiGROUP_COLUMN() {vColPrice, vColMinRep}, mGroups(vGroup).Collapsed, g, vRectDraw, uiF_BOLD, Me.mGroupBackColor, Me.mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                Select Case tracked.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        tracked.Tag = Me.mGroups(vGroup)
                        Me.mTrackedItems.Add(tracked)
                    Case uiSTYLES_TRACKED_ITEM.Text, uiSTYLES_TRACKED_ITEM.GroupColumn
                        If tracked.Tip.Length <> 0 Then tracked.ToolTip = New ToolTip : Me.mTrackedItems.Add(tracked)
                End Select
            Next
        End If
        dy += vRectDraw.Height

        'End in case the group is collapsed
        If Me.mGroups(vGroup).Collapsed Then Exit Sub

        'Update column format
        vColPrice.Format = uiSF_RIGHT : vColPrice.Font = uiF_BOLD : vColPrice.BackColor = Me.mBackColor
        ' After the caption, the columns switch to right alignment, bold and the page background
        ' so rows differ from the header. Rows are also indented by one cell height; each row's Y
        ' is set inside the loop.
        vColMinRep.Format = uiSF_RIGHT : vColMinRep.Font = uiF_BOLD : vColMinRep.BackColor = Me.mBackColor
        vRectDraw.X += uiSIZE_CELL_HEIGHT : vRectDraw.Width -= uiSIZE_CELL_HEIGHT

        'Sort faction licences
        Dim vFles As New System.Collections.Generic.SortedList(Of String, xml_node)
        For Each licence As xml_node In vFactionLicences
            Dim vSortKey As String = licence("type")
            Dim vLicence As String = Languages.GetText(licence("name"))
            If vLicence Is Nothing Then Continue For
            ' When uiSORT_METHOD is Name, rows sort by localized name with the type appended;
            ' otherwise they sort by type alone. Example: name "Alpha" with type "t1" gives the
            ' key "Alpha_t1". SortedList.Add throws if two licences produce the same key.
            If uiSORT_METHOD = uiSortMethods.Name Then vSortKey = vLicence & "_" & licence("type")
            vFles.Add(vSortKey, licence)
        Next

        'Paint licences
        For Each fle As System.Collections.Generic.KeyValuePair(Of String, xml_node) In vFles
            Dim objectFile As xml_node = fle.Value
            vRectDraw.Y = dy
            If Not Drawing.RectangleF.Intersect(g.VisibleClipBounds, vRectDraw).IsEmpty Then
                'Get Licence Name
                Dim vLicence As String = Languages.GetText(objectFile("name"))

                'Get Faction color
                Dim vFactionColor As Drawing.Color = uiGetFactionColor(faction("id"), True)

                'Initialize mark sign
                Dim vMark As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.NONE

                'Check if the licence is present for the player faction
                If mPlayerFaction IsNot Nothing AndAlso mPlayerFaction("licences") IsNot Nothing Then
                    ' The mark becomes Produced when any player licence has the same type and its
                    ' factions value contains this faction's id.
                    For Each licence As xml_node In mPlayerFaction("licences").Nodes
                        If licence("type") = objectFile("type") AndAlso licence("factions").Contains(faction("id")) Then
                            vMark = uiSTYLES_STATE_ICON.Produced : Exit For
                        End If
                    Next
                End If

                'Hidden licences
                If objectFile("tags") IsNot Nothing AndAlso objectFile("tags").Contains("hidden") Then
                    ' A hidden tag greys the row and replaces the mark, overriding a Produced
                    ' mark.
                    vFactionColor = Drawing.Color.Gray
                    vMark = uiSTYLES_STATE_ICON.StationDisabled
                End If


                'Update column values
                vColPrice.Text = ui_GetRelation(objectFile("minrelation"))
                ' The format pattern puts a space between each group of three digits of the price.
                vColMinRep.Text = Format(objectFile("price"), "### ### ##0")

                'Get item
                Dim vGrpCol() As uiGROUP_COLUMN = New uiGROUP_COLUMN() {vColPrice, vColMinRep}
                ' Items returned for the row are filtered by style. The state icon is tracked with
                ' a tooltip only when vMark equals 0. Text and column items are tracked only when
                ' Tip.Length is non-zero, which converts to True. A checkbox is tagged with the
                ' faction and its tip is set to "enabled".
                For Each track As uiTRACKED_ITEM In uiDraw_GroupItem(True, vLicence, vGrpCol, g, vRectDraw, uiF_NORMAL, Me.mBackColor, vFactionColor, False, False, False, False, Nothing, Nothing, vMark, Nothing, Nothing, True)
                    Select Case track.Style
                        Case uiSTYLES_TRACKED_ITEM.StateImage
                            If vMark = 0 Then
                                track.ToolTip = New ToolTip : track.Tip = Languages.GetText("{10002,274}") : Me.mTrackedItems.Add(track)
                            End If
                        Case uiSTYLES_TRACKED_ITEM.Text, uiSTYLES_TRACKED_ITEM.GroupColumn
                            If track.Tip.Length Then track.ToolTip = New ToolTip : Me.mTrackedItems.Add(track)
                        Case uiSTYLES_TRACKED_ITEM.CheckBox
                            track.Tag = faction : track.Tip = "enabled" : Me.mTrackedItems.Add(track)
                    End Select
                Next
            End If
            ' dy grows for every sorted licence, drawn or not, which keeps the content height
            ' exact for scrolling.
            dy += vRectDraw.Height
        Next
    End Sub

    ''' <summary>
    ''' Shows the relation of every other faction with this one, built by GetFactionRelations. Each
    ''' row has a converted rating column and a raw value column.
    ''' </summary>
    Private Sub Paint_Relations(ByVal g As Drawing.Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal faction As xml_node)
        'Declare drawing rectangle
        Dim vRectDraw As New Drawing.Rectangle

        'Get known faction relations
        Dim vFactionRelations As xml_node = GetFactionRelations(faction)
        ' The group appears only when the given faction node itself has relation children; the
        ' merged result alone does not make it appear.
        If vFactionRelations Is Nothing OrElse faction("relations") Is Nothing OrElse faction("relations").Nodes.Count = 0 Then Exit Sub

        'Draw caption
        vRectDraw = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        Dim vColRating As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, Me.mGroupBackColor, Me.mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim vColValue As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, Me.mGroupBackColor, Me.mForeColor, uiSIZE_CELL_WIDTH, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
        Dim vGroup As String = "relations"
        If Not Me.mGroups.Contains(vGroup) Then Me.mGroups.Add(New uiGROUP(vGroup, False, Nothing, Nothing), vGroup)
        If Not Drawing.RectangleF.Intersect(g.VisibleClipBounds, vRectDraw).IsEmpty Then
            vColRating.Text = Languages.GetText("{30002,111}")
            vColValue.Text = Languages.GetText("{1001,13}")
            For Each tracked As uiTRACKED_ITEM In uiDraw_GroupCaption(True, Languages.GetText("{1021,7}"), New uiGROUP_COLUMN() {vColRating, vColValue}, mGroups(vGroup).Collapsed, g, vRectDraw, uiF_BOLD, Me.mGroupBackColor, Me.mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                Select Case tracked.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        tracked.Tag = Me.mGroups(vGroup)
                        Me.mTrackedItems.Add(tracked)
                    Case uiSTYLES_TRACKED_ITEM.Text, uiSTYLES_TRACKED_ITEM.GroupColumn
                        If tracked.Tip.Length <> 0 Then tracked.ToolTip = New ToolTip : Me.mTrackedItems.Add(tracked)
                End Select
            Next
        End If
        dy += vRectDraw.Height

        'End in case the group is collapsed
        If Me.mGroups(vGroup).Collapsed Then Exit Sub

        'Update column format
        vColRating.Format = uiSF_RIGHT : vColRating.Font = uiF_BOLD : vColRating.BackColor = Me.mBackColor
        vColValue.Format = uiSF_RIGHT : vColValue.Font = uiF_NORMAL : vColValue.BackColor = Me.mBackColor
        vRectDraw.X += uiSIZE_CELL_HEIGHT : vRectDraw.Width -= uiSIZE_CELL_HEIGHT

        'Sort faction relations
        Dim vFactionList As New System.Collections.Generic.SortedList(Of String, xml_node)
        For Each relation As xml_node In vFactionRelations.Nodes
            Dim vFaction As xml_node = Nothing
            ' Relations pointing to ids missing from Factions are dropped before sorting and take
            ' no row.
            If Factions.Contains(relation("faction")) Then vFaction = Factions(relation("faction"))
            ' Skip non existent factions
            If vFaction Is Nothing Then Continue For
            Dim vSortKey As String = relation("faction")
            Dim vFactionName As String = Languages.GetText(vFaction("name"))
            ' Same key rule as licences: the localized name, "_" and the id when uiSORT_METHOD is
            ' Name, otherwise the id alone.
            If uiSORT_METHOD = uiSortMethods.Name Then vSortKey = vFactionName & "_" & relation("faction")
            vFactionList.Add(vSortKey, relation)
        Next

        'Paint relations
        For Each fcn As System.Collections.Generic.KeyValuePair(Of String, xml_node) In vFactionList
            Dim objectRelation As xml_node = fcn.Value
            Dim objectFaction As xml_node = Factions(objectRelation("faction"))
            If objectFaction Is Nothing Then Continue For
            vRectDraw.Y = dy
            If Not Drawing.RectangleF.Intersect(g.VisibleClipBounds, vRectDraw).IsEmpty Then
                'Get Faction Name
                Dim vFactionName As String = GetFactionName(objectRelation("faction"), Nothing)

                'Get Faction color
                Dim vFactionColor As Drawing.Color = uiGetFactionColor(objectRelation("faction"), True)

                'Get relation color
                Dim vRelation As Single = ui_GetRelation(objectRelation("relation"))
                ' The colour comes from the converted relation: above -10 is blue, above -20 is
                ' pink, otherwise red. Example: -15 is not above -10 but is above -20, so it is
                ' pink; exactly -20 is red.
                Dim vRelationColor As Drawing.Color = Drawing.Color.Black
                If vRelation > -10 Then
                    vRelationColor = Drawing.Color.Blue
                Else
                    If vRelation > -20 Then vRelationColor = Drawing.Color.FromArgb(245, 163, 163) Else vRelationColor = Drawing.Color.Red
                End If
                ' The rating shows one decimal, with a "+" only for positive values. Example: 3.2
                ' gives "+3.2", -12.34 gives "-12.3", and 0 gives "0.0".
                vColRating.Text = Format(vRelation, "#0.0")
                If vRelation > 0 Then vColRating.Text = "+" & vColRating.Text
                ' The value column shows the stored relation, unconverted, as a Single.
                vColValue.Text = CSng(objectRelation("relation"))

                'Update colors
                If objectRelation("locked") Then
                    ' Both branches set the colour and the sign because the column objects carry
                    ' over from the previous row. Locked relations grey the value and add the
                    ' Unused sign; the rating colour is the same either way.
                    vColRating.ForeColor = vRelationColor
                    vColValue.ForeColor = Drawing.Color.Gray
                    vColRating.Sign = uiSTYLES_STATE_ICON.Unused
                Else
                    vColRating.ForeColor = vRelationColor
                    vColValue.ForeColor = Me.mForeColor
                    vColRating.Sign = uiSTYLES_STATE_ICON.NONE
                End If

                'Get item
                Dim vGrpCol() As uiGROUP_COLUMN = New uiGROUP_COLUMN() {vColRating, vColValue}
                ' The player faction's row is drawn bold.
                Dim vFont As Drawing.Font = uiF_NORMAL : If objectRelation("faction") = "player" Then vFont = uiF_BOLD
                For Each track As uiTRACKED_ITEM In uiDraw_GroupItem(True, vFactionName, vGrpCol, g, vRectDraw, vFont, Me.mBackColor, vFactionColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                    Select Case track.Style
                        Case uiSTYLES_TRACKED_ITEM.StateImage
                            track.ToolTip = New ToolTip : track.Tip = Languages.GetText("{10002,412}") : Me.mTrackedItems.Add(track)
                        ' Name text becomes a Faction item tagged with the faction node. Unlike
                        ' the columns, it is tracked even when it has no tip.
                        Case uiSTYLES_TRACKED_ITEM.Text
                            track.Tag = objectFaction : track.Style = uiSTYLES_TRACKED_ITEM.Faction
                            If track.Tip.Length Then track.ToolTip = New ToolTip
                            Me.mTrackedItems.Add(track)
                        Case uiSTYLES_TRACKED_ITEM.GroupColumn
                            If track.Tip.Length Then track.ToolTip = New ToolTip : Me.mTrackedItems.Add(track)
                        Case uiSTYLES_TRACKED_ITEM.CheckBox
                            track.Tag = objectFaction : track.Tip = "enabled" : Me.mTrackedItems.Add(track)
                    End Select
                Next
            End If
            dy += vRectDraw.Height
        Next
    End Sub
    ''' <summary>
    ''' Lists the wares named in the faction's illegal-wares string as rows coloured by transport
    ''' type, each tracked as a Ware item.
    ''' </summary>
    Private Sub Paint_Illegal(ByVal g As Drawing.Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal faction As xml_node)
        'Declare drawing rectangle
        Dim vRectDraw As New Drawing.Rectangle

        'Get faction illegal wares
        Dim vFactionIllegalWares As String = GetFactionIllegalWares(faction)
        ' With no illegal-wares string, the whole group is omitted and dy is unchanged.
        If vFactionIllegalWares Is Nothing Then Exit Sub

        'Draw caption
        vRectDraw = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        Dim vGroupName As String = "illegal"
        If Not Me.mGroups.Contains(vGroupName) Then Me.mGroups.Add(New uiGROUP(vGroupName, False, Nothing, Nothing), vGroupName)
        If Not Drawing.RectangleF.Intersect(g.VisibleClipBounds, vRectDraw).IsEmpty Then
            For Each tracked As uiTRACKED_ITEM In uiDraw_GroupCaption(True, Languages.GetText("{1001,2435}"), Nothing, Me.mGroups(vGroupName).Collapsed, g, vRectDraw, uiF_BOLD, Me.mGroupBackColor, Me.mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                Select Case tracked.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        tracked.Tag = Me.mGroups(vGroupName)
                        Me.mTrackedItems.Add(tracked)
                    Case uiSTYLES_TRACKED_ITEM.Text, uiSTYLES_TRACKED_ITEM.GroupColumn
                        If tracked.Tip.Length <> 0 Then tracked.ToolTip = New ToolTip : Me.mTrackedItems.Add(tracked)
                End Select
            Next
        End If
        dy += vRectDraw.Height

        'End in case the group is collapsed
        If Me.mGroups(vGroupName).Collapsed Then Exit Sub

        'Update column format
        vRectDraw.X += uiSIZE_CELL_HEIGHT : vRectDraw.Width -= uiSIZE_CELL_HEIGHT

        'Sort wares
        Dim vFles As New System.Collections.Generic.SortedList(Of String, xml_node)
        ' The string holds ware ids separated by spaces, and ids not found in Wares are skipped.
        ' Sorting is by localized name alone, so two wares with the same name would make Add
        ' throw.
        For Each item As String In vFactionIllegalWares.Split(" "c)
            If Wares.Contains(item) Then
                Dim licence As xml_node = Wares(item)
                Dim vSortKey As String = Languages.GetText(licence("name"))
                If vSortKey Is Nothing Then Continue For
                vFles.Add(vSortKey, licence)
            End If
        Next

        'Paint wares
        For Each fle As System.Collections.Generic.KeyValuePair(Of String, xml_node) In vFles
            ' The sort key doubles as the displayed text.
            Dim objectText As String = fle.Key
            Dim objectWare As xml_node = fle.Value
            vRectDraw.Y = dy
            If Not Drawing.RectangleF.Intersect(g.VisibleClipBounds, vRectDraw).IsEmpty Then
                'Get transport color
                Dim objectTransportColor As System.Drawing.Color = ui_WareTransportColor(objectWare("transport"))

                'Draw item
                For Each track As uiTRACKED_ITEM In uiDraw_GroupItem(True, objectText, Nothing, g, vRectDraw, uiF_NORMAL, Me.mBackColor, objectTransportColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                    ' Every item returned for the row, whatever its style, is restyled as a Ware
                    ' and tagged with the ware node.
                    track.Style = uiSTYLES_TRACKED_ITEM.Ware
                    track.Tag = objectWare
                    If track.Tip.Length Then track.ToolTip = New ToolTip
                    Me.mTrackedItems.Add(track)
                Next
            End If
            dy += vRectDraw.Height
        Next
    End Sub

    ''' <summary>
    ''' Coalition layout: name, description group, relation state line, then the member list. It
    ''' uses the same dy accumulation and visibility test as Paint_Faction.
    ''' </summary>
    Private Sub Paint_Coalition(ByVal g As Drawing.Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal coalition As xml_node)
        'Create a solid brush & pen
        Dim vBrush As New System.Drawing.SolidBrush(mForeColor)
        Dim vPen As New System.Drawing.Pen(Drawing.Color.LightGray, 1)

        'Initialize variables
        Dim tracked As uiTRACKED_ITEM = Nothing
        Dim vRectDraw As New Drawing.Rectangle

        'Get Coalition Name
        vRectDraw = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_CELL_HEIGHT)
        If Not Drawing.RectangleF.Intersect(g.VisibleClipBounds, vRectDraw).IsEmpty Then
            Dim vCoalitionName As String = Languages.GetText(coalition("name"))
            ' Falls back to the raw id when the name has no localized text.
            If vCoalitionName Is Nothing Then vCoalitionName = coalition("id")
            ' The colour depends on both this coalition's id and the player's coalition.
            Dim vCoalitionColor As Drawing.Color = uiGetCoalitionColor(coalition("id"), mPlayerCoalition)
            uiDRAW_Text(vCoalitionName, g, vRectDraw, vCoalitionColor, mBackColor, uiF_BOLD, uiSF_LEFT, False, False)
        End If
        dy += vRectDraw.Height

        'Get Coalition description
        If coalition("description") IsNot Nothing Then
            vRectDraw = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
            ' Shares the "description" group, and therefore its collapsed state, with faction
            ' pages.
            Dim vGroup As String = "description"
            'Initialize group
            If Not Me.mGroups.Contains(vGroup) Then Me.mGroups.Add(New uiGROUP(vGroup, False, Nothing, Nothing), vGroup)
            If Not Drawing.RectangleF.Intersect(g.VisibleClipBounds, vRectDraw).IsEmpty Then
                'Get Caption
                For Each tracked In uiDraw_GroupCaption(True, Languages.GetText("{1001,2404}"), Nothing, mGroups(vGroup).Collapsed, g, vRectDraw, uiF_BOLD, Me.mGroupBackColor, Me.mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                    Select Case tracked.Style
                        Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                            tracked.Tag = Me.mGroups(vGroup)
                            Me.mTrackedItems.Add(tracked)
                        Case uiSTYLES_TRACKED_ITEM.Text, uiSTYLES_TRACKED_ITEM.GroupColumn
                            If tracked.Tip.Length <> 0 Then tracked.ToolTip = New ToolTip : Me.mTrackedItems.Add(tracked)
                    End Select
                Next
            End If
            dy += vRectDraw.Height

            'Draw group
            If Not Me.mGroups(vGroup).Collapsed Then
                Dim vDit As Integer = g.VisibleClipBounds.Width - dx - 5 - 12
                Dim vDescription As String = Languages.GetText(coalition("description"))
                Dim vHeight As SizeF = g.MeasureString(vDescription, uiF_NORMAL, vDit, uiSF_LEFT)
                vRectDraw = uiGetRectangle(dx + 12, dy, vDit, Fix(vHeight.Height) + 3)
                If Not Drawing.RectangleF.Intersect(g.VisibleClipBounds, vRectDraw).IsEmpty Then
                    tracked = uiDRAW_Text(vDescription, g, vRectDraw, Me.mForeColor, mBackColor, uiF_NORMAL, uiSF_LEFT, False, False)
                    tracked.Tag = vDescription : tracked.Style = uiSTYLES_TRACKED_ITEM.ClipboardText
                    If tracked.Tip.Length <> 0 Then tracked.ToolTip = New ToolTip
                    Me.mTrackedItems.Add(tracked)
                End If
                dy += vRectDraw.Height : g.DrawLine(vPen, vRectDraw.X, dy + 1, vRectDraw.X + vRectDraw.Width, dy + 1) : dy += 3
            End If
        End If

        'Test on state
        If coalition("relation") IsNot Nothing Then
            ' Shows the localized text of the relation value after a fixed bold label. Neither
            ' part is tracked.
            vRectDraw = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_CELL_HEIGHT)
            If Not Drawing.RectangleF.Intersect(g.VisibleClipBounds, vRectDraw).IsEmpty Then
                Dim vState As String = Languages.GetText(coalition("relation"))
                tracked = uiDRAW_Text(Languages.GetText("{50101,11353}:"), g, vRectDraw, Me.mForeColor, mBackColor, uiF_BOLD, uiSF_LEFT, False, False)
                vRectDraw = uiGetRectangle(dx + tracked.TrackRect.Width, dy, g.VisibleClipBounds.Width - dx - 5 - tracked.TrackRect.Width, uiSIZE_CELL_HEIGHT)
                tracked = uiDRAW_Text(vState, g, vRectDraw, Me.mForeColor, mBackColor, uiF_NORMAL, uiSF_LEFT, False, False)
            End If
            dy += vRectDraw.Height
        End If

        'Paint Coalition users
        Paint_Coalition_Users(g, dx, dy, coalition)

        'Release objects
        vBrush.Dispose()
        vPen.Dispose()
    End Sub
    ''' <summary>
    ''' Lists universe factions whose coalition equals this coalition's id, sorted by display name,
    ''' with their team name in one column. Without a loaded universe, or when there are no members,
    ''' nothing is drawn and dy is unchanged.
    ''' </summary>
    Private Sub Paint_Coalition_Users(ByVal g As Drawing.Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal coalition As xml_node)
        If Me.mComplex IsNot Nothing AndAlso Me.mComplex("universe.factions") IsNot Nothing Then
            Dim vCoalitionCommends As New System.Collections.Generic.SortedList(Of String, xml_node)
            For Each present As xml_node In Me.mComplex("universe.factions").Nodes
                If present("coalition") Is Nothing OrElse Not present("coalition") = coalition("id") Then Continue For
                'Get Faction Name
                Dim presentName As String = Nothing
                ' The display name comes from the localized name, then the player faction name for
                ' id "player", then the visitor value. It is the sort key, so a member with none
                ' of these is skipped. Two members with the same name throw.
                If present("name") IsNot Nothing Then
                    presentName = Languages.GetText(present("name"))
                ElseIf present("id") = "player" Then
                    presentName = GetFactionName("player", Nothing)
                ElseIf present("visitor") IsNot Nothing Then
                    presentName = present("visitor")
                End If
                'Add to list
                If presentName Is Nothing Then Continue For
                vCoalitionCommends.Add(presentName, present)
            Next
            'Draw it?
            If vCoalitionCommends.Count <> 0 Then
                Dim vRectDraw As New Drawing.Rectangle
                vRectDraw = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
                ' The single column is three cells wide and holds the team name.
                Dim vColName As New uiGROUP_COLUMN("", uiF_NORMAL, uiSF_CENTER, Me.mGroupBackColor, Me.mForeColor, uiSIZE_CELL_WIDTH * 3, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                Dim vGroup As String = "coalition_command"
                If Not Me.mGroups.Contains(vGroup) Then Me.mGroups.Add(New uiGROUP(vGroup, False, Nothing, Nothing), vGroup)
                If Not Drawing.RectangleF.Intersect(g.VisibleClipBounds, vRectDraw).IsEmpty Then
                    vColName.Text = Languages.GetText("{1001,11804}")
                    For Each tracked As uiTRACKED_ITEM In uiDraw_GroupCaption(True, Languages.GetText("{50101,11397}"), New uiGROUP_COLUMN() {vColName}, mGroups(vGroup).Collapsed, g, vRectDraw, uiF_BOLD, Me.mGroupBackColor, Me.mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                        Select Case tracked.Style
                            Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                                tracked.Tag = Me.mGroups(vGroup)
                                Me.mTrackedItems.Add(tracked)
                            Case uiSTYLES_TRACKED_ITEM.Text, uiSTYLES_TRACKED_ITEM.GroupColumn
                                If tracked.Tip.Length <> 0 Then tracked.ToolTip = New ToolTip : Me.mTrackedItems.Add(tracked)
                        End Select
                    Next
                End If
                dy += vRectDraw.Height

                'Increase indenting
                dx += uiSIZE_CELL_HEIGHT

                'Draw faction list
                If Not Me.mGroups(vGroup).Collapsed Then
                    ' dx was increased by one cell height just above. Because dx is passed ByVal,
                    ' that indent applies only to the member rows here. Member rows use the group
                    ' height rather than the cell height.
                    Dim vGrpCol() As uiGROUP_COLUMN = New uiGROUP_COLUMN() {vColName}
                    vColName.BackColor = Me.mBackColor : vColName.ForeColor = Me.mForeColor : vColName.Format = uiSF_LEFT
                    For Each present As System.Collections.Generic.KeyValuePair(Of String, xml_node) In vCoalitionCommends
                        'Get drawing rectangle
                        vRectDraw = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
                        'Draw
                        If Not Drawing.RectangleF.Intersect(g.VisibleClipBounds, vRectDraw).IsEmpty Then
                            Dim present_record As xml_node = present.Value
                            Dim present_name As String = present.Key
                            'Get faction color
                            Dim vFont As System.Drawing.Font = uiF_NORMAL
                            Dim vTeam As String = present_record("teamname")
                            ' All members share the coalition colour, except the player row, which
                            ' uses the player faction colour and a bold font.
                            Dim vFactionColor As Drawing.Color = uiGetCoalitionColor(coalition("id"), mPlayerCoalition)
                            If present_record("id") = "player" Then vFactionColor = uiGetFactionColor("player", True) : vFont = uiF_BOLD
                            vColName.Text = vTeam
                            ' The returned tracked items are discarded, so member rows are neither
                            ' clickable nor given tooltips.
                            uiDraw_GroupItem(True, present_name, vGrpCol, g, vRectDraw, vFont, Me.mBackColor, vFactionColor, False, False, False, False, Nothing, Nothing, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                        End If
                        dy += vRectDraw.Height
                    Next
                End If
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Repaints the current selection at the current scroll value, which Painting reads from the
    ''' scroll bar.
    ''' </summary>
    Sub Update()
        Me.Painting()
    End Sub

#Region "Methods"
    ''' <summary>
    ''' Returns the faction's named, non-hidden licences, keyed by licence id. It returns Nothing
    ''' when the faction is Nothing, has no licences node, is the player, or has nothing left after
    ''' the filters; callers test only for Nothing. A repeated licence id makes Collection.Add
    ''' throw.
    ''' </summary>
    Private Function GetFactionLicences(ByVal faction As xml_node) As Collection
        Dim vFactionLicences As New Collection
        If faction Is Nothing OrElse faction("licences") Is Nothing Then Return Nothing
        'Don't paint player licences
        If faction("id") <> "player" Then
            For Each licence As xml_node In faction("licences").Nodes
                'Do not paint licences without names
                If licence("name") Is Nothing Then Continue For
                ' Skip hidden xtension licences
                If licence("tags") IsNot Nothing AndAlso licence("tags").Contains("hidden") Then Continue For
                'Add licences type
                vFactionLicences.Add(licence, licence("id"))
            Next
        End If
        If vFactionLicences.Count = 0 Then vFactionLicences = Nothing
        Return vFactionLicences
    End Function
    ''' <summary>
    ''' Builds a fresh "relations" node with one relation per other faction, keyed by faction id.
    ''' Priority runs from the source's own list, up to what other universe factions hold towards
    ''' it. Any faction in Factions still missing takes its own value towards the source, or 0.0.
    ''' "locked" is set to 1 when the relations of either side are locked.
    ''' </summary>
    Private Function GetFactionRelations(ByVal sourceFaction As xml_node) As xml_node
        'Test
        If sourceFaction Is Nothing Then Return Nothing

        'Start by getting source faction relations
        If Me.mComplex IsNot Nothing AndAlso Me.mComplex("universe.factions") IsNot Nothing Then
            For Each faction As xml_node In Me.mComplex("universe.factions").Nodes
                ' The source is replaced by its universe entry when one exists. The loop does not
                ' stop at a match, so the last match is used.
                If CStr(faction("id")) = sourceFaction("id") Then sourceFaction = faction
            Next
        End If

        'Initialize result
        Dim vResult As New xml_node("relations")

        'Add present relations
        If sourceFaction("relations") IsNot Nothing Then
            For Each srcRelation As xml_node In sourceFaction("relations").Nodes
                'Copy relation variable
                Dim dstRelation As New xml_node("relation")
                dstRelation("faction") = srcRelation("faction")
                dstRelation("relation") = srcRelation("relation")
                If sourceFaction("relations.locked") Then dstRelation("locked") = 1
                'Update result value
                If Not vResult.Nodes.Contains(dstRelation("faction")) Then
                    ' A repeated target in the source's own list replaces the earlier entry, so
                    ' the last one wins.
                    vResult.Nodes.Add(dstRelation, dstRelation("faction"))
                Else
                    vResult.Nodes.Remove(dstRelation("faction"))
                    vResult.Nodes.Add(dstRelation, dstRelation("faction"))
                End If
            Next
        End If

        '1st pass: Scan for factions which have missing diplomacy values with the current faction
        If Me.mComplex IsNot Nothing AndAlso Me.mComplex("universe.factions") IsNot Nothing Then
            ' Pass 1 takes the values other universe factions hold towards the source, overriding
            ' the source's own value. Example: source A holds 5 towards B, and B in the universe
            ' holds 3 towards A, so the row for B gets 3.
            For Each faction As xml_node In Me.mComplex("universe.factions").Nodes
                'Do not add the current faction as a relation
                Dim vFactionName As String = faction("id")
                If vFactionName = sourceFaction("id") Then Continue For

                'Get faction relations
                If faction("relations") IsNot Nothing Then
                    For Each relation As xml_node In faction("relations").Nodes
                        'Find relations with the current faction
                        If CStr(relation("faction")) = sourceFaction("id") Then
                            If vResult.Nodes.Contains(vFactionName) Then
                                'Update values
                                Dim dstRelation As xml_node = vResult.Nodes(vFactionName)
                                dstRelation("faction") = vFactionName
                                dstRelation("relation") = relation("relation")
                                If faction("relations.locked") Or sourceFaction("relations.locked") Then dstRelation("locked") = 1
                            Else
                                'Create & add new relation
                                Dim dstRelation As New xml_node("relation")
                                dstRelation("faction") = vFactionName
                                dstRelation("relation") = relation("relation")
                                If faction("relations.locked") Or sourceFaction("relations.locked") Then dstRelation("locked") = 1
                                vResult.Nodes.Add(dstRelation, vFactionName)
                            End If
                        End If
                    Next
                End If
            Next
        End If

        '2nd pass: Scan for factions which have missing diplomacy values with the current faction
        For Each faction As xml_node In Factions
            'Do not add the current faction as a relation
            Dim vFactionName As String = faction("id")
            ' Pass 2 completes the list from every known faction except the source. Existing
            ' entries only gain the locked flag. The others take that faction's value towards the
            ' source, or the default below.
            If vFactionName = sourceFaction("id") Then Continue For

            'Test if already registered
            Dim vFactionAdded As Boolean = False
            If vResult.Nodes.Contains(vFactionName) Then
                'Add locked state
                If faction("relations.locked") Or sourceFaction("relations.locked") Then
                    Dim dstRelation As xml_node = vResult.Nodes(vFactionName)
                    dstRelation("locked") = 1
                End If
            Else
                If faction("relations") IsNot Nothing Then
                    For Each relation As xml_node In faction("relations").Nodes
                        'Find relations with the current faction
                        If CStr(relation("faction")) = sourceFaction("id") Then
                            Dim dstRelation As New xml_node("relation")
                            dstRelation("faction") = vFactionName
                            dstRelation("relation") = relation("relation")
                            If faction("relations.locked") Or sourceFaction("relations.locked") Then dstRelation("locked") = 1
                            If vResult.Nodes.Contains(vFactionName) Then vResult.Nodes.Remove(vFactionName)
                            vResult.Nodes.Add(dstRelation, vFactionName)
                            vFactionAdded = True
                        End If
                    Next
                End If

                'Add default value if not found
                If vFactionAdded = False AndAlso vResult.Nodes.Contains(vFactionName) = False Then
                    ' Example: a faction C with no relation entry towards A on either side ends up
                    ' with relation 0.0.
                    Dim dstRelation As New xml_node("relation")
                    dstRelation("faction") = vFactionName
                    dstRelation("relation") = 0.0
                    If faction("relations.locked") Or sourceFaction("relations.locked") Then dstRelation("locked") = 1
                    vResult.Nodes.Add(dstRelation, vFactionName)
                End If
            End If
        Next

        'Return results
        Return vResult
    End Function
#End Region
End Class
