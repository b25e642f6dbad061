' Decides in combat whether leaders tied to a fighting unit or a lost hex are killed, and prepares
' both sides before combat resolves. PersonalCombatRoll walks from a unit up to its HQ-level and
' corps-level commanders and may roll each one's skill against a random bar. When a hex is lost it
' also rolls the location's leader and, at the capital, the capital leaders. Deaths are written
' back into the leader string list, and the gathered text goes into the combat sentence and a
' detailed report. PreCombatCall blocks retreats for some defenders, tops up IRdn from a regime
' tech row, and hands unit features from historical variables to individual combat entries.
Partial Public Class CustomCombatCalls


    ''' <summary>
    ''' unr is the unit index and may be -1. An inr above -1 selects front-line death wording.
    ''' unitLossCheck forces a roll for a commander who is the unit itself. hexLossCheck enables the
    ''' location and capital checks. randomizedDiff widens the random bar that a skill pool must
    ''' reach.
    ''' </summary>
    Public Sub PersonalCombatRoll(ByRef cc As CombatClass, ByVal game As GameClass, ByVal unr As Integer, ByVal inr As Integer, ByVal randomizedDiff As Integer, ByVal wasKilledByString As String, ByVal unitLossCheck As Boolean, ByVal hexLossCheck As Boolean)
        'Choose key people and then roll.

        If cc.previewMode = True Then
            Exit Sub
        End If

        Dim hisid As Integer = -1
        Dim his_personID As Integer
        Dim superiorHqUnit As Integer
        Dim hqcomm As Boolean
        Dim corpscomm As Boolean
        Dim hqPersonID As Integer
        Dim hqUnit As Integer
        Dim hqHis As Integer
        Dim corpsUnit As Integer = -1
        Dim regid As Integer = -1

        ' With unr = -1 both hisid and regid stay -1, so neither commander block below can run;
        ' only the hex check, which sets regid itself, can still act.
        his_personID = -1
        If unr > -1 Then
            hisid = game.Data.UnitObj(unr).Historical
            regid = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).id
            If hisid > -1 Then his_personID = game.Data.HistoricalUnitObj(hisid).ID
        End If

        hqPersonID = -1
        Dim logReason As String = Nothing
        Dim sfr As Integer
        Dim corpsHis As Integer
        Dim corpsPersonID As Integer = -1
        corpsHis = -1
        hqHis = -1
        hqUnit = -1
        hqcomm = False
        corpscomm = False
        superiorHqUnit = -1

        'Make sure no hq checks are done in this case:
        If cc.CombatType2 = 16 Or cc.CombatType = 13 Or cc.CombatType = 5 Then
            hexLossCheck = False
        End If

        'Check if Force or Unit was lost and find out if it was an HQ
        If hisid > -1 Then
            If game.Data.HistoricalUnitObj(hisid).Type = 8 Then
                corpscomm = True
                corpsPersonID = his_personID
                corpsUnit = unr
                corpsHis = hisid
            ElseIf game.Data.UnitObj(unr).IsHQ = True Then
                hqcomm = True
                hqPersonID = his_personID
                hqUnit = unr
                hqHis = hisid
            End If
        End If

        'Establish who is in charge along the chain of command in case no leader is available
        If hqPersonID > 0 Then
            superiorHqUnit = game.Data.UnitObj(hqUnit).HQ
            If superiorHqUnit > -1 Then
                corpsUnit = superiorHqUnit
                corpsHis = game.Data.UnitObj(corpsUnit).Historical
                corpsPersonID = game.Data.HistoricalUnitObj(corpsHis).ID
            End If
        ElseIf corpsPersonID <= 0 AndAlso unr > -1 AndAlso game.Data.UnitObj(unr).HQ > -1 Then
            hqUnit = game.Data.UnitObj(unr).HQ
            hqHis = game.Data.UnitObj(hqUnit).Historical
            hqPersonID = game.Data.HistoricalUnitObj(hqHis).ID
            If hqUnit > -1 Then
                hqHis = game.Data.UnitObj(hqUnit).Historical
                If game.Data.HistoricalUnitObj(hqHis).Type = 8 Then
                    corpsUnit = hqUnit
                    corpsHis = game.Data.UnitObj(corpsUnit).Historical
                    corpsPersonID = game.Data.HistoricalUnitObj(corpsHis).ID

                    hqUnit = -1
                    hqPersonID = -1
                    hqHis = -1
                End If
                ' Only reached when the direct HQ was not type 8, so the corps level is the next
                ' HQ up.
                If hqUnit > -1 Then
                    corpsUnit = game.Data.UnitObj(hqUnit).HQ
                    If corpsUnit > -1 Then
                        corpsHis = game.Data.UnitObj(corpsUnit).Historical
                        corpsPersonID = game.Data.HistoricalUnitObj(corpsHis).ID
                    End If
                End If
            End If
        End If

        Dim persG2 As Integer
        Dim zoneDataVarID As Integer
        Dim sl_tempLog As String = ""
        Dim NumbOfSF As Integer
        Dim chance As String
        Dim slh As Integer
        Dim sl_rdn As Integer
        Dim pool As Integer
        Dim sl_BF As String
        Dim sl_fn As String
        Dim sl_master As String
        Dim UTL As Integer
        Dim persR As Integer
        Dim persSfx As Integer
        Dim locID As Integer
        Dim regimeID As Integer
        Dim capitalLoc As Integer
        Dim capitalLocId As Integer
        Dim lockID As Integer
        Dim stateID As Integer
        Dim deathBar As Integer
        Dim locLeaderRow As Integer
        Dim leaderRoll As Integer
        Dim locLeader As Integer
        Dim leaderCommand As Integer
        Dim leader_id As Integer
        Dim persRow As Integer
        Dim sl_logstring As String
        Dim i As Integer

        'Find out if the unit has a higher troop leader worth evaluating for a skill check
        If hqPersonID > 0 Then
            ' Looks for the leader whose columns 5, 6 and 7 match this regime id, the value 3 and
            ' the HQ person id, and returns column 0. A result of 0 or less means no such leader
            ' is attached.
            UTL = game.Data.StringListObj(slotLeaders).GetData3(5, regid, 6, 3, 7, hqPersonID, 0)

            If UTL > 0 Then
                'Find out how many SFs the unit has - not weighted dependent on SF type!
                NumbOfSF = 0
                For persR = 0 To game.Data.UnitCounter 'loop through the units
                    ' And binds tighter than Or here, so this reads as (under the HQ and not
                    ' hqcomm) or (is the HQ and hqcomm).
                    If game.Data.UnitObj(persR).HQ = hqUnit And hqcomm = False Or persR = hqUnit And hqcomm = True Then
                        For persSfx = 0 To game.Data.UnitObj(persR).SFCount 'how many SFs are in the unit
                            sfr = game.Data.UnitObj(persR).SFList(persSfx)
                            NumbOfSF += game.Data.SFObj(sfr).Qty
                        Next
                    End If
                Next
                ' Column 46 of the leader row acts as a threshold that must beat a draw of 1 to 99
                ' when the unit is not the HQ itself.
                chance = game.Data.StringListObj(slotLeaders).GetData(0, UTL, 46)
                slh = game.Data.StringListObj(slotLeaders).FindRow(0, UTL) 'for writing in what happened

                ' Parsed as (low draw and (hqcomm or chance beats draw)) or (unitLossCheck and
                ' hqcomm). With 5 soldiers the draw is 0 to 49, so 11 of 50 values pass, which is
                ' 22%. With 0 soldiers Next(0, 0) returns 0, so the first test always passes.
                If DrawMod.RandyNumber.Next(0, NumbOfSF * 10) <= 10 And (hqcomm = True Or chance > DrawMod.RandyNumber.Next(1, 100)) Or unitLossCheck = True And hqcomm = True Then

                    ' The skill roll result is the pool compared against the death bar below; a
                    ' higher pool means better survival.
                    pool = game.EventRelatedObj.CheckHardcoded_SkillRoll(UTL, 10, False, 0, True, False, False, False, False) 'how many dice should be rolled

                    'Add Weight to laeder
                    SL.AddWeight(UTL, 1, 10, 0, 0, 0, 0, True, True, False)
                    ' With randomizedDiff = 30 the bar is 70 to 99; with 0 it is always 70. A pool
                    ' below the bar kills the leader.
                    sl_rdn = DrawMod.RandyNumber.Next(0, randomizedDiff) + 70 'unit rating is random thrown against a bar
                    If pool < sl_rdn Then
                        'start writing back into the leaderlist, killing that leader
                        sl_BF = game.Data.StringListObj(slotLeaders).GetData(0, UTL, 3)
                        sl_master = game.Data.StringListObj(slotLeaders).GetData(0, UTL, 4)
                        sl_fn = game.EventRelatedObj.Helper_GetCharacterJobTitle(UTL, False, False)

                        ' A unit still in the fight gets front-line wording, and a destroyed unit
                        ' gets destruction wording. When neither holds, nothing joins sl_tempLog
                        ' and the message below reuses the current logReason.
                        If inr > -1 Then
                            If sl_tempLog.Length > 0 Then
                                sl_tempLog += " "
                            End If
                            logReason = sl_fn & " " & sl_BF & " " & sl_master & " was killed in action during fighting in the front line."
                            sl_tempLog += logReason

                            game.EventRelatedObj.AddLeaderTempLog(UTL, logReason)

                        ElseIf unitLossCheck = True Then
                            If sl_tempLog.Length > 0 Then
                                sl_tempLog += " "
                            End If
                            logReason = sl_fn & " " & sl_BF & " " & sl_master & " was killed in action during the destruction of " & game.Data.UnitObj(unr).Name & "."
                            sl_tempLog += logReason

                            game.EventRelatedObj.AddLeaderTempLog(UTL, logReason)
                        End If
                        'EVENT MESSAGE
                        game.EventRelatedObj.Helper_AddMessageToUpcomingOrCurrentUDS(regid, "Leader KIA", logReason, UTL, DetailType.CharacterDeath)

                        ' Historical variable 61 of the HQ is cleared whether the leader dies or
                        ' survives destruction.
                        game.Data.HistoricalUnitObj(hqHis).SetHisVarValue(61, 0)

                        game.EventRelatedObj.HelperResetAdvisorFor(UTL, False, regid)

                        ' Zeroing columns 5 to 7 detaches the leader from regime, role and person,
                        ' so later GetData3 lookups no longer find them. Columns 25 and 26 record
                        ' the round and the regime id of the death.
                        game.Data.StringListObj(slotLeaders).Data(slh, 5) = "0"
                        game.Data.StringListObj(slotLeaders).Data(slh, 6) = "0"
                        game.Data.StringListObj(slotLeaders).Data(slh, 7) = "0"
                        game.Data.StringListObj(slotLeaders).Data(slh, 25) = game.Data.Round.ToString
                        game.Data.StringListObj(slotLeaders).Data(slh, 26) = regid.ToString

                        game.EventRelatedObj.Helper_RemoveAllTraceOfLeader(UTL)

                        ResetUtemp123(cc)

                    ElseIf unitLossCheck = True And hqcomm = True Then 'leader survived
                        'EVENT MESSAGE
                        game.EventRelatedObj.Helper_AddMessageToUpcomingOrCurrentUDS(regid, "Leader Survived Unit Destruction", logReason, UTL, DetailType.CharacterNews)

                        ' A survivor keeps the regime in column 5 but gets role 1 and no person,
                        ' so the role-3 lookup for this HQ no longer matches.
                        game.Data.HistoricalUnitObj(hqHis).SetHisVarValue(61, 0)
                        game.Data.StringListObj(slotLeaders).Data(slh, 6) = "1"
                        game.Data.StringListObj(slotLeaders).Data(slh, 7) = "0"

                    End If

                ElseIf unitLossCheck = True And hqcomm = True Then 'leader survived
                    'EVENT MESSAGE
                    game.EventRelatedObj.Helper_AddMessageToUpcomingOrCurrentUDS(regid, "Leader Survived Unit Destruction", logReason, UTL, DetailType.CharacterNews)

                    game.Data.HistoricalUnitObj(hqHis).SetHisVarValue(61, 0)
                    game.Data.StringListObj(slotLeaders).Data(slh, 6) = "1"
                    game.Data.StringListObj(slotLeaders).Data(slh, 7) = "0"
                End If
            End If
        End If

        'Find out if the HQ has a lower troop leader worth evaluating for a skill check
        If corpsPersonID > 0 Then
            ' Same lookup as for the HQ level, but with role value 4 and the corps person id.
            UTL = game.Data.StringListObj(slotLeaders).GetData3(5, regid, 6, 4, 7, corpsPersonID, 0)
            If UTL > 0 Then
                ' When the corps commander was the unit itself, only its own SFs count. Otherwise
                ' the count covers units directly under the corps plus units whose HQ reports to
                ' the corps, two levels deep.
                NumbOfSF = 0
                For persR = 0 To game.Data.UnitCounter 'loop through the units
                    If game.Data.UnitObj(persR).HQ = corpsUnit And corpscomm = False Or persR = corpsUnit And corpscomm = True Then
                        For persSfx = 0 To game.Data.UnitObj(persR).SFCount 'how many SFs are in the unit
                            sfr = game.Data.UnitObj(persR).SFList(persSfx)
                            NumbOfSF += game.Data.SFObj(sfr).Qty
                        Next
                    ElseIf (game.Data.UnitObj(persR).HQ > -1 AndAlso game.Data.UnitObj(game.Data.UnitObj(persR).HQ).HQ = corpsUnit) Then
                        persG2 = game.Data.UnitObj(game.Data.UnitObj(persR).HQ).HQ
                        For persSfx = 0 To game.Data.UnitObj(persR).SFCount 'how many SFs are in the unit
                            sfr = game.Data.UnitObj(persR).SFList(persSfx)
                            NumbOfSF += game.Data.SFObj(sfr).Qty
                        Next
                    End If
                Next
                chance = game.Data.StringListObj(slotLeaders).GetData(0, UTL, 46)
                slh = game.Data.StringListObj(slotLeaders).FindRow(0, UTL) 'for writing in what happened

                ' Stricter than the HQ test: with 5 soldiers only draws 0 to 5 of 0 to 49 pass,
                ' which is 12%. A destroyed corps unit still always rolls.
                If DrawMod.RandyNumber.Next(0, NumbOfSF * 10) <= 5 And (corpscomm = True Or chance > DrawMod.RandyNumber.Next(1, 100)) Or unitLossCheck = True And corpscomm = True Then

                    pool = game.EventRelatedObj.CheckHardcoded_SkillRoll(UTL, 10, False, 0, True, False, False, False, False) 'how many dice should be rolled

                    'Add Weight to laeder

                    SL.AddWeight(UTL, 1, 10, 0, 0, 0, 0, True, True, False)
                    ' The bar is drawn anew, independent of the HQ-level roll.
                    sl_rdn = DrawMod.RandyNumber.Next(0, randomizedDiff) + 70 'unit rating is random thrown against a bar
                    If pool < sl_rdn Then
                        'start writing back into the leaderlist, killing that leader
                        sl_BF = game.Data.StringListObj(slotLeaders).GetData(0, UTL, 3)
                        sl_master = game.Data.StringListObj(slotLeaders).GetData(0, UTL, 4)
                        sl_fn = game.EventRelatedObj.Helper_GetCharacterJobTitle(UTL, False, False)

                        If inr > -1 Then
                            If sl_tempLog.Length > 0 Then
                                sl_tempLog += " "
                            End If
                            logReason = sl_fn & " " & sl_BF & " " & sl_master & " was killed in action during fighting in the front line."
                            sl_tempLog += logReason

                            game.EventRelatedObj.AddLeaderTempLog(UTL, logReason)

                        ElseIf unitLossCheck = True Then
                            If sl_tempLog.Length > 0 Then
                                sl_tempLog += " "
                            End If
                            logReason = sl_fn & " " & sl_BF & " " & sl_master & " was killed in action during the destruction of " & game.Data.UnitObj(unr).Name & "."
                            sl_tempLog += logReason

                            game.EventRelatedObj.AddLeaderTempLog(UTL, logReason)
                        End If
                        'EVENT MESSAGE
                        game.EventRelatedObj.Helper_AddMessageToUpcomingOrCurrentUDS(regid, "Leader KIA", logReason, UTL, DetailType.CharacterDeath)

                        ' Clears historical variable 61 on the corps commander's historical.
                        game.Data.HistoricalUnitObj(corpsHis).SetHisVarValue(61, 0)

                        game.EventRelatedObj.HelperResetAdvisorFor(UTL, False, regid)

                        game.Data.StringListObj(slotLeaders).Data(slh, 5) = "0"
                        game.Data.StringListObj(slotLeaders).Data(slh, 6) = "0"
                        game.Data.StringListObj(slotLeaders).Data(slh, 7) = "0"
                        game.Data.StringListObj(slotLeaders).Data(slh, 25) = game.Data.Round.ToString
                        game.Data.StringListObj(slotLeaders).Data(slh, 26) = regid.ToString

                        game.EventRelatedObj.Helper_RemoveAllTraceOfLeader(UTL)

                        ResetUtemp123(cc)

                    ElseIf unitLossCheck = True And corpscomm = True Then 'leader survived
                        'EVENT MESSAGE
                        game.EventRelatedObj.Helper_AddMessageToUpcomingOrCurrentUDS(regid, "Leader Survived Unit Destruction", logReason, UTL, DetailType.CharacterNews)

                        ' A surviving corps leader gets role 1 and loses its person link, as at
                        ' the HQ level.
                        game.Data.HistoricalUnitObj(corpsHis).SetHisVarValue(61, 0)
                        game.Data.StringListObj(slotLeaders).Data(slh, 6) = "1"
                        game.Data.StringListObj(slotLeaders).Data(slh, 7) = "0"

                    End If


                ElseIf unitLossCheck = True And corpscomm = True Then 'leader survived
                    'EVENT MESSAGE
                    game.EventRelatedObj.Helper_AddMessageToUpcomingOrCurrentUDS(regid, "Leader Survived Unit Destruction", logReason, UTL, DetailType.CharacterNews)

                    game.Data.HistoricalUnitObj(corpsHis).SetHisVarValue(61, 0)
                    game.Data.StringListObj(slotLeaders).Data(slh, 6) = "1"
                    game.Data.StringListObj(slotLeaders).Data(slh, 7) = "0"
                End If 'chance killed
            End If 'UTL > 0
        End If
        'see if Leader is captured inside a lost Hex
        If hexLossCheck = True Then
            ' In the lost-hex case the losing unit is on the defending side, so regid is reset to
            ' the defender's regime id even if unr was -1.
            regimeID = cc.DefenderRegime 'If hexlosschecktrue, unit is defendant one, so get regime of defender

            regid = game.Data.RegimeObj(regimeID).id
            ' Only hexes that hold a location have a local leader or can be the capital.
            locID = game.Data.MapObj(0).HexObj(cc.TargetX, cc.TargetY).Location
            If locID > -1 Then
                lockID = game.Data.LocObj(locID).ID
                ' Column 12 of the regime row holds the capital's location ID. GetLocationByID
                ' turns it into an index so it can be compared with locID.
                capitalLocId = Val(game.Data.StringListObj(slotRegimes).GetData(0, regid, 12))
                capitalLoc = game.HandyFunctionsObj.GetLocationByID(capitalLocId)
                ' The zone row whose column 6 equals the location ID supplies column 0 as stateID.
                ' The leader with role 10 tied to that state is the one rolled.
                stateID = game.Data.StringListObj(slotZones).GetData(6, lockID, 0)
                locLeader = game.Data.StringListObj(slotLeaders).GetData3(5, regid, 6, 10, 7, stateID, 0)
                If locLeader > 0 Then
                    locLeaderRow = game.Data.StringListObj(slotLeaders).FindRow(0, locLeader)
                    ' No soldier-count gate applies here: a found local leader always rolls.
                    leaderRoll = game.EventRelatedObj.CheckHardcoded_SkillRoll(locLeader, 10, False, 0, True, False, False, False, False) 'how many dice should be rolled

                    SL.AddWeight(locLeader, 1, 10, 0, 0, 0, 0, True, True, False)
                    ' Death bar for the location leader, 70 plus up to randomizedDiff - 1.
                    deathBar = DrawMod.RandyNumber.Next(0, randomizedDiff) + 70
                    If leaderRoll < deathBar Then
                        'start writing back into the leaderlist, killing that leader
                        sl_BF = game.Data.StringListObj(slotLeaders).GetData(0, locLeader, 3)
                        sl_master = game.Data.StringListObj(slotLeaders).GetData(0, locLeader, 4)
                        sl_fn = game.EventRelatedObj.Helper_GetCharacterJobTitle(locLeader, False, False)

                        If sl_tempLog.Length > 0 Then
                            sl_tempLog = sl_tempLog & " "
                        End If
                        logReason = sl_fn & " " & sl_BF & " " & sl_master & " was killed in action during the loss of " & game.Data.LocObj(locID).Name & "."
                        sl_tempLog = sl_tempLog & logReason

                        'EVENT MESSAGE
                        game.EventRelatedObj.Helper_AddMessageToUpcomingOrCurrentUDS(regid, "Leader KIA", logReason, locLeader, DetailType.CharacterDeath)

                        game.EventRelatedObj.AddLeaderTempLog(locLeader, logReason)
                        'kill the leader:
                        game.EventRelatedObj.HelperResetAdvisorFor(locLeader, True, regid)

                        ' Same write-back as the commander deaths, so the leader drops out of
                        ' every role lookup.
                        game.Data.StringListObj(slotLeaders).Data(locLeaderRow, 5) = "0"
                        game.Data.StringListObj(slotLeaders).Data(locLeaderRow, 6) = "0"
                        game.Data.StringListObj(slotLeaders).Data(locLeaderRow, 7) = "0"
                        game.Data.StringListObj(slotLeaders).Data(locLeaderRow, 25) = game.Data.Round.ToString
                        game.Data.StringListObj(slotLeaders).Data(locLeaderRow, 26) = regid.ToString

                        game.EventRelatedObj.Helper_RemoveAllTraceOfLeader(locLeader)

                        ResetUtemp123(cc)
                    End If
                End If

                ' Losing the capital threatens every leader of the regime with role 5 or 6, each
                ' rolled separately.
                If capitalLoc = locID Then
                    'HQ leader check:
                    For i = 0 To game.Data.StringListObj(slotLeaders).Length
                        ' Column 5 holds the regime id as text, so Val converts it before
                        ' comparing.
                        leaderCommand = Val(game.Data.StringListObj(slotLeaders).Data(i, 5))
                        If leaderCommand = regid Then

                            leaderCommand = Val(game.Data.StringListObj(slotLeaders).Data(i, 6))
                            If leaderCommand = 5 Or leaderCommand = 6 Then
                                leader_id = Val(game.Data.StringListObj(slotLeaders).Data(i, 0))
                                ' The row is looked up again by the leader id from column 0; it is
                                ' the row that receives the death write-back.
                                persRow = game.Data.StringListObj(slotLeaders).FindRow(0, leader_id)
                                leaderRoll = game.EventRelatedObj.CheckHardcoded_SkillRoll(leader_id, 10, False, 0, True, False, False, False, False) 'how many dice should be rolled

                                SL.AddWeight(leader_id, 1, 10, 0, 0, 0, 0, True, True, False)
                                ' Each capital leader gets a fresh bar, so one survival says
                                ' nothing about the others.
                                deathBar = DrawMod.RandyNumber.Next(0, randomizedDiff) + 70
                                If leaderRoll < deathBar Then
                                    'start writing back into the leaderlist, killing that leader
                                    sl_BF = game.Data.StringListObj(slotLeaders).GetData(0, leader_id, 3)
                                    sl_master = game.Data.StringListObj(slotLeaders).GetData(0, leader_id, 4)
                                    sl_fn = game.EventRelatedObj.Helper_GetCharacterJobTitle(leader_id, False, False)

                                    If sl_tempLog.Length > 0 Then
                                        sl_tempLog = sl_tempLog & " "
                                    End If
                                    logReason = sl_fn & " " & sl_BF & " " & sl_master & " was killed in action during the loss of the capital city (" & game.Data.LocObj(locID).Name & ")."
                                    sl_tempLog = sl_tempLog & logReason

                                    game.EventRelatedObj.AddLeaderTempLog(leader_id, logReason)
                                    'EVENT MESSAGE
                                    game.EventRelatedObj.Helper_AddMessageToUpcomingOrCurrentUDS(regid, "Leader KIA", logReason, leader_id, DetailType.CharacterDeath)

                                    'kill the leader:
                                    game.EventRelatedObj.HelperResetAdvisorFor(leader_id, True, regid)

                                    game.Data.StringListObj(slotLeaders).Data(persRow, 5) = "0"
                                    game.Data.StringListObj(slotLeaders).Data(persRow, 6) = "0"
                                    game.Data.StringListObj(slotLeaders).Data(persRow, 7) = "0"
                                    game.Data.StringListObj(slotLeaders).Data(persRow, 25) = game.Data.Round.ToString
                                    game.Data.StringListObj(slotLeaders).Data(persRow, 26) = regid.ToString

                                    game.EventRelatedObj.Helper_RemoveAllTraceOfLeader(leader_id)

                                    ResetUtemp123(cc)
                                End If

                            End If
                        End If
                    Next
                End If
            End If
        End If
        'Adds the killer log after the casualty notification

        If sl_tempLog.Length > 0 Then
            ' A single space separates this text from any combat sentence already written.
            If game.EditObj.CombatOneSentenceCustom = "" Then
            Else
                game.EditObj.CombatOneSentenceCustom += " "
            End If
            game.EditObj.CombatOneSentenceCustom += sl_tempLog
            ' The same text also goes to the combat's own log through AddBiggy.
            cc.AddBiggy(sl_tempLog)
            ' A lost hex gets a conquest sentence naming the attacking regime, filed under the
            ' hex's zone and sent to the defender.
            If hexLossCheck = True Then
                zoneDataVarID = -1
                ' The zone comes from the hex library variable Zones/SE_Data and only tags where
                ' the report belongs.
                zoneDataVarID = game.Data.MapObj(0).HexObj(cc.TargetX, cc.TargetY).GetHexLibVarValue(game.Data.FindLibVar("Zones", "SE_Data"))
                sl_logstring = game.EventRelatedObj.CheckHexName(cc.TargetX, cc.TargetY, 0, 0) & " was conquered by " & game.Data.RegimeObj(cc.AttackerRegime).Name & ". " & sl_tempLog
                DrawMod.TGame.EventRelatedObj.Helper_AddDetailedReport(DetailType.Combat, zoneDataVarID, sl_logstring, game.Data.RegimeObj(cc.DefenderRegime).id)
            ElseIf unr > -1 Then
                ' Without hex loss the report is filed only when the unit belongs to one of the
                ' two combat sides. Both variants go to the defender's regime id.
                If game.Data.UnitObj(unr).Regime = cc.DefenderRegime Then
                    zoneDataVarID = -1
                    zoneDataVarID = game.Data.MapObj(0).HexObj(cc.TargetX, cc.TargetY).GetHexLibVarValue(game.Data.FindLibVar("Zones", "SE_Data"))
                    DrawMod.TGame.EventRelatedObj.Helper_AddDetailedReport(DetailType.Combat, zoneDataVarID, sl_tempLog, game.Data.RegimeObj(cc.DefenderRegime).id)
                ElseIf game.Data.UnitObj(unr).Regime = cc.AttackerRegime Then
                    zoneDataVarID = -1
                    zoneDataVarID = game.Data.MapObj(0).HexObj(cc.TargetX, cc.TargetY).GetHexLibVarValue(game.Data.FindLibVar("Zones", "SE_Data"))
                    ' Attacker losses get a prefix naming the attacking regime so the defender's
                    ' report makes clear whose leader fell.
                    sl_logstring = "Attackers from " & game.Data.RegimeObj(cc.AttackerRegime).Name & " lost a Leader: " & sl_tempLog
                    DrawMod.TGame.EventRelatedObj.Helper_AddDetailedReport(DetailType.Combat, zoneDataVarID, sl_logstring, game.Data.RegimeObj(cc.DefenderRegime).id)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Runs three independent steps in order over the combat lists in cc: retreat blocking, IRdn
    ''' top-up, and feature hand-out. Only cc's lists are changed.
    ''' </summary>
    Public Sub PreCombatCall(ByRef cc As CombatClass, ByVal game As GameClass)
        Dim ut As Integer
        Dim x As Integer
        Dim defHistorical As Integer
        Dim numb As Integer
        Dim rdnGain As Integer
        Dim units As Integer
        Dim hisp As Integer
        Dim uF As Integer
        Dim ufeat As SimpleList
        Dim maxFeatNr As Integer
        Dim featUnitGroup As Integer
        Dim uiD2Max As Integer
        Dim uiD2MaxQ As Integer
        Dim drawWeight As Integer
        Dim assign3(,,) As Integer
        Dim combiCounter As Integer
        Dim combiD2Max As Integer
        Dim atAssignW As Integer
        Dim n As Integer
        Dim nn As Integer
        Dim waitingList As SimpleList
        Dim newAssign As Integer
        Dim featQty As Integer
        Dim starterNr As Integer

        ' Defending units whose historical type is 8 or more get their retreat target set to -1,-1
        ' off map, so they have no retreat hex.
        For ut = 0 To cc.UCounter
            x = cc.UList(ut).UNr
            If cc.UList(ut).Uattacker = 0 Then 'only the defenders
                defHistorical = game.Data.UnitObj(x).Historical
                If defHistorical > -1 AndAlso game.Data.HistoricalUnitObj(defHistorical).Type >= 8 Then
                    cc.UList(ut).UCanRetreat.x = -1
                    cc.UList(ut).UCanRetreat.y = -1
                    cc.UList(ut).UCanRetreat.onmap = False
                End If
            End If
        Next
        'SUPPLY CONSUMPTION
        numb = 0

        ' Pass 1 handles the attacker and pass 2 the defender; numb is reset so one side's tech
        ' never applies to the other.
        For combiCounter = 1 To 2 'run through both sides

            numb = 0

            ' The regime index is range-checked before RegimeObj is read, so a missing side just
            ' leaves numb at 0.
            If combiCounter = 1 And cc.AttackerRegime > -1 And cc.AttackerRegime <= game.Data.RegimeCounter Then
                ' Reads column 2 of the tech row whose column 0 is 407 and column 1 is the regime
                ' id. Any positive value enables the top-up for that side.
                numb = Val(game.Data.StringListObj(slotRegimeTech).GetData2(0, 407, 1, game.Data.RegimeObj(cc.AttackerRegime).id, 2))
            ElseIf combiCounter = 2 And cc.DefenderRegime > -1 And cc.DefenderRegime <= game.Data.RegimeCounter Then
                numb = Val(game.Data.StringListObj(slotRegimeTech).GetData2(0, 407, 1, game.Data.RegimeObj(cc.DefenderRegime).id, 2))
            End If
            If numb > 0 Then
                For x = 0 To cc.ICounter 'run through all Sfs
                    ' IAttacker 1 entries belong to pass 1 and IAttacker 0 entries to pass 2.
                    If cc.IList(x).IAttacker = 1 And combiCounter = 1 Or cc.IList(x).IAttacker = 0 And combiCounter = 2 Then
                        If cc.IList(x).IRdn < 50 Then
                            ' Half the gap to the unit's supply consumption, capped at 50, is
                            ' added. For example, IRdn 20 with SupplyConsume 80 gives min 50, a
                            ' gap of 30, so IRdn becomes 35. SupplyConsume 10 gives a negative gap
                            ' and no change.
                            rdnGain = System.Math.Min(game.Data.UnitObj(cc.IList(x).IUnr).SupplyConsume, 50) - cc.IList(x).IRdn

                            ' CInt rounds halves to even, so a gap of 15 adds 8 and a gap of 13
                            ' adds 6.
                            rdnGain = CInt(rdnGain / 2)
                            If rdnGain > 0 Then
                                cc.IList(x).IRdn += rdnGain
                                If cc.IList(x).IRdn > 50 Then
                                    cc.IList(x).IRdn = 50
                                End If
                            End If
                        End If
                    End If
                Next
            End If

        Next

        'Unit Features from leaders
        If slotUnitFeats > -1 Then
            ' The highest feature number in column 0 sets how many historical variables are
            ' scanned per unit.
            maxFeatNr = game.Data.StringListObj(slotUnitFeats).GetHighestValue(0, False)
            For x = 0 To cc.UCounter
                units = cc.UList(x).UNr
                hisp = game.Data.UnitObj(units).Historical

                'make a list of unit features
                ufeat = New SimpleList
                ' Historical variables 101 onward hold feature levels; feature id = variable -
                ' 100. Units without a historical get an empty list.
                For uF = 101 To 100 + maxFeatNr 'we only give plus features: this includes leader features
                    numb = 0
                    If hisp > -1 Then numb = game.Data.HistoricalUnitObj(hisp).GiveHisVarValue(uF)

                    If numb > 0 Then
                        ' Column 11 is the SF unit group the feature applies to, with -1 meaning
                        ' any. Column 13 sets how many entries each starter pulls in, used as
                        ' Data2 later.
                        featUnitGroup = Val(game.Data.StringListObj(slotUnitFeats).GetData(0, uF - 100, 11))
                        uiD2Max = Val(game.Data.StringListObj(slotUnitFeats).GetData(0, uF - 100, 13))

                        ' Weight holds the feature level, which later sets how many starters get
                        ' the feature.
                        ufeat.Add(uF - 100, numb, featUnitGroup, uiD2Max, 0, 0, 0, True, False)
                        ' uiD2MaxQ tracks the largest level seen and sizes the second dimension of
                        ' assign3; it is not reset between units.
                        If numb > uiD2MaxQ Then
                            uiD2MaxQ = numb
                        End If
                    End If

                Next

                If ufeat.Counter > -1 Then


                    'where to store the feat data
                    assign3 = New Integer(ufeat.Counter, uiD2MaxQ, 99) {}

                    'make a waiting list
                    waitingList = New SimpleList

                    'loop through the whole list
                    For uF = 0 To ufeat.Counter
                        'and make for each level seperatly a list of units
                        For nn = 0 To cc.ICounter
                            'make a waiting list
                            If IsNothing(cc.IList(nn).IunitFeat) Then
                                cc.IList(nn).IunitFeat = New SimpleList
                            End If
                            ' An entry qualifies if it belongs to this unit and its SF type's unit
                            ' group matches the feature's group, or the group is -1.
                            If cc.IList(nn).IUnr = units AndAlso (ufeat.Data1(uF) = -1 Or ufeat.Data1(uF) = game.Data.SFTypeObj(cc.IList(nn).ISFType).UnitGroup) Then

                                ' Entries are drawn in proportion to their attack power against
                                ' their own unit group.
                                drawWeight = game.Data.SFTypeObj(cc.IList(nn).ISFType).AttackPower(game.Data.SFTypeObj(cc.IList(nn).ISFType).UnitGroup)


                                ' Back-bench types without artillery range get a tenth of the
                                ' weight, so 40 becomes 4 and enters the list as 40.
                                If game.Data.SFTypeObj(cc.IList(nn).ISFType).ArtRange < 1 And game.Data.SFTypeObj(cc.IList(nn).ISFType).BackBench = True Then
                                    drawWeight = CInt(drawWeight / 10)
                                End If

                                ' An entry is left out if it already holds an item whose Data1
                                ' equals its index, or if it already has five or more feature
                                ' items.
                                atAssignW = 0
                                For n = 0 To cc.IList(nn).IunitFeat.Counter
                                    If cc.IList(nn).IunitFeat.Data1(n) = nn Then
                                        atAssignW = 1
                                    End If
                                Next
                                If cc.IList(nn).IunitFeat.Counter >= 4 Then
                                    atAssignW = 1
                                End If
                                If atAssignW = 0 Then
                                    waitingList.Add(nn, 10 * drawWeight, 0, 0, 0, 0, 0, True, False)
                                End If
                            End If
                        Next

                        'hand out the first of each line

                        atAssignW = ufeat.Weight(uF)
                        For n = 1 To atAssignW
                            ' Weighted random pick; -1 means the list is empty and nothing is
                            ' given.
                            newAssign = waitingList.GetRandomIdbasedOnWeight()

                            If newAssign > -1 Then
                                If IsNothing(cc.IList(newAssign).IunitFeat) Then
                                    cc.IList(newAssign).IunitFeat = New SimpleList
                                End If
                                ' A starter's item stores its own IID in Data1, marking it as the
                                ' head of a feature group. IunitFeatStart records the feature it
                                ' started.
                                cc.IList(newAssign).IunitFeat.Add(ufeat.Id(uF), 1, cc.IList(newAssign).IID, 0, 0, 0, 0, True, False)
                                cc.IList(newAssign).IunitFeatStart = ufeat.Id(uF)
                                ' The starter is stored at the slot indexed by the feature level,
                                ' so a later draw for the same feature overwrites an earlier one.
                                assign3(uF, atAssignW, 1) = newAssign
                                ' Removing the pick keeps one entry from being drawn twice.
                                waitingList.Remove(newAssign)
                            End If
                        Next
                    Next

                    'hand out the rest in the right order
                    waitingList = New SimpleList
                    For uF = 0 To ufeat.Counter
                        'and make for each level seperatly a list of units
                        For nn = 0 To cc.ICounter
                            'make a waiting list
                            If IsNothing(cc.IList(nn).IunitFeat) Then
                                cc.IList(nn).IunitFeat = New SimpleList
                            End If
                            ' Entries that already carry this feature, including its starters, are
                            ' excluded.
                            If cc.IList(nn).IUnr = units AndAlso (ufeat.Data1(uF) = -1 Or ufeat.Data1(uF) = game.Data.SFTypeObj(cc.IList(nn).ISFType).UnitGroup) _
                               AndAlso cc.IList(nn).IunitFeat.FindNr(ufeat.Id(uF), -1, -1, -1, -1, -1) = -1 Then

                                drawWeight = game.Data.SFTypeObj(cc.IList(nn).ISFType).AttackPower(game.Data.SFTypeObj(cc.IList(nn).ISFType).UnitGroup)

                                If game.Data.SFTypeObj(cc.IList(nn).ISFType).ArtRange < 1 And game.Data.SFTypeObj(cc.IList(nn).ISFType).BackBench = True Then
                                    drawWeight = CInt(drawWeight / 10)
                                End If

                                ' Only entries with at most four feature items, so at most five
                                ' after this one, can become followers.
                                If cc.IList(nn).IunitFeat.Counter <= 3 Then
                                    waitingList.Add(nn, 10 * drawWeight, 0, 0, 0, 0, 0, True, False)
                                End If
                            End If
                        Next


                        ' Each level adds Data2 - 1 followers. For example, level 2 with Data2 = 3
                        ' draws 2 × 2 = 4 followers. Data2 below 2 means starters only.
                        featQty = ufeat.Weight(uF)
                        For n = 1 To featQty
                            If ufeat.Data2(uF) >= 2 Then
                                For combiD2Max = 2 To ufeat.Data2(uF)


                                    newAssign = waitingList.GetRandomIdbasedOnWeight()

                                    If newAssign > -1 Then
                                        ' Followers link to the starter stored for this feature by
                                        ' putting its IID in Data1.
                                        starterNr = assign3(uF, featQty, 1)
                                        If IsNothing(cc.IList(newAssign).IunitFeat) Then
                                            cc.IList(newAssign).IunitFeat = New SimpleList
                                        End If

                                        ' Followers get no IunitFeatStart, which tells them apart
                                        ' from the starter in the same group.
                                        cc.IList(newAssign).IunitFeat.Add(ufeat.Id(uF), 1, cc.IList(starterNr).IID, 0, 0, 0, 0, True, False)
                                        waitingList.Remove(newAssign)
                                    End If
                                Next
                            End If
                        Next

                    Next

                End If

            Next
        End If


    End Sub

End Class
