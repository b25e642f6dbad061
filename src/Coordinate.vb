Public Structure Coordinate
    Public data1 As Integer
    Public data2 As Integer
    Public onmap As Boolean
    Public x As Integer
    Public y As Integer
End Structure
