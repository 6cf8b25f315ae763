Imports System.IO
Imports System.IO.Compression
Imports System.Xml

Partial Class GameImporter_Ships

#Region "Variables"

    ''' <summary>
    ''' Progress of the import, raised once for each sector read (Set_Proccessing_Info).
    ''' </summary>
    Public Event StatusUpdated As StatusUpdatedEventHandler

    ''' <summary>
    ''' When False (globalImportEquipments), the engines, shields, weapons and turrets mounted on
    ''' ships and station modules are skipped unread.
    ''' </summary>
    Private mImportEquipments As Boolean

    ''' <summary>
    ''' Sectors of the galaxy (from CloneGalaxy) and sectors read so far, for the progress value.
    ''' </summary>
    Private mSectorsCount As Integer
    Private mSectorsReaded As Integer

    ''' <summary>
    ''' Classes of the equipments that Read_Connections puts into the "connections" of the ship or
    ''' station module that holds them.
    ''' </summary>
    Private Shared ReadOnly mEquipmentClasses As String() = {"engine", "shieldgenerator", "weapon", "turret", "missileturret", "missilelauncher"}

#End Region

#Region "Import"

    ''' <summary>
    ''' Asks for the savegame (*.xml.gz) with a file dialog that opens in saveFolder, or in the
    ''' folder of the last import when saveFolder is Nothing. Returns the chosen file, or Nothing
    ''' when the dialog is cancelled.
    ''' </summary>
    Public Function ImportSaveGame(ByVal saveFolder As String) As String

        Dim ofd As New OpenFileDialog
        ofd.Filter = "Savegame (*.xml.gz)|*.xml.gz"
        ofd.FilterIndex = 1
        ofd.RestoreDirectory = True
        If saveFolder Is Nothing Then saveFolder = GetSetting(Application.ProductName, "Settings", "LastImportPath", Nothing)
        ofd.InitialDirectory = saveFolder

        If ofd.ShowDialog() <> DialogResult.OK Then Return Nothing

        SaveSetting(Application.ProductName, "Settings", "LastImportPath", New FileInfo(ofd.FileName).DirectoryName)
        Return ofd.FileName

    End Function

    ''' <summary>
    ''' Reads the savegame into a copy of the map's galaxy and returns it, or Nothing when status is
    ''' not Successfully: HasError for a file that is not a gzip-compressed savegame, Incompatible
    ''' for a save of another galaxy. threads is the number of threads (see mThreadsCount). The
    ''' switches globalImportShips and globalImportEquipments decide whether ships and their
    ''' equipments are read.
    ''' </summary>
    Public Function ReadSaveGame(ByVal saveFile As String, ByRef status As OperationStatus, ByVal threads As Integer) As xml_node

        Dim galaxy As xml_node = Nothing
        Dim galaxyRead As Boolean = False

        mThreadsCount = threads
        mImportShips = globalImportShips
        mImportEquipments = globalImportEquipments
        mReadResourcesAreas = True
        mSyncLock = New Object
        mStationsPoolLock = New Object
        mStationsUpdater = Nothing
        mTargets = New Collection
        mCommanders = New Collection
        mLostEntities = New Collection
        mAgents = New Collection
        mDiplomates = New Collection
        mDockedShips = New Collection
        mSubordinatedShips = New Collection
        mLostControl = New Collection
        mSubordinateTargets = New Collection
        mStationWithBuildmodules = New Collection
        mStationWithBuildmodulesRefs = New Collection
        mStationsCount = 0
        mSectorsCount = 0
        mSectorsReaded = 0
        mGalaxyTime = 0

        status = OperationStatus.HasError
        Try
            galaxy = CloneGalaxy(module_map.Galaxy, mSectorsCount, False)
            If mThreadsCount > 1 Then Read_Clusters_Pool(saveFile)

            Using reader As New XmlTextReader(New GZipStream(File.OpenRead(saveFile), CompressionMode.Decompress))
                reader.WhitespaceHandling = WhitespaceHandling.None
                With reader
                    .MoveToContent()
                    If .Name <> "savegame" Then Return Nothing

                    ' info, universe and economylog are entered; of their content the game time,
                    ' the galaxy and the entries of the economy log are read.
                    .Read()
                    Do Until .EOF
                        If .NodeType <> XmlNodeType.Element Then
                            .Read()
                            Continue Do
                        End If
                        Select Case .Name
                            Case "info", "universe", "economylog"
                                .Read()
                                Continue Do
                            Case "game"
                                mGalaxyTime = Val(.GetAttribute("time"))
                                .Skip()
                                Continue Do
                            Case "component"
                                If .GetAttribute("class") <> "galaxy" Then .Skip() : Continue Do
                                status = Read_Class_Galaxy(reader, galaxy, False)

                                ' The stations are used from here on, so the station updater ends
                                ' (also after an error) before anything else is read.
                                If mStationsUpdater IsNot Nothing Then
                                    SyncLock mStationsPoolLock
                                        If mStationsUpdaterCount < 0 Then mStationsUpdaterCount = mStationsCount
                                    End SyncLock
                                    mStationsUpdater.Wait()
                                End If
                                If status <> OperationStatus.Successfully Then Return Nothing
                                galaxyRead = True
                            Case "entries"
                                If .IsEmptyElement Then .Read() : Continue Do
                                Select Case .GetAttribute("type")
                                    Case "money"
                                        status = Read_Economylog_Money_NonCondensed(reader, mGalaxyTime)
                                    Case "cargo"
                                        status = Read_Economylog_Cargo_NonCondensed(reader, mGalaxyTime)
                                    Case "tradeoffer"
                                        status = Read_Economylog_Tradeoffer_NonCondensed(reader)
                                    Case Else
                                        .Skip()
                                        Continue Do
                                End Select
                                If status <> OperationStatus.Successfully Then Return Nothing
                            Case Else
                                .Skip()
                                Continue Do
                        End Select
                        ' A reader that ended on the closing tag of what it read steps past it;
                        ' one that skipped its element already stands on the next node.
                        If .NodeType = XmlNodeType.EndElement Or .IsEmptyElement Then .Read()
                    Loop
                End With
            End Using

            If Not galaxyRead Then
                status = OperationStatus.HasError
                Return Nothing
            End If

            Helper_Update_Imported_Galaxy(galaxy)
            Helper_Update_Docked_Ships()
            Helper_Update_Subordinated_Ships()
            Helper_Update_Agents(galaxy)
            CalculateStationWithBuildmodules_By_Cargo_Log()

            status = OperationStatus.Successfully

        Catch ex As Exception
            status = OperationStatus.HasError
        Finally
            mClustersPool = Nothing
        End Try

        If status <> OperationStatus.Successfully Then Return Nothing
        Return galaxy

    End Function

