' Base for owner-drawn list pages. Derived pages draw into a Panel (Container) inside Painting and
' record clickable regions as uiTRACKED_ITEM entries in mTrackedItems. The mouse handlers here
' hit-test those regions: they redraw hover states, show owner-drawn tooltips, raise ItemClicked,
' ItemChanged or ButtonClicked, or call overridable hooks such as GroupButtonClicked and
' SetDropListItem. mEventEnabled gates painting and every region hit-test, and UpdateScroll
' switches it off while it resizes the scroll bar. Timers debounce filter typing, batch
' mouse-wheel notches and repeat a held button, and a background task can repaint an animated
' status icon through Painting.
Imports System.Drawing.Drawing2D

Public Class ui_Page_Template
    ''' <summary>
    ''' Panel currently drawn and hit-tested. Paint and the mouse handlers reassign it from sender,
    ''' so it always refers to whichever panel raised the last event.
    ''' </summary>
    Public Container As Panel
    ''' <summary>
    ''' Vertical scroll bar whose Value is the drawing offset. Scrolling reassigns it from sender,
    ''' UpdateScroll sets its range, and the wheel handler moves it in SmallChange steps.
    ''' </summary>
    Public Scroll As myVScrollBar
    ''' <summary>
    ''' Text box whose trimmed text reaches Filtering once typing pauses. While it is Nothing and no
    ''' debounce timer exists, FilterChanged starts nothing.
    ''' </summary>
    Public Filter As TextBox

    Protected mId As String
    ''' <summary>
    ''' Master switch for painting and region hit-testing; it starts False. UpdateScroll clears it
    ''' while adjusting the scroll bar so that any Scrolling call made meanwhile is ignored, then
    ''' sets it back to True.
    ''' </summary>
    Protected mEventEnabled As Boolean
    ''' <summary>
    ''' Regions registered by the last paint pass. Every handler walks the whole collection without
    ''' stopping at the first hit, so overlapping rectangles are each acted on.
    ''' </summary>
    Protected mTrackedItems As Collection
    ''' <summary>
    ''' Groups keyed by id. SetGroup calls Contains on it with no Nothing check, so it has to exist
    ''' before SetGroup is called.
    ''' </summary>
    Protected mGroups As Collection
    ''' <summary>
    ''' Passed as SetGroup's addGroup argument when a collapser is left-clicked; it decides whether
    ''' an unknown group id gets a new uiGROUP.
    ''' </summary>
    Protected mAddNewGroups As Boolean = True
    ''' <summary>
    ''' Remembered collapsed state per group id. SetGroup creates it on first use and keeps
    ''' GroupState objects keyed by their id.
    ''' </summary>
    Protected mGroupsState As Collection
    Protected mForeColor As Color
    Protected mBackColor As Color
    Protected mGroupBackColor As Color = SystemColors.Control
    Protected mItemForSearch As SearchingGroupItem
    ''' <summary>
    ''' Identifier of the last clicked ship (its code) or station, module or complex (its key).
    ''' StationModule drawing compares a module's key against it to pick the selected look.
    ''' </summary>
    Protected mSelectedItem As String = Nothing
    ''' <summary>
    ''' AwaitUpdating blocks the calling thread for as long as this is True.
    ''' </summary>
    Protected mUpdating As Boolean = False


    Public Event GotFocus(sender As Object)
    ''' <summary>
    ''' Raised through RaiseEvent_ItemClicked with the clicked item's tag, a wrapper node or a fixed
    ''' string, depending on the item's style.
    ''' </summary>
    Public Event ItemClicked(ByVal item As Object)
    ''' <summary>
    ''' Raised when a check box flips, for object-array SVG buttons, and with Nothing when a
    ''' dlc_info tooltip item loses hover or the pointer leaves the dlc_panel page.
    ''' </summary>
    Public Event ItemChanged(ByVal item As Object)
    ''' <summary>
    ''' Raised for SVG buttons whose parameter is a node, a uiGROUP (sent as a pair with the tag's
    ''' third element) or any other value that is not an object array. The mouse button is passed so
    ''' that listeners can tell left and right clicks apart.
    ''' </summary>
    Public Event ButtonClicked(buttonId As String, item As Object, button As MouseButtons)

    ''' <summary>
    ''' Exists only while an SVG button is held. MouseUp and MouseClick dispose it and set it to
    ''' Nothing, and the tick handler checks it to know whether the hold is still on.
    ''' </summary>
    Private WithEvents holdTimer As Timer
    ''' <summary>
    ''' Debounce timer for filter typing. It exists only between a change and the tick that runs
    ''' Filtering.
    ''' </summary>
    Private WithEvents inputTimer As Timer
    ''' <summary>
    ''' Popup created when a node-tagged DropList item is clicked. WithEvents routes its selection
    ''' and close events to the handlers below, and the close handler sets it back to Nothing.
    ''' </summary>
    Protected WithEvents mDropList As Form_DropList
    ''' <summary>
    ''' Candidate nodes filled by the SetDropListItem override, read with 1-based indices. If it is
    ''' still Nothing after that call, the click handler exits.
    ''' </summary>
    Protected mDropListItems As Collection
    ''' <summary>
    ''' True from a button press that starts a repeat until MouseUp or MouseClick ends it.
    ''' </summary>
    Protected mHoldButton As Boolean
    ''' <summary>
    ''' Shift state latched by KeyDown and cleared by KeyUp, LostFocus and every SVG button click.
    ''' </summary>
    Protected mShiftPressed As Boolean
    Protected mEnabledWares As Collection

    Protected mEvenBackColor As Color = Color.AliceBlue
    Protected mNextItemIsOdd As Boolean = True
    ''' <summary>
    ''' Collects wheel notches for 50 ms, so that a burst of wheel events becomes one scroll change
    ''' and one repaint.
    ''' </summary>
    Private MouseWheelTimer As Timer
    ''' <summary>
    ''' Net number of steps to scroll. Each upward notch subtracts one and each downward notch adds
    ''' one; for example three down and one up gives +2.
    ''' </summary>
    Private MouseWheelDelta As Integer = 0
    ''' <summary>
    ''' False while the collected scroll is being applied, so wheel events that arrive during the
    ''' repaint are dropped.
    ''' </summary>
    Private MouseWheelEnabled As Boolean = True
    ''' <summary>
    ''' Cool-down after each applied scroll. While it runs, wheel input is ignored for one 50 ms
    ''' interval.
    ''' </summary>
    Private MouseWheelLockTimer As Timer
    ''' <summary>
    ''' Player's coalition id. A coalition item with this id gets a translated suffix, and the value
    ''' is passed to coalition colouring and to ship tooltip exclamations.
    ''' </summary>
    Protected mPlayerCoalition As String = Nothing

    ''' <summary>
    ''' Animator phase last selected by Animator.
    ''' </summary>
    Private mAnimatorProccess As ui_draw.AnimatorProcess = ui_draw.AnimatorProcess.None
    ''' <summary>
    ''' Background task running the spinner or blink loop. AnimatorTaskStop waits for it to finish
    ''' before Animator starts another.
    ''' </summary>
    Private mAnimatorTask As Task
    ''' <summary>
    ''' Status icon shown by the animator; the blink loop switches it between the result icon and
    ''' NONE.
    ''' </summary>
    Private mAnimatorIcon As ui_draw.uiSTYLES_STATE_ICON
    ''' <summary>
    ''' Set by AnimatorTaskStop to end the spinner loop. The blink loop never reads it, so stopping
    ''' a blink waits for that blink's full run.
    ''' </summary>
    Private mAnimatorBreakFlag As Boolean
    ''' <summary>
    ''' Spinner rotation in degrees. It steps by 30 and wraps to 0 at 360, so it cycles through 12
    ''' positions.
    ''' </summary>
    Private mAnimatorAngle As Integer = 0

    ''' <summary>
    ''' Holds one search target: its id, the position where it was found, and whether it was found.
    ''' New instances start with Founded False.
    ''' </summary>
    Protected Class SearchingGroupItem
        Public Id As String
        Public Position As Long
        Public Founded As Boolean

        Public Sub New(id As String)
            Me.Id = id
            Me.Founded = False
        End Sub
    End Class
    ''' <summary>
    ''' Remembered state for one group, stored in mGroupsState under Id. State is the collapsed flag
    ''' that SetGroup reads and overwrites.
    ''' </summary>
    Protected Class GroupState
        Public Id As String
        Public State As Boolean
        Public RestoreToState As Object

        Public Sub New(id As String, state As Boolean)
            Me.Id = id
            Me.State = state
            Me.RestoreToState = Nothing
        End Sub
    End Class

    ''' <summary>
    ''' Creates both wheel timers at 50 ms without starting them. MouseWheel starts the collecting
    ''' timer on the first notch of a burst, and applying the scroll starts the lock timer.
    ''' </summary>
    Public Sub New()
        MouseWheelTimer = New Timer With {.Interval = 50}
        AddHandler MouseWheelTimer.Tick, AddressOf MouseWheelTimerComplete

        MouseWheelLockTimer = New Timer With {.Interval = 50}
        AddHandler MouseWheelLockTimer.Tick, AddressOf MouseWheelLockTimerComplete
    End Sub

    ''' <summary>
    ''' Repaints through Painting only while events are enabled. Unlike Paint, it keeps the current
    ''' Container instead of taking it from a sender.
    ''' </summary>
    Public Overridable Sub Refresh()
        If mEventEnabled Then
            Painting()
        End If
    End Sub
    Protected Delegate Sub PaintDelegate()
    Protected Delegate Sub UpdateDelegate()
    ''' <summary>
    ''' Takes the sender as Container before drawing, so that Painting and later hit tests use the
    ''' panel that is actually being painted.
    ''' </summary>
    Protected Sub Paint(sender As Object, e As PaintEventArgs)
        If mEventEnabled Then
            Container = sender
            Painting()
        End If
    End Sub

    ''' <summary>
    ''' Tracks hover for every region. When the pointer is inside an item's TrackRect and the item
    ''' is not yet Focused, the item is redrawn in its hover state, its tooltip is shown and it is
    ''' marked Focused. When a Focused item no longer contains the pointer, it is redrawn normally,
    ''' its tooltip is hidden and the mark is cleared. Because Focused records which state was drawn
    ''' last, redrawing happens only on these transitions and not on every move. Drawing goes to a
    ''' Graphics object from CreateGraphics, outside the Paint cycle.
    ''' </summary>
    Protected Overridable Sub MouseMove(sender As Object, e As MouseEventArgs)
        If mEventEnabled Then
            Container = sender
            ' Taking focus on hover lets KeyDown and KeyUp see Shift without the user clicking
            ' first.
            Container.Focus()
            Dim g As Graphics = Container.CreateGraphics
            Dim xmlItem As xml_node
            If mTrackedItems IsNot Nothing Then
                For Each item As ui_draw.uiTRACKED_ITEM In mTrackedItems
                    If item.TrackRect.Contains(e.Location) Then
                        If Not item.Focused Then
                            ' Each style's hover call passes True in the same argument position
                            ' where the restore branch and MouseLeave pass False. The three copies
                            ' of each style's drawing code therefore form matched sets that must
                            ' change together.
                            Select Case item.Style
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.Text
                                    ' Text items carry an array whose element 0 is the caption and
                                    ' whose element 1 is what a click reports.
                                    If item.Tag IsNot Nothing Then ui_draw.uiDRAW_Text(item.Tag(0), g, item.DrawRect, mForeColor, item.BackColor, ui_draw.uiF_NORMAL, ui_draw.uiSF_LEFT, True, False)
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser
                                    ' The tag is the group itself, so the arrow follows that
                                    ' group's current Collapsed flag.
                                    ui_draw.uiDRAW_Collapser(True, item.Tag.Collapsed, g, item.DrawRect, item.BackColor, True)
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupColumn
                                    If item.Tag IsNot Nothing Then
                                        ' While the column is hovered, a Tip that is not Nothing
                                        ' is drawn in place of the column's Text, using the
                                        ' column's own colours, font and format.
                                        If item.Tip IsNot Nothing Then
                                            ui_draw.uiDRAW_Text(item.Tip, g, item.DrawRect, item.Tag.ForeColor, item.Tag.BackColor, item.Tag.Font, item.Tag.Format, True, False)
                                        Else
                                            ui_draw.uiDRAW_Text(item.Tag.Text, g, item.DrawRect, item.Tag.ForeColor, item.Tag.BackColor, item.Tag.Font, item.Tag.Format, True, False)
                                        End If
                                    End If
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.Ware
                                    Dim xml_ware As xml_node = item.Tag
                                    Dim wareColor As Color = item.ForeColor
                                    ' Wares that have a transport attribute take the transport
                                    ' colour instead of the item's ForeColor.
                                    If xml_ware("transport") IsNot Nothing Then wareColor = ui_draw.ui_WareTransportColor(xml_ware("transport"))
                                    ui_draw.uiDraw_GroupItem(True, module_translate.Languages.GetText(xml_ware("name")), Nothing, g, item.DrawRect, item.Font, item.BackColor, wareColor, True, False, False, item.Selected, Nothing, Nothing, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, item.withSepaarator)
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.ModificationLink
                                    Dim mod_item As xml_node = item.Tag
                                    ' Element 0 of the visible-data result is passed in the colour
                                    ' position, and element 2 is a prefix. The prefix is
                                    ' translated together with the mod name, and the result is
                                    ' trimmed.
                                    Dim modvals = module_equipment_mods.GetEquipmentModVisibleData(mod_item, True)
                                    ui_draw.uiDRAW_Text((module_translate.Languages.GetText(modvals(2) & " " & mod_item("name"))).Trim, g, item.DrawRect, item.ForeColor, item.BackColor, ui_draw.uiF_BOLD, ui_draw.uiSF_RIGHT, True, False)
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.Modification
                                    Dim mod_item As xml_node = item.Tag
                                    Dim modvals = module_equipment_mods.GetEquipmentModVisibleData(mod_item, True)
                                    Dim cap As String = module_translate.Languages.GetText(modvals(2) & " " & mod_item("name")).Trim
                                    ui_draw.uiDraw_GroupItem(True, cap, Nothing, g, item.DrawRect, ui_draw.uiF_NORMAL, item.BackColor, modvals(0), True, False, False, item.Selected, Nothing, Nothing, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.Weapon
                                    Dim xml_item As xml_node = item.Tag
                                    ui_draw.uiDRAW_Text(module_translate.Languages.GetText(xml_item("properties.identification.name")), g, item.DrawRect, item.ForeColor, item.BackColor, ui_draw.uiF_NORMAL, ui_draw.uiSF_LEFT, True, item.Selected)
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.ClipboardText
                                    ui_draw.uiDRAW_Text(item.Tag, g, item.DrawRect, item.ForeColor, item.BackColor, item.Font, item.Format, True, False)
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.Faction, ui_draw.uiSTYLES_TRACKED_ITEM.FactionLink
                                    Dim factionId As xml_node = item.Tag
                                    ' Name and colour are looked up by faction id, and the
                                    ' player's own faction is drawn in bold. Faction items are
                                    ' drawn as group rows; FactionLink items are drawn as plain
                                    ' text in the faction colour.
                                    Dim faction As String = module_faction.GetFactionName(factionId("id"), Nothing)
                                    Dim factionColor As Color = ui_draw.uiGetFactionColor(factionId("id"), True)
                                    Dim p_struct As Font = ui_draw.uiF_NORMAL
                                    If factionId("id") = "player" Then p_struct = ui_draw.uiF_BOLD
                                    Select Case item.Style
                                        Case ui_draw.uiSTYLES_TRACKED_ITEM.Faction
                                            ui_draw.uiDraw_GroupItem(True, faction, Nothing, g, item.DrawRect, p_struct, item.BackColor, factionColor, True, False, False, item.Selected, Nothing, Nothing, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                                        Case ui_draw.uiSTYLES_TRACKED_ITEM.FactionLink
                                            ui_draw.uiDRAW_Text(faction, g, item.DrawRect, factionColor, item.BackColor, ui_draw.uiF_NORMAL, ui_draw.uiSF_LEFT, True, False)
                                    End Select
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.Coalition
                                    Dim xml_coalition As xml_node = item.Tag
                                    Dim coalitionName As String = module_translate.Languages.GetText(xml_coalition("name"))
                                    ' If translation returns Nothing, the raw id is shown. The
                                    ' player's coalition then gets a translated suffix in
                                    ' brackets.
                                    If coalitionName Is Nothing Then coalitionName = xml_coalition("id")
                                    If mPlayerCoalition IsNot Nothing Then
                                        If mPlayerCoalition = xml_coalition("id") Then coalitionName = coalitionName & " (" & module_translate.Languages.GetText("{20203,101}") & ")"
                                    End If
                                    Dim coalitionColor As Color = ui_draw.uiGetCoalitionColor(xml_coalition("id"), mPlayerCoalition)
                                    ui_draw.uiDraw_GroupItem(True, coalitionName, Nothing, g, item.DrawRect, item.Font, item.BackColor, coalitionColor, True, False, False, item.Selected, Nothing, Nothing, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.Licence
                                    Dim xml_licence As xml_node = item.Tag
                                    ' The colour is built from the owning faction's color.r,
                                    ' color.g and color.b values. The caption is the faction's
                                    ' translated short name, a space, and the licence name.
                                    Dim xml_faction As xml_node = module_faction.Factions(xml_licence("faction"))
                                    Dim licenceColor As Color = Color.FromArgb(xml_faction("color.r"), xml_faction("color.g"), xml_faction("color.b"))
                                    Dim value As String = module_translate.Languages.GetText(xml_faction("shortname")) & " " & module_translate.Languages.GetText(xml_licence("name"))
                                    ui_draw.uiDraw_GroupItem(True, value, Nothing, g, item.DrawRect, ui_draw.uiF_NORMAL, item.BackColor, licenceColor, True, False, False, item.Selected, Nothing, Nothing, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.ShipModelLink
                                    ' Element 1 of the ship name parameters is the text a model
                                    ' link shows.
                                    Dim params = module_ship.GetShipNameParams(item.Tag, True)
                                    ui_draw.uiDRAW_Text(module_translate.Languages.GetText(params(1)), g, item.DrawRect, item.ForeColor, item.BackColor, ui_draw.uiF_BOLD, ui_draw.uiSF_RIGHT, True, False)
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.Ship
                                    Dim xml_ship As xml_node = item.Tag
                                    ' Uses the ship's own name and falls back to element 0 of the
                                    ' name parameters. A code is then appended in brackets, so
                                    ' Falcon with code AB-12 becomes "Falcon (AB-12)". Selection
                                    ' comes from the node's selected attribute, not from
                                    ' item.Selected.
                                    Dim p_value As String = module_translate.Languages.GetText(xml_ship("properties.identification.name"))
                                    If p_value Is Nothing Then
                                        Dim params = module_ship.GetShipNameParams(xml_ship, True)
                                        p_value = module_translate.Languages.GetText(params(0))
                                    End If
                                    If xml_ship("code") IsNot Nothing Then p_value = p_value & " (" & xml_ship("code") & ")"
                                    Dim p_selected As Boolean = xml_ship("selected")
                                    ui_draw.uiDraw_GroupItem(True, p_value, Nothing, g, item.DrawRect, ui_draw.uiF_NORMAL, item.BackColor, item.ForeColor, True, False, False, p_selected, Nothing, Nothing, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.DropList
                                    ' A node tag is drawn only when its class is engine or
                                    ' shieldgenerator, compared case-insensitively after trimming.
                                    ' An object-array tag draws its element 0 as the caption.
                                    If item.Tag IsNot Nothing Then
                                        If TypeOf item.Tag Is xml_node Then
                                            Select Case CStr(item.Tag("class")).ToLower.Trim
                                                Case "engine", "shieldgenerator"
                                                    ui_draw.uiDRAW_DropList(module_translate.Languages.GetText(item.Tag("properties.identification.name")), g, item.DrawRect, mForeColor, item.BackColor, True, True)
                                            End Select
                                        ElseIf TypeOf item.Tag Is Object() Then
                                            ui_draw.uiDRAW_DropList(item.Tag(0), g, item.DrawRect, mForeColor, item.BackColor, True, True)
                                        End If
                                    End If

                                ' Element 0 of the tag is the SVG id looked up in SVGImages. On
                                ' first hover, the three sort buttons create their ToolTip and tip
                                ' text; the tooltip block after this Select runs in the same pass,
                                ' so the new tip appears at once. A non-empty item BackColor or
                                ' ActiveColor overrides the group background or the foreground for
                                ' the hovered icon.
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.SVGButton
                                    If item.Tag IsNot Nothing Then
                                        Dim p_svg As svg = SVGImages(item.Tag(0))
                                        Dim p_groupbackcolor = mGroupBackColor
                                        Dim p_color As Color = item.ForeColor
                                        If item.ToolTip Is Nothing Then
                                            Select Case p_svg.Id
                                                Case "button_sort_name"
                                                    item.Tip = module_translate.Languages.GetText("{1001,2906}: {1001,2809}").Trim
                                                    item.ToolTip = New ToolTip
                                                Case "button_sort_amount"
                                                    item.Tip = module_translate.Languages.GetText("{1001,2906}: {1001,1202}").Trim
                                                    item.ToolTip = New ToolTip
                                                Case "button_sort_balance"
                                                    item.Tip = module_translate.Languages.GetText("{1001,2906}: {1001,2003}").Trim
                                                    item.ToolTip = New ToolTip
                                            End Select
                                        End If
                                        If Not item.BackColor.IsEmpty Then p_groupbackcolor = item.BackColor
                                        If Not item.ActiveColor.IsEmpty Then p_color = item.ActiveColor
                                        ui_draw.uiDRAW_SVG(True, p_svg, ImageLayout.Zoom, g, item.DrawRect, p_groupbackcolor, p_color, True, Nothing, 0F, False, Nothing)
                                    End If
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.Complex
                                    If item.Tag IsNot Nothing Then
                                        xmlItem = item.Tag
                                        ' The selected look comes from the complex node's own
                                        ' selected attribute.
                                        ui_draw.uiDRAW_Text(module_complex.GetComplexName(xmlItem, True), g, item.DrawRect, item.ForeColor, item.BackColor, ui_draw.uiF_BOLD, ui_draw.uiSF_LEFT, True, xmlItem("selected"))
                                    End If
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.Station
                                    If item.Tag IsNot Nothing Then
                                        Dim xmlstation As xml_node = item.Tag
                                        Dim p_val As String = module_Station.GetStationName(xmlstation, False, True, True)
                                        If xmlstation("code") IsNot Nothing Then p_val = p_val & " (" & xmlstation("code") & ")"
                                        ui_draw.uiDRAW_Text(p_val, g, item.DrawRect, item.ForeColor, item.BackColor, ui_draw.uiF_BOLD, ui_draw.uiSF_LEFT, True, xmlstation("selected"))
                                    End If
                                ' The tag is either the node itself or a three-element array whose
                                ' element 0 is the node, and Tip names the boolean attribute
                                ' shown. Any other tag shape skips the rest of the loop body,
                                ' including the tooltip and the Focused mark, so the item is tried
                                ' again on the next move.
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.CheckBox
                                    If item.Tag IsNot Nothing Then
                                        Dim xml_val As xml_node = Nothing
                                        If TypeOf item.Tag Is xml_node Then
                                            xml_val = item.Tag
                                        Else
                                            If TypeOf item.Tag Is Object() AndAlso item.Tag.Length = 3 Then
                                                xml_val = item.Tag(0)
                                            Else
                                                Continue For
                                            End If
                                        End If
                                        Dim p_check As Boolean = xml_val(item.Tip)
                                        ui_draw.uiDRAW_Checkbox(True, p_check, g, item.DrawRect, item.BackColor, True)
                                    End If
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.StationModule
                                    If item.Tag IsNot Nothing Then
                                        Dim xml_module As xml_node = item.Tag
                                        ' A module is selected when its key equals mSelectedItem.
                                        ' A hull value below 1 adds a percentage unless the
                                        ' module's state is building, and Fix truncates it: 0.876
                                        ' shows 87%.
                                        Dim p_selected As Boolean = (mSelectedItem = xml_module("key"))
                                        Dim p_value As String = module_translate.Languages.GetText(xml_module("name"))
                                        Dim p_hull = module_modules.GetModuleHullState(xml_module)
                                        If p_hull < 1 And Not xml_module("state") = "building" Then p_value = p_value + " (" & module_translate.Languages.GetText("{1001,1}: ") & Fix(p_hull * 100) & "%)"
                                        ui_draw.uiDRAW_Text(p_value, g, item.DrawRect, item.ForeColor, item.BackColor, ui_draw.uiF_BOLD, ui_draw.uiSF_LEFT, True, p_selected)
                                    End If
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.StationsBar
                                    ' The tag here is plain text, drawn with the page's colours
                                    ' rather than the item's.
                                    If item.Tag IsNot Nothing Then ui_draw.uiDRAW_Text(item.Tag, g, item.DrawRect, mForeColor, mBackColor, ui_draw.uiF_BOLD, ui_draw.uiSF_LEFT, True, False)

                                Case ui_draw.uiSTYLES_TRACKED_ITEM.Sector
                                    If item.Tag IsNot Nothing Then
                                        Dim xmlsector As xml_node = item.Tag
                                        ui_draw.uiDRAW_Text(module_translate.Languages.GetText(xmlsector("properties.identification.name")), g, item.DrawRect, mForeColor, item.BackColor, ui_draw.uiF_NORMAL, ui_draw.uiSF_RIGHT, True, False)
                                    End If
                                Case ui_draw.uiSTYLES_TRACKED_ITEM.MapTarget
                                    If item.Tag IsNot Nothing Then
                                        ' MapTarget tags are arrays: element 0 is the name,
                                        ' element 1 the colour, and element 2 the target node that
                                        ' a click reports.
                                        Dim sname As String = item.Tag(0)
                                        Dim targetColor As Color = item.Tag(1)
                                        ui_draw.uiDRAW_Text(sname, g, item.DrawRect, targetColor, item.BackColor, ui_draw.uiF_NORMAL, ui_draw.uiSF_RIGHT, True, False)

                                    End If
                            End Select
                            ' Tooltips are shown only for items that own one. ValueBox items show
                            ' Tip under the pointer for 10 s. The three ship styles first build
                            ' their exclamation list. Every other item shows for 3 s.
                            If item.ToolTip IsNot Nothing Then
                                If item.Style = ui_draw.uiSTYLES_TRACKED_ITEM.ValueBox Then
                                    Dim text As String = item.Tip
                                    item.ToolTip.Show(text, Container, e.X, e.Y + item.TrackRect.Height, 10000)
                                ElseIf item.Style = ui_draw.uiSTYLES_TRACKED_ITEM.ShipInfo Or item.Style = ui_draw.uiSTYLES_TRACKED_ITEM.ShipStateExclamation Or item.Style = ui_draw.uiSTYLES_TRACKED_ITEM.ShipsGroupEclamation Then
                                    Dim xOffset As Integer = e.X
                                    Dim yOffset As Integer = e.Y + item.TrackRect.Height
                                    If item.Tag IsNot Nothing Then
                                        Dim p_exclamations As Collection = Nothing
                                        Select Case item.Style
                                            Case ui_draw.uiSTYLES_TRACKED_ITEM.ShipInfo
                                                ' ShipInfo tags carry the ship node in element 0
                                                ' and, in element 1, a node whose universe attribute
                                                ' is passed along. For ShipStateExclamation, element
                                                ' 0 of the exclamation parameters is used. Group
                                                ' exclamations arrive ready-made in element 2.
                                                p_exclamations = module_ship.GetShipToolTipExclamation(item.Tag(0), item.Tag(1)("universe"), mPlayerCoalition)
                                            Case ui_draw.uiSTYLES_TRACKED_ITEM.ShipStateExclamation
                                                p_exclamations = module_ship.GetShipExcalamationsParams(item.Tag(0), False)(0)
                                            Case ui_draw.uiSTYLES_TRACKED_ITEM.ShipsGroupEclamation
                                                p_exclamations = item.Tag(2)
                                        End Select
                                        If p_exclamations Is Nothing OrElse p_exclamations.Count = 0 Then Continue For
                                        Dim sep As Collection = Nothing
                                        Dim p_width As Integer = My.Computer.Screen.WorkingArea.Height - e.Y
                                        ' e.Y is relative to the panel but is compared with the
                                        ' screen working-area height minus e.Y. With a working
                                        ' area 1080 high and e.Y 600, the other side is 480, which
                                        ' is less than 600, so yOffset becomes 0 and the tip is
                                        ' placed at the panel's top edge.
                                        If e.Y > p_width Then
                                            yOffset = 0
                                            p_width = e.Y
                                        End If
                                        ' ui_GetToolTipSize fills sep by reference. With more than
                                        ' one separator, ToolTip.Tag becomes the triple of
                                        ' exclamations, height and separators; otherwise it is the
                                        ' bare collection. The tooltip's draw code therefore
                                        ' receives one of two tag shapes.
                                        Dim textsize As Size = ui_draw.ui_GetToolTipSize(p_exclamations, Container.ClientRectangle.Height - 10, sep)
                                        Dim tt_rect As New Rectangle(xOffset, yOffset, textsize.Width, textsize.Height)

                                        If sep IsNot Nothing AndAlso sep.Count > 1 Then
                                            item.ToolTip.Tag = {p_exclamations, textsize.Height, sep}
                                        Else
                                            item.ToolTip.Tag = p_exclamations
                                        End If
                                    End If
                                    item.ToolTip.Show(item.Tip, Container, xOffset, yOffset, 3000)
                                Else
                                    Dim xOffset As Integer = e.X
                                    Dim yOffset As Integer = e.Y + item.TrackRect.Height
                                    ' Station nodes, except items styled StationMilitary, take
                                    ' their tooltip from the station's exclamations, with the same
                                    ' sizing and the same two tag shapes as ships. With no
                                    ' exclamations, the item is skipped and stays unfocused.
                                    If item.Tag IsNot Nothing AndAlso TypeOf item.Tag Is xml_node AndAlso (item.Tag("class") = "station" And Not item.Style = ui_draw.uiSTYLES_TRACKED_ITEM.StationMilitary) Then
                                        Dim stationExcalamations As Collection = module_Station.GetStationExclamations(item.Tag, False, True, True, False, False)
                                        If stationExcalamations Is Nothing OrElse stationExcalamations.Count = 0 Then
                                            Continue For
                                        Else
                                            Dim seperators As Collection = Nothing
                                            Dim p_width As Integer = My.Computer.Screen.WorkingArea.Height - e.Y
                                            If e.Y > p_width Then
                                                yOffset = 0
                                                p_width = e.Y
                                            End If
                                            Dim textsize As Size = ui_draw.ui_GetToolTipSize(stationExcalamations, Container.ClientRectangle.Height - 10, seperators)
                                            Dim tt_rect As New Rectangle(xOffset, yOffset, textsize.Width, textsize.Height)

                                            If seperators IsNot Nothing AndAlso seperators.Count > 1 Then
                                                item.ToolTip.Tag = {stationExcalamations, textsize.Height, seperators}
                                            Else
                                                item.ToolTip.Tag = stationExcalamations
                                            End If
                                        End If
                                    End If
                                    ' A ToolTip whose Tag is the string dlc_info is shown one cell
                                    ' height below the pointer and also raises ItemChanged with
                                    ' the item's tag. The restore branch raises
                                    ' ItemChanged(Nothing) to match.
                                    If TypeOf item.ToolTip.Tag Is String AndAlso item.ToolTip.Tag = "dlc_info" Then
                                        yOffset = e.Y + ui_draw.uiSIZE_CELL_HEIGHT
                                        item.ToolTip.Show(item.Tip, Container, xOffset, yOffset, 3000)
                                        RaiseEvent ItemChanged(item.Tag)
                                    Else
                                        item.ToolTip.Show(item.Tip, Container, xOffset, yOffset, 3000)
                                    End If

                                End If
                            End If
                            ' The mark is set only after drawing, so the hover drawing and the
                            ' tooltip happen once each time the pointer enters the item.
                            item.Focused = True
                        End If
                    ElseIf item.Focused Then
                        Select Case item.Style
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Text
                                If item.Tag IsNot Nothing Then ui_draw.uiDRAW_Text(item.Tag(0), g, item.DrawRect, mForeColor, item.BackColor, ui_draw.uiF_NORMAL, ui_draw.uiSF_LEFT, False, False)
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser
                                ui_draw.uiDRAW_Collapser(True, item.Tag.Collapsed, g, item.DrawRect, item.BackColor, False)
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupColumn
                                If item.Tag IsNot Nothing Then
                                    If item.Tip IsNot Nothing Then
                                        ui_draw.uiDRAW_Text(item.Tip, g, item.DrawRect, item.Tag.ForeColor, item.Tag.BackColor, item.Tag.Font, item.Tag.Format, False, False)
                                    Else
                                        ui_draw.uiDRAW_Text(item.Tag.Text, g, item.DrawRect, item.Tag.ForeColor, item.Tag.BackColor, item.Tag.Font, item.Tag.Format, False, False)
                                    End If
                                End If
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Ware
                                Dim xml_ware As xml_node = item.Tag
                                Dim wareColor As Color = item.ForeColor
                                If xml_ware("transport") IsNot Nothing Then wareColor = ui_draw.ui_WareTransportColor(xml_ware("transport"))
                                ui_draw.uiDraw_GroupItem(True, module_translate.Languages.GetText(xml_ware("name")), Nothing, g, item.DrawRect, item.Font, item.BackColor, wareColor, False, False, False, item.Selected, Nothing, Nothing, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, item.withSepaarator)
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.ModificationLink
                                Dim mod_item As xml_node = item.Tag
                                Dim modvals = module_equipment_mods.GetEquipmentModVisibleData(mod_item, True)
                                ui_draw.uiDRAW_Text((module_translate.Languages.GetText(modvals(2) & " " & mod_item("name"))).Trim, g, item.DrawRect, item.ForeColor, item.BackColor, ui_draw.uiF_BOLD, ui_draw.uiSF_RIGHT, False, False)
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Modification
                                Dim mod_item As xml_node = item.Tag
                                Dim modvals = module_equipment_mods.GetEquipmentModVisibleData(mod_item, True)
                                Dim cap As String = module_translate.Languages.GetText(modvals(2) & " " & mod_item("name"))
                                ui_draw.uiDraw_GroupItem(True, cap, Nothing, g, item.DrawRect, ui_draw.uiF_NORMAL, item.BackColor, modvals(0), False, False, False, item.Selected, Nothing, Nothing, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Weapon
                                Dim xml_item As xml_node = item.Tag
                                ui_draw.uiDRAW_Text(module_translate.Languages.GetText(xml_item("properties.identification.name")), g, item.DrawRect, item.ForeColor, item.BackColor, ui_draw.uiF_NORMAL, ui_draw.uiSF_LEFT, False, item.Selected)
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.ClipboardText
                                ui_draw.uiDRAW_Text(item.Tag, g, item.DrawRect, item.ForeColor, item.BackColor, item.Font, item.Format, False, False)
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Faction, ui_draw.uiSTYLES_TRACKED_ITEM.FactionLink
                                Dim factionId As xml_node = item.Tag
                                Dim faction As String = module_faction.GetFactionName(factionId("id"), Nothing)
                                Dim factionColor As Color = ui_draw.uiGetFactionColor(factionId("id"), True)
                                Dim p_struct As Font = ui_draw.uiF_NORMAL
                                If factionId("id") = "player" Then p_struct = ui_draw.uiF_BOLD
                                Select Case item.Style
                                    Case ui_draw.uiSTYLES_TRACKED_ITEM.Faction
                                        ui_draw.uiDraw_GroupItem(True, faction, Nothing, g, item.DrawRect, p_struct, item.BackColor, factionColor, False, False, False, item.Selected, Nothing, Nothing, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                                    Case ui_draw.uiSTYLES_TRACKED_ITEM.FactionLink
                                        ui_draw.uiDRAW_Text(faction, g, item.DrawRect, factionColor, item.BackColor, ui_draw.uiF_NORMAL, ui_draw.uiSF_LEFT, False, False)
                                End Select
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Coalition
                                Dim xml_coalition As xml_node = item.Tag
                                Dim coalitionName As String = module_translate.Languages.GetText(xml_coalition("name"))
                                If coalitionName Is Nothing Then coalitionName = xml_coalition("id")
                                If mPlayerCoalition IsNot Nothing Then
                                    If mPlayerCoalition = xml_coalition("id") Then coalitionName = coalitionName & " (" & module_translate.Languages.GetText("{20203,101}") & ")"
                                End If
                                Dim coalitionColor As Color = ui_draw.uiGetCoalitionColor(xml_coalition("id"), mPlayerCoalition)
                                ui_draw.uiDraw_GroupItem(True, coalitionName, Nothing, g, item.DrawRect, item.Font, item.BackColor, coalitionColor, False, False, False, item.Selected, Nothing, Nothing, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Licence
                                Dim xml_licence As xml_node = item.Tag
                                Dim xml_faction As xml_node = module_faction.Factions(xml_licence("faction"))
                                Dim licenceColor As Color = Color.FromArgb(xml_faction("color.r"), xml_faction("color.g"), xml_faction("color.b"))
                                Dim value As String = module_translate.Languages.GetText(xml_faction("shortname")) & " " & module_translate.Languages.GetText(xml_licence("name"))
                                ui_draw.uiDraw_GroupItem(True, value, Nothing, g, item.DrawRect, ui_draw.uiF_NORMAL, item.BackColor, licenceColor, False, False, False, item.Selected, Nothing, Nothing, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.ShipModelLink
                                Dim params = module_ship.GetShipNameParams(item.Tag, True)
                                ui_draw.uiDRAW_Text(module_translate.Languages.GetText(params(1)), g, item.DrawRect, item.ForeColor, item.BackColor, ui_draw.uiF_BOLD, ui_draw.uiSF_RIGHT, False, False)
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Ship
                                Dim xml_ship As xml_node = item.Tag
                                Dim p_value As String = module_translate.Languages.GetText(xml_ship("properties.identification.name"))
                                If p_value Is Nothing Then
                                    Dim params = module_ship.GetShipNameParams(xml_ship, True)
                                    p_value = module_translate.Languages.GetText(params(0))
                                End If
                                If xml_ship("code") IsNot Nothing Then p_value = p_value & " (" & xml_ship("code") & ")"
                                Dim p_selected As Boolean = xml_ship("selected")
                                ui_draw.uiDraw_GroupItem(True, p_value, Nothing, g, item.DrawRect, ui_draw.uiF_NORMAL, item.BackColor, item.ForeColor, False, False, False, p_selected, Nothing, Nothing, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.DropList
                                If item.Tag IsNot Nothing Then
                                    If TypeOf item.Tag Is xml_node Then
                                        Select Case CStr(item.Tag("class")).ToLower.Trim
                                            Case "engine", "shieldgenerator"
                                                ui_draw.uiDRAW_DropList(module_translate.Languages.GetText(item.Tag("properties.identification.name")), g, item.DrawRect, mForeColor, item.BackColor, False, True)
                                        End Select
                                    ElseIf TypeOf item.Tag Is Object() Then
                                        ui_draw.uiDRAW_DropList(item.Tag(0), g, item.DrawRect, mForeColor, item.BackColor, False, True)
                                    End If
                                End If
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.SVGButton
                                If item.Tag IsNot Nothing Then
                                    Dim p_svg As svg = SVGImages(item.Tag(0))
                                    ' The restore draw uses the item's own BackColor and
                                    ' ForeColor, without the group-background fallback and
                                    ' ActiveColor override used while hovered.
                                    ui_draw.uiDRAW_SVG(True, p_svg, ImageLayout.Zoom, g, item.DrawRect, item.BackColor, item.ForeColor, False, Nothing, 0F, False, Nothing)
                                End If
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Complex
                                If item.Tag IsNot Nothing Then
                                    xmlItem = item.Tag
                                    ui_draw.uiDRAW_Text(module_complex.GetComplexName(xmlItem, True), g, item.DrawRect, item.ForeColor, item.BackColor, ui_draw.uiF_BOLD, ui_draw.uiSF_LEFT, False, xmlItem("selected"))
                                End If
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Station
                                If item.Tag IsNot Nothing Then
                                    Dim xmlstation As xml_node = item.Tag
                                    Dim p_val As String = module_Station.GetStationName(xmlstation, False, True, True)
                                    If xmlstation("code") IsNot Nothing Then p_val = p_val & " (" & xmlstation("code") & ")"
                                    ui_draw.uiDRAW_Text(p_val, g, item.DrawRect, item.ForeColor, item.BackColor, ui_draw.uiF_BOLD, ui_draw.uiSF_LEFT, False, xmlstation("selected"))
                                End If
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.CheckBox
                                If item.Tag IsNot Nothing Then
                                    Dim xml_val As xml_node = Nothing
                                    If TypeOf item.Tag Is xml_node Then
                                        xml_val = item.Tag
                                    Else
                                        If TypeOf item.Tag Is Object() AndAlso item.Tag.Length = 3 Then
                                            xml_val = item.Tag(0)
                                        Else
                                            Continue For
                                        End If
                                    End If
                                    Dim p_check As Boolean = xml_val(item.Tip)
                                    ui_draw.uiDRAW_Checkbox(True, p_check, g, item.DrawRect, item.BackColor, False)
                                End If
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.StationModule
                                If item.Tag IsNot Nothing Then
                                    Dim xml_module As xml_node = item.Tag
                                    Dim p_selected As Boolean = (mSelectedItem = xml_module("key"))
                                    Dim p_value As String = module_translate.Languages.GetText(xml_module("name"))
                                    Dim p_hull As Single = module_modules.GetModuleHullState(xml_module)
                                    If p_hull < 1 And Not xml_module("state") = "building" Then p_value = p_value + " (" & module_translate.Languages.GetText("{1001,1}: ") & Fix(p_hull * 100) & "%)"
                                    ui_draw.uiDRAW_Text(p_value, g, item.DrawRect, item.ForeColor, item.BackColor, ui_draw.uiF_BOLD, ui_draw.uiSF_LEFT, False, p_selected)
                                End If
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.StationsBar
                                If item.Tag IsNot Nothing Then ui_draw.uiDRAW_Text(item.Tag, g, item.DrawRect, mForeColor, mBackColor, ui_draw.uiF_BOLD, ui_draw.uiSF_LEFT, False, False)
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Sector
                                If item.Tag IsNot Nothing Then
                                    Dim xmlsector As xml_node = item.Tag
                                    ui_draw.uiDRAW_Text(module_translate.Languages.GetText(xmlsector("properties.identification.name")), g, item.DrawRect, mForeColor, item.BackColor, ui_draw.uiF_NORMAL, ui_draw.uiSF_RIGHT, False, False)
                                End If
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.MapTarget
                                If item.Tag IsNot Nothing Then
                                    Dim sname As String = item.Tag(0)
                                    Dim targetColor As Color = item.Tag(1)
                                    ui_draw.uiDRAW_Text(sname, g, item.DrawRect, targetColor, item.BackColor, ui_draw.uiF_NORMAL, ui_draw.uiSF_RIGHT, False, False)
                                End If
                        End Select
                        If item.ToolTip IsNot Nothing Then
                            item.ToolTip.Hide(Container)
                            If TypeOf item.ToolTip.Tag Is String AndAlso item.ToolTip.Tag = "dlc_info" Then
                                RaiseEvent ItemChanged(Nothing)
                            End If
                        End If
                        item.Focused = False
                    End If
                Next
            End If
            ' The Graphics object from CreateGraphics is released after each move. GotFocus is
            ' raised on every move while events are enabled, whether or not any item was hit.
            g.Dispose()
            RaiseEvent GotFocus(Me)
        End If
    End Sub
    ''' <summary>
    ''' Restores every item still marked Focused when the pointer leaves the panel, because
    ''' MouseMove stops firing once the pointer is outside. Some styles are restored from different
    ''' data than in MouseMove: group columns always show Text; factions use the node's name, short
    ''' name and color.r/g/b attributes; stations and modules use mForeColor and mGroupBackColor.
    ''' </summary>
    Protected Overridable Sub MouseLeave(sender As Object, e As EventArgs)
        If mEventEnabled Then
            Container = sender
            Dim g As Graphics = Container.CreateGraphics
            If mTrackedItems IsNot Nothing Then
                For Each item As ui_draw.uiTRACKED_ITEM In mTrackedItems
                    If item.Focused Then
                        Select Case item.Style
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Text
                                If item.Tag IsNot Nothing Then ui_draw.uiDRAW_Text(item.Tag(0), g, item.DrawRect, mForeColor, item.BackColor, ui_draw.uiF_NORMAL, ui_draw.uiSF_LEFT, False, False)
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser
                                ui_draw.uiDRAW_Collapser(True, item.Tag.Collapsed, g, item.DrawRect, item.BackColor, False)
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupColumn
                                If item.Tag IsNot Nothing Then
                                    Dim text As String = item.Tag.Text
                                    ui_draw.uiDRAW_Text(text, g, item.DrawRect, item.Tag.ForeColor, item.Tag.BackColor, item.Tag.Font, item.Tag.Format, False, False)
                                End If
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Ware
                                Dim xml_ware As xml_node = item.Tag
                                Dim wareColor As Color = item.ForeColor
                                If xml_ware("transport") IsNot Nothing Then wareColor = ui_draw.ui_WareTransportColor(xml_ware("transport"))
                                ui_draw.uiDraw_GroupItem(True, module_translate.Languages.GetText(xml_ware("name")), Nothing, g, item.DrawRect, item.Font, item.BackColor, wareColor, False, False, False, item.Selected, Nothing, Nothing, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, item.withSepaarator)
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.ModificationLink
                                Dim mod_item As xml_node = item.Tag
                                Dim modvals = module_equipment_mods.GetEquipmentModVisibleData(mod_item, True)
                                ui_draw.uiDRAW_Text((module_translate.Languages.GetText(modvals(2) & " " & mod_item("name"))).Trim, g, item.DrawRect, item.ForeColor, item.BackColor, ui_draw.uiF_BOLD, ui_draw.uiSF_RIGHT, False, False)
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Modification
                                Dim mod_item As xml_node = item.Tag
                                Dim modvals = module_equipment_mods.GetEquipmentModVisibleData(mod_item, True)
                                Dim cap As String = module_translate.Languages.GetText(modvals(2) & " " & mod_item("name"))
                                ui_draw.uiDraw_GroupItem(True, cap, Nothing, g, item.DrawRect, ui_draw.uiF_NORMAL, item.BackColor, modvals(0), False, False, False, item.Selected, Nothing, Nothing, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Weapon
                                Dim xml_item As xml_node = item.Tag
                                ui_draw.uiDRAW_Text(module_translate.Languages.GetText(xml_item("properties.identification.name")), g, item.DrawRect, item.ForeColor, item.BackColor, ui_draw.uiF_NORMAL, ui_draw.uiSF_LEFT, False, item.Selected)

                            Case ui_draw.uiSTYLES_TRACKED_ITEM.ClipboardText
                                ui_draw.uiDRAW_Text(item.Tag, g, item.DrawRect, item.ForeColor, item.BackColor, item.Font, item.Format, False, False)
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Faction, ui_draw.uiSTYLES_TRACKED_ITEM.FactionLink
                                Dim factionId As xml_node = item.Tag
                                Dim faction As String = module_translate.Languages.GetText(factionId("name"))
                                ' The caption is the translated name followed by the short name in
                                ' brackets. It falls back to the id only when the caption is still
                                ' Nothing after that.
                                If factionId("shortname") IsNot Nothing Then faction = faction & " (" & module_translate.Languages.GetText(factionId("shortname")) & ")"
                                If faction Is Nothing Then faction = factionId("id")
                                Dim factionColor As Color = Color.FromArgb(factionId("color.r"), factionId("color.g"), factionId("color.b"))
                                Select Case item.Style
                                    Case ui_draw.uiSTYLES_TRACKED_ITEM.Faction
                                        ui_draw.uiDraw_GroupItem(True, faction, Nothing, g, item.DrawRect, ui_draw.uiF_NORMAL, item.BackColor, factionColor, False, False, False, item.Selected, Nothing, Nothing, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                                    Case ui_draw.uiSTYLES_TRACKED_ITEM.FactionLink
                                        ui_draw.uiDRAW_Text(faction, g, item.DrawRect, factionColor, item.BackColor, ui_draw.uiF_NORMAL, ui_draw.uiSF_LEFT, False, False)
                                End Select

                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Coalition
                                Dim xml_coalition As xml_node = item.Tag
                                Dim coalitionName As String = module_translate.Languages.GetText(xml_coalition("name"))
                                If coalitionName Is Nothing Then coalitionName = xml_coalition("id")
                                If mPlayerCoalition IsNot Nothing Then
                                    If mPlayerCoalition = xml_coalition("id") Then coalitionName = coalitionName & " (" & module_translate.Languages.GetText("{20203,101}") & ")"
                                End If
                                Dim coalitionColor As Color = ui_draw.uiGetCoalitionColor(xml_coalition("id"), mPlayerCoalition)
                                ui_draw.uiDraw_GroupItem(True, coalitionName, Nothing, g, item.DrawRect, item.Font, item.BackColor, coalitionColor, False, False, False, item.Selected, Nothing, Nothing, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Licence
                                Dim xml_licence As xml_node = item.Tag
                                Dim xml_faction As xml_node = module_faction.Factions(xml_licence("faction"))
                                Dim licenceColor As Color = Color.FromArgb(xml_faction("color.r"), xml_faction("color.g"), xml_faction("color.b"))
                                Dim value As String = module_translate.Languages.GetText(xml_faction("shortname")) & " " & module_translate.Languages.GetText(xml_licence("name"))
                                ui_draw.uiDraw_GroupItem(True, value, Nothing, g, item.DrawRect, ui_draw.uiF_NORMAL, item.BackColor, licenceColor, False, False, False, item.Selected, Nothing, Nothing, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.ShipModelLink
                                Dim params = module_ship.GetShipNameParams(item.Tag, True)
                                ui_draw.uiDRAW_Text(module_translate.Languages.GetText(params(1)), g, item.DrawRect, item.ForeColor, item.BackColor, ui_draw.uiF_BOLD, ui_draw.uiSF_RIGHT, False, False)
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Ship
                                Dim xml_ship As xml_node = item.Tag
                                Dim p_value As String = module_translate.Languages.GetText(xml_ship("properties.identification.name"))
                                If p_value Is Nothing Then
                                    Dim params = module_ship.GetShipNameParams(xml_ship, True)
                                    p_value = module_translate.Languages.GetText(params(0))
                                End If
                                If xml_ship("code") IsNot Nothing Then p_value = p_value & " (" & xml_ship("code") & ")"
                                Dim p_selected As Boolean = xml_ship("selected")
                                ui_draw.uiDraw_GroupItem(True, p_value, Nothing, g, item.DrawRect, ui_draw.uiF_NORMAL, item.BackColor, item.ForeColor, False, False, False, p_selected, Nothing, Nothing, ui_draw.uiSTYLES_STATE_ICON.NONE, Nothing, Nothing, True)
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.DropList
                                If item.Tag IsNot Nothing Then
                                    If TypeOf item.Tag Is xml_node Then
                                        Select Case CStr(item.Tag("class")).ToLower.Trim
                                            Case "engine", "shieldgenerator"
                                                ui_draw.uiDRAW_DropList(module_translate.Languages.GetText(item.Tag("properties.identification.name")), g, item.DrawRect, mForeColor, item.BackColor, False, True)
                                        End Select
                                    ElseIf TypeOf item.Tag Is Object() Then
                                        ui_draw.uiDRAW_DropList(item.Tag(0), g, item.DrawRect, mForeColor, item.BackColor, False, True)
                                    End If
                                End If

                            Case ui_draw.uiSTYLES_TRACKED_ITEM.SVGButton
                                If item.Tag IsNot Nothing Then
                                    Dim p_svg As svg = SVGImages(item.Tag(0))
                                    ui_draw.uiDRAW_SVG(True, p_svg, ImageLayout.Zoom, g, item.DrawRect, item.BackColor, item.ForeColor, False, Nothing, 0F, False, Nothing)
                                End If
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Complex
                                If item.Tag IsNot Nothing Then
                                    Dim xml_complex As xml_node = item.Tag
                                    ui_draw.uiDRAW_Text(module_complex.GetComplexName(xml_complex, True), g, item.DrawRect, item.ForeColor, item.BackColor, ui_draw.uiF_BOLD, ui_draw.uiSF_LEFT, False, xml_complex("selected"))
                                End If
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Station
                                If item.Tag IsNot Nothing Then
                                    Dim xmlstation As xml_node = item.Tag
                                    Dim p_val As String = module_Station.GetStationName(xmlstation, False, True, True)
                                    If xmlstation("code") IsNot Nothing Then p_val = p_val & " (" & xmlstation("code") & ")"
                                    ui_draw.uiDRAW_Text(p_val, g, item.DrawRect, mForeColor, mGroupBackColor, ui_draw.uiF_BOLD, ui_draw.uiSF_LEFT, False, xmlstation("selected"))
                                End If
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.CheckBox
                                If item.Tag IsNot Nothing Then
                                    Dim xml_val As xml_node = Nothing
                                    If TypeOf item.Tag Is xml_node Then
                                        xml_val = item.Tag
                                    Else
                                        If TypeOf item.Tag Is Object() AndAlso item.Tag.Length = 3 Then
                                            xml_val = item.Tag(0)
                                        Else
                                            Continue For
                                        End If
                                    End If
                                    Dim p_check As Boolean = xml_val(item.Tip)
                                    ui_draw.uiDRAW_Checkbox(True, p_check, g, item.DrawRect, item.BackColor, False)
                                End If
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.StationModule
                                If item.Tag IsNot Nothing Then
                                    Dim xml_module As xml_node = item.Tag
                                    Dim p_selected As Boolean = (mSelectedItem = xml_module("key"))
                                    Dim p_value As String = module_translate.Languages.GetText(xml_module("name"))
                                    Dim p_hull = module_modules.GetModuleHullState(xml_module)
                                    If p_hull < 1 And Not xml_module("state") = "building" Then p_value = p_value + " (" & module_translate.Languages.GetText("{1001,1}: ") & Fix(p_hull * 100) & "%)"
                                    ui_draw.uiDRAW_Text(p_value, g, item.DrawRect, mForeColor, mGroupBackColor, ui_draw.uiF_BOLD, ui_draw.uiSF_LEFT, False, p_selected)
                                End If
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.StationsBar
                                If item.Tag IsNot Nothing Then ui_draw.uiDRAW_Text(item.Tag, g, item.DrawRect, mForeColor, mBackColor, ui_draw.uiF_BOLD, ui_draw.uiSF_LEFT, False, False)
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Sector
                                If item.Tag IsNot Nothing Then
                                    Dim xmlsector As xml_node = item.Tag
                                    ui_draw.uiDRAW_Text(module_translate.Languages.GetText(xmlsector("properties.identification.name")), g, item.DrawRect, mForeColor, item.BackColor, ui_draw.uiF_NORMAL, ui_draw.uiSF_RIGHT, False, False)
                                End If
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.MapTarget
                                If item.Tag IsNot Nothing Then
                                    Dim sname As String = item.Tag(0)
                                    Dim targetColor As Color = item.Tag(1)
                                    ui_draw.uiDRAW_Text(sname, g, item.DrawRect, targetColor, item.BackColor, ui_draw.uiF_NORMAL, ui_draw.uiSF_RIGHT, False, False)
                                End If
                        End Select
                        If item.ToolTip IsNot Nothing Then item.ToolTip.Hide(Container)
                        item.Focused = False
                    End If
                Next
            End If
            g.Dispose()
        End If
        ' Runs whether or not events are enabled, so the dlc_panel page always receives
        ' ItemChanged(Nothing) when the pointer leaves.
        If mId = "dlc_panel" Then RaiseEvent ItemChanged(Nothing)
    End Sub

    ''' <summary>
    ''' Dispatches a click to every tracked item under the pointer, according to the item's style.
    ''' Many styles report their tag through RaiseEvent_ItemClicked. Collapsers toggle groups, drop
    ''' lists open a popup or call DropList_Activate, SVG buttons are routed to ButtonClicked,
    ''' GroupButtonClicked or ExportButton_Click, check boxes flip an attribute, and ClipboardText
    ''' copies its tag.
    ''' </summary>
    Protected Overridable Sub MouseClick(sender As Object, e As MouseEventArgs)
        ' Ends any running button hold before anything else, even while events are disabled.
        ' Painting runs after mHoldButton is cleared.
        If holdTimer IsNot Nothing Then
            holdTimer.Stop()
            holdTimer.Dispose()
            holdTimer = Nothing
            mHoldButton = False
            Painting()
        End If
        If mEventEnabled Then
            Container = sender
            Container.Focus()
            If mTrackedItems IsNot Nothing Then
                For Each item As ui_draw.uiTRACKED_ITEM In mTrackedItems
                    If item.TrackRect.Contains(e.Location) Then
                        Select Case item.Style
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Text
                                If item.Tag IsNot Nothing AndAlso TypeOf item.Tag Is Array Then RaiseEvent_ItemClicked(item.Tag(1))
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupCollapser
                                ' A right click on any collapser collapses every uiGROUP in
                                ' mGroups but leaves mGroupsState unchanged. A left click toggles
                                ' only this group and records the new state through SetGroup.
                                If e.Button = MouseButtons.Right Then
                                    If mGroups IsNot Nothing Then
                                        For Each oitem In mGroups
                                            If TypeOf oitem Is ui_draw.uiGROUP Then oitem.Collapsed = True
                                        Next
                                        Painting()
                                    End If
                                Else
                                    item.Tag.Collapsed = Not item.Tag.Collapsed
                                    SetGroup(item.Tag.Id, item.Tag.Collapsed, mAddNewGroups)
                                    Painting()
                                End If
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.GroupColumn
                                If item.Tag IsNot Nothing Then GroupColumnClicked(item.Tag)
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.ModificationLink, ui_draw.uiSTYLES_TRACKED_ITEM.Ware, ui_draw.uiSTYLES_TRACKED_ITEM.Modification, ui_draw.uiSTYLES_TRACKED_ITEM.Weapon
                                Dim xmlItem As xml_node = item.Tag
                                RaiseEvent_ItemClicked(xmlItem)
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.ClipboardText
                                ' Clipboard.SetText throws for a null or empty string and when the
                                ' clipboard is busy; any such exception is swallowed and the click
                                ' is ignored.
                                Try
                                    Clipboard.SetText(item.Tag)

                                Catch ex As Exception
                                End Try
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Faction, ui_draw.uiSTYLES_TRACKED_ITEM.FactionLink
                                Dim xmlFaction As xml_node = item.Tag
                                RaiseEvent_ItemClicked(xmlFaction)
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Coalition
                                Dim xmlCoalition As xml_node = item.Tag
                                RaiseEvent_ItemClicked(xmlCoalition)
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Licence
                                Dim xmlLicence As xml_node = item.Tag
                                RaiseEvent_ItemClicked(xmlLicence)
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.ShipModelLink
                                Dim xml_ship As xml_node = item.Tag
                                RaiseEvent_ItemClicked(xml_ship)
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Ship
                                Dim xml_ship As xml_node = item.Tag
                                ' Ships are remembered by their code, while stations, modules and
                                ' complexes below are remembered by key.
                                mSelectedItem = xml_ship("code")
                                RaiseEvent_ItemClicked(xml_ship)
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.DropList
                                If item.Tag IsNot Nothing Then
                                    If TypeOf item.Tag Is xml_node Then
                                        ' A node whose name contains thruster is treated as a
                                        ' thruster whatever its class. The resulting class chooses
                                        ' the family (engines, thrusters or shields) that the list
                                        ' is built for.
                                        Dim ml_class As String = item.Tag("class")
                                        Dim thrusterType As String = ""
                                        If item.Tag("name").Contains("thruster") Then ml_class = "thruster"

                                        Dim selectedIndex As Integer = -1
                                        Dim listItems As Collection = Nothing
                                        Select Case ml_class.ToLower.Trim
                                            Case "engine"
                                                thrusterType = "engines"
                                            Case "thruster"
                                                thrusterType = "thrusters"
                                            Case "shieldgenerator"
                                                thrusterType = "shields"
                                        End Select
                                        If thrusterType = "engines" Or thrusterType = "thrusters" Or thrusterType = "shields" Then
                                            ' The family is written into the node's tag attribute
                                            ' before SetDropListItem runs. That override fills
                                            ' mDropListItems and may set selectedIndex through
                                            ' ByRef; otherwise selectedIndex stays at -1.
                                            item.Tag("tag") = thrusterType
                                            SetDropListItem(item.Tag, selectedIndex)
                                            ' Exit Sub leaves the whole handler, so no other item
                                            ' under the pointer is handled and GotFocus is not
                                            ' raised.
                                            If mDropListItems Is Nothing Then Exit Sub
                                            listItems = New Collection
                                            ' Candidates are indexed and keyed from 1 in list
                                            ' order. For example, three candidates get 1 to 3 and
                                            ' the empty choice below gets 4.
                                            For itm As Integer = 1 To mDropListItems.Count
                                                Dim dropItem As New Form_DropList.DropListItem()
                                                With dropItem
                                                    .Name = module_translate.Languages.GetText(mDropListItems(itm)("properties.identification.name"))
                                                    .Index = itm
                                                    .ForeColor = mForeColor
                                                    .Tag = mDropListItems(itm)
                                                End With
                                                listItems.Add(dropItem, itm)
                                            Next

                                            ' Appends an empty-slot choice in grey: a new macro
                                            ' node with the same family tag and the clicked node's
                                            ' connection, but with class empty.
                                            Dim dropItem_Default As New Form_DropList.DropListItem()
                                            Dim xml_item As xml_node = New xml_node("macro")
                                            xml_item("tag") = thrusterType
                                            xml_item("connection") = item.Tag("connection")
                                            xml_item("class") = "empty"
                                            dropItem_Default.Name = module_translate.Languages.GetText("{1001,7906}")
                                            dropItem_Default.Index = mDropListItems.Count + 1
                                            dropItem_Default.ForeColor = Color.Gray
                                            dropItem_Default.Tag = xml_item
                                            listItems.Add(dropItem_Default, mDropListItems.Count + 1)
                                        End If

                                        ' Nodes of other classes leave listItems as Nothing, so no
                                        ' popup opens and the handler exits.
                                        If listItems Is Nothing Then Exit Sub
                                        mDropList = New Form_DropList
                                        mDropList.SetList(listItems, selectedIndex, thrusterType)
                                        ' The popup opens directly under the item in screen
                                        ' coordinates, with the item's width, overlapping its
                                        ' bottom edge by one pixel.
                                        Dim screenlocation = Container.RectangleToScreen(item.TrackRect)
                                        mDropList.ShowDropList(screenlocation.Width, screenlocation.X, screenlocation.Y + item.TrackRect.Height - 1)
                                    ElseIf TypeOf item.Tag Is Object() Then
                                        DropList_Activate(item, item.Tag)
                                    End If
                                End If
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.SVGButton
                                If item.Tag IsNot Nothing Then
                                    ' Each button click clears the Shift latch. Tag element 0 is
                                    ' the button id and element 1 its parameter, and the
                                    ' parameter's type chooses the route. A node raises
                                    ' ButtonClicked, then GroupButtonClicked with the node wrapped
                                    ' in an array. An object array goes only to
                                    ' GroupButtonClicked, followed by ItemChanged for its element
                                    ' 0 unless the id is button_exclam.
                                    mShiftPressed = False
                                    Dim param As Object = item.Tag(1)
                                    If TypeOf item.Tag(0) Is String Then
                                        ' The export hook is called in addition to the routing
                                        ' below, not instead of it.
                                        If item.Tag(0) = "button_export" Then ' open export window
                                            ExportButton_Click(param)
                                        End If
                                        If TypeOf param Is xml_node Then
                                            RaiseEvent ButtonClicked(item.Tag(0), param, e.Button)
                                            GroupButtonClicked(item.Tag(0), {item.Tag(1)})
                                        ElseIf TypeOf param Is Object() Then
                                            GroupButtonClicked(item.Tag(0), item.Tag(1))
                                            If Not item.Tag(0) = "button_exclam" Then
                                                RaiseEvent ItemChanged(param(0))
                                            End If
                                        ElseIf TypeOf param Is ui_draw.uiGROUP Then
                                            RaiseEvent ButtonClicked(item.Tag(0), {param, item.Tag(2)}, e.Button)
                                        Else
                                            RaiseEvent ButtonClicked(item.Tag(0), param, e.Button)
                                            ' A Collection parameter also reaches
                                            ' GroupButtonClicked as a pair with the tag's element
                                            ' 2, if such an element exists.
                                            If TypeOf param Is Collection AndAlso item.Tag.Length > 2 Then GroupButtonClicked(item.Tag(0), {item.Tag(1), item.Tag(2)})
                                        End If
                                    End If
                                End If
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Station, ui_draw.uiSTYLES_TRACKED_ITEM.StationModule, ui_draw.uiSTYLES_TRACKED_ITEM.Complex
                                If item.Tag IsNot Nothing Then
                                    Dim xml_item As xml_node = item.Tag
                                    mSelectedItem = xml_item("key")
                                    RaiseEvent_ItemClicked(item.Tag)
                                End If
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.CheckBox
                                If item.Tag IsNot Nothing Then
                                    Dim xml_val As xml_node = Nothing
                                    If TypeOf item.Tag Is xml_node Then
                                        xml_val = item.Tag
                                        ' Flips the boolean attribute named by Tip. The plain node
                                        ' form always raises ItemChanged. In the array form,
                                        ' element 1 names a method on this object that is called
                                        ' by name after the flip, and element 2 decides whether
                                        ' ItemChanged is raised.
                                        xml_val(item.Tip) = Not xml_val(item.Tip)
                                        RaiseEvent ItemChanged(xml_val)
                                    Else
                                        If TypeOf item.Tag Is Object() AndAlso item.Tag.Length = 3 Then
                                            xml_val = item.Tag(0)
                                            xml_val(item.Tip) = Not xml_val(item.Tip)
                                            If Not item.Tag(1) Is Nothing Then Call CallByName(Me, item.Tag(1), CallType.Method)
                                            If item.Tag(2) Then RaiseEvent ItemChanged(xml_val)
                                        End If
                                    End If
                                End If
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.StationsBar
                                ' The stations bar reports the fixed string station_bar instead of
                                ' a node.
                                RaiseEvent_ItemClicked("station_bar")
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Sector
                                Dim xmlsector As xml_node = item.Tag
                                RaiseEvent_ItemClicked(xmlsector)
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.MapTarget
                                If item.Tag IsNot Nothing Then
                                    ' The target node from tag element 2 is wrapped in a new node
                                    ' of class map_object, so listeners receive map targets in a
                                    ' form they can tell apart from other nodes.
                                    Dim xmltarget As xml_node = item.Tag(2)
                                    Dim xmlObject As New xml_node("node")
                                    xmlObject("class") = "map_object"
                                    xmlObject("target") = xmltarget
                                    RaiseEvent_ItemClicked(xmlObject)
                                End If
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.Clickable
                                If item.Tag IsNot Nothing Then RaiseEvent_ItemClicked(item.Tag)
                        End Select
                    End If
                Next
            End If
            RaiseEvent GotFocus(Me)
        End If
    End Sub
    ''' <summary>
    ''' Only SVG buttons whose parameter is an object array react: GroupButtonDoubleClicked runs,
    ''' then ItemChanged with the parameter's element 0. The first click of a double click has
    ''' already gone through MouseClick.
    ''' </summary>
    Protected Overridable Sub MouseDoubleClick(sender As Object, e As MouseEventArgs)
        If mEventEnabled Then
            Container = sender
            Container.Focus()
            If mTrackedItems IsNot Nothing Then
                For Each item As ui_draw.uiTRACKED_ITEM In mTrackedItems
                    If item.TrackRect.Contains(e.Location) Then
                        Select Case item.Style
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.SVGButton
                                If item.Tag IsNot Nothing Then
                                    Dim param As Object = item.Tag(1)
                                    If TypeOf item.Tag(0) Is String AndAlso TypeOf param Is Object() Then
                                        GroupButtonDoubleClicked(item.Tag(0), item.Tag(1))
                                        RaiseEvent ItemChanged(param(0))
                                    End If
                                End If
                        End Select
                    End If
                Next
            End If
            RaiseEvent GotFocus(Me)
        End If
    End Sub
    ''' <summary>
    ''' Pressing an SVG button whose parameter array starts with a node starts a repeat. After 400
    ''' ms the tick calls GroupButtonClicked by name with the same id and parameter, then repeats
    ''' every 40 ms until MouseUp or MouseClick stops it. A previous hold timer is disposed first,
    ''' so only one repeat runs.
    ''' </summary>
    Protected Overridable Sub MouseDown(sender As Object, e As MouseEventArgs)
        If mEventEnabled Then
            Container = sender
            Container.Focus()
            If mTrackedItems IsNot Nothing Then
                For Each item As ui_draw.uiTRACKED_ITEM In mTrackedItems
                    If item.TrackRect.Contains(e.Location) Then
                        Select Case item.Style
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.SVGButton
                                If item.Tag IsNot Nothing Then
                                    Dim param As Object = item.Tag(1)
                                    If TypeOf item.Tag(0) Is String And TypeOf param Is Object() Then
                                        If TypeOf param(0) Is xml_node Then
                                            mHoldButton = True
                                            If holdTimer IsNot Nothing Then
                                                holdTimer.Stop()
                                                holdTimer.Dispose()
                                            End If
                                            holdTimer = New Timer
                                            AddHandler holdTimer.Tick, AddressOf holderTimerTick
                                            ' The timer's Tag holds the method name and its
                                            ' argument array for CallByName. The argument array
                                            ' {id, parameter} matches GroupButtonClicked(buttonId,
                                            ' obj).
                                            Dim cparam As Object() = {item.Tag(0), item.Tag(1)}
                                            holdTimer.Tag = {"GroupButtonClicked", cparam}
                                            holdTimer.Interval = 400
                                            holdTimer.Start()
                                        End If
                                    End If
                                End If
                        End Select
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Releasing the button ends the repeat and repaints with mHoldButton cleared. This runs
    ''' whether or not events are enabled.
    ''' </summary>
    Protected Overridable Sub MouseUp(sender As Object, e As MouseEventArgs)
        If holdTimer IsNot Nothing Then
            holdTimer.Stop()
            holdTimer.Dispose()
            holdTimer = Nothing
            mHoldButton = False
            Painting()
        End If
    End Sub
    ''' <summary>
    ''' Shift is latched on the first key-down that has Shift and released only by a key-up without
    ''' Shift.
    ''' </summary>
    Protected Overridable Sub KeyDown(sender As Object, e As KeyEventArgs)
        If e.Shift And Not mShiftPressed Then
            mShiftPressed = True
        End If
    End Sub
    Protected Overridable Sub KeyUp(sender As Object, e As KeyEventArgs)
        If Not e.Shift And mShiftPressed Then
            mShiftPressed = False
        End If
    End Sub
    ''' <summary>
    ''' Clears the latch so that Shift pressed in another control does not carry over.
    ''' </summary>
    Protected Sub LostFocus()
        If mShiftPressed Then mShiftPressed = False
    End Sub

    ''' <summary>
    ''' Takes the sender as the scroll bar, repaints at its new Value and returns focus to the
    ''' panel. GotFocus is raised only when a Container is known.
    ''' </summary>
    Protected Overridable Sub Scrolling(sender As Object)
        If mEventEnabled Then
            Scroll = sender
            Painting()
            If Container IsNot Nothing Then
                Container.Focus()
                RaiseEvent GotFocus(Me)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Debounces typing. The first change creates a 200 ms timer and each later change restarts it,
    ''' so Filtering runs once, 200 ms after the last keystroke. If Filter is Nothing and no timer
    ''' exists, nothing starts.
    ''' </summary>
    Protected Sub FilterChanged(sender As Object, e As EventArgs)
        If mEventEnabled Then
            If inputTimer Is Nothing And Filter IsNot Nothing Then
                inputTimer = New Timer
                AddHandler inputTimer.Tick, AddressOf inputTimerTick
                inputTimer.Interval = 200
                inputTimer.Start()
            ElseIf inputTimer IsNot Nothing Then
                inputTimer.Stop()
                inputTimer.Start()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Hook that receives the trimmed filter text once typing pauses; empty in this class.
    ''' </summary>
    Protected Overridable Sub Filtering(mask As String)
    End Sub


    ''' <summary>
    ''' Hook where a derived page draws itself. Every repaint in this class, including those from
    ''' the wheel, drop list, hold repeat and animator threads, goes through it.
    ''' </summary>
    Protected Overridable Sub Painting()
    End Sub
    ''' <summary>
    ''' Target of SVG button clicks and of the hold repeat. The repeat calls it by name through
    ''' CallByName, so an override has to keep this name and signature.
    ''' </summary>
    Public Overridable Sub GroupButtonClicked(buttonId As String, obj As Object())
    End Sub
    Public Overridable Sub GroupButtonDoubleClicked(buttonId As String, obj As Object())
    End Sub
    ''' <summary>
    ''' Forwards the popup's selection to the DropListSelectChanged hook.
    ''' </summary>
    Private Sub DropList_SelectedIndexChanged(Tag As Object, selectedIndex As Integer) Handles mDropList.SelectedIndexChanged
        DropListSelectChanged(Tag, selectedIndex)
    End Sub

    ''' <summary>
    ''' Repaints once the popup closes and drops the reference, so the next drop-list click creates
    ''' a new popup.
    ''' </summary>
    Private Sub DropList_ListClosed() Handles mDropList.ListClosed
        Painting()
        mDropList = Nothing
    End Sub
    Protected Overridable Sub DropList_Activate(trackitem As ui_draw.uiTRACKED_ITEM, tag() As Object)
    End Sub
    Protected Overridable Sub SetDropListItem(tag As Object, ByRef selectedIndex As Integer)
    End Sub
    Protected Overridable Sub DropListSelectChanged(tag As Object, ByRef selectedIndex As Integer)
    End Sub
    Protected Overridable Sub ExportButton_Click(tag As Object)
    End Sub

    ''' <summary>
    ''' Runs the stored call only while holdTimer still exists, because a tick can already be queued
    ''' when MouseUp clears it. Exceptions from the call are swallowed. After the first 400 ms tick
    ''' the interval drops to 40 ms, so a held button repeats about 25 times a second.
    ''' </summary>
    Private Sub holderTimerTick(sender As Object, e As EventArgs)
        If sender.Tag IsNot Nothing And holdTimer IsNot Nothing Then
            Dim func As String = sender.Tag(0)
            Dim param As Object() = sender.Tag(1)
            Try
                CallByName(Me, func, CallType.Method, param)
            Catch ex As Exception
            End Try
        End If
        If holdTimer IsNot Nothing Then holdTimer.Interval = 40
    End Sub
    ''' <summary>
    ''' Fires once: it applies the filter, then disposes the timer, so the next change starts a new
    ''' debounce.
    ''' </summary>
    Private Sub inputTimerTick(sender As Object, e As EventArgs)
        Filtering(Filter.Text.Trim)
        inputTimer.Stop()
        inputTimer.Dispose()
        inputTimer = Nothing
    End Sub
    Protected Overridable Sub GroupColumnClicked(item As ui_draw.uiGROUP_COLUMN)
    End Sub
    ''' <summary>
    ''' Counts notches and ignores the size of e.Delta: any positive delta means one step up, any
    ''' negative delta one step down, and zero means no step. The first notch of a burst resets the
    ''' count and starts the 50 ms collecting timer; notches during the lock interval are dropped.
    ''' </summary>
    Protected Overridable Sub MouseWheel(sender As Object, e As MouseEventArgs)
        If MouseWheelEnabled And Not MouseWheelLockTimer.Enabled Then
            If Not MouseWheelTimer.Enabled Then
                MouseWheelDelta = 0
                MouseWheelTimer.Start()
            End If
            If e.Delta > 0 Then MouseWheelDelta -= 1 Else If e.Delta < 0 Then MouseWheelDelta += 1
        End If
    End Sub
    ''' <summary>
    ''' Applies the collected steps at once. Value moves by SmallChange per step and is clamped to
    ''' the range 0 to Maximum: Value 40, SmallChange 20, delta +3 and Maximum 90 gives 100, which
    ''' is clamped to 90. Wheel input is blocked while this runs and for one lock interval
    ''' afterwards.
    ''' </summary>
    Private Sub MouseWheelTimerComplete()
        MouseWheelEnabled = False
        MouseWheelTimer.Stop()

        If mEventEnabled Then
            Dim tscroll As Long
            If Scroll IsNot Nothing Then
                tscroll = Scroll.Value
                tscroll += Scroll.SmallChange * MouseWheelDelta
                If tscroll < 0 Then tscroll = 0
                If tscroll > Scroll.Maximum Then tscroll = Scroll.Maximum
                Scroll.Value = tscroll
                Painting()
            End If
            RaiseEvent GotFocus(Me)
        End If
        MouseWheelLockTimer.Start()
        MouseWheelEnabled = True
    End Sub
    Private Sub MouseWheelLockTimerComplete()
        MouseWheelLockTimer.Stop()
    End Sub

    ''' <summary>
    ''' Sizes the scroll bar for content of height position + dy in the panel. Maximum is the
    ''' overflow, or 0 when everything fits: 300 + 40 in a panel 250 high gives 90. If Value now
    ''' exceeds Maximum, it is pulled back and the page repainted. LargeChange is one panel height
    ''' and SmallChange one group row, which is the wheel's unit. mEventEnabled is left True
    ''' afterwards.
    ''' </summary>
    Protected Overridable Sub UpdateScroll(position As Long, dy As Integer)
        If Scroll IsNot Nothing And Container IsNot Nothing Then
            Dim cheight As Integer = Container.Height
            Dim cwidth As Long = dy + position
            mEventEnabled = False
            With Scroll
                If cwidth > cheight Then .Maximum = cwidth - cheight Else .Maximum = 0
                If .Value > .Maximum Then
                    .Value = .Maximum
                    Painting()
                End If
                .LargeChange = cheight
                .SmallChange = ui_draw.uiSIZE_GROUP_HEIGHT
            End With
            mEventEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Empties the region list before a paint pass rebuilds it, hiding and disposing each item's
    ''' tooltip so that no popup outlives its region. Returns the SvgId of the last item still
    ''' marked Focused, or an empty string if none is. Creates the collection on first use.
    ''' </summary>
    Protected Function InitTrackedItems() As String
        Dim actId As String = ""
        If mTrackedItems IsNot Nothing Then
            For Each item As ui_draw.uiTRACKED_ITEM In mTrackedItems
                If item.ToolTip IsNot Nothing Then
                    If item.ToolTip.Active Then item.ToolTip.Hide(Container)
                    item.ToolTip.Dispose()
                End If
                If item.Focused Then actId = item.SvgId
            Next
        Else
            mTrackedItems = New Collection
        End If
        mTrackedItems.Clear()
        Return actId
    End Function

    ''' <summary>
    ''' Records a group's collapsed state and can also create its uiGROUP. If no state is given, an
    ''' existing entry keeps its stored state and a new entry starts as False. An entry that is not
    ''' a GroupState is replaced before the assignment. A uiGROUP is added with the resolved state
    ''' only when its id is missing from mGroups and addGroup is True; an existing group is not
    ''' updated here.
    ''' </summary>
    Public Sub SetGroup(id As String, Optional ByVal groupState As Object = Nothing, Optional ByVal addGroup As Boolean = True)
        If mGroupsState Is Nothing Then mGroupsState = New Collection
        If mGroupsState.Contains(id) Then
            If groupState Is Nothing Then
                groupState = mGroupsState(id).State
            Else
                If Not TypeOf mGroupsState(id) Is GroupState Then
                    mGroupsState.Remove(id)
                    mGroupsState.Add(New GroupState(id, groupState), id)
                End If
                mGroupsState(id).State = groupState
            End If
        Else
            If groupState Is Nothing Then groupState = False
            mGroupsState.Add(New GroupState(id, groupState), id)
        End If

        If Not mGroups.Contains(id) And addGroup Then
            mGroups.Add(New ui_draw.uiGROUP(id, groupState, Nothing, Nothing), id)
        End If
    End Sub
    Public Sub RaiseEvent_ItemChanged(item As Object)
        RaiseEvent ItemChanged(item)
    End Sub
    ''' <summary>
    ''' Raises ItemClicked first, then calls the EventItemClicked hook. Derived pages can override
    ''' either step.
    ''' </summary>
    Public Overridable Sub RaiseEvent_ItemClicked(item As Object)
        RaiseEvent ItemClicked(item)
        EventItemClicked()
    End Sub
    Protected Overridable Sub EventItemClicked()
    End Sub
    ''' <summary>
    ''' Even-odd ray-casting test. For each edge that straddles the point's Y, the X where the edge
    ''' meets that horizontal line is computed, and each crossing left of the point flips the
    ''' result. For the square (0,0),(10,0),(10,10),(0,10) and the point (5,5), only the two
    ''' vertical edges straddle; the crossing at x=0 flips and the one at x=10 does not, giving
    ''' True. Nothing and the point (0,0) return False.
    ''' </summary>
    Protected Function PointInPolygon(points() As PointF, location As Point) As Boolean
        If points Is Nothing Or location.IsEmpty Then Return False
        Dim result As Boolean = False
        Dim j As Integer = points.Count - 1
        For i As Integer = 0 To points.Count - 1
            If (((points(i).Y < location.Y) And (points(j).Y >= location.Y)) Or ((points(j).Y < location.Y) And (points(i).Y >= location.Y))) Then
                If (points(i).X + (location.Y - points(i).Y) / (points(j).Y - points(i).Y) * (points(j).X - points(i).X) < location.X) Then
                    result = Not result
                End If
            End If
            j = i
        Next
        Return result
    End Function
    ''' <summary>
    ''' Scales each vertex by scaleX and scaleY, then offsets it by location: (2,3) with scales 2
    ''' and 0.5 at (100,50) becomes (104,51.5). Nothing, either scale being zero, or the point (0,0)
    ''' returns the input array unchanged.
    ''' </summary>
    Protected Function ScalePolygon(points() As PointF, location As Point, scaleX As Single, scaleY As Single) As PointF()
        If points Is Nothing Or scaleX = 0 Or scaleY = 0 Or location.IsEmpty Then Return points
        Dim cPoint As PointF
        Dim scaledPoints As New Collection
        For Each p As PointF In points
            cPoint = New PointF
            cPoint.X = location.X + (p.X * scaleX)
            cPoint.Y = location.Y + (p.Y * scaleY)
            scaledPoints.Add(cPoint)
        Next
        Return (From pt In scaledPoints Select CType(pt, PointF)).ToArray
    End Function

    ''' <summary>
    ''' Blocks the calling thread, polling every msec milliseconds (5 by default), until mUpdating
    ''' is False. On the UI thread this also stops message processing for that time.
    ''' </summary>
    Protected Sub AwaitUpdating(Optional ByVal msec As Integer = 5)
        While mUpdating
            Threading.Thread.Sleep(msec)
        End While
    End Sub

    ''' <summary>
    ''' Turns a tracked item into an owner-drawn state tooltip holder. A Collection of exclamations
    ''' supplies its first element's Caption as Tip and is kept in ToolTip.Tag; a String becomes the
    ''' Tip with no tag; any other type leaves the item untouched. The tooltip is created inactive,
    ''' and the item's tag and style are replaced.
    ''' </summary>
    Protected Overridable Sub SetStateTooltipCallback(ByRef trackedItem As ui_draw.uiTRACKED_ITEM, tag As xml_node, exclamations As Object)
        If trackedItem Is Nothing Or tag Is Nothing Or exclamations Is Nothing Then Return
        If TypeOf exclamations Is Collection Then
            trackedItem.ToolTip = New ToolTip()
            trackedItem.Tip = exclamations(1).Caption
            trackedItem.ToolTip.Tag = exclamations
        Else
            If TypeOf exclamations Is String Then
                trackedItem.ToolTip = New ToolTip()
                trackedItem.Tip = exclamations
                trackedItem.ToolTip.Tag = Nothing
            Else
                Exit Sub
            End If
        End If
        trackedItem.ToolTip.OwnerDraw = True
        trackedItem.ToolTip.Active = False
        trackedItem.Tag = tag
        trackedItem.Style = ui_draw.uiSTYLES_TRACKED_ITEM.MapPrimaryObject
        ' A made-up PopupEventArgs lets SignToolTip_Popup size the tooltip ahead of time. Only its
        ' ToolTipSize is read back, to set DrawRect at the origin.
        Dim tp = New System.Windows.Forms.PopupEventArgs(Form_Main, Container, False, New Size)
        ui_draw.SignToolTip_Popup(trackedItem.ToolTip, tp)
        trackedItem.DrawRect = ui_draw.uiGetRectangle(0, 0, tp.ToolTipSize.Width, tp.ToolTipSize.Height)
        AddHandler trackedItem.ToolTip.Popup, AddressOf StateToolTip_Popup
        AddHandler trackedItem.ToolTip.Draw, AddressOf StateToolTip_Draw
    End Sub
    Protected Sub StateToolTip_Popup(sender As Object, e As System.Windows.Forms.PopupEventArgs)
        ui_draw.SignToolTip_Popup(sender, e)
    End Sub
    Protected Sub StateToolTip_Draw(sender As Object, e As System.Windows.Forms.DrawToolTipEventArgs)
        ui_draw.SignToolTip_Draw(sender, e)
    End Sub

    ''' <summary>
    ''' Only a node named skills is accepted. The item gets an active owner-drawn tooltip holding
    ''' the node, the StateImage style and a DrawRect sized by a trial PersonToolTip_Popup call. Any
    ''' other node leaves the item unchanged.
    ''' </summary>
    Protected Overridable Sub SetNPCTooltipCallback(ByRef trackedItem As ui_draw.uiTRACKED_ITEM, skills As xml_node)
        If trackedItem Is Nothing Or skills Is Nothing Then Exit Sub
        If skills.Name = "skills" Then
            trackedItem.Tip = "skills"
            trackedItem.ToolTip = New ToolTip()
            trackedItem.ToolTip.OwnerDraw = True
            trackedItem.ToolTip.Tag = skills
            trackedItem.ToolTip.Active = True
            trackedItem.Style = ui_draw.uiSTYLES_TRACKED_ITEM.StateImage
            Dim tp = New System.Windows.Forms.PopupEventArgs(Form_Main, Container, False, New Size)
            ui_draw.PersonToolTip_Popup(trackedItem.ToolTip, tp)
            trackedItem.DrawRect = ui_draw.uiGetRectangle(0, 0, tp.ToolTipSize.Width, tp.ToolTipSize.Height)
            AddHandler trackedItem.ToolTip.Popup, AddressOf NPCToolTip_Popup
            AddHandler trackedItem.ToolTip.Draw, AddressOf NPCToolTip_Draw
        End If
    End Sub
    Protected Sub NPCToolTip_Popup(sender As Object, e As System.Windows.Forms.PopupEventArgs)
        ui_draw.PersonToolTip_Popup(sender, e)
    End Sub
    Protected Sub NPCToolTip_Draw(sender As Object, e As System.Windows.Forms.DrawToolTipEventArgs)
        ui_draw.PersonToolTip_Draw(sender, e)
    End Sub

    ''' <summary>
    ''' Switches the status-icon animation, and each phase first stops any running task. Processing
    ''' resets the angle and starts the spinner loop on a background task. Result maps Successfully,
    ''' HasError and any other outcome to three icons and starts the blink. Wait shows a static
    ''' processing icon. None clears the icon, angle and flag.
    ''' </summary>
    Private Sub Animator(ByVal proccess As ui_draw.AnimatorProcess, Optional result As main.OperationStatus = main.OperationStatus.Undefined)
        Select Case proccess
            Case ui_draw.AnimatorProcess.Processing
                AnimatorTaskStop()
                mAnimatorIcon = ui_draw.uiSTYLES_STATE_ICON.NONE
                mAnimatorAngle = 0
                mAnimatorProccess = proccess
                mAnimatorTask = Task.Run(Sub() AnimatiorProcessing())
            Case ui_draw.AnimatorProcess.Result
                AnimatorTaskStop()
                Select Case result
                    Case main.OperationStatus.Successfully
                        mAnimatorIcon = ui_draw.uiSTYLES_STATE_ICON.Produced
                    Case main.OperationStatus.HasError
                        mAnimatorIcon = ui_draw.uiSTYLES_STATE_ICON.NoManager
                    Case Else
                        mAnimatorIcon = ui_draw.uiSTYLES_STATE_ICON.Info
                End Select
                mAnimatorProccess = proccess
                mAnimatorTask = Task.Run(Sub() AnimatorResult(mAnimatorIcon))
            Case ui_draw.AnimatorProcess.Wait
                AnimatorTaskStop()
                mAnimatorIcon = ui_draw.uiSTYLES_STATE_ICON.Proccessing
                mAnimatorProccess = proccess
                Painting()
            Case ui_draw.AnimatorProcess.None
                AnimatorTaskStop()
                mAnimatorIcon = ui_draw.uiSTYLES_STATE_ICON.NONE
                mAnimatorAngle = 0
                mAnimatorBreakFlag = False
                mAnimatorProccess = ui_draw.AnimatorProcess.None
                Painting()
        End Select
    End Sub
    ''' <summary>
    ''' Sets the break flag and blocks until the task ends, then disposes it. The flag is reset so
    ''' that the next spinner runs. The blink task ignores the flag, so this can wait up to its full
    ''' three seconds.
    ''' </summary>
    Private Sub AnimatorTaskStop()
        If mAnimatorTask IsNot Nothing Then
            mAnimatorBreakFlag = True
            mAnimatorTask.Wait()
            mAnimatorTask.Dispose()
            mAnimatorTask = Nothing
            mAnimatorBreakFlag = False
        End If
    End Sub
    ''' <summary>
    ''' Repaints about every 100 ms and turns the angle 30 degrees each time, so a full turn of 12
    ''' steps takes about 1.2 s. It runs until the break flag is set.
    ''' </summary>
    Private Sub AnimatiorProcessing()
        Do Until False
            If mAnimatorBreakFlag Then Exit Do
            Painting()
            mAnimatorAngle += 30
            If mAnimatorAngle = 360 Then mAnimatorAngle = 0
            Threading.Thread.Sleep(100)
        Loop
    End Sub
    ''' <summary>
    ''' Blinks the result icon in six 500 ms steps that alternate between icon and blank, starting
    ''' with the icon, so it shows three times over about 3 s and ends blank. A NONE sign returns at
    ''' once.
    ''' </summary>
    Private Sub AnimatorResult(ByVal resultSign As ui_draw.uiSTYLES_STATE_ICON)
        If resultSign = ui_draw.uiSTYLES_STATE_ICON.NONE Then Exit Sub
        Dim svgId As Boolean = True
        For i As Integer = 0 To 5
            Threading.Thread.Sleep(500)
            If svgId Then
                mAnimatorIcon = resultSign
            Else
                mAnimatorIcon = ui_draw.uiSTYLES_STATE_ICON.NONE
            End If
            Painting()
            svgId = Not svgId
        Next
        mAnimatorIcon = ui_draw.uiSTYLES_STATE_ICON.NONE
        Painting()
    End Sub
End Class
