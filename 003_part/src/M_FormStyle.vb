' The shared look of the module's windows: surface colour, glyph icons and text fitted to a width.
Friend Module M_FormStyle

    Friend ReadOnly Surface As Color = Color.FromArgb(243, 245, 248)

    Friend Sub s_applyWindowChrome(frm As Form)
        frm.BackColor = Surface
    End Sub

    Friend Sub s_apply(frm As Form)
        s_applyWindowChrome(frm)
        s_fitTextSweep(frm)
    End Sub

    ' Shortens every button caption that is wider than its button.
    Friend Sub s_fitTextSweep(parent As Control)
        For Each child As Control In parent.Controls
            If TypeOf child Is Button Then child.Text = f_fitText(child.Text, child.Font, child.Width - child.Padding.Horizontal - 8)
            s_fitTextSweep(child)
        Next
    End Sub

    ' Draws the glyph text centred on a square bitmap of px pixels.
    Friend Function f_glyph(glyph As String, px As Integer, glyphColor As Color) As Bitmap
        Dim bmp As New Bitmap(px, px)
        Using g As Graphics = Graphics.FromImage(bmp), f As New Font("Segoe MDL2 Assets", px * 0.75F, GraphicsUnit.Pixel), b As New SolidBrush(glyphColor)
            g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
            g.DrawString(If(glyph, String.Empty), f, b, New RectangleF(0, 0, px, px), New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center})
        End Using
        Return bmp
    End Function

    ' The text as is when it fits, else cut and ended with an ellipsis.
    Friend Function f_fitText(text As String, textFont As Font, maxWidth As Integer) As String
        Dim fitted As String = If(text, String.Empty)
        If TextRenderer.MeasureText(fitted, textFont).Width <= maxWidth Then Return fitted
        Do While fitted.Length > 0 AndAlso TextRenderer.MeasureText(fitted & "…", textFont).Width > maxWidth
            fitted = fitted.Substring(0, fitted.Length - 1)
        Loop
        Return fitted & "…"
    End Function

End Module
