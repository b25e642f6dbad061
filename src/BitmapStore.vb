''' <summary>
''' The game's art by number. No art ships with the program: every number gives the same blank
''' (transparent) 64x64 placeholder, owned by the store; callers must not dispose it.
''' </summary>
Public Module BitmapStore
    Private Placeholder As Bitmap

    Public Function GetBitmap(ByVal nr As Integer, ByVal zoom As Integer) As Bitmap
        If IsNothing(Placeholder) Then
            Placeholder = New Bitmap(64, 64, Imaging.PixelFormat.Format32bppPArgb)
            Placeholder.SetResolution(DPIx, DPIy)
        End If
        Return Placeholder
    End Function
End Module
