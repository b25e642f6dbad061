''' <summary>
''' A part of a window (field, button). It draws itself into its own bitmap, which the window copies
''' 1:1 to the part's place.
''' </summary>
Public Class SubPartClass
    Public Descript As String
    Public OwnBitmap As Bitmap

    Public Sub New(ByVal width As Integer, ByVal height As Integer)
        OwnBitmap = New Bitmap(width, height, Imaging.PixelFormat.Format32bppPArgb)
        OwnBitmap.SetResolution(DPIx, DPIy)
    End Sub

    ''' <summary>Normal look. The returned bitmap stays the part's own.</summary>
    Public Overridable Function Paint() As Bitmap
        Return OwnBitmap
    End Function

    ''' <summary>Look while the mouse hovers over the part.</summary>
    Public Overridable Function PaintOverlay() As Bitmap
        Return Paint()
    End Function

    ''' <summary>Feeds text into the part (input fields).</summary>
    Public Overridable Sub Refresh(ByVal text As String)
    End Sub

    Public Overridable Function GetText() As String
        Return ""
    End Function

    ''' <summary>Frees what the subclass holds. The window disposes OwnBitmap itself afterwards.</summary>
    Public Overridable Sub SubDispose()
    End Sub
End Class
