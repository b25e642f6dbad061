Public Class AIMatrix
    Public Sub New(ByVal p1 As DC2AIClass)
    End Sub
    Public Sub New()
    End Sub
    Public Sub AddValueForAnyRegimeWithinMask(ByVal p1 As AIMatrix, ByVal p2 As Integer, ByVal p3 As Boolean)
        Throw New NotImplementedException()
    End Sub
    Public Function AverageValuesForAnyRegime(ByVal p1 As Integer, ByVal p2 As Boolean, ByVal p3 As Boolean) As AIMatrix
        Throw New NotImplementedException()
    End Function
    Public Function Clone() As AIMatrix
        Throw New NotImplementedException()
    End Function
    Public Sub ExpandAndAddValueForAnyRegime(ByVal p1 As Integer, ByVal p2 As Boolean, ByVal p3 As Integer, ByVal p4 As Boolean)
        Throw New NotImplementedException()
    End Sub
    Public Sub ExpandAndAddValueForAnyRegimeMask(ByVal p1 As Integer, ByVal p2 As AIMatrix, ByVal p3 As Boolean, ByVal p4 As Integer, ByVal p5 As Boolean)
        Throw New NotImplementedException()
    End Sub
    Public Sub ExpandUniquesValuesForAnyRegime(ByVal p1 As Integer, ByVal p2 As Boolean, ByVal p3 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public Sub ExpandValueForAnyRegime(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Boolean)
        Throw New NotImplementedException()
    End Sub
    Public Sub ExpandValueForAnyRegimeOverRoadOnly(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public Sub ExpandValueForAnyRegimeWithinMask(ByVal p1 As AIMatrix, ByVal p2 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public Sub ExpandValueForSameRegimeWithinMask(ByVal p1 As AIMatrix, ByVal p2 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public Sub ExpandValueWithoutConditions(ByVal p1 As Integer, ByVal p2 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public Sub ExpandValueWithoutConditionsDimishWithOne(ByVal p1 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public Function FindValue(ByVal p1 As Integer) As Coordinate
        Throw New NotImplementedException()
    End Function
    Public Sub SetAllValuesNotValueXTo(ByVal p1 As Integer, ByVal p2 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public Sub SetAllValuesSubtractWith(ByVal p1 As AIMatrix)
        Throw New NotImplementedException()
    End Sub
    Public Sub SetAllValuesTo(ByVal p1 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public Sub SetAllValuesToWithMask(ByVal p1 As Integer, ByVal p2 As AIMatrix, ByVal p3 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public Sub SetValueXToValueY(ByVal p1 As Integer, ByVal p2 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public Value As Integer(,)
End Class
