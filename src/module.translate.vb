Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Text.RegularExpressions

Module module_translate

    ''' <summary>
    ''' Shared by every routine here: translate_Load replaces it, translate_LoadLanguages fills
    ''' it, and translate_Controls reads texts from it through GetText, so translate_Load has to
    ''' run before translate_Controls translates any text.
    ''' </summary>
    Public Languages As translate_Class = Nothing

    ''' <summary>
    ''' Commands keyed by control name: translate_Controls hands such a control to its command
    ''' instead of translating it. Nothing while no command is registered.
    ''' </summary>
    Public UI_Commands As Collection = Nothing

    ''' <summary>
    ''' Builds a fresh language list and, only if the list loads, restores the saved current
    ''' language from the application's registry settings; returns whether the list loaded.
    ''' </summary>
    Public Function translate_Load() As Boolean

        Dim ReturnValue As Boolean = False

        ' Replaced on every call, so a failed load still leaves an empty list rather than
        ' Nothing, and languages from an earlier load are dropped.
        Languages = New translate_Class()

        If translate_LoadLanguages() = False Then
            ReturnValue = False
        Else
            ' GetSetting returns the Nothing default when no LanguageId was ever saved, so
            ' Current can be Nothing even after a successful load.
            Languages.Current = GetSetting(Application.ProductName, "Settings", "LanguageId", Nothing)
            ReturnValue = True
        End If

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Reads the languages data and adds one entry per language element, taking its id and name
    ''' attributes; returns False when the data is absent, comes back Nothing or fails to parse.
    ''' </summary>
    Private Function translate_LoadLanguages() As Boolean

        Dim Data As String = Nothing
        Dim Reader As XmlReader = Nothing
        Dim Settings As XmlReaderSettings = Nothing
        Dim Language As translate_Language = Nothing
        Dim ReturnValue As Boolean = False

        ' Returns False at once when the data store has no languages entry, leaving the new
        ' list empty.
        If data_FileExist("libraries\languages") = False Then
            ReturnValue = False
            GoTo errorHandler
        End If

        ReturnValue = False

        '    Load translate data file
        '    ---------------------------------------------------------------------------
        Data = data_GetData(data_GetDataFile("libraries\languages"), True)
        ' A Nothing result from the data store is treated as failure.
        If Data Is Nothing Then GoTo errorHandler

        Try

            '   Load data
            '   -------------------------------------------------------------------------
            Settings = New XmlReaderSettings()
            ' Document conformance requires the text to be one well-formed XML document with a
            ' single root; anything else throws and is caught below.
            Settings.ConformanceLevel = ConformanceLevel.Document

            Reader = XmlReader.Create(New StringReader(Data), Settings)
            ' MoveToContent lands on the root element and the first Read inside the loop steps
            ' past it, so the root itself is never taken as a language.
            Reader.MoveToContent()

            While Reader.EOF = False

                With Reader
                    .Read()
                    If .IsStartElement Then
                        Select Case .Name
                            Case "language"
                                ' A missing id or name attribute reaches the constructor as
                                ' Nothing, because GetAttribute returns Nothing for attributes
                                ' that aren't present.
                                Language = New translate_Language(.GetAttribute("id"), .GetAttribute("name"))
                                Languages.Add(Language)

                            Case Else
                                ' Other elements with content are passed over whole, so nested
                                ' elements are not mistaken for languages.
                                If .IsEmptyElement = False Then .Skip()
                        End Select
                    End If
                End With

            End While
            Reader.Close()

            ReturnValue = True

        Catch ex As Exception
            ' Languages added before the exception stay in the list even though False is
            ' returned.
            ReturnValue = False
        End Try

errorHandler:
        Return ReturnValue

    End Function

    ''' <summary>
    ''' Builds the pages of translated text for one language id from up to three sources in
    ''' order: the main translation data, an optional local XML file in the data folder, then
    ''' each installed extension's translation data. All sources feed one page list; the result
    ''' is Nothing when the id is empty, any source declares another language, any step throws,
    ''' or no page was read.
    ''' </summary>
    Public Function translate_LoadLanguage(id As String) As Collection

        Dim Path As String = Nothing
        Dim Data As String = Nothing
        Dim Reader As XmlReader = Nothing
        Dim Settings As XmlReaderSettings = Nothing
        Dim Page As translate_Page = Nothing
        Dim PageList As Collection = Nothing
        Dim ReturnValue As Collection = Nothing

        ' An empty or missing id gives Nothing before any data is touched.
        If id Is Nothing OrElse id.Length = 0 Then
            ReturnValue = Nothing
            GoTo errorHandler
        End If

        ' The CInt conversion below runs before the Try, so an id that isn't a number raises
        ' out of this function instead of returning Nothing.
        ReturnValue = Nothing

        '   Get translate path
        '   ---------------------------------------------------------------------------
        Path = "t\" & Format(CInt(id), "0001-L###")

        Try

            '   Load translate data
            '   -------------------------------------------------------------------------
            Data = data_GetData(data_GetDataFile(Path), True)

            '   Initialize components
            '   -------------------------------------------------------------------------
            Settings = New XmlReaderSettings()
            ' One Collection keyed by page id gathers pages from every source, so a page id
            ' repeated in any source makes Add throw and the whole load end as Nothing.
            PageList = New Collection()
            ' Page holds the page still being filled; it joins the list only when the next
            ' page element starts or after the last source, so it carries over from one source
            ' into the next.
            Page = Nothing

            '   Load data file
            '   -------------------------------------------------------------------------
            Settings.ConformanceLevel = ConformanceLevel.Document

            ' If the main data came back Nothing, the StringReader constructor throws and the
            ' catch returns Nothing.
            Reader = XmlReader.Create(New StringReader(Data), Settings)
            Reader.MoveToContent()

            While Reader.EOF = False

                With Reader
                    If .IsStartElement Then
                        Select Case .Name
                            Case "language"
                                ' Every language element is checked against the requested id;
                                ' one mismatch discards all pages gathered so far and returns
                                ' Nothing.
                                If .GetAttribute("id") <> id Then
                                    '   Language file does not contain a translate data for this language
                                    .Close()

                                    ReturnValue = Nothing
                                    GoTo errorHandler
                                End If
                                '-------------------------------------------------------------------------
                            Case "page"
                                ' Example: with pages A then B, reaching B's element adds A to
                                ' the list and starts B; B is added later by the next page
                                ' element or after the last source.
                                If Page IsNot Nothing Then
                                    '   Add previous page
                                    PageList.Add(Page, Page.Id)
                                End If

                                ' Attributes absent from the element become Nothing in the
                                ' page, replacing the "undefined" defaults.
                                Page = New translate_Page(.GetAttribute("id"), .GetAttribute("title"), .GetAttribute("descr"), .GetAttribute("voice"))
                                '-------------------------------------------------------------------------
                            Case "t"
                                ' A t element met before any page element is ignored, since
                                ' there is no page to hold it.
                                If Page IsNot Nothing Then
                                    Dim id_Text As String = .GetAttribute("id")
                                    ' The id is read first because ReadElementString moves the
                                    ' reader on to the following node; each text is keyed by
                                    ' its id, so a duplicate id within one page throws and the
                                    ' load returns Nothing.
                                    Page.Text.Add(.ReadElementString(), id_Text)
                                    Continue While
                                End If
                                '-------------------------------------------------------------------------
                            Case Else
                                ' Skips the content of unknown elements so their inner page or
                                ' t elements are not read.
                                If .IsEmptyElement = False Then .Skip() : Continue While
                        End Select
                    End If
                End With

                ' Advances one node per pass; the checks above always run on the current node
                ' before this move.
                Reader.Read()

            End While
            Reader.Close()

            '   Get extension texts
            '   -------------------------------------------------------------------------
            Path = data_Folder & "\t\" & Format(CInt(id), "0002-L###") & ".xml"

            ' The local file is optional; when it is absent only the main data and extensions
            ' are used.
            If File.Exists(Path) = True Then

                '   Load extension texts from file
                '-----------------------------------------------------------------------
                Data = New String(" ", New FileInfo(Path).Length)

                ' Reads the whole file in binary mode into the space-filled string sized to
                ' its byte length, starting at byte position 1, then releases file number 1;
                ' other writers are blocked while it is open.
                FileOpen(1, Path, OpenMode.Binary, OpenAccess.Read, OpenShare.LockWrite)
                FileGet(1, Data, 1)
                FileClose(1)

                ' Before parsing, the text is encoded to UTF-8 bytes, converted to the
                ' system's default code page, and those bytes are decoded as UTF-8 again; the
                ' main data's reader settings are reused.
                Reader = XmlReader.Create(New StringReader(Encoding.UTF8.GetString(Encoding.Convert(Encoding.UTF8, Encoding.Default, Encoding.UTF8.GetBytes(Data)))), Settings)
                Reader.MoveToContent()

                While Reader.EOF = False

                    With Reader
                        If .IsStartElement Then
                            Select Case .Name
                                Case "language"
                                    ' Same check as for the main data: a mismatch here also
                                    ' drops the pages already loaded from the main data.
                                    If .GetAttribute("id") <> id Then
                                        '   Language doesn't match target language
                                        .Close()

                                        ReturnValue = Nothing
                                        GoTo errorHandler
                                    End If
                                    '-------------------------------------------------------------------------
                                Case "page"
                                    ' Pages here extend the same list, so a t element before
                                    ' this file's first page lands in the last page of the
                                    ' main data.
                                    If Page IsNot Nothing Then
                                        '   Add previous page
                                        PageList.Add(Page, Page.Id)
                                    End If

                                    Page = New translate_Page(.GetAttribute("id"), .GetAttribute("title"), .GetAttribute("descr"), .GetAttribute("voice"))
                                    '-------------------------------------------------------------------------
                                Case "t"
                                    If Page IsNot Nothing Then
                                        Dim id_Text As String = .GetAttribute("id")
                                        Page.Text.Add(.ReadElementString(), id_Text)
                                        Continue While
                                    End If
                                    '-------------------------------------------------------------------------
                                Case Else
                                    If .IsEmptyElement = False Then .Skip() : Continue While
                            End Select
                        End If
                    End With

                    Reader.Read()

                End While
                Reader.Close()
            End If

            '   Get extension translations
            '   -------------------------------------------------------------------------
            If Extensions IsNot Nothing Then
                For Each Extension As ext.Extension In Extensions

                    Path = Extension.Folder & "\t\" & Format(CInt(id), "0001-L###") & ".xml"

                    Dim DataPath As String = "extensions\" & Extension.Id & "\t\" & Format(CInt(id), "0001-L###")

                    ' Each extension's translation is looked up in the data store under its
                    ' own id; extensions without one, or whose data comes back Nothing, are
                    ' passed over.
                    If data_FileExist(DataPath) = True Then

                        Data = data_GetData(data_GetDataFile(DataPath), True)

                        If Data IsNot Nothing Then

                            Reader = XmlReader.Create(New StringReader(Data), Settings)
                            Reader.MoveToContent()

                            While Reader.EOF = False

                                With Reader
                                    If .IsStartElement Then
                                        Select Case .Name
                                            Case "language"
                                                ' A mismatched language in any extension fails the
                                                ' whole load, not just that extension.
                                                If .GetAttribute("id") <> id Then
                                                    '   Language file does not contain a translate data for this language
                                                    .Close()

                                                    ReturnValue = Nothing
                                                    GoTo errorHandler
                                                End If
                                                '-------------------------------------------------------------------------
                                            Case "page"
                                                ' As with the local file, an extension page whose id
                                                ' matches an earlier page makes Add throw and the
                                                ' load return Nothing.
                                                If Page IsNot Nothing Then
                                                    '   Add previous page
                                                    PageList.Add(Page, Page.Id)
                                                End If

                                                Page = New translate_Page(.GetAttribute("id"), .GetAttribute("title"), .GetAttribute("descr"), .GetAttribute("voice"))
                                                '-------------------------------------------------------------------------
                                            Case "t"
                                                If Page IsNot Nothing Then
                                                    Dim id_Text As String = .GetAttribute("id")
                                                    Page.Text.Add(.ReadElementString(), id_Text)
                                                    Continue While
                                                End If
                                                '-------------------------------------------------------------------------
                                            Case Else
                                                If .IsEmptyElement = False Then .Skip() : Continue While
                                        End Select
                                    End If
                                End With

                                Reader.Read()

                            End While
                            Reader.Close()

                        End If
                    End If

                Next
            End If

            ' Adds the last open page, which no following page element has added.
            If Page IsNot Nothing Then
                PageList.Add(Page, Page.Id)
            End If

            ' Count is used as a condition, so an empty list leaves the result Nothing rather
            ' than an empty collection.
            If PageList.Count Then ReturnValue = PageList

        Catch e As Exception
            ' Any exception, including duplicate keys and malformed XML, discards every page
            ' read so far.
            ReturnValue = Nothing
        End Try

