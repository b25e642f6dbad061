''' <summary>
''' The player's session state: PBEM++ account fields (saved to and loaded from a file under AppPath),
''' tooltip and typed-text buffers for the windows, the pending server command, and scratch values the
''' AI and combat code share.
''' </summary>
Public Class EditClass
    Public game As GameClass
    Public PbemUserName As String
    Public PbemPassword As String
    Public PbemSerial As String
    Public PbemEmail As String
    Public ServerCommand As ServerCommandType
    Public PopupValue As Integer
    Public TextInputString As String
    Public TipButton As Boolean
    Public TipTitle As String
    Public TipText As String
    Public AreaX As Integer
    Public AreaY As Integer
    Public CombatOneSentenceCustom As String
    Public debugAiOnlyTillRound As Integer
    Public DoCardSlot As Integer
    Public UnitSelected As Integer
    Public TempCameFrom As CoordMatrixClass()
    Public TempUnitList As UnitList
    Public TempValue As ValueMatrixClass()
    Public tempZoneTest As Integer(,)
    ''' <summary>The (key, value) inputs a following action reads.</summary>
    Public UDSInputList As New List(Of KeyValuePair(Of String, String))

    Public Sub New(ByVal tGame As GameClass)
        game = tGame
    End Sub

    ''' <summary>Writes the four account fields as Name=value lines to AppPath &amp; fileName.</summary>
    Public Sub Save(ByVal fileName As String)
        IO.File.WriteAllLines(game.AppPath & fileName, {"PbemUserName=" & PbemUserName, "PbemPassword=" & PbemPassword, "PbemSerial=" & PbemSerial, "PbemEmail=" & PbemEmail})
    End Sub

    ''' <summary>Reads back what Save wrote into AppPath; a missing file or an unknown name changes nothing.</summary>
    Public Sub Load(ByVal fileName As String)
        If Not IO.File.Exists(game.AppPath & fileName) Then Return
        For Each line As String In IO.File.ReadAllLines(game.AppPath & fileName)
            Dim cut As Integer = line.IndexOf("="c)
            Dim value As String = line.Substring(cut + 1)
            Select Case line.Substring(0, cut)
                Case "PbemUserName" : PbemUserName = value
                Case "PbemPassword" : PbemPassword = value
                Case "PbemSerial" : PbemSerial = value
                Case "PbemEmail" : PbemEmail = value
            End Select
        Next
    End Sub

    Public Sub UDSAddInput(ByVal key As String, ByVal value As String)
        UDSInputList.Add(New KeyValuePair(Of String, String)(key, value))
    End Sub

    Public Sub UDSClearInput()
        UDSInputList.Clear()
    End Sub
End Class

Public Enum ServerCommandType
    None = 0
    Register
End Enum
