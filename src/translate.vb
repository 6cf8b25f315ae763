' Loads translation data and applies it to Windows Forms controls. translate_Load creates the
' shared Languages object, fills it from the languages entry in data_Files and sets the current
' language from the saved LanguageId. It must run before translate_Controls, which calls
' Languages.GetText. translate_LoadLanguage builds one language's pages from its bundled entry, an
' optional file under data_Folder and each extension's entry, all feeding the same page state.
Imports System.IO
Imports System.Xml

Module module_translate

    ''' <summary>
    ''' Stays Nothing until translate_Load runs; translate_Controls uses it without a null check.
    ''' </summary>
    Public Languages As translate_Class = Nothing
    ''' <summary>
    ''' On failure Languages is left as a new empty instance; on success Current gets the saved
    ''' LanguageId, or Nothing when none was saved.
    ''' </summary>
    Public Function translate_Load() As Boolean

        ' INITIALISE
        translate_Load = False

        ' LOAD LANGUAGES
        Languages = New translate_Class()

        If translate_LoadLanguages() = False Then Return False

        ' SET LANGUAGES
        Languages.Current = GetSetting(Application.ProductName, "Settings", "LanguageId", Nothing)

        Return True

    End Function
    ''' <summary>
    ''' Returns False when the entry is absent, its data is Nothing or parsing throws; each
    ''' &lt;language&gt; element adds one translate_Language.
    ''' </summary>
    Private Function translate_LoadLanguages() As Boolean

        ' CHECK LANGUAGE FILE EXISTS
        If data_Files.Contains("libraries\languages") = False Then Return False

        ' INITIALISE
        translate_LoadLanguages = False

        ' GET DATA
        Dim data As String = data_GetData(data_Files("libraries\languages"))
        If data Is Nothing Then Return False

        ' PARSE LANGUAGES
        Try

            ' Create the XmlReader object.
            Dim settings As New XmlReaderSettings()
            ' Document conformance demands a single root element; anything else throws and is
            ' caught below.
            settings.ConformanceLevel = Xml.ConformanceLevel.Document
            Dim xmlFile As XmlReader = XmlReader.Create(New StringReader(data), settings)

            ' Parse the file.
            xmlFile.MoveToContent()
            ' Each pass reads before testing, so the root element MoveToContent lands on is itself
            ' never matched.
            While Not xmlFile.EOF
                With xmlFile
                    .Read()
                    If .IsStartElement() Then
                        Dim keys As String = .Name
                        Select Case keys
                            Case "language"

                                ' ADD LANGUAGE
                                Dim language As New translate_Language(.GetAttribute("id"), .GetAttribute("name"))
                                Languages.Add(language)

                            Case Else
                                ' Skip jumps past the whole subtree of any non-language element;
                                ' empty elements have none.
                                If .IsEmptyElement = False Then .Skip()
                        End Select
                    End If
                End With
            End While

            ' Close the XmlReader object
            xmlFile.Close()

            Return True

        Catch ex As Exception

            Return False

        End Try

    End Function
    ''' <summary>
    ''' Returns translate_Page objects keyed by page id, merged from the bundled entry, the
    ''' data-folder file and each extension in that order. It returns Nothing for a null or empty
    ''' id, a mismatched &lt;language&gt; id, any exception, or no pages.
    ''' </summary>
    Public Function translate_LoadLanguage(id As String) As Collection

        ' RETURNS THE COLLECTION OF PAGES CONTAINING TEXT IN THIS LANGUAGE

        ' INITIALISE
        If id Is Nothing OrElse id.Length = 0 Then Return Nothing

        ' SET LANGUAGE FILE KEY
        translate_LoadLanguage = Nothing
        ' The leftmost 0 fixes six digit positions, so id 5 formats as 0001-L005 and the key is
        ' t\0001-L005; a non-numeric id makes CInt throw, which ends in Nothing.
        Dim buffer As String = "t\" & Format(CInt(id), "0001-L###")

        ' LOAD LANGUAGE
        Try

            ' GET BUFFER
            Dim data As String = data_GetData(data_Files(buffer))

            ' Create the XmlReader object.
            Dim Settings As New XmlReaderSettings()
            ' Collection keys are unique, so a page id repeated in any source, or a repeated <t>
            ' id within a page, throws and the whole method returns Nothing.
            Dim Pages As New Collection
            ' Page carries over between sources, so <t> elements before a later source's first
            ' <page> join the previous page.
            Dim Page As translate_Page = Nothing
            Settings.ConformanceLevel = Xml.ConformanceLevel.Document
            Dim xmlFile As XmlReader = XmlReader.Create(New StringReader(data), Settings)

            ' Parse the file.
            xmlFile.MoveToContent()
            ' Unlike translate_LoadLanguages, this loop tests the current node before reading, so
            ' the root element itself is matched too.
            While Not xmlFile.EOF
                With xmlFile
                    If .IsStartElement() Then
                        Dim keys As String = .Name
                        Select Case keys
                            Case "language"
                                ' A missing id attribute also differs, since GetAttribute gives
                                ' Nothing; pages gathered so far are discarded.
                                If .GetAttribute("id") <> id Then

                                    ' CLOSE XMLREADER AND EXIT
                                    xmlFile.Close()
                                    Return Nothing

                                End If
                            ' The previous page is stored only when a new <page> begins; the last
                            ' one is stored after all sources are read.
                            Case "page"

                                ' ADD TO COLLECTION
                                If Page IsNot Nothing Then Pages.Add(Page, Page.Id)
                                Page = New translate_Page(.GetAttribute("id"), .GetAttribute("title"), .GetAttribute("descr"), .GetAttribute("voice"))

                            Case "t"

                                ' ADD TEXT
                                If Page IsNot Nothing Then

                                    Dim Key As String = .GetAttribute("id")
                                    ' ReadElementString consumes the whole element and leaves the
                                    ' reader on the following node, hence Continue While to avoid
                                    ' the extra Read below.
                                    Page.Text.Add(.ReadElementString, Key)
                                    Continue While

                                End If
                            Case Else
                                ' Skip also lands on the next node, so the final Read is bypassed;
                                ' empty unknown elements fall through to it.
                                If .IsEmptyElement = False Then .Skip() : Continue While
                        End Select
                    End If
                    ' Moves one node on, descending into matched <language> and <page> elements so
                    ' their children are visited.
                    .Read()
                End With
            End While

            ' CLOSE XMLREADER
            xmlFile.Close()

            ' LOAD t\0002-L* FROM DATA FOLDER
            buffer = data_Folder & "\t\" & Format(CInt(id), "0002-L###") & ".xml"
            ' This file is read straight from disk rather than through data_GetData; when absent
            ' the step is skipped.
            If IO.File.Exists(buffer) Then

                ' READ t\0002-L* 
                Dim length As Integer = New FileInfo(buffer).Length
                ' Sizing the string to the file length tells FileGet how much to read from
                ' position 1; a length beyond Integer range throws and ends in Nothing.
                Dim data2 As New String(" "c, length)

                FileOpen(1, buffer, OpenMode.Binary, OpenAccess.Read, OpenShare.LockWrite)
                FileGet(1, data2, 1)
                FileClose(1)

                ' PARSE t\0002-L* 
                xmlFile = XmlReader.Create(New StringReader(System.Text.Encoding.UTF8.GetString(System.Text.Encoding.Convert(System.Text.Encoding.UTF8, System.Text.Encoding.Default, System.Text.Encoding.UTF8.GetBytes(data2)))), Settings)

                ' Parse the file.
                xmlFile.MoveToContent()
                While Not xmlFile.EOF
                    With xmlFile
                        If .IsStartElement() Then
                            Dim keys As String = .Name
                            Select Case keys
                                Case "language"
                                    If .GetAttribute("id") <> id Then

                                        ' CLOSE XMLREADER AND EXIT
                                        xmlFile.Close()
                                        Return Nothing

                                    End If
                                Case "page"

                                    ' ADD TO COLLECTION
                                    If Page IsNot Nothing Then Pages.Add(Page, Page.Id)
                                    Page = New translate_Page(.GetAttribute("id"), .GetAttribute("title"), .GetAttribute("descr"), .GetAttribute("voice"))

                                Case "t"

                                    ' ADD TEXT
                                    If Page IsNot Nothing Then

                                        Dim Key As String = .GetAttribute("id")
                                        Page.Text.Add(.ReadElementString, Key)
                                        Continue While

                                    End If
                                Case Else
                                    If .IsEmptyElement = False Then .Skip() : Continue While
                            End Select
                        End If
                        .Read()
                    End With
                End While

                ' CLOSE XMLREADER
                xmlFile.Close()

            End If

            ' LOAD FROM EXTENSIONS
            If Not ext.Extensions Is Nothing Then
                For Each extension As ext.Extension In ext.Extensions

                    ' LOAD EXTENSION LANGUAGE
                    buffer = extension.Folder & "\t\" & Format(CInt(id), "0001-L###") & ".xml"
                    Dim path As String = "extensions\" & extension.Id & "\t\" & Format(CInt(id), "0001-L###")
                    ' An extension without this language, or whose data comes back Nothing, is
                    ' skipped without affecting the result.
                    If data_Files.Contains(path) Then

                        ' GET LANGUAGE DATA
                        data = data_GetData(data_Files(path))
                        If data Is Nothing Then

                        Else

                            ' PARSE EXTENSION LANGUAGE
                            xmlFile = XmlReader.Create(New StringReader(data), Settings)

                            ' Parse the file.
                            xmlFile.MoveToContent()
                            While Not xmlFile.EOF
                                With xmlFile
                                    If .IsStartElement() Then
                                        Dim keys As String = .Name
                                        Select Case keys
                                            Case "language"
                                                If .GetAttribute("id") <> id Then

                                                    ' CLOSE XMLREADER AND EXIT
                                                    xmlFile.Close()
                                                    Return Nothing

                                                End If
                                            Case "page"

                                                ' ADD TO COLLECTION
                                                If Page IsNot Nothing Then Pages.Add(Page, Page.Id)
                                                Page = New translate_Page(.GetAttribute("id"), .GetAttribute("title"), .GetAttribute("descr"), .GetAttribute("voice"))

                                            Case "t"

                                                ' ADD TEXT
                                                If Page IsNot Nothing Then

                                                    Dim Key As String = .GetAttribute("id")
                                                    Page.Text.Add(.ReadElementString, Key)
                                                    Continue While

                                                End If
                                            Case Else
                                                If .IsEmptyElement = False Then .Skip() : Continue While
                                        End Select
                                    End If
                                    .Read()
                                End With
                            End While

                            ' CLOSE XMLREADER
                            xmlFile.Close()

                        End If
                    End If

                Next
            End If

            ' ADD LAST PAGE
            If Page IsNot Nothing Then Pages.Add(Page, Page.Id)

            ' RETURN RESULTS IF TEXT LOADED
            If Pages.Count <> 0 Then Return Pages

        Catch ex As Exception
            ' With no pages the result stays Nothing as set at the start, the same value any
            ' exception gives.
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Recursively translates a control and all descendants. The first visit stores the designer
    ''' Text and any Tag string in a translate_Control kept in Tag, so later calls translate from
    ''' those originals, not already translated text.
    ''' </summary>
    Public Sub translate_Controls(ByVal Control As Control, toolTipControl As ToolTip)

        ' Gets tool tip and text for controls

        ' INITIALISE
        Dim Text As translate_Control = Nothing
        Dim buffer As String

        ' GET ORIGINAL VALUES
        If Not TypeOf Control.Tag Is translate_Control Then
            Text = New translate_Control(Control.Name)
            Text.Text = Control.Text
            If Control.Tag IsNot Nothing Then Text.ToolTip = CStr(Control.Tag)
            Control.Tag = Text
        Else
            Text = Control.Tag
        End If

        ' SET FILTER BOXES
        Dim filterBox As TextBox = TryCast(Control, TextBox)
        If filterBox IsNot Nothing AndAlso Control.Name.Contains("Filter") Then
            Control.ForeColor = SystemColors.HotTrack
        End If

        ' A control whose name is a UI command id is only bound to that command; its text, tooltip
        ' and children are left untouched.
        If UI_Commands IsNot Nothing AndAlso UI_Commands.Contains(Text.Id) Then

            ' ASSIGN CONTROL
            UI_Commands(Text.Id).Control = Control
            Exit Sub

        Else

            ' Only these control types have their Text replaced, and only when the stored original
            ' is non-empty, so user-entered text in other controls survives.
            If (TypeOf Control Is Label Or
            TypeOf Control Is Button _
            Or TypeOf Control Is CheckBox Or TypeOf Control Is TabPage _
            Or TypeOf Control Is GroupBox Or TypeOf Control Is RadioButton) AndAlso Text.Text.Length > 0 Then
                Control.Text = Languages.GetText(Text.Text)
            End If

        End If

        ' GET TOOLTIP
        If Text.ToolTip.Length > 0 And toolTipControl IsNot Nothing Then
            buffer = Languages.GetText(Text.ToolTip)
            toolTipControl.SetToolTip(Control, buffer)
        End If

        ' DO CHILDREN
        If Control.HasChildren Then
            Dim ctl As Control
            For Each ctl In Control.Controls
                translate_Controls(ctl, toolTipControl)
            Next
        End If

    End Sub

End Module
''' <summary>
''' One page of translated strings: Id, Title, Descr and Voice come from the &lt;page&gt;
''' attributes, Text holds strings keyed by each &lt;t&gt; id.
''' </summary>
Public Class translate_Page

    ''' <summary>
    ''' These defaults never survive construction; an absent attribute arrives as Nothing and
    ''' replaces them.
    ''' </summary>
    Public Id As String = "undefined"
    Public Title As String = "undefined"
    Public Descr As String = "undefined"
    Public Voice As String = "undefined"

    Public Text As Collection = Nothing

    Public Sub New(id As String, title As String, descr As String, voice As String)

        ' INITIALISE
        Me.Id = id
        Me.Title = title
        Me.Descr = descr
        Me.Voice = voice
        Me.Text = New Collection()

    End Sub

End Class
