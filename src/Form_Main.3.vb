Imports System.Drawing.Drawing2D
Imports X4Builder.ext

Partial Public Class Form_Main
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Guard for Text_MapSearch_TextChanged: it is set to False while code swaps the placeholder
    ''' text in or out, so that swap is not taken as the user typing a new search mask.
    ''' </summary>
    Private mEventEnabled As Boolean

#Region "Control events Map-Search panel"
    ''' <summary>
    ''' Rebuilds the search strip: text box on the left, a search button to its right, both centred
    ''' vertically. The button is red while the map search is on and blue otherwise. Other handlers
    ''' call this directly with Nothing arguments to refresh the button after SearchEnabled changes.
    ''' </summary>
    Private Sub Panel_MapSearch_Paint(sender As Object, e As PaintEventArgs) Handles Panel_MapSearch.Paint
        ' Restores or removes the grey placeholder before drawing, so the text box shows the right
        ' state after each repaint.
        Text_MapSearch_LostFocus(sender, Nothing)

        ' The panel width is the text box width, plus a 5 px gap, a square button of cell height,
        ' and about 5 px to spare. With a 200 px text box and a cell height of 24, the width is
        ' 239: the button spans 210 to 234, leaving 5 px on the right.
        Dim Width = Me.Text_MapSearch.Width + uiSIZE_CELL_HEIGHT + 15
        Me.Panel_MapSearch.Width = Width

        If mMap_SearchTrackedItems Is Nothing Then mMap_SearchTrackedItems = New Collection
        ' Clearing first keeps hit-testing from matching buttons from an earlier paint, because
        ' the list is refilled below.
        For Each OldItem As uiTRACKED_ITEM In mMap_SearchTrackedItems
            If OldItem.ToolTip IsNot Nothing Then OldItem.ToolTip.Dispose()
        Next
        mMap_SearchTrackedItems.Clear()

        Dim TrackRect As Rectangle

        Dim Y As Integer = Panel_MapSearch.Top
        Dim Left As Integer = Panel_MapSearch.Padding.Left

        Dim TrackedItem As uiTRACKED_ITEM = Nothing

        'use double buffering to ease flicker
        Dim r As Rectangle = Panel_MapSearch.ClientRectangle
        r.Height = Me.Panel_MapSearch.Height

        Dim mBufferedGraphic As BufferedGraphics
        Dim b As Graphics
        Dim TargetGraphic As Graphics = Nothing

        Try
            ' If a buffer cannot be allocated, for example while the panel has no usable handle,
            ' the paint is skipped and the tracked list stays empty until the next paint.
            TargetGraphic = Panel_MapSearch.CreateGraphics
            mBufferedGraphic = BufferedGraphicsManager.Current.Allocate(TargetGraphic, r)
            b = mBufferedGraphic.Graphics
        Catch ex As Exception
            If TargetGraphic IsNot Nothing Then TargetGraphic.Dispose()
            Return
        End Try


        b.CompositingQuality = CompositingQuality.HighQuality
        b.SmoothingMode = SmoothingMode.AntiAlias
        b.Clear(BackColor)

        ' Vertical centring: with a 30 px panel and a 24 px cell, the top is 3. VB's "/" yields a
        ' Double that is rounded on conversion to Integer, so (31-24)/2 = 3.5 becomes 4. The X set
        ' here is replaced below, once the text box has been placed.
        TrackRect = uiGetRectangle(Left + 5, (Me.Panel_MapSearch.Height - uiSIZE_CELL_HEIGHT) / 2, uiSIZE_CELL_HEIGHT, uiSIZE_CELL_HEIGHT)

        Text_MapSearch.Left = 5
        Text_MapSearch.Top = (Me.Panel_MapSearch.Height - Me.Text_MapSearch.Height) / 2

        Dim fColor As Color = Color.Blue
        ' Puts the button 5 px right of the text box, matching the width sum computed above.
        TrackRect.X = Text_MapSearch.Left + Text_MapSearch.Width + 5

        fColor = Color.Blue

        If mMap.SearchEnabled Then
            fColor = Color.Red
        End If

        ' The search button is drawn into the off-screen buffer. The returned tracked item holds
        ' the rectangles that the hover and click handlers test later.
        TrackedItem = uiDRAW_SVG(True, module_svg.SVGImages("button_search"), ImageLayout.Zoom, b, TrackRect, Panel_MapSearch.BackColor, fColor, False, Nothing, 0, True, Nothing)

        If TrackedItem IsNot Nothing Then
            ' The colour is stored on the item so hover and leave redraws repaint the button in
            ' the colour that matches the current search state.
            TrackedItem.ForeColor = fColor

            If mMap.SearchEnabled Then
                ' The tooltip text depends on whether a click will turn the search off or on.
                TrackedItem.Tip = module_translate.Languages.GetText("{30178,1017}: {1001,3223}")
            Else
                TrackedItem.Tip = module_translate.Languages.GetText("{1001,8986}: {1001,3223}")
            End If

            TrackedItem.ToolTip = New ToolTip
            mMap_SearchTrackedItems.Add(TrackedItem)
        End If

        '----------------------------------------------------------------------------
        mBufferedGraphic.Render(TargetGraphic)
        b.Dispose()
        mBufferedGraphic.Dispose()
        TargetGraphic.Dispose()
        mBufferedGraphic = Nothing

        Return

    End Sub

    ''' <summary>
    ''' Hover tracking. An item's Focused flag records whether the pointer was already over it, so
    ''' redraws and tooltip changes happen only when the pointer enters or leaves a button, not on
    ''' every move.
    ''' </summary>
    Private Sub Panel_MapSearch_MouseMove(sender As Object, e As MouseEventArgs) Handles Panel_MapSearch.MouseMove
        Dim g As Graphics = Me.Panel_MapSearch.CreateGraphics

        If mMap_SearchTrackedItems IsNot Nothing Then
            For Each mTrackedItem As uiTRACKED_ITEM In mMap_SearchTrackedItems
                If mTrackedItem.TrackRect.Contains(e.Location) Then
                    If mTrackedItem.Focused = False Then
                        Select Case mTrackedItem.Style
                            Case uiSTYLES_TRACKED_ITEM.SVGButton
                                If mTrackedItem.Tag IsNot Nothing Then
                                    Dim S As svg = module_svg.SVGImages(mTrackedItem.Tag)
                                    ' Redraws the button directly on the panel. This call differs
                                    ' from the leave redraw only in its eighth argument, True here
                                    ' and False there.
                                    uiDRAW_SVG(True, S, ImageLayout.Zoom, g, mTrackedItem.DrawRect, mTrackedItem.BackColor, mTrackedItem.ForeColor, True, Nothing, 0, True, Nothing)
                                End If
                        End Select

                        ' The tooltip is placed near the cursor in form coordinates, one button
                        ' height lower, and shown for 5000 ms.
                        If mTrackedItem.ToolTip IsNot Nothing Then mTrackedItem.ToolTip.Show(mTrackedItem.Tip, Me, Cursor.Position.X - Me.Left, Cursor.Position.Y - Me.Top + mTrackedItem.DrawRect.Height, 5000)
                        mTrackedItem.Focused = True
                    End If
                Else
                    ' The pointer has moved off a button that was hovered: repaint it in its
                    ' normal state and hide its tooltip.
                    If mTrackedItem.Focused Then
                        Select Case mTrackedItem.Style
                            Case uiSTYLES_TRACKED_ITEM.SVGButton
                                Dim S As svg = module_svg.SVGImages(mTrackedItem.Tag)
                                uiDRAW_SVG(True, S, ImageLayout.Zoom, g, mTrackedItem.DrawRect, mTrackedItem.BackColor, mTrackedItem.ForeColor, False, Nothing, 0, True, Nothing)
                        End Select

                        If mTrackedItem.ToolTip IsNot Nothing Then mTrackedItem.ToolTip.Hide(Me)
                        mTrackedItem.Focused = False
                    End If
                End If
            Next
        End If

        g.Dispose()
    End Sub

    ''' <summary>
    ''' Leaving the panel may not raise a MouseMove outside the button, so any item still marked as
    ''' hovered is reset here.
    ''' </summary>
    Private Sub Panel_MapSearch_MouseLeave(sender As Object, e As System.EventArgs) Handles Panel_MapSearch.MouseLeave
        Dim g As Graphics = Me.Panel_MapSearch.CreateGraphics

        If mMap_SearchTrackedItems IsNot Nothing Then
            For Each mTrackedItem As uiTRACKED_ITEM In mMap_SearchTrackedItems
                If mTrackedItem.Focused Then
                    Select Case mTrackedItem.Style
                        Case uiSTYLES_TRACKED_ITEM.SVGButton
                            Dim S As svg = module_svg.SVGImages(mTrackedItem.Tag)
                            uiDRAW_SVG(True, S, ImageLayout.Zoom, g, mTrackedItem.DrawRect, mTrackedItem.BackColor, mTrackedItem.ForeColor, False, Nothing, 0, True, Nothing)
                    End Select

                    If mTrackedItem.ToolTip IsNot Nothing Then mTrackedItem.ToolTip.Hide(Me)
                    mTrackedItem.Focused = False
                End If
            Next
        End If

        g.Dispose()
    End Sub

    ''' <summary>
    ''' Dispatches clicks on tracked buttons by the name stored in Tag. Each branch toggles a map
    ''' flag and then repaints the strip so the button colour and tooltip follow the new state.
    ''' </summary>
    Private Sub Panel_MapSearch_MouseClick(sender As Object, e As MouseEventArgs) Handles Panel_MapSearch.MouseClick
        Dim g As Graphics

        ' Focus moves off the text box first, so its placeholder logic can run during the repaint.
        Me.Panel_MapSearch.Focus()
        g = Me.Panel_MapSearch.CreateGraphics

        If mMap_SearchTrackedItems IsNot Nothing Then
            For Each mTrackedItem As uiTRACKED_ITEM In mMap_SearchTrackedItems
                If mTrackedItem.TrackRect.Contains(e.Location) Then
                    Select Case mTrackedItem.Style
                        Case uiSTYLES_TRACKED_ITEM.SVGButton
                            If mTrackedItem.Tag IsNot Nothing Then
                                Select Case CStr(mTrackedItem.Tag)
                                    Case "button_filter"
                                        mMap.FilterEnabled = Not mMap.FilterEnabled
                                        If mTrackedItem.ToolTip IsNot Nothing Then mTrackedItem.ToolTip.Hide(Me)
                                        Panel_MapSearch_Paint(Nothing, Nothing)

                                    Case "button_search"
                                        ' The wait animation spans the toggle, because switching
                                        ' the map search on or off can take a while; it is reset
                                        ' to None afterwards.
                                        Animator(ui_draw.AnimatorProcess.Wait, main.OperationStatus.Undefined)
                                        mMap.SearchEnabled = Not mMap.SearchEnabled
                                        If mTrackedItem.ToolTip IsNot Nothing Then mTrackedItem.ToolTip.Hide(Me)
                                        Panel_MapSearch_Paint(Nothing, Nothing)
                                        Animator(ui_draw.AnimatorProcess.None, main.OperationStatus.Undefined)

                                End Select
                            End If

                    End Select
                End If
            Next
        End If

        g.Dispose()
    End Sub

    ''' <summary>
    ''' When no mask is set, it clears the grey placeholder and restores the normal colour so the
    ''' user starts typing into an empty box. mEventEnabled is off during the change so the
    ''' placeholder removal does not reach SearchMask.
    ''' </summary>
    Private Sub Text_MapSearch_GotFocus(sender As Object, e As EventArgs)
        If mMap.SearchMask Is Nothing OrElse mMap.SearchMask.Length = 0 Then
            mEventEnabled = False
            Me.Text_MapSearch.Text = ""
            Me.Text_MapSearch.ForeColor = ForeColor
            Me.Text_MapSearch.Update()
            mEventEnabled = True
        End If
    End Sub

    Private Sub Text_MapSearch_LostFocus(sender As Object, e As EventArgs)
        ' Acts only when the box does not have focus. While the user is typing, the box must keep
        ' its real text and colour.
        If Me.Text_MapSearch.Focused = False Then
            If mMap.SearchMask Is Nothing OrElse mMap.SearchMask.Length = 0 Then
                mEventEnabled = False
                ' Placeholder text is shown in grey when the mask is empty. Because of the
                ' mEventEnabled guard, SearchMask stays empty rather than becoming the placeholder
                ' string.
                Me.Text_MapSearch.Text = module_translate.Languages.GetText(" {1001,3223}...")
                Me.Text_MapSearch.ForeColor = Color.Gray
                mEventEnabled = True
            Else
                Me.Text_MapSearch.ForeColor = ForeColor
            End If
        End If
    End Sub

    Private Sub Text_MapSearch_TextChanged(sender As Object, e As EventArgs) Handles Text_MapSearch.TextChanged
        If mEventEnabled Then
            ' Editing the text while a search is active turns the search off first, so results
            ' never stay on screen for a mask that no longer matches the box. The repaint makes
            ' the button blue, and focus is then given back to the box.
            If mMap.SearchEnabled Then
                mMap.SearchEnabled = False
                Panel_MapSearch_Paint(Nothing, Nothing)
                Text_MapSearch.Focus()
            End If

            ' The raw text becomes the mask; an empty string here makes the LostFocus logic treat
            ' the box as empty.
            mMap.SearchMask = Text_MapSearch.Text
            ' Refreshes placeholder and colour. This has an effect only when the box is not
            ' focused, such as when the text was set from code.
            Text_MapSearch_LostFocus(sender, Nothing)

        End If

    End Sub

    ''' <summary>
    ''' Enter works like clicking the search button: it toggles the search, so pressing Enter twice
    ''' turns it off again. Focus moves to the panel first so the box drops its focused state before
    ''' the repaint.
    ''' </summary>
    Private Sub Text_MapSearch_KeyUp(sender As Object, e As KeyEventArgs) Handles Text_MapSearch.KeyUp
        If e.KeyCode = Keys.Enter Then
            Panel_MapSearch.Focus()
            Animator(ui_draw.AnimatorProcess.Wait, main.OperationStatus.Undefined)
            mMap.SearchEnabled = Not mMap.SearchEnabled
            Panel_MapSearch_Paint(Nothing, Nothing)
            Animator(ui_draw.AnimatorProcess.None, main.OperationStatus.Undefined)
        End If
    End Sub
