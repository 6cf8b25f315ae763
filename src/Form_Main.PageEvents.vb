' Wires the main window's page controls together: it draws and hit-tests the search icon on the
' map tab, relays clicks between each list page and its properties page, jumps between tabs, and
' applies expansion filters. Panel_MapSearch_Paint refills mMap_SearchTrackedItems, which the
' panel's mouse handlers then hit-test. mEventEnabled lets the text box swap its grey placeholder
' text without the TextChanged handler treating that as user input. Each page's GotFocus handler
' stores the page's Scroll object in mActiveScroll.
Option Explicit On
Option Strict Off

Partial Public Class Form_Main
    Inherits System.Windows.Forms.Form

    ' für den Content der einzelnen Seiten des Hautpfenters:

#Region "Members"
    ''' <summary>
    ''' Clickable regions drawn on the map search panel. Panel_MapSearch_Paint clears and refills it
    ''' on every paint, and the mouse handlers hit-test against it, so the hover and click handlers
    ''' only work on items added by the latest paint.
    ''' </summary>
    Private mMap_SearchTrackedItems As Collection
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below can bind each page's ItemClicked, GotFocus
    ''' and ButtonClicked events; routing between tabs happens in those handlers.
    ''' </summary>
    Private WithEvents mModulesList As page_ModulesList
    Private WithEvents mWareProperties As page_WareProperties
    Private WithEvents mEquipModsList As page_EquipModsList
    Private WithEvents mEquipModsProperties As page_EquipModsProperties
    Private WithEvents mTerraformingList As page_TerraformingList
    Private WithEvents mTerraformingProperties As page_TerraformingProperties
    Private WithEvents mShipList As page_ShipList
    Private WithEvents mShipProperties As page_ShipProperties
    Private WithEvents mShipComparison As page_ShipComparison
    Private WithEvents mMilitaryList As page_Military
    ''' <summary>
    ''' Public, unlike the other pages; the handlers below check it for Nothing before setting its
    ''' Item.
    ''' </summary>
    Public WithEvents mXMLViewer As page_XMLViewer

    ''' <summary>
    ''' Expansion selector; its events set ext.ActiveExtension and push "patch=" filters into the
    ''' list on the current tab.
    ''' </summary>
    Private WithEvents mDlcPanel As ui_dlc_panel

    ''' <summary>
    ''' Handlers look up its pages by key ("tabFaction", "tabWares") and branch on SelectedTab.Name,
    ''' so renaming a tab page silently stops that routing.
    ''' </summary>
    Friend WithEvents Tab_Groups As TabControl
    Friend WithEvents tabWares As TabPage
    Friend WithEvents tabFaction As TabPage
    Friend WithEvents tabShips As TabPage
    Friend WithEvents tabComplex As TabPage
    ''' <summary>
    ''' Sub-tabs of tabComplex; the expansion filter reaches mModulesList only while its selected
    ''' sub-tab is named "tabBuildmodules".
    ''' </summary>
    Friend WithEvents TabControl1 As TabControl
    Friend WithEvents tabBuildmodules As TabPage
    Friend WithEvents tabMap As TabPage
    ''' <summary>
    ''' Sub-tabs of the ship page: a ship click selects index 0 and adding a ship to the comparison
    ''' selects index 1.
    ''' </summary>
    Friend WithEvents TabShipProps As TabControl
    Friend WithEvents tabMilitary As TabPage
    Friend WithEvents tabTerraform As TabPage
    Friend WithEvents TabEquipmentMods As TabPage
    Friend WithEvents Panel_MapSearch As Panel
    Friend WithEvents Text_MapSearch As TextBox
#End Region

#Region "... tabMap ..."

    ''' <summary>
    ''' Called by the panel's Paint event and also directly with Nothing arguments after state
    ''' changes, so it never reads e and draws through its own Graphics and buffer.
    ''' </summary>
    Private Sub Panel_MapSearch_Paint(sender As Object, e As PaintEventArgs) Handles Panel_MapSearch.Paint
        ' Refreshes the placeholder text and colour before the panel is laid out.
        Text_MapSearch_LostFocus(sender, Nothing)
        ' The panel is sized to the text box, one icon cell and 15 pixels of margin; a 200-pixel
        ' box and a 24-pixel cell give 239.
        Panel_MapSearch.Width = Text_MapSearch.Width + ui_draw.uiSIZE_CELL_HEIGHT + 15
        If mMap_SearchTrackedItems Is Nothing Then mMap_SearchTrackedItems = New Collection
        For Each oldTracked As ui_draw.uiTRACKED_ITEM In mMap_SearchTrackedItems
            If oldTracked.ToolTip IsNot Nothing Then oldTracked.ToolTip.Dispose()
        Next
        mMap_SearchTrackedItems.Clear()
        Dim padLeft As Integer = Panel_MapSearch.Padding.Left
        Dim buffer As BufferedGraphics
        Dim gfx As Graphics
        Dim target As Graphics = Nothing
        Dim tracked As ui_draw.uiTRACKED_ITEM = Nothing
        Dim clientRect As Rectangle = Panel_MapSearch.ClientRectangle
        ' Uses the full control height, so the buffer also covers any border area that the client
        ' rectangle leaves out.
        clientRect.Height = Panel_MapSearch.Height
        Dim iconRect As Rectangle
        Dim iconColor As Color
        ' If the panel's Graphics or the buffer cannot be created, the paint is skipped and the
        ' tracked list stays empty until the next paint.
        Try
            target = Panel_MapSearch.CreateGraphics()
            buffer = BufferedGraphicsManager.Current.Allocate(target, clientRect)
            gfx = buffer.Graphics
        Catch ex As Exception
            If target IsNot Nothing Then target.Dispose()
            Exit Sub
        End Try
        gfx.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighQuality
        gfx.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias
        gfx.Clear(BackColor)
        iconRect = ui_draw.uiGetRectangle(padLeft + 5, CInt((Panel_MapSearch.Height - ui_draw.uiSIZE_CELL_HEIGHT) / 2), ui_draw.uiSIZE_CELL_HEIGHT, ui_draw.uiSIZE_CELL_HEIGHT)
        Text_MapSearch.Left = 5
        ' Centres the text box vertically in the panel the same way.
        Text_MapSearch.Top = CInt((Panel_MapSearch.Height - Text_MapSearch.Height) / 2)
        iconColor = Color.Blue
        ' Puts the icon 5 pixels to the right of the text box.
        iconRect.X = Text_MapSearch.Left + Text_MapSearch.Width + 5
        iconColor = Color.Blue
        ' Red marks an active search and blue an inactive one; the colour is also stored in
        ' ForeColor, so hover redraws in MouseMove keep it.
        If mMap.SearchEnabled Then iconColor = Color.Red
        ' The returned item carries the rectangles the mouse handlers test; when Nothing comes
        ' back, nothing is added and the icon is not clickable until a later paint.
        tracked = ui_draw.uiDRAW_SVG(True, module_svg.SVGImages("button_search"), ImageLayout.Zoom, gfx, iconRect, Panel_MapSearch.BackColor, iconColor, False, Nothing, 0.0F, True, Nothing)
        If tracked IsNot Nothing Then
            tracked.ForeColor = iconColor
            If mMap.SearchEnabled Then
                ' The tooltip text is chosen from the search state, so it switches each time a
                ' click or Enter toggles the search and triggers a repaint.
                tracked.Tip = module_translate.Languages.GetText("{30178,1017}: {1001,3223}")
            Else
                tracked.Tip = module_translate.Languages.GetText("{1001,8986}: {1001,3223}")
            End If
            tracked.ToolTip = New ToolTip
            mMap_SearchTrackedItems.Add(tracked)
        End If
        ' The whole panel is copied from the buffer in one step, and then the buffer and both
        ' Graphics objects are disposed.
        buffer.Render(target)
        gfx.Dispose()
        buffer.Dispose()
        target.Dispose()
    End Sub
    ''' <summary>
    ''' The Focused flag turns continuous movement into single enter and leave events, so an icon is
    ''' redrawn and its tooltip shown only once per entry.
    ''' </summary>
    Private Sub Panel_MapSearch_MouseMove(sender As Object, e As MouseEventArgs) Handles Panel_MapSearch.MouseMove
        Dim gfx As Graphics = Panel_MapSearch.CreateGraphics()
        If mMap_SearchTrackedItems IsNot Nothing Then
            For Each tracked As ui_draw.uiTRACKED_ITEM In mMap_SearchTrackedItems
                If tracked.TrackRect.Contains(e.Location) Then
                    If Not tracked.Focused Then
                        Select Case tracked.Style
                            Case ui_draw.uiSTYLES_TRACKED_ITEM.SVGButton
                                If tracked.Tag IsNot Nothing Then
                                    ' Tag is used as the image key, so the hover redraw reuses the
                                    ' image drawn by Paint.
                                    Dim svgImage As svg = module_svg.SVGImages(tracked.Tag)
                                    ' Matches the Paint call except that the eighth argument is
                                    ' True; the leave redraws pass False.
                                    ui_draw.uiDRAW_SVG(True, svgImage, ImageLayout.Zoom, gfx, tracked.DrawRect, tracked.BackColor, tracked.ForeColor, True, Nothing, 0.0F, True, Nothing)
                                End If
                        End Select
                        If tracked.ToolTip IsNot Nothing Then
                            ' Converts the cursor's screen position to coordinates relative to the
                            ' form, shifts it down by the icon height and shows the tip for 5000
                            ' ms.
                            tracked.ToolTip.Show(tracked.Tip, Me, Cursor.Position.X - Me.Left, Cursor.Position.Y - Me.Top + tracked.DrawRect.Height, 5000)
                        End If
                        tracked.Focused = True
                    End If
                ElseIf tracked.Focused Then
                    Select Case tracked.Style
                        Case ui_draw.uiSTYLES_TRACKED_ITEM.SVGButton
                            Dim svgImage As svg = module_svg.SVGImages(tracked.Tag)
                            ui_draw.uiDRAW_SVG(True, svgImage, ImageLayout.Zoom, gfx, tracked.DrawRect, tracked.BackColor, tracked.ForeColor, False, Nothing, 0.0F, True, Nothing)
                    End Select
                    If tracked.ToolTip IsNot Nothing Then tracked.ToolTip.Hide(Me)
                    tracked.Focused = False
                End If
            Next
        End If
        gfx.Dispose()
    End Sub
    ''' <summary>
    ''' MouseMove stops firing once the cursor has left the panel, so any item still marked Focused
    ''' is reset here and its tooltip hidden.
    ''' </summary>
    Private Sub Panel_MapSearch_MouseLeave(sender As Object, e As EventArgs) Handles Panel_MapSearch.MouseLeave
        Dim gfx As Graphics = Panel_MapSearch.CreateGraphics()
        If mMap_SearchTrackedItems IsNot Nothing Then
            For Each tracked As ui_draw.uiTRACKED_ITEM In mMap_SearchTrackedItems
                If tracked.Focused Then
                    Select Case tracked.Style
                        Case ui_draw.uiSTYLES_TRACKED_ITEM.SVGButton
                            Dim svgImage As svg = module_svg.SVGImages(tracked.Tag)
                            ui_draw.uiDRAW_SVG(True, svgImage, ImageLayout.Zoom, gfx, tracked.DrawRect, tracked.BackColor, tracked.ForeColor, False, Nothing, 0.0F, True, Nothing)
                    End Select
                    If tracked.ToolTip IsNot Nothing Then tracked.ToolTip.Hide(Me)
                    tracked.Focused = False
                End If
            Next
        End If
        gfx.Dispose()
    End Sub
    Private Sub Panel_MapSearch_MouseClick(sender As Object, e As MouseEventArgs) Handles Panel_MapSearch.MouseClick
        ' Moving focus to the panel takes it from the text box, which lets the LostFocus handler
        ' restore the placeholder when the mask is empty.
        Panel_MapSearch.Focus()
        Dim gfx As Graphics = Panel_MapSearch.CreateGraphics()
        If mMap_SearchTrackedItems IsNot Nothing Then
            For Each tracked As ui_draw.uiTRACKED_ITEM In mMap_SearchTrackedItems
                If tracked.TrackRect.Contains(e.Location) Then
                    Select Case tracked.Style
                        Case ui_draw.uiSTYLES_TRACKED_ITEM.SVGButton
                            If tracked.Tag IsNot Nothing Then
                                ' The Tag decides the action.
                                Select Case CStr(tracked.Tag)
                                    Case "button_filter"
                                        mMap.FilterEnabled = Not mMap.FilterEnabled
                                        If tracked.ToolTip IsNot Nothing Then tracked.ToolTip.Hide(Me)
                                        Panel_MapSearch_Paint(Nothing, Nothing)
                                    Case "button_search"
                                        ' The wait animation stays on while the search is toggled
                                        ' and the panel repainted, and is switched off afterwards.
                                        Animator(ui_draw.AnimatorProcess.Wait, main.OperationStatus.Undefined)
                                        mMap.SearchEnabled = Not mMap.SearchEnabled
                                        If tracked.ToolTip IsNot Nothing Then tracked.ToolTip.Hide(Me)
                                        Panel_MapSearch_Paint(Nothing, Nothing)
                                        Animator(ui_draw.AnimatorProcess.None, main.OperationStatus.Undefined)
                                End Select
                            End If
                    End Select
                End If
            Next
        End If
        gfx.Dispose()
    End Sub
    ''' <summary>
    ''' With an empty mask the box still shows the placeholder, which is removed so the user starts
    ''' typing into an empty box.
    ''' </summary>
    Private Sub Text_MapSearch_GotFocus(sender As Object, e As EventArgs) Handles Text_MapSearch.GotFocus
        If mMap.SearchMask Is Nothing OrElse mMap.SearchMask.Length = 0 Then
            ' With the flag cleared, TextChanged ignores this change, so it neither turns the
            ' search off nor stores an empty mask.
            mEventEnabled = False
            Text_MapSearch.Text = ""
            Text_MapSearch.ForeColor = Me.ForeColor
            Text_MapSearch.Update()
            mEventEnabled = True
        End If
    End Sub
    Private Sub Text_MapSearch_LostFocus(sender As Object, e As EventArgs) Handles Text_MapSearch.LostFocus
        ' Also called from Paint and TextChanged while the box may still have focus; the
        ' placeholder is shown only when it does not.
        If Not Text_MapSearch.Focused Then
            If mMap.SearchMask Is Nothing OrElse mMap.SearchMask.Length = 0 Then
                ' With the flag cleared, the placeholder text is not copied into SearchMask
                ' through TextChanged.
                mEventEnabled = False
                Text_MapSearch.Text = module_translate.Languages.GetText(" {1001,3223}...")
                Text_MapSearch.ForeColor = Color.Gray
                mEventEnabled = True
            Else
                ' A mask is set, so the real text is drawn in the normal colour.
                Text_MapSearch.ForeColor = Me.ForeColor
            End If
        End If
    End Sub
    Private Sub Text_MapSearch_TextChanged(sender As Object, e As EventArgs) Handles Text_MapSearch.TextChanged
        ' Only user edits get past here; placeholder swaps clear mEventEnabled first.
        If mEventEnabled Then
            ' Editing the mask turns an active search off; the repaint shows the icon as inactive,
            ' and focus is put back on the box for further typing.
            If mMap.SearchEnabled Then
                mMap.SearchEnabled = False
                Panel_MapSearch_Paint(Nothing, Nothing)
                Text_MapSearch.Focus()
            End If
            ' The mask follows the text on every keystroke; clearing the box gives an empty mask,
            ' and the placeholder then returns when focus leaves.
            mMap.SearchMask = Text_MapSearch.Text
            Text_MapSearch_LostFocus(sender, Nothing)
        End If
    End Sub
    Private Sub Text_MapSearch_KeyUp(sender As Object, e As KeyEventArgs) Handles Text_MapSearch.KeyUp
        ' Enter toggles the search just like clicking the icon; focus is moved to the panel first
        ' so the box leaves editing mode.
        If e.KeyCode = Keys.Return Then
            Panel_MapSearch.Focus()
            Animator(ui_draw.AnimatorProcess.Wait, main.OperationStatus.Undefined)
            mMap.SearchEnabled = Not mMap.SearchEnabled
            Panel_MapSearch_Paint(Nothing, Nothing)
            Animator(ui_draw.AnimatorProcess.None, main.OperationStatus.Undefined)
        End If
    End Sub

#End Region

#Region "... tabWares ..."

    ''' <summary>
    ''' sender is late-bound under Option Strict Off; a page without a Scroll member raises an
    ''' error, and mActiveScroll is then cleared rather than left pointing at another page.
    ''' </summary>
    Private Sub mWareProperties_GetFocus(sender As Object) Handles mWareProperties.GotFocus
        Try
            mActiveScroll = sender.Scroll
        Catch ex As Exception
            mActiveScroll = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' The node is shown in both the list and the properties page, so the two stay on the same
    ''' ware.
    ''' </summary>
    Private Sub mWareList_ItemClicked(item As Object) Handles mWareList.ItemClicked
        If TypeOf item Is xml_node Then
            mWareList.Ware = item
            mWareProperties.Ware = item
        End If
    End Sub
    ''' <summary>
    ''' The node name picks the target: a ware reselects within this tab, while a licence or faction
    ''' opens the faction tab.
    ''' </summary>
    Private Sub mWareProperties_ItemClicked(item As Object) Handles mWareProperties.ItemClicked
        If TypeOf item Is xml_node Then
            Select Case item.Name
                Case "ware"
                    mWareList.SetSelection(item("id"))
                    mWareProperties.Ware = item

                Case "licence"

                    ' The licence node's "faction" attribute picks the faction; the tab switches
                    ' only when both that attribute and the page are found.
                    Dim page As TabPage = Tab_Groups.TabPages("tabFaction")
                    If item("faction") IsNot Nothing And page IsNot Nothing Then
                        mFactionList.SetSelection(item("faction"))
                        mFactionProperties.Faction = item("faction")
                        Tab_Groups.SelectedTab = page
                    End If

                Case "faction"

                    ' A faction node carries its key in "id" rather than "faction".
                    Dim page As TabPage = Tab_Groups.TabPages("tabFaction")
                    If item("id") IsNot Nothing And page IsNot Nothing Then
                        mFactionList.SetSelection(item("id"))
                        mFactionProperties.Faction = item("id")
                        Tab_Groups.SelectedTab = page
                    End If

            End Select
        End If
    End Sub

#End Region

#Region "... tabTerraform ..."

    ''' <summary>
    ''' Same scroll tracking as the other pages: the last focused page's Scroll is kept in
    ''' mActiveScroll.
    ''' </summary>
    Private Sub mTerraformingList_GetFocus(sender As Object) Handles mTerraformingList.GotFocus
        Try
            mActiveScroll = sender.Scroll
        Catch ex As Exception
            mActiveScroll = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Shows the clicked project in both the list and the properties page.
    ''' </summary>
    Private Sub mTerraformingList_ItemClicked(item As Object) Handles mTerraformingList.ItemClicked
        If TypeOf item Is xml_node Then
            mTerraformingList.Project = item
            mTerraformingProperties.Project = item
        End If
    End Sub
    Private Sub mTerraformingProperties_GetFocus(sender As Object) Handles mTerraformingProperties.GotFocus
        Try
            mActiveScroll = sender.Scroll
        Catch ex As Exception
            mActiveScroll = Nothing
        End Try
    End Sub

