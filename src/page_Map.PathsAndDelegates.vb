Imports System.Runtime.CompilerServices

Partial Public Class page_Map
    Inherits ui_Page_Template

    Partial Private Class RenderPaths

        Sub AddPath(pen As Pen, path As Drawing2D.GraphicsPath, Optional objectId As String = Nothing, Optional tag As String = Nothing, Optional clipRect As Rectangle = Nothing)
            Paths.Add(New RenderPath(pen, path, objectId, tag, clipRect))
        End Sub

        ''' <summary>
        ''' Draws every path in insertion order, so later paths overlay earlier ones.
        ''' </summary>
        Sub Paint(g As Object)
            For Each path As RenderPath In Paths
                path.Paint(g)
            Next
        End Sub

        ''' <summary>
        ''' Each path is disposed before the list is cleared; the list is then Nothing, so AddPath
        ''' and Paint cannot be used afterwards.
        ''' </summary>
        Sub Dispose()
            For Each p In Paths
                p.Dispose()
            Next
            Paths.Clear()
            Paths = Nothing
        End Sub

    End Class

    Public Delegate Sub FilterOrSearchDisabledEventHandler()

    Public Delegate Sub StatonRelocatedEventHandler(station As xml_node, sector As xml_node, location As PointF)

End Class
