''' <summary>
''' Field-only record for one stored data entry; Latest starts False.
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
