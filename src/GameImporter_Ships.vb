Imports System.Xml

Partial Class GameImporter_Ships

#Region "Variables"

    ''' <summary>
    ''' Entries are keyed by the identifier that Helper_Get_ID returns, and only clusters and
    ''' sectors that finished reading without error are added. A Visual Basic Collection throws on a
    ''' duplicate key, and the catch blocks turn that into HasError.
    ''' </summary>
    Private mTargets As Collection ' targeted objects for reconnections
    ''' <summary>
    ''' Values 0 and 1 read the galaxy on the calling thread, and only 1 starts the station updater.
    ''' Larger values start mThreadsCount - 1 tasks, so 4 gives tasks 0, 1 and 2.
    ''' </summary>
    Private mThreadsCount As Integer 'number of threads

    ''' <summary>
    ''' When False, "buildtasks" elements are skipped unread.
    ''' </summary>
    Private mImportShips As Boolean

    ''' <summary>
    ''' When False, "resourceareas" elements are skipped unread.
    ''' </summary>
    Private mReadResourcesAreas As Boolean

    ''' <summary>
    ''' It is cleared and set to Nothing after the parallel read, so it must be assigned again
    ''' before another parallel import.
    ''' </summary>
    Private mClustersPool As Collection

    ' progress tracking
    Private mSyncLock As Object
    ''' <summary>
    ''' In the single-thread and parallel paths, this is copied into mStationsUpdaterCount under
    ''' mStationsPoolLock once reading has finished.
    ''' </summary>
    Private mStationsCount As Integer
    Private mStationsUpdaterCount As Integer
    Private mStationsPoolLock As Object

    ''' <summary>
    ''' Set by Read_Class_Sector just before it reads a sector's children, so it holds the sector
    ''' most recently entered.
    ''' </summary>
    Private mCurrentSector As xml_node

#End Region

    ''' <summary>
    ''' Walks the children of one "component" element and sends each known child to its helper,
    ''' which fills in parent. Nested components come through Read_Connections. The loop stops at
    ''' the first end tag named "component" that this loop itself reaches.
    ''' </summary>
    Private Function Read_Class(
                       ByVal reader As XmlTextReader,
                       ByVal parent As xml_node,
                       ByVal log As Boolean,
                       Optional ByVal obj As xml_node = Nothing,
                       Optional ByVal clusterReaderId As String = Nothing,
                       Optional ByVal connectedToId As String = Nothing) As OperationStatus

        Try
            With reader
                Dim Status As OperationStatus
                ' Moves off the component's own start tag so the loop begins at its first child.
                .Read()
                Do
                    If .IsStartElement Then
                        ' Reset for each element, so an empty element with an unrecognised name
                        ' still counts as success.
                        Status = OperationStatus.Successfully
                        Select Case .IsEmptyElement
                            Case True
                                Select Case .Name
                                    Case "source"
                                        Status = Helper_Read_Source(reader, parent, log)
                                    Case "hull"
                                        Status = Helper_Read_Hull(reader, parent)
                                    Case "account"
                                        Status = Helper_Read_Account(reader, parent)
                                End Select
                            Case Else
                                Select Case .Name
                                    Case "system"
                                        ' In a single-line If, both Skip and Continue Do belong to
                                        ' the Else branch. Classes other than "cluster" therefore
                                        ' drop the whole "system" subtree.
                                        If parent("class") = "cluster" Then Status = Helper_Read_System(reader, parent) Else .Skip() : Continue Do
                                    Case "events"
                                        ' Only stations have their "events" read; every other
                                        ' class skips them.
                                        If parent("class") = "station" Then Status = Helper_Read_Events(reader, parent) Else .Skip() : Continue Do
                                    Case "control"
                                        Status = Helper_Read_Control(reader, parent)
                                    Case "construction"
                                        Status = Helper_Read_Construction(reader, parent)
                                    Case "workforces"
                                        Status = Helper_Read_Workforces(reader, parent)
                                    Case "offset"
                                        Status = Helper_Read_Offset(reader, parent)
                                    Case "trade"
                                        Status = Helper_Read_Trade(reader, parent)
                                    Case "resourceareas"
                                        If mReadResourcesAreas Then
                                            Status = Helper_Read_Resourceareas(reader, parent)
                                            If Status = OperationStatus.HasError Then Return Status
                                        Else
                                            .Skip()
                                            Continue Do
                                        End If
                                    Case "production"
                                        Status = Helper_Read_Production(reader, parent)
                                    Case "cargo"
                                        Status = Helper_Read_Cargo(reader, parent)
                                    Case "connections"
                                        ' The caller's connectedToId, obj and clusterReaderId are
                                        ' passed on, so nested components are linked against the
                                        ' same context.
                                        Status = Read_Connections(reader, parent, log, connectedToId, obj, clusterReaderId)
                                    Case "ammunition"
                                        Status = Helper_Read_Ammunition(reader, parent)
                                    Case "supplies"
                                        Status = Helper_Read_Supplies(reader, parent)
                                    Case "subordinates"
                                        Status = Helper_Read_Subordinates(reader, parent)
                                    Case "buildtasks"
                                        If mImportShips Then Status = Helper_Read_Buildtasks(reader, parent) Else .Skip() : Continue Do
                                    Case "build"
                                        Status = Helper_Read_Build(reader, parent)
                                    Case Else
                                        ' Skip already leaves the reader on the next sibling.
                                        ' Continue Do bypasses the Read below, which would
                                        ' otherwise step past that sibling unseen.
                                        .Skip()
                                        Continue Do
                                End Select
                        End Select
                        ' The first helper that fails ends the whole component with its status.
                        If Status = OperationStatus.HasError Then Return Status
                    End If
                    .Read()
                Loop Until .Name = "component" And Not .IsStartElement
            End With
        Catch ex As Exception

            ' Any exception, including malformed XML, is reported as HasError rather than passed
            ' to the caller.
            Return OperationStatus.HasError

        End Try

        Return OperationStatus.Successfully

    End Function

    ''' <summary>
    ''' Used for components whose class needs no data of its own. Only non-empty "connections" are
    ''' followed, so their children still get linked; everything else is skipped.
    ''' </summary>
    Private Function Read_Class_Undefined(
                    ByVal reader As XmlTextReader,
                    ByVal parent As xml_node,
                    ByVal log As Boolean,
                    Optional ByVal connectedToId As String = Nothing,
                    Optional ByVal obj As xml_node = Nothing) As OperationStatus

        Try
            With reader
                Dim Status As OperationStatus
                .Read()
                Do
                    If .IsStartElement And Not .IsEmptyElement Then

                        Select Case .Name
                            Case "connections"
                                Status = Read_Connections(reader, parent, log, connectedToId, obj, Nothing)
                                If Status = OperationStatus.HasError Then Return Status
                            Case Else
                                .Skip()
                                Continue Do
                        End Select

                    End If
                    .Read()
                Loop Until .Name = "component" And Not .IsStartElement

            End With

        Catch ex As Exception

            Return OperationStatus.HasError

        End Try

        Return OperationStatus.Successfully

    End Function

    ''' <summary>
    ''' The galaxy macro from the save is lowercased and compared with the editor node's "name". A
    ''' mismatch returns Incompatible before anything is read.
    ''' </summary>
    Private Function Read_Class_Galaxy(ByVal reader As XmlTextReader, ByVal parent As xml_node, ByVal log As Boolean) As OperationStatus

        Try
            With reader
                Dim macro As String = .GetAttribute("macro").ToLower

                Dim code As String = .GetAttribute("code")
                Dim id As String = Helper_Get_ID(.GetAttribute("id"))

                If macro Is Nothing OrElse Not macro = parent("name") Then Return OperationStatus.Incompatible
                If code IsNot Nothing Then parent("code") = code
                If id IsNot Nothing Then parent("id") = id

                Dim Status As OperationStatus
                ' The thread count chooses between a sequential read and a read spread over
                ' parallel tasks.
                Select Case mThreadsCount
                    Case 0
                        Status = Read_Class(reader, parent, False)
                    Case 1
                        StationUpdaterStart()
                        Status = Read_Class(reader, parent, False)
                        SyncLock mStationsPoolLock
                            mStationsUpdaterCount = mStationsCount
                        End SyncLock
                    Case Else
                        StationUpdaterStart()

                        ' The upper bound is mThreadsCount - 2, so each array holds one slot per
                        ' task. For example, 3 threads give two slots, indexed 0 and 1.
                        Dim mStatus(mThreadsCount - 2) As OperationStatus
                        Dim tasks(mThreadsCount - 2) As Task
                        For i As Integer = 0 To mThreadsCount - 2
                            ' A fresh local per pass gives each lambda its own index instead of
                            ' the shared loop variable.
                            Dim mThread As Integer = i
                            ' Each task writes its result only into its own mStatus slot, so the
                            ' tasks never write to the same slot.
                            tasks(i) = Task.Run(Sub() Updater_Start(parent, mStatus, mThread))
                        Next
                        ' If a task throws, WaitAll raises an AggregateException, which the catch
                        ' below turns into HasError.
                        Task.WaitAll(tasks)

                        Status = OperationStatus.Successfully
                        ' The first status in index order that is not Successfully becomes the
                        ' galaxy's result.
                        For Each mStatus_ In mStatus
                            If mStatus_ <> OperationStatus.Successfully Then
                                Status = mStatus_
                                Exit For
                            End If
                        Next
                        mClustersPool.Clear()
                        mClustersPool = Nothing
                        SyncLock mStationsPoolLock
                            mStationsUpdaterCount = mStationsCount
                        End SyncLock
                        ' In this path the tasks work from parent, not from this reader, so the
                        ' galaxy element is skipped here as a whole.
                        .Skip()
                End Select

                ' Runs on every path, even when reading failed, before the status is checked.
                parent.RemoveSubNodes({"calculator", "analyzer"})

                If Status <> OperationStatus.Successfully Then Return Status
            End With

        Catch ex As Exception

            Return OperationStatus.HasError

        End Try

        Return OperationStatus.Successfully

    End Function

    ''' <summary>
    ''' Finds the editor cluster by connection name and reads the save's cluster into it. On success
    ''' it marks the cluster imported and registers its id in mTargets.
    ''' </summary>
    Private Function Read_Class_Cluster(
                               ByVal reader As XmlTextReader,
                               ByVal parent As xml_node,
                               ByVal log As Boolean,
                               ByVal connection As String,
                               Optional ByVal clusterReaderId As String = Nothing) As OperationStatus
        Try
            With reader
                Dim Status As OperationStatus

                Dim id As String
                Dim code As String

                Dim macro As String = .GetAttribute("macro").ToLower

                ' The black cluster is special: with global ventures on, a new cluster holding one
                ' sector is built to replace whatever is under the fixed connection. With them
                ' off, the element is skipped and success is returned, so the cluster is never
                ' marked imported.
                If macro = "cluster_black_macro" Then

                    If globalVenturesEnabled Then
                        connection = "cluster_black_connection"
                        Dim newblackCluster As New xml_node("macro")
                        With newblackCluster
                            .Item("class") = "cluster"
                            .Item("name") = macro
                            .Item("parent") = parent
                            ' Both the new cluster and its sector carry "venturer" = 1.
                            .Item("venturer") = 1
                            .Nodes.Add(New xml_node("connections"))
                            .Item("connections").Nodes.Add(New xml_node("sectors"))
                        End With
                        Dim newblackSector As New xml_node("macro")
                        With newblackSector
                            .Item("class") = "sector"
                            .Item("name") = "cluster_black_sector01_macro"
                            .Item("parent") = newblackCluster
                            .Item("venturer") = 1
                            .Nodes.Add(New xml_node("connections"))
                            .Item("connections").Nodes.Add(New xml_node("zones"))
                            .Item("imp_name") = "{1001,11231}"
                        End With
                        ' The sector is keyed by its connection name inside the cluster's
                        ' "sectors" list.
                        newblackCluster("connections.sectors").Nodes.Add(newblackSector, "cluster_black_sector01_connection")

                        ' Any existing entry under this key is removed first, so the new cluster
                        ' replaces it rather than sitting beside it.
                        If parent("connections.clusters").Nodes.Contains(connection) Then

                            parent("connections.clusters").Nodes.Remove(connection)

                        End If

                        parent("connections.clusters").Nodes.Add(newblackCluster, connection)

                    Else
                        reader.Skip()
                        Return OperationStatus.Successfully
                    End If

                End If

                code = .GetAttribute("code")
                id = Helper_Get_ID(.GetAttribute("id"))
                ' From here the lookup key is the connection, not the macro. For the black cluster
                ' that is "cluster_black_connection".
                macro = connection

                If Not parent("connections.clusters").Nodes.Contains(macro) Then Return OperationStatus.Incompatible

                Dim cluster As xml_node = parent("connections.clusters").Nodes(macro)

                If code IsNot Nothing Then cluster("code") = code
                If id IsNot Nothing Then cluster("id") = id

                ' The node's class is "cluster", so Read_Class will also read its "system"
                ' element.
                Status = Read_Class(reader, cluster, log, Nothing, clusterReaderId, Nothing)

                'here we set cluster imported, whether clusters are disconnected or not
                If Status <> OperationStatus.Successfully Then Return Status

                cluster("imported") = True

                SyncLock mSyncLock
                    ' The lock serialises additions to mTargets, which other tasks may also add
                    ' to.
                    If id IsNot Nothing Then mTargets.Add(cluster, id)
                End SyncLock

            End With

        Catch ex As Exception

            Return OperationStatus.HasError

        End Try

        Return OperationStatus.Successfully

    End Function

    ''' <summary>
    ''' Finds the editor sector by connection name and replaces its owner, name, description, code,
    ''' id and population with the save's values. It then reads the sector's children.
    ''' </summary>
    Private Function Read_Class_Sector(
                               ByVal reader As XmlTextReader,
                               ByVal parent As xml_node,
                               ByVal log As Boolean,
                               ByVal connection As String,
                               Optional ByVal clusterReaderId As String = Nothing) As OperationStatus
        Try
            With reader
                Dim Status As OperationStatus

                Dim Macro As String = .GetAttribute("macro").ToLower
                Dim Code As String = .GetAttribute("code")
                Dim Sector As xml_node
                Dim Owner As String = .GetAttribute("owner")
                Dim ID As String = Helper_Get_ID(.GetAttribute("id"))

                ' The macro read above is replaced, so the sector is found by connection name
                ' alone.
                Macro = connection

                Dim name As String = .GetAttribute("name")
                Dim description As String = .GetAttribute("description")

                If Not parent("connections.sectors").Nodes.Contains(Macro) Then Return OperationStatus.Incompatible

                Sector = parent("connections.sectors").Nodes(Macro)

                With Sector
                    ' к основному преобразованию добавляем преобразование популяции
                    If Sector("maxpopulation") IsNot Nothing Then Sector.Attributes.Remove("maxpopulation")
                    ' "maxpopulation" is removed first, so no value already on the node is carried
                    ' into GetSectorPopulation.
                    GetSectorPopulation(Sector)

                    If Code IsNot Nothing Then .Item("code") = Code
                    ' Owners are stored in lower case. A missing owner becomes "ownerless".
                    If Owner IsNot Nothing Then .Item("owner") = Owner.ToLower Else .Item("owner") = "ownerless"
                    ' The save's name and description go under "imp_" keys, leaving "name", which
                    ' holds the macro name, untouched.
                    If name IsNot Nothing Then .Item("imp_name") = name
                    If description IsNot Nothing Then .Item("imp_description") = description
                    If Code IsNot Nothing Then .Item("code") = Code
                    If ID IsNot Nothing Then .Item("id") = ID
                End With

                Dim ImportStationsButtons As Boolean = (log Or mThreadsCount = 1)

                mCurrentSector = Sector

                Status = Read_Class(reader, Sector, log, Nothing, Nothing, Nothing)
                ' "analyzer" and "map" are removed even if reading failed, before the status is
                ' checked.
                If Sector("analyzer") IsNot Nothing Then Sector.RemoveSubNodes({"analyzer"})
                If Sector("map") IsNot Nothing Then Sector.RemoveSubNodes({"map"})

                If Status <> OperationStatus.Successfully Then Return Status

                SyncLock mSyncLock
                    ' Only sectors that read successfully and have an id are registered, with
                    ' mSyncLock shared with the cluster registrations.
                    If ID IsNot Nothing Then mTargets.Add(Sector, ID)
                End SyncLock

                ' Called once for each successfully read sector.
                Set_Proccessing_Info()

            End With

        Catch ex As Exception

            Return OperationStatus.HasError

        End Try

        Return OperationStatus.Successfully

    End Function

End Class