errorHandler:
        Return ReturnValue

    End Function

    ''' <summary>
    ''' Prepares a control and, recursively, its children for translation: the first visit
    ''' stores the control's name, original text and original Tag in a translate_Control kept in
    ''' Tag. Controls whose name is a registered command are handed to that command; others get
    ''' translated text and tooltip from Languages.
    ''' </summary>
    Public Sub translate_Controls(Control As Windows.Forms.Control, toolTipControl As ToolTip)

        Dim Control_Translate As translate_Control = Nothing
        Dim Text As String

        '   Set control translate 
        '   -------------------------------------------------------------------------
        If TypeOf (Control.Tag) IsNot translate_Control Then

            Control_Translate = New translate_Control(Control.Name)
            Control_Translate.Text = Control.Text

            If Control.Tag IsNot Nothing Then
                ' An existing Tag is taken as the tooltip key before Tag is replaced by the
                ' translate_Control.
                Control_Translate.ToolTip = Control.Tag
            End If

            Control.Tag = Control_Translate

        Else
            Control_Translate = Control.Tag
        End If

        '   Filter TextBox
        '   -------------------------------------------------------------------------
        If TypeOf Control Is Windows.Forms.TextBox AndAlso Control.Name.Contains("Filter") Then
            ' TextBoxes whose names contain Filter are recoloured; TextBox is not among the
            ' types given translated text below.
            Control.ForeColor = SystemColors.HotTrack
        End If

        '   UI_Commands is loaded ?
        '   -------------------------------------------------------------------------
        If UI_Commands IsNot Nothing AndAlso UI_Commands.Contains(Control_Translate.Id) Then
            '   UI_Commands is loaded, assign control to UI_Commands
            '   ------------------------------------------------------------------------- 
            CType(UI_Commands(Control_Translate.Id), ui_command).Control = Control
            ' Leaving here skips the tooltip and the child controls of a command-bound
            ' control.
            Exit Sub
        Else

            '   Translate control text
            '   -------------------------------------------------------------------------
            If TypeOf Control Is Label Or TypeOf Control Is Button Or TypeOf Control Is CheckBox Or TypeOf Control Is TabPage Or TypeOf Control Is GroupBox Or TypeOf Control Is RadioButton Then
                ' Only these control types get translated text, and a blank original text is
                ' left unchanged.
                If Control_Translate.Text.Length > 0 Then
                    Control.Text = Languages.GetText(Control_Translate.Text)
                End If
            End If

        End If

        '   Translate control ToolTip
        '   -------------------------------------------------------------------------
        If Control_Translate.ToolTip.Length > 0 And toolTipControl IsNot Nothing Then
            ' Runs only with a tooltip key and a ToolTip component; otherwise the tooltip is
            ' left unchanged.
            Text = Languages.GetText(Control_Translate.ToolTip)
            toolTipControl.SetToolTip(Control, Text)
        End If

        '   Next control
        '   -------------------------------------------------------------------------
        If Control.HasChildren Then
            For Each item As Windows.Forms.Control In Control.Controls
                ' Each child receives the same ToolTip component, so one component serves the
                ' whole window.
                translate_Controls(item, toolTipControl)
            Next
        End If

    End Sub
