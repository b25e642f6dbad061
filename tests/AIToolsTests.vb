' The AI's tools on the shipped scenario, with map 0 reshaped into two land masses split by a sea column x = 3.
Public Class AIToolsTests
    ''' <summary>
    ''' Every hex in this column becomes sea and every other hex land, which leaves exactly two land
    ''' masses: x from 0 to 2, and x from 4 to the map width.
    ''' </summary>
    Private Const SeaX As Integer = 3

    Private Shared Function NewGame() As GameClass
        Dim game As GameClass = TestGame.NewGame()
        Dim d As DataClass = game.Data
        Dim sea As Integer = -1, land As Integer = -1
        For i = 0 To d.LandscapeTypeCounter
            ' Each later match overwrites the earlier one, so the last sea landscape type and the
            ' last non-sea type found are the ones used.
            If d.LandscapeTypeObj(i).IsSea Then sea = i Else land = i
        Next
        For x = 0 To d.MapObj(0).MapWidth
            For y = 0 To d.MapObj(0).MapHeight
                d.MapObj(0).HexObj(x, y).LandscapeType = If(x = SeaX, sea, land)
            Next
        Next
        Return game
    End Function

    <Fact>
    Public Sub Matrix_DistanceFieldStopsAtSeaOnlyWhenLandOnly()
        Dim game As GameClass = NewGame()
        Dim m As New AIMatrix(game.DC2AIObj)
        ' A single seed of 1 in the corner hex. The matrix is cloned before expanding so that the
        ' same seed can be spread a second time with sea allowed.
        m.Value(0, 0) = 1
        Dim fromSeed As AIMatrix = m.Clone()
        ' With True as the second argument the spread stays on land, as the sea-column asserts
        ' show. The seed's neighbours get 2, so each hex step adds 1: (1,0) gets 2 and (2,0) gets
        ' 3.
        m.ExpandAndAddValueForAnyRegime(99, True, 9999, False)
        For dirNr = 1 To 6
            Dim n As Coordinate = game.HandyFunctionsObj.HexNeighbour(0, 0, 0, dirNr)
            ' At the corner, directions 1 and 6 fall off the map and are skipped.
            If n.onmap Then Assert.Equal(2, m.Value(n.x, n.y))
        Next
        Assert.True(m.Value(SeaX - 1, 0) > m.Value(1, 0))
        ' Neither the sea column nor the land beyond it is reached, so both keep 0.
        Assert.Equal(0, m.Value(SeaX, 5))
        Assert.Equal(0, m.Value(SeaX + 1, 5))
        ' Over sea (navy on) the far side is reached, one hex further than the sea.
        fromSeed.ExpandAndAddValueForAnyRegime(99, False, 9999, False)
        ' Over sea the spread keeps adding 1 per step. The first land hex past the sea column
        ' therefore holds more than the sea hex in front of it.
        Assert.True(fromSeed.Value(SeaX + 1, 0) > fromSeed.Value(SeaX, 0))
        Assert.True(fromSeed.Value(SeaX, 5) > 0)
        ' Unreached hexes are set far away as the AI does; FindValue then finds none left.
        m.SetValueXToValueY(0, 99)
        Assert.False(m.FindValue(0).onmap)
        Dim far As Coordinate = m.FindValue(99)
        Assert.True(far.onmap AndAlso far.x = SeaX AndAlso far.y = 0)
    End Sub

    <Fact>
    Public Sub Matrix_FloodFillLabelsEachLandMass()
        Dim game As GameClass = NewGame()
        Dim d As DataClass = game.Data
        ' The labelling loop of the ocean analysis: number each unlabelled land hex and flood it.
        Dim islands As New AIMatrix(game.DC2AIObj)
        ' Island labels start at 1, so 0 can mean both sea and not yet labelled.
        Dim last As Integer = 0
        For x = 0 To d.MapObj(0).MapWidth
            For y = 0 To d.MapObj(0).MapHeight
                If islands.Value(x, y) = 0 AndAlso Not d.LandscapeTypeObj(d.MapObj(0).HexObj(x, y).LandscapeType).IsSea Then
                    last += 1
                    islands.Value(x, y) = last
                    ' The flood gives the new label to all connected land. The outer loop then
                    ' skips the rest of that mass as already labelled, so each mass adds exactly
                    ' one to last.
                    islands.ExpandUniquesValuesForAnyRegime(9999, False, -1)
                End If
            Next
        Next
        Assert.Equal(2, last)
        Assert.Equal(1, islands.Value(SeaX - 1, d.MapObj(0).MapHeight))
        Assert.Equal(0, islands.Value(SeaX, 4))
        Assert.Equal(2, islands.Value(d.MapObj(0).MapWidth, d.MapObj(0).MapHeight))
        ' Flooding over sea from the first mass reaches only the sea next to it in one pass.
        islands.SetAllValuesNotValueXTo(0, 1)
        islands.ExpandUniquesValuesForAnyRegime(0, True, -1)
        Assert.Equal(1, islands.Value(SeaX, 4))
        Assert.Equal(0, islands.Value(SeaX + 1, 4))
    End Sub

    <Fact>
    Public Sub Log_WriteLogWritesLinesSinceClearLog_OnlyWhenDebugOn()
        Dim game As GameClass = NewGame()
        Dim ai As DC2AIClass = game.DC2AIObj
        ' The file name is the step name passed to WriteLog, with .txt added, inside the logs
        ' folder.
        Dim file As String = IO.Path.Combine(game.AppPath, "logs", "AIToolsTest_Step.txt")
        ' The file is removed first, so the False assert below proves this run wrote nothing.
        If IO.File.Exists(file) Then IO.File.Delete(file)
        ai.AddLog("old")
        ' ClearLog drops "old", so only lines added after this call reach the file.
        ai.ClearLog()
        ai.AddLog("first")
        ai.VAR_DEBUG_ON = False
        ai.WriteLog("AIToolsTest_Step")
        Assert.False(IO.File.Exists(file))
        ai.AddLog("second")
        ai.VAR_DEBUG_ON = True
        ai.WriteLog("AIToolsTest_Step")
        ' The write with debugging off kept the buffer: "first" is still there beside "second".
        Assert.Equal({"first", "second"}, IO.File.ReadAllLines(file))
    End Sub

    <Fact>
    Public Sub CombatMatrix_NeverZero_AvgFilled()
        Dim game As GameClass = NewGame()
        Dim d As DataClass = game.Data
        ' A type that cannot hurt anything still gets a factor the AI can divide by.
        For g = 0 To d.SFTypeObj(0).AttackPower.GetUpperBound(0)
            d.SFTypeObj(0).AttackPower(g) = 0
        Next
        ' MakeCombatMatrix fills combatMatrix and each type's TempAvgCombatMatrixAtt, which are
        ' read below.
        game.DC2AIObj.MakeCombatMatrix(True)
        Dim m As Single(,) = game.DC2AIObj.combatMatrix
        ' The matrix is indexed from 0 to SFTypeCounter in each dimension.
        Assert.Equal(d.SFTypeCounter, m.GetUpperBound(0))
        For a = 0 To d.SFTypeCounter
            For b = 0 To d.SFTypeCounter
                Assert.True(m(a, b) > 0)
            Next
            Assert.True(d.SFTypeObj(a).TempAvgCombatMatrixAtt > 0)
        Next
        ' Type 0, with all its attack power zeroed, gets a factor above 0 but below 1 against
        ' itself.
        Assert.True(m(0, 0) < 1)
    End Sub

    <Fact>
    Public Sub PlayCard_PaysAndRemovesThePlayedCard()
        Dim game As GameClass = NewGame()
        Dim d As DataClass = game.Data
        Dim regime As RegimeClass = d.RegimeObj(3)
        ' Two new cards, costing 5 and 10 PP, are appended to the global card list and to regime
        ' 3's hand.
        For i = 1 To 2
            d.AddActionCard()
            d.ActionCardObj(d.ActionCardCounter).PPCost = 5 * i
            regime.AddActionCard(d.ActionCardCounter)
        Next
        Dim hand As Integer = regime.ActionCardCounter
        Dim pp As Integer = regime.ResPts
        ' The last card in the hand, the one costing 10, is not played; the one before it, costing
        ' 5, is.
        Dim kept As ActionCardClass = d.ActionCardObj(regime.ActionCard(hand))
        Dim cardCount As Integer = d.ActionCardCounter
        game.ProcessingObj.PlayCard(3, hand - 1, False)
        Assert.Equal(hand - 1, regime.ActionCardCounter)
        ' The kept card moves down into the freed hand slot.
        Assert.Same(kept, d.ActionCardObj(regime.ActionCard(hand - 1)))
        ' Playing also removes the card from the global list, not only from the hand.
        Assert.Equal(cardCount - 1, d.ActionCardCounter)
        Assert.Equal(pp - 5, regime.ResPts)
    End Sub
End Class
