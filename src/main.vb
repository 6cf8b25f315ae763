''' <summary>
''' Program core: the game folder, its catalog index and the globals that the modules share.
''' </summary>
Public Module main

    ''' <summary>
    ''' Templates of macro classes: parse_xml_data starts a macro whose "class" is listed here as a clone of it.
    ''' </summary>
    Public Defaults As New Collection

    ''' <summary>
    ''' Savegame ids are written as "[0x1a2b]"; this returns the hex digits alone, Nothing for Nothing.
    ''' </summary>
    Public Function Helper_Get_ID(ByVal id As String) As String
        If id Is Nothing Then Return Nothing
        Return id.Replace("[0x", "").Replace("]", "").Trim
    End Function

End Module
