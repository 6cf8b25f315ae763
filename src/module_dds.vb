Imports System.IO
Imports System.IO.Compression
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

''' <summary>
''' Pictures from the game's textures. The game packs its interface pictures as DDS files under
''' assets\fx\gui\textures, one folder per kind, each file named after the macro it shows, and
''' stores them either plain (.dds) or gzip-compressed (.gz). The Pfim package decodes the DDS.
''' </summary>
Public Module module_dds

    Private Const TexturesFolder As String = "assets\fx\gui\textures\"

    ''' <summary>
    ''' Returns the picture of a macro (a ship macro, or the component of a ware) as a new Bitmap
    ''' that the caller disposes, or Nothing when the game holds none for that name or its pixel
    ''' format has no Bitmap counterpart.
    ''' </summary>
    Public Function DDS_GetBitmap(name As String) As Bitmap
        If name Is Nothing Then Return Nothing

        For Each file As data_File In data.data_GetDataFiles(TexturesFolder)
            If LCase(file.Name) <> LCase(name) & ".dds" AndAlso LCase(file.Name) <> LCase(name) & ".gz" Then Continue For

            Dim bytes() As Byte = data.data_GetBytes(file)

            Dim stream As Stream = New MemoryStream(bytes)
            ' A gzip stream starts with 1F 8B.
            If bytes.Length > 2 AndAlso bytes(0) = &H1F AndAlso bytes(1) = &H8B Then stream = New GZipStream(stream, CompressionMode.Decompress)

            Using stream
                Dim image As Global.Pfim.IImage = Global.Pfim.Pfim.FromStream(stream)
                Dim format As PixelFormat
                Select Case image.Format
                    Case Global.Pfim.ImageFormat.Rgba32 : format = PixelFormat.Format32bppArgb
                    Case Global.Pfim.ImageFormat.Rgb24 : format = PixelFormat.Format24bppRgb
                    Case Global.Pfim.ImageFormat.R5g6b5 : format = PixelFormat.Format16bppRgb565
                    Case Global.Pfim.ImageFormat.R5g5b5 : format = PixelFormat.Format16bppRgb555
                    Case Global.Pfim.ImageFormat.R5g5b5a1 : format = PixelFormat.Format16bppArgb1555
                    Case Else : Return Nothing
                End Select

                ' Pfim's rows are laid out as the Bitmap's (blue first), but their strides may differ.
                Dim bmp As New Bitmap(image.Width, image.Height, format)
                Dim locked As BitmapData = bmp.LockBits(New Rectangle(0, 0, image.Width, image.Height), ImageLockMode.WriteOnly, format)
                For row As Integer = 0 To image.Height - 1
                    Marshal.Copy(image.Data, row * image.Stride, locked.Scan0 + row * locked.Stride, Math.Min(image.Stride, locked.Stride))
                Next
                bmp.UnlockBits(locked)
                Return bmp
            End Using
        Next

        Return Nothing
    End Function

End Module
