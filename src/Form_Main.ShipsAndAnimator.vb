Imports System.ComponentModel
Imports System.Threading

Partial Public Class Form_Main
    Inherits System.Windows.Forms.Form

#Region "Variables"

    'XML-Generator     
    Dim mCode As String
#End Region

    ''' <summary>
    ''' Read only through CBool in addMapDefaults and addXMLViewer; while it is Nothing or False,
    ''' CBool gives False and those methods build their tabs.
    ''' </summary>
    Dim mCodeActive As Object

    'mouse

    'Player-Complex

#Region "Animator"

    ''' <summary>
    ''' Chooses what Panel_Animation_Paint draws: with None it only clears the panel, with any other
    ''' value it draws the icon at the current angle.
    ''' </summary>
    Dim mAnimatorProccess As ui_draw.AnimatorProcess
    Dim mAnimatorTask As Task
    ''' <summary>
    ''' Written both by the UI thread and by the worker task in AnimatorResult, which switches it on
    ''' and off to make the result icon blink.
    ''' </summary>
    Dim mAnimatorIcon As ui_draw.uiSTYLES_STATE_ICON
    ''' <summary>
    ''' Advanced by AnimatiorProcessing in 30-degree steps and read by the paint method, so it is
    ''' shared between the worker task and the UI thread.
    ''' </summary>
    Dim mAnimatorAngle As Integer
    ''' <summary>
    ''' A new source is created for each animation task; AnimatorTaskStop cancels it and sets it to
    ''' Nothing, so a non-Nothing value means a task may still be running.
    ''' </summary>
    Dim tokenSource As CancellationTokenSource
    ''' <summary>
    ''' A copy of the current source's token, read by the running worker loop; it is replaced only
    ''' after AnimatorTaskStop has waited for the old task, so a worker always reads its own token.
    ''' </summary>
    Dim token As CancellationToken

#End Region

