' Reads XML text into trees of XML_Node objects and turns attribute strings into typed values.
' parse_xml_data scans a document for elements named by the rules' entry node and builds one node
' for each. That node starts empty, from a Defaults template for macros, or from a clone of a
' given source node, and read_node then fills it recursively with attributes and child elements,
' following the rules' collector and skip lists. StringValueType, StringToArray and GetValue
' classify and convert string values, and Helper_Read_XML_Element is a separate recursive reader
' for an XmlTextReader.
Imports System.IO
Imports System.Reflection
Imports System.Xml

Module module_xml
    Public Enum ValueTypes
        StringValue
        IntegerValue
        DoubleValue
        BooleanValue
        ArrayValue
    End Enum

    ''' <summary>
    ''' Checks run in order: numeric, then the boolean words (any case), then text wrapped in
    ''' brackets. For example, "42" gives IntegerValue, "TRUE" gives BooleanValue and "[a]" gives
    ''' ArrayValue, while "[]" is shorter than three characters and stays StringValue.
    ''' </summary>
    Public Function StringValueType(ByVal value As String) As ValueTypes
        If IsNumeric(value) Then
            ' A numeric string counts as a double only when it contains the current culture's
            ' decimal separator, so the same text can classify differently under another culture.
            If value.Contains(Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator) Then
                Return ValueTypes.DoubleValue
            Else
                Return ValueTypes.IntegerValue
            End If
        ElseIf LCase(value) = "true" Or LCase(value) = "false" Then
            Return ValueTypes.BooleanValue
        ElseIf value.Length >= 3 AndAlso value(0) = "[" AndAlso value(value.Length - 1) = "]" Then
            Return ValueTypes.ArrayValue
        Else
            Return ValueTypes.StringValue
        End If
    End Function

    ''' <summary>
    ''' Drops the first and last characters (the brackets), splits on every comma and trims each
    ''' piece, so "[a, b]" gives {"a", "b"}. Brackets nested inside are not treated specially, and
    ''' the elements stay strings.
    ''' </summary>
    Public Function StringToArray(ByVal value As String) As String()
        Dim values = Mid(value, 2, value.Length - 2).Split(","c)
        For i = 0 To values.Length - 1
            values(i) = values(i).Trim
        Next
        Return values
    End Function

    ''' <summary>
    ''' Returns True when neither side has tags and False when only the node lacks them. Otherwise
    ''' it returns True if any space-separated word of tag equals a word of the node's tags; for
    ''' example, tag "a b" against tags "c b" matches on "b".
    ''' </summary>
    Public Function NodeIncludeTag(node As XML_Node, tag As String) As Boolean
        If tag Is Nothing And node("tags") Is Nothing Then Return True
        If tag IsNot Nothing And node("tags") Is Nothing Then Return False
        Dim arTag = Split(tag, " ")
        Dim arNodeTags = Split(node("tags"), " ")
        For Each nTag In arNodeTags
            For Each oTag In arTag
                If oTag = nTag Then Return True
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Values that are not strings pass through unchanged. Strings are converted according to
    ''' StringValueType: "true" becomes a Boolean, "42" a Long and "[x,y]" a String array.
    ''' </summary>
    Public Function GetValue(ByVal value As Object) As Object
        If TypeOf (value) Is String Then
            Select Case StringValueType(value)
                Case module_xml.ValueTypes.BooleanValue
                    Return CBool(value)
                Case module_xml.ValueTypes.IntegerValue
                    Return CLng(value)
                Case module_xml.ValueTypes.DoubleValue
                    ' CDbl follows the current culture, like the check in StringValueType.
                    Return CDbl(value)
                Case module_xml.ValueTypes.ArrayValue
                    Return module_xml.StringToArray(value)
                Case Else
                    Return value
            End Select
        Else
            Return value
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing when data or rules is missing. Each entry element adds one node to the
    ''' Collection under its "id" attribute. A Collection rejects a repeated key, so two entries
    ''' with the same id make the call throw.
    ''' </summary>
    Public Function parse_xml_data(data As String, rules As xml_rules, Optional source As XML_Node = Nothing) As Collection
        If data Is Nothing Or rules Is Nothing Then Return Nothing
        Dim nodes As New Collection

        Dim xml_settings As New System.Xml.XmlReaderSettings()
        ' Document conformance requires exactly one root element.
        xml_settings.ConformanceLevel = System.Xml.ConformanceLevel.Document

        ' Create the XmlReader object.
        Dim xml_reader As XmlReader = Nothing

        ' Parse the data.
        Try
            xml_reader = XmlReader.Create(New StringReader(data), xml_settings)
            xml_reader.MoveToContent()
        Catch ex As Exception
            xml_reader.Close()

            ' When creating the reader or moving to content throws, the text is written to a fixed
            ' file in the temp directory, read back, cut by its first character and retried once.
            ' If the retry also fails, the exception leaves this function.
            Dim fn_temp As String = My.Computer.FileSystem.SpecialDirectories.Temp + "\temp.xml"

            IO.File.WriteAllText(fn_temp, data, System.Text.Encoding.UTF8)

            ' Create a buffer for our string.
            Dim sBuffer As String = New String(" "c, CInt(New IO.FileInfo(fn_temp).Length))

            ' Read the data back
            sBuffer = IO.File.ReadAllText(fn_temp, System.Text.Encoding.UTF8)

            ' Keep all data except the first character (the BOM).
            data = Mid(sBuffer, 2, sBuffer.Length - 1)

            ' Delete the file
            IO.File.Delete(fn_temp)

            ' Force buffer to be cleared
            sBuffer = Nothing

            xml_reader = XmlReader.Create(New StringReader(data), xml_settings)
            xml_reader.MoveToContent()
        End Try

        ' read_node consumes an entry element's content and stops on its closing tag, so the Read
        ' at the bottom of the loop moves past that entry.
        Do While Not xml_reader.EOF
            If xml_reader.IsStartElement Then
                If xml_reader.Name = rules.EntryNode Then
                    Dim node As XML_Node
                    If source Is Nothing Then
                        Dim mcls = xml_reader.GetAttribute("class")
                        node = New XML_Node(xml_reader.Name)
                        ' Only a macro entry whose class attribute names a Defaults key starts
                        ' from a clone of that default, renamed to the entry name. Attributes read
                        ' later overwrite the template's values of the same name.
                        If rules.EntryNode = "macro" And mcls IsNot Nothing Then
                            If Defaults.Contains(mcls) Then
                                node = Defaults(mcls).Clone()
                                node.Name = rules.EntryNode
                            End If
                        End If
                    Else
                        ' With a source node, every entry starts as a clone of it and takes the
                        ' element's name.
                        node = source.Clone(True, True)
                        node.Name = xml_reader.Name
                    End If
                    read_node(xml_reader, node, rules, "")
                    nodes.Add(node, node("id"))
                Else
                    ' A listed element that is not empty is skipped as a whole. Skip already
                    ' advances the reader, so Continue Do avoids the Read below, which would
                    ' otherwise pass over the next sibling.
                    If rules.SkipNodes IsNot Nothing Then
                        If rules.SkipNodes.Contains(xml_reader.Name) Then
                            If Not xml_reader.IsEmptyElement Then
                                xml_reader.Skip()
                                Continue Do
                            End If
                        End If
                    End If
                End If
            End If
            xml_reader.Read()
        Loop
        xml_reader.Close()
        xml_reader.Dispose()

        Return nodes
    End Function

    ''' <summary>
    ''' cNodeName is the dotted path of the current element below the entry, and it is "" for the
    ''' entry itself. For entry &gt; a &gt; b, the paths are "a", then "a.b".
    ''' </summary>
    Private Sub read_node(reader As XmlReader, ByRef node As XML_Node, rules As xml_rules, rootPath As String)
        Dim cNodeName = reader.Name
        If cNodeName = rules.EntryNode Then
            cNodeName = ""
        Else
            If rootPath.Length Then
                cNodeName = rootPath + "." + cNodeName
            End If
        End If
        If node Is Nothing Then node = New XML_Node(reader.Name)
        ' Attributes overwrite values of the same name already on the node, so values from a
        ' template or an earlier merge survive unless the XML repeats them.
        If reader.HasAttributes Then
            Do While reader.MoveToNextAttribute
                node(reader.Name) = reader.Value
            Loop
            reader.MoveToElement()
        End If
        If Not reader.IsEmptyElement Then
            Do
                reader.Read()
                If reader.IsStartElement Then
                    ' When the node already holds a single XML_Node child with this name and the
                    ' path is not collected, the element is merged into that child. Otherwise a
                    ' new child is built.
                    Dim check = node.GetNodes(reader.Name, False)
                    Dim cNode As XML_Node
                    Dim fCollect = False
                    ' Paths listed in Collector keep each child as a separate node. The entry
                    ' "root" does the same for the entry's direct children.
                    If rules.Collector IsNot Nothing Then
                        If rules.Collector.Contains(cNodeName) Then
                            fCollect = True
                        End If
                        If node.Name = rules.EntryNode AndAlso rules.Collector.Contains("root") Then
                            fCollect = True
                        End If
                    End If
                    If TypeOf (check) Is XML_Node And Not fCollect Then
                        cNode = check
                        read_node(reader, cNode, rules, cNodeName)
                    Else
                        cNode = New XML_Node(reader.Name)
                        read_node(reader, cNode, rules, cNodeName)
                        ' New children are keyed by their id, except a connection inside
                        ' connections that has a name attribute, which is keyed by that name.
                        Dim key As String = cNode("id")
                        If cNode.Name = "connection" Then
                            If Not cNode("name") Is Nothing Then
                                If node.Name = "connections" Then
                                    key = cNode("name")
                                End If
                            End If
                        End If
                        ' The child is read in full before it is dropped, so the reader stays
                        ' positioned correctly. For a direct child of the entry, the tested path
                        ' starts with "." because cNodeName is "".
                        If rules.SkipNodes IsNot Nothing Then
                            If rules.SkipNodes.Contains(cNodeName & "." & cNode.Name) Then Continue Do
                        End If
                        ' A child whose key is already used replaces the earlier child and moves
                        ' to the end. Children without a key are simply appended.
                        If key IsNot Nothing Then
                            If node.Nodes.Contains(key) Then node.Nodes.Remove(key)
                        End If
                        node.Nodes.Add(cNode, key)
                    End If
                End If
            Loop Until reader.IsStartElement = False And reader.Name = node.Name
        End If
    End Sub

    ''' <summary>
    ''' Does nothing for Nothing. Otherwise it disposes the node and then forces a garbage
    ''' collection.
    ''' </summary>
    Private Sub TaskNodeEraser(node As XML_Node)
        If node IsNot Nothing Then
            Dim taskid = System.Guid.NewGuid.ToString()
            Dim watch As Stopwatch = New Stopwatch
            watch.Start()
            node.Dispose()
            watch.Stop()
            GC.Collect()
        End If
    End Sub

    ''' <summary>
    ''' Returns at once and disposes the node on a thread-pool task, so callers must stop using the
    ''' node after this call.
    ''' </summary>
    Public Sub DisposeNode(node As XML_Node)
        Task.Run(Sub() TaskNodeEraser(node))
    End Sub

    ''' <summary>
    ''' Builds a node from the reader's current element and replaces any attribute value containing
    ''' "[0x" with Helper_Get_ID's result. skipChild skips the element's content, and
    ''' skipNullChildNodes drops children that have neither attributes nor children. Any exception
    ''' makes this call return Nothing, and a child that returns Nothing is left out of its parent.
    ''' </summary>
    Public Function Helper_Read_XML_Element(ByVal reader As XmlTextReader, Optional ByVal skipChild As Boolean = False, Optional skipNullChildNodes As Boolean = False) As XML_Node
        Dim xmlN As XML_Node = Nothing
        Try
            With reader
                xmlN = New XML_Node(reader.Name)
                If .HasAttributes Then
                    Do While reader.MoveToNextAttribute
                        Dim value As String = reader.Value
                        If value.Contains("[0x") Then
                            value = Helper_Get_ID(value)
                        End If
                        xmlN(reader.Name) = value
                    Loop
                End If
                reader.MoveToElement()

                If Not .IsEmptyElement Then
                    If skipChild Then
                        .Skip()
                    Else
                        ' An element's end tag has the same depth as its start tag, so the loop
                        ' stops at this element's own end tag. Each nested call consumes its own
                        ' subtree.
                        Dim startDepth As Integer = .Depth
                        Do
                            .Read()
                            If .IsStartElement Then
                                Dim cN As XML_Node = Helper_Read_XML_Element(reader, skipChild, skipNullChildNodes)
                                If cN IsNot Nothing Then
                                    If skipNullChildNodes Then
                                        If (cN.Attributes.Count > 0) Or (cN.Nodes.Count > 0) Then
                                            xmlN.Nodes.Add(cN)
                                        End If
                                    Else
                                        xmlN.Nodes.Add(cN)
                                    End If

                                End If
                            End If
                        Loop Until .NodeType = XmlNodeType.EndElement AndAlso .Depth = startDepth
                    End If
                End If
            End With
        Catch ex As Exception
            Return Nothing
        End Try
        Return xmlN
    End Function
End Module
