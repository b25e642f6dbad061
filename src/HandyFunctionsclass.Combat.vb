''' <summary>The look-ups the combat rules call.</summary>
Partial Public Class HandyFunctionsclass
    ''' <summary>
    ''' Qty-weighted average entrenchment of unit unr's SFs, the entrenchment it holds above none;
    ''' sfNr, the asking SF, is not read.
    ''' </summary>
    Public Function GetAverageEntrenchAboveAuto(ByVal unr As Integer, ByVal sfNr As Integer) As Integer
        Dim pieces As Integer = SumOverSFs(unr, False, Function(sf, t) 1)
        If pieces = 0 Then Return 0
        Return CInt(SumOverSFs(unr, False, Function(sf, t) sf.CurrentEntrench) / pieces)
    End Function

    ''' <summary>The name of the hex's location, else of its zone (list 123, column 7), else "hex x,y". The last two arguments are not read.</summary>
    Public Function GetHexName(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal extra As Boolean) As String
        Dim hex As HexClass = game.Data.MapObj(0).HexObj(x, y)
        If hex.Location > -1 Then Return game.Data.LocObj(hex.Location).Name
        Dim zone As Integer = hex.GetHexLibVarValue(game.Data.FindLibVar("Zones", "SE_Data"))
        Dim zoneName As String = ""
        If zone > 0 Then zoneName = game.Data.StringListObj(GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 123, 0, 0))).GetData(0, zone, 7)
        If zoneName <> "" Then Return zoneName
        Return "hex " & x.ToString & "," & y.ToString
    End Function

    ''' <summary>
    ''' The % chance that HQ hqUnr's commander acts for a unit under it: full for up to 5 units under
    ''' its command, spread thinner over more; 0 without an HQ. extra is not read.
    ''' </summary>
    Public Function Gethqpow(ByVal hqUnr As Integer, ByVal extra As Boolean) As Integer
        If hqUnr < 0 Then Return 0
        Dim commanded As Integer = game.Data.UnitObj.Take(game.Data.UnitCounter + 1).Count(Function(u) u.HQ = hqUnr)
        Return CInt(100 * Math.Min(1, 5 / Math.Max(1, commanded)))
    End Function

    Public Function GetRomanNumerical(ByVal number As Integer) As String
        Dim values As Integer() = {1000, 900, 500, 400, 100, 90, 50, 40, 10, 9, 5, 4, 1}
        Dim numerals As String() = {"M", "CM", "D", "CD", "C", "XC", "L", "XL", "X", "IX", "V", "IV", "I"}
        Dim result As String = ""
        For i As Integer = 0 To values.Length - 1
            Do While number >= values(i)
                result &= numerals(i)
                number -= values(i)
            Loop
        Next
        Return result
    End Function
End Class
