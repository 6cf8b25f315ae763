' Draws the owner-drawn parts of the program's lists, drop-downs and tooltips with GDI+, and
' returns each drawn part as a uiTRACKED_ITEM (style, hit rectangle, painted rectangle, tag) for
' hit testing and tips. The three group row drawers place columns and SVG buttons from the right
' edge leftwards, and checkbox, signs and logos from the left edge rightwards. The name gets the
' space between them, and each part goes to the primitive drawers for text, state icons, boxes and
' SVG images. Tooltip handler pairs read their rows from ToolTip.Tag: Popup sizes the tooltip and
' Draw paints the same layout. InitFonts replaces the shared fonts but not the sizes fixed at
' module start.
Imports X4Builder.module_faction
Imports X4Builder.module_translate
Imports X4Builder.module_ware
Imports X4Builder.module_svg

Public Module ui_draw

    ''' <summary>
    ''' Until InitFonts runs, all three fonts are the plain system dialog font. InitFonts then
    ''' rebuilds them at the stored size, with the underline and bold variants derived from the new
    ''' normal font.
    ''' </summary>
    Public uiF_NORMAL As Font = SystemFonts.DialogFont
    Public uiF_UNDERLINE As Font = SystemFonts.DialogFont
    Public uiF_BOLD As Font = SystemFonts.DialogFont
    ''' <summary>
    ''' Side in pixels of checkboxes, value boxes and the collapser glyph box; each helper centres
    ''' this box vertically in its row.
    ''' </summary>
    Public Const uiSIZE_CHECKBOX As Integer = 12
    ''' <summary>
    ''' Gap in pixels after each column, after a button strip and after the collapser. It is also
    ''' the starting width of every tooltip column after the first.
    ''' </summary>
    Public Const uiSIZE_SEPARATOR As Integer = 3
    ''' <summary>
    ''' Side of a state icon and of a compatibility mark. A state icon adds a 2 px margin on each
    ''' side, 18 px in all.
    ''' </summary>
    Public Const uiSIZE_ICON As Integer = 14
    Public Const uiSIZE_STAR As Integer = 8
    ''' <summary>
    ''' Left-aligned and trimmed with an ellipsis. uiDRAW_Text switches to this format when centred
    ''' or right-aligned text is wider than its cell, so the start of the text stays visible.
    ''' </summary>
    Public uiSF_LEFT As StringFormat = New StringFormat With {.Trimming = StringTrimming.EllipsisCharacter, .Alignment = StringAlignment.Near, .LineAlignment = StringAlignment.Center}
    Public uiSF_RIGHT As StringFormat = New StringFormat With {.Alignment = StringAlignment.Far, .LineAlignment = StringAlignment.Center}
    Public uiSF_CENTER As StringFormat = New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
    ''' <summary>
    ''' Row height is the font height plus 7 px. These three ReadOnly sizes are computed once, from
    ''' the font present when the module initialises; InitFonts replaces uiF_NORMAL later but does
    ''' not recompute them. A dialog font 13 px high gives rows of 20 px and group rows of 23 px.
    ''' </summary>
    Public ReadOnly uiSIZE_CELL_HEIGHT As Integer = 7 + uiF_NORMAL.Height
    ''' <summary>
    ''' Default cell width, 14 times the font's em size (a size of 9 gives 126 px). Only the
    ''' starting column rectangle uses it; each drawn column then takes its own scaled width.
    ''' </summary>
    Public ReadOnly uiSIZE_CELL_WIDTH As Integer = 14 * uiF_NORMAL.Size
    Public ReadOnly uiSIZE_GROUP_HEIGHT As Integer = uiSIZE_CELL_HEIGHT + uiSIZE_SEPARATOR
    ''' <summary>
    ''' Current sort choice. None is -1; the named methods count up from 0.
    ''' </summary>
    Public uiSORT_METHOD As uiSortMethods = uiSortMethods.None
    Public uiSORT_BALANCE As uiSortMethods = uiSortMethods.Amount
    ''' <summary>
    ''' Multiplier for every column width in the group row drawers, read once from the application
    ''' settings with a default of 1. A column of width 60 drawn with a factor of 1.5 takes 90 px.
    ''' </summary>
    Public uiColumnWidthFactor As Single = CSng(GetSetting(Application.ProductName, "Settings", "ColumnWidthFactor", 1))
    Public uiUseOddEvenFormat As Boolean = True
    ''' <summary>
    ''' mSyncLock serialises the faction colour and relation lookups; mSyncLockCoalitions serialises
    ''' the coalition colours. ui_GetRelationColor calls ui_GetPlayerRelation while it already holds
    ''' mSyncLock. SyncLock is re-entrant on the same thread, so the nested lock does not block.
    ''' </summary>
    Private mSyncLock As New Object
    Private mSyncLockCoalitions As New Object

    Public Enum AnimatorProcess
        None = 0
        Processing = 1
        Result = 2
        Wait = 3
    End Enum

    ''' <summary>
    ''' If values of this enum are serialized, their numbers are what gets stored, so existing
    ''' members must keep their values. The numbers 24 to 29 are not used.
    ''' ToolTipInfoString.SignState carries these values as plain integers and compares them with NONE
    ''' (-1).
    ''' Undefined shares 0 with Produced: a sign that still holds it has not been set to a fault.
    ''' </summary>
    <Serializable>
    Public Enum uiSTYLES_STATE_ICON
        NONE = -1
        Undefined = 0

        '====Производство=====
        Produced = 0
        Stopped = 1
        WaitingForResources = 2
        WaitingForStorages = 3
        NotWorking = 4
        Wrecked = 5
        HasWrecked = 6
        Exclamation = 7
        Warning = 8
        NoManager = 9
        StationDisabled = 10
        SecondaryUnused = 11
        ProductionExclamation = 12
        HasWreckedStorages = 13
        Unused = 14

        '=====Баланс======
        BalancePlus = 15
        BalanceMinus = 16
        Info = 17
        Proccessing = 18

        '========= Оснащение ======
        MilitaryOK = 19
        MilitaryNone = 20
        MilitaryWrecked = 21
        MilitaryAmmunitionOut = 22
        MilitaryDestroyed  = 23

        '========= Флот ============
        ShipOK = 30
        ShipNone = 31
        ShipFailedOrders = 32
        ShipUnssignedCrew = 33
        ShipWrecked  = 34
        ShipAmmunitionOut = 35
        ShipNoOrder = 36
        ShipNoPilot = 37

        '========= Map: sector balance and trade offers ============
        ' The Gray variants mark a sector that holds no best price.
        BalancePlusGray = 38
        BalanceMinusGray = 39
        OfferPlus = 40
        OfferMinus = 41
        OfferPlusGray = 42
        OfferMinusGray = 43

        '========= Tooltip captions ============
        ICON_EXCLAMATION_1 = Exclamation
        ' A neutral grey mark for a caption whose rows carry no sign.
        NCLASS = 45
    End Enum

    ''' <summary>
    ''' Signs of the rows of a production tooltip (ToolTipInfoString.SignState).
    ''' </summary>
    Public Enum enumProductionSignState
        None = uiSTYLES_STATE_ICON.NONE
        Current_Credit = uiSTYLES_STATE_ICON.Info
    End Enum

    ''' <summary>
    ''' Sign of a sector's ware tooltip caption: its balance, or with the select_ variants its
    ''' trade offers.
    ''' </summary>
    Public Enum SignState
        none = uiSTYLES_STATE_ICON.NONE
        add = uiSTYLES_STATE_ICON.BalancePlus
        remove = uiSTYLES_STATE_ICON.BalanceMinus
        select_add = uiSTYLES_STATE_ICON.OfferPlus
        select_remove = uiSTYLES_STATE_ICON.OfferMinus
    End Enum

    ''' <summary>
    ''' Kind of region in a returned uiTRACKED_ITEM. The primitive drawers set their own kind
    ''' (CheckBox, ValueBox, GroupCollapser, Text, StateImage, SVGButton, DropList, UpdateButton, or
    ''' the scroller style passed in). The row drawers retag column cells as GroupColumn and extra
    ''' signs as AddSign.
    ''' </summary>
    Public Enum uiSTYLES_TRACKED_ITEM
        Undefined = 0
        GroupCollapser = 1
        GroupColumn = 2
        CheckBox = 3
        Text = 4
        ValueBox = 5

        'Images
        StateImage = 8
        AddSign = 9

        'List
        DropList = 10
        DropListScrollerTop = 11
        DropListScrollerBottom = 12

        'Info Tab
        UpdateButton = 15
        SVGButton = 16
        ClipboardText = 20

        'Wares
        Ware = 30

        'Factions
        Faction = 40
        FactionLink = 41
        Licence = 42
        Coalition = 45

        'Ships
        Ship = 50
        ShipInfo = 51
        ShipStateExclamation = 52
        ShipsGroupEclamation = 53
        ShipModelLink = 54
        Modification = 60
        ModificationLink = 61

        'Weapons
        Weapon = 70

        'Stations
        StationsBar = 99
        Station = 100
        StationModule = 101
        StationMilitary = 102

        'Map
        Complex = 200
        Sector = 201
        MapTarget = 202
        MapPrimaryObject = 300
        MapSecondaryObject = 301

        'Unclickable items
        Clickable = 400
    End Enum

    ''' <summary>
    ''' Sort choices. Because None is -1, Name is 0 and the rest follow as 1 to 4.
    ''' </summary>
    Public Enum uiSortMethods
        None = -1
        Name
        Id
        Amount
        Balance
        Exist
    End Enum

    ''' <summary>
    ''' One drawn, hit-testable region. TrackRect is the part that reacts: the 12 px box of a
    ''' checkbox, the text extent of a one-row cell, or the 14 px glyph of an icon. DrawRect is the
    ''' whole area painted. Tag carries what the region stands for, which depends on the drawer: the
    ''' column object, a column position, a sign value, a checked flag or an SVG id.
    ''' </summary>
    Public Class uiTRACKED_ITEM
        Public Style As uiSTYLES_TRACKED_ITEM = uiSTYLES_TRACKED_ITEM.Undefined
        Public Tag As Object = Nothing
        Public TrackRect As Rectangle = Nothing
        Public DrawRect As Rectangle = Nothing
        Public Focused As Boolean = False
        Public Tip As String = ""
        Public ToolTip As ToolTip = Nothing
        Public Selected As Boolean = False
        Public BackColor As Color = Nothing
        Public ForeColor As Color = Nothing
        Public ActiveColor As Color = Nothing
        Public Polygon() As PointF = Nothing
        Public SvgId As String = Nothing
        Public Font As Font = uiF_NORMAL
        Public Format As StringFormat = uiSF_LEFT
        ''' <summary>
        ''' uiDraw_GroupItem copies its withSeparator argument onto its name item; every other item
        ''' keeps True.
        ''' </summary>
        Public withSepaarator As Boolean = True
    End Class

    ''' <summary>
    ''' A collapsible list group. Items holds leaf entries (xml_node or other objects with an id) as
    ''' well as nested uiGROUP objects, so groups form a tree.
    ''' </summary>
    Public Class uiGROUP
        Public Id As String
        Public Collapsed As Boolean
        Public Tag As Object
        Public Items As Collection
        Public wareClass As xml_node

        Public Sub New(id As String, collapsed As Boolean, Optional tag As Object = Nothing, Optional wareClass As xml_node = Nothing)
            Me.Id = id
            Me.Collapsed = collapsed
            Me.Tag = tag
            Me.wareClass = wareClass
            Items = New Collection
        End Sub

        ''' <summary>
        ''' Searches this group and, depth first, its nested groups for an entry, and expands every
        ''' group on the way. A nested match returns True, so each enclosing call also clears its
        ''' own Collapsed flag; the search stops at the first match. foundedItem receives a matched
        ''' xml_node, but stays untouched when the match was an object compared by id. An empty
        ''' group returns False at once.
        ''' </summary>
        Public Function ExpandItemGroup(itemId As String, Optional ByRef foundedItem As xml_node = Nothing, Optional itemKey As String = Nothing) As Boolean
            Dim Item As Object
            Dim result As Boolean = False

            If Items.Count = 0 Then Return False

            'Перебор всего сожержимого группы
            For Each Item In Items

                'Содержимое - группа
                If TypeOf Item Is uiGROUP Then
                    ' The nested result overwrites result, so a miss in one subgroup leaves result
                    ' False and the loop goes on to the next entry.
                    result = Item.ExpandItemGroup(itemId, foundedItem, itemKey)

                ElseIf TypeOf Item Is xml_node Then

                    'позиция группы - обозначение ware-class. ищем внутри этой группы нужную позицию
                    If Item(itemKey) Is Nothing = False Then
                        If Item(itemKey) = itemId Then
                            result = True
                            foundedItem = Item
                        End If
                    ElseIf Item("name") = itemId Then   ' Item обозначает фаницу, корабль или модуль
                        result = True
                        foundedItem = Item
                    End If
                ElseIf Item.id = itemId Then
                    result = True
                End If

                'Корабль, фабрика, фракция найден(а)
                If result Then
                    'Раскрываем группы и возвращаем положительный результат
                    Collapsed = False
                    Exit For
                End If
            Next

            Return result
        End Function

    End Class

    ''' <summary>
    ''' One right-aligned cell of a group row: its text, look and nominal width, scaled by
    ''' uiColumnWidthFactor when drawn. A Sign other than NONE puts a state icon at the cell's left
    ''' edge.
    ''' </summary>
    Public Class uiGROUP_COLUMN
        Public Text As String
        Public Font As Font
        Public Format As StringFormat
        Public BackColor As Color
        Public ForeColor As Color
        Public Width As Integer
        Public Sign As uiSTYLES_STATE_ICON
        Public Tag As Object
        Public Parent As Object

        Public Sub New(text As String, font As Font, format As StringFormat, backColor As Color, foreColor As Color, width As Integer, Optional sign As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.NONE, Optional Tag As Object = Nothing, Optional parent As Object = Nothing)
            Me.Text = text
            Me.Font = font
            Me.Format = format
            Me.BackColor = backColor
            Me.ForeColor = foreColor
            Me.Width = width
            Me.Sign = sign
            Me.Tag = Tag
            Me.Parent = parent
        End Sub

        ''' <summary>
        ''' Shallow copy: Font, Format, Tag and Parent are shared with the original, and only the
        ''' value fields are independent.
        ''' </summary>
        Public Function Clone() As uiGROUP_COLUMN
            Return MemberwiseClone()
        End Function
    End Class

    ''' <summary>
    ''' Reads the saved font size and keeps it within 8 to 12 points: a stored 14 becomes 12 and a 6
    ''' becomes 8. It then rebuilds the three shared fonts from the dialog font family.
    ''' </summary>
    Public Sub InitFonts()
        'UI шрифты
        Dim emSize As Single = CSng(GetSetting(Application.ProductName, "Settings", "FontSize", SystemFonts.DialogFont.Size))
        If emSize < 8 Then emSize = 8
        If emSize > 12 Then emSize = 12
        uiF_NORMAL = New Font(SystemFonts.DialogFont.FontFamily, emSize)
        uiF_UNDERLINE = New Font(uiF_NORMAL, FontStyle.Underline)
        uiF_BOLD = New Font(uiF_NORMAL, FontStyle.Bold)
    End Sub

    Public Function uiGetRectangle(x As Integer, y As Integer, width As Integer, height As Integer) As Rectangle
        Return New Rectangle With {.X = x, .Y = y, .Width = width, .Height = height}
    End Function

    Public Function uiGetPoint(x As Integer, y As Integer) As Point
        Return New Point With {.X = x, .Y = y}
    End Function

    ''' <summary>
    ''' Draws a 12 px box at the left of rect, over a fill of the whole rect. When checked, a disk
    ''' inset 2 px is drawn in the border colour. Hover turns the border to the hot-track colour and
    ''' tints the box. Returns Nothing without a Graphics or for an empty rect; otherwise TrackRect
    ''' is only the box.
    ''' </summary>
    Public Function uiDRAW_Checkbox(enabled As Boolean, checked As Boolean, g As Graphics, rect As Rectangle, backColor As Color, Optional mouseOver As Boolean = False) As uiTRACKED_ITEM
        If g Is Nothing Or rect.IsEmpty Then Return Nothing

        Dim fillBrush As New SolidBrush(backColor)
        Dim overBrush As New SolidBrush(backColor)
        Dim borderPen As New Pen(SystemColors.ControlDarkDark, 1)
        ' Vertical centring example: a rect 20 px high at top 40 puts the box at 40 + (20 − 12) /
        ' 2 = 44.
        Dim chkRect As Rectangle = uiGetRectangle(rect.X, CInt(rect.Top + (rect.Height - uiSIZE_CHECKBOX) / 2), uiSIZE_CHECKBOX, uiSIZE_CHECKBOX)

        If mouseOver Then borderPen.Color = SystemColors.HotTrack
        ' This runs after the hover colour is set, so a disabled box ignores hover. The tint below
        ' also needs enabled.
        If enabled = False Then borderPen.Color = SystemColors.ControlLight
        If enabled And mouseOver Then overBrush.Color = Color.FromArgb(25, SystemColors.HotTrack)

        g.FillRectangle(fillBrush, rect)
        g.FillRectangle(overBrush, chkRect)
        g.DrawRectangle(borderPen, chkRect)
        If checked Then
            overBrush.Color = borderPen.Color
            ' Anti-aliasing is switched on just for the disk and then set back to Default, not to
            ' whatever the caller had before.
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
            g.FillEllipse(overBrush, chkRect.X + 2, chkRect.Y + 2, chkRect.Width - 4, chkRect.Height - 4)
            g.SmoothingMode = Drawing2D.SmoothingMode.Default
            g.CompositingQuality = Drawing2D.CompositingQuality.Default
        End If

        fillBrush.Dispose()
        overBrush.Dispose()
        borderPen.Dispose()

        Dim item As New uiTRACKED_ITEM
        item.Style = uiSTYLES_TRACKED_ITEM.CheckBox
        item.TrackRect = chkRect
        item.DrawRect = rect
        item.BackColor = backColor
        Return item
    End Function

    ''' <summary>
    ''' Same layout as the checkbox, but with a 2 px border in foreColor and a filled square inset 2
    ''' px when checked. There is no hover state. The returned item keeps the checked flag in Tag.
    ''' </summary>
    Public Function uiDRAW_Valuebox(checked As Boolean, g As Graphics, rect As Rectangle, backColor As Color, foreColor As Color) As uiTRACKED_ITEM
        If g Is Nothing Or rect.IsEmpty Then Return Nothing

        Dim fillBrush As New SolidBrush(backColor)
        Dim overBrush As New SolidBrush(backColor)
        Dim borderPen As New Pen(foreColor, 2)
        Dim chkRect As Rectangle = uiGetRectangle(rect.X, CInt(rect.Top + (rect.Height - uiSIZE_CHECKBOX) / 2), uiSIZE_CHECKBOX, uiSIZE_CHECKBOX)

        g.FillRectangle(fillBrush, rect)
        g.FillRectangle(overBrush, chkRect)
        g.DrawRectangle(borderPen, chkRect)

        If checked Then
            overBrush.Color = foreColor
            Dim fillRect As Rectangle = uiGetRectangle(chkRect.X + 2, chkRect.Y + 2, chkRect.Width - 4, chkRect.Height - 4)
            g.FillRectangle(overBrush, fillRect)
        End If

        fillBrush.Dispose()
        overBrush.Dispose()
        borderPen.Dispose()

        Dim item As New uiTRACKED_ITEM
        item.Style = uiSTYLES_TRACKED_ITEM.ValueBox
        item.TrackRect = chkRect
        item.DrawRect = rect
        item.ForeColor = foreColor
        item.BackColor = backColor
        item.Tag = checked
        Return item
    End Function

    ''' <summary>
    ''' Draws the expand/collapse glyph in a 12 px box at the left of rect. Collapsed shows a
    ''' right-pointing outline triangle, filled with the hot-track colour only while hovered and
    ''' enabled. Expanded shows a filled corner triangle. TrackRect is the 12 px box.
    ''' </summary>
    Public Function uiDRAW_Collapser(enabled As Boolean, collaped As Boolean, g As Graphics, rect As Rectangle, backColor As Color, Optional mouseOver As Boolean = False) As uiTRACKED_ITEM

        If g Is Nothing Or rect.IsEmpty Then Return Nothing

        Dim fillBrush As New SolidBrush(backColor)
        Dim overBrush As New SolidBrush(SystemColors.Window)
        Dim borderPen As New Pen(SystemColors.ControlDarkDark, 1)
        Dim chkRect As Rectangle = uiGetRectangle(rect.X, CInt(rect.Top + (rect.Height - uiSIZE_CHECKBOX) / 2), uiSIZE_CHECKBOX, uiSIZE_CHECKBOX)

        If mouseOver Then borderPen.Color = SystemColors.HotTrack
        If enabled = False Then borderPen.Color = SystemColors.ControlLight
        ' Order matters: the expanded fill takes the border colour after the hover and disabled
        ' changes, and an enabled hover then overrides it with the hot-track colour.
        If collaped = False Then overBrush.Color = borderPen.Color
        If enabled And mouseOver Then overBrush.Color = SystemColors.HotTrack

        g.FillRectangle(fillBrush, rect)

        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality

        If collaped Then
            ' Triangle 4 px wide and 8 px high, tip pointing right, placed relative to the box's
            ' top-left corner.
            Dim points() As PointF = {New PointF(chkRect.X + 4, chkRect.Y + 2), New PointF(chkRect.X + 4, chkRect.Y + 10), New PointF(chkRect.X + 8, chkRect.Y + 6)}
            If enabled And mouseOver Then g.FillPolygon(overBrush, points)
            g.DrawPolygon(borderPen, points)
        Else
            ' Right-angled triangle in the lower right of the box, with corners at (4,10), (10,10)
            ' and (10,4).
            Dim points() As PointF = {New PointF(chkRect.X + 4, chkRect.Y + 10), New PointF(chkRect.X + 10, chkRect.Y + 10), New PointF(chkRect.X + 10, chkRect.Y + 4)}
            g.FillPolygon(overBrush, points)
            g.DrawPolygon(borderPen, points)
        End If

        g.SmoothingMode = Drawing2D.SmoothingMode.Default
        g.CompositingQuality = Drawing2D.CompositingQuality.Default

        fillBrush.Dispose()
        overBrush.Dispose()
        borderPen.Dispose()

        Dim item As New uiTRACKED_ITEM
        item.Style = uiSTYLES_TRACKED_ITEM.GroupCollapser
        item.TrackRect = chkRect
        item.DrawRect = rect
        item.BackColor = backColor
        Return item
    End Function

    ''' <summary>
    ''' Draws one group header row and returns the regions drawn. Columns and buttons are laid out
    ''' from the right edge leftwards. Collapser, splitter, optional checkbox, state sign, extra
    ''' signs and ship logo go from the left edge rightwards, and the name takes what is left. Every
    ''' part is itemsCount cell heights tall. Returns Nothing without a Graphics or for an empty
    ''' rect.
    ''' </summary>
    Public Function uiDraw_GroupCaption(enabled As Boolean, name As String, columns() As uiGROUP_COLUMN, collapsed As Boolean,
                                        g As Graphics, rect As Rectangle, font As Font, backColor As Color, foreColor As Color, Optional mouseOver As Boolean = False,
                                        Optional hideColumns As Boolean = True, Optional buttons() As String = Nothing, Optional selected As Boolean = False,
                                        Optional checkBox As Boolean = False, Optional ByVal checked As Boolean = False,
                                        Optional sign As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.NONE, Optional shipParams As Object = Nothing,
                                        Optional addSigns() As uiSTYLES_STATE_ICON = Nothing) As uiTRACKED_ITEM()
        If g Is Nothing Or rect.IsEmpty Then Return Nothing

        Dim brushFill As New SolidBrush(backColor)
        Dim borderPen As New Pen(Color.LightGray, 1)

        'Name position
        Dim rightPosition As Integer = rect.X + rect.Width
        Dim posX As Integer = rect.X
        ' CInt rounds. With group rows of 23 px, a rect 23 px high is 1 row and one 46 px high is
        ' 2; the parts are then drawn cell height × count tall, for example 2 × 20 = 40.
        Dim itemsCount As Integer = CInt(rect.Height / uiSIZE_GROUP_HEIGHT)
        'Value position
        Dim column_rect_position As Rectangle = uiGetRectangle(rightPosition, rect.Y, uiSIZE_CELL_WIDTH, uiSIZE_CELL_HEIGHT * itemsCount)

        'COLUMN TEXT
        Dim trackedItem As uiTRACKED_ITEM
        Dim trackedItems As New Collection

        ' Columns are shown when the group is expanded, or always when hideColumns is False.
        If (columns Is Nothing = False) And (collapsed = False Or hideColumns = False) Then

            ' Reverse walks the array from its last column, so the last column lands at the right
            ' edge and the first one sits nearest the name.
            For Each c In columns.Reverse
                column_rect_position.X = CInt(column_rect_position.X - c.Width * uiColumnWidthFactor)
                column_rect_position.Width = CInt(c.Width * uiColumnWidthFactor)

                ' The placeholder text is written back into the caller's column object, so it
                ' stays there for later draws of that column.
                If c.Text Is Nothing OrElse c.Text.Length() = 0 Then c.Text = Languages.GetText("{1001,39}")
                trackedItem = uiDRAW_Text(c.Text, g, column_rect_position, c.ForeColor, c.BackColor, c.Font, c.Format, False)
                trackedItem.Style = uiSTYLES_TRACKED_ITEM.GroupColumn
                trackedItem.Tag = c
                trackedItems.Add(trackedItem)

                ' Divider 2 px left of the column, then a 3 px gap; rightPosition follows the
                ' column's left edge so the name stops before the columns.
                g.DrawLine(borderPen, column_rect_position.X - 2, column_rect_position.Y, column_rect_position.X - 2, column_rect_position.Y + column_rect_position.Height)
                column_rect_position.X -= uiSIZE_SEPARATOR

                'Rightposition
                rightPosition = column_rect_position.X
                ' The column sign sits 6 px right of the gap, which is 3 px inside the column's
                ' left edge. In a header it is not added to the returned items.
                If c.Sign <> uiSTYLES_STATE_ICON.NONE Then
                    Dim drSignRect As Rectangle = uiGetRectangle(column_rect_position.X + 6, column_rect_position.Y, uiSIZE_ICON, column_rect_position.Height)
                    uiDRAW_StateIcon(c.Sign, g, drSignRect, c.BackColor, False)
                End If
            Next
        End If

        'BUTTONS
        Dim buttonRect As Rectangle = uiGetRectangle(rightPosition, CInt(rect.Y + (uiSIZE_CELL_HEIGHT * itemsCount - 16) / 2), 16, 16)
        Dim buttonBackRect As Rectangle
        If buttons Is Nothing = False Then
            For Each buttonName In buttons.Reverse
                buttonRect.X -= (3 + 16)
                ' The background strip reaches 3 px beyond each side of the icon and spans the
                ' full drawn height.
                buttonBackRect = uiGetRectangle(buttonRect.X - 3, rect.Y, buttonRect.Width + 6, uiSIZE_CELL_HEIGHT * itemsCount)
                g.FillRectangle(brushFill, buttonBackRect)
                trackedItem = uiDRAW_SVG(True, SVGImages(buttonName), ImageLayout.Zoom, g, buttonRect, backColor, Nothing)
                trackedItems.Add(trackedItem)
                rightPosition = buttonRect.X
            Next
            ' One more 3 px gap between the buttons and the name.
            rightPosition -= uiSIZE_SEPARATOR
        End If

        Dim itemRect As Rectangle

        'COLLAPSER
        itemRect = uiGetRectangle(posX, rect.Y, uiSIZE_CHECKBOX, uiSIZE_CELL_HEIGHT * itemsCount)
        trackedItem = uiDRAW_Collapser(enabled, collapsed, g, itemRect, backColor, mouseOver)
        trackedItems.Add(trackedItem)
        posX += uiSIZE_CHECKBOX

        'SPLITTER
        g.FillRectangle(brushFill, posX, rect.Y, uiSIZE_SEPARATOR, uiSIZE_CELL_HEIGHT * itemsCount)
        posX += uiSIZE_SEPARATOR

        'CHECKBOX
        If checkBox Then
            itemRect = uiGetRectangle(posX, rect.Y, uiSIZE_ICON, uiSIZE_CELL_HEIGHT * itemsCount)
            trackedItem = uiDRAW_Checkbox(True, checked, g, itemRect, backColor, False)
            trackedItems.Add(trackedItem)
            posX += uiSIZE_ICON
        End If

        'STATE SIGN
        Dim signRect As Rectangle
        ' The main sign takes a 20 px slot, with the 14 px icon centred in it.
        If sign <> uiSTYLES_STATE_ICON.NONE Then
            signRect = uiGetRectangle(posX, rect.Y, 20, uiSIZE_CELL_HEIGHT * itemsCount)
            g.FillRectangle(brushFill, signRect)
            trackedItem = uiDRAW_StateIcon(sign, g, signRect, backColor, False)
            trackedItems.Add(trackedItem)
            posX += 20
        End If

        ' Extra signs use 20 px slots that step only 19 px and start 1 px left, so neighbouring
        ' slots overlap by 1 px. NONE entries are skipped and take no space. Each item carries its
        ' sign value in Tag.
        If addSigns Is Nothing = False Then
            For Each state In addSigns
                If state <> uiSTYLES_STATE_ICON.NONE Then
                    signRect = uiGetRectangle(posX - 1, rect.Y, 20, uiSIZE_CELL_HEIGHT * itemsCount)
                    g.FillRectangle(brushFill, signRect)
                    trackedItem = uiDRAW_StateIcon(state, g, signRect, backColor, False)
                    trackedItem.Style = uiSTYLES_TRACKED_ITEM.AddSign
                    trackedItem.Tag = state
                    trackedItems.Add(trackedItem)
                    posX += 19
                End If
            Next
        End If

        'SECOND LOGO
        If shipParams Is Nothing = False Then
            Dim svgName As String = shipParams(0)
            Dim svgColor As Color = shipParams(1)
            Dim producedNumber As String = shipParams(2)

            'Second logo
            If SVGImages.Contains(svgName) = True Then
                itemRect = uiGetRectangle(posX + 1, rect.Y + 1, uiSIZE_CELL_HEIGHT - 2, uiSIZE_CELL_HEIGHT - 2)
                trackedItem = uiDRAW_SVG(True, SVGImages(svgName), ImageLayout.Zoom, g, itemRect, backColor, svgColor, False, Nothing, 0, False, {"black"})
                trackedItems.Add(trackedItem)
                posX += uiSIZE_CELL_HEIGHT
            Else
                Dim svgParams As svg = GetSVG(svgName)

                If svgParams Is Nothing = False Then
                    itemRect = uiGetRectangle(posX + 1, rect.Y + 1, uiSIZE_CELL_HEIGHT - 2, uiSIZE_CELL_HEIGHT - 2)
                    trackedItem = uiDRAW_SVG(True, svgParams, ImageLayout.Zoom, g, itemRect, backColor, svgColor, False, Nothing, 0, False, {"black"})
                    trackedItems.Add(trackedItem)
                    posX += uiSIZE_CELL_HEIGHT
                End If
            End If

            'produced number
            If producedNumber Is Nothing = False Then
                itemRect = uiGetRectangle(posX, rect.Y, rightPosition - posX, uiSIZE_CELL_HEIGHT * itemsCount)
                trackedItem = uiDRAW_Text(producedNumber, g, itemRect, Color.Black, backColor, uiF_BOLD, uiSF_RIGHT, mouseOver, selected)
                rightPosition = trackedItem.TrackRect.X
            End If
        End If

        'GROUP NAME
        itemRect = uiGetRectangle(posX, rect.Y, rightPosition - posX, uiSIZE_CELL_HEIGHT * itemsCount)
        trackedItem = uiDRAW_Text(name, g, itemRect, foreColor, backColor, font, uiSF_LEFT, mouseOver, selected)
        trackedItems.Add(trackedItem)

        g.DrawLine(borderPen, rect.X, rect.Y + uiSIZE_CELL_HEIGHT * itemsCount + 1, rect.X + rect.Width, rect.Y + uiSIZE_CELL_HEIGHT * itemsCount + 1)
        borderPen.Dispose()
        brushFill.Dispose()
        ' The items were gathered in a VB Collection. The query casts them back into an array in
        ' drawing order: columns, buttons, collapser, checkbox, signs, logo, name.
        Return (From item In trackedItems Select DirectCast(item, uiTRACKED_ITEM)).ToArray
    End Function

    ''' <summary>
    ''' Draws one single-height list row: right-aligned columns and buttons as in the header, then
    ''' optional checkbox, state sign, extra signs and logo from the left, and the name in between.
    ''' There is no collapser. Every part is exactly one cell high, whatever rect.Height is.
    ''' </summary>
    Public Function uiDraw_GroupItem(enabled As Boolean, name As String, columns() As uiGROUP_COLUMN, g As Graphics, rect As Rectangle, font As Font, backColor As Color, foreColor As Color, Optional mouseOver As Boolean = False,
                                     Optional checkBox As Boolean = False, Optional checked As Boolean = False, Optional selected As Boolean = False,
                                     Optional buttons() As String = Nothing, Optional format As StringFormat = Nothing, Optional sign As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.NONE,
                                     Optional shipParams As Object = Nothing, Optional addSigns() As uiSTYLES_STATE_ICON = Nothing, Optional withSeparator As Boolean = True) As uiTRACKED_ITEM()

        If g Is Nothing Or rect.IsEmpty Then Return Nothing

        Dim brushFill As New SolidBrush(backColor)
        Dim borderPen As New Pen(Color.LightGray, 1)

        'Name and Value position
        Dim columnsRight As Integer = rect.X + rect.Width

        'Button position
        Dim trackedItem As uiTRACKED_ITEM
        Dim trackedItems As New Collection

        If format Is Nothing Then format = uiSF_LEFT
        Dim column_rect_position As Rectangle = uiGetRectangle(rect.X + rect.Width, rect.Y, uiSIZE_CELL_WIDTH, uiSIZE_CELL_HEIGHT)

        'COLUMN TEXT
        If columns Is Nothing = False Then
            Dim column_index As Integer = 0
            For Each col In columns.Reverse
                column_index += 1
                column_rect_position.X = CInt(column_rect_position.X - col.Width * uiColumnWidthFactor)
                column_rect_position.Width = CInt(col.Width * uiColumnWidthFactor)
                trackedItem = uiDRAW_Text(col.Text, g, column_rect_position, col.ForeColor, col.BackColor, col.Font, col.Format, False)
                If trackedItem Is Nothing = False Then
                    trackedItem.Style = uiSTYLES_TRACKED_ITEM.GroupColumn
                    trackedItem.Tag = col
                    trackedItems.Add(trackedItem)
                End If

                g.DrawLine(borderPen, column_rect_position.X - 2, column_rect_position.Y, column_rect_position.X - 2, column_rect_position.Y + column_rect_position.Height)
                column_rect_position.X -= uiSIZE_SEPARATOR

                'Rightposition
                columnsRight = column_rect_position.X
                ' Unlike the header, the column sign is returned as an item. Its Tag is the
                ' column's position counted from the right (1 = rightmost), not the column object.
                If col.Sign <> uiSTYLES_STATE_ICON.NONE Then
                    Dim drSignRect As Rectangle = uiGetRectangle(column_rect_position.X + 6, column_rect_position.Y, uiSIZE_ICON, column_rect_position.Height)
                    trackedItem = uiDRAW_StateIcon(col.Sign, g, drSignRect, col.BackColor, False)
                    trackedItem.Tag = column_index
                    trackedItems.Add(trackedItem)
                End If
            Next
        End If

        'BUTTONS
        Dim buttonRect As Rectangle = uiGetRectangle(columnsRight, CInt(rect.Y + (uiSIZE_CELL_HEIGHT - 16) / 2), 16, 16)
        Dim buttonBackRect As Rectangle
        If buttons Is Nothing = False Then
            For Each buttonName In buttons.Reverse
                buttonRect.X -= (3 + 16)
                buttonBackRect = uiGetRectangle(buttonRect.X - 3, rect.Y, buttonRect.Width + 6, uiSIZE_CELL_HEIGHT)
                g.FillRectangle(brushFill, buttonBackRect)
                trackedItem = uiDRAW_SVG(True, SVGImages(buttonName), ImageLayout.Zoom, g, buttonRect, backColor, Nothing)
                trackedItems.Add(trackedItem)
                columnsRight = buttonRect.X
            Next
            columnsRight -= uiSIZE_SEPARATOR
        End If

        Dim itemRect As Rectangle
        Dim posX As Integer = rect.X

        'CHECKBOX
        If checkBox Then
            itemRect = uiGetRectangle(posX, rect.Y, uiSIZE_ICON, uiSIZE_CELL_HEIGHT)
            trackedItem = uiDRAW_Checkbox(True, checked, g, itemRect, backColor, False)
            trackedItems.Add(trackedItem)
            posX += uiSIZE_ICON
        End If

        'STATE SIGN
        Dim signRect As Rectangle
        If sign <> uiSTYLES_STATE_ICON.NONE Then
            signRect = uiGetRectangle(posX, rect.Y, 20, uiSIZE_CELL_HEIGHT)
            trackedItem = uiDRAW_StateIcon(sign, g, signRect, backColor, False)
            trackedItems.Add(trackedItem)
            posX += 20
        End If

        ' Extra signs step a full 20 px here, without the 1 px overlap used in the header.
        If addSigns Is Nothing = False Then
            For Each state In addSigns
                If state <> uiSTYLES_STATE_ICON.NONE Then
                    signRect = uiGetRectangle(posX, rect.Y, 20, uiSIZE_CELL_HEIGHT)
                    g.FillRectangle(brushFill, signRect)
                    trackedItem = uiDRAW_StateIcon(state, g, signRect, backColor, False)
                    trackedItem.Style = uiSTYLES_TRACKED_ITEM.AddSign
                    trackedItem.Tag = state
                    trackedItems.Add(trackedItem)
                    posX += 20
                End If
            Next
        End If

        'SECOND LOGO
        If shipParams Is Nothing = False Then
            Dim svgName As String = shipParams(0)
            Dim svgColor As Color = shipParams(1)

            'Second logo
            Dim svgParams As svg = GetSVG(svgName)
            If svgParams Is Nothing = False Then
                itemRect = uiGetRectangle(posX + 1, rect.Y + 1, uiSIZE_CELL_HEIGHT - 2, uiSIZE_CELL_HEIGHT - 2)
                trackedItem = uiDRAW_SVG(True, svgParams, ImageLayout.Zoom, g, itemRect, backColor, svgColor, False, Nothing, 0, False, {"black"})
                trackedItems.Add(trackedItem)
                posX += uiSIZE_CELL_HEIGHT
            End If
        End If

        ' Selection switches to the system highlight colours before the name is drawn, so the
        ' returned name item also reports those colours.
        If selected Then
            foreColor = SystemColors.HighlightText
            backColor = SystemColors.Highlight
        End If

        'GROUP NAME
        itemRect = uiGetRectangle(posX, rect.Y, columnsRight - posX, uiSIZE_CELL_HEIGHT)
        trackedItem = uiDRAW_Text(name, g, itemRect, foreColor, backColor, font, format, mouseOver, selected)
        ' Records on the name item whether the separator line below this row is drawn.
        trackedItem.withSepaarator = withSeparator
        trackedItems.Add(trackedItem)

        If withSeparator Then
            g.DrawLine(borderPen, rect.X, rect.Y + uiSIZE_CELL_HEIGHT + 1, rect.X + rect.Width, rect.Y + uiSIZE_CELL_HEIGHT + 1)
        End If

        borderPen.Dispose()
        brushFill.Dispose()
        Return (From item In trackedItems Select DirectCast(item, uiTRACKED_ITEM)).ToArray
    End Function

    ''' <summary>
    ''' Draws a row whose right side holds several stacked lines of columns. columns is read late
    ''' bound as an array of uiGROUP_COLUMN arrays, one inner array per line. The row height is one
    ''' cell per line plus 4 px between lines, and the left-hand parts and the name use that full
    ''' height. Without columns the height is rect.Height.
    ''' </summary>
    Public Function uiDraw_GroupMultiItem(enabled As Boolean, name As String, columns As Object, g As Graphics, rect As Rectangle, font As Font, backColor As Color, foreColor As Color, mouseOver As Boolean,
                                     Optional checkBox As Boolean = False, Optional checked As Boolean = False, Optional selected As Boolean = False,
                                     Optional buttons() As String = Nothing, Optional format As StringFormat = Nothing, Optional sign As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.NONE,
                                     Optional addSigns() As uiSTYLES_STATE_ICON = Nothing) As uiTRACKED_ITEM()

        If g Is Nothing Or rect.IsEmpty Then Return Nothing


        Dim brushFill As New SolidBrush(backColor)
        Dim borderPen As New Pen(Color.LightGray, 1)

        'Name and Value position
        Dim posY As Integer
        Dim columnWidth As Integer
        Dim columnTopTextRight As Integer
        Dim columnTopTextDraw As Boolean
        Dim itemRightPosition As Integer
        Dim itemsHeight As Integer
        Dim lineCounter As Integer
        Dim posX As Integer

        'Button position
        Dim trackedItem As uiTRACKED_ITEM
        Dim trackedItems As New Collection

        If format Is Nothing Then format = uiSF_LEFT

        Dim itemPosisionY As Integer = rect.Y
        columnWidth = 0
        columnTopTextDraw = False
        itemsHeight = rect.Height
        itemRightPosition = rect.X + rect.Width
        lineCounter = 0

        'COLUMN TEXT
        If columns Is Nothing = False Then

            'Heder group height
            itemsHeight = uiSIZE_CELL_HEIGHT * columns.Length
            Dim column_index As Integer
            Dim column_rect_position_top As Integer

            For Each column As uiGROUP_COLUMN() In columns

                'Next row position
                If lineCounter > 0 Then
                    g.DrawLine(borderPen, rect.X + rect.Width - columnWidth + 1, itemPosisionY + 2, rect.X + rect.Width, itemPosisionY + 2)
                    itemPosisionY += 4
                    itemsHeight += 4
                End If

                'Position for column titles
                column_rect_position_top = itemPosisionY
                column_index = 0

                Dim column_rect_position As Rectangle = uiGetRectangle(rect.X + rect.Width, column_rect_position_top, uiSIZE_CELL_WIDTH, uiSIZE_CELL_HEIGHT)

                For Each col In column.Reverse
                    column_index += 1
                    column_rect_position.X = CInt(column_rect_position.X - col.Width * uiColumnWidthFactor)
                    column_rect_position.Width = CInt(col.Width * uiColumnWidthFactor)

                    'Width for first string text column
                    If columnTopTextDraw = False Then columnWidth += col.Width

                    trackedItem = uiDRAW_Text(col.Text, g, column_rect_position, col.ForeColor, col.BackColor, col.Font, col.Format, False)
                    If trackedItem Is Nothing = False Then
                        trackedItem.Style = uiSTYLES_TRACKED_ITEM.GroupColumn
                        trackedItem.Tag = col
                        trackedItems.Add(trackedItem)
                    End If

                    g.DrawLine(borderPen, column_rect_position.X - 2, column_rect_position.Y, column_rect_position.X - 2, column_rect_position.Y + column_rect_position.Height)
                    column_rect_position.X -= uiSIZE_SEPARATOR
                    If columnTopTextDraw = False Then columnWidth += uiSIZE_SEPARATOR

                    'Rightposition
                    itemRightPosition = column_rect_position.X
                    If col.Sign <> uiSTYLES_STATE_ICON.NONE Then
                        Dim drSignRect As Rectangle = uiGetRectangle(column_rect_position.X + 6, column_rect_position.Y, uiSIZE_ICON, column_rect_position.Height)
                        trackedItem = uiDRAW_StateIcon(col.Sign, g, drSignRect, col.BackColor, False)
                        ' Tag is the column's position from the right within its own line.
                        trackedItem.Tag = column_index
                        trackedItems.Add(trackedItem)
                    End If
                Next

                'Move current top text position
                columnTopTextRight = column_rect_position.X

                'Position for next string
                itemPosisionY += uiSIZE_CELL_HEIGHT

                'Line count
                lineCounter += 1
                columnTopTextDraw = True

                'Draw bottom line
                g.DrawLine(borderPen, column_rect_position.X + 1, column_rect_position.Y + column_rect_position.Height + 3 - lineCounter, column_rect_position.X + 1 + column_rect_position.Width, column_rect_position.Y + column_rect_position.Height + 3 - lineCounter)
            Next

        End If

        'BUTTONS
        Dim buttonRect As Rectangle = uiGetRectangle(itemRightPosition, CInt(rect.Y + (itemsHeight - 16) / 2), 16, 16)
        Dim buttonBackRect As Rectangle
        If buttons Is Nothing = False Then
            For Each buttonName In buttons.Reverse
                buttonRect.X -= (3 + 16)
                buttonBackRect = uiGetRectangle(buttonRect.X - 3, rect.Y, buttonRect.Width + 6, itemsHeight)
                g.FillRectangle(brushFill, buttonBackRect)
                trackedItem = uiDRAW_SVG(True, SVGImages(buttonName), ImageLayout.Zoom, g, buttonRect, backColor, Nothing)
                trackedItems.Add(trackedItem)
                itemRightPosition = buttonRect.X
            Next
            itemRightPosition -= uiSIZE_SEPARATOR
        End If

        posX = rect.X

        'CHECKBOX
        If checkBox Then

            Dim itemRect As Rectangle
            itemRect = uiGetRectangle(posX, rect.Y, uiSIZE_ICON, itemsHeight)
            trackedItem = uiDRAW_Checkbox(True, checked, g, itemRect, backColor, False)
            trackedItems.Add(trackedItem)
            posX += uiSIZE_ICON

        End If

        'STATE SIGN
        If sign <> uiSTYLES_STATE_ICON.NONE Then

            Dim signRect As Rectangle
            signRect = uiGetRectangle(posX, rect.Y, 20, itemsHeight)
            trackedItem = uiDRAW_StateIcon(sign, g, signRect, backColor, False)
            trackedItems.Add(trackedItem)
            posX += 20

        End If

        If addSigns Is Nothing = False Then
            For Each state In addSigns
                If state <> uiSTYLES_STATE_ICON.NONE Then
                    Dim signRect As Rectangle = uiGetRectangle(posX, rect.Y, 20, itemsHeight)
                    g.FillRectangle(brushFill, signRect)
                    trackedItem = uiDRAW_StateIcon(state, g, signRect, backColor, False)
                    trackedItem.Style = uiSTYLES_TRACKED_ITEM.AddSign
                    trackedItem.Tag = state
                    trackedItems.Add(trackedItem)
                    posX += 20
                End If
            Next
        End If

        If selected Then
            foreColor = SystemColors.HighlightText
            backColor = SystemColors.Highlight
        End If

        'GROUP NAME
        Dim groupItemRect As Rectangle
        groupItemRect = uiGetRectangle(posX, rect.Y, itemRightPosition - posX, itemsHeight)
        trackedItem = uiDRAW_Text(name, g, groupItemRect, foreColor, backColor, font, format, mouseOver, selected)
        trackedItems.Add(trackedItem)

        g.DrawLine(borderPen, rect.X, rect.Y + itemsHeight + 1, rect.X + rect.Width, rect.Y + itemsHeight + 1)
        borderPen.Dispose()
        brushFill.Dispose()

        Return (From item In trackedItems Select DirectCast(item, uiTRACKED_ITEM)).ToArray

    End Function

    ''' <summary>
    ''' Draws text in rect and returns a tracked item. For single-row cells its TrackRect covers
    ''' only the text. item.Font is the caller's font, and the item colours are the ones passed in,
    ''' even when the row is selected. Without a font or format, uiF_NORMAL and uiSF_LEFT are used.
    ''' </summary>
    Public Function uiDRAW_Text(text As String, g As Graphics, rect As Rectangle, foreColor As Color, backColor As Color, Optional font As Font = Nothing, Optional format As StringFormat = Nothing, Optional mouseOver As Boolean = False, Optional selected As Boolean = False) As uiTRACKED_ITEM
        If g Is Nothing Or rect.IsEmpty Then Return Nothing
        If font Is Nothing Then font = uiF_NORMAL
        If format Is Nothing Then format = uiSF_LEFT

        Dim fillBrush As New SolidBrush(backColor)
        Dim txtBrush As New SolidBrush(foreColor)
        Dim txtSize As New SizeF
        Dim txtWidth As Integer = rect.Width
        Dim txtRect As New Rectangle
        Dim txtFormat As StringFormat = format
        ' The text is drawn with a private copy of the font, which is disposed at the end; the
        ' caller's font object is only stored on the item.
        Dim txtFont As Font = New Font(font, font.Style)
        If selected Then
            fillBrush.Color = SystemColors.Highlight
            txtBrush.Color = SystemColors.HighlightText
        End If
        ' Hover draws with an underlined copy, and the measurement below uses that copy too.
        If mouseOver Then
            txtFont.Dispose()
            txtFont = New Font(font, font.Style Or FontStyle.Underline)
        End If

        ' One-row test with rounding: with 20 px cells, any height from 11 to 29 px counts as one
        ' row. Taller rects get the text drawn into the whole rect without measuring, and then no
        ' tip is set.
        If CInt(rect.Height / uiSIZE_CELL_HEIGHT) = 1 Then
            txtSize = g.MeasureString(text, txtFont)

            ' Width 0 means fit the text: the rect takes the text width + 1 and moves left by that
            ' much, so the text ends at the given X. Example: X 200 with text 50.4 px wide gives
            ' rect X 149, width 51.
            If rect.Width = 0 Then
                rect.Width = CInt(txtSize.Width + 1)
                rect.X -= rect.Width
            End If

            ' Narrower text shrinks the text box to its measured width, and alignment is then done
            ' by moving the box. Wider text that is centred or right-aligned switches to
            ' uiSF_LEFT.
            If (txtSize.Width + 1) < txtWidth Then
                txtWidth = CInt(txtSize.Width + 1)
            ElseIf (txtSize.Width + 1) > txtWidth And (txtFormat.Alignment = StringAlignment.Center Or txtFormat.Alignment = StringAlignment.Far) Then
                txtFormat = uiSF_LEFT
            End If

            txtRect = uiGetRectangle(rect.X, CInt(rect.Y + (rect.Height - txtFont.GetHeight()) / 2), txtWidth, CInt(txtFont.GetHeight()))

            ' Example: a rect 100 px wide with text 60 px wide gives a 61 px text box, placed at X
            ' + 39 for Far or at X + 20 for Center (19.5 rounded).
            If txtFormat.Alignment = StringAlignment.Far Then
                txtRect.X = txtRect.X + (rect.Width - txtRect.Width)
            End If

            If txtFormat.Alignment = StringAlignment.Center Then
                txtRect.X = CInt(txtRect.X + (rect.Width - txtRect.Width) / 2)
            End If
        Else
            txtRect = rect
        End If

        ' The background always covers the whole rect, while the TrackRect set below is only the
        ' text box.
        g.FillRectangle(fillBrush, rect)
        g.DrawString(text, txtFont, txtBrush, txtRect, txtFormat)
        fillBrush.Dispose()
        txtBrush.Dispose()
        txtFont.Dispose()

        Dim item As New uiTRACKED_ITEM
        item.Style = uiSTYLES_TRACKED_ITEM.Text
        item.TrackRect = txtRect
        item.DrawRect = rect
        item.BackColor = backColor
        item.ForeColor = foreColor
        item.Font = font
        ' Tip holds the full text only when the measured text is wider than the rect.
        If txtSize.Width + 1 > rect.Width Then item.Tip = text
        Return item
    End Function

    ''' <summary>
    ''' Draws a 14 px status glyph centred in rect over a fill of rect, and returns it with
    ''' TrackRect on the glyph. Most glyphs have a filled form (coloured disk or square, white mark)
    ''' and an outlined form. mouseOver is inverted on entry, so a plain call gives the filled form;
    ''' some states flip it back. States without a case, NONE among them, leave only the background.
    ''' The caller's smoothing settings are restored at the end.
    ''' </summary>
    Public Function uiDRAW_StateIcon(state As uiSTYLES_STATE_ICON, g As Graphics, rect As Rectangle,
                                     backColor As Color, Optional mouseOver As Boolean = False) As uiTRACKED_ITEM

        If g Is Nothing Or rect.IsEmpty Then Return Nothing

        Dim fillBrush As New SolidBrush(backColor)
        Dim backRect As Rectangle = New Rectangle
        Dim drawRect As Rectangle
        Dim tipText As String = ""
        Dim borderPen As New Pen(SystemColors.WindowText, 2)
        Dim fillBrush1 As New SolidBrush(SystemColors.WindowText)
        Dim size As Integer = 7
        mouseOver = Not mouseOver
        drawRect = uiGetRectangle(CInt(rect.X + (rect.Width - uiSIZE_ICON) / 2), CInt(rect.Y + (rect.Height - uiSIZE_ICON) / 2), uiSIZE_ICON, uiSIZE_ICON)
        ' pos is the glyph centre, 7 px in from the top-left corner of the 14 px box.
        Dim pos As New Point(drawRect.X + size, drawRect.Y + size)
        ' backRect is the box plus 2 px on each side, 18 px in all.
        backRect = uiGetRectangle(drawRect.X - 2, drawRect.Y - 2, drawRect.Width + 4, drawRect.Height + 4)
        Dim oldSmoothingMode As Drawing2D.SmoothingMode = g.SmoothingMode
        Dim oldSnoothingQuality As Drawing2D.CompositingQuality = g.CompositingQuality
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality

        g.FillRectangle(fillBrush, rect)
        Select Case state
            Case uiSTYLES_STATE_ICON.Produced
                borderPen.Color = Color.LimeGreen
                fillBrush1.Color = Color.LimeGreen
                ' The 18 px disk in the back colour comes first; fillBrush is then reused as white
                ' for the inner disk.
                g.FillEllipse(fillBrush, backRect)
                fillBrush.Color = Color.White
                g.FillEllipse(fillBrush, drawRect)
                If mouseOver Then
                    g.FillEllipse(fillBrush1, drawRect)
                End If
                g.DrawEllipse(borderPen, drawRect)
                If mouseOver Then
                    borderPen.Color = Color.White
                End If

                ' Check mark: two strokes that meet 2 px below the centre.
                g.DrawLine(borderPen, pos.X - 4, pos.Y - 2, pos.X, pos.Y + 2)
                g.DrawLine(borderPen, pos.X, pos.Y + 2, pos.X + 4, pos.Y - 2)

            ' Stopped is orange and the two wreck states are red. All three show a horizontal bar
            ' drawn with a 3 px pen, one pixel wider than the outline.
            Case uiSTYLES_STATE_ICON.Stopped,
                uiSTYLES_STATE_ICON.Wrecked,
                uiSTYLES_STATE_ICON.HasWreckedStorages 'Остановка, разрушено
                borderPen.Color = Color.Red
                fillBrush1.Color = Color.Red
                If state = uiSTYLES_STATE_ICON.Stopped Then
                    borderPen.Color = Color.Orange
                    fillBrush1.Color = Color.Orange
                End If
                g.FillEllipse(fillBrush, backRect)
                fillBrush.Color = Color.White
                g.FillEllipse(fillBrush, drawRect)
                If mouseOver Then
                    g.FillEllipse(fillBrush1, drawRect)
                End If
                g.DrawEllipse(borderPen, drawRect)
                borderPen.Width += 1
                If mouseOver Then
                    borderPen.Color = Color.White
                End If
                g.DrawLine(borderPen, pos.X - 4, pos.Y, pos.X + 4, pos.Y)

            ' NoManager and ShipNoPilot are red and StationDisabled is light grey, each with a
            ' diagonal cross 6 px across.
            Case uiSTYLES_STATE_ICON.NoManager,
                    uiSTYLES_STATE_ICON.StationDisabled,
                    uiSTYLES_STATE_ICON.ShipNoPilot

                borderPen.Color = Color.Red
                fillBrush1.Color = Color.Red
                If state = uiSTYLES_STATE_ICON.StationDisabled Then
                    borderPen.Color = Color.LightGray
                    fillBrush1.Color = Color.LightGray
                End If
                g.FillEllipse(fillBrush, backRect)
                fillBrush.Color = Color.White
                g.FillEllipse(fillBrush, drawRect)
                If mouseOver Then
                    g.FillEllipse(fillBrush1, drawRect)
                End If
                g.DrawEllipse(borderPen, drawRect)
                If mouseOver Then
                    borderPen.Color = Color.White
                End If

                g.DrawLine(borderPen, pos.X - 3, pos.Y - 3, pos.X + 3, pos.Y + 3)
                g.DrawLine(borderPen, pos.X - 3, pos.Y + 3, pos.X + 3, pos.Y - 3)

            ' Unused has only a grey outline and a cross, the same whether hovered or not.
            Case uiSTYLES_STATE_ICON.Unused 'Неиспользуется
                borderPen.Color = Color.LightGray
                fillBrush1.Color = Color.LightGray
                g.FillEllipse(fillBrush, backRect)
                g.DrawEllipse(borderPen, drawRect)
                g.DrawLine(borderPen, pos.X - 3, pos.Y - 3, pos.X + 3, pos.Y + 3)
                g.DrawLine(borderPen, pos.X - 3, pos.Y + 3, pos.X + 3, pos.Y - 3)

            Case uiSTYLES_STATE_ICON.WaitingForResources,
                uiSTYLES_STATE_ICON.WaitingForStorages,
                uiSTYLES_STATE_ICON.NotWorking,
                uiSTYLES_STATE_ICON.HasWrecked,
                uiSTYLES_STATE_ICON.SecondaryUnused,
                uiSTYLES_STATE_ICON.ProductionExclamation 'Не работает, нет ресурсов, нет выхода, разрушено

                borderPen.Color = Color.Red
                fillBrush1.Color = Color.Red
                ' HasWrecked, ProductionExclamation and NotWorking are orange, the other states
                ' red. ProductionExclamation and SecondaryUnused flip the hover flag back, so by
                ' default they come out outlined instead of filled.
                If state = uiSTYLES_STATE_ICON.HasWrecked Or state = uiSTYLES_STATE_ICON.ProductionExclamation Or state = uiSTYLES_STATE_ICON.NotWorking Then
                    borderPen.Color = Color.Orange
                    fillBrush1.Color = Color.Orange
                    If state = uiSTYLES_STATE_ICON.ProductionExclamation Then
                        mouseOver = Not mouseOver
                    End If
                End If
                If state = uiSTYLES_STATE_ICON.SecondaryUnused Then
                    mouseOver = Not mouseOver
                End If
                g.FillEllipse(fillBrush, backRect)
                fillBrush.Color = Color.White
                g.FillEllipse(fillBrush, drawRect)
                If mouseOver Then
                    g.FillEllipse(fillBrush1, drawRect)
                End If
                g.DrawEllipse(borderPen, drawRect)
                borderPen.Width += 1
                ' In the filled form the upper stroke stops at the centre; in the outlined form it
                ' runs 1 px further. The dot then runs from 2 to 5 px below the centre.
                If mouseOver Then
                    borderPen.Color = Color.White
                    g.DrawLine(borderPen, pos.X, pos.Y - 5, pos.X, pos.Y)
                Else
                    g.DrawLine(borderPen, pos.X, pos.Y - 5, pos.X, pos.Y + 1)
                End If
                g.DrawLine(borderPen, pos.X, pos.Y + 2, pos.X, pos.Y + 5)

            ' Square variant of the exclamation mark. The flag is flipped back, so a plain call
            ' gives a white square with an orange (Exclamation) or red (Warning) mark.
            Case uiSTYLES_STATE_ICON.Exclamation,
                 uiSTYLES_STATE_ICON.Warning 'Восклицательный знак
                mouseOver = Not mouseOver
                borderPen.Color = Color.Red
                fillBrush1.Color = Color.Red
                If state = uiSTYLES_STATE_ICON.Exclamation Then
                    borderPen.Color = Color.Orange
                    fillBrush1.Color = Color.Orange
                End If
                g.FillRectangle(fillBrush, backRect)
                fillBrush.Color = Color.White
                g.FillRectangle(fillBrush, drawRect)
                If mouseOver Then
                    g.FillRectangle(fillBrush1, drawRect)
                End If
                g.DrawRectangle(borderPen, drawRect)
                borderPen.Width += 1
                If mouseOver Then
                    borderPen.Color = Color.White
                    g.DrawLine(borderPen, pos.X, pos.Y - 5, pos.X, pos.Y)
                Else
                    g.DrawLine(borderPen, pos.X, pos.Y - 5, pos.X, pos.Y + 1)
                End If
                g.DrawLine(borderPen, pos.X, pos.Y + 2, pos.X, pos.Y + 5)

            Case uiSTYLES_STATE_ICON.BalancePlus,
                uiSTYLES_STATE_ICON.BalanceMinus,
                uiSTYLES_STATE_ICON.BalancePlusGray,
                uiSTYLES_STATE_ICON.BalanceMinusGray,
                uiSTYLES_STATE_ICON.OfferPlus,
                uiSTYLES_STATE_ICON.OfferMinus,
                uiSTYLES_STATE_ICON.OfferPlusGray,
                uiSTYLES_STATE_ICON.OfferMinusGray 'Баланс вкл | выкл
                Dim isPlus As Boolean = (state = uiSTYLES_STATE_ICON.BalancePlus Or state = uiSTYLES_STATE_ICON.BalancePlusGray Or
                                         state = uiSTYLES_STATE_ICON.OfferPlus Or state = uiSTYLES_STATE_ICON.OfferPlusGray)
                ' The four Offer values are consecutive (40 to 43), so a range test finds them.
                Dim isOffer As Boolean = (state >= uiSTYLES_STATE_ICON.OfferPlus And state <= uiSTYLES_STATE_ICON.OfferMinusGray)
                borderPen.Color = Color.LimeGreen
                fillBrush1.Color = Color.LimeGreen
                If Not isPlus Then
                    borderPen.Color = Color.DarkRed
                    fillBrush1.Color = Color.DarkRed
                End If
                If state = uiSTYLES_STATE_ICON.BalancePlusGray Or state = uiSTYLES_STATE_ICON.BalanceMinusGray Or
                    state = uiSTYLES_STATE_ICON.OfferPlusGray Or state = uiSTYLES_STATE_ICON.OfferMinusGray Then
                    borderPen.Color = Color.Gray
                    fillBrush1.Color = Color.Gray
                End If
                ' The margin is painted white here, and hover has no effect on the balance icons.
                ' Offers fill the disk and draw the sign in white.
                fillBrush.Color = Color.White
                g.FillEllipse(fillBrush, backRect)
                If isOffer Then g.FillEllipse(fillBrush1, drawRect)
                g.DrawEllipse(borderPen, drawRect)
                borderPen.Width += 1
                If isOffer Then borderPen.Color = Color.White
                ' The minus bar is always drawn; plus adds a vertical stroke of the same 8 px
                ' length, both with the 3 px pen.
                g.DrawLine(borderPen, pos.X - 4, pos.Y, pos.X + 4, pos.Y)
                If isPlus Then
                    g.DrawLine(borderPen, pos.X, pos.Y - 4, pos.X, pos.Y + 4)
                End If

            ' NCLASS is a plain grey dot with no outline or mark.
            Case uiSTYLES_STATE_ICON.NCLASS
                fillBrush1.Color = Color.LightGray
                g.FillEllipse(fillBrush, backRect)
                g.FillEllipse(fillBrush1, drawRect)

            ' Info ignores hover: a blue disk with a white mark made of a short top stroke and a
            ' longer stem, 1 px apart.
            Case uiSTYLES_STATE_ICON.Info 'Информация
                borderPen.Color = Color.White
                fillBrush1.Color = Color.Blue
                fillBrush.Color = Color.White
                g.FillEllipse(fillBrush, backRect)
                g.FillEllipse(fillBrush1, drawRect)
                borderPen.Width += 1
                g.DrawLine(borderPen, pos.X, pos.Y - 4, pos.X, pos.Y - 2)
                g.DrawLine(borderPen, pos.X, pos.Y - 1, pos.X, pos.Y + 4)
            ' The pen is white, so the outline and the two strokes stand out only on the filled
            ' orange form.
            Case uiSTYLES_STATE_ICON.Proccessing 'В процессе
                borderPen.Color = Color.White
                fillBrush1.Color = Color.Orange
                g.FillEllipse(fillBrush, backRect)
                fillBrush.Color = Color.White
                g.FillEllipse(fillBrush, drawRect)
                If mouseOver Then
                    g.FillEllipse(fillBrush1, drawRect)
                End If
                g.DrawEllipse(borderPen, drawRect)
                If mouseOver Then
                    borderPen.Color = Color.White
                End If
                g.DrawLine(borderPen, pos.X, pos.Y + 2, pos.X, pos.Y - 5)
                g.DrawLine(borderPen, pos.X - 2, pos.Y, pos.X + 4, pos.Y)

            Case uiSTYLES_STATE_ICON.MilitaryOK,
                    uiSTYLES_STATE_ICON.MilitaryNone,
                    uiSTYLES_STATE_ICON.MilitaryWrecked,
                    uiSTYLES_STATE_ICON.MilitaryAmmunitionOut,
                    uiSTYLES_STATE_ICON.MilitaryDestroyed 'Боеспособность, отсутствует, разрушено, нет боеприпасов, уничтожено
                Dim fillBrush2 As New SolidBrush(Color.White)
                ' Five-pointed star around the centre, with outer radius 6 px and inner radius 6 /
                ' 2.2 ≈ 2.7 px.
                Dim StarPoints() As PointF = Calculate5StarPoints(pos, 6, 6 / 2.2)
                g.FillEllipse(fillBrush, backRect)
                fillBrush.Color = Color.White
                g.FillEllipse(fillBrush, drawRect)
                ' The star brush stays white unless the state sets it. None and AmmunitionOut draw
                ' a coloured star on a white disk in either form. OK, Wrecked and Destroyed draw a
                ' white star that shows only against the filled disk.
                Select Case state
                    Case uiSTYLES_STATE_ICON.MilitaryNone
                        fillBrush2.Color = Color.DarkGray
                        borderPen.Color = Color.DarkGray
                        fillBrush1.Color = Color.White
                    Case uiSTYLES_STATE_ICON.MilitaryOK
                        borderPen.Color = Color.LimeGreen
                        fillBrush1.Color = Color.LimeGreen
                    Case uiSTYLES_STATE_ICON.MilitaryAmmunitionOut
                        fillBrush2.Color = Color.Red
                        borderPen.Color = Color.Red
                        fillBrush1.Color = Color.White
                    Case uiSTYLES_STATE_ICON.MilitaryWrecked
                        borderPen.Color = Color.Orange
                        fillBrush1.Color = Color.Orange
                    Case uiSTYLES_STATE_ICON.MilitaryDestroyed
                        borderPen.Color = Color.Red
                        fillBrush1.Color = Color.Red
                End Select
                If mouseOver Then
                    g.FillEllipse(fillBrush1, drawRect)
                End If
                g.DrawEllipse(borderPen, drawRect)
                g.FillPolygon(fillBrush2, StarPoints)
                fillBrush2.Dispose()

            ' Ship states use the same colour scheme as the military ones, with an 8 px wide
            ' triangle in place of the star.
            Case uiSTYLES_STATE_ICON.ShipOK, uiSTYLES_STATE_ICON.ShipNone, uiSTYLES_STATE_ICON.ShipFailedOrders,
                 uiSTYLES_STATE_ICON.ShipUnssignedCrew, uiSTYLES_STATE_ICON.ShipWrecked,
                 uiSTYLES_STATE_ICON.ShipAmmunitionOut, uiSTYLES_STATE_ICON.ShipNoOrder

                Dim fillBrush2 As New SolidBrush(Color.White)
                g.FillEllipse(fillBrush, backRect)
                fillBrush.Color = Color.White
                g.FillEllipse(fillBrush, drawRect)
                Dim ShipPoints() As PointF = {New PointF(pos.X, pos.Y - 4), New PointF(pos.X - 4, pos.Y + 3), New PointF(pos.X + 4, pos.Y + 3)}
                Select Case state
                    Case uiSTYLES_STATE_ICON.ShipNone
                        fillBrush2.Color = Color.DarkGray
                        borderPen.Color = Color.DarkGray
                        fillBrush1.Color = Color.White
                    Case uiSTYLES_STATE_ICON.ShipOK
                        borderPen.Color = Color.LimeGreen
                        fillBrush1.Color = Color.LimeGreen
                    Case uiSTYLES_STATE_ICON.ShipFailedOrders,
                         uiSTYLES_STATE_ICON.ShipUnssignedCrew
                        fillBrush2.Color = Color.Orange
                        borderPen.Color = Color.Orange
                        fillBrush1.Color = Color.White
                    Case uiSTYLES_STATE_ICON.ShipWrecked
                        borderPen.Color = Color.Orange
                        fillBrush1.Color = Color.Orange
                    Case uiSTYLES_STATE_ICON.ShipAmmunitionOut
                        fillBrush2.Color = Color.Red
                        borderPen.Color = Color.Red
                        fillBrush1.Color = Color.White
                    Case uiSTYLES_STATE_ICON.ShipNoOrder
                        borderPen.Color = Color.Red
                        fillBrush1.Color = Color.Red
                End Select
                If mouseOver Then
                    g.FillEllipse(fillBrush1, drawRect)
                End If
                g.DrawEllipse(borderPen, drawRect)
                g.FillPolygon(fillBrush2, ShipPoints)
                fillBrush2.Dispose()
        End Select

        g.SmoothingMode = oldSmoothingMode
        g.CompositingQuality = oldSnoothingQuality

        fillBrush.Dispose()
        borderPen.Dispose()
        fillBrush1.Dispose()

        Dim item As New uiTRACKED_ITEM
        item.Style = uiSTYLES_TRACKED_ITEM.StateImage
        item.TrackRect = drawRect
        item.DrawRect = rect
        item.BackColor = backColor
        item.Tip = tipText
        Return item
    End Function

    ''' <summary>
    ''' Draws a refresh symbol: two 150° arcs with arrow heads on a 14 px circle centred in rect,
    ''' leaving two 30° gaps. startAngel rotates both arcs, so redrawing with a changing angle turns
    ''' the symbol. withSign adds a state icon at 0.6 scale in the lower right. TrackRect is the
    ''' whole rect.
    ''' </summary>
    Public Function uiDraw_UpdateButton(g As Graphics, rect As Rectangle, startAngel As Integer, backColor As Color, foreColor As Color, Optional mouseOver As Boolean = False, Optional withSign As uiSTYLES_STATE_ICON = uiSTYLES_STATE_ICON.NONE) As uiTRACKED_ITEM
        Dim item As New uiTRACKED_ITEM
        Dim cx As Integer = CInt(rect.X + rect.Width / 2)
        Dim cy As Integer = CInt(rect.Y + rect.Height / 2)
        Dim irect As Rectangle = uiGetRectangle(cx - 7, cy - 7, uiSIZE_ICON, uiSIZE_ICON)
        Dim pen As New Pen(foreColor)
        Dim cap As New Drawing2D.AdjustableArrowCap(2.5, 2.5)
        Dim arrowEnd As Drawing2D.CustomLineCap = cap
        Dim brush As New SolidBrush(backColor)
        pen.CustomEndCap = arrowEnd
        pen.Width = 2
        g.CompositingQuality = Drawing2D.CompositingQuality.Default
        g.SmoothingMode = Drawing2D.SmoothingMode.Default
        g.FillRectangle(brush, rect)
        g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.DrawArc(pen, irect, startAngel + 120, 150)
        g.DrawArc(pen, irect, startAngel + 300, 150)

        If withSign <> uiSTYLES_STATE_ICON.NONE Then
            Dim scale As Single = 0.6
            ' The sign rect is given in unscaled units: positions are divided by the scale because
            ' ScaleTransform multiplies them again. With irect at X 10 and 14 px wide, X = (24 −
            ' 8.4) / 0.6 = 26, which lands at 15.6 px once scaled, so the 8.4 px icon ends flush
            ' with the circle's right edge.
            Dim signRect As Rectangle = uiGetRectangle(CInt((irect.X + irect.Width - (uiSIZE_ICON * scale)) / scale), CInt((irect.Y + irect.Height - (uiSIZE_ICON * scale)) / scale), irect.Width, irect.Height)
            g.ScaleTransform(scale, scale)
            uiDRAW_StateIcon(withSign, g, signRect, backColor)
            ' ResetTransform returns g to the identity matrix, dropping any transform the caller
            ' had set, not only this scale.
            g.ResetTransform()
        End If

        pen.Dispose()
        arrowEnd.Dispose()
        cap.Dispose()
        brush.Dispose()

        item.DrawRect = rect
        item.TrackRect = rect
        item.BackColor = backColor
        item.Style = uiSTYLES_TRACKED_ITEM.UpdateButton
        Return item
    End Function

    ''' <summary>
    ''' Draws a closed drop-down: a frame inset by 1 px, the selected text on the left and a 12 px
    ''' arrow area on the right. The disabled colours override the hover colours. For a selected
    ''' military part (militaryItem), its compatibility marks stand in front of the text, as in
    ''' the open list.
    ''' </summary>
    Public Function uiDRAW_DropList(selectedText As String, g As Graphics, rect As Rectangle, foreColor As Color, backColor As Color, Optional mouseOver As Boolean = False, Optional enabled As Boolean = True, Optional militaryItem As xml_node = Nothing) As uiTRACKED_ITEM
        If g Is Nothing Or rect.IsEmpty Then Return Nothing

        Dim frontBrush As New SolidBrush(backColor)
        Dim backBrush As New SolidBrush(backColor)
        Dim borderPen As New Pen(SystemColors.ControlDark, 1)
        Dim txtBrush As New SolidBrush(foreColor)
        ' Measured with uiF_NORMAL, the font the text is drawn with, to decide on the tip at the
        ' end.
        Dim selectSize As SizeF = g.MeasureString(selectedText, uiF_NORMAL)
        Dim headerBackRect As Rectangle
        Dim headerFrontRect As Rectangle
        Dim buttonRect As Rectangle
        Dim buttonTopLeft As Point
        Dim buttonBottomSpot As Point
        Dim buttonTopRight As Point

        ' The frame sits 1 px inside rect. The arrow area is the rightmost 12 px of the frame, 1
        ' px in from its border. The text box is centred vertically on the font height, with 2 px
        ' left padding.
        headerBackRect = uiGetRectangle(rect.X + 1, rect.Y + 1, rect.Width - 2, rect.Height - 2)
        buttonRect = uiGetRectangle(headerBackRect.X + headerBackRect.Width - (uiSIZE_CHECKBOX) - 1, headerBackRect.Y, uiSIZE_CHECKBOX, headerBackRect.Height)
        headerFrontRect = uiGetRectangle(headerBackRect.X + 2, CInt(headerBackRect.Y + (headerBackRect.Height - uiF_NORMAL.GetHeight()) / 2 + 1), headerBackRect.Width - uiSIZE_CHECKBOX - 4, CInt((uiF_NORMAL.GetHeight())))

        Dim cx As Integer = CInt(buttonRect.X + buttonRect.Width / 2)
        Dim cy As Integer = CInt(buttonRect.Y + buttonRect.Height / 2)

        ' Chevron 8 px wide and 4 px deep around the arrow area's centre. The loop below draws it
        ' twice, 1 px apart, giving a 2 px stroke.
        buttonTopLeft = uiGetPoint(cx - 4, cy - 2)
        buttonBottomSpot = uiGetPoint(cx, cy + 2)
        buttonTopRight = uiGetPoint(cx + 4, cy - 2)

        If mouseOver Then
            borderPen.Color = SystemColors.HotTrack
            backBrush.Color = Color.FromArgb(25, SystemColors.HotTrack)
        End If
        If enabled = False Then
            borderPen.Color = Color.Gray
            txtBrush.Color = borderPen.Color
            backBrush.Color = backColor
        End If

        g.FillRectangle(frontBrush, rect)
        g.FillRectangle(backBrush, headerBackRect)
        g.DrawRectangle(borderPen, headerBackRect)
        If militaryItem IsNot Nothing Then
            ' The part's tags are read as the open list reads them.
            Dim tags As Object = militaryItem("connection")
            ' When connection is a child node rather than a value, the tags come from con_tags,
            ' with dots turned into spaces so they split like a space-separated tag string.
            If TypeOf tags Is xml_node Then tags = Replace(militaryItem("con_tags"), ".", " ")
            ' Only the kind marks are drawn (no size, no race), at the text's left edge. Each mark
            ' takes 15 px, so the text box is shifted right and narrowed by that much per mark.
            Dim marks As Integer = uiDRAW_Military_Compatibility(g, headerFrontRect.X, CInt(headerBackRect.Y + (headerBackRect.Height - uiSIZE_CELL_HEIGHT) / 2), tags, militaryItem("properties.identification.makerrace"), False, True, False).Count
            headerFrontRect.X += marks * 15
            headerFrontRect.Width -= marks * 15
        End If
        g.DrawString(selectedText, uiF_NORMAL, txtBrush, headerFrontRect, uiSF_LEFT)
        For I = 1 To 2
            If I = 2 Then
                buttonTopLeft.Y = buttonTopLeft.Y + 1
                buttonBottomSpot.Y = buttonBottomSpot.Y + 1
                buttonTopRight.Y = buttonTopRight.Y + 1
            End If
            g.DrawLine(borderPen, buttonTopLeft, buttonBottomSpot)
            g.DrawLine(borderPen, buttonBottomSpot, buttonTopRight)
        Next

        frontBrush.Dispose()
        backBrush.Dispose()
        borderPen.Dispose()
        txtBrush.Dispose()

        Dim track As New uiTRACKED_ITEM
        track.Style = uiSTYLES_TRACKED_ITEM.DropList
        track.TrackRect = headerBackRect
        track.DrawRect = rect
        track.BackColor = backColor
        ' The tip test uses the text box as narrowed by the marks, so marks can trigger a tip for
        ' text that would otherwise fit.
        If selectSize.Width + 1 > headerFrontRect.Width Then track.Tip = selectedText
        Return track
    End Function

    ''' <summary>
    ''' Draws the compatibility marks of a military slot or part in a row from (x, y), one 14 px
    ''' mark every 15 px: its size (filled, e.g. "M" for medium), each further tag of its kind
    ''' (framed, e.g. "HI" for highpower) and the maker race (framed in blue, e.g. "AR" for argon).
    ''' The class words weapon and turret get no mark. Returns one tracked item per mark, with the
    ''' tag as its tip, so that hovering a mark names it.
    ''' </summary>
    Public Function uiDRAW_Military_Compatibility(g As Graphics, x As Integer, y As Integer, tags As String, race As String,
                                                  Optional withSize As Boolean = True, Optional withKinds As Boolean = True, Optional withRace As Boolean = True) As Collection
        Dim result As New Collection
        ' With no Graphics an empty collection comes back, so a caller counting marks gets 0.
        If g Is Nothing Then Return result

        ' Each mark is {label, tip, kind}.
        Dim marks As New List(Of String())
        ' Size words map to short labels. Any other tag except weapon and turret becomes a kind
        ' mark labelled with its first two letters in upper case, so two tags with the same first
        ' two letters get the same label.
        Dim sizes As New Dictionary(Of String, String) From {{"extrasmall", "XS"}, {"small", "S"}, {"medium", "M"}, {"large", "L"}, {"extralarge", "XL"}}
        If tags IsNot Nothing Then
            ' Empty entries are removed, so doubled spaces add no marks. Marks keep the order of
            ' the tags, and the race mark always comes last.
            For Each tag As String In tags.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                If sizes.ContainsKey(tag) Then
                    If withSize Then marks.Add({sizes(tag), tag, "size"})
                ElseIf withKinds And tag <> "weapon" And tag <> "turret" Then
                    marks.Add({UCase(Left(tag, 2)), tag, "kind"})
                End If
            Next
        End If
        If withRace AndAlso Len(race) > 0 Then marks.Add({UCase(Left(race, 2)), race, "race"})

        ' 6-point bold labels, centred both ways in each 14 px square.
        Dim markFont As New Font(uiF_NORMAL.FontFamily, 6, FontStyle.Bold)
        Dim brush As New SolidBrush(Color.DimGray)
        Dim pen As New Pen(Color.DimGray, 1)
        ' Marks are centred vertically in a cell; with 20 px cells they sit at y + 3.
        Dim rect As Rectangle = uiGetRectangle(x, CInt(y + (uiSIZE_CELL_HEIGHT - uiSIZE_ICON) / 2), uiSIZE_ICON, uiSIZE_ICON)
        For Each mark In marks
            brush.Color = If(mark(2) = "race", Color.SteelBlue, Color.DimGray)
            pen.Color = brush.Color
            ' Size marks are filled and lettered in white. Other marks get a 1 px outline drawn 13
            ' px wide, so it stays within the 14 px square.
            If mark(2) = "size" Then
                g.FillRectangle(brush, rect)
                brush.Color = Color.White
            Else
                g.DrawRectangle(pen, rect.X, rect.Y, rect.Width - 1, rect.Height - 1)
            End If
            g.DrawString(mark(0), markFont, brush, rect, uiSF_CENTER)

            Dim item As New uiTRACKED_ITEM
            item.Style = uiSTYLES_TRACKED_ITEM.StateImage
            item.TrackRect = rect
            item.DrawRect = rect
            item.Tip = mark(1)
            ' Each mark gets its own new ToolTip object.
            item.ToolTip = New ToolTip
            result.Add(item)
            rect.X += 15
        Next

        markFont.Dispose()
        brush.Dispose()
        pen.Dispose()
        Return result
    End Function

    ''' <summary>
    ''' Draws a scroller strip with a light top edge, a dark bottom edge and three 4 px dots, 10 px
    ''' apart, in the middle. The style passed in is returned unchanged, so the same code serves
    ''' both the top and the bottom scroller.
    ''' </summary>
    Public Function UIDraw_DropListScroller(style As uiSTYLES_TRACKED_ITEM, g As Graphics, rect As Rectangle, mouseOver As Boolean) As uiTRACKED_ITEM
        If g Is Nothing Or rect.IsEmpty Then Return Nothing

        Dim backBrush As New SolidBrush(SystemColors.Control)
        Dim dotBrush As New SolidBrush(SystemColors.ControlDark)
        Dim borderPen As New Pen(SystemColors.ControlLightLight, 1)
        Dim posTop As Integer = rect.Top
        Dim posBottom As Integer = rect.Top + rect.Height - 1
        ' The opaque control-colour fill comes first, so the 25-alpha hover tint below blends over
        ' it rather than over the old content.
        g.FillRectangle(backBrush, rect)
        If mouseOver Then
            backBrush.Color = Color.FromArgb(25, SystemColors.HotTrack)
            dotBrush.Color = SystemColors.HotTrack
        End If
        g.FillRectangle(backBrush, rect)
        g.DrawLine(borderPen, rect.Left, posTop, rect.Right, posTop)
        borderPen.Color = SystemColors.ControlDark
        g.DrawLine(borderPen, rect.Left, posBottom, rect.Right, posBottom)

        Dim cx As Integer = CInt(rect.Left + rect.Width / 2)
        Dim cy As Integer = CInt(rect.Top + rect.Height / 2)

        Dim oldSmoothingMode As Drawing2D.SmoothingMode = g.SmoothingMode
        Dim oldSnoothingQuality As Drawing2D.CompositingQuality = g.CompositingQuality
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality

        g.FillEllipse(dotBrush, cx - 2, cy - 2, 4, 4)
        g.FillEllipse(dotBrush, cx - 10 - 2, cy - 2, 4, 4)
        g.FillEllipse(dotBrush, cx + 10 - 2, cy - 2, 4, 4)

        g.SmoothingMode = oldSmoothingMode
        g.CompositingQuality = oldSnoothingQuality

        borderPen.Dispose()
        backBrush.Dispose()
        dotBrush.Dispose()

        Dim item As New uiTRACKED_ITEM
        item.DrawRect = rect
        item.TrackRect = rect
        item.Style = style
        Return item
    End Function

    ''' <summary>
    ''' Draws an svg's items into rect: fills rect with backColor, clips to it, maps svg coordinates
    ''' into it according to the layout, then draws each line, rect, circle, ellipse, polygon and
    ''' path. Returns Nothing without an svg or for an empty rect. With no Graphics or no items it
    ''' draws nothing but still returns the item, whose Tag is the svg id.
    ''' </summary>
    Public Function uiDRAW_SVG(enabled As Boolean, svg As svg, layout As ImageLayout, g As Graphics, rect As Rectangle, backColor As Color, Optional foreColor As Color = Nothing, Optional mouseOver As Boolean = False,
                               Optional constColors() As String = Nothing, Optional angle As Single = 0, Optional useMouseEvents As Boolean = False, Optional removedColors() As String = Nothing) As uiTRACKED_ITEM
        If svg Is Nothing Or rect.IsEmpty Then Return Nothing
        ' Items.Count converts to Boolean, so any non-zero count draws.
        If g Is Nothing = False AndAlso svg.Items.Count Then

            Dim borderPen As New Pen(Color.Black, 1)
            Dim brush As New SolidBrush(backColor)
            Dim storeGraphicsState As Drawing2D.GraphicsState = g.Save()
            ' Mono's libgdiplus maps the saved clip through the transform current at Restore, so
            ' the transform is put back before Restore (g.VisibleClipBounds stays as it was).
            Dim storeTransform As Drawing2D.Matrix = g.Transform
            ' Quality and smoothing come from the svg object, so each image sets its own
            ' anti-aliasing. The saved state brings the caller's settings back afterwards.
            g.CompositingQuality = svg.Quality
            g.SmoothingMode = svg.Smooth

            g.FillRectangle(brush, rect)
            Dim clipRegion As New Region(New RectangleF(rect.X, rect.Y, rect.Width, rect.Height))
            g.Clip = clipRegion
            clipRegion.Dispose()

            Select Case layout
                ' None keeps the svg at its own scale, from rect's top-left corner.
                Case ImageLayout.None
                    'shift transform to upper-left corner
                    g.TranslateTransform(rect.X, rect.Y)
                Case ImageLayout.Center
                    'shift transform to center
                    g.TranslateTransform(rect.X + (rect.Width - svg.Width) / 2, rect.Y + (rect.Height - svg.Height) / 2)
                Case ImageLayout.Stretch
                    'no need to shift. translate and stretch
                    g.TranslateTransform(rect.X, rect.Y)
                    ' Stretch scales both axes independently, so the aspect ratio follows the
                    ' rect.
                    g.ScaleTransform(rect.Width / svg.Width, rect.Height / svg.Height)
                Case ImageLayout.Zoom
                    'no need to shift. Translate and zoom
                    Dim zoomX As Single = rect.Width / svg.Width
                    Dim zoomY As Single = rect.Height / svg.Height

                    Dim zoom As Single = zoomX
                    If zoom > zoomY Then zoom = zoomY
                    If angle = 0 Then
                        g.TranslateTransform(rect.X + (rect.Width - svg.Width * zoom) / 2, rect.Y + (rect.Height - svg.Height * zoom) / 2)
                        g.ScaleTransform(zoom, zoom)
                    Else
                        ' With an angle, the bounds of the rect rotated by that angle are
                        ' measured, and the origin is moved so the rotated content is centred in
                        ' rect. The zoom is the same as without rotation, so the clip can cut off
                        ' the corners.
                        Dim path As New Drawing2D.GraphicsPath
                        path.AddRectangle(New RectangleF(0, 0, rect.Width, rect.Height))
                        Dim m As New Drawing2D.Matrix
                        m.Rotate(angle)
                        Dim bounds As RectangleF = path.GetBounds(m)
                        path.Dispose()
                        m.Dispose()
                        g.TranslateTransform(rect.X, rect.Y)
                        g.TranslateTransform(-bounds.X - ((bounds.Width - rect.Width) / 2), -bounds.Y - ((bounds.Height - rect.Height) / 2))
                        g.RotateTransform(angle)
                        g.ScaleTransform(zoom, zoom)
                    End If
                Case ImageLayout.Tile
                    Error 11
            End Select

            ' Colour rules per item, in order: the item's own named colour (alpha 200 unless
            ' hovered or a foreColor is given); foreColor replacing it (alpha 200 only with
            ' useMouseEvents and no hover); constColors restoring the item colour; removedColors
            ' painting the back colour; disabled forcing grey over everything.
            For Each svgItem In svg.Items
                If (svgItem.Fill Is Nothing) = False Then

                    Dim itemColor As Color = Color.FromName(svgItem.Fill)
                    If mouseOver = False And foreColor.IsEmpty Then itemColor = Color.FromArgb(200, itemColor)
                    brush.Color = itemColor

                    If foreColor.IsEmpty = False Then
                        If useMouseEvents And mouseOver = False Then
                            brush.Color = Color.FromArgb(200, foreColor)
                        Else
                            brush.Color = foreColor
                        End If
                    End If

                    'For const Colors
                    If constColors Is Nothing = False Then
                        For Each constColor In constColors
                            ' Matching is case-insensitive. itemColor carries alpha 200 here only
                            ' when no foreColor was given.
                            If constColor.ToLower = svgItem.Fill.tolower Then brush.Color = itemColor
                        Next
                    End If

                    'For dynamicall removed colors
                    If removedColors Is Nothing = False Then
                        For Each removedColor In removedColors
                            If removedColor.ToLower = svgItem.Fill.tolower Then brush.Color = backColor
                        Next
                    End If
                    If enabled = False Then brush.Color = Color.Gray
                End If

                If (svgItem.Stroke Is Nothing) = False Then
                    Dim itemColor As Color = Color.FromName(svgItem.Stroke)
                    If mouseOver = False And foreColor.IsEmpty Then itemColor = Color.FromArgb(200, itemColor)
                    borderPen.Color = itemColor
                    ' Stroke width comes from the item in svg units, so it scales with the
                    ' transform.
                    borderPen.Width = svgItem.StrokeWidth
                    If foreColor.IsEmpty = False Then borderPen.Color = foreColor

                    If constColors Is Nothing = False Then
                        For Each constColor In constColors
                            If constColor.ToLower = svgItem.Stroke.tolower Then borderPen.Color = itemColor
                        Next
                    End If

                    If removedColors Is Nothing = False Then
                        For Each removedColor In removedColors
                            If removedColor.ToLower = svgItem.Stroke.tolower Then
                            End If
                        Next
                    End If

                    If enabled = False Then borderPen.Color = Color.Gray
                End If

                If TypeOf svgItem Is svg_line Then
                    Dim line As svg_line = DirectCast(svgItem, svg_line)
                    g.DrawLine(borderPen, line.X1, line.Y1, line.X2, line.Y2)
                End If

                If TypeOf svgItem Is svg_rect Then
                    Dim rectangle As svg_rect = DirectCast(svgItem, svg_rect)
                    If rectangle.Fill Is Nothing = False Then
                        g.FillRectangle(brush, rectangle.X, rectangle.Y, rectangle.Width, rectangle.Height)
                    End If
                    If rectangle.Stroke Is Nothing = False Then
                        g.DrawRectangle(borderPen, rectangle.X, rectangle.Y, rectangle.Width, rectangle.Height)
                    End If
                End If

                If TypeOf svgItem Is svg_circle Then
                    Dim circle As svg_circle = DirectCast(svgItem, svg_circle)
                    If circle.Fill Is Nothing = False Then
                        g.FillEllipse(brush, circle.CX - (circle.R / 2), circle.CY - (circle.R / 2), circle.R, circle.R)
                    End If
                    If circle.Stroke Is Nothing = False Then
                        g.DrawEllipse(borderPen, circle.CX - (circle.R / 2), circle.CY - (circle.R / 2), circle.R, circle.R)
                    End If
                End If

                If TypeOf svgItem Is svg_ellipse Then
                    Dim Ellipse As svg_ellipse = DirectCast(svgItem, svg_ellipse)
                    If Ellipse.Fill Is Nothing = False Then
                        g.FillEllipse(brush, Ellipse.CX - (Ellipse.RX / 2), Ellipse.CY - (Ellipse.RY / 2), Ellipse.RX, Ellipse.RY)
                    End If
                    If Ellipse.Stroke Is Nothing = False Then
                        g.DrawEllipse(borderPen, Ellipse.CX - (Ellipse.RX / 2), Ellipse.CY - (Ellipse.RY / 2), Ellipse.RX, Ellipse.RY)
                    End If
                End If

                If TypeOf svgItem Is svg_polygon Then
                    Dim polygon As svg_polygon = DirectCast(svgItem, svg_polygon)
                    If polygon.Fill Is Nothing = False Then
                        g.FillPolygon(brush, polygon.Points)
                    End If
                    If polygon.Stroke Is Nothing = False Then
                        g.DrawPolygon(borderPen, polygon.Points)
                    End If
                End If

                If TypeOf svgItem Is svg_path Then
                    Dim path As svg_path = DirectCast(svgItem, svg_path)
                    Dim svgPath As Drawing2D.GraphicsPath = path.Path
                    If path.Fill Is Nothing = False Then
                        g.FillPath(brush, path.Path)
                    End If
                    If path.Stroke Is Nothing = False Then
                        g.DrawPath(borderPen, path.Path)
                    End If
                End If
            Next

            borderPen.Dispose()
            brush.Dispose()

            g.Transform = storeTransform
            g.Restore(storeGraphicsState)

        End If

        Dim item As New uiTRACKED_ITEM
        item.Style = uiSTYLES_TRACKED_ITEM.SVGButton
        item.TrackRect = rect
        item.DrawRect = rect
        item.BackColor = backColor
        item.Tip = Nothing
        item.Tag = svg.Id 'for cache

        Return item
    End Function

    ''' <summary>
    ''' Colour for a faction id: Black when unknown (Gray when uiColors is False), Green for the
    ''' player when uiColors is True, otherwise the faction's r/g/b values. An unknown id that
    ''' contains visitor takes the colour of the visitor faction. Runs under mSyncLock.
    ''' </summary>
    Public Function uiGetFactionColor(factionId As String, Optional uiColors As Boolean = True) As Color
        SyncLock mSyncLock
            Dim fcolor As Color = Color.Black
            If uiColors = False Then fcolor = Color.Gray

            If Factions.Contains(factionId) = True Then
                Dim faction As xml_node = Factions(factionId)
                If faction("id") = "player" And uiColors = True Then
                    fcolor = Color.Green
                Else
                    fcolor = Color.FromArgb(faction("color.r"), faction("color.g"), faction("color.b"))
                End If
            ElseIf factionId.Contains("visitor") Then
                Dim faction As xml_node = Factions("visitor")
                fcolor = Color.FromArgb(faction("color.r"), faction("color.g"), faction("color.b"))
            End If

            Return fcolor
        End SyncLock
    End Function

    ''' <summary>
    ''' Colour for a coalition: Black when it is unknown or has no colour node, otherwise its
    ''' a/r/g/b values. Given playerCoalition, the result is only Blue (the player's own coalition)
    ''' or DarkRed (any other), whatever colour is stored.
    ''' </summary>
    Public Function uiGetCoalitionColor(coalitionId As String, Optional playerCoalition As String = Nothing) As Color
        SyncLock mSyncLockCoalitions
            Dim fcolor As Color = Color.Black
            If Coalitions.Contains(coalitionId) = True Then
                Dim coal As xml_node = Coalitions(coalitionId)

                If coal("color") Is Nothing = False Then fcolor = Color.FromArgb(coal("color.a"), coal("color.r"), coal("color.g"), coal("color.b"))
                ' For a colour built from numbers, Color.Name is its ARGB hex text, so this
                ' compares one exact colour value and replaces it with the visitor faction colour.
                If fcolor.Name = "ffffff00" Then fcolor = uiGetFactionColor("visitor")
                ' Single-line If: the Else belongs to the inner If, so nothing changes when
                ' playerCoalition is Nothing.
                If playerCoalition Is Nothing = False Then If coal("id") = playerCoalition Then fcolor = Color.Blue Else fcolor = Color.DarkRed
            End If

            Return fcolor
        End SyncLock
    End Function

    ''' <summary>
    ''' Formats seconds as a day count, hours, minutes and seconds, each number followed by its text
    ''' ({1001,104}, {1001,102}, {1001,103}, {1001,100}). Lower parts that are zero are left out,
    ''' and the remainder under an hour is formatted recursively. Example: 90061 s is 25.017 h,
    ''' giving 1 day and 1 hour; the recursion on 61 s adds 1 minute and 1 second.
    ''' </summary>
    Public Function ui_FormatTime(TimeInSecond As Integer, Optional FullFormat As Boolean = True) As String
        Dim Result As String = ""
        If TimeInSecond < 60 Then
            Result &= CStr(TimeInSecond) & Languages.GetText(" {1001,100}")
        ElseIf TimeInSecond < 3600 Then
            Dim minutes As Single = CSng(TimeInSecond / 60)
            ' Exactness test on the Single quotient: 120 s gives exactly 2 and prints minutes
            ' only, while 125 s gives 2.083 and adds " 5" seconds.
            If Math.Truncate(minutes) <> minutes Then
                Result = CStr(Math.Truncate(minutes)) & Languages.GetText(" {1001,103}")
                Dim realsec As Single = TimeInSecond - (60 * Math.Truncate(minutes))
                Result &= " " & CStr(realsec) & Languages.GetText(" {1001,100}")
            Else
                Result = CStr(Math.Truncate(minutes)) & Languages.GetText(" {1001,103}")
            End If

        Else
            Dim hours As Single = CSng(TimeInSecond / 3600)
            ' Whole days come from the truncated hours, and the hours shown are those left within
            ' the day: 50 h gives 2 days and 2 hours.
            Dim day As Single = Fix(Math.Truncate(hours) / 24)
            If Math.Truncate(hours) <> hours Then
                Result = CStr(Fix(hours - (day * 24))) & Languages.GetText(" {1001,102}")
                Dim minstr As String = ui_FormatTime(CInt(TimeInSecond - (3600 * Math.Truncate(hours))), FullFormat)
                Result &= " " & minstr
            Else
                Result = CStr(Fix(hours - (day * 24))) & Languages.GetText(" {1001,102}")
            End If
            If day > 0 Then Result = day.ToString & " " & Languages.GetText("{1001,104}") & " " & Result
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Maps a transport string to a display colour after trimming and lower-casing. Only the exact
    ''' listed strings match, including the combined ones; anything else, and Nothing, gives Black.
    ''' </summary>
    Public Function ui_WareTransportColor(transport As String) As Color
        Dim tpcolor As Color = Color.Black
        If transport Is Nothing Then Return tpcolor

        Select Case transport.Trim.ToLower
            Case "condensate"
                tpcolor = Color.DarkMagenta
            Case "container"
                tpcolor = Color.DarkBlue
            Case "solid"
                tpcolor = Color.Sienna
            Case "liquid"
                tpcolor = Color.SteelBlue
            Case "container liquid solid"
                tpcolor = Color.Green
            Case "energy", "energy fuel", "fuel"
                tpcolor = Color.DarkOrange
            Case "ship"
                tpcolor = Color.DarkCyan
            Case Else
                tpcolor = Color.Black
        End Select
        Return tpcolor
    End Function

    ''' <summary>
    ''' Turns a space-separated transport list into names joined by "/", looking each part up by key
    ''' in the transports defaults and using the undefined entry for unknown keys. Example:
    ''' "container liquid" gives the two names as A/B. The parts are not trimmed, so a doubled space
    ''' yields an empty part that maps to the undefined name. Nothing gives an empty string.
    ''' </summary>
    Public Function ui_WareTransportName(transport As String) As String
        Dim result As String = ""
        Dim transportarr() As String

        If transport Is Nothing = False Then
            If transport.Contains(" ") Then
                transportarr = transport.Split(" ")
            Else
                transportarr = {transport}
            End If

            For Each item In transportarr
                If result.Length > 0 Then result &= "/"
                If WaresDefaults("transports").Nodes.Contains(item) Then
                    result &= WaresDefaults("transports").Nodes(item)("name")
                Else
                    result &= WaresDefaults("transports").Nodes("undefined")("name")
                End If
            Next
        End If

        Return result
    End Function

    ''' <summary>
    ''' Converts a raw relation value to a logarithmic level, ±10·log10(|v|·1000), rounded to one
    ''' decimal and keeping the sign. Examples: 0.01 → 10, 0.1 → 20, 0.001 → 0, −0.032 → −15.1. The
    ''' input is first rounded to 5 decimals, so values smaller than 0.000005 in size give 0.
    ''' </summary>
    Public Function ui_GetRelation(relation As Single) As Single
        Dim result As Single = Math.Round(relation, 5)

        'Рассчет уровня отношений
        If result < 0 Then
            result = Math.Round(-10 * Math.Log10(-(result * 1000)), 1)
        ElseIf result > 0 Then
            result = Math.Round(10 * Math.Log10(result * 1000), 1)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns the rounded relation level of a faction toward the player. The faction is found by
    ''' key in targetFactions (Factions when Nothing) or, failing that, by scanning for a node whose
    ''' id matches. Its relations children are then searched for the entry with faction player. Any
    ''' missing piece gives 0. Example: a stored 0.1 gives level 20.
    ''' </summary>
    Public Function ui_GetPlayerRelation(factionId As String, targetFactions As Collection) As Integer
        SyncLock mSyncLock

            If factionId Is Nothing Then Return 0
            If targetFactions Is Nothing Then targetFactions = Factions

            Dim target As xml_node = Nothing

            If targetFactions.Contains(factionId) = False Then
                For Each Item As xml_node In targetFactions
                    If Item("id") = factionId Then
                        target = Item
                        Exit For
                    End If
                Next
            Else
                target = targetFactions(factionId)
            End If

            If target Is Nothing Then Return 0
            Dim result As Integer = 0

            'Взаимоотношения с игроком
            If target("relations") Is Nothing Then Return 0
            For Each relation As xml_node In target("relations").Nodes
                If relation("faction") = "player" Then
                    ' CInt rounds the one-decimal level, so −15.1 becomes −15.
                    result = CInt(ui_GetRelation(relation("relation")))
                    Exit For
                End If
            Next

            Return result
        End SyncLock
    End Function

    ''' <summary>
    ''' Colour of a faction's standing with the player: Gray for Nothing, LimeGreen for the player
    ''' itself, Red at level −20 or below, light red from −19 to −10, and Blue above −10.
    ''' </summary>
    Public Function ui_GetRelationColor(factionId As String, targetFactions As Collection) As Color
        SyncLock (mSyncLock)
            If factionId Is Nothing Then Return Color.Gray
            If factionId = "player" Then Return Color.LimeGreen

            Dim relation As Integer = ui_GetPlayerRelation(factionId, targetFactions)
            Select Case relation
                Case Is <= -10
                    If relation > -20 Then
                        Return Color.FromArgb(245, 163, 163)
                    Else
                        Return Color.Red
                    End If
                Case Else
                    Return Color.Blue
            End Select
        End SyncLock

    End Function

    ''' <summary>
    ''' Converts an integer to Roman numerals. Three passes handle units, tens and hundreds, using
    ''' the letter at i as one, at i+1 as five and at i+2 as ten (I/V/X, then X/L/C, then C/D/M).
    ''' Whatever remains is thousands, written as repeated M. Negative numbers get a leading minus,
    ''' and 0 returns "0". Example: 1994 → IV, then XC in front, then CM, then M, giving MCMXCIV.
    ''' </summary>
    Public Function ui_NumberToRoman(n As Integer) As String
        If n = 0 Then Return "0"
        Dim i As Integer
        Dim tmpStr As String
        Dim intNumber As Integer

        intNumber = System.Math.Abs(n)
        tmpStr = ""

        For i = 1 To 5 Step 2
            Select Case intNumber Mod 10
                Case 0 To 3
                    ' PadLeft to the current length plus the digit puts that many copies of the
                    ' one-letter in front: 3 in front of "" gives "III".
                    tmpStr = tmpStr.PadLeft((intNumber Mod 10) + Len(tmpStr), Mid("IVXLCDM", i, 1))
                Case 4
                    tmpStr = Mid("IVXLCDM", i, 2) & tmpStr
                Case 5 To 8
                    ' For 5 to 8: the five-letter, then digit − 5 one-letters, in front of the
                    ' lower places. A 7 in the units gives VII, and a 6 in the tens before "IV"
                    ' gives LXIV.
                    tmpStr = Mid("IVXLCDM", i + 1, 1) & tmpStr.PadLeft((intNumber Mod 10) - 5 + Len(tmpStr), Mid("IVXLCDM", i, 1))
                Case 9
                    tmpStr = Mid("IVXLCDM", i, 1) & Mid("IVXLCDM", i + 2, 1) & tmpStr
            End Select
            intNumber = intNumber \ 10
        Next

        tmpStr = tmpStr.PadLeft(intNumber + Len(tmpStr), "M")
        If n < 0 Then tmpStr = "-" & tmpStr
        Return tmpStr
    End Function

    '===============================================================
    '                        UNIVERSAL TOOLTIP DRAWER
    '===============================================================
    <Serializable>
    Public Structure ToolTipInfoString
        ''' <summary>
        ''' One tooltip row. Caption rows draw their caption bold (normal when Tag is moduleInfo).
        ''' SignState holds a uiSTYLES_STATE_ICON value as an Integer. Status is drawn bold and
        ''' right-aligned in StatusColor. SvgParams is read as {svg name, colour} for a small logo.
        ''' </summary>
        Public IsGroupCaption As Boolean
        Public SignState As Integer
        Public Caption As String
        Public CaptionColor As Color
        Public Status As String
        Public StatusColor As Color
        Public Tag As String
        Public Ref As Object
        Public SvgParams As Object
    End Structure

    ''' <summary>
    ''' Measures a collection of rows for SignToolTip_Draw. Without a usable maxHeight, the rows
    ''' form one column cut off at the primary screen's working-area height. With maxHeight, rows
    ''' wrap into further columns whenever the next row would pass it; each column's width is
    ''' appended to columnsWidth (created when Nothing). Only the first column's height counts, and
    ''' 2 px are added to the height and 5 px to the width.
    ''' </summary>
    Public Function ui_GetToolTipSize(tips As Collection, Optional maxHeight As Integer = -1, Optional ByRef columnsWidth As Collection = Nothing) As Size
        Const firstGroupItem As Boolean = True

        Dim resultSize As New Size(0, 0)
        If tips Is Nothing OrElse tips.Count = 0 Then Return resultSize

        ' Limits under ten rows are treated as no limit. Example with 20 px rows and maxHeight
        ' 250: each column holds 12 rows, so 30 rows give columns of 12, 12 and 6, with a height
        ' of 240 + 2.
        If maxHeight < uiSIZE_CELL_HEIGHT * 10 Then maxHeight = -1
        Dim columnWidth As Integer = 0
        Dim leftIndent As Integer = 3
        Dim maxColumnWidth As Integer = 0
        Dim maxColumnHeight As Integer = 0

        Dim hasSign As Boolean = False
        Dim resultColumnWidth As Single = 0
        Dim resultLineHeight As Single = 0
        Dim resultMults As Boolean = False

        ' A sign on the first row reserves an icon slot, one cell height wide, on every row of the
        ' first column.
        If Not tips(1).SignState = uiSTYLES_STATE_ICON.NONE Then hasSign = True

        If columnsWidth Is Nothing Then columnsWidth = New Collection

        For Each item In tips
            Dim itemInfo As ToolTipInfoString = DirectCast(item, ToolTipInfoString)

            'Check new column position
            If maxHeight = -1 Then
                If resultLineHeight + uiSIZE_CELL_HEIGHT > My.Computer.Screen.WorkingArea.Height Then
                    resultSize.Height = CInt(resultLineHeight)
                    Exit For
                End If
            Else
                If resultLineHeight + uiSIZE_CELL_HEIGHT > maxHeight Then
                    ' Closing a column: the first one fixes the height and has its sign slot added
                    ' to its width. Later columns start 3 px wide, with no shared sign slot, and
                    ' widen only for rows that have their own sign.
                    If resultMults = False Then resultSize.Height = CInt(resultLineHeight)
                    If hasSign Then resultColumnWidth += uiSIZE_CELL_HEIGHT
                    resultSize.Width = CInt(resultSize.Width + resultColumnWidth)

                    columnsWidth.Add(resultColumnWidth)

                    resultColumnWidth = uiSIZE_SEPARATOR
                    resultLineHeight = 0
                    resultMults = True
                    hasSign = False
                    leftIndent = 3
                End If
            End If

            Dim hasStateIcon As Boolean = False
            If resultMults And itemInfo.SignState <> uiSTYLES_STATE_ICON.NONE Then hasStateIcon = True
            resultLineHeight += uiSIZE_CELL_HEIGHT

            maxColumnWidth = 0
            Select Case itemInfo.IsGroupCaption
                Case True
                    If itemInfo.IsGroupCaption = firstGroupItem Then
                        Dim mainFont As Font = uiF_BOLD
                        If itemInfo.Tag = "moduleInfo" Then mainFont = uiF_NORMAL

                        ' Caption width is the indent plus the caption text plus 1, plus the bold
                        ' status width + 2 when there is a status.
                        maxColumnWidth = leftIndent + TextRenderer.MeasureText(itemInfo.Caption, mainFont).Width + 1
                        If Len(itemInfo.Status) > 0 Then
                            maxColumnWidth = maxColumnWidth + (TextRenderer.MeasureText(itemInfo.Status, uiF_BOLD).Width + 2)
                        End If
                    End If
                Case False
                    maxColumnWidth = leftIndent + TextRenderer.MeasureText(itemInfo.Caption, uiF_NORMAL).Width + TextRenderer.MeasureText(itemInfo.Status, uiF_BOLD).Width + 2
            End Select

            If itemInfo.SvgParams Is Nothing = False Then
                ' A logo adds one cell height, but only when its name is in SVGImages.
                If SVGImages.Contains(itemInfo.SvgParams(0)) Then maxColumnWidth += uiSIZE_CELL_HEIGHT
            End If

            If hasStateIcon Then
                maxColumnWidth += uiSIZE_CELL_HEIGHT
            End If
            ' A column's width is its widest row plus the 3 px separator.
            If (maxColumnWidth + uiSIZE_SEPARATOR > resultColumnWidth) Then resultColumnWidth = maxColumnWidth + uiSIZE_SEPARATOR
        Next

        resultSize.Width = CInt(resultSize.Width + resultColumnWidth)
        columnsWidth.Add(resultColumnWidth)

        ' In single-column mode the height is the sum of the rows, and the sign slot is added to
        ' the width once here.
        If Not resultMults Then
            resultSize.Height = CInt(resultLineHeight)
            If hasSign Then resultSize.Width += uiSIZE_CELL_HEIGHT
        End If

        resultSize.Height += 2
        resultSize.Width += 5

        Return resultSize
    End Function

    ''' <summary>
    ''' Popup handler for a sign tooltip. The ToolTip's Tag is either the row collection or an
    ''' Object array {rows, maxHeight, column widths}; any other Tag keeps the default size. The
    ''' column widths computed here are not kept, so SignToolTip_Draw reads the widths from the
    ''' third array element.
    ''' </summary>
    Public Sub SignToolTip_Popup(sender As Object, e As PopupEventArgs)
        If TypeOf sender Is ToolTip Then
            Dim TP As ToolTip = DirectCast(sender, ToolTip)
            Dim columnsWidth As Collection = Nothing
            Dim tips As Collection = Nothing
            Dim maxHeight As Integer = -1

            If TypeOf TP.Tag Is Collection Then
                tips = TP.Tag

            ElseIf TypeOf TP.Tag Is Object() Then   'Tips - column widths - max height
                If TP.Tag.Length = 3 Then
                    tips = TP.Tag(0)
                    maxHeight = CInt(TP.Tag(1))
                Else
                    Exit Sub
                End If
            Else
                Exit Sub
            End If

            e.ToolTipSize = ui_GetToolTipSize(tips, maxHeight)
        End If
    End Sub

    ''' <summary>
    ''' Draw handler matching SignToolTip_Popup. It clears to the window colour and draws each row
    ''' as optional state icon, optional logo, caption text and a right-aligned bold status. It
    ''' wraps into the next column when a row would pass the height. It ends with a border in the
    ''' colour of the first row's sign, or Blue when the tooltip title is stationInfo.
    ''' </summary>
    Public Sub SignToolTip_Draw(sender As Object, e As DrawToolTipEventArgs)
        Const firstGroupItem As Boolean = True
        If TypeOf sender Is ToolTip Then
            Dim TP As ToolTip = DirectCast(sender, ToolTip)
            Dim columnsWidth As Collection = Nothing
            Dim maxHeight As Integer = -1
            Dim useWidth As Boolean = False
            Dim tips As Collection = Nothing

            If TypeOf TP.Tag Is Collection Then
                tips = TP.Tag
            ElseIf TypeOf TP.Tag Is Object() Then   'Tips - column widths - max height
                If TP.Tag.Length = 3 Then
                    tips = TP.Tag(0)
                    maxHeight = CInt(TP.Tag(1))
                    columnsWidth = TP.Tag(2)
                Else
                    Exit Sub
                End If
            Else
                Exit Sub
            End If

            If tips Is Nothing Then Exit Sub
            If tips.Count = 0 Then Exit Sub

            Dim g As Graphics = e.Graphics
            ' Without column widths the area is the whole visible clip. With them, the width is
            ' their sum and the height is maxHeight.
            Dim gWidth As Integer = e.Graphics.VisibleClipBounds.Width()
            Dim gHeight As Integer = e.Graphics.VisibleClipBounds.Height()

            If columnsWidth Is Nothing = False Then
                gWidth = 0
                For Each columnWidth As Integer In columnsWidth
                    gWidth += columnWidth
                Next
                gHeight = maxHeight
            End If

            Dim penBorder As New Pen(GetSignToolTipColor(tips))
            Dim backColor As Color = SystemColors.Window
            Dim foreColor As Color = SystemColors.WindowText
            ' The border rect is 1 px smaller than the area, so its right and bottom lines fall
            ' inside.
            Dim rect As Rectangle = uiGetRectangle(0, 0, gWidth - 1, gHeight - 1)
            Dim rowTop As Integer = 1
            Dim columnLeft As Integer = 3

            g.Clear(backColor)

            If TP.ToolTipTitle = "stationInfo" Then penBorder.Color = Color.Blue

            Dim hasSign As Boolean = False
            Dim hasIconState As Boolean = False

            If Not tips(1).SignState = uiSTYLES_STATE_ICON.NONE Then hasSign = True

            Dim columnNumber As Integer = 1

            ' From here on gWidth is the width of the current column, starting with the first.
            If columnsWidth Is Nothing = False Then
                gWidth = columnsWidth(columnNumber)
            End If

            Dim textIndent As Integer = 0
            For Each item In tips
                Dim itemInfo As ToolTipInfoString = DirectCast(item, ToolTipInfoString)

                'Check new column position
                textIndent += 1
                ' A row that would pass the bottom ends drawing in single-column mode. Otherwise
                ' it moves to the next column: columnLeft advances by the previous column's width,
                ' rows restart two cell heights from the top, and the first-column sign slot stops
                ' applying. Drawing stops when the stored widths run out.
                If rowTop + uiSIZE_CELL_HEIGHT > gHeight Then
                    If maxHeight = -1 Then Exit For
                    columnLeft += gWidth
                    columnNumber += 1
                    If columnNumber > columnsWidth.Count Then Exit For

                    gWidth = columnsWidth(columnNumber)
                    rowTop = 1 + uiSIZE_CELL_HEIGHT * 2
                    useWidth = True
                    hasSign = False
                End If

                hasIconState = False
                ' In continued columns, only rows with their own sign get an icon slot.
                If useWidth And itemInfo.SignState = uiSTYLES_STATE_ICON.NONE = False Then hasIconState = True

                If maxHeight <> -1 AndAlso rowTop + uiSIZE_CELL_HEIGHT * 3 > gHeight And columnsWidth Is Nothing = False AndAlso columnNumber > columnsWidth.Count Then
                    Stop
                End If

                Select Case itemInfo.IsGroupCaption
                    Case True 'Item - это заголовок раздела и имеет все возможные импликации
                        If itemInfo.IsGroupCaption = firstGroupItem Then
                            Dim rt As Rectangle = uiGetRectangle(columnLeft, rowTop, gWidth, uiSIZE_CELL_HEIGHT)
                            ' In the first column, a signed first row gives every row an icon
                            ' slot; rows whose sign is NONE draw only the blank slot background.
                            If hasSign Or hasIconState Then
                                Dim rs As Rectangle = uiGetRectangle(columnLeft, rowTop, uiSIZE_CELL_HEIGHT, uiSIZE_CELL_HEIGHT)
                                uiDRAW_StateIcon(itemInfo.SignState, g, rs, backColor)
                                rt.X = rt.X + uiSIZE_CELL_HEIGHT
                            End If
                            Dim foreColor1 As Color = foreColor
                            If itemInfo.CaptionColor.IsEmpty = False Then foreColor1 = itemInfo.CaptionColor
                            Dim font As Font = uiF_BOLD
                            If itemInfo.Tag = "moduleInfo" Then font = uiF_NORMAL

                            'Shift only groupname and status for empty product number group
                            If itemInfo.Tag = "stationName" Then rt.X = rt.X - uiSIZE_CELL_HEIGHT

                            'SVG image
                            If itemInfo.SvgParams Is Nothing = False Then
                                Dim svgimage As svg = Nothing
                                If SVGImages.Contains(itemInfo.SvgParams(0)) Then
                                    svgimage = SVGImages(itemInfo.SvgParams(0))
                                Else
                                    svgimage = GetSVG(itemInfo.SvgParams(0))
                                End If
                                If svgimage Is Nothing = False Then
                                    ' Logos are squares of cell height − 2 px, inset 1 px, and the
                                    ' caption moves right by one cell.
                                    Dim irect As Rectangle = uiGetRectangle(rt.X + 1, rowTop + 1, uiSIZE_CELL_HEIGHT - 2, uiSIZE_CELL_HEIGHT - 2)
                                    uiDRAW_SVG(True, svgimage, ImageLayout.Zoom, g, irect, backColor, itemInfo.SvgParams(1), False, Nothing, 0, False, {"black"})
                                    rt.X = rt.X + uiSIZE_CELL_HEIGHT
                                End If
                            End If

                            uiDRAW_Text(itemInfo.Caption, g, rt, foreColor1, backColor, font, uiSF_LEFT, False)
                            If Len(itemInfo.Status) > 0 Then
                                Dim rtsW As Integer = CInt(g.MeasureString(itemInfo.Status, uiF_BOLD).Width + 2)

                                ' The status box is the measured bold width + 2, right-aligned 3
                                ' px inside the column's right edge, and moved 5 px further left
                                ' in single-column mode.
                                Dim rtr As Rectangle = uiGetRectangle(columnLeft + gWidth - 3 - rtsW, rowTop, rtsW, uiSIZE_CELL_HEIGHT)
                                If maxHeight = -1 Then rtr.X = rtr.X - 5
                                uiDRAW_Text(itemInfo.Status, g, rtr, itemInfo.StatusColor, backColor, uiF_BOLD, uiSF_RIGHT, False)

                            End If
                        End If
                    Case False
                        Dim rt As Rectangle = uiGetRectangle(columnLeft, rowTop, gWidth, uiSIZE_CELL_HEIGHT)
                        If hasSign Or hasIconState Then
                            Dim rs As Rectangle = uiGetRectangle(columnLeft, rowTop, uiSIZE_CELL_HEIGHT, uiSIZE_CELL_HEIGHT)
                            uiDRAW_StateIcon(itemInfo.SignState, g, rs, backColor)
                            rt.X = rt.X + uiSIZE_CELL_HEIGHT
                        End If
                        Dim foreColor1 As Color = foreColor
                        If itemInfo.CaptionColor.IsEmpty = False Then foreColor1 = itemInfo.CaptionColor

                        'SVG image
                        If itemInfo.SvgParams Is Nothing = False Then
                            Dim svgimage As svg = Nothing
                            If SVGImages.Contains(itemInfo.SvgParams(0)) Then
                                svgimage = SVGImages(itemInfo.SvgParams(0))
                            Else
                                svgimage = GetSVG(itemInfo.SvgParams(0))
                            End If
                            If svgimage Is Nothing = False Then
                                Dim irect As Rectangle = uiGetRectangle(rt.X + 1, rowTop + 1, uiSIZE_CELL_HEIGHT - 2, uiSIZE_CELL_HEIGHT - 2)
                                uiDRAW_SVG(True, svgimage, ImageLayout.Zoom, g, irect, backColor, itemInfo.SvgParams(1), False, Nothing, 0, False, {"black"})
                                rt.X = rt.X + uiSIZE_CELL_HEIGHT
                            End If
                        End If

                        Dim track As uiTRACKED_ITEM = uiDRAW_Text(itemInfo.Caption, g, rt, foreColor1, backColor, uiF_NORMAL, uiSF_LEFT, False)
                        ' The status is drawn only when the caption draw returned an item.
                        If Len(itemInfo.Status) > 0 And (track Is Nothing = False) Then
                            Dim rtsW As Integer = CInt(g.MeasureString(itemInfo.Status, uiF_BOLD).Width + 2)

                            Dim rtr As Rectangle = uiGetRectangle(columnLeft + gWidth - 3 - rtsW, rowTop, rtsW, uiSIZE_CELL_HEIGHT)
                            If maxHeight = -1 Then rtr.X = rtr.X - 5
                            uiDRAW_Text(itemInfo.Status, g, rtr, itemInfo.StatusColor, backColor, uiF_BOLD, uiSF_RIGHT, False)
                        End If
                End Select

                rowTop += uiSIZE_CELL_HEIGHT
            Next

            'Check last column for use width and more wide string
            If maxHeight > 0 Then rect.Width += 5
            g.DrawRectangle(penBorder, rect)
            g.Dispose()
            penBorder.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Border colour for a sign tooltip, taken from the first row's sign. Info and NONE give Blue.
    ''' Signs not listed, such as the balance and offer signs, keep the window frame colour, as does
    ''' an empty or Nothing collection.
    ''' </summary>
    Public Function GetSignToolTipColor(tips As Collection) As Color
        Dim mainColor As Color = SystemColors.WindowFrame
        If tips Is Nothing OrElse tips.Count = 0 Then Return mainColor
        Dim sign As uiSTYLES_STATE_ICON = CType(tips(1).SignState, uiSTYLES_STATE_ICON)

        Select Case sign
            Case uiSTYLES_STATE_ICON.Produced
                mainColor = Color.LimeGreen
            Case uiSTYLES_STATE_ICON.Stopped
                mainColor = Color.Red
            Case uiSTYLES_STATE_ICON.NoManager, uiSTYLES_STATE_ICON.StationDisabled, uiSTYLES_STATE_ICON.HasWreckedStorages
                mainColor = Color.Red
                If sign = uiSTYLES_STATE_ICON.StationDisabled Then mainColor = Color.LightGray
            Case uiSTYLES_STATE_ICON.WaitingForResources, uiSTYLES_STATE_ICON.WaitingForStorages, uiSTYLES_STATE_ICON.NotWorking, uiSTYLES_STATE_ICON.HasWrecked, uiSTYLES_STATE_ICON.SecondaryUnused, uiSTYLES_STATE_ICON.ProductionExclamation
                mainColor = Color.Red
                If sign = uiSTYLES_STATE_ICON.HasWrecked Or sign = uiSTYLES_STATE_ICON.ProductionExclamation Or sign = uiSTYLES_STATE_ICON.NotWorking Then
                    mainColor = Color.Orange
                End If
            Case uiSTYLES_STATE_ICON.Exclamation, uiSTYLES_STATE_ICON.Warning
                mainColor = Color.Red
                If sign = uiSTYLES_STATE_ICON.Exclamation Then mainColor = Color.Orange
            Case uiSTYLES_STATE_ICON.Info, uiSTYLES_STATE_ICON.NONE
                mainColor = Color.Blue
            Case uiSTYLES_STATE_ICON.MilitaryNone, uiSTYLES_STATE_ICON.ShipNone
                mainColor = Color.DarkGray
            Case uiSTYLES_STATE_ICON.MilitaryOK, uiSTYLES_STATE_ICON.ShipOK
                mainColor = Color.LimeGreen
            Case uiSTYLES_STATE_ICON.MilitaryAmmunitionOut, uiSTYLES_STATE_ICON.MilitaryDestroyed, uiSTYLES_STATE_ICON.ShipAmmunitionOut, uiSTYLES_STATE_ICON.ShipNoOrder, uiSTYLES_STATE_ICON.ShipNoPilot
                mainColor = Color.Red
            Case uiSTYLES_STATE_ICON.MilitaryWrecked, uiSTYLES_STATE_ICON.ShipFailedOrders, uiSTYLES_STATE_ICON.ShipWrecked
                mainColor = Color.Orange
        End Select

        Return mainColor
    End Function

    ''' <summary>
    ''' Sizes a skills tooltip whose Tag is an xml_node named skills, as built by GetPersonInfo. It
    ''' adds one cell-height row per skill until the screen's working area is full. Each row's width
    ''' is a 3 px indent + one cell + the name width in its font (bold for base skills) + 80 + 2,
    ''' plus 12 px for rows marked skill. The widest row plus 3 is used, and 2 px are added to the
    ''' height.
    ''' </summary>
    Public Sub PersonToolTip_Popup(sender As Object, e As PopupEventArgs)
        If TypeOf sender Is ToolTip Then
            Dim TP As ToolTip = DirectCast(sender, ToolTip)
            If TypeOf TP.Tag Is xml_node Then
                If TP.Tag.Name = "skills" Then
                    Dim person As xml_node = DirectCast(TP.Tag, xml_node)
                    Dim resultSize As New Size(0, 0)
                    Dim maxColumnWidth As Integer = 0
                    Dim leftIndent As Integer = 3

                    For Each skill As xml_node In person.Nodes
                        Dim skillName As String = skill("name")
                        Dim isBase As Boolean = skill("base")
                        Dim isSkill As Boolean = skill("skill")
                        Dim skillFont As Font = uiF_NORMAL
                        If isBase Then skillFont = uiF_BOLD
                        If resultSize.Height + uiSIZE_CELL_HEIGHT > My.Computer.Screen.WorkingArea.Height Then Exit For

                        resultSize.Height += uiSIZE_CELL_HEIGHT
                        maxColumnWidth = 0
                        maxColumnWidth = leftIndent + uiSIZE_CELL_HEIGHT + TextRenderer.MeasureText(skillName, skillFont).Width + 80 + 2
                        If isSkill Then maxColumnWidth += uiSIZE_CHECKBOX
                        If (maxColumnWidth + 3 > resultSize.Width) Then resultSize.Width = maxColumnWidth + 3
                    Next
                    resultSize.Height += 2
                    e.ToolTipSize = resultSize
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws the skills tooltip. Each skill shows its name on the left, indented 12 px for rows
    ''' marked skill, and five stars in a 90 px column at the right edge. A blue border is drawn
    ''' last.
    ''' </summary>
    Public Sub PersonToolTip_Draw(sender As Object, e As DrawToolTipEventArgs)
        If TypeOf sender Is ToolTip Then
            Dim TP As ToolTip = DirectCast(sender, ToolTip)
            If TypeOf TP.Tag Is xml_node Then
                If TP.Tag.Name = "skills" Then
                    Dim person As xml_node = DirectCast(TP.Tag, xml_node)
                    Dim g As Graphics = e.Graphics
                    Dim penBorder As New Pen(Color.Blue)
                    Dim backColor As Color = SystemColors.Window
                    Dim foreColor As Color = SystemColors.WindowText
                    Dim rect As Rectangle = uiGetRectangle(0, 0, g.VisibleClipBounds.Width - 1, g.VisibleClipBounds.Height - 1)
                    Dim brushFill As New SolidBrush(Color.Gold)
                    Dim brushFill1 As New SolidBrush(SystemColors.Window)
                    Dim starWidth As Integer = 18
                    Dim columnWidth As Integer = starWidth * 5
                    Dim rowTop As Integer = 1
                    Dim columnLeft As Integer = 3

                    g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                    g.Clear(backColor)
                    For Each skill As xml_node In person.Nodes
                        ' trect is the 90 px star column at the right edge; brect is the name area
                        ' to its left, starting 3 px in.
                        Dim trect As Rectangle = uiGetRectangle(rect.Width - columnWidth, rowTop, columnWidth, uiSIZE_CELL_HEIGHT)
                        Dim brect As Rectangle = uiGetRectangle(columnLeft, rowTop, rect.Width - columnWidth, uiSIZE_CELL_HEIGHT)

                        Dim skillName As String = skill("name")
                        Dim isBase As Boolean = skill("base")
                        Dim skillFont As Font = uiF_NORMAL
                        If isBase Then skillFont = uiF_BOLD
                        Dim skillValue As Integer = skill("value")
                        Dim isSkill As Boolean = skill("skill")
                        If isSkill Then brect.X = brect.X + uiSIZE_CHECKBOX

                        uiDRAW_Text(skillName, g, brect, foreColor, backColor, skillFont, uiSF_LEFT, False)

                        Dim X As Integer = trect.X
                        For I = 1 To 5
                            ' Each star is centred 4 px right of X and vertically in the row, with
                            ' outer radius 8 and inner radius 8 / 2.5 = 3.2.
                            Dim StarPoints() As PointF = Calculate5StarPoints(New PointF(X + 4, rowTop + (uiSIZE_CELL_HEIGHT - uiSIZE_STAR) / 2 + 4), uiSIZE_STAR, uiSIZE_STAR / 2.5)
                            ' Each star stands for 3 points of the value; what remains after the
                            ' earlier stars decides how much of it is filled. Example value 7:
                            ' stars 1 and 2 get 7 and 4 (full), star 3 gets 1 (a narrow left
                            ' part), and stars 4 and 5 get −2 and −5 (outline only).
                            Select Case skillValue - (3 * (I - 1))
                                Case 1
                                    g.FillPolygon(brushFill, StarPoints)
                                    ' Partial stars are filled fully, then covered on the right by
                                    ' an 8 px rect in the window colour. The cover starts at X+3
                                    ' for one point and at X+5 for two, so more of the gold stays.
                                    ' The outline drawn afterwards restores the star's full shape.
                                    g.FillRectangle(brushFill1, uiGetRectangle(X + 3, rowTop, 8, uiSIZE_CELL_HEIGHT))
                                Case 2
                                    g.FillPolygon(brushFill, StarPoints)
                                    g.FillRectangle(brushFill1, uiGetRectangle(X + 5, rowTop, 8, uiSIZE_CELL_HEIGHT))
                                Case Is >= 3
                                    g.FillPolygon(brushFill, StarPoints)
                            End Select
                            Using starPen As New Pen(Color.DarkGoldenrod, 1)
                                g.DrawPolygon(starPen, StarPoints)
                            End Using
                            X += starWidth
                        Next

                        rowTop += uiSIZE_CELL_HEIGHT
                    Next
                    g.DrawRectangle(penBorder, rect)
                    g.Dispose()
                    penBorder.Dispose()
                    brushFill.Dispose()
                    brushFill1.Dispose()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the 10 vertices of a five-pointed star around Orig, alternating outer and inner
    ''' radius and going clockwise from the top point. Points 0 to 5 cover the right half, from the
    ''' top to the bottom inner point. Points 6 to 9 mirror points 4 to 1 across the vertical axis.
    ''' Screen y grows downward, so moving up subtracts.
    ''' </summary>
    Public Function Calculate5StarPoints(Orig As PointF, outerradius As Single, innerradius As Single) As PointF()
        Dim A As Double = Math.PI / 5 ' 36 градусов

        Dim B As Double = 2 * A ' 72 градуса

        Dim SinA As Single = Math.Sin(A)
        Dim SinB As Single = Math.Sin(B)
        Dim CosA As Single = Math.Cos(A)
        Dim CosB As Single = Math.Cos(B)

        ' Every point starts at the centre and is then moved by its offset.
        Dim StarPoints() As PointF = {Orig, Orig, Orig, Orig, Orig, Orig, Orig, Orig, Orig, Orig}

        StarPoints(0).Y -= outerradius

        ' Point 1 is the inner point 36° right of the top, point 2 the outer point at 72°, point 3
        ' the inner point at 108°, point 4 the outer point at 144°, and point 5 the inner point
        ' straight down.
        StarPoints(1).X += (innerradius * SinA)
        StarPoints(1).Y -= (innerradius * CosA)

        StarPoints(2).X += (outerradius * SinB)
        StarPoints(2).Y -= (outerradius * CosB)

        StarPoints(3).X += (innerradius * SinB)
        StarPoints(3).Y += (innerradius * CosB)

        StarPoints(4).X += (outerradius * SinA)
        StarPoints(4).Y += (outerradius * CosA)

        StarPoints(5).Y += innerradius

        ' Mirror: X + (X − P4.X) = 2·Orig.X − P4.X, at the same height as P4.
        StarPoints(6).X += (StarPoints(6).X - StarPoints(4).X)
        StarPoints(6).Y = StarPoints(4).Y

        StarPoints(7).X += (StarPoints(7).X - StarPoints(3).X)
        StarPoints(7).Y = StarPoints(3).Y

        StarPoints(8).X += (StarPoints(8).X - StarPoints(2).X)
        StarPoints(8).Y = StarPoints(2).Y

        StarPoints(9).X += (StarPoints(9).X - StarPoints(1).X)
        StarPoints(9).Y = StarPoints(1).Y

        Return StarPoints
    End Function

    ''' <summary>
    ''' Builds a skills node for a person tooltip. A post uses its first child as the person, and a
    ''' component or person node is used as it is; other node names leave name and skills untouched.
    ''' name is set only when the person has one. Each default skill is cloned, its name translated
    ''' and prefixed with two spaces, its value taken from the person, and the clone keyed by skill
    ''' id.
    ''' </summary>
    Public Sub GetPersonInfo(npc As xml_node, ByRef name As String, ByRef skills As xml_node)
        If npc Is Nothing Then Exit Sub
        Dim person As xml_node = Nothing

        Select Case npc.Name
            Case "post"
                ' Nodes is indexed from 1, so this is the first child.
                If npc.Nodes.Count Then person = npc.Nodes(1)
            Case "component", "person"
                person = npc
        End Select

        If person Is Nothing = False Then
            Dim npcSkill As xml_node = Nothing
            If person("name") Is Nothing = False Then name = person("name")
            skills = New xml_node("skills")
            ' The defaults are chosen by the id of npc itself (the post or component), not by the
            ' id of the child person.
            For Each skill As xml_node In NPCDefaults(npc("id")).Nodes
                npcSkill = skill.Clone(True, True)
                npcSkill("name") = Space(2) & Languages.GetText(npcSkill("name"))
                npcSkill("value") = GetNPCSkillValue(person, skill("id"))
                skills.Nodes.Add(npcSkill, npcSkill("id"))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Value of one skill. Missing arguments give 0. Without a skills child, the value is the
    ''' person's attribute named after the skill, read through Val, so text that is not numeric
    ''' gives 0. Otherwise it is the value of the child whose type equals the skill id, or 0 when
    ''' none does.
    ''' </summary>
    Private Function GetNPCSkillValue(npc As xml_node, skillId As String) As Integer
        If npc Is Nothing Or skillId Is Nothing Then Return 0
        If npc("skills") Is Nothing Then Return CInt(Val(npc(skillId)))
        For Each skill As xml_node In npc("skills").Nodes
            If skill("type") = skillId Then Return skill("value")
        Next
        Return 0
    End Function

End Module