#End Region

#Region "Threads"

    ''' <summary>
    ''' For the parallel read: puts each cluster of the savegame's galaxy into mClustersPool as
    ''' {connection name, the cluster's component as XML text}.
    ''' </summary>
    Private Sub Read_Clusters_Pool(ByVal saveFile As String)
        mClustersPool = New Collection
        Using reader As New XmlTextReader(New GZipStream(File.OpenRead(saveFile), CompressionMode.Decompress))
            reader.WhitespaceHandling = WhitespaceHandling.None
            With reader
                Dim connection As String = Nothing
                .Read()
                Do Until .EOF OrElse (.NodeType = XmlNodeType.EndElement And .Name = "universe")
                    If .NodeType = XmlNodeType.Element AndAlso .Name = "connection" Then connection = .GetAttribute("connection")
                    If .NodeType = XmlNodeType.Element AndAlso .Name = "component" AndAlso .GetAttribute("class") = "cluster" Then
                        ' ReadOuterXml leaves the reader on the node after the cluster.
                        mClustersPool.Add(New String() {connection, .ReadOuterXml()})
                    Else
                        .Read()
                    End If
                Loop
            End With
        End Using
    End Sub

    ''' <summary>
    ''' One task of the parallel read: takes clusters from mClustersPool until it is empty and reads
    ''' each into the galaxy with a reader of its own. Its result goes into status(thread); the
    ''' task stops at the first cluster that does not read successfully.
    ''' </summary>
    Private Sub Updater_Start(ByVal galaxy As xml_node, ByVal status As OperationStatus(), ByVal thread As Integer)
        status(thread) = OperationStatus.Successfully
        Do
            Dim cluster As String() = Nothing
            SyncLock mSyncLock
                If mClustersPool.Count > 0 Then
                    cluster = mClustersPool(1)
                    mClustersPool.Remove(1)
                End If
            End SyncLock
            If cluster Is Nothing Then Exit Do

            Using reader As New XmlTextReader(New StringReader(cluster(1)))
                reader.WhitespaceHandling = WhitespaceHandling.None
                reader.MoveToContent()
                status(thread) = Read_Class_Cluster(reader, galaxy, False, cluster(0), CStr(thread))
            End Using
            ' An unknown cluster (Incompatible) is left out, as in the single-thread read.
            If status(thread) = OperationStatus.Incompatible Then status(thread) = OperationStatus.Successfully
            If status(thread) <> OperationStatus.Successfully Then Exit Do
        Loop
    End Sub

    ''' <summary>
    ''' Counts a sector read and raises StatusUpdated with the share of the galaxy's sectors read.
    ''' </summary>
    Private Sub Set_Proccessing_Info()
        Dim percent As Integer
        SyncLock mSyncLock
            mSectorsReaded += 1
            If mSectorsCount = 0 Then Return
            percent = Math.Min(100, mSectorsReaded * 100 \ mSectorsCount)
        End SyncLock
        RaiseEvent StatusUpdated(percent & " %")
    End Sub

