Partial Friend Class GameImporter_Ships

    ''' <summary>
    ''' Stations keyed by id. The money log reader sums money only for ids found here, and
    ''' CalculateStationWithBuildmodules_By_Cargo_Log walks every entry.
    ''' </summary>
    Private mStationWithBuildmodules As Collection

    Public Delegate Sub StatusUpdatedEventHandler(ByVal value As String)

    ''' <summary>
    ''' Walks the log elements of the money log. Each entry carries a running money value, so the
    ''' step to the station's previous value is added to transfer for "transfer" entries and to
    ''' trade for every other type, and always to total. For example, a previous value of 1000 and a
    ''' new trade entry with 1500 inside the window add 500 to trade and to total.
    ''' </summary>
    Private Function Read_Economylog_Money_NonCondensed(ByVal reader As Xml.XmlTextReader, ByVal gameTime As Double) As OperationStatus

        Dim timediff As Double
        Dim _attrType As String
        Dim _attrOwnerId As String
        Dim _time As Double
        Dim _value As Long
        Dim _station As xml_node
        Dim _economy As xml_node
        Dim logValue As Long
        Dim earlierTimetoCheck As Double

        ' Only entries at or after this time are summed. For example, gameTime 10000 gives 6400.
        timediff = gameTime - 3600 '1 Stunde vor Spielstart
        'Lesedurchlauf

        Try
            With reader
                Dim validTime As Boolean
                .Read() 'erster Eintrag
                Do
                    If .IsStartElement AndAlso .Name = "log" Then

                        _attrType = .GetAttribute("type")
                        _attrOwnerId = Helper_Get_ID(.GetAttribute("owner"))

                        ' An entry without a type or owner is skipped. Jumping to ende still
                        ' advances the reader.
                        If _attrType Is Nothing Or _attrOwnerId Is Nothing Then
                            GoTo ende
                        End If
                        'Kein Interesse an Einträgen, die uns nicht interessieren
                        If Not Me.mStationWithBuildmodules.Contains(_attrOwnerId) Then
                            GoTo ende
                        End If

                        _station = CType(mStationWithBuildmodules.Item(_attrOwnerId), xml_node)
                        ' Only stations owned by "player" collect money figures.
                        If Not _station("owner") = "player" Then GoTo ende
                        ' The economylog and money nodes are created lazily on the first entry for
                        ' a station, so later entries find them in place.
                        If _station("economylog") Is Nothing Then
                            _station.Nodes.Add(New xml_node("economylog"))
                        End If
                        If _station("economylog.money") Is Nothing Then
                            _economy = New xml_node("money")
                            _economy("trade") = 0
                            _economy("transfer") = 0
                            _economy("total") = 0
                            ' -1 means there is no earlier reading yet. The first entry only sets
                            ' the baseline and adds nothing.
                            _economy("value") = -1
                            _station("economylog").Nodes.Add(_economy)
                        End If
                        _economy = CType(_station("economylog.money"), xml_node)
                        ' The t2/v2 pair is used first. If either reads as zero, the reader falls
                        ' back to time/v.
                        _time = Val(.GetAttribute("t2"))
                        _value = CLng(Val(.GetAttribute("v2")))
                        If _time = 0 Or _value = 0 Then
                            _time = Val(.GetAttribute("time"))
                            _value = CLng(Val(.GetAttribute("v")))
                        End If
                        earlierTimetoCheck = _time
                        If earlierTimetoCheck >= timediff Then
                            validTime = True
                        Else

                            validTime = False
                        End If

                        ' Any type other than "transfer" is counted as trade.
                        If _attrType = "transfer" Then
                            If validTime And Not _economy("value") = -1 Then
                                logValue = _value - _economy("value")
                                _economy("transfer") += logValue
                                _economy("total") += logValue
                            End If
                        Else
                            If validTime And Not _economy("value") = -1 Then
                                logValue = _value - _economy("value")
                                _economy("trade") += logValue
                                _economy("total") += logValue
                            End If
                        End If
                        ' The baseline is updated even for entries before the window. The first
                        ' entry inside the window is therefore measured against the last earlier
                        ' entry, not against zero.
                        _economy("value") = _value
                    End If
