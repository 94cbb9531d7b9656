''' <summary>
''' myRenderer drawing a menu strip into a bitmap (WinForms, run under Xvfb).
''' </summary>
Public Class RendererTests
    <Fact>
    Public Sub DrawsBorderHighlightAndSeparator()
        ' Mono's WinForms opens its X display here, before System.Drawing opens and closes one of its
        ' own: a Form made first would open it just after that close, which now and then fails under Xvfb.
        Application.DoEvents()
        Using form As New Form, strip As New MenuStrip
            Dim fileItem As New ToolStripMenuItem("Datei")
            Dim separator As New ToolStripSeparator
            strip.Items.AddRange(New ToolStripItem() {fileItem, separator, New ToolStripMenuItem("Hilfe")})
            strip.Renderer = New myRenderer
            form.Controls.Add(strip)
            form.Show()
            fileItem.Select()
            Assert.True(fileItem.Selected)

            Using bmp As New Bitmap(strip.Width, strip.Height)
                strip.DrawToBitmap(bmp, New Rectangle(Point.Empty, strip.Size))
                Dim w As Integer = strip.Width, h As Integer = strip.Height

                ' Gray outer line, white line one pixel inside it.
                For Each p As Point In {New Point(0, 0), New Point(w - 1, h \ 2), New Point(w \ 2, h - 1)}
                    Assert.Equal(Color.DarkGray.ToArgb(), bmp.GetPixel(p.X, p.Y).ToArgb())
                Next
                For Each p As Point In {New Point(1, 1), New Point(w - 2, h \ 2), New Point(w \ 2, h - 2)}
                    Assert.Equal(Color.White.ToArgb(), bmp.GetPixel(p.X, p.Y).ToArgb())
                Next

                ' The foot of the selected item is bluer than the plain strip in the same row.
                Dim b As Rectangle = fileItem.Bounds
                Dim tint As Color = bmp.GetPixel(b.X + 2, b.Bottom - 2)
                Dim plain As Color = bmp.GetPixel(w - 3, b.Bottom - 2)
                Assert.True(tint.B > tint.R AndAlso CInt(tint.B) - tint.R > CInt(plain.B) - plain.R + 10, "no blue highlight: " & tint.ToString() & " on " & plain.ToString())

                ' Etched separator: a LightGray row with a White row just below it.
                Dim s As Rectangle = separator.Bounds
                Dim etched As Boolean = False
                For y As Integer = s.Top To s.Bottom - 2
                    If bmp.GetPixel(s.X + 1, y).ToArgb() = Color.LightGray.ToArgb() AndAlso bmp.GetPixel(s.X + 1, y + 1).ToArgb() = Color.White.ToArgb() Then etched = True
                Next
                Assert.True(etched, "no etched separator line")
            End Using
        End Using
    End Sub
End Class