#Region "Ship-Property"
    ''' <summary>
    ''' Shows a saved ship: it loads the ship model named by the item's macro, rewrites the model's
    ''' connections and military groups from the item's fitted parts, copies its modification,
    ''' shields and name, and hands the result to mShipProperties.RestoreShip.
    ''' </summary>
    Private Sub SetShipProperties(ByVal item As xml_node)

        If item Is Nothing Then Return
        If Not TypeOf item Is xml_node Then
            Return
        ElseIf item("class") IsNot Nothing AndAlso item("class").Contains("ship_") Then

            ' The model is looked up by the saved macro; its class is what the turret branch below
            ' checks for ship_l/xl against ship_s/m.
            Dim mShip As xml_node = Ships(item("macro"))

            'show ship
            mShipList.SetSelection(mShip)
            mShipProperties.Ship = mShip
            ' Runs on the newly assigned ship before the connection loop, which then reads and
            ' increments the military.turrets, shields and weapons groups of mShipProperties.Ship.
            mShipProperties.GetShipMilitaryGroups(Nothing, False, True)
            Dim ship As xml_node = mShipProperties.Ship

            'set connection contents
            If item("connections") IsNot Nothing AndAlso ship("connections") IsNot Nothing Then

                'set connections as virtual => have to be updated with the current selection (no shared (singleton) use of ship-models
                For Each conn As xml_node In ship("connections").Nodes
                    ' Every model connection is emptied and marked virtual first, so connections
                    ' the saved item does not mention end up with no part, and parts from an
                    ' earlier selection do not carry over.
                    conn.Nodes.Clear()
                    conn("virtual") = 1
                Next


                ' Each saved connection names a model connection in "connection" and the fitted
                ' part in "macro"; entries without a connection name are skipped.
                For Each conn As xml_node In item("connections").Nodes

                    'look for connected connection
                    Dim connectionName As String = conn("connection")

                    If connectionName IsNot Nothing Then

                        ' The saved connection name must exist in the model's connections; the
                        ' lookup is by that name.
                        Dim pconn As xml_node = ship("connections").Nodes(connectionName)

                        'virtual connection
                        pconn.Nodes.Clear()
                        ' The connection is cleared again before adding so that it holds exactly
                        ' one macro node, even when the same connection name appears twice in the
                        ' saved item.
                        pconn("virtual") = 1

                        'add macro-node
                        Dim pmacro As New xml_node("macro")
                        pmacro("ref") = conn("macro")
                        pconn.Nodes.Add(pmacro)

                        'continue
                        If ship.Nodes.Contains("military") Then

                            'turret
                            If pconn("tags").Contains("turret") Then

                                'look for turret-group
                                Dim prop As xml_node = ship("military.turrets")
                                ' A turret connection belongs to the group that lists the
                                ' connection name among its nodes; only the first such group is
                                ' updated.
                                For Each pturrets As xml_node In prop.Nodes

                                    If pturrets.Nodes.Contains(connectionName) Then

                                        'found turret-group
                                        pturrets("macro") = conn("macro")
                                        ' Counts how many saved connections landed in this group,
                                        ' e.g. a group with two turret connections that are both
                                        ' fitted gets two increments.
                                        pturrets("exist") += 1

                                        ' Without a shields list there are no weapon modifications
                                        ' to look up, so the group loop ends here with only macro
                                        ' and count set.
                                        If item("shields") Is Nothing Then Exit For

                                        For Each shield As xml_node In item("shields").Nodes

                                            ' Large ships take weapon modifications from shields
                                            ' entries whose group equals the turret group name;
                                            ' small and medium ships take them from the saved
                                            ' connection's own weapon node when the connection
                                            ' name equals the group name.
                                            If mShip("class") = "ship_l" Or mShip("class") = "ship_xl" Then

                                                'force weapon or shield attributes for large ships
                                                If shield("group") = pturrets("name") Then
                                                    Dim pweapon As xml_node = shield("weapon")
                                                    ' The weapon parameters are added only while the
                                                    ' group has no weapon node, so several matching
                                                    ' entries add them once.
                                                    If pweapon IsNot Nothing AndAlso pturrets("weapon") Is Nothing Then
                                                        pturrets.Nodes.Add(module_equipment_mods.GetShipModificationParams(pweapon, "weapon", True))
                                                    End If
                                                End If
                                                'small and medium ships
                                            ElseIf mShip("class") = "ship_s" Or mShip("class") = "ship_m" Then
                                                If connectionName = pturrets("name") Then
                                                    Dim pweapon As xml_node = conn("weapon")
                                                    If pweapon IsNot Nothing AndAlso pturrets("weapon") Is Nothing Then
                                                        pturrets.Nodes.Add(module_equipment_mods.GetShipModificationParams(pweapon, "weapon", True))
                                                    End If
                                                End If
                                            End If
                                        Next
                                        ' A connection can belong to only one group, so the search
                                        ' ends after the first match.
                                        Exit For
                                    End If
                                Next
                            End If

                            'shield
                            If pconn("tags").Contains("shield") Then
                                'look for shield-group
                                Dim prop As xml_node = ship("military.shields")
                                For Each pshields As xml_node In prop.Nodes
                                    ' Shield groups are matched the same way as turret groups: by
                                    ' the connection name listed inside the group.
                                    If pshields.Nodes.Contains(connectionName) Then
                                        'found shield-group
                                        pshields("macro") = conn("macro")
                                        pshields("exist") += 1

                                        If item("shields") Is Nothing Then Exit For

                                        For Each shield As xml_node In item("shields").Nodes
                                            If shield("group") = pshields("name") Then
                                                Dim pmod As xml_node = shield("modification")
                                                ' Added only if the group holds neither a
                                                ' modification nor a shield node yet, so the first
                                                ' matching shields entry wins.
                                                If pmod IsNot Nothing AndAlso pshields("modification") Is Nothing AndAlso pshields("shield") Is Nothing Then
                                                    pshields.Nodes.Add(module_equipment_mods.GetShipModificationParams(pmod, "shield", True))
                                                End If
                                            End If
                                        Next
                                        Exit For
                                    End If
                                Next
                            End If

                            'weapon
                            If pconn("tags").Contains("weapon") Then
                                'look for weapon-group
                                Dim prop As xml_node = ship("military.weapons")
                                ' Weapon groups are keyed directly by the connection name, so no
                                ' search over groups is needed.
                                If prop.Nodes.Contains(connectionName) Then

                                    'found weapon-group
                                    Dim pweapons As xml_node = prop.Nodes(connectionName)
                                    pweapons("macro") = conn("macro")
                                    pweapons("exist") += 1
                                    If conn("launched") IsNot Nothing Then
                                        pweapons("launched") = conn("launched")
                                    End If

                                    'add property nodes
                                    For Each pc As xml_node In conn.Nodes
                                        ' Every child of the saved connection, not only weapon
                                        ' nodes, is converted and appended to the group.
                                        pweapons.Nodes.Add(module_equipment_mods.GetShipModificationParams(pc, "weapon", True))
                                    Next

                                End If

                            End If

                        End If

                    End If

                Next

                'set thruster macro
                Dim thrust As String = item("connections.thruster.macro")
                ' All thruster-tagged connections receive the same single thruster macro from the
                ' item.
                If thrust IsNot Nothing Then
                    For Each conn As xml_node In ship("connections").Nodes
                        If conn("tags").Contains("thruster") Then
                            conn.Nodes.Clear()
                            conn("virtual") = 1

                            Dim thrustMacro As New xml_node("macro")
                            thrustMacro("ref") = thrust
                            conn.Nodes.Add(thrustMacro)
                        End If
                    Next
                End If

                'remove modification from ship
                ship.RemoveSubNodes({"modification", "shields"})

                'add modifications to ship
                If item("modification") IsNot Nothing Then
                    ' A clone is added so that later changes to the ship model do not alter the
                    ' saved item, and the reverse.
                    ship.Nodes.Add(item("modification").Clone)
                End If

                'add shields to ship
                If item("shields") IsNot Nothing Then
                    ship.Nodes.Add(item("shields").Clone)
                End If

                'add name to connections
                Dim names As Object() = module_ship.GetShipNameParams(item, True)
                ' Of the values returned by GetShipNameParams, only the first and third are stored
                ' on the connections node.
                ship("connections.name") = names(0)
                ship("connections.nameColor") = names(2)
                ship("connections.code") = item("code")

                'restore changes
                mShipProperties.RestoreShip(ship)

            End If

            'show ship property
            TabShipProps.SelectedIndex = 0

            'new selected ship
            Tab_Groups.SelectTab("tabShips")

        End If


    End Sub

    ''' <summary>
    ''' Returns Nothing for a missing ship; otherwise it passes the ship to mShipProperties with
    ''' both flags False, unlike the call in SetShipProperties.
    ''' </summary>
    Public Function GetShipMilitaryGroups(ByVal ship As xml_node)
        If ship Is Nothing Then Return Nothing
        Return mShipProperties.GetShipMilitaryGroups(ship, False, False)
    End Function
#End Region

#Region "Ship-Comparison"

    Private Sub mShipComparison_ItemClicked(item As Object) Handles mShipComparison.ItemClicked
        If Not TypeOf item Is xml_node Then Return
        Dim mCompareShip As xml_node = item

        ' Comparison entries carry the real ship node under "original"; entries without one are
        ' ignored.
        If mCompareShip("original") Is Nothing Then Return

        'select ship
        mShipList.SetSelection(mCompareShip("original"))
        ' The list selection is set first, so that the ship read from mShipList here is the
        ' original being shown.
        mShipProperties.Ship = mShipList.Ship

        mShipProperties.SetShip(mCompareShip("original"))

        TabShipProps.SelectedIndex = 0

        'new selected ship
        Tab_Groups.SelectTab("tabShips")

    End Sub

    ''' <summary>
    ''' Any click on an entry's button removes the ship; buttonId and the mouse button are not
    ''' checked.
    ''' </summary>
    Private Sub mShipComparison_ButtonClicked(ByVal buttonId As String, ByVal item As Object, ByVal button As MouseButtons) Handles mShipComparison.ButtonClicked

        If Not TypeOf item Is xml_node Then Return
        Dim mCompareShip As xml_node = item

        ' The ship is removed from both the comparison page and the properties page so that the
        ' two lists stay in step.
        mShipComparison.RemoveShip(mCompareShip)
        mShipProperties.RemoveComparisonShip(mCompareShip)

    End Sub

#End Region

#Region "MapDefaults"
    ''' <summary>
    ''' Each call that passes the mCodeActive check builds and adds another map-defaults tab page
    ''' and replaces mMapDefaultsList with a page bound to its new panel and scrollbar.
    ''' </summary>
    Private Sub addMapDefaults()
        mCode = ""
        If Not CBool(mCodeActive) Then

            Dim mMapDefaultsTabPage As TabPage
            Dim mMapDefaultsContainer As Panel
            Dim mMapDefaultsScrollBar As myVScrollBar
            Dim mMapDefaultsPanel As Panel

            'Form-Objects initialisieren
            'tabPage
            mMapDefaultsTabPage = New TabPage()
            mMapDefaultsTabPage.Name = "tabMapDefaults"
            mMapDefaultsTabPage.Text = "mapdefaults.xml"
            mMapDefaultsTabPage.Padding = New Padding(10)

            'Container
            mMapDefaultsContainer = New Panel
            mMapDefaultsContainer.Name = "Panel_MapDefaults_Container"
            mMapDefaultsContainer.BorderStyle = BorderStyle.Fixed3D
            mMapDefaultsContainer.Dock = DockStyle.Fill

            'ScrollBar
            mMapDefaultsScrollBar = New myVScrollBar
            mMapDefaultsScrollBar.Name = "Scroll_MapDefaults"
            mMapDefaultsScrollBar.Dock = DockStyle.Right

            'Panel for Code
            mMapDefaultsPanel = New Panel
            mMapDefaultsPanel.Name = "Panel_MapDefaults"
            mMapDefaultsPanel.BackColor = Color.White
            mMapDefaultsPanel.Padding = New Padding(5, 0, 0, 0)
            mMapDefaultsPanel.Dock = DockStyle.Fill
            ' The fill panel is added before the right-docked scrollbar; WinForms docks the
            ' later-added control first, so the scrollbar takes its edge and the panel fills the
            ' rest.
            mMapDefaultsContainer.Controls.Add(mMapDefaultsPanel)
            mMapDefaultsContainer.Controls.Add(mMapDefaultsScrollBar)
            mMapDefaultsTabPage.Controls.Add(mMapDefaultsContainer)

            Tab_Groups.TabPages.Add(mMapDefaultsTabPage)

            mMapDefaultsList = New page_MapDefaults(mMapDefaultsPanel, mMapDefaultsScrollBar)

        End If
    End Sub

    Private Sub mMapDefaultsList_GetFocus(ByVal sender As Object) Handles mMapDefaultsList.GotFocus
        Try
            ' Late-bound member access: any sender without a Scroll member throws, and the catch
            ' then clears the active scrollbar.
            mActiveScroll = sender.Scroll
        Catch ex As Exception
            mActiveScroll = Nothing
        End Try
    End Sub
#End Region

#Region "XML-Viewer"
    ''' <summary>
    ''' Built like addMapDefaults, but with an extra bottom horizontal scrollbar; the viewer page is
    ''' created with Nothing as its fourth argument.
    ''' </summary>
    Private Sub addXMLViewer()
        mCode = ""
        If Not CBool(mCodeActive) Then

            Dim mXMLViewerTabPage As TabPage
            Dim mXMLViewerContainer As Panel
            Dim mXMLViewerScrollBar As myVScrollBar
            Dim mXMLViewerPanel As Panel
            Dim mXMLViewerHScrollBar As HScrollBar

            'Form-Objects initialisieren
            'tabPage
            mXMLViewerTabPage = New TabPage()
            mXMLViewerTabPage.Name = "tabXMLViewer"
            mXMLViewerTabPage.Text = "XML Viewer"
            mXMLViewerTabPage.Padding = New Padding(10)

            'Container
            mXMLViewerContainer = New Panel
            mXMLViewerContainer.Name = "Panel_XMLViewer_Container"
            mXMLViewerContainer.BorderStyle = BorderStyle.Fixed3D
            mXMLViewerContainer.Dock = DockStyle.Fill

            'VerticalScrollBar
            mXMLViewerScrollBar = New myVScrollBar
            mXMLViewerScrollBar.Name = "VScroll_XMLViewer"
            mXMLViewerScrollBar.Dock = DockStyle.Right

            'HorizontalScrollBar
            mXMLViewerHScrollBar = New HScrollBar
            mXMLViewerHScrollBar.Name = "HScroll_XMLViewer"
            mXMLViewerHScrollBar.Dock = DockStyle.Bottom

            'Panel for Code
            mXMLViewerPanel = New Panel
            mXMLViewerPanel.Name = "Panel_XMLViewer"
            mXMLViewerPanel.BackColor = Color.White
            mXMLViewerPanel.Padding = New Padding(0, 0, 0, 0)
            mXMLViewerPanel.Dock = DockStyle.Fill
            mXMLViewerContainer.Controls.Add(mXMLViewerPanel)
            mXMLViewerContainer.Controls.Add(mXMLViewerScrollBar)
            ' Both scrollbars are added after the fill panel, so they take the right and bottom
            ' edges before the panel fills what is left.
            mXMLViewerContainer.Controls.Add(mXMLViewerHScrollBar)
            mXMLViewerTabPage.Controls.Add(mXMLViewerContainer)

            Tab_Groups.TabPages.Add(mXMLViewerTabPage)

            mXMLViewer = New page_XMLViewer(mXMLViewerPanel, mXMLViewerScrollBar, mXMLViewerHScrollBar, Nothing)

        End If
    End Sub

    Private Sub mXMLViewer_GotFocus(ByVal sender As Object) Handles mXMLViewer.GotFocus

        'set current scrollbar
        Try
            mActiveScroll = sender.Scroll
        Catch ex As Exception
            mActiveScroll = Nothing
        End Try

    End Sub
#End Region

#Region "player-complex"

    ''' <summary>
    ''' Attaches the chosen entry to the station selected in the active complex, then reopens that
    ''' station's group and updates the complex. The Tag list is offset by one from the drop-list
    ''' index, e.g. selectedIndex 3 picks Tag(2).
    ''' </summary>
    Private Sub mDropList_SelectedIndexChanged(ByVal Tag As Object, ByVal selectedIndex As Integer) Handles mDropList.SelectedIndexChanged
        If mActiveComplex IsNot Nothing Then AddToSelectedStation(Tag(selectedIndex - 1), 1)
    End Sub

    ''' <summary>
    ''' Builds count modules of the macro into the station selected in the active complex, reopens
    ''' that station's group and updates the complex.
    ''' </summary>
    Private Sub AddToSelectedStation(macro As String, count As Integer)
        Dim station As xml_node = module_complex.GetPlayerStations(mActiveComplex)(mActiveComplex("selected_station"))

        module_Station.StationAddConnection(station, macro, -1, True, True, True, count)
        mComplexList.OpenStationGroup(station)

        mActiveComplex.Update(Nothing)
    End Sub

