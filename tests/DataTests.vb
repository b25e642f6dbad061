''' <summary>
''' Checks the data layer that the AI and combat code read from. It covers StringListClass table
''' look-ups and writes, the shipped scenario as loaded through GameClass, SimpleList weighted lists
''' and draws, hex geometry at the map edges, and index upkeep when units and action cards are
''' removed. The two list classes are built standalone, while the other tests use a fresh game from
''' NewGame. Length, Width and Counter are last indexes, not counts: two rows give Length 1, and
''' three SimpleList entries give Counter 2.
''' </summary>
Public Class DataTests
    <Fact>
    Public Sub StringList_LookUpsAndWrites()
        Dim sl As New StringListClass("SE_Data", 210, 1)
        sl.AddRowWithData("102", "victoryScore", "10")
        sl.AddRowWithData("103", "victoryScore", "30")
        ' Found by text keys, case ignored; a miss converts to 0 and compares equal to "".
        Assert.Equal("30", sl.GetData2(0, 103, 1, "VICTORYSCORE", 2))
        ' A miss returns an empty string, which converts to 0 in an Integer.
        Dim missing As Integer = sl.GetData2(0, 104, 1, "victoryScore", 2)
        Assert.Equal(0, missing)
        Assert.True(sl.GetData(0, 999, 1) = "")
        Assert.Equal(-1, sl.FindRow2(0, 102, 1, "bp"))
        ' Without the flag a missing row stays missing; with it the row is added, keys filled in.
        sl.SetData2(0, 104, 1, "bp", 2, 5, False)
        Assert.Equal(1, sl.Length)
        ' With True a row is appended at index 2, with both keys filled in. Width grows to 4 so
        ' that column 4 exists, and the skipped column 3 stays empty.
        sl.SetData2(0, 104, 1, "bp", 4, 5, True)
        Assert.Equal(2, sl.FindRow2(0, 104, 1, "bp"))
        Assert.Equal(4, sl.Width)
        Assert.Equal("5", sl.Data(2, 4))
        Assert.Equal("", sl.Data(2, 3))
        sl.SetData(0, 102, 2, 11, False)
        Assert.Equal("11", sl.GetData(0, 102, 2))
        ' Only rows 0 and 1 hold victoryScore, and both have an empty column 4, so the count is 2.
        Assert.Equal(2, sl.GetData2Count(1, "victoryscore", 4, ""))
        Assert.Equal(104, sl.GetHighestValue(0, False))
        ' Removing row 0 moves every later row up by one.
        sl.RemoveRow(0)
        Assert.Equal("103", sl.Data(0, 0))
        Assert.Equal(1, sl.Length)
        ' The new column goes in at index 0, shifting the others right, so victoryScore moves from
        ' column 1 to 2.
        sl.AddCol(0, "new")
        Assert.Equal("victoryScore", sl.Data(0, 2))
        Assert.Equal(5, sl.Width)
    End Sub

    <Fact>
    Public Sub Scenario_LoadsThroughGameClass()
        Dim game As GameClass = NewGame()
        Dim d As DataClass = game.Data
        Assert.Equal(3, d.Turn)
        Assert.Equal(10, d.Round)
        Assert.Equal(4, d.RegimeCounter)
        ' GetRegimeByID turns regime id 103 into its slot, 2.
        Assert.Equal(2, game.HandyFunctionsObj.GetRegimeByID(103))
        Assert.Equal(0, d.RegimeObj(3).RegimeRel(2))
        Assert.Equal(15, d.MapObj(0).MapWidth)
        Assert.Equal(9, d.MapObj(0).MapHeight)
        Dim capital As HexClass = d.MapObj(0).HexObj(1, 2)
        Assert.Equal(501, d.LocObj(capital.Location).ID)
        Assert.Equal("Alpha Supreme HQ", d.UnitObj(capital.UnitList(0)).Name)
        Assert.Equal(11, capital.GetHexLibVarValue(d.FindLibVar("zones", "SE_Data")))
        ' A lib var index of -1 reads as 0.
        Assert.Equal(0, capital.GetHexLibVarValue(-1))
        Assert.Equal(2, d.HistoricalUnitObj(2).GiveHisVarValue(1))
        Assert.Equal(2, game.HandyFunctionsObj.GetUnitByHistorical(2))
        Assert.Equal(0, d.UnitObj(3).SFCount)
        Assert.Equal(10, d.UnitObj(1).items.list.FindWeight(1, -1, -1, -1, -1, -1))
        ' Library id to list ID to slot.
        Dim zonesId As Integer = game.EventRelatedObj.CheckStringlistID("SE_Data", 123, 0, 0)
        Dim slot As Integer = game.HandyFunctionsObj.GetStringListByID(zonesId)
        Assert.Equal(123, d.StringListObj(slot).LibId)
        Assert.Equal("Alpha Heights", d.StringListObj(slot).GetData(0, 11, 7))
        Assert.Equal("50", d.StringListObj(game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))).GetData(0, 1, 46))
        Assert.Equal(-1, game.EventRelatedObj.CheckStringlistID("SE_Data", 99999, 0, 0))
    End Sub

    <Fact>
    Public Sub SimpleList_WeightsSortingFinding()
        Dim sl As New SimpleList()
        ' The eighth argument merges by id and the ninth also requires Data1 to match. Adding 5
        ' with Data1 2 to id 7 merges into the entry holding 10, giving 15. Adding 3 with Data1 2
        ' under the Data1 check finds no entry with Data1 2, so it becomes a new entry. Adding 1
        ' with no check always appends.
        sl.AddWeight(7, 10, 1, 0, 0, 0, 0, True, False, False)
        sl.AddWeight(7, 5, 2, 0, 0, 0, 0, True, False, False)   ' same id: weight added
        sl.AddWeight(7, 3, 2, 0, 0, 0, 0, True, True, False)    ' id and Data1 differ: new entry
        sl.AddWeight(7, 1, 1, 0, 0, 0, 0, False, False, False)  ' no check: new entry
        Assert.Equal(2, sl.Counter)
        Assert.Equal(15, sl.Weight(0))
        Assert.Equal(1, sl.FindNr(7, 2, -1, -1, -1, -1))
        Assert.Equal(-1, sl.FindNr(8, -1, -1, -1, -1, -1))
        ' FindWeight returns 0 for a miss, where FindNr returns -1.
        Assert.Equal(0, sl.FindWeight(8, -1, -1, -1, -1, -1))
        sl.Add(9, 0, 0, 0, 0, 0, 4)
        sl.RemoveWeight(7, 15, 0, 0, 0, 0, 0, True, False)
        sl.removeWeight0orLower()
        Assert.Equal({7, 7}, sl.Id.Take(sl.Counter + 1).ToArray())
        ' Removing 15 leaves the first id 7 at weight 0. That entry and id 9 are dropped, leaving
        ' weights 3 and 1, so 4 + 15 = 19.
        Assert.Equal(19, sl.totalWeight() + 15)
        sl.Add(5, 3, 0, 0, 0, 0, 1)
        sl.ReverseSort()
        ' Sorting is by weight, descending. The first id 7 (weight 3) stays ahead of id 5 (weight
        ' 3).
        Assert.Equal({3, 3, 1}, sl.Weight.Take(3).ToArray())
        Assert.Equal({7, 5, 7}, sl.Id.Take(3).ToArray())
        sl.SortOnData5()
        Assert.Equal(5, sl.Id(sl.Counter))
        ' Weighted draws: repeatable per seed, never an entry of weight 0, -1 when nothing to draw.
        Dim draw As New SimpleList()
        draw.Add(1, 0) : draw.Add(2, 5) : draw.Add(3, 0)
        ' Only slot 1 (id 2) has weight, so every draw lands there.
        Assert.Equal(1, draw.GetRandomSlotbasedOnWeightWithSeed(42))
        Assert.Equal(2, draw.GetRandomIdbasedOnWeight())
        Assert.Equal(-1, New SimpleList().GetRandomSlotbasedOnWeightWithSeed(42))
        Dim big As New SimpleList()
        For i = 1 To 20
            big.Add(i, i)
        Next
        ' A clone drawn with the same seed picks the same slot.
        Assert.Equal(big.GetRandomSlotbasedOnWeightWithSeed(1234), big.Clone().GetRandomSlotbasedOnWeightWithSeed(1234))
    End Sub

    <Fact>
    Public Sub HexGeometry_AtMapEdge()
        Dim game As GameClass = NewGame()
        Dim h As HandyFunctionsclass = game.HandyFunctionsObj
        ' From the corner, directions 1 and 6 lead off the map.
        Assert.False(h.HexNeighbour(0, 0, 0, 1).onmap)
        Assert.False(h.HexNeighbour(0, 0, 0, 6).onmap)
        Assert.False(h.HexNeighbour(15, 9, 0, 4).onmap)
        Assert.False(h.HexNeighbour(15, 5, 0, 2).onmap)
        Dim se As Coordinate = h.HexNeighbour(0, 0, 0, 3)   ' even column: south-east is the same row
        Assert.True(se.onmap)
        Assert.Equal({1, 0}, {se.x, se.y})
        Dim sw As Coordinate = h.HexNeighbour(15, 8, 0, 5)  ' odd column: south-west is one row lower
        Assert.Equal({14, 9}, {sw.x, sw.y})
        ' Direction 0 gives the same hex as direction 6.
        Assert.Equal(h.HexNeighbour(3, 3, 0, 6), h.HexNeighbour(3, 3, 0, 0))
        Assert.Equal(2, h.HexFacing(3, 1, 0, 4, 1, 0))
        Assert.Equal(5, h.HexFacing(4, 1, 0, 3, 1, 0))
        Assert.Equal(1, h.Distance(3, 1, 0, 4, 1, 0, 99))
        Assert.Equal(17, h.Distance(0, 0, 0, 15, 9, 0, 99))
        ' The last argument caps the distance: the corner-to-corner distance of 17 comes back as
        ' 5.
        Assert.Equal(5, h.Distance(0, 0, 0, 15, 9, 0, 5))
        Assert.True(h.IsHexSea(0, 0, 0))
        Assert.True(h.IsHexNextToSea(1, 1, 0))
        Assert.False(h.IsHexNextToSea(2, 2, 0))
        Assert.True(h.HasHexRoad(2, 2, 0))
        Assert.False(h.HasHexRoad(12, 2, 0))
    End Sub

    <Fact>
    Public Sub RemoveUnitAndActionCard_KeepIndexesRight()
        Dim game As GameClass = NewGame()
        Dim d As DataClass = game.Data
        ' Unit 1 is the SHQ that units 2, 4, 5, 6, 17 and both Alpha locations point to.
        Dim lastUnit As Integer = d.UnitCounter
        ' Removing unit 1 moves every later unit down one index. HQ references and hex unit lists
        ' are renumbered to match, and references to the removed unit become -1.
        d.RemoveUnit(1, Nothing, False)
        Assert.Equal(lastUnit - 1, d.UnitCounter)
        Assert.Equal(-1, d.MapObj(0).HexObj(1, 2).UnitCounter)
        Assert.Equal(-1, d.UnitObj(1).HQ)
        ' The unit now at index 1 is the old 1st Army, whose HQ pointer was cleared; old unit 3,
        ' which pointed to it as 2, now points to 1.
        Assert.Equal(1, d.UnitObj(2).HQ)               ' was 2, the 1st Army
        Assert.Equal(-1, d.LocObj(1).HQ)
        Assert.Equal(6, d.MapObj(0).HexObj(4, 1).UnitList(0))
        d.AddActionCard() : d.AddActionCard()
        d.RegimeObj(2).AddActionCard(0) : d.RegimeObj(2).AddActionCard(1)
        ' The global card list shrinks to one card, and regime 2's remaining card is renumbered
        ' from 1 to 0.
        d.RemoveActionCard(0, False)
        Assert.Equal(0, d.ActionCardCounter)
        Assert.Equal(0, d.RegimeObj(2).ActionCardCounter)
        Assert.Equal(0, d.RegimeObj(2).ActionCard(0))
    End Sub
End Class
