' Runs one AI regime's card play for a turn, after a free-tech chance that runs on every call and
' a check that skips the rest on two rounds out of three. For every pair of regime slots from 2
' upward, it makes the stored relation symmetric, decays aiNegativeDip and moves aiStoryMode up or
' down from relation and intention. It grants PP from the regime's population. Then it scores each
' AI card against every selectable regime and plays the best one, repeating until nothing is
' played, before trying artifact cards on a zone or a unit. Card logic strings and events read
' their inputs from slotFlagInstructions, which is refilled before each evaluation.
Option Strict Off
Option Explicit On

Imports System.Math

Partial Public Class Shadow_Strategic_AI


    Public Sub PlayCards()
        'action cards


        Dim a, b, c, e, f, g, h, i, j As Integer
        Dim TargetEntryID As Integer


        Dim pID As Integer
        Dim Z00 As String = "8100_AI_Play_Cards"
        Dim CardName As String
        Dim GoOn As Boolean
        Dim ii, iii As Integer
        Dim SkipThis As Boolean
        Dim ppMultiplier As Integer
        Dim RandyNumber1 As System.Random
        Dim scoreLogic As String
        Dim gateLogic As String

        ' Resolves a stringlist whose rows pair two zone IDs in columns 0 and 1. The land border
        ' count below reads both columns of each row.
        Dim StringlistIDBaseValue As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 157, 0, 0))

        ' Reused: first as the per-pass list of playable card and target pairs, later as the
        ' candidate zone or unit list for artifact cards.
        Dim ActionCardList As SimpleList
        ActionCardList = New SimpleList
        '----------------------- main loop -------------------------------
        GoOn = True
        ' The log is cleared and given a header here, and it is written under the Z00 name on both
        ' exits (the skip exit and the end).
        ai.ClearLog()
        ai.AddLog("")
        ai.AddLog(Z00)
        ai.AddLog("")

        'get free tech
        If CInt(Val(ai.game.Data.Designer)) >= 205 Then
            Dim i1, i2, i3, i4 As Integer
            Dim RandomNumber1 As System.Random
            Dim startnr, endnr As Integer
            Dim stratValue As Integer

            ' Game key row 42, column 2 sets the pace of free techs: 0 gives one every 60 rounds
            ' up to round 90, while 10, 20 and 30 give shorter intervals and later cutoffs.
            stratValue = Val(data.StringListObj(slotGameKeys).GetData(0, 42, 2))

            i1 = 60
            i3 = 0
            ' The seed depends only on the game and the regime, so i3 is the same on every call
            ' and free techs land on fixed rounds for each regime.
            RandomNumber1 = New System.Random(data.GameID + RegimeId * 1000)
            endnr = 90
            If stratValue = 10 Then i1 = 50 : endnr = 110
            If stratValue = 20 Then i1 = 40 : endnr = 130
            If stratValue = 30 Then i1 = 30 : endnr = 140
            i3 = RandomNumber1.Next(0, i1)
            ' A tech is granted when Round + i3 is below endnr and a multiple of i1. For example,
            ' with i1 = 60, endnr = 90 and i3 = 15, only round 45 qualifies (45+15 = 60, and 60 <
            ' 90); round 105 gives 120, which is past the cutoff.
            If ai.game.Data.Round + i3 < endnr Then
                If (ai.game.Data.Round + i1 + i3) Mod i1 = 0 Then
                    Dim TechIDSimplelist As SimpleList
                    TechIDSimplelist = New SimpleList
                    ' Techs 401 to 410 whose regime value in column 2 is below 100 join the list
                    ' with equal weight 100, and one is drawn at random. If none qualifies,
                    ' nothing is granted.
                    For i2 = 401 To 410
                        i4 = Val(data.StringListObj(slotRegimeTech).GetData2(0, i2, 1, RegimeId, 2))
                        If i4 < 100 Then TechIDSimplelist.Add(i2, 100, 0, 0, 0, 0, 0, True, False)
                    Next
                    If TechIDSimplelist.Counter > -1 Then
                        i2 = TechIDSimplelist.GetRandomIdbasedOnWeight
                        ai.game.EventRelatedObj.Helper_AddFreeTech(RegimeId, i2, 100)
                    End If
                End If
            End If
        End If



        '------------------------------------
        SkipThis = False
        ' Because / is floating division, the product is rounded back to Integer. For example,
        ' GameID 12345 and Turn 3 give 37.035, so ii = 37; at Round 5, ii = 42 and 42 Mod 3 = 0,
        ' so this call runs. For a fixed slot, the sum moves by one each round, so the work runs
        ' on one round in three.
        ii = data.GameID / 1000 * data.Turn
        ii = ii + data.Round
        If ii Mod 3 > 0 Then SkipThis = True
        ' Super admin rights force the full run on every call.
        If DrawMod.TGame.SuperAdminRights = True Then SkipThis = False
        If SkipThis = True Then
            ai.AddLog(" ")
            ai.AddLog("---- Not this turn to save time! -----")
            ai.WriteLog(Z00)
            Exit Sub
        End If


        'check if dips can be cleared---------
        For i = 2 To data.RegimeCounter
            ' Slots 0 and 1 are skipped. MainType1 is column 1 of slotRegimes, which gates the
            ' intention logic below.
            pID = data.RegimeObj(i).id
            Dim MainType1 As Integer = Val(data.StringListObj(slotRegimes).GetData(0, pID, 1))

            For ii = 2 To data.RegimeCounter
                ' Each ordered pair is visited, so both (i, ii) and (ii, i) pass through, and each
                ' direction gets its own decay and story mode check.
                If i <> ii And i >= 2 And ii >= 2 Then

                    Dim RelationValue1, RelationValue2 As Integer
                    Dim OldValue As Integer
                    Dim IntentionValue As Integer
                    Dim mutualRelation As Integer

                    Dim TID As Integer = data.RegimeObj(ii).id
                    Dim MainType2 As Integer = Val(data.StringListObj(slotRegimes).GetData(0, TID, 1))

                    ' slotRegRegKeys rows are keyed by source regime id (column 0), target regime
                    ' id (column 1) and key name (column 2), with the value in column 3. The same
                    ' layout serves relation, aiNegativeDip, aiIntention, aiStoryMode and
                    ' dipClear.
                    RelationValue1 = Val(data.StringListObj(slotRegRegKeys).GetData3(0, pID, 1, TID, 2, "relation", 3))
                    RelationValue2 = Val(data.StringListObj(slotRegRegKeys).GetData3(0, TID, 1, pID, 2, "relation", 3))

                    ' Both directions are set to the lower value. For example, 40 and 55 both
                    ' become 40. mutualRelation below takes this symmetric value.
                    If RelationValue1 <> RelationValue2 Then
                        RelationValue1 = Min(RelationValue1, RelationValue2)
                        data.StringListObj(slotRegRegKeys).SetData3(0, pID, 1, TID, 2, "relation", 3, RelationValue1, False)
                        data.StringListObj(slotRegRegKeys).SetData3(0, TID, 1, pID, 2, "relation", 3, RelationValue1, False)
                    End If

                    ' Decay and story mode updates happen only when both regimes have type 1 in
                    ' column 1 of slotRegimes.
                    If MainType1 = 1 And MainType2 = 1 Then
                        ' Decay happens only for the regime on turn. It drops 5 per call and
                        ' floors at 0, so 12 becomes 7, then 2, then 0.
                        If i = data.Turn Then
                            OldValue = Val(data.StringListObj(slotRegRegKeys).GetData3(0, pID, 1, TID, 2, "aiNegativeDip", 3))
                            If OldValue > 0 Then
                                OldValue = OldValue - 5
                                If OldValue < 0 Then OldValue = 0
                                data.StringListObj(slotRegRegKeys).SetData3(0, pID, 1, TID, 2, "aiNegativeDip", 3, OldValue, False)
                            End If
                        End If


                        ' AI intentions start -----------------------------

                        IntentionValue = Val(data.StringListObj(slotRegRegKeys).GetData3(0, pID, 1, TID, 2, "aiIntention", 3))
                        ' Holds the synced relation before RelationValue1 is reused for the
                        ' aiStoryMode value read below. All rules test this saved value.
                        mutualRelation = RelationValue1
                        If data.RegimeObj(i).AI = True And data.RegimeObj(ii).AI = True Then

                            ' From here on, RelationValue1 is the pID to TID story mode, and every
                            ' change writes the same mode in both directions. The rules run in
                            ' order, and each sees the result of the one before. For example, mode
                            ' 3 with relation 55 and intention 85 drops to 2 at the third rule and
                            ' then to 1 at the fifth, all in one call.
                            RelationValue1 = Val(data.StringListObj(slotRegRegKeys).GetData3(0, pID, 1, TID, 2, "aiStoryMode", 3))
                            RelationValue2 = Val(data.StringListObj(slotRegRegKeys).GetData3(0, TID, 1, pID, 2, "aiStoryMode", 3))

                            ' A low relation or intention raises the mode to at least 3. For
                            ' example, mode 0 with relation 25 becomes 3.
                            If RelationValue1 < 3 And (mutualRelation < 30 Or IntentionValue < 30) Then
                                RelationValue1 = 3
                                data.StringListObj(slotRegRegKeys).SetData3(0, pID, 1, TID, 2, "aiStoryMode", 3, RelationValue1, True)
                                data.StringListObj(slotRegRegKeys).SetData3(0, TID, 1, pID, 2, "aiStoryMode", 3, RelationValue1, True)
                            End If

                            ' A very low relation or intention (under 15) raises the mode to at
                            ' least 5.
                            If RelationValue1 < 5 And (mutualRelation < 15 Or IntentionValue < 15) Then
                                RelationValue1 = 5
                                data.StringListObj(slotRegRegKeys).SetData3(0, pID, 1, TID, 2, "aiStoryMode", 3, RelationValue1, True)
                                data.StringListObj(slotRegRegKeys).SetData3(0, TID, 1, pID, 2, "aiStoryMode", 3, RelationValue1, True)
                            End If

                            ' Mode 3 eases to 2 once intention reaches 50 and relation reaches 40.
                            If RelationValue1 = 3 And (IntentionValue >= 50 And mutualRelation >= 40) Then
                                RelationValue1 = 2
                                data.StringListObj(slotRegRegKeys).SetData3(0, pID, 1, TID, 2, "aiStoryMode", 3, RelationValue1, True)
                                data.StringListObj(slotRegRegKeys).SetData3(0, TID, 1, pID, 2, "aiStoryMode", 3, RelationValue1, True)
                            End If

                            ' Modes below 2 rise to 2 unless relation is at least 60 and intention
                            ' at least 50. For example, mode 0 with relation 70 and intention 90
                            ' stays 0.
                            If RelationValue1 < 2 And (mutualRelation < 60 Or IntentionValue < 50) Then
                                RelationValue1 = 2
                                data.StringListObj(slotRegRegKeys).SetData3(0, pID, 1, TID, 2, "aiStoryMode", 3, RelationValue1, True)
                                data.StringListObj(slotRegRegKeys).SetData3(0, TID, 1, pID, 2, "aiStoryMode", 3, RelationValue1, True)
                            End If

                            ' Mode 2 reaches 1 only when intention is above 80 and relation is at
                            ' least 50.
                            If RelationValue1 = 2 And (IntentionValue > 80 And mutualRelation >= 50) Then
                                RelationValue1 = 1
                                data.StringListObj(slotRegRegKeys).SetData3(0, pID, 1, TID, 2, "aiStoryMode", 3, RelationValue1, True)
                                data.StringListObj(slotRegRegKeys).SetData3(0, TID, 1, pID, 2, "aiStoryMode", 3, RelationValue1, True)
                            End If

                            ' Any mode above 3 falls back to 3 once relation is at least 30 and
                            ' intention at least 25.
                            If RelationValue1 > 3 And (mutualRelation >= 30 And IntentionValue >= 25) Then
                                RelationValue1 = 3
                                data.StringListObj(slotRegRegKeys).SetData3(0, pID, 1, TID, 2, "aiStoryMode", 3, RelationValue1, True)
                                data.StringListObj(slotRegRegKeys).SetData3(0, TID, 1, pID, 2, "aiStoryMode", 3, RelationValue1, True)
                            End If

                            ' Applies when RegimeRel is 0, the state the card code below reports
                            ' as TARGETWAR 1. The mode is held at 3 or above, moved to 5 when
                            ' relation is under 20 and intention under 30, and returned to 3 when
                            ' intention is above 35.
                            If data.RegimeObj(i).RegimeRel(ii) = 0 Then
                                If RelationValue1 < 3 Then
                                    RelationValue1 = 3
                                    data.StringListObj(slotRegRegKeys).SetData3(0, pID, 1, TID, 2, "aiStoryMode", 3, RelationValue1, True)
                                    data.StringListObj(slotRegRegKeys).SetData3(0, TID, 1, pID, 2, "aiStoryMode", 3, RelationValue1, True)
                                End If

                                If RelationValue1 = 3 And mutualRelation < 20 And IntentionValue < 30 Then
                                    RelationValue1 = 5
                                    data.StringListObj(slotRegRegKeys).SetData3(0, pID, 1, TID, 2, "aiStoryMode", 3, RelationValue1, True)
                                    data.StringListObj(slotRegRegKeys).SetData3(0, TID, 1, pID, 2, "aiStoryMode", 3, RelationValue1, True)
                                End If

                                If RelationValue1 = 5 And IntentionValue > 35 Then
                                    RelationValue1 = 3
                                    data.StringListObj(slotRegRegKeys).SetData3(0, pID, 1, TID, 2, "aiStoryMode", 3, RelationValue1, True)
                                    data.StringListObj(slotRegRegKeys).SetData3(0, TID, 1, pID, 2, "aiStoryMode", 3, RelationValue1, True)
                                End If

                            End If

                            Dim TmpInt As Integer
                            ' Adds the hardcoded diplomatic modifier to a roll of 0 to 19. The
                            ' roll is seeded only by GameID and pID, so it repeats on every call
                            ' for the same regime.
                            TmpInt = DrawMod.TGame.EventRelatedObj.CheckHardcoded_DiplomaticModifier(pID, TID)
                            Dim RandomNumber1 As System.Random = New System.Random(data.GameID / (pID + 1))
                            TmpInt = TmpInt + RandomNumber1.Next(0, 20)

                            ' The two checks run in sequence, so mode 1 with a total of 140 or
                            ' more passes both. For example, a modifier of 130 plus a roll of 15
                            ' gives 145, so mode 1 becomes 2 and then 3.
                            If TmpInt >= 125 And RelationValue1 = 1 Then
                                RelationValue1 = 2
                                data.StringListObj(slotRegRegKeys).SetData3(0, pID, 1, TID, 2, "aiStoryMode", 3, RelationValue1, True)
                                data.StringListObj(slotRegRegKeys).SetData3(0, TID, 1, pID, 2, "aiStoryMode", 3, RelationValue1, True)
                            End If

                            If TmpInt >= 140 And RelationValue1 = 2 Then
                                RelationValue1 = 3
                                data.StringListObj(slotRegRegKeys).SetData3(0, pID, 1, TID, 2, "aiStoryMode", 3, RelationValue1, True)
                                data.StringListObj(slotRegRegKeys).SetData3(0, TID, 1, pID, 2, "aiStoryMode", 3, RelationValue1, True)
                            End If
                        End If
                    End If

                    ' Counts the "relation" rows for pID to TID and keeps only the first. Each
                    ' later duplicate is removed, and RowNr steps back so the row that shifted
                    ' into its place is checked next.
                    iii = 0
                    For RowNr As Integer = 0 To data.StringListObj(slotRegRegKeys).Length
                        ' The For bound was fixed when the loop started, and removals shorten the
                        ' list. This guard stops reads past the current end.
                        If RowNr <= data.StringListObj(slotRegRegKeys).Length Then
                            If CInt(Val(data.StringListObj(slotRegRegKeys).Data(RowNr, 0))) = pID AndAlso CInt(Val(data.StringListObj(slotRegRegKeys).Data(RowNr, 1))) = TID Then
                                If data.StringListObj(slotRegRegKeys).Data(RowNr, 2) = "relation" Then
                                    iii = iii + 1
                                    If iii > 1 Then
                                        data.StringListObj(slotRegRegKeys).RemoveRow(RowNr)
                                        RowNr = RowNr - 1
                                    End If
                                End If
                            End If
                        End If
                    Next RowNr
                End If
            Next ii
        Next i

        'get PP
        Dim Z1, GameKey1 As Integer
        ' Sums pop and worker for every zone owned by RegimeId whose column 6 value is above 0.
        For i = 0 To data.StringListObj(slotZones).Length
            a = Val(data.StringListObj(slotZones).Data(i, 0)) 'zone id nr
            e = Val(data.StringListObj(slotZones).Data(i, 6)) 'size
            g = Val(data.StringListObj(slotZones).Data(i, 8))
            If g = RegimeId Then
                If e > 0 Then
                    GameKey1 = Val(data.StringListObj(slotZoneKeys).GetData2(0, a, 1, "pop", 2))
                    GameKey1 = GameKey1 + CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, a, 1, "worker", 2)))
                    Z1 = Z1 + GameKey1
                End If
            End If
        Next i
        ' Takes the fourth root of the total and adds 1. For example, 10000 gives
        ' sqrt(sqrt(10000)) = 10, so 11 PP; 50 gives about 2.66, which CInt rounds to 3, so 4 PP;
        ' no population still gives 1.
        Z1 = CInt(Math.Sqrt(Math.Sqrt(Z1))) + 1
        ai.AddLog("AI received " & Z1.ToString() & " extra PP.")
        data.RegimeObj(data.Turn).ResPts += Z1
        ai.AddLog("Now has: " & data.RegimeObj(data.Turn).ResPts.ToString() & " PP")
        ai.AddLog("")

        RandyNumber1 = New System.Random(data.GameID * (data.Round + data.Turn))
        ' Next(40, 100) returns 40 to 99, so the value is 4.0 to 9.9, and the assignment rounds it
        ' to an Integer from 4 to 10. The seed comes from GameID, Round and Turn, so the value is
        ' fixed for this call.
        ppMultiplier = (RandyNumber1.Next(40, 100) / 10)

        ' These flags stay set for the rest of this call. Once a card from a group is played, the
        ' other cards of that group are dropped from later passes.
        Dim PlayedAntiCasis, alreadyPlayedNoCasus_Belli As Boolean
        alreadyPlayedNoCasus_Belli = False
        PlayedAntiCasis = False

        ' Each pass rebuilds the candidates and plays at most the top one. GoOn is set again only
        ' when a card actually executes, so the loop ends when no candidate is left, the top one
        ' costs more than ResPts, or no hex of its target is found.
        Do While GoOn = True
            GoOn = False
            ActionCardList = New SimpleList
            ' Each slotAiCards row gives a card id (column 0), a minimum PP (column 1), a score
            ' logic string (column 2) and a gate logic string (column 3).
            For i = 0 To data.StringListObj(slotAiCards).Length
                a = Val(data.StringListObj(slotAiCards).Data(i, 0)) 'action card id 
                b = Val(data.StringListObj(slotAiCards).Data(i, 1)) 'min pp
                scoreLogic = data.StringListObj(slotAiCards).Data(i, 2)
                gateLogic = data.StringListObj(slotAiCards).Data(i, 3)
                'find action card
                GameKey1 = Val(data.StringListObj(slotDipCards).GetData(0, a, 7))
                CardName = data.StringListObj(slotDipCards).GetData(0, a, 1)

                ' Only cards whose target code in column 7 is 1 are considered. The multiplier
                ' lets cards costing several times the current PP be scored. For example, 20 PP
                ' with ppMultiplier 6 allows a min pp of up to 120. Actually playing still needs
                ' ResPts of at least the cost.
                If GameKey1 = 1 And data.RegimeObj(data.Turn).ResPts * ppMultiplier >= b Then
                    ' Cleared so the check further down sees -1 unless the card below is
                    ' successfully placed in the regime's hand.
                    DrawMod.TGame.EditObj.DoCardSlot = -1
                    TargetEntryID = data.StringListObj(slotDipCards).FindRow(0, a)
                    Z1 = Val(data.StringListObj(slotDipCards).Data(TargetEntryID, 7)) 'target code
                    Dim TargetOn As String = data.StringListObj(slotDipCards).Data(TargetEntryID, 6)
                    '----------------- get card --------------
                    data.AddActionCard()
                    GameKey1 = data.ActionCardCounter
                    ' TempVar0 carries the card id. The artifact section reads it back the same
                    ' way.
                    data.ActionCardObj(GameKey1).TempVar0 = a
                    Dim EvID As Integer = -1
                    If Z1 = 1 Or Z1 = 2 Then
                        EvID = DrawMod.TGame.EventRelatedObj.CheckGetEventByLib("SE_Data", 540, 0, 0)
                        data.ActionCardObj(GameKey1).AreaSlot = 0
                        data.ActionCardObj(GameKey1).AreaValue = 1
                    End If
                    data.RegimeObj(data.Turn).AddActionCard(data.ActionCardCounter)
                    ' Points DoCardSlot at the regime's ActionCardCounter, the highest index of
                    ' its hand, which the card just added occupies.
                    DrawMod.TGame.EditObj.DoCardSlot = data.RegimeObj(data.Turn).ActionCardCounter
                    data.ActionCardObj(GameKey1).PreExecuteEvent = EvID
                    EvID = DrawMod.TGame.EventRelatedObj.CheckGetEventByLib("SE_Data", 541, 0, 0)
                    data.ActionCardObj(GameKey1).ExecuteEvent = EvID
                    '------------------------ end get card ----------------
                    If (DrawMod.TGame.EditObj.DoCardSlot > -1) Then
                        'main processing
                        DrawMod.TGame.EventRelatedObj.Hardcoded_Gui_CardMapSelect(data.RegimeObj(data.Turn).ActionCardCounter)

                        ' Source flags are set once per card. The target flags below are
                        ' overwritten for each candidate regime before the logic strings run.
                        data.StringListObj(slotFlagInstructions).SetData(0, "REGID", 1, RegimeId, True)
                        data.StringListObj(slotFlagInstructions).SetData(0, "REGIMEID", 1, RegimeId, True)
                        data.StringListObj(slotFlagInstructions).SetData(0, "SOURCEREGIMEID", 1, RegimeId, True)
                        data.StringListObj(slotFlagInstructions).SetData(0, "ROUND", 1, data.Round, True)

                        'source data
                        GameKey1 = Val(data.StringListObj(slotRegimes).GetData(0, RegimeId, 2))
                        c = Val(data.StringListObj(slotCulture).GetData(0, GameKey1, 1))
                        data.StringListObj(slotFlagInstructions).SetData(0, "CULTURE", 1, c, True)
                        data.StringListObj(slotFlagInstructions).SetData(0, "CULTUREID", 1, GameKey1, True)
                        GameKey1 = data.Turn
                        data.StringListObj(slotFlagInstructions).SetData(0, "SOURCEREGIMESLOT", 1, GameKey1, True)

                        ' Scans every other slot, including 0 and 1, and keeps only those that
                        ' TempSelectable marks after the map select call.
                        For iii = 0 To data.RegimeCounter
                            If iii <> data.Turn Then
                                If data.RegimeObj(iii).TempSelectable = True Then
                                    GameKey1 = 0
                                    ' For each target zone that appears in the zone pair list, the
                                    ' count grows when the partner zone belongs to RegimeId. Only
                                    ' links where the target zone is in column 0 add the partner
                                    ' to LandBorderScore, with weight equal to the number of such
                                    ' links. For example, two rows linking target zones to own
                                    ' zone 7 give zone 7 a weight of 2.
                                    Dim LandBorderScore As SimpleList = New SimpleList
                                    For ii = 0 To data.StringListObj(slotZones).Length
                                        c = Val(data.StringListObj(slotZones).Data(ii, 0))
                                        Dim iiTest As Integer = Val(data.StringListObj(slotZones).Data(ii, 8))
                                        If iiTest = data.RegimeObj(iii).id Then
                                            For iv As Integer = 0 To data.StringListObj(StringlistIDBaseValue).Length
                                                Dim FoundZone1 As Integer = Val(data.StringListObj(StringlistIDBaseValue).Data(iv, 0))
                                                Dim FoundZone2 As Integer = Val(data.StringListObj(StringlistIDBaseValue).Data(iv, 1))
                                                If c = FoundZone1 Then
                                                    e = Val(data.StringListObj(StringlistIDBaseValue).Data(iv, 1))
                                                    f = Val(data.StringListObj(slotZones).GetData(0, e, 8))
                                                    If f = RegimeId Then
                                                        If LandBorderScore.FindNr(e, -1, -1, -1, -1, -1) = -1 Then
                                                            LandBorderScore.Add(e, 1, FoundZone1, 0, 0, 0, 0, True, False)
                                                        Else
                                                            LandBorderScore.AddWeight(e, 1, 0, 0, 0, 0, 0, True, False, False)
                                                        End If
                                                        GameKey1 += 1
                                                    End If
                                                ElseIf c = FoundZone2 Then
                                                    e = Val(data.StringListObj(StringlistIDBaseValue).Data(iv, 0))
                                                    f = Val(data.StringListObj(slotZones).GetData(0, e, 8))
                                                    If f = RegimeId Then
                                                        GameKey1 += 1
                                                    End If
                                                End If
                                            Next
                                        End If
                                    Next
                                    data.StringListObj(slotFlagInstructions).SetData(0, "TARGETLANDBORDER", 1, GameKey1, True)
                                    Dim LandBorderValue As Integer
                                    LandBorderValue = GameKey1
                                    If LandBorderScore.Counter > -1 Then
                                        ' Draws one source zone by weight with the fixed seed
                                        ' 9999. SOURCEZONEID becomes that zone's id, or -1 when
                                        ' the target has no border with RegimeId.
                                        f = LandBorderScore.GetRandomSlotbasedOnWeightWithSeed(9999)
                                        c = LandBorderScore.Id(f)
                                        Dim SourceZoneID As Integer
                                        SourceZoneID = c
                                        data.StringListObj(slotFlagInstructions).SetData(0, "SOURCEZONEID", 1, c, True)
                                    Else
                                        c = -1
                                        Dim SourceZoneID As Integer
                                        SourceZoneID = c
                                        data.StringListObj(slotFlagInstructions).SetData(0, "SOURCEZONEID", 1, c, True)
                                    End If

                                    'target data
                                    data.StringListObj(slotFlagInstructions).SetData(0, "TARGETREGIMEID", 1, data.RegimeObj(iii).id, True)

                                    GameKey1 = Val(data.StringListObj(slotRegimes).GetData(0, data.RegimeObj(iii).id, 1))
                                    data.StringListObj(slotFlagInstructions).SetData(0, "TARGETMAJOR", 1, GameKey1, True)

                                    ' Column 13 is read only when slotRegimes is wide enough to
                                    ' have it.
                                    If data.StringListObj(slotRegimes).Width >= 13 Then
                                        GameKey1 = Val(data.StringListObj(slotRegimes).GetData(0, data.RegimeObj(iii).id, 13))
                                        data.StringListObj(slotFlagInstructions).SetData(0, "TARGETREGIMEAIID", 1, GameKey1, True)
                                    End If

                                    Dim StringList1 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 306, 0, 0))
                                    GameKey1 = Val(DrawMod.TGame.Data.StringListObj(slotRegimes).GetData(0, data.RegimeObj(iii).id, 2))
                                    c = Val(DrawMod.TGame.Data.StringListObj(StringList1).GetData(0, GameKey1, 1))
                                    Dim mSubculture As Integer = 0
                                    ' Subculture comes from column 6 of the culture list when
                                    ' Designer is 199 or higher; otherwise 0 is stored.
                                    If CInt(Val(DrawMod.TGame.Data.Designer)) >= 199 Then mSubculture = Val(DrawMod.TGame.Data.StringListObj(StringList1).GetData(0, GameKey1, 6))
                                    DrawMod.TGame.Data.StringListObj(slotFlagInstructions).SetData(0, "TARGETSUBCULTURE", 1, mSubculture, True)

                                    DrawMod.TGame.Data.StringListObj(slotFlagInstructions).SetData(0, "TARGETCULTURE", 1, c, True)
                                    DrawMod.TGame.Data.StringListObj(slotFlagInstructions).SetData(0, "TARGETCULTUREID", 1, GameKey1, True)

                                    ' TARGETWAR is 1 when RegimeRel is 0, except that a type 2
                                    ' target with no dipClear value of at least 1 gives 0. Any
                                    ' nonzero RegimeRel gives 0.
                                    GameKey1 = data.RegimeObj(data.Turn).RegimeRel(iii)
                                    c = Val(data.StringListObj(slotRegimes).GetData(0, data.RegimeObj(iii).id, 1))
                                    If GameKey1 = 0 And c = 2 And CInt(Val(data.StringListObj(slotRegRegKeys).GetData3(0, RegimeId, 1, data.RegimeObj(iii).id, 2, "dipClear", 3))) < 1 Then
                                        data.StringListObj(slotFlagInstructions).SetData(0, "TARGETWAR", 1, 0, True)
                                    ElseIf GameKey1 = 0 Then
                                        data.StringListObj(slotFlagInstructions).SetData(0, "TARGETWAR", 1, 1, True)
                                    Else
                                        data.StringListObj(slotFlagInstructions).SetData(0, "TARGETWAR", 1, 0, True)
                                    End If

                                    GameKey1 = Val(data.StringListObj(slotRegimes).GetData(0, data.RegimeObj(iii).id, 1))
                                    data.StringListObj(slotFlagInstructions).SetData(0, "TARGETMAJOR", 1, GameKey1, True)

                                    GameKey1 = iii
                                    data.StringListObj(slotFlagInstructions).SetData(0, "TARGETREGIMESLOT", 1, GameKey1, True)


                                    'process
                                    GameKey1 = 0
                                    ' gateLogic acts as a gate; when it is empty, the card is always
                                    ' allowed. scoreLogic below produces the actual score.
                                    If gateLogic.Length > 0 Then
                                        GameKey1 = DrawMod.TGame.EventRelatedObj.CheckLogicStringStart(data.StringListObj(slotFlags).ID, data.StringListObj(slotFlagInstructions).ID, gateLogic, 0, Nothing)
                                    Else
                                        GameKey1 = 1
                                    End If
                                    Dim GameStrategy1 As Integer
                                    ' Same game key value that drives the free tech pacing above.
                                    GameStrategy1 = Val(data.StringListObj(slotGameKeys).GetData(0, 42, 2))
                                    If PlayedAntiCasis = True Then
                                        If a = 27 Or a = 101 Then GameKey1 = 0
                                    End If

                                    If alreadyPlayedNoCasus_Belli = True Then
                                        If a = 102 Or a = 103 Or a = 105 Or a = 106 Then GameKey1 = 0
                                    End If

                                    ' Cards 1 to 16, other than 4, 8, 12 and 16, survive only when
                                    ' the roll is 30 or less. The seed is the same for every card
                                    ' and target in one call, so they all pass or fail together.
                                    If a >= 1 And a <= 16 Then
                                        If a = 4 Or a = 8 Or a = 12 Or a = 16 Then

                                        Else
                                            Dim RandomNumber1 As System.Random = New System.Random(data.Round * data.Turn * CInt(data.GameID / 50000))
                                            If RandomNumber1.Next(0, 100) > 30 Then GameKey1 = 0
                                        End If
                                    End If

                                    If a = 102 Or a = 103 Or a = 105 Or a = 106 Then
                                        ' These four cards survive only when a roll of 1 to 99 is
                                        ' at most Min(10, strategy) + strategy. For example,
                                        ' strategy 20 gives 30, strategy 5 gives 10, and strategy
                                        ' 0 gives 0, so they never pass.
                                        Dim RandomNumber1 As System.Random = New System.Random(3 * data.Round * (11 * data.Turn) * CInt(data.GameID / 60220))
                                        If RandomNumber1.Next(1, 100) > Min(10, GameStrategy1) + GameStrategy1 Then GameKey1 = 0
                                    End If

                                    If GameKey1 > 0 Then
                                        ' The gate only admits the card. The score it is ranked by
                                        ' comes from scoreLogic.
                                        GameKey1 = DrawMod.TGame.EventRelatedObj.CheckLogicStringStart(data.StringListObj(slotFlags).ID, data.StringListObj(slotFlagInstructions).ID, scoreLogic, 0, Nothing)
                                        ' Targets without a land border keep a fifteenth of the
                                        ' score, rounded to Integer. The four cards above get
                                        ' nothing for such a target.
                                        If LandBorderValue < 1 Then
                                            GameKey1 = GameKey1 / 15
                                            If a = 102 Or a = 103 Or a = 105 Or a = 106 Then GameKey1 = 0
                                        End If

                                        ' The score must beat a fresh random threshold from 2 to
                                        ' 24. Entries store the card id, the score as weight, the
                                        ' target slot in Data1, the minimum PP in Data2 and the
                                        ' card id again in Data3.
                                        If GameKey1 > DrawMod.RandyNumber.Next(2, 25) Then
                                            ai.AddLog("Could play " & CardName & " on " & data.RegimeObj(iii).Name & ".")
                                            ActionCardList.Add(a, GameKey1, iii, b, a, 0, 0, True, True)
                                        End If

                                    End If 'gamekey1 > 0
                                End If
                            End If
                        Next iii
                    End If
                    ' Removes the temporary scoring card, the last one added, so the global card
                    ' list returns to its earlier size.
                    DrawMod.TGame.EditObj.DoCardSlot = -1
                    data.RemoveActionCard(data.ActionCardCounter, False)
                End If
            Next
            'play card
            ActionCardList.ReverseSort()
            If ActionCardList.Counter > -1 Then
                ' Data2 holds the card's minimum PP, which is also the amount deducted when the
                ' card is played.
                If data.RegimeObj(data.Turn).ResPts >= ActionCardList.Data2(0) Then  'pp cost
                    'forward new area if necessary
                    DrawMod.TGame.EditObj.AreaX = -1
                    For ii = 0 To data.MapObj(0).MapWidth
                        For iii = 0 To data.MapObj(0).MapHeight
                            If data.MapObj(0).HexObj(ii, iii).Regime = ActionCardList.Data1(0) Then
                                DrawMod.TGame.EditObj.AreaX = ii
                                DrawMod.TGame.EditObj.AreaY = iii
                                DrawMod.TGame.SelectX = ii
                                DrawMod.TGame.SelectY = iii
                                Exit For
                            End If
                        Next
                    Next
                    If DrawMod.TGame.EditObj.AreaX > -1 Then
                        'execute
                        GoOn = True
                        Dim ExecuteEvent As Integer
                        ExecuteEvent = DrawMod.TGame.EventRelatedObj.CheckGetEventByLib("SE_Data", 541, 0, 0)
                        ' A fresh card is built for the real play. Unlike the scoring card, it has
                        ' no pre-execute event.
                        data.AddActionCard()
                        GameKey1 = data.ActionCardCounter
                        data.ActionCardObj(GameKey1).TempVar0 = ActionCardList.Data3(0) 'AI card id
                        data.ActionCardObj(GameKey1).ExecuteEvent = ExecuteEvent

                        TargetEntryID = data.StringListObj(slotDipCards).FindRow(0, ActionCardList.Data3(0))
                        Z1 = Val(data.StringListObj(slotDipCards).Data(TargetEntryID, 7))
                        If Z1 = 1 Or Z1 = 2 Then
                            data.ActionCardObj(GameKey1).AreaSlot = 0
                            data.ActionCardObj(GameKey1).AreaValue = 1
                        End If
                        data.RegimeObj(data.Turn).AddActionCard(data.ActionCardCounter)
                        DrawMod.TGame.EditObj.DoCardSlot = data.RegimeObj(data.Turn).ActionCardCounter
                        data.RegimeObj(data.Turn).ResPts -= ActionCardList.Data2(0)

                        'start prepare stringlist
                        For iii = 0 To data.RegimeCounter
                            If iii <> data.Turn Then
                                If iii = ActionCardList.Data1(0) Then
                                    data.StringListObj(slotFlagInstructions).SetData(0, "TARGETREGIMEID", 1, data.RegimeObj(iii).id, True)

                                    GameKey1 = Val(data.StringListObj(slotRegimes).GetData(0, data.RegimeObj(iii).id, 1))
                                    data.StringListObj(slotFlagInstructions).SetData(0, "TARGETMAJOR", 1, GameKey1, True)

                                    If data.StringListObj(slotRegimes).Width >= 13 Then
                                        GameKey1 = Val(data.StringListObj(slotRegimes).GetData(0, data.RegimeObj(iii).id, 13))
                                        data.StringListObj(slotFlagInstructions).SetData(0, "TARGETREGIMEAIID", 1, GameKey1, True)
                                    End If
                                    Dim StringList1 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 306, 0, 0))
                                    GameKey1 = Val(DrawMod.TGame.Data.StringListObj(slotRegimes).GetData(0, data.RegimeObj(iii).id, 2))
                                    c = Val(DrawMod.TGame.Data.StringListObj(StringList1).GetData(0, GameKey1, 1))
                                    DrawMod.TGame.Data.StringListObj(slotFlagInstructions).SetData(0, "TARGETCULTURE", 1, c, True)
                                    DrawMod.TGame.Data.StringListObj(slotFlagInstructions).SetData(0, "TARGETCULTUREID", 1, GameKey1, True)

                                    GameKey1 = data.RegimeObj(data.Turn).RegimeRel(iii)
                                    c = Val(data.StringListObj(slotRegimes).GetData(0, data.RegimeObj(iii).id, 1))
                                    If GameKey1 = 0 And c = 2 And CInt(Val(data.StringListObj(slotRegRegKeys).GetData3(0, RegimeId, 1, data.RegimeObj(iii).id, 2, "dipClear", 3))) < 1 Then
                                        data.StringListObj(slotFlagInstructions).SetData(0, "TARGETWAR", 1, 0, True)
                                    ElseIf GameKey1 = 0 Then
                                        data.StringListObj(slotFlagInstructions).SetData(0, "TARGETWAR", 1, 1, True)
                                    Else
                                        data.StringListObj(slotFlagInstructions).SetData(0, "TARGETWAR", 1, 0, True)
                                    End If

                                    GameKey1 = Val(data.StringListObj(slotRegimes).GetData(0, data.RegimeObj(iii).id, 1))
                                    data.StringListObj(slotFlagInstructions).SetData(0, "TARGETMAJOR", 1, GameKey1, True)

                                    GameKey1 = iii
                                    data.StringListObj(slotFlagInstructions).SetData(0, "TARGETREGIMESLOT", 1, GameKey1, True)

                                    c = 0
                                    ' SOURCEAI is set only for the real play, never during
                                    ' scoring.
                                    If data.RegimeObj(data.Turn).AI = True Then c = 1
                                    data.StringListObj(slotFlagInstructions).SetData(0, "SOURCEAI", 1, c, True)
                                End If
                            End If
                        Next iii

                        ' If the name lookup for the target slot throws, the line is logged
                        ' without the target.
                        Try
                            ai.AddLog("Played card: ID#" & ActionCardList.Data3(0).ToString() & " : " & data.StringListObj(slotDipCards).GetData(0, ActionCardList.Data3(0), 1) & " on: " & data.RegimeObj(ActionCardList.Data1(0)).Name)
                        Catch
                            ai.AddLog("Played card: ID#" & ActionCardList.Data3(0).ToString() & " : " & data.StringListObj(slotDipCards).GetData(0, ActionCardList.Data3(0), 1))
                        End Try

                        'execute
                        DrawMod.TGame.EventRelatedObj.DoCheckSpecificEvent(ExecuteEvent, ActionCardList.Data3(0), -1, -1, -1, 0, 0, 0, 0, False)
                        DrawMod.TGame.EventRelatedObj.IO_AddClear()

                        If ActionCardList.Data3(0) = 101 Or ActionCardList.Data3(0) = 27 Then PlayedAntiCasis = True
                        If ActionCardList.Data3(0) = 102 Or ActionCardList.Data3(0) = 103 Or ActionCardList.Data3(0) = 105 Or ActionCardList.Data3(0) = 106 Then alreadyPlayedNoCasus_Belli = True


                        ' Super admin runs also append a per-play line to a separate log. Any
                        ' failure while building it is ignored so that play continues.
                        If DrawMod.TGame.SuperAdminRights Then
                            Try
                                Dim mRelationRegimeMajor As Integer = Val(data.StringListObj(slotRegimes).GetData(0, data.RegimeObj(ActionCardList.Data1(0)).id, 1))
                                Dim mRelationValue2 As Integer = Val(data.StringListObj(slotRegRegKeys).GetData3(0, data.RegimeObj(data.Turn).id, 1, data.RegimeObj(ActionCardList.Data1(0)).id, 2, "relation", 3))
                                Dim newIntention1 As Integer = Val(data.StringListObj(slotRegRegKeys).GetData3(0, data.RegimeObj(data.Turn).id, 1, data.RegimeObj(ActionCardList.Data1(0)).id, 2, "aiIntention", 3))
                                Dim newStoryMode1 As Integer = Val(data.StringListObj(slotRegRegKeys).GetData3(0, data.RegimeObj(data.Turn).id, 1, data.RegimeObj(ActionCardList.Data1(0)).id, 2, "aiStoryMode", 3))
                                ai.AppendLog("CardsPlayedDuringGame", "Round#" & data.Round.ToString & " .... " & data.RegimeObj(data.Turn).Name & " [#" & data.Turn.ToString & "] played '" & data.StringListObj(slotDipCards).GetData(0, ActionCardList.Data3(0), 1) & "' [#" & ActionCardList.Data3(0).ToString & "] on: " & data.RegimeObj(ActionCardList.Data1(0)).Name & " [#" & ActionCardList.Data1(0).ToString & "]" & " ..... Relation=" & mRelationValue2.ToString & " .... Intention=" & newIntention1.ToString & " .... RegType=" & mRelationRegimeMajor.ToString & " .... StoryMode=" & newStoryMode1.ToString)
                            Catch
                            End Try
                        End If
                        ' Discards the card played this pass, taken as the last entry in the
                        ' global card list.
                        data.RemoveActionCard(data.ActionCardCounter, False)
                    End If
                    ' Selection is reset after every affordable pass, whether or not a hex was
                    ' found.
                    DrawMod.TGame.SelectX = -1
                    DrawMod.TGame.EditObj.AreaX = -1
                End If
            End If
        Loop

        ' Artifact cards are handled only when Designer is 97 or higher.
        If CInt(Val(data.Designer)) >= 97 Then

            ai.AddLog(" ")
            ai.AddLog("--- now look at Artifact Cards ---")
            ai.AddLog(" ")
            'now look at specific actionCards
            For i = data.RegimeObj(data.Turn).ActionCardCounter To 0 Step -1
                a = data.ActionCardObj(data.RegimeObj(data.Turn).ActionCard(i)).TempVar0
                c = Val(data.StringListObj(slotCards).GetData(0, a, 12))
                ' Only cards whose slotCards column 12 is 999 are played, and only when ResPts
                ' covers their own PPCost.
                If c = 999 AndAlso data.RegimeObj(data.Turn).ResPts >= data.ActionCardObj(data.RegimeObj(data.Turn).ActionCard(i)).PPCost Then

                    Z1 = Val(data.StringListObj(slotCards).GetData(0, a, 7))
                    ' Target type 2 picks one of the regime's zones. The zone's column 6 value is
                    ' used as a location ID, and the zone is kept only when that location's hex
                    ' has area code 0 set to 1.
                    If Z1 = 2 Then
                        'targetcard is zone
                        DrawMod.TGame.EditObj.DoCardSlot = i
                        DrawMod.TGame.EventRelatedObj.Hardcoded_Gui_CardMapSelect(i)
                        ActionCardList = New SimpleList
                        For iii = 0 To data.StringListObj(slotZones).Length
                            c = Val(data.StringListObj(slotZones).Data(iii, 0))
                            h = Val(data.StringListObj(slotZones).Data(iii, 6))
                            f = Val(data.StringListObj(slotZones).Data(iii, 8))
                            If f = RegimeId Then
                                If h > 0 Then
                                    Dim ZoneLocation As Integer = DrawMod.TGame.HandyFunctionsObj.GetLocationByID(h)
                                    If ZoneLocation > -1 AndAlso data.MapObj(0).HexObj(data.LocObj(ZoneLocation).X, data.LocObj(ZoneLocation).Y).AreaCode(0) = 1 Then
                                        Dim PopSack, PopLoyl As Integer
                                        PopLoyl = Val(data.StringListObj(slotZoneKeys).GetData2(0, c, 1, "popLoyalty", 2))
                                        PopSack = Val(data.StringListObj(slotZoneKeys).GetData2(0, c, 1, "pop", 2))
                                        ' Workers count five times, and loyalty is applied twice,
                                        ' which is the same as multiplying by loyalty squared. For
                                        ' example, pop 200, 10 workers and loyalty 80 give 250,
                                        ' then 200, then 160.
                                        PopSack = PopSack + CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, c, 1, "worker", 2))) * 5
                                        PopSack = PopSack * PopLoyl / 100
                                        PopSack = PopSack * PopLoyl / 100
                                        ActionCardList.Add(c, PopSack, data.LocObj(ZoneLocation).X, data.LocObj(ZoneLocation).Y, 0, 0, 0, True, False)
                                    End If
                                End If
                            End If
                        Next
                        ' The top entry supplies ZONEID, and its stored X and Y become the
                        ' selected hex before PlayCard runs.
                        ActionCardList.ReverseSortHighSpeed(False)
                        If ActionCardList.Counter > -1 Then
                            data.StringListObj(slotFlagInstructions).SetData(0, "ZONEID", 1, ActionCardList.Id(0), True)
                            DrawMod.TGame.SelectX = ActionCardList.Data1(0)
                            DrawMod.TGame.SelectY = ActionCardList.Data2(0)
                            Dim ExecuteEvent As Integer = DrawMod.TGame.EventRelatedObj.CheckGetEventByLib("SE_Data", 541, 0, 0)
                            data.ActionCardObj(data.RegimeObj(data.Turn).ActionCard(i)).ExecuteEvent = ExecuteEvent
                            ai.AddLog("Played card: ID#" & a.ToString() & ", " & data.ActionCardObj(data.RegimeObj(data.Turn).ActionCard(i)).Title & ", on zone " & data.StringListObj(slotZones).GetData(0, ActionCardList.Id(0), 7))
                            DrawMod.TGame.ProcessingObj.PlayCard(data.Turn, i, False)
                            DrawMod.TGame.EventRelatedObj.IO_AddClear()
                        End If
                    End If

                    ' Target type 5 picks a unit that is selectable for the card and has a
                    ' historical entry.
                    If Z1 = 5 Then
                        'targetcard is unit
                        DrawMod.TGame.EditObj.DoCardSlot = i
                        DrawMod.TGame.EventRelatedObj.Hardcoded_Gui_CardMapSelect(i)
                        ActionCardList = New SimpleList
                        For iii = 0 To data.UnitCounter
                            If data.UnitObj(iii).TempUnitSelectable = True Then
                                Dim ubUnits As Integer = 1
                                h = data.UnitObj(iii).Historical
                                If h > -1 Then
                                    For ii = 0 To data.HistoricalUnitObj(h).HisVarCount
                                        ' Each historical variable with a type from 101 to 999999
                                        ' and a positive value adds 1 to the divisor, which starts
                                        ' at 1.
                                        If data.HistoricalUnitObj(h).HisVarType(ii) > 100 And data.HistoricalUnitObj(h).HisVarType(ii) <= 999999 AndAlso data.HistoricalUnitObj(h).HisVarValue(ii) > 0 Then ubUnits += 1
                                    Next
                                    ' Power is split across that divisor and cut to a tenth when
                                    ' the art percentage is above 20. For example, power 600 with
                                    ' two such variables gives 200, or 20 with art above 20
                                    ' percent.
                                    c = DrawMod.TGame.HandyFunctionsObj.GetPower(iii, data.Turn, False, False, True, -1, False, False)
                                    c = c / ubUnits
                                    If DrawMod.TGame.HandyFunctionsObj.GetArtPercent(iii, False) > 20 Then c = c / 10
                                    ActionCardList.Add(iii, c, 0, 0, 0, 0, 0, True, False)
                                End If
                            End If
                        Next
                        ActionCardList.ReverseSortHighSpeed(False)
                        If ActionCardList.Counter > -1 Then
                            ' The chosen unit's historical ID goes into HISID, and the unit is
                            ' marked selected before PlayCard.
                            c = data.UnitObj(ActionCardList.Id(0)).Historical
                            h = data.HistoricalUnitObj(c).ID
                            DrawMod.TGame.EditObj.UnitSelected = ActionCardList.Id(0)
                            data.StringListObj(slotFlagInstructions).SetData(0, "HISID", 1, h, True)
                            Dim ExecuteEvent As Integer = DrawMod.TGame.EventRelatedObj.CheckGetEventByLib("SE_Data", 541, 0, 0)
                            ai.AddLog("Played card: ID#" & a.ToString() & ", " & data.ActionCardObj(data.RegimeObj(data.Turn).ActionCard(i)).Title & ", on unit " & data.UnitObj(ActionCardList.Id(0)).Name)
                            DrawMod.TGame.ProcessingObj.PlayCard(data.Turn, i, False)
                            DrawMod.TGame.EventRelatedObj.IO_AddClear()
                        End If
                    End If
                End If

            Next i
        End If

        ' Writes the log collected during this call under the Z00 name.
        ai.WriteLog(Z00)

    End Sub


End Class