#End Region

#Region "page_WareProperties"
    Private Sub mWareProperties_GetFocus(sender As Object) Handles mWareProperties.GotFocus
        Try
            ' Late-bound member access: a sender with no Scroll member throws, and the Catch
            ' clears mActiveScroll. Every page GotFocus handler below follows this pattern.
            mActiveScroll = sender.Scroll
        Catch ex As Exception
            mActiveScroll = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Links from a ware's detail page. A ware node re-targets the ware tab; a licence or faction
    ''' node jumps to the faction tab and selects that faction by id.
    ''' </summary>
    Private Sub mWareProperties_ItemClicked(item As Object) Handles mWareProperties.ItemClicked
        If TypeOf (item) Is xml_node Then
            Dim K = item.Name

            Select Case K
                Case "ware"
                    ' The list selection is set by the node's id attribute, while the detail page
                    ' gets the node itself, so the list highlight and the details show the same
                    ' ware.
                    mWareList.SetSelection(CStr(item("id")))
                    mWareProperties.Ware = item

                Case "licence"
                    ' Looking up a tab by key gives Nothing when no page has that name, so the
                    ' jump is skipped rather than failing.
                    Dim TP = Tab_Groups.TabPages("tabFaction")

                    If item("faction") IsNot Nothing And TP IsNot Nothing Then
                        mFactionList.SetSelection(CStr(item("faction")))
                        ' For a licence, the faction comes from the licence's faction attribute,
                        ' not from a faction node.
                        mFactionProperties.Faction = item("faction")
                        Tab_Groups.SelectedTab = TP
                    End If

                Case "faction"
                    Dim TP = Tab_Groups.TabPages("tabFaction")

                    If item("id") IsNot Nothing And TP IsNot Nothing Then
                        mFactionList.SetSelection(CStr(item("id")))
                        mFactionProperties.Faction = item("id")
                        Tab_Groups.SelectedTab = TP
                    End If
            End Select
        End If
    End Sub
