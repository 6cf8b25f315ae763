' Handles several main-form jobs: it loads a saved ship configuration into the ship properties
' page, reacts to the ship comparison list, builds the mapdefaults and XML viewer tab pages at
' runtime, adds a station chosen from the drop list to the active complex, and runs a small status
' animator. The animator keeps its state in shared fields: the mode, the angle, the icon, the
' token source and token, and the task. Every mode change first calls AnimatorTaskStop, and only
' then starts a new background task. That task repeatedly calls Panel_Animation_Paint, which moves
' each frame onto the UI thread before drawing it.
Imports System.ComponentModel
Imports System.Xml.Schema
Imports System.Threading.Thread
Imports System.Runtime.InteropServices
Imports System.Drawing.Text
Imports System.Buffer
Imports System.Drawing.Imaging
Imports Threading = System.Threading
Imports PRM = X4Builder.module_PARAMETER

Partial Public Class Form_Main
    Inherits System.Windows.Forms.Form

#Region "definitions"
    ''' <summary>
    ''' addMapDefaults and addXMLViewer reset mCode to empty. mCodeActive has no declared type, so
    ''' it holds an Object and is read through CBool. When it is true, neither tab page is built.
    ''' </summary>
    Dim mCode As String = ""
    Dim mCodeActive = False
    Private taskOperationBlocked As Boolean = False
    ''' <summary>
    ''' Panel_Animation_Paint draws the icon only while this mode is not None.
    ''' </summary>
    Private mAnimatorProccess As ui_draw.AnimatorProcess = ui_draw.AnimatorProcess.None
    ''' <summary>
    ''' Rotation in degrees for the spinning frame. It steps by 30 and wraps at 360, so it only ever
    ''' holds 0 to 330.
    ''' </summary>
    Private mAnimatorAngle As Integer = 0
    ' recieves dropListBox selection for building 
    ' window has to be opend in selected sub section page of selected complex

#End Region

#Region "ships"
    ''' <summary>
    ''' Finds the base ship in Ships by the item's macro and selects it in the list. It then
    ''' rewrites that ship's connections, modification and shields from the saved item before
    ''' handing it to RestoreShip. A null item, or one whose class lacks "ship_", is ignored.
    ''' </summary>
    Private Sub SetShipProperties(ByVal item As xml_node)
        Dim key As String
        Dim shipWare As xml_node
        Dim shipProp As xml_node
        ' do nothing if called by upper tree level
        If Not item Is Nothing AndAlso TypeOf item Is xml_node Then
            ' The class attribute is tested for Nothing first, and AndAlso stops Contains from
            ' being called on a null value.
            If CBool(item("class") IsNot Nothing AndAlso item("class").Contains("ship_")) Then
                shipWare = Ships(item("macro"))
                mShipList.SetSelection(shipWare)
                mShipProperties.Ship = shipWare
                shipProp = mShipProperties.Ship
                ' Equipment is replaced only when both the item and the base ship have a
                ' connections node. Otherwise only the tab selection below runs.
                If (Not item("connections") Is Nothing) AndAlso (Not shipProp("connections") Is Nothing) Then
                    ' remove connection elements
                    For Each node As xml_node In shipProp("connections").Nodes
                        node.Nodes.Clear()
                        node("virtual") = 1
                    Next
                    For Each conn As xml_node In item("connections").Nodes
                        key = conn("connection")
                        If Not key Is Nothing Then
                            ' The slot is found by the item's connection name and refilled with a
                            ' single macro node whose ref is the item's macro.
                            With CType(shipProp("connections").Nodes(key), xml_node)
                                .Nodes.Clear()
                                .Item("virtual") = 1
                                Dim macro As New xml_node("macro")
                                macro("ref") = conn("macro")
                                .Nodes.Add(macro)
                            End With
                        End If
                    Next
                    ' connections.thruster.macro
                    key = item("connections.thruster.macro")
                    ' The thruster is stored as one attribute rather than as a connection. It is
                    ' therefore written into every slot whose tags contain "thruster".
                    If Not key Is Nothing Then
                        For Each node As xml_node In shipProp("connections").Nodes
                            If CBool(node("tags").Contains("thruster")) Then
                                node.Nodes.Clear()
                                node("virtual") = 1
                                Dim containerNode As New xml_node("macro")
                                containerNode("ref") = key
                                node.Nodes.Add(containerNode)
                            End If
                        Next
                    End If
                    ' remove modification nodes
                    shipProp.RemoveSubNodes({"modification", "shields"})
                    ' These run after RemoveSubNodes, so the item's modification and shields take
                    ' the place of the base ship's instead of sitting beside them.
                    If Not item("modification") Is Nothing Then shipProp.Nodes.Add(item("modification").Clone)
                    If Not item("shields") Is Nothing Then shipProp.Nodes.Add(item("shields").Clone)
                    ' restore connections attributes / but not name / xml viewer elements
                    Dim params = GetShipNameParams(item, True)
                    ' Only entries 0 (name) and 2 (name colour) of the returned array are used
                    ' here.
                    shipProp("connections.name") = params(0)
                    shipProp("connections.nameColor") = params(2)
                    shipProp("connections.code") = item("code")
                    mShipProperties.RestoreShip(shipProp)
                End If
                ' The ships tab is selected for any ship item, even when the connections were left
                ' unchanged.
                TabShipProps.SelectedIndex = 0
                Tab_Groups.SelectTab("tabShips")
            End If
        End If
    End Sub

    ''' <summary>
    ''' The list selection follows the clicked ship, and the properties page restores a Clone of it
    ''' rather than the list's own node.
    ''' </summary>
    Private Sub mShipComparison_ItemClicked(item As Object) Handles mShipComparison.ItemClicked
        If TypeOf item Is xml_node Then
            mShipList.SetSelection(item)
            mShipProperties.RestoreShip(item.clone)
            TabShipProps.SelectedIndex = 0
        End If
    End Sub
    ''' <summary>
    ''' Any button on a comparison entry removes the ship from both the comparison view and the
    ''' properties page. Neither buttonId nor the mouse button is checked.
    ''' </summary>
    Private Sub mShipComparison_ButtonClicked(buttonId As String, item As Object, button As MouseButtons) Handles mShipComparison.ButtonClicked
        If TypeOf item Is xml_node Then
            mShipComparison.RemoveShip(item)
            mShipProperties.RemoveComparisonShip(item)
        End If
    End Sub
