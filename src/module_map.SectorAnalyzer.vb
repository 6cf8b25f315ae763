Imports X4Builder.core
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Partial Module module_map

    ''' <summary>
    ''' Returns the cached mining list if analyzer.mining already exists; otherwise fills it once
    ''' from intersecting regions and replaces its nodes. Wares are keyed by ware id, so a ware seen
    ''' in several regions or areas appears once, keeping the highest yield (and rating) found.
    ''' Returns Nothing for a null sector.
    ''' </summary>
    Private Function GetSectorAnalyzerMinings(sector As xml_node) As Collection
        If sector Is Nothing Then
            Return Nothing
        End If

        If sector("analyzer.mining") Is Nothing Then

            If sector("analyzer") Is Nothing Then sector.Nodes.Add(New xml_node("analyzer"))
            If sector("analyzer.mining") Is Nothing Then sector("analyzer").Nodes.Add(New xml_node("mining"))
            ' Clears any leftover children so a freshly created mining node starts empty before
            ' its Nodes are replaced below.
            sector("analyzer.mining").Nodes.Clear()

            Dim Wares As New Collection
            ' Regions hang off the sector's parent, so every region of that parent is tested for
            ' overlap with this sector.
            Dim regions As xml_node = CType(sector("parent"), xml_node)("connections.regions")
            If regions IsNot Nothing Then
                For Each region As xml_node In regions.Nodes
                    If SectorIntersectRegion(sector, region) Then
                        If region("resources") IsNot Nothing Then
                            ' A region with an empty resources list adds nothing and is skipped.
                            If region("resources").Nodes.Count = 0 Then
                                Continue For
                            End If
                            ' With resourceareas present, only wares that are both listed by the
                            ' region and found in the sector's areas are taken. Without them,
                            ' every ware in the region's resources is taken directly.
                            If sector("resourceareas") IsNot Nothing Then
                                ' Builds a space-joined list of the region's ware ids, for example
                                ' "a b c" for three resources. Concatenating onto Nothing acts as
                                ' an empty string. The list is later searched with a substring
                                ' test.
                                Dim taget_resources As String = Nothing
                                For Each resource_area As xml_node In region("resources").Nodes
                                    taget_resources &= " " & resource_area("ware")
                                Next
                                taget_resources = taget_resources.Trim

                                For Each resourcearea As xml_node In sector("resourceareas").Nodes
                                    ' Below distVersion 9, each resource area lists its wares as
                                    ' children with their own yield. From 9 on, an area carries a
                                    ' single yieldid that is decoded through RegionYields.
                                    If main.distVersion < 9 Then
                                        For Each area_res As xml_node In resourcearea.Nodes
                                            Dim analizedWareId As String = area_res("id")
                                            If taget_resources.Contains(analizedWareId) Then
                                                Dim yieldValue As Integer = GetRegionYieldValue(area_res("yield"))
                                                If Not Wares.Contains(analizedWareId) Then
                                                    Dim xWare As New xml_node("resource")
                                                    xWare("id") = analizedWareId
                                                    xWare("name") = module_ware.Wares(analizedWareId)("name")
                                                    xWare("yield") = yieldValue
                                                    Wares.Add(xWare, analizedWareId)
                                                Else
                                                    Dim xWare As xml_node = Wares(analizedWareId)
                                                    ' A repeated ware keeps the larger of the stored and
                                                    ' new yield.
                                                    If yieldValue > xWare("yield") Then xWare("yield") = yieldValue
                                                End If
                                            End If
                                        Next
                                    Else
                                        ' Areas without a yieldid are ignored in this branch.
                                        Dim YieldIdRT As String = resourcearea("yieldid")
                                        If YieldIdRT IsNot Nothing Then

                                            Dim resourcedensity As String = resourcearea("yield")
                                            Dim xWare_Params = GetRegionYieldParams(YieldIdRT)
                                            Dim xWareRT As xml_node = xWare_Params(0)
                                            Dim analizedWareId As String = xWare_Params(1)
                                            If xWareRT IsNot Nothing Then
                                                ' With no yield on the area, its density equals the
                                                ' base density, which makes mult 1 and keeps the
                                                ' base rating.
                                                If resourcedensity Is Nothing Then resourcedensity = xWareRT("resourcedensity")
                                                If taget_resources.Contains(analizedWareId) Then
                                                    Dim yieldValue As Integer = GetRegionYieldValue9(sector, analizedWareId)

                                                    ' Scales the base rating by the area's density
                                                    ' relative to the base density. For example, density
                                                    ' 2 against a base of 4 gives mult 0.5, so a rating
                                                    ' of 10 becomes 5 when stored as an Integer.
                                                    Dim mult As Single = resourcedensity / xWareRT("resourcedensity")
                                                    Dim ratingValue As Integer = xWareRT("rating") * mult
                                                    If Not Wares.Contains(analizedWareId) Then
                                                        Dim xWare As New xml_node("resource")
                                                        xWare("id") = analizedWareId
                                                        xWare("name") = module_ware.Wares(analizedWareId)("name")
                                                        xWare("yield") = yieldValue
                                                        xWare("rating") = ratingValue
                                                        Wares.Add(xWare, analizedWareId)
                                                    Else
                                                        Dim xWare As xml_node = Wares(analizedWareId)
                                                        If yieldValue > xWare("yield") Then xWare("yield") = yieldValue
                                                        If ratingValue > xWare("rating") Then xWare("rating") = ratingValue
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                                Continue For
                            Else
                                ' In this branch the yield comes from the region's own resource
                                ' entries, since no sector areas exist to narrow them.
                                For Each area_res As xml_node In region("resources").Nodes
                                    Dim analizedWareId As String = area_res("ware")
                                    Dim yieldValue As Integer = 0
                                    If main.distVersion < 9 Then
                                        yieldValue = GetRegionYieldValue(area_res("yield"))
                                    Else
                                        yieldValue = GetRegionYieldValue9(sector, analizedWareId)
                                    End If

                                    If Wares.Contains(analizedWareId) Then
                                        If Wares(analizedWareId)("yield") < yieldValue Then Wares(analizedWareId)("yield") = yieldValue
                                    Else
                                        Dim xWare As New xml_node("ware")
                                        xWare("id") = analizedWareId
                                        xWare("name") = module_ware.Wares(analizedWareId)("name")
                                        xWare("yield") = yieldValue
                                        Wares.Add(xWare, analizedWareId)
                                    End If
                                Next
                            End If
                        End If
                    End If
                Next
            End If

            ' Replaces the mining node's children with the collected wares keyed by id, which
            ' caches the result for later calls.
            sector("analyzer.mining").Nodes = Wares
        End If

        ' Sorting runs on every call, including calls that return the cached list.
        SortBalance(sector("analyzer.mining").Nodes, ui_draw.uiSortMethods.Name)
        Return sector("analyzer.mining").Nodes
    End Function

    ''' <summary>
    ''' Decodes a yield id of underscore-separated parts into a resourcearea node. The node carries
    ''' the region size, the matching yield entry for the ware and, if present, a gather speed
    ''' entry. Returns a two-element array of that node and the ware id. Both elements are Nothing
    ''' when the id or RegionYields is missing.
    ''' </summary>
    Public Function GetRegionYieldParams(yieldId As String) As Object
        Dim result_RunTime As xml_node = Nothing
        Dim result_ware As String = Nothing

        If yieldId IsNot Nothing And RegionYields IsNot Nothing Then
            SyncLock mSyncLock

                ' The id must have at least four parts, otherwise indexing p(3) throws. For
                ' example, "a_b_c_d" gives region "a_b", ware "c" and yield "d", and a fifth part
                ' "e" is taken as the gather speed id.
                Dim p() As String = yieldId.Split("_"c)
                Dim region As String = p(0) & "_" & p(1)
                Dim ware As String = p(2)
                Dim yield As String = p(3)
                Dim GatherSpeedId As String = Nothing
                If p.Length = 5 Then GatherSpeedId = p(4)

                result_RunTime = New xml_node("resourcearea")
                result_RunTime("id") = yieldId
                result_RunTime("ware") = ware
                result_ware = ware

                If RegionYields.Contains("boundaries") Then
                    Dim boundaries As xml_node = RegionYields("boundaries")
                    If boundaries.Nodes.Contains(region) Then
                        Dim xboundaries As xml_node = boundaries.Nodes(region)
                        ' Size is the r value of the region's boundary entry, and it is left unset
                        ' when the region is unknown.
                        result_RunTime("size") = xboundaries("size.r")
                    End If

                End If

                If RegionYields.Contains("yields") Then
                    Dim yields As xml_node = RegionYields("yields")
                    If yields.Nodes.Contains(yield) Then
                        Dim xyield As xml_node = yields.Nodes(yield)
                        If xyield.Nodes.Contains(ware) Then
                            ' Attaches the yield table's entry for this ware only when both the
                            ' yield level and the ware are listed.
                            result_RunTime.Nodes.Add(xyield.Nodes(ware))
                        End If
                    End If
                End If

                If GatherSpeedId IsNot Nothing And RegionYields.Contains("gatherspeeds") Then
                    Dim YieldSpeeds As xml_node = RegionYields("gatherspeeds")
                    If YieldSpeeds.Nodes.Contains(GatherSpeedId) Then
                        result_RunTime.Nodes.Add(YieldSpeeds.Nodes(GatherSpeedId))
                    End If
                End If

            End SyncLock
        End If

        Return New Object() {result_RunTime, result_ware}
    End Function

    ''' <summary>
    ''' Looks up one ware in the sector balance built by GetSectorAnalyzerBalance with the same
    ''' relation settings. Returns Nothing when the sector or ware id is null, or when the ware is
    ''' absent.
    ''' </summary>
    Public Function GetSectorAnalyzerWare(sector As xml_node, analizedWareId As String, checkRelation As Boolean, relations As Collection) As xml_node
        If sector Is Nothing Or analizedWareId Is Nothing Then Return Nothing
        Dim result As xml_node = Nothing

        Dim sectorBalance As Collection = GetSectorAnalyzerBalance(sector, checkRelation, relations)
        If sectorBalance IsNot Nothing Then
            If sectorBalance.Contains(analizedWareId) Then result = sectorBalance(analizedWareId)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Builds and caches a per-faction station summary under analyzer.stations, with each faction
    ''' node holding its id, name, color and amount. When checkRelation is set and relations are
    ''' given, returns a new node that drops factions strongly hostile to the player. Otherwise
    ''' returns the cached node itself.
    ''' </summary>
    Private Function GetSectorAnalyzerStation(sector As xml_node, checkRelation As Boolean, relations As Collection) As xml_node
        If sector Is Nothing Then
            Return Nothing
        End If

        If sector("analyzer.stations") Is Nothing Then

            If sector("analyzer") Is Nothing Then sector.Nodes.Add(New xml_node("analyzer"))
            If sector("analyzer.stations") Is Nothing Then sector("analyzer").Nodes.Add(New xml_node("stations"))
            sector("analyzer.stations").Nodes.Clear()

            Dim stations As New Collection
            Dim playerStations As New Collection
            Dim stationCount As Long = GetSectorStations(sector, stations, playerStations, checkRelation, relations)
            ' With no stations, this returns the empty node at once, without setting a count,
            ' filtering or sorting. Because the node now exists, later calls treat it as cached.
            If stationCount = 0 Then Return sector("analyzer.stations")

            ' Player stations are merged into the same list, so each station adds one to its
            ' owner's amount.
            For Each station As xml_node In playerStations
                stations.Add(station)
            Next

            Dim sectorFactions As New Collection
            Dim xFaction As xml_node = Nothing
            For Each station As xml_node In stations
                Dim sOwner As String = station("owner")
                ' Owners that are missing or not in the faction table are grouped under the single
                ' key "ownerless".
                If sOwner Is Nothing OrElse Not module_faction.Factions.Contains(sOwner) Then sOwner = "ownerless"

                If Not sectorFactions.Contains(sOwner) Then
                    Dim tFaction As xml_node
                    ' Unknown owners get a fixed name string and a grey color of 151,151,151 in
                    ' place of a faction table entry.
                    If Not module_faction.Factions.Contains(sOwner) Then
                        tFaction = New xml_node("faction")
                        tFaction("name") = "{1001,9002}"
                        tFaction.Nodes.Add(New xml_node("color"))
                        tFaction("color.r") = 151
                        tFaction("color.g") = 151
                        tFaction("color.b") = 151
                    Else
                        tFaction = module_faction.Factions(sOwner)
                    End If

                    xFaction = New xml_node("faction")
                    xFaction("id") = sOwner
                    xFaction("name") = tFaction("name")

                    Dim thisColor As Color = Color.FromArgb(tFaction("color.r"), tFaction("color.g"), tFaction("color.b"))
                    ' The player's stations are always shown in green, whatever the faction table
                    ' says.
                    If sOwner = "player" Then thisColor = Color.Green

                    xFaction("color") = thisColor
                    sectorFactions.Add(xFaction, sOwner)
                End If

                xFaction = sectorFactions(sOwner)
                ' Counts once per station, whether or not its faction entry was just
                ' created.
                xFaction("amount") += 1
            Next

            sector("analyzer.stations").Nodes = sectorFactions
            ' Stores the total from GetSectorStations, the NPC and player stations counted
            ' above.
            sector("analyzer.stations.count") = stationCount
        End If

        Dim result As xml_node = Nothing
        If checkRelation And relations IsNot Nothing Then
            result = New xml_node("stations")
            For Each faction As xml_node In sector("analyzer.stations").Nodes
                Dim factionId As String = faction("id")
                Dim factionRelation As Single = 0
                ' A faction with no relations entry, or no entry toward the player, keeps relation
                ' 0 and is therefore listed.
                If relations.Contains(factionId) Then
                    For Each faction_relation As xml_node In relations(factionId)("relations").Nodes
                        If faction_relation("faction") = "player" Then
                            factionRelation = ui_draw.ui_GetRelation(faction_relation("relation"))
                            Exit For
                        End If
                    Next
                End If
                ' Factions whose relation to the player maps below -10 are left out. For example,
                ' a mapped value of -15 is dropped, while -10 is kept.
                If factionRelation < -10 Then Continue For
                ' The filtered node reuses the cached faction nodes, keyed by faction id, and
                ' leaves the cached list itself unchanged.
                result.Nodes.Add(faction, factionId)
            Next
        Else
            result = sector("analyzer.stations")
        End If

        ' When no filtering happens, this sorts the cached node in place.
        SortBalance(result.Nodes, ui_draw.uiSortMethods.Name)
        Return result

    End Function

End Module
