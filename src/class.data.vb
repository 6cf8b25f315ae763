''' <summary>
''' Plain record of one data file's fields; only Latest is given an explicit default, False.
''' </summary>
Public Class data_File
    Public Id As String
    Public Name As String
    Public Path As String
    Public Storage As String
    Public Size As Long
    Public Offset As Long
    Public PatchId As String
    Public Latest As Boolean = False
End Class
