Public Class HelperEconomyData
    Public Sub New(ByVal p1 As GameClass, ByVal p2 As String)
    End Sub
    Public freeFolk As Integer
    Public Sub Input(ByVal p1 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public locId As Integer
    Public locNr As Integer
    Public origRegimeId As Integer
    Public origRegimeNr As Integer
    Public Sub Output(ByVal p1 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public pop As Integer
    Public regid As Integer
    Public slotZones As Integer
    Public worker As Integer
    Public zoneId As Integer
    Public zoneName As String
End Class
