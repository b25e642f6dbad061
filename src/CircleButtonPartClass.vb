''' <summary>
''' Renders a round button part into its inherited OwnBitmap: an anti-aliased filled circle with an
''' icon from BitmapStore centred on it. The constructor copies an optional background region once.
''' Paint draws the circle in the normal colour and PaintOverlay in the highlight colour. Both first
''' repaint that background with SourceCopy, so each call starts from the same pixels rather than
''' the previous frame. SubDispose releases the background copy.
''' </summary>
Public Class CircleButtonPartClass
    Inherits SubPartClass

    Private OwnBitmapNr As Integer
    Private useRect As Rectangle
    Private bmpRect As Rectangle
    Private useCol As Color
    Private useColHigh As Color
    Private backbitmap As Bitmap 'bitmap that overwrites the mask, e.g when you select a part of a bitmap (selectbox)
    ''' <summary>
    ''' The art-code and unit fields default to -1. A people code above -1 switches the icon drawing
    ''' to DrawWithArtCode.
    ''' </summary>
    Private drawArtCodeSfType As Integer
    Private drawArtCodePpl As Integer
    Private drawUnitNr As Integer

    Public Overrides Sub SubDispose()
        ' Only the private copy made in the constructor is disposed; the bitmap passed by the
        ' caller is left alone.
        If Not IsNothing(backbitmap) Then backbitmap.Dispose() : backbitmap = Nothing
    End Sub

    Public Sub New(ByVal tbmpnr As Integer, ByVal tbmpRect As Rectangle, ByVal trect As Rectangle, ByVal tUseCol As Color, ByVal tUseColHigh As Color, Optional ByVal tDescript As String = "", Optional ByRef tBackbitmap As Bitmap = Nothing, Optional ByVal bbx As Integer = -1, Optional ByVal bby As Integer = -1, Optional ByVal tArtCodeSfType As Integer = -1, Optional ByVal tArtCodePeople As Integer = -1, Optional ByVal tUnitNr As Integer = -1)
        MyBase.New(trect.Width, trect.Height)
        OwnBitmapNr = tbmpnr
        Descript = tDescript
        useRect = trect
        useCol = tUseCol
        drawArtCodePpl = tArtCodePeople
        drawArtCodeSfType = tArtCodeSfType
        drawUnitNr = tUnitNr
        bmpRect = tbmpRect
        useColHigh = tUseColHigh

        If Not IsNothing(tBackbitmap) Then
            ' OwnBitmap was sized by MyBase.New from trect, so the copy matches the part exactly.
            backbitmap = New Bitmap(OwnBitmap.Width, OwnBitmap.Height, Imaging.PixelFormat.Format32bppPArgb)
            backbitmap.SetResolution(DPIx, DPIy)
            Dim graphicbitmap As Graphics = Graphics.FromImage(backbitmap)
            graphicbitmap.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            ' Copies the part-sized region starting at (bbx, bby) in the caller's bitmap. For
            ' example, bbx=100, bby=40 on a 50x50 part takes pixels 100-149 by 40-89. SourceCopy
            ' keeps the source alpha instead of blending it.
            graphicbitmap.DrawImage(tBackbitmap, New Rectangle(0, 0, OwnBitmap.Width, OwnBitmap.Height), New Rectangle(bbx, bby, OwnBitmap.Width, OwnBitmap.Height), GraphicsUnit.Pixel)
            graphicbitmap.CompositingMode = Drawing2D.CompositingMode.SourceOver
            If Not IsNothing(graphicbitmap) Then graphicbitmap.Dispose() : graphicbitmap = Nothing
        End If
    End Sub
    Public Overrides Function Paint() As Bitmap
        Dim PartGraph As Graphics = Graphics.FromImage(OwnBitmap)

        ' draw background if needed
        If Not IsNothing(backbitmap) Then
            ' SourceCopy overwrites every pixel, including transparency, erasing whatever the last
            ' Paint or PaintOverlay left behind.
            PartGraph.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            DrawSimple(PartGraph, backbitmap, 0, 0)
            PartGraph.CompositingMode = Drawing2D.CompositingMode.SourceOver
        End If

        Dim postx As Integer
        Dim posty As Integer

        ' The current smoothing mode is saved so that only the circle is anti-aliased; the icon is
        ' drawn with the original mode.
        Dim oldval As Integer = PartGraph.SmoothingMode
        PartGraph.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        DrawFilledCircle(PartGraph, 0, 0, useRect.Width, useRect.Height, useCol.R, useCol.G, useCol.B, useCol.A)
        PartGraph.SmoothingMode = oldval

        ' Centres the icon region on the circle. A 60-wide part with a 24-wide icon gives
        ' (60-24)/2 = 18.
        postx = CInt((useRect.Width - bmpRect.Width) / 2)
        posty = CInt((useRect.Height - bmpRect.Height) / 2)
        If drawArtCodePpl > -1 Then
            ' The art-code path centres a fixed 35x17 box instead of bmpRect. A width of 60 gives
            ' 12.5, which CInt rounds to even, giving 12.
            postx = CInt((useRect.Width - 35) / 2)
            posty = CInt((useRect.Height - 17) / 2)
            DrawWithArtCode(PartGraph, BitmapStore.GetBitmap(OwnBitmapNr, 0), 34, 17, drawArtCodeSfType, drawArtCodePpl, postx, posty, -1, -1, drawUnitNr)
        Else
            DrawSimplePart2(PartGraph, BitmapStore.GetBitmap(OwnBitmapNr, 0), bmpRect, New Rectangle(postx, posty, bmpRect.Width, bmpRect.Height))
        End If
        ' The Graphics is released before the bitmap is returned, so the caller gets finished
        ' pixels.
        If Not IsNothing(PartGraph) Then PartGraph.Dispose() : PartGraph = Nothing

        Return OwnBitmap
    End Function
    ''' <summary>
    ''' Repeats Paint step for step; only the circle colour differs.
    ''' </summary>
    Public Overrides Function PaintOverlay() As Bitmap
        'this routine is called instead of "Paint", after "Paint" when the mousehovers over this class
        Dim PartGraph As Graphics = Graphics.FromImage(OwnBitmap)

        ' draw background if needed
        If Not IsNothing(backbitmap) Then
            PartGraph.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            DrawSimple(PartGraph, backbitmap, 0, 0)
            PartGraph.CompositingMode = Drawing2D.CompositingMode.SourceOver
        End If

        Dim postx As Integer
        Dim posty As Integer

        Dim oldval As Integer = PartGraph.SmoothingMode
        PartGraph.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        ' The highlight colour replaces useCol here, which is the only visible change on hover.
        DrawFilledCircle(PartGraph, 0, 0, useRect.Width, useRect.Height, useColHigh.R, useColHigh.G, useColHigh.B, useColHigh.A)
        PartGraph.SmoothingMode = oldval


        postx = CInt((useRect.Width - bmpRect.Width) / 2)
        posty = CInt((useRect.Height - bmpRect.Height) / 2)
        If drawArtCodePpl > -1 Then
            postx = CInt((useRect.Width - 35) / 2)
            posty = CInt((useRect.Height - 17) / 2)
            DrawWithArtCode(PartGraph, BitmapStore.GetBitmap(OwnBitmapNr, 0), 34, 17, drawArtCodeSfType, drawArtCodePpl, postx, posty, -1, -1, drawUnitNr)
        Else
            DrawSimplePart2(PartGraph, BitmapStore.GetBitmap(OwnBitmapNr, 0), bmpRect, New Rectangle(postx, posty, bmpRect.Width, bmpRect.Height))
        End If
        If Not IsNothing(PartGraph) Then PartGraph.Dispose() : PartGraph = Nothing

        Return OwnBitmap
    End Function


End Class