#End Region

    ''' <summary>
    ''' Drives the busy indicator. It always stops any running animation task first, then either
    ''' starts a spinning task (Processing), starts a blinking result task (Result), draws one
    ''' static frame (Wait) or clears the panel (None).
    ''' </summary>
    Private Sub Animator(ByVal proccess As ui_draw.AnimatorProcess, Optional ByVal result As main.OperationStatus = main.OperationStatus.Undefined)
        SetCursor(proccess)

        Select Case proccess
            Case ui_draw.AnimatorProcess.Processing
                'animation
                AnimatorTaskStop()
                mAnimatorIcon = ui_draw.uiSTYLES_STATE_ICON.NONE
                mAnimatorAngle = 0
                mAnimatorProccess = proccess
                tokenSource = New CancellationTokenSource
                token = tokenSource.Token
                ' The worker runs on the thread pool and reaches the panel only through
                ' Panel_Animation_Paint, which moves each draw to the UI thread.
                mAnimatorTask = Task.Run(Sub()
                                             AnimatiorProcessing()
                                         End Sub, token)

            Case ui_draw.AnimatorProcess.Result
                'check state
                AnimatorTaskStop()
                ' Success, error and any other status each map to one icon; the icon is then
                ' passed by value to AnimatorResult, which makes it blink.
                Select Case result
                    Case main.OperationStatus.Successfully
                        mAnimatorIcon = ui_draw.uiSTYLES_STATE_ICON.Produced
                    Case main.OperationStatus.HasError
                        mAnimatorIcon = ui_draw.uiSTYLES_STATE_ICON.NoManager
                    Case Else
                        mAnimatorIcon = ui_draw.uiSTYLES_STATE_ICON.Info
                End Select
                mAnimatorProccess = proccess
                tokenSource = New CancellationTokenSource
                token = tokenSource.Token
                mAnimatorTask = Task.Run(Sub()
                                             AnimatorResult(mAnimatorIcon)
                                         End Sub, token)

            Case ui_draw.AnimatorProcess.Wait
                AnimatorTaskStop()
                mAnimatorIcon = ui_draw.uiSTYLES_STATE_ICON.Proccessing
                mAnimatorProccess = proccess
                Panel_Animation_Paint(Nothing, Nothing)
                ' Shows the translated wait text; the last argument True turns the operation info
                ' on, and the None branch turns it off.
                SetOperationInfo(module_translate.Languages.GetText("{1001,7203}"), "", True)

            Case ui_draw.AnimatorProcess.None
                AnimatorTaskStop()
                mAnimatorIcon = ui_draw.uiSTYLES_STATE_ICON.NONE
                mAnimatorAngle = 0
                mAnimatorProccess = ui_draw.AnimatorProcess.None
                SetOperationInfo(Nothing, Nothing, False)
                Panel_Animation_Paint(Nothing, Nothing)

        End Select
    End Sub

    ''' <summary>
    ''' Cancelling makes the worker throw on its next token check; Wait then rethrows that as an
    ''' exception, which is swallowed, so the caller only continues once the old task has ended.
    ''' </summary>
    Private Sub AnimatorTaskStop()
        If tokenSource IsNot Nothing Then
            tokenSource.Cancel()
            Try
                mAnimatorTask.Wait()
            Catch ex As Exception
            Finally
                mAnimatorTask.Dispose()
                mAnimatorTask = Nothing
                tokenSource = Nothing
            End Try
        End If
    End Sub

    Private Sub AnimatiorProcessing()
        Do
            ' The token is checked once per frame, so stopping takes at most about one 100 ms
            ' sleep.
            If token.IsCancellationRequested Then
                token.ThrowIfCancellationRequested()
            End If

            Panel_Animation_Paint(Nothing, Nothing)

            ' Twelve 30-degree steps make a full turn, e.g. 330 + 30 = 360 resets to 0, giving one
            ' turn every 1.2 seconds.
            mAnimatorAngle += 30
            If mAnimatorAngle = 360 Then
                mAnimatorAngle = 0
            End If

            Thread.Sleep(100)
        Loop
    End Sub

    ''' <summary>
    ''' Blinks the result icon: ten 500 ms steps alternate between the icon and nothing, so it shows
    ''' five times over about five seconds, then it clears the icon and the operation info.
    ''' </summary>
    Private Sub AnimatorResult(ByVal resultSign As ui_draw.uiSTYLES_STATE_ICON)
        ' A NONE icon has nothing to blink, so the method returns at once and leaves the operation
        ' info as it is.
        If resultSign = ui_draw.uiSTYLES_STATE_ICON.NONE Then Return

        Dim panelOn As Boolean = True

        ' Even steps draw the icon and odd steps blank it, because panelOn starts True and flips
        ' after every frame.
        For i As Integer = 0 To 9
            If token.IsCancellationRequested Then
                token.ThrowIfCancellationRequested()
            End If

            If panelOn Then
                mAnimatorIcon = resultSign
            Else
                mAnimatorIcon = ui_draw.uiSTYLES_STATE_ICON.NONE
            End If
            Panel_Animation_Paint(Nothing, Nothing)
            panelOn = Not panelOn

            Thread.Sleep(500)
        Next

        mAnimatorIcon = ui_draw.uiSTYLES_STATE_ICON.NONE
        Panel_Animation_Paint(Nothing, Nothing)

        ' Queued like the frames, so a stop waiting for this task on the UI thread cannot block it.
        BeginInvoke(New Action(Sub() SetOperationInfo(Nothing, Nothing, False)))
    End Sub

    Private Sub Panel_Animation_Paint(sender As Object, e As PaintEventArgs) Handles Panel_Animation.Paint

        ' Called from worker tasks; BeginInvoke queues the paint on the UI thread without blocking
        ' the worker, so the frame rate follows the sleeps.
        If InvokeRequired Then
            BeginInvoke(New AnimatorDelegate(AddressOf Panel_Animation_Paint), New Object() {Nothing, Nothing})
            Return
        End If

        'Create the BufferedGraphics instance.
        Dim myBuffer As BufferedGraphics
        Dim g As Graphics
        Dim panelGraphics As Graphics = Nothing
        ' If the buffer cannot be allocated for the panel, the frame is skipped without drawing.
        Try
            panelGraphics = Panel_Animation.CreateGraphics()
            myBuffer = BufferedGraphicsManager.Current.Allocate(panelGraphics,
                                                                           Panel_Animation.DisplayRectangle)
            g = myBuffer.Graphics
        Catch ex As Exception
            If panelGraphics IsNot Nothing Then panelGraphics.Dispose()
            Return
        End Try
        g.Clear(Panel_Animation.BackColor)

        ' With None only the background is drawn, which is how Animator's None branch clears the
        ' indicator.
        If mAnimatorProccess <> ui_draw.AnimatorProcess.None Then
            ' Centres a 16 by 16 icon, e.g. a 40 by 24 panel gives a top-left corner at 12, 4.
            Dim mRect As Rectangle = ui_draw.uiGetRectangle((Panel_Animation.Width - 16) / 2, (Panel_Animation.Height - 16) / 2, 16, 16)
            ui_draw.uiDraw_UpdateButton(g, mRect, mAnimatorAngle, Panel_Animation.BackColor, Panel_Animation.ForeColor, False, mAnimatorIcon)
        End If

        ' The frame is first drawn off-screen and then copied in one step, so the panel is not
        ' seen half-cleared.
        myBuffer.Render(panelGraphics)

        g.Dispose()
        myBuffer.Dispose()
        panelGraphics.Dispose()
    End Sub

    Private Sub AnimatorTokenCancel()
        Try
            token.ThrowIfCancellationRequested()
        Catch ex As Exception
        End Try
    End Sub

#Region "generated by editor"

    Friend WithEvents tabMapDefaults As System.Windows.Forms.TabPage
    Friend WithEvents Panel_MapDefaults As System.Windows.Forms.Panel
    Friend WithEvents Scroll_MapDefaults As X4Builder.myVScrollBar
    Private WithEvents mMapDefaultsList As page_MapDefaults
    Friend WithEvents Panel_Animation As System.Windows.Forms.Panel

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Standard designer pattern: components is disposed only when disposing managed resources,
        ' and the base Dispose always runs through the Finally block.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

#End Region

End Class
