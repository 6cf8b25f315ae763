' Keeps the loaded complexes and their templates, derives data for each complex on demand, and
' saves and loads complexes as indented XML, gzip-compressed by default and always for the complex
' extension. Derived data is cached on the complex node itself: the player station count under
' analyzer, the summed ware balance under calculator.balance with the time it was computed for,
' and the ship lists under analyzer. Adding a station or rebuilding the balance removes the cached
' count so that it is recounted. Saving writes node references as "class:name" keys, and loading
' registers each galaxy object under the same key so those attributes turn back into nodes; gate
' destinations that point forward are resolved after the whole file is read. Loading then
' refreshes cluster and sector data from the global galaxy, because the writer leaves those
' subnodes out, and the lookup and name-index functions iterate Complexes, which
' load_ComplexDefaults creates when it is missing.
Option Explicit On

Imports System.IO
Imports System.Xml

Module module_complex

    ' Constants
    Public Const ComplexFileExtension As String = "x4c"
    Public Const ComplexFileExtensionText As String = "X4 Builder - Complex file"

    ' Debug Compression
    Public Const DebugUseCompression As Boolean = False
    ''' <summary>
    ''' Reset to Nothing at the start of every NodeSave call and set only after a dialog-driven save
    ''' succeeds: the full path when getFullName is True, else the file name without its extension.
    ''' </summary>
    Public LastNodeSaveFileName As String = Nothing

    ' Templates
    Public Complexes As Collection
    ''' <summary>
    ''' Children of the single root of the embedded complex defaults, keyed by node name; refilled
    ''' from scratch by each load_ComplexDefaults call.
    ''' </summary>
    Public ComplexDefaults As Collection
    Public NPCDefaults As Collection

    Public Equipment As New xml_node("equipment")
    ''' <summary>
    ''' Loads the embedded complex and npc defaults, each keyed by node name. Returns False unless
    ''' each parse yields exactly one root. A repeated name makes Collection.Add throw.
    ''' </summary>
    Public Function load_ComplexDefaults() As Boolean
        If Complexes Is Nothing Then Complexes = New Collection
        If ComplexDefaults Is Nothing Then ComplexDefaults = New Collection
        ' Clearing first lets load_ComplexDefaults run more than once; the names from the earlier
        ' call would otherwise count as repeats.
        ComplexDefaults.Clear()

        Dim rule As New xml_rules("defaults")
        rule.Collector = {"modules.groups"}

        Dim result As Collection = module_xml.parse_xml_data(My.Resources.complex_defaults, rule, Nothing)
        ' When this parse fails, NPCDefaults is left as it was, since the return happens before it
        ' is touched.
        If result Is Nothing OrElse result.Count <> 1 Then Return False
        For Each node As xml_node In result(1).Nodes
            ComplexDefaults.Add(node, node.Name)
        Next node

        ' The skills shown for each crew post (GetPersonInfo), keyed by the post id.
        If NPCDefaults Is Nothing Then NPCDefaults = New Collection
        NPCDefaults.Clear()
        ' Parsed with plain rules, without the collector setting used for the complex defaults.
        result = module_xml.parse_xml_data(My.Resources.npc_defaults, New xml_rules("defaults"), Nothing)
        If result Is Nothing OrElse result.Count <> 1 Then Return False
        For Each node As xml_node In result(1).Nodes
            NPCDefaults.Add(node, node.Name)
        Next node
        Return True
    End Function


    ' *********** New generate a key as unique identifier for object's
    Public Function GetNewKey() As String
        ' A fresh GUID in its default hyphenated 36-character form; complexes, stations and
        ' station components all get their key here, including on each load, so keys are not
        ' stable across loads.
        Return System.Guid.NewGuid.ToString
    End Function



    ' ******* Get the Station Count of a Complex
    Public Function GetComplexAnalyzerPlayerStationsCount(ByVal complex As xml_node) As Integer
        If complex Is Nothing Then Return 0

        If complex("analyzer.playerStationsCount") Is Nothing Then
            ' The count lives on the analyzer subnode, so that node is created first when the
            ' complex has none yet.
            If complex("analyzer") Is Nothing Then complex.Nodes.Add(New xml_node("analyzer"))
            ' GetPlayerStations may call SetComplexUpdate, which removes this attribute, but that
            ' happens while the right side is evaluated, before the new count is stored, so the
            ' stored value survives.
            complex("analyzer.playerStationsCount") = GetPlayerStations(complex).Count
        End If
        Return CInt(complex("analyzer.playerStationsCount"))
    End Function

    ' *********** Clone a complex with a new key and name index
    Public Function ComplexClone(ByVal complex As xml_node) As xml_node
        If complex Is Nothing Then Return Nothing

        ' The copy receives its own key and name index below, so it can sit in Complexes next to
        ' the original.
        Dim newComplex As xml_node = complex.Clone(True, True)
        ' The stored name becomes the translated text, so the clone keeps the resolved name rather
        ' than whatever the original held.
        newComplex("name") = Languages.GetText(CStr(newComplex("name")))
        newComplex("key") = GetNewKey()
        ' Must follow the key change: ComplexGetNameIndex ignores complexes sharing the node's
        ' key, and with the original's key still in place the original's index would look free and
        ' could be reused.
        newComplex("nameindex") = ComplexGetNameIndex(newComplex)
        Return newComplex
    End Function

    ' *********** Get the first free name index for a complex name
    Public Function ComplexGetNameIndex(ByVal complex As xml_node) As Long
        Dim nameIndex As Long = 0
        Dim isFree As Boolean = False

        While Not isFree
            isFree = True
            nameIndex += 1
            For Each otherComplex As xml_node In Complexes
                ' A complex never blocks its own index because entries with the same key are
                ' skipped.
                If Not otherComplex("key") = complex("key") AndAlso Languages.GetText(CStr(otherComplex("name"))) = Languages.GetText(CStr(complex("name"))) AndAlso otherComplex("nameindex") = nameIndex Then
                    isFree = False
                End If
            Next
        End While
        Return nameIndex
    End Function

    ' *********** Get the complex name string
    Public Function GetComplexName(ByVal complex As xml_node, Optional ByVal withImportedFile As Boolean = True) As String

        If complex Is Nothing Then Return Nothing
        If complex("class") <> "complex" Then Return Nothing

        Dim complex_string As String
        complex_string = Languages.GetText(CStr(complex("name"))).Trim & " " & complex("nameindex")
        ' Computing the count here also fills the cached analyzer.playerStationsCount when it was
        ' missing.
        If withImportedFile Then complex_string &= Replace(Languages.GetText(" \({1001,4}: %1\)"), "%1", CStr(GetComplexAnalyzerPlayerStationsCount(complex)))
        If withImportedFile And complex("universe.file") IsNot Nothing Then
            ' FileInfo is used only to strip the directory, so just the file name is appended.
            Dim fInfo As New FileInfo(CStr(complex("universe.file")))
            complex_string &= " " & fInfo.Name
            fInfo = Nothing
        End If
        Return complex_string
    End Function

    ' ******* Add new Station to Complex
    Public Function ComplexAddNewStation(ByVal complex As xml_node) As xml_node
        If complex Is Nothing Then Return Nothing

        Dim newStation As xml_node = GetNewStation()
        If Not newStation Is Nothing Then

            ' The index is taken before the station joins the complex's own station list.
            Dim nameIndex As Long = StationGetNameIndex(complex, newStation)
            newStation("nameindex") = nameIndex

            ' Update Station
            Call StationUpdate(newStation, True, True, True)

            ' Add Station as Child of Complex
            newStation("parent") = complex("key")
            ' Stored under the station key, the same key GetPlayerStations uses, so later key
            ' lookups find it.
            complex("connections.stations").Nodes.add(newStation, newStation("key"))

            ' Select the new Station
            complex("selected_station") = newStation("key")

            ' remove the running analyzer Values and update Analyzer
            If complex("analyzer.playerStationsCount") IsNot Nothing Then complex("analyzer").Attributes.Remove("playerStationsCount")

            complex.Update(Nothing)
            Return newStation
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Attaches an existing station node; any name index it carried is replaced by one chosen
    ''' within this complex, and its parent becomes this complex's key. Returns Nothing when either
    ''' argument is Nothing.
    ''' </summary>
    Public Function ComplexAddStation(ByVal complex As xml_node, ByVal newStation As xml_node) As xml_node
        If complex Is Nothing Then Return Nothing

        If Not newStation Is Nothing Then

            Dim nameIndex As Long = StationGetNameIndex(complex, newStation)
            newStation("nameindex") = nameIndex
            ' Add Station as Child of Complex
            newStation("parent") = complex("key")
            complex("connections.stations").Nodes.add(newStation, newStation("key"))

            ' Select the new Station
            complex("selected_station") = newStation("key")

            ' remove the running analyzer Values and update Analyzer
            If complex("analyzer.playerStationsCount") IsNot Nothing Then complex("analyzer").Attributes.Remove("playerStationsCount")

            ' Update Station
            Call StationUpdate(newStation, True, True, True)

            complex.Update(Nothing)
            Return newStation

        End If
        Return Nothing
    End Function

    ' ******* Get all station Wares to show it in a report,....
    Public Function ComplexBalance(ByVal complex As xml_node, ByVal sort As ui_draw.uiSortMethods, Optional time As Single = 3600) As Collection
        If complex Is Nothing Then Return Nothing

        ' Update calculator.balance
        If complex("calculator.balance.time") Is Nothing OrElse complex("calculator.balance.time") <> time Then Call SetComplexUpdate(complex, time)

        Dim balance As Collection = CType(complex("calculator.balance").Nodes, Collection)

        SortBalance(balance, sort)

        Return balance
    End Function

    ' ******* Set Complex Update to calculate all needed Information e.g. Complex Balance,....
    Public Sub SetComplexUpdate(ByVal complex As xml_node, Optional time As Single = 3600)
        If complex Is Nothing Then Exit Sub

        ' Remove complex.analyzer.playerStationsCount
        If complex("analyzer.playerStationsCount") IsNot Nothing Then complex("analyzer").Attributes.Remove("playerStationsCount")

        ' Ensure complexgroup.calculator
        If complex("calculator") Is Nothing Then complex.Nodes.Add(New xml_node("calculator"))

        ' Ensure complex.calculator.balance
        If complex("calculator.balance") Is Nothing Then complex("calculator").Nodes.add(New xml_node("balance"))

        ' Stations are fetched first, because this can run a nested update of the balance.
        Dim playerStations As Collection = GetPlayerStations(complex)

        ' Stored before summing; ComplexBalance compares this value with its requested time to
        ' decide whether to call back here.
        complex("calculator.balance.time") = time

        ' Update complex.calculator.balance
        Dim balance As Collection = CType(complex("calculator.balance").Nodes, Collection)
        ' The previous totals are discarded, so each rebuild starts from zero.
        balance.Clear()
        For Each station As xml_node In playerStations
            ' Only nodes of class station contribute.
            If station("class") = "station" Then
                If station("enabled") <> False Then
                    Dim stationBalance As Collection = GetStationBalance(station, ui_draw.uiSortMethods.None, time, Nothing)
                    If stationBalance IsNot Nothing Then
                        ' A zero count is False, so stations with an empty balance add nothing.
                        If stationBalance.Count Then
                            For Each ware As xml_node In stationBalance
                                If Not balance.Contains(CStr(ware("id"))) Then
                                    ' The first station supplying a ware id contributes a clone of
                                    ' its ware node, keyed by that id; later stations are added
                                    ' onto that entry.
                                    balance.Add(ware.Clone(True, True), CStr(ware("id")))
                                Else
                                    ' Amount, debit, credit and price are all summed. Example:
                                    ' station A has a ware with amount 100 and price 50 and
                                    ' station B the same ware with amount 40 and price 20, giving
                                    ' amount 140 and price 70.
                                    balance(ware("id"))("amount") += ware("amount")
                                    balance(ware("id"))("debit") += ware("debit")
                                    balance(ware("id"))("credit") += ware("credit")
                                    balance(ware("id"))("price") += ware("price")
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    ' *************************************
    ' *************** Player Stations
    ' *************************************
    Public Function GetComplexByStationKey(key As String) As xml_node
        If key Is Nothing Then Return Nothing

        For Each complex As xml_node In Complexes
            If GetPlayerStations(complex).Contains(key) Then
                Return complex
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Matches the key against the complex itself, each player station, and each direct child of a
    ''' station's connections node, returning the owning complex; deeper descendants are not
    ''' searched.
    ''' </summary>
    Public Function GetComplexByItemKey(key As String) As xml_node
        If key Is Nothing Then Return Nothing

        For Each complex As xml_node In Complexes
            If complex("key") = key Then Return complex
            For Each station As xml_node In GetPlayerStations(complex)
                If station("key") = key Then Return complex
                For Each connection As xml_node In station("connections").Nodes
                    If connection("key") = key Then Return complex
                Next
            Next
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Same scan as GetComplexByStationKey, but it returns the station node itself, from the first
    ''' complex that has it.
    ''' </summary>
    Public Function ComplexGetStationByKey(key As String) As xml_node
        If key Is Nothing Then Return Nothing

        For Each complex As xml_node In Complexes
            For Each station As xml_node In GetPlayerStations(complex)
                If station("key") = key Then Return station
            Next
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Always returns a new Collection: empty for Nothing or non-complex nodes, otherwise the
    ''' player-owned stations found in the complex's universe followed by the stations under its own
    ''' connections.stations, all keyed by station key. A key present in both sources makes Add
    ''' throw.
    ''' </summary>
    Public Function GetPlayerStations(ByVal complex As xml_node) As Collection
        If complex Is Nothing OrElse complex("class") <> "complex" Then Return New Collection

        GetPlayerStations = New Collection

        ' Update Complex and Universe Player Stations
        Dim needComplexUpdate As Boolean = False

        ' Get Universe Stations.
        If complex("universe") IsNot Nothing Then GetPlayerStations = GetPlayersStationInUniverse(CType(complex("universe"), xml_node), needComplexUpdate, CStr(complex("key")))

        ' Get Complex Stations.
        For Each station As xml_node In complex("connections.stations").Nodes

            GetPlayerStations.Add(station, CStr(station("key")))
        Next

        ' Update complex.calculator.balance
        If needComplexUpdate Then SetComplexUpdate(complex)
    End Function
    ''' <summary>
    ''' Walks clusters, sectors, zones and stations, skipping any level whose connections node is
    ''' missing, and collects stations owned by player, keyed by the attribute named in keyArgument.
    ''' needComplexUpdate is only ever set to True here, never reset, so callers start it at False
    ''' themselves.
    ''' </summary>
    Public Function GetPlayersStationInUniverse(ByVal universe As xml_node, ByRef needComplexUpdate As Boolean, Optional ByVal complexKey As String = Nothing, Optional keyArgument As String = "key") As Collection
        GetPlayersStationInUniverse = New Collection

        If universe("connections.clusters") IsNot Nothing Then
            For Each cluster As xml_node In universe("connections.clusters").Nodes
                If cluster("connections.sectors") IsNot Nothing Then
                    For Each sector As xml_node In cluster("connections.sectors").Nodes
                        If sector("connections.zones") IsNot Nothing Then
                            For Each zone As xml_node In sector("connections.zones").Nodes
                                If zone("connections.stations") IsNot Nothing Then
                                    For Each station As xml_node In zone("connections.stations").Nodes
                                        If station("owner") = "player" Then
                                            If station("calculator") Is Nothing Then
                                                Call SetStationCalculation(station)
                                                needComplexUpdate = True
                                            End If
                                            ' Only stamped when a complex key is given; otherwise
                                            ' the station keeps any earlier value.
                                            If complexKey IsNot Nothing Then station("complex") = complexKey
                                            GetPlayersStationInUniverse.Add(station, CStr(station(keyArgument)))
                                        End If
                                    Next station
                                End If
                            Next zone
                        End If
                    Next sector
                End If
            Next cluster
        End If
    End Function


    ' *************************************
    ' ************** Analyzer Functions ***
    ' *************************************

    ' ********** Get complexanalyzer
    Public Function Analyzer_Complex_Ships(ByVal complex As xml_node, Optional ByVal update As Boolean = False) As xml_node
        If complex Is Nothing OrElse complex("class") <> "complex" Then Return Nothing

        If (complex("analyzer.fleets") Is Nothing) Or (complex("analyzer.unassigned") Is Nothing) Or (complex("analyzer.ships") Is Nothing) Or update Then

            ' Ensure complex.analyzer
            If complex("analyzer") Is Nothing Then complex.Nodes.Add(New xml_node("analyzer"))

            ' Ensure complex.analyzer.fleet, complex.analyzer.unassigned, complex.analyzer.ships
            If complex("analyzer.fleets") Is Nothing Then complex("analyzer").Nodes.Add(New xml_node("fleets"))
            If complex("analyzer.unassigned") Is Nothing Then complex("analyzer").Nodes.Add(New xml_node("unassigned"))
            If complex("analyzer.constructed") Is Nothing Then complex("analyzer").Nodes.Add(New xml_node("constructed"))
            If complex("analyzer.ships") Is Nothing Then complex("analyzer").Nodes.Add(New xml_node("ships"))
            ' Attributes and children are cleared so that a rebuild starts from empty lists;
            ' re-adding a ship id to ships would otherwise make Add throw.
            complex("analyzer.fleets").Attributes.Clear()
            complex("analyzer.unassigned").Attributes.Clear()
            complex("analyzer.constructed").Attributes.Clear()
            complex("analyzer.ships").Attributes.clear()
            complex("analyzer.fleets").Nodes.Clear()
            complex("analyzer.unassigned").Nodes.Clear()
            complex("analyzer.constructed").Nodes.Clear()
            complex("analyzer.ships").Nodes.clear()

            ' Ensure the Lasertower
            If complex("analyzer.lasertowers") Is Nothing Then complex("analyzer").Nodes.Add(New xml_node("lasertowers"))
            complex("analyzer.lasertowers").Attributes.clear()
            complex("analyzer.lasertowers").Nodes.Clear()
            ' Ensure to diplomacy ships
            If complex("analyzer.diplomacyships") Is Nothing Then complex("analyzer").Nodes.Add(New xml_node("diplomacyships"))
            complex("analyzer.diplomacyships").Attributes.clear()
            complex("analyzer.diplomacyships").Nodes.Clear()

            ' build player ships of complex 
            If complex("universe") IsNot Nothing Then

                Dim universe As xml_node = CType(complex("universe"), xml_node)

                ' Ensure universe.analyzer
                If universe("analyzer") Is Nothing Then universe.Nodes.Add(New xml_node("analyzer"))

                ' Ensure universe.analyzer.targets
                If universe("analyzer.targets") Is Nothing Then universe("analyzer").Nodes.Add(New xml_node("targets"))
                ' Cleared for the same reason: targets are keyed by id, and a second pass would
                ' repeat every id.
                universe("analyzer.targets").Nodes.Clear()

                ' The child collections of the analyzer subnodes are passed in, so the sorting
                ' below fills those nodes directly.
                Call SetComplexUniverse(universe, complex("analyzer.fleets").Nodes, complex("analyzer.unassigned").Nodes, complex("analyzer.constructed").Nodes, complex("analyzer.ships").Nodes, complex("analyzer.lasertowers").Nodes, complex("analyzer.diplomacyships").Nodes)

            End If
        End If
        Return CType(complex("analyzer"), xml_node)
    End Function
    ''' <summary>
    ''' Visits every cluster, sector and zone of the universe. It registers each of them, and every
    ''' station and build storage in a zone, as targets by id, and sorts the ships found at each of
    ''' those three levels.
    ''' </summary>
    Private Sub SetComplexUniverse(ByVal universe As xml_node, ByRef fleets As Collection, ByRef unassigned As Collection, ByRef constructed As Collection, ByRef playerShips As Collection, ByRef lasertowers As Collection, ByRef diplomacyships As Collection)
        Dim stopwatch As New Stopwatch
        stopwatch.Start()

        Dim targets As Collection = CType(universe("analyzer.targets").Nodes, Collection)

        If universe("connections.clusters") IsNot Nothing Then
            For Each cluster As xml_node In universe("connections.clusters").nodes
                Call AddUniverseTarget(cluster, targets)

                Call SetComplexShips(cluster, fleets, unassigned, constructed, playerShips, targets, lasertowers, diplomacyships)

                If cluster("connections.sectors") IsNot Nothing Then
                    For Each sector In cluster("connections.sectors").Nodes

                        Call AddUniverseTarget(sector, targets)

                        Call SetComplexShips(sector, fleets, unassigned, constructed, playerShips, targets, lasertowers, diplomacyships)
                        If sector("connections.zones") IsNot Nothing Then
                            For Each zone In sector("connections.zones").Nodes

                                Call AddUniverseTarget(zone, targets)

                                Call SetComplexShips(zone, fleets, unassigned, constructed, playerShips, targets, lasertowers, diplomacyships)
                                If zone("connections.stations") IsNot Nothing Then
                                    For Each station In zone("connections.stations").Nodes
                                        Call AddUniverseTarget(station, targets)
                                    Next
                                End If
                                If zone("connections.buildstorages") IsNot Nothing Then
                                    For Each storage In zone("connections.buildstorages").Nodes
                                        Call AddUniverseTarget(storage, targets)
                                    Next
                                End If
                            Next zone
                        End If
                    Next sector
                End If
            Next cluster
        End If

        stopwatch.Stop()
    End Sub
    ''' <summary>
    ''' Sorts the ships directly under parent, and wrecks are skipped after being registered as
    ''' targets. A player ship whose macro contains drone is skipped entirely. Otherwise a ship
    ''' under construction goes to constructed, a lasertower macro to lasertowers, and a ship
    ''' without a subordinate attribute to fleets when GetShipSubordinatedCount is nonzero, or to
    ''' unassigned when it is zero. Every non-drone player ship also goes into playerShips, keyed by
    ''' id.
    ''' </summary>
    Private Sub SetComplexShips(ByVal parent As xml_node, ByRef fleets As Collection, ByRef unassigned As Collection, ByRef constructed As Collection, ByRef playerShips As Collection, ByRef targets As Collection, ByRef lasertowers As Collection, ByRef diplomacyships As Collection)

        ' Get Player Ships in Complex
        ' ***************************

        ' Ships
        If parent("connections.ships") IsNot Nothing Then
            For Each ship In parent("connections.ships").Nodes

                Call AddUniverseTarget(ship, targets)

                If ship("state") <> "wreck" Then
                    ' Non-player ships with a diplomacyagent attribute go to diplomacyships; other
                    ' non-player ships are only registered as targets.
                    If ship("owner") = "player" Then
                        If Not ship("macro").Contains("drone") Then
                            ' Construction is tested first, so a lasertower still under
                            ' construction lands in constructed, not lasertowers.
                            If ship("state") = "construction" Then
                                constructed.Add(ship)
                            ElseIf ship("macro").Contains("lasertower") Then
                                lasertowers.Add(ship)
                            Else
                                ' Ships that have a subordinate attribute appear in neither fleets
                                ' nor unassigned, only in playerShips.
                                If ship("subordinate") Is Nothing Then
                                    If GetShipSubordinatedCount(ship) = 0 Then
                                        unassigned.Add(ship)
                                    Else
                                        fleets.Add(ship)
                                    End If
                                End If
                            End If
                            playerShips.Add(ship, ship("id"))
                        End If
                    ElseIf ship("diplomacyagent") IsNot Nothing Then
                        ' Add Player Ship to complex diplomacy ships
                        diplomacyships.Add(ship)
                    End If
                End If
            Next
        End If

        ' Player Ship Builds
        If parent("connections.builds") IsNot Nothing Then
            ' Player builds count as constructed but are not added to playerShips.
            For Each build As xml_node In parent("connections.builds").Nodes
                If build("macro") IsNot Nothing AndAlso build("owner") = "player" Then
                    constructed.Add(build)
                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' Components without an id are not registered; a repeated id makes Collection.Add throw.
    ''' </summary>
    Private Sub AddUniverseTarget(ByVal component As xml_node, ByVal targets As Collection)
        If component("id") IsNot Nothing Then
            targets.Add(component, CStr(component("id")))
        End If
    End Sub

    ' ******* Update of all Player Stations of a Complex
    Public Sub UpdatePlayerStations(ByVal complex As xml_node, Optional ByVal loadoutOnly As Boolean = False)
        If complex Is Nothing Then Return

        Dim processors As Integer = Environment.ProcessorCount

        Dim stopwatch As New Stopwatch
        stopwatch.Start()

        Dim taskList As New List(Of Task)

        Dim stations As Collection = GetPlayerStations(complex)

        Dim stationIdx As Integer = 0

        ' Seeds the list with one empty task per processor so that the loop below always has a
        ' slot to wait for. Example: with 4 processors and 10 stations, each of the 10 iterations
        ' waits for one of 4 tasks, removes it and starts a station task, so 4 remain at the end.
        For i As Integer = 1 To processors
            Dim t As New Task(Sub(params)
                              End Sub, {i})
            t.Start()
            taskList.Add(t)
        Next

        While stationIdx < stations.Count

            Dim station As xml_node
            Dim taskIdx As Integer

            ' Get first ready processor
            taskIdx = Task.WaitAny(taskList.ToArray)
            taskList(taskIdx).Dispose()
            taskList.Remove(taskList(taskIdx))
            ' Update prepare next Task
            stationIdx += 1
            station = CType(stations(stationIdx), xml_node)

            ' The station, the loadout flag and the slot index travel in the state array read as
            ' params.
            Dim t As New Task(
                    Sub(params)
                        ' Update this station.
                        Dim updateStation As xml_node = CType(params(0), xml_node)
                        Dim loadout As Boolean = CBool(params(1))
                        Dim myTaskIdx As Integer = CInt(params(2))
                        If loadout Then
                            Call GetStationLoadoutInfo(updateStation)
                        Else
                            Call StationUpdate(updateStation, True, True, False)
                        End If
                        If CStr(station("code")) Is Nothing Then
                            Dim debugkey As String = CStr(station("key"))
                        End If

                    End Sub, {station, loadoutOnly, taskIdx})
            t.Start()
            taskList.Add(t)
        End While
        ' Waits for the last batch so that no station task is still running when SetComplexUpdate
        ' reads the station balances.
        If taskList.Count > 0 Then Task.WaitAll(taskList.ToArray)
        For Each t As Task In taskList
            t.Dispose()
        Next
        taskList.Clear()
        Call SetComplexUpdate(complex)

        stopwatch.Stop()

        stations.Clear()
        stations = Nothing
        taskList = Nothing
    End Sub

    ' *************************************
    ' ************ Save/Load/New **********
    ' *************************************

    ' ************ Browse complex file for save file dialog
    Public Function ComplexBrowseSaveFile(ByVal fileName As String) As String

        Dim sfd As New System.Windows.Forms.SaveFileDialog
        Dim filter As String = "X4 Builder - Complex file (*.x4c)|*.x4c"

        ' Create and show the Save File Dialog.
        sfd.Filter = filter
        sfd.FilterIndex = 1
        sfd.DefaultExt = ComplexFileExtension
        sfd.RestoreDirectory = True
        sfd.InitialDirectory = GetSetting(Application.ProductName, "Settings", "LastSavePath", Nothing)
        sfd.FileName = Languages.GetText(fileName)

        If sfd.ShowDialog() = DialogResult.OK Then Return sfd.FileName

    End Function

    ' ************ Save Complex
    Public Function ComplexSave(ByVal complex As xml_node, ByVal complexFile As String, Optional useCompression As Boolean = True) As main.OperationStatus
        If complex Is Nothing Or complexFile Is Nothing Then Return main.OperationStatus.Undefined

        Dim fi As New FileInfo(complexFile)
        ' prepare temp-file
        Dim tempFileName As String = My.Computer.FileSystem.SpecialDirectories.Temp & "\" & Left(fi.Name, fi.Name.Length - 3) & "xml"

        ' Set before writing, so the saved file records its own path.
        complex("save_file") = fi.FullName

        ' The complex extension always means gzip; for other extensions the argument decides, and
        ' it defaults to True.
        If fi.Extension = "." & module_complex.ComplexFileExtension Then useCompression = True

        If ComplexWrite(complex, tempFileName) Then

            If System.IO.File.Exists(fi.FullName) Then
                Dim backupFile As String = fi.DirectoryName & "\backup_of_" & fi.Name
                If System.IO.File.Exists(backupFile) Then System.IO.File.Delete(backupFile)
                System.IO.File.Move(fi.FullName, backupFile)
                System.IO.File.Delete(fi.FullName)
            End If

            If useCompression Then
                ' ZIP_Compress writes Alpha.x4c beside the temporary Alpha.xml and returns that
                ' path; the temporary XML is then deleted and the compressed file renamed to the
                ' target.
                Dim compressedfullName = ZIP_Compress(New FileInfo(tempFileName))
                Dim compressedFile = New FileInfo(compressedfullName)

                System.IO.File.Delete(tempFileName)
                System.IO.File.Move(compressedFile.FullName, fi.FullName)

                complex("save_file") = fi.FullName

            Else
                System.IO.File.Move(tempFileName, fi.FullName)
            End If
            ' Remembered as the starting directory of the open and save dialogs and of NodeSave
            ' when it has no directory.
            SaveSetting(Application.ProductName, "Settings", "LastSavePath", fi.DirectoryName)

            Return main.OperationStatus.Successfully
        Else
            Return main.OperationStatus.HasError
        End If
    End Function
    ''' <summary>
    ''' Stamps the complex with the current application version, which ComplexLoad compares with
    ''' 1059, then writes a UTF-8 document whose root element is always complex, whatever the node's
    ''' own name. Any exception disposes the writer and returns False.
    ''' </summary>
    Private Function ComplexWrite(ByVal complex As xml_node, ByVal filePath As String) As Boolean

        Dim u8 As New System.Text.UTF8Encoding()
        Dim writer As New XmlTextWriter(filePath, u8)

        complex("version") = main.AppVersionCode
        Try
            With writer
                ' XmlTextWriter
                .Formatting = Formatting.Indented
                With writer
                    ' XmlTextWriter
                    .WriteStartDocument()
                    .WriteComment(" X4 Builder: Complex File ")

                    .WriteStartElement("complex")

                    ' Write the Fieldcomplex attributes
                    Call ComplexWriteAttributes(writer, complex)

                    ' Write the Subnodes attributes
                    Call ComplexWriteNodes(writer, complex.Nodes, False, True)

                    .WriteEndElement()
                    .WriteEndDocument()
                    .Close()
                End With
            End With

        Catch ex As Exception
            writer.Dispose()
            Return False
        End Try
        writer.Dispose()


        Return True
    End Function
    ''' <summary>
    ''' Writes each node as an element with its attributes, then its children recursively; nodes
    ''' named map or analyzer are left out with their subtrees. With checkParent, the class of the
    ''' nearest cluster, sector or zone is passed down, and while that class is cluster or sector,
    ''' children named properties, offset, regions or sechighways are dropped; ComplexMigration
    ''' restores those from the galaxy on load.
    ''' </summary>
    Private Sub ComplexWriteNodes(ByVal writer As XmlTextWriter, ByVal nodes As Collection, Optional nodeSaving As Boolean = False, Optional checkParent As Boolean = False, Optional ByVal parentClass As String = Nothing)
        If nodes Is Nothing Then Return

        'Write the Fieldcomplex attributes
        With writer
            ' XmlTextWriter
            For Each node As xml_node In nodes
                If node Is Nothing Then Continue For
                If node.Name = "map" OrElse node.Name = "analyzer" Then Continue For
                If checkParent Then
                    ' check parent 
                    Select Case parentClass
                        Case "cluster", "sector"
                            If node.Name = "properties" OrElse node.Name = "offset" OrElse node.Name = "regions" OrElse node.Name = "sechighways" Then Continue For
                    End Select
                    Select Case node("class")
                        Case "cluster", "sector", "zone"
                            parentClass = CStr(node("class"))
                    End Select
                End If

                .WriteStartElement(node.Name)

                ' Write Node's subnodes attributes
                Call ComplexWriteAttributes(writer, node, nodeSaving)

                ' Write Node's subsubnodes attributes
                Call ComplexWriteNodes(writer, node.Nodes, nodeSaving, checkParent, parentClass)

                .WriteEndElement()
            Next node
        End With
    End Sub
    ''' <summary>
    ''' Writes the node's attributes, leaving out those with no value, patch, selected, changed,
    ''' selected_station and any whose name contains localExclamation. Collection and Color values
    ''' are not written; node references become keys, and everything else is written as its string
    ''' form.
    ''' </summary>
    Private Sub ComplexWriteAttributes(ByVal writer As XmlTextWriter, ByVal node As xml_node, Optional nodeSaving As Boolean = False)
        With writer
            ' XmlTextWriter
            For Each att As xml_attribute In node.Attributes
                If att.Value Is Nothing Then
                    Continue For
                ElseIf att.Name = "patch" Then 'only needed in xml wris it out at the end of xml file.
                    Continue For
                ElseIf att.Name = "selected" Or att.Name = "changed" Or att.Name = "selected_station" Then
                    Continue For
                ElseIf att.Name.Contains("localExclamation") Then
                    Continue For
                ElseIf TypeOf att.Value Is xml_node Then
                    ' The "class:name" form, plus ":id" for a tempzone or black sector zone, matches the key that
                    ' ComplexReadNode gives galaxy objects, so the reference resolves back to the
                    ' node on load. Example: a zone named "tempzone" with id 7 is written as
                    ' "zone:tempzone:7".
                    Dim value As String = CStr(att.Value("class") & ":" & att.Value("name"))
                    If att.Value("class") = "zone" And (att.Value("name") = "tempzone" Or InStr(CStr(att.Value("name")), "_black_sector01_zone") > 0) And att.Value("id") IsNot Nothing Then value &= ":" & att.Value("id")
                    .WriteAttributeString(att.Name, value)
                ElseIf TypeOf att.Value Is Collection Then
                ElseIf TypeOf att.Value Is Color Then
                Else
                    .WriteAttributeString(att.Name, CStr(att.Value))
                End If
            Next att
        End With
    End Sub

    ' ************ Browse complex file for open file dialog
    Public Function ComplexBrowseOpenFile() As String
        Dim ofd As New System.Windows.Forms.OpenFileDialog
        Dim filter As String = "X4 Builder - Complex file (*.x4c)|*.x4c"

        ' Create and show the Open File Dialog.
        ofd.Filter = filter
        ofd.FilterIndex = 1
        ofd.DefaultExt = ComplexFileExtension
        ofd.RestoreDirectory = True
        ofd.InitialDirectory = GetSetting(Application.ProductName, "Settings", "LastSavePath", Nothing)

        If ofd.ShowDialog() = DialogResult.OK Then Return ofd.FileName
    End Function

    ' ************ Load Complex
    Public Function ComplexLoad(ByRef result As main.OperationStatus, ByVal complexFile As String) As xml_node
        If complexFile Is Nothing Then Return Nothing

        Dim reader As System.Xml.XmlReader = Nothing
        ' Stopwatch for Performancemeasurement of Import
        Dim stopwatch As New Stopwatch

        Try
            ' decompress?
            Dim useCompression As Boolean = False
            Dim originalFile As String = ""
            ' The test is a substring match on .x4c; a matching file is gzip-decompressed into the
            ' temp directory, and the rest of the load reads that copy.
            If complexFile.Contains("." & ComplexFileExtension) Then
                useCompression = True
                originalFile = complexFile
                complexFile = module_complex.ZIP_Decompress(New FileInfo(complexFile))
            End If

            Dim fInfo As New System.IO.FileInfo(complexFile)
            Dim fileSize As Long = fInfo.Length
            ' Requests that the next full blocking collection also compact the large object heap
            ' once, then runs that collection, before the whole file is read into one string.
            System.Runtime.GCSettings.LargeObjectHeapCompactionMode = System.Runtime.GCLargeObjectHeapCompactionMode.CompactOnce
            GC.Collect(2, GCCollectionMode.Forced, True, True)

            ' Read Complex
            Dim xmlString As String = My.Computer.FileSystem.ReadAllText(complexFile)

            Dim complex As xml_node = Nothing

            ' reader settings
            Dim Rsettings As New System.Xml.XmlReaderSettings With {
                    .ConformanceLevel = System.Xml.ConformanceLevel.Document
            }

            reader = System.Xml.XmlReader.Create(New StringReader(xmlString), Rsettings)

            ' Skips the declaration and comment so the reader sits on the root element.
            reader.MoveToContent() ' <complex> entry

            ' Handed down to every node read, so the complex and its galaxy objects share one new
            ' key.
            Dim complexKey As String = GetNewKey()

            ' create empty objectlist
            Dim objects As Collection = New Collection
            ' objects maps class:name keys to galaxy nodes already read, for resolving reference
            ' attributes; gates holds only the gate nodes, under the same keys.
            Dim gates As Collection = New Collection

            ' read complex file
            stopwatch.Start()

            ' ComplexReadNode consumes the whole element and leaves the reader on its end tag,
            ' which the Read below moves past, so for a single-root file complex ends up as the
            ' root.
            While Not reader.EOF
                If reader.IsStartElement Then
                    complex = ComplexReadNode(reader, complexKey, objects, gates)
                End If
                reader.Read()
            End While
            stopwatch.Stop()

            ' Only the temporary decompressed copy is deleted; the .x4c file stays.
            If useCompression Then Call System.IO.File.Delete(complexFile)

            ' ************ do import startup functions
            If complex("universe") Is Nothing Then

                ' new complexes have only a existing galaxy
                Dim universe As xml_node = Galaxy.Clone(True, True)
                universe.Name = "universe"
                universe("complex") = complex("key")
                ' Added under the key universe, after the last existing child.
                complex.Nodes.Add(universe, "universe", , complex.Nodes.Count)

                ' Get & Update all Player Stations of this Complex 
                For Each station As xml_node In complex("connections.stations").Nodes
                    ' Stations of a file without a universe get this load's complex key as parent,
                    ' a new key and a name index, and are then fully updated.
                    station("parent") = complexKey
                    station("key") = GetNewKey()
                    station("nameindex") = StationGetNameIndex(complex, station)
                    StationUpdate(station, True, True, True)

                    ' ************** set the parent Station of stationCollectionIDs
                    If station("connections") IsNot Nothing Then
                        For Each child As xml_node In station("connections").Nodes
                            ' Each child of the station's connections is tied to the new station
                            ' key and marked virtual.
                            child("parent") = station("key")
                            child("virtual") = "1"
                        Next child
                    End If
                Next station

            Else
                ' CheckGate Destinations after Import
                For Each gateTarget As xml_node In gates
                    If TypeOf gateTarget("destination") Is String Then
                        If gates.Contains(CStr(gateTarget("destination"))) Then
                            gateTarget("destination") = gates(gateTarget("destination"))
                        End If
                    End If
                Next


                ' ********* Migrate Complex
                If complex("version") < 1059 Then

                    Dim playerStations As Collection = GetPlayerStations(complex)
                    If playerStations IsNot Nothing Then
                        ' ************** set the parent Station of stationCollectionIDs
                        For Each station As xml_node In playerStations

                            ' ************** SetUpStationInfo
                            ' *********************************************************** maybe this is over tooo but to be sure
                            StationUpdate(station, True, True, True)
                        Next station

                    End If
                End If
            End If
            ' ********* Migrate Complex
            Call ComplexMigration(complex)

            If useCompression Then
                ' save_file points at the file the user opened, not the temporary XML.
                complex("save_file") = originalFile
            Else
                complex("save_file") = complexFile
            End If
            complex("selected_station") = Nothing

            ' The stored index is replaced: loading Alpha saved with index 5 gives 1 when no
            ' complex in Complexes has the same translated name.
            complex("nameindex") = ComplexGetNameIndex(complex)

            reader.Close() ' Dispose Filereader
            reader.Dispose()

            result = main.OperationStatus.Successfully

            Return complex

        Catch ex As Exception
            stopwatch.Stop()
            If reader IsNot Nothing Then
                reader.Close() ' Dispose Filereader
                reader.Dispose()
            End If
            result = main.OperationStatus.HasError
            Dim messageText As String = Nothing
            ' Out-of-memory failures are recognised by their message text and get a shorter hint;
            ' other errors show their own message.
            If ex.Message.Contains("OutOfMemoryException") Then
                messageText = "Not enough memory!" & vbCrLf &
                                "Please close one or more complexes."
            Else
                messageText = ex.Message
            End If
            MsgBox(messageText, MsgBoxStyle.SystemModal + MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, Application.ProductName)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' For each cluster of the complex's universe that has a same-named cluster in the global
    ''' galaxy, replaces properties and offset with clones from the galaxy and copies patch. It
    ''' rebuilds regions when the galaxy has them and always rebuilds sechighways, then replaces
    ''' properties and offset the same way for each same-named sector. Clusters or sectors not found
    ''' in the galaxy are left as read; a Nothing complex or galaxy does nothing.
    ''' </summary>
    Public Sub ComplexMigration(complex As xml_node)
        If complex Is Nothing Or galaxy Is Nothing Then Exit Sub

        ' class complexchanged
        If complex("universe.connections.clusters") IsNot Nothing Then
            For Each cluster As xml_node In complex("universe.connections.clusters").Nodes
                Dim oldCluster As xml_node = GetClusterByName(galaxy, CStr(cluster("name")))
                If oldCluster IsNot Nothing Then

                    ' Add data from galaxy to complexcluster.
                    cluster.RemoveSubNodes({"properties", "offset"})
                    cluster.Nodes.Add(oldCluster("properties").Clone, , , )
                    cluster.Nodes.Add(oldCluster("offset").Clone, , , )

                    ' need to be first cluster value
                    If oldCluster("patch") IsNot Nothing Then cluster("patch") = oldCluster("patch")

                    If oldCluster("connections.regions") IsNot Nothing Then
                        ' Add regions
                        cluster("connections").RemoveSubNodes({"regions"})
                        cluster("connections").Nodes.Add(New xml_node("regions"))
                        For Each region As xml_node In oldCluster("connections.regions").Nodes
                            Dim newRegion As xml_node = region.Clone(True, True)
                            ' The cloned region points back to the complex's cluster, not the
                            ' galaxy one.
                            newRegion("parent") = cluster
                            cluster("connections.regions").Nodes.Add(newRegion, region("name"))
                        Next
                    End If
                    ' Add sechighways
                    cluster("connections").RemoveSubNodes({"sechighways"})
                    ' Sechighways is recreated even when the galaxy cluster has none, leaving it
                    ' empty in that case.
                    cluster("connections").Nodes.Add(New xml_node("sechighways"))
                    If oldCluster("connections.sechighways") IsNot Nothing Then
                        For Each route As xml_node In oldCluster("connections.sechighways").Nodes
                            Dim newRoute As xml_node = route.Clone(True, True)
                            newRoute("parent") = cluster

                            Dim entryClusterName As String
                            If newRoute("entrypoint.destination") IsNot Nothing Then
                                entryClusterName = CStr(newRoute("entrypoint.destination")("name"))
                                ' The cloned entry point still refers to the galaxy's node; it is
                                ' swapped for what GetClusterZoneByName finds under the same name
                                ' in the complex's own cluster.
                                newRoute("entrypoint.destination") = GetClusterZoneByName(cluster, entryClusterName)
                            End If

                            Dim exitClusterName As String
                            If newRoute("exitpoint.destination") IsNot Nothing Then
                                exitClusterName = CStr(newRoute("exitpoint.destination")("name"))
                                newRoute("exitpoint.destination") = GetClusterZoneByName(cluster, exitClusterName)
                            End If

                            cluster("connections.sechighways").Nodes.Add(newRoute, route("name"))
                        Next
                    End If

                    ' Update sectors with sectorproperties
                    If cluster("connections.sectors") IsNot Nothing Then

                        For Each sector As xml_node In cluster("connections.sectors").Nodes
                            Dim oldSector As xml_node = GetClusterSectorByName(oldCluster, CStr(sector("name")))
                            If oldSector IsNot Nothing Then
                                ' Add data from galaxy to complexcluster.
                                sector.RemoveSubNodes({"properties", "offset"})
                                sector.Nodes.Add(oldSector("properties").Clone, , , )
                                sector.Nodes.Add(oldSector("offset").Clone, , , )
                            End If
                        Next
                    End If
                End If
            Next

        End If


    End Sub
    ''' <summary>
    ''' Builds a node from the current element and its whole subtree, leaving the reader on the
    ''' element's end tag, or on the element itself when it is empty. stationKey is the key of the
    ''' nearest enclosing station, handed down so that components inside it can point to it.
    ''' </summary>
    Private Function ComplexReadNode(ByVal reader As XmlReader, ByVal complexKey As String, ByVal objects As Collection, gates As Collection, Optional stationKey As String = Nothing) As xml_node
        ' check if object is in objects 
        Dim node As xml_node = New xml_node(reader.Name)
        If reader.HasAttributes Then
            Dim textValue As Object
            While reader.MoveToNextAttribute
                textValue = reader.Value
                If IsNumeric(textValue) Then
                    ' Numeric text written with a decimal comma is normalised first, so "1,5" is
                    ' parsed from "1.5". Val reads the point whatever the culture.
                    If textValue.ToString.Contains(",") Then textValue = Replace(CStr(textValue), ",", ".")
                    textValue = Val(textValue)
                End If
                ' A raw value equal to the key of an object read earlier becomes that node,
                ' undoing what ComplexWriteAttributes did on save; keys of objects not read yet
                ' stay strings.
                If objects Is Nothing OrElse Not objects.Contains(reader.Value) Then
                    node(reader.Name) = textValue
                Else
                    node(reader.Name) = objects(reader.Value)
                End If
            End While
            ' Moves back from the last attribute to the element, so that IsEmptyElement below
            ' refers to the element.
            reader.MoveToElement()
        End If

        Select Case node("class")
            Case "complex"

                ' The key written in the file is replaced by this load's new key.
                node("key") = complexKey

            Case "galaxy", "cluster", "sector", "zone", "virtualzone", "gate"

                ' A galaxy node is always stamped with the new complex key; other galaxy objects
                ' are stamped only when they already had a complex attribute.
                If node("complex") IsNot Nothing OrElse node("class") = "galaxy" Then node("complex") = complexKey
                Dim key_str As String = CStr(node("class") & ":" & node("name"))


                ' HARD FIX Client DLC; objects placed by god.xml have no name and are keyed by id too
                If node("name") Is Nothing OrElse node("name") = "tempzone" OrElse node("name").Contains("_black_sector01_zone") Then
                    key_str &= ":" & node("id")
                End If

                ' hard fix DLC
                If key_str.Contains("connection_ClusterGateInactive") Then
                    ' A Nothing key makes Add store the node without a key, so no attribute can
                    ' resolve to such a gate.
                    key_str = Nothing
                End If

                ' A second object with the same key makes Add throw, which ComplexLoad reports as
                ' a load error.
                objects.Add(node, key_str)

                If node("class") = "gate" Then gates.Add(node, key_str)


            Case "station"

                ' create new station key 
                node("key") = GetNewKey()
                stationKey = CStr(node("key"))

                ' link Station to complex 
                If node("parent") IsNot Nothing AndAlso TypeOf node("parent") Is String AndAlso Not node("parent").Contains(":") Then node("parent") = complexKey

            Case Else

                ' Components with macro and enabled attributes get a new key and are linked to the
                ' enclosing station, or to Nothing when outside any station.
                If node.Name = "component" AndAlso node("macro") IsNot Nothing And node("enabled") IsNot Nothing And node("macro") IsNot Nothing Then
                    node("key") = GetNewKey()
                    node("parent") = stationKey
                End If
        End Select

        ' Add subnodes if there are any 
        ' if the node is empty, I can skip all 
        If Not reader.IsEmptyElement Then
            ' Each child call consumes its own subtree, so the loop stops on the first non-start
            ' node named like this element, its end tag.
            Do
                reader.Read()
                If reader.IsStartElement Then
                    Dim childnode As xml_node = ComplexReadNode(reader, complexKey, objects, gates, stationKey)

                    ' A child's collection key is its key attribute; ware and storage nodes fall
                    ' back to their id, universe uses its name, and the listed galaxy classes use
                    ' their name, or their id when named tempzone. A key repeated under one parent
                    ' makes Add throw.
                    Dim key As String = CStr(childnode("key"))
                    If key Is Nothing And (childnode.Name = "ware" Or childnode.Name = "storage") And childnode("id") IsNot Nothing Then
                        key = CStr(childnode("id"))
                    End If
                    If childnode.Name = "universe" Then
                        If node.Nodes.Contains("universe") Then Debugger.Break()
                        key = childnode.Name
                    End If
                    ' The class test is a substring search in the listed words, so any class text
                    ' contained in that line, such as zone or sector, qualifies.
                    If childnode("class") IsNot Nothing AndAlso "cluster sector zone virtualzone tempzone".Contains(CStr(childnode("class"))) Then
                        If childnode("name") = "tempzone" Then
                            key = CStr(childnode("id"))
                        Else
                            key = CStr(childnode("name"))
                        End If
                    End If

                    node.Nodes.Add(childnode, key)
                End If
            Loop Until Not reader.IsStartElement And reader.Name = node.Name
        End If
        Return node
    End Function

    ' ************ Save xml_node
    Public Function NodeSave(ByVal node As xml_node, Optional ByVal filePath As String = Nothing, Optional ByVal getFullName As Boolean = False, Optional ByVal title As String = Nothing, Optional ByRef directory As String = Nothing, Optional ByVal withComment As Boolean = True) As Boolean
        LastNodeSaveFileName = Nothing
        If node Is Nothing Then Return False

        ' Save

        Dim fileName As String = Nothing
        Dim fileSaveInfo As FileInfo = Nothing
        Dim saveName As String = Nothing

        ' A blank directory counts as none, so the dialog falls back to the last save path.
        If directory IsNot Nothing AndAlso directory.Trim.Length = 0 Then directory = Nothing
        ' Check if saveName is Directed
        If filePath IsNot Nothing Then
            saveName = filePath
        ElseIf fileName Is Nothing Then
            Dim sfd As New System.Windows.Forms.SaveFileDialog
            Dim filter As String = "Xml File|*.xml"

            ' Create and show the Save File Dialog.
            With sfd
                If title IsNot Nothing Then .Title = title
                .Filter = filter
                .FilterIndex = 1
                .DefaultExt = ComplexFileExtension
                .RestoreDirectory = True
                If directory IsNot Nothing Then
                    .InitialDirectory = directory
                Else
                    .InitialDirectory = GetSetting(Application.ProductName, "Settings", "LastSavePath", Nothing)
                End If
                .FileName = Languages.GetText(CStr(node("name")))

                ' Get the Answer of the Dialog
                If .ShowDialog() = DialogResult.OK Then
                    fileName = sfd.FileName
                Else
                    Return False
                End If
            End With

            fileSaveInfo = New FileInfo(fileName)
            ' The temp name follows ComplexSave: the last three characters of the chosen name
            ' become xml.
            saveName = My.Computer.FileSystem.SpecialDirectories.Temp & "\" & Left(fileSaveInfo.Name, fileSaveInfo.Name.Length - 3) & "xml"
        End If

        ' Writes the node in a file in temp directory
        Dim writeSuccess As Boolean = NodeWrite(node, saveName, withComment)

        ' Replace save File vs temp file
        If filePath Is Nothing Then
            If writeSuccess Then
                If System.IO.File.Exists(fileSaveInfo.FullName) Then
                    Dim backupFile As String = fileSaveInfo.DirectoryName & "\backup_of_" & fileSaveInfo.Name
                    If System.IO.File.Exists(backupFile) Then System.IO.File.Delete(backupFile)
                    System.IO.File.Move(fileSaveInfo.FullName, backupFile)
                    System.IO.File.Delete(fileSaveInfo.FullName)
                End If
                System.IO.File.Move(saveName, fileSaveInfo.FullName)

                If getFullName Then
                    LastNodeSaveFileName = fileSaveInfo.FullName
                Else
                    ' Example: station.xml leaves station.
                    LastNodeSaveFileName = Replace(fileSaveInfo.Name, fileSaveInfo.Extension, "")
                End If
                directory = fileSaveInfo.DirectoryName
            End If
        End If

        Return writeSuccess

    End Function
    ''' <summary>
    ''' Like ComplexWrite, but the root element takes the node's own name, no version is stamped,
    ''' the comment is optional, and cluster and sector subnodes are all kept because checkParent
    ''' stays False.
    ''' </summary>
    Private Function NodeWrite(ByVal node As xml_node, ByVal filePath As String, Optional ByVal withComment As Boolean = True) As Boolean

        Dim u8 As New System.Text.UTF8Encoding()
        Dim writer As New XmlTextWriter(filePath, u8)

        Try
            With writer
                .Formatting = Formatting.Indented
                .WriteStartDocument()
                If withComment Then .WriteComment(" xml_node: " & node("name") & " ")

                .WriteStartElement(node.Name)

                ' Write the Fieldcomplex attributes
                Call ComplexWriteAttributes(writer, node, True)

                ' Write the Subnodes attributes
                Call ComplexWriteNodes(writer, node.Nodes, True)

                .WriteEndElement()
                .WriteEndDocument()
                .Close()
            End With
        Catch ex As Exception
            writer.Dispose()
            Return False
        End Try
        writer.Dispose()


        Return True
    End Function


    ' Extenstions

    ' ************ Decompress
    Public Function ZIP_Decompress(fi As FileInfo) As String
        ZIP_Decompress = ""
        Dim tempDir As String = My.Computer.FileSystem.SpecialDirectories.Temp
        Using originalFileStream As FileStream = fi.OpenRead
            Dim currentFileName As String = fi.Name


            Dim newFileName As String = currentFileName.Remove(currentFileName.Length - fi.Extension.Length)
            newFileName = tempDir & "\" & newFileName & ".xml"

            If IO.File.Exists(newFileName) Then IO.File.Delete(newFileName)
            Using decompressedFileStream As FileStream = File.Create(newFileName)
                Using decompressionStream As IO.Compression.GZipStream = New IO.Compression.GZipStream(originalFileStream, IO.Compression.CompressionMode.Decompress)
                    decompressionStream.CopyTo(decompressedFileStream)
                    ' Exit Function still leaves through the Using blocks, so all three streams
                    ' are closed before the caller opens the file.
                    ZIP_Decompress = decompressedFileStream.Name

                    Exit Function
                End Using
            End Using
        End Using
    End Function

    ' ************ Compress
    Private Function ZIP_Compress(ByVal fi As FileInfo) As String
        ZIP_Compress = ""
        Using originalFileStream As FileStream = fi.OpenRead
            If (File.GetAttributes(fi.FullName) And FileAttributes.Hidden) <> FileAttributes.Hidden And fi.Extension = ".xml" Then
                Using compressedFileStream As FileStream = File.Create(Left(fi.FullName, fi.FullName.Length - 3) & ComplexFileExtension)
                    Using compressionStream As IO.Compression.GZipStream = New IO.Compression.GZipStream(compressedFileStream, IO.Compression.CompressionMode.Compress)
                        originalFileStream.CopyTo(compressionStream)
                        ' Leaving the Using blocks disposes the gzip stream, which writes its
                        ' remaining data before the target file is closed, so the file is complete
                        ' when ComplexSave moves it.
                        ZIP_Compress = compressedFileStream.Name

                        Exit Function
                    End Using
                End Using
            End If
        End Using
    End Function


End Module
