''' <summary>
''' Holds an entry node name and three string lists; the constructor sets only EntryNode, so the
''' lists stay Nothing until assigned.
''' </summary>
Public Class xml_rules
    Public EntryNode As String
    Public SkipNodes As IList(Of String)
    Public Collector As IList(Of String)
    Public Loadable As IList(Of String)

    Public Sub New(ByVal entryNode As String)
        Me.EntryNode = entryNode
    End Sub
End Class
