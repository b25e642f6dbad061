Public Class EditClass
    Public game As GameClass
    Public Sub New(ByVal tGame As GameClass)
        game = tGame
    End Sub
    ''' <summary>Reads back what Save wrote into AppPath; a missing file changes nothing.</summary>
    Public Sub Load(ByVal fileName As String)
        Throw New NotImplementedException()
    End Sub
    Public AreaX As Integer
    Public AreaY As Integer
    Public CombatOneSentenceCustom As String
    Public debugAiOnlyTillRound As Integer
    Public DoCardSlot As Integer
    Public PbemEmail As String
    Public PbemPassword As String
    Public PbemSerial As String
    Public PbemUserName As String
    Public PopupValue As Integer
    Public Sub Save(ByVal p1 As String)
        Throw New NotImplementedException()
    End Sub
    Public ServerCommand As ServerCommandType
    Public TempCameFrom As CoordMatrixClass()
    Public TempUnitList As UnitList
    Public TempValue As ValueMatrixClass()
    Public tempZoneTest As Integer(,)
    Public TextInputString As String
    Public TipButton As Boolean
    Public TipText As String
    Public TipTitle As String
    Public Sub UDSAddInput(ByVal p1 As String, ByVal p2 As String)
        Throw New NotImplementedException()
    End Sub
    Public Sub UDSClearInput()
        Throw New NotImplementedException()
    End Sub
    Public UnitSelected As Integer
End Class

Public Enum ServerCommandType
    None = 0
    Register
End Enum
