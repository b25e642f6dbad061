Imports WindowsApplication1

' The strategic AI on the shipped scenario: slot 3 is the major AI regime (ai_Arch 1), slot 4 the
' minor one (ai_Arch 2), slot 2 the human player.
Public Class AITests
    Private Const MajorSlot As Integer = 3
    Private Const MinorSlot As Integer = 4

    ' Runs the AI of one regime the way EndTurn does; returns Run's result.
    Private Shared Function RunFor(game As GameClass, slot As Integer) As Integer
        game.Data.Turn = slot
        game.DC2AIObj.se1ai = game.DC2AIObj.NewStrategicAI()
        Return game.DC2AIObj.se1ai.Run()
    End Function

    ' A regime key of the regime in this slot (SE_Data 210, the AI's regime key list).
    Private Shared Function Key(game As GameClass, slot As Integer, name As String) As String
        Return List(game, "SE_Data", 210).GetData2(0, game.Data.RegimeObj(slot).id, 1, name, 2)
    End Function

    Private Shared Sub SetCell(game As GameClass, libId As Integer, keyCol As Integer, keyValue As String, col As Integer, value As String)
        Dim cells As StringListClass = List(game, "SE_Data", libId)
        cells.Data(cells.FindRow(keyCol, keyValue), col) = value
    End Sub

    <Fact>
    Public Sub EndTurn_RunsEachAIRegime_WritesKeysAndLog_AdvancesRound()
        Dim game As GameClass = NewGame()
        Dim round As Integer = game.Data.Round
        Dim start As DateTime = DateTime.Now.AddSeconds(-1)
        Dim text As String = game.DC2AIObj.EndTurn()
        Assert.Contains(game.Data.RegimeObj(MajorSlot).Name, text)
        Assert.Contains(game.Data.RegimeObj(MinorSlot).Name, text)
        For Each name In {"pathEco_American", "pathWar_Offensive", "pathTech_Military", "incomeTax", "salesTax"}
            Assert.False(String.IsNullOrEmpty(Key(game, MajorSlot, name)), name)
        Next
        Dim logFolder As String = game.AppPath & "logs"
        Assert.Contains(logFolder, text)
        ' Alpha moves on turn 3, which switches the step logs on.
        For Each stepLog In {"8001_DoOceansAnalysis_Troops", "9901_AI_FireICBMs"}
            Assert.True(IO.File.GetLastWriteTime(IO.Path.Combine(logFolder, stepLog & ".txt")) >= start, stepLog)
        Next
        Assert.Equal(round + 1, game.Data.Round)
        Assert.False(game.Data.RegimeObj(game.Data.Turn).AI)
    End Sub

    ' One End Turn leaves each planning step's result for Alpha.
    <Fact>
    Public Sub EndTurn_StepsLeaveTheirResults()
        Dim game As GameClass = NewGame()
        Dim units As Integer = game.Data.UnitCounter
        game.DC2AIObj.EndTurn()
        Dim chars As StringListClass = List(game, "SE_Data", 196)
        ' GetSHQgroups...: a reinforcement request from the SHQ's hex (1,2).
        Assert.Equal("1", List(game, "SE_Present", 165).GetData(0, "X", 1))
        ' LeaderStuff: governors (role 10) rolled for Alpha's two zones.
        Assert.Equal(2, Enumerable.Range(0, chars.Length + 1).Count(Function(r) chars.Data(r, 6) = "10"))
        ' InitializeAir: an air HQ added under the SHQ.
        Assert.True(game.Data.UnitCounter > units)
        Assert.Contains("Air HQ", game.Data.UnitObj(game.Data.UnitCounter).Name)
        ' PlayCards: 6 PP gained (fourth root of the 870 pop + workers, plus 1), one 60 PP card played.
        Assert.Equal(100 + 6 - 60, game.Data.RegimeObj(MajorSlot).ResPts)
        ' DoOceansAnalysis: a private port (asset type 591) built on Alpha's coast (each of its ~10
        ' candidate hexes passes a 2 in 3 draw), and a sea contract bought from Alpha Port (4,3).
        Assert.True(List(game, "SE_Data", 148).FindRow(1, "591") > -1)
        Assert.Equal("4", List(game, "SE_Navy", 555).GetData(1, "102", 3))
        ' BuyTechModelsOobs: a model project for model type 5.
        Assert.True(List(game, "SE_Data", 228).FindRow2(1, "5", 2, "102") > -1)
        ' FireICBMs: the rocket group's strike was fought as a battle.
        Assert.NotNull(game.TempCombat)
    End Sub

    ' DoOceansAnalysis lands troops overseas only from a home island whose SHQ stored economic level
    ' 4 (his var 1025001): then the troops get Beta's coast as target and Alpha buys a sea contract.
    <Theory>
    <InlineData(4, True)>
    <InlineData(3, False)>
    Public Sub SeaContract_OnlyFromAHomeIslandOfLevel4(level As Integer, bought As Boolean)
        Dim game As GameClass = NewGame()
        game.Data.HistoricalUnitObj(1).SetHisVarValue(1025001, level) ' Alpha Supreme HQ
        RunFor(game, MajorSlot)
        Assert.Equal(bought, List(game, "SE_Navy", 555).FindRow2(1, "102", 2, "2") > -1)
    End Sub

    ' FireICBMs: the rocket group strikes only while it carries the radioactives (item 4) it needs.
    <Theory>
    <InlineData(1, True)>
    <InlineData(0, False)>
    Public Sub Missile_FiresOnlyWithItsRadioactives(radioactives As Integer, fired As Boolean)
        Dim game As GameClass = NewGame()
        Dim items As SimpleList = game.Data.UnitObj(5).items.list ' Alpha Rocket Group
        items.Weight(items.FindNr(4, -1, -1, -1, -1, -1)) = radioactives
        RunFor(game, MajorSlot)
        Assert.Equal(fired, game.TempCombat IsNot Nothing AndAlso game.TempCombat.TargetX = 12)
    End Sub

    ' Difficulty (game key 42) sets every AI regime's help, RuleVar 995 and the major's taxes.
    <Theory>
    <InlineData(0, 0, 0, 20)>
    <InlineData(10, 0, 2, 30)>
    <InlineData(20, 10, 2, 40)>
    <InlineData(30, 20, 1, 40)>
    <InlineData(40, 20, 1, 50)>
    Public Sub Difficulty_SetsAIHelpAndTaxes(level As Integer, help As Integer, rule995 As Integer, tax As Integer)
        Dim game As GameClass = NewGame()
        SetCell(game, 156, 0, "42", 2, level.ToString())
        Assert.Equal(0, RunFor(game, MajorSlot))
        Assert.Equal(help, game.Data.RegimeObj(MinorSlot).AIHelpMove)
        Assert.Equal(help, game.Data.RegimeObj(MajorSlot).AIHelpCombat)
        Assert.Equal(0, game.Data.RegimeObj(2).AIHelpMove)
        Assert.Equal(rule995, game.Data.RuleVar(995))
        Assert.Equal(tax.ToString(), Key(game, MajorSlot, "incomeTax"))
        Assert.Equal(tax.ToString(), Key(game, MajorSlot, "salesTax"))
    End Sub

    ' After the planning steps RuleVar 943 follows the offensive path: SetPaths moves last turn's
    ' path (set here) to 13, 47 or 97, which give 0.75 (over 10), 0.9 (over 30) and 1.2 (over 80).
    <Theory>
    <InlineData(0, 0.75F)>
    <InlineData(40, 0.9F)>
    <InlineData(100, 1.2F)>
    Public Sub OffensivePath_SetsRuleVar943(lastOffensive As Integer, expected As Single)
        Dim game As GameClass = NewGame()
        Dim keys As StringListClass = List(game, "SE_Data", 210)
        For Each eco In {"pathEco_American", "pathEco_German", "pathEco_Soviet"} ' not all 0, or SetPaths starts over
            keys.SetData2(0, "102", 1, eco, 2, "33", True)
        Next
        keys.SetData2(0, "102", 1, "pathWar_Offensive", 2, lastOffensive.ToString(), True)
        RunFor(game, MajorSlot)
        Assert.Equal(expected, game.Data.RuleVar(943))
    End Sub

    ' The arch (column 1 of the regime list) picks the branch: 2 minor (city priorities, minor rule
    ' vars), 4 ends with 1, and a major without victory score stops before planning.
    <Fact>
    Public Sub ArchBranches()
        Dim game As GameClass = NewGame()
        Dim town As HexClass = game.Data.MapObj(0).HexObj(7, 6) ' Minoria's Minor Town, city level 1
        Dim vp As Integer = town.VP
        Assert.Equal(0, RunFor(game, MinorSlot))
        Assert.Equal(1.33F, game.Data.RuleVar(943))
        Assert.Equal((10 + 3 * 1) * 2, game.Data.RegimeObj(MinorSlot).AIVP(0).Value(7, 6))
        Assert.Equal(vp + 6, town.VP) ' a quarter of 26, CInt(6.5) = 6

        SetCell(game, 143, 0, "104", 1, "4")
        Assert.Equal(1, RunFor(game, MinorSlot))

        SetCell(game, 210, 1, "victoryScore", 2, "0") ' Alpha's is the first victoryScore row
        Assert.Equal(1, RunFor(game, MajorSlot))
        Assert.Null(Key(game, MajorSlot, "incomeTax"))
    End Sub

    ' DoOceansAnalysis, navy aux: Alpha bids aux credits on the open navy action (a ship notice above
    ' its base price 100) and spends influence on a policy in a trade house where it holds stock.
    <Fact>
    Public Sub NavyAux_BidsOnShipsAndBuysAPolicy()
        Dim game As GameClass = NewGame()
        RunFor(game, MajorSlot)
        Dim notices As StringListClass = List(game, "SE_Navy", 557)
        Assert.True(Val(notices.Data(notices.FindRow2(0, "31", 2, "102"), 3)) > 100)
        Dim reputation As StringListClass = List(game, "SE_Trade", 549)
        Assert.Contains({1, 2, 3}, Function(h) Val(reputation.GetData3(0, h, 1, 102, 2, "influencePoints", 3)) < 200)
    End Sub

    ' GetSHQgroupsAndStages...: the SHQ list and stages are set for the regime on turn, but only an
    ' AI regime goes on to reorganise its SHQs (here: no reinforcement request from the SHQ's hex).
    <Theory>
    <InlineData(True, "1")>
    <InlineData(False, Nothing)>
    Public Sub SHQGroups_OnlyAnAIRegimeReorganises(isAI As Boolean, requestX As String)
        Dim game As GameClass = NewGame()
        game.Data.RegimeObj(MajorSlot).AI = isAI
        RunFor(game, MajorSlot)
        Dim shqs As SimpleList = game.DC2AIObj.se1ai.ShqList
        Assert.Equal({1001, 2}, {shqs.Id(0), shqs.Data1(0)}) ' Alpha Supreme HQ, stage 2
        Assert.Equal(requestX, List(game, "SE_Present", 165).GetData(0, "X", 1))
    End Sub

    ' DisbandExcessTroops halves the SHQ's subformations of a type with SFTypeVar(81) > 0 (HQ Staff)
    ' while their people have tv1 below 10.
    <Theory>
    <InlineData(2, 1)>
    <InlineData(10, 2)>
    Public Sub DisbandExcessTroops_HalvesSHQTroopsOfPeopleBelowTv1Of10(tv1 As Integer, staff As Integer)
        Dim game As GameClass = NewGame()
        game.Data.PeopleObj(0).tv1 = tv1
        RunFor(game, MajorSlot)
        Assert.Equal(staff, game.Data.SFObj(3).Qty) ' the SHQ's 2 HQ Staff
    End Sub

    ' SetModelQualities: while a model of its reinforcement type has a production cost (column 11),
    ' a cost-free model goes one quality level (column 9) up. Model 1 (version 1: level 2, plus 1 as
    ' the top model) gets 4 while model 2 costs 50, and 3 when model 2 costs nothing.
    <Theory>
    <InlineData("50", "4")>
    <InlineData("0", "3")>
    Public Sub SetModelQualities_CostFreeModelsGoUpWhileTheirTypeHasACostedOne(cost As String, level As String)
        Dim game As GameClass = NewGame()
        SetCell(game, 228, 0, "2", 11, cost)
        RunFor(game, MajorSlot)
        Assert.Equal(level, List(game, "SE_Data", 228).GetData(0, "1", 9))
    End Sub

    ' InitializeAir plans aircraft only when Aviation (tech 350) is known (progress 100); with an
    ' air economy but no Aviation it plans flak only.
    <Theory>
    <InlineData("100", True)>
    <InlineData("99", False)>
    Public Sub InitializeAir_AircraftOnlyWithAviation(progress As String, aircraft As Boolean)
        Dim game As GameClass = NewGame()
        SetCell(game, 187, 0, "350", 2, progress)
        RunFor(game, MajorSlot)
        Dim ai As Shadow_Strategic_AI = game.DC2AIObj.se1ai
        Assert.Equal(aircraft, ai.Air_Aircraft_AsPercentage_Of_Land > 0)
        Assert.Equal(Not aircraft, ai.Air_JustFlak)
    End Sub

    ' SetOOBratingList rates only the OOBs whose regime row is completed (column 4 >= 1).
    <Theory>
    <InlineData("1", True)>
    <InlineData("0", False)>
    Public Sub SetOOBratingList_RatesOnlyCompletedOobs(completed As String, rated As Boolean)
        Dim game As GameClass = NewGame()
        SetCell(game, 909, 0, "2", 4, completed)
        RunFor(game, MajorSlot)
        Assert.Equal(rated, game.DC2AIObj.se1ai.OobRatingList.FindNr(2) > -1) ' Army HQ
    End Sub

    ' LeaderStuff gives a governor (role 10) only to own zones without one: with Bo Baker governing
    ' Alpha Heights (zone 11), only Alpha Coast (12) gets a new one.
    <Fact>
    Public Sub LeaderStuff_GovernorOnlyForZonesWithoutOne()
        Dim game As GameClass = NewGame()
        SetCell(game, 196, 0, "2", 6, "10")
        SetCell(game, 196, 0, "2", 7, "11")
        RunFor(game, MajorSlot)
        Dim chars As StringListClass = List(game, "SE_Data", 196)
        Dim governed = Enumerable.Range(0, chars.Length + 1).Where(Function(r) chars.Data(r, 6) = "10").Select(Function(r) chars.Data(r, 7))
        Assert.Equal({"11", "12"}, governed)
    End Sub

    ' A pool character fills one post only: Bo Baker, with 30 skill uses, qualifies as governor,
    ' strategic and army commander; he governs Alpha Heights (zone 11), and Alpha Coast (12) and the
    ' Supreme HQ get new characters.
    <Fact>
    Public Sub LeaderStuff_APoolCharacterFillsOnePost()
        Dim game As GameClass = NewGame()
        List(game, "SE_Data", 199).AddRowWithData("2", "33", "0", "0", "30")
        RunFor(game, MajorSlot)
        Dim chars As StringListClass = List(game, "SE_Data", 196)
        Assert.Equal("10", chars.GetData(0, "2", 6))
        Assert.Equal("11", chars.GetData(0, "2", 7))
        Dim governed = Enumerable.Range(0, chars.Length + 1).Where(Function(r) chars.Data(r, 6) = "10").Select(Function(r) chars.Data(r, 7))
        Assert.Equal({"11", "12"}, governed)
        Assert.Equal(1, Enumerable.Range(0, chars.Length + 1).Count(Function(r) chars.Data(r, 6) = "4"))
    End Sub

    ' A unit of the AI regime that has no historical unit (Historical -1) and an airbase asset
    ' without a hex (-1, -1) are passed over by the steps that read them; the turn still runs through.
    <Fact>
    Public Sub Run_AUnitWithoutAHistoricalUnitOrAnAssetWithoutAHexIsPassedOver()
        Dim game As GameClass = NewGame()
        game.Data.UnitObj(4).Historical = -1 ' Alpha 2nd Rifles
        SetCell(game, 148, 1, "551", 3, "-1")
        SetCell(game, 148, 1, "551", 4, "-1")
        RunFor(game, MajorSlot)
        Assert.Equal(100 + 6 - 60, game.Data.RegimeObj(MajorSlot).ResPts)
    End Sub

    ' DoOceansAnalysis rates each island by its share of all island people; with no people on any
    ' island every share is 0 and the turn still runs through to its last step.
    <Fact>
    Public Sub OceansAnalysis_IslandsWithoutPeopleAreRated()
        Dim game As GameClass = NewGame()
        Dim zoneKeys As StringListClass = List(game, "SE_Data", 902)
        For r As Integer = 0 To zoneKeys.Length
            If {"pop", "worker", "freefolk"}.Contains(zoneKeys.Data(r, 1).ToLower()) Then zoneKeys.Data(r, 2) = "0"
        Next
        RunFor(game, MajorSlot)
        Assert.NotNull(game.TempCombat)
    End Sub

    ' DoOceansAnalysis hangs every island into one tree rooted at the AI's own island. Alpha's
    ' island reaches Beta's (the root) at its lowest cost on the first Beta hex found.
    <Fact>
    Public Sub OceansAnalysis_EveryIslandJoinsTheTree()
        Dim game As GameClass = NewGame()
        game.Data.RegimeObj(2).AI = True ' Beta
        RunFor(game, 2)
        Assert.Equal(4, game.DC2AIObj.se1ai.iAttach.Counter)
    End Sub

    ' PlayCards works (PP gain, card plays) only when (CInt(GameID / 1000 * Turn) + Round) Mod 3 = 0:
    ' round 10 gives 12, round 14 gives 16 (where BuyTechModelsOobs' Mod 4 gate is open).
    <Theory>
    <InlineData(10, 100 + 6 - 60)>
    <InlineData(14, 100)>
    Public Sub PlayCards_OnlyWhenTheMod3GateOpens(round As Integer, resPts As Integer)
        Dim game As GameClass = NewGame()
        game.Data.Round = round
        RunFor(game, MajorSlot)
        Assert.Equal(resPts, game.Data.RegimeObj(MajorSlot).ResPts)
    End Sub

    ' BuyTechModelsOobs buys only when (CInt(GameID / 1000 * Turn) + Round) Mod 4 = 0: round 10 gives
    ' 12 (a model project, the points spent), round 13 gives 15 (nothing bought, the points saved).
    <Theory>
    <InlineData(10, True)>
    <InlineData(13, False)>
    Public Sub BuyTechModelsOobs_OnlyWhenTheMod4GateOpens(round As Integer, bought As Boolean)
        Dim game As GameClass = NewGame()
        game.Data.Round = round
        RunFor(game, MajorSlot)
        Assert.Equal(bought, List(game, "SE_Data", 228).FindRow2(1, "5", 2, "102") > -1)
        Assert.Equal(bought, Key(game, MajorSlot, "aiPoints") = "0")
    End Sub

    ' SetHQs fills an HQ with regular units up to its capacity (column 28 of its OOB): the 1st Army
    ' (unit 2) commands two, so with room for 3 it takes the Reserve Corps from the SHQ (unit 1).
    <Theory>
    <InlineData("3", 2)>
    <InlineData("2", 1)>
    Public Sub SetHQs_FillsAnHQUpToItsCapacity(capacity As String, reserveHQ As Integer)
        Dim game As GameClass = NewGame()
        SetCell(game, 236, 0, "2", 28, capacity)
        RunFor(game, MajorSlot)
        Assert.Equal(reserveHQ, game.Data.UnitObj(17).HQ) ' Alpha Reserve Corps
    End Sub
End Class