#End Region

#Region "Mapdefaults"
    ''' <summary>
    ''' The content panel and its scrollbar are handed to page_MapDefaults, which takes over drawing
    ''' and scrolling. The tab is appended after the existing pages.
    ''' </summary>
    Private Sub addMapDefaults()
        mCode = ""
        If Not CBool(mCodeActive) Then
            Dim padd As New Padding With {.All = 10}
            Dim tabPage As New TabPage With {.Name = "tabMapDefaults", .Text = "mapdefaults.xml", .Padding = padd}
            Dim panelScrollContainer As New Panel With {.Name = "Panel_MapDefaults_Container", .BorderStyle = BorderStyle.Fixed3D, .Dock = DockStyle.Fill}
            Dim vscroll As New myVScrollBar With {.Name = "Scroll_MapDefaults", .Dock = DockStyle.Right}
            Dim padp As New Padding With {.Left = 5}
            Dim panel As New Panel With {.Name = "Panel_MapDefaults", .BackColor = Color.White, .Padding = padp, .Dock = DockStyle.Fill}
            ' The Fill panel is added before the scrollbar. WinForms docks later-added controls
            ' first, so the scrollbar claims the right edge and the panel gets the remaining
            ' space.
            panelScrollContainer.Controls.Add(panel)
            panelScrollContainer.Controls.Add(vscroll)
            tabPage.Controls.Add(panelScrollContainer)
            Tab_Groups.TabPages.Add(tabPage)
            mMapDefaultsList = New page_MapDefaults(panel, vscroll)
        End If
    End Sub
    ''' <summary>
    ''' sender is late-bound. If it has no Scroll member, the exception is caught and the active
    ''' scroll is cleared instead.
    ''' </summary>
    Private Sub mMapDefaultsList_GetFocus(sender As Object) Handles mMapDefaultsList.GotFocus
        Try
            mActiveScroll = sender.Scroll
        Catch ex As Exception
            mActiveScroll = Nothing
        End Try
    End Sub
#End Region

#Region "xml viewer"
    Private Sub addXMLViewer()
        mCode = ""
        If Not CBool(mCodeActive) Then
            Dim padd As New Padding With {.All = 10}
            Dim tabPage As New TabPage With {.Name = "tabXMLViewer", .Text = "XML Viewer", .Padding = padd}

            Dim panelScrollContainer As New Panel With {.Name = "Panel_XMLViewer_Container", .BorderStyle = BorderStyle.Fixed3D, .Dock = DockStyle.Fill}
            Dim vScroll As New myVScrollBar With {.Name = "VScroll_XMLViewer", .Dock = DockStyle.Right}
            ' Unlike the mapdefaults page, the content panel has no padding. It also gets a bottom
            ' scrollbar for wide lines.
            Dim padp As New Padding
            Dim panel As New Panel With {.Name = "Panel_XMLViewer", .BackColor = Color.White, .Padding = padp, .Dock = DockStyle.Fill}
            Dim hScroll As New HScrollBar With {.Name = "HScroll_XMLViewer", .Dock = DockStyle.Bottom}

            panelScrollContainer.Controls.Add(panel)
            panelScrollContainer.Controls.Add(vScroll)
            panelScrollContainer.Controls.Add(hScroll)
            tabPage.Controls.Add(panelScrollContainer)
            Tab_Groups.TabPages.Add(tabPage)
            mXMLViewer = New page_XMLViewer(panel, vScroll, hScroll, Nothing)
        End If
    End Sub
    Private Sub mXMLViewer_GotFocus(sender As Object) Handles mXMLViewer.GotFocus
        Try
            ' Same late-bound lookup as in the mapdefaults handler: a failure leaves mActiveScroll
            ' as Nothing.
            mActiveScroll = sender.Scroll
        Catch ex As Exception
            mActiveScroll = Nothing
        End Try
    End Sub
