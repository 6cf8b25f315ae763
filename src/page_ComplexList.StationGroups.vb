Imports System.Windows.Forms
Imports System.Windows.Forms.ListView
Imports System.Drawing
Imports System.Drawing.Graphics
Imports System.Drawing.Brushes
Imports System.Drawing.Drawing2D
Imports System.Threading
Imports System.Runtime.InteropServices

Partial Public Class page_ComplexList : Inherits ui_Page_Template

  Public Delegate Sub ExclamationsUpdatedEventHandler()


#Region "Filling ListView"
  ''' <summary>
  ''' Rebuilds mGroups from scratch. Each complex gets a group, its five complex-level subgroups and
  ''' its stations are built as parallel tasks, and the complexes are then re-added in sorted order.
  ''' </summary>
  Private Sub GetStationsGroups(Optional mask As String = Nothing)

    ' Caps how many tasks are in flight at once for each complex.
    Dim threadsCount As Integer = Environment.ProcessorCount
    Dim watch As New Stopwatch
    watch.Start()
    ' сброс списка
    mGroups = New Collection
    Dim sortedComplexes As New SortedList(Of String, uiGROUP)
    Dim stationsCount As Integer = 0
    Dim stationsCountComplete As Integer = 0
    For Each complexNode As xml_node In Complexes
      ' Этап1 - получаем группу комплекса
      Dim complexId As String = complexNode("key")
      Dim enabled As Boolean = True
      ' Keeps the expanded or collapsed state a group had before the rebuild; new groups start
      ' enabled.
      If mGroupsState.Contains(complexId) Then enabled = mGroupsState(complexId).state
      ' создаем группу
      Call SetGroup(complexId, enabled, True)
      ' Reads the group that SetGroup stored under the raw key, before complexId is rewritten into
      ' a sort key below.
      Dim complexGroup As uiGROUP = mGroups(complexId)
      complexGroup.Tag = complexNode
      ' формируем название с соблюдением сортировки
      If uiSORT_METHOD = uiSortMethods.Name Or uiSORT_METHOD = uiSortMethods.None Then
        ' The zero-padded index keeps text order equal to numeric order, so index 7 becomes
        ' "000007" and sorts before "000012". The trailing key keeps equal names from colliding in
        ' the SortedList.
        complexId = Languages.GetText(complexNode("name")) & " " & Format(complexNode("nameindex"), "000000") & "_" & complexId
      End If


      Dim taskList As New List(Of Task)()
      ' Этап2 - получаем подсоединенные модули
      Dim stations As Collection = GetPlayerStations(complexNode)
      stationsCount += stations.Count

      ' i counts up from -5. Iterations with i = -4 to 0 start the five complex-level subgroups,
      ' and i = 1 to stations.Count start the stations, so a complex with 2 stations runs 7
      ' iterations.
      Dim i As Integer = -(3 + 2)
      Dim complexSubGroups As New SortedList(Of String, uiGROUP)

      ' Seeds the list with threadsCount empty tasks so the first WaitAny has something to wait
      ' on. After that, each finished task is swapped for one new work task, so at most
      ' threadsCount run at a time.
      For th As Integer = 1 To threadsCount
        Dim th1 As New Task(Sub(Params)
                            End Sub, {th})
        th1.Start()
        taskList.Add(th1)
      Next
      While i < stations.Count
        ' WaitAny returns the index of a finished task, which is removed before its replacement is
        ' added.
        Dim iEnd As Integer = Task.WaitAny(taskList.ToArray)
        taskList(iEnd).Dispose()
        taskList.Remove(taskList(iEnd))
        ' Этап3 - получаем группы станций
        Dim stationTask As Task = Nothing
        i += 1
        Select Case i
          Case -(3 + 2) + 1
            ' "diplomacy"
            stationTask = New Task(Sub()
                                     Call SetSubGroup(complexNode, complexNode, complexGroup, "diplomacyships", mask)
                                   End Sub)
          Case -(3 + 1) + 1
            ' ships
            stationTask = New Task(Sub()
                                     Call SetSubGroup(complexNode, complexNode, complexGroup, "fleets", mask)
                                   End Sub)
          Case -3 + 1
            ' isolated ships
            stationTask = New Task(Sub()
                                     Call SetSubGroup(complexNode, complexNode, complexGroup, "unassigned", mask)
                                   End Sub)
          Case -2 + 1
            ' lasertowers
            stationTask = New Task(Sub()
                                     Call SetSubGroup(complexNode, complexNode, complexGroup, "lasertowers", mask)
                                   End Sub)
          Case -1 + 1
            ' constructions
            stationTask = New Task(Sub()
                                     Call SetSubGroup(complexNode, complexNode, complexGroup, "constructed", mask)
                                   End Sub)
          Case Else
            ' подсоединяем станции
            stationsCountComplete += 1
            ' vars for thread
            Dim eStationNode As xml_node = stations(i)
            stationTask = New Task(Sub(param)
                                     Dim station As xml_node = param(0)
                                     Call AddStationGroup(eStationNode, complexNode, mask, complexSubGroups)
                                   End Sub, New xml_node() {eStationNode})
        End Select

        stationTask.Start()
        taskList.Add(stationTask)
      End While
      ' Waits for the tasks still running, including any empty seed tasks, before their results
      ' are read.
      If taskList.Count > 0 Then
        Task.WaitAll(taskList.ToArray)
        For Each ts In taskList
          ts.Dispose()
        Next
        taskList.Clear()
      End If

      ' put stations in complex groups
      For Each kvp In complexSubGroups
        ' The SortedList hands over stations in sort-key order, but each item is keyed by its raw
        ' station key.
        complexGroup.Items.Add(kvp.Value, kvp.Value.Tag("key"), Nothing, Nothing)
      Next
      ' With a mask, complexes where nothing matched are dropped; without one, every complex is
      ' kept.
      If mask Is Nothing Then
        sortedComplexes.Add(complexId, complexGroup)
      Else
        If complexGroup.Items.Count > 0 Then sortedComplexes.Add(complexId, complexGroup)
      End If
    Next

    ' список отсортирован загоняем данные в основные группы
    ' список групп сброшен
    mGroups = New Collection
    ' список отсортирован загоняем данные в основные группы
    For Each kvp In sortedComplexes
      ' Re-adds the complexes in sorted order, keyed by the raw key from the node rather than the
      ' sort key.
      mGroups.Add(kvp.Value, kvp.Value.Tag("key"), Nothing, Nothing)
    Next

    mNeedUpdateGroups = False
    GC.Collect()
    watch.Stop()
