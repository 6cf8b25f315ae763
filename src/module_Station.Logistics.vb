' Builds a layered logistics tree for a station from its connection list and its balance
' calculator. GetStationLogistics counts build modules per macro and records, for each calculated
' ware, which production methods and factory macros make it. It also collects workforce races. It
' then sorts the calculator wares into numbered levels: demanded wares, then produced wares, each
' with its primary inputs one level deeper. SetWareLogisticsLevel takes a ware out of every
' lower-numbered level when it places it. FinalizeLogistics then pushes raw wares to the bottom,
' lifts workforce inputs to level 1 and puts a level_0 with build modules and a workforce entry in
' front.
Imports System.Data.SqlClient
Imports System.Math
Imports System.Runtime.InteropServices.Marshal
Imports System.Windows

Partial Module module_Station

#Region "Subcalls"

    ''' <summary>
    ''' Returns Nothing when there is no station, no connections node or no calculator.balance node;
    ''' otherwise returns the logistics node built below.
    ''' </summary>
    Function GetStationLogistics(station As xml_node) As xml_node
        If station Is Nothing Then Return Nothing
        If station("connections") Is Nothing Then Return Nothing 'no bp found

        Dim logistics As xml_node = Nothing

        Dim stopWatch As New Stopwatch
        stopWatch.Start()

        Dim calculator As xml_node
        If station("calculator.balance") IsNot Nothing Then  'gibts ned im fertigen spiel
            calculator = station("calculator.balance").Copy


            ' demand, supply and produce are keyed by ware id; byMacro is keyed by the module
            ' macro string.
            Dim demand As New Collection
            Dim supply As New Collection
            Dim produce As New Collection
            Dim byMacro As New Collection

            ' Both are space-separated lists, and membership is tested with String.Contains, so a
            ' name that is a substring of one already listed is not added again.
            Dim tWorkforceWares As String = ""
            Dim tWorkforceRaces As String = ""


            'Mengen zählen und setzen
            For Each factory As xml_node In station("connections").Nodes
                ' Connections of any other class are ignored.
                Select Case factory("class")
                    Case "buildmodule"
                        Dim macro As String = CStr(factory("macro"))
                        ' Example: three connections with the same buildmodule macro give one node
                        ' with amount 3.
                        If byMacro.Contains(macro) = False Then
                            Dim nFac As New xml_node("buildmodule")
                            nFac("id") = "buildmodule"
                            nFac("macro") = macro
                            nFac("name") = factory("name")
                            nFac("amount") = 1
                            byMacro.Add(nFac, macro)
                        Else
                            Dim nFac As xml_node = byMacro(macro)
                            nFac("amount") += 1
                        End If

                    Case "production"
                        Dim macro As String = factory("macro")
                        Dim mc As xml_node = GetMacro(macro)
                        If mc("properties.production") Is Nothing = False Then
                            Dim production As xml_node = mc("properties.production")
                            ' When production has a non-empty queue child, its entries are read
                            ' instead of the production node's own children.
                            If production("queue").Nodes.Count > 0 Then
                                production = production("queue")
                            End If
                            For Each pNode As xml_node In production.Nodes
                                Dim ware As String = pNode("ware")
                                Dim method As String = pNode("method")
                                If method Is Nothing Then method = "default"
                                ' Wares missing from the calculator are skipped, so only balanced
                                ' wares get method and factory data.
                                If calculator.Nodes.Contains(ware) Then
                                    Dim w As xml_node = calculator.Nodes(ware)

                                    'Methods
                                    Dim methods As String = w("methods")
                                    ' Example: methods "default" plus a new method "alt" gives
                                    ' "default alt"; the substring test also skips a method whose
                                    ' name is part of one already listed.
                                    If methods Is Nothing OrElse methods.Contains(method) = False Then
                                        methods &= " " & method
                                        w("methods") = methods.Trim
                                    End If

                                    'Factory
                                    Dim fac As xml_node
                                    Dim facPath As String = "factories." & method & "." & macro

                                    ' Builds the factories > method > macro path one step at a
                                    ' time, creating each missing node. Example: two modules of
                                    ' one macro making the same ware by the default method end
                                    ' with factories.default.<macro>.amount = 2.
                                    If w(facPath) Is Nothing Then

                                        If w("factories") Is Nothing Then
                                            w.Nodes.Add(New xml_node("factories"), "factories")
                                        End If

                                        If w("factories." & method) Is Nothing Then
                                            w("factories").Nodes.Add(New xml_node(method), method)
                                        End If

                                        If w(facPath) Is Nothing Then
                                            w("factories." & method).Nodes.Add(New xml_node(macro), macro)

                                        End If

                                        fac = w(facPath)
                                        fac("macro") = macro
                                        fac("name") = mc("properties.identification.name")

                                        fac("amount") = 1
                                    Else
                                        fac = w(facPath)
                                        fac("amount") += 1
                                    End If

                                End If
                            Next
                        End If

                    Case "habitation"
                        Dim macro As xml_node = GetMacro(factory("macro"))
                        Dim race As String = macro("properties.workforce.race")
                        ' The race is listed as read, before any fallback.
                        If tWorkforceRaces.Contains(race) = False Then tWorkforceRaces = (tWorkforceRaces & " " & race).Trim
                        ' For the wares list, a race with no entry under workunit_busy is replaced
                        ' by "default".
                        If Wares("workunit_busy").Nodes.Contains(race) = False Then
                            race = "default"
                        End If
                        If tWorkforceWares.Contains(race) = False Then tWorkforceWares = (tWorkforceWares & " " & race).Trim


                End Select
            Next

            ' A ware with debit 0 goes to supply, including one whose credit is also 0; otherwise
            ' credit 0 means demand; anything with both goes to produce.
            For Each node As xml_node In calculator.Nodes
                Dim debit As Integer = node("debit")
                Dim credit As Integer = node("credit")

                If debit = 0 Then
                    supply.Add(node, node("id"))
                ElseIf credit = 0 Then
                    demand.Add(node, node("id"))
                Else
                    produce.Add(node, node("id"))
                End If
            Next


            logistics = New xml_node("logistics")

            ' Demand fills level 1 and produce level 2. Continue For skips index += 1, so with no
            ' demanded wares the produced wares land at level 1 instead.
            Dim index As Integer = 1
            For Each list In {demand, produce}
                If list.Count = 0 Then Continue For

                For Each node As xml_node In list
                    Dim otherId As String = node("id")

                    'Obiges
                    Dim nNode As xml_node = SetWareLogisticsLevel(node, index, logistics)

                    'Wenn Production: next Level
                    Dim ware As xml_node = Wares(otherId)
                    ' For each recorded method, the method node is read from the ware's Wares
                    ' definition. Its primary inputs that are also in the calculator go one level
                    ' deeper than the ware itself.
                    If node("methods") Is Nothing = False Then
                        For Each method As String In node("methods").Split(" ")
                            Dim meth As xml_node = Nothing

                            ' Falls back to the default method only when the named method is
                            ' missing and a default exists.
                            If ware.Nodes.Contains(method) = False AndAlso ware.Nodes.Contains("default") Then
                                meth = ware.Nodes("default")
                            Else
                                meth = ware.Nodes(method)
                            End If

                            Dim primary As xml_node = meth("primary")

                            If primary Is Nothing = False Then
                                For Each mNode As xml_node In primary.Nodes
                                    Dim prodId As String = CStr(mNode("ware"))
                                    If calculator.Nodes.Contains(prodId) Then
                                        Dim pNode As xml_node = calculator.Nodes(prodId)

                                        ' Because lower levels are stripped, an input that was
                                        ' placed at level 1 as demand moves down to level 2 here.
                                        SetWareLogisticsLevel(pNode, index + 1, logistics)
                                    End If
                                Next
                            End If
                        Next
                    End If
                Next
                index += 1
            Next

            ' Turns the race list into the primary input ware ids of workunit_busy for those
            ' races, deduplicated with the same substring test. FinalizeLogistics therefore
            ' receives ware ids, while the races are passed separately.
            If tWorkforceWares.Length > 0 Then

                Dim tbusy As xml_node = Wares("workunit_busy")
                Dim toUseNodes As String() = tWorkforceWares.Split(" "c)

                Dim formattedWorkforceWares As String = ""
                For Each tbusyInput As String In toUseNodes
                    If tbusy.Nodes.Contains(tbusyInput) Then

                        Dim tware As xml_node = tbusy.Nodes(tbusyInput)
                        If tware("primary") Is Nothing = False Then

                            For Each ws As xml_node In tware("primary").Nodes
                                If formattedWorkforceWares.Contains(CStr(ws("ware"))) = False Then
                                    formattedWorkforceWares = (formattedWorkforceWares & " " & ws("ware")).Trim
                                End If

                            Next
                        End If
                    End If
                Next

                tWorkforceWares = formattedWorkforceWares
            End If
            ' Runs only in the calculator branch; without it logistics stays Nothing.
            FinalizeLogistics(logistics, station, tWorkforceWares, tWorkforceRaces, byMacro)
        End If

        stopWatch.Stop()

        Return logistics

    End Function

    ''' <summary>
    ''' Places a ware in level levelId and returns that level node; a ware already there is not
    ''' added twice.
    ''' </summary>
    Private Function SetWareLogisticsLevel(ware As xml_node, levelId As Integer, ByRef logistics As xml_node) As xml_node
        If ware Is Nothing Or logistics Is Nothing Then Return Nothing
        Dim nNode As xml_node
        If levelId > 1 Then
            ' Lower levels are reached by position i1, which relies on the levels having been
            ' added in order 1, 2, 3… before level_0 is put in front. Higher levels are left
            ' untouched, so moving a ware upward needs an explicit removal first.
            For i1 As Integer = 1 To levelId - 1
                nNode = logistics.Nodes(i1)
                If nNode.Nodes.Contains(ware("id")) Then
                    nNode.Nodes.Remove(ware("id"))
                End If
            Next
        End If

        ' Levels are keyed by the plain number string and named "level_N", with id N; a missing
        ' level is created on first use.
        If logistics.Nodes.Contains(levelId.ToString) = False Then
            nNode = New xml_node("level_" & levelId)
            nNode("id") = levelId
            nNode.Nodes.Add(ware, ware("id"))

            logistics.Nodes.Add(nNode, levelId.ToString)
        Else
            nNode = logistics.Nodes(levelId.ToString)
            If nNode.Nodes.Contains(ware("id")) = False Then
                nNode.Nodes.Add(ware, ware("id"))
            End If
        End If

        Return nNode
    End Function

    ''' <summary>
    ''' Rearranges the levels built by GetStationLogistics and adds the level_0 entry.
    ''' </summary>
    Private Sub FinalizeLogistics(ByRef logistics As xml_node, station As xml_node, workforceWares As String, workforceRaces As String, buildmodules As Collection)
        If logistics Is Nothing Or station Is Nothing Then Exit Sub


        ' imax is fixed before the loop, and reordering happens only with at least two levels.
        Dim imax As Integer = logistics.Nodes.Count
        If imax > 1 Then


            For i As Integer = 1 To imax
                Dim level As xml_node = logistics.Nodes(i.ToString)

                For Each ware As xml_node In level.Nodes
                    Dim debit As Integer = ware("debit")
                    Dim id As String = ware("id")
                    ' Example with imax = 3: a debit-0 ware in level 1 moves to level 3, and one
                    ' already in level 3 moves to a new level 4. energycells is always treated
                    ' this way.
                    If (debit = 0 Or id = "energycells") Then
                        If i = imax Then
                            SetWareLogisticsLevel(ware, imax + 1, logistics)
                        Else
                            SetWareLogisticsLevel(ware, imax, logistics)
                        End If

                    Else
                        'ware is workforce
                        If workforceWares.Contains(CStr(ware("id"))) Then
                            level.Nodes.Remove(ware("id"))
                            SetWareLogisticsLevel(ware, 1, logistics)
                        Else
                            ' Re-placing a ware at its own level clears any copy of it left in
                            ' lower levels.
                            SetWareLogisticsLevel(ware, i, logistics)
                        End If

                    End If

                Next
            Next

        End If


        ' level_0 is created only when there are workforce wares or build modules. It is inserted
        ' before the first entry so it leads the tree, and it is keyed "level_0", not "0".
        If workforceWares.Length > 0 Or buildmodules.Count > 0 Then
            Dim init As New xml_node("level_0")
            init("id") = 0
            If logistics.Nodes.Count > 0 Then
                logistics.Nodes.Add(init, "level_0", 1)
            Else
                logistics.Nodes.Add(init, "level_0")
            End If

            If buildmodules.Count > 0 Then
                ' The byMacro collection becomes level_0's children, so each build module node
                ' sits directly under it.
                init.Nodes = buildmodules
            End If

            If workforceWares.Length > 0 Then
                ' The workforce entry carries the race list in methods and is put ahead of any
                ' build modules in level_0.
                Dim workforce As New xml_node("workforce")
                workforce("id") = "workforce"
                workforce("name") = "{1001,9415}"
                workforce("methods") = workforceRaces
                If init.Nodes.Count > 0 Then
                    init.Nodes.Add(workforce, "workforce", 1)
                Else
                    init.Nodes.Add(workforce, "workforce")
                End If
            End If

        End If


    End Sub

#End Region

    ''' <summary>
    ''' Values are set explicitly, so each member keeps its number whatever the member order.
    ''' </summary>
    Private Enum MilitaryExclamationTypes As Integer
        Destroyed = 1
        NoAmmunition = 2
        Wrecked = 3
    End Enum

    ''' <summary>
    ''' Explicit values starting at 0 keep each parameter's number fixed.
    ''' </summary>
    Public Enum exclamationParameter As Integer
        Manager = 0
        ShipTrader = 1
        Workforces = 2
        ProdChoosingItem = 3
        ProdWaitingForResources = 4
        Subordinated = 5
        Loadout = 6
    End Enum

End Module
