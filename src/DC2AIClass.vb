Imports System.IO

''' <summary>The AI engine object (GameClass.DC2AIObj): log, combat matrix and the unit temp values the AI reads.</summary>
Partial Public Class DC2AIClass
    Public game As GameClass
    ' The strategic AI instance that is running; its island data and list slots are read through here.
    Public se1ai As Shadow_Strategic_AI
    Public VAR_DEBUG_ON As Boolean
    Public SE1_USEFLAK As Boolean
    ' Effectiveness of attacker SF type (first index) against defender SF type (second); 1 = even, never 0.
    Public combatMatrix As Single(,)
    Private logLines As New List(Of String)

    Public Sub New(ByVal tGame As GameClass)
        game = tGame
    End Sub

    Public Sub AddLog(ByVal line As String)
        logLines.Add(line)
    End Sub

    Public Sub ClearLog()
        logLines.Clear()
    End Sub

    ' Folder of the AI logs and screenshots.
    Private Function LogPath(ByVal fileName As String) As String
        Dim folder As String = game.AppPath & "logs"
        Directory.CreateDirectory(folder)
        Return Path.Combine(folder, fileName)
    End Function

    ''' <summary>Writes the lines added since ClearLog to logs/&lt;stepName&gt;.txt. Debug output: only when VAR_DEBUG_ON
    ''' (SpecialDebugLogs switches it on around its own WriteLog).</summary>
    Public Sub WriteLog(ByVal stepName As String)
        If Not VAR_DEBUG_ON Then Exit Sub
        File.WriteAllLines(LogPath(stepName & ".txt"), logLines)
    End Sub

    ''' <summary>Appends one line to the game-long log logs/&lt;fileName&gt;.txt.</summary>
    Public Sub AppendLog(ByVal fileName As String, ByVal line As String)
        File.AppendAllText(LogPath(fileName & ".txt"), line & Environment.NewLine)
    End Sub

    ''' <summary>Fills combatMatrix for every SF type pair and each type's TempAvgCombatMatrixAtt (its average over
    ''' all defender types). The factor is AttackPower(defender's UnitGroup) x Attacks / HitPoints(attacker's
    ''' UnitGroup), the attack and defence values combat compares, kept within 0.1 to 10.
    ''' The Boolean argument's meaning cannot be inferred from the callers; it is ignored.</summary>
    Public Sub MakeCombatMatrix(ByVal unused As Boolean)
        Dim data As DataClass = game.Data
        Dim n As Integer = data.SFTypeCounter
        ReDim combatMatrix(n, n)
        For att = 0 To n
            Dim a As SFTypeClass = data.SFTypeObj(att)
            Dim total As Single = 0
            For def = 0 To n
                Dim d As SFTypeClass = data.SFTypeObj(def)
                Dim factor As Single = CSng(a.AttackPower(d.UnitGroup) * Math.Max(1, a.Attacks) / Math.Max(1, d.HitPoints(a.UnitGroup)))
                combatMatrix(att, def) = Math.Min(10.0F, Math.Max(0.1F, factor))
                total += combatMatrix(att, def)
            Next
            a.TempAvgCombatMatrixAtt = total / (n + 1)
        Next
    End Sub

    ''' <summary>Sets each unit's TempUnitPowerAbs (its power points at full strength) and TempUnitPower (scaled by
    ''' readiness). No variable defensive modifier exists in the data, so none is set.</summary>
    Public Sub SetTempUnitPowerAndVarDefensiveMod()
        For unitNr = 0 To game.Data.UnitCounter
            game.Data.UnitObj(unitNr).TempUnitPowerAbs = game.HandyFunctionsObj.GetPowerPtsAbsolute(unitNr, False, True)
            game.Data.UnitObj(unitNr).TempUnitPower = game.HandyFunctionsObj.GetPowerPtsAbsolute(unitNr, False, False)
        Next
    End Sub

    ''' <summary>Share in percent (0-100) that AI role `role` has in the unit: the SF types' AIRoleScore(role)
    ''' weighted by Qty x PowerPts, against the sum of all their role scores.</summary>
    Public Function GetAIRolePercent(ByVal unitNr As Integer, ByVal role As Integer) As Integer
        Dim roles As Integer() = RoleScores(unitNr)
        Dim total As Long = roles.Sum(Function(v) CLng(v))
        If total = 0 OrElse role > roles.GetUpperBound(0) Then Return 0
        Return CInt(roles(role) * 100L \ total)
    End Function

    ' Per AI role, the unit's role scores weighted by Qty x PowerPts (at least 1 per SF).
    Private Function RoleScores(ByVal unitNr As Integer) As Integer()
        Dim data As DataClass = game.Data
        Dim roles As Integer() = New Integer(-1) {}
        For i = 0 To data.UnitObj(unitNr).SFCount
            Dim sf As SFClass = data.SFObj(data.UnitObj(unitNr).SFList(i))
            Dim sfType As SFTypeClass = data.SFTypeObj(sf.Type)
            If roles.Length < sfType.AIRoleScore.Length Then ReDim Preserve roles(sfType.AIRoleScore.Length - 1)
            For r = 0 To sfType.AIRoleScore.GetUpperBound(0)
                roles(r) += sfType.AIRoleScore(r) * Math.Max(1, sf.Qty * sfType.PowerPts)
            Next
        Next
        Return roles
    End Function

    ''' <summary>Sets TempCategory to the unit's strongest AI role and TempCategory2 to its second one (0 when
    ''' none; role 0 counts as none). The AI reads these as role numbers: 2, 3 strategic bomber, 5 kept out of HQs, 13 support air, 14.</summary>
    Public Sub SetTempUnitCategories()
        Dim data As DataClass = game.Data
        For unitNr = 0 To data.UnitCounter
            Dim roles As Integer() = RoleScores(unitNr)
            Dim first As Integer = 0, second As Integer = 0
            For r = 1 To roles.GetUpperBound(0)
                If roles(r) > roles(first) Then
                    second = first
                    first = r
                ElseIf roles(r) > roles(second) Then
                    second = r
                End If
            Next
            data.UnitObj(unitNr).TempCategory = first
            data.UnitObj(unitNr).TempCategory2 = second
        Next
    End Sub

    ''' <summary>Writes a matrix as logs/&lt;name&gt;.png, 4x4 pixels per hex, 0 black, other values coloured by
    ''' value. Debug output like the log: only when VAR_DEBUG_ON. The last three arguments' meaning cannot be
    ''' inferred (the one caller passes True, 0, 0); they are ignored.</summary>
    Public Sub Screenshot(ByVal name As String, ByVal matrix As Integer(,), ByVal unused1 As Boolean, ByVal unused2 As Integer, ByVal unused3 As Integer)
        If Not VAR_DEBUG_ON Then Exit Sub
        Using bmp As New Bitmap((matrix.GetUpperBound(0) + 1) * 4, (matrix.GetUpperBound(1) + 1) * 4)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.Black)
                For x = 0 To matrix.GetUpperBound(0)
                    For y = 0 To matrix.GetUpperBound(1)
                        Dim v As Integer = Math.Abs(matrix(x, y) Mod 100000)
                        If v <> 0 Then
                            Using b As New SolidBrush(Color.FromArgb(255, 64 + (v * 97) Mod 192, 64 + (v * 57) Mod 192, 64 + (v * 23) Mod 192))
                                g.FillRectangle(b, x * 4, y * 4, 4, 4)
                            End Using
                        End If
                    Next
                Next
            End Using
            bmp.Save(LogPath(name & ".png"), Imaging.ImageFormat.Png)
        End Using
    End Sub
End Class
