Public Class XmlTests

    <Fact>
    Public Sub ReadsAndWritesValuesByDottedPath()
        Dim root As New xml_node("ware")
        Dim price As New xml_node("price")
        root.Nodes.Add(price)
        price("min") = 10
        root("id") = " energycells "
        Assert.Equal("energycells", root("id"))
        Assert.Equal("10", root.Item("price.min").ToString)
        root.Item("price.max") = 20
        Assert.Equal("20", price("max").ToString)
        ' A dotted path through a missing subnode reads Nothing and writes nothing.
        root("missing.value") = 1
        Assert.Null(root("missing.value"))
    End Sub

End Class