#End Region

#Region "page_TerraformingList"
    Private Sub mTerraformingList_GetFocus(sender As Object) Handles mTerraformingList.GotFocus
        Try
            mActiveScroll = sender.Scroll
        Catch ex As Exception
            mActiveScroll = Nothing
        End Try
    End Sub

    Private Sub mTerraformingList_ItemClicked(item As Object) Handles mTerraformingList.ItemClicked
        If TypeOf (item) Is xml_node Then
            ' The same node goes to both the list and the detail page, so the highlighted row and
            ' the details stay in step. The equipment mod, ship and faction handlers follow the
            ' same pattern.
            mTerraformingList.Project = item
            mTerraformingProperties.Project = item
        End If
    End Sub
#End Region

#Region "page_TerraformingProperties"
    Private Sub mTerraformingProperties_GetFocus(sender As Object) Handles mTerraformingProperties.GotFocus
        Try
            mActiveScroll = sender.Scroll
        Catch ex As Exception
            mActiveScroll = Nothing
        End Try
    End Sub

#End Region

#Region "page_EquipModsList"
    Private Sub mEquipModsList_GetFocus(sender As Object) Handles mEquipModsList.GotFocus
        Try
            mActiveScroll = sender.Scroll
        Catch ex As Exception
            mActiveScroll = Nothing
        End Try
    End Sub

    Private Sub mEquipModsList_ItemClicked(item As Object) Handles mEquipModsList.ItemClicked
        If TypeOf (item) Is xml_node Then
            mEquipModsList.EquipmentMod = item
            mEquipModsProperties.EquipmentMod = item
        End If
    End Sub
