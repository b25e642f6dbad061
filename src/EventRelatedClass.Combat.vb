''' <summary>The services the combat rules call: skill rolls, leader records and the reports and messages of a battle.</summary>
Partial Public Class EventRelatedClass
    ''' <summary>Leader logs, detailed reports and messages, oldest first, as shown to the player.</summary>
    Public Messages As New List(Of String)

    ''' <summary>
    ''' Rolls the character's skill: its level (list 199, column 2) plus 50 to 100 plus bonus, so 100
    ''' is par and a roll above 100 is a success by that margin. The flags are not read.
    ''' </summary>
    Public Function CheckHardcoded_SkillRoll(ByVal charId As Integer, ByVal skillId As Integer, ByVal flagA As Boolean, ByVal bonus As Integer, ByVal flagB As Boolean, ByVal flagC As Boolean, ByVal flagD As Boolean, ByVal flagE As Boolean, ByVal flagF As Boolean) As Integer
        Return CInt(Val(GameList("SE_Data", 199).GetData2(0, charId, 1, skillId.ToString, 2))) + DrawMod.RandyNumber.Next(50, 101) + bonus
    End Function

    Public Sub AddLeaderTempLog(ByVal charId As Integer, ByVal text As String)
        With GameList("SE_Data", 196)
            Messages.Add(.GetData(0, charId, 3) & " " & .GetData(0, charId, 4) & ": " & text)
        End With
    End Sub

    ''' <summary>The name of hex (x, y); the other two arguments are not read.</summary>
    Public Function CheckHexName(ByVal x As Integer, ByVal y As Integer, ByVal extra1 As Integer, ByVal extra2 As Integer) As String
        Return game.HandyFunctionsObj.GetHexName(x, y, 0, False)
    End Function

    Public Sub Helper_AddDetailedReport(ByVal kind As DetailType, ByVal zoneId As Integer, ByVal text As String, ByVal regimeId As Integer)
        Messages.Add(kind.ToString & " report: " & text)
    End Sub

    Public Sub Helper_AddDetailedReportPlusData(ByVal kind As DetailType, ByVal zoneId As Integer, ByVal text As String, ByVal regimeId As Integer, ByVal data As Integer)
        Helper_AddDetailedReport(kind, zoneId, text, regimeId)
    End Sub

    Public Sub Helper_AddMessageToUpcomingOrCurrentUDS(ByVal regimeId As Integer, ByVal title As String, ByVal text As String, ByVal charId As Integer, ByVal kind As DetailType)
        Messages.Add(title & ": " & text)
    End Sub

    ''' <summary>Air war is on when the scenario has an SF type of the air theater (2).</summary>
    Public Function Helper_AirEnabled() As Boolean
        Return game.Data.SFTypeObj.Take(game.Data.SFTypeCounter + 1).Any(Function(t) t.Theater = 2)
    End Function

    ''' <summary>
    ''' The id (column 0) of the character of regime regimeId (column 5) holding role (column 6) for
    ''' historical unit or zone historicalId (column 7), -1 if none. charList -1 looks list 196 up.
    ''' extra is not read.
    ''' </summary>
    Public Function Helper_GetCharacterId(ByVal regimeId As Integer, ByVal role As Integer, ByVal historicalId As Integer, ByVal extra As Integer, ByVal charList As Integer) As Integer
        Dim leaders As StringListClass = If(charList > -1, game.Data.StringListObj(charList), GameList("SE_Data", 196))
        Dim id As Integer = CInt(Val(leaders.GetData3(5, regimeId, 6, role, 7, historicalId.ToString, 0)))
        Return If(id > 0, id, -1)
    End Function

    ''' <summary>The title that goes with the character's role (column 6). The flags are not read.</summary>
    Public Function Helper_GetCharacterJobTitle(ByVal charId As Integer, ByVal flagA As Boolean, ByVal flagB As Boolean) As String
        Select Case CInt(Val(GameList("SE_Data", 196).GetData(0, charId, 6)))
            Case 3 : Return "General"
            Case 4 : Return "Corps Commander"
            Case 5, 6 : Return "Minister"
            Case 10 : Return "Governor"
            Case Else : Return "Officer"
        End Select
    End Function

    ''' <summary>XP a character gains from xp earned; no rule changes it.</summary>
    Public Function Helper_ModifyXPGain(ByVal xp As Integer, ByVal charId As Integer) As Integer
        Return xp
    End Function

    ''' <summary>Drops a dead leader's skill rows (list 199).</summary>
    Public Sub Helper_RemoveAllTraceOfLeader(ByVal charId As Integer)
        Dim skills As StringListClass = GameList("SE_Data", 199)
        For row As Integer = skills.Length To 0 Step -1
            If CInt(Val(skills.Data(row, 0))) = charId Then skills.RemoveRow(row)
        Next
    End Sub

    ''' <summary>
    ''' Caps each unit feat count (his var 100 + feat id) of the unit's historical unit between 0 and
    ''' the pieces the unit has left, as a feat needs a piece to carry it.
    ''' </summary>
    Public Sub Helper_RemoveExcessUnitFeats(ByVal unr As Integer)
        Dim unit As UnitClass = game.Data.UnitObj(unr)
        If unit.Historical < 0 Then Exit Sub
        Dim pieces As Integer = Enumerable.Range(0, unit.SFCount + 1).Sum(Function(s) game.Data.SFObj(unit.SFList(s)).Qty)
        Dim his As HistoricalClass = game.Data.HistoricalUnitObj(unit.Historical)
        For feat As Integer = 1 To GameList("SE_Data", 402).GetHighestValue(0, False)
            Dim count As Integer = his.GiveHisVarValue(100 + feat)
            If count < 0 Or count > pieces Then his.SetHisVarValue(100 + feat, Math.Max(0, Math.Min(count, pieces)))
        Next
    End Sub

    ''' <summary>A dead leader holds no advisor post: the scenario keeps no advisor list, so there is none to clear.</summary>
    Public Sub HelperResetAdvisorFor(ByVal charId As Integer, ByVal keepRecord As Boolean, ByVal regimeId As Integer)
    End Sub

    ''' <summary>
    ''' Civilian losses of a zone hit at (x, y): population, workers and free folk each lose
    ''' losses % plus 1 % per 100 RAD points.
    ''' </summary>
    Public Sub ZoneEconomy_ExposureEffects(ByVal economy As HelperEconomyData, ByVal libName As String, ByVal x As Integer, ByVal y As Integer, ByVal radPts As Integer, ByVal losses As Integer)
        Dim pct As Single = Math.Min(100, losses + radPts / 100.0F)
        economy.pop -= CInt(Math.Ceiling(economy.pop * pct / 100))
        economy.worker -= CInt(Math.Ceiling(economy.worker * pct / 100))
        economy.freeFolk -= CInt(Math.Ceiling(economy.freeFolk * pct / 100))
    End Sub
End Class

Public Enum DetailType
    CharacterDeath
    CharacterNews
    Combat
    Nuke
End Enum
