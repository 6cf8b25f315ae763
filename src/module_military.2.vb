''' <summary>
''' Builds a grouped catalogue of weapons, turrets, mines and missiles from the loaded game macros,
''' and computes damage, range and rate figures for each. load_Military runs two passes over a task
''' pool. The first pass loads weapons, turrets, mines and missiles, parks missile launchers in
''' MissileWeapons and records aliased macros. The second pass computes the launchers, once the
''' Missiles cache they copy from is filled. macroAddToMilitary files each result under the first
''' matching group from the embedded defaults, with all shared writes under one lock, and the
''' remaining functions serve later lookups, cell formatting and column layouts loaded from a
''' user-chosen XML file.
''' </summary>
Module module_military
    ''' <summary>
    ''' Parsed root of the embedded defaults resource; its groups node supplies the tag rules
    ''' macroAddToMilitary matches against, and clones of those groups become the children of
    ''' Military.
    ''' </summary>
    Public Military_Defaults As xml_node
    ''' <summary>
    ''' Result tree with one child per matched defaults group, keyed by group id, each holding the
    ''' macros filed into it keyed by macro id. Replaced on every load_Military call; an empty tree
    ''' makes the load report failure.
    ''' </summary>
    Public Military As xml_node
    ''' <summary>
    ''' Missile launcher and missile turret macros deferred from the first pass, keyed by macro
    ''' name; processed in the second pass, then cleared and set to Nothing, so it only exists
    ''' during load_Military.
    ''' </summary>
    Private MissileWeapons As Collection
    ''' <summary>
    ''' Finished missile macros with their params node, keyed by the missile macro id; launchers
    ''' copy their figures from here, so it must be filled before launchers are calculated.
    ''' </summary>
    Private Missiles As Collection
    ''' <summary>
    ''' Keyed by the name of a macro that carries an alias attribute, holding that alias value;
    ''' GetMilitaryById swaps a looked-up id for its alias before searching.
    ''' </summary>
    Private WeaponAliases As Collection
    Public Const useMilitary As Boolean = True

    ''' <summary>
    ''' Guards every write to the shared collections, the Military tree and the extension counter,
    ''' because the loaders run in parallel tasks.
    ''' </summary>
    Private mSyncLock As New Object

    ''' <summary>
    ''' Returns False without loading when the macro or component indexes are absent, or when
    ''' nothing was grouped at the end. A threadsMax of 1 or less, or one or fewer macros, takes the
    ''' sequential path instead of the task pool.
    ''' </summary>
    Public Function load_Military(ByVal threadsMax As Integer) As Boolean
        If main.Macros Is Nothing Or main.Components Is Nothing Then Return False
        If load_Military_Defaults() = False Then Return False

        ' Fresh containers on every call, so results from a previous load are discarded rather
        ' than merged.
        Military = New xml_node("military")
        MissileWeapons = New Collection
        Missiles = New Collection
        WeaponAliases = New Collection

        Dim sw As New Stopwatch : sw.Start()
        ' The pool size is threadsMax capped at the number of macros, e.g. threadsMax 8 with 3
        ' macros gives 3 tasks.
        Dim threadsCreate As Integer = CInt(threadsMax) : If main.Macros.Count < threadsCreate Then threadsCreate = main.Macros.Count
        Dim threads As New List(Of Task)
        Dim ID As Integer = 0
        If threadsCreate > 1 Then
            ' Seeds the pool with tasks that finish immediately, so the first WaitAny calls return
            ' at once and the list never holds more than threadsCreate tasks.
            For i = 1 To threadsCreate : Dim t As New Task(Sub(params) Exit Sub, {i}) : t.Start() : threads.Add(t) : Next

            ' Indexes main.Macros from 1; ID is incremented before the lookup, so the last pass
            ' reads index Count.
            While ID < main.Macros.Count
                ID += 1
                Dim macro As xml_node = main.Macros(ID)
                If macro("name") IsNot Nothing Then
                    ' Blocks until a slot frees, then disposes and drops the finished task before
                    ' starting the next one, keeping the pool at its size. Only macros with a name
                    ' take a slot.
                    Dim i As Integer = Task.WaitAny(threads.ToArray()) : threads(i).Dispose() : threads.Remove(threads(i))
                    ' Dispatches by name prefix: names starting weapon_ or turret_ go to the mine
                    ' loader when they contain _mine_ and to the weapon loader otherwise, and
                    ' names starting missile_ go to the missile loader. The macro reaches the body
                    ' both as task state and through the closure.
                    Dim t As New Task(Sub(params)
                                          Dim item As xml_node = params(0)
                                          If InStr(macro("name"), "weapon_") = 1 Or InStr(item("name"), "turret_") = 1 Then
                                              If macro("name").Contains("_mine_") Then
                                                  macroAddToMilitary(load_Mines(item("name")))
                                              Else
                                                  macroAddToMilitary(load_WeaponOrTurret(item("name")))
                                              End If
                                          End If
                                          If InStr(macro("name"), "missile_") = 1 Then macroAddToMilitary(load_Missile(item("name")))
                                      End Sub, {macro})
                    t.Start() : threads.Add(t)
                End If
            End While

            ' Waits for every remaining task, seed tasks included, before the second pass, since
            ' launchers need the complete Missiles cache.
            If threads.Count > 0 Then Task.WaitAll(threads.ToArray()) : For Each t In threads : t.Dispose() : Next : threads.Clear()
        Else
            ' Sequential path with the same dispatch rules as the task body.
            For Each macro As xml_node In main.Macros
                If macro("name") IsNot Nothing Then
                    If InStr(macro("name"), "weapon_") = 1 Or InStr(macro("name"), "turret_") = 1 Then
                        If macro("name").Contains("_mine_") Then
                            macroAddToMilitary(load_Mines(CStr(macro("name"))))
                        Else
                            macroAddToMilitary(load_WeaponOrTurret(CStr(macro("name"))))
                        End If
                    End If
                    If InStr(macro("name"), "missile_") = 1 Then macroAddToMilitary(load_Missile(CStr(macro("name"))))
                End If
            Next
        End If

        ' The second pool is sized by the deferred launcher count, which is only known after the
        ' first pass.
        threadsCreate = CInt(threadsMax) : If MissileWeapons.Count < threadsCreate Then threadsCreate = MissileWeapons.Count
        ID = 0
        If threadsCreate > 1 Then
            For i = 1 To threadsCreate : Dim t As New Task(Sub(params) Exit Sub, {i}) : t.Start() : threads.Add(t) : Next

            While ID < MissileWeapons.Count
                ' Here the slot is freed before ID is advanced, and no launcher is filtered out,
                ' so each deferred entry gets a task.
                Dim i As Integer = Task.WaitAny(threads.ToArray()) : threads(i).Dispose() : threads.Remove(threads(i))
                ID += 1
                Dim macro As xml_node = MissileWeapons(ID)
                ' Each launcher node is calculated in place and then filed into a group.
                Dim t As New Task(Sub(params) macroAddToMilitary(load_MissileWeaponOrTurret(params(0))), {macro}) : t.Start() : threads.Add(t)
            End While

            If threads.Count > 0 Then Task.WaitAll(threads.ToArray()) : For Each t In threads : t.Dispose() : Next : threads.Clear()
        Else
            For Each macro As xml_node In MissileWeapons : macroAddToMilitary(load_MissileWeaponOrTurret(macro)) : Next
        End If
        sw.Stop()

        ' Nothing matched any defaults group, so the load counts as failed.
        If Military.Nodes.Count = 0 Then Return False
        For Each group As xml_node In Military.Nodes
        Next

        ' The deferred list is only needed while loading; Missiles and WeaponAliases stay for
        ' later CalculateWeapon calls.
        MissileWeapons.Clear() : MissileWeapons = Nothing

        Return True
    End Function
    ''' <summary>
    ''' Reparses the embedded defaults on each load and returns True whatever the parse gave;
    ''' Military_Defaults is Nothing when GetMilitaryDefaults finds no top-level node.
    ''' </summary>
    Private Function load_Military_Defaults() As Boolean
        Military_Defaults = GetMilitaryDefaults()
        Return True
    End Function
    ''' <summary>
    ''' Loads one weapon or turret macro and its component, and reads slot tags from the component's
    ''' connections. Returns Nothing for a missing name, component reference, properties,
    ''' connections or identification name. Alias macros and launchers also return Nothing, because
    ''' they are recorded in WeaponAliases or MissileWeapons instead. Otherwise it returns the macro
    ''' with a params node appended and its name attribute renamed to id.
    ''' </summary>
    Private Function load_WeaponOrTurret(ByVal macroId As String) As xml_node
        If macroId Is Nothing Then Return Nothing

        'Load Macro
        Dim macroRules As New xml_rules("macro")
        ' Effect and sound subtrees are skipped while parsing; no figure below reads them.
        macroRules.SkipNodes = {"properties.effects", "properties.sounds"}
        Dim macro As xml_node = main.data_Macro_Load(macroId, macroRules)
        If macro Is Nothing OrElse macro("component.ref") Is Nothing Then Return Nothing

        Dim props As xml_node = macro("properties")
        If props Is Nothing Then Return Nothing
        props.RemoveSubNodes({"hack", "hull"})

        'Load Component
        Dim componentRules As New xml_rules("component")
        componentRules.SkipNodes = {"properties.effects", "properties.sounds"}
        Dim component As xml_node = main.data_Component_Load(macro("component.ref"), componentRules)
        If component Is Nothing OrElse component("connections") Is Nothing Then Return Nothing

        ' A macro with an alias is only recorded as name to alias and is never filed itself, so
        ' later lookups by its name resolve to the alias value.
        If macro("alias") IsNot Nothing Then SyncLock mSyncLock : WeaponAliases.Add(macro("alias"), macro("name")) : End SyncLock : Return Nothing

        If props("identification.name") Is Nothing Then Return Nothing

        Dim sbsId As String
        ' Only the first connection whose tags contain component is used, because both branches
        ' below return.
        For Each connection As xml_node In component("connections").Nodes
            sbsId = connection("tags")
            If sbsId Is Nothing OrElse sbsId.Contains("component") = False Then Continue For

            ' Strips component and rebuilds the remaining tags single-spaced with a trailing
            ' space, e.g. 'component weapon  small standard' becomes 'weapon small standard '. The
            ' result is the connection string that group tags are matched against.
            sbsId = sbsId.Replace("component", "").Trim
            Dim sbsIds As IList(Of String) = sbsId.Split(" ")

            sbsId = ""
            ' id.Length serves as the condition, so the empty pieces left by doubled spaces are
            ' dropped.
            For Each id As String In sbsIds : If id.Length Then sbsId &= id.Trim & " "
            Next
            macro("connection") = sbsId

            'Missile Launchers coming later
            If macro("class") = "missilelauncher" Or macro("class") = "missileturret" Then SyncLock mSyncLock : MissileWeapons.Add(macro, macro("name")) : End SyncLock : Return Nothing

            'Weapons and Turrets ready now
            Dim weapon As xml_node = CalculateWeapon(macro)
            ' When CalculateWeapon yields no params, the macro is still returned but keeps its
            ' name attribute, since the rename only happens together with adding params.
            If weapon IsNot Nothing Then macro.Nodes.Add(weapon) : macroClearAndComplete(macro)
            macro.RemoveSubNodes({"component"})
            Return macro
        Next

        Return Nothing
    End Function
    ''' <summary>
    ''' Second-pass counterpart for deferred launchers, run once the Missiles cache holds the
    ''' figures they copy. The macro is returned even without params, and then it keeps its name
    ''' attribute.
    ''' </summary>
    Private Function load_MissileWeaponOrTurret(ByVal macro As xml_node) As xml_node
        Dim params As xml_node = CalculateWeapon(macro)
        If params Is Nothing = False Then macro.Nodes.Add(params) : macroClearAndComplete(macro)
        Return macro
    End Function
    ''' <summary>
    ''' Builds a missile's params from its own properties plus any engine macro found on a ship
    ''' connection, caches it in Missiles and returns it. Alias missiles return Nothing and are not
    ''' recorded anywhere.
    ''' </summary>
    Private Function load_Missile(ByVal macroId As String) As xml_node
        If macroId Is Nothing Then Return Nothing

        'Load Macro
        Dim macroRules As New xml_rules("macro")
        macroRules.SkipNodes = {"", "properties.effects", "properties.sounds", "properties.detach", "properties.weapon"}
        macroRules.Collector = {"connections"}
        Dim macro As xml_node = main.data_Macro_Load(macroId, macroRules)
        If macro Is Nothing OrElse macro("component.ref") Is Nothing Then Return Nothing
        If macro("properties") Is Nothing Then Return Nothing
        If macro("alias") IsNot Nothing Then Return Nothing


        'Check Missile Engines
        If macro("connections") IsNot Nothing Then
            For Each connectionGroup As xml_node In macro("connections").Nodes
                For Each connection As xml_node In connectionGroup.Nodes
                    ' An engine is a macro child on the ship connection whose ref contains
                    ' engine_. It is loaded with the same rules, renamed engine and added under
                    ' properties, so its thrust is read as properties.engine.properties.thrust.
                    If connection.Name = "macro" And connection("connection") = "ship" And connection("ref").Contains("engine_") Then

                        Dim engine As xml_node = main.data_Macro_Load(connection("ref"), macroRules)
                        engine.Name = "engine"
                        engine.RemoveSubNodes({"component"})
                        engine("properties").RemoveSubNodes({"sounds", "throttle", "areadamage", "angular"})
                        macro("properties").Nodes.Add(engine)
                        Exit For
                    End If
                Next
            Next
            macro.RemoveSubNodes({"connections", "component"})
        End If


        'Read Macro
        macro("connection") = (macro("class") & " " & macro("properties.missile.tags")).trim

        ' Val reads the leading number of an attribute and gives 0 when it is missing, and Integer
        ' targets round the result, so absent values fall through to the zero guards below.
        Dim dmgValue As Integer = Val(macro("properties.explosiondamage.value"))
        Dim reloadTime As Single = Val(macro("properties.reload.time"))

        Dim ammunitionValue As Integer = Val(macro("properties.ammunition.value"))
        Dim missileAmount As Integer = Val(macro("properties.missile.amount"))
        Dim missileLifetime As Single = Val(macro("properties.missile.lifetime"))

        Dim missileMass As Single = Val(macro("properties.physics.mass"))
        Dim dragForward As Single = Val(macro("properties.physics.drag.forward"))
        Dim dragPitch As Single = Val(macro("properties.physics.drag.pitch"))
        Dim dragYaw As Single = Val(macro("properties.physics.drag.yaw"))
        Dim dragVertical As Single = Val(macro("properties.physics.drag.vertical"))
        Dim dragHorizontal As Single = Val(macro("properties.physics.drag.horizontal"))

        Dim thrustForward As Single = Val(macro("properties.engine.properties.thrust.forward"))
        Dim thrustPitch As Single = Val(macro("properties.engine.properties.thrust.pitch"))
        Dim thrustYaw As Single = Val(macro("properties.engine.properties.thrust.yaw"))
        Dim thrustStrafe As Single = Val(macro("properties.engine.properties.thrust.strafe"))


        'Calculate Missile
        Dim missileTags As String = macro("properties.missile.tags")
        Dim missileAccel As Single = 0 'm
        Dim missileSpeed As Single = 0 'm/s
        Dim missileRange As Single = 0 'm
        Dim degree As Single = Math.PI

        ' Speed is forward thrust over forward drag, e.g. thrust 100 and drag 2 give 50; with zero
        ' drag it stays 0.
        If dragForward > 0 Then missileSpeed = thrustForward / dragForward
        ' Only dumbfire missiles with a mass add a constant-acceleration term. Continuing with
        ' mass 5 and lifetime 10: acceleration is 20 and range is 50*10 + 20*10*10/2 = 1500, which
        ' becomes 1.5 after the division by 1000 below.
        If missileTags IsNot Nothing AndAlso missileTags.ToLower.Contains("dumbfire") And missileMass > 0 Then missileAccel = thrustForward / missileMass
        missileRange = missileSpeed * missileLifetime
        If missileAccel > 0 Then missileRange += missileAccel * missileLifetime * missileLifetime / 2

        ' Pitch and yaw become thrust times pi/180 over the matching drag, and strafe values are
        ' thrust over drag. Each is emitted only when the result is positive.
        If dragPitch > 0 Then dragPitch = thrustPitch * degree / 180 / dragPitch
        If dragYaw > 0 Then dragYaw = thrustYaw * degree / 180 / dragYaw
        If dragVertical > 0 Then dragVertical = thrustStrafe / dragVertical
        If dragHorizontal > 0 Then dragHorizontal = thrustStrafe / dragHorizontal


        'Calculate Launch
        If ammunitionValue = 0 Then ammunitionValue = 1
        ' Launch damage is explosion damage times ammunition value (0 counted as 1) times missile
        ' amount, e.g. 1000 * 1 * 2 = 2000. A missile amount of 0 gives 0 damage.
        dmgValue = dmgValue * ammunitionValue * missileAmount
        Dim params As New xml_node("params")
        If reloadTime = 0 Then reloadTime = 1
        ' A reload of 0 counts as 1; continuing, 2000 over reload 4 gives 500, used for peak,
        ' sustained, hull and shield alike, with peak and sustained rounded to integers.
        Dim rateOfFire As Single = dmgValue / reloadTime

        params("peak") = CInt(rateOfFire)
        params("sustained") = CInt(rateOfFire)
        params("hull") = rateOfFire
        params("shield") = rateOfFire
        params("damage") = dmgValue
        ' Range is divided by 1000, the same scale the weapon params use.
        params("range") = missileRange / 1000
        params("missile_speed") = missileSpeed
        If dragPitch > 0 Then params("pitch") = dragPitch
        If dragYaw > 0 Then params("yaw") = dragYaw
        If dragVertical > 0 Then params("vertical") = dragVertical
        If dragHorizontal > 0 Then params("horizontal") = dragHorizontal
        If macro("properties.hull.max") IsNot Nothing Then params("hull_max") = Val(macro("properties.hull.max"))

        macro.Nodes.Add(params)
        macroClearAndComplete(macro)

        ' Cached under the loader's macroId, which is the key launchers look up by bullet class or
        ' launched id.
        SyncLock mSyncLock : Missiles.Add(macro, macroId) : End SyncLock
        Return macro
    End Function
    ''' <summary>
    ''' Mines follow the missile loading steps but produce damage, follow, friend-foe and trigger
    ''' values instead of speed and range, and they are not cached in Missiles.
    ''' </summary>
    Private Function load_Mines(ByVal macroId As String) As xml_node
        If macroId Is Nothing Then Return Nothing

        'Load Macro
        Dim macroRules As New xml_rules("macro")
        macroRules.SkipNodes = {"", "properties.effects", "properties.sounds", "properties.reload", "properties.detach", "properties.weapon"}
        macroRules.Collector = {"connections"}
        Dim macro As xml_node = main.data_Macro_Load(macroId, macroRules)
        If macro Is Nothing OrElse macro("component.ref") Is Nothing Then Return Nothing
        If macro("properties") Is Nothing Then Return Nothing
        If macro("alias") IsNot Nothing Then Return Nothing


        'Check Mine Engines
        If macro("connections") IsNot Nothing Then
            For Each connectionGroup As xml_node In macro("connections").Nodes
                For Each connection As xml_node In connectionGroup.Nodes
                    If connection.Name = "macro" And connection("connection") = "ship" And connection("ref").Contains("engine_") Then

                        Dim engine As xml_node = main.data_Macro_Load(connection("ref"), macroRules)
                        engine.Name = "engine"
                        engine.RemoveSubNodes({"component"})
                        engine("properties").RemoveSubNodes({"sounds", "throttle", "areadamage", "angular"})
                        macro("properties").Nodes.Add(engine)
                        Exit For
                    End If
                Next
            Next
            macro.RemoveSubNodes({"connections", "component"})
        End If


        'Read Macro
        macro("connection") = (macro("class") & " " & macro("properties.missile.tags")).trim

        Dim dmgValue As Integer = Val(macro("properties.explosiondamage.value"))
        Dim RangeFollow As Integer = Val(macro("properties.range.follow"))
        Dim triggerFriendfoe As Integer = Val(macro("properties.trigger.friendfoe"))
        Dim triggerOnCollision As Boolean = Val(macro("properties.trigger.oncollision"))
        Dim triggerRange As Integer = Val(macro("properties.range.trigger"))

        ' follow becomes 1 only when an engine was merged and range.follow is positive; friendfoe
        ' is likewise reduced to 0 or 1.
        If macro("properties.engine") Is Nothing Then RangeFollow = 0
        If RangeFollow > 0 Then RangeFollow = 1
        If triggerFriendfoe > 0 Then triggerFriendfoe = 1
        ' A mine that triggers on collision but has no trigger range gets 150 as its trigger
        ' value.
        If triggerRange = 0 And triggerOnCollision Then triggerRange = 150
        Dim params As New xml_node("params")
        params("damage") = dmgValue
        params("follow") = RangeFollow
        params("friendfoe") = triggerFriendfoe
        params("trigger") = triggerRange
        If macro("properties.hull.max") IsNot Nothing Then params("hull_max") = Val(macro("properties.hull.max"))
        macro.Nodes.Add(params)
        macroClearAndComplete(macro)

        Return macro
    End Function
    ''' <summary>
    ''' Renames the name attribute to id and re-adds it under key id with 1 as its position, so the
    ''' macro is filed and later found by id. A name attribute must be present.
    ''' </summary>
    Private Sub macroClearAndComplete(ByVal macro As xml_node)
        Dim attribute As xml_attribute = macro.Attributes("name")
        attribute.Name = "id"
        macro.Attributes.Remove("name")
        macro.Attributes.Add(attribute, "id", 1)
    End Sub
    ''' <summary>
    ''' Files a finished macro into the first defaults group it matches, raises the military count
    ''' of the extension that patched it, and fills its ware component with maker race, size and
    ''' init. A Nothing macro is ignored.
    ''' </summary>
    Private Sub macroAddToMilitary(ByVal macro As xml_node)
        If macro Is Nothing Then Return
        Dim macroId As String = macro("id")
        ' Macros left without params still carry name, and the fallback keeps them addressable.
        If macroId Is Nothing Then macroId = macro("name")

        'find suited groups
        Dim groupFound As Boolean = False : Dim macrosize As String = Nothing
        ' These three ids get an extra tag appended before matching, which lets them reach groups
        ' requiring guided or missile.
        If macroId = "missile_flagship_heavy_mk1_macro" Or macroId = "missile_flagship_light_mk1_macro" Then macro("connection") &= " guided"
        If macroId = "weapon_ter_l_flagship_01_mk1_macro" Then macro("connection") &= " missile"
        ' Groups are tried in resource order and the first match wins, so a broad group listed
        ' earlier takes precedence over a narrower one after it.
        For Each group As xml_node In Military_Defaults("groups").Nodes
            'if group tags contains macro tags, put macro into group
            Dim tagsGroup As String = group("tags") : If tagsGroup Is Nothing Then Continue For 'get group tags
            Dim tagsVariations As String = group("variations")

            ' A group with a class only accepts macros of exactly that class; a group without a
            ' class accepts any class.
            If group("class") IsNot Nothing AndAlso Not group("class") = macro("class") Then Continue For

            'Check, if group tags not in macro tags
            Dim tagSearchList As String() = tagsGroup.Split(" ")
            Dim tagGroupFound As Boolean = True
            For Each tag As String In tagSearchList
                If Not macro("connection").Contains(tag) Then tagGroupFound = False : Exit For
            Next
            ' When the group lists variations, at least one of them must also occur; e.g.
            ' variations 'guided dumbfire' accept a connection containing either word.
            If tagGroupFound = True And tagsVariations IsNot Nothing Then
                'Check, if group variations are in macro tags
                Dim vSearchList As String() = tagsVariations.Split(" ")
                tagGroupFound = False
                For Each tag As String In vSearchList
                    If macro("connection").Contains(tag) Then tagGroupFound = True : Exit For
                Next
            End If
            If tagGroupFound = False Then Continue For

            'take group or create new one
            Dim g As xml_node = Nothing

            SyncLock mSyncLock
                ' The group clone is created the first time a macro lands in it, and this happens
                ' inside the lock so parallel tasks share one clone.
                If Military.Nodes.Contains(group("id")) = False Then
                    g = Military_Defaults("groups").Nodes(group("id")).Clone
                    g.Name = group("id")
                    Military.Nodes.Add(g, g("id"))
                Else
                    g = Military.Nodes(group("id"))
                End If

                'Add weapon to group
                Military(g("id")).Nodes.Add(macro, macroId)
            End SyncLock

            'Get macro size
            macrosize = g("tags")
            ' Size comes from the group tags. extralarge is checked before large because large is
            ' a substring of it, and a group with no size word gives Nothing.
            If macrosize IsNot Nothing Then
                If macrosize.Contains("extralarge") Then
                    macrosize = "extralarge"
                ElseIf macrosize.Contains("large") Then
                    macrosize = "large"
                ElseIf macrosize.Contains("medium") Then
                    macrosize = "medium"
                ElseIf macrosize.Contains("small") Then
                    macrosize = "small"
                Else
                    macrosize = Nothing
                End If
            End If

            groupFound = True
            Exit For
        Next

        'update patch
        If groupFound Then
            ' Only grouped macros touch the patch data. When the main macro entry names a patch,
            ' that extension's military counter rises by one and the macro records the extension
            ' id; a missing patch compares equal to an empty string and is skipped.
            SyncLock mSyncLock
                If main.Macros.Contains(macroId) Then
                    Dim macroMain As xml_node = main.Macros(macroId)
                    If Not macroMain("patch") = "" Then
                        Dim extension As ext.Extension = ext.Extensions(macroMain("patch"))
                        extension.Data("military") += 1
                        macro("patch") = extension.Id
                    End If
                End If
            End SyncLock
        End If

        'sync with wares
        Dim ware As xml_node = GetWareByRef(macroId)
        ' Runs whether or not a group was found. A ware referencing this macro gets its
        ' component's makerrace, the group-derived size when known, and init set to 1.
        If ware IsNot Nothing Then
            Dim component As xml_node = ware("component")

            'Set makerrace
            If macro("properties.identification.makerrace") IsNot Nothing Then
                component("makerrace") = macro("properties.identification.makerrace")
            End If

            'set size
            If macrosize IsNot Nothing Then
                component("size") = macrosize
            End If

            component("init") = 1
        End If
    End Sub

    ''' <summary>
    ''' Parses the embedded resource afresh on every call and returns its first top-level node, or
    ''' Nothing if there is none. Callers can therefore edit the result without touching
    ''' Military_Defaults.
    ''' </summary>
    Public Function GetMilitaryDefaults() As xml_node
        Dim rules As New xml_rules("defaults")
        rules.Collector = {"", "orders", "groups", "columns", "columns.group"}
        Dim xmlDefaults As Collection = module_xml.parse_xml_data(My.Resources.military_defaults, rules)
        If xmlDefaults Is Nothing OrElse xmlDefaults.Count = 0 Then Return Nothing
        Return xmlDefaults(1)
    End Function
    ''' <summary>
    ''' Formats one cell: the column's value attribute names the path read from item. Node or
    ''' collection results count as missing, and missing values give '0' for fixed or bool columns
    ''' and Nothing otherwise. The prefix is added to any text that is returned.
    ''' </summary>
    Public Function GetColumnValue(ByVal item As xml_node, ByVal column As xml_node) As String
        Dim value As Object = item(column("value"))
        Dim ret As String = Nothing

        Dim columnFormat As String = column("format")
        Dim isFixed As Boolean = column("fixed")
        Dim isTranslate As Boolean = column("translate")
        Dim isBool As Boolean = column("bool")
        Dim prefix As String = column("prefix")

        ' Only scalar results become text; a subtree or a list leaves ret as Nothing.
        If TypeOf (value) IsNot xml_node And TypeOf (value) IsNot Collection Then ret = value
        If ret Is Nothing Then
            If isFixed Or isBool Then ret = "0" Else Return Nothing
        Else
            ' At most one option applies, in this order: translate, then bool for numeric text,
            ' then numeric formatting when a format is given.
            If isTranslate Then
                ret = Languages.GetText(ret).Trim
            ElseIf isBool And IsNumeric(ret) Then
                ' Numeric text is compared as a Boolean, so '0' picks the false text and any other
                ' number picks the true text.
                If ret = True Then ret = Languages.GetText("{1001,2617}") Else ret = Languages.GetText("{1001,2618}")
            ElseIf IsNumeric(ret) AndAlso columnFormat IsNot Nothing Then
                Dim numeric As Double = CDbl(ret)
                ' fixed truncates toward zero before formatting, e.g. 3.7 with format '0.0'
                ' becomes 3.0.
                If isFixed Then numeric = Fix(numeric)
                ret = Format(numeric, columnFormat).Trim
            End If
        End If

        If prefix IsNot Nothing Then ret = prefix & ret.ToString
        Return ret
    End Function
    ''' <summary>
    ''' Lets the user pick an XML column layout and merges it with the default columns. File groups
    ''' are kept only when the defaults know their id, and default groups missing from the file are
    ''' appended. Returns Nothing on cancel, on a read or parse error, or when the root is not a
    ''' non-empty columns node.
    ''' </summary>
    Public Function LoadColumns() As xml_node

        Dim columns As xml_node = Nothing : Dim columnsXml As xml_node = Nothing

        Dim ofd As New OpenFileDialog()
        Dim Filter As String = "XML files (*.xml)|*.xml"
        Dim FInfo As System.IO.FileInfo = Nothing
        ofd.Filter = Filter
        ofd.FilterIndex = 1
        ofd.DefaultExt = "xml"
        ofd.RestoreDirectory = True
        ' Starts in the last save folder stored in the application's registry settings.
        ofd.InitialDirectory = GetSetting(Application.ProductName, "Settings", "LastSavePath")


        With ofd
            If .ShowDialog() = DialogResult.OK Then
                Try
                    Dim text As String = My.Computer.FileSystem.ReadAllText(ofd.FileName)
                    Dim rules As New xml_rules("columns") : rules.Collector = {"", "columns", "group"}
                    ' Any read or parse error is swallowed into a Nothing return, including an
                    ' empty parse result that makes the (1) index fail.
                    columnsXml = parse_xml_data(text, rules)(1)
                    FInfo = New System.IO.FileInfo(.FileName)

                Catch ex As Exception
                    Return Nothing
                End Try
            Else
                Return Nothing
            End If
        End With

        If columnsXml Is Nothing Then Return Nothing
        If columnsXml.Name <> "columns" Or columnsXml.Nodes.Count = 0 Then Return Nothing

        Dim baseColumns As xml_node = GetMilitaryDefaults()("columns")
        columns = New xml_node("columns")
        ' The layout name is the file name without its extension, e.g. heavy.xml gives heavy.
        columns("name") = Replace(FInfo.Name, FInfo.Extension, "")


        For Each group As xml_node In columnsXml.Nodes
            Dim groupId As String = group("id")
            If group.Name <> "group" Or groupId Is Nothing Then Continue For
            If baseColumns.Nodes.Contains(groupId) = False Then Continue For

            'Add group
            Dim groupNew As xml_node = group.Clone(True, True)
            ' The group's display name always comes from the defaults and overrides any name in
            ' the file; the clone's children are cleared and rebuilt from the filtered columns.
            groupNew("name") = baseColumns.Nodes(groupId)("name")
            groupNew.Nodes.Clear()

            'Add columns
            For Each column As xml_node In group.Nodes
                Dim columnId As String = column("id")
                If column.Name <> "column" Or columnId Is Nothing Then Continue For
                ' name and id columns, and columns with a default attribute, are never taken from
                ' the file.
                If columnId = "name" Or columnId = "id" Then Continue For
                If column("default") IsNot Nothing Then Continue For

                ' A repeated column id replaces the earlier entry, so the last occurrence wins and
                ' moves to the end.
                If groupNew.Nodes.Contains(columnId) Then groupNew.Nodes.Remove(columnId)
                groupNew.Nodes.Add(column, columnId)
            Next
            columns.Nodes.Add(groupNew, groupNew("id"))
        Next

        ' baseColumns comes from a fresh parse, so removing its name and id subnodes here leaves
        ' the module's defaults untouched.
        For Each group As xml_node In baseColumns.Nodes
            If columns.Nodes.Contains(group("id")) = False Then
                group.Nodes.Remove("name")
                group.Nodes.Remove("id")
                columns.Nodes.Add(group, group("id"))
            End If
        Next

        Return columns
    End Function

    ''' <summary>
    ''' Accepts either a macro node or an id string. An id is resolved through the aliases and the
    ''' loaded Military tree, so string lookups need load_Military first. Classes other than the
    ''' four handled give Nothing. hull scales the output by durability, modification supplies
    ''' per-stat multipliers, and launched selects a specific cached missile for launchers.
    ''' </summary>
    Public Function CalculateWeapon(ByVal macro As Object, Optional ByVal hull As String = Nothing, Optional ByVal modification As xml_node = Nothing, Optional ByVal launched As String = Nothing) As xml_node
        If macro Is Nothing Then Return Nothing

        'if macro is not macro xml_node, check if macro is id and get macro node
        Dim m As xml_node = Nothing
        If TypeOf (macro) Is String Then
            If Military Is Nothing Then Return Nothing
            m = GetMilitaryById(macro)
        ElseIf TypeOf (macro) Is xml_node Then
            m = macro
        End If
        If m Is Nothing Then Return Nothing

        Dim cls As Object = m("class")
        Dim params As xml_node = Nothing
        If cls = "weapon" OrElse cls = "turret" Then
            params = CalculateStandartWeaponOrTurret(m, hull, modification)
        ElseIf cls = "missilelauncher" OrElse cls = "missileturret" Then
            params = CalculateMissileWeaponOrTurret(m, hull, modification, launched)
        End If
        Return params
    End Function
    ''' <summary>
    ''' Derives damage figures from a weapon macro and its bullet macro. The bullet is loaded by
    ''' class when the weapon only carries a reference, then stored back into the weapon so later
    ''' calls reuse it. Each factor has a guard that returns Nothing when it comes out zero, and the
    ''' first one also returns Nothing when its factor is infinite.
    ''' </summary>
    Private Function CalculateStandartWeaponOrTurret(ByVal macro As xml_node, Optional ByVal hull As String = Nothing, Optional ByVal modification As xml_node = Nothing) As xml_node
        If macro Is Nothing OrElse macro("properties.bullet.class") Is Nothing Then Return Nothing

        'Get persistant variables
        Dim macroFromCache As Boolean = True
        ' A bullet node with no children is only a class reference. macroFromCache is False when
        ' the full macro was loaded here and has to be written back at the end.
        Dim macroBullet As xml_node = macro("properties.bullet") : If macroBullet IsNot Nothing AndAlso macroBullet.Nodes.Count = 0 Then
            Dim bulletMacroRules As New xml_rules("macro")
            bulletMacroRules.SkipNodes = {"properties.effects", "properties.sounds"}

            macroBullet = main.data_Macro_Load(macro("properties.bullet.class"), bulletMacroRules)
            macroFromCache = False
        End If
        If macroBullet Is Nothing OrElse macroBullet("properties") Is Nothing Then
            Return Nothing
        End If
        macroBullet.RemoveSubNodes({"component"})
        Dim params As New xml_node("params")

        'Correct values -> global parameter
        Dim id As String = macro("name") : If id Is Nothing Then id = macro("id")
        Dim accuracy As Single = 1 : Dim damageFactor As Single = 1
        Dim factorAccuracy As Single = 1
        Dim factorHitchance As Single = 1
        Dim factorRange As Single = 1
        Dim factorSpeed As Single = 1
        Dim factorOverheat As Single = 1
        ' The reload multiplier scales the rate here, and heat per shot is divided by the same
        ' multiplier below; every modification multiplier defaults to 1.
        Dim globalCooldown As Single = Val(macroBullet("properties.reload.rate")) * GetModificationValue(modification, "reload")
        Dim cooldown As Single = Val(macroBullet("properties.reload.time"))
        Dim chargetime As Single = Val(macroBullet("properties.bullet.chargetime")) * GetModificationValue(modification, "chargetime")
        Dim multiplierMining As Integer = Val(macroBullet("properties.damage.multiplier.mining"))
        Dim bulletAmount As Integer = Val(macroBullet("properties.bullet.amount"))
        Dim bullettimeout As Integer = Val(macroBullet("properties.bullet.barrelamount"))
        ' Zero bullet or barrel amounts count as 1, so they cannot zero the products below.
        If bulletAmount = 0 Then bulletAmount = 1
        If bullettimeout = 0 Then bullettimeout = 1

        'Apply Upgrades
        Dim bulletSpeed As Single = Val(macroBullet("properties.bullet.speed")) * GetModificationValue(modification, "speed")
        Dim bulletLifetime As Single = Val(macroBullet("properties.bullet.lifetime")) * GetModificationValue(modification, "lifetime")
        Dim bulletRange As Integer = Val(macroBullet("properties.bullet.range"))
        Dim ammunitionValue As Integer = Val(macroBullet("properties.ammunition.value"))
        Dim ammunitionReload As Single = Val(macroBullet("properties.ammunition.reload"))
        Dim dmgValue As Single = Val(macroBullet("properties.damage.value")) * GetModificationValue(modification, "damage")
        Dim dmgValueShield As Integer = Val(macroBullet("properties.damage.shield")) * GetModificationValue(modification, "damage")
        Dim dmgValueNoShield As Integer = Val(macroBullet("properties.damage.noshield")) * GetModificationValue(modification, "damage")
        Dim areaDmgValue As Integer = Val(macroBullet("properties.areadamage.value")) * GetModificationValue(modification, "damage")
        Dim areaDmgValueShield As Integer = Val(macroBullet("properties.areadamage.shield")) * GetModificationValue(modification, "damage")
        Dim dmgValueHull As Integer = Val(macroBullet("properties.damage.hull")) * GetModificationValue(modification, "damage")
        Dim heatInitial As Integer = CInt(Val(macroBullet("properties.heat.initial")))
        Dim heatValue As Single = Val(macroBullet("properties.heat.value")) / GetModificationValue(modification, "reload")
        Dim heatOverheat As Integer = CInt(Val(macro("properties.heat.overheat")))
        Dim heatCoolDelay As Single = Val(macro("properties.heat.cooldelay"))
        Dim heatCoolRate As Single = Val(macro("properties.heat.coolrate")) * GetModificationValue(modification, "cooling")
        Dim surfaceElementMultiplier As Integer = Val(macroBullet("properties.damage.multiplier.surfaceelement"))
        ' These ids get fixed accuracy factors that only affect the sustained output, and this
        ' yacht weapon ignores magazine reload.
        If id.Contains("weapon_ter_s_beam_") Then accuracy = 0.386
        If id.Contains("weapon_ter_m_beam_") Then accuracy = 0.402
        If id = "weapon_gen_m_yacht_01_mk1_macro" Then ammunitionReload = 0

        'DPS Factors
        If globalCooldown > 0 Then
            ' With a reload rate, factorAccuracy is that rate, or 1/(1/rate + charge) when there
            ' is a charge time; e.g. rate 2 and charge 0.5 give 1. Without a rate it is
            ' 1/(cooldown + charge), and if both are zero it is infinite and no params result.
            If chargetime > 0 Then factorAccuracy = 1 / (1 / globalCooldown + chargetime) Else factorAccuracy = globalCooldown
        Else
            factorAccuracy = 1 / (cooldown + chargetime)
        End If
        If factorAccuracy = 0 Or Double.IsInfinity(factorAccuracy) Then Return Nothing

        ' With a fixed bullet range, the factor is lifetime over cooldown plus charge, e.g.
        ' lifetime 2 over 4 gives 0.5. Otherwise weapons with several bullets divide by the barrel
        ' amount, and the rest keep 1.
        If bulletRange > 0 Then
            If cooldown > 0 Then factorHitchance = bulletLifetime / (cooldown + chargetime) 'For "Klopfen" of Weapons (Pre- and Post-Shoot duration)
        ElseIf bulletAmount > 1 Then
            factorHitchance = 1 / bullettimeout
        End If
        If factorHitchance = 0 Then Return Nothing

        ' factorRange stays 1 unless the weapon has both a bullet range and a magazine, in which
        ' case it is the bullet lifetime; the beam length multiplier applies either way.
        If bulletRange > 0 And ammunitionValue > 0 Then
            factorRange = bulletLifetime
        End If
        If factorRange = 0 Then Return Nothing
        factorRange *= GetModificationValue(modification, "beamlength")

        If bulletRange > 0 Then
            If ammunitionValue > 0 Then
                ' Magazine weapons average in the reload pause as ammo/(ammo/rate + reload), e.g.
                ' 10 rounds at rate 2 with reload 5 give 10/(5+5) = 1. Ranged weapons without a
                ' magazine keep 1.
                factorSpeed = ammunitionValue / (ammunitionValue / factorAccuracy + ammunitionReload)
            End If
        Else
            If ammunitionValue > 0 Then
                factorSpeed = ammunitionValue / (ammunitionValue / factorAccuracy + ammunitionReload)
            Else
                factorSpeed = factorAccuracy
            End If
        End If
        If factorSpeed = 0 Then Return Nothing

        ' Heat only counts when an overheat threshold is set, and then a zero cool rate returns no
        ' params.
        If heatOverheat <> 0 Then
            If heatCoolRate = 0 Then Return Nothing
            Dim factorHeat As Single = 0
            If heatValue > 0 Then
                ' factorHeat is the threshold over heat per shot times rate times bullets, and
                ' surface element weapons leave the rate out. For example, threshold 100, heat 5,
                ' rate 2 and 1 bullet give 10.
                If surfaceElementMultiplier = 0 Then factorHeat = heatOverheat / (heatValue * factorSpeed * bulletAmount) Else factorHeat = heatOverheat / (heatValue * bulletAmount)
            ElseIf heatInitial > 0 Then
                If surfaceElementMultiplier = 0 Then factorHeat = heatOverheat / (heatInitial * factorSpeed * bulletAmount) Else factorHeat = heatOverheat / (heatInitial * bulletAmount)
            End If
            'Return nothing because of "weapon_ter_l_guardian_dummy_01_mk3_macro" (custom weapon)?
            Dim factorCooling As Single = heatOverheat / heatCoolRate + heatCoolDelay
            ' Cooling is the threshold over the cool rate plus the delay; continuing, cool rate 20
            ' and delay 1 give 6, so factorOverheat is 10/(10+6) = 0.625. With neither heat per
            ' shot nor initial heat, factorHeat stays 0 and factorOverheat stays 1.
            If factorHitchance = 1 Then
                If factorHeat > 0 Then factorOverheat = factorHeat / (factorHeat + factorCooling)
            Else
                If factorHeat > 0 Then factorOverheat = factorHeat / (factorHeat + factorCooling)
            End If
        End If
        If factorOverheat = 0 Then Return Nothing


        'Calc calibers Output
        Dim allDmgFactor As Single = dmgValue + dmgValueShield + dmgValueHull + dmgValueNoShield + areaDmgValue + areaDmgValueShield
        ' Peak output is total damage per bullet times bullets, barrels, factorSpeed,
        ' factorHitchance and factorRange; the sustained output further multiplies this by the
        ' overheat fraction.
        Dim allBulletFactor As Single = (bulletAmount * bullettimeout * factorSpeed * factorHitchance * factorRange)
        Dim allDmgPerSecondFactor As Single = allDmgFactor * allBulletFactor
        Dim sdpsFactor As Single = allDmgPerSecondFactor * factorOverheat
        Dim multiplierSDPS As Single = 0
        Dim multiplierUDPS As Single = 0
        Dim multiplierHDPS As Single = 0


        'Calc shield, hull and unshielded damage multiplier
        If dmgValueShield > 0 Then
            ' The shield, shielded-hull and unshielded figures add the specific damage to the base
            ' damage and multiply by bullets and barrels only, not by any rate factor.
            multiplierSDPS = (dmgValueShield + dmgValue) * bulletAmount * bullettimeout
        Else
            multiplierSDPS = dmgValue * bulletAmount * bullettimeout
        End If


        If dmgValueHull > 0 Then
            multiplierHDPS = (dmgValueHull + dmgValue) * bulletAmount * bullettimeout
        End If


        'Calc unshielded damage multiplier
        If dmgValueHull > 0 Then
            ' When hull damage exists, the unshielded figure counts every damage type; otherwise
            ' it counts only base, no-shield and area-shield damage.
            multiplierUDPS = allDmgFactor * bulletAmount * bullettimeout
        Else
            multiplierUDPS = (dmgValue + dmgValueNoShield + areaDmgValueShield) * bulletAmount * bullettimeout
        End If


        'Return nothing because of "weapon_arg_l_combat_dummy_01_mk1_macro" (custom weapon)?
        If multiplierSDPS = 0 And multiplierUDPS = 0 Then Return Nothing


        'Create Advanced Params
        Dim salvoInterval As Single = -1
        ' -1 marks an advanced value that is left out of params.
        Dim heatInit As Single = -1
        Dim heatRate As Single = -1
        Dim range As Single = -1

        ' fire_rate is factorSpeed for weapons without a fixed bullet range and the overheat
        ' fraction for those with one.
        If bulletRange = 0 Then salvoInterval = factorSpeed Else salvoInterval = factorOverheat
        If heatInitial > 0 Then heatInit = heatInitial
        If heatValue > 0 Then
            heatRate = heatValue * factorSpeed
            If (cooldown > 0 Or chargetime > 0) And bulletRange > 0 Then heatRate /= cooldown + chargetime
        End If
        ' Fixed-range weapons report their range and no bullet speed; the others derive range from
        ' speed and lifetime, e.g. 1500 for 2 gives 3 after dividing by 1000.
        If bulletRange > 0 Then
            bulletSpeed = -1
            range = bulletRange / 1000
        Else
            range = bulletSpeed * bulletLifetime / 1000
        End If


        Dim hullMax As Single = Val(macro("properties.hull.max"))
        If hull Is Nothing Then hull = hullMax
        ' durability scales every damage figure by current hull over maximum hull, e.g. hull
        ' '1000' of 2000 gives 0.5. Without a hull argument, or with a zero maximum, it is 1.
        Dim durability As Single = 1 : If hullMax <> 0 Then durability = Val(hull) / hullMax

        'Set params to output
        params("peak") = allDmgPerSecondFactor * damageFactor * durability
        params("sustained") = sdpsFactor * accuracy * damageFactor * durability
        params("shield") = multiplierSDPS * damageFactor * durability
        params("shielded_hull") = multiplierHDPS * damageFactor * durability
        If dmgValueNoShield > 0 Then
            params("hull") = allDmgFactor * damageFactor * durability
        Else
            params("hull") = multiplierUDPS * damageFactor * durability
        End If
        If salvoInterval <> -1 Then params("fire_rate") = salvoInterval
        If heatInit <> -1 Then params("heat_initial") = heatInit
        If heatRate <> -1 Then params("heat_rate") = heatRate
        If bulletSpeed <> -1 Then params("bullet_speed") = bulletSpeed
        If range <> -1 Then params("range") = range
        ' Mining output is the peak output times the mining multiplier and the mining
        ' modification, and it is reported only when the multiplier is positive.
        If multiplierMining > 0 Then params("mining") = allDmgPerSecondFactor * multiplierMining * GetModificationValue(modification, "mining")
        If macro("properties.hull.max") IsNot Nothing Then params("hull_max") = hullMax
        If macro("properties.rotationspeed.max") IsNot Nothing Then params("rotationspeed") = Val(macro("properties.rotationspeed.max")) * GetModificationValue(modification, "rotationspeed")

        ' Writes a freshly loaded bullet macro back under properties as bullet, so the next call
        ' finds children there and skips loading.
        If macroFromCache = False Then
            macro("properties").RemoveSubNodes({"bullet"})
            macroBullet.Name = "bullet"
            macro("properties").Nodes.Add(macroBullet)
        End If
        Return params
    End Function
    ''' <summary>
    ''' Copies a cached missile's figures instead of computing them. The bullet class picks the
    ''' missile, and a launched id that is present in Missiles overrides that choice.
    ''' </summary>
    Private Function CalculateMissileWeaponOrTurret(ByVal macro As xml_node, Optional ByVal hull As String = Nothing, Optional ByVal modification As xml_node = Nothing, Optional ByVal launched As String = Nothing) As xml_node
        If macro Is Nothing OrElse macro("properties.bullet.class") Is Nothing Then Return Nothing

        'Search for Missile params at cache
        Dim macroFromCache As Boolean = True
        Dim macroBullet As xml_node = macro("properties.bullet") : If macroBullet IsNot Nothing AndAlso macroBullet.Nodes.Count = 0 Then
            If (Missiles IsNot Nothing) AndAlso Missiles.Contains(macro("properties.bullet.class")) Then
                macroBullet = Missiles(macro("properties.bullet.class")) : macroFromCache = False
            End If
        End If

        If launched IsNot Nothing Then
            If Missiles.Contains(launched) Then
                macroBullet = Missiles.Item(launched)
            End If
        End If


        'Return null because of missing params
        If macroBullet Is Nothing OrElse macroBullet("properties") Is Nothing Then
            Return Nothing
        End If


        Dim cpy As Integer = CInt(Val(macro("properties.storage.capacity")))
        Dim params As New xml_node("params")
        ' Storage capacity is rounded to an integer, and zero or negative values are reported as
        ' 0.
        If cpy > 0 Then params("capacity") = cpy.ToString Else params("capacity") = 0
        params("missile") = macroBullet("properties.identification.name")
        params("peak") = macroBullet("params.peak")
        params("sustained") = macroBullet("params.sustained")
        params("damage") = macroBullet("params.damage")
        params("range") = macroBullet("params.range")
        params("missile_speed") = macroBullet("params.missile_speed")
        If macro("properties.hull.max") IsNot Nothing Then params("hull_max") = Val(macro("properties.hull.max"))
        If macro("properties.rotationspeed.max") IsNot Nothing Then params("rotationspeed") = Val(macro("properties.rotationspeed.max")) * GetModificationValue(modification, "rotationspeed")

        'Create missile params node and return
        If macroFromCache = False Then
            macro("properties").RemoveSubNodes({"bullet"})
            macroBullet.Name = "bullet"
            macro("properties").Nodes.Add(macroBullet)
        End If
        Return params
    End Function
    ''' <summary>
    ''' Looks for an attribute named paramId on the modification node and returns its value as the
    ''' multiplier; no node or no matching attribute gives 1.
    ''' </summary>
    Private Function GetModificationValue(ByVal modification As xml_node, ByVal paramId As String) As Single
        Dim ret As Single = 1 : If modification Is Nothing Then Return ret
        For Each attribute As xml_attribute In modification.Attributes
            If attribute.Name = paramId Then Return CSng(attribute.Value)
        Next
        Return ret
    End Function
    ''' <summary>
    ''' Searches every group in turn, after replacing an id that is a key in WeaponAliases with its
    ''' alias.
    ''' </summary>
    Private Function GetMilitaryById(ByVal id As String) As xml_node
        If id Is Nothing Or Military Is Nothing Then Return Nothing
        If WeaponAliases.Contains(id) Then id = WeaponAliases(id)

        For Each group As xml_node In Military.Nodes
            For Each item As xml_node In group.Nodes
                If item("id") = id Then Return item
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Splits tags on spaces, drops empty pieces and any piece found in skipedTags, and returns the
    ''' rest. The skip test is a substring search, so with skipedTags 'extralarge' the tag large is
    ''' dropped too. When nothing survives, the result is a one-element array holding an empty
    ''' string.
    ''' </summary>
    Public Function GetMilitaryConnectionTags(ByVal tags As String, ByVal skipedTags As String) As String()
        If tags Is Nothing Then Return Nothing
        Dim connectionTags As String = ""
        For Each tag As String In tags.Trim.Split(" ")
            tag = tag.Trim
            If tag.Length = 0 Then Continue For
            If skipedTags.Contains(tag) Then Continue For
            If connectionTags.Length = 0 Then connectionTags = tag Else connectionTags &= " " & tag
        Next
        Return connectionTags.Split(" ")
    End Function
    ''' <summary>
    ''' Builds a dotted id from turret or shield, then the size, then the missile and hittable
    ''' markers, then the remaining tags in order. The membership checks need exact array elements,
    ''' but the loop's hittable test is a substring check, so the third sample's hittable_missile is
    ''' dropped, giving turret.small.weaponsystem.
    ''' </summary>
    Public Function GetMilitaryConnectionID(ByVal tags As String()) As String
        '<connection name="M_TURRET_PACKAGE_HP_MISSILE_S_75_80_01" tags="turret small hittable weaponsystem" />
        '<connection name="M_TURRET_PACKAGE_SHIELD_XL_75" tags="turret extralarge hittable shieldgen shieldsystem" />
        '<connection name="M_TURRET_PACKAGE_S_HITTABLE_MISSILE" tags="turret small hittable_missile weaponsystem" />

        Dim ret As String = "" : Dim class_size As String
        ' turret takes priority over shield when both are present, and both words are skipped in
        ' the loop.
        If tags.Contains("turret") Then
            ret = "turret"
        ElseIf tags.Contains("shield") Then
            ret = "shield"
        End If
        If tags.Contains("extralarge") Then
            ret &= ".extralarge" : class_size = "extralarge"
        ElseIf tags.Contains("large") Then
            ret &= ".large" : class_size = "large"
        ElseIf tags.Contains("medium") Then
            ret &= ".medium" : class_size = "medium"
        ElseIf tags.Contains("small") Then
            ret &= ".small" : class_size = "small"
        End If
        If tags.Contains("missile") Then ret &= ".missile"
        If tags.Contains("unhittable") Then ret &= ".unhittable" Else If tags.Contains("hittable") Then ret &= ".hittable"
        For Each t In tags
            If class_size Is Nothing Then class_size = "medium"
            If t = "turret" Or t = "shield" Then Continue For
            If t = "missile" Then Continue For
            If t = class_size Then Continue For
            If t.Contains("hittable") Then Continue For
            ret &= "." & t
        Next
        Return ret
    End Function
End Module