#End Region

#Region "... TabEquipmentMods ..."

    Private Sub mEquipModsList_GetFocus(sender As Object) Handles mEquipModsList.GotFocus
        Try
            mActiveScroll = sender.Scroll
        Catch ex As Exception
            mActiveScroll = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Shows the clicked mod in both the list and the properties page.
    ''' </summary>
    Private Sub mEquipModsList_ItemClicked(item As Object) Handles mEquipModsList.ItemClicked
        If TypeOf item Is xml_node Then
            mEquipModsList.EquipmentMod = item
            mEquipModsProperties.EquipmentMod = item
        End If
    End Sub
    Private Sub mEquipModsProperties_GetFocus(sender As Object) Handles mEquipModsProperties.GotFocus
        Try
            mActiveScroll = sender.Scroll
        Catch ex As Exception
            mActiveScroll = Nothing
        End Try
    End Sub

#End Region

#Region "... tabFaction ..."

    Private Sub mFactionList_GotFocus(sender As Object) Handles mFactionList.GotFocus
        Try
            mActiveScroll = sender.Scroll
        Catch ex As Exception
            mActiveScroll = Nothing
        End Try
    End Sub
    Private Sub mFactionList_ItemClicked(item As Object) Handles mFactionList.ItemClicked
        If TypeOf item Is xml_node Then
            Select Case item.Name
                Case "coalition"
                    mFactionList.Coalition = item
                    mFactionProperties.Coalition = item

                Case "faction"
                    mFactionList.Faction = item
                    mFactionProperties.Faction = item

            End Select
            If mXMLViewer IsNot Nothing Then mXMLViewer.Item = DirectCast(item, xml_node)
        End If
    End Sub
    Private Sub mFactionProperties_GotFocus(sender As Object) Handles mFactionProperties.GotFocus
        Try
            mActiveScroll = sender.Scroll
        Catch ex As Exception
            mActiveScroll = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' A faction reselects in the list; a ware opens the wares tab, using its "id" for the list
    ''' selection and the node itself for the properties page.
    ''' </summary>
    Private Sub mFactionProperties_ItemClicked(item As Object) Handles mFactionProperties.ItemClicked
        If TypeOf item Is xml_node Then
            Select Case item.Name
                Case "faction"
                    mFactionList.SetSelection(item("id"))
                    mFactionProperties.Faction = item

                Case "ware"
                    Dim page As TabPage = Tab_Groups.TabPages("tabWares")
                    If item("id") IsNot Nothing And page IsNot Nothing Then
                        mWareList.SetSelection(item("id"))
                        mWareProperties.Ware = item
                        Tab_Groups.SelectedTab = page
                    End If

            End Select
        End If
    End Sub

    Private Sub mDiplomacyList_GotFocus(sender As Object) Handles mDiplomacyList.GotFocus
        Try
            mActiveScroll = sender.Scroll
        Catch ex As Exception
            mActiveScroll = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' The list keeps only the item's id, while the properties page gets the whole node.
    ''' </summary>
    Private Sub mDiplomacyList_ItemClicked(item As Object) Handles mDiplomacyList.ItemClicked
        If TypeOf item Is xml_node Then
            mDiplomacyList.SelectedItemId = item("id")
            mDiplomacyProperties.DiplomacyItem = item
        End If
    End Sub
    Private Sub mDiplomacyProperties_GotFocus(sender As Object) Handles mDiplomacyProperties.GotFocus
        Try
            mActiveScroll = sender.Scroll
        Catch ex As Exception
            mActiveScroll = Nothing
        End Try
    End Sub
    Private Sub mDiplomacyProperties_ItemClicked(item As Object) Handles mDiplomacyProperties.ItemClicked
        Stop
    End Sub

