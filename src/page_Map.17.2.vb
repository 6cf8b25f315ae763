' Gathers pen-and-path pairs into a list for a map page, paints them in the order they were added,
' and then releases them.
Imports System.IO
Imports System.IO.Compression
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

Partial Public Class page_Map
    Inherits ui_Page_Template

#Region "Delegates"
    Public Delegate Sub StatonRelocatedEventHandler(station As xml_node, sector As xml_node, location As PointF)
    Public Delegate Sub FilterOrSearchDisabledEventHandler()
#End Region

#Region "Paths"
    Partial Private Class RenderPaths

        ''' <summary>
        ''' Each call wraps its arguments in a new RenderPath appended to Paths, so later paths draw
        ''' over earlier ones.
        ''' </summary>
        Public Sub AddPath(pen As Pen, path As GraphicsPath, Optional ByVal objectId As String = Nothing, Optional ByVal tag As String = Nothing, Optional ByVal clipRect As Rectangle = Nothing)
            Paths.Add(New RenderPath(pen, path, objectId, tag, clipRect))
        End Sub

        ''' <summary>
        ''' Hands g unchanged to each RenderPath's own Paint, in list order.
        ''' </summary>
        Public Sub Paint(g As Object)
            For Each p As RenderPath In Paths
                p.Paint(g)
            Next
        End Sub

        ''' <summary>
        ''' Must be the last call on the instance: it disposes every stored path and sets Paths to
        ''' Nothing.
        ''' </summary>
        Public Sub Dispose()
            For Each p As RenderPath In Paths
                p.Dispose()
            Next
            Paths.Clear()
            Paths = Nothing
        End Sub
    End Class
#End Region

End Class
