Public Class WindowClass
    Public Sub New(ByVal p1 As GameClass, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer, ByVal p5 As Integer, ByVal p6 As Boolean, ByVal p7 As Integer, ByVal p8 As Boolean, ByVal p9 As String, ByVal p10 As Boolean, ByVal p11 As Object, ByVal p12 As Integer, ByVal p13 As Integer, ByVal p14 As Boolean)
    End Sub
    Public Function AddSubPart(ByVal p1 As SubPartClass, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer, ByVal p5 As Integer, ByVal p6 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public BackBitmap As Bitmap
    Public Sub ClearMouse()
        Throw New NotImplementedException()
    End Sub
    Public game As GameClass
    Public Overridable Function HandleKeyPress(ByVal p1 As Integer, Optional ByVal p2 As Boolean = False) As WindowReturnClass
        Throw New NotImplementedException()
    End Function
    Public Overridable Function HandleMouseClick(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer) As WindowReturnClass
        Throw New NotImplementedException()
    End Function
    Public Overridable Function handleTimer() As WindowReturnClass
        Throw New NotImplementedException()
    End Function
    Public Overridable Sub HandleToolTip(ByVal p1 As Integer, ByVal p2 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public Sub NewBackGroundAndClearAll(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public OwnBitmap As Bitmap
    Public SubPartCounter As Integer
    Public SubPartFlag As Boolean()
    Public SubPartH As Integer()
    Public SubPartID As Integer()
    Public SubPartList As SubPartClass()
    Public Function SubpartNr(ByVal p1 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public SubPartW As Integer()
    Public SubPartX As Integer()
    Public SubPartY As Integer()
End Class
