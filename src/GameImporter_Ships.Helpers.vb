Imports System.Xml

Partial Class GameImporter_Ships

#Region "Helpers"

    ''' <summary>
    ''' The first node of the given class on the way up from node through its "parent" nodes, node
    ''' itself included; Nothing when the chain ends (a parent that is a key, not a node) first.
    ''' </summary>
    Private Function Helper_Get_Parent(ByVal node As xml_node, ByVal nodeClass As String) As xml_node
        Do While node IsNot Nothing
            If node("class") = nodeClass Then Return node
            If Not TypeOf node("parent") Is xml_node Then Return Nothing
            node = node("parent")
        Loop
        Return Nothing
    End Function

    ''' <summary>
    ''' As for ships: only a source of class "job" with a job is kept, as a "source" node with the
    ''' job and the sector id.
    ''' </summary>
    Private Function Helper_Read_Source(reader As XmlTextReader, parent As xml_node, log As Boolean) As main.OperationStatus
        Try
            With reader
                Dim job As String = .GetAttribute("job")
                Dim class1 As String = .GetAttribute("class")
                Dim sector As String = .GetAttribute("sector")
                ' Only job-class sources with a job attribute are kept.
                If Not class1 = "job" OrElse job Is Nothing Then Return main.OperationStatus.Successfully

                Dim n As New xml_node("source")
                n("job") = job
                If Not sector Is Nothing Then n("sector") = Helper_Get_ID(sector)
                parent.Nodes.add(n)
            End With
        Catch ex As Exception
            Return main.OperationStatus.HasError
        End Try
        Return main.OperationStatus.Successfully
    End Function

    ''' <summary>
    ''' The hull value becomes the parent's "hull"; an element without value changes nothing.
    ''' </summary>
    Private Function Helper_Read_Hull(reader As XmlTextReader, parent As xml_node) As main.OperationStatus
        Try
            Dim value As String = reader.GetAttribute("value")
            If value Is Nothing Then Return main.OperationStatus.Successfully
            ' Val reads the leading number of the text. "1500" gives 1500,
            ' "12abc" gives 12, and non-numeric text gives 0.
            parent("hull") = Val(value)
        Catch ex As Exception
            Return main.OperationStatus.HasError
        End Try
        Return main.OperationStatus.Successfully
    End Function

    ''' <summary>
    ''' Replaces the parent's offset with the save's: "offset.position" with x, y, z (0 when
    ''' missing) and the yaw of the rotation. The reader ends on the closing offset tag.
    ''' </summary>
    Private Function Helper_Read_Offset(reader As XmlTextReader, parent As xml_node) As main.OperationStatus
        Try
            Dim position As New xml_node("position")
            position("x") = 0
            position("y") = 0
            position("z") = 0
            With reader
                If Not .IsEmptyElement Then
                    Dim depth As Integer = .Depth
                    .Read()
                    Do Until .Depth = depth
                        If .NodeType = XmlNodeType.Element Then
                            Select Case .Name
                                Case "position"
                                    position("x") = Val(.GetAttribute("x"))
                                    position("y") = Val(.GetAttribute("y"))
                                    position("z") = Val(.GetAttribute("z"))
                                Case "rotation"
                                    position("yaw") = Val(.GetAttribute("yaw"))
                            End Select
                        End If
                        .Read()
                    Loop
                End If
            End With
            If parent("offset") IsNot Nothing Then parent.RemoveSubNodes("offset")
            Dim offset As New xml_node("offset")
            offset.Nodes.Add(position)
            parent.Nodes.Add(offset)
        Catch ex As Exception
            Return main.OperationStatus.HasError
        End Try
        Return main.OperationStatus.Successfully
    End Function

    ''' <summary>
    ''' For stations: a "trade" node with the traded wares ("wares", and "wares" of its "buy" and
    ''' "sell" children, each a list of ware ids), and the offers of its "production" element
    ''' (Helper_Read_Trade_Offers). Other classes keep nothing. The reader ends on the closing tag.
    ''' </summary>
    Private Function Helper_Read_Trade(reader As XmlTextReader, parent As xml_node) As main.OperationStatus
        Try
            Dim isStation As Boolean = parent("class") = "station"
            Dim trade As New xml_node("trade")
            With reader
                If .GetAttribute("wares") IsNot Nothing Then trade("wares") = .GetAttribute("wares")
                If Not .IsEmptyElement Then
                    Dim depth As Integer = .Depth
                    .Read()
                    Do Until .Depth = depth
                        If .NodeType = XmlNodeType.Element And isStation Then
                            Select Case .Name
                                Case "buy", "sell"
                                    Dim node As New xml_node(.Name)
                                    node("wares") = .GetAttribute("wares")
                                    trade.Nodes.Add(node)
                                Case "production"
                                    Dim status As main.OperationStatus = Helper_Read_Trade_Offers(reader, parent)
                                    If status = main.OperationStatus.HasError Then Return status
                            End Select
                        End If
                        .Read()
                    Loop
                End If
            End With
            If isStation Then
                If parent("trade") IsNot Nothing Then parent.RemoveSubNodes("trade")
                parent.Nodes.Add(trade)
            End If
        Catch ex As Exception
            Return main.OperationStatus.HasError
        End Try
        Return main.OperationStatus.Successfully
    End Function

    ''' <summary>
    ''' For sectors: a "resourceareas" node with an "area" per area (x, z, yieldid, yield) and in it
    ''' a "resource" per resource (id of its ware, yield). The reader ends on the closing tag.
    ''' </summary>
    Private Function Helper_Read_Resourceareas(reader As XmlTextReader, parent As xml_node) As main.OperationStatus
        Try
            Dim areas As New xml_node("resourceareas")
            Dim area As xml_node = Nothing
            With reader
                If Not .IsEmptyElement Then
                    Dim depth As Integer = .Depth
                    .Read()
                    Do Until .Depth = depth
                        If .NodeType = XmlNodeType.Element Then
                            Select Case .Name
                                Case "area"
                                    area = New xml_node("area")
                                    area("x") = Val(.GetAttribute("x"))
                                    area("z") = Val(.GetAttribute("z"))
                                    If .GetAttribute("yieldid") IsNot Nothing Then area("yieldid") = .GetAttribute("yieldid")
                                    If .GetAttribute("yield") IsNot Nothing Then area("yield") = .GetAttribute("yield")
                                    areas.Nodes.Add(area)
                                Case "resource"
                                    If area IsNot Nothing Then
                                        Dim resource As New xml_node("resource")
                                        resource("id") = .GetAttribute("ware")
                                        resource("yield") = .GetAttribute("yield")
                                        area.Nodes.Add(resource)
                                    End If
                            End Select
                        End If
                        .Read()
                    Loop
                End If
            End With
            If parent("class") = "sector" Then
                If parent("resourceareas") IsNot Nothing Then parent.RemoveSubNodes("resourceareas")
                parent.Nodes.Add(areas)
            End If
        Catch ex As Exception
            Return main.OperationStatus.HasError
        End Try
        Return main.OperationStatus.Successfully
    End Function

    ''' <summary>
    ''' For production and processing modules: the state of the production ("producing",
    ''' "waitingforresources", "choosingitem"...) becomes the module's "state". The reader ends on
    ''' the closing tag.
    ''' </summary>
    Private Function Helper_Read_Production(reader As XmlTextReader, parent As xml_node) As main.OperationStatus
        Try
            With reader
                If (parent("class") = "production" Or parent("class") = "processingmodule") AndAlso .GetAttribute("state") IsNot Nothing Then
                    parent("state") = .GetAttribute("state")
                End If
                If Not .IsEmptyElement Then
                    Dim depth As Integer = .Depth
                    .Read()
                    Do Until .Depth = depth
                        .Read()
                    Loop
                End If
            End With
        Catch ex As Exception
            Return main.OperationStatus.HasError
        End Try
        Return main.OperationStatus.Successfully
    End Function

    ''' <summary>
    ''' For stations: a "buildtasks" node with a child per list of tasks (named as its element) and
    ''' in it a "build" per task: its id, and the id of the ship it builds ("component") or the
    ''' macro and owner of a ship still to build. The reader ends on the closing tag.
    ''' </summary>
    Private Function Helper_Read_Buildtasks(reader As XmlTextReader, parent As xml_node) As main.OperationStatus
        Try
            Dim buildtasks As New xml_node("buildtasks")
            Dim list As xml_node = Nothing
            With reader
                If Not .IsEmptyElement Then
                    Dim depth As Integer = .Depth
                    .Read()
                    Do Until .Depth = depth
                        If .NodeType = XmlNodeType.Element Then
                            If .Depth = depth + 1 Then
                                list = New xml_node(.Name)
                                buildtasks.Nodes.Add(list)
                            ElseIf .Name = "build" And .Depth = depth + 2 Then
                                Dim task As New xml_node("build")
                                If .GetAttribute("id") IsNot Nothing Then task("id") = main.Helper_Get_ID(.GetAttribute("id"))
                                If .GetAttribute("component") IsNot Nothing Then task("component") = main.Helper_Get_ID(.GetAttribute("component"))
                                If .GetAttribute("macro") IsNot Nothing Then task("macro") = .GetAttribute("macro")
                                If .GetAttribute("owner") IsNot Nothing Then task("owner") = .GetAttribute("owner").ToLower
                                list.Nodes.Add(task)
                            End If
                        End If
                        .Read()
                    Loop
                End If
            End With
            If parent("class") = "station" And buildtasks.Nodes.Count > 0 Then parent.Nodes.Add(buildtasks)
        Catch ex As Exception
            Return main.OperationStatus.HasError
        End Try
        Return main.OperationStatus.Successfully
    End Function

    ''' <summary>
    ''' Reads the build storage like any component: its account, its offset and, in its
    ''' connections, its storage with the wares. The reader ends on its closing component tag.
    ''' </summary>
    Private Function Helper_Read_Buildstorage(reader As XmlTextReader, buildstorage As xml_node) As main.OperationStatus
        If reader.IsEmptyElement Then Return main.OperationStatus.Successfully
        Return Read_Class(reader, buildstorage, False, buildstorage)
    End Function

    ''' <summary>
    ''' The ship's "people": a "person" node per person with its "role" and, for a group of people,
    ''' its "amount". The reader ends on the closing tag.
    ''' </summary>
    Private Function Helper_Read_People(reader As XmlTextReader, ship As xml_node) As main.OperationStatus
        Try
            Dim people As New xml_node("people")
            With reader
                If Not .IsEmptyElement Then
                    Dim depth As Integer = .Depth
                    .Read()
                    Do Until .Depth = depth
                        If .NodeType = XmlNodeType.Element AndAlso .Name = "person" Then
                            Dim person As New xml_node("person")
                            If .GetAttribute("role") IsNot Nothing Then person("role") = .GetAttribute("role")
                            If .GetAttribute("amount") IsNot Nothing Then person("amount") = Val(.GetAttribute("amount"))
                            people.Nodes.Add(person)
                        End If
                        .Read()
                    Loop
                End If
            End With
            If people.Nodes.Count > 0 Then ship.Nodes.Add(people)
        Catch ex As Exception
            Return main.OperationStatus.HasError
        End Try
        Return main.OperationStatus.Successfully
    End Function

    ''' <summary>
    ''' The ship's "orders": an "order" node per order with its "order" id and, when given, its
    ''' "name", "default" (1 for the default order) and "state". The reader ends on the closing tag.
    ''' </summary>
    Private Function Helper_Read_Ship_Orders(reader As XmlTextReader, ship As xml_node) As main.OperationStatus
        Try
            Dim orders As New xml_node("orders")
            With reader
                If Not .IsEmptyElement Then
                    Dim depth As Integer = .Depth
                    .Read()
                    Do Until .Depth = depth
                        If .NodeType = XmlNodeType.Element AndAlso .Name = "order" Then
                            Dim order As New xml_node("order")
                            order("order") = .GetAttribute("order")
                            For Each name As String In {"name", "default", "state"}
                                If .GetAttribute(name) IsNot Nothing Then order(name) = .GetAttribute(name)
                            Next
                            orders.Nodes.Add(order)
                        End If
                        .Read()
                    Loop
                End If
            End With
            If orders.Nodes.Count > 0 Then ship.Nodes.Add(orders)
        Catch ex As Exception
            Return main.OperationStatus.HasError
        End Try
        Return main.OperationStatus.Successfully
    End Function

    ''' <summary>
    ''' The ship's "shields": a "shield" node per shield group with its "group" and its
    ''' "modification" (the mod's ware and effects, all attributes). The reader ends on the closing
    ''' tag.
    ''' </summary>
    Private Function Helper_Read_Ship_Shields(reader As XmlTextReader, ship As xml_node) As main.OperationStatus
        Try
            Dim shields As New xml_node("shields")
            Dim shield As xml_node = Nothing
            With reader
                If Not .IsEmptyElement Then
                    Dim depth As Integer = .Depth
                    .Read()
                    Do Until .Depth = depth
                        If .NodeType = XmlNodeType.Element Then
                            Select Case .Name
                                Case "shield"
                                    shield = New xml_node("shield")
                                    If .GetAttribute("group") IsNot Nothing Then shield("group") = .GetAttribute("group")
                                    shields.Nodes.Add(shield)
                                Case "modification"
                                    If shield IsNot Nothing Then
                                        Dim modification As New xml_node("modification")
                                        While .MoveToNextAttribute()
                                            modification(.Name) = .Value
                                        End While
                                        .MoveToElement()
                                        shield.Nodes.Add(modification)
                                    End If
                            End Select
                        End If
                        .Read()
                    Loop
                End If
            End With
            If shields.Nodes.Count > 0 Then ship.Nodes.Add(shields)
        Catch ex As Exception
            Return main.OperationStatus.HasError
        End Try
        Return main.OperationStatus.Successfully
    End Function

    ''' <summary>
    ''' The ship's "modification": a node per modified part, named as its element (ship, engine,
    ''' weapon...), with the mod's ware and effects (all attributes). The reader ends on the closing
    ''' tag.
    ''' </summary>
    Private Function Helper_Read_Ship_Modifications(reader As XmlTextReader, ship As xml_node) As main.OperationStatus
        Try
            Dim modifications As New xml_node("modification")
            With reader
                If Not .IsEmptyElement Then
                    Dim depth As Integer = .Depth
                    .Read()
                    Do Until .Depth = depth
                        If .NodeType = XmlNodeType.Element AndAlso .Depth = depth + 1 Then
                            Dim part As New xml_node(.Name)
                            While .MoveToNextAttribute()
                                part(.Name) = .Value
                            End While
                            .MoveToElement()
                            modifications.Nodes.Add(part)
                        End If
                        .Read()
                    Loop
                End If
            End With
            If modifications.Nodes.Count > 0 Then ship.Nodes.Add(modifications)
        Catch ex As Exception
            Return main.OperationStatus.HasError
        End Try
        Return main.OperationStatus.Successfully
    End Function

#End Region

End Class
