Imports System.IO

''' <summary>
''' Holds the catalogue's shared state and its builders. load_Military fills Military from
''' main.Macros, and the lookup and calculation functions read it afterwards. Worker tasks write to
''' the collections only inside SyncLock mSyncLock.
''' </summary>
Module module_military

	Public Const useMilitary As Boolean = True
	''' <summary>
	''' Parsed from the embedded defaults resource by GetMilitaryDefaults. Its "groups" children
	''' decide, in document order, which group each item joins in macroAddToMilitary.
	''' </summary>
	Public Military_Defaults As xml_node
	''' <summary>
	''' Root of the catalogue. It holds one child per matched group, named after the group id, and
	''' each child holds item nodes keyed by their id. It is rebuilt from scratch on every
	''' load_Military call.
	''' </summary>
	Public Military As xml_node

	''' <summary>
	''' Missile launchers and missile turrets set aside in pass 1, keyed by macro name. They are
	''' calculated in pass 2, and the collection is cleared and set to Nothing once loading ends.
	''' </summary>
	Private MissileWeapons As Collection
	''' <summary>
	''' Calculated missile macros keyed by macro id, plus one limpet mine added in
	''' macroAddToMilitary. CalculateMissileWeaponOrTurret reads its launcher damage, range and
	''' speed from these entries.
	''' </summary>
	Private Missiles As Collection
	''' <summary>
	''' VB Collection.Add takes the item first and the key second, so each entry holds a macro's
	''' "alias" value under that macro's own name. GetMilitaryById uses it to turn such a name into
	''' its alias.
	''' </summary>
	Private WeaponAliases As Collection
	''' <summary>
	''' Guards MissileWeapons, Military, Missiles and the extension counters while several tasks run
	''' macroAddToMilitary and the loaders at once.
	''' </summary>
	Private mSyncLock As New Object

	''' <summary>
	''' Builds the catalogue in two passes over main.Macros, run either on up to threadsMax tasks or
	''' sequentially. Pass 1 loads weapons, turrets, mines, bombs and missiles. Pass 2 computes
	''' launchers, which must run only after every missile is in Missiles. Returns False if the
	''' macro or component data is absent, or if no item matched any group.
	''' </summary>
	Public Function load_Military(ByVal threadsMax As Integer) As Boolean

		If main.Macros Is Nothing Or main.Components Is Nothing Then Return False
		If load_Military_Defaults() = False Then Return False
		Dim threads As New List(Of Task)

		' Every call resets the shared collections, so a reload never mixes old and new items.
		Military = New xml_node("military")
		MissileWeapons = New Collection
		Missiles = New Collection
		WeaponAliases = New Collection

		Dim timer As New Stopwatch
		timer.Start()

		' The worker count is the smaller of threadsMax and the macro count. For example,
		' threadsMax 8 with 3 macros gives 3 workers. A count of 1 or less takes the sequential
		' branch.
		Dim counter As Integer = threadsMax
		If main.Macros.Count < counter Then counter = main.Macros.Count

		Dim index As Integer
		If counter > 1 Then

			' Seeds the pool with tasks that do nothing. The first WaitAny calls then return at
			' once, and each later loop turn swaps a finished task for real work, so no more than
			' counter tasks run together.
			For i As Integer = 1 To counter
				Dim thread As Task = New Task(Sub(params)
											  End Sub, New Integer() {i})
				thread.Start()
				threads.Add(thread)
			Next

			' Collection indexes start at 1. Incrementing before Item makes index run from 1 to
			' Count.
			While index < main.Macros.Count

				Dim macro2 As xml_node
				index += 1
				macro2 = CType(main.Macros.Item(index), xml_node)

				If macro2.Item("name") IsNot Nothing Then
					' Blocks until a task finishes. ToArray keeps the list order, so the returned
					' position also addresses the same task in the threads list.
					Dim threadIndex As Integer = Task.WaitAny(threads.ToArray())
					threads(threadIndex).Dispose()
					threads.Remove(threads(threadIndex))
					' Chooses a loader from the name prefix. weapon_, turret_ and spacesuit_gen_
					' names go to load_Mines if they contain "_mine_" and to load_WeaponOrTurret
					' otherwise. missile_ names go to load_Missile, and bomb_ names go to
					' load_Mines.
					Dim thread2 As Task = New Task(Sub(params)
													   Dim macro As xml_node = params(0)
													   If InStr(macro2.Item("name"), "weapon_") = 1 Or InStr(macro.Item("name"), "turret_") = 1 Or InStr(macro2.Item("name"), "spacesuit_gen_") = 1 Then
														   If macro2.Item("name").Contains("_mine_") Then
															   macroAddToMilitary(load_Mines(CStr(macro.Item("name"))))
														   Else
															   macroAddToMilitary(load_WeaponOrTurret(CStr(macro.Item("name"))))
														   End If
													   End If
													   If InStr(macro2.Item("name"), "missile_") = 1 Then
														   macroAddToMilitary(load_Missile(CStr(macro.Item("name"))))
													   End If
													   If InStr(macro2.Item("name"), "bomb_") = 1 Then
														   macroAddToMilitary(load_Mines(CStr(macro.Item("name"))))
													   End If
												   End Sub, New xml_node() {macro2})
					thread2.Start()
					threads.Add(thread2)
				End If

			End While

			' Waits for the tasks still running before pass 2 starts, because pass 2 reads
			' Missiles and MissileWeapons that those tasks fill.
			If threads.Count > 0 Then
				Task.WaitAll(threads.ToArray())
				For Each thread As Task In threads
					thread.Dispose()
				Next
				threads.Clear()
			End If

		Else

			' Sequential path with the same prefix rules as the task path.
			For Each macro As xml_node In main.Macros
				If macro.Item("name") IsNot Nothing Then

					If InStr(macro.Item("name"), "weapon_") = 1 Or InStr(macro.Item("name"), "turret_") = 1 Or InStr(macro.Item("name"), "spacesuit_gen_") = 1 Then
						If macro.Item("name").Contains("_mine_") Then
							macroAddToMilitary(load_Mines(CStr(macro.Item("name"))))
						Else
							macroAddToMilitary(load_WeaponOrTurret(CStr(macro.Item("name"))))
						End If
					End If
					If InStr(macro.Item("name"), "missile_") = 1 Then
						macroAddToMilitary(load_Missile(CStr(macro.Item("name"))))
					End If
					If InStr(macro.Item("name"), "bomb_") = 1 Then
						macroAddToMilitary(load_Mines(CStr(macro.Item("name"))))
					End If

				End If
			Next

		End If

		'Pass 2
		counter = threadsMax
		' Pass 2 uses the same slot scheme, sized to the deferred launchers. The threads list was
		' cleared at the end of pass 1, so it starts empty here.
		If MissileWeapons.Count < counter Then counter = MissileWeapons.Count
		index = 0
		If counter > 1 Then

			For i As Integer = 1 To counter
				Dim thread As Task = New Task(Sub(params)
											  End Sub, New Integer() {i})
				thread.Start()
				threads.Add(thread)
			Next
			While index < MissileWeapons.Count
				Dim threadIndex As Integer = Task.WaitAny(threads.ToArray())
				threads(threadIndex).Dispose()
				threads.Remove(threads(threadIndex))
				index += 1
				' Each deferred launcher is passed to load_MissileWeaponOrTurret. Its result goes
				' through the same grouping as pass 1 items.
				Dim macro As xml_node = CType(MissileWeapons.Item(index), xml_node)
				Dim thread2 As Task = New Task(Sub(params)
												   macroAddToMilitary(load_MissileWeaponOrTurret(params(0)))
											   End Sub, New xml_node() {macro})
				thread2.Start()
				threads.Add(thread2)
			End While

			If threads.Count > 0 Then
				Task.WaitAll(threads.ToArray())
				For Each thread As Task In threads
					thread.Dispose()
				Next
				threads.Clear()
			End If

		Else

			For Each macro In MissileWeapons
				macroAddToMilitary(load_MissileWeaponOrTurret(CType(macro, xml_node)))
			Next

		End If

		timer.Stop()

		' A build where no item matched a group counts as a failure.
		If Military.Nodes.Count = 0 Then Return False

		For Each militaryNode As xml_node In Military.Nodes
		Next

		' MissileWeapons is only needed while loading, so it is released here.
		MissileWeapons.Clear()
		MissileWeapons = Nothing

		Return True

	End Function

	''' <summary>
	''' Always returns True, whatever GetMilitaryDefaults yields.
	''' </summary>
	Private Function load_Military_Defaults() As Boolean
		Military_Defaults = GetMilitaryDefaults()
		Return True
	End Function

	''' <summary>
	''' Loads one weapon or turret macro and the component it references. It derives the slot tags
	''' from the component and attaches calculated figures as a "params" child. Returns Nothing for
	''' missing data, for aliased macros, and for missile launchers, which are queued for pass 2
	''' instead.
	''' </summary>
	Private Function load_WeaponOrTurret(ByVal macroId As String) As xml_node

		If macroId Is Nothing Then Return Nothing
		Dim rules As New xml_rules("macro")
		rules.SkipNodes = New String() {"properties.effects", "properties.sounds"}

		'Load macro item
		Dim macro As xml_node = main.data_Macro_Load(macroId, rules)

		If macro Is Nothing OrElse macro.Item("component.ref") Is Nothing Then Return Nothing
		Dim params As xml_node = macro.Item("properties")
		If params Is Nothing Then Return Nothing
		' Removes the "hack" subnode of properties before any calculation reads them.
		params.RemoveSubNodes(New String() {"hack"})

		'Load component
		rules = New xml_rules("component")
		rules.SkipNodes = New String() {"properties.effects", "properties.sounds"}
		Dim component As xml_node = main.data_Component_Load(macro.Item("component.ref"), rules)
		If component Is Nothing OrElse component.Item("connections") Is Nothing Then Return Nothing

		' An aliased macro is only recorded in WeaponAliases and never enters the catalogue
		' itself.
		If macro.Item("alias") IsNot Nothing Then
			SyncLock mSyncLock
				WeaponAliases.Add(macro.Item("alias"), macro.Item("name"))
			End SyncLock
			Return Nothing
		End If

		Dim alias_component As String
		Dim weaponParams As xml_node

		If params.Item("identification.name") Is Nothing Then Return Nothing

		'Collect macro connections
		For Each connection As xml_node In component.Item("connections").Nodes

			alias_component = connection.Item("tags")
			' Only the first connection whose tags contain "component" is used, because the loop
			' returns on that connection.
			If alias_component Is Nothing OrElse Not alias_component.Contains("component") Then Continue For

			' Normalises the tag text. For example, "component  weapon medium" becomes "weapon
			' medium " with single spaces and a trailing space. Replace removes "component"
			' wherever it appears, and empty pieces from double spaces are dropped.
			alias_component = alias_component.Replace("component", "").Trim()

			Dim aliasStrings As IList(Of String) = alias_component.Split(" ")
			alias_component = ""
			For Each alias_str As String In aliasStrings
				If alias_str.Length Then alias_component &= alias_str.Trim() & " "
			Next

			macro("connection") = alias_component

			' Launchers need the missile stats that are only complete after pass 1, so they are
			' only queued here. The lock is needed because tasks share MissileWeapons, and a
			' repeated name makes Collection.Add throw.
			If macro("class") = "missilelauncher" Or macro("class") = "missileturret" Then
				SyncLock mSyncLock
					MissileWeapons.Add(macro, macro("name"))
				End SyncLock
				Return Nothing
			End If

			' CalculateWeapon returns Nothing when a rate or length works out to zero. The item is
			' then still returned, but without a "params" child and without the name-to-id rename.
			weaponParams = CalculateWeapon(macro)
			If weaponParams IsNot Nothing Then
				macro.Nodes.Add(weaponParams)
				macroClearAndComplete(macro)
			End If
			macro.RemoveSubNodes(New String() {"component"})
			Return macro

		Next

		Return Nothing

	End Function

	''' <summary>
	''' Pass 2 step for a launcher queued by load_WeaponOrTurret. By now Missiles is complete, so
	''' CalculateMissileWeaponOrTurret can resolve the launcher's bullet class.
	''' </summary>
	Private Function load_MissileWeaponOrTurret(ByVal macro As xml_node) As xml_node

		' For this one launcher, the named bullet class is redirected to another missile before
		' calculation, so its figures come from that missile's entry in Missiles.
		If macro("name") = "weapon_gen_m_guided_02_mk1_macro" AndAlso macro("properties.bullet.class") = "missile_gen_m_guided_01_mk1_macro" Then
			macro("properties.bullet.class") = "missile_gen_s_guided_01_mk1_macro"
		End If

		Dim weaponParams As xml_node = CalculateWeapon(macro)
		If weaponParams IsNot Nothing Then
			macro.Nodes.Add(weaponParams)
			macroClearAndComplete(macro)
		End If

		Return macro

	End Function

	''' <summary>
	''' Loads a missile macro and attaches its first ship-connected engine macro under properties as
	''' "engine". From mass, drag and thrust it derives speed, range and turning figures, then
	''' stores the result in Missiles keyed by macroId.
	''' </summary>
	Private Function load_Missile(ByVal macroId As String) As xml_node

		If macroId Is Nothing Then Return Nothing
		Dim rules As New xml_rules("macro")
		rules.SkipNodes = New String() {"", "properties.effects", "properties.sounds", "properties.detach", "properties.weapon"}
		rules.Collector = New String() {"connections"}

		'Load macro item
		Dim macro As xml_node = main.data_Macro_Load(macroId, rules)

		If macro Is Nothing OrElse macro.Item("component.ref") Is Nothing Then Return Nothing
		If macro.Item("properties") Is Nothing Then Return Nothing

		If macro.Item("alias") IsNot Nothing Then
			Return Nothing
		End If

		If macro.Item("connections") IsNot Nothing Then

			For Each node_connections As xml_node In macro.Item("connections").Nodes
				For Each node_connection As xml_node In node_connections.Nodes
					' Picks a macro connection to "ship" whose ref contains "engine_". Exit For
					' only leaves the inner loop, so each child of "connections" can add one
					' engine.
					If node_connection.Name = "macro" And node_connection("connection") = "ship" And node_connection("ref").Contains("engine_") Then
						Dim node_engine As xml_node = main.data_Macro_Load(node_connection.Item("ref"), rules)
						' Renaming the engine node lets the later reads use paths of the form
						' properties.engine.properties.thrust.*.
						node_engine.Name = "engine"
						node_engine.RemoveSubNodes(New String() {"component"})
						node_engine.Item("properties").RemoveSubNodes(New String() {"sounds", "throttle", "areadamage", "angular"})
						macro.Item("properties").Nodes.Add(node_engine)
						Exit For
					End If
				Next
			Next

			macro.RemoveSubNodes(New String() {"connections", "component"})

		End If

		' The slot text is the class plus the missile tags. For example, class "missile" with tags
		' "guided" gives "missile guided". Without tags, only the class remains after Trim.
		macro("connection") = (macro("class") & " " & macro("properties.missile.tags")).trim

		Dim damage As Integer = Val(macro.Item("properties.explosiondamage.value"))
		Dim reload As Single = Val(macro.Item("properties.reload.time"))
		Dim ammunition As Integer = Val(macro.Item("properties.ammunition.value"))

		Dim amountMissile As Integer = Val(macro.Item("properties.missile.amount"))
		Dim lifetime As Single = Val(macro.Item("properties.missile.lifetime"))

		Dim physMass As Single = Val(macro.Item("properties.physics.mass"))
		Dim dragFwd As Single = Val(macro.Item("properties.physics.drag.forward"))
		Dim dragPitch As Single = Val(macro.Item("properties.physics.drag.pitch"))
		Dim dragYaw As Single = Val(macro.Item("properties.physics.drag.yaw"))
		Dim dragVertical As Single = Val(macro.Item("properties.physics.drag.vertical"))
		Dim dragHorizontal As Single = Val(macro.Item("properties.physics.drag.horizontal"))

		Dim thrustFwd As Single = Val(macro.Item("properties.engine.properties.thrust.forward"))
		Dim thrustPitch As Single = Val(macro.Item("properties.engine.properties.thrust.pitch"))
		Dim thrustYaw As Single = Val(macro.Item("properties.engine.properties.thrust.yaw"))
		Dim thrustStrafe As Single = Val(macro.Item("properties.engine.properties.thrust.strafe"))

		Dim missile_tags As String = macro.Item("properties.missile.tags")

		Dim accFwd As Single = 0
		Dim accBoost As Single = 0
		Dim range As Single = 0
		Dim rotationSpeedInDegree As Single = CSng(Math.PI)

		' Thrust divided by forward drag gives the steady speed, which is also stored as
		' missile_speed. For example, thrust 300 and drag 1.5 give 200. A lifetime of 10 then
		' gives range 2000, stored as 2 after the /1000.
		If dragFwd > 0 Then accFwd = thrustFwd / dragFwd
		' Dumbfire missiles also get a constant-acceleration term, a·t²/2. For example, thrust 300
		' and mass 5 give a = 60. Over lifetime 10 this adds 3000, so the total range becomes
		' 5000, stored as 5.
		If missile_tags IsNot Nothing AndAlso missile_tags.ToLower.Contains("dumbfire") And physMass > 0 Then accBoost = thrustFwd / physMass
		range = accFwd * lifetime
		If accBoost > 0 Then range += accBoost * lifetime * lifetime / 2

		' Each drag variable is reused to hold its turning or strafe figure. Pitch and yaw are
		' thrust·π/180/drag, so thrustPitch 90 with dragPitch 1 gives about 1.571. A drag of 0
		' leaves the value at 0, and then no attribute is written.
		If dragPitch > 0 Then dragPitch = thrustPitch * rotationSpeedInDegree / 180 / dragPitch
		If dragYaw > 0 Then dragYaw = thrustYaw * rotationSpeedInDegree / 180 / dragYaw
		If dragVertical > 0 Then dragVertical = thrustStrafe / dragVertical
		If dragHorizontal > 0 Then dragHorizontal = thrustStrafe / dragHorizontal

		' Multiplies by missiles per launch, so a volley of 4 at 500 each counts as 2000.
		damage *= amountMissile

		Dim params As New xml_node("params")

		' A missing reload time counts as 1 second, so the per-second figures equal the volley
		' damage.
		If reload = 0 Then reload = 1

		' Peak, sustained, hull and shield all get the same value. For example, damage 2000 with
		' reload 4 gives 500 for each.
		Dim damageMissile As Single = damage / reload
		params.Item("peak") = damageMissile
		params.Item("sustained") = damageMissile
		params.Item("hull") = damageMissile
		params.Item("shield") = damageMissile
		params.Item("damage") = damage
		params.Item("range") = range / 1000
		params.Item("missile_speed") = accFwd

		If dragPitch > 0 Then params.Item("pitch") = dragPitch
		If dragYaw > 0 Then params.Item("yaw") = dragYaw
		If dragVertical > 0 Then params.Item("vertical") = dragVertical
		If dragHorizontal > 0 Then params.Item("horizontal") = dragHorizontal

		If macro.Item("properties.hull.max") IsNot Nothing Then params.Item("hull_max") = Val(macro.Item("properties.hull.max"))
		macro.Nodes.Add(params)

		' The rename to id must happen before the node is stored, because later lookups compare
		' the "id" attribute.
		macroClearAndComplete(macro)
		SyncLock mSyncLock
			Missiles.Add(macro, macroId)
		End SyncLock

		Return macro

	End Function

	''' <summary>
	''' Loads a mine or bomb macro, attaches an engine the same way load_Missile does, and reduces
	''' its trigger settings to a small "params" node: damage, follow, friendfoe and trigger range.
	''' </summary>
	Private Function load_Mines(ByVal macroId As String) As xml_node

		If macroId Is Nothing Then Return Nothing
		Dim rules As New xml_rules("macro")
		rules.SkipNodes = New String() {"", "properties.effects", "properties.sounds", "properties.reload", "properties.detach", "properties.weapon"}
		rules.Collector = New String() {"connections"}

		'Load macro item
		Dim macro As xml_node = main.data_Macro_Load(macroId, rules)

		If macro Is Nothing OrElse macro.Item("component.ref") Is Nothing Then Return Nothing
		If macro.Item("properties") Is Nothing Then Return Nothing

		If macro.Item("alias") IsNot Nothing Then
			Return Nothing
		End If

		If macro.Item("connections") IsNot Nothing Then

			For Each node_connections As xml_node In macro.Item("connections").Nodes
				For Each node_connection As xml_node In node_connections.Nodes
					If node_connection.Name = "macro" And node_connection("connection") = "ship" And node_connection("ref").Contains("engine_") Then
						Dim node_engine As xml_node = main.data_Macro_Load(node_connection.Item("ref"), rules)
						node_engine.Name = "engine"
						node_engine.RemoveSubNodes(New String() {"component"})
						node_engine.Item("properties").RemoveSubNodes(New String() {"sounds", "throttle", "areadamage", "angular"})
						macro.Item("properties").Nodes.Add(node_engine)
						Exit For
					End If
				Next
			Next

			macro.RemoveSubNodes(New String() {"connections", "component"})

		End If

		macro("connection") = (macro("class") & " " & macro("properties.missile.tags")).trim

		Dim damage As Integer = Val(macro.Item("properties.explosiondamage.value"))
		' Damage falls back from the generic value to hull damage and then to shield damage,
		' taking the first one that is nonzero.
		If damage = 0 Then damage = Val(macro.Item("properties.explosiondamage.hull"))
		If damage = 0 Then damage = Val(macro.Item("properties.explosiondamage.shield"))

		Dim follow As Integer = Val(macro.Item("properties.range.follow"))
		Dim friendfoe As Integer = Val(macro.Item("properties.trigger.friendfoe"))
		Dim trigger As Boolean = Val(macro.Item("properties.trigger.oncollision")) <> 0
		Dim trigger_range As Integer = Val(macro.Item("properties.range.trigger"))

		' A mine can only be flagged as following if an engine node was attached. The follow and
		' friendfoe values are then reduced to 0 or 1.
		If macro.Item("properties.engine") Is Nothing Then follow = 0
		If follow > 0 Then follow = 1
		If friendfoe > 0 Then friendfoe = 1
		' When the mine triggers on collision but gives no trigger range, 150 is used.
		If trigger_range = 0 And trigger Then trigger_range = 150

		Dim params As New xml_node("params")
		params.Item("damage") = damage
		params.Item("follow") = follow
		params.Item("friendfoe") = friendfoe
		params.Item("trigger") = trigger_range
		If macro.Item("properties.hull.max") IsNot Nothing Then params.Item("hull_max") = Val(macro.Item("properties.hull.max"))
		macro.Nodes.Add(params)

		macroClearAndComplete(macro)

		Return macro

	End Function

	''' <summary>
	''' Turns the "name" attribute into "id" and moves it to the first position, because
	''' Collection.Add with Before 1 inserts it at the front. The node must carry a "name"
	''' attribute.
	''' </summary>
	Private Sub macroClearAndComplete(ByVal macro As xml_node)

		Dim attribute As xml_attribute = macro.Attributes.Item("name")
		attribute.Name = "id"
		macro.Attributes.Remove("name")
		macro.Attributes.Add(attribute, "id", 1)

	End Sub
	''' <summary>
	''' Puts one loaded item into the first group from Military_Defaults whose class, tags and
	''' variations match its slot text. It updates the item's ware entry, counts items supplied by
	''' an extension, and ignores Nothing from failed loads. Several tasks call it at once.
	''' </summary>
	Private Sub macroAddToMilitary(ByVal macro As xml_node)

		If macro Is Nothing Then Exit Sub

		Dim macro_id As String = CStr(macro("id"))
		' Items whose calculation failed still carry "name" instead of "id".
		If macro_id Is Nothing Then macro_id = CStr(macro("name"))

		'Patch missiles connection
		If macro_id = "missile_flagship_heavy_mk1_macro" Or macro_id = "missile_flagship_light_mk1_macro" Then
			macro("connection") = macro("connection") & " guided"
		End If

		If macro_id = "weapon_ter_l_flagship_01_mk1_macro" Then
			macro("connection") = macro("connection") & " missile"
		End If

		' Forces this suit launcher into the "weapon" class so that weapon groups can take it.
		If macro_id = "spacesuit_gen_bomblauncher_01_macro" Then
			macro("class") = "weapon"
		End If

		Dim classByGroup As Boolean
		Dim sizeByGroup As String = Nothing
		For Each militaryGroup As xml_node In Military_Defaults.Item("groups").Nodes

			'Check group filter
			Dim tags As String = militaryGroup.Item("tags")
			' Groups without tags never take items.
			If tags Is Nothing Then Continue For
			Dim variations As String = CStr(militaryGroup.Item("variations"))

			'Check group class
			If militaryGroup.Item("class") IsNot Nothing AndAlso militaryGroup.Item("class") <> macro("class") Then Continue For

			' Every group tag must be a substring of the item's slot text. Substring matching
			' means a group tag "large" also accepts "extralarge".
			Dim tagsList() As String = tags.Split(" ")

			Dim tagsByGroup As Boolean = True
			For Each item In tagsList
				If Not macro("connection").Contains(item) Then
					tagsByGroup = False
					Exit For
				End If
			Next

			' If the group lists variations, at least one of them must also appear. For example,
			' tags "weapon medium" with variations "standard highpower" accept "weapon medium
			' standard ".
			If tagsByGroup And variations IsNot Nothing Then
				Dim variationsList() As String = variations.Split(" ")
				Dim variationsByGroup As Boolean = False
				For Each item In variationsList
					If macro("connection").Contains(item) Then
						variationsByGroup = True
						Exit For
					End If
				Next
				tagsByGroup = variationsByGroup
			End If

			If tagsByGroup Then

				Dim group As xml_node = Nothing
				' The lock covers the check-then-create of the group and the insert. Without it,
				' two tasks could both create the same group key. An item id added twice to one
				' group makes Add throw.
				SyncLock mSyncLock

					If Military.Nodes.Contains(CStr(militaryGroup.Item("id"))) = False Then
						' The group is cloned from the defaults, so the defaults tree never gains
						' items.
						group = Military_Defaults.Item("groups").Nodes(militaryGroup.Item("id")).Clone()
						group.Name = CStr(militaryGroup.Item("id"))
						Military.Nodes.Add(group, CStr(group.Item("id")))
					Else
						group = CType(Military.Nodes.Item(militaryGroup.Item("id")), xml_node)
					End If

					Military.Item(CStr(group.Item("id"))).Nodes.Add(macro, macro_id)

					' This one bomb is also registered in Missiles under its id, where
					' CalculateMissileWeaponOrTurret can find it.
					If macro_id = "bomb_player_limpet_mine_01_mk1_macro" Then
						Missiles.Add(macro, macro_id)
					End If

				End SyncLock

				' Takes the size from the matched group's tags. extralarge is tested before large
				' because "large" is a substring of it. For example, "turret extralarge" gives
				' "extralarge".
				sizeByGroup = CStr(group.Item("tags"))
				If sizeByGroup IsNot Nothing Then
					If sizeByGroup.Contains("extralarge") Then
						sizeByGroup = "extralarge"
					ElseIf sizeByGroup.Contains("large") Then
						sizeByGroup = "large"
					ElseIf sizeByGroup.Contains("medium") Then
						sizeByGroup = "medium"
					ElseIf sizeByGroup.Contains("small") Then
						sizeByGroup = "small"
					Else
						sizeByGroup = Nothing
					End If
				End If

				classByGroup = True
				' The first matching group wins, so group order in the defaults decides ties.
				Exit For

			End If

		Next

		' For a grouped item whose source macro has a "patch" attribute, that extension's
		' "military" counter is increased and its id is copied onto the item. The counter is
		' shared, hence the lock.
		If classByGroup Then

			SyncLock mSyncLock
				If main.Macros.Contains(macro_id) Then
					With CType(main.Macros.Item(macro_id), xml_node)
						If .Item("patch") <> "" Then
							With CType(ext.Extensions.Item(.Item("patch")), ext.Extension)
								.Data.Item("military") += 1
								macro.Item("patch") = .Id
							End With
						End If
					End With
				End If
			End SyncLock

		End If

		' Runs whether or not a group matched. An unmatched item only sets makerrace and init on
		' its ware's component.
		Dim ware As xml_node = module_ware.GetWareByRef(macro_id)
		If ware IsNot Nothing Then
			With CType(ware.Item("component"), xml_node)
				If macro.Item("properties.identification.makerrace") IsNot Nothing Then .Item("makerrace") = macro.Item("properties.identification.makerrace")
				If sizeByGroup IsNot Nothing Then .Item("size") = sizeByGroup
				.Item("init") = 1
			End With
		End If

		'Patch missiles connection
		If macro_id = "missile_flagship_heavy_mk1_macro" Or macro_id = "missile_flagship_light_mk1_macro" Then
			macro("connection") = Replace(CStr(macro("connection")), "guided", "").Trim()
		End If

		If macro_id = "weapon_ter_l_flagship_01_mk1_macro" Then
			macro("connection") = Replace(CStr(macro("connection")), "missile", "").Trim()
		End If

	End Sub

	''' <summary>
	''' Parses the embedded defaults resource on every call, so each caller gets its own tree. The
	''' collector list names the nodes whose children are kept as collections. Returns Nothing when
	''' nothing parses.
	''' </summary>
	Public Function GetMilitaryDefaults() As xml_node

		Dim rules As New xml_rules("defaults")
		rules.Collector = New String() {"", "orders", "groups", "columns", "columns.group"}

		Dim data As Collection = module_xml.parse_xml_data(My.Resources.military_defaults, rules, Nothing)
		If data Is Nothing OrElse data.Count = 0 Then Return Nothing
		Return CType(data.Item(1), xml_node)

	End Function

	''' <summary>
	''' Formats one cell for a column definition. The column's "value" attribute is a path into the
	''' item. Its format, fixed, translate, bool and prefix settings shape the text, and Nothing
	''' means the cell is left empty.
	''' </summary>
	Public Function GetColumnValue(ByVal item As xml_node, ByVal column As xml_node) As String

		Dim value As Object = item.Item(CStr(column("value")))
		Dim value_str As String = Nothing

		Dim value_format As String = CStr(column("format"))
		Dim value_fixed As Boolean = column("fixed")
		Dim value_translate As Boolean = column("translate")
		Dim value_bool As Boolean = column("bool")

		Dim prefix As String = CStr(column("prefix"))

		' Nodes and collections are not cell values and are treated as missing.
		If TypeOf value IsNot xml_node And TypeOf value IsNot Collection Then
			value_str = CStr(value)
		End If

		' A missing value shows as "0" for fixed or bool columns, without the yes/no translation.
		' Other columns stay empty.
		If value_str Is Nothing Then
			If value_fixed Or value_bool Then
				value_str = "0"
			Else
				Return Nothing
			End If

		ElseIf value_translate Then
			value_str = Languages.GetText(value_str).Trim()

		ElseIf value_bool And IsNumeric(value_str) Then
			If CBool(value_str) Then
				value_str = Languages.GetText("{1001,2617}")
			Else
				value_str = Languages.GetText("{1001,2618}")
			End If

		ElseIf IsNumeric(value_str) Then
			' Fixed columns truncate before formatting. For example, 12.7 with format "0" gives
			' "12", where rounding would give "13".
			If value_format IsNot Nothing Then
				Dim value_int As Double = CDbl(value_str)
				If value_fixed Then value_int = Fix(value_int)
				value_str = Format(value_int, value_format).Trim()
			End If

		End If

		If prefix IsNot Nothing Then value_str = prefix & value_str.ToString

		Return value_str

	End Function

	''' <summary>
	''' Lets the user pick a column layout XML file and merges it with the default columns. Groups
	''' from the file come first, in file order, and default groups the file lacks follow. Returns
	''' Nothing on cancel, on a parse error or on a file whose root is not "columns".
	''' </summary>
	Public Function LoadColumns() As xml_node

		Dim result As xml_node = Nothing
		Dim source As xml_node = Nothing

		Dim fileDialog As New OpenFileDialog()
		Dim xml As String = "XML files (*.xml)|*.xml"
		Dim fi As FileInfo = Nothing

		With fileDialog
			.Filter = xml
			.FilterIndex = 1
			.DefaultExt = "xml"
			.RestoreDirectory = True
			' Starts the dialog in the last save folder remembered in the registry settings under
			' the application name.
			.InitialDirectory = GetSetting(System.Windows.Forms.Application.ProductName, "Settings", "LastSavePath")
		End With

		If fileDialog.ShowDialog() = DialogResult.OK Then
			Try
				Dim fileContent As String = My.Computer.FileSystem.ReadAllText(fileDialog.FileName)
				Dim rules As New xml_rules("columns")
				rules.Collector = New String() {"", "columns", "group"}
				' Taking Item(1) of an empty parse result throws. It is inside the Try, so that
				' case also returns Nothing.
				source = CType(module_xml.parse_xml_data(fileContent, rules, Nothing).Item(1), xml_node)
				fi = New FileInfo(fileDialog.FileName)

			Catch ex As Exception
				Return Nothing
			End Try
		Else
			Return Nothing
		End If
		If source Is Nothing OrElse source.Name <> "columns" OrElse source.Nodes.Count = 0 Then Return Nothing

		' A fresh defaults tree is parsed here, so the removals further down do not touch
		' Military_Defaults.
		Dim default_columns As xml_node = CType(GetMilitaryDefaults.Item("columns"), xml_node)
		result = New xml_node("columns")
		' Names the layout after the file. For example, "weapons.xml" becomes "weapons".
		result.Item("name") = Replace(fi.Name, fi.Extension, "")

		For Each g As xml_node In source.Nodes

			Dim id As String = g.Item("id")
			If g.Name <> "group" Or id Is Nothing Then Continue For
			' Groups unknown to the defaults are dropped, and group names always come from the
			' defaults, not from the file.
			If Not default_columns.Nodes.Contains(id) Then Continue For

			Dim group As xml_node = g.Clone(True, True)
			group.Item("name") = default_columns.Nodes(id)("name")
			group.Nodes.Clear()

			For Each col As xml_node In g.Nodes
				id = col.Item("id")
				' Name and id columns are fixed and cannot be redefined. Columns marked "default"
				' are skipped, and a later column with the same id replaces an earlier one.
				If col.Name <> "column" Or id Is Nothing Then Continue For
				If id = "name" Or id = "id" Then Continue For
				If col.Item("default") IsNot Nothing Then Continue For
				If group.Nodes.Contains(id) Then group.Nodes.Remove(id)
				group.Nodes.Add(col, id)
			Next
			result.Nodes.Add(group, group.Item("id"))

		Next

		' Fills in every default group the file did not define, after removing its "name" and "id"
		' children.
		For Each g As xml_node In default_columns.Nodes
			If result.Nodes.Contains(g.Item("id")) Then Continue For
			g.Nodes.Remove("name")
			g.Nodes.Remove("id")
			result.Nodes.Add(g, g.Item("id"))
		Next

		Return result

	End Function

	''' <summary>
	''' Entry point for weapon figures. It takes an id already in the catalogue or a node, and
	''' dispatches by class. hull scales the output by remaining hull, modification supplies
	''' attribute multipliers, launched overrides a launcher's missile, and modifiers can rescale
	''' sustained output.
	''' </summary>
	Public Function CalculateWeapon(ByVal macro As Object, Optional ByVal hull As String = Nothing, Optional ByVal modification As xml_node = Nothing, Optional launched As String = Nothing, Optional ByVal modifiers As xml_node = Nothing) As xml_node

		If macro Is Nothing Then Return Nothing

		Dim weapon As xml_node = Nothing

		If TypeOf macro Is String Then
			If Military Is Nothing Then Return Nothing
			' Lookup by id only works after load_Military has filled Military.
			weapon = GetMilitaryById(CStr(macro))
		ElseIf TypeOf macro Is xml_node Then
			weapon = CType(macro, xml_node)
		End If

		If weapon Is Nothing Then Return Nothing

		Dim result As xml_node = Nothing

		' Classes other than these leave result as Nothing. The makerrace fill-in below still runs
		' for them.
		Select Case weapon.Item("class")

			Case "weapon", "turret"
				result = CalculateStandartWeaponOrTurret(weapon, hull, modification, modifiers)

			Case "missilelauncher", "missileturret", "bomblauncher"
				result = CalculateMissileWeaponOrTurret(weapon, hull, modification, launched)

		End Select

		'Load weapon makerrace from ware defs
		If weapon("properties.identification.makerrace") Is Nothing Then
			Dim ware As xml_node = module_ware.GetWareByRef(weapon.Item("name"))
			If ware IsNot Nothing AndAlso ware("owner.faction") IsNot Nothing Then
				weapon.Item("properties.identification.makerrace") = ware("owner.faction")

			End If

		End If

		Return result

	End Function

	''' <summary>
	''' Derives damage per second at peak and sustained over heat cycles, plus shield, hull, fire
	''' rate, heat, speed and range figures. Beams are recognised by a nonzero bullet range. Returns
	''' Nothing when the shot rate, volley rate, lifetime factor or volley length ends up zero.
	''' </summary>
	Private Function CalculateStandartWeaponOrTurret(ByVal macro As xml_node, Optional ByVal hull As String = Nothing, Optional ByVal modification As xml_node = Nothing, Optional ByVal modifiers As xml_node = Nothing) As xml_node

		If macro Is Nothing OrElse macro("properties.bullet.class") Is Nothing Then Return Nothing

		Dim bulletAttached As Boolean = True
		Dim bullet As xml_node = CType(macro("properties.bullet"), xml_node)
		' A bullet node with no children only names its class. The bullet macro is then loaded,
		' and bulletAttached = False makes the end of the function store it on the macro, so later calls
		' skip the load.
		If bullet IsNot Nothing AndAlso bullet.Nodes.Count = 0 Then
			Dim bullet_rules As New xml_rules("macro")
			bullet_rules.SkipNodes = New String() {"properties.effects", "properties.sounds"}
			bullet = main.data_Macro_Load(CStr(macro("properties.bullet.class")), bullet_rules)
			bulletAttached = False
		End If
		If bullet Is Nothing OrElse bullet("properties") Is Nothing Then Return Nothing

		bullet.RemoveSubNodes(New String() {"component"})

		Dim result_params As New xml_node("params")
		Dim macroName As String = macro.Item("name")
		If macroName Is Nothing Then macroName = macro("id")

		Dim damageModifier As Single = 1
		Dim outputModifier As Single = 1
		Dim heatRateModifier As Single = 1
		Dim shotRate As Single = 1
		Dim lifetimeModifier As Single = 1
		Dim volleyLength As Single = 1
		Dim volleyRate As Single = 1
		Dim heatTime As Single = 0
		Dim reloadRateModifier As Single = 1
		Dim overheat_overheatcooling_time As Single = 0
		Dim coolingTime As Single = 0
		Dim precision As Integer = 100000
		Dim volleyModifier As Single = 0

		' barrelAmount comes from bullet.amount and amount from bullet.barrelamount. Both default
		' to 1, so the later products never multiply by zero.
		Dim barrelAmount As Integer = Val(bullet.Item("properties.bullet.amount"))
		If barrelAmount = 0 Then barrelAmount = 1
		Dim amount As Integer = Val(bullet.Item("properties.bullet.barrelamount"))
		If amount = 0 Then amount = 1
		Dim bullet_speed As Single = Val(bullet.Item("properties.bullet.speed")) * GetModificationValue(modification, "speed")
		Dim bullet_lifetime As Single = Val(bullet.Item("properties.bullet.lifetime")) * GetModificationValue(modification, "lifetime")
		Dim bullet_range As Integer = Val(bullet.Item("properties.bullet.range"))
		Dim ammo_capacity As Integer = Val(bullet.Item("properties.ammunition.value"))
		Dim ammo_reload As Single = Val(bullet.Item("properties.ammunition.reload"))
		Dim damage_value As Single = Val(bullet.Item("properties.damage.value")) * GetModificationValue(modification, "damage")
		Dim damage_value_hull As Single = Val(bullet.Item("properties.damage.hull")) * GetModificationValue(modification, "damage")
		Dim damage_value_shield As Single = Val(bullet.Item("properties.damage.shield")) * GetModificationValue(modification, "damage")
		Dim damage_value_noshield As Single = Val(bullet.Item("properties.damage.noshield")) * GetModificationValue(modification, "damage")
		Dim damage_value_surface_multiplier As Integer = Val(bullet.Item("properties.damage.multiplier.surfaceelement")) * GetModificationValue(modification, "damage")
		Dim damage_value_mining_multiplier As Integer = Val(bullet.Item("properties.damage.multiplier.mining"))
		Dim area_damage_value As Single = Val(bullet.Item("properties.areadamage.value")) * GetModificationValue(modification, "damage")
		Dim area_damage_value_shield As Single = Val(bullet.Item("properties.areadamage.shield")) * GetModificationValue(modification, "damage")
		Dim area_damage_value_noshield As Single = Val(bullet.Item("properties.areadamage.noshield")) * GetModificationValue(modification, "damage")
		Dim reload_rate As Single = Val(bullet.Item("properties.reload.rate")) * GetModificationValue(modification, "reload")
		Dim reload_time As Single = Val(bullet.Item("properties.reload.time"))
		Dim charge_time As Single = Val(bullet.Item("properties.bullet.chargetime")) * GetModificationValue(modification, "chargetime")

		If reload_rate = 0 And reload_time = 0 Then reload_rate = 1

		' Heat per shot is divided by the reload multiplier, so a faster-firing modification does
		' not raise the heat per second.
		Dim overheat_value As Single = Val(bullet.Item("properties.heat.value")) / GetModificationValue(modification, "reload")
		Dim overheat_initial As Integer = Val(bullet.Item("properties.heat.initial"))
		Dim overheat_overheat As Integer = Val(macro.Item("properties.heat.overheat"))
		Dim overheat_cooling_delay As Single = Val(macro.Item("properties.heat.cooldelay"))
		Dim overheat_overheatcooling_delay As Single = Val(macro.Item("properties.heat.overheatcooldelay"))
		Dim overheat_cooling_rate As Single = Val(macro.Item("properties.heat.coolrate")) * GetModificationValue(modification, "cooling")

		' These per-weapon factors only affect the sustained figure.
		If macroName = "weapon_gen_m_shieldpierce_01_mk1_macro" Then damageModifier = 0.3788319 'manual fix
		If macroName = "weapon_xen_m_beam_01_mk1_macro" Then damageModifier = 0.28065 'manual fix
		If macroName = "weapon_atf_xl_battleship_01_mk1_macro" Then damageModifier = 0.175996 'manual fix
		If macroName = "weapon_kha_l_beam_01_mk1_macro" Then damageModifier = 0.528125 'manual fix

		' Shots per second. With a rate, the charge time adds to the interval. For example, rate 2
		' with charge 0.5 gives 1/(0.5+0.5) = 1. With a reload time, 0.25 + 0.25 gives 2. With
		' neither, a charge of 0 gives infinity, which the next check rejects.
		If reload_rate > 0 Then
			If charge_time > 0 Then
				shotRate = 1 / (1 / reload_rate + charge_time)
			Else
				shotRate = reload_rate
			End If
		ElseIf reload_time > 0 Then
			shotRate = 1 / (reload_time + charge_time)
		Else
			shotRate = 1 / charge_time
		End If

		If shotRate = 0 Or Double.IsInfinity(shotRate) Then Return Nothing

		' With a magazine, the last shot is followed by the ammo reload. For example, capacity 10,
		' shot rate 5 and reload 3 give 10/(9/5+3) ≈ 2.083. Without a magazine, beams keep 1 and
		' other weapons use the shot rate.
		If bullet_range > 0 Then
			If ammo_capacity > 0 Then volleyRate = ammo_capacity / ((ammo_capacity - 1) / shotRate + ammo_reload)
		Else
			If ammo_capacity > 0 Then volleyRate = ammo_capacity / ((ammo_capacity - 1) / shotRate + ammo_reload) Else volleyRate = shotRate
		End If

		If volleyRate = 0 Then Return Nothing

		' For beams, this is the share of each cycle the beam is on. For example, lifetime 2 over
		' a 4 second cycle gives 0.5. A zero lifetime makes it 0 and ends the calculation.
		If bullet_range > 0 AndAlso reload_time > 0 Then lifetimeModifier = bullet_lifetime / (reload_time + charge_time)

		If lifetimeModifier = 0 Then Return Nothing

		If bullet_range > 0 And ammo_capacity > 0 Then volleyLength = bullet_lifetime
		volleyLength *= GetModificationValue(modification, "beamlength")

		If volleyLength = 0 Then Return Nothing

		' heatTime is the number of seconds of fire until overheating. For non-beams with per-shot
		' heat it is overheat/((initial+value)·volleyRate·amount). For example,
		' 10000/((0+100)·5·1) = 20. Otherwise the initial heat is used, and for beams it is
		' subtracted from the limit first.
		If overheat_value > 0 And bullet_range = 0 Then
			Dim barrells_local As Integer = 1
			If barrelAmount > 0 Then barrells_local = amount
			heatTime = overheat_overheat / ((overheat_initial + overheat_value) * volleyRate * barrells_local)
		ElseIf overheat_initial > 0 Then
			Dim overheat_bullet_range As Integer = 0
			Dim overheat_overheat_value As Integer = overheat_initial
			Dim barrells_global As Integer = 1
			If bullet_range > 0 Then overheat_bullet_range = overheat_initial
			If overheat_value > 0 Then overheat_overheat_value = overheat_value
			If barrelAmount > 0 Then barrells_global = amount
			heatTime = (overheat_overheat - overheat_bullet_range) / (overheat_overheat_value * volleyRate * barrells_global)
		End If

		heatTime /= barrelAmount

		heatTime += charge_time
		' Truncates to 5 decimal places. For example, 20.1234567 becomes 20.12345.
		heatTime = Fix(heatTime * precision) / precision

		If overheat_overheatcooling_delay > 0 Then
			overheat_overheatcooling_time = overheat_overheatcooling_delay
		Else
			overheat_overheatcooling_time = overheat_cooling_delay
		End If

		' Time from full heat back to firing is overheat/coolrate plus the cool delay and the
		' overheat delay, less the charge time. For example, 10000/1000 + 1 + 1 (the delay reused
		' when no overheat delay is set) = 12.
		If overheat_overheat > 0 And overheat_cooling_rate > 0 Then
			coolingTime = overheat_overheat / overheat_cooling_rate + overheat_cooling_delay + overheat_overheatcooling_time - charge_time
			coolingTime = Fix(coolingTime * precision) / precision
		End If

		' Share of time spent firing. For example, 20/(20+12) = 0.625. Weapons that never heat
		' keep 1, and beams use the bullets-per-volley ratio instead.
		If lifetimeModifier = 1 Then
			If heatTime > 0 Then reloadRateModifier = heatTime / (heatTime + coolingTime)
		ElseIf overheat_initial > 0 AndAlso reload_time > 0 Then
			Dim overheat_bullets_per_volley As Single = overheat_overheat / (overheat_value / reload_time * volleyRate * amount)
			Dim overheat_bullets_per_restore As Single = overheat_overheat / overheat_cooling_rate + overheat_cooling_delay
			reloadRateModifier = overheat_bullets_per_volley / (overheat_bullets_per_volley + overheat_bullets_per_restore)
		End If

		reloadRateModifier = Fix(reloadRateModifier * precision) / precision

		' Sums every damage kind of a single bullet. It drives peak, sustained and the fallback
		' shield and hull figures.
		volleyModifier = damage_value + damage_value_hull + damage_value_shield + damage_value_noshield
		volleyModifier += area_damage_value + area_damage_value_shield + area_damage_value_noshield

		' A "weapon.heat" modifier divides the firing share, which changes the sustained figure
		' only.
		If modifiers IsNot Nothing AndAlso modifiers("weapon.heat") IsNot Nothing Then
			'Damage modifier for heat built bonuses
			reloadRateModifier /= modifiers("weapon.heat")
		End If

		' Bullets per second times volley length. The beam on-time share applies only when
		' volleyLength stays 1. For example, 100 damage at volley rate 5 with one barrel gives a
		' peak of 500, and 500 · 0.625 gives a sustained of 312.5.
		Dim damage_volley As Single = (barrelAmount * amount) * volleyRate * volleyLength
		If volleyLength = 1 Then damage_volley *= lifetimeModifier

		Dim damage_per_volley As Single = volleyModifier * damage_volley
		Dim damage_per_restore As Single = damage_per_volley * reloadRateModifier
		Dim damage_shield_per_volley As Single = volleyModifier

		' Shield damage per volley uses direct damage plus shield damage. When there is only area
		' damage, it uses area damage plus area shield damage. Otherwise it keeps the full sum.
		If damage_value > 0 And area_damage_value_shield = 0 Then
			damage_shield_per_volley = damage_value_shield + damage_value
		ElseIf area_damage_value > 0 Then
			damage_shield_per_volley = area_damage_value + area_damage_value_shield
		End If

		damage_shield_per_volley *= (barrelAmount * amount)

		Dim damage_shielded_hull_per_bullet As Single = damage_value_hull * barrelAmount * amount
		Dim damage_hull_per_volley As Single = volleyModifier

		' Hull damage per volley is chosen the same way, from direct plus hull and noshield
		' damage, or from area plus area noshield damage.
		If damage_value > 0 Then
			damage_hull_per_volley = damage_value + damage_value_hull + damage_value_noshield
		ElseIf area_damage_value > 0 Then
			damage_hull_per_volley = area_damage_value + area_damage_value_noshield
		End If

		damage_hull_per_volley *= (barrelAmount * amount)

		' A value of -1 marks a figure as not reported. Fire rate is only given for non-beams,
		' truncated to 2 decimals.
		Dim fire_rate As Single = -1
		If bullet_range = 0 Then fire_rate = Fix(volleyRate * 100) / 100

		Dim heat_initial As Single = -1
		If overheat_initial > 0 Then heat_initial = overheat_initial

		Dim heat_rate As Single = -1
		' For beams, heat per volley is spread over the reload plus charge cycle.
		If overheat_value > 0 Then
			heat_rate = overheat_value * volleyRate
			If (reload_time > 0 Or charge_time > 0) And bullet_range > 0 Then heat_rate /= (reload_time + charge_time)
		End If

		' Beams report their fixed range, and bullet speed is suppressed. Projectiles report speed
		' times lifetime. For example, 1500 · 2 / 1000 gives 3, truncated to 2 decimals.
		Dim bullet_range_old As Single = -1
		If bullet_range > 0 Then
			bullet_speed = -1
			bullet_range_old = bullet_range / 1000
		Else
			bullet_range_old = bullet_speed * bullet_lifetime / 1000
		End If
		If bullet_range_old > 0 Then bullet_range_old = Fix(bullet_range_old * 100) / 100

		' Output scales with the remaining hull. For example, hull "500" of 1000 gives 0.5. If
		' hull is not given it equals hull_max, so the factor is 1, and a hull_max of 0 also
		' leaves the factor at 1.
		Dim hull_max As Single = Val(macro("properties.hull.max"))
		If hull Is Nothing Then hull = hull_max
		Dim hull_modifier As Single = 1 : If hull_max Then hull_modifier = Val(hull) / hull_max

		result_params.Item("peak") = damage_per_volley * outputModifier * hull_modifier
		result_params.Item("sustained") = damage_per_restore * damageModifier * outputModifier * hull_modifier
		result_params.Item("shield") = damage_shield_per_volley * outputModifier * hull_modifier
		result_params.Item("shielded_hull") = damage_shielded_hull_per_bullet * outputModifier * hull_modifier
		If damage_value_noshield > 0 Then result_params.Item("hull") = volleyModifier * outputModifier * hull_modifier Else result_params.Item("hull") = damage_hull_per_volley * outputModifier * hull_modifier
		If fire_rate <> -1 Then result_params.Item("fire_rate") = fire_rate
		If heat_initial <> -1 Then result_params.Item("heat_initial") = heat_initial
		If heat_rate <> -1 Then result_params.Item("heat_rate") = heat_rate * heatRateModifier
		If bullet_speed <> -1 Then result_params.Item("bullet_speed") = bullet_speed
		If bullet_range_old <> -1 Then result_params.Item("range") = bullet_range_old
		If damage_value_mining_multiplier > 0 Then result_params.Item("mining") = damage_per_volley * damage_value_mining_multiplier * GetModificationValue(modification, "mining")
		If macro("properties.hull.max") IsNot Nothing Then result_params.Item("hull_max") = hull_max
		If macro("properties.rotationspeed.max") IsNot Nothing Then result_params.Item("rotationspeed") = Val(macro("properties.rotationspeed.max")) * GetModificationValue(modification, "rotationspeed")

		' Stores the loaded bullet on the macro under the name "bullet", so the next call finds
		' its children.
		If bulletAttached = False Then
			macro.Item("properties").RemoveSubNodes(New String() {"bullet"})
			bullet.Name = "bullet"
			macro.Item("properties").Nodes.Add(bullet)
		End If

		Return result_params

	End Function

	''' <summary>
	''' Calculates the same figures in a different way. Area damage counts at half when there is no
	''' direct damage, and named weapons get fixed factors. The magazine volley formula counts every
	''' shot interval, and multi-barrel projectiles get a 1/amount lifetime factor. It can swap the
	''' shield and hull results, and it returns Nothing when the firing share or both shield and
	''' hull damage are zero.
	''' </summary>
	Private Function CalculateStandartWeaponOrTurret_OLD(ByVal macro As xml_node, Optional ByVal hull As String = Nothing, Optional ByVal modification As xml_node = Nothing) As xml_node

		If macro Is Nothing OrElse macro("properties.bullet.class") Is Nothing Then Return Nothing

		Dim bulletAttached As Boolean = True
		Dim bullet As xml_node = CType(macro("properties.bullet"), xml_node)
		If bullet IsNot Nothing AndAlso bullet.Nodes.Count = 0 Then
			Dim bullet_rules As New xml_rules("macro")
			bullet_rules.SkipNodes = New String() {"properties.effects", "properties.sounds"}
			bullet = main.data_Macro_Load(CStr(macro("properties.bullet.class")), bullet_rules)
			bulletAttached = False
		End If
		If bullet Is Nothing OrElse bullet("properties") Is Nothing Then Return Nothing

		bullet.RemoveSubNodes(New String() {"component"})

		Dim result_params As New xml_node("params")
		Dim macroName As String = macro.Item("name")
		If macroName Is Nothing Then macroName = macro("id")

		Dim damageModifier As Single = 1
		Dim swapShieldHull As Boolean = False
		Dim sustainedModifier As Single = 1
		Dim outputModifier As Single = 1
		Dim shotRate As Single = 1
		Dim lifetimeModifier As Single = 1
		Dim volleyLength As Single = 1
		Dim volleyRate As Single = 1
		Dim reloadRateModifier As Single = 1

		Dim reload_rate As Single = Val(bullet.Item("properties.reload.rate")) * GetModificationValue(modification, "reload")
		Dim reload_time As Single = Val(bullet.Item("properties.reload.time"))
		Dim charge_time As Single = Val(bullet.Item("properties.bullet.chargetime")) * GetModificationValue(modification, "chargetime")
		Dim damage_value_mining_multiplier As Integer = Val(bullet.Item("properties.damage.multiplier.mining"))
		Dim barrelAmount As Integer = Val(bullet.Item("properties.bullet.amount"))
		Dim amount As Integer = Val(bullet.Item("properties.bullet.barrelamount"))
		If barrelAmount = 0 Then barrelAmount = 1
		If amount = 0 Then amount = 1
		Dim bullet_speed As Single = Val(bullet.Item("properties.bullet.speed")) * GetModificationValue(modification, "speed")
		Dim bullet_lifetime As Single = Val(bullet.Item("properties.bullet.lifetime")) * GetModificationValue(modification, "lifetime")
		Dim bullet_range As Integer = Val(bullet.Item("properties.bullet.range"))
		Dim ammo_capacity As Integer = Val(bullet.Item("properties.ammunition.value"))
		Dim ammo_reload As Single = Val(bullet.Item("properties.ammunition.reload"))
		Dim damage_value As Single = Val(bullet.Item("properties.damage.value")) * GetModificationValue(modification, "damage")
		Dim damage_value_shield As Integer = Val(bullet.Item("properties.damage.shield")) * GetModificationValue(modification, "damage")
		Dim damage_value_noshield As Integer = Val(bullet.Item("properties.damage.noshield")) * GetModificationValue(modification, "damage")

		' When a bullet has only area damage, that damage stands in as the direct value with a 0.5
		' factor on peak and sustained.
		If damage_value = 0 AndAlso bullet.Item("properties.areadamage") IsNot Nothing Then
			damage_value = Val(bullet.Item("properties.areadamage.value")) * GetModificationValue(modification, "damage")
			damageModifier = 0.5
		End If

		Dim area_damage_value As Integer = Val(bullet.Item("properties.areadamage.value")) * GetModificationValue(modification, "damage")
		Dim area_damage_shield As Integer = Val(bullet.Item("properties.areadamage.shield")) * GetModificationValue(modification, "damage")
		Dim damage_value_hull As Integer = Val(bullet.Item("properties.damage.hull")) * GetModificationValue(modification, "damage")

		Dim overheat_initial As Integer = Val(bullet.Item("properties.heat.initial"))
		Dim overheat_value As Single = Val(bullet.Item("properties.heat.value")) / GetModificationValue(modification, "reload")
		Dim overheat_overheat As Integer = Val(macro.Item("properties.heat.overheat"))
		Dim overheat_cooling_delay As Single = Val(macro.Item("properties.heat.cooldelay"))
		Dim overheat_cooling_rate As Single = Val(macro.Item("properties.heat.coolrate")) * GetModificationValue(modification, "cooling")

		Dim damage_value_surface_multiplier As Integer = Val(bullet.Item("properties.damage.multiplier.surfaceelement"))
		If macroName.Contains("weapon_ter_s_beam_") Then sustainedModifier = 0.386 'manual fix
		If macroName.Contains("weapon_ter_m_beam_") Then sustainedModifier = 0.402 'manual fix
		If macroName = "weapon_gen_m_yacht_01_mk1_macro" Then ammo_reload = 0 'manual fix
		If macroName = "weapon_gen_m_yacht_01_mk1_macro" Then ammo_reload = 0 'manual fix
		If macroName = "weapon_kha_s_laser_01_mk1_macro" Then damageModifier = 2 'manual fix
		If macroName = "weapon_kha_m_laser_01_mk1_macro" Then damageModifier = 3.5 'manual fix
		If macroName = "weapon_bor_m_flak_01_mk1_macro" Then damageModifier = 0.624 'manual fix
		' For these turrets the shield and hull results are exchanged at the end.
		If macroName = "turret_bor_l_disruptor_01_mk1_macro" Then damageModifier = 0.667 : swapShieldHull = True 'manual fix
		If macroName = "turret_bor_l_flak_01_mk1_macro" Then damageModifier = 0.7135 : swapShieldHull = True 'manual fix

		If reload_rate > 0 Then
			If charge_time > 0 Then shotRate = 1 / (1 / reload_rate + charge_time) Else shotRate = reload_rate
		ElseIf reload_time > 0 Or charge_time > 0 Then
			shotRate = 1 / (reload_time + charge_time)
		End If

		If shotRate = 0 Or Double.IsInfinity(shotRate) Then Return Nothing

		' Beams get their on-time share. Projectiles with more than one bullet per shot are scaled
		' by 1/amount.
		If bullet_range > 0 Then
			If reload_time > 0 Then lifetimeModifier = bullet_lifetime / (reload_time + charge_time)
		ElseIf barrelAmount > 1 Then
			lifetimeModifier = 1 / amount
		End If

		If lifetimeModifier = 0 Then Return Nothing

		If bullet_range > 0 And ammo_capacity > 0 Then volleyLength = bullet_lifetime

		If volleyLength = 0 Then Return Nothing

		volleyLength *= GetModificationValue(modification, "beamlength")

		' Unlike the current formula, the ammo reload is added to a full magazine of intervals.
		' For example, 10/(10/5+3) = 2.
		If bullet_range > 0 Then
			If ammo_capacity > 0 Then volleyRate = ammo_capacity / (ammo_capacity / shotRate + ammo_reload)
		Else
			If ammo_capacity > 0 Then volleyRate = ammo_capacity / (ammo_capacity / shotRate + ammo_reload) Else volleyRate = shotRate
		End If

		If volleyRate = 0 Then Return Nothing

		' A nonzero overheat limit needs a cool rate, otherwise the result is Nothing. With a
		' surface-element multiplier the volley rate is left out of the time-to-overheat. The
		' firing share is volley/(volley+restore) in both branches.
		If overheat_overheat Then
			If overheat_cooling_rate = 0 Then Return Nothing
			Dim overheat_bullets_per_volley As Single = 0
			If overheat_value > 0 Then
				If damage_value_surface_multiplier = 0 Then overheat_bullets_per_volley = overheat_overheat / (overheat_value * volleyRate * barrelAmount) Else overheat_bullets_per_volley = overheat_overheat / (overheat_value * barrelAmount)
			ElseIf overheat_initial > 0 Then
				If damage_value_surface_multiplier = 0 Then overheat_bullets_per_volley = overheat_overheat / (overheat_initial * volleyRate * barrelAmount) Else overheat_bullets_per_volley = overheat_overheat / (overheat_initial * barrelAmount)
			End If
			Dim overheat_bullets_per_restore As Single = overheat_overheat / overheat_cooling_rate + overheat_cooling_delay
			If lifetimeModifier = 1 Then
				If overheat_bullets_per_volley > 0 Then reloadRateModifier = overheat_bullets_per_volley / (overheat_bullets_per_volley + overheat_bullets_per_restore)
			ElseIf overheat_bullets_per_volley > 0 Then
				reloadRateModifier = overheat_bullets_per_volley / (overheat_bullets_per_volley + overheat_bullets_per_restore)
			End If
		End If

		If reloadRateModifier = 0 Then Return Nothing

		Dim volleyModifier As Single = damage_value + damage_value_shield + damage_value_hull + damage_value_noshield + area_damage_value + area_damage_shield

		Dim damage_volley As Single = (barrelAmount * amount) * volleyRate * lifetimeModifier * volleyLength

		Dim damage_per_volley As Single = volleyModifier * damage_volley
		Dim damage_per_restore As Single = damage_per_volley * reloadRateModifier

		Dim damage_shield_per_volley As Single = 0
		Dim damage_shielded_hull_per_bullet As Single = 0
		Dim damage_hull_per_volley As Single = 0

		If damage_value_shield > 0 Then
			damage_shield_per_volley = (damage_value_shield + damage_value) * barrelAmount * amount
		Else
			damage_shield_per_volley = damage_value * barrelAmount * amount
		End If

		If damage_value_hull > 0 Then
			damage_shielded_hull_per_bullet = (damage_value_hull + damage_value) * barrelAmount * amount
		End If

		If damage_value_hull > 0 Then
			damage_hull_per_volley = volleyModifier * barrelAmount * amount
		Else
			damage_hull_per_volley = (damage_value + damage_value_noshield + area_damage_shield) * barrelAmount * amount
		End If

		If damage_shield_per_volley = 0 And damage_hull_per_volley = 0 Then Return Nothing

		Dim fire_rate As Single = -1
		Dim heat_initial As Single = -1
		Dim heat_rate As Single = -1
		Dim bullet_range_old As Single = -1

		' Beams report the firing share as their fire rate, and other weapons report the volley
		' rate.
		If bullet_range = 0 Then
			fire_rate = volleyRate
		Else
			fire_rate = reloadRateModifier
		End If

		If overheat_initial > 0 Then heat_initial = overheat_initial

		If overheat_value > 0 Then
			heat_rate = overheat_value * volleyRate
			If (reload_time > 0 Or charge_time > 0) And bullet_range > 0 Then heat_rate /= (reload_time + charge_time)
		End If

		If bullet_range > 0 Then
			bullet_speed = -1
			bullet_range_old = bullet_range / 1000
		Else
			bullet_range_old = bullet_speed * bullet_lifetime / 1000
		End If

		Dim hull_max As Single = Val(macro("properties.hull.max"))
		If hull Is Nothing Then hull = hull_max
		Dim hull_modifier As Single = 1 : If hull_max Then hull_modifier = Val(hull) / hull_max

		result_params.Item("peak") = damage_per_volley * outputModifier * hull_modifier * damageModifier
		result_params.Item("sustained") = damage_per_restore * sustainedModifier * outputModifier * hull_modifier * damageModifier
		result_params.Item("shield") = damage_shield_per_volley * outputModifier * hull_modifier
		result_params.Item("shielded_hull") = damage_shielded_hull_per_bullet * outputModifier * hull_modifier
		If damage_value_noshield > 0 Then
			result_params.Item("hull") = volleyModifier * outputModifier * hull_modifier
		Else
			result_params.Item("hull") = damage_hull_per_volley * outputModifier * hull_modifier
		End If

		' Exchanges the shield and hull results through a temporary value.
		If swapShieldHull Then
			Dim para As Single = result_params.Item("shield")
			result_params.Item("shield") = result_params.Item("hull")
			result_params.Item("hull") = para
		End If

		If fire_rate <> -1 Then result_params.Item("fire_rate") = fire_rate
		If heat_initial <> -1 Then result_params.Item("heat_initial") = heat_initial
		If heat_rate <> -1 Then result_params.Item("heat_rate") = heat_rate
		If bullet_speed <> -1 Then result_params.Item("bullet_speed") = bullet_speed
		If bullet_range_old <> -1 Then result_params.Item("range") = bullet_range_old
		If damage_value_mining_multiplier > 0 Then result_params.Item("mining") = damage_per_volley * damage_value_mining_multiplier * GetModificationValue(modification, "mining")
		If macro("properties.hull.max") IsNot Nothing Then result_params.Item("hull_max") = hull_max
		If macro("properties.rotationspeed.max") IsNot Nothing Then result_params.Item("rotationspeed") = Val(macro("properties.rotationspeed.max")) * GetModificationValue(modification, "rotationspeed")

		If bulletAttached = False Then
			macro.Item("properties").RemoveSubNodes(New String() {"bullet"})
			bullet.Name = "bullet"
			macro.Item("properties").Nodes.Add(bullet)
		End If

		Return result_params

	End Function

	''' <summary>
	''' Launcher figures are copied from the missile the launcher fires, as loaded into Missiles. A
	''' launched id that is present in Missiles replaces that missile. The launcher adds only
	''' capacity, hull and rotation speed.
	''' </summary>
	Private Function CalculateMissileWeaponOrTurret(ByVal macro As xml_node, Optional ByVal hull As String = Nothing, Optional ByVal modification As xml_node = Nothing, Optional ByVal launched As String = Nothing) As xml_node

		If macro Is Nothing OrElse macro("properties.bullet.class") Is Nothing Then Return Nothing

		Dim bulletAttached As Boolean = True
		Dim bullet As xml_node = CType(macro("properties.bullet"), xml_node)
		If bullet IsNot Nothing AndAlso bullet.Nodes.Count = 0 Then
			' A bullet node with no children is resolved through Missiles by its class. The found
			' missile is attached as the macro's "bullet" at the end, so later calls skip the
			' lookup. A launched override is never attached.
			If Missiles IsNot Nothing AndAlso Missiles.Contains(CStr(macro("properties.bullet.class"))) Then
				bullet = CType(Missiles.Item(macro("properties.bullet.class")), xml_node)
				bulletAttached = False
			End If
		End If

		If launched IsNot Nothing AndAlso Missiles.Contains(launched) Then
			bullet = CType(Missiles.Item(launched), xml_node)
		End If
		If bullet Is Nothing OrElse bullet("properties") Is Nothing Then Return Nothing

		Dim ammoCapacity As Integer = Val(macro("properties.storage.capacity"))

		Dim result_params As New xml_node("params")
		If ammoCapacity > 0 Then result_params.Item("capacity") = ammoCapacity.ToString() Else result_params.Item("capacity") = 0

		Dim magazineModifier As Single = 1

		result_params.Item("missile") = bullet.Item("properties.identification.name")
		result_params.Item("peak") = bullet("params.peak") * magazineModifier
		result_params.Item("sustained") = bullet("params.sustained") * magazineModifier
		result_params.Item("damage") = bullet("params.damage") * magazineModifier

		' Some missiles carry only a damage figure. For example, peak 0 with damage 800 makes both
		' peak and sustained 800.
		If (result_params.Item("peak") = 0 Or result_params.Item("sustained") = 0) AndAlso result_params.Item("damage") > 0 Then
			result_params.Item("peak") = result_params.Item("damage")
			result_params.Item("sustained") = result_params.Item("damage")
		End If

		result_params.Item("range") = bullet("params.range")
		result_params.Item("missile_speed") = bullet("params.missile_speed")

		If macro("properties.hull.max") IsNot Nothing Then result_params.Item("hull_max") = Val(macro("properties.hull.max"))
		If macro("properties.rotationspeed.max") IsNot Nothing Then result_params.Item("rotationspeed") = Val(macro("properties.rotationspeed.max")) * GetModificationValue(modification, "rotationspeed")

		If bulletAttached = False Then
			macro.Item("properties").RemoveSubNodes(New String() {"bullet"})
			bullet.Name = "bullet"
			macro.Item("properties").Nodes.Add(bullet)
		End If

		Return result_params

	End Function

	''' <summary>
	''' Returns the number stored in the modification attribute named paramId. For example,
	''' damage="1.2" gives 1.2. The result is 1 when there is no modification or no such attribute,
	''' so callers can always multiply by it.
	''' </summary>
	Private Function GetModificationValue(ByVal modification As xml_node, ByVal paramId As String) As Single

		Dim defaultValue As Single = 1
		If modification Is Nothing Then Return defaultValue
		For Each attribute As xml_attribute In modification.Attributes
			If attribute.Name = paramId Then Return CSng(attribute.Value)
		Next
		Return defaultValue

	End Function

	''' <summary>
	''' Resolves an alias through WeaponAliases and then scans every group in Military. It returns
	''' the first item whose id matches, or Nothing.
	''' </summary>
	Public Function GetMilitaryById(ByVal id As String) As xml_node

		If id Is Nothing Or Military Is Nothing Then Return Nothing

		If WeaponAliases.Contains(id) Then id = WeaponAliases.Item(id)

		For Each group As xml_node In Military.Nodes
			For Each item As xml_node In group.Nodes
				If item("id") = id Then Return item
			Next
		Next

		Return Nothing

	End Function

	''' <summary>
	''' Lists the catalogue items that fit a slot, sorted by translated display name. The slot's
	''' tags choose the item type and size. Items must then carry only tags the slot has, with extra
	''' underscore tags checked against the item. race limits the list to that maker; without a
	''' race, khaak and xenon items are left out. Returns Nothing for unknown slots.
	''' </summary>
	Public Function GetCompatibleMilitary(ByVal tags As String, Optional ByVal race As String = Nothing, Optional ByVal shipClass As String = Nothing) As Collection

		If tags Is Nothing Then Return Nothing
		If Military Is Nothing Then Return Nothing

		If race IsNot Nothing Then
			' The race joins the slot tags unless it already appears as a substring.
			If Not tags.Contains(race) Then tags &= " " & race
		End If

		Dim tags_list() As String = tags.Split()

		Dim tagType As String = Nothing
		Dim tagSize As String = Nothing
		Dim isMissile As Boolean = False

		If tags_list.Contains("weapon") Then
			tagType = "weapon"
		ElseIf tags_list.Contains("turret") Then
			tagType = "turret"
		End If

		' The order matters because tags are compared exactly here. extralarge and extrasmall are
		' tested before large and small, and missile types only apply when no size tag is present.
		If tags_list.Contains("extralarge") Then
			tagSize = "extralarge"
		ElseIf tags_list.Contains("large") Then
			tagSize = "large"
		ElseIf tags_list.Contains("medium") Then
			tagSize = "medium"
		ElseIf tags_list.Contains("extrasmall") Then
			tagSize = "extrasmall"
		ElseIf tags_list.Contains("small") Then
			tagSize = "small"
		ElseIf tags_list.Contains("spacesuit") Then
			tagSize = "spacesuit"
		ElseIf tags_list.Contains("guided") Then
			tagSize = "guided"
			tagType = "missile"
			tags = tags_list(1)
		ElseIf tags_list.Contains("dumbfire") Then
			tagSize = "dumbfire"
			tagType = "missile"
			tags = tags_list(1)
		ElseIf tags_list.Contains("torpedo") Then
			tagSize = "torpedo"
			tagType = "missile"
			tags = tags_list(1)
		ElseIf tags_list.Contains("ship_ter_l_flagship_01") Then
			tagSize = "guided"
			tagType = "missile"
		End If

		If tagType Is Nothing Or tagSize Is Nothing Then Return Nothing

		' Weapon slots that list "missile" accept only items whose slot text also has "missile".
		If tags_list.Contains("missile") Then isMissile = True

		Dim result As New Collection
		' Keys are the translated name, "_", then the id. An item sits in only one group, so keys
		' do not repeat.
		Dim resultSorted As New SortedList(Of String, xml_node)

		Dim connection_id As String
		Dim classByTags As Boolean
		Dim tags_filtered As String
		Dim ware As xml_node
		Dim race_id As String

		For Each group As xml_node In Military.Nodes

			If group.Item("tags").contains(tagType) = False Or group.Item("tags").contains(tagSize) = False Then Continue For

			For Each node As xml_node In group.Nodes

				connection_id = NormalizeMilitaryTags(node("connection"))
				' On ship_m, turrets are compared without their "standard" tag.
				If tagType = "turret" AndAlso shipClass IsNot Nothing AndAlso shipClass = "ship_m" Then connection_id = Replace(connection_id, "standard", "")

				'Replace missile connection
				If connection_id IsNot Nothing AndAlso tagType = "missile" Then connection_id = Replace(connection_id, "missile", "").Trim()

				If connection_id Is Nothing Then Continue For

				If isMissile And tagType = "weapon" AndAlso Not connection_id.Contains("missile") Then Continue For

				tags_list = connection_id.Split(" ")

				classByTags = True
				tags_filtered = tags
				For Each connection_tag In tags_list

					' A missile item must have exactly the required tag as its only remaining tag.
					' For example, "missile guided" becomes "guided" after "missile" is removed,
					' and then it matches.
					If tagType = "missile" Then
						If connection_tag = tags Then
							Continue For
						Else
							classByTags = False
							Exit For
						End If
					End If

					' Every item tag must appear in the slot tags, again by substring. Matched
					' tags are removed from tags_filtered, so only slot tags the item did not use
					' are left.
					If tags.Contains(connection_tag) = False Then
						classByTags = False
						Exit For
					Else
						If tagType <> "missile" Then tags_filtered = Replace(tags_filtered, connection_tag, "").Trim()
					End If
				Next

				If classByTags = False Then Continue For

				'Filter unknown tags
				If tagType <> "missile" Then

					' Leftover slot tags without "_" are ignored, as are ones containing
					' "symmetry", "missile" on turret slots and "atf_battleship_01" on weapon
					' slots. Any other leftover must appear among the item's tags and in its id.
					If tagType = "turret" AndAlso tags_filtered.Length Then tags_filtered = Replace(tags_filtered, "missile", "").Trim()
					If tagType = "weapon" AndAlso tags_filtered.Length Then tags_filtered = Replace(tags_filtered, "atf_battleship_01", "").Trim()

					If tags_filtered.Length Then

						For Each tag As String In tags_filtered.Split(" ")
							If tag.Contains("symmetry") Then Continue For
							If Not tag.Contains("_") Then Continue For
							If Not tags_list.Contains(tag) OrElse Not node.Item("id").Contains(tag) Then
								classByTags = False
								Exit For
							End If
						Next

					End If

					If classByTags = False Then Continue For

				End If

				If race IsNot Nothing Then

					race_id = node.Item("properties.identification.makerrace")
					If race_id IsNot Nothing Then

						If race <> race_id Then
							classByTags = False
						End If

					Else

						' Without a maker race, the ware's owner faction decides. A match is
						' cached on the node as makerrace.
						ware = module_ware.GetWareByRef(CStr(node.Item("id")))
						If ware Is Nothing Then
							classByTags = False
						Else

							If ware.Item("owner.faction") Is Nothing OrElse Not ware.Item("owner.faction").Contains(race) Then
								classByTags = False
							Else
								node.Item("properties.identification.makerrace") = ware.Item("owner.faction")
							End If

						End If

					End If

				Else

					race_id = node.Item("properties.identification.makerrace")

					If race_id IsNot Nothing AndAlso (race_id = "khaak" Or race_id = "xenon") AndAlso race Is Nothing Then
						classByTags = False
					End If

				End If

				If classByTags = True Then resultSorted.Add(module_translate.Languages.GetText(CStr(node.Item("properties.identification.name"))) & "_" & node.Item("id"), node)

			Next

		Next

		' Copies the items into a Collection in sorted-key order.
		For Each item As KeyValuePair(Of String, xml_node) In resultSorted
			result.Add(item.Value)
		Next

		Return result

	End Function

	''' <summary>
	''' Removes bookkeeping tags from slot text and rebuilds it with single spaces. Dropped are
	''' empty pieces, "combat", "component", "platformcollision" and any tag containing "hittable".
	''' For example, "weapon  medium component unhittable" becomes "weapon medium".
	''' </summary>
	Public Function NormalizeMilitaryTags(ByVal tags As String) As String

		If tags Is Nothing Then Return Nothing

		Dim tags_filtered() As String = {"combat", "component", "platformcollision", "hittable*"}
		Dim connection_tags() As String = tags.Split(" ")
		Dim connection_id As String = ""

		For Each tag As String In connection_tags

			If tag.Length = 0 Then Continue For

			Dim tagAccess As Boolean = True

			For Each filter As String In tags_filtered

				Dim filter_ As String = filter

				' A "*" entry drops every tag containing the rest of the text. Other entries must
				' match the whole tag.
				If filter_.Contains("*") Then
					filter_ = filter_.Replace("*", "")
					If tag.Contains(filter_) = False Then Continue For
					tagAccess = False
					Exit For
				End If

				If tag = filter Then
					tagAccess = False
					Exit For
				End If

			Next

			If tagAccess = True Then
				If connection_id.Length Then connection_id &= " "
				connection_id &= tag
			End If

		Next

		Return connection_id

	End Function

	''' <summary>
	''' Searches each group under the shields node of Equipment and returns the first child keyed by
	''' id, or Nothing.
	''' </summary>
	Public Function GetShieldById(ByVal id As String) As xml_node

		If id Is Nothing Or Equipment Is Nothing OrElse Equipment.Item("shields") Is Nothing Then Return Nothing

		For Each shieldGeneratorsGroup As xml_node In Equipment.Item("shields").Nodes
			If shieldGeneratorsGroup.Nodes.Contains(id) Then Return CType(shieldGeneratorsGroup.Nodes.Item(id), xml_node)
		Next

		Return Nothing

	End Function

	''' <summary>
	''' Splits tags into an array, dropping empty entries and any tag found as a substring of
	''' skipedTags. For example, skipedTags "extralarge" also drops "large". If every tag is
	''' dropped, the result is an array holding one empty string. Returns Nothing when tags is
	''' Nothing.
	''' </summary>
	Public Function GetMilitaryConnectionTags(ByVal tags As String, ByVal skipedTags As String) As String()
		Dim result() As String = Nothing

		If tags IsNot Nothing Then

			Dim result_str As String = ""
			Dim tags_list() As String = tags.Trim().Split(" ")

			For Each item As String In tags_list
				item = item.Trim()
				If item.Length = 0 Then Continue For
				If skipedTags.Contains(item) Then Continue For
				If result_str.Length = 0 Then result_str = item Else result_str &= " " & item
			Next

			result = result_str.Split(" ")

		End If

		Return result

	End Function

	''' <summary>
	''' Builds a dotted key from exact tag matches. The parts are: turret or shield, the first size
	''' found, missile, unhittable or hittable, then every other tag in order. For example,
	''' {"turret","medium","hittable"} gives "turret.medium.hittable". Without turret or shield the
	''' key starts with ".".
	''' </summary>
	Public Function GetMilitaryConnectionID(ByVal tags() As String) As String

		Dim result As String = ""

		If tags.Contains("turret") Then
			result = "turret"
		ElseIf tags.Contains("shield") Then
			result = "shield"
		End If

		Dim componentSize As String

		If tags.Contains("extralarge") Then
			result &= ".extralarge"
			componentSize = "extralarge"
		ElseIf tags.Contains("large") Then
			result &= ".large"
			componentSize = "large"
		ElseIf tags.Contains("medium") Then
			result &= ".medium"
			componentSize = "medium"
		ElseIf tags.Contains("small") Then
			result &= ".small"
			componentSize = "small"
		End If

		If tags.Contains("missile") Then result &= ".missile"

		If tags.Contains("unhittable") Then
			result &= ".unhittable"
		ElseIf tags.Contains("hittable") Then
			result &= ".hittable"
		End If

		' The loop skips turret, shield, missile, the size found above ("medium" when none) and any
		' tag containing "hittable", and appends all other tags.
		For Each tag In tags

			If componentSize Is Nothing Then componentSize = "medium"
			If tag = "turret" Or tag = "shield" Then Continue For
			If tag = "missile" Then Continue For
			If tag = componentSize Then Continue For
			If tag.Contains("hittable") Then Continue For

			result &= "." & tag

		Next

		Return result

	End Function

End Module
