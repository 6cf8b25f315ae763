Imports System.IO

''' <summary>
''' The game folder and its catalog index. A catalog is a text .cat file that lists packed files,
''' one per line as "path size timestamp md5"; its .dat file of the same name holds their bytes
''' one after another in that order. The base catalogs lie in the folder itself, and each enabled
''' extension (extensions\NAME) has catalogs of its own whose files are indexed under
''' "extensions\NAME\" and carry the extension's id as PatchId.
''' </summary>
Public Module data

    ''' <summary>
    ''' The game folder; Form_Closed saves it as the setting Settings/DataPath.
    ''' </summary>
    Public data_Folder As String = Nothing

    ''' <summary>
    ''' Every packed file keyed by its path with backslashes, for XML files without the ".xml"
    ''' (e.g. "libraries\wares"). A file in a later catalog replaces one of the same path.
    ''' </summary>
    Public data_Files As Collection = Nothing

    ''' <summary>
    ''' Indexes the catalogs of folder and of its enabled extensions. Returns False when the folder
    ''' holds no catalog.
    ''' </summary>
    Public Function data_Index(ByVal folder As String) As Boolean
        If folder Is Nothing OrElse folder.Length = 0 OrElse Not Directory.Exists(folder) Then Return False

        ' The signature catalogs (*_sig.cat) list no files.
        Dim catalogs As List(Of String) = Directory.GetFiles(folder, "*.cat").Where(Function(f) Not f.EndsWith("_sig.cat")).OrderBy(Function(f) f).ToList
        If catalogs.Count = 0 Then Return False

        data_Files = New Collection
        For Each catalog As String In catalogs
            data_IndexCatalog(folder & "\" & Path.GetFileName(catalog), "", Nothing)
        Next

        ' The number of the last base catalog (e.g. 09.cat) tells the data's version.
        main.distVersion = Val(Path.GetFileNameWithoutExtension(catalogs.Last))

        Extensions_Init(folder)
        For Each extension As ext.Extension In ext.Extensions
            For Each catalog As String In Directory.GetFiles(extension.Folder, "ext_*.cat").Where(Function(f) Not f.EndsWith("_sig.cat")).OrderBy(Function(f) f)
                data_IndexCatalog(extension.Folder & "\" & Path.GetFileName(catalog), "extensions\" & extension.Id & "\", extension.Id)
            Next
        Next

        Return data_Files.Count > 0
    End Function

    ''' <summary>
    ''' Adds the files listed in one catalog, with their offsets in its .dat file.
    ''' </summary>
    Private Sub data_IndexCatalog(ByVal catalog As String, ByVal prefix As String, ByVal patchId As String)
        Dim storage As String = Left(catalog, catalog.Length - 4) & ".dat"
        Dim offset As Long = 0

        For Each line As String In File.ReadAllLines(catalog)
            ' The path may hold spaces, so the three other fields are taken from the right.
            Dim fields() As String = line.Trim.Split(" "c)
            If fields.Length < 4 Then Continue For
            Dim size As Long = CLng(fields(fields.Length - 3))
            Dim filePath As String = prefix & String.Join(" ", fields, 0, fields.Length - 3).Replace("/", "\")
            If LCase(filePath).EndsWith(".xml") Then filePath = Left(filePath, filePath.Length - 4)

            Dim file As New data_File With {.Id = LCase(filePath), .Path = filePath, .Storage = storage, .Offset = offset, .Size = size, .PatchId = patchId, .Latest = True}
            file.Name = Mid(filePath, InStrRev(filePath, "\") + 1)
            If data_Files.Contains(filePath) Then
                data_Files(filePath).Latest = False
                data_Files.Remove(filePath)
            End If
            data_Files.Add(file, filePath)

            offset += size
        Next
    End Sub

    Public Function data_FileExist(ByVal path As String) As Boolean
        Return path IsNot Nothing AndAlso data_Files IsNot Nothing AndAlso data_Files.Contains(path)
    End Function

    ''' <summary>
    ''' The packed file at path (without ".xml"), or Nothing.
    ''' </summary>
    Public Function data_GetDataFile(ByVal path As String) As data_File
        If Not data_FileExist(path) Then Return Nothing
        Return data_Files(path)
    End Function

    ''' <summary>
    ''' The files whose path contains one of patterns (a String or a String array), in index order;
    ''' with exact, whose path equals one; with patchId, only that extension's files.
    ''' </summary>
    Public Function data_GetDataFiles(ByVal patterns As Object, Optional ByVal exact As Boolean = False, Optional ByVal patchId As String = Nothing, Optional ByVal source As Collection = Nothing) As Collection
        Dim result As New Collection
        If patterns Is Nothing Then Return result
        If TypeOf patterns Is String Then patterns = New String() {patterns}
        If source Is Nothing Then source = data_Files
        If source Is Nothing Then Return result

        For Each file As data_File In source
            If patchId IsNot Nothing AndAlso file.PatchId <> patchId Then Continue For
            For Each pattern As String In patterns
                If (exact AndAlso LCase(file.Path) = LCase(pattern)) OrElse (Not exact AndAlso file.Path.Contains(pattern)) Then
                    result.Add(file)
                    Exit For
                End If
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' The bytes of a packed file: Size bytes at Offset of its catalog's .dat file.
    ''' </summary>
    Public Function data_GetBytes(ByVal file As data_File) As Byte()
        Dim bytes(CInt(file.Size) - 1) As Byte
        Using stream As New FileStream(file.Storage, FileMode.Open, FileAccess.Read, FileShare.Read)
            stream.Seek(file.Offset, SeekOrigin.Begin)
            stream.Read(bytes, 0, bytes.Length)
        End Using
        Return bytes
    End Function

    ''' <summary>
    ''' The text of a packed file: as UTF-8 (without its byte order mark) when utf8 is set, else in
    ''' the system's default encoding. Nothing when the file is Nothing or cannot be read.
    ''' </summary>
    Public Function data_GetData(ByVal file As data_File, Optional ByVal utf8 As Boolean = False) As String
        If file Is Nothing Then Return Nothing
        Try
            Dim bytes() As Byte = data_GetBytes(file)
            If Not utf8 Then Return Text.Encoding.Default.GetString(bytes)
            Dim start As Integer = If(bytes.Length >= 3 AndAlso bytes(0) = &HEF AndAlso bytes(1) = &HBB AndAlso bytes(2) = &HBF, 3, 0)
            Return Text.Encoding.UTF8.GetString(bytes, start, bytes.Length - start)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Module

''' <summary>
''' Program start: finds the game folder, indexes it and runs the loaders; also the macro and
''' component index and the globals that the modules share.
''' </summary>
Public Module main

    Public Enum OperationStatus
        Undefined
        Successfully
        HasError
        Canceled
        Incompatible
    End Enum

    ''' <summary>
    ''' The version written into complex files; ComplexLoad migrates files below 1059.
    ''' </summary>
    Public Const AppVersionCode As Integer = 1059

    ''' <summary>
    ''' Version of the game data: the number of its last base catalog. Below 9 the older layouts
    ''' of products and region yields apply.
    ''' </summary>
    Public distVersion As Double = 0

    Public globalImportShips As Boolean = True
    Public globalImportEquipments As Boolean = True
    Public globalImportAuto As Boolean = False
    ''' <summary>
    ''' Set by Extensions_Init when the ventures extension is present.
    ''' </summary>
    Public globalVenturesEnabled As Boolean = False

    ''' <summary>
    ''' Templates of macro classes (libraries\defaults, keyed by class): parse_xml_data starts a
    ''' macro whose "class" is listed here as a clone of it.
    ''' </summary>
    Public Defaults As New Collection

    ''' <summary>
    ''' The game's colours (libraries\colors): "colors" holds the colours keyed by id (r, g, b, a)
    ''' and "mappings" the named mappings keyed by id, each with the "ref" of a colour.
    ''' </summary>
    Public gameColors As xml_node = Nothing

    ''' <summary>
    ''' The index entries of index\macros and index\components (plus those of the extensions),
    ''' keyed by name; "value" is the path of the file that defines the macro or component.
    ''' GetMacro keeps the parsed macro as the entry's first child.
    ''' </summary>
    Public Macros As Collection = Nothing
    Public Components As Collection = Nothing

    Private mComponentsMilitary As New Collection

    ''' <summary>
    ''' Takes the game folder from the setting Settings/DataPath and asks for it with a folder
    ''' dialog while the folder holds no catalog; then indexes it and runs the loaders. False when
    ''' the dialog is cancelled or a loader fails.
    ''' </summary>
    Public Function main_Initialize() As Boolean
        InitFonts()

        data_Folder = GetSetting(Application.ProductName, "Settings", "DataPath", "")
        Do While Not data_Index(data_Folder)
            Using dialog As New FolderBrowserDialog
                dialog.Description = "Game folder (with its .cat catalogs)"
                dialog.ShowNewFolderButton = False
                If dialog.ShowDialog() <> DialogResult.OK Then Return False
                data_Folder = dialog.SelectedPath
            End Using
        Loop

        Form_SplashNew.SetSplashStatus("Loading index")
        Macros = data_LoadIndex("index\macros")
        Components = data_LoadIndex("index\components")
        load_Defaults()

        If Not translate_Load() Then Return False
        If Not Load_SVGImages() Then Return False
        If Not load_ComplexDefaults() Then Return False

        Dim threads As Integer = Environment.ProcessorCount
        Form_SplashNew.SetSplashStatus("Loading wares")
        If Not ware_Load() Then Return False
        Form_SplashNew.SetSplashStatus("Loading factions")
        If Not factions_Load() Then Return False
        load_Characters()
        If data_FileExist("libraries\diplomacy") Then Load_Diplomacy()
        SetMethodsBuildWares()
        Form_SplashNew.SetSplashStatus("Loading ships")
        If Not load_Ships() Then Return False
        Form_SplashNew.SetSplashStatus("Loading station modules")
        If Not load_Modules(threads) Then Return False
        Form_SplashNew.SetSplashStatus("Loading military")
        If Not load_Military(threads) Then Return False
        load_EquipmentMods()
        load_Terraforming()
        Form_SplashNew.SetSplashStatus("Loading universe")
        If Not map_Load() Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Reads an index file (entries with name and value) and the same index of each extension;
    ''' an extension's entry replaces a base entry of the same name (a macro's carries its id as patch).
    ''' </summary>
    Private Function data_LoadIndex(ByVal path As String) As Collection
        Dim result As New Collection
        Dim rules As New xml_rules("entry")
        Dim entries As Collection = parse_xml_data(data_GetData(data_GetDataFile(path), True), rules, Nothing)
        If entries IsNot Nothing Then
            For Each entry As xml_node In entries
                If entry("name") IsNot Nothing AndAlso Not result.Contains(entry("name")) Then result.Add(entry, entry("name"))
            Next
        End If
        Extensions_Add_Data(result, path, rules, False, Nothing, Nothing, "name")
        Return result
    End Function

    Private Sub load_Defaults()
        Defaults = New Collection
        Dim datasets As Collection = parse_xml_data(data_GetData(data_GetDataFile("libraries\defaults"), True), New xml_rules("dataset"), Nothing)
        If datasets IsNot Nothing Then
            For Each dataset As xml_node In datasets
                If dataset("class") IsNot Nothing AndAlso Not Defaults.Contains(dataset("class")) Then Defaults.Add(dataset, dataset("class"))
            Next
        End If

        gameColors = Nothing
        Dim data As String = data_GetData(data_GetDataFile("libraries\colors"), True)
        If data Is Nothing Then Exit Sub
        gameColors = New xml_node("colors")
        For Each part As String In {"color", "mapping"}
            Dim node As New xml_node(part & "s")
            For Each item As xml_node In parse_xml_data(data, New xml_rules(part), Nothing)
                If item("id") IsNot Nothing AndAlso Not node.Nodes.Contains(item("id")) Then node.Nodes.Add(item, item("id"))
            Next
            gameColors.Nodes.Add(node, node.Name)
        Next
    End Sub

    ''' <summary>
    ''' The files named by the index entries that match name (case ignored): the entry of that
    ''' name, else those whose name is like name or name is like theirs ("*" as wildcard).
    ''' </summary>
    Public Function data_GetMacroFiles(ByVal name As String) As Collection
        Return data_GetIndexFiles(Macros, name)
    End Function

    Public Function data_GetComponentFiles(ByVal name As String) As Collection
        Return data_GetIndexFiles(Components, name)
    End Function

    Private Function data_GetIndexFiles(ByVal index As Collection, ByVal name As String) As Collection
        Dim result As New Collection
        If index Is Nothing Or name Is Nothing Then Return result
        name = LCase(name)
        ' The loaders' tasks call this at once, and a Collection keeps count of its enumerators.
        SyncLock index
            Dim exact As Boolean = index.Contains(name)
            ' Only the entry of that name can match then; the index is walked for patterns alone.
            Dim entries As IEnumerable = index
            If exact Then entries = {index(name)}
            For Each entry As xml_node In entries
                Dim entryName As String = LCase(entry("name"))
                If exact AndAlso entryName <> name Then Continue For
                If Not (entryName Like name Or name Like entryName) Then Continue For
                Dim file As data_File = data_GetDataFile(entry("value"))
                If file IsNot Nothing AndAlso Not result.Contains(file.Path) Then result.Add(file, file.Path)
            Next
        End SyncLock
        Return result
    End Function

    ''' <summary>
    ''' Parses the file that defines the macro name and returns that macro, or Nothing.
    ''' </summary>
    Public Function data_Macro_Load(ByVal name As String, ByVal rules As xml_rules) As xml_node
        Return data_Index_Load(Macros, name, rules)
    End Function

    Public Function data_Component_Load(ByVal name As String, ByVal rules As xml_rules) As xml_node
        Return data_Index_Load(Components, name, rules)
    End Function

    Private Function data_Index_Load(ByVal index As Collection, ByVal name As String, ByVal rules As xml_rules) As xml_node
        Dim files As Collection = data_GetIndexFiles(index, name)
        If files.Count = 0 Then Return Nothing
        Dim nodes As Collection = parse_xml_data(data_GetData(files(1), True), rules, Nothing)
        If nodes Is Nothing OrElse nodes.Count = 0 Then Return Nothing
        ' A file may define several macros (e.g. the map files); the one named is taken.
        For Each node As xml_node In nodes
            If LCase(node("name")) = LCase(name) Then Return node
        Next
        Return nodes(1)
    End Function

    ''' <summary>
    ''' The macro name: the build module when load_Modules has one, else the parsed macro, which
    ''' is kept in its index entry after the first call. Nothing when the index has no such macro.
    ''' </summary>
    Public Function GetMacro(ByVal name As String) As xml_node
        If name Is Nothing Then Return Nothing
        If module_modules.Buildmodules IsNot Nothing AndAlso module_modules.Buildmodules.Contains(name) Then Return module_modules.Buildmodules(name)
        If Macros Is Nothing Then Return Nothing

        ' load_Modules adds to Macros under the same lock.
        SyncLock Macros
            If Not Macros.Contains(name) Then Return Nothing
            Dim entry As xml_node = Macros(name)
            ' load_Modules files macros that the index lacks here as they are.
            If entry.Name = "macro" Then Return entry
            If entry.Nodes.Count = 0 Then
                Dim rules As New xml_rules("macro")
                rules.Collector = {"connections", "properties.production", "properties.production.queue", "properties.build.sets", "properties.software", "properties.statistics"}
                Dim macro As xml_node = data_Macro_Load(name, rules)
                If macro Is Nothing Then Return Nothing
                entry.Nodes.Add(macro)
            End If
            Return entry.Nodes(1)
        End SyncLock
    End Function

    ''' <summary>
    ''' The turret and shield slots of a component, kept after the first call. Each slot group
    ''' (the connections' "group", else the connection's name) is a child named and keyed by the
    ''' group, with that "id", "type" (the size: extralarge, large, medium or small), "turrets_max"
    ''' and "shields_max", and one child per slot ("turrets" or "shields") with the "connection"
    ''' name and its "tags" as an array. The child "statistics" counts the slots per size and kind:
    ''' children named "SIZE.turret" or "SIZE.shield" with "name", "index", "max" and "tags".
    ''' </summary>
    Public Function GetComponentMilitary(ByVal componentRef As String) As xml_node
        If componentRef Is Nothing Then Return Nothing
        SyncLock mComponentsMilitary
            If mComponentsMilitary.Contains(componentRef) Then Return mComponentsMilitary(componentRef)

            Dim rules As New xml_rules("component")
            rules.Collector = {"connections"}
            Dim component As xml_node = data_Component_Load(componentRef, rules)
            If component Is Nothing Then Return Nothing

            Dim military As New xml_node("military")
            Dim statistics As New xml_node("statistics")
            Dim sizes() As String = {"extralarge", "large", "medium", "small"}
            If component("connections") IsNot Nothing Then
                For Each connection As xml_node In component("connections").Nodes
                    Dim tags() As String = Split(NormalizeMilitaryTags(CStr(connection("tags"))), " ")
                    Dim kind As String = If(tags.Contains("turret"), "turret", If(tags.Contains("shield"), "shield", Nothing))
                    Dim size As String = sizes.FirstOrDefault(Function(s) tags.Contains(s))
                    If kind Is Nothing Or size Is Nothing Then Continue For

                    Dim groupName As String = connection("group")
                    If groupName Is Nothing Then groupName = connection("name")
                    If Not military.Nodes.Contains(groupName) Then
                        Dim newGroup As New xml_node(groupName)
                        newGroup("id") = groupName
                        newGroup("type") = size
                        newGroup("turrets_max") = 0
                        newGroup("shields_max") = 0
                        military.Nodes.Add(newGroup, groupName)
                    End If
                    Dim group As xml_node = military.Nodes(groupName)
                    Dim slot As New xml_node(kind & "s")
                    slot("connection") = connection("name")
                    slot("tags") = tags
                    group.Nodes.Add(slot)
                    group(kind & "s_max") += 1

                    Dim statisticId As String = size & "." & kind
                    If Not statistics.Nodes.Contains(statisticId) Then
                        Dim statistic As New xml_node(statisticId)
                        statistic("name") = "{1001," & (48 + Array.IndexOf(sizes, size)) & "} " & If(kind = "turret", "{1001,8397}", "{20215,2001}")
                        statistic("index") = Array.IndexOf(sizes, size) * 2 + If(kind = "turret", 1, 2)
                        statistic("max") = 0
                        statistic("tags") = tags
                        statistics.Nodes.Add(statistic, statisticId)
                    End If
                    statistics.Nodes(statisticId)("max") += 1
                Next
            End If
            If military.Nodes.Count > 0 Then military.Nodes.Add(statistics, statistics.Name)

            mComponentsMilitary.Add(military, componentRef)
            Return military
        End SyncLock
    End Function

    ''' <summary>
    ''' The filter of the lists (case ignored): True when mask is empty or text contains it; a mask
    ''' "name=value" (e.g. "id=arg", or "patch=ID" that the extension panel writes) instead asks
    ''' that the item's attribute name contains value.
    ''' </summary>
    Public Function CheckFilterMask(ByVal mask As String, ByVal item As xml_node, ByVal text As String) As Boolean
        If mask Is Nothing OrElse mask.Length = 0 Then Return True
        mask = LCase(mask)
        If mask.Contains("=") Then
            If item Is Nothing Then Return False
            Dim parts() As String = mask.Split("="c)
            Return LCase(item(parts(0).Trim) & "").Contains(parts(1).Trim)
        End If
        Return LCase(text & "").Contains(mask)
    End Function

    ''' <summary>
    ''' Savegame ids are written as "[0x1a2b]"; this returns the hex digits alone, Nothing for Nothing.
    ''' </summary>
    Public Function Helper_Get_ID(ByVal id As String) As String
        If id Is Nothing Then Return Nothing
        Return id.Replace("[0x", "").Replace("]", "").Trim
    End Function

End Module
