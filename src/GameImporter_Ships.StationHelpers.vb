Imports System.Xml

Partial Class GameImporter_Ships

    ''' <summary>
    ''' Moves the reader through a control element and keeps crew posts in a "control" child of
    ''' parent, each keyed by its post id. Any reader exception returns HasError, and posts already
    ''' added stay in the tree.
    ''' </summary>
    Private Function Helper_Read_Control(reader As XmlTextReader, parent As xml_node) As main.OperationStatus

        Dim id As String
        Dim component As String
        Dim has_ctrl As Boolean = False

        Select Case (parent.item("class"))
            Case "station", "spacesuit"
                has_ctrl = True
            Case Else
                If parent.item("class").Contains("ship_") Then
                    has_ctrl = True
                End If
        End Select

        Try
            With reader
                If has_ctrl Then
                    ' Steps off the control start tag onto its first child, so the loop begins with
                    ' the posts themselves.
                    .Read()
                    Do

                        If .IsStartElement() Then
                            Select Case .Name
                                Case "post"
                                    id = (.GetAttribute("id"))
                                    component = .GetAttribute("component")

                                    ' GetAttribute returns Nothing for an absent attribute. A post
                                    ' missing either id or component is dropped before the control
                                    ' container is created.
                                    If (id Is Nothing) Or (component Is Nothing) Then
                                        GoTo SkipCtrlPost
                                    End If

                                    ' The container is created lazily, so a control element with
                                    ' no valid post adds nothing to parent.
                                    If parent.item("control") Is Nothing Then parent.Nodes.Add(New xml_node("control"))

                                    Dim node As New xml_node("post")
                                    node.Item("id") = id
                                    node.Item("component") = main.Helper_Get_ID(component)

                                    Select Case (id)
                                        ' Only these crew roles are stored. A post with any other
                                        ' id is built but never attached.
                                        Case "manager", "engineer", "defence", "shiptrader", "tradeagent", "shadyguy", "tradecomputer", "aipilot", "playerpilot"
                                            parent.item("control").Nodes.Add(node, id)
                                    End Select

SkipCtrlPost:
                                    If Not .IsEmptyElement Then .Skip() : Continue Do
                            End Select
                        End If

                        ' The loop stops only on the closing control tag, so nested elements with
                        ' other names never end it early.
                        .Read()
                    Loop While Not (.Name = "control" And Not .IsStartElement())
                Else
                    ' Non-crewed classes have the control subtree passed over up to its end tag,
                    ' as the crewed loop above ends. An empty element is left where it is, and
                    ' the caller's next read moves past it.
                    If Not .IsEmptyElement Then
                        Do
                            .Read()
                        Loop Until .Name = "control" And Not .IsStartElement()
                    End If
                End If
            End With
        Catch ex As Exception
            Return main.OperationStatus.HasError
        End Try

        Return main.OperationStatus.Successfully
    End Function


    ''' <summary>
    ''' For stations, copies each construction entry into a "sequence" child of parent, keyed by the
    ''' entry id normalised through main.Helper_Get_ID. All other classes skip the element.
    ''' </summary>
    Private Function Helper_Read_Construction(reader As XmlTextReader, parent As xml_node) As main.OperationStatus

        Dim sequence As xml_node = Nothing

        Try
            With reader
                .Read()

                If parent.item("class") = "station" Then
                    Do

                        If .IsStartElement() Then
                            Select Case .Name
                                Case "sequence"
                                    If Not .IsEmptyElement Then
                                        .Read()
                                        Do
                                            If .IsStartElement Then
                                                Select Case .Name
                                                    Case "entry"
                                                        sequence = New xml_node("sequence")
                                                        sequence.Item("id") = main.Helper_Get_ID(.GetAttribute("id"))
                                                        ' Val takes the leading numeric part of the text, so
                                                        ' "3" gives 3 and a missing index gives 0.
                                                        sequence.Item("index") = Val(.GetAttribute("index"))
                                                        sequence.Item("macro") = (.GetAttribute("macro"))

                                                        ' The container is added only when the first entry
                                                        ' appears, so a station with an empty sequence gets
                                                        ' no "sequence" child.
                                                        If parent.item("sequence") Is Nothing Then parent.Nodes.Add((New xml_node("sequence")))
                                                        parent.item("sequence").Nodes.Add(sequence, sequence("id"))
                                                    Case Else

                                                End Select

                                                ' Non-empty entries and other children are skipped
                                                ' whole, so the inner loop only ever sees direct
                                                ' children of sequence.
                                                If Not .IsEmptyElement Then .Skip() : Continue Do
                                            End If

                                            .Read()
                                        Loop While Not (.Name = "sequence")

                                    End If
                                Case Else
                                    If Not .IsEmptyElement Then .Skip() : Continue Do
                            End Select
                        End If
                        .Read()
                    Loop While Not (.Name = "construction" And Not .IsStartElement())
                Else
                    If Not .IsEmptyElement Then .Skip()
                End If
            End With
        Catch ex As Exception
            Return main.OperationStatus.HasError
        End Try

        Return main.OperationStatus.Successfully
    End Function

    ''' <summary>
    ''' For stations, lists each workforce under "workforces", adds its amount to workexist and
    ''' records the bonus. Non-station classes skip the element.
    ''' </summary>
    Private Function Helper_Read_Workforces(reader As XmlTextReader, parent As xml_node) As main.OperationStatus

        Try
            With reader
                .Read()

                If parent.item("class") = "station" Then
                    Do

                        If .IsStartElement() Then
                            Select Case .Name
                                Case "workforce"
                                    Dim race As String = .GetAttribute("race")
                                    ' A missing or non-numeric amount becomes 0 through Val, and
                                    ' the entry is still recorded.
                                    Dim amount As Integer = Val(.GetAttribute("amount"))

                                    ' Adds to whatever workexist already holds, so entries of 100
                                    ' and 50 raise it by 150.
                                    parent.Item("workexist") += amount

                                    If parent.item("workforces") Is Nothing Then parent.Nodes.Add(New xml_node("workforces"))

                                    Dim node As New xml_node("workforce")
                                    node.Item("race") = race
                                    node.Item("amount") = amount

                                    parent.item("workforces").Nodes.Add(node)
                                Case "bonus"
                                    ' A value of "0.25" is stored as bonus 0.25. A zero or missing
                                    ' value sets workunused to 1 instead and leaves bonus
                                    ' unchanged.
                                    Dim bonus As Single = Val(.GetAttribute("value"))
                                    If bonus = 0 Then
                                        parent.item("workunused") = 1
                                    Else
                                        parent.Item("bonus") = bonus
                                    End If


                                Case Else
                                    If Not .IsEmptyElement Then .Skip() : Continue Do
                            End Select
                        End If
                        ' The loop ends whenever the reader's name is "workforces", which after
                        ' the children is the closing tag.
                        .Read()
                    Loop While Not (.Name = "workforces")
                Else
                    If Not .IsEmptyElement Then .Skip()
                End If
            End With
        Catch ex As Exception
            Return main.OperationStatus.HasError
        End Try

        Return main.OperationStatus.Successfully
    End Function


    ''' <summary>
    ''' Collects trade entries into offers.buy and offers.sell, keeping only trades where parent is
    ''' the buyer or seller with a non-zero quantity. Unlike the other helpers, it tests
    ''' IsEmptyElement before any Read, so the reader is expected to be on the element that holds
    ''' the trades.
    ''' </summary>
    Private Function Helper_Read_Trade_Offers(reader As XmlTextReader, parent As xml_node) As main.OperationStatus

        Try

            With reader
                If Not .IsEmptyElement Then
                    ' The offers container is created for any non-empty element, even if no trade
                    ' qualifies.
                    If parent.item("offers") Is Nothing Then parent.Nodes.Add(New xml_node("offers"))
                    .Read()
                    Do
                        If .IsStartElement() Then
                            Select Case .Name
                                Case "trade"

                                    Dim ware_id As String = .GetAttribute("ware")
                                    ' Sell offers use amount and buy offers use desired. Both are
                                    ' parsed with Val, so a missing attribute gives 0 and the
                                    ' offer is rejected later.
                                    Dim sell_amount As Int64 = Val(.GetAttribute("amount"))
                                    Dim buy_amount As Int64 = Val(.GetAttribute("desired"))
                                    Dim price As Single = Val(.GetAttribute("price"))
                                    Dim flags As String = .GetAttribute("flags")
                                    ' An empty flags attribute is treated as absent, so no flags
                                    ' key is written to the ware node.
                                    If flags = "" Then flags = Nothing

                                    ' The buyer attribute is tested first. A trade carrying both
                                    ' buyer and seller is only ever considered as a buy.
                                    If Not .GetAttribute("buyer") Is Nothing Then
                                        ' The buyer is normalised with main.Helper_Get_ID before
                                        ' it is compared with parent's id.
                                        If main.Helper_Get_ID(.GetAttribute("buyer")) = parent.item("id") And buy_amount <> 0 Then
                                            If parent.item("offers.buy") Is Nothing Then parent.item("offers").Nodes.Add(New xml_node("buy"))

                                            Dim node As New xml_node("ware")
                                            node.Item("id") = ware_id
                                            node.Item("amount") = buy_amount
                                            node.Item("price") = price


                                            If Not flags Is Nothing Then node.Item("flags") = flags
                                            ' Removing an existing ware key before adding means
                                            ' the later trade for the same ware replaces the
                                            ' earlier one in offers.buy.
                                            If parent.item("offers.buy").nodes.contains(ware_id) Then parent.item("offers.buy").nodes.remove(ware_id)
                                            parent.item("offers.buy").nodes.Add(node, ware_id)

                                        End If
                                    ElseIf Not .GetAttribute("seller") Is Nothing Then
                                        If main.Helper_Get_ID(.GetAttribute("seller")) = parent.item("id") And sell_amount <> 0 Then

                                            If parent.item("offers.sell") Is Nothing Then parent.item("offers").Nodes.Add(New xml_node("sell"))

                                            Dim node As New xml_node("ware")

                                            node.Item("id") = ware_id
                                            node.Item("amount") = sell_amount
                                            node.Item("price") = price


                                            If Not flags Is Nothing Then node.Item("flags") = flags
                                            ' The same last-wins replacement applies to sell
                                            ' offers keyed by ware id.
                                            If parent.item("offers.sell").nodes.contains(ware_id) Then parent.item("offers.sell").nodes.remove(ware_id)
                                            parent.item("offers.sell").nodes.Add(node, ware_id)
                                        End If

                                    End If
                                Case Else

                            End Select
                            ' Every non-empty start element, trades included, is skipped whole.
                            ' Continue Do then re-examines the node Skip landed on, without an
                            ' extra Read.
                            If Not .IsEmptyElement Then .Skip() : Continue Do
                        End If
                        ' Read is withheld on a production node, so the exit test below can see
                        ' the closing production tag instead of stepping past it.
                        If Not .Name = "production" Then .Read()
                    Loop Until (.Name = "production" And Not .IsStartElement())
                End If
            End With

        Catch ex As Exception
            Return main.OperationStatus.HasError
        End Try

        Return main.OperationStatus.Successfully
    End Function

End Class
