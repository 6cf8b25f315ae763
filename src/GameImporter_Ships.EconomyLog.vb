' Two readers fold economy log entries into "economylog" nodes on stations found in
' mStationWithBuildmodules. Each one advances the XmlTextReader, handles only start elements named
' "log", and stops once the reader lands on an element named "entries".
' Read_Economylog_Tradeoffer_NonCondensed sums buy and sell offers per ware.
' Read_Economylog_Cargo_NonCondensed follows each ware's running value and credits the differences
' to production, trade or construction. Both return HasError on any exception, and any station
' updates already made stay in place.
Imports System.Math
Imports System.Xml




Partial Class GameImporter_Ships

    ''' <summary>
    ''' Gathers buyoffer and selloffer entries into one "log" node per ware under
    ''' economylog.&lt;type&gt;. Each node tracks the first and last time seen, an offer count and a
    ''' summed positive amount.
    ''' </summary>
    Private Function Read_Economylog_Tradeoffer_NonCondensed(reader As Xml.XmlTextReader) As OperationStatus
        Try
            With reader
                .Read()
                Do
                    If .IsStartElement Then
                        If .Name = "log" Then
                            Dim type = .GetAttribute("type")
                            If type = "buyoffer" Or type = "selloffer" Then
                                Dim stationid = .GetAttribute("owner")
                                ' Mid drops the first and last character, so a 7-character owner
                                ' "abcdefg" becomes "bcdef". Owners shorter than 5 characters are
                                ' ignored.
                                If stationid IsNot Nothing AndAlso stationid.Length >= 5 Then
                                    'remove faction prefix
                                    stationid = Mid(stationid, 2, stationid.Length - 2)
                                    'check if station has buildmodules
                                    If mStationWithBuildmodules.Contains(stationid) Then
                                        Dim station = DirectCast(mStationWithBuildmodules(stationid), xml_node)
                                        'check for economylog
                                        If station("economylog") Is Nothing Then
                                            station.Nodes.Add(New xml_node("economylog"))
                                        End If
                                        'check for economylog buyoffer/selloffer
                                        If station("economylog." & type) Is Nothing Then
                                            station("economylog").Nodes.Add(New xml_node(type))
                                        End If
                                        'get wareid and time
                                        Dim wareid = .GetAttribute("ware")
                                        ' Val reads the leading number and Fix truncates toward
                                        ' zero, so "12.7" gives 12.
                                        Dim time = CLng(Fix(Val(.GetAttribute("time"))))
                                        'get value change
                                        Dim change = CLng(Val(.GetAttribute("v")))
                                        ' Entries whose value is zero or negative add nothing, and
                                        ' they do not create a ware node.
                                        If change > 0 Then
                                            'get station econlog trade node
                                            'and update
                                            If Not station("economylog." & type).Nodes.Contains(wareid) Then
                                                'create new ware trade
                                                Dim wareTrade = New xml_node("log")
                                                wareTrade("ware") = wareid
                                                wareTrade("starttime") = time
                                                wareTrade("lasttime") = time
                                                wareTrade("offers") = 1
                                                wareTrade("amount") = change
                                                station("economylog." & type).Nodes.Add(wareTrade, wareid)
                                            Else
                                                'get item
                                                Dim wareTrade = DirectCast(station("economylog." & type).Nodes(wareid), xml_node)
                                                ' Several entries that share the latest time count
                                                ' as one offer. Example: start 100, last 200 and an
                                                ' entry at 50 raise offers, move starttime to 50 and
                                                ' leave lasttime at 200.
                                                If Not time = wareTrade("lasttime") Then wareTrade("offers") += 1
                                                If time < wareTrade("starttime") Then
                                                    wareTrade("starttime") = time
                                                Else
                                                    wareTrade("lasttime") = time
                                                End If
                                                ' The amount accumulates across all offers, so it
                                                ' totals everything since starttime.
                                                wareTrade("amount") += change
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' The loop test runs after this Read, so the walk ends as soon as the reader
                    ' reaches an "entries" element.
                    .Read()

                Loop Until .Name = "entries"
            End With
        Catch ex As Exception
            ' The exception is swallowed and reported only as a status.
            Return OperationStatus.HasError
        End Try

        Return OperationStatus.Successfully
    End Function

    ''' <summary>
    ''' Replays cargo entries per ware for wares returned by module_faction.GetPossibleBuildwares.
    ''' Each entry's value is compared with the value stored on the ware node, and the difference is
    ''' credited only for entries inside the recent time window.
    ''' </summary>
    Private Function Read_Economylog_Cargo_NonCondensed(reader As Xml.XmlTextReader, gameTime As Double) As OperationStatus
        ' The window starts 3600 before gameTime. With gameTime 10000, entries with time2 of 6400
        ' or later count as recent.
        Dim gameTime24 As Double = gameTime - 3600
        Dim wareIds As String()
        Try
            With reader
                .Read()
                Do
                    If .IsStartElement Then
                        If .Name = "log" Then
                            Dim type = .GetAttribute("type")
                            Dim stationid = Helper_Get_ID(.GetAttribute("owner"))
                            Dim wareid = .GetAttribute("ware")
                            ' Continue Do jumps straight to the Loop Until test and skips the Read
                            ' at the bottom. Every early exit must therefore call Read itself, or
                            ' the same element would be examined again.
                            If type Is Nothing Or stationid Is Nothing Or wareid Is Nothing Then
                                .Read()
                                Continue Do
                            End If
                            'check if station has buildmodules
                            If mStationWithBuildmodules.Contains(stationid) = False Then
                                .Read()
                                Continue Do
                            End If
                            Dim station = DirectCast(mStationWithBuildmodules(stationid), xml_node)
                            'check if a needed ware
                            wareIds = module_faction.GetPossibleBuildwares()
                            If wareIds.Contains(wareid) = False Then
                                .Read()
                                Continue Do
                            End If
                            'check if "economylog.cargo" was created
                            'create needed wares
                            If station("economylog") Is Nothing Then station.Nodes.Add(New xml_node("economylog"))
                            ' The first time through, both times start at 0 and
                            ' GetStationEconomyLogWare is called for every possible build ware.
                            ' Its result is discarded, so the call matters only for its effect on
                            ' the station.
                            If station("economylog.cargo") Is Nothing Then
                                station("economylog").Nodes.Add(New xml_node("cargo"))
                                station("economylog.cargo.starttime") = 0
                                station("economylog.cargo.lasttime") = 0
                                For Each buildWareId As String In wareIds
                                    GetStationEconomyLogWare(station, buildWareId)
                                Next
                            End If
                            'get "economylog.cargo" ware node
                            Dim time2 = Val(.GetAttribute("t2"))
                            Dim v2 = CLng(Val(.GetAttribute("v2")))
                            If time2 = 0 Or v2 = 0 Then
                                time2 = Val(.GetAttribute("time"))
                                v2 = CLng(Val(.GetAttribute("v")))
                            End If
                            ' The first nonzero time2 becomes starttime, and lasttime always
                            ' follows the latest entry read.
                            If station("economylog.cargo.starttime") = 0 Then
                                station("economylog.cargo.starttime") = time2
                            End If
                            station("economylog.cargo.lasttime") = time2
                            Dim is24 As Boolean
                            If time2 >= gameTime24 Then
                                is24 = True
                            Else
                                is24 = False
                            End If

                            'get ware node
                            Dim wareNode = GetStationEconomyLogWare(station, wareid)
                            'read ware value from entry
                            If type = "produce" OrElse type = "consume" Then
                                'update production
                                If is24 And Not wareNode("value") = -1 Then
                                    ' The change is the new value minus the stored one: stored 500
                                    ' and v2 620 add 120. A stored value of -1 skips the change,
                                    ' and the entry only seeds the value.
                                    Dim change As Long = v2 - wareNode("value")
                                    wareNode("production") += change
                                    wareNode("total") += change
                                End If
                            ElseIf type = "trade" OrElse type = "transfer" Then
                                'update trade and ware
                                If is24 And Not wareNode("value") = -1 Then
                                    ' Same difference as for production, but credited to trade.
                                    Dim change As Long = v2 - wareNode("value")
                                    wareNode("trade") += change
                                    wareNode("total") += change
                                End If
                            ElseIf type = "construction" Then
                                'update trade and ware
                                Dim change As Long = v2 - wareNode("value")
                                If Not wareNode("value") = -1 Then
                                    If is24 = True Then
                                        wareNode("construction") += change
                                        wareNode("total") += change
                                    End If
                                    wareNode("amount") += change
                                End If
                            Else
                                ' Other entry types keep the stored value, so the assignment after
                                ' this block leaves it unchanged.
                                v2 = wareNode("value")
                            End If
                            'update value
                            wareNode("value") = v2
                        End If
                    End If
                    ' This advances to the next node; the Loop Until test then checks it for
                    ' "entries".
                    .Read()
                Loop Until .Name = "entries"
            End With
        Catch ex As Exception
            ' Changes already written to stations before the failure are kept.
            Return OperationStatus.HasError
        End Try

        ' Success is returned only once an "entries" element ends the loop.
        Return OperationStatus.Successfully
    End Function



End Class
