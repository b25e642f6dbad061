''' <summary>
''' A rectangular button with a caption. Clicks are handled by the window through the part's ID;
''' the button only paints itself, lighter while hovered.
''' </summary>
Public Class TextButtonPartClass
    Inherits SubPartClass
    Private Caption As String
    Private CaptionFont As Font

    ''' <summary>
    ''' The base constructor sizes the part's own bitmap from width and height; only the caption,
    ''' description and font are kept for painting.
    ''' </summary>
    Public Sub New(ByVal tCaption As String, ByVal width As Integer, ByVal tDescript As String, ByVal backBitmap As Bitmap, ByVal backX As Integer, ByVal backY As Integer, ByVal tInactive As Boolean, ByVal marked As Boolean, ByVal height As Integer, ByVal textSize As Integer, ByVal tFont As Font, ByVal centre As Boolean, ByVal drawFrame As Boolean, ByVal hotkeyText As String, ByVal icon As Object, ByVal other As Boolean, ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer, ByVal alpha As Integer)
        MyBase.New(width, height)
        Caption = tCaption
        Descript = tDescript
        CaptionFont = tFont
    End Sub

    Public Overrides Function Paint() As Bitmap
        Return PaintWith(Color.FromArgb(255, 60, 70, 95))
    End Function

    ''' <summary>
    ''' The hover look differs from Paint only in its lighter fill.
    ''' </summary>
    Public Overrides Function PaintOverlay() As Bitmap
        Return PaintWith(Color.FromArgb(255, 100, 115, 150))
    End Function

    ''' <summary>
    ''' Both looks repaint the whole of OwnBitmap in place, so each call returns the same bitmap
    ''' holding the look painted last. DrawFlaggedParts copies it straight after the call.
    ''' </summary>
    Private Function PaintWith(ByVal fill As Color) As Bitmap
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        g.Clear(fill)
        ' DrawRectangle's outline reaches one pixel past the given size, so Width - 1 and Height -
        ' 1 keep the frame inside the bitmap: a 100x30 button is framed on pixels 0..99 by 0..29.
        g.DrawRectangle(Pens.Silver, 0, 0, OwnBitmap.Width - 1, OwnBitmap.Height - 1)
        Dim textSize As SizeF = g.MeasureString(Caption, CaptionFont)
        ' Halving the spare room centres the caption: a 100-wide button with 40-wide text starts
        ' it at x 30. Text wider than the button gives a negative x.
        DrawTextColouredMarc(g, Caption, CaptionFont, CInt((OwnBitmap.Width - textSize.Width) / 2), CInt((OwnBitmap.Height - textSize.Height) / 2), Color.White, False)
        g.Dispose()
        Return OwnBitmap
    End Function
End Class