#End Region

#Region "Drop List Selection for Station/Module Building"
    ''' <summary>
    ''' selectedIndex is one higher than the matching Tag entry, so index 1 picks Tag(0). The target
    ''' group is the player station keyed by the complex's "selected_station" value. The call does
    ''' nothing when no complex is active.
    ''' </summary>
    Private Sub mDropList_SelectedIndexChanged(ByVal Tag As Object, ByVal selectedIndex As Integer) Handles mDropList.SelectedIndexChanged
        If Not mActiveComplex Is Nothing Then
            ' search for selected sub section
            Dim selectedStationGroup As xml_node = module_complex.GetPlayerStations(mActiveComplex)(mActiveComplex("selected_station"))
            ' add selected station
            StationAddConnection(selectedStationGroup, Tag(selectedIndex - 1), -1, True, True, True, 1)
            ' update properties page 
            mComplexList.OpenStationGroup(selectedStationGroup)
            ' The group is reopened and the complex updated so the properties page shows the newly
            ' added station.
            mActiveComplex.Update(Nothing)
        End If
    End Sub
#End Region

#Region "Animator"
    ''' <summary>
    ''' SetCursor runs before the switch, for every mode. Result maps Successfully to Produced and
    ''' HasError to NoManager. Any other status, including the default Undefined, shows Info.
    ''' </summary>
    Private Sub Animator(ByVal proccess As AnimatorProcess, Optional ByVal result As OperationStatus = OperationStatus.Undefined)
        SetCursor(proccess)
        Select Case proccess
            Case AnimatorProcess.Processing
                AnimatorTaskStop()
                mAnimatorIcon = uiSTYLES_STATE_ICON.NONE
                mAnimatorAngle = 0
                mAnimatorProccess = proccess
                ' A new source is needed each time, because AnimatorTaskStop cancels the old one
                ' and clears it. The task loops read the shared token field to learn when to stop.
                tokenSource = New Threading.CancellationTokenSource
                token = tokenSource.Token
                mAnimatorTask = Task.Run(Sub()
                                             AnimatiorProcessing()
                                         End Sub, token)
            Case AnimatorProcess.Result
                AnimatorTaskStop()
                Select Case result
                    Case OperationStatus.Successfully
                        mAnimatorIcon = uiSTYLES_STATE_ICON.Produced
                    Case OperationStatus.HasError
                        mAnimatorIcon = uiSTYLES_STATE_ICON.NoManager
                    Case Else
                        mAnimatorIcon = uiSTYLES_STATE_ICON.Info
                End Select
                mAnimatorProccess = proccess
                tokenSource = New Threading.CancellationTokenSource
                token = tokenSource.Token
                mAnimatorTask = Task.Run(Sub()
                                             ' The lambda reads mAnimatorIcon, which was set above
                                             ' before the task started.
                                             AnimatorResult(mAnimatorIcon)
                                         End Sub, token)
            Case AnimatorProcess.Wait
                AnimatorTaskStop()
                mAnimatorIcon = uiSTYLES_STATE_ICON.Proccessing
                mAnimatorProccess = proccess
                ' Wait draws one static frame directly and starts no task, so nothing spins.
                Panel_Animation_Paint(Nothing, Nothing)
                SetOperationInfo(Languages.GetText("{1001,7203}"), "", True)
            Case AnimatorProcess.None
                AnimatorTaskStop()
                mAnimatorIcon = uiSTYLES_STATE_ICON.NONE
                mAnimatorAngle = 0
                mAnimatorProccess = AnimatorProcess.None
                SetOperationInfo(Nothing, Nothing, False)
                Panel_Animation_Paint(Nothing, Nothing)
        End Select
    End Sub
    ''' <summary>
    ''' Cancel makes the task loop throw OperationCanceledException. Wait then rethrows it wrapped,
    ''' and the empty catch swallows it. The task and source are released in Finally either way.
    ''' When tokenSource is Nothing, no task is running and nothing happens.
    ''' </summary>
    Private Sub AnimatorTaskStop()
        If Not tokenSource Is Nothing Then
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
    ''' <summary>
    ''' Draws one frame every 100 ms and advances 30 degrees each time, so a full turn takes 12
    ''' frames, about 1.2 s. The loop leaves only through the cancellation exception.
    ''' </summary>
    Private Sub AnimatiorProcessing()
        Do
            If token.IsCancellationRequested Then
                token.ThrowIfCancellationRequested()
            End If
            Panel_Animation_Paint(Nothing, Nothing)
            mAnimatorAngle += 30
            ' The equality test is enough because 30 divides 360 and the angle starts at 0.
            If mAnimatorAngle = 360 Then mAnimatorAngle = 0
            Sleep(100)
        Loop
    End Sub
    Private Sub AnimatorResult(ByVal resultSign As uiSTYLES_STATE_ICON)
        If Not resultSign = uiSTYLES_STATE_ICON.NONE Then
            Dim p As Boolean = True
            ' Ten 500 ms steps that alternate between the icon and a blank frame. That gives five
            ' blinks over about 5 s, after which the icon and the status text are cleared.
            For i As Integer = 0 To 9
                If token.IsCancellationRequested Then
                    token.ThrowIfCancellationRequested()
                End If
                If p Then
                    mAnimatorIcon = resultSign
                Else
                    mAnimatorIcon = uiSTYLES_STATE_ICON.NONE
                End If
                Panel_Animation_Paint(Nothing, Nothing)
                p = Not p
                Sleep(500)
            Next
            mAnimatorIcon = uiSTYLES_STATE_ICON.NONE
            Panel_Animation_Paint(Nothing, Nothing)
            ' Queued like the frames, so a stop waiting for this task on the UI thread cannot block it.
            BeginInvoke(New Action(Sub() SetOperationInfo(Nothing, Nothing, False)))
        End If
    End Sub
    ''' <summary>
    ''' Runs on both the UI thread and the animator task. Calls from the task are marshalled back
    ''' through BeginInvoke, which queues the frame without blocking the task, so every drawing call
    ''' below runs on the UI thread.
    ''' </summary>
    Private Sub Panel_Animation_Paint(sender As Object, e As PaintEventArgs) Handles Panel_Animation.Paint
        ' On the UI thread the frame is drawn into a buffer sized to the panel's display rectangle
        ' and then rendered in one step, so the panel does not flicker. If creating the graphics
        ' or the buffer fails, the frame is skipped.
        If Not MyBase.InvokeRequired Then
            Dim mgcManager As BufferedGraphicsContext = BufferedGraphicsManager.Current
            Dim mgcBuffer As BufferedGraphics
            Dim gfxbuffer As System.Drawing.Graphics
            Dim gfxTarget As System.Drawing.Graphics = Nothing

            ' create buffer canvas and allocate graphics memory
            Try
                gfxTarget = Panel_Animation.CreateGraphics
                mgcBuffer = mgcManager.Allocate(gfxTarget, Panel_Animation.DisplayRectangle)
                gfxbuffer = mgcBuffer.Graphics
            Catch ex As Exception
                If Not gfxTarget Is Nothing Then gfxTarget.Dispose()
                Exit Sub
            End Try
            gfxbuffer.Clear(Panel_Animation.BackColor)
            If Not mAnimatorProccess = AnimatorProcess.None Then
                ' Centres the 16-pixel icon. For example, a 40 by 24 panel puts it at (12, 4).
                Dim r As Rectangle = uiGetRectangle((Panel_Animation.Width - 16) / 2, (Panel_Animation.Height - 16) / 2, 16, 16)
                uiDraw_UpdateButton(gfxbuffer, r, mAnimatorAngle, Panel_Animation.BackColor, Panel_Animation.ForeColor, False, mAnimatorIcon)
            End If
            mgcBuffer.Render(gfxTarget)
            gfxbuffer.Dispose()
            mgcBuffer.Dispose()
            gfxTarget.Dispose()
        Else
            ' Called from another thread, the method is re-queued on the UI thread with null
            ' arguments.
            BeginInvoke(New AnimatorDelegate(AddressOf Panel_Animation_Paint), New Object() {Nothing, Nothing})
        End If
    End Sub
    ''' <summary>
    ''' Any cancellation exception is caught at once, so the method always returns normally.
    ''' </summary>
    Private Sub AnimatorTokenCancel()
        Try
            token.ThrowIfCancellationRequested()
        Catch ex As Exception

        End Try
    End Sub

#End Region

    ''' <summary>
    ''' The base Dispose is in Finally, so it still runs if disposing the components container
    ''' throws.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