#End Region

#Region "Connections"

    ''' <summary>
    ''' Reads the components of a "connections" element. Each component goes by its class to its
    ''' reader with the name of its connection: clusters, sectors and zones into parent; stations;
    ''' station modules when parent is a station; ships (when imported) into parent or, for docked
    ''' ships, into the zone around it, with connectedToId; equipments (when imported) into the
    ''' "connections" of obj, keyed by id; storages of ships and build storages; characters; the
    ''' player; objects; build storages. Other components are only searched for nested connections.
    ''' The reader ends on the closing tag of "connections".
    ''' </summary>
    Private Function Read_Connections(
                    ByVal reader As XmlTextReader,
                    ByVal parent As xml_node,
                    ByVal log As Boolean,
                    Optional ByVal connectedToId As String = Nothing,
                    Optional ByVal obj As xml_node = Nothing,
                    Optional ByVal clusterReaderId As String = Nothing) As OperationStatus

        Try
            With reader
                If .IsEmptyElement Then Return OperationStatus.Successfully

                Dim Status As OperationStatus
                Dim connection As String = Nothing
                .Read()
                Do Until .NodeType = XmlNodeType.EndElement And .Name = "connections"
                    If .NodeType <> XmlNodeType.Element Then
                        .Read()
                        Continue Do
                    End If
                    Select Case .Name
                        Case "connection"
                            ' Its component follows inside it.
                            connection = .GetAttribute("connection")
                            .Read()
                            Continue Do
                        Case "component"
                        Case Else
                            .Skip()
                            Continue Do
                    End Select

                    Dim componentClass As String = .GetAttribute("class")
                    Dim holder As xml_node = If(obj, parent)
                    Status = OperationStatus.Successfully
                    If mEquipmentClasses.Contains(componentClass) Then
                        If Not mImportEquipments OrElse obj Is Nothing Then .Skip() : Continue Do
                        Dim part As New xml_node(componentClass)
                        part("class") = componentClass
                        part("macro") = .GetAttribute("macro")
                        part("connection") = connection
                        Dim id As String = Helper_Get_ID(.GetAttribute("id"))
                        If id IsNot Nothing Then part("id") = id
                        If .GetAttribute("state") IsNot Nothing Then part("state") = .GetAttribute("state")
                        If Not .IsEmptyElement Then Status = Read_Class(reader, part, log)
                        If holder("connections") Is Nothing Then holder.Nodes.Add(New xml_node("connections"))
                        holder("connections").Nodes.Add(part, id)
                    ElseIf .IsEmptyElement Then
                        ' An empty component holds nothing to read.
                        .Read()
                        Continue Do
                    ElseIf componentClass IsNot Nothing AndAlso componentClass.StartsWith("ship_") Then
                        ' A docked ship lies in the zone of what it is docked at.
                        Dim shipParent As xml_node = parent
                        Select Case parent("class")
                            Case "zone", "sector", "cluster", "production"
                            Case Else
                                shipParent = Helper_Get_Parent(parent, "zone")
                        End Select
                        If Not mImportShips OrElse shipParent Is Nothing Then .Skip() : Continue Do
                        Status = Read_Class_Ship(reader, shipParent, log, connectedToId)
                    Else
                        Select Case componentClass
                            Case "cluster"
                                Status = Read_Class_Cluster(reader, parent, log, connection, clusterReaderId)
                            Case "sector"
                                Status = Read_Class_Sector(reader, parent, log, connection, clusterReaderId)
                            Case "zone"
                                Status = Read_Class_Zone(reader, parent, log, connection)
                            Case "station"
                                Status = Read_Class_Station(reader, parent, log)
                            Case "buildstorage"
                                Status = Read_Class_Buildstorage(reader, parent, log)
                            Case "player"
                                Status = Read_Class_Player(reader, parent, log)
                            Case "npc"
                                Status = Read_Class_Entity(reader, parent)
                            Case "object", "satellite", "navbeacon", "resourceprobe", "lockbox"
                                Status = Read_Class_Object(reader, parent, log)
                            Case Else
                                If parent("class") = "station" Then
                                    Status = Read_Class_Station_Module(reader, parent, log, connectedToId)
                                ElseIf componentClass = "storage" Then
                                    ' The cargo of a ship goes to the ship's wares, the storage of
                                    ' a build storage into its connections.
                                    Dim storage As New xml_node("storage")
                                    storage("class") = componentClass
                                    storage("macro") = .GetAttribute("macro")
                                    storage("connection") = connection
                                    Status = Read_Class(reader, storage, log)
                                    If CStr(holder("class")).StartsWith("ship_") Then
                                        If storage("wares") IsNot Nothing Then holder.Nodes.Add(storage("wares"))
                                    Else
                                        If holder("connections") Is Nothing Then holder.Nodes.Add(New xml_node("connections"))
                                        holder("connections").Nodes.Add(storage)
                                    End If
                                Else
                                    Status = Read_Class_Undefined(reader, parent, log, connectedToId, obj)
                                End If
                        End Select
                    End If

                    Select Case Status
                        Case OperationStatus.HasError
                            Return Status
                        Case OperationStatus.Incompatible
                            ' Nothing of it was read: an object the galaxy does not know.
                            .Skip()
                        Case Else
                            If .NodeType = XmlNodeType.EndElement Or .IsEmptyElement Then .Read()
                    End Select
                Loop
            End With

        Catch ex As Exception

            Return OperationStatus.HasError

        End Try

        Return OperationStatus.Successfully

    End Function

#End Region

#Region "Assignments"

    ''' <summary>
    ''' Lists each docked ship in the "dock" of the station or ship it is docked at (its dockedTo
    ''' "station:id" or "ship:id"), as a node with the ship's id.
    ''' </summary>
    Private Sub Helper_Update_Docked_Ships()
        For Each ship As xml_node In mDockedShips
            Dim id As String = Mid(CStr(ship("dockedTo")), InStr(CStr(ship("dockedTo")), ":") + 1)
            If ship("id") Is Nothing OrElse Not mTargets.Contains(id) Then Continue For
            Dim target As xml_node = mTargets(id)
            If target("dock") Is Nothing Then target.Nodes.Add(New xml_node("dock"))
            Dim link As New xml_node("ship")
            link("id") = ship("id")
            target("dock").Nodes.Add(link, ship("id"))
        Next
    End Sub

    ''' <summary>
    ''' Lists each subordinated ship in its commander's subordinate group, as a node with the ship's
    ''' id. The ship's subordinate group reads "[commander id]:group index".
    ''' </summary>
    Private Sub Helper_Update_Subordinated_Ships()
        For Each ship As xml_node In mSubordinatedShips
            Dim group As String() = Split(CStr(ship("subordinate.group")), ":")
            Dim commanderId As String = Helper_Get_ID(group(0))
            If group.Length < 2 OrElse Not mSubordinateTargets.Contains(commanderId) Then Continue For
            Dim commander As xml_node = mSubordinateTargets(commanderId)
            If Not commander("subordinates").Nodes.Contains(group(1)) Then Continue For
            Dim link As New xml_node("ship")
            link("id") = ship("id")
            commander("subordinates").Nodes(group(1)).Nodes.Add(link, ship("id"))
        Next
    End Sub

    ''' <summary>
    ''' Hands each agent of the player's diplomacy on as its character component from mAgents,
    ''' in place of the node with its id alone that Read_Class_Player made.
    ''' </summary>
    Private Sub Helper_Update_Agents(ByVal galaxy As xml_node)
        Dim agents As xml_node = galaxy("player.diplomacy.agents")
        If agents Is Nothing Then Return
        Dim components As New Collection
        For Each agent As xml_node In agents.Nodes
            Dim id As String = agent("id")
            components.Add(If(id IsNot Nothing AndAlso mAgents.Contains(id), mAgents(id), agent), id)
        Next
        agents.Nodes = components
    End Sub

#End Region

End Class