#End Region

#Region "... mDlcPanel ...."

    ''' <summary>
    ''' A left click marks the button as pressed; "button_info" opens the extension dialog modally
    ''' for the panel's PatchId, whatever the mouse button.
    ''' </summary>
    Private Sub mDlcPanel_ButtomClicked(ByVal item As String, ByVal obj As Object, e As MouseButtons) Handles mDlcPanel.ButtonClicked
        If e = MouseButtons.Left Then mDlcPanel.ButtonPressed(item)
        If item = "button_info" Then
            Form_Extension.PatchId = mDlcPanel.PatchId
            Form_Extension.ShowDialog(Me)
        End If

    End Sub
    ''' <summary>
    ''' Only a real change redraws: choosing the already active extension again, or clearing when
    ''' none is active, leaves extensionChanged False.
    ''' </summary>
    Private Sub mDlcPanel_ItenChanged(ByVal item As Object) Handles mDlcPanel.ItemChanged
        Dim extensionChanged As Boolean = False
        If TypeOf item Is ext.Extension Then
            ' Extensions are compared by Id, so a different object with the same Id counts as
            ' unchanged.
            If ext.ActiveExtension Is Nothing OrElse Not ext.ActiveExtension.Id = item.Id Then extensionChanged = True
            ext.ActiveExtension = item
        Else
            If ext.ActiveExtension IsNot Nothing Then extensionChanged = True
            ext.ActiveExtension = Nothing
        End If
        If extensionChanged Then
            ' The map tab is the only page redrawn here; the list pages get their filter in the
            ' ItemClicked handler.
            Select Case Tab_Groups.SelectedTab.Name
                Case "tabMap"
                    mMap.Redraw()
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Writes "patch=" plus the active extension's Id into the filter of the list on the current
    ''' tab; with no active extension, or on the map tab, no filter changes.
    ''' </summary>
    Private Sub mDlcPanel_ItemClicked(item As Object) Handles mDlcPanel.ItemClicked
        If item IsNot Nothing AndAlso TypeOf item Is ext.Extension Then
            Select Case Tab_Groups.SelectedTab.Name
                Case "tabWares"
                    If ext.ActiveExtension IsNot Nothing Then mWareList.Filter.Text = "patch=" & ext.ActiveExtension.Id
                Case "tabFaction"
                    If ext.ActiveExtension IsNot Nothing Then mFactionList.Filter.Text = "patch=" & ext.ActiveExtension.Id
                Case "tabShips"
                    If ext.ActiveExtension IsNot Nothing Then mShipList.Filter.Text = "patch=" & ext.ActiveExtension.Id
                Case "tabMilitary"
                    If ext.ActiveExtension IsNot Nothing Then mMilitaryList.Filter.Text = "patch=" & ext.ActiveExtension.Id
                Case "tabComplex"
                    If TabControl1.SelectedTab.Name = "tabBuildmodules" Then
                        If ext.ActiveExtension IsNot Nothing Then mModulesList.Filter.Text = "patch=" & ext.ActiveExtension.Id
                    End If
                Case "TabEquipmentMods"
                    If ext.ActiveExtension IsNot Nothing Then mEquipModsList.Filter.Text = "patch=" & ext.ActiveExtension.Id
                Case "tabTerraform"
                    If ext.ActiveExtension IsNot Nothing Then mTerraformingList.Filter.Text = "patch=" & ext.ActiveExtension.Id
            End Select

        End If

    End Sub

