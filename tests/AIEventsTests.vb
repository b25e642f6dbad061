Imports WindowsApplication1

' The event-engine members the strategic AI steps rest on, on the shipped scenario.
Public Class AIEventsTests
    ' The airbase at Alpha City (1,2) is type 551 = level 1 of the family 551-559.
    <Fact>
    Public Sub AirbaseFamily_LevelsUpAndDown_RemovedBelowOne_AddedWithNextId()
        Dim game As GameClass = NewGame()
        Dim ev As EventRelatedClass = game.EventRelatedObj
        Dim assets As StringListClass = List(game, "SE_Data", 148)
        ' The level check, the level changes and the add helper all get the same 11, 551, 1, 2
        ' arguments.
        Assert.Equal(1, ev.CheckHardcoded_AssetFamilyLevel(11, 551, 1, 2, False))
        ev.ExecHardcoded_AssetIncreaseLevel(11, 551, 1, 2)
        Assert.Equal(2, ev.CheckHardcoded_AssetFamilyLevel(11, 551, 1, 2, False))
        ' Column 9 works as the asset's id. The integer key 2 is compared as the text "2", and
        ' raising the level rewrites column 1 of that same row.
        Assert.Equal("552", assets.GetData(9, 2, 1))
        ev.ExecHardcoded_AssetDecreaseLevel(11, 551, 2, -1, 1, 2)
        Assert.Equal(0, ev.CheckHardcoded_AssetFamilyLevel(11, 551, 1, 2, False))
        ' Dropping below level one deletes the row rather than leaving a level-0 entry.
        Assert.Equal(-1, assets.FindRow(9, 2))
        ' Read before adding, because the new row takes the highest id + 1. On an empty list
        ' GetHighestValue gives 0, so the first id would be 1.
        Dim nextId As Integer = assets.GetHighestValue(9, False) + 1
        ev.Helper_AddAsset(11, 1, 2, 551, False)
        Assert.Equal(1, ev.CheckHardcoded_AssetFamilyLevel(11, 551, 1, 2, False))
        Assert.Equal("11", assets.GetData(9, nextId, 0))
    End Sub

    <Fact>
    Public Sub ZoneNeighbours_FromThePairList_EitherOrder()
        Dim game As GameClass = NewGame()
        Dim ev As EventRelatedClass = game.EventRelatedObj
        Dim slots As SimpleList = ev.helper_GetZoneNeighbourSlots(11)
        ' Counter 0 means exactly one neighbour slot.
        Assert.Equal(0, slots.Counter)
        ' The slot's Id is a row index into list 123, whose column 0 names the neighbouring zone.
        Assert.Equal("12", List(game, "SE_Data", 123).Data(slots.Id(0), 0))
        ' The pair is asked in the reverse order here.
        Assert.True(ev.Helper_AreZonesNeighbour("SE_Data", 12, 11))
        Assert.False(ev.Helper_AreZonesNeighbour("SE_Data", 11, 13))
    End Sub

    ' The AI points locations and air units at UnitCounter right after adding an HQ.
    <Fact>
    Public Sub AddedHqs_AreTheLastUnit_OnTheirHex_WithTheirHistoricalType()
        Dim game As GameClass = NewGame()
        Dim d As DataClass = game.Data
        game.EventRelatedObj.Helper_AddShq(3, 4, 3)
        Assert.Equal(8, d.HistoricalUnitObj(d.UnitObj(d.UnitCounter).Historical).Type)
        ' The new unit must also sit in the unit list of hex (4, 3) on map 0.
        Assert.Contains(d.UnitCounter, d.MapObj(0).HexObj(4, 3).UnitList)
        game.EventRelatedObj.Helper_AddAirOHQ(3, 1, 2)
        Dim his As HistoricalClass = d.HistoricalUnitObj(d.UnitObj(d.UnitCounter).Historical)
        Assert.True(d.UnitObj(d.UnitCounter).IsHQ And his.Type = 5 And his.TempVar1 = 1 And d.UnitObj(d.UnitCounter).Regime = 3)
        ' Counting matching IDs checks that the new historical entry doesn't share its ID with any
        ' other.
        Assert.Equal(1, d.HistoricalUnitObj.Select(Function(h) h.ID).Count(Function(id) id = his.ID))
    End Sub

    ' DisbandExcessTroops halves a subformation; scrapping all of it takes it off the unit.
    <Fact>
    Public Sub ScrapCommence_TakesQtyFromTheSubformation_DropsItWhenEmpty()
        Dim game As GameClass = NewGame()
        Dim d As DataClass = game.Data
        Dim unit As UnitClass = d.UnitObj(4)
        Dim sfNr As Integer = unit.SFList(0)
        For Each qty In {1, 1}
            ' The inputs are cleared and set again for each pass, and IO_AddClear runs after each
            ' scrap.
            game.EditObj.UDSClearInput()
            game.EditObj.UDSAddInput("SFNR", sfNr)
            game.EditObj.UDSAddInput("UNR", 4)
            game.EditObj.UDSAddInput("QTY", qty)
            game.EventRelatedObj.Hardcoded_Gui_Scrap_Commence(0)
            game.EventRelatedObj.IO_AddClear()
        Next
        ' The subformation object keeps existing with Qty 0, although the unit drops it.
        Assert.Equal(0, d.SFObj(sfNr).Qty)
        ' SFCount -1 means an empty list, the same convention as SimpleList's Counter.
        Assert.Equal(-1, unit.SFCount)
        Assert.Empty(game.EditObj.UDSInputList)
    End Sub

    ' The AI re-reads its credits after buying, so the purchase must charge them.
    <Fact>
    Public Sub TradeContractMaritime_AddsTheContract_ChargesTheCredits()
        Dim game As GameClass = NewGame()
        Dim contracts As StringListClass = List(game, "SE_Navy", 555)
        ' Length is the last row index, so one appended row raises it by exactly one.
        Dim rows As Integer = contracts.Length
        ' Each pair is split at "=" into an input key and its value, which goes in as a string.
        For Each pair In "CONTRACT_PRICE1=300 CONTRACT_ROUNDS1=15 CONTRACT_LIS1=500 INSTANCE1ID=7 TRANSPORTX1=12 TRANSPORTY1=3 FROMX1=4 FROMY1=3".Split(" "c)
            game.EditObj.UDSAddInput(pair.Split("="c)(0), pair.Split("="c)(1))
        Next
        game.EventRelatedObj.ExecHardcodedDecision_TradeContractMaritime(0)
        ' After the 300 price is charged, column 2 of the row keyed 102 and "credits" must read
        ' 700.
        Assert.Equal("700", List(game, "SE_Data", 210).GetData2(0, 102, 1, "credits", 2))
        Assert.Equal(rows + 1, contracts.Length)
        ' The new row is the last one, at index Length. Column 0 holds INSTANCE1ID, column 10
        ' holds CONTRACT_LIS1, and column 5 stays empty.
        Assert.Equal({"7", "102", "2", "4", "12", "", "10", "25", "3", "3", "500"}, Enumerable.Range(0, 11).Select(Function(c) contracts.Data(contracts.Length, c)).ToArray())
    End Sub
End Class
