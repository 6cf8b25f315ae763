' Paints the map page's station-info side panel and defines the retained render objects the map
' redraws. The panel holds a settings caption, checkbox options, collapsible ware filter groups
' and exclamation flag options. The panel routines share the ByRef dy cursor: each draws its row
' at dy, adds clickable areas to mTrackedItems with a Tag, and then moves dy down, so callers
' stack rows by passing the same variable. The Render classes (RenderSign, RenderSvg, RenderPath,
' RenderString and the RenderSector/RenderSectorObject containers) store geometry when they are
' built. They read mMouseMoveOffsetX/Y, mTrackedSector and mTrackedSectorObject only inside Paint,
' so a built list can be repainted as those page-level shared fields change.
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Partial Public Class page_Map

    Inherits ui_Page_Template

    ''' <summary>
    ''' Draws the black caption band with bold text across the panel width. It then advances dy past
    ''' the band and draws a separator.
    ''' </summary>
    Private Sub Paint_Settings_Caption(g As Graphics,
                                    dx As Integer,
                                    ByRef dy As Integer)

        Dim l_Text As String = Languages.GetText("{1001,2679}")
        Dim l_Rect As Rectangle

        ' This first fill is one pixel taller than the cell, so a black line stays under the
        ' caption row.
        l_Rect = uiGetRectangle(dx, dy, mStationInfoWidth + 2, uiSIZE_CELL_HEIGHT + 1)

        Dim l_SolidBrush As New SolidBrush(Color.Black)
        g.FillRectangle(l_SolidBrush, l_Rect)

        l_Rect = uiGetRectangle(dx, dy, mStationInfoWidth + 2, uiSIZE_CELL_HEIGHT)

        g.FillRectangle(l_SolidBrush, l_Rect)

        uiDRAW_Text(l_Text, g, l_Rect, Color.WhiteSmoke, Color.Black, uiF_BOLD, uiSF_LEFT, False, False)

        ' The advance includes that extra pixel, so the next row starts below the full black band.
        dy += uiSIZE_CELL_HEIGHT + 1

        l_SolidBrush.Dispose()

        ' The separator is placed 4 pixels above the new dy, so it sits inside the lower edge of
        ' the caption band.
        Paint_Separator(g, dx, dy - 4)

    End Sub

    ''' <summary>
    ''' Draws one settings row: a checkbox square at the left and the localized text after it. The
    ''' checkbox is registered as a tracked item whose Tag is the given tag string, so the click can
    ''' be matched to this option. dy always advances one cell, even when the row is not visible.
    ''' </summary>
    Private Sub Paint_Settings_Option(g As Graphics,
                                        dx As Integer,
                                        ByRef dy As Integer,
                                        text As String,
                                        tag As String,
                                        checked As Boolean)

        Dim l_Rect As Rectangle
        Dim l_Trackeditem As uiTRACKED_ITEM = Nothing
        Dim l_RectTracked As Rectangle
        Dim l_SolidBrush As SolidBrush

        ' The row is inset 2 pixels at the top and bottom. It spans from dx to mStationInfoWidth,
        ' so a larger dx gives a narrower row.
        l_Rect = uiGetRectangle(dx, dy + 2, mStationInfoWidth - dx, uiSIZE_CELL_HEIGHT - 4)
        ' This is a full-width strip at y = 0; tracked items are added only when their rectangle
        ' does not overlap it.
        l_RectTracked = uiGetRectangle(dx, 0, mStationInfoWidth, uiSIZE_CELL_HEIGHT)
        l_SolidBrush = New SolidBrush(mBackColor)

        ' Rows outside the visible clip are neither drawn nor registered, but the dy advance below
        ' still runs so later rows keep their positions.
        If RectangleF.Intersect(g.VisibleClipBounds, l_Rect).IsEmpty = False Then

            g.FillRectangle(l_SolidBrush, l_Rect)

            l_Rect.X += 5
            ' The checkbox occupies a square of cell height minus 5, starting 5 pixels in from dx.
            l_Rect.Width = uiSIZE_CELL_HEIGHT - 5

            l_Trackeditem = uiDRAW_Checkbox(True, checked, g, l_Rect, mBackColor)

            If l_Trackeditem IsNot Nothing Then
                If RectangleF.Intersect(l_RectTracked, l_Rect).IsEmpty Then
                    l_Trackeditem.Tag = tag
                    mTrackedItems.Add(l_Trackeditem)
                End If
            End If

            l_Rect.X += uiSIZE_CELL_HEIGHT
            ' The label starts one cell to the right of the checkbox start and ends 4 pixels short
            ' of the panel edge.
            l_Rect.Width = mStationInfoWidth - uiSIZE_CELL_HEIGHT - 4 - dx

            g.FillRectangle(l_SolidBrush, l_Rect)

            uiDRAW_Text(Languages.GetText(text), g, l_Rect, mForeColor, mBackColor, uiF_NORMAL, uiSF_LEFT, False, False)

        End If

        dy += uiSIZE_CELL_HEIGHT

        l_SolidBrush.Dispose()

    End Sub


    ''' <summary>
    ''' Draws each ware group from mWaresGroups as a header row (collapser and centered name). When
    ''' the group is open, one indented row per ware follows it. A group's open/closed state is read
    ''' from mGroupsState and written back with SetGroup on every paint. dy advances by one cell per
    ''' header and per ware row, whether or not the row is visible.
    ''' </summary>
    Private Sub Paint_Filter_Groups(g As Graphics,
                                               dx As Integer,
                                               ByRef dy As Integer)

        ' With no groups loaded, nothing is drawn and dy is left unchanged.
        If mWaresGroups Is Nothing Then Return

        Dim l_Rect As Rectangle = Nothing

        Dim l_Trackeditem As uiTRACKED_ITEM = Nothing

        Dim l_RectTracked As Rectangle

        l_RectTracked = uiGetRectangle(dx, 0, mStationInfoWidth, uiSIZE_CELL_HEIGHT)

        Dim l_Groupstate As Boolean = True
        Dim l_GroupId As String = Nothing

        For Each l_Group As uiGROUP In mWaresGroups

            ' A group missing from mGroupsState defaults to True, which hides its items; new
            ' groups therefore start collapsed.
            l_Groupstate = True
            l_GroupId = l_Group.Id

            If mGroupsState.Contains(l_GroupId) Then l_Groupstate = mGroupsState.Item(l_GroupId).state

            SetGroup(l_GroupId, l_Groupstate, False)

            ' The collapser button is a fixed 12-pixel-wide box at the left of the header row.
            l_Rect = uiGetRectangle(dx, dy + 2, 12, uiSIZE_CELL_HEIGHT - 4)

            If RectangleF.Intersect(g.VisibleClipBounds, l_Rect).IsEmpty = False Then

                l_Trackeditem = uiDRAW_Collapser(True, l_Groupstate, g, l_Rect, Color.Transparent)

                If l_Trackeditem IsNot Nothing Then
                    If RectangleF.Intersect(l_RectTracked, l_Rect).IsEmpty Then
                        ' The collapser's Tag is the group Id, which ties the tracked item back to
                        ' the entry in mGroupsState.
                        l_Trackeditem.Tag = l_GroupId
                        mTrackedItems.Add(l_Trackeditem)
                    End If
                End If
            End If

            ' The name rectangle spans the whole row, including the collapser column, and the text
            ' is centered over it.
            l_Rect = uiGetRectangle(dx, dy, mStationInfoWidth - dx, uiSIZE_CELL_HEIGHT)

            If RectangleF.Intersect(g.VisibleClipBounds, l_Rect).IsEmpty = False Then

                uiDRAW_Text(Languages.GetText(l_Group.Tag("name")), g, l_Rect,
                            Color.WhiteSmoke, Color.Transparent,
                            uiF_BOLD, uiSF_CENTER)

            End If

            dy += uiSIZE_CELL_HEIGHT

            Paint_Separator(g, dx, dy)

            ' Wares are listed only when the state is False. For example, a state of True or an
            ' empty group gives just the header and one separator.
            If Not l_Groupstate And l_Group.Items.Count <> 0 Then
                For Each l_Item As xml_node In l_Group.Items
                    ' Ware rows are indented 12 pixels, the width of the collapser column, so
                    ' names line up under the header text.
                    l_Rect = uiGetRectangle(dx + 12, dy, mStationInfoWidth - dx - 12, uiSIZE_CELL_HEIGHT)
                    l_Trackeditem = Paint_Filter_Ware(g, l_Rect, l_Item)
                    If l_Trackeditem IsNot Nothing Then
                        If RectangleF.Intersect(l_RectTracked, l_Rect).IsEmpty Then
                            mTrackedItems.Add(l_Trackeditem)
                        End If
                    End If
                    dy += uiSIZE_CELL_HEIGHT
                Next

                Paint_Separator(g, dx, dy)

            End If

        Next

    End Sub

    ''' <summary>
    ''' Draws one ware name and returns its tracked item, styled as Ware with the xml_node itself as
    ''' Tag. It returns Nothing when rectPaint is outside the visible clip, so callers must check
    ''' before adding it.
    ''' </summary>
    Private Function Paint_Filter_Ware(g As Graphics,
                                        rectPaint As Rectangle,
                                        ware As xml_node,
                                        Optional mouseOver As Boolean = False) As uiTRACKED_ITEM

        Dim l_TrackedItem As uiTRACKED_ITEM = Nothing

        Dim l_Text As String = Languages.GetText(ware("name"))
        Dim l_Font As Font = uiF_NORMAL
        Dim l_Color As Color = Color.WhiteSmoke

        ' The analyzed ware is drawn bold in the HotTrack color while analysis is on. This takes
        ' precedence over the mouse-over underline, which applies only to other wares.
        If mSettingsAnalize And ware("id") = mAnalizedWareId Then

            l_Color = SystemColors.HotTrack
            l_Font = uiF_BOLD

        Else

            If mouseOver Then l_Font = uiF_UNDERLINE

        End If

        If RectangleF.Intersect(g.VisibleClipBounds, rectPaint).IsEmpty = False Then

            l_TrackedItem = uiDRAW_Text(l_Text,
                              g, rectPaint,
                              l_Color, mBackColor,
                              l_Font, uiSF_LEFT)

            l_TrackedItem.Style = uiSTYLES_TRACKED_ITEM.Ware
            l_TrackedItem.Tag = ware

        End If

        Return l_TrackedItem

    End Function

    ''' <summary>
    ''' Draws a collapsible block of five exclamation checkboxes for target "player" or "npc". Each
    ''' checkbox's state comes from one character of the matching flags string. Any other target
    ''' returns at once, without drawing or moving dy.
    ''' </summary>
    Private Sub Paint_Exclamations_Options(g As Graphics,
                                        dx As Integer,
                                        ByRef dy As Integer,
                                        target As String)

        Dim l_Exclamations As String
        Dim l_Title As String

        Dim l_Exceptions() As Integer = Nothing

        Select Case target

            Case "player"

                l_Exclamations = stationExclamationsPlayer
                l_Title = "{1001,8342}: {1021,10002}"

            Case "npc"

                l_Exclamations = stationExclamationsNPC
                l_Title = "{1001,8342}: {1001,44}"

            Case Else

                Return

        End Select

        Dim l_Rect As Rectangle
        Dim l_Trackeditem As uiTRACKED_ITEM = Nothing
        Dim l_RectTracked As Rectangle
        Dim l_SolidBrush As SolidBrush
        Dim l_Text As String
        Dim l_Groupstate As Boolean = True
        Dim l_GroupId As String
        Dim l_Expanded As Boolean

        l_Rect = uiGetRectangle(dx, dy + 2, mStationInfoWidth - dx, uiSIZE_CELL_HEIGHT - 4)
        l_RectTracked = uiGetRectangle(dx, 0, mStationInfoWidth, uiSIZE_CELL_HEIGHT)
        l_SolidBrush = New SolidBrush(mBackColor)

        ' The group key includes the target, for example "exclamations npc", so player and NPC
        ' blocks collapse independently in mGroupsState.
        l_GroupId = "exclamations " & target

        ' As with ware groups, an unknown key defaults to True, so the checkbox rows start hidden.
        If mGroupsState.Contains(l_GroupId) Then l_Groupstate = mGroupsState.Item(l_GroupId).state

        SetGroup(l_GroupId, l_Groupstate, False)

        If RectangleF.Intersect(g.VisibleClipBounds, l_Rect).IsEmpty = False Then

            g.FillRectangle(l_SolidBrush, l_Rect)

            l_Rect.X += 5
            l_Rect.Width = uiSIZE_CELL_HEIGHT - 5

            l_Trackeditem = uiDRAW_Collapser(True, l_Groupstate, g, l_Rect, mBackColor)

            If l_Trackeditem IsNot Nothing Then
                If RectangleF.Intersect(l_RectTracked, l_Rect).IsEmpty Then
                    l_Trackeditem.Tag = l_GroupId
                    mTrackedItems.Add(l_Trackeditem)
                End If
            End If

            l_Rect.X += uiSIZE_CELL_HEIGHT
            ' The title width is computed from the panel width without subtracting dx.
            l_Rect.Width = mStationInfoWidth - uiSIZE_CELL_HEIGHT - 4

            uiDRAW_Text(Languages.GetText(l_Title), g, l_Rect, mForeColor, mBackColor, uiF_NORMAL, uiSF_LEFT)

        End If

        ' dy advances past the title row even when it was clipped, so the checkbox rows below keep
        ' their positions.
        dy += uiSIZE_CELL_HEIGHT

        If Not l_Groupstate Then

            ' Indices 0 to 4 pick both the label from stationExclamationsText and the flag
            ' character; an index listed in l_Exceptions would be skipped.
            For index = 0 To 4

                If (l_Exceptions Is Nothing OrElse Not l_Exceptions.Contains(index)) Then

                    l_Text = Languages.GetText(stationExclamationsText(index))

                    l_Expanded = True

                    ' Each character is converted to Boolean by VB's string conversion, so "0" is
                    ' unchecked and "1" is checked. An index past the end of the string stays
                    ' checked. For example, flags "10" give rows 0 and 2 to 4 checked and row 1
                    ' unchecked.
                    If index <= l_Exclamations.Length - 1 Then l_Expanded = (l_Exclamations.Chars(index).ToString)

                    ' Checkbox rows are indented by one cell plus 5 pixels, which places them
                    ' under the title text rather than under the collapser.
                    l_Rect = uiGetRectangle(dx + uiSIZE_CELL_HEIGHT + 5, dy + 2, mStationInfoWidth - dx - uiSIZE_CELL_HEIGHT - 5, uiSIZE_CELL_HEIGHT - 4)

                    If RectangleF.Intersect(g.VisibleClipBounds, l_Rect).IsEmpty = False Then

                        g.FillRectangle(l_SolidBrush, l_Rect)

                        l_Rect.Width = uiSIZE_CELL_HEIGHT - 5

                        l_Trackeditem = uiDRAW_Checkbox(True, l_Expanded, g, l_Rect, mBackColor)

                        If l_Trackeditem IsNot Nothing Then
                            If RectangleF.Intersect(l_RectTracked, l_Rect).IsEmpty Then
                                ' The Tag appends the index to the group key, for example
                                ' "exclamations player 3", so one string names both the block and
                                ' the flag.
                                l_Trackeditem.Tag = l_GroupId & " " & index.ToString
                                mTrackedItems.Add(l_Trackeditem)
                            End If
                        End If

                        l_Rect.X += uiSIZE_CELL_HEIGHT
                        ' The label runs from just after the checkbox to the panel's right edge.
                        l_Rect.Width = mStationInfoWidth - l_Rect.X

                        uiDRAW_Text(Languages.GetText(l_Text), g, l_Rect, mForeColor, mBackColor, uiF_NORMAL, uiSF_LEFT)

                    End If

                    dy += uiSIZE_CELL_HEIGHT

                End If

            Next

        End If

        l_SolidBrush.Dispose()

    End Sub


    ''' <summary>
    ''' Holds one state icon with its map rectangle and an optional scale. It redraws the icon with
    ''' the current pan offset and, when asked, a highlight shift.
    ''' </summary>
    Private Class RenderSign

        Private Sign As uiSTYLES_STATE_ICON
        Private RectPaint As Rectangle
        Private ScaleFactor As Single

        Public Sub New(sign As uiSTYLES_STATE_ICON,
                       rectPaint As Rectangle,
                       scaleFactor As Single)

            Me.Sign = sign
            Me.RectPaint = rectPaint
            Me.ScaleFactor = scaleFactor

        End Sub

        Public Sub Paint(g As Graphics, Optional highlighted As Boolean = False)

            If Me.Sign = uiSTYLES_STATE_ICON.NONE Then Return

            Dim l_Rect As Rectangle = Me.RectPaint

            ' A ScaleFactor of 0 means no scaling. Otherwise the offset is divided by the scale
            ' because ScaleTransform multiplies it back. For example, scale 2 and offset 10 move
            ' the rectangle 5 units, which lands 10 pixels away on screen.
            If Me.ScaleFactor = 0 Then
                l_Rect.Offset(mMouseMoveOffsetX, mMouseMoveOffsetY)
            Else
                l_Rect.Offset(mMouseMoveOffsetX / Me.ScaleFactor, mMouseMoveOffsetY / Me.ScaleFactor)
            End If

            ' The highlight shift is added after the scaled offset, so under ScaleTransform it is
            ' also multiplied by the scale.
            If highlighted Then
                l_Rect.X += mHighlightRectValue
                l_Rect.Y += mHighlightRectValue
            End If

            If Me.ScaleFactor <> 0 Then

                g.ScaleTransform(Me.ScaleFactor, Me.ScaleFactor)

            End If

            uiDRAW_StateIcon(Me.Sign, g, l_Rect, Color.Transparent, False)

            ' ResetTransform clears the whole transform of g, not only this scale, so callers
            ' cannot keep a transform across a scaled sign.
            If Me.ScaleFactor <> 0 Then

                g.ResetTransform()

            End If

        End Sub

        Public Sub Dispose()

        End Sub

    End Class


    ''' <summary>
    ''' Holds one SVG icon from SVGImages with its rectangle, rotation, color and optional fixed
    ''' colors. Its Paint returns True when this icon matched the tracked sector or sector object.
    ''' </summary>
    Private Class RenderSvg

        Private SvgId As String
        Private RectPaint As Rectangle
        Private Angle As Single
        Private ForeColor As Color
        Private ConstColors() As String
        Public UseHighlight As Boolean
        Private Tag As String

        Public Sub New(svgId As String, rectPaint As Rectangle, angle As Single, foreColor As Color, Optional useHighlight As Boolean = False, Optional constColors() As String = Nothing, Optional tag As String = Nothing)

            Me.SvgId = svgId
            Me.RectPaint = rectPaint
            Me.Angle = angle
            Me.ForeColor = foreColor
            Me.UseHighlight = useHighlight
            Me.ConstColors = constColors
            Me.Tag = tag

        End Sub

        ''' <summary>
        ''' Which branch applies depends on which argument is given. A sector object id compares
        ''' with mTrackedSectorObject; otherwise a sector name compares with mTrackedSector; when
        ''' neither matches, the icon is dimmed to alpha 25. Without UseHighlight, the icon keeps
        ''' ForeColor and the function returns False.
        ''' </summary>
        Public Function Paint(g As Graphics, Optional trackedSector As String = Nothing, Optional trackedSectorObject As String = Nothing) As Boolean

            Dim l_Rect As Rectangle = Me.RectPaint
            Dim l_Svg As svg = SVGImages.Item(Me.SvgId)
            Dim l_Foreolor As Color = Me.ForeColor
            Dim l_Highlight As Boolean = False
            Dim l_Return As Boolean = False

            If Me.UseHighlight Then

                l_Highlight = True

                If trackedSectorObject IsNot Nothing Then

                    If mTrackedSectorObject IsNot Nothing AndAlso mTrackedSectorObject = trackedSectorObject Then

                        ' A matched object grows by mHighlightRectValue on every side and turns
                        ' Wheat. For example, with a value of 3, the rectangle (10, 10, 20, 20)
                        ' becomes (7, 7, 26, 26).
                        l_Rect.X -= mHighlightRectValue
                        l_Rect.Y -= mHighlightRectValue
                        l_Rect.Width += mHighlightRectValue * 2
                        l_Rect.Height += mHighlightRectValue * 2
                        l_Foreolor = Color.Wheat
                        l_Return = True
                    End If

                ElseIf trackedSector IsNot Nothing And mTrackedSector IsNot Nothing AndAlso mTrackedSector = trackedSector Then

                    l_Foreolor = Color.FromArgb(255, Me.ForeColor)
                    l_Return = True

                Else

                    ' This dimming applies only on the sector path. An object id that does not
                    ' match keeps the icon at full ForeColor.
                    l_Foreolor = Color.FromArgb(25, Me.ForeColor)

                End If

            End If

            If Tag = "relocated_station" Then

                ' A "relocated_station" icon is centered on mMouseLocation before the pan offset
                ' is added, so it follows the pointer.
                l_Rect.Location = New Point(mMouseLocation.X - (l_Rect.Width / 2), mMouseLocation.Y - (l_Rect.Height / 2))

            End If

            l_Rect.Offset(mMouseMoveOffsetX, mMouseMoveOffsetY)

            ' An icon outside the clip returns False even if it matched, so callers see a
            ' highlight only for icons that were actually drawn.
            If RectangleF.Intersect(g.VisibleClipBounds, l_Rect).IsEmpty Then

                Return False

            End If

            uiDRAW_SVG(True, l_Svg, ImageLayout.Zoom, g, l_Rect, Color.Transparent, l_Foreolor, l_Highlight, Me.ConstColors, Me.Angle)

            Return l_Return

        End Function

        Public Sub Dispose()

        End Sub

    End Class

    ''' <summary>
    ''' Groups the SVG icons and signs of one sector and paints them in insertion order. Every SVG
    ''' is compared by SectorName, and signs are drawn without the highlight shift.
    ''' </summary>
    Private Class RenderSector

        Private SectorName As String
        Private RenderedObjects As Collection
        Public Highlighted As Boolean
        Public Sub New(sectorName As String)

            Me.SectorName = sectorName
            Me.RenderedObjects = New Collection
            Me.Highlighted = False

        End Sub

        Public Sub AddSvgImage(svgId As String, rectPaint As Rectangle, angle As Single, foreColor As Color, Optional useHighlight As Boolean = False, Optional constColors() As String = Nothing)
            Me.RenderedObjects.Add(New RenderSvg(svgId, rectPaint, angle, foreColor, useHighlight, constColors))
        End Sub

        Public Sub addSign(sign As uiSTYLES_STATE_ICON,
                           rectPaint As Rectangle,
                           scaleFactor As Single)

            Me.RenderedObjects.Add(New RenderSign(sign, rectPaint, scaleFactor))

        End Sub

        Public Sub Paint(g As Graphics)

            Dim l_Highlight As Boolean = False
            Dim l_RenderSvg As RenderSvg

            For Each l_Item In Me.RenderedObjects

                If TypeOf l_Item Is RenderSvg Then

                    l_RenderSvg = l_Item
                    l_Highlight = l_RenderSvg.Paint(g, Me.SectorName, Nothing)

                    ' Highlighted takes the result of the last highlight-enabled SVG in the list,
                    ' so with several such icons, a later miss overwrites an earlier match.
                    If l_RenderSvg.UseHighlight Then Me.Highlighted = l_Highlight

                ElseIf TypeOf l_Item Is RenderSign Then

                    CType(l_Item, RenderSign).Paint(g, False)

                End If

            Next

        End Sub

        Public Sub Dispose()

            For Each l_Item In Me.RenderedObjects

                ' Items are stored in an untyped Collection, so Dispose is called late-bound on
                ' each one; RenderSign and RenderSvg accept it as a no-op.
                l_Item.Dispose()

            Next

            Me.RenderedObjects.Clear()
            Me.RenderedObjects = Nothing

        End Sub

    End Class

    ''' <summary>
    ''' Groups the icons, signs and paths of one sector object under ObjectId. Paint compares SVGs
    ''' with mTrackedSectorObject, and signs use the highlight state found in the same pass.
    ''' </summary>
    Private Class RenderSectorObject

        Public ObjectId As String
        Private RenderedObjects As Collection
        Public HaveHighlightObjects As Boolean
        Public Highlighted As Boolean
        Public Sub New(objectId As String)

            Me.ObjectId = objectId
            Me.RenderedObjects = New Collection
            Me.HaveHighlightObjects = False
            Me.Highlighted = False

        End Sub

        Public Sub AddSvgImage(svgId As String, rectPaint As Rectangle, angle As Single, foreColor As Color, Optional useHighlight As Boolean = False, Optional constColors() As String = Nothing)

            Me.RenderedObjects.Add(New RenderSvg(svgId, rectPaint, angle, foreColor, useHighlight, constColors))

            ' HaveHighlightObjects becomes True once any highlight-enabled SVG is added, and
            ' nothing here resets it.
            If useHighlight Then Me.HaveHighlightObjects = True

        End Sub

        Public Sub addSign(sign As uiSTYLES_STATE_ICON,
                           rectPaint As Rectangle,
                           scaleFactor As Single)

            Me.RenderedObjects.Add(New RenderSign(sign, rectPaint, scaleFactor))

        End Sub

        Public Sub AddPath(pen As Pen,
                           path As GraphicsPath,
                           Optional objectId As String = Nothing)

            Me.RenderedObjects.Add(New RenderPath(pen, path, objectId))

        End Sub

        Public Sub Paint(g As Graphics)

            Dim l_Highlight As Boolean = False
            Dim l_RenderSvg As RenderSvg

            ' Order matters here. A sign added after a highlight-enabled SVG gets this pass's
            ' Highlighted value, while a sign added before it gets the value left from the
            ' previous Paint.
            For Each l_Item In Me.RenderedObjects

                If TypeOf l_Item Is RenderSvg Then

                    l_RenderSvg = l_Item
                    l_Highlight = l_RenderSvg.Paint(g, Nothing, Me.ObjectId)

                    If l_RenderSvg.UseHighlight Then Me.Highlighted = l_Highlight

                ElseIf TypeOf l_Item Is RenderPath Then

                    ' Paths are painted only while both pan offsets are zero; during any offset,
                    ' the object shows just its icons and signs.
                    If mMouseMoveOffsetX = 0 And mMouseMoveOffsetY = 0 Then
                        CType(l_Item, RenderPath).Paint(g)
                    End If

                ElseIf TypeOf l_Item Is RenderSign Then

                    CType(l_Item, RenderSign).Paint(g, Me.Highlighted)

                End If

            Next

        End Sub

        ''' <summary>
        ''' The collection is dropped after disposal, so Add or Paint after Dispose is not possible
        ''' on this instance.
        ''' </summary>
        Public Sub Dispose()

            For Each l_Item In Me.RenderedObjects

                l_Item.Dispose()

            Next

            Me.RenderedObjects.Clear()
            Me.RenderedObjects = Nothing

        End Sub

    End Class

    ''' <summary>
    ''' Holds one label with its rectangle, font and format, and draws it in WhiteSmoke shifted by
    ''' the current pan offset.
    ''' </summary>
    Private Class RenderString

        Private Text As String
        Private RectPaint As RectangleF
        Private Font As Font
        Private StringFormat As StringFormat
        Public Sub New(text As String, rectPaint As RectangleF, font As Font, stringFormat As StringFormat)
            Me.Text = text
            Me.RectPaint = rectPaint
            Me.Font = font
            Me.StringFormat = stringFormat
        End Sub

        Public Sub Paint(g As Graphics)

            Dim l_Rect As RectangleF = Me.RectPaint
            Dim l_SolidBrush As SolidBrush

            ' The offset is applied to a copy, so the stored rectangle stays in map coordinates
            ' for the next Paint.
            l_Rect.Offset(mMouseMoveOffsetX, mMouseMoveOffsetY)

            If RectangleF.Intersect(g.VisibleClipBounds, l_Rect).IsEmpty = False Then

                l_SolidBrush = New SolidBrush(Color.WhiteSmoke)

                g.DrawString(Me.Text, Me.Font, l_SolidBrush, l_Rect, Me.StringFormat)

                l_SolidBrush.Dispose()

            End If

        End Sub

        Public Sub Dispose()

            ' Dispose only clears the references; the font and format are not disposed here, so
            ' their lifetime stays with whoever supplied them.
            Me.Font = Nothing
            Me.StringFormat = Nothing

        End Sub

    End Class

    ''' <summary>
    ''' A list of labels painted in insertion order; after Dispose, Content is Nothing.
    ''' </summary>
    Private Class RenderStrings
        Public Content As List(Of RenderString)

        Public Sub New()
            Me.Content = New List(Of RenderString)
        End Sub

        Public Sub AddString(text As String, rectPaint As RectangleF, font As Font, stringFormat As StringFormat)
            Me.Content.Add(New RenderString(text, rectPaint, font, stringFormat))
        End Sub

        Public Sub Paint(g As Graphics)
            For Each item In Me.Content
                item.Paint(g)
            Next
        End Sub

        Public Sub Dispose()
            For Each item In Me.Content
                item.Dispose()
            Next
            Me.Content.Clear()
            Me.Content = Nothing
        End Sub
    End Class

    ''' <summary>
    ''' Holds a cloned pen and path for one outline or area. Paint draws it in one of several styles
    ''' chosen by Tag, and enlarges it twice over in Wheat when ObjectId is the tracked sector
    ''' object.
    ''' </summary>
    Private Class RenderPath

        Private Pen As Pen
        Private Path As GraphicsPath
        Private Tag As String
        Public ObjectId As String
        Private ClipRect As Rectangle
        Public Sub New(pen As Pen,
                       path As GraphicsPath,
                       Optional objectId As String = Nothing,
                       Optional tag As String = Nothing,
                       Optional clipRect As Rectangle = Nothing)

            ' The constructor clones both objects, so the caller may dispose its own pen and path.
            ' Dispose releases only these clones.
            Me.Pen = pen.Clone
            Me.Path = path.Clone
            Me.ObjectId = objectId
            Me.Tag = tag
            Me.ClipRect = clipRect

        End Sub

        Public Sub Paint(g As Graphics)

            ' Each Paint works on fresh clones, so the scale and pan transforms never change the
            ' stored path or pen.
            Dim l_Path As GraphicsPath = Me.Path.Clone
            l_Path.FillMode = FillMode.Winding
            Dim l_Matrix As New Matrix
            Dim l_Brush As SolidBrush
            Dim l_Pen As Pen = Me.Pen.Clone
            Dim l_Rect As RectangleF

            ' The fill brush takes the hatch background color for hatch pens and the pen color
            ' otherwise.
            If l_Pen.PenType = PenType.HatchFill Then

                Dim l_HatchBrush As HatchBrush = l_Pen.Brush
                l_Brush = New SolidBrush(l_HatchBrush.BackgroundColor)
                l_HatchBrush.Dispose()

            Else

                l_Brush = New SolidBrush(l_Pen.Color)

            End If

            ' The highlight scales the path by 2 and then translates it so its center stays put.
            If Me.ObjectId IsNot Nothing AndAlso mTrackedSectorObject = Me.ObjectId Then

                l_Brush.Color = Color.Wheat
                l_Pen.Color = Color.Wheat

                Dim l_Scale As Single = 2

                l_Matrix.Scale(l_Scale, l_Scale)

                l_Path.Transform(l_Matrix)
                l_Matrix.Reset()

                ' Example: original bounds X 10 and width 20 scale to X 20 and width 40. The shift
                ' is 10 - 20 + (20 - 40) / 2 = -20, giving X 0 and width 40, so the center stays
                ' at 20.
                l_Matrix.Translate(
                    Me.Path.GetBounds.X - l_Path.GetBounds.Left + ((Me.Path.GetBounds.Width - l_Path.GetBounds.Width) / 2),
                    Me.Path.GetBounds.Y - l_Path.GetBounds.Top + ((Me.Path.GetBounds.Height - l_Path.GetBounds.Height) / 2))

                l_Path.Transform(l_Matrix)

                l_Matrix.Reset()

                l_Matrix.Translate(mMouseMoveOffsetX, mMouseMoveOffsetY)

            Else

                l_Matrix.Translate(mMouseMoveOffsetX, mMouseMoveOffsetY)

            End If

            l_Path.Transform(l_Matrix)

            l_Rect = l_Path.GetBounds

            ' A straight horizontal or vertical path has zero width or height, which RectangleF
            ' treats as empty. Forcing 1 keeps such lines from being culled by the intersect test.
            If l_Rect.Width = 0 Then l_Rect.Width = 1

            If l_Rect.Height = 0 Then l_Rect.Height = 1

            If RectangleF.Intersect(g.VisibleClipBounds, l_Rect).IsEmpty = False Then

                Select Case Tag

                    Case "region", "resource_area"

                        Dim l_Cliped As Boolean = False
                        Dim l_ClipRect As Rectangle = Me.ClipRect

                        ' ClipRect defaults to an empty rectangle, which means no clipping. A set
                        ' ClipRect is shifted by the pan offset like the path.
                        If Not l_ClipRect.IsEmpty Then

                            l_ClipRect.Offset(mMouseMoveOffsetX, mMouseMoveOffsetY)

                            g.SetClip(l_ClipRect)

                            l_Cliped = True

                        End If

                        ' Region and resource-area paths drawn with a zero-width pen are filled;
                        ' with any other width, only the outline is drawn.
                        If l_Pen.Width = 0 Then

                            g.FillPath(l_Brush, l_Path)

                        Else

                            g.DrawPath(l_Pen, l_Path)

                        End If

                        If l_Cliped Then

                            g.ResetClip()

                        End If


                    Case "target_location"

                        g.DrawPath(l_Pen, l_Path)

                    Case Else

                        ' Highway paths are outlined only. One whose Tag contains the tracked
                        ' sector name turns WhiteSmoke. When highway guidance is on, a path that
                        ' is neither ring nor matching must intersect mTrackedMapRectange to be
                        ' drawn.
                        If Me.Tag IsNot Nothing AndAlso Me.Tag.Contains("jumphighway") Then

                            If mTrackedSector IsNot Nothing Then

                                If Me.Tag.Contains(mTrackedSector) Then

                                    l_Pen.Color = Color.WhiteSmoke

                                ElseIf mSettingsHighwaysGuidance And Not Me.Tag.Contains("ring") Then

                                    If mTrackedMapRectange.IsEmpty Then

                                        ' Skipping a path jumps to the shared cleanup, so the
                                        ' per-paint clones are still released.
                                        GoTo L_DISPOSE

                                    ElseIf RectangleF.Intersect(mTrackedMapRectange, l_Rect).IsEmpty Then

                                        GoTo L_DISPOSE

                                    End If

                                End If

                            Else

                                If mSettingsHighwaysGuidance And Not Me.Tag.Contains("ring") Then

                                    If mTrackedMapRectange.IsEmpty Then

                                        GoTo L_DISPOSE

                                    ElseIf RectangleF.Intersect(mTrackedMapRectange, l_Rect).IsEmpty Then

                                        GoTo L_DISPOSE

                                    End If

                                End If

                            End If

                            g.DrawPath(l_Pen, l_Path)

                        Else

                            ' A system border whose Tag equals the active extension's Id gets a
                            ' white outline over its fill.
                            If Me.ObjectId = "system_border" Then

                                If Me.Tag IsNot Nothing AndAlso ext.ActiveExtension IsNot Nothing AndAlso ext.ActiveExtension.Id = Me.Tag Then

                                    l_Pen.Color = Color.White

                                End If

                            End If

                            g.FillPath(l_Brush, l_Path)

                            g.DrawPath(l_Pen, l_Path)

                        End If

                End Select

            End If

' Every exit path of Paint reaches this label, which releases the cloned pen and path, the brush
' and the matrix.
L_DISPOSE:

            l_Pen.Dispose()
            l_Brush.Dispose()
            l_Path.Dispose()
            l_Matrix.Dispose()

        End Sub

        Public Sub Dispose()

            Me.Pen.Dispose()
            Me.Path.Dispose()

        End Sub

    End Class

    Partial Private Class RenderPaths

        ''' <summary>
        ''' Each new RenderPaths starts with an empty Paths list.
        ''' </summary>
        Public Sub New()
            Me.Paths = New List(Of RenderPath)
        End Sub

    End Class

End Class
