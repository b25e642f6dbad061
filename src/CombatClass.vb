''' <summary>
''' The combat engine. Init builds one individual per piece of SF Qty from the attacking units and
''' the units in the target hex, DoBattle fights the rounds through the CustomCombatCalls rules,
''' EndBattle applies the outcome (losses, retreats, hex taken) to the data. A preview fights the
''' battle but changes no unit, SF or hex.
''' </summary>
Public Class CombatClass
    Public game As GameClass
    Public CustomCalls As CustomCombatCalls
    Public previewMode As Boolean
    Public dontUseSfx As Boolean
    Public TargetX As Integer = -1
    Public TargetY As Integer = -1
    Public CombatType As Integer
    Public CombatType2 As Integer
    Public CombatRound As Integer
    Public AttackerRegime As Integer = -1
    Public DefenderRegime As Integer = -1
    ' 1 the attacker took the hex, 2 the defender held it, 0 undecided (a ranged strike).
    Public BattleEnded As Integer
    ' Multiplies the attack of concentric attacks (his var 40 = 1); 1 = no bonus.
    Public ConcentricBonus As Single = 1
    Public IList As CombatIndividualClass() = {}
    Public ICounter As Integer = -1
    Public UList As CombatUnitClass() = {}
    Public UCounter As Integer = -1
    ' Structural damage done by the attackers' hits, handed to DoStructuralDamageCall.
    Public DamPts As Integer
    Public Biggies As New List(Of String)
    Public Reports As New List(Of String)
    Public Results As New List(Of String)
    ' Attack bonus when the attacker's SF type is a regime's model (SmallSizeBGmodifierApplies).
    Const SmallBGBonus As Single = 1.1F
    Const DefaultLastRound As Integer = 10

    ''' <summary>The player's Attack: the units of the regime on turn next to hex (x, y) attack it. Returns the report shown to the player.</summary>
    Public Shared Function AttackHex(ByVal game As GameClass, ByVal x As Integer, ByVal y As Integer) As String
        Dim data As DataClass = game.Data
        Dim hex As HexClass = data.MapObj(0).HexObj(x, y)
        Dim own As String = data.RegimeObj(data.Turn).Name
        If hex.Regime = data.Turn OrElse (hex.Regime < 0 AndAlso hex.UnitCounter < 0) Then Return GetPlace(game, x, y) & " holds no enemy of " & own & ": nothing to attack."
        Dim attackers As New UnitList
        For unr As Integer = 0 To data.UnitCounter
            If data.UnitObj(unr).Regime = data.Turn AndAlso data.UnitObj(unr).SFCount > -1 AndAlso game.HandyFunctionsObj.Distance(x, y, 0, data.UnitObj(unr).X, data.UnitObj(unr).Y, 0, 2) = 1 Then attackers.add(unr, -1, -1, -1)
        Next
        If attackers.Units.Count = 0 Then Return "No unit of " & own & " stands next to " & GetPlace(game, x, y) & "."
        Dim target As Coordinate
        target.x = x : target.y = y : target.onmap = True
        Dim messageStart As Integer = game.EventRelatedObj.Messages.Count
        Dim battle As New CombatClass(game, False)
        battle.Init(target, 1, attackers, 0, False, False, False)
        battle.DoBattle()
        battle.EndBattle()
        Dim report As String = own & " attacks " & GetPlace(game, x, y) & "."
        Dim lines As New List(Of String) From {game.EditObj.CombatOneSentenceCustom}
        lines.AddRange(battle.Biggies)
        lines.AddRange(battle.Reports)
        lines.AddRange(battle.Results)
        lines.AddRange(game.EventRelatedObj.Messages.Skip(messageStart))
        For Each line As String In lines
            If Not String.IsNullOrEmpty(line) AndAlso Not report.Contains(line.Trim()) Then report &= vbCrLf & line.Trim()
        Next
        Return report
    End Function

    Private Shared Function GetPlace(ByVal game As GameClass, ByVal x As Integer, ByVal y As Integer) As String
        Return game.HandyFunctionsObj.GetHexName(x, y, 0, False) & " (" & x.ToString & "," & y.ToString & ")"
    End Function

    Public Sub New(ByVal tGame As GameClass, ByVal tPreview As Boolean)
        game = tGame
        previewMode = tPreview
    End Sub

    ''' <summary>
    ''' Sets up the battle on target: the units of attackers against the units in the target hex.
    ''' extra1 and extra2 are not read.
    ''' </summary>
    Public Sub Init(ByVal target As Coordinate, ByVal tCombatType As Integer, ByVal attackers As UnitList, ByVal tCombatType2 As Integer, ByVal tNoSfx As Boolean, ByVal extra1 As Boolean, ByVal extra2 As Boolean)
        TargetX = target.x
        TargetY = target.y
        CombatType = tCombatType
        CombatType2 = tCombatType2
        dontUseSfx = tNoSfx
        ' The rules read the battle through game.TempCombat, and they append to the sentence.
        game.TempCombat = Me
        game.EditObj.CombatOneSentenceCustom = ""
        CustomCalls = New CustomCombatCalls
        Dim hex As HexClass = game.Data.MapObj(0).HexObj(TargetX, TargetY)
        DefenderRegime = hex.Regime
        If hex.UnitCounter > -1 Then DefenderRegime = game.Data.UnitObj(hex.UnitList(0)).Regime
        AttackerRegime = game.Data.UnitObj(attackers.Units(0)).Regime
        For Each unr As Integer In attackers.Units
            AddUnit(unr, 1)
        Next
        For i As Integer = 0 To hex.UnitCounter
            AddUnit(hex.UnitList(i), 0)
        Next
    End Sub

    Private Sub AddUnit(ByVal unr As Integer, ByVal attacker As Integer)
        Dim unit As UnitClass = game.Data.UnitObj(unr)
        Dim u As New CombatUnitClass With {.UNr = unr, .Uattacker = attacker}
        u.UCanRetreat.x = -1 : u.UCanRetreat.y = -1
        If attacker = 1 Then
            ' Attackers fall back to where they attacked from.
            u.UCanRetreat.x = unit.X : u.UCanRetreat.y = unit.Y : u.UCanRetreat.onmap = True
        Else
            For side As Integer = 1 To 6
                Dim c As Coordinate = game.HandyFunctionsObj.HexNeighbour(TargetX, TargetY, 0, side)
                If c.onmap AndAlso game.Data.MapObj(0).HexObj(c.x, c.y).Regime = unit.Regime AndAlso Not game.HandyFunctionsObj.IsHexSea(c.x, c.y, 0) Then u.UCanRetreat = c : Exit For
            Next
        End If
        If unit.HQ > -1 Then u.UhqPow = game.HandyFunctionsObj.Gethqpow(unit.HQ, False)
        UCounter += 1
        ReDim Preserve UList(UCounter)
        UList(UCounter) = u
        ' Supply: SupplyConsume % of the need, raised by an air bridge, at most full.
        Dim supply As Single = Math.Min(1.0F, CSng(unit.SupplyConsume / 100 * (100 + CustomCalls.UnitAirBridgeBonus(game, unr)) / 100))
        For s As Integer = 0 To unit.SFCount
            Dim sf As SFClass = game.Data.SFObj(unit.SFList(s))
            For piece As Integer = 1 To sf.Qty
                ICounter += 1
                ReDim Preserve IList(ICounter)
                IList(ICounter) = New CombatIndividualClass With {.IID = ICounter, .IUnr = unr, .IUlistNr = UCounter, .ISFNr = unit.SFList(s), .ISFType = sf.Type,
                    .IAttacker = attacker, .IRdn = sf.Rdn, .IMor = sf.Mor, .IEntrench = If(attacker = 0, sf.CurrentEntrench, 0), .ILisAmmoMod = supply, .ILisFuelMod = supply}
            Next
        Next
    End Sub

    Public Sub DoBattle()
        If Not CustomCalls.HasCustumCalls() Then Exit Sub
        CustomCalls.ResetUtemp123(Me)
        CustomCalls.PreCombatCall(Me, game)
        For i As Integer = 0 To ICounter
            If Not IsNothing(IList(i).IunitFeat) Then
                For f As Integer = 0 To IList(i).IunitFeat.Counter
                    AddReport(0, CustomCalls.GetUnitFeatName(game, IList(i).IunitFeat.Id(f)), "carried by #" & i.ToString & " " & game.Data.SFTypeObj(IList(i).ISFType).Name & " of " & game.Data.UnitObj(IList(i).IUnr).Name, 10000 + i, 0, Nothing)
                Next
            End If
        Next
        Dim lastRound As Integer = CustomCalls.AlterCombatLastRound(Me)
        If lastRound < 0 Then lastRound = DefaultLastRound
        ' A strike where every attacker fires from range is one volley: it cannot take the hex, and
        ' nobody fires back.
        Dim ranged As Boolean = IList.All(Function(ind) ind.IAttacker = 0 OrElse game.Data.SFTypeObj(ind.ISFType).ArtRange > 0)
        If ranged Then lastRound = 1
        Dim hasDefenders As Boolean = IList.Any(Function(ind) ind.IAttacker = 0)
        For round As Integer = 1 To lastRound
            CombatRound = round
            CustomCalls.StartCombatRound(Me, game, round)
            For side As Integer = 1 To 0 Step -1
                For a As Integer = 0 To ICounter
                    If IList(a).IAttacker = side AndAlso CanFire(a) Then
                        If hasDefenders Then Fire(a, side = 0) Else StrikeEmptyHex(a)
                    End If
                Next
            Next
            For i As Integer = 0 To ICounter
                ' One round under fire, then a retreating individual has left the battle.
                If IList(i).IRetreat > 0 AndAlso IList(i).IRetreat < round AndAlso IList(i).IRetreated = 0 AndAlso IList(i).IKilled = 0 Then IList(i).IRetreated = round
            Next
            CheckPanic(round)
            If Not AnyHolding(0) Then
                If Not ranged Then BattleEnded = 1
                Exit For
            End If
            If Not AnyHolding(1) Then BattleEnded = 2 : Exit For
        Next
        If BattleEnded = 0 AndAlso Not ranged Then BattleEnded = 2
        If previewMode Then Exit Sub
        CustomCalls.DoStructuralDamageCall(Me, game, DamPts)
        CustomCalls.EndCombatCall(Me, game)
    End Sub

    Private Function CanFire(ByVal i As Integer) As Boolean
        With IList(i)
            ' An SF type with an EndCombatRound fights only up to that round.
            Dim lastRound As Integer = game.Data.SFTypeObj(.ISFType).EndCombatRound
            Return .IKilled = 0 AndAlso .IRetreat = 0 AndAlso .IRetreated = 0 AndAlso .IPinned <> CombatRound AndAlso Not .ICapitulate AndAlso (lastRound < 1 OrElse CombatRound <= lastRound)
        End With
    End Function

    Private Function AnyHolding(ByVal side As Integer) As Boolean
        Return IList.Any(Function(ind) ind.IAttacker = side AndAlso ind.IKilled = 0 AndAlso ind.IRetreat = 0 AndAlso ind.IRetreated = 0)
    End Function

    Private Sub Note(ByVal title As String, ByVal s9 As String, ByVal inr As Integer)
        If Not String.IsNullOrEmpty(s9) Then AddReport(1, title, s9, 10000 + inr, CombatRound, Nothing)
    End Sub

    ''' <summary>An attack on a hex nobody defends: no foe to hit, the shot only hurts the hex.</summary>
    Private Sub StrikeEmptyHex(ByVal a As Integer)
        Dim s9 As String = ""
        CustomCalls.IndividualCombatCall_FirstAttackOfRound(Me, game, a, -1, s9)
        Note("First attack", s9, a)
        DamPts += game.Data.SFTypeObj(IList(a).ISFType).AttackPower(0)
    End Sub

    ''' <summary>Individual a fires its attacks of this round, each at a random foe still in the battle.</summary>
    Private Sub Fire(ByVal a As Integer, ByVal isCounterAttack As Boolean)
        Dim s9 As String
        Dim att As SFTypeClass = game.Data.SFTypeObj(IList(a).ISFType)
        For shot As Integer = 1 To Math.Max(1, att.Attacks)
            If Not CanFire(a) Then Exit Sub
            Dim foes As Integer() = Enumerable.Range(0, ICounter + 1).Where(Function(i) IList(i).IAttacker <> IList(a).IAttacker AndAlso IList(i).IKilled = 0 AndAlso IList(i).IRetreated = 0 AndAlso Not IList(i).ICapitulate AndAlso
                (IList(a).IAttacker = 1 OrElse game.Data.SFTypeObj(IList(i).ISFType).ArtRange < 1)).ToArray()
            If foes.Length = 0 Then Exit Sub
            Dim d As Integer = foes(DrawMod.RandyNumber.Next(0, foes.Length))
            Dim def As SFTypeClass = game.Data.SFTypeObj(IList(d).ISFType)
            If shot = 1 Then s9 = "" : CustomCalls.IndividualCombatCall_FirstAttackOfRound(Me, game, a, d, s9) : Note("First attack", s9, a)
            s9 = ""
            Dim penalty As Integer = CustomCalls.IndividualCombatCall_HasNoEarlyCombatRoundPenalties(Me, game, a, d, isCounterAttack, s9)
            Note("Startup", s9, a)
            Dim early As Integer = If(CombatRound = 1, 50, If(CombatRound = 2, 25, 0))
            Dim attval As Single = CSng(att.AttackPower(def.UnitGroup) * IList(a).IRdn / 100 * (100 - early * penalty / 100) / 100)
            ' A value of 0 has nothing left to modify, so the mods stop there.
            For modNr As Integer = 1 To CustomCalls.NumberOfMods()
                If attval <= 0 Then Exit For
                s9 = "" : attval = CustomCalls.IndividualCombatCall_AttValModder(modNr, Me, game, a, d, isCounterAttack, attval, s9) : Note(CustomCalls.GetModName(modNr), s9, a)
            Next
            Dim defval As Single = CSng(def.HitPoints(att.UnitGroup) * (100 + CustomCalls.EntrenchModifier(Me, d, TargetX, TargetY, IList(d).IEntrench)) / 100)
            For modNr As Integer = 1 To CustomCalls.NumberOfMods()
                If defval <= 0 Then Exit For
                s9 = "" : defval = CustomCalls.IndividualCombatCall_DefValModder(modNr, Me, game, a, d, isCounterAttack, defval, s9) : Note(CustomCalls.GetModName(modNr), s9, d)
            Next
            s9 = ""
            attval = attval * CustomCalls.IndividualCombatCall_RiverTypeAndLandscapeTypeModifier(Me, game, a, d, isCounterAttack, s9, 0, 0, 0, -1) / 100
            Note("Terrain", s9, a)
            If CustomCalls.IndividualCombatCall_SmallSizeBGmodifierApplies(Me, game, a, d) Then attval *= SmallBGBonus
            Dim help As Integer = CustomCalls.AIHelpCombatChanger(Me, a, d, game.Data.RegimeObj(game.Data.UnitObj(IList(a).IUnr).Regime).AIHelpCombat)
            If help > 0 Then attval = attval * (100 + help) / 100
            ' Hit with chance attval / (attval + defval); a hit kills with the SF type's kill
            ' chance, drives the target back with its retreat chance (pins it when it has nowhere
            ' to go), else pins it.
            Dim result As Integer = 0
            If attval > 0 AndAlso DrawMod.RandyNumber.Next(0, CInt(attval + defval) + 1) >= defval Then
                Dim roll As Integer = DrawMod.RandyNumber.Next(0, 100)
                result = If(roll < att.KillPercent, 1, If(roll < att.KillPercent + att.RetreatPercent AndAlso UList(IList(d).IUlistNr).UCanRetreat.onmap, 3, 4))
            End If
            s9 = ""
            result = CustomCalls.IndividualCombatCall_ResultModifier(result, Me, game, a, d, isCounterAttack, attval, defval, s9)
            Note("Result", s9, a)
            ApplyResult(a, d, result, attval)
            IList(a).AttackCount += 1
            If isCounterAttack Then IList(a).TotalCounterAttackCount += 1
        Next
    End Sub

    Private Sub ApplyResult(ByVal a As Integer, ByVal d As Integer, ByVal result As Integer, ByVal attval As Single)
        If result = 0 Then Exit Sub
        Dim name As String = "#" & d.ToString & " " & game.Data.SFTypeObj(IList(d).ISFType).Name & " of " & game.Data.UnitObj(IList(d).IUnr).Name
        If result = 1 Then
            IList(d).IKilled = CombatRound
            AddReport(2, "KILL", name & " was killed.", 10000 + d, CombatRound, Nothing)
        ElseIf result = 3 AndAlso UList(IList(d).IUlistNr).UCanRetreat.onmap Then
            If IList(d).IRetreat = 0 Then IList(d).IRetreat = CombatRound
            AddReport(2, "RETREAT", name & " falls back.", 10000 + d, CombatRound, Nothing)
        Else
            IList(d).IPinned = CombatRound
            AddReport(2, "PINNED", name & " is pinned down.", 10000 + d, CombatRound, Nothing)
        End If
        IList(d).IMor = Math.Max(0, IList(d).IMor - CustomCalls.IndividualMORMod(Me, d, 10))
        AddXp(a, 1)
        If IList(a).IAttacker = 1 Then DamPts += CInt(attval / 10)
    End Sub

    ''' <summary>A unit with half its pieces killed or falling back panics and falls back whole, unless its commander holds it.</summary>
    Private Sub CheckPanic(ByVal round As Integer)
        For u As Integer = 0 To UCounter
            If UList(u).URetreat > 0 OrElse Not UList(u).UCanRetreat.onmap Then Continue For
            Dim pieces As CombatIndividualClass() = IList.Where(Function(ind) ind.IUlistNr = u).ToArray()
            Dim lost As Integer = pieces.Count(Function(ind) ind.IKilled > 0 OrElse ind.IRetreat > 0)
            If lost = pieces.Length OrElse lost * 2 < pieces.Length Then Continue For
            Dim s9 As String = ""
            If CustomCalls.UnitCombatCall_AvoidPanic(game, UList(u).UNr, s9) = 1 Then
                AddReport(1, "Panic", s9, -1, round, Nothing)
            Else
                UList(u).URetreat = round
                For Each ind As CombatIndividualClass In pieces
                    If ind.IKilled = 0 AndAlso ind.IRetreat = 0 Then ind.IRetreat = round
                Next
                AddReport(2, "Panic", game.Data.UnitObj(UList(u).UNr).Name & " panics and falls back.", -1, round, Nothing)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Applies the outcome: lost pieces lower SF Qty, survivors keep their morale and readiness,
    ''' units without pieces are destroyed, retreating units move back, a taken hex changes hands
    ''' and the attackers move in. A preview changes nothing.
    ''' </summary>
    Public Sub EndBattle()
        If previewMode Then Exit Sub
        Dim data As DataClass = game.Data
        For Each ind As CombatIndividualClass In IList
            ' Defenders still in a fallen hex with nowhere to go give up.
            If BattleEnded = 1 AndAlso ind.IAttacker = 0 AndAlso ind.IKilled = 0 AndAlso ind.IRetreated = 0 Then
                If UList(ind.IUlistNr).UCanRetreat.onmap Then ind.IRetreated = CombatRound Else ind.ICapitulate = True
            End If
        Next
        For Each sfGroup In IList.GroupBy(Function(ind) ind.ISFNr)
            Dim sf As SFClass = data.SFObj(sfGroup.Key)
            Dim survivors As CombatIndividualClass() = sfGroup.Where(Function(ind) ind.IKilled = 0 AndAlso Not ind.ICapitulate).ToArray()
            If survivors.Length < sf.Qty Then Results.Add(data.UnitObj(sfGroup.First().IUnr).Name & " lost " & (sf.Qty - survivors.Length).ToString & " " & data.SFTypeObj(sf.Type).Name & ".")
            sf.Qty = survivors.Length
            If survivors.Length > 0 Then
                sf.Mor = CInt(survivors.Average(Function(ind) ind.IMor))
                sf.Rdn = CInt(survivors.Average(Function(ind) ind.IRdn))
            End If
        Next
        For u As Integer = 0 To UCounter
            Dim unit As UnitClass = data.UnitObj(UList(u).UNr)
            Dim hadPieces As Boolean = IList.Any(Function(ind) ind.IUlistNr = u)
            If (hadPieces AndAlso Enumerable.Range(0, unit.SFCount + 1).Sum(Function(s) data.SFObj(unit.SFList(s)).Qty) = 0) OrElse (BattleEnded = 1 AndAlso UList(u).Uattacker = 0 AndAlso Not UList(u).UCanRetreat.onmap) Then
                UList(u).UDead = 1
                Results.Add(unit.Name & " was destroyed.")
                CustomCalls.UnitLost(Me, game, UList(u).UNr)
            ElseIf UList(u).Uattacker = 0 AndAlso UList(u).UCanRetreat.onmap AndAlso (BattleEnded = 1 OrElse (hadPieces AndAlso IList.All(Function(ind) ind.IUlistNr <> u OrElse ind.IKilled > 0 OrElse ind.IRetreated > 0 OrElse ind.IRetreat > 0))) Then
                MoveUnit(UList(u).UNr, UList(u).UCanRetreat.x, UList(u).UCanRetreat.y)
                Results.Add(unit.Name & " fell back to (" & unit.X.ToString & "," & unit.Y.ToString & ").")
            End If
        Next
        If BattleEnded = 1 Then
            data.MapObj(0).HexObj(TargetX, TargetY).Regime = AttackerRegime
            Results.Add(data.RegimeObj(AttackerRegime).Name & " took " & game.HandyFunctionsObj.GetHexName(TargetX, TargetY, 0, False) & ".")
            For u As Integer = 0 To UCounter
                ' Only units with a piece that fights up close and stayed move in.
                If UList(u).Uattacker = 1 AndAlso UList(u).UDead = 0 AndAlso IList.Any(Function(ind) ind.IUlistNr = u AndAlso ind.IKilled = 0 AndAlso ind.IRetreat = 0 AndAlso data.SFTypeObj(ind.ISFType).ArtRange < 1) Then MoveUnit(UList(u).UNr, TargetX, TargetY)
            Next
        ElseIf BattleEnded = 2 Then
            Results.Add(data.RegimeObj(DefenderRegime).Name & " held " & game.HandyFunctionsObj.GetHexName(TargetX, TargetY, 0, False) & ".")
        End If
        CustomCalls.EndBattleCall(Me, game)
        ' Highest index first, as removing a unit renumbers the ones after it.
        For Each u As CombatUnitClass In UList.Where(Function(cu) cu.UDead > 0).OrderByDescending(Function(cu) cu.UNr)
            data.RemoveUnit(u.UNr, Nothing, False)
        Next
    End Sub

    Private Sub MoveUnit(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer)
        Dim unit As UnitClass = game.Data.UnitObj(unr)
        Dim from As HexClass = game.Data.MapObj(0).HexObj(unit.X, unit.Y)
        from.UnitList = from.UnitList.Take(from.UnitCounter + 1).Where(Function(n) n <> unr).ToArray()
        from.UnitCounter = from.UnitList.Length - 1
        Dim dest As HexClass = game.Data.MapObj(0).HexObj(x, y)
        dest.UnitCounter += 1
        ReDim Preserve dest.UnitList(dest.UnitCounter)
        dest.UnitList(dest.UnitCounter) = unr
        unit.X = x : unit.Y = y
    End Sub

    Public Function FindISlot(ByVal iid As Integer) As Integer
        For i As Integer = 0 To ICounter
            If IList(i).IID = iid Then Return i
        Next
        Return -1
    End Function

    Public Sub AddBiggy(ByVal text As String)
        Biggies.Add(text)
    End Sub

    ''' <summary>A detail line of the battle report. kind and picture are not shown.</summary>
    Public Sub AddReport(ByVal kind As Integer, ByVal title As String, ByVal text As String, ByVal reference As Integer, ByVal round As Integer, ByVal picture As Object)
        Reports.Add(If(round > 0, "R" & round.ToString & " ", "") & title & ": " & text)
    End Sub

    ''' <summary>Gives individual inr n experience gain chances, as far as its people may gain any.</summary>
    Public Sub AddXp(ByVal inr As Integer, ByVal n As Integer)
        IList(inr).IXp += CustomCalls.IndividualXPMod(Me, inr, n)
    End Sub
End Class

''' <summary>One piece of an SF in a battle.</summary>
Public Class CombatIndividualClass
    Public IID As Integer
    Public IUnr As Integer
    Public IUlistNr As Integer
    Public ISFNr As Integer
    Public ISFType As Integer
    ' 1 attacker side, 0 defender side.
    Public IAttacker As Integer
    Public IRdn As Integer
    Public IMor As Integer
    Public IXp As Integer
    Public IEntrench As Integer
    ' Rounds in which it was killed, began to fall back, left the battle, broke through, was pinned.
    Public IKilled As Integer
    Public IRetreat As Integer
    Public IRetreated As Integer
    Public IBreakTrough As Integer
    Public IPinned As Integer
    Public ICapitulate As Boolean
    Public IunitFeat As SimpleList
    Public IunitFeatStart As Integer
    Public IunitFeatDeadRound As Integer
    Public ILisAmmoMod As Single = 1
    Public ILisFuelMod As Single = 1
    Public AttackCount As Integer
    Public TotalCounterAttackCount As Integer
End Class

''' <summary>One unit in a battle.</summary>
Public Class CombatUnitClass
    Public UNr As Integer
    Public Uattacker As Integer
    ' The hex it falls back to; onmap False = none.
    Public UCanRetreat As Coordinate
    Public UDead As Integer
    Public URetreat As Integer
    ' % chance its commander acts.
    Public UhqPow As Integer
    ' Leader cache of the rules: Utemp1 = 1 resolved, Utemp2 army leader, Utemp3 corps leader.
    Public Utemp1 As Integer
    Public Utemp2 As Integer
    Public Utemp3 As Integer
End Class

''' <summary>The units that make an attack.</summary>
Public Class UnitList
    Public Units As New List(Of Integer)
    ''' <summary>Adds unit unr; the other arguments are not read.</summary>
    Public Sub add(ByVal unr As Integer, ByVal extra1 As Integer, ByVal extra2 As Integer, ByVal extra3 As Integer)
        Units.Add(unr)
    End Sub
End Class
