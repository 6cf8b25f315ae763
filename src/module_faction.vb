''' <summary>
''' Holds module-wide collections shared by all loaders and lookups. factions_Load must run before
''' the faction lookups below, because they read Factions. The build-ware lookups also need
''' WaresMethods.
''' </summary>
Module module_faction

    ''' <summary>
    ''' Race nodes keyed by their id attribute. Filled by load_Races through factions_Load.
    ''' </summary>
    Public Races As Collection
    ''' <summary>
    ''' Faction nodes keyed by id. After loading, each node may also carry color.r, color.g, color.b
    ''' and color.a values copied from the resolved game colour.
    ''' </summary>
    Public Factions As Collection
    ''' <summary>
    ''' Coalition nodes keyed by id. They are only filled when globalVenturesEnabled is set.
    ''' </summary>
    Public Coalitions As Collection
    ''' <summary>
    ''' Character nodes keyed by macro name. Filled only by load_Characters, which is not part of
    ''' factions_Load.
    ''' </summary>
    Public Characters As Collection

    ' #### FACTIONS ####

    Public Function factions_Load() As Boolean

        If Races Is Nothing Then Races = New Collection
        If Factions Is Nothing Then Factions = New Collection
        If Coalitions Is Nothing Then Coalitions = New Collection

        ' Races, Factions and Coalitions are emptied so that reloading does not hit duplicate keys in
        ' Collection.Add.
        Races.Clear()
        Factions.Clear()
        Coalitions.Clear()

        ' Order matters: races, then factions, then coalitions. The first loader that returns
        ' False stops the rest, and the whole load then reports failure.
        If Not load_Races() Then Return False
        If Not load_Factions() Then Return False
        If Not load_Coalitions() Then Return False

        Return True

    End Function
    Private Function load_Races() As Boolean

        Dim rules As New xml_rules("race")
        With rules
            .SkipNodes = {"character", "chair"}
            .Collector = {"relations"}
        End With

        Dim d As String = data.data_GetData(data.data_GetDataFile("libraries\races"), True)
        For Each node As xml_node In parse_xml_data(d, rules, Nothing)
            ' Collection.Add throws ArgumentException if two races share an id, so ids in the
            ' races library must be unique.
            Races.Add(node, node.Value("id"))
        Next

        ' An empty races library counts as a failed load, so factions are never read in that case.
        If Races.Count = 0 Then Return False
        Return True

    End Function
    Private Function load_Factions() As Boolean

        Dim rules As xml_rules
        Dim collector As IList(Of String)

        Dim d As String


        rules = New xml_rules("faction")
        collector = New String() {"licences", "relations"}
        rules.Collector = collector
        d = data.data_GetData(data.data_GetDataFile("libraries\factions"), True)
        For Each node As xml_node In parse_xml_data(d, rules, Nothing)
            ' Base factions are added first so that the extension diffs below have nodes to patch
            ' by id.
            Factions.Add(node, node.Value("id"))
        Next

        If Factions.Count = 0 Then Return False

        ' Extensions_Add_Diffs receives unm. Whatever it leaves in unm is then handed to
        ' parse_factions_Udefined, which applies the "add" operations that target relations or
        ' licences.
        Dim unm As New Collection
        collector = New String() {"", "licences", "relations", "faction.licences", "faction.relations"}
        ext.Extensions_Add_Diffs(Factions, "/factions", "libraries\factions", collector, True, False, "id", Nothing, 2, unm, Nothing)
        parse_factions_Udefined(unm)

        ' assign faction colors
        If Not gameColors Is Nothing Then
            Dim color_name As String
            Dim node_color As xml_node
            ' Colour resolution runs after the extension diffs, so colour refs changed by
            ' extensions are resolved too. For example, color.ref "x" leads to
            ' mappings("x")("ref") = "y", and the r, g, b and a values of colors("y") are then
            ' copied onto the faction. If either lookup misses, the faction's colour values are
            ' left as they were.
            For Each node As xml_node In Factions
                color_name = node.Value("color.ref")
                If color_name IsNot Nothing Then
                    ' resolve color ref
                    Dim color_id As String = Nothing
                    node_color = Nothing
                    If gameColors("mappings").Nodes.Contains(color_name) Then color_id = gameColors("mappings").Nodes(color_name)("ref")
                    ' resolve color name
                    If color_id IsNot Nothing AndAlso gameColors("colors").Nodes.Contains(color_id) Then node_color = gameColors("colors").Nodes(color_id)
                    If node_color IsNot Nothing Then
                        node.Value("color.r") = node_color.Value("r")
                        node.Value("color.g") = node_color.Value("g")
                        node.Value("color.b") = node_color.Value("b")
                        node.Value("color.a") = node_color.Value("a")
                    End If
                End If
            Next
        End If

        Return True

    End Function
    Private Function load_Coalitions() As Boolean

        ' When global ventures are off, the load still succeeds, with no coalitions read.
        If Not globalVenturesEnabled Then Return True

        ' load globals
        Dim rules As New xml_rules("coalition")
        Dim file As data_File = data.data_GetDataFile("libraries\coalitions")
        ' The base coalitions library is optional. A missing file simply yields no base
        ' coalitions.
        If file IsNot Nothing Then
            For Each node As xml_node In parse_xml_data(data.data_GetData(file, True), rules, Nothing)
                Coalitions.Add(node, node.Value("id"))
            Next
        End If

        ' load dlcs
        If ext.Extensions IsNot Nothing Then

            ' Extension coalition files are read node by node with a plain XmlReader instead of
            ' parse_xml_data, building coalition nodes by hand.
            Dim lo As New Xml.XmlReaderSettings

            lo.ConformanceLevel = Xml.ConformanceLevel.Document

            Dim r As Xml.XmlReader
            ' Holds the coalition being built between its start and end tags. It is reset to
            ' Nothing when a coalition ends.
            Dim node As xml_node = Nothing

            For Each ex As ext.Extension In ext.Extensions

                Dim fi As String = String.Concat("extensions\", ex.Id, "\libraries\coalitions")
                If data.data_FileExist(fi) Then

                    Dim content As String = data.data_GetData(data.data_GetDataFile(fi), True)

                    If content IsNot Nothing Then

                        r = Xml.XmlReader.Create(New IO.StringReader(content), lo)
                        ' Moves past the declaration and whitespace to the root element, so the
                        ' loop starts on real content.
                        r.MoveToContent()

                        While Not r.EOF

                            With r

                                If .IsStartElement Then

                                    Select Case .Name
                                        ' The root element is matched with no action, so reading
                                        ' continues into its children rather than skipping them.
                                        Case "coalitions"
                                        Case "coalition"
                                            node = New xml_node("coalition")
                                            ' XmlReader.GetAttribute returns Nothing for a missing
                                            ' attribute, so absent fields are stored as Nothing.
                                            node.Value("id") = .GetAttribute("id")
                                            node.Value("name") = .GetAttribute("name")
                                            node.Value("shortname") = .GetAttribute("shortname")
                                            node.Value("description") = .GetAttribute("description")
                                            node.Value("relation") = .GetAttribute("relation")
                                        Case "color"
                                            Dim ncol As New xml_node("color")
                                            ' CInt throws InvalidCastException on a non-numeric
                                            ' channel value, which aborts the load.
                                            ncol.Value("r") = CInt(.GetAttribute("r"))
                                            ncol.Value("g") = CInt(.GetAttribute("g"))
                                            ncol.Value("b") = CInt(.GetAttribute("b"))

                                            Dim a As String = .GetAttribute("a")
                                            ' Alpha is optional and defaults to fully opaque, 255.
                                            If a Is Nothing Then
                                                ncol.Value("a") = 255
                                            Else
                                                ncol.Value("a") = CInt(a)
                                            End If

                                            ' A colour element outside any coalition is read but
                                            ' never stored.
                                            If node IsNot Nothing Then node.Nodes.Add(ncol)
                                        Case Else
                                            ' Unknown non-empty elements are skipped together with
                                            ' their whole subtree, so nested data is never read as
                                            ' coalition content.
                                            If Not .IsEmptyElement Then
                                                .Skip()
                                                Continue While
                                            End If
                                    End Select

                                Else

                                    Select Case .Name
                                        Case "coalition"
                                            If node IsNot Nothing Then
                                                ' The coalition is stored only when its end tag
                                                ' arrives. An id already present in Coalitions, from
                                                ' the base file or an earlier extension, makes
                                                ' Collection.Add throw.
                                                Coalitions.Add(node, node.Value("id"))
                                            End If
                                            node = Nothing
                                    End Select

                                End If

                            End With

                            ' Advances one node per pass until the reader reaches end of file.
                            r.Read()

                        End While

                        r.Close()

                    End If

                End If

            Next

        End If

        Return True

    End Function
    ''' <summary>
    ''' Reads every character_macros file. Each macro that has both a name and an identification
    ''' name becomes a small character node.
    ''' </summary>
    Public Function load_Characters() As Boolean

        If Characters Is Nothing Then Characters = New Collection
        Characters.Clear()

        Dim files = data.data_GetDataFiles("character_macros")
        Dim rules = New xml_rules("macro")
        With rules
            ' Face, bone, model, connection and component subtrees are skipped, since only the
            ' identification name is used.
            .SkipNodes = {"properties.facemods", "properties.bonemods", "properties.models", ".connections", ".component"}
            .Collector = {"", "properties"}
        End With

        For Each file As data_File In files
            Dim d = data.data_GetData(file, True)
            For Each node As xml_node In parse_xml_data(d, rules, Nothing)
                If node.Value("name") IsNot Nothing Then
                    If node.Value("properties.identification.name") IsNot Nothing Then
                        Dim char_node As New xml_node("character")
                        char_node.Value("id") = node.Value("name")
                        char_node.Value("name") = node.Value("properties.identification.name")
                        ' The macro name becomes the key, so the same macro name appearing in two
                        ' files makes Collection.Add throw.
                        Characters.Add(char_node, char_node.Value("id"))
                    End If
                End If
            Next
        Next

        ' Finding no named characters counts as failure.
        If Characters.Count = 0 Then Return False
        Return True

    End Function
    Private Sub parse_factions_Udefined(undefined As Collection)

        If undefined Is Nothing Or Factions Is Nothing Then Exit Sub

        For Each node As xml_node In undefined

            Select Case node.Name
                Case "add"
                    Dim a As String = node.Value("sel")
                    If a IsNot Nothing Then

                        a = a.Replace("/factions/", "")
                        Dim f_id As String = Nothing
                        Try
                            ' InStr is 1-based and returns 0 when there is no slash. Left then
                            ' gets -1 and throws, and the catch skips that entry.
                            f_id = Left(a, InStr(a, "/") - 1).Replace("faction[@id='", "").Replace("']", "").Trim
                            ' Removes everything up to and including the first slash, leaving the
                            ' child path.
                            a = a.Remove(0, InStr(a, "/"))
                        Catch ex As Exception
                            Continue For
                        End Try

                        If Factions.Contains(f_id) Then
                            Dim f_node As xml_node = Factions(f_id)
                            ' Children are appended only when the faction already has that child
                            ' node. Adds aimed at an unknown faction or an absent child are
                            ' ignored.
                            If f_node.Value(a) IsNot Nothing Then
                                Dim sub_node As xml_node = f_node.Value(a)
                                Select Case a
                                    Case "relations", "licences"
                                        For Each n As xml_node In node.Nodes
                                            ' The added relation or licence nodes are appended
                                            ' after the existing ones in the faction's list.
                                            sub_node.Nodes.Add(n)
                                        Next
                                    Case Else
                                        If Debugger.IsAttached Then Stop
                                End Select

                            End If

                        End If

                    End If
            End Select

        Next

    End Sub
    ''' <summary>
    ''' Returns the ids of wares whose illegal-faction list contains this faction's id, separated by
    ''' spaces, for example "x y". Only factions with a policefaction value are checked. The result
    ''' is Nothing when no ware matches.
    ''' </summary>
    Public Function GetFactionIllegalWares(faction As xml_node) As String

        Dim str As String = ""

        If faction.Value("policefaction") IsNot Nothing Then

            Dim f_id As String = faction.Value("id")

            For Each w As xml_node In Wares
                Dim l As String = GetWareIllegalFactions(w)
                If l IsNot Nothing Then
                    If l.Split(" "c).Contains(f_id) Then
                        If str.Length > 0 Then str &= " "
                        str &= w.Value("id")
                    End If
                End If
            Next

        End If

        ' An empty result becomes Nothing, so callers test for Nothing rather than for an empty
        ' string.
        If str.Length = 0 Then str = Nothing

        Return str

    End Function
    Public Function GetFactionNameParams(factionId As String, Optional uiColors As Boolean = True) As Object()

        ' returns an array representing: long name, short name (or nothing), color to use for him in UI
        Dim longName As String = Languages.GetText("{1001,9002}")
        Dim shortName As String = Nothing
        Dim color_rgb As Drawing.Color = Drawing.Color.Black

        ' An unknown or Nothing id keeps the default localized name, a Nothing short name and
        ' black.
        If factionId IsNot Nothing AndAlso Factions IsNot Nothing AndAlso Factions.Contains(factionId) Then

            Dim faction As xml_node = Factions(factionId)
            longName = Languages.GetText(faction.Value("name"))
            shortName = Languages.GetText(faction.Value("shortname"))
            If factionId = "player" And uiColors Then
                color_rgb = Drawing.Color.Green
            Else
                ' FromArgb is given only r, g and b, so the UI colour is always opaque and the
                ' faction's alpha is ignored.
                color_rgb = Drawing.Color.FromArgb(faction.Value("color.r"), faction.Value("color.g"), faction.Value("color.b"))
            End If

        End If

        Return {longName, shortName, color_rgb}

    End Function
    ''' <summary>
    ''' Falls back to the raw id when the faction is unknown. A known faction gives "Name (Short)"
    ''' when it has a short name, otherwise just the name.
    ''' </summary>
    Public Function GetFactionName(factionId As String, Optional complex As xml_node = Nothing) As String

        Dim txt As String = factionId

        If Factions IsNot Nothing Then
            If Factions.Contains(factionId) Then
                Dim faction As xml_node = Factions(factionId)
                txt = Languages.GetText(faction.Value("name"))
                If faction.Value("shortname") IsNot Nothing Then txt &= " (" & Languages.GetText(faction.Value("shortname")) & ")"
            End If
        End If
        Return txt

    End Function
    Public Function GetFactionBuildWares(factionId As String) As String()

        ' returns array of wares that faction wants to build
        If factionId Is Nothing OrElse Not Factions.Contains(factionId) Then Return {}
        Dim faction As xml_node = Factions(factionId)
        Dim fac_method As String

        ' The build method comes from buildrules.method, then from primaryrace, and finally
        ' "default". A method missing from WaresMethods yields an empty array.
        If faction.Value("buildrules.method") IsNot Nothing Then
            fac_method = faction.Value("buildrules.method")
        Else
            fac_method = faction.Value("primaryrace")
        End If

        If fac_method Is Nothing Then fac_method = "default"
        If Not WaresMethods.Nodes.Contains(fac_method) Then Return {}

        Dim builds As Collection = CType(WaresMethods.Nodes(fac_method), xml_node).Value("buildwares").Nodes

        ' Ore and silicon are removed only for the player faction.
        Dim forbidden() As String = {"ore", "silicon"}
        Dim out() As String = Nothing
        For Each node As xml_node In builds
            Dim w As String = node.Value("ware")
            If factionId = "player" AndAlso forbidden.Contains(w) Then Continue For
            ' The array grows by one slot per ware. If every ware is filtered out or the list is
            ' empty, the result is Nothing, not an empty array.
            If out Is Nothing Then
                ReDim out(0)
            Else
                ReDim Preserve out(UBound(out) + 1)
            End If
            out(UBound(out)) = w
        Next
        Return out

    End Function
    ''' <summary>
    ''' Lists every ware of the "default" build method without filtering. This requires WaresMethods
    ''' to contain "default". The result is Nothing when that method has no wares.
    ''' </summary>
    Public Function GetPossibleBuildwares() As String()

        Dim method As String = "default"
        Dim list As Collection = CType(WaresMethods.Nodes(method), xml_node).Value("buildwares").Nodes
        Dim possible() As String = Nothing

        For Each node As xml_node In list
            Dim w As String = node.Value("ware")
            If possible Is Nothing Then
                ReDim possible(0)
            Else
                ReDim Preserve possible(UBound(possible) + 1)
            End If
            possible(UBound(possible)) = w
        Next

        Return possible

    End Function

End Module
