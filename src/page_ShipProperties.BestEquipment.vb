Partial Public Class page_ShipProperties

    Inherits ui_Page_Template

    ''' <summary>
    ''' Picks the compatible shield of the given size with the largest properties.recharge.max and
    ''' returns a clone of it, or Nothing if none qualifies.
    ''' </summary>
    Private Function GetBestShield(ByVal size As String, ByVal connectionTag As String, ByVal shipMakerRace As String) As xml_node

        If module_complex.Equipment Is Nothing Then Return Nothing

        'Get all equipment type and filter them to be shields.
        Dim newShield As xml_node = Nothing

        'Go through all shields to find the best one.

        For Each shield As xml_node In module_complex.Equipment.Item("shields." & size).Nodes

            Dim tags As String = shield.Item("component.tags")
            ' The fourth argument lists the tags handed to the compatibility check; it differs
            ' slightly for shields, engines and thrusters.
            If Not module_ship.IsEquipmentCompatible(connectionTag, tags, "advanced platformcollision component hittable unhittable venture", True) Then Continue For
            ' Xenon-made shields are skipped unless the ship itself is xenon-made.
            If shield.Item("properties.identification.makerrace") = "xenon" And shipMakerRace <> "xenon" Then Continue For

            If newShield Is Nothing Then
                newShield = shield

            Else
                ' Strict comparison, so on a tie the shield found first is kept.
                If shield.Item("properties.recharge.max") > newShield.Item("properties.recharge.max") Then newShield = shield

            End If

        Next

        ' A clone is returned instead of the node held in the equipment list.
        If Not newShield Is Nothing Then newShield = newShield.Clone(True, True)

        'Return new shield.
        Return newShield

    End Function

    ''' <summary>
    ''' Same selection as GetBestShield, but it reads engines from ShipResources and ranks them by
    ''' properties.thrust.forward.
    ''' </summary>
    Private Function GetBestEngine(ByVal size As String, ByVal connectionTag As String, ByVal shipMakerRace As String) As xml_node

        If module_ship.ShipResources Is Nothing Then Return Nothing

        'Get all equipment type and filter them to be engines.
        Dim newEngine As xml_node = Nothing

        'Go through all engines to find the best one.

        For Each engine As xml_node In module_ship.ShipResources.Item("engines." & size).Nodes

            Dim tags As String = engine.Item("component.tags")
            If Not module_ship.IsEquipmentCompatible(connectionTag, tags, "platformcollision component hittable unhittable venture", True) Then Continue For
            ' Xenon-made engines are excluded unless the ship maker race is xenon.
            If engine.Item("properties.identification.makerrace") = "xenon" And shipMakerRace <> "xenon" Then Continue For

            If newEngine Is Nothing Then
                newEngine = engine

            Else
                If engine.Item("properties.thrust.forward") > newEngine.Item("properties.thrust.forward") Then newEngine = engine

            End If

        Next

        If Not newEngine Is Nothing Then newEngine = newEngine.Clone(True, True)

        'Return new engine.
        Return newEngine

    End Function

    ''' <summary>
    ''' Ranks thrusters by properties.thrust.yaw; it has no ship race parameter because xenon
    ''' thrusters are always excluded.
    ''' </summary>
    Private Function GetBestThruster(ByVal size As String, ByVal connectionTag As String) As xml_node

        If module_ship.ShipResources Is Nothing Then Return Nothing

        'Get all equipment type and filter them to be thrusters.
        Dim newThruster As xml_node = Nothing

        'Go through all thrusters to find the best one.

        For Each thruster As xml_node In module_ship.ShipResources.Item("thrusters." & size).Nodes

            Dim tags As String = thruster.Item("component.tags")
            If Not module_ship.IsEquipmentCompatible(connectionTag, tags, "platformcollision component hittable unhittable", True) Then Continue For

            If thruster.Item("properties.identification.makerrace") = "xenon" Then Continue For

            If newThruster Is Nothing Then
                newThruster = thruster

            Else
                If thruster.Item("properties.thrust.yaw") > newThruster.Item("properties.thrust.yaw") Then newThruster = thruster

            End If

        Next

        If Not newThruster Is Nothing Then newThruster = newThruster.Clone(True, True)

        'Return new thruster.
        Return newThruster

    End Function

    ''' <summary>
    ''' Returns the compatible weapon with the highest value under damageParam, or Nothing if mShip
    ''' or an argument is missing, nothing is compatible, or no value exceeds zero.
    ''' </summary>
    Private Function GetBestMilitary(ByVal connectionTags As String, ByVal damageParam As String, Optional ByVal skip As String = Nothing) As xml_node

        If mShip Is Nothing Or connectionTags Is Nothing Or damageParam Is Nothing Then Return Nothing

        Dim newMilitarys As xml_node = Nothing

        ' Starts at zero, so weapons whose damage value is zero or less are never chosen.
        Dim dps As Single = 0

        Dim shipMakerRace As String = mShip.Item("properties.identification.makerrace")
        ' Only xenon and khaak are passed on as a race; every other maker race becomes Nothing.
        If shipMakerRace <> "xenon" And shipMakerRace <> "khaak" Then shipMakerRace = Nothing

        ' Removes the skip text from the tag string, e.g. "turret medium" with skip "medium"
        ' becomes "turret ".
        If skip Is Nothing = False Then connectionTags = Replace(connectionTags, skip, "")

        Dim militarys As Collection = module_military.GetCompatibleMilitary(connectionTags, shipMakerRace, mShip.Item("class"))

        If militarys Is Nothing OrElse militarys.Count = 0 Then Return Nothing

        'Go through all militarys to find the best one.
        For Each military As xml_node In militarys

            If military.Item(damageParam) > dps Then
                dps = military.Item(damageParam)
                newMilitarys = military
            End If

        Next

        Return newMilitarys

    End Function

    ''' <summary>
    ''' Builds a bare placeholder macro node whose class and name are both itemClass and whose
    ''' identification name is a fixed id.
    ''' </summary>
    Private Function GetEmptyItem(ByVal itemClass As String) As xml_node

        Dim out As xml_node = New xml_node("macro")
        out("class") = itemClass
        out("name") = itemClass
        out.Nodes.Add(New xml_node("properties"))
        out("properties").Nodes.Add(New xml_node("identification"))
        out("properties.identification.name") = "{1001,7906}"

        Return out

    End Function

    ''' <summary>
    ''' Looks the device up in the equipment tree by type and name. Any exception, including when
    ''' Equipment is Nothing, falls back to main.GetMacro.
    ''' </summary>
    Private Function GetShipShield(ByVal deviceType As String, ByVal deviceName As String) As xml_node

        Dim out As xml_node = Nothing

        Try
            out = module_complex.Equipment(deviceType).Nodes(deviceName)
        Catch ex As Exception
            out = main.GetMacro(deviceName)
        End Try

        Return out

    End Function

    ''' <summary>
    ''' Hands each top-level equipment node to the recursive walk below.
    ''' </summary>
    Private Sub ApplyShipStatistics()

        If mShip Is Nothing Or mShipEquipment Is Nothing Then Return

        For Each deviceNode As xml_node In mShipEquipment.Nodes
            ApplyShipStatisticsFromSubNode(deviceNode)
        Next

    End Sub

    ''' <summary>
    ''' Depth-first walk: a node writes its own statistics before its children, so a child that
    ''' names the same statistic overwrites the parent's value.
    ''' </summary>
    Private Sub ApplyShipStatisticsFromSubNode(node As xml_node)

        ' Returns before the recursion, so the whole engines_shields subtree adds nothing.
        If node.Name = "engines_shields" Then Return

        If Not node.Item("statistics_values") Is Nothing Then

            ' statistics_values is a space-separated list, and each listed statistic is set, not
            ' added. For example, "hull hull_max" with value "500" sets both to 500.
            For Each valueItem As String In CType(node.Item("statistics_values").Split(" "), String())
                mShip.Item("statistics." & valueItem) = CDbl(node.Item("value"))
            Next

        End If

        If Not node.Item("statistics_counts") Is Nothing Then

            For Each valueItem As String In CType(node.Item("statistics_counts").Split(" "), String())
                ' Same as above, but it uses the node's count instead of its value.
                mShip.Item("statistics." & valueItem) = CDbl(node.Item("count"))
            Next

        End If

        If node.Nodes.Count > 0 Then

            For Each subNode As xml_node In node.Nodes
                ApplyShipStatisticsFromSubNode(subNode)
            Next

        End If

    End Sub

    Private Sub SetShipModifications()

        ' Must run before GetModificationValue or GetModificationColor, or they return their
        ' defaults.
        mShipModifications = module_ship.GetShipModification(mShip)

    End Sub
    ''' <summary>
    ''' Returns the stored "value" for id, or 1 when no modifications are loaded or id is absent.
    ''' </summary>
    Private Function GetModificationValue(id As String) As Single

        If Not mShipModifications Is Nothing AndAlso mShipModifications.Contains(id) Then

            Return DirectCast(mShipModifications.Item(id), xml_node)("value")

        Else

            Return 1

        End If

    End Function

    ''' <summary>
    ''' Returns the stored "valueColor" for id, or Color.Black when no modifications are loaded or
    ''' id is absent.
    ''' </summary>
    Private Function GetModificationColor(id As String) As Color

        If Not mShipModifications Is Nothing AndAlso mShipModifications.Contains(id) Then

            Return DirectCast(mShipModifications.Item(id), xml_node)("valueColor")

        Else

            Return Color.Black

        End If

    End Function

End Class
