''' <summary>
''' The stand-in game folder stubs/game, loaded once as the program loads it: the saved setting
''' Settings/DataPath names the folder (so no folder dialog shows), then the main window's Form_Load
''' runs main.main_Initialize, which indexes it and runs the loaders. Test classes share it as a
''' fixture, and the window stays open for the tests of the main window.
''' </summary>
Public Class StubGame

    ''' <summary>The faction that the stub extension ego_dlc_pirate adds.</summary>
    Public Const ExtensionFaction As String = "scaleplate"
    ''' <summary>Speed of the stub fighter with its best engine: 2 engines of thrust 2000 over drag 10.</summary>
    Public Const FighterSpeed As Integer = 400

    ''' <summary>The full path of stubs/game (packed by stubs/game/pack.sh).</summary>
    Public Shared ReadOnly Folder As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "game"))

    ''' <summary>The stand-in savegame stubs/savegame/save_001.xml, uncompressed.</summary>
    Public Shared ReadOnly SaveXml As String = Path.GetFullPath(Path.Combine(Folder, "..", "savegame", "save_001.xml"))

    ''' <summary>The main window that loaded the folder.</summary>
    Public Shared Window As Form_Main = Nothing

    Public Sub New()
        SyncLock GetType(StubGame)
            If Window IsNot Nothing Then Return
            ' Without a packed catalog main_Initialize would ask for the folder with a dialog.
            If Not File.Exists(Path.Combine(Folder, "01.cat")) Then Throw New InvalidOperationException("no packed catalog in " & Folder & ": run stubs/game/pack.sh")
            ' Without an entry assembly, Application.ProductName names the calling assembly, so the
            ' setting is saved under the program's name as well as under the tests' own.
            For Each product As String In {Application.ProductName, GetType(main).Assembly.GetName.Name}
                SaveSetting(product, "Settings", "DataPath", Folder)
            Next
            Window = New Form_Main
            Window.Show()
            Application.DoEvents()
        End SyncLock
    End Sub

    ''' <summary>The text of an XML file gzip-compressed into a new temporary file.</summary>
    Public Shared Function Compressed(xml As String) As String
        Dim file As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString & ".xml.gz")
        Using stream As New IO.Compression.GZipStream(System.IO.File.Create(file), IO.Compression.CompressionMode.Compress)
            Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(xml)
            stream.Write(bytes, 0, bytes.Length)
        End Using
        Return file
    End Function

    ''' <summary>The ships of all zones of a universe, keyed by id.</summary>
    Public Shared Function Ships(universe As xml_node) As Dictionary(Of String, xml_node)
        Dim result As New Dictionary(Of String, xml_node)
        For Each cluster As xml_node In universe("connections.clusters").Nodes
            For Each sector As xml_node In cluster("connections.sectors").Nodes
                If sector("connections.zones") Is Nothing Then Continue For
                For Each zone As xml_node In sector("connections.zones").Nodes
                    If zone("connections.ships") Is Nothing Then Continue For
                    For Each ship As xml_node In zone("connections.ships").Nodes
                        result.Add(ship("id"), ship)
                    Next
                Next
            Next
        Next
        Return result
    End Function

End Class
