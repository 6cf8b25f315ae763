Imports System.Collections
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Windows.Forms

''' <summary>
''' Holds the parsed terraforming tree in a shared field and turns it into grouped, sorted, filtered
''' project lists for display. load_Terraforming parses the library file with collector rules, then
''' merges extension diffs into the stats and projects collections. It must run before
''' GetTerraformingList, which indexes Terraforming directly. GetTerraformingList buckets projects
''' by their group attribute and sorts each bucket and the groups by id or by translated name. It
''' then keeps only projects that pass the text mask and drops groups left empty.
''' </summary>
Module module_terraforming

  ''' <summary>
  ''' Nothing until loading succeeds, and set back to Nothing if any loading step throws.
  ''' </summary>
  Public Terraforming As xml_node = Nothing

  '--------------------    LOADING

  Public Function load_Terraforming()
    Try
      Dim rules As New xml_rules("terraforming")
      Dim pattern As String() = {"", "stats", "stats.stat", "projectgroups", "projects", "projects.project.conditions", "projects.project.effects",
                                 "projects.project.resources", "projects.project.deliveries", "projects.project.sideeffects", "projects.project.removedprojects",
                                 "projects.project.blockedprojects", "projects.project.rebates"}
      rules.Collector = pattern
      ' Element (1) of the parse result is stored as the root whose children are indexed by name
      ' below.
      Terraforming = module_xml.parse_xml_data(data.data_GetData(data.data_GetDataFile("libraries\terraforming"), True), rules, Nothing)(1)
      pattern = {"", "stats", "stats.stat", "stat"}
      ' Stats diffs are matched by their id attribute, with pattern paths relative to the stats
      ' node.
      ext.Extensions_Add_Diffs(Terraforming("stats").Nodes, "/terraforming/stats", "libraries\terraforming", pattern, True, False, "id", Nothing, 2, Nothing, Nothing)
      pattern = {"", "project.conditions", "project.effects",
                 "project.resources", "project.deliveries", "project.sideeffects", "project.removedprojects",
                 "project.blockedprojects", "project.rebates"}
      ext.Extensions_Add_Diffs(Terraforming("projects").Nodes, "/terraforming/projects", "libraries\terraforming", pattern, True, False, "id", Nothing, 2, Nothing, Nothing)
    Catch e As Exception
      Terraforming = Nothing
    End Try
    ' Returns True even after a failure, so callers must test Terraforming for Nothing instead.
    Return True
  End Function

  '--------------------    DATA

  Public Function GetTerraformingList(Optional mask As String = Nothing, Optional mGroupsState As Collection = Nothing) As Collection
    Dim t = New Stopwatch
    t.Start()

    Dim groups As New Collection
    Dim Groups_ As Collection = Terraforming("projectgroups").Nodes
    Dim Projects_ As Collection = Terraforming("projects").Nodes

    ' An empty mask means no filtering; any other mask is lowercased once before being passed to
    ' CheckFilterMask.
    If (mask IsNot Nothing) AndAlso (mask.Length = 0) Then mask = Nothing
    If mask IsNot Nothing Then mask = mask.ToLower

    Dim ggs As New SortedList(Of String, ui_draw.uiGROUP)

    For Each Group As xml_node In Groups_
      Dim gi As String = Group("id")
      Dim gc As Boolean = True
      If mGroupsState IsNot Nothing Then
        ' A group missing from the saved states keeps the default True; a saved entry replaces it.
        If mGroupsState.Contains(gi) Then
          gc = mGroupsState(gi).state
        End If
      End If
      Dim group_item = New ui_draw.uiGROUP(gi, gc, Group, Nothing)

      Dim ts As New SortedList(Of String, xml_node)
      For Each project As xml_node In Projects_
        If project("group") = gi Then
          Dim k As String = project("id")
          ' When sorting by name, the id is appended so that equal translated names still give
          ' distinct keys, e.g. name "Alpha" with id "a1" gives "Alpha_a1". A repeated id within
          ' one group makes SortedList.Add throw.
          If ui_draw.uiSORT_METHOD = ui_draw.uiSortMethods.Name Then
            k = Languages.GetText(project("name")) & "_" & k
          End If
          ts.Add(k, project)
        End If
      Next
      ' Walks the projects in key order, so the items are added already sorted.
      For Each kvp As KeyValuePair(Of String, xml_node) In ts
        Dim project = kvp.Value
        Dim t1 = Languages.GetText(project("name"))
        If main.CheckFilterMask(mask, project, t1) Then
          ' Items are keyed by project id, which lets callers look a project up in its group.
          group_item.Items.Add(project, project("id"))
        End If
      Next

      If ui_draw.uiSORT_METHOD = ui_draw.uiSortMethods.Name Then
        ' gi is reused only as the sort key; group_item already carries the real id.
        gi = Languages.GetText(Group("name")) & "_" & Group("id")
      End If
      ggs.Add(gi, group_item)
    Next

    For Each kvp As KeyValuePair(Of String, ui_draw.uiGROUP) In ggs
      Dim group_item = kvp.Value
      ' Groups that have no matching projects are left out, so a mask that matches nothing hides
      ' every group.
      If group_item.Items.Count > 0 Then groups.Add(group_item, group_item.Id)
    Next

    ' Callers receive Nothing rather than an empty collection.
    If groups.Count = 0 Then groups = Nothing

    t.Stop()
    Return groups
  End Function

End Module
