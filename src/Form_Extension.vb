Imports System.Drawing.Drawing2D
Imports X4Builder.ext
Imports X4Builder.ui_draw

''' <summary>
''' Modal dialog that paints one extension's details onto Panel_Info. PatchId must be set before the
''' dialog is shown, because Load and Paint both do nothing useful when no extension is resolved.
''' </summary>
Public Class Form_Extension

  Private mPatchId As String = Nothing
  Private mExtension As Extension = Nothing

  Public Property PatchId As String
    Get
      Return mPatchId
    End Get
    Set(value As String)
      mPatchId = value
      mExtension = Nothing
      ' An unknown or Nothing id leaves mExtension as Nothing, so the dialog stays at its designer
      ' size and paints nothing.
      If mPatchId IsNot Nothing AndAlso Extensions.Contains(mPatchId) Then mExtension = Extensions(mPatchId)
    End Set
  End Property

  Private Sub Button_Close_Click(sender As Object, e As EventArgs) Handles Button_Close.Click
    ' Replaces the button's designer DialogResult of Cancel, so closing through the button reports
    ' OK.
    Me.DialogResult = Windows.Forms.DialogResult.OK
  End Sub

  Private Sub Form_Extension_Load(sender As Object, e As EventArgs) Handles Me.Load
    Me.Font = uiF_NORMAL
    Button_Close.Text = Languages.GetText("{1001,2670}")
    Me.Text = Languages.GetText("{1001,2697}") ' "About patch"
    If mExtension IsNot Nothing Then
      ' The form is sized around the measured info block. An info block of 400x300 with a 30-high
      ' button gives a 420x400 form, with the button's top at 320.
      Dim infoSize As Size = Extension_GetToolTip_Size(mExtension)
      Me.Width = infoSize.Width + 20
      Me.Height = infoSize.Height + Button_Close.Height + 70
      Me.Panel_Info.Width = infoSize.Width
      Me.Panel_Info.Height = infoSize.Height
      Button_Close.Left = Me.Width - Button_Close.Width - 30
      Button_Close.Top = infoSize.Height + 20

      Dim screenBounds As Drawing.Rectangle = Screen.GetBounds(My.Forms.Form_Main)
      ' "/" yields a Double, which is rounded on assignment. A 1920-wide screen and a 420-wide
      ' form give a Left of 750.
      Me.Left = screenBounds.X + (screenBounds.Width - Me.Width) / 2
      Me.Top = screenBounds.Y + (screenBounds.Height - Me.Height) / 2
    End If

  End Sub

  ' Runs on the panel's own Paint, which comes after the form's and would cover what the form's
  ' Paint drew there.
  Private Sub Form_Extension_Paint(sender As Object, e As PaintEventArgs) Handles Panel_Info.Paint
    If mExtension Is Nothing Then Exit Sub
    ' рисуем информацию об игре
    Dim bufferedGraphic As BufferedGraphics
    Dim gr As Graphics
    Dim panelGr As Graphics = Nothing
    Dim rect As Rectangle
    Dim brh As SolidBrush
    Try
      ' Drawing goes into an off-screen buffer made from the panel's own Graphics, not e.Graphics.
      ' If allocation fails, the paint is skipped silently.
      panelGr = Panel_Info.CreateGraphics
      bufferedGraphic = BufferedGraphicsManager.Current.Allocate(panelGr, Panel_Info.DisplayRectangle)
      gr = bufferedGraphic.Graphics
    Catch ex As Exception
      If panelGr IsNot Nothing Then panelGr.Dispose()
      Exit Sub
    End Try
    gr.CompositingQuality = CompositingQuality.HighQuality
    gr.SmoothingMode = SmoothingMode.AntiAlias
    brh = New SolidBrush(Me.ForeColor)

    gr.Clear(Me.BackColor)
    ' отображаем название mod
    rect = ui_draw.uiGetRectangle(0, 0, Panel_Info.Width, uiSIZE_CELL_HEIGHT)
    gr.DrawString(mExtension.Data("name"), uiF_BOLD, brh, rect, uiSF_CENTER)
    ' rect acts as a layout cursor: each element moves Y down by its own height, plus a 5-pixel
    ' gap after the larger blocks.
    rect.Y += rect.Height + 5
    ' отображаем картинку mod
    rect.Height = mExtension.Image.Height
    gr.DrawImage(mExtension.Image, rect)
    ' отображаем описание в две строки с переводом если будет необходимость
    rect.Y += rect.Height + 5
    ' Measured with wrapping at the panel width so long descriptions get the height they need.
    rect.Height = gr.MeasureString(mExtension.Description, uiF_NORMAL, rect.Width).Height + 2
    gr.DrawString(mExtension.Description, uiF_NORMAL, brh, rect)

    rect.Y += rect.Height + 5
    rect.Height = uiSIZE_CELL_HEIGHT
    gr.DrawString(Languages.GetText("{1001,2690}: ") & mExtension.Data("author"), uiF_NORMAL, brh, rect, uiSF_LEFT)
    rect.Y += rect.Height
    gr.DrawString(Languages.GetText("{1001,2691}: ") & mExtension.Data("date"), uiF_NORMAL, brh, rect, uiSF_LEFT)
    rect.Y += rect.Height
    Dim ver As String = mExtension.Data("version")
    ' Inserts a dot after the first character, so "123" becomes "1.23".
    ver = Microsoft.VisualBasic.Left(ver, 1) & "." & Microsoft.VisualBasic.Mid(ver, 2)
    gr.DrawString(Languages.GetText("{1001,2655}: ") & ver, uiF_NORMAL, brh, rect, uiSF_LEFT)
    rect.Y += rect.Height
    gr.DrawString(Languages.GetText("{1001,2439}: ") & CInt(mExtension.Data("modules")), uiF_NORMAL, brh, rect, uiSF_LEFT)
    rect.Y += rect.Height
    gr.DrawString(Languages.GetText("{1001,9181}: ") & CInt(mExtension.Data("sectors")), uiF_NORMAL, brh, rect, uiSF_LEFT)
    rect.Y += rect.Height
    gr.DrawString(Languages.GetText("{1001,46}: ") & CInt(mExtension.Data("wares")), uiF_NORMAL, brh, rect, uiSF_LEFT)
    rect.Y += rect.Height
    gr.DrawString(Languages.GetText("{1001,44}: ") & CInt(mExtension.Data("factions")), uiF_NORMAL, brh, rect, uiSF_LEFT)
    rect.Y += rect.Height
    gr.DrawString(Languages.GetText("{1001,6}: ") & CInt(mExtension.Data("ships")), uiF_NORMAL, brh, rect, uiSF_LEFT)
    rect.Y += rect.Height
    gr.DrawString(Languages.GetText("{1001,1301}: ") & CInt(mExtension.Data("military")), uiF_NORMAL, brh, rect, uiSF_LEFT)
    rect.Y += rect.Height
    gr.DrawString(Languages.GetText("{1001,8031}: ") & CInt(mExtension.Data("equipmentmods")), uiF_NORMAL, brh, rect, uiSF_LEFT)
    rect.Y += rect.Height
    gr.DrawString(Languages.GetText("{1001,3800}: ") & CInt(mExtension.Data("terraforming")), uiF_NORMAL, brh, rect, uiSF_LEFT)
    ' Render!
    bufferedGraphic.Render(panelGr)
    bufferedGraphic.Dispose()
    panelGr.Dispose()
    brh.Dispose()
    gr.Dispose()

  End Sub
End Class
