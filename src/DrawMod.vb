''' <summary>
''' The running game, the shared random generator and the drawing helpers the windows and parts use.
''' None of the helpers disposes the Graphics or Bitmap it is given.
''' </summary>
Public Module DrawMod
    Public TGame As GameClass
    Public RandyNumber As New Random
    Public DPIx As Single = 96
    Public DPIy As Single = 96

    ''' <summary>An opaque dark panel with a light border over (x, y, w, h); styleNr -1 = default look.</summary>
    Public Sub DrawMessFrame(ByVal bmp As Bitmap, ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal styleNr As Integer)
        Using fill As New SolidBrush(Color.FromArgb(255, 32, 38, 52)), border As New Pen(Color.FromArgb(255, 150, 160, 185), 2)
            g.FillRectangle(fill, x, y, w, h)
            g.DrawRectangle(border, x + 1, y + 1, w - 2, h - 2)
        End Using
    End Sub

    ''' <summary>Text with its top-left at (x, y); shadow = False draws it plain.</summary>
    Public Sub DrawTextColouredMarc(ByVal g As Graphics, ByVal text As String, ByVal textFont As Font, ByVal x As Integer, ByVal y As Integer, ByVal colour As Color, ByVal shadow As Boolean)
        Using brush As New SolidBrush(colour)
            If shadow Then g.DrawString(text, textFont, Brushes.Black, x + 1, y + 1)
            g.DrawString(text, textFont, brush, x, y)
        End Using
    End Sub

    ''' <summary>A filled ellipse; the colour comes as r, g, b, a.</summary>
    Public Sub DrawFilledCircle(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer, ByVal alpha As Integer)
        Using brush As New SolidBrush(Color.FromArgb(alpha, red, green, blue))
            g.FillEllipse(brush, x, y, w, h)
        End Using
    End Sub

    ''' <summary>The whole bitmap at (x, y), 1:1 (explicit rectangles so no DPI scaling applies).</summary>
    Public Sub DrawSimple(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal x As Integer, ByVal y As Integer)
        g.DrawImage(bmp, New Rectangle(x, y, bmp.Width, bmp.Height), New Rectangle(0, 0, bmp.Width, bmp.Height), GraphicsUnit.Pixel)
    End Sub

    Public Sub DrawSimplePart2(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal sourceRect As Rectangle, ByVal destRect As Rectangle)
        g.DrawImage(bmp, destRect, sourceRect, GraphicsUnit.Pixel)
    End Sub

    ''' <summary>A unit-type picture fitted into (x, y, w, h). The art-code values (-1 = none) pick no variant.</summary>
    Public Sub DrawWithArtCode(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal w As Integer, ByVal h As Integer, ByVal sfType As Integer, ByVal people As Integer, ByVal x As Integer, ByVal y As Integer, ByVal extra1 As Integer, ByVal extra2 As Integer, ByVal unitNr As Integer)
        g.DrawImage(bmp, New Rectangle(x, y, w, h), New Rectangle(0, 0, bmp.Width, bmp.Height), GraphicsUnit.Pixel)
    End Sub
End Module