#End Region

#Region "page_EquipModsProperties"
    Private Sub mEquipModsProperties_GetFocus(sender As Object) Handles mEquipModsProperties.GotFocus
        Try
            mActiveScroll = sender.Scroll
        Catch ex As Exception
            mActiveScroll = Nothing
        End Try
    End Sub
#End Region

#Region "page_FactionList"
    Private Sub mFactionList_GotFocus(sender As Object) Handles mFactionList.GotFocus
        Try
            mActiveScroll = sender.Scroll
        Catch ex As Exception
            mActiveScroll = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' A click on a coalition row and a click on a faction row go to different properties on both
    ''' pages; node names other than these two change nothing there, but still reach the XML viewer.
    ''' </summary>
    Private Sub mFactionList_ItemClicked(item As Object) Handles mFactionList.ItemClicked
        If TypeOf (item) Is xml_node Then
            Dim Name As Object

            Name = item.Name
            Select Case Name
                Case "coalition"
                    mFactionList.Coalition = item
                    mFactionProperties.Coalition = item

                Case "faction"
                    mFactionList.Faction = item
                    mFactionProperties.Faction = item
            End Select

            ' The raw XML view, when it exists, follows whatever was clicked.
            If mXMLViewer IsNot Nothing Then mXMLViewer.Item = item

        End If
    End Sub