#If DEBUG Then
    Debug.WriteLine($"Stations count = {stationsCountComplete}, time = {watch.ElapsedMilliseconds} msec")
#End If

  End Sub

  ''' <summary>
  ''' Runs on a worker task for each station. It builds the station group and its subgroups, filters
  ''' it, and adds it to sortedStations under the shared lock.
  ''' </summary>
  Private Sub AddStationGroup(station As xml_node, complex As xml_node, mask As String, ByRef sortedStations As SortedList(Of String, uiGROUP))
    ' формируем группу
    Dim mEnabled As Boolean = True
    Dim mGroupId As String = station("key")
    Dim mStationName As String = GetStationName(station, False, True, True)
    If station("code") IsNot Nothing Then mStationName &= " (" & station("code") & ")"

    ' сортируем станции по фракциям
    Dim subGroups2 As New SortedList(Of String, uiGROUP)
    Dim stationGroup As uiGROUP
    ' обновляем статус группы
    SyncLock mSyncLock
      ' mGroupsState is read by several tasks at once, hence the lock.
      If mGroupsState.Contains(mGroupId) Then
        mEnabled = mGroupsState(mGroupId).state
      End If
    End SyncLock

    stationGroup = New uiGROUP(mGroupId, mEnabled, station, Nothing)

    ' The subgroups are built before the filter below, because a station whose own name fails the
    ' mask is still kept when any subgroup has items.
    Call SetSubGroup(complex, station, stationGroup, "subordinated", mask) ' "subordinated"
    Call SetSubGroup(complex, station, stationGroup, "docked", mask)
    Call SetSubGroup(complex, station, stationGroup, "buildtasks", mask)

    ' после генерации групп удаляем нода с исключениями т.к. они проверены в групповом фильтре
    If station("analyzer.exclamations") IsNot Nothing Then
      station("analyzer").RemoveSubNodes({"exclamations"})
    End If

    ' These run before the filter, so stations that get filtered out are processed too.
    Analyzer_Station_SignState(station)
    GetStationLoadoutInfo(station)

    ' фильтруем
    ' ver 2.05 фильтр не действует на станции
    If FilterMaskChecked(mStationName, station("id"), mask) = False And
       stationGroup.Items.Count = 0 Then Exit Sub

    ' устанавливаем статус
    Call SetGroup(mGroupId, mEnabled, False)

    ' формируем название группы
    If uiSORT_METHOD = uiSortMethods.Name Or uiSORT_METHOD = uiSortMethods.None Then
      ' Station name first, then the unique key, so stations sort by name without duplicate keys.
      mGroupId = mStationName & "_" & mGroupId
    End If
    SyncLock mSyncLock
      ' SortedList.Add throws on a duplicate key, which the trailing station key prevents.
      sortedStations.Add(mGroupId, stationGroup)
    End SyncLock

    ' сортируем подгруппы
    Dim mEnabled2 As Boolean
    Dim subGroupId As String
    Dim subGroup As uiGROUP
    Dim calculatorGroup As xml_node
    For Each calculatorGroupNode As xml_node In station("calculator.groups").Nodes
      ' This id is the key for saved state and for Items. It differs from the sort key built
      ' further down.
      subGroupId = station("key") & "_" & calculatorGroupNode("id")
      mEnabled2 = True
      ' обновляем статус группы
      SyncLock mSyncLock
        If mGroupsState.Contains(subGroupId) Then
          mEnabled2 = mGroupsState(subGroupId).state
        End If
      End SyncLock

      ' Working on a clone means translating name and info below leaves the source node untouched.
      calculatorGroup = calculatorGroupNode.Clone(True, True)
      calculatorGroup("name") = Languages.GetText(calculatorGroup("name"))
      ' Numeric info is kept as it is so it still sorts as a number; text info is translated.
      If Not IsNumeric(calculatorGroup("info")) Then calculatorGroup("info") = Languages.GetText(calculatorGroup("info"))
      subGroup = New uiGROUP(subGroupId, mEnabled2, calculatorGroup, Nothing)

      ' Sort key is index, info, then id, so groups order by index first, then by info.
      subGroupId = calculatorGroup("index") & "_" & calculatorGroup("info") & "_" & calculatorGroup("id")
      ' hotfix
      If calculatorGroupNode("id") = "landmarks_player_hq_01_research_macro" Then
        ' Inserting "_000_" places this group ahead of those with the same index whose info text
        ' sorts after "000".
        subGroupId = calculatorGroup("index") & "_000_" & calculatorGroup("info") & "_" & calculatorGroup("id")
      End If
      ' Add throws if two groups produce the same sort key.
      subGroups2.Add(subGroupId, subGroup)
    Next

    ' загоняем группы 
    For Each kvp In subGroups2
      ' Groups enter in sort order but are keyed by their state id.
      stationGroup.Items.Add(kvp.Value, kvp.Value.Id, Nothing, Nothing)
    Next

  End Sub

#End Region


End Class
