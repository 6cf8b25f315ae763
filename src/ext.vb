' Loads extension packs from an extensions folder, merges their XML data and "add" patches into
' collections the caller passes in, and draws a hover tooltip for each pack. Extensions_Init must
' run first, because it fills the shared Extensions collection in date order and both merge
' routines walk that collection, so later packs override or extend earlier ones.
' Extensions_Add_Data merges whole nodes through ext_Add_Node. Extensions_Add_Diffs applies "add"
' patches, finds their targets with ext_GetTargetNode, and writes per-pack counts back into each
' pack's Data. The tooltip Popup and Draw handlers read those counts from the Extension held in
' the ToolTip's Tag.
Imports System.Windows.Forms
Imports System.Drawing

Module ext

#Region "Script Classes and Structures"

  ''' <summary>
  ''' One loaded pack: its id, the folder it was found in, its parsed content.xml node (which also
  ''' collects the counts written by Extensions_Add_Diffs) and the image shown in its tooltip.
  ''' </summary>
  Class Extension
    Public Id As String
    Public Folder As String
    Public Data As xml_node
    Public Image As Bitmap
    Public Focused As Boolean
    Public DrawRect As Rectangle

    Public Function Description() As String
      ' Returns Nothing when no content node is attached.
      Description = Nothing
      If Me.Data Is Nothing Then Exit Function

      ' Starts from the node's own description, then lets a child whose language attribute equals
      ' Languages.Current override it; if several children match, the last one wins.
      Description = Me.Data("description")

      If Me.Data.Nodes IsNot Nothing AndAlso Me.Data.Nodes.Count > 0 Then
        For Each item As xml_node In Me.Data.Nodes
          If item("language") = Languages.Current Then Description = item("description")
        Next
      End If
    End Function


  End Class

  ''' <summary>
  ''' Serves as a skip rule (Attribute plus Pattern) or a replacement rule (plus Replacment) in
  ''' ext_Add_Node; the match is a substring test on the attribute's string value.
  ''' </summary>
  Class XMLNodeParams
    Public Attribute As String
    Public Pattern As String
    Public Replacment As String

    Public Sub New(attribute As String, pattern As String, Optional ByVal replacment As String = Nothing)
      Me.Attribute = attribute
      Me.Pattern = pattern
      Me.Replacment = replacment
    End Sub
  End Class

#End Region
#Region "Script Globals"




  ''' <summary>
  ''' Keyed by pack Id and ordered by pack date; Extensions_Add_Data and Extensions_Add_Diffs
  ''' iterate it, so it has to be filled by Extensions_Init before either of them runs.
  ''' </summary>
  Public Extensions As Collection = Nothing

#End Region
#Region "Script Functions"

  Public ActiveExtension As Extension = Nothing

#End Region
#Region "Script Methods"

  Public Function Extensions_Init(ByVal location As String) As Boolean

    ' Reset before any check, so a missing folder leaves an empty collection rather than Nothing,
    ' and the merge loops then simply do nothing.
    Extensions = New Collection
    Const extensions_Id As String = "extensions"
    Dim extension_data_path As String = location & "\" & extensions_Id

    If Not IO.Directory.Exists(extension_data_path) Then Return False

    ' Packs are ordered by their date attribute. A second pack with the same date is placed
    ' after the first one.
    Dim sortedExtensions As New SortedList(Of String, Extension)

    Try

      ' Each direct subfolder is one candidate pack; nested folders are not searched.
      For Each dir_path As String In IO.Directory.GetDirectories(extension_data_path, "*", IO.SearchOption.TopDirectoryOnly)

        Dim filename_xml As String = Right(dir_path, dir_path.Length - InStrRev(dir_path, "\"))

        If IO.File.Exists(dir_path & "\content.xml") Then
          Dim content_xml As xml_node = Nothing

          Dim rules As New xml_rules("content") With { _
            .Collector = New String() {""}}

          Try
            ' The file's first parsed node is taken as the content node; a parse error or an empty
            ' result throws, and the Catch turns that into a skipped folder.
            content_xml = parse_xml_data(IO.File.ReadAllText(dir_path & "\content.xml"), rules, Nothing)(1)
          Catch ex As Exception
            content_xml = Nothing
          End Try
          ' A folder only becomes a pack when its content node has an id and a name and is
          ' enabled.
          If content_xml Is Nothing OrElse (content_xml("id") Is Nothing Or content_xml("name") Is Nothing) _
                                                OrElse content_xml("enabled") <> 1 Then Continue For

          ' Dependency children are removed before the node is stored as Data, so Description's
          ' walk over the child nodes does not meet them.
          content_xml.RemoveSubNodes({"dependency"})

          Dim hasImage As Boolean = False
          Dim dlcImage As Bitmap = Nothing

          ' Only the ids listed here get an image and become packs; any other enabled folder is
          ' dropped.
          Select Case content_xml("id")
            Case "ego_dlc_terran"
              hasImage = True
              dlcImage = My.Resources.ego_dlc_terran

            Case "ego_dlc_split"
              hasImage = True
              dlcImage = My.Resources.ego_dlc_split

            Case "ego_dlc_pirate"
              hasImage = True
              dlcImage = My.Resources.ego_dlc_pirate

            Case "ego_dlc_boron"
              hasImage = True
              dlcImage = My.Resources.ego_dlc_boron

            Case "ego_dlc_ventures"
              hasImage = True
              dlcImage = My.Resources.ego_dlc_ventures
              ' Side effect on a shared flag: it is set as soon as this pack is found, not reset
              ' elsewhere in this function.
              globalVenturesEnabled = True

            Case "ego_dlc_timelines"
              hasImage = True
              dlcImage = My.Resources.ego_dlc_timelines

            Case "ego_dlc_mini_01"
              hasImage = True
              dlcImage = My.Resources.ego_dlc_mini_01

            Case "ego_dlc_mini_02"
              hasImage = True
              dlcImage = My.Resources.ego_dlc_mini_02

          End Select

          If hasImage Then
            Dim dlc As New Extension
            dlc.Id = content_xml("id")
            ' Built with backslashes as the catalog index writes Storage, which the loaders compare
            ' it with (GetDirectories may join with "/" elsewhere than on Windows).
            dlc.Folder = extension_data_path & "\" & IO.Path.GetFileName(dir_path)
            dlc.Data = content_xml
            dlc.Image = dlcImage

            Dim dateKey As String = content_xml("date")
            ' Keys compare as text, so adding a space gives a longer key with the same prefix that
            ' sorts just after it; for example, a second "2023" becomes "2023 " and a third
            ' becomes "2023  ".
            Do While sortedExtensions.ContainsKey(dateKey)
              dateKey &= " "
            Loop
            sortedExtensions.Add(dateKey, dlc)
          End If

        End If
      Next

      For Each item As KeyValuePair(Of String, Extension) In sortedExtensions
        ' A second pack with an Id already present makes Add throw; the outer Catch then returns
        ' False, with Extensions holding only the packs added before it.
        Extensions.Add(item.Value, item.Value.Id)
      Next

    Catch ex As Exception
      Return False
    End Try

    Return True

  End Function
  Public Sub Extensions_Add_Data(ByRef parent As Collection, ByVal dataPath As String, ByVal rules As xml_rules,
                                 Optional ByVal log As Boolean = False,
                                 Optional ByVal replacments As Collection = Nothing,
                                 Optional ByVal skips As Collection = Nothing,
                                 Optional ByVal keyAttributte As String = Nothing, Optional ByVal tab As Integer = 0, Optional ByVal fileNamePatterns As String = Nothing)

    If parent Is Nothing Or dataPath Is Nothing Or rules Is Nothing Then Exit Sub

    Dim nodeParsed As Collection
    Dim nodeReplacedCount As Long
    Dim nodeAddedCount As Long

    ' Packs are merged in load order, so with a key attribute a later pack's node replaces an
    ' earlier one's.
    For Each dlc As Extension In Extensions


      nodeReplacedCount = 0
      nodeAddedCount = 0

      If fileNamePatterns IsNot Nothing Then

        ' With a name pattern, every pack file under the data path whose name contains the pattern
        ' is merged; a pack with no match is skipped.
        Dim data_files As Collection = Extension_Get_Files(dlc.Id, dataPath, fileNamePatterns)
        If data_files Is Nothing Then Continue For

        For Each dataFile As data_File In data_files
          nodeParsed = parse_xml_data(data_GetData(dataFile), rules, Nothing)

          ext_Add_Node(parent, nodeParsed, nodeAddedCount, nodeReplacedCount, replacments, skips, keyAttributte)

        Next

      Else
        ' Without a pattern, only the single file at this exact path in the loaded file table is
        ' used.
        Dim path As String = "extensions\" & dlc.Id & "\" & dataPath
        If data.data_Files.Contains(path) Then

          nodeParsed = parse_xml_data(data_GetData(data.data_Files(path)), rules, Nothing)

          Dim macro As String = Nothing
          ' Only macro index entries are stamped with the pack id as their patch attribute.
          If dataPath = "index\macros" Then macro = dlc.Id

          ext_Add_Node(parent, nodeParsed, nodeAddedCount, nodeReplacedCount, replacments, skips, keyAttributte, macro)
        End If
      End If
    Next
  End Sub
  Public Sub Extensions_Add_Diffs(ByRef parent As Collection, ByVal parentId As String, ByVal dataPath As String,
                                  Optional ByVal collectors As IList(Of String) = Nothing,
                                  Optional ByVal log As Boolean = False,
                                  Optional ByVal stepLog As Boolean = False,
                                  Optional ByVal keyAttributte As String = Nothing, Optional ByVal fileNamePatterns As String = Nothing,
                                  Optional ByVal tabs As Integer = 2,
                                  Optional ByVal undefined As Collection = Nothing, Optional ByVal skipNodes As IList(Of String) = Nothing)


    If parent Is Nothing Or parentId Is Nothing Or dataPath Is Nothing Then Exit Sub

    ' Each parsed top-level node is one "add" patch whose sel attribute names the location it
    ' extends.
    Dim rules_add As New xml_rules("add")

    If collectors IsNot Nothing Then rules_add.Collector = collectors
    If skipNodes IsNot Nothing Then rules_add.SkipNodes = skipNodes


    For Each dlc As Extension In Extensions

      Dim nodeReplacedCount As Long = Nothing
      Dim nodeAddedCount As Long = Nothing

      Dim data_dlc As data_File

      ' An exact path match takes priority; otherwise only the first file matching the name
      ' pattern is used.
      If data.data_Files.Contains("extensions\" & dlc.Id & "\" & dataPath) Then
        data_dlc = data.data_Files("extensions\" & dlc.Id & "\" & dataPath)
      Else
        Dim data_files As Collection = Extension_Get_Files(dlc.Id, dataPath, fileNamePatterns)
        If data_files Is Nothing Then Continue For

        data_dlc = data_files(1)
      End If


      Dim nodeData As Collection = parse_xml_data(data_GetData(data_dlc), rules_add, Nothing)
      Dim parentNodes As Collection = Nothing

      For Each node As xml_node In nodeData
        If node.Name <> "add" Then Stop

        ' sel must contain parentId. An exact match adds the children straight into parent. A
        ' longer sel is read as a path under parent, for example parentId "/wares" and sel
        ' "/wares/ware[@id='abc']/production" give "ware[@id='abc']/production".
        If node("sel").Contains(parentId) Then
          If node("sel") = parentId Then
            parentNodes = parent
            nodeReplacedCount += node.Nodes.Count

          Else
            Dim patch_parentId As String = Replace(node("sel"), parentId, "")
            ' Drops the separator left at the front once parentId has been removed.
            If patch_parentId.Length > 0 Then patch_parentId = Right(patch_parentId, patch_parentId.Length - 1)

            If Not patch_parentId.Contains("") Then Continue For

            Dim target As xml_node = ext_GetTargetNode(patch_parentId, parent)

            If target Is Nothing Then
              ' Patches whose target cannot be found are handed back through undefined instead of
              ' being applied.
              If undefined IsNot Nothing Then undefined.Add(node)

              Continue For
            End If

            parentNodes = target.Nodes
            ' Counts the targeted patches; only nodeReplacedCount, the number of top-level
            ' children added, is written back to the pack's Data below.
            nodeAddedCount += 1

          End If

          If parentNodes IsNot Nothing Then

            For Each subnode As xml_node In node.Nodes

              ' Wares, factions, projects and every child under an equipmentmods parent are
              ' stamped with the pack id, so later code can tell which pack supplied them.
              Select Case subnode.Name
                Case "ware"
                  subnode("patch") = dlc.Id

                Case "faction"
                  subnode("patch") = dlc.Id

                Case "project"
                  subnode("patch") = dlc.Id

              End Select

              If parentId.Contains("equipmentmods") Then


                subnode("patch") = dlc.Id

              End If

              If keyAttributte IsNot Nothing AndAlso subnode(keyAttributte) IsNot Nothing Then
                ' Unlike ext_Add_Node, an existing key is kept: the clashing child is not added,
                ' and the whole enclosing add node is put into undefined.
                If Not parentNodes.Contains(subnode(keyAttributte)) Then
                  parentNodes.Add(subnode, subnode(keyAttributte))
                Else
                  If undefined IsNot Nothing Then undefined.Add(node)
                End If
              Else
                parentNodes.Add(subnode)
              End If

            Next


          End If
        End If
      Next

      ' These counts feed the tooltip rows; each call for one of these parents overwrites the
      ' pack's previous value.
      Select Case parentId
        Case "/factions"
          dlc.Data("factions") = nodeReplacedCount

        Case "/wares"
          dlc.Data("wares") = nodeReplacedCount

        Case "/terraforming/projects"
          dlc.Data("terraforming") = nodeReplacedCount

      End Select

      If parentId.Contains("equipmentmods") Then
        With dlc.Data
          ' Equipment mods accumulate instead, so separate calls for different equipmentmods
          ' parents add up; for example, calls adding 3 and then 4 children leave 7.
          .Item("equipmentmods") = .Item("equipmentmods") + nodeReplacedCount

        End With
      End If
    Next

  End Sub
  ''' <summary>
  ''' Resolves a relative patch path against a collection of nodes and returns Nothing whenever any
  ''' part fails to match.
  ''' </summary>
  Private Function ext_GetTargetNode(ByVal path As String, ByVal target As Collection) As xml_node
    If path Is Nothing Then Return Nothing

    If Not path.Contains("[@id=") Then

      Dim node As xml_node = Nothing

      ' A plain name selects the first node in the collection with that name.
      For Each item In target
        If TypeOf item Is xml_node Then
          node = item

          If node.Name = path Then Return node

        End If
      Next

      Return Nothing

    Else

      ' The first segment gives the key and the expected node name, and the later segments are
      ' joined with dots; for example, "ware[@id='abc']/a/b" yields key "abc", name "ware" and
      ' "a.b".
      Dim tags As String() = path.Split("/")
      Dim path_id As String = Nothing
      Dim path_to_param As String = Nothing ' path to parameter
      Dim node_name As String = Nothing
      Dim tag As String = Nothing

      For i As Integer = 0 To tags.Length - 1
        tag = tags(i)

        If i = 0 Then
          ' The position is measured in the first segment but applied to the whole path, which is
          ' valid because that segment is the start of the path; the text up to the next quote is
          ' the key.
          path_id = Mid(path, InStr(tag, "'") + 1)
          path_id = Left(path_id, InStr(path_id, "'") - 1)

          node_name = Left(tag, InStr(tag, "[@id=") - 1)
        Else
          If path_to_param IsNot Nothing AndAlso path_to_param.Length > 0 Then path_to_param = path_to_param & "."

          path_to_param &= tag

        End If
      Next

      If path_id Is Nothing Or node_name Is Nothing Then Return Nothing

      If target.Contains(path_id) Then

        Dim ret As xml_node = Nothing

        ret = target(path_id)

        ' The keyed node must also carry the expected name, otherwise the lookup fails.
        If ret.Name <> node_name Then Return Nothing

        ' If the node yields a value for the joined name, that value is returned; otherwise the
        ' keyed node itself is returned.
        If path_to_param IsNot Nothing AndAlso ret(path_to_param) IsNot Nothing Then ret = ret(path_to_param)

        Return ret
      Else
        Return Nothing
      End If


    End If

  End Function
  ''' <summary>
  ''' Merges parsed nodes into parent and updates the caller's counters through ByRef arguments.
  ''' </summary>
  Private Sub ext_Add_Node(ByRef parent As Collection, ByVal data As Collection, ByRef nodeReplacedCount As Long,
                           ByRef nodeAddedCount As Long, Optional ByVal replacments As Collection = Nothing,
                           Optional ByVal skips As Collection = Nothing, Optional ByVal keyAttributte As String = Nothing, Optional ByVal patchId As String = Nothing)

    If parent Is Nothing Or data Is Nothing Then Exit Sub

    For Each node As xml_node In data

      If skips IsNot Nothing Then
        Dim skiped As Boolean = False

        Dim tag As String = Nothing

        ' The first matching skip rule drops the node completely, so a skipped node is neither
        ' added nor counted.
        For Each skip As XMLNodeParams In skips
          If node(skip.Attribute) IsNot Nothing AndAlso TypeOf node(skip.Attribute) Is String Then
            tag = node(skip.Attribute)

            If tag.Contains(skip.Pattern) Then
              skiped = True
              Exit For
            End If
          End If
        Next

        If skiped Then Continue For
      End If

      If replacments IsNot Nothing Then

        Dim tag As String = Nothing

        ' Rules are applied in order to the current attribute value, so a later rule sees the text
        ' an earlier rule produced.
        For Each replacment As XMLNodeParams In replacments

          If node(replacment.Attribute) IsNot Nothing AndAlso TypeOf node(replacment.Attribute) Is String Then
            tag = node(replacment.Attribute)

            If tag.Contains(replacment.Pattern) Then
              node(replacment.Attribute) = Replace(node(replacment.Attribute), replacment.Pattern, replacment.Replacment)
            End If
          End If
        Next

      End If

      If patchId IsNot Nothing Then node("patch") = patchId

      If keyAttributte IsNot Nothing And node(keyAttributte) IsNot Nothing Then
        ' Removing and then re-adding under the same key lets the later node win and moves it to
        ' the end of parent; each such removal is counted as a replacement.
        If parent.Contains(node(keyAttributte)) Then
          parent.Remove(node(keyAttributte))

          nodeReplacedCount += 1
        End If

        parent.Add(node, node(keyAttributte))
      Else
        parent.Add(node)

      End If

      ' Counts every node that was added, replacements included.
      nodeAddedCount += 1
    Next
  End Sub

  Public Function Extension_Get_Files(ByVal extensionId As String, ByVal dataPath As String, ByVal fileNamePatterns As String) As Collection
    If extensionId Is Nothing Or dataPath Is Nothing Then Return Nothing

    Extension_Get_Files = New Collection

    For Each file As data_File In data.data_Files
      ' Both tests are substring matches, so a data path or pattern can match more files than its
      ' exact name.
      If file.Path.Contains("extensions\" & extensionId & "\" & dataPath) AndAlso
        file.Name.Contains(fileNamePatterns) Then Extension_Get_Files.Add(file)
    Next

    ' Returns Nothing instead of an empty collection; callers test for Nothing to skip the pack.
    If Extension_Get_Files.Count = 0 Then Extension_Get_Files = Nothing
  End Function

  Public Function Extension_GetToolTip_Size(ByVal extension As Extension) As Size
    ' A 5-pixel margin on each side of the image sets the width, and the description wraps to
    ' width - 10, the same width the Draw handler uses.
    Dim width As Integer = extension.Image.Width + 10
    Dim ret As New Size(width, extension.Image.Height + 5)
    ' Heights mirror Extension_ToolTip_Draw: the 5-pixel top margin, the title row, the 5-pixel
    ' gaps, and a description measured with the same font. The 11 rows are author, date, version
    ' and the eight counts, so adding or removing a row there means changing this count.
    ret.Height += 10 + uiSIZE_CELL_HEIGHT + 5

    Dim g As Graphics = Form_Main.CreateGraphics
    ret.Height += g.MeasureString(extension.Description, uiF_NORMAL, width - 10).Height + 2 + 5
    ret.Height += uiSIZE_CELL_HEIGHT * 11

    g.Dispose()

    Return ret
  End Function
  Public Sub Extension_ToolTip_Popup(ByVal sender As Object, ByVal e As PopupEventArgs)
    If Not TypeOf sender Is ToolTip Then Exit Sub

    Dim tip As ToolTip = sender
    ' Tag must hold the Extension; the size set here becomes the Bounds used by
    ' Extension_ToolTip_Draw.
    e.ToolTipSize = Extension_GetToolTip_Size(tip.Tag)
  End Sub
  Public Sub Extension_ToolTip_Draw(ByVal sender As Object, ByVal e As DrawToolTipEventArgs)
    If Not TypeOf sender Is ToolTip Then Exit Sub

    Dim dlc As Extension = CType(sender, ToolTip).Tag

    Dim g As Graphics = e.Graphics
    ' The layout uses the tooltip bounds, whose size comes from the Popup handler.
    Dim wndWidth As Integer = e.Bounds.Width
    Dim wndheight As Integer = e.Bounds.Height

    Dim p_border As New Pen(Color.BlueViolet)
    Dim c_back As Color = SystemColors.Window
    Dim c_fore As Color = SystemColors.WindowText

    Dim rect_border As Rectangle = uiGetRectangle(0, 0, wndWidth - 1, wndheight - 1)
    Dim rect_draw As Rectangle

    Dim brush_text As New SolidBrush(Color.Black)

    g.Clear(c_back)

    rect_draw = uiGetRectangle(5, 5, wndWidth - 10, uiSIZE_CELL_HEIGHT)
    ' Each block moves rect_draw down by its own height plus a 5-pixel gap, in the order that
    ' Extension_GetToolTip_Size adds them up.
    g.DrawString(dlc.Data("name"), uiF_BOLD, brush_text, rect_draw, uiSF_CENTER)

    rect_draw.Y += rect_draw.Height + 5
    rect_draw.Height = dlc.Image.Height

    g.DrawImage(dlc.Image, rect_draw)
    rect_draw.Y += rect_draw.Height + 5
    rect_draw.Height = g.MeasureString(dlc.Description, uiF_NORMAL, rect_draw.Width).Height + 2

    g.DrawString(dlc.Description, uiF_NORMAL, brush_text, rect_draw)

    rect_draw.Y += rect_draw.Height + 5
    rect_draw.Height = uiSIZE_CELL_HEIGHT

    g.DrawString(Languages.GetText("{1001,2690}: ") & dlc.Data.Item("author"), uiF_NORMAL, brush_text, rect_draw, uiSF_LEFT)
    rect_draw.Y += rect_draw.Height

    g.DrawString(Languages.GetText("{1001,2691}: ") & dlc.Data("date"), uiF_NORMAL, brush_text, rect_draw, uiSF_LEFT)
    rect_draw.Y += rect_draw.Height

    Dim version As String = dlc.Data("version")
    ' The stored version is shown with a dot after its first character; for example, "700" is
    ' shown as "7.00".
    version = Left(version, 1) & "." & Mid(version, 2)

    g.DrawString(Languages.GetText("{1001,2655}: ") & version, uiF_NORMAL, brush_text, rect_draw, uiSF_LEFT)
    rect_draw.Y += rect_draw.Height


    ' CInt turns a count that was never stored into 0, so such a pack shows 0 instead of failing.
    g.DrawString(Languages.GetText("{1001,44}: ") & CInt(dlc.Data("factions")), uiF_NORMAL, brush_text, rect_draw, uiSF_LEFT)
    rect_draw.Y += rect_draw.Height

    g.DrawString(Languages.GetText("{1001,46}: ") & CInt(dlc.Data("wares")), uiF_NORMAL, brush_text, rect_draw, uiSF_LEFT)
    rect_draw.Y += rect_draw.Height

    g.DrawString(Languages.GetText("{1001,2439}: ") & CInt(dlc.Data("modules")), uiF_NORMAL, brush_text, rect_draw, uiSF_LEFT)
    rect_draw.Y += rect_draw.Height

    g.DrawString(Languages.GetText("{1001,9181}: ") & CInt(dlc.Data("sectors")), uiF_NORMAL, brush_text, rect_draw, uiSF_LEFT)
    rect_draw.Y += rect_draw.Height

    g.DrawString(Languages.GetText("{1001,6}: ") & CInt(dlc.Data("ships")), uiF_NORMAL, brush_text, rect_draw, uiSF_LEFT)
    rect_draw.Y += rect_draw.Height

    g.DrawString(Languages.GetText("{1001,1301}: ") & CInt(dlc.Data("military")), uiF_NORMAL, brush_text, rect_draw, uiSF_LEFT)
    rect_draw.Y += rect_draw.Height

    g.DrawString(Languages.GetText("{1001,3800}: ") & CInt(dlc.Data("terraforming")), uiF_NORMAL, brush_text, rect_draw, uiSF_LEFT)
    rect_draw.Y += rect_draw.Height

    g.DrawString(Languages.GetText("{1001,8031}: ") & CInt(dlc.Data("equipmentmods")), uiF_NORMAL, brush_text, rect_draw, uiSF_LEFT)

    g.DrawRectangle(p_border, rect_border)

    brush_text.Dispose()
    p_border.Dispose()
    g.Dispose()

  End Sub


#End Region

End Module
