' Builds the group tree for the complex list: one group per complex, each holding sorted station
' groups, which in turn hold sorted calculator groups. GetStationsGroups walks Complexes and
' queues work on tasks, at most ProcessorCount at a time, running SetSubGroup for the complex
' categories and AddStationGroup for each player station. Station tasks share the stHa sorted list
' and mGroupsState, so those accesses go through mSyncLock. Saved expand states in mGroupsState
' are reapplied by key, and a mask hides groups that neither match nor contain matches.
Imports X4Builder.ui_draw

Partial Public Class page_ComplexList
    Inherits ui_Page_Template

    ''' <summary>
    ''' Rebuilds mGroups from scratch and clears mNeedUpdateGroups; an optional mask filters which
    ''' complexes and stations are kept.
    ''' </summary>
    Private Sub GetStationsGroups(Optional mask As String = Nothing)


        Dim cpu_count As Integer = Environment.ProcessorCount
        Dim sw As New Stopwatch()
        sw.Start()

        ' Reset before the loop because each complex group is read back from mGroups right after
        ' SetGroup creates it.
        mGroups = New Collection

        Dim sorted_station As New SortedList(Of String, uiGROUP)

        Dim total As Integer = 0
        Dim total_st As Integer = 0

        For Each complex As xml_node In Complexes

            Dim complex_key As String = complex("key")

            ' Groups without a saved state start as True.
            Dim complex_state As Boolean = True
            If mGroupsState.Contains(complex_key) Then
                complex_state = mGroupsState.Item(complex_key).state
            End If

            SetGroup(complex_key, complex_state, True)

            Dim complex_group As uiGROUP = mGroups.Item(complex_key)
            complex_group.Tag = complex

            ' For name sorting the key becomes localized name, six-digit index and key, e.g.
            ' "Alpha 000007_" followed by the complex key, so equal names still give unique keys.
            If uiSORT_METHOD = uiSortMethods.Name Or uiSORT_METHOD = uiSortMethods.None Then
                complex_key = Languages.GetText(complex.item("name")) & " " & Format(complex.item("nameindex"), "000000") & "_" & complex_key
            End If

            Dim task_array As New List(Of Task)

            Dim stations As Collection = GetPlayerStations(complex)

            total += stations.Count

            ' Starting at -5 makes the first five steps (-4 to 0) the complex-level categories,
            ' and the later steps stations 1 to stations.Count.
            Dim st As Integer = -5

            Dim stHa As New SortedList(Of String, uiGROUP)
            ' Empty tasks fill every slot so the first WaitAny returns at once; the list then
            ' never holds more than cpu_count tasks.
            For th = 1 To cpu_count
                Dim idle_task = New Task(Sub(params As Object)
                                         End Sub, New Integer() {th})

                idle_task.Start()

                task_array.Add(idle_task)
            Next

            While st < stations.Count

                ' Throttles work: a new task starts only after one finishes. With 4 CPUs and 3
                ' stations the loop runs 8 times (-4 to 3), always keeping 4 tasks.
                Dim index As Integer = Task.WaitAny(task_array.ToArray)

                task_array(index).Dispose()
                task_array.Remove(task_array(index))

                Dim t_task As Task = Nothing

                st += 1

                Select Case st

                    Case -4
                        t_task = New Task(Sub() SetSubGroup(complex, complex, complex_group, "diplomacyships", mask))
                    Case -3
                        t_task = New Task(Sub() SetSubGroup(complex, complex, complex_group, "fleets", mask))
                    Case -2
                        t_task = New Task(Sub() SetSubGroup(complex, complex, complex_group, "unassigned", mask))
                    Case -1
                        t_task = New Task(Sub() SetSubGroup(complex, complex, complex_group, "lasertowers", mask))
                    Case 0
                        t_task = New Task(Sub() SetSubGroup(complex, complex, complex_group, "constructed", mask))

                    Case Else
                        total_st += 1
                        ' Collection indexes are 1-based, so st runs from 1 to Count.
                        Dim station As xml_node = stations(st)
                        ' The station is passed as the task's state object and read back as
                        ' params(0).
                        t_task = New Task(Sub(params As Object)
                                              AddStationGroup(params(0), complex, mask, stHa)
                                          End Sub, New xml_node() {station})
                End Select

                t_task.Start()

                task_array.Add(t_task)

            End While

            ' Waits for the last running tasks so stHa is complete before it is read.
            If task_array.Count > 0 Then
                Task.WaitAll(task_array.ToArray)
                For Each index In task_array
                    index.Dispose()
                Next
                task_array.Clear()
            End If

            ' stHa is already ordered by its sort key, so stations are added in display order,
            ' keyed by their station key.
            For Each station_group In stHa
                complex_group.Items.Add(station_group.Value, CStr(station_group.Value.Tag("key")))
            Next

            ' With a mask, complexes whose filtering left no stations are dropped.
            If mask Is Nothing Then
                sorted_station.Add(complex_key, complex_group)
            Else
                If complex_group.Items.Count > 0 Then
                    sorted_station.Add(complex_key, complex_group)
                End If
            End If

        Next

        ' Rebuilt from sorted_station so complexes appear in sort-key order.
        mGroups = New Collection
        For Each item In sorted_station
            mGroups.Add(item.Value, CStr(item.Value.Tag("key")))
        Next

        mNeedUpdateGroups = False

        GC.Collect()

        sw.Stop()

    End Sub

    ''' <summary>
    ''' Runs on a worker task; builds one station group with its subgroups and calculator groups and
    ''' adds it to sortedStations under mSyncLock.
    ''' </summary>
    Private Sub AddStationGroup(station As xml_node, complex As xml_node, mask As String, ByRef sortedStations As SortedList(Of String, uiGROUP))


        Dim stationKey As String = CStr(station("key"))
        Dim stationName As String = GetStationName(station, False, True, True)

        If station.Item("code") IsNot Nothing Then
            stationName = stationName & " (" & CStr(station.item("code")) & ")"
        End If

        Dim stationState As Boolean = True
        SyncLock mSyncLock
            If mGroupsState.Contains(stationKey) Then
                stationState = mGroupsState.Item(stationKey).state
            End If
        End SyncLock

        Dim stationGroup As New uiGROUP(stationKey, stationState, station, Nothing)

        SetSubGroup(complex, station, stationGroup, "subordinated", mask)
        SetSubGroup(complex, station, stationGroup, "docked", mask)
        SetSubGroup(complex, station, stationGroup, "buildtasks", mask)


        ' Old exclamations are removed before Analyzer_Station_SignState runs.
        If station.Item("analyzer.exclamations") IsNot Nothing Then
            station.Item("analyzer").RemoveSubNodes(New String() {"exclamations"})
        End If

        Analyzer_Station_SignState(station)

        GetStationLoadoutInfo(station)

        ' A station is skipped only when neither its name nor its id matches the mask and no
        ' subgroup kept any item.
        If FilterMaskChecked(stationName, CStr(station("id")), mask) = False And stationGroup.Items.Count = 0 Then
            Exit Sub
        End If


        SetGroup(stationKey, stationState, False)


        If uiSORT_METHOD = uiSortMethods.Name Or uiSORT_METHOD = uiSortMethods.None Then
            stationKey = stationName & "_" & stationKey
        End If

        ' SortedList is not thread-safe and throws on a duplicate key, so the add is locked.
        SyncLock mSyncLock
            sortedStations.Add(stationKey, stationGroup)
        End SyncLock

        Dim st As New SortedList(Of String, uiGROUP)


        For Each group As xml_node In station.item("calculator.groups").Nodes

            Dim gkey As String = station.item("key") & "_" & group("id")

            Dim state As Boolean = True

            SyncLock mSyncLock
                If mGroupsState.Contains(gkey) Then
                    state = mGroupsState.Item(gkey).state
                End If
            End SyncLock

            ' Cloned so localizing name and info does not change the station's own calculator
            ' node.
            Dim c_group As xml_node = group.Clone(True, True)

            c_group("name") = Languages.GetText(c_group.Item("name"))

            ' Numeric info is kept as is; other text is localized.
            If IsNumeric(c_group.Item("info")) = False Then
                c_group("info") = Languages.GetText(c_group.Item("info"))
            End If

            Dim cgroup As New uiGROUP(gkey, state, c_group, Nothing)


            ' The sort key orders groups by index, then info, then id.
            gkey = c_group("index") & "_" & c_group("info") & "_" & c_group("id")

            ' Inserting "000" places this group before same-index groups whose info sorts after
            ' "000".
            If group("id") = "landmarks_player_hq_01_research_macro" Then gkey = c_group("index") & "_000_" & c_group("info") & "_" & c_group("id")

            st.Add(gkey, cgroup)
        Next

        ' Items are keyed by the group Id, which is the station key plus group id.
        For Each s As KeyValuePair(Of String, uiGROUP) In st
            stationGroup.Items.Add(s.Value, s.Value.Id)
        Next

    End Sub

    Public Delegate Sub ExclamationsUpdatedEventHandler()


  ''' <summary>
  ''' Cleared once GetStationsGroups has finished rebuilding mGroups.
  ''' </summary>
  Private mNeedUpdateGroups As Boolean ' bool flag need update groups 
  ''' <summary>
  ''' Lock object shared by the station tasks around mGroupsState reads and sortedStations adds. It
  ''' must be non-Nothing before GetStationsGroups runs, because SyncLock on Nothing throws.
  ''' </summary>
  Private mSyncLock As Object

End Class