#End Region

#Region "page_FactionProperties"
    Private Sub mFactionProperties_GotFocus(sender As Object) Handles mFactionProperties.GotFocus
        Try
            mActiveScroll = sender.Scroll
        Catch ex As Exception
            mActiveScroll = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Links out of the faction page: a faction node re-selects within this tab, and a ware node
    ''' switches to the wares tab with that ware selected.
    ''' </summary>
    Private Sub mFactionProperties_ItemClicked(item As Object) Handles mFactionProperties.ItemClicked
        If TypeOf (item) Is xml_node Then
            Dim K = item.Name

            Select Case K
                Case "faction"
                    mFactionList.SetSelection(CStr(item("id")))
                    mFactionProperties.Faction = item

                Case "ware"
                    Dim TP = Tab_Groups.TabPages("tabWares")

                    If item("id") IsNot Nothing And TP IsNot Nothing Then
                        mWareList.SetSelection(CStr(item("id")))
                        mWareProperties.Ware = item
                        Tab_Groups.SelectedTab = TP
                    End If
            End Select
        End If
    End Sub

#End Region

#Region "page_DiplomacyList"
    Private Sub mDiplomacyList_GotFocus(sender As Object) Handles mDiplomacyList.GotFocus
        Try
            mActiveScroll = sender.Scroll
        Catch ex As Exception
            mActiveScroll = Nothing
        End Try
    End Sub

    Private Sub mDiplomacyList_ItemClicked(item As Object) Handles mDiplomacyList.ItemClicked
        If TypeOf (item) Is xml_node Then
            ' The list is synced through the id attribute, not the node, while the detail page
            ' receives the whole node.
            mDiplomacyList.SelectedItemId = item("id")
            mDiplomacyProperties.DiplomacyItem = item
        End If
    End Sub
