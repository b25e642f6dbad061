''' <summary>A hex position (x, y); onmap False when it lies off the map. data1/data2 carry extra values some callers return with it.</summary>
Public Structure Coordinate
    Public x As Integer
    Public y As Integer
    Public onmap As Boolean
    Public data1 As Integer
    Public data2 As Integer
End Structure
