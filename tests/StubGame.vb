''' <summary>
''' The stand-in game folder stubs/game, loaded once as Form_Load loads a game folder: the saved
''' setting Settings/DataPath names the folder (so no folder dialog shows), then
''' main.main_Initialize indexes it and runs the loaders. Test classes share it as a fixture.
''' </summary>
Public Class StubGame

    ''' <summary>The faction that the stub extension ego_dlc_pirate adds.</summary>
    Public Const ExtensionFaction As String = "scaleplate"
    ''' <summary>Speed of the stub fighter with its best engine: 2 engines of thrust 2000 over drag 10.</summary>
    Public Const FighterSpeed As Integer = 400

    ''' <summary>The full path of stubs/game (packed by stubs/game/pack.sh).</summary>
    Public Shared ReadOnly Folder As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "game"))

    Private Shared mLoaded As Boolean = False

    Public Sub New()
        SyncLock GetType(StubGame)
            If mLoaded Then Return
            ' Without a packed catalog main_Initialize would ask for the folder with a dialog.
            If Not File.Exists(Path.Combine(Folder, "01.cat")) Then Throw New InvalidOperationException("no packed catalog in " & Folder & ": run stubs/game/pack.sh")
            ' Without an entry assembly, Application.ProductName names the calling assembly, so the
            ' setting is saved under the program's name as well as under the tests' own.
            For Each product As String In {Application.ProductName, GetType(main).Assembly.GetName.Name}
                SaveSetting(product, "Settings", "DataPath", Folder)
            Next
            If Not main.main_Initialize() Then Throw New InvalidOperationException("main_Initialize failed on " & Folder)
            mLoaded = True
        End SyncLock
    End Sub

End Class
