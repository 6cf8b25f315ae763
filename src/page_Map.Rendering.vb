Imports System.Drawing.Drawing2D
Imports System.Windows.Forms.VisualStyles.VisualStyleElement

Partial Public Class page_Map
    Inherits ui_Page_Template

#Region "Variables"
#End Region

#Region "Objects"

#End Region

#Region "Rendering"
    Private Sub Rendering()
        ' try avoid render recursive
        If Container IsNot Nothing AndAlso mMapDrawing = False Then
            mMapDrawing = True
            Dim tTarget As Graphics = Nothing
            Try

                Dim tStart As New Stopwatch
                tStart.Start()

                Dim tContext As BufferedGraphicsContext
                Dim tBuffer As BufferedGraphics
                Dim tGraph As Graphics
                Dim tRect As Rectangle

                tRect = Container.ClientRectangle
                ' Uses the control's full Height rather than the client height, so the buffer covers
                ' the whole control.
                tRect.Height = Container.Height

                Try
                    tContext = BufferedGraphicsManager.Current
                    tTarget = Container.CreateGraphics()
                    tBuffer = tContext.Allocate(tTarget, tRect)
                    tGraph = tBuffer.Graphics
                Catch ex As Exception
                    Return
                End Try

                tGraph.CompositingQuality = CompositingQuality.HighQuality
                tGraph.SmoothingMode = SmoothingMode.AntiAlias
                ' Clearing first removes everything left from the previous frame before the layers are
                ' drawn again.
                tGraph.Clear(mBackColor)

                Dim tTopQueue As New Collection
                For Each tBufferObject In mRenderBuffer
                    If TypeOf (tBufferObject) Is Bitmap Then
                        Dim tBitmap = CType(tBufferObject, Bitmap)
                        If tBitmap.Tag = "non-movable" Then
                            tGraph.DrawImage(tBitmap, 0, 0)
                        Else
                            ' With an offset of (40, -10), the bitmap's top-left corner lands at (40,
                            ' -10).
                            tGraph.DrawImage(tBitmap, mMouseMoveOffsetX, mMouseMoveOffsetY)
                        End If
                    ElseIf TypeOf (tBufferObject) Is RenderSvg Then
                        CType(tBufferObject, RenderSvg).Paint(tGraph, Nothing, Nothing)
                    ElseIf TypeOf (tBufferObject) Is RenderSector Then
                        CType(tBufferObject, RenderSector).Paint(tGraph)
                    ElseIf TypeOf (tBufferObject) Is RenderSectorObject Then
                        Dim tSectorObject = CType(tBufferObject, RenderSectorObject)
                        ' A sector object is held back only when it has highlight objects and is the
                        ' tracked one; otherwise it is painted where it sits in the buffer.
                        If tSectorObject.HaveHighlightObjects And tSectorObject.ObjectId = mTrackedSectorObject Then
                            tTopQueue.Add(tSectorObject)
                        Else
                            tSectorObject.Paint(tGraph)
                        End If
                    ElseIf TypeOf (tBufferObject) Is RenderString Then
                        CType(tBufferObject, RenderString).Paint(tGraph)
                    ElseIf TypeOf (tBufferObject) Is RenderStrings Then
                        CType(tBufferObject, RenderStrings).Paint(tGraph)
                    ElseIf TypeOf (tBufferObject) Is RenderPath Then
                        Dim tPathObject = CType(tBufferObject, RenderPath)
                        ' Paths without an ObjectId are never held back.
                        If tPathObject.ObjectId IsNot Nothing Then
                            If tPathObject.ObjectId = mTrackedSectorObject Then
                                tTopQueue.Add(tPathObject)
                            Else
                                tPathObject.Paint(tGraph)
                            End If
                        Else
                            tPathObject.Paint(tGraph)
                        End If
                    ElseIf TypeOf (tBufferObject) Is RenderPaths Then
                        CType(tBufferObject, RenderPaths).Paint(tGraph)
                    End If
                Next

                ' Held-back items keep their buffer order among themselves but land above everything
                ' else.
                For Each tTopObject In tTopQueue
                    tTopObject.Paint(tGraph)
                Next

                tBuffer.Render(tTarget)
                tGraph.Dispose()
                tBuffer.Dispose()

                tStart.Stop()
                Dim elapsedTime As Double = tStart.ElapsedMilliseconds

            Finally
                ' Cleared after the frame has been shown, or when drawing stops early, so the
                ' next call can draw.
                mMapDrawing = False
                If tTarget IsNot Nothing Then tTarget.Dispose()
            End Try
        End If
    End Sub

#End Region

End Class
