' Draws a ship's firepower as a collapsible group of six direction rows and handles edits to the
' shown complex, station or ship item: its name, military slot counts, default loadouts, sort
' orders, notes and drop-list choices. Paint_Ship_Firepower and Paint_Group_Item share
' mNextItemIsOdd to alternate row colours, and both add clickable or tooltip items to
' mTrackedItems while moving dy down one row per call. Update refreshes mShipInfo, which the
' firepower painter reads, and clears mEventEnabled while FilterUpdater runs, so Filtering ignores
' calls in that window. The button handlers change xml_node trees in place, drop any analyzer
' subnode, raise MilitaryChanged and then call Painting.
Imports System.Drawing.Imaging

Partial Public Class page_ComplexProperies
    Inherits ui_Page_Template

    '---------------Ereignisse
    '-----------Eigenschaften
    'Warensortierung

    Private Sub Paint_Ship_Firepower(ByVal g As System.Drawing.Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal ship As xml_node)
        'Fähigkeiten
        Dim data As xml_node = mShipInfo("firepower")
        ' With no "firepower" node in the ship info, nothing is drawn and dy is not advanced.
        If data Is Nothing Then Exit Sub
        '###################### Gruppen #############################################################################   
        'Gruppe
        Dim mGroup As uiTRACKED_ITEM = Nothing
        Dim drect As New Rectangle
        ' One bold, right-aligned value column, two cells wide; its Text is overwritten for each
        ' of the six rows below.
        Dim groupItemColumns() As uiGROUP_COLUMN = New uiGROUP_COLUMN() {New uiGROUP_COLUMN("", uiF_BOLD, uiSF_RIGHT, mBackColor, mForeColor, uiSIZE_CELL_WIDTH * 2, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)}
        Dim groupCollapsed As Boolean = True
        Dim groupName As String = "ship_firepower"
        ' A group seen for the first time starts collapsed; after that the stored Collapsed state
        ' is kept across repaints.
        If mGroups.Contains(groupName) Then groupCollapsed = mGroups(groupName).Collapsed

        SetGroup(groupName, groupCollapsed, True)
        'Gruppenüberschrift
        drect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        ' Drawing and tracking happen only when the header touches the visible clip, but dy still
        ' advances below, so rows keep their positions when the header is scrolled off.
        If Not RectangleF.Intersect(g.VisibleClipBounds, drect).IsEmpty Then
            For Each mGroup In uiDraw_GroupCaption(True, Languages.GetText("{1001,9092}"), Nothing, groupCollapsed, g, drect, uiF_BOLD, mGroupBackColor, mForeColor, False, True, Nothing, False, False, False, uiSTYLES_STATE_ICON.NONE, Nothing, Nothing)
                Select Case mGroup.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupCollapser
                        mGroup.Tag = mGroups(groupName)
                        ' Only the collapser is tracked, with its group as Tag, so a click on it
                        ' can toggle this group.
                        mTrackedItems.Add(mGroup)
                End Select
            Next
        End If
        dy += drect.Height
        ' Resets the colour alternation so the first firepower row uses mBackColor
        ' (Paint_Group_Item picks mBackColor while mNextItemIsOdd is True).
        mNextItemIsOdd = True
        'Teile ausgeben
        If Not groupCollapsed Then
            ' The unit suffix is appended to every value; its key text starts with a space, which
            ' separates it from the number.
            Dim text As String = Languages.GetText(" {1001,119}")
            'differenzierte Firepower
            groupItemColumns(0).Text = Format(Val(data("front")), "### ### ### ##0").Trim & text
            ' Rows are indented by two cell heights, and each call moves dy down one row.
            Paint_Group_Item(g, dx + uiSIZE_CELL_HEIGHT * 2, dy, Languages.GetText("{20220,101}"), mForeColor, uiF_NORMAL, groupItemColumns)   'vorne 
            groupItemColumns(0).Text = Format(Val(data("back")), "### ### ### ##0").Trim & text
            Paint_Group_Item(g, dx + uiSIZE_CELL_HEIGHT * 2, dy, Languages.GetText("{20220,201}"), mForeColor, uiF_NORMAL, groupItemColumns)   'hinten
            groupItemColumns(0).Text = Format(Val(data("right")), "### ### ### ##0").Trim & text
            Paint_Group_Item(g, dx + uiSIZE_CELL_HEIGHT * 2, dy, Languages.GetText("{20220,401}"), mForeColor, uiF_NORMAL, groupItemColumns)   'rechts
            groupItemColumns(0).Text = Format(Val(data("left")), "### ### ### ##0").Trim & text
            Paint_Group_Item(g, dx + uiSIZE_CELL_HEIGHT * 2, dy, Languages.GetText("{20220,301}"), mForeColor, uiF_NORMAL, groupItemColumns)   'links 
            groupItemColumns(0).Text = Format(Val(data("up")), "### ### ### ##0").Trim & text
            Paint_Group_Item(g, dx + uiSIZE_CELL_HEIGHT * 2, dy, Languages.GetText("{20220,501}"), mForeColor, uiF_NORMAL, groupItemColumns)   'oben
            groupItemColumns(0).Text = Format(Val(data("down")), "### ### ### ##0").Trim & text
            Paint_Group_Item(g, dx + uiSIZE_CELL_HEIGHT * 2, dy, Languages.GetText("{20220,601}"), mForeColor, uiF_NORMAL, groupItemColumns)   'unten
        End If
    End Sub
    ''' <summary>
    ''' Draws one row at dy with the alternating background and returns the drawn items. It returns
    ''' Nothing if the row is off-screen. It also returns Nothing for a Nothing itemName, and in
    ''' that case it neither flips parity nor advances dy.
    ''' </summary>
    Private Function Paint_Group_Item(ByVal g As System.Drawing.Graphics, ByVal dx As Integer, ByRef dy As Integer, ByVal itemName As String, ByVal foreColor As System.Drawing.Color, ByVal font As Font,
                                     ByVal columns() As uiGROUP_COLUMN, Optional ByVal signState As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.NONE, Optional ByVal shipParams As Object = Nothing) As uiTRACKED_ITEM()
        Dim mGroupItem As uiTRACKED_ITEM = Nothing
        Dim mGroupItems() As uiTRACKED_ITEM = Nothing
        'Gruppe
        If itemName Is Nothing Then Return Nothing

        Dim drect As New Rectangle
        'Gruppenüberschrift
        drect = uiGetRectangle(dx, dy, g.VisibleClipBounds.Width - dx - 5, uiSIZE_GROUP_HEIGHT)
        If Not RectangleF.Intersect(g.VisibleClipBounds, drect).IsEmpty Then
            Dim mGroupItemBackColor As System.Drawing.Color = mBackColor
            ' True parity gives mBackColor and False gives mEvenBackColor.
            If Not mNextItemIsOdd Then mGroupItemBackColor = mEvenBackColor
            ' Writes the background into the caller's column objects, so a shared array such as
            ' groupItemColumns carries the last row's colour.
            If Not columns Is Nothing Then For Each mColumn As uiGROUP_COLUMN In columns : mColumn.BackColor = mGroupItemBackColor : Next

            mGroupItems = uiDraw_GroupItem(True, itemName, columns, g, drect, font, mGroupItemBackColor, foreColor, False, False, False, False, Nothing, Nothing, signState, shipParams, Nothing, True)
            'ToolTips zuweisen- Für Sternsymbol oder Schlüssel den Tooltip erhalten -------------------
            For Each mGroupItem In mGroupItems
                ' Column and text items with a tip are kept only for their tooltip: their style is
                ' forced to Text and their Tag cleared before they are tracked.
                Select Case mGroupItem.Style
                    Case uiSTYLES_TRACKED_ITEM.GroupColumn, uiSTYLES_TRACKED_ITEM.Text
                        ' Tip.Length is used as a Boolean, so any non-empty tip counts.
                        If mGroupItem.Tip.Length Then
                            mGroupItem.Style = uiSTYLES_TRACKED_ITEM.Text
                            mGroupItem.Tag = Nothing
                            mGroupItem.ToolTip = New ToolTip
                            mTrackedItems.Add(mGroupItem)
                        End If
                End Select
            Next
        End If
        ' Parity flips and dy grows even for off-screen rows, so colours and positions do not
        ' depend on the scroll position.
        mNextItemIsOdd = Not mNextItemIsOdd
        dy += drect.Height
        Return mGroupItems
    End Function
    ''' <summary>
    ''' Writes the filter text back as the item's name, but only for stations and complexes, the
    ''' same classes for which FilterUpdater enables the filter.
    ''' </summary>
    Protected Overrides Sub Filtering(ByVal mask As String)
        If mEventEnabled = False Or mItem Is Nothing Then Exit Sub

        If mItem("class") = "station" Then mItem("name") = mask
        If mItem("class") = "complex" Then
            mItem("name") = mask
            ' For complexes the name index is computed after the new name is stored, so it
            ' reflects the new name.
            mItem("nameindex") = module_complex.ComplexGetNameIndex(mItem)
        End If
        ' Listeners are told first, then the page repaints with the new name.
        RaiseEvent NameChanged(Item)
        Painting()
    End Sub

    ''' <summary>
    ''' Ship items get fresh ship info before repainting, and this info is what Paint_Ship_Firepower
    ''' reads. Other classes keep any earlier mShipInfo.
    ''' </summary>
    Public Sub Update()
        If mItem Is Nothing Then Exit Sub
        '------------Infos setzen
        If mItem("class").Contains("ship_") Then mShipInfo = module_ship.GetShipInfo(mItem, mUniverse, mForeColor, True, Nothing, False) 'Lageeigenschaften kopieren

        ' Any Filtering call made while the filter text is set returns without changing the item.
        mEventEnabled = False
        FilterUpdater()
        mEventEnabled = True
        Painting()
    End Sub
    ''' <summary>
    ''' Sets the filter's text and enabled state. When called off the control's thread, it re-runs
    ''' itself through Invoke.
    ''' </summary>
    Private Sub FilterUpdater()
        If Filter Is Nothing Then Exit Sub
        If Filter.InvokeRequired = False Then

            Dim name As String = module_translate.Languages.GetText(mItem("name"))
            If mItem("class").Contains("ship_") Then
                ' Ship names come from the first of the ship name parameters, with the item's code
                ' appended in parentheses when present, for example "Name (ABC-123)".
                Dim shipnameparams = module_ship.GetShipNameParams(mItem, True)
                name = module_translate.Languages.GetText(shipnameparams(0))
                If mItem("code") Is Nothing = False Then name &= " (" & mItem("code") & ")"

            End If
            Filter.Text = name
            ' Only complexes and stations can be renamed through the filter.
            If mItem("class") = "complex" Or mItem("class") = "station" Then
                Filter.Enabled = True
            Else
                Filter.Enabled = False
            End If
        Else : Filter.Invoke(New UpdateDelegate(AddressOf FilterUpdater))
        End If
    End Sub

    ''' <summary>
    ''' The length of obj selects the event layout. Two entries are a list choice (sender obj(0),
    ''' eventArgs obj(1)), four put the sender at obj(1), and six put it at obj(2). Lengths 0, 1, 3
    ''' and 5 exit. Longer arrays leave sender Nothing, so neither branch below runs.
    ''' </summary>
    Public Overrides Sub GroupButtonClicked(ByVal buttonId As String, ByVal obj As Object())
        'DropList eingabe von Änderungen
        If obj Is Nothing Then Exit Sub
        Dim sender As Object = Nothing
        Dim eventArgs As Object = Nothing
        Select Case obj.Length
            Case 0, 1, 3, 5
                Exit Sub
            Case 2
                'Listenauswahl
                sender = obj(0)
                eventArgs = obj(1)
                ' Exits only when both entries are Nothing; one Nothing value is passed on.
                If sender Is Nothing And eventArgs Is Nothing Then Exit Sub
            Case 4
                'Neuer Wert in der DropList eingetragen
                sender = obj(1)
            Case 6   'Robot NAME eingabe hat 6 Tag Einträge
                sender = obj(2)
        End Select
        '--------------------------------------------------------------------------
        If TypeOf sender Is xml_node Then   'DropList Events
            Select Case buttonId
                Case "button_increase"  'Plus Button drücken
                    ' The current fill count is read from sender under the key in obj(1), and the
                    ' slot limit under the key in obj(4). The slot type is the text before the
                    ' first dot of obj(0), for example "shield.x" gives "shield".
                    Dim itemRelativeNodesCount As Integer = sender(obj(1))
                    Dim slotType As String = obj(0).Split(".")(0)
                    Dim slotMacro As String = obj(5)
                    ' Nothing changes when all slots are already filled or no macro was given.
                    If itemRelativeNodesCount = sender(obj(4)) OrElse slotMacro Is Nothing Then Exit Sub 'Listenanzahl ist gleich Anzahl der Slots 
                    'Maximale Anzahl
                    Dim count As Integer = itemRelativeNodesCount + 1   'Anzahl Maximal änderbar um 1 größer
                    Dim stationComponent As xml_node = CType(obj(3), xml_node)
                    Dim connections As xml_node = stationComponent("connections")   'Verbindungen 
                    ' Matching slots are numbered 1, 2, … in node order, and the first count of
                    ' them (the current fill plus one) get a connection node if they lack one.
                    ' Example: 2 filled of 4 slots gives count 3, so the third matching slot is
                    ' added.
                    Dim groupIndex As Integer = 0
                    For Each slot As xml_node In sender.Nodes
                        If Not slot("tags").Contains(slotType) Then Continue For    'Slot entspricht nicht dem Typen (ship)
                        groupIndex += 1
                        Dim slotConnectionID As String = slot("connection")
                        If groupIndex > count Then Continue For 'nur bis maximale Anzahl
                        If connections Is Nothing = False AndAlso connections.Nodes.Contains(slotConnectionID) = False Then     'nur wenn genug Anzahl noch nicht vorhanden ist
                            Dim nodeName As String = slotType
                            ' Shield slots are stored under the node name "shieldgenerator"; other
                            ' types use the slot type as the node name.
                            If slotType = "shield" Then nodeName = "shieldgenerator"
                            Dim itemNode As New xml_node(nodeName)
                            itemNode("macro") = slotMacro
                            itemNode("connection") = slot("connection")
                            ' Keyed by connection ID, so the Contains and Remove checks by ID in
                            ' both buttons find it.
                            connections.Nodes.Add(itemNode, itemNode("connection"))
                        End If
                    Next
                    ' Any analyzer subnode of the component is dropped after the slot change. The
                    ' open station's analyzer loadout is cleared too before MilitaryChanged is
                    ' raised.
                    stationComponent.RemoveSubNodes("analyzer")
                    If mComponentStation Is Nothing = False Then
                        'Aktuell geöffnete Station Analyzer Änderungen übernehmen
                        If mComponentStation("analyzer.loadout") Is Nothing = False Then
                            mComponentStation("analyzer").RemoveSubNodes("loadout")
                        End If
                        RaiseEvent MilitaryChanged(mComponentStation)
                    End If
                    Painting()

                Case "button_decrease"  'Minus Button drücken
                    Dim itemRelativeNodesCount As Integer = sender(obj(1))
                    Dim slotType As String = obj(0).Split(".")(0)
                    If itemRelativeNodesCount = 0 Then Exit Sub  'nur größer als 0
                    ' Matching slots numbered above count lose their connection. Example: 3 filled
                    ' gives count 2, so the third and later matching slots are emptied.
                    Dim count As Integer = itemRelativeNodesCount - 1   'Anzahl maximal ändern auf eins weniger
                    Dim stationComponent As xml_node = CType(obj(3), xml_node)
                    Dim connections As xml_node = stationComponent("connections")   'Verbindungen 
                    Dim groupIndex As Integer = 0
                    For Each slot As xml_node In sender.Nodes
                        If Not slot("tags").Contains(slotType) Then Continue For    'Slot entspricht nicht dem Typen (ship)
                        groupIndex += 1
                        Dim slotConnectionID As String = slot("connection")
                        If groupIndex > count Then
                            'nur die letzten löschen
                            If connections Is Nothing = False AndAlso connections.Nodes.Contains(slotConnectionID) Then connections.Nodes.Remove(slotConnectionID)
                        End If
                    Next
                    ' When no connection is left, the whole connections subnode is removed.
                    If connections.Nodes.Count = 0 Then stationComponent.RemoveSubNodes("connections")
                    stationComponent.RemoveSubNodes("analyzer")
                    If mComponentStation Is Nothing = False Then
                        'Aktuell geöffnete Station Analyzer Änderungen übernehmen
                        If mComponentStation("analyzer.loadout") Is Nothing = False Then
                            mComponentStation("analyzer").RemoveSubNodes("loadout")
                        End If
                        RaiseEvent MilitaryChanged(mComponentStation)
                    End If
                    Painting()

                ' When obj(2) is set, the default loadout stored under obj(0) is applied to
                ' obj(1); an unknown key applies nothing. When obj(2) is Nothing, the loadout is
                ' cleared. MilitaryChanged is raised in every case.
                Case "button_apply"
                    If obj(2) Is Nothing = False Then
                        'Militarysettings übernehmen
                        If mDefaultMilitarySettings Is Nothing = False AndAlso mDefaultMilitarySettings.Contains(CStr(obj(0))) = True Then
                            Dim defaultStationLoadout As xml_node = CType(mDefaultMilitarySettings(obj(0)), xml_node)
                            SetStationLoadoutItem(obj(1), defaultStationLoadout, obj(3))
                        End If
                    Else
                        'Löschen
                        SetStationLoadoutItem(obj(1), Nothing, obj(3))
                    End If
                    RaiseEvent MilitaryChanged(obj(1))
                    Painting()
                Case Else : Exit Sub
            End Select
        ElseIf TypeOf sender Is String Then     'DropList Events
            Select Case sender
                Case "balance"  'Warenliste

                    'Sortierung der Warensortierung der Produzenten 
                    If eventArgs = "sort_amount" Then
                        'Sortierreihenfolge anwenden
                        If mSortProducts = uiSortMethods.Amount Then
                            ' The producer sort goes NONE → Amount → Name; once at Name, further
                            ' clicks leave it there.
                            mSortProducts = uiSortMethods.Name
                        Else
                            If mSortProducts = uiSortMethods.NONE Then mSortProducts = uiSortMethods.Amount
                        End If
                        Painting()
                    End If
                    'Sortierung Warensortierung der Verbraucher 
                    If eventArgs = "sort_balance" Then
                        'Sortierreihenfolge anwenden
                        If mSortBalance = uiSortMethods.Amount Then
                            ' The consumer sort goes NONE → Amount → Balance → Name and stays at
                            ' Name.
                            mSortBalance = uiSortMethods.Balance
                        Else
                            If mSortBalance = uiSortMethods.Balance Then
                                mSortBalance = uiSortMethods.Name
                            Else
                                If mSortBalance = uiSortMethods.NONE Then mSortBalance = uiSortMethods.Amount
                            End If
                        End If
                        Painting()

                    End If
                    If eventArgs = "sort_cargo" Then
                        'Sortierreihenfolge anwenden
                        If mSortCargo = uiSortMethods.Amount Then
                            ' The cargo sort goes NONE → Amount → Name like the producer sort, and
                            ' the handler then returns at once.
                            mSortCargo = uiSortMethods.Name
                        Else
                            If mSortCargo = uiSortMethods.NONE Then mSortCargo = uiSortMethods.Amount
                        End If

                        Painting()
                        Exit Sub
                    End If
                Case "note"
                    If TypeOf eventArgs Is xml_node Then   'Kontext order notiz, Knoten an dem notiz angepasst werden kann
                        Dim xNode As xml_node = CType(eventArgs, xml_node)
                        ' The note dialog opens with the node's current note. Only OK changes
                        ' anything: a Nothing result removes the note attribute, and any other
                        ' result replaces it.
                        If Form_NoteEdit(xNode("note")) = System.Windows.Forms.DialogResult.OK Then
                            If Form_NoteEdit.Note Is Nothing Then
                                If xNode.Attributes.Contains("note") Then xNode.Attributes.Remove("note")
                            Else : xNode("note") = Form_NoteEdit.Note
                            End If
                            RaiseEvent_ItemChanged(eventArgs)
                        End If
                    End If
            End Select
        End If
    End Sub


    ''' <summary>
    ''' Adds up the "price" of each ware whose enabled state is on. A ware not yet in mEnabledWares
    ''' is registered there as enabled, so new wares count by default and their state persists.
    ''' Example: A priced 100 enabled and B priced 50 disabled give 100.
    ''' </summary>
    Private Function GetBalanceTotalPrice(ByVal balance As Collection) As Long
        Dim price As Long = 0
        For Each ware As xml_node In balance
            Dim enabled As Boolean = True

            Dim wareID As String = ware("id")
            If mEnabledWares.Contains(wareID) = False Then
                Dim wareState As New xml_node("ware_state") : wareState("enabled") = enabled : mEnabledWares.Add(wareState, wareID)
            Else : enabled = mEnabledWares(wareID)("enabled")
            End If
            If enabled Then price += ware("price")

        Next
        GetBalanceTotalPrice = price
    End Function
    '------------DropListuebergabe der Dropeinträge, nachdem der DropList bestätigt wurde-------------------
    Protected Overrides Sub DropList_Activate(ByVal trackitem As uiTRACKED_ITEM, ByVal tag As Object())
        ' Cleared first, so it stays Nothing unless a list is actually shown.
        mDropListObjects = Nothing
        ' tag must hold exactly four entries: product ID, component, station and ware ID.
        If Not (TypeOf tag Is Object() AndAlso tag.Length = 4) Then Exit Sub
        '--------
        Dim productID As String = tag(0)
        Dim component As xml_node = tag(1)
        Dim station As xml_node = tag(2)

        Dim wareID As String = tag(3)

        Dim realID As Integer = -1
        ' Turret and shield slots take their connection name from the station's first turrets or
        ' shields entry, which is either a 1-based Collection or a single node.
        Dim itemSlotType As String = wareID.Split(".")(0)
        Dim connectionName As String = Nothing
        Select Case itemSlotType
            Case "turret"
                Dim turrets As Object = station("turrets")
                If TypeOf turrets Is Collection Then
                    connectionName = GetMilitaryConnectionID(turrets(1)("tags"))
                ElseIf TypeOf turrets Is xml_node Then
                    connectionName = GetMilitaryConnectionID(turrets("tags"))
                End If
            Case "shield"
                Dim shields As Object = station("shields")
                If TypeOf shields Is Collection Then
                    connectionName = GetMilitaryConnectionID(shields(1)("tags"))
                ElseIf TypeOf shields Is xml_node Then
                    connectionName = GetMilitaryConnectionID(shields("tags"))
                End If
            Case Else
                'keine Anderung
                If wareID Is Nothing Then Exit Sub
        End Select

        '################
        If connectionName Is Nothing Then
            ' Fallback name: each dot-separated part is prefixed with a space, so "a.b" becomes "
            ' a b".
            For Each slot As String In wareID.Split(".")
                connectionName &= " " & slot
            Next slot
        End If
        ' realID starts at -1 and is passed both here and to SetList below.
        SetDropListItem(New Object() {wareID, connectionName, component, productID}, realID)
        '---DropListItems
        If mDropListItems IsNot Nothing Then
            '#################
            'DropList anraw übergeben
            mDropListObjects = tag
            '-------------------------------------------------------------
            Dim dropListItems As New Collection
            ' Entries are numbered from 1 and keyed by that number, matching the 1-based
            ' mDropListItems.
            For i As Integer = 1 To mDropListItems.Count
                Dim dropItem As New Form_DropList.DropListItem
                With dropItem
                    .Name = module_translate.Languages.GetText(mDropListItems(i)("properties.identification.name"))
                    .Index = i
                    .ForeColor = mForeColor
                    .Tag = mDropListItems(i)
                End With
                dropListItems.Add(dropItem, i)
            Next
            'Leer Feld
            Dim dropItemEmpty As New Form_DropList.DropListItem
            ' A gray "empty" entry is appended last, at index Count + 1. Its Tag is a macro node
            ' of class "empty" that carries the original tag.
            Dim lNode As New xml_node("macro")
            lNode("tag") = tag
            lNode("class") = "empty"

            With dropItemEmpty
                .Name = module_translate.Languages.GetText("{1001,7906}")
                .Index = mDropListItems.Count + 1
                .ForeColor = Color.Gray
                .Tag = lNode
            End With
            dropListItems.Add(dropItemEmpty, mDropListItems.Count + 1)
            '#################################################################
            mDropList = New Form_DropList
            mDropList.SetList(dropListItems, realID, tag)
            ' The track rectangle is turned into screen coordinates, and the list opens at the
            ' same width just below the item, overlapping it by one pixel.
            Dim trackrect As Rectangle = Container.RectangleToScreen(trackitem.TrackRect)
            mDropList.ShowDropList(trackrect.Width, trackrect.X, trackrect.Y + trackitem.TrackRect.Height - 1)

        End If
    End Sub

End Class