#End Region

#Region "... tabShips ...."

    Private Sub mShipList_GotFocus(sender As Object) Handles mShipList.GotFocus
        Try
            mActiveScroll = sender.Scroll
        Catch ex As Exception
            mActiveScroll = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Besides showing the ship in both pages, this returns the ship sub-tabs to their first page.
    ''' </summary>
    Private Sub mShipList_ItemClicked(item As Object) Handles mShipList.ItemClicked
        If TypeOf item Is xml_node Then
            mShipList.Ship = item
            mShipProperties.Ship = item
            TabShipProps.SelectedIndex = 0
        End If
    End Sub
    Private Sub mShipProperties_GotFocus(sender As Object) Handles mShipProperties.GotFocus
        Try
            mActiveScroll = sender.Scroll
        Catch ex As Exception
            mActiveScroll = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' A clicked node with a ware attribute is treated as an equipment mod link: it is shown in the
    ''' XML viewer, selected in the mods list, and the mods tab is opened.
    ''' </summary>
    Private Sub mShipProperties_ItemClicked(item As Object) Handles mShipProperties.ItemClicked
        If TypeOf (item) Is xml_node Then
            If item("ware") IsNot Nothing Then
                If mXMLViewer IsNot Nothing Then mXMLViewer.Item = item

                ' Selection comes first, and the detail page then reads the list's EquipmentMod,
                ' so the two show the same mod.
                mEquipModsList.SetSelection(CStr(item("ware")))
                mEquipModsProperties.EquipmentMod = mEquipModsList.EquipmentMod
                ' The tab is selected by name, so it has to match the TabEquipmentMods page.
                Tab_Groups.SelectTab("TabEquipmentMods")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Adds a copy of the ship to the comparison. For "button_add", the source node gets a fresh
    ''' key before cloning, so the clone carries that key; other button ids clone without a new key.
    ''' </summary>
    Private Sub mShipProperties_ButtonClicked(buttonId As String, item As Object, button As System.Windows.Forms.MouseButtons) Handles mShipProperties.ButtonClicked
        ' Items that are not xml_node are ignored, and no comparison entry is added.
        If TypeOf (item) Is xml_node Then
            Select Case buttonId
                Case "button_add"
                    ' The key is written onto the source node, so both it and the clone made next
                    ' carry the new key.
                    item("key") = module_complex.GetNewKey()
            End Select
            ' A clone is passed, so comparison entries are separate nodes from the one on the
            ' properties page.
            Dim x As xml_node = item.clone
            ' The same clone is passed to both the comparison page and the properties page, so
            ' they hold one shared node.
            mShipComparison.SetShip(x)
            mShipProperties.AddComparisonShip(x)
            ' Set the source item of the clone
            x("original") = item
            ' Switches to the comparison sub-tab, index 1, so the added ship is shown.
            TabShipProps.SelectedIndex = 1
        End If
    End Sub

#End Region

End Class
