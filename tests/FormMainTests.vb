' Tests the main window from the StubGame fixture and reaches its non-public members and handlers
' by reflection, so no user input or message loop is needed. Raise calls a protected Form handler
' on the window, which lets key presses and closing run directly from the tests. The column width
' factor sits in ui_draw and the closing test writes registry settings, so both outlast a single
' test.
Imports System.Reflection

''' <summary>
''' The main window that loaded the stand-in game folder: Form_Load builds every page, the font and
''' column width keys stay within their bounds, and closing saves the window and the game folder.
''' </summary>
Public Class FormMainTests
    Implements IClassFixture(Of StubGame)

    Private ReadOnly mForm As Form_Main = StubGame.Window

    Private Sub Raise(handler As String, e As EventArgs)
        ' Invoke dispatches virtually, so Form_Main's override of the handler runs even though the
        ' lookup is made on Form.
        GetType(Form).GetMethod(handler, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(mForm, {e})
    End Sub

    <Fact>
    Public Sub LoadBuildsEveryPage()
        For Each name In {"mComplexBar", "mComplexList", "mComplexProperties", "mModulesList", "mBuildCosts", "mMap",
                          "mWareList", "mWareProperties", "mFactionList", "mFactionProperties", "mDiplomacyList", "mDiplomacyProperties",
                          "mShipList", "mShipProperties", "mShipComparison", "mMilitaryList", "mEquipModsList", "mEquipModsProperties",
                          "mTerraformingList", "mTerraformingProperties", "mDlcPanel"}
            ' The name is passed as the message, so a failure names the page that was not built.
            Assert.True(GetType(Form_Main).GetProperty(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(mForm) IsNot Nothing, name)
        Next
    End Sub

    <Fact>
    Public Sub FontAndColumnWidthKeysStayWithinTheirBounds()
        For i = 1 To 6
            Raise("OnKeyUp", New KeyEventArgs(Keys.Control Or Keys.Add))
        Next
        ' The presses beyond the limit show the size clamping at 12 points, and the next six at 8.
        Assert.Equal(12.0F, mForm.Font.Size)
        For i = 1 To 6
            Raise("OnKeyUp", New KeyEventArgs(Keys.Control Or Keys.OemMinus))
        Next
        Assert.Equal(8.0F, mForm.Font.Size)

        For i = 1 To 50
            Raise("OnKeyUp", New KeyEventArgs(Keys.Control Or Keys.Shift Or Keys.Left))
        Next
        Assert.Equal(5.0F, ui_draw.uiColumnWidthFactor)
        For i = 1 To 50
            Raise("OnKeyUp", New KeyEventArgs(Keys.Control Or Keys.Shift Or Keys.Right))
        Next
        ' The test leaves the shared factor at its lower bound of 0.5.
        Assert.Equal(0.5F, ui_draw.uiColumnWidthFactor)
    End Sub

    <Fact>
    Public Sub ClosingSavesTheWindowAndTheGameFolder()
        Dim program As String = GetType(main).Assembly.GetName.Name
        ' Clearing DataPath first means the assertion below can pass only if OnClosed wrote it.
        SaveSetting(program, "Settings", "DataPath", "")
        mForm.Width = 1111
        Raise("OnClosed", EventArgs.Empty)
        Assert.Equal(StubGame.Folder, GetSetting(program, "Settings", "DataPath"))
        Assert.Equal("1111", GetSetting(program, "MainForm", "Width"))
    End Sub

End Class
