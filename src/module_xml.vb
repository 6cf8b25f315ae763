Imports System.Xml

Module module_xml

    ''' <summary>
    ''' Classifies the text of attribute values so GetValue can turn them into typed values;
    ''' StringValueType picks one of these members.
    ''' </summary>
    Enum ValueTypes
        StringValue
        IntegerValue
        DoubleValue
        BooleanValue
        ArrayValue
    End Enum

    ''' <summary>
    ''' Checks run in order: numeric, then boolean, then bracketed list, else plain text. So "12"
    ''' gives IntegerValue, and "1.5" gives DoubleValue only when the current culture's decimal
    ''' separator is "."; "[a,b]" gives ArrayValue.
    ''' </summary>
    Public Function StringValueType(value As String) As ValueTypes

        ' IsNumeric follows the current culture, and so does the separator test below, so the same
        ' text can be classed differently on machines with different regional settings.
        If IsNumeric(value) Then
            If value.Contains(Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator) = True Then
                Return ValueTypes.DoubleValue
            Else
                Return ValueTypes.IntegerValue
            End If
        End If

        If LCase(value) = "true" Or LCase(value) = "false" Then
            Return ValueTypes.BooleanValue
        End If

        ' The value must be at least three characters long, so "[a]" and "[a,b]" become arrays.
        If value.Length >= 3 Then
            If value(0) = "[" AndAlso value(value.Length - 1) = "]" Then
                Return ValueTypes.ArrayValue
            End If
        End If

        Return ValueTypes.StringValue

    End Function

    ''' <summary>
    ''' Drops the first and last characters (the brackets) and splits the rest on commas, trimming
    ''' each item. For example, "[a, b ,c]" gives {"a","b","c"}. The caller must pass text that
    ''' StringValueType classed as ArrayValue.
    ''' </summary>
    Public Function StringToArray(value As String) As String()

        Dim result() As String = Mid(value, 2, value.Length - 2).Split(",")

        For n = 0 To result.Length - 1
            result(n) = result(n).Trim
        Next

        Return result

    End Function

    ''' <summary>
    ''' Returns True when any space-separated word in tag equals any word in the node's "tags"
    ''' attribute. For example, tag "a b" against tags "b c" matches on "b".
    ''' </summary>
    Public Function NodeIncludeTag(node As xml_node, tag As String) As Boolean

        ' A node with no "tags" attribute matches only when no tag is asked for.
        If tag Is Nothing And node("tags") Is Nothing Then Return True
        If tag IsNot Nothing And node("tags") Is Nothing Then Return False

        Dim tlist() As String = Split(tag, " ")
        Dim ntags() As String = Split(node("tags"), " ")

        For Each ntag In ntags
            For Each selected In tlist
                If selected = ntag Then Return True
            Next
        Next

        Return False

    End Function

    ''' <summary>
    ''' Returns a Boolean, Long, Double, String array or the original object, depending on how
    ''' StringValueType classes a string. Values that are not strings are returned unchanged.
    ''' </summary>
    Public Function GetValue(value As Object)

        If TypeOf (value) Is String Then
            Select Case StringValueType(value)
                Case ValueTypes.BooleanValue : Return CBool(value)
                Case ValueTypes.IntegerValue : Return CLng(value)
                Case ValueTypes.DoubleValue : Return CDbl(value)
                Case ValueTypes.ArrayValue : Return StringToArray(value)
                Case Else : Return value
            End Select
        End If

        Return value

    End Function

    ''' <summary>
    ''' Returns one xml_node per rules.EntryNode element, keyed in the Collection by the entry's
    ''' "id". An entry without an id is added with no key. A repeated id makes Collection.Add throw.
    ''' Returns Nothing when data or rules is missing.
    ''' </summary>
    Public Function parse_xml_data(data As String, rules As xml_rules, Optional source As xml_node = Nothing) As Collection

        If data Is Nothing Or rules Is Nothing Then Return Nothing
        Dim result As Collection = New Collection
        Dim set1 As New XmlReaderSettings
        set1.ConformanceLevel = ConformanceLevel.Document

        Dim reader As XmlReader = Nothing

        Try
            reader = XmlReader.Create(New IO.StringReader(data), set1)
            reader.MoveToContent()
        Catch ex As Exception
            ' If the first read fails, the data is written to a temp file and the text is read
            ' back. The first character is dropped and parsing is tried once more;
            ' an error here is not caught.
            reader.Close()
            Dim temp_file As String = System.IO.Path.GetTempFileName()
            System.IO.File.WriteAllText(temp_file, data, System.Text.Encoding.UTF8)
            Dim str As String = System.IO.File.ReadAllText(temp_file, System.Text.Encoding.UTF8)
            data = Mid(str, 2, str.Length - 1)
            System.IO.File.Delete(temp_file)
            str = Nothing
            reader = XmlReader.Create(New IO.StringReader(data), set1)
            reader.MoveToContent()
        End Try

        Do Until reader.EOF
            If reader.IsStartElement Then

                If reader.Name = rules.EntryNode Then

                    Dim newnode As xml_node
                    If source Is Nothing Then

                        Dim ndef As String = reader.GetAttribute("class")

                        newnode = New xml_node(reader.Name)

                        ' A macro whose "class" attribute names an entry in Defaults starts as a
                        ' clone of that template. Attributes and children read below then
                        ' overwrite or merge into it.
                        If rules.EntryNode = "macro" And ndef IsNot Nothing AndAlso Defaults.Contains(ndef) Then
                            newnode = Defaults(ndef).Clone
                            newnode.Name = rules.EntryNode
                        End If

                    Else
                        ' When a source node is given, every entry starts from a clone of it
                        ' instead of from a template.
                        newnode = source.Clone(True, True)
                        newnode.Name = reader.Name
                    End If

                    read_node(reader, newnode, rules, "")

                    Apply_SkipNodes(newnode, rules.SkipNodes)

                    result.Add(newnode, newnode("id"))

                Else

                    ' Skip moves the reader past the whole element, so Continue Do avoids the Read
                    ' below, which would otherwise step over the next sibling. Empty skip-listed
                    ' elements just fall through to Read.
                    If rules.SkipNodes IsNot Nothing AndAlso rules.SkipNodes.Contains(reader.Name) Then
                        If reader.IsEmptyElement = False Then
                            reader.Skip()
                            Continue Do
                        End If
                    End If

                End If
            End If
            reader.Read()
        Loop

        reader.Close()
        reader.Dispose()

        Return result

    End Function

    ''' <summary>
    ''' Fills node from the element under the reader and recurses into children, ending when the
    ''' reader reaches the end tag with the node's name. path is the dotted route from the entry.
    ''' For example, entry &gt; properties &gt; hull gives "properties" and then "properties.hull".
    ''' This path is matched against rules.Collector and rules.SkipNodes.
    ''' </summary>
    Private Sub read_node(reader As XmlReader, ByRef node As xml_node, rules As xml_rules, rootPath As String)

        Dim path As String = reader.Name

        If path = rules.EntryNode Then
            path = ""
        Else
            If rootPath.Length <> 0 Then
                path = rootPath & "." & path
            End If
        End If

        If node Is Nothing Then
            node = New xml_node(reader.Name)
        End If

        ' Attribute values are stored as raw strings and replace any value already on the node,
        ' such as one inherited from a template.
        If reader.HasAttributes Then
            Do While reader.MoveToNextAttribute()
                node(reader.Name) = reader.Value
            Loop
            ' Moves back from the last attribute to the element, so IsEmptyElement below reports
            ' on the element itself.
            reader.MoveToElement()
        End If

        If reader.IsEmptyElement = False Then
            Do
                reader.Read()

                If reader.IsStartElement Then

                    Dim currnode As Object
                    currnode = node.GetNodes(reader.Name, False)

                    Dim currchildnode As xml_node
                    Dim collect As Boolean = False

                    ' A path listed in Collector, or "root" at entry level, makes every child a
                    ' new node. Otherwise a child merges into an existing single child of the same
                    ' name.
                    If rules.Collector IsNot Nothing Then
                        If rules.Collector.Contains(path) Then collect = True
                        If node.Name = rules.EntryNode AndAlso rules.Collector.Contains("root") Then collect = True
                    End If

                    ' Merging reuses the child object already in the tree, so a template's child
                    ' is filled in place rather than duplicated.
                    If TypeOf (currnode) Is xml_node And collect = False Then
                        currchildnode = currnode
                        read_node(reader, currchildnode, rules, path)
                    Else

                        currchildnode = New xml_node(reader.Name)
                        read_node(reader, currchildnode, rules, path)

                        Dim nid As String = currchildnode("id")

                        ' A connection under "connections" is keyed by its "name" attribute
                        ' instead of its id.
                        If currchildnode.Name = "connection" Then
                            If currchildnode("name") IsNot Nothing Then
                                If node.Name = "connections" Then
                                    nid = currchildnode("name")
                                End If
                            End If
                        End If

                        If rules.SkipNodes IsNot Nothing Then
                            ' At entry level path is empty, so skip entries to match here take the
                            ' form ".childname".
                            If rules.SkipNodes.Contains(path & "." & currchildnode.Name) Then Continue Do
                        End If

                        If nid IsNot Nothing Then

                            ' Removing the earlier child with the same key before Add lets the
                            ' later element replace it, instead of Add throwing on a duplicate
                            ' key.
                            If node.Nodes.Contains(nid) Then
                                node.Nodes.Remove(nid)
                            End If

                        End If

                        node.Nodes.Add(currchildnode, nid)

                    End If

                End If

            Loop Until reader.IsStartElement = False And reader.Name = node.Name

        End If

    End Sub

    ''' <summary>
    ''' Disposes the tree, then forces a garbage collection so the memory it held can be reclaimed.
    ''' </summary>
    Private Sub TaskNodeEraser(node As xml_node)

        If node Is Nothing Then Return
        Dim s As String = Guid.NewGuid.ToString
        Dim watchx As New Stopwatch : watchx.Start()
        node.Dispose()
        watchx.Stop()
        GC.Collect()

    End Sub

    Public Sub DisposeNode(node As xml_node)
        ' The task is started and not awaited, so the caller returns at once. The node must not be
        ' used after this call.
        Dim t As Task = Task.Run(Sub() TaskNodeEraser(node))
    End Sub

    ''' <summary>
    ''' Builds a tree of every element and attribute without any rules. skipChild reads only the
    ''' current element's attributes and skips its content. skipNullChildNodes drops children that
    ''' have neither attributes nor children. Any exception yields Nothing, which a parent call
    ''' silently leaves out.
    ''' </summary>
    Public Function Helper_Read_XML_Element(reader As XmlTextReader, Optional skipChild As Boolean = False, Optional skipNullChildNodes As Boolean = False) As xml_node

        Try

            Dim currentNode As xml_node = Nothing

            With reader

                currentNode = New xml_node(reader.Name)

                If .HasAttributes Then

                    Do While reader.MoveToNextAttribute

                        Dim value As String = reader.Value

                        ' Attribute values containing "[0x" are replaced by the result of
                        ' Helper_Get_ID before they are stored.
                        If value.Contains("[0x") Then value = Helper_Get_ID(value)

                        currentNode(reader.Name) = value

                    Loop

                End If

                reader.MoveToElement()

                If .IsEmptyElement = False Then

                    If skipChild Then

                        .Skip()

                    Else

                        Dim startDepth As Integer = .Depth
                        Do

                            .Read()

                            If .IsStartElement Then

                                Dim r As xml_node = Helper_Read_XML_Element(reader, skipChild, skipNullChildNodes)

                                If r IsNot Nothing Then

                                    If skipNullChildNodes Then

                                        If r.Attributes.Count > 0 Or r.Nodes.Count > 0 Then
                                            currentNode.Nodes.Add(r)
                                        End If

                                    Else
                                        currentNode.Nodes.Add(r)
                                    End If

                                End If

                            End If

                        Loop Until .NodeType = XmlNodeType.EndElement AndAlso .Depth = startDepth

                    End If
                End If

            End With

            Return currentNode

        Catch ex As Exception

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Each entry is a dotted path. "a.b.c" removes children named "c" from the node at "a.b", and
    ''' empty segments are dropped, so "a..c" acts like "a.c". Entries that are empty, or that do
    ''' not resolve on node, are ignored.
    ''' </summary>
    Public Sub Apply_SkipNodes(node As xml_node, skipList() As String)

        If node Is Nothing Or skipList Is Nothing Then Return

        For Each element In skipList

            If element.Length = 0 Then Continue For
            If node(element) Is Nothing Then Continue For

            Dim elist() As String = element.Split(".")

            Dim parentpath As String = Nothing
            Dim nodename As String = Nothing

            If elist.Length = 1 Then
                nodename = elist(0)
            Else

                For n = 0 To elist.Length - 2

                    Dim part As String = elist(n)
                    If part.Length = 0 Then Continue For

                    If parentpath Is Nothing Then
                        parentpath = part
                    Else
                        parentpath &= "." & part
                    End If

                Next

                nodename = elist(elist.Length - 1)

            End If

            If nodename Is Nothing Then Continue For

            If parentpath IsNot Nothing Then
                If node(parentpath) IsNot Nothing Then
                    node(parentpath).RemoveSubNodes({nodename})
                End If
            Else
                If node(parentpath) IsNot Nothing Then node.RemoveSubNodes({nodename})
            End If

        Next

    End Sub

End Module
