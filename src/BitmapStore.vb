Public Module BitmapStore
    Public Function GetBitmap(ByVal p1 As Integer, ByVal p2 As Integer) As Bitmap
        Throw New NotImplementedException()
    End Function
End Module