' Every skip lands here so the reader always moves on. Without this, the loop would read the same
' element again, and it only ends once the reader's current node is named "entries".
ende:
                    .Read()
                Loop Until .Name = "entries"
            End With
        Catch ex As Exception
            ' Any exception ends reading. Sums already added stay on the stations.
            Return OperationStatus.HasError
        End Try
        Return OperationStatus.Successfully
    End Function

    ''' <summary>
    ''' Returns the per-ware log under economylog.cargo, keyed by ware id. If none exists, one is
    ''' created with zero counters and value -1 as the no-baseline marker. economylog.cargo must
    ''' already exist on the station.
    ''' </summary>
    Private Function GetStationEconomyLogWare(ByVal station As xml_node, ByVal wareId As String) As xml_node
        Dim _ware As xml_node
        If Not station("economylog.cargo").Nodes.Contains(wareId) Then
            _ware = New xml_node("log")
            _ware("ware") = wareId
            _ware("production") = 0
            _ware("trade") = 0
            _ware("construction") = 0
            _ware("total") = 0
            _ware("amount") = 0
            _ware("value") = -1
            station("economylog.cargo").Nodes.Add(_ware, wareId)
        End If
        Return station("economylog.cargo").Nodes(wareId)
    End Function

    ''' <summary>
    ''' Hands every station in the collection to StationAddToBalanceEconomylog with True. It always
    ''' reports success.
    ''' </summary>
    Private Function CalculateStationWithBuildmodules_By_Cargo_Log() As OperationStatus

        For Each buildstorage As xml_node In mStationWithBuildmodules
            module_Station.StationAddToBalanceEconomylog(buildstorage, True)
        Next
        Return OperationStatus.Successfully
    End Function

    ''' <summary>
    ''' Copies planned data from the source universe into the target. The first pass copies virtual
    ''' module connections between stations with the same id. The second pass recreates planned
    ''' stations in virtual zones under the matching target sector. Returns copied connections plus
    ''' added zones.
    ''' </summary>
    Public Function TransferVirualModules(ByVal sourceGalaxy As xml_node, ByRef targetGalaxy As xml_node) As Integer

        If sourceGalaxy Is Nothing Or targetGalaxy Is Nothing Then Return 0
        Dim SourcePlayerStations As Collection = module_complex.GetPlayersStationInUniverse(sourceGalaxy, False, Nothing, "id")
        Dim targetPlayerStations As Collection = module_complex.GetPlayersStationInUniverse(targetGalaxy, False, Nothing, "id")
        ' Nothing is copied when either universe has no player stations.
        If SourcePlayerStations.Count = 0 Or targetPlayerStations.Count = 0 Then Return 0

        Dim moduleCount As Integer = 0
        Dim moduleInStationsCount As Long = 0

        For Each targetStation As xml_node In targetPlayerStations
            ' Only stations whose id exists in both universes are updated.
            If SourcePlayerStations.Contains(targetStation("id")) Then
                'Station gefunden
                Dim sourceStation = CType(SourcePlayerStations(CStr(targetStation("id"))), xml_node)
                If sourceStation("exclamations") IsNot Nothing Then
                    targetStation("exclamations") = sourceStation("exclamations")
                End If
                If module_Station.HasVirtualModules(sourceStation, Nothing) Then
                    'Virtuelle Verbindungen kopieren
                    If targetStation("connections") Is Nothing Then
                        targetStation.Nodes.Add(New xml_node("connections"))
                    End If
                    For Each connection As xml_node In sourceStation("connections").Nodes
                        ' Only connections flagged virtual are copied. Each clone is re-parented
                        ' to the target station's key, so it belongs to the new station and not
                        ' the source.
                        If connection("virtual") = 1 Then
                            Dim cl As xml_node = connection.Clone(True, True)
                            cl("parent") = targetStation("key")
                            targetStation("connections").Nodes.add(cl)
                            moduleInStationsCount += 1
                        End If
                    Next
                    ' The station's figures are recalculated after the new modules are added.
                    Call module_Station.SetStationCalculation(targetStation)
                End If
            End If
        Next


        'Stationen sind gelesen, die geplanten Stationen haben auch Zonen, also sehen wir uns die Pfade an
        Dim connectionVirtualCount As Integer = 0
        Dim zoneCount As Integer = 0
        ' Source stations attached as "virtual" to a parent node stand for planned stations. Only
        ' those whose parent is a virtualzone are carried over.
        For Each SourcePlayerstation As xml_node In SourcePlayerStations
            'Virtual Connections (ohne Inhalt) Filter
            If SourcePlayerstation("connection") = "virtual" AndAlso TypeOf SourcePlayerstation("parent") Is xml_node Then
                connectionVirtualCount += 1
                Dim parentZone As xml_node = CType(SourcePlayerstation("parent"), xml_node)
                If Not parentZone("class") = "virtualzone" Then Continue For
                'Sektor suchen
                Dim sec As String = CStr(parentZone("parent")("name"))
                Dim clstr As String = CStr(parentZone("parent")("parent")("name"))

                'Sektor in ziel suchen
                Dim targetCluster As xml_node = module_map.GetClusterByName(targetGalaxy, clstr)
                If targetCluster Is Nothing Then Continue For
                If targetCluster("connections.sectors") Is Nothing Then Continue For
                For Each targetSector As xml_node In targetCluster("connections.sectors").Nodes
                    ' The first target sector whose lowercased name equals the source sector name
                    ' receives the zone. Exit For stops after that one.
                    If targetSector("name").ToString.ToLower = sec Then
                        ' The zone is cloned and its station list cleared. It then holds only this
                        ' planned station, and the source universe is left untouched.
                        parentZone = parentZone.Clone(True, True)
                        parentZone("connections.stations").Nodes.Clear()

                        Dim sta As xml_node = SourcePlayerstation.Clone(True, True)
                        sta("parent") = parentZone
                        parentZone("connections.stations").Nodes.Add(sta)
                        ' The cloned zone is re-parented to the target sector. Missing connections
                        ' and zones containers are created first.
                        parentZone("parent") = targetSector
                        If targetSector("connections") Is Nothing Then
                            targetSector.Nodes.Add(New xml_node("connections"))
                        End If
                        If targetSector("connections.zones") Is Nothing Then
                            targetSector("connections").Nodes.Add(New xml_node("zones"))
                        End If
                        ' Zones are keyed by their name within the sector.
                        targetSector("connections.zones").Nodes.Add(parentZone, parentZone("name"))
                        zoneCount += 1
                        Exit For
                    End If
                Next
            End If
        Next
        ' For example, three copied virtual connections and one added zone return 4.
        Return moduleInStationsCount + zoneCount
    End Function
End Class