#End Region

#Region "page_DiplomacyProperties"
    Private Sub mDiplomacyProperties_GotFocus(sender As Object) Handles mDiplomacyProperties.GotFocus
        Try
            mActiveScroll = sender.Scroll
        Catch ex As Exception
            mActiveScroll = Nothing
        End Try
    End Sub

    Private Sub mDiplomacyProperties_ItemClicked(item As Object) Handles mDiplomacyProperties.ItemClicked
        System.Diagnostics.Debugger.Break()
    End Sub
#End Region

#Region "Class"
    ''' <summary>
    ''' A left click puts the panel button into its pressed state. The info button opens the
    ''' extension dialog modally for the panel's current PatchId, which is assigned before
    ''' ShowDialog so the dialog can read it.
    ''' </summary>
    Private Sub mDlcPanel_ButtomClicked(item As String, obj As Object, e As MouseButtons) Handles mDlcPanel.ButtomClicked
        If e = MouseButtons.Left Then mDlcPanel.ButtonPressed(item)

        If item = "button_info" Then
            Form_Extension.PatchId = mDlcPanel.PatchId
            Form_Extension.ShowDialog(Me)
            Return
        End If
    End Sub

    ''' <summary>
    ''' Updates the global active extension. A refresh is needed only when its identity changes: A
    ''' to A does nothing, A to B or A to none triggers it. Only the map is redrawn immediately;
    ''' list tabs are filtered when the panel item is clicked.
    ''' </summary>
    Private Sub mDlcPanel_ItenChanged(item As Object) Handles mDlcPanel.ItenChanged
        Dim RefreshNeeded As Boolean = False

        If TypeOf (item) Is ext.Extension Then
            ' Compares by Id rather than by reference, so reselecting an equal extension does not
            ' redraw the map.
            If ext.ActiveExtension Is Nothing OrElse Not ext.ActiveExtension.Id = item.Id Then
                RefreshNeeded = True
            End If
            ext.ActiveExtension = item
        Else
            If ext.ActiveExtension IsNot Nothing Then
                RefreshNeeded = True
            End If
            ext.ActiveExtension = Nothing
        End If

        If RefreshNeeded Then
            Select Case Tab_Groups.SelectedTab.Name
                Case "tabMap"
                    mMap.Redraw(False)
            End Select
        End If

    End Sub

    ''' <summary>
    ''' Filters the list on the visible tab to the active extension by writing "patch=" followed by
    ''' its Id into that list's filter box. Tabs without a case here, such as the map, are left
    ''' unchanged.
    ''' </summary>
    Private Sub mDlcPanel_ItemClicked(item As Object) Handles mDlcPanel.ItemClicked
        If item Is Nothing Then Return
        If TypeOf (item) Is ext.Extension = False Then Return

        Select Case Tab_Groups.SelectedTab.Name

            Case "tabWares"
                If ext.ActiveExtension IsNot Nothing Then
                    mWareList.Filter.Text = "patch=" & ext.ActiveExtension.Id
                End If

            Case "tabFaction"
                If ext.ActiveExtension IsNot Nothing Then
                    mFactionList.Filter.Text = "patch=" & ext.ActiveExtension.Id
                End If

            Case "tabShips"
                If ext.ActiveExtension IsNot Nothing Then
                    mShipList.Filter.Text = "patch=" & ext.ActiveExtension.Id
                End If

            Case "tabMilitary"
                If ext.ActiveExtension IsNot Nothing Then
                    mMilitaryList.Filter.Text = "patch=" & ext.ActiveExtension.Id
                End If

            Case "tabComplex"
                ' On the complex tab, only the build modules sub-tab has a list to filter.
                If TabControl1.SelectedTab.Name = "tabBuildmodules" AndAlso ext.ActiveExtension IsNot Nothing Then
                    mModulesList.Filter.Text = "patch=" & ext.ActiveExtension.Id
                End If

            ' The case label must match the page's Name exactly as declared, including its capital
            ' T.
            Case "TabEquipmentMods"
                If ext.ActiveExtension IsNot Nothing Then
                    mEquipModsList.Filter.Text = "patch=" & ext.ActiveExtension.Id
                End If

            Case "tabTerraform"
                If ext.ActiveExtension IsNot Nothing Then
                    mTerraformingList.Filter.Text = "patch=" & ext.ActiveExtension.Id
                End If
        End Select
    End Sub

#End Region

#Region "page_ShipList"
    Private Sub mShipList_GotFocus(sender As Object) Handles mShipList.GotFocus
        Try
            mActiveScroll = sender.Scroll
        Catch ex As Exception
            mActiveScroll = Nothing
        End Try
    End Sub

    Private Sub mShipList_ItemClicked(item As Object) Handles mShipList.ItemClicked
        If TypeOf (item) Is xml_node Then
            mShipList.Ship = item
            mShipProperties.Ship = item
            ' Returns the ship sub-tabs to the properties page, index 0, so a new selection is
            ' shown even if the comparison page was open.
            TabShipProps.SelectedIndex = 0
        End If
    End Sub
#End Region

#Region "page_ShipProperties"
    Private Sub mShipProperties_GotFocus(sender As Object) Handles mShipProperties.GotFocus
        Try
            mActiveScroll = sender.Scroll
        Catch ex As Exception
            mActiveScroll = Nothing
        End Try
    End Sub

    Private Sub mShipProperties_ItemClicked(item As Object) Handles mShipProperties.ItemClicked
        If TypeOf item Is xml_node Then
            If mXMLViewer IsNot Nothing Then mXMLViewer.Item = DirectCast(item, xml_node)
            ' The mod is selected by the clicked node's "ware" attribute. The properties page then
            ' shows whatever the list resolved, not the clicked node.
            mEquipModsList.SetSelection(item("ware"))
            mEquipModsProperties.EquipmentMod = mEquipModsList.EquipmentMod
            Tab_Groups.SelectTab("TabEquipmentMods")
        End If
    End Sub

    Private Sub mShipProperties_ButtonClicked(buttonId As String, item As Object, button As MouseButtons) Handles mShipProperties.ButtonClicked
        If TypeOf item Is xml_node Then
            ' The new key is written into the clicked node before cloning, so the comparison copy
            ' and the node handed to AddComparisonShip carry the same key.
            If buttonId = "button_add" Then item("key") = module_complex.GetNewKey
            With DirectCast(item, xml_node)
                mShipComparison.SetShip(.Clone(True, True))
                mShipProperties.AddComparisonShip(item)
            End With
            ' Switches to the second page of the ship tab control.
            TabShipProps.SelectedIndex = 1
        End If
    End Sub

#End Region

End Class
