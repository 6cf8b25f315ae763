Partial Public Class page_ShipProperties
    Inherits ui_Page_Template

    ''' 	<summary>
    '''     Add the ship's existing equipment into a military group hierarchy.
    '''   </summary>
    Public Function GetShipMilitaryGroups(Optional ByVal ship As xml_node = Nothing, Optional ByVal setLoadouts As Boolean = True, Optional ByVal addGroupsToShip As Boolean = True) As Object

        ' With no ship passed in, the page's current ship is used; if there is none either, there
        ' is nothing to group. A ship with none of turrets, weapons or shields also returns
        ' Nothing before any node is built.
        If ship Is Nothing Then ship = mShip
        If ship Is Nothing Then Return Nothing
        If ship("equipments.turrets") Is Nothing And ship("equipments.weapons") Is Nothing And ship("equipments.shields") Is Nothing Then Return Nothing

        'get the racial base class for this ship
        Dim ship_race As String = ship("properties.identification.makerrace")
        ' Only "xenon" and "khaak" are kept; any other maker race becomes Nothing before it is
        ' handed to GetBestShield for the default shield choice.
        Select Case ship_race
            Case "xenon", "khaak"
            Case Else : ship_race = Nothing
        End Select

        'make a military container for the turrets, shields and weapons
        Dim xTurret_Group As New xml_node("turrets")
        Dim xShield_Group As New xml_node("shields")
        Dim xWeapon_Group As New xml_node("weapons")

        Dim xNodes As Collection = Nothing
        Dim xClass As String = Nothing
        Dim xGroups As SortedList(Of String, xml_node) = Nothing
        ' t counts every turret and shield seen, and it is never reset between the two passes.
        ' That makes each ungrouped item's key unique. xl, l, m and s are per-size counters for
        ' the tree index.
        Dim t As Integer = 0
        Dim xl As Integer = 0
        Dim l As Integer = 0
        Dim m As Integer = 0
        Dim s As Integer = 0

        'check to see if loadout attributes exist
        Dim use_loadouts As Boolean = False
        ' Loadouts are used when either the macros or the groups section exists. In that case
        ' SetMilitaryLoadouts supplies each group's choice, and the GetBestMilitary and
        ' GetBestShield defaults are not used.
        If ship("properties.loadouts.loadout.macros") IsNot Nothing _
        Or ship("properties.loadouts.loadout.groups") IsNot Nothing Then
            use_loadouts = True
        End If

        'enumerate thru the turrets and shields to identify which 
        'military class and (size class) that each is
        For nTurretOrShield As Integer = 1 To 2

            ' Pass 1 reads turrets and pass 2 reads shields. Both passes share the grouping code
            ' below, and xClass records which pass produced a group.
            Select Case nTurretOrShield
                Case 1 'turrets
                    If ship("equipments.turrets") Is Nothing Then Continue For
                    xNodes = ship("equipments.turrets").Nodes
                    xClass = "turret"
                Case 2 'shields
                    If ship("equipments.shields") Is Nothing Then Continue For
                    xNodes = ship("equipments.shields").Nodes
                    xClass = "shield"
            End Select

            'spin thru an enumeration of turrets or shields
            xGroups = New SortedList(Of String, xml_node)
            If xNodes IsNot Nothing Then

                For Each xNode As xml_node In xNodes

                    Dim xSize As String = "0"                  'sort index value
                    Dim xSizes As String = ""                  'suffix character (XL, L, M, S)
                    Dim xSizel As String = ""                  'complete word (extralarge, large, medium, small)
                    t += 1

                    'get the sort index for this turret or shield
                    If xNode("tags").Contains("extralarge") Then : xSize = "1" : xSizes = "XL" : xSizel = "extralarge"
                    ElseIf xNode("tags").Contains("large") Then : xSize = "2" : xSizes = "L" : xSizel = "large"
                    ElseIf xNode("tags").Contains("medium") Then : xSize = "3" : xSizes = "M" : xSizel = "medium"
                    ElseIf xNode("tags").Contains("small") Then : xSize = "4" : xSizes = "S" : xSizel = "small"
                    End If

                    'get the group attribute value (if it exists)
                    Dim g As String = xNode("group")
                    ' The key combines size and group, e.g. a large turret in group1 gives
                    ' "2_group1", so turrets of one group and size merge. Without a group
                    ' attribute, the item's own name is used together with the running counter,
                    ' e.g. "3_5_turret_a", so every ungrouped item becomes its own group.
                    Dim n As String = xSize & "_" & g
                    If g Is Nothing Then g = xNode("name") : n = xSize & "_" & t & "_" & g
                    If System.Diagnostics.Debugger.IsAttached AndAlso g.Contains("group11") Then System.Diagnostics.Debugger.Break()

                    'Look for the group within the collection, adding it if it does not exist.
                    Dim xGroup As xml_node = Nothing
                    ' The first item seen for a key creates the group, so its tags and size
                    ' describe the whole group. Later items with the same key only add to the
                    ' amount and the member list.
                    If Not xGroups.ContainsKey(n) Then
                        xGroup = New xml_node("group")
                        xGroup("name") = g.ToLower
                        xGroup("size") = xSizes
                        xGroup("size_tag") = xSizel
                        xGroup("tags") = NormalizeMilitaryTags(xNode("tags"))
                        xGroup("class") = xClass
                        xGroup("optional") = 1
                        xGroups.Add(n, xGroup)
                    Else
                        xGroups.TryGetValue(n, xGroup)
                    End If
                    With xGroup
                        ' Each member adds one, so amount ends as the number of items sharing this
                        ' key. That count is later copied into "exist" when a default macro is
                        ' chosen.
                        .Attribute("amount") += 1       'increment the amount associated with this group
                        .Nodes.Add(xNode("name"), xNode("name"))
                    End With
                Next
            End If

            'go thru and set an index for each group for sorting on the UI tree
            xl = 0 : l = 0 : m = 0 : s = 0
            ' The index numbers groups within their own size, in key order. For example, two L
            ' groups and one M group get L indices 1 and 2 and M index 1. A group with no size
            ' gets no index.
            For Each kvp As KeyValuePair(Of String, xml_node) In xGroups
                Dim xGroup As xml_node = kvp.Value
                If xGroup("size") = "XL" Then xl += 1 : xGroup("index") = xl
                If xGroup("size") = "L" Then l += 1 : xGroup("index") = l
                If xGroup("size") = "M" Then m += 1 : xGroup("index") = m
                If xGroup("size") = "S" Then s += 1 : xGroup("index") = s

                If setLoadouts Then
                    If use_loadouts Then 'get the loadout information for this group
                        SetMilitaryLoadouts(ship, xGroup)
                    ElseIf nTurretOrShield = 1 Then
                        ' Turrets take the id of the GetBestMilitary result as their macro,
                        ' passing "missile" as the third argument. The weapon pass below passes
                        ' Nothing there instead. When the chosen macro has a bullet id, it is
                        ' stored as "launched".
                        Dim macro As xml_node = GetBestMilitary(xGroup("tags"), "params.peak", "missile")
                        If macro IsNot Nothing Then
                            xGroup("macro") = macro("id")
                            xGroup("exist") = xGroup("amount")
                            If macro("properties.bullet.id") IsNot Nothing Then
                                xGroup("launched") = macro("properties.bullet.id")
                            End If
                        End If
                    ElseIf nTurretOrShield = 2 Then
                        ' Shields look up by the full size word and the race kept above, and they
                        ' store the macro's name rather than its id.
                        Dim macro As xml_node = GetBestShield(xGroup("size_tag"), xGroup("tags"), ship_race)
                        If macro IsNot Nothing Then
                            xGroup("macro") = macro("name")
                            xGroup("exist") = xGroup("amount")
                        End If
                    End If
                End If

                If xClass = "turret" Then
                    xTurret_Group.Nodes.Add(xGroup, xGroup("name"))
                ElseIf xClass = "shield" Then
                    xShield_Group.Nodes.Add(xGroup, xGroup("name"))
                End If
            Next
        Next

        'add the weapons to the military object
        If ship("equipments.weapons") IsNot Nothing Then

            'examine whether this ship has weapon symmetry
            'and whether position coordinates exist
            Dim def_symmetry As Boolean = False
            Dim base_z As Single = 0
            ' Any tag containing "symmetry" (including symmetry_left and similar) marks the whole
            ' ship as symmetric. base_z is taken from the last weapon whose tags contain
            ' "symmetry_".
            For Each xWeapon As xml_node In ship("equipments.weapons").Nodes
                If xWeapon("tags").Contains("symmetry") Then def_symmetry = True
                If xWeapon("tags").Contains("symmetry_") Then base_z = xWeapon("z")
            Next

            'enumerate via the "weapon" groups in the list
            xGroups = New SortedList(Of String, xml_node)
            ' Missile groups are also collected here when first created, so they can be pulled out
            ' and re-placed after the non-missile groups are arranged.
            Dim xWeapons As New Collection
            For Each xWeapon As xml_node In ship("equipments.weapons").Nodes

                ' nSort starts as the size digit and gets a position suffix. Missiles take "b" on
                ' symmetric ships and "d" otherwise. On non-symmetric ships, weapons with x > 0
                ' take "a" and the rest take "c". In key order this puts larger sizes first and,
                ' within a size, a before c before d.
                Dim nSort As String = "0"                      'sort index value
                Dim nSortCode As String = ""                   'letter "S, M, L, XL"
                Dim nSortIndex As Integer = 0                  'numeric 1 thru 4
                Dim tags As String = xWeapon("tags")

                'get the size index and suffix for this missile type
                If tags.Contains("extralarge") Then : nSortIndex = 1 : nSort = "1" : nSortCode = "XL"
                ElseIf tags.Contains("large") Then : nSortIndex = 2 : nSort = "2" : nSortCode = "L"
                ElseIf tags.Contains("medium") Then : nSortIndex = 3 : nSort = "3" : nSortCode = "M"
                ElseIf tags.Contains("small") Then : nSortIndex = 4 : nSort = "4" : nSortCode = "S"
                End If

                Dim gname As String = xWeapon("name")
                Dim n As String
                Dim xGroup As xml_node

                'if this is a missile
                If tags.Contains("missile") Then '  weapon_has_missiles
                    If def_symmetry Then nSort += "b" Else nSort += "d"

                    'Or, if NOT symmetric
                ElseIf Not def_symmetry Then
                    If xWeapon("x") > 0 Then nSort += "a" Else nSort += "c"
                    'a is left
                    'c is right

                    'Or, if symmetric.
                Else
                    ' Tags are split on spaces and handled in order, so a later symmetry token can
                    ' overwrite what an earlier one set. For example, symmetry_left sets nSort to
                    ' "b_2" outright, dropping the size digit.
                    Dim attrs As String() = tags.Split(New Char() {" "})
                    For Each attr In attrs
                        If attr.Contains("symmetry_") Then
                            If attr.Contains("symmetry_left") Then
                                nSort = "b_2"
                            ElseIf attr.Contains("symmetry_right") Then
                                nSort = "d_2"
                            Else 'symmetry_top_#
                                ' Worked example: "symmetry_top_2" becomes "1_2". If the token
                                ' list also holds exactly "symmetry_right", Val("1_2") reads 1, so
                                ' attr becomes "3". The result then replaces the last character of
                                ' nSort, so a size "2" becomes "1_2" (or "3").
                                attr = Replace(attr, "top", "1")
                                attr = Replace(attr, "bottom", "3")
                                attr = Replace(attr, "symmetry_", "")
                                'up close (top_1, top_2, bottom_1, bottom_2) = b
                                'down close (top_3, top_4, bottom_3, bottom_4) = d
                                'down far (top_5, top_6, bottom_5, bottom_6) = e
                                If attrs.Contains("symmetry_right") Then
                                    attr = 4 - Val(attr)
                                End If
                                nSort = Strings.Left(nSort, nSort.Length - 1) & attr
                            End If
                        Else
                            If attr = "symmetry" Then
                                ' The plain "symmetry" token appends "e_2" when the weapon sits
                                ' further back than base_z and no token equals exactly
                                ' "symmetry_". Otherwise it appends "b_2", so "2" becomes "2e_2"
                                ' or "2b_2".
                                If CSng(Val(xWeapon("z"))) > base_z And Not attrs.Contains("symmetry_") Then
                                    nSort += "e_2"
                                Else
                                    nSort += "b_2"
                                End If
                            End If
                        End If
                    Next
                End If

                ' The key ends with the weapon's own name, so only weapons with the same name and
                ' the same position code share a group.
                n = nSort & "_" & gname
                xGroup = Nothing
                If Not xGroups.ContainsKey(n) Then
                    xGroup = New xml_node("group")
                    xGroup("name") = gname.ToLower
                    xGroup("size") = nSortCode
                    xGroup("size_index") = nSortIndex
                    xGroup("tags") = NormalizeMilitaryTags(tags)
                    xGroup("class") = "weapon"
                    xGroup("optional") = 1
                    xGroups.Add(n, xGroup)
                    If tags.Contains("missile") Then xWeapons.Add(xGroup, xGroup("name"))
                Else
                    xGroups.TryGetValue(n, xGroup)
                End If
                With xGroup
                    .Attribute("amount") += 1       'increment the amount associated with this group
                End With
            Next

            '1. Add non-missile launchers into the WeaponGroup
            Dim xNonWeapons As New Collection
            ' x_ss records the position, counting only non-missile groups, of the first
            ' symmetry_right group. Missiles are removed before x_ss is used, so it then matches
            ' the actual list position. ssi is the running count behind it.
            Dim x_ss As Integer = -1
            Dim ssi As Integer = 1
            For Each kvp As KeyValuePair(Of String, xml_node) In xGroups
                Dim xGroup As xml_node = kvp.Value
                ' On symmetric ships, groups tagged neither symmetry nor missile are held back in
                ' xNonWeapons. Everything else goes into the weapon group in key order.
                If def_symmetry And Not _
                   xGroup("tags").Contains("symmetry") And Not _
                   xGroup("tags").Contains("missile") Then
                    xNonWeapons.Add(xGroup, xGroup("name"))
                Else
                    xWeapon_Group.Nodes.Add(xGroup, xGroup("name"))
                    If xGroup("tags").Contains("symmetry_right") And x_ss = -1 Then
                        x_ss = ssi
                    End If
                    If Not xGroup("tags").Contains("missile") Then ssi += 1 'increment sort index for everything that is not a missile
                End If
            Next

            '2. Add non-missile launchers into the WeaponGroup
            If def_symmetry Then
                ' Missiles come out first, so the positions computed below refer only to
                ' non-missile groups. They are re-inserted at the end of this block.
                For Each ml As xml_node In xWeapons
                    xWeapon_Group.Nodes.Remove(ml("name"))
                Next
                Dim x_sl As Integer = -1    'weapon group start left location
                Dim x_sr As Integer = -1    'weapon group start right location (right side weapons get put in the back)
                ' x_sl is the size index (1 = XL to 4 = S) of the first remaining group. x_sr is
                ' half the count, assigned to an Integer with banker's rounding, so 5 groups give
                ' 2 and 7 give 4.
                If xWeapon_Group.Nodes.Count > 0 Then x_sl = xWeapon_Group.Nodes(1)("size_index")
                x_sr = xWeapon_Group.Nodes.Count / 2
                For Each nw As xml_node In xNonWeapons
                    ' A held-back group of the leading size goes just before the right-side block
                    ' when one exists, and both counters advance so the next one follows it.
                    ' Otherwise it goes after the middle position. A larger size (lower index)
                    ' goes to the front, and a smaller size goes to the end.
                    If nw("size_index") = x_sl Then
                        If x_ss > 0 Then
                            'weapon group needs to sort on size-even if there is only 1 or 2 launchers of a particular size.
                            'else, the sort falls to LIFO due to rearrangements on the list.
                            x_sr = x_ss
                            xWeapon_Group.Nodes.Add(nw, nw("name"), x_sr)
                            x_sr += 1
                            x_ss += 1
                        ElseIf x_sr < 1 Then
                            xWeapon_Group.Nodes.Add(nw, nw("name"), 1)
                            x_sr += 1
                        Else
                            xWeapon_Group.Nodes.Add(nw, nw("name"), , x_sr)
                            x_sr += 1
                        End If
                    ElseIf nw("size_index") < x_sl Then
                        xWeapon_Group.Nodes.Add(nw, nw("name"), 1)
                    Else
                        If xWeapon_Group.Nodes.Count = 0 Or x_sl = -1 Then
                            xWeapon_Group.Nodes.Add(nw, nw("name"))
                        Else
                            xWeapon_Group.Nodes.Add(nw, nw("name"), , xWeapon_Group.Nodes.Count)
                        End If
                    End If
                Next
                ' Each missile is inserted before x_ss, which does not change inside this loop, so
                ' each later missile lands ahead of the previous one. Without a right-side block,
                ' the missiles go after x_sr, or at the front when x_sr is 0.
                For Each ml As xml_node In xWeapons
                    If x_ss > 0 Then
                        xWeapon_Group.Nodes.Add(ml, ml("name"), x_ss)
                    ElseIf x_sr < 1 And xWeapon_Group.Nodes.Count > 0 Then
                        xWeapon_Group.Nodes.Add(ml, ml("name"), 1)
                    ElseIf x_sr < 1 Then
                        xWeapon_Group.Nodes.Add(ml, ml("name"))
                    Else
                        xWeapon_Group.Nodes.Add(ml, ml("name"), , x_sr)
                    End If
                Next
            End If

            'go thru and set an index for each group for sorting on the UI tree
            xl = 0 : l = 0 : m = 0 : s = 0
            ' Indexes are recomputed in the final arranged order, and size_index is reset from the
            ' size letter. Groups placed by position above therefore still number 1, 2, ... within
            ' each size.
            For Each xGroup As xml_node In xWeapon_Group.Nodes
                If xGroup("size") = "XL" Then xl += 1 : xGroup("index") = xl : xGroup("size_index") = 1
                If xGroup("size") = "L" Then l += 1 : xGroup("index") = l : xGroup("size_index") = 2
                If xGroup("size") = "M" Then m += 1 : xGroup("index") = m : xGroup("size_index") = 3
                If xGroup("size") = "S" Then s += 1 : xGroup("index") = s : xGroup("size_index") = 4
                If setLoadouts Then 'get the loadout information for this group
                    If use_loadouts Then
                        SetMilitaryLoadouts(ship, xGroup)
                    Else
                        ' Weapons without loadouts get their default from GetBestMilitary with
                        ' Nothing as the third argument. The macro id and any bullet id are stored
                        ' as they are for turrets.
                        Dim macro As xml_node = GetBestMilitary(xGroup("tags"), "params.peak", Nothing)
                        If macro IsNot Nothing Then
                            xGroup("macro") = macro("id")
                            xGroup("exist") = xGroup("amount")
                            If macro("properties.bullet.id") IsNot Nothing Then
                                xGroup("launched") = macro("properties.bullet.id")
                            End If
                        End If
                    End If
                End If
            Next
        End If


        'create a military object of turrets and shields
        Dim xMilitary As New xml_node("military")

        'check to see if the childnodes contain any children.
        'because if they do , we add them to the military object
        If xTurret_Group.Nodes.Count <> 0 Then xMilitary.Nodes.Add(xTurret_Group, "turrets")
        If xShield_Group.Nodes.Count <> 0 Then xMilitary.Nodes.Add(xShield_Group, "shields")
        If xWeapon_Group.Nodes.Count <> 0 Then xMilitary.Nodes.Add(xWeapon_Group, "weapons")

        'check to see if the military object has any children.
        'if it doesnt, destroy the object and set it to "unused" (nothing)
        If addGroupsToShip Then
            ' Any earlier military node is removed first so repeated calls don't stack. If the new
            ' one is empty, the ship is left with no military node at all.
            If ship.Nodes.Contains("military") Then ship.Nodes.Remove("military")
            If xMilitary.Nodes.Count <> 0 Then ship.Nodes.Add(xMilitary, "military")
        End If
        ' Callers receive Nothing, not an empty node, when the ship yielded no groups.
        If xMilitary.Nodes.Count = 0 Then xMilitary = Nothing

        Return xMilitary
    End Function
    ''' <summary>
    ''' Returns True when either loadout section assigned a macro to the group. When it does, the
    ''' group's macro, exist, loadout and optional attributes are overwritten.
    ''' </summary>
    Private Function SetMilitaryLoadouts(ByVal ship As xml_node, ByRef group As xml_node) As Boolean

        'if there are any loadout sets, then try to set the loadout for this group 
        If group Is Nothing Then Return False
        If ship Is Nothing Then Return False
        Dim bFound As Boolean = False

        'check for the 'macros' loadouts and, if defined, find the 
        'best match (least optional) one for this equipment group
        If ship("properties.loadouts.loadout.macros") IsNot Nothing Then
            ' Only "weapon" entries are checked, and a match is any path containing the group name
            ' as a substring. The first match wins; the optional values of other entries are not
            ' compared.
            For Each xLoadout As xml_node In ship("properties.loadouts.loadout.macros").Nodes
                If xLoadout.Name <> "weapon" Then Continue For
                If xLoadout("path").Contains(group("name")) Then
                    Dim sLoadout As String = xLoadout("macro")
                    Dim nOpt As Integer = xLoadout("optional")
                    ' An entry that matches but has no macro ends the search, leaving the group
                    ' unchanged by this section.
                    If sLoadout Is Nothing Then Exit For
                    group("macro") = sLoadout
                    ' "exist" takes the entry's exact count when given. Otherwise it takes the
                    ' whole group's amount.
                    If xLoadout("exact") IsNot Nothing Then
                        group("exist") = xLoadout("exact")
                    Else : group("exist") = group("amount")
                    End If
                    group("loadout") = sLoadout
                    group("optional") = nOpt
                    bFound = True
                    Exit For
                End If
            Next
        End If

        'Check for the 'groups' loadouts and, if defined, find the 
        'best match (least optional) one for this equipment group
        If ship("properties.loadouts.loadout.groups") IsNot Nothing Then
            For Each xLoadout As xml_node In ship("properties.loadouts.loadout.groups").Nodes
                ' Entries are matched by class plus "s", so a "turret" group only reads "turrets"
                ' entries. This section runs after the macros section, so a match here overwrites
                ' any values set there.
                If xLoadout.Name = group("class") & "s" Then
                    If xLoadout("group").Contains(group("name")) Then
                        Dim sLoadout As String = xLoadout("macro")
                        Dim nOpt As Integer = xLoadout("optional")
                        If sLoadout Is Nothing Then Exit For
                        group("macro") = sLoadout
                        If xLoadout("exact") IsNot Nothing Then
                            group("exist") = xLoadout("exact")
                        Else
                            group("exist") = group("amount")
                        End If
                        group("loadout") = sLoadout
                        group("optional") = nOpt
                        bFound = True
                        Exit For
                    End If
                End If
            Next
        End If

        Return bFound

    End Function
End Class
