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

End Class
