''' <summary>
''' The suite's shared window look: surface colour, window chrome, icon glyphs and captions that fit.
''' </summary>
Friend Module M_FormStyle

    Friend ReadOnly Surface As Color = SystemColors.Control

    ''' <summary>Icon font of the glyph buttons; GDI+ falls back to its default font where it is missing.</summary>
    Private Const GLYPH_FONT As String = "Segoe MDL2 Assets"

    Friend Sub s_applyWindowChrome(frm As Form)
        frm.BackColor = Surface
    End Sub

    Friend Sub s_apply(frm As Form)
        frm.BackColor = Surface
        s_fitTextSweep(frm)
    End Sub

    ''' <summary>Shows the glyph as the button's only content, with no caption.</summary>
    Friend Sub s_iconOnlyButton(btn As Button, glyph As String)
        btn.Text = String.Empty
        btn.Image = f_glyph(glyph, Math.Max(8, Math.Min(btn.Width, btn.Height) - 8), btn.ForeColor)
    End Sub

    ''' <summary>Every caption that is wider than its control ends in an ellipsis.</summary>
    Friend Sub s_fitTextSweep(parent As Control)
        For Each ctl As Control In parent.Controls
            Dim b = TryCast(ctl, ButtonBase)
            Dim l = TryCast(ctl, Label)
            If (b IsNot Nothing OrElse l IsNot Nothing) AndAlso TextRenderer.MeasureText(ctl.Text, ctl.Font).Width > ctl.Width Then
                If b IsNot Nothing Then b.AutoEllipsis = True Else l.AutoEllipsis = True
            End If
            s_fitTextSweep(ctl)
        Next
    End Sub

    Friend Function f_glyph(glyph As String, size As Integer, glyphColor As Color) As Bitmap
        Dim bmp As New Bitmap(size, size)
        Using g = Graphics.FromImage(bmp), fnt As New Font(GLYPH_FONT, size * 0.75F, GraphicsUnit.Pixel), br As New SolidBrush(glyphColor)
            Using sf As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                g.DrawString(glyph, fnt, br, New RectangleF(0, 0, size, size), sf)
            End Using
        End Using
        Return bmp
    End Function

    ''' <summary>The text itself where it fits in maxWidth, else its longest head that fits with an ellipsis.</summary>
    Friend Function f_fitText(text As String, textFont As Font, maxWidth As Integer) As String
        If String.IsNullOrEmpty(text) OrElse TextRenderer.MeasureText(text, textFont).Width <= maxWidth Then Return text
        For n As Integer = text.Length - 1 To 1 Step -1
            If TextRenderer.MeasureText(text.Substring(0, n) & "…", textFont).Width <= maxWidth Then Return text.Substring(0, n) & "…"
        Next
        Return String.Empty
    End Function

End Module
