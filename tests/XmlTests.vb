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

    <Fact>
    Public Sub RepeatedChildrenAndListenersLeaveSettingAndCopying()
        Dim station As New xml_node("station")
        station.Nodes.Add(New xml_node("module"))
        station.Nodes.Add(New xml_node("module"))
        ' A dotted path through several children of one name writes nothing, as it reads Nothing.
        station("module.hull") = 1
        Assert.Null(station("module.hull"))
        ' A node that a window's control listens to copies without its listeners.
        Dim listener As New Panel
        AddHandler station.Updated, AddressOf listener.Refresh
        Assert.Equal(2, station.Copy().Nodes.Count)
    End Sub

    <Fact>
    Public Sub ParsesEntriesWithCollectorsAndSkippedNodes()
        Dim xml As String = "<wares><defaults><ware id=""d""/></defaults><ware id=""a"" price=""12""><production method=""x""/>" &
                            "<production method=""y""/><icon/><owner faction=""f1""/><owner faction=""f2""/></ware><ware id=""b""/></wares>"
        ' "defaults" is skipped where it stands outside the entries, ".icon" as a child of an entry.
        Dim rules As New xml_rules("ware") With {.Collector = {""}, .SkipNodes = {"defaults", ".icon"}}
        Dim wares As Collection = parse_xml_data(xml, rules)
        Assert.Equal(2, wares.Count)
        Dim a As xml_node = wares("a")
        Assert.Equal(12L, a("price"))
        ' Collected children stay apart; a path through several of them resolves to Nothing.
        Assert.Equal(2, CType(a("production"), Collection).Count)
        Assert.Null(a("production.method"))
        Assert.Null(a("icon"))
        Assert.False(wares.Contains("d"))

        a.RemoveSubNodes("production", "owner")
        Assert.Equal(0, a.Nodes.Count)
        a.RemoveAttributes("id", "price")
        Assert.Equal(0, a.Attributes.Count)
    End Sub

End Class
