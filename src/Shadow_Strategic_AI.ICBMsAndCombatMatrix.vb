' Chooses and carries out ICBM strikes for the regime whose turn it is. It also builds the
' per-regime combat ratio matrices and the value map that the AI reads. FireICBMs marks own land
' hexes that hold units and expands that mark with the AIMatrix helper. It then qualifies ready
' ICBM units, weights each regime at relation 0 by its military value against ours, and scores
' located hexes by asset worth. One unit fires per pass at a weighted random pick, for up to nine
' passes. SetRegimeCombatMatrix fills combatMatrixAtt and combatMatrixDef from troop counts and
' ai.combatMatrix, then rewrites AIVP(0) of the current turn's regime from cities, assets and hex
' library variables.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Math

Partial Public Class Shadow_Strategic_AI

    ''' <summary>
    ''' Its Counter sets how many slots of friendlyMilitaryValue and enemyMilitaryValueWeAtt
    ''' FireICBMs sums, so both arrays must hold at least Counter + 1 entries before FireICBMs runs.
    ''' </summary>
    Public ShqList As SimpleList

    ''' <summary>
    ''' Index into data.StringListObj of the asset type table; column 2 of a row, looked up by asset
    ''' type id, is read as the asset's points or building level, and SetRegimeCombatMatrix also
    ''' reads column 5.
    ''' </summary>
    Public slotAssetTypes As Integer
    ''' <summary>
    ''' Index into data.StringListObj of the asset table; column 1 is read as the asset type and
    ''' columns 3 and 4 as hex x and y, while SetRegimeCombatMatrix also reads column 0.
    ''' </summary>
    Public slotAssets As Integer

    ''' <summary>
    ''' Offensive ratio of regime [row] against regime [column], set by SetRegimeCombatMatrix in the
    ''' range 0.1 to 3.0; the diagonal and index 0 stay 0.
    ''' </summary>
    Public combatMatrixAtt(,) As Single
    ''' <summary>
    ''' Defensive counterpart of combatMatrixAtt, with the same indexing and the same 0.1 to 3.0
    ''' range.
    ''' </summary>
    Public combatMatrixDef(,) As Single
    ''' <summary>
    ''' Our military value per ShqList slot; FireICBMs sums it as the divisor of each regime's mod,
    ''' so a zero sum leaves every mod at 0 and nothing is fired.
    ''' </summary>
    Public friendlyMilitaryValue() As Integer
    ''' <summary>
    ''' Enemy military value indexed by ShqList slot and regime number; FireICBMs sums it per regime
    ''' as the numerator of that regime's mod.
    ''' </summary>
    Public enemyMilitaryValueWeAtt(,) As Integer

    ''' <summary>
    ''' Qualifies ready ICBM units, then in up to nine passes scores enemy hexes and launches at
    ''' most one strike per pass through a CombatClass battle; all passes write to one AI log that
    ''' is saved at the end.
    ''' </summary>
    Public Sub FireICBMs()
        Dim RegimeCounter As Integer
        Dim unitIndex As Integer
        Dim mapMaxX As Integer
        Dim assetPoints As Integer
        Dim slot As Integer
        Dim a As Integer

        Dim sfObjIndex As Integer
        Dim locId As Integer

        Dim value As Integer
        Dim hexRegime As Integer

        Dim RepeatTurn As Boolean
        Dim Repeats As Integer

        Dim x As Integer
        Dim y As Integer
        Dim mapMaxY As Integer
        Dim targetmatrix As AIMatrix
        Dim WCmatrix As AIMatrix
        Dim struckHexes As AIMatrix

        Dim aiStratName As String
        aiStratName = "9901_AI_FireICBMs"
        ' The shared AI log is cleared so this call's entries are written alone under aiStratName
        ' by WriteLog at the end.
        ai.ClearLog()
        ai.AddLog("")
        ai.AddLog(aiStratName)
        ai.AddLog("")

        RepeatTurn = True
        Repeats = 0
        ' Hex loops below run inclusively from 0 to MapWidth and from 0 to MapHeight, so the hex
        ' and matrix arrays are indexed up to those bounds.
        mapMaxX = data.MapObj(0).MapWidth

        mapMaxY = data.MapObj(0).MapHeight
        targetmatrix = New AIMatrix(ai)
        struckHexes = New AIMatrix(ai)


        ' Seeds 1 on each land hex owned by the current turn's regime that holds at least one
        ' unit; every other hex starts at 0.
        For x = 0 To mapMaxX
            For y = 0 To mapMaxY
                If Not ai.game.HandyFunctionsObj.isHexSea(x, y, 0) And data.MapObj(0).HexObj(x, y).Regime = data.Turn Then
                    If ai.game.Data.MapObj(0).HexObj(x, y).UnitCounter > -1 Then
                        targetmatrix.Value(x, y) = 1
                    End If
                End If
            Next
        Next
        ' The expansion with 199 and SetValueXToValueY(0, 199) reshape these seeds into the values
        ' that the firing thresholds below compare against, from above 3 up to above 35.
        targetmatrix.ExpandAndAddValueForAnyRegime(199, False, 9999, True)
        targetmatrix.SetValueXToValueY(0, 199)
        Dim attackList As SimpleList

        Dim availableList As SimpleList
        Dim enemyValueSum As Integer
        Dim isICBM As Boolean
        Dim canFire As Boolean
        Dim value3 As Single
        Dim regimeMOd() As Single
        Dim targetLoc As Coordinate

        ' Each pass rebuilds the candidate lists from scratch, but struckHexes is created once
        ' before the loop, so hexes struck in earlier passes stay marked.
        While RepeatTurn = True And Repeats < 9
            ' Fresh lists each pass mean ICBM units are requalified and targets rescored after
            ' every strike.
            attackList = New SimpleList
            availableList = New SimpleList
            ' Sized to RegimeCounter + 1 so it is indexed directly by a hex's regime number;
            ' entries not set below, including our own regime and index 0, stay 0 and never pass
            ' any firing threshold.
            regimeMOd = New Single(data.RegimeCounter) {}

            RepeatTurn = False
            Repeats = Repeats + 1

            ' Only units with PreDef -1 that belong to the current turn's regime and are not HQs
            ' are checked.
            For unitIndex = 0 To data.UnitCounter
                If data.UnitObj(unitIndex).PreDef = -1 And data.UnitObj(unitIndex).Regime = data.Turn Then
                    If data.UnitObj(unitIndex).IsHQ = False Then
                        isICBM = False
                        value = 0
                        ' A unit counts as an ICBM if any subformation type has variable 41
                        ' between 190 and 199; value adds variable 48 / 10 times quantity for
                        ' those subformations only, so 50 with quantity 2 adds 10.
                        For slot = 0 To data.UnitObj(unitIndex).SFCount


                            sfObjIndex = data.UnitObj(unitIndex).SFList(slot)
                            a = data.SFObj(sfObjIndex).Type

                            If data.SFTypeObj(a).SFTypeVar(41) >= 190 AndAlso data.SFTypeObj(a).SFTypeVar(41) <= 199 Then
                                isICBM = True
                                value = value + data.SFTypeObj(a).SFTypeVar(48) / 10 * data.SFObj(sfObjIndex).Qty
                            End If
                        Next
                        If isICBM Then
                            ' Firing needs a lowest AP of at least 30, GetAverageRdn of at least
                            ' 50 and SupplyConsume of at least 90; the item weight found for 4
                            ' must then reach 90 percent of value, so with value 10 a weight of 9
                            ' is enough.
                            If TGame.HandyFunctionsObj.GetLowestAp(unitIndex, False) >= 30 And TGame.HandyFunctionsObj.GetAverageRdn(unitIndex) >= 50 And data.UnitObj(unitIndex).SupplyConsume >= 90 Then
                                a = data.UnitObj(unitIndex).items.list.FindWeight(4, -1, -1, -1, -1, -1)
                                If a >= value * 0.9 Then
                                    ' Weight 100 is stored, but the firing loop walks
                                    ' availableList by slot rather than by weight.
                                    availableList.Add(unitIndex, 100, 0, 0, 0, 0, 0, True, False)
                                    ai.AddLog(data.UnitObj(unitIndex).Name & " is qualified as an ICBM thats ready to fire.")
                                Else
                                    ai.AddLog(data.UnitObj(unitIndex).Name & " is an ICBM but does not have enough Radioactives items.")
                                End If
                            Else
                                ai.AddLog(data.UnitObj(unitIndex).Name & " is an ICBM but has AP,RDN or SUPPLY problem.")
                            End If
                        End If
                    End If
                End If
            Next

            'here set regime geared
            If availableList.Counter > -1 Then
                ' Mods are set only for regimes whose slotRegimes column 1 reads 1 and whose
                ' relation with us is 0; all others keep 0.
                For RegimeCounter = 1 To data.RegimeCounter
                    If RegimeCounter <> data.Turn Then
                        a = Val(data.StringListObj(slotRegimes).GetData(0, data.RegimeObj(RegimeCounter).id, 1))
                        If a = 1 Then

                            If data.RegimeObj(data.Turn).RegimeRel(RegimeCounter) = 0 Then
                                enemyValueSum = 0
                                value = 0
                                For slot = 0 To ShqList.Counter
                                    value = value + friendlyMilitaryValue(slot)
                                    enemyValueSum = enemyValueSum + enemyMilitaryValueWeAtt(slot, RegimeCounter)
                                Next
                                If value > 0 Then
                                    ' The mod is enemy value over our value, doubled for regimes
                                    ' not run by the AI and capped at 8. Example: an enemy sum of
                                    ' 400 against our 1000 gives 0.4, or 0.8 for a non-AI regime.
                                    value3 = enemyValueSum / value
                                    If data.RegimeObj(RegimeCounter).AI = False Then
                                        value3 = value3 * 2
                                    End If
                                    regimeMOd(RegimeCounter) = value3
                                    If regimeMOd(RegimeCounter) > 8 Then
                                        regimeMOd(RegimeCounter) = 8
                                    End If
                                    ai.AddLog(data.RegimeObj(RegimeCounter).Name & " gets mod: " & regimeMOd(RegimeCounter).ToString)
                                End If
                            End If
                        End If
                    End If
                Next

                ' Marks our own hexes 1 and all others 0, then expands with 99; the resulting
                ' value picks the divisor bracket applied to each hex's score below.
                WCmatrix = New AIMatrix(ai)


                For x = 0 To data.MapObj(0).MapWidth
                    For y = 0 To data.MapObj(0).MapHeight
                        If data.MapObj(0).HexObj(x, y).Regime = data.Turn Then
                            WCmatrix.Value(x, y) = 1
                        Else
                            WCmatrix.Value(x, y) = 0
                        End If
                    Next
                Next
                WCmatrix.ExpandAndAddValueForAnyRegime(99, False, 9999, False)
                For x = 0 To data.MapObj(0).MapWidth
                    For y = 0 To data.MapObj(0).MapHeight
                        ' Hexes with a regime below 0 are skipped.
                        hexRegime = data.MapObj(0).HexObj(x, y).Regime
                        If hexRegime > -1 Then
                            canFire = False
                            ' Each rule pairs a lower mod with a higher targetmatrix value, and
                            ' passing any one enables the hex. Example: mod 0.4 with targetmatrix
                            ' 10 fails the 0.66 and 0.5 rules but passes the 0.33 rule, since 10 >
                            ' 9.
                            If regimeMOd(hexRegime) > 0.66 And targetmatrix.Value(x, y) > 3 Then
                                canFire = True
                            End If
                            If regimeMOd(hexRegime) > 0.5 And targetmatrix.Value(x, y) > 6 Then
                                canFire = True
                            End If
                            If regimeMOd(hexRegime) > 0.33 And targetmatrix.Value(x, y) > 9 Then
                                canFire = True
                            End If
                            If regimeMOd(hexRegime) > 0.25 And targetmatrix.Value(x, y) > 12 Then
                                canFire = True
                            End If
                            If regimeMOd(hexRegime) > 0.17 And targetmatrix.Value(x, y) > 15 Then
                                canFire = True
                            End If
                            If regimeMOd(hexRegime) > 0.13 And targetmatrix.Value(x, y) > 20 Then
                                canFire = True
                            End If

                            If regimeMOd(hexRegime) > 0.09 And targetmatrix.Value(x, y) > 25 Then
                                canFire = True
                            End If
                            If regimeMOd(hexRegime) > 0.05 And targetmatrix.Value(x, y) > 35 Then
                                canFire = True
                            End If
                            ' A hex struck in any earlier pass of this call is excluded regardless
                            ' of its score.
                            If struckHexes.Value(x, y) > 0 Then
                                canFire = False
                            End If
                            If canFire Then
                                locId = data.MapObj(0).HexObj(x, y).Location
                                ' Only hexes that hold a location are scored; attackList keeps the
                                ' location id as Id and x and y in Data1 and Data2.
                                If locId > -1 Then
                                    value = 0
                                    ' Adds 100 per point of the asset type's column 2 for every
                                    ' asset on this hex; unitIndex is reused here for the asset type
                                    ' and is set again before firing.
                                    For a = 0 To data.StringListObj(slotAssets).Length
                                        If CInt(Val(data.StringListObj(slotAssets).Data(a, 3))) = x Then
                                            If CInt(Val(data.StringListObj(slotAssets).Data(a, 4))) = y Then
                                                unitIndex = Val(data.StringListObj(slotAssets).Data(a, 1))
                                                assetPoints = Val(data.StringListObj(slotAssetTypes).GetData(0, unitIndex, 2))
                                                value = value + assetPoints * 100
                                            End If
                                        End If
                                    Next
                                    If value > 0 Then

                                        ' Value is an Integer, so the product with the mod is
                                        ' rounded. At 5 or below WCmatrix drops the score to 0.
                                        ' Example: one 3-point asset gives 300, mod 0.8 gives 240,
                                        ' and WCmatrix 25 divides it by 5 to 48.
                                        value = value * regimeMOd(hexRegime)
                                        If WCmatrix.Value(x, y) > 50 Then
                                            value = value / 10
                                        Else
                                            If WCmatrix.Value(x, y) > 40 Then
                                                value = value / 7
                                            Else
                                                If WCmatrix.Value(x, y) > 30 Then
                                                    value = value / 4
                                                Else
                                                    If WCmatrix.Value(x, y) > 20 Then
                                                        value = value / 5
                                                    Else
                                                        If WCmatrix.Value(x, y) > 10 Then
                                                            value = value / 10
                                                        Else
                                                            If WCmatrix.Value(x, y) > 5 Then
                                                                value = value / 20
                                                            Else
                                                                value = 0
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                        If value > 0 Then
                                            ' Squaring sharpens the weighted random pick toward
                                            ' high scorers; 48 becomes 2304, while 24 would become
                                            ' only 576.
                                            value = value * value
                                            attackList.Add(locId, value, x, y, 0, 0, 0, True, False)
                                            ai.AddLog(data.LocObj(locId).Name & "(" & x.ToString & "," & y.ToString & ") gets value: " & value.ToString)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next
                ' Units are tried in list order; the first one that gets a target fires and Exit
                ' For ends the pass, so at most one strike happens per pass.
                For slot = 0 To availableList.Counter
                    unitIndex = availableList.Id(slot)

                    ' The seed depends only on round, turn and game id, so it is the same in every
                    ' pass of this call. RegimeCounter holds a slot index here and is -1 when
                    ' nothing is picked; the next unit then tries the same list.
                    RegimeCounter = attackList.GetRandomSlotbasedOnWeightWithSeed(data.Round * data.Turn + data.GameID)
                    If RegimeCounter > -1 Then
                        x = attackList.Data1(RegimeCounter)
                        y = attackList.Data2(RegimeCounter)
                        TGame.EditObj.TempUnitList = New UnitList
                        targetLoc.x = x
                        targetLoc.y = y
                        ' Recorded before the battle so that later passes skip this hex.
                        struckHexes.Value(x, y) = struckHexes.Value(x, y) + 1
                        ai.AddLog("---------------------------------------------------------------------")
                        ai.AddLog(data.UnitObj(unitIndex).Name & " doesICBM STRIKE on " & x.ToString & "," & y.ToString & ".")
                        ai.AddLog("---------------------------------------------------------------------")

                        ' The firing unit goes alone into a fresh TempUnitList, which Init
                        ' receives with 11 as its fourth argument; the list is set to Nothing
                        ' after EndBattle.
                        TGame.EditObj.TempUnitList.add(unitIndex, -1, -1, -1)
                        TGame.TempCombat = New CombatClass(TGame, False)
                        TGame.TempCombat.Init(targetLoc, 1, TGame.EditObj.TempUnitList, 11, False, False, False)
                        TGame.TempCombat.DoBattle()
                        TGame.TempCombat.EndBattle()
                        TGame.EditObj.TempUnitList = Nothing
                        ' Another pass is requested only if units remain after this slot; with the
                        ' cap of nine passes in the While condition, this bounds the strikes per
                        ' call.
                        If slot < availableList.Counter Then
                            RepeatTurn = True
                        End If
                        Exit For

                    End If
                Next
            End If
        End While
        ai.WriteLog(aiStratName)
    End Sub

    'Sub to establish a value matrix in regimes, units, provinces and zones.
    Public Sub SetRegimeCombatMatrix()
        Dim counter As Integer
        Dim RegimeCounter As Integer

        Dim UnitIndex As Integer
        Dim b As Integer
        Dim purpose As String
        Dim r As Integer
        Dim Durability As Integer
        Dim x As Integer
        Dim y As Integer
        Dim buildingLevel As Integer
        Dim sfType As Integer
        Dim freefolkVar As Integer
        Dim perkVar As Integer

        Dim AssetId As Integer
        Dim xfa As Integer
        Dim yfa As Integer
        Dim kingId As Integer
        Dim BlockHex(,) As Boolean
        Dim zoneCityLevel As Integer

        Dim aiStratName As String
        aiStratName = "8000_RegimeCombatMatrixLog_Garrison_VP_Log"

        ai.ClearLog()

        'We estimate only harrasments for now, not any actual offensive moves, so offensive wise a militaryStrength vs military Strength is what we will look for
        Dim list() As SimpleList = New SimpleList(data.RegimeCounter) {}
        combatMatrixAtt = New Single(data.RegimeCounter, data.RegimeCounter) {}
        combatMatrixDef = New Single(data.RegimeCounter, data.RegimeCounter) {}
        Dim value As Integer
        Dim attDefender As Integer
        Dim defAttacker As Integer
        Dim combatScore As Integer
        Dim unit As Integer
        Dim enemyUnit As Integer
        Dim unitCount As Integer
        Dim attBattleStrength As Integer
        Dim defBattleStrength As Integer
        Dim combatScoreDef As Integer
        Dim sf As Integer
        Dim battleWeight As Integer
        Dim attAttackerSFList() As Integer
        Dim CounterAttackerSFList() As Integer
        Dim defAttackerSFList() As Integer
        Dim defCounterAttackerSFList() As Integer
        Dim temp2 As Single

        ' Troop lines are logged only for the current turn's regime, as are the pairing lines
        ' below.
        For RegimeCounter = 1 To data.RegimeCounter
            list(RegimeCounter) = New SimpleList
            For UnitIndex = 0 To data.UnitCounter
                If data.UnitObj(UnitIndex).PreDef = -1 AndAlso data.UnitObj(UnitIndex).Regime = RegimeCounter Then
                    For sf = 0 To data.UnitObj(UnitIndex).SFCount
                        sfType = data.SFObj(data.UnitObj(UnitIndex).SFList(sf)).Type
                        unitCount = data.SFObj(data.UnitObj(UnitIndex).SFList(sf)).Qty
                        list(RegimeCounter).AddWeight(sfType, unitCount, 0, 0, 0, 0, 0, True, False, False)
                        If RegimeCounter = data.Turn Then
                            ai.AddLog("TROOPS " & unitCount.ToString & "x " & data.SFTypeObj(sfType).Name)
                        End If
                    Next
                End If
            Next
        Next

        For RegimeCounter = 1 To data.RegimeCounter
            attAttackerSFList = New Integer(data.SFTypeCounter) {}
            CounterAttackerSFList = New Integer(data.SFTypeCounter) {}
            defAttackerSFList = New Integer(data.SFTypeCounter) {}
            defCounterAttackerSFList = New Integer(data.SFTypeCounter) {}

            ' For each ordered pair of distinct regimes, both matrices get a battle-weighted
            ' average over every pairing of our types with theirs; same-regime cells are reset to
            ' 0 and stay 0.
            For b = 1 To data.RegimeCounter
                combatMatrixAtt(RegimeCounter, b) = 0
                combatMatrixDef(RegimeCounter, b) = 0
                If RegimeCounter = data.Turn Then
                    ai.AddLog("VERSUS " & data.RegimeObj(b).Name)
                End If

                If RegimeCounter <> b Then
                    attDefender = 0
                    attBattleStrength = 0

                    defBattleStrength = 0
                    defAttacker = 0


                    For unit = 0 To list(RegimeCounter).Counter
                        For enemyUnit = 0 To list(b).Counter

                            combatScore = 100
                            ' The attack score is 100 times ai.combatMatrix of our type against
                            ' theirs, stored as an Integer and clamped to 10–300; a factor of 1.5
                            ' gives 150.
                            combatScore = combatScore * ai.combatMatrix(list(RegimeCounter).Id(unit), list(b).Id(enemyUnit))
                            If combatScore < 10 Then
                                combatScore = 10
                            End If
                            If combatScore > 300 Then
                                combatScore = 300
                            End If
                            ' The weight is the product of both quantities, so 3 of ours against 4
                            ' of theirs counts 12 times.
                            battleWeight = list(RegimeCounter).Weight(unit) * list(b).Weight(enemyUnit)

                            attDefender = attDefender + combatScore * battleWeight
                            attBattleStrength = attBattleStrength + battleWeight


                            'similar matrix for defense:
                            combatScoreDef = 100
                            ' Defence uses the reverse lookup, their type against ours, floored at
                            ' 0.1 before inverting, so the score is at most 1000 before the 300
                            ' clamp; a factor of 0.5 gives 100 / 0.5 = 200.
                            temp2 = ai.combatMatrix(list(b).Id(enemyUnit), list(RegimeCounter).Id(unit))
                            If temp2 < 0.1 Then
                                temp2 = 0.1
                            End If

                            combatScoreDef = combatScoreDef * (1 / temp2)
                            If combatScoreDef < 10 Then
                                combatScoreDef = 10
                            End If
                            If combatScoreDef > 300 Then
                                combatScoreDef = 300
                            End If

                            battleWeight = list(RegimeCounter).Weight(unit) * list(b).Weight(enemyUnit)
                            defAttacker = defAttacker + combatScoreDef * battleWeight
                            defBattleStrength = defBattleStrength + battleWeight
                            If RegimeCounter = data.Turn Then
                                ai.AddLog(data.SFTypeObj(list(RegimeCounter).Id(unit)).Name & " vs " & data.SFTypeObj(list(b).Id(enemyUnit)).Name & " => ATT MOD = " & combatScore.ToString & ", DEF MOD = " & combatScoreDef.ToString)
                            End If
                        Next

                    Next
                    ' If either regime has no troops, the sums stay 0, so the ratio falls back to
                    ' 100, which becomes 1.0.
                    If attBattleStrength < 1 Then
                        attDefender = 100
                        attBattleStrength = 1
                    End If
                    If defBattleStrength < 1 Then
                        defAttacker = 100
                        defBattleStrength = 1
                    End If

                    ' Dividing by the total weight gives the weighted average score, clamped again
                    ' to 10–300 and stored divided by 100. Example: a single pairing scoring 150
                    ' and 200 yields OFF 1.5 and DEF 2.0.
                    attDefender = attDefender / attBattleStrength
                    defAttacker = defAttacker / defBattleStrength
                    If attDefender < 10 Then
                        attDefender = 10
                    End If
                    If defAttacker < 10 Then
                        defAttacker = 10
                    End If
                    If attDefender > 300 Then
                        attDefender = 300
                    End If
                    If defAttacker > 300 Then
                        defAttacker = 300
                    End If
                    combatMatrixAtt(RegimeCounter, b) = attDefender / 100
                    combatMatrixDef(RegimeCounter, b) = defAttacker / 100
                    If RegimeCounter = data.Turn Then
                        ai.AddLog(data.RegimeObj(RegimeCounter).Name & " ==> " & data.RegimeObj(b).Name & " OFF = " & combatMatrixAtt(RegimeCounter, b).ToString & ", DEF = " & combatMatrixDef(RegimeCounter, b).ToString)
                    End If

                End If
            Next
        Next
        ' The AIVP(0) map of the current turn's regime is rebuilt from zero on each call. BlockHex
        ' marks city hexes so that buildings there miss the extra 10 given later.
        For x = 0 To data.MapObj(0).MapWidth
            For y = 0 To data.MapObj(0).MapHeight
                data.RegimeObj(data.Turn).AIVP(0).Value(x, y) = 0
            Next
        Next
        ReDim BlockHex(data.MapObj(0).MapWidth, data.MapObj(0).MapHeight)
        'Ok, VP assign/base value
        'first set the capital and all outer cities to 20.
        kingId = Val(data.StringListObj(slotRegimes).GetData(0, RegimeId, 12))
        For counter = 0 To data.StringListObj(slotZones).Length
            'each city gets value:
            UnitIndex = Val(data.StringListObj(slotZones).Data(counter, 0))
            r = Val(data.StringListObj(slotZones).Data(counter, 8))
            x = Val(data.StringListObj(slotZones).Data(counter, 6)) 'location/city ID

            If r = RegimeId Then ' only do this for our cities
                If x > 0 Then
                    x = TGame.HandyFunctionsObj.GetLocationByID(x)
                    If x > -1 Then
                        zoneCityLevel = Val(data.StringListObj(slotZoneKeys).GetData2(0, UnitIndex, 1, "city", 2))
                        If data.LocObj(x).ID = kingId Then
                            ' Example with zoneCityLevel 5: capital 40, other own city 25, any
                            ' other regime's city 35.
                            value = 20 + zoneCityLevel * 4
                        Else
                            value = 10 + zoneCityLevel * 3
                        End If
                        BlockHex(data.LocObj(x).X, data.LocObj(x).Y) = True


                        ' City values are assigned rather than added, and they are set before the
                        ' asset pass, so asset bonuses add on top of them.
                        data.RegimeObj(data.Turn).AIVP(0).Value(data.LocObj(x).X, data.LocObj(x).Y) = value
                    End If
                End If
            Else
                If x > 0 Then
                    x = TGame.HandyFunctionsObj.GetLocationByID(x)
                    If x > -1 Then
                        zoneCityLevel = Val(data.StringListObj(slotZoneKeys).GetData2(0, UnitIndex, 1, "city", 2))
                        ' A city of any other regime scores 20 plus 3 per level.
                        value = 20 + zoneCityLevel * 3

                        data.RegimeObj(data.Turn).AIVP(0).Value(data.LocObj(x).X, data.LocObj(x).Y) = value

                        BlockHex(data.LocObj(x).X, data.LocObj(x).Y) = True
                    End If
                End If
            End If
        Next


        For counter = 0 To data.StringListObj(slotAssets).Length
            UnitIndex = Val(data.StringListObj(slotAssets).Data(counter, 0))
            AssetId = Val(data.StringListObj(slotAssets).Data(counter, 1))
            xfa = Val(data.StringListObj(slotAssets).Data(counter, 3))
            yfa = Val(data.StringListObj(slotAssets).Data(counter, 4))
            ' buildingLevel and Durability come from columns 2 and 5 of the asset type row found
            ' by the asset's type id.
            buildingLevel = Val(data.StringListObj(slotAssetTypes).GetData(0, AssetId, 2))
            Durability = Val(data.StringListObj(slotAssetTypes).GetData(0, AssetId, 5))
            ' Asset types 551 to 559 on a hex add 10 + (type - 550) * 2, from 12 for 551 to 28 for
            ' 559, whether or not the unit and durability checks below pass.
            If AssetId >= 551 And AssetId <= 559 And xfa > -1 And yfa > -1 Then
                ' Assets with a hex below 0 on either axis add nothing, both here and below.
                data.RegimeObj(data.Turn).AIVP(0).Value(xfa, yfa) = data.RegimeObj(data.Turn).AIVP(0).Value(xfa, yfa) + 10 + (AssetId - 550) * 2
            End If

            If xfa > -1 And yfa > -1 Then
                ' Rows with a column 0 value above 0 and durability above 0 add buildingLevel * 3
                ' clamped to 2–9: 0 gives 2, 2 gives 6, 3 or more gives 9.
                If UnitIndex > 0 And Durability > 0 Then

                    'building:
                    value = buildingLevel * 3
                    If value < 2 Then
                        value = 2
                    End If
                    If value > 9 Then
                        value = 9
                    End If
                    data.RegimeObj(data.Turn).AIVP(0).Value(xfa, yfa) = data.RegimeObj(data.Turn).AIVP(0).Value(xfa, yfa) + value
                    ' Buildings on hexes without a city get 10 more, so a level 2 building there
                    ' adds 6 + 10 = 16.
                    If BlockHex(xfa, yfa) = False Then

                        data.RegimeObj(data.Turn).AIVP(0).Value(xfa, yfa) = data.RegimeObj(data.Turn).AIVP(0).Value(xfa, yfa) + 10

                    End If
                End If
            End If
        Next
        'Kings perk:
        purpose = "SE_Data"
        ' Both library variables are looked up under "SE_Data" and read per hex below.
        freefolkVar = TGame.Data.FindLibVar("freefolk", purpose)
        perkVar = TGame.Data.FindLibVar("perk", purpose)

        'go through all hexes
        For x = 0 To TGame.Data.MapObj(0).MapWidth
            For y = 0 To TGame.Data.MapObj(0).MapHeight
                ' A freefolk value adds 4 above 180, 3 above 120, 2 above 60 and 1 above 20; 150
                ' adds 3, and 20 or less adds nothing.
                value = TGame.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(freefolkVar)

                If value > 180 Then 'if this culture is clore to the kings => 
                    data.RegimeObj(TGame.Data.Turn).AIVP(0).Value(x, y) = data.RegimeObj(TGame.Data.Turn).AIVP(0).Value(x, y) + 4
                ElseIf value > 120 Then
                    data.RegimeObj(TGame.Data.Turn).AIVP(0).Value(x, y) = data.RegimeObj(TGame.Data.Turn).AIVP(0).Value(x, y) + 3
                ElseIf value > 60 Then
                    data.RegimeObj(TGame.Data.Turn).AIVP(0).Value(x, y) = data.RegimeObj(TGame.Data.Turn).AIVP(0).Value(x, y) + 2
                ElseIf value > 20 Then
                    data.RegimeObj(TGame.Data.Turn).AIVP(0).Value(x, y) = data.RegimeObj(TGame.Data.Turn).AIVP(0).Value(x, y) + 1
                End If
                ' Any positive perk value adds 1 to the hex, on top of the freefolk bonus.
                value = TGame.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(perkVar)
                If value > 0 Then
                    data.RegimeObj(TGame.Data.Turn).AIVP(0).Value(x, y) = data.RegimeObj(TGame.Data.Turn).AIVP(0).Value(x, y) + 1
                End If
            Next
        Next


        ' Everything logged since ClearLog, including the troop, pairing and ratio lines, is
        ' written under aiStratName.
        ai.WriteLog(aiStratName)
    End Sub
End Class
