''' <summary>
''' Exercises the battle engine on the Border Town (4,1) fight. NewGame replaces DrawMod.RandyNumber
''' with a seeded Random so that each seed replays the same draws. NewBattle builds a CombatClass
''' for two Alpha units and runs only Init. Tests can then call the CustomCalls rules (morale,
''' experience, entrenchment, AI help, last round, modifier names) directly on its individuals, or
''' run DoBattle themselves. AttackHex is the full path: it fights, applies losses to the
''' subformations, returns the report and leaves the battle in game.TempCombat. Preview battles are
''' checked to leave the units and the hex as they were.
''' </summary>
Public Class CombatTests
    Private Shared Function NewGame(Optional ByVal seed As Integer = 1) As GameClass
        Dim game As GameClass = TestGame.NewGame()
        ' The default seed is 1. Each call replaces the shared generator, so a test that makes
        ' several games restarts the sequence every time.
        DrawMod.RandyNumber = New Random(seed)
        Return game
    End Function

    ''' <summary>A battle of the shipped scenario's Alpha units (1st Rifles, Assault Group) on Border Town (4,1), set up but not fought.</summary>
    Private Shared Function NewBattle(ByVal game As GameClass, ByVal preview As Boolean) As CombatClass
        Dim attackers As New UnitList
        attackers.add(3, -1, -1, -1)
        attackers.add(11, -1, -1, -1)
        Dim target As Coordinate
        target.x = 4 : target.y = 1
        Dim battle As New CombatClass(game, preview)
        battle.Init(target, 1, attackers, 0, True, False, False)
        Return battle
    End Function

    <Fact>
    Public Sub AttackHexAppliesLossesAndASecondAttackUsesTheChangedUnits()
        ' The first seed whose attack costs pieces but leaves the hex to Beta, so it can be attacked again.
        Dim game As GameClass, report As String, first As CombatClass, seed As Integer, names As String()
        ' Seeds 1, 2, 3 and so on are tried, each on a fresh game, until an attack both kills a
        ' piece and leaves the hex with regime 2.
        Do
            seed += 1
            game = NewGame(seed)
            names = game.Data.UnitObj.Select(Function(u) u.Name).ToArray() ' destroyed units are removed, the later ones move down
            report = CombatClass.AttackHex(game, 4, 1)
            first = game.TempCombat
        Loop Until game.Data.MapObj(0).HexObj(4, 1).Regime = 2 AndAlso first.IList.Any(Function(i) i.IKilled > 0)
        Assert.StartsWith("Alpha attacks Border Town (4,1).", report)
        ' ICounter is the last index, so adding 1 gives the number of individuals: 14.
        Assert.Equal(14, first.ICounter + 1) ' 1 + 3 rifles, 2 x 2 levies against 1 + 4 militia and the post
        For Each sf In first.IList.GroupBy(Function(i) i.ISFNr)
            ' A piece survives only if it was neither killed nor capitulated. That count must
            ' match the Qty left in its subformation.
            Dim survivors As Integer = sf.Count(Function(i) i.IKilled = 0 AndAlso Not i.ICapitulate)
            Assert.Equal(survivors, game.Data.SFObj(sf.Key).Qty)
            ' IUnr indexes the unit list from before the fight, so the name comes from the
            ' snapshot.
            If survivors < sf.Count() Then Assert.Contains(names(sf.First().IUnr) & " lost " & (sf.Count() - survivors).ToString & " ", report)
        Next

        CombatClass.AttackHex(game, 4, 1)
        Assert.NotSame(first, game.TempCombat)
        ' The second battle starts with as many individuals as the first left unkilled.
        Assert.Equal(first.IList.Count(Function(i) i.IKilled = 0), game.TempCombat.ICounter + 1)
    End Sub

    <Fact>
    Public Sub PeopleOfTheNoCombatClassGetNoMoraleChangeOrExperience()
        Dim game As GameClass = NewGame()
        Dim battle As CombatClass = NewBattle(game, False)
        ' Normally the morale change of -10 passes through unchanged.
        Assert.Equal(-10, battle.CustomCalls.IndividualMORMod(battle, 0, -10))
        battle.AddXp(0, 2)
        Assert.Equal(2, battle.IList(0).IXp)
        ' Game key 37 holds 99: people of that class take no part in the fighting.
        game.Data.PeopleObj(game.Data.SFObj(battle.IList(0).ISFNr).People).tv0 = 99
        Assert.Equal(0, battle.CustomCalls.IndividualMORMod(battle, 0, -10))
        ' The experience modifier is also cut to 0, so the AddXp call below leaves IXp at 2.
        Assert.Equal(0, battle.CustomCalls.IndividualXPMod(battle, -1, 5, battle.IList(0).ISFNr))
        battle.AddXp(0, 2)
        Assert.Equal(2, battle.IList(0).IXp)
    End Sub

    <Fact>
    Public Sub BunkerPointsRaiseOnlyTheDefendersEntrenchment()
        Dim game As GameClass = NewGame()
        Dim battle As CombatClass = NewBattle(game, False)
        Dim defender As Integer = Array.FindIndex(battle.IList, Function(i) i.IAttacker = 0)
        ' 10 bunker points + the fort's 2 x (5 + 1) = 22 against 5 defenders x 2 power x 10 = 100: x 1.055.
        Assert.Equal(42, battle.CustomCalls.EntrenchModifier(battle, defender, 4, 1, 40))
        ' Individual 0 is an attacker, so its value stays at 40.
        Assert.Equal(40, battle.CustomCalls.EntrenchModifier(battle, 0, 4, 1, 40))
        game.Data.Designer = "111"
        Assert.Equal(40, battle.CustomCalls.EntrenchModifier(battle, defender, 4, 1, 40))
    End Sub

    <Fact>
    Public Sub AIHelpGrowsWithDifficultyWhenBothSidesAreAI()
        Dim game As GameClass = NewGame()
        Dim battle As CombatClass = NewBattle(game, False)
        Dim defender As Integer = Array.FindIndex(battle.IList, Function(i) i.IAttacker = 0)
        Dim keys As StringListClass = game.Data.StringListObj(battle.CustomCalls.slotGameKeys)
        ' While Beta is human the value of 5 passes through unchanged.
        Assert.Equal(5, battle.CustomCalls.AIHelpCombatChanger(battle, 0, defender, 5))
        game.Data.RegimeObj(2).AI = True
        For Each level In {10, 20, 30}
            keys.SetData(0, "42", 2, level, False)
            ' The rules object is built anew so that it picks up the changed difficulty key.
            battle.CustomCalls = New CustomCombatCalls
            ' For example, level 20 gives 5 + 20 × 3 = 65.
            Assert.Equal(5 + level * 3, battle.CustomCalls.AIHelpCombatChanger(battle, 0, defender, 5))
        Next
    End Sub

    <Fact>
    Public Sub AnAirReconBattleLastsThreeRoundsOthersTen()
        Dim game As GameClass = NewGame()
        ' Nobody can hit: no attack, no kill chance, no unit feats.
        For Each sfType In game.Data.SFTypeObj
            Array.Clear(sfType.AttackPower, 0, sfType.AttackPower.Length)
            sfType.KillPercent = 0
        Next
        game.Data.HistoricalUnitObj(3).SetHisVarValue(101, 0)
        game.Data.HistoricalUnitObj(11).SetHisVarValue(101, 0)
        Dim battle As CombatClass = NewBattle(game, True)
        ' -1 leaves the last round unchanged, and a battle where nobody can hit runs all 10
        ' rounds.
        Assert.Equal(-1, battle.CustomCalls.AlterCombatLastRound(battle))
        battle.DoBattle()
        Assert.Equal(10, battle.CombatRound)
        battle = NewBattle(game, True)
        ' With combat type 13 the rule caps the battle at 3 rounds.
        battle.CombatType = 13
        Assert.Equal(3, battle.CustomCalls.AlterCombatLastRound(battle))
        battle.DoBattle()
        Assert.Equal(3, battle.CombatRound)
    End Sub

    <Fact>
    Public Sub AirAddsSevenModifiers()
        Dim game As GameClass = NewGame()
        Dim rules As New CustomCombatCalls
        ' With air types in the scenario there are 23 modifiers; number 24 is out of range and
        ' gives Nothing.
        Assert.Equal(23, rules.NumberOfMods())
        Assert.Equal("Skill Anti-Air Tactics", rules.GetModName(23))
        For Each sfType In game.Data.SFTypeObj
            ' Theater 0 on every type takes away the seven air modifiers: 23 − 7 = 16, and Mines
            ' Bonus becomes the last one.
            sfType.Theater = 0
        Next
        rules = New CustomCombatCalls
        Assert.Equal(16, rules.NumberOfMods())
        Assert.Equal("Mines Bonus", rules.GetModName(16))
        Assert.Null(rules.GetModName(24))
    End Sub

    <Fact>
    Public Sub APreviewFightsButLeavesTheUnitsAndTheHexAlone()
        Dim game As GameClass = NewGame(3)
        ' The snapshot covers Qty, Mor and Rdn of every subformation, every unit's position, the
        ' unit count, and the hex's owner and rad value.
        Dim state = Function() String.Join(";", game.Data.SFObj.Select(Function(sf) sf.Qty & "," & sf.Mor & "," & sf.Rdn)) & "|" &
            String.Join(";", game.Data.UnitObj.Select(Function(u) u.X & "," & u.Y)) & "|" & game.Data.UnitCounter & "|" &
            game.Data.MapObj(0).HexObj(4, 1).Regime & "," & game.Data.MapObj(0).HexObj(4, 1).GetHexLibVarValue(game.Data.FindLibVar("rad", "SE_Data"))
        Dim before As String = state()
        Dim battle As CombatClass = NewBattle(game, True)
        battle.DoBattle()
        battle.EndBattle()
        ' Pieces die inside the preview battle, yet the snapshot taken before it must still match.
        Assert.Contains(battle.IList, Function(i) i.IKilled > 0)
        Assert.Equal(before, state())
    End Sub

    ' A unit that has no historical unit (Historical -1) still fights: its feat and leader rules
    ' skip the historical look-ups instead of failing.
    <Fact>
    Public Sub UnitsWithoutAHistoricalUnitFight()
        ' Each unit loses its historical link in turn, each time on a fresh game, so a failure
        ' points to one unit.
        For Each unitNr As Integer In {3, 7, 11}
            Dim game As GameClass = NewGame()
            game.Data.UnitObj(unitNr).Historical = -1
            Dim report As String = CombatClass.AttackHex(game, 4, 1)
            Assert.StartsWith("Alpha attacks Border Town (4,1).", report)
            ' A CombatRound above 0 shows that the fight was actually fought.
            Assert.True(game.TempCombat.CombatRound > 0)
        Next
    End Sub
End Class
