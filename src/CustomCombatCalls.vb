
' Supplies scenario-specific hooks that a combat routine calls to adjust morale, experience, skill
' rolls, entrenchment and AI help. The constructor resolves the string-list indexes (the slot
' fields) once from library tags, and every hook then reads game data through them. Some results
' are kept on the instance for reuse: the skill-roll cache and the bunker multiplier are filled on
' first use and kept for later calls. Because of this, a fresh instance is needed wherever that
' state must start empty.
Partial Public Class CustomCombatCalls

    Public SL As SimpleList
    Public MODL As SimpleList
    Public logLeaderBonus As SimpleList, logLeaderBonusDef As SimpleList, otherBonus As SimpleList, otherBonusDef As SimpleList
    ''' <summary>
    ''' Holds one entry per character and skill pair, with the rolled result stored alongside and
    ''' read back through Data2 by CachedSkillRoll.
    ''' </summary>
    Public SkillCacheList As SimpleList
    Public slotModelsAdditive As Integer
    Public slotRegimeTech As Integer
    Public slotModelsClean As Integer
    Public slotModels As Integer
    Public slotGameKeys As Integer
    Public slotLeaders As Integer
    Public slotRegimes As Integer
    Public slotZones As Integer
    Public slotUnitFeats As Integer
    Public slotCharSkill As Integer
    Public slotChar As Integer
    Public slotAssets As Integer
    Public slotCulture As Integer
    Public slotAssetTypes As Integer
    Public slotBehaviour As Integer
    Public slotSkill As Integer
    Public slotRegimeKey As Integer
    Public slotMM As Integer
    Public slotSkillTypes As Integer
    Public rememberRadPts As Integer
    Public difficultyLevel As Integer
    Public airEnabled As Boolean
    ''' <summary>
    ''' Scales skill influence; the constructor raises it to 1 for designer versions below 103.
    ''' </summary>
    Public SKILLEFFECT As Single = 0.5
    ''' <summary>
    ''' False until EntrenchModifier first computes EntrBunkerMod, which is then reused for the rest
    ''' of this instance's life.
    ''' </summary>
    Public EntrBunkerInit As Boolean
    Public EntrBunkerMod As Single = 1, EntrAssetMod As Single = 1
    Public tempOppositeSideEffect As Boolean = False
    ''' <summary>
    ''' Stays 0 unless the designer version is 186 or higher, when the constructor reads it from the
    ''' game keys list.
    ''' </summary>
    Public hazardLevel As Integer = 0


    Public Sub New()
        ' Val returns 0 for a non-numeric designer string, so such data also takes the full skill
        ' effect of 1.
        If CInt(Val(TGame.Data.Designer)) < 103 Then SKILLEFFECT = 1
        SL = New SimpleList
        MODL = New SimpleList
        logLeaderBonus = New SimpleList
        logLeaderBonusDef = New SimpleList
        otherBonus = New SimpleList
        otherBonusDef = New SimpleList
        SkillCacheList = New SimpleList
        ' Each slot is found by passing a tag from the SE_Data library to CheckStringlistID and
        ' turning the result into a list index. The other hooks use these indexes directly and
        ' need no further lookups.
        slotModelsAdditive = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 363, 0, 0))
        slotModelsClean = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 229, 0, 0))
        slotModels = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 228, 0, 0))
        slotGameKeys = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 156, 0, 0))
        slotLeaders = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
        slotRegimes = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 143, 0, 0))
        slotZones = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 123, 0, 0))
        slotUnitFeats = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 402, 0, 0))
        slotCharSkill = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 199, 0, 0))
        slotChar = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
        slotAssets = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 148, 0, 0))
        slotAssetTypes = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 144, 0, 0))
        slotBehaviour = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 404, 0, 0))
        slotSkill = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 199, 0, 0))
        slotRegimeKey = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 210, 0, 0))
        slotMM = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 446, 0, 0))
        slotSkillTypes = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 203, 0, 0))
        slotCulture = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 306, 0, 0))
        slotRegimeTech = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 187, 0, 0))
        ' An unreadable entry gives 0, which matches none of the difficulty tiers used in
        ' AIHelpCombatChanger.
        difficultyLevel = CInt(Val(TGame.Data.StringListObj(slotGameKeys).GetData(0, 42, 2)))
        EntrBunkerInit = False
        airEnabled = TGame.EventRelatedObj.Helper_AirEnabled()
        If CInt(Val(TGame.Data.Designer)) >= 186 Then
            hazardLevel = CInt(Val(TGame.Data.StringListObj(slotGameKeys).GetData(0, 76, 2)))
        End If
    End Sub


    Public Function HasCustumCalls() As Boolean
        Return True
    End Function


    ''' <summary>
    ''' Zeroes the morale change when the unit's people have a tv0 equal to a configured game-key
    ''' value. The people are taken from the combat individual when inr is 0 or more, otherwise from
    ''' sfNr. If both are negative, morMod comes back unchanged.
    ''' </summary>
    Public Function IndividualMORMod(ByRef cc As CombatClass, inr As Integer, morMod As Integer, Optional sfNr As Integer = -1) As Integer
        Dim cmd As Integer
        Dim peopleId As Integer
        If inr > -1 Then peopleId = TGame.Data.SFObj(cc.IList(inr).ISFNr).People Else If sfNr > -1 Then peopleId = TGame.Data.SFObj(sfNr).People Else Return morMod
        cmd = TGame.Data.PeopleObj(peopleId).tv0
        Dim nocombat As Integer = CInt(Val(TGame.Data.StringListObj(slotGameKeys).GetData(0, 37, 2)))
        If cmd = nocombat Then morMod = 0
        Return morMod
    End Function


    ''' <summary>
    ''' Uses the same people lookup and game-key test as IndividualMORMod, but zeroes the experience
    ''' award instead.
    ''' </summary>
    Public Function IndividualXPMod(ByRef cc As CombatClass, inr As Integer, xpToBeGiven As Integer, Optional sfNr As Integer = -1) As Integer
        Dim cmd As Integer
        Dim peopleId As Integer
        If inr > -1 Then peopleId = TGame.Data.SFObj(cc.IList(inr).ISFNr).People Else If sfNr > -1 Then peopleId = TGame.Data.SFObj(sfNr).People Else Return xpToBeGiven
        cmd = TGame.Data.PeopleObj(peopleId).tv0
        Dim nocombat As Integer = CInt(Val(TGame.Data.StringListObj(slotGameKeys).GetData(0, 37, 2)))
        If cmd = nocombat Then xpToBeGiven = 0
        Return xpToBeGiven
    End Function


    ''' <summary>
    ''' Rolls a character's skill once and returns the stored result on later calls. This keeps
    ''' repeated checks in the same combat consistent.
    ''' </summary>
    Public Function CachedSkillRoll(ByVal game As GameClass, charId As Integer, skillId As Integer) As Integer
        Dim f As Integer = SkillCacheList.FindNr(charId, skillId, -1, -1, -1, -1)
        Dim r As Integer = 0
        ' In preview mode the cache is ignored, so each call rolls afresh. The new result is still
        ' appended to the list.
        If game.TempCombat.previewMode Then f = -1
        If f < 0 Then
            r = game.EventRelatedObj.CheckHardcoded_SkillRoll(charId, skillId, False, 0, False, False, False, False, False)
            SkillCacheList.Add(charId, 1, skillId, r, 0, 0, 0, False, False)
        Else
            r = SkillCacheList.Data2(f)
        End If
        Return r
    End Function


    ''' <summary>
    ''' Raises a defender's entrenchment by a multiplier built from bunker points on the combat's
    ''' target hex. The target hex is read from the combat itself, so curX and curY do not affect
    ''' the result.
    ''' </summary>
    Public Function EntrenchModifier(ByRef cc As CombatClass, indNr As Integer, curX As Integer, curY As Integer, entr As Integer) As Integer
        ' Attackers, and data older than designer version 112, get entr back unchanged.
        If cc.IList(indNr).IAttacker = 0 And CInt(Val(cc.game.Data.Designer)) >= 112 Then
            If Not EntrBunkerInit Then
                With cc.game.Data
                    Dim f As Integer
                    Dim ax As Integer, ay As Integer, atype As Integer, bpts As Integer, bonus As Integer, pw As Integer, tBunkerPts As Integer
                    f = .FindLibVar("bunkerPoints", "SE_Data")
                    tBunkerPts = cc.game.Data.MapObj(0).HexObj(cc.TargetX, cc.TargetY).GetHexLibVarValue(f)
                    EntrAssetMod = 1
                    bonus = 0
                    ' Each asset standing on the target hex adds bpts*(5+pw), with pw raised to at
                    ' least 1. For example, bpts 2 and pw 0 add 2*(5+1)=12.
                    For aa As Integer = 0 To cc.game.Data.StringListObj(slotAssets).Length
                        ax = CInt(Val(cc.game.Data.StringListObj(slotAssets).Data(aa, 3)))
                        ay = CInt(Val(cc.game.Data.StringListObj(slotAssets).Data(aa, 4)))
                        If ax = cc.TargetX And ay = cc.TargetY Then
                            atype = CInt(Val(cc.game.Data.StringListObj(slotAssets).Data(aa, 1)))
                            bpts = CInt(Val(cc.game.Data.StringListObj(slotAssetTypes).GetData(0, atype, 2)))
                            pw = CInt(Val(cc.game.Data.StringListObj(slotAssetTypes).GetData(0, atype, 13)))
                            If pw < 1 Then pw = 1
                            bonus += bpts * (5 + pw)
                        End If
                    Next
                    If bonus > 0 Then
                        tBunkerPts += bonus
                    End If
                    EntrBunkerInit = True
                    EntrBunkerMod = 1
                    Dim excess As Single
                    If tBunkerPts > 0 Then
                        Dim supp As Integer = 0, thres As Integer = 0, n As Integer = 0
                        ' supp is ten times the summed PowerPts of all defending individuals.
                        For eni As Integer = 0 To cc.ICounter
                            If cc.IList(eni).IAttacker = 0 Then supp += cc.game.Data.SFTypeObj(cc.IList(eni).ISFType).PowerPts * 10
                        Next
                        thres = CInt(Math.Sqrt(tBunkerPts) * 10)
                        ' The floor of sqrt(points)*10 keeps supp positive whenever any points
                        ' exist, so the loop always ends.
                        If supp < thres Then supp = thres
                        ' Each pass absorbs one supp's worth of points and adds up to 0.25. For
                        ' example, 400 points with supp 150 gives a floor of 200 and supp 200. The
                        ' first pass has excess 2, capped to 1, leaving 200 points and a
                        ' multiplier of 1.25. The second pass has excess 1, leaving 0 points and a
                        ' multiplier of 1.5.
                        Do While tBunkerPts > 0 And supp > 0
                            excess = CSng(tBunkerPts / supp)
                            If excess > 1 Then excess = 1
                            tBunkerPts -= supp
                            EntrBunkerMod += excess * 0.25
                        Loop
                    End If
                End With
            End If
            ' The multiplier starts at 1 and only grows, so entrenchment is never reduced here.
            ' With the 1.5 from the example, entr 10 becomes 15.
            entr *= EntrBunkerMod
        End If
        Return CInt(entr)
    End Function


    ''' <summary>
    ''' Changes help-combat only when it is 0 or more and both units belong to AI regimes. The
    ''' column-1 value of each regime decides the case. AndAlso stops the checks at the first false
    ''' condition.
    ''' </summary>
    Public Function AIHelpCombatChanger(ByRef cc As CombatClass, forNr As Integer, againstNr As Integer, tHelpCombat As Integer) As Integer
        Dim loyal As Integer
        If tHelpCombat >= 0 AndAlso cc.game.Data.RegimeObj(TGame.Data.UnitObj(cc.IList(forNr).IUnr).Regime).AI AndAlso cc.game.Data.RegimeObj(TGame.Data.UnitObj(cc.IList(againstNr).IUnr).Regime).AI Then
            Dim regimeId As Integer = cc.game.Data.RegimeObj(TGame.Data.UnitObj(cc.IList(forNr).IUnr).Regime).id
            Dim regimeId2 As Integer = cc.game.Data.RegimeObj(TGame.Data.UnitObj(cc.IList(againstNr).IUnr).Regime).id
            Dim hostility As Integer = CInt(Val(cc.game.Data.StringListObj(slotRegimes).GetData(0, regimeId, 1)))
            loyal = CInt(Val(cc.game.Data.StringListObj(slotRegimes).GetData(0, regimeId2, 1)))
            ' For example, when both values are 1 and difficultyLevel is 20, an input of 20
            ' becomes 80. Difficulty values other than 10, 20 or 30 and above add nothing.
            If hostility > 1 And loyal = 1 Then
                'Fanatic helps anyone that acknowledges him as a leader
                tHelpCombat = 0
            ElseIf hostility = 1 And loyal <= 1 Then
                'Loyal servant helps other servants and refuses to help outcasts
                If difficultyLevel = 10 Then tHelpCombat += 30
                If difficultyLevel = 20 Then tHelpCombat += 60
                If difficultyLevel >= 30 Then tHelpCombat += 90
            End If
        End If
        Return tHelpCombat
    End Function


    ''' <summary>
    ''' Sets Utemp1 to zero for every unit from index 0 through UCounter inclusive; no other field
    ''' is touched.
    ''' </summary>
    Public Sub ResetUtemp123(ByRef cc As CombatClass)
        For ui As Integer = 0 To cc.UCounter
            cc.UList(ui).Utemp1 = 0
        Next
    End Sub

End Class
