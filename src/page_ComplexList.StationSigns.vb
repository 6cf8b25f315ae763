' Chooses and maintains the state icon shown on a station's sign in the complex list.
' GetStationSignState folds each production connection's state, the station's workforce, and its
' manager and shiptrader into one icon, taking the per-station exclamation triggers into account.
' DropListSelectChanged toggles or clears those triggers and drops the cached analyzer results so
' the sign is worked out again. It then repaints and raises ExclamationsUpdated. The tooltip
' handlers pass drawing to ui_draw.
Partial Public Class page_ComplexList
    Inherits ui_Page_Template



#Region "Drawing"
    ''' <summary>
    ''' Returns NONE for a null station. Later rules overwrite earlier ones. For an enabled station,
    ''' the manager checks win over every other state, and a disabled station always shows Unused.
    ''' </summary>
    Private Function GetStationSignState(station As xml_node) As ui_draw.uiSTYLES_STATE_ICON
        Dim result As ui_draw.uiSTYLES_STATE_ICON = ui_draw.uiSTYLES_STATE_ICON.NONE
        Dim deactivated As Boolean = False

        If station IsNot Nothing Then
            ' Producing, building and missing states only fill an empty result, and choosing item
            ' only replaces NONE or Produced. Waiting for resources and unknown states overwrite
            ' whatever came before, so the last such connection decides.
            For Each connection As xml_node In station("connections").Nodes
                Select Case connection("state")
                    Case Nothing
                        If result = ui_draw.uiSTYLES_STATE_ICON.NONE Then result = ui_draw.uiSTYLES_STATE_ICON.Produced
                    Case "producing"
                        If result = ui_draw.uiSTYLES_STATE_ICON.NONE Then result = ui_draw.uiSTYLES_STATE_ICON.Produced
                    Case "choosingitem"
                        If module_Station.GetExclamationTrigger(station, module_Station.exclamationParameter.ProdChoosingItem) Then
                            If result = ui_draw.uiSTYLES_STATE_ICON.NONE Or result = ui_draw.uiSTYLES_STATE_ICON.Produced Then result = ui_draw.uiSTYLES_STATE_ICON.NotWorking
                        End If
                    Case "waitingforresources"
                        If module_Station.GetExclamationTrigger(station, module_Station.exclamationParameter.ProdWaitingForResources) Then
                            result = ui_draw.uiSTYLES_STATE_ICON.WaitingForResources
                        End If
                    Case "building"
                        If result = ui_draw.uiSTYLES_STATE_ICON.NONE Then result = ui_draw.uiSTYLES_STATE_ICON.Produced
                    Case Else
                        result = ui_draw.uiSTYLES_STATE_ICON.Unused
                End Select

                ' A disabled connection marks the station as deactivated unless that connection is
                ' still being built.
                If (Not connection("enabled")) And (Not connection("state") = "building") Then deactivated = True

            Next

            If station("enabled") Then
                If result = ui_draw.uiSTYLES_STATE_ICON.NONE Or result = ui_draw.uiSTYLES_STATE_ICON.Produced Then
                    Dim workforces As xml_node = station("calculator.workforces")
                    Dim workexist As Object = station("workexist")
                    ' With workexist 5 and need 8, the result is ProductionExclamation. With
                    ' workexist 8 and need 8, the result stays or becomes Produced. With workexist
                    ' 0, only a positive need raises the exclamation, and a need of 0 leaves the
                    ' result unchanged.
                    Select Case workexist
                        Case 0
                            If workforces("need") > 0 Then result = ui_draw.uiSTYLES_STATE_ICON.ProductionExclamation
                        Case Else
                            If workexist < workforces("need") Then
                                result = ui_draw.uiSTYLES_STATE_ICON.ProductionExclamation
                            ElseIf result = ui_draw.uiSTYLES_STATE_ICON.NONE Then
                                result = ui_draw.uiSTYLES_STATE_ICON.Produced
                            End If
                    End Select

                    ' Deactivated connections downgrade only a NONE or Produced result, so a
                    ' workforce exclamation still shows.
                    If (result = ui_draw.uiSTYLES_STATE_ICON.NONE Or result = ui_draw.uiSTYLES_STATE_ICON.Produced) And deactivated Then
                        result = ui_draw.uiSTYLES_STATE_ICON.Unused
                    End If
                End If

                ' Only a station with a parent node is checked for a manager. A station that also
                ' has build modules needs a shiptrader too. Either gap gives NoManager over any
                ' production state.
                If TypeOf station("parent") Is xml_node Then
                    If module_Station.GetStationManager(station) Is Nothing Then result = ui_draw.uiSTYLES_STATE_ICON.NoManager
                    If module_Station.StationHasBuildmodules(station) And (module_Station.GetStationShiptrader(station) Is Nothing) Then result = ui_draw.uiSTYLES_STATE_ICON.NoManager
                Else
                    If result = ui_draw.uiSTYLES_STATE_ICON.NONE Then result = ui_draw.uiSTYLES_STATE_ICON.Produced
                End If

            Else
                result = ui_draw.uiSTYLES_STATE_ICON.Unused
            End If

        End If

        Return result
    End Function

    Protected Overrides Sub DropListSelectChanged(tag As Object, ByRef selectedIndex As Integer)

        If TypeOf tag Is xml_node Then
            If Not tag("class") = "station" Then Exit Sub

            ' Removing the cached analyzer exclamations and signState forces the sign state to be
            ' computed again on the next paint.
            If Not tag("analyzer.exclamations") Is Nothing Then
                tag("analyzer").RemoveSubNodes(New String() {"exclamations"})
            End If
            If Not tag("analyzer.signState") Is Nothing Then
                tag("analyzer").RemoveAttributes(New String() {"signState"})
            End If

            ' The index one past the last exclamation text clears all triggers at once. The
            ' repaint and the event happen only if there was an attribute to remove.
            If selectedIndex = module_Station.stationExclamationsText.Length Then
                If tag.Attributes.Contains("exclamations") Then
                    tag.Attributes.Remove("exclamations")
                    Painting()
                    RaiseEvent ExclamationsUpdated()
                End If
            Else
                ' Any other index flips just that one trigger.
                Dim value = module_Station.GetExclamationTrigger(tag, selectedIndex)
                module_Station.SetExclamationTrigger(tag, selectedIndex, Not value)
                Painting()
                RaiseEvent ExclamationsUpdated()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Both tooltip handlers leave the sign tooltip's popup sizing and drawing to ui_draw.
    ''' </summary>
    Private Sub StationToolTip_Popup(sender As Object, e As PopupEventArgs)
        ui_draw.SignToolTip_Popup(sender, e)
    End Sub

    Private Sub StationToolTip_Draw(sender As Object, e As DrawToolTipEventArgs)
        ui_draw.SignToolTip_Draw(sender, e)
    End Sub
#End Region

End Class
