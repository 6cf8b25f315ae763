''' <summary>
''' Loads race, faction and coalition definitions from the game's library XML into module-level
''' collections keyed by id, and answers lookups about factions such as names, colours, illegal
''' wares and build wares. factions_Load must run first: it creates or clears the three collections
''' and runs the race, faction and coalition loaders in that order, stopping at the first one that
''' reports failure. Faction loading merges extension diffs, applies "add" patches to relations and
''' licences, then resolves colour references through gameColors. Characters are filled separately
''' by load_Characters from character macro files. The getters read Factions, Wares and
''' WaresMethods, so those must already be loaded.
''' </summary>
Module module_faction

    ''' <summary>
    ''' Each collection is keyed by the id of its entries, so Contains and indexing by id work, and
    ''' adding a second entry with the same id makes Collection.Add throw.
    ''' </summary>
    Public Races As Collection
    Public Factions As Collection
    Public Coalitions As Collection
    Public Characters As Collection

    Function factions_Load() As Boolean

        If Races Is Nothing Then Races = New Collection
        If Factions Is Nothing Then Factions = New Collection
        If Coalitions Is Nothing Then Coalitions = New Collection

        ' Clearing makes a repeated call replace the previous data instead of appending to it.
        Races.Clear()
        Factions.Clear()
        Coalitions.Clear()

        ' Return Nothing in a Boolean function yields False, so any failed loader makes
        ' factions_Load return False and skips the loaders after it.
        If Not load_Races() Then Return Nothing
        If Not load_Factions() Then Return Nothing
        If Not load_Coalitions() Then Return Nothing

        Return True 'result

    End Function

    Private Function load_Races() As Boolean

        Dim rules2 As New xml_rules("race")
        With rules2
            ' Race elements are parsed with their character and chair sub-elements skipped and
            ' relations listed as a collector path.
            .SkipNodes = {"character", "chair"}
            .Collector = {"relations"}
        End With

        For Each x As xml_node In parse_xml_data(data_GetData(data_Files("libraries\races")), rules2)
            Races.Add(x, x("id"))
        Next

        ' An empty race library counts as failure and returns False.
        If Races.Count = 0 Then Return Nothing

        Return True

    End Function

    Private Function load_Factions() As Boolean

        Dim rules2 As New xml_rules("faction")
        rules2.Collector = {"licences", "relations"}

        For Each x As xml_node In parse_xml_data(data_GetData(data_Files("libraries\factions")), rules2)
            Factions.Add(x, x("id"))
        Next

        If Factions.Count = 0 Then Return Nothing

        'EXTENSIONS
        Dim diffs2 As New Collection
        ' Extension diffs under /factions are merged into Factions, and diffs2 receives diff nodes
        ' that parse_factions_Udefined then applies as additions to relations and licences.
        Extensions_Add_Diffs(Factions, "/factions", "libraries\factions", {"", "licences", "relations", "faction.licences", "faction.relations"}, True, False, "id", , 2, diffs2)
        parse_factions_Udefined(diffs2)

        'DEFAULT COLORS
        If gameColors IsNot Nothing Then
            ' Colour resolution runs in two hops: a faction's color.ref names an entry in
            ' gameColors mappings, whose ref names an entry in gameColors colors, and that entry's
            ' r, g, b and a are copied onto the faction; if either lookup misses, the faction
            ' keeps whatever colour it already had.
            For Each x As xml_node In Factions

                'faction color ref
                Dim colorref As String = x("color.ref")
                If colorref IsNot Nothing Then

                    'color mapping color ref
                    Dim colorref2 As String = Nothing
                    Dim colornode As xml_node = Nothing

                    'search for mapping
                    If gameColors("mappings").Nodes.Contains(colorref) Then
                        colorref2 = gameColors("mappings").Nodes(colorref)("ref")
                    End If

                    'search for color
                    If colorref2 IsNot Nothing AndAlso gameColors("colors").Nodes.Contains(colorref2) Then
                        colornode = gameColors("colors").Nodes(colorref2)
                    End If

                    If colornode IsNot Nothing Then
                        x("color.r") = colornode("r")
                        x("color.g") = colornode("g")
                        x("color.b") = colornode("b")
                        x("color.a") = colornode("a")
                    End If

                End If

            Next
        End If

        'SUCCESS
        Return True

    End Function

    Private Function load_Coalitions() As Boolean

        ' When globalVenturesEnabled equals Nothing (False for a Boolean), no coalitions are
        ' loaded, yet the step still reports success.
        If globalVenturesEnabled = Nothing Then Return True

        '/// PARSE MAIN COALITIONS

        Dim rules1 As New xml_rules("coalition")
        Dim file1 As data_File = data_Files("libraries\coalitions")
        ' The main coalitions file is optional; without it only extension coalitions are loaded.
        If file1 IsNot Nothing Then
            Dim data1 As String = data_GetData(file1)
            For Each node As xml_node In parse_xml_data(data1, rules1)
                Coalitions.Add(node, node("id"))
            Next
        End If

        '/// PARSE EXTENSION COALITIONS

        If Extensions IsNot Nothing Then

            ' Extension coalition files are read element by element with XmlReader instead of
            ' parse_xml_data, building each coalition node by hand.
            Dim XmlSettings As New Xml.XmlReaderSettings
            With XmlSettings
                .ConformanceLevel = Xml.ConformanceLevel.Document
            End With
            Dim reader As Global.System.Xml.XmlReader

            ' Holds the coalition whose start tag has been read but whose end tag has not, so that
            ' color elements in between attach to it.
            Dim coalition As xml_node = Nothing

            For Each x As Extension In Extensions

                Dim file2 As String = "extensions\" & x.Id & "\libraries\coalitions"
                If data_Files.Contains(file2) Then

                    Dim data As String = data_GetData(data_Files(file2))
                    If data IsNot Nothing Then

                        reader = Xml.XmlReader.Create(New IO.StringReader(data), XmlSettings)
                        reader.MoveToContent()

                        While Not reader.EOF
                            With reader

                                If .IsStartElement Then

                                    Select Case .Name

                                        ' The root element takes no action, so it falls through to
                                        ' Read and its children are visited.
                                        Case "coalitions"
                                        Case "coalition"
                                            coalition = New xml_node("coalition")
                                            coalition("id") = .GetAttribute("id")
                                            coalition("name") = .GetAttribute("name")
                                            coalition("shortname") = .GetAttribute("shortname")
                                            coalition("description") = .GetAttribute("description")
                                            coalition("relation") = .GetAttribute("relation")

                                        Case "color"

                                            Dim col As New xml_node("color")
                                            col("r") = CInt(.GetAttribute("r"))
                                            col("g") = CInt(.GetAttribute("g"))
                                            col("b") = CInt(.GetAttribute("b"))
                                            ' A missing alpha attribute defaults to 255, fully
                                            ' opaque.
                                            Dim a As String = .GetAttribute("a")
                                            If a Is Nothing Then
                                                col("a") = 255
                                            Else
                                                col("a") = CInt(a)
                                            End If
                                            ' A color element outside any coalition is dropped.
                                            If coalition IsNot Nothing Then
                                                coalition.Nodes.Add(col)
                                            End If

                                        Case Else
                                            ' An unknown element with content is skipped as a
                                            ' whole subtree; Skip already moves past it, so
                                            ' Continue While avoids the Read below, which would
                                            ' also skip the following node. An empty unknown
                                            ' element simply falls through to Read.
                                            If Not .IsEmptyElement Then
                                                .Skip()
                                                Continue While
                                            End If
                                    End Select

                                Else

                                    Select Case .Name
                                        ' A coalition is committed only at its end tag, keyed by
                                        ' its id attribute, and the holder is reset so later
                                        ' colours cannot attach to it.
                                        Case "coalition"
                                            If coalition IsNot Nothing Then
                                                Coalitions.Add(coalition, coalition("id"))
                                            End If
                                            coalition = Nothing
                                    End Select

                                End If

                                .Read()
                            End With
                        End While
                        reader.Close()

                    End If

                End If

            Next

        End If

        Return True

    End Function

    Public Function load_Characters() As Boolean

        If Characters Is Nothing Then Characters = New Collection
        Characters.Clear()

        'GET FILES

        Dim files As New Collection
        ' Every data file whose path contains character_macros is parsed, from the base game and
        ' from extensions alike.
        For Each x As data_File In data_Files
            If x.Path.Contains("character_macros") Then files.Add(x)
        Next

        'parse data

        Dim xmlrules As xml_rules
        xmlrules = New xml_rules("macro")
        With xmlrules
            ' Face mods, bone mods, models, connections and component subtrees are skipped during
            ' parsing.
            .SkipNodes = {"properties.facemods", "properties.bonemods", "properties.models", ".connections", ".component"}
            .Collector = {"", "properties"}
        End With

        For Each file As data_File In files
            Dim data As String = data_GetData(file)

            For Each node As xml_node In parse_xml_data(data, xmlrules)

                ' Only macros that have both a name and an identification name become characters,
                ' with the macro name as id and the identification name as display name.
                If node("name") IsNot Nothing Then
                    If node("properties.identification.name") IsNot Nothing Then
                        Dim node2 As New xml_node("character")
                        node2("id") = node("name")
                        node2("name") = node("properties.identification.name")
                        Characters.Add(node2, node2("id"))
                    End If
                End If

            Next

        Next

        ' Finding no characters counts as failure and returns False.
        If Characters.Count = 0 Then Return Nothing
        Return True

    End Function

    Private Sub parse_factions_Udefined(undefined As Collection)

        If undefined Is Nothing Or Factions Is Nothing Then Exit Sub

        For Each x As xml_node In undefined

            'parse add node
            If x.Name = "add" Then

                Dim sel As String = x("sel")
                If sel IsNot Nothing Then
                    ' Worked example: sel "/factions/faction[@id='argon']/relations" becomes
                    ' "faction[@id='argon']/relations", which gives FactionId "argon" and leaves
                    ' sel as "relations". If no "/" remains, InStr returns 0, Left gets -1 and
                    ' throws, and the catch skips that diff.
                    sel = sel.Replace("/factions/", "")
                    Dim FactionId As String = Nothing

                    Try
                        FactionId = Left(sel, InStr(sel, "/") - 1).Replace("faction[@id='", "").Replace("']", "").Trim
                        sel = sel.Remove(0, InStr(sel, "/"))
                    Catch ex As Exception
                        Continue For
                    End Try

                    If Factions.Contains(FactionId) Then

                        Dim faction As xml_node = Factions(FactionId)
                        ' Children are added only when the faction already has a node at that
                        ' path; otherwise the diff is ignored.
                        If faction(sel) IsNot Nothing Then

                            Dim node As xml_node = faction(sel)

                            Select Case sel

                                Case "relations", "licences"
                                    For Each sx As xml_node In CType(x, xml_node).Nodes
                                        CType(node, xml_node).Nodes.Add(sx)
                                    Next

                                Case Else
                                    ' Paths other than relations and licences are not applied;
                                    ' under a debugger execution breaks here, otherwise they are
                                    ' silently ignored.
                                    If System.Diagnostics.Debugger.IsAttached Then System.Diagnostics.Debugger.Break()

                            End Select

                        End If

                    End If

                End If

            End If

        Next


    End Sub

    ''' <summary>
    ''' Returns the ids of wares listed as illegal for this faction, space-separated, for example
    ''' "spacefuel spaceweed". Only factions with a policefaction value are checked, and Nothing is
    ''' returned instead of an empty string when no ware matches.
    ''' </summary>
    Public Function GetFactionIllegalWares(ByVal faction As xml_node) As String

        Dim result As String = ""

        If faction("policefaction") IsNot Nothing Then
            Dim factionId As String = faction("id")
            For Each x As xml_node In Wares
                Dim illegalFactions As String = GetWareIllegalFactions(x)
                If illegalFactions IsNot Nothing Then
                    If illegalFactions.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Contains(factionId) Then
                        If result.Length > 0 Then result &= " "
                        result &= x("id")
                    End If
                End If
            Next
        End If

        If result.Length = 0 Then result = Nothing
        Return result

    End Function

    Public Function GetFactionNameParams(ByVal factionId As String, Optional uiColors As Boolean = True) As Object()

        ' With a null or unknown id the result is the localized text {1001,9002}, no short name
        ' and black.
        Dim name As String = Languages.GetText("{1001,9002}")
        Dim shortname As String = Nothing
        Dim color As Drawing.Color = Drawing.Color.Black

        If factionId IsNot Nothing Then

            If Factions IsNot Nothing Then
                If Factions.Contains(factionId) Then

                    Dim faction As xml_node = Factions(factionId)
                    name = Languages.GetText(faction("name"))
                    shortname = Languages.GetText(faction("shortname"))
                    ' The player faction is shown in green only when UI colours are requested;
                    ' every other faction takes its loaded r, g and b, and because only three
                    ' channels are passed the colour is always opaque.
                    If factionId = "player" And uiColors Then
                        color = Drawing.Color.Green
                    Else
                        color = Drawing.Color.FromArgb(faction("color.r"), faction("color.g"), faction("color.b"))
                    End If

                End If
            End If

        End If

        Return {name, shortname, color}

    End Function

    Public Function GetFactionName(ByVal factionId As String, Optional complex As xml_node = Nothing) As String

        ' An unknown id is returned as the name itself; a known faction with a short name gives
        ' "Name (Short)".
        Dim name As String = factionId

        If Factions IsNot Nothing Then
            If Factions.Contains(factionId) Then
                Dim faction As xml_node = Factions(factionId)
                name = Languages.GetText(faction("name"))
                If faction("shortname") IsNot Nothing Then name &= " (" & Languages.GetText(faction("shortname")) & ")"
            End If
        End If

        Return name

    End Function

    Public Function GetFactionBuildWares(ByVal factionId As String) As String()

        ' A non-null id needs Factions to be loaded, because Contains is called on it.
        If factionId Is Nothing OrElse Not Factions.Contains(factionId) Then Return {}

        Dim faction As xml_node = Factions(factionId)
        Dim method As String

        ' The build method comes from buildrules.method, then primaryrace, and finally falls back
        ' to "default".
        If faction("buildrules.method") IsNot Nothing Then
            method = faction("buildrules.method")
        Else
            method = faction("primaryrace")
        End If
        If method Is Nothing Then method = "default"

        ' An unknown method gives an empty array.
        If Not WaresMethods.Nodes.Contains(method) Then Return {}

        Dim wares As Collection = CType(WaresMethods.Nodes(method), xml_node)("buildwares").Nodes()

        Dim skipwares() As String = {
            "ore",
            "silicon"
        }

        ' result stays Nothing when the method has no build wares, so callers can get Nothing here
        ' even though earlier exits return an empty array.
        Dim result() As String = Nothing

        For Each x As xml_node In wares
            Dim ware As String = x("ware")
            ' The player faction never gets ore or silicon in its build ware list.
            If factionId = "player" AndAlso skipwares.Contains(ware) Then Continue For
            If result Is Nothing Then
                ReDim result(0)
            Else
                ' ReDim Preserve with the current length as the new upper bound grows the array by
                ' one: a length of 2 becomes indices 0 to 2, and the new last slot is filled
                ' below.
                ReDim Preserve result((result.Length))
            End If
            result(result.Length - 1) = ware
        Next

        Return result

    End Function

    Public Function GetPossibleBuildwares() As String()

        Dim method As String = "default"
        ' Always reads the "default" method and expects it to exist in WaresMethods; unlike
        ' GetFactionBuildWares, no wares are filtered out.
        Dim wares As Collection = CType(WaresMethods.Nodes(method), xml_node)("buildwares").Nodes()

        Dim result() As String = Nothing
        For Each x As xml_node In wares
            Dim ware As String = x("ware")
            If result Is Nothing Then
                ReDim result(0)
            Else
                ReDim Preserve result((result.Length))
            End If
            result(result.Length - 1) = ware
        Next

        Return result

    End Function

End Module
