Public Class SubPartClass
    Public Sub New(ByVal p1 As Integer, ByVal p2 As Integer)
    End Sub
    Public Descript As String
    Public DPIx As Single
    Public DPIy As Single
    Public Function GetText() As String
        Throw New NotImplementedException()
    End Function
    Public OwnBitmap As Bitmap
    Public Overridable Function Paint() As Bitmap
        Throw New NotImplementedException()
    End Function
    Public Overridable Function PaintOverlay() As Bitmap
        Throw New NotImplementedException()
    End Function
    Public Sub Refresh(ByVal p1 As String)
        Throw New NotImplementedException()
    End Sub
    Public Overridable Sub SubDispose()
        Throw New NotImplementedException()
    End Sub
End Class