End Module

''' <summary>
''' Holds one page of translated text: its id, title, description and voice attributes, plus its
''' texts keyed by t id.
''' </summary>
Public Class translate_Page

    Public Id As String = "undefined"
    Public Title As String = "undefined"
    Public Descr As String = "undefined"
    Public Voice As String = "undefined"

    ''' <summary>
    ''' Created empty by the constructor; translate_LoadLanguage adds each text string with its
    ''' t id as key.
    ''' </summary>
    Public Text As Collection = Nothing

    Public Sub New(id As String, title As String, descr As String, voice As String)

        Me.Id = id
        Me.Title = title
        Me.Descr = descr
        Me.Voice = voice
        Me.Text = New Collection()

    End Sub
End Class

''' <summary>
''' The languages of the game folder and the texts of the current one. GetText replaces each
''' "{page,id}" in a text by that text of the current language.
''' </summary>
Public Class translate_Class

    ''' <summary>
    ''' The languages that translate_LoadLanguages found, keyed by id.
    ''' </summary>
    Public Existing As New Collection

    Private mCurrent As String = Nothing
    Private mPages As Collection = Nothing

    Public Sub Add(language As translate_Language)
        If language Is Nothing OrElse language.Id Is Nothing OrElse Existing.Contains(language.Id) Then Exit Sub
        Existing.Add(language, language.Id)
    End Sub

    ''' <summary>
    ''' The id of the current language. Setting it loads that language's pages; an id that is
    ''' Nothing or not among Existing selects English (44), else the first language.
    ''' </summary>
    Public Property Current As String
        Get
            Return mCurrent
        End Get
        Set(value As String)
            If value Is Nothing OrElse Not Existing.Contains(value) Then
                value = If(Existing.Contains("44"), "44", If(Existing.Count > 0, CType(Existing(1), translate_Language).Id, Nothing))
            End If
            ' The language that is loaded already is not read again (Form_Load selects the one
            ' translate_Load set).
            If value = mCurrent AndAlso mPages IsNot Nothing Then Exit Property
            mCurrent = value
            mPages = If(value Is Nothing, Nothing, translate_LoadLanguage(value))
        End Set
    End Property

    ''' <summary>
    ''' Replaces each "{page,id}" in text by that text, also inside the texts it brings in; a
    ''' reference the language lacks stays as it is. As in the game's texts, a part in parentheses
    ''' is a comment and is dropped, and "\(" and "\)" stand for parentheses. Nothing for Nothing.
    ''' </summary>
    Public Function GetText(text As String) As String
        If text Is Nothing Then Return Nothing

        ' Ten rounds cover nested references and stop on references that name themselves.
        For round As Integer = 1 To 10
            Dim replaced As Boolean = False
            text = Regex.Replace(text, "\{\s*(\d+)\s*,\s*(\d+)\s*\}",
                                 Function(m As Match)
                                     Dim found As String = GetPageText(m.Groups(1).Value, m.Groups(2).Value)
                                     If found Is Nothing Then Return m.Value
                                     replaced = True
                                     Return found
                                 End Function)
            If Not replaced Then Exit For
        Next

        text = Regex.Replace(text, "(?<!\\)\((?:\\.|[^\\()])*\)", "")
        Return text.Replace("\(", "(").Replace("\)", ")")
    End Function

    Private Function GetPageText(page As String, id As String) As String
        If mPages Is Nothing OrElse Not mPages.Contains(page) Then Return Nothing
        Dim texts As Collection = CType(mPages(page), translate_Page).Text
        If Not texts.Contains(id) Then Return Nothing
        Return texts(id)
    End Function

End Class

''' <summary>
''' One language of the game folder: its id (e.g. "44") and its name.
''' </summary>
Public Class translate_Language

    Public Id As String
    Public Name As String

    Public Sub New(id As String, name As String)
        Me.Id = id
        Me.Name = name
    End Sub

    ''' <summary>
    ''' The name that Combo_Languages shows (its DisplayMember).
    ''' </summary>
    Public ReadOnly Property GetName As String
        Get
            Return Name
        End Get
    End Property

End Class

''' <summary>
''' Kept in a control's Tag by translate_Controls: the control's name and its original caption
''' and tooltip, from which every language is translated.
''' </summary>
Public Class translate_Control

    Public Id As String
    Public Text As String = ""
    Public ToolTip As String = ""

    Public Sub New(id As String)
        Me.Id = id
    End Sub

End Class

''' <summary>
''' A command of UI_Commands and the control that translate_Controls binds to it.
''' </summary>
Public Class ui_command

    Public Id As String
    Public Control As Control

End Class
