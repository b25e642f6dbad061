' Runs two per-turn AI passes for the regime whose turn it is, each logging through ai between
' ClearLog and WriteLog. LeaderStuff reports factions and characters and builds three
' rating-ordered pools of characters flagged 1 in column 6. It fills vacant zone governorships and
' strategic and operational HQ commands from those pools, rolling a new character when a pool is
' empty, then moves points along historical-unit variables 138, 139 and 140. SetHQs lifts air
' units one HQ level and gives each eligible HQ a capacity and a current load. It then attaches
' nearby regular units to those HQs by a distance score and finally points units at the HQ sitting
' at their zone's facility. The slot index fields and iMap are read but never assigned by this
' code, so they must hold valid values before either method runs.
Partial Public Class Shadow_Strategic_AI

    '####################################################################################################################################################################
    '###    INIT / MAIN SUBS    #########################################################################################################################################
    '####################################################################################################################################################################

    '### DATA ###
    'LIBDATA
    Public slotFactions As Integer
    ''' <summary>
    ''' Index of the unit-type string list. SetHQs looks up rows by type id, taken from a historical
    ''' unit's HisVar 1. It reads column 28 as an HQ's attachment capacity, column 2 as the type
    ''' level and column 4 as the regular-unit flag.
    ''' </summary>
    Public slotOobTypes As Integer

    'BASEDATA
    Public slotPersFile As Integer
    ''' <summary>
    ''' Index of the character list. LeaderStuff reads columns 5, 6, 16, 17, 20, 25, 26 and 27, and
    ''' writes columns 6, 7, 17 and 34. Column 6 is read as the player/AI flag and overwritten with
    ''' the role code on appointment.
    ''' </summary>
    Public slotChar As Integer

    'OPTIONS

    '### OTHER VARS ###
    Public iMap As AIMatrix 'Imagemap

    '####################################################################################################################################################################
    '###    AI LEADER MAIN SUB    #######################################################################################################################################
    '####################################################################################################################################################################

    Public Sub LeaderStuff()
        ' regID is the regime's data id, used as the key for string-list rows and character
        ' lookups. turn is the regime's index, which RegimeObj and the units' Regime fields are
        ' compared against. The two are not interchangeable in the checks below.
        Dim regID As Integer = data.RegimeObj(data.Turn).id
        Dim turn As Integer = data.Turn
        Dim tmpI As Integer
        Dim tmpX As Integer
        Dim docName As String = "SE_Data"
        Dim charID As Integer
        Dim unitID As Integer
        Dim HisID As Integer
        Dim upX As Integer
        Dim zoneOwnerRegime As Integer
        Dim tText As String
        Dim tmpS As String
        Dim i As Integer
        Dim switch As Integer
        Dim tString As String
        Dim govSuit As Integer
        Dim shqSuit As Integer
        Dim ohqSuit As Integer

        'Retrieve Other Data
        Dim playerRegime As Integer = CInt(Val(data.StringListObj(slotRegimes).GetData(0, regID, 2)))
        ' Game key row 42 gives the pace, which sets the per-run increase of character column 17
        ' further down.
        Dim gamePace As Integer = CInt(Val(data.StringListObj(slotGameKeys).GetData(0, 42, 2)))
        Dim regimeCult As Integer = Val(data.StringListObj(slotCulture).GetData(0, playerRegime, 1))

        'Leader Unit/Feat stuff
        tString = "8000_Leader_And_UnitFeatStuff"
        ' Clearing first means the log written at the end under tString holds only this run's
        ' entries.
        ai.ClearLog()
        ai.AddLog("")
        ai.AddLog(tString)
        ai.AddLog("")


        'Existing Factions
        ai.AddLog("")
        ai.AddLog("CURRENT FACTIONS")
        ai.AddLog("")

        'VarList
        'Data
        Dim fac_name As String
        Dim fac_desc As String
        Dim fac_leader_id As Integer 'Current leader ID
        Dim fac_leader As String
        Dim fac_support_pts As Integer
        Dim fac_regime As Integer
        Dim fac_ai_id As Integer

        ' This pass only reports: nothing is written back, and only factions whose column 3
        ' matches regID are logged.
        For i = 0 To data.StringListObj(slotFactions).Length
            fac_regime = Val(data.StringListObj(slotFactions).Data(i, 3)) 'Regime ID

            If fac_regime = regID = True Then 'on the right regime

                fac_desc = data.StringListObj(slotFactions).Data(i, 4) 'Name
                fac_name = data.StringListObj(slotFactions).Data(i, 10)

                fac_leader_id = Val(data.StringListObj(slotFactions).Data(i, 6)) 'Leader ID
                fac_support_pts = Val(data.StringListObj(slotFactions).Data(i, 13))

                ' A leader id of 0 or below is shown as "none" without calling the name helper.
                If fac_leader_id > 0 Then
                    fac_leader = DrawMod.TGame.EventRelatedObj.Helper_GetCharacterName(fac_leader_id)
                Else
                    fac_leader = "none"
                End If

                fac_ai_id = Val(data.StringListObj(slotFactions).Data(i, 12)) 'Pl-Ai
                ai.AddLog(fac_desc & " (" & fac_name & "), Leader: " & fac_leader & ", Ai-id: " & fac_ai_id.ToString & ", supportPts: " & fac_support_pts.ToString) 'Pl-Ai
            End If

        Next

        'Existing Characters
        ai.AddLog("")
        ai.AddLog("CURRENT LEADERS")
        ai.AddLog("")

        Dim char_name As String
        Dim charAdmins As New SimpleList
        Dim charGenerals As New SimpleList
        Dim charLeaders As New SimpleList

        Dim char_job As String
        Dim char_regime_id As Integer
        Dim char_pl_ai As Integer
        Dim char_age As String
        Dim char_rank As Integer
        Dim char_loyalty As Integer
        Dim char_rel_player As Integer
        Dim char_faction As Integer
        Dim char_faction_name As String

        Dim char_left_regime As Integer
        Dim char_3rd_regime As Integer

        ' A character belongs to this run when column 5 or column 26 equals regID. The pacing
        ' update, the report line and the pool building happen only for these rows.
        For i = 0 To data.StringListObj(slotChar).Length
            char_regime_id = Val(data.StringListObj(slotChar).Data(i, 5))
            char_3rd_regime = Val(data.StringListObj(slotChar).Data(i, 26))

            If char_regime_id = regID Or char_3rd_regime = regID Then
                char_left_regime = Val(data.StringListObj(slotChar).Data(i, 25))
                char_loyalty = Val(data.StringListObj(slotChar).Data(i, 27))

                char_pl_ai = Val(data.StringListObj(slotChar).Data(i, 6))
                charID = Val(data.StringListObj(slotChar).Data(i, 0))
                char_faction = Val(data.StringListObj(slotChar).Data(i, 13))

                char_rank = Val(data.StringListObj(slotChar).Data(i, 16)) 'just a number

                char_rel_player = Val(data.StringListObj(slotChar).Data(i, 20))
                ' Column 17 rises on every run by one step chosen from the pace. The thresholds
                ' are checked from the highest down, so only one branch applies. Pace 35 adds 24,
                ' pace 25 adds 16 and pace 12 adds 8; below 10 the value is written back
                ' unchanged.
                Dim leaderRelCur As Integer = Val(data.StringListObj(slotChar).Data(i, 17))
                'Double rel change for high paced gaming
                If gamePace >= 30 Then
                    leaderRelCur += 24
                ElseIf gamePace >= 20 Then
                    leaderRelCur += 16
                ElseIf gamePace >= 10 Then
                    leaderRelCur += 8
                End If
                data.StringListObj(slotChar).Data(i, 17) = leaderRelCur.ToString
                'Lookups
                char_name = DrawMod.TGame.EventRelatedObj.Helper_GetCharacterName(charID)
                char_job = DrawMod.TGame.EventRelatedObj.Helper_GetCharacterJobTitle(charID, True, False)
                ' Age is the gap between the current round and column 16, divided by 6 and rounded
                ' by CInt. Round 40 with column 16 at 10 gives 30 / 6 = 5. A gap of 27 gives 4.5,
                ' which CInt rounds to the even 4.
                char_age = "" & CInt(Math.Abs(data.Round - char_rank) / 6)
                char_faction_name = "-"
                ' A faction id of 0 or less keeps "-". Otherwise the name is column 10 of the
                ' faction row keyed by that id.
                If char_faction > 0 Then
                    char_faction_name = data.StringListObj(slotFactions).GetData(0, char_faction, 10)
                End If

                ' The two tags can stack. The 3RD PARTY tag is prepended last, so it appears in
                ' front of the LEFT REG tag.
                If char_3rd_regime > 0 Then
                    char_name = "[LEFT REG AT R#" & char_left_regime.ToString & "] " & char_name
                End If

                If char_loyalty > 0 Then
                    char_name = "[3RD PARTY] " & char_name
                End If
                ' Ratings are fetched for role codes 10, 4 and 3. These are the same codes later
                ' written into column 6 for governor, strategic HQ and operational HQ posts, so
                ' each pool is rated for the post it fills.
                tmpS = ""
                'Actually get his CURRENT suitability levels
                govSuit = DrawMod.TGame.EventRelatedObj.Helper_GetCharacterSuitabilityRating(charID, 10, -1)
                tmpS = tmpS & ", GovSuit: " & govSuit.ToString
                shqSuit = DrawMod.TGame.EventRelatedObj.Helper_GetCharacterSuitabilityRating(charID, 4, -1)
                tmpS = tmpS & ",SHQSuit: " & shqSuit.ToString
                ohqSuit = DrawMod.TGame.EventRelatedObj.Helper_GetCharacterSuitabilityRating(charID, 3, -1)
                tmpS = tmpS & ", OHQSuit: " & ohqSuit.ToString
                'Personal Recruitment

                If char_pl_ai = 1 Then
                    ' Only rows with 1 in column 6 become candidates. The thresholds are above 10
                    ' for governor and operational HQ and above 20 for strategic HQ. One character
                    ' can sit in several pools, with the rating as its weight in each. For
                    ' example, ratings of 15, 18 and 12 put a character in charAdmins and
                    ' charLeaders but not charGenerals.
                    If govSuit > 10 Then
                        charAdmins.Add(charID, govSuit, 0, 0, 0, 0, 0, True, False)
                    End If
                    If shqSuit > 20 Then
                        charGenerals.Add(charID, shqSuit, 0, 0, 0, 0, 0, True, False)
                    End If
                    If ohqSuit > 10 Then
                        charLeaders.Add(charID, ohqSuit, 0, 0, 0, 0, 0, True, False)
                    End If
                End If

                ai.AddLog(charID.ToString & "] " & char_name & " : " & char_job & " , age: " & char_age & ", fac: " & char_faction_name & ", rel: " & char_rel_player.ToString & tmpS)
            End If
        Next

        ' The pools are reordered by their rating weight before any post is filled. Every vacancy
        ' below takes Id(0), so this ordering decides who is appointed first.
        charAdmins.ReverseSortHighSpeed(False)
        charGenerals.ReverseSortHighSpeed(False)
        charLeaders.ReverseSortHighSpeed(False)

        'Get a list of vacant ZONE postions
        ai.AddLog("")
        ai.AddLog("ASSIGN LEADERS TO POSTS")
        ai.AddLog("")

        ' Governor pass: each zone row owned by regID (column 8) is checked for a role-10
        ' character tied to that zone's id.
        For i = 0 To data.StringListObj(slotZones).Length
            zoneOwnerRegime = Val(data.StringListObj(slotZones).Data(i, 8))

            If zoneOwnerRegime = regID = True Then 'on the right regime
                ' charID holds the zone id here, not a character. It is the post id stored in
                ' column 7 of whoever is appointed.
                charID = Val(data.StringListObj(slotZones).Data(i, 0))
                upX = DrawMod.TGame.EventRelatedObj.Helper_GetCharacterId(regID, 10, charID, -1, -1)
                ' A value below 1 counts as vacant here, whereas the HQ checks further down test
                ' for exactly -1.
                If upX < 1 Then
                    tText = data.StringListObj(slotZones).Data(i, 7)
                    ai.AddLog("ZONE #" & charID.ToString & ", " & tText & " does not have a Governour assigned.")
                    ' Each vacancy takes entry 0, which is then taken out of every pool. A new
                    ' character is rolled only when the pool is empty.
                    If charAdmins.Counter > -1 Then
                        upX = charAdmins.Id(0)
                        charAdmins.RemoveNr(0)
                        charGenerals.Remove(upX)
                        charLeaders.Remove(upX)
                    Else
                        ' With the pool empty, a new character is rolled for playerRegime using
                        ' random ranges from RandyNumber. The two HQ branches roll the same way
                        ' with their own ranges and their own role-specific argument.
                        upX = DrawMod.TGame.EventRelatedObj.Helper_RollCharacter(playerRegime, turn, docName, 0, 0, "", DrawMod.RandyNumber.Next(30, 60), DrawMod.RandyNumber.Next(2, 4), 12, False, -1, -1, False, -1, False)
                    End If
                    ' Writing the role code into column 6 replaces the value 1 that qualified the
                    ' character for a pool. An appointee therefore is no longer a candidate on
                    ' later runs.
                    data.StringListObj(slotChar).SetData(0, upX, 6, 10, False) 'ASSIGNS THE ROLE TO THE CHARACTER
                    data.StringListObj(slotChar).SetData(0, upX, 7, charID, False) 'SAVE THE UNIT/ZONE/FACTION/WHATEVER USED UP THE JOB
                    data.StringListObj(slotChar).SetData(0, upX, 34, 30, False) 'Set the leader loyalty to a full 30
                    'Coment on that he has been positioned
                    tText = "Then became governor of the " & data.RegimeObj(turn).Name & "."
                    ' Adds a personnel-file row keyed by the character id and the current round,
                    ' carrying the appointment text.
                    data.StringListObj(slotPersFile).AddRowWithData(upX.ToString, data.Round.ToString, 1.ToString, 1.ToString, tText)
                    ai.AddLog(" => CHARID #" & upX.ToString & " has been assigned..")
                End If
            End If
        Next

        ' HQ pass over live units (PreDef -1) of this regime that have a historical record.
        ' Historical type 8 or above is handled as a strategic HQ, with role 4 drawn from
        ' charGenerals. Anything lower is handled as an operational HQ, with role 3 drawn from
        ' charLeaders.
        For unitID = 0 To data.UnitCounter
            If data.UnitObj(unitID).PreDef = -1 And data.UnitObj(unitID).Regime = turn Then
                If data.UnitObj(unitID).Historical > -1 Then
                    If data.UnitObj(unitID).IsHQ = True Then
                        HisID = data.UnitObj(unitID).Historical
                        ' i is reused as the historical unit's ID. It is the post id used for the
                        ' character lookup and stored in column 7.
                        i = data.HistoricalUnitObj(HisID).ID

                        If data.HistoricalUnitObj(HisID).Type >= 8 Then
                            'check if neeeds new commander
                            charID = DrawMod.TGame.EventRelatedObj.Helper_GetCharacterId(regID, 4, i, -1, -1)
                            If charID = -1 Then
                                tText = data.UnitObj(unitID).Name
                                ai.AddLog("Strategic HQ HIS_ID#" & i.ToString & ", " & tText & " does not have a Commander assigned.")
                                If charGenerals.Counter > -1 Then
                                    ' charAdmins is left alone because every governor vacancy was
                                    ' already handled in the zone loop. Removing the pick from
                                    ' charLeaders keeps one character from commanding two HQs.
                                    upX = charGenerals.Id(0)
                                    charGenerals.RemoveNr(0)
                                    charLeaders.Remove(upX)
                                Else
                                    upX = DrawMod.TGame.EventRelatedObj.Helper_RollCharacter(playerRegime, turn, docName, 0, 0, "", DrawMod.RandyNumber.Next(40, 60), DrawMod.RandyNumber.Next(3, 4), 13, False, -1, -1, False, -1, False)
                                End If
                                data.StringListObj(slotChar).SetData(0, upX, 6, 4, False) 'ASSIGNS THE ROLE TO THE CHARACTER
                                data.StringListObj(slotChar).SetData(0, upX, 7, i, False) 'SAVE THE UNIT/ZONE/FACTION/WHATEVER USED UP THE JOB
                                data.StringListObj(slotChar).SetData(0, upX, 34, 30, False) 'Set the leader loyalty to a full 30
                                ' The commander is also recorded on the historical unit through
                                ' HisVar 61, in addition to the character row.
                                data.HistoricalUnitObj(HisID).SetHisVarValue(61, upX)
                                'Coment on that he has been positioned
                                tText = "Became a strategic HQ commander for " & data.RegimeObj(turn).Name & "."
                                data.StringListObj(slotPersFile).AddRowWithData(upX.ToString, data.Round.ToString, 1.ToString, 1.ToString, tText)
                                ai.AddLog(" => CHARID #" & upX.ToString & " has been assigned..")
                            End If
                        Else 'Operational HQ 
                            charID = DrawMod.TGame.EventRelatedObj.Helper_GetCharacterId(regID, 3, i, -1, -1)
                            If charID = -1 Then
                                tText = data.UnitObj(unitID).Name
                                ai.AddLog("Operational HQ HIS_ID#" & i.ToString & ", " & tText & " does not have a Commander assigned.")
                                ' Mirrors the strategic branch: operational posts draw from
                                ' charLeaders and remove the pick from charGenerals.
                                If charLeaders.Counter > -1 Then
                                    upX = charLeaders.Id(0)
                                    charLeaders.RemoveNr(0)
                                    charGenerals.Remove(upX)
                                Else
                                    upX = DrawMod.TGame.EventRelatedObj.Helper_RollCharacter(playerRegime, turn, docName, 0, 0, "", DrawMod.RandyNumber.Next(25, 50), DrawMod.RandyNumber.Next(2, 4), 5, False, -1, -1, False, -1, False)
                                End If
                                data.StringListObj(slotChar).SetData(0, upX, 6, 3, False) 'ASSIGNS THE ROLE TO THE CHARACTER
                                data.StringListObj(slotChar).SetData(0, upX, 7, i, False) 'SAVE THE UNIT/ZONE/FACTION/WHATEVER USED UP THE JOB
                                data.StringListObj(slotChar).SetData(0, upX, 34, 30, False) 'Set the leader loyalty to a full 30
                                data.HistoricalUnitObj(HisID).SetHisVarValue(61, upX)
                                'Coment on that he has been positioned
                                tText = "Became a military commander for " & data.RegimeObj(turn).Name & "."
                                data.StringListObj(slotPersFile).AddRowWithData(upX.ToString, data.Round.ToString, 1.ToString, 1.ToString, tText)
                                ai.AddLog(" => CHARID #" & upX.ToString & " has been assigned..")
                            End If
                        End If

                    End If
                End If
            End If
        Next

        'Type Changer stuff
        Dim slotORTypes As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 402, 0, 0))
        ' Type-change pass over live non-HQ units of this regime. reqMax sums the unit's HisVar
        ' values at 100 plus each type listed in column 0 of the list with id 402. sfQtyTotal sums
        ' the Qty of every subformation.
        Dim reqCur As Integer
        Dim reqMax As Integer
        Dim sfQtyTotal As Integer
        For unitID = 0 To data.UnitCounter
            If data.UnitObj(unitID).PreDef = -1 And data.UnitObj(unitID).Regime = turn Then
                If Not data.UnitObj(unitID).IsHQ Then
                    'P1: Check unit ORs
                    'Go through ORs and expand them
                    HisID = data.UnitObj(unitID).Historical
                    ' reqMax resets for each unit and stays 0 without a historical record. Such
                    ' units skip the pool updates below anyway.
                    reqMax = 0
                    If HisID > -1 Then
                        For i = 0 To data.StringListObj(slotORTypes).Length
                            switch = Val(data.StringListObj(slotORTypes).Data(i, 0))
                            reqCur = data.HistoricalUnitObj(HisID).GiveHisVarValue(switch + 100)
                            reqMax += reqCur
                        Next
                    End If
                    'P2: Check Unit size
                    'Check # of SF
                    sfQtyTotal = 0
                    ' Example: subformations with Qty 12, 8 and 15 give sfQtyTotal 35, which is
                    ' the figure used in the caps below.
                    For tmpI = 0 To data.UnitObj(unitID).SFCount
                        switch = data.UnitObj(unitID).SFList(tmpI)
                        sfQtyTotal += data.SFObj(switch).Qty
                    Next
                    ' The three shifts run from the last stage to the first. Points move from 139
                    ' to 140, then from 138 to 139, then new points enter 138. Because each later
                    ' stage is updated before the earlier one feeds it, a point advances at most
                    ' one stage per run.
                    If HisID > -1 Then
                        'Pr1: Decrease ExpPool (stops new expansion)
                        'Pr2: Decrease AdjPool (no new adjustments)
                        tmpI = data.HistoricalUnitObj(HisID).GiveHisVarValue(139)
                        ' After round 50 there is a 15 in 1000 chance per run that one point moves
                        ' from HisVar 139 to HisVar 140.
                        If tmpI > 0 And data.Round > 50 And DrawMod.RandyNumber.Next(0, 1000) < 15 Then
                            tmpX = data.HistoricalUnitObj(HisID).GiveHisVarValue(140)
                            ' Each target stage is capped so that ten times its new value stays
                            ' within sfQtyTotal. With sfQtyTotal 35, HisVar 140 can reach 3, but
                            ' the step to 4 (40 > 35) is refused and the source keeps its point.
                            If (tmpX + 1) * 10 <= sfQtyTotal Then
                                tmpX += 1
                                data.HistoricalUnitObj(HisID).SetHisVarValue(140, tmpX)
                                tmpI -= 1
                                data.HistoricalUnitObj(HisID).SetHisVarValue(139, tmpI)
                            End If
                        End If

                        'Pr1: decrease ReqPool
                        'Pr2: decrease ExpPool
                        tmpI = data.HistoricalUnitObj(HisID).GiveHisVarValue(138)
                        ' Same pattern after round 30 with a 20 in 1000 chance, moving one point
                        ' from HisVar 138 to HisVar 139 under the same cap.
                        If tmpI > 0 And data.Round > 30 And DrawMod.RandyNumber.Next(0, 1000) < 20 Then
                            tmpX = data.HistoricalUnitObj(HisID).GiveHisVarValue(139)
                            If (tmpX + 1) * 10 <= sfQtyTotal Then
                                tmpX += 1
                                data.HistoricalUnitObj(HisID).SetHisVarValue(139, tmpX)
                                tmpI -= 1
                                data.HistoricalUnitObj(HisID).SetHisVarValue(138, tmpI)
                            End If
                        End If

                        'Pr1: increase Expansion level (starts new adjustment)
                        If sfQtyTotal > reqMax Then
                            ' When subformation quantity exceeds reqMax (say 35 against 20), a 25
                            ' in 1000 chance per run adds a point to HisVar 138. This is again
                            ' capped at sfQtyTotal / 10, so at 3 for a total of 35.
                            If data.Round > 0 And DrawMod.RandyNumber.Next(0, 1000) < 25 Then
                                tmpI = data.HistoricalUnitObj(HisID).GiveHisVarValue(138)
                                If (tmpI + 1) * 10 <= sfQtyTotal Then
                                    tmpI += 1
                                    data.HistoricalUnitObj(HisID).SetHisVarValue(138, tmpI)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next

        'End of analysis
        ai.AddLog("")
        ' The accumulated entries are written out under the same name logged at the top.
        ai.WriteLog(tString)
    End Sub

    '####################################################################################################################################################################
    '###    AI HQ Setter MAIN SUB    ####################################################################################################################################
    '####################################################################################################################################################################

    Public Sub SetHQs()
        ' Four passes run in order. Air units are lifted one HQ level, then a capacity list of
        ' eligible HQs is built and loaded with current counts. Next, nearby regular units are
        ' attached to or swapped under those HQs, and finally units are re-pointed at the HQ of
        ' their zone's facility. Each pass sees the HQ changes made by the earlier ones, because
        ' all of them edit UnitObj directly.
        Dim u As Integer
        Dim tmpX As Integer
        Dim tmpY As Integer
        Dim tmpZ As Integer
        Dim tmpW As Integer
        Dim uH As Integer
        Dim uH0 As Integer
        Dim uH1 As Integer
        Dim uH2 As Integer
        Dim search As Integer
        Dim tSimp As SimpleList
        Dim tSimp2 As SimpleList
        Dim lCommanderList As SimpleList
        Dim canAdd As Boolean
        Dim canOHQMove As Boolean
        Dim unitT As Integer
        Dim hq As Integer
        Dim historic As Integer
        Dim hRole As Integer
        Dim replaceUnit As Integer
        Dim zoneMap As AIMatrix
        Dim w As Integer
        Dim h As Integer
        Dim n As Integer
        Dim hQID0 As Integer
        Dim hQType0 As Integer
        Dim hQID1 As Integer
        Dim hisHQ1 As Integer
        Dim hQType1 As Integer
        Dim hQID2 As Integer
        Dim hisHQ2 As Integer
        Dim hq2Type2 As Integer
        Dim i As Integer
        Dim i2 As Integer
        Dim i3 As Integer
        Dim x As Integer
        Dim y As Integer
        Dim loc As Integer
        Dim tString As String = "8601_AI_SetHQs"

        '### CLEAR LOG ###
        ai.ClearLog()
        ai.AddLog("")
        ai.AddLog(tString)
        ai.AddLog("")

        '############################################################################################################################################################################
        '############################################################################################################################################################################
        '### CHECK ALL ACTIVE UNITS TO ASSIGN AIR UNITS WITHOUT HQ TO THE NEAREST SHQ, OHQ OR FIELD UNIT COMMANDER APPROPRIATE FOR THE UNIT TYPE OHQ ###############################
        '############################################################################################################################################################################
        '############################################################################################################################################################################

        For u = 0 To data.UnitCounter
            ' Air units whose current HQ has historical type below 8 and TempVar1 below 1 are
            ' moved to that HQ's own HQ. For example, an air unit under an operational HQ whose
            ' parent is a strategic HQ ends up under the strategic HQ. Only one level is climbed
            ' per run, and nothing changes when the parent index is -1.
            If data.UnitObj(u).Regime = data.Turn Then
                If data.UnitObj(u).Historical > -1 Then
                    If data.UnitObj(u).PreDef = -1 And data.UnitObj(u).IsHQ = False Then
                        If DrawMod.TGame.HandyFunctionsObj.HasUnitAirSF(u, False, False, False) = True Then
                            '### CAPABILITY TO CHECK NAV UNITS FOR PARENT OHQ IF CURRENT HQ IS NAV, IS OHQ, HISVAR #1 '##################################################
                            tmpX = data.UnitObj(u).HQ
                            If tmpX > -1 Then
                                uH = data.UnitObj(tmpX).Historical
                                If uH > -1 Then
                                    If ai.game.Data.HistoricalUnitObj(uH).Type < 8 And ai.game.Data.HistoricalUnitObj(uH).TempVar1 < 1 Then
                                        tmpX = data.UnitObj(tmpX).HQ
                                        If tmpX > -1 Then
                                            data.UnitObj(u).HQ = tmpX
                                        End If
                                    End If
                                End If
                            End If
                            '########################################################################################################################################################
                        End If
                    End If
                End If
            End If
        Next
        'Create a list of HQs that can receive an automatic assignment
        lCommanderList = New SimpleList

        ' Commander list: each live HQ of this regime with historical type below 7 and a valid
        ' HisVar 1 type id gets an entry. Data1 is set to its type's column 28 capacity, and
        ' Weight starts at 0.
        For u = 0 To data.UnitCounter
            If data.UnitObj(u).Regime = data.Turn Then
                If data.UnitObj(u).Historical > -1 Then
                    If data.UnitObj(u).PreDef = -1 And data.UnitObj(u).IsHQ = True Then
                        uH = data.UnitObj(u).Historical
                        If uH > -1 Then
                            If data.HistoricalUnitObj(uH).Type < 7 Then 'IF THE TOP UNIT IS NOT UNDEFINED
                                tmpX = data.HistoricalUnitObj(uH).GiveHisVarValue(1) 'Get the unit type ID by checking HisVar 1
                                If tmpX > -1 Then
                                    If data.HistoricalUnitObj(uH).Type <> 8 Then
                                        tmpZ = Val(data.StringListObj(slotOobTypes).GetData(0, tmpX, 28))
                                        ' FindNr on the unit id keeps one entry per HQ; a repeat
                                        ' only refreshes Data1.
                                        search = lCommanderList.FindNr(u, -1, -1, -1, -1, -1)
                                        If search = -1 Then
                                            lCommanderList.Add(u, 0, tmpZ, 0, 0, 0, 0, True, False)
                                        Else
                                            lCommanderList.Data1(search) = tmpZ
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next
        'Add the Weight List
        For u = 0 To data.UnitCounter
            ' Weight becomes the current load. Each live non-HQ unit attached to a listed HQ adds
            ' one to that HQ's Weight when its type has 1 in column 4. Units whose HQ is not in
            ' the list are not counted anywhere.
            If data.UnitObj(u).Regime = data.Turn Then
                If data.UnitObj(u).Historical > -1 And data.UnitObj(u).PreDef = -1 And data.UnitObj(u).IsHQ = False Then
                    uH = data.UnitObj(u).Historical
                    If uH > -1 = True Then
                        If data.UnitObj(u).HQ > -1 Then
                            tmpX = data.HistoricalUnitObj(uH).GiveHisVarValue(1) 'Get the unit type ID by checking HisVar #1
                            If tmpX > 0 Then
                                tmpY = Val(data.StringListObj(slotOobTypes).GetData(0, tmpX, 4))
                                If tmpY = 1 Then 'we are looking at a regular unit and not a taskforce
                                    'find the HQ in Weigh and add a weight
                                    search = lCommanderList.FindNr(data.UnitObj(u).HQ, -1, -1, -1, -1, -1)
                                    If search <> -1 Then
                                        lCommanderList.Weight(search) += 1
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next

        'Extract unitTypeIDs for the commander list
        For i = (lCommanderList.Counter) To 0 Step -1 'Check them from topdown, makes higher rate units have priority
            ' Data2 receives the level (column 2) of each commander's own type. That level caps
            ' the level of units the commander may take.
            uH = data.UnitObj(lCommanderList.Id(i)).Historical
            x = data.HistoricalUnitObj(uH).GiveHisVarValue(1)
            y = Val(data.StringListObj(slotOobTypes).GetData(0, x, 2))
            lCommanderList.Data2(i) = y
        Next

        'Start assigning units to commander positions
        For i = 0 To lCommanderList.Counter
            ' For each commander, every qualifying unit goes into tSimp as (unit, score) for
            ' sorting. It also goes into tSimp2 with its HQ at scan time in Data1, which is used
            ' later to pick a unit to drop.
            x = lCommanderList.Id(i) 'commanders unitID
            y = lCommanderList.Data2(i) 'unit type ID, needs to be same or smaller then what the commander is
            tSimp = New SimpleList
            tSimp2 = New SimpleList
            For i2 = 0 To data.UnitCounter
                If data.UnitObj(i2).Regime = data.Turn Then
                    If data.UnitObj(i2).PreDef = -1 And data.UnitObj(i2).IsHQ = False Then
                        uH0 = data.UnitObj(i2).HQ
                        If uH0 > -1 = True Then
                            'Get types
                            uH1 = data.UnitObj(uH0).Historical
                            uH2 = data.UnitObj(i2).Historical
                            If uH2 > -1 Then
                                'filter out certain kinds of units
                                canAdd = True
                                'Stop if the unit is already in combat
                                tmpY = data.HistoricalUnitObj(uH2).GiveHisVarValue(11) 'In combat
                                ' A unit is excluded if HisVar 11 is above 0, or if it has both
                                ' subformation type-variable matches (37 and 44). It is also
                                ' excluded if it has air subformations or its absolute power
                                ' points are below 1. When the designer value is 71 or more, a
                                ' TempCategory of 5 excludes it too.
                                If tmpY > 0 Then
                                    canAdd = False
                                End If
                                'Stop if the unit is an unmated CO squad
                                If DrawMod.TGame.HandyFunctionsObj.HasUnitSFTypeVar(i2, 37, 6, 6) = True And DrawMod.TGame.HandyFunctionsObj.HasUnitSFTypeVar(i2, 44, 12, -1) = True Then
                                    canAdd = False
                                End If
                                If DrawMod.TGame.HandyFunctionsObj.HasUnitAirSF(i2, False, False, False) = True Then
                                    canAdd = False
                                End If
                                'stop if the unit has no combat capacity left
                                If DrawMod.TGame.HandyFunctionsObj.GetPowerPtsAbsolute(i2, False, True) < 1 Then
                                    canAdd = False
                                End If
                                If CInt(Val(DrawMod.TGame.Data.Designer)) >= 71 Then
                                    If DrawMod.TGame.Data.UnitObj(i2).TempCategory = 5 Then
                                        canAdd = False
                                    End If
                                End If
                                If canAdd = True Then 'Check if an AUX
                                    tmpY = data.HistoricalUnitObj(uH2).GiveHisVarValue(1) 'Get the unit type ID by checking HisVar 1
                                    tmpZ = Val(data.StringListObj(slotOobTypes).GetData(0, tmpY, 2)) 'unit type levvel
                                    tmpW = Val(data.StringListObj(slotOobTypes).GetData(0, tmpY, 4)) 'Check if regular unit
                                    ' Only regular units (column 4 above 0) at or below the
                                    ' commander's level qualify, and only within distance 99.
                                    If tmpZ <= y And tmpW > 0 Then
                                        'Regular unit less or equal to the commander
                                        tmpX = DrawMod.TGame.HandyFunctionsObj.Distance(data.UnitObj(x).X, data.UnitObj(x).Y, 0, data.UnitObj(i2).X, data.UnitObj(i2).Y, 0, 99)
                                        ' Worked score: distance 6 gives 6*10+10 = 70. One level
                                        ' below the commander triples it to 210, two below
                                        ' multiplies it by 9 to 630, and same level or three or
                                        ' more below keep 70. A unit already under this commander
                                        ' first has its distance divided by 3, so 6 becomes 2 and
                                        ' the score 30. A role 8 or 10 share above 60 divides the
                                        ' result by 6, and above 30 by 3.
                                        If tmpX < 99 Then 'go through and create weight
                                            If uH0 = lCommanderList.Id(i) Then 'Is a unit of the command base or a colocated HQ
                                                tmpX = CInt(tmpX / 3)
                                            End If
                                            tmpX = (tmpX * 10) + 10
                                            If tmpZ = (y - 2) Then 'Type 2 away from commander
                                                tmpX = tmpX * 9
                                            End If
                                            If tmpZ = (y - 1) Then 'Type 1 away from commander
                                                tmpX = tmpX * 3
                                            End If
                                            'Lowers the chance that an already spearhead designated unit will get attached
                                            If ai.GetAIRolePercent(i2, 8) > 60 Then '8 = Spearhead
                                                tmpX = CInt(tmpX / 6)
                                            ElseIf ai.GetAIRolePercent(i2, 10) > 60 Then '10 = Cheif
                                                tmpX = CInt(tmpX / 6)
                                            ElseIf ai.GetAIRolePercent(i2, 8) > 30 Then '8 = Spearhead
                                                tmpX = CInt(tmpX / 3)
                                            ElseIf ai.GetAIRolePercent(i2, 10) > 30 Then '10 = Cheif
                                                tmpX = CInt(tmpX / 3)
                                            End If
                                            tSimp.Add(i2, tmpX, 0, 0, 0, 0, 0, True, False)
                                            tSimp2.Add(i2, tmpX, uH0, 0, 0, 0, 0, True, False)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            If tSimp.Counter > -1 = True Then 'Sort low to high and check if can be add to the commander until its full
                tSimp.SortHighSpeed()

                ' search counts units this commander has taken or already holds during this walk.
                search = 0 'counter of how many units attached to this particular leader
                For i2 = 0 To tSimp.Counter
                    unitT = tSimp.Id(i2)
                    hq = data.UnitObj(unitT).HQ
                    ' A unit whose current HQ has historical type below 7 is marked unmovable, so
                    ' at most the last branch can count it. Units under HQs of type 7 or higher,
                    ' or with no HQ, may be pulled.
                    canOHQMove = False 'Check if the assigned HQ is an OHQ or can move, if thats the case then dont allow swap
                    If hq > -1 Then
                        historic = data.UnitObj(hq).Historical
                        If data.HistoricalUnitObj(historic).Type < 7 Then 'IF THE TOP UNIT IS NOT UNDEFINED
                            canOHQMove = True
                        End If
                    End If
                    ' Four cases by load. Below capacity, the unit is attached and Weight grows.
                    ' Above capacity, the highest-scored tSimp2 entry recorded under this
                    ' commander is handed to the commander's own HQ and Weight drops. At exactly
                    ' capacity a swap is tried, and a unit already under x is just counted.
                    If lCommanderList.Data1(i) > lCommanderList.Weight(i) And data.UnitObj(unitT).HQ <> x And canOHQMove = False Then
                        search += 1
                        lCommanderList.Weight(i) += 1
                        data.UnitObj(unitT).HQ = x
                        ai.AddLog("-Assigned aux unit '" & data.UnitObj(unitT).Name & "' to '" & data.UnitObj(x).Name & "'.")
                    ElseIf lCommanderList.Weight(i) > lCommanderList.Data1(i) Then 'Switch out a weaker unit for a stronger unit
                        hRole = 0
                        replaceUnit = -1
                        For i3 = 0 To tSimp2.Counter 'starts going through all the units
                            If tSimp2.Data1(i3) = lCommanderList.Id(i) Then
                                If tSimp2.Weight(i3) > hRole Then
                                    hRole = tSimp2.Weight(i3)
                                    replaceUnit = tSimp2.Id(i3)
                                End If
                            End If
                        Next
                        ' The dropped unit takes the commander's own HQ, which is -1 when the
                        ' commander has none.
                        If replaceUnit > -1 Then
                            data.UnitObj(replaceUnit).HQ = data.UnitObj(x).HQ 'Gave away its commander
                            ai.AddLog("-REMOVED aux unit '" & data.UnitObj(replaceUnit).Name & "' from '" & data.UnitObj(x).Name & "'.")
                            lCommanderList.Weight(i) -= 1
                        End If
                    ElseIf data.UnitObj(unitT).HQ <> x And canOHQMove = False Then
                        search += 1
                        'Perform a test of the least roleImportant unit of the commander, and if it has a higher utility
                        hRole = 0
                        ' At capacity, the highest-scored unit currently under the commander is
                        ' found. It is swapped out when three times its score is below the
                        ' candidate's score, or when twice the candidate's TempUnitPowerAbs is
                        ' below its own. For example, a worst score of 40 against a candidate's
                        ' 130 swaps, since 120 < 130. Weight is unchanged because one unit leaves
                        ' and one joins.
                        replaceUnit = -1
                        For i3 = 0 To tSimp2.Counter 'starts going through all the units
                            If data.UnitObj(tSimp2.Id(i3)).HQ = lCommanderList.Id(i) Then
                                If tSimp2.Weight(i3) > hRole Then
                                    hRole = tSimp2.Weight(i3)
                                    replaceUnit = tSimp2.Id(i3)
                                End If
                            End If
                        Next
                        ' tmpZ is the candidate's own score, as recorded in tSimp2.
                        tmpZ = tSimp2.FindWeight(unitT, -1, -1, -1, -1, -1)
                        If replaceUnit > -1 Then
                            If hRole * 3 < tmpZ Or data.UnitObj(unitT).TempUnitPowerAbs * 2 < data.UnitObj(replaceUnit).TempUnitPowerAbs Then
                                data.UnitObj(replaceUnit).HQ = data.UnitObj(x).HQ 'Gave away its commander
                                data.UnitObj(unitT).HQ = x
                                ai.AddLog("-REMOVED aux unit '" & data.UnitObj(replaceUnit).Name & "' from '" & data.UnitObj(x).Name & "'.")
                                ai.AddLog("-Assigned aux unit '" & data.UnitObj(unitT).Name & "' to '" & data.UnitObj(x).Name & "'.")
                            End If
                        End If
                    ElseIf data.UnitObj(unitT).HQ = x Then
                        search += 1
                    End If
                    ' The walk stops once search reaches the capacity; with a capacity of 4 it
                    ' ends at the fourth counted unit. Removals in the over-capacity branch do not
                    ' count toward this.
                    If search >= lCommanderList.Data1(i) Then
                        Exit For
                    End If
                Next
            End If
        Next

        '############################################################################################################################################################################
        '############################################################################################################################################################################
        '### AUXILIARY UNITS GET SORTED TO THE MOST APPROPRIATE CARRIER (LOOSE CODE LOOKS BUT WORKS) #################################################################################
        '############################################################################################################################################################################
        '############################################################################################################################################################################

        'AIMatrix populate
        zoneMap = New AIMatrix(ai)
        ' zoneMap holds, for each hex, the value of the "Zones" hex library variable, which is
        ' later used to index carrierDat. Both loops include w and h.
        w = data.MapObj(0).MapWidth
        h = data.MapObj(0).MapHeight
        n = data.FindLibVar("Zones", "SE_Data")
        For x = 0 To w
            For y = 0 To h
                zoneMap.Value(x, y) = data.MapObj(0).HexObj(x, y).GetHexLibVarValue(n)
            Next
        Next

        'Generating carrier location matrix... PLEASE DONT USE AIMATRIX FOR THIS. you always forget about the +3 extra lists and so on..
        n = data.StringListObj(slotZones).GetHighestValue(0, False)
        ' carrierDat maps a zone value to an HQ unit, sized from the highest column-0 value of the
        ' zone list plus 500. For each zone owned by this regime whose column 6 names a location
        ' with HQ above 0, the slot at that location's hex zone value receives the location's HQ.
        ' Unset slots stay 0, which the final pass treats as having no carrier.
        Dim carrierDat(n + 500) As Integer 'loc value com from a lockups in the LOC analysis
        For i = 0 To data.StringListObj(slotZones).Length
            i2 = Val(data.StringListObj(slotZones).Data(i, 8))
            If i2 = data.RegimeObj(data.Turn).id Then
                u = Val(data.StringListObj(slotZones).Data(i, 6))
                If u > 0 Then
                    loc = DrawMod.TGame.HandyFunctionsObj.GetLocationByID(u)
                    If loc > -1 Then
                        n = zoneMap.Value(data.LocObj(loc).X, data.LocObj(loc).Y)
                        If n > 0 And data.LocObj(loc).HQ > 0 Then
                            carrierDat(n) = data.LocObj(loc).HQ
                        End If
                    End If
                End If
            End If
        Next

        '#################################################################################################################################
        '############### Sets all lower end units with no HQ to the same HQ as the facility  #############################################
        '#################################################################################################################################
        For u = 0 To data.UnitCounter
            ' Final pass over live, on-map units of this regime.
            If data.UnitObj(u).PreDef = -1 And data.UnitObj(u).X > -1 = True Then
                If data.UnitObj(u).Regime = data.Turn Then
                    x = data.UnitObj(u).X
                    y = data.UnitObj(u).Y

                    i = DrawMod.TGame.HandyFunctionsObj.GetPowerPtsAbsolute(u, False, True)
                    n = zoneMap.Value(x, y)

                    hQID0 = data.UnitObj(u).Historical
                    hQType0 = 0
                    If hQID0 > -1 Then hQType0 = data.HistoricalUnitObj(hQID0).Type

                    ' The zero defaults mean a unit with no HQ, or whose HQ has no parent, carries
                    ' type 0 and matches neither rule below.
                    hQID1 = data.UnitObj(u).HQ
                    hisHQ1 = 0
                    hQType1 = 0
                    hQID2 = 0
                    hisHQ2 = 0
                    hq2Type2 = 0
                    If hQID1 > -1 Then
                        hisHQ1 = data.UnitObj(hQID1).Historical
                        hQType1 = data.HistoricalUnitObj(hisHQ1).Type
                        hQID2 = data.UnitObj(hQID1).HQ
                        If hQID2 > -1 Then
                            hisHQ2 = data.UnitObj(hQID2).Historical
                            hq2Type2 = data.HistoricalUnitObj(hisHQ2).Type
                        End If
                    End If

                    ' AndAlso skips the carrierDat read when the hex has no positive zone value.
                    If n > 0 AndAlso carrierDat(n) > 0 Then
                        ' Rule 1: a unit directly under a type-8 HQ is moved to its zone's carrier
                        ' HQ when the two differ.
                        If hQType1 = 8 And carrierDat(n) <> hQID1 = True Then
                            ai.AddLog("Setting OHQ " & data.UnitObj(u).Name & " to SHQ: " & data.UnitObj(carrierDat(n)).Name)
                            data.UnitObj(u).HQ = carrierDat(n)
                        End If
                        ' Rule 2: a unit under a type-5 HQ that reports to a type-8 HQ moves to
                        ' the carrier only when all of these hold. Its HisVar 1 type must differ
                        ' from its HQ's, navy must be enabled and it must have no air
                        ' subformations. The iMap values at its hex and its HQ's hex must also
                        ' differ. Both rules read the HQ type captured before any change, so only
                        ' one can apply to a unit.
                        If hQType1 = 5 And hq2Type2 = 8 = True Then
                            If hQID0 > -1 AndAlso data.HistoricalUnitObj(hisHQ1).GiveHisVarValue(1) <> data.HistoricalUnitObj(hQID0).GiveHisVarValue(1) = True Then 'DIFFERENT UNIT TYPE
                                If DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled() = True Then
                                    If DrawMod.TGame.HandyFunctionsObj.HasUnitAirSF(u, False, False, False) = False Then 'only assign ships
                                        If iMap.Value(data.UnitObj(hQID1).X, data.UnitObj(hQID1).Y) <> iMap.Value(data.UnitObj(u).X, data.UnitObj(u).Y) Then 'not in the same zone
                                            ai.AddLog("Setting LOST AUX " & data.UnitObj(u).Name & " to SHQ: " & data.UnitObj(carrierDat(n)).Name)
                                            data.UnitObj(u).HQ = carrierDat(n)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                End If
            End If
        Next

        '### END OUTPUT TO AI HISTORY ###
        ai.WriteLog(tString)
    End Sub
End Class
