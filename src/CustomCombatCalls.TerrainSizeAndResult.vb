' Adjusts individual combat in three ways: a river or landscape percentage, a check on whether a
' small-size modifier applies, and the final result code of a hit. The first and third functions
' both scan the feats of each combatant in two passes, first the attacker's and then the
' defender's. For each feat they read every row of the behaviour string list whose column 1 holds
' that feat id, and a row is applied only when column 5 matches the function's own phase value.
' The result function then passes the result through a fixed chain of later steps: tax-rate
' conversion, hazards, sea escape, side effects and fauna feats. Each step sees what the steps
' before it produced. Both modifier functions write their last message into s9, which the caller
' passes ByRef.
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.GZip
Imports ICSharpCode.SharpZipLib.Core
Imports System.Math
Imports System
Imports ICSharpCode.SharpZipLib

Partial Public Class CustomCombatCalls

    ''' <summary>
    ''' Returns a percentage where 100 means no change. Feats can only raise it: the landscape
    ''' effect is capped by the row's maximum and the river effect by 100. s9 is changed only when a
    ''' feat actually moves the value, and then it holds the message of the last such feat.
    ''' </summary>
    Public Function IndividualCombatCall_RiverTypeAndLandscapeTypeModifier(ByRef cc As CombatClass, ByVal game As GameClass, ByVal attnr As Integer, ByVal defnr As Integer _
                        , ByVal isCounterAttack As Boolean, ByRef s9 As String, ByVal riverHpMod As Integer, ByVal landscapeAttMod As Integer, ByVal landscapeDefMod As Integer, ByVal riverType As Integer) As Integer

        Dim ISFType As Integer
        Dim tempValue As Integer
        Dim featSlot As Integer
        Dim effectType As Integer
        Dim tempvalue2 As Integer
        Dim tempvalue3 As Integer
        Dim effect As String
        Dim tempKI As Integer
        Dim featTypeId As Integer
        Dim normattack As Integer
        Dim historicalUnit As Integer
        Dim individualAttFeat As String
        Dim impactModifier As Integer
        Dim impactMinimum As Integer
        Dim impactMaximum As Integer
        Dim secondImpactLimit As Integer
        Dim featSearch As Integer
        Dim attackingHQ As Integer
        Dim attackingHQHistorical As Integer
        Dim defendingHQ As Integer
        Dim defendingHQHistorical As Integer
        Dim defenseRegimeID As Integer
        Dim defendingHQCapital As Integer
        Dim attackingHQCapital As Integer
        Dim attackShockFrontModifier As Integer
        Dim unitGroupFilter As Integer
        Dim attackType As Integer
        Dim defenseType As Integer
        Dim cycleNr As Integer
        Dim oldLandscapeValue As Integer
        Dim landscapeFilter As Integer

        attackingHQ = -1
        attackingHQCapital = -1
        defendingHQ = -1
        normattack = game.Data.SFTypeObj(cc.IList(defnr).ISFType).UnitGroup
        attackType = cc.IList(defnr).IUnr
        historicalUnit = game.Data.UnitObj(attackType).Historical
        attackingHQHistorical = game.Data.RegimeObj(game.Data.UnitObj(cc.IList(defnr).IUnr).Regime).id

        If historicalUnit > -1 Then
            attackingHQ = game.Data.HistoricalUnitObj(historicalUnit).ID
        End If

        ' Starts at the neutral 100. The three passed modifiers are then checked in order, so the
        ' last nonzero one wins. Example: riverHpMod 80 and landscapeDefMod 120 give 120, and the
        ' river value is ignored.
        tempValue = 100

        If riverHpMod <> 0 Then
            tempValue = riverHpMod
        End If

        If landscapeAttMod <> 0 Then
            tempValue = landscapeAttMod
        End If

        If landscapeDefMod <> 0 Then
            tempValue = landscapeDefMod
        End If

        ' The first pass applies the attacker's feats against the defender and the second applies
        ' the defender's feats against the attacker. From here on, attackType and defenseType hold
        ' slots in cc.IList, not unit numbers.
        For cycleNr = 1 To 2
            attackType = -1
            defenseType = -1

            If cycleNr = 1 Then
                attackType = attnr
                defenseType = defnr
            End If
            If cycleNr = 2 Then
                attackType = defnr
                defenseType = attnr
            End If

            'feats that modify impact
            If Not IsNothing(cc.IList(attackType).IunitFeat) Then
                ' Counter is inclusive, so slot Counter is read as well. Slots with an Id of zero
                ' or less are empty and are skipped.
                For featSlot = 0 To cc.IList(attackType).IunitFeat.Counter
                    If cc.IList(attackType).IunitFeat.Id(featSlot) > 0 Then
                        ' The feat counts only while the individual that FindISlot finds for the
                        ' feat's Data1 is neither killed, retreated nor retreating. Once that
                        ' individual leaves the fight, the feat stops working.
                        If cc.IList(cc.FindISlot(cc.IList(attackType).IunitFeat.Data1(featSlot))).IKilled = 0 And cc.IList(cc.FindISlot(cc.IList(attackType).IunitFeat.Data1(featSlot))).IRetreated = 0 And cc.IList(cc.FindISlot(cc.IList(attackType).IunitFeat.Data1(featSlot))).IRetreat = 0 Then
                            featTypeId = cc.IList(attackType).IunitFeat.Id(featSlot)
                            individualAttFeat = game.Data.StringListObj(slotUnitFeats).GetData(0, featTypeId, 2)

                            ' Every behaviour row is scanned, including index Length. A feat id
                            ' that appears on several rows applies each of them in row order, so
                            ' their effects stack on the running tempValue.
                            For featSearch = 0 To game.Data.StringListObj(slotBehaviour).Length
                                effectType = Val(game.Data.StringListObj(slotBehaviour).Data(featSearch, 0))
                                tempvalue2 = Val(game.Data.StringListObj(slotBehaviour).Data(featSearch, 1))

                                If tempvalue2 = featTypeId Then
                                    normattack = Val(game.Data.StringListObj(slotBehaviour).Data(featSearch, 3))
                                    tempKI = Val(game.Data.StringListObj(slotBehaviour).Data(featSearch, 4))
                                    attackShockFrontModifier = Val(game.Data.StringListObj(slotBehaviour).Data(featSearch, 5))
                                    unitGroupFilter = Val(game.Data.StringListObj(slotBehaviour).Data(featSearch, 6))
                                    landscapeFilter = Val(game.Data.StringListObj(slotBehaviour).Data(featSearch, 7))
                                    effect = game.Data.StringListObj(slotBehaviour).Data(featSearch, impactMinimum)
                                    impactModifier = Val(game.Data.StringListObj(slotBehaviour).Data(featSearch, 8))
                                    impactMaximum = Val(game.Data.StringListObj(slotBehaviour).Data(featSearch, 9))


                                    ' True here means the row takes effect. Any one of three
                                    ' combinations sets it: combat type 1 with column 3 equal to
                                    ' 1; combat type 3 with column 4 equal to 1; or column 4 equal
                                    ' to 1 while the feat holder's type has an ArtRange above
                                    ' zero. The next two checks can then clear it.
                                    Dim blockLocalType As Boolean = False
                                    'check all important variables if feat works
                                    If cc.CombatType = 1 And normattack = 1 Then
                                        blockLocalType = True
                                    End If

                                    If cc.CombatType = 3 And tempKI = 1 Then
                                        blockLocalType = True
                                    End If

                                    If tempKI = 1 And cc.game.Data.SFTypeObj(cc.IList(attackType).ISFType).ArtRange > 0 Then
                                        blockLocalType = True
                                    End If

                                    ' Column 5 picks the phase a row belongs to. This function
                                    ' applies only rows with 12, while the result function applies
                                    ' rows with 4, so one feat can have rows in both phases.
                                    If attackShockFrontModifier <> 12 Then
                                        blockLocalType = False
                                    End If
                                    ' Column 6 limits the row to one opposing unit group, and -1
                                    ' accepts any group. The comparison is against the other
                                    ' individual of the current pass.
                                    If unitGroupFilter > -1 And unitGroupFilter <> game.Data.SFTypeObj(cc.IList(defenseType).ISFType).UnitGroup Then
                                        blockLocalType = False
                                    End If


                                    If blockLocalType = True Then
                                        ' Effect 36 acts only in the first pass, on the attacker's
                                        ' feats, and only when column 7 is -1 or equals the
                                        ' landscape type of the target hex. Example: tempValue 80,
                                        ' column 8 = 30 and column 9 = 100 give 110, which is
                                        ' clamped to 100, and the message reads "from -20% to 0%".
                                        ' A value already at or above the cap is left alone and no
                                        ' message is written.
                                        If effectType = 36 AndAlso attackType = attnr AndAlso (landscapeFilter = -1 Or game.Data.MapObj(0).HexObj(cc.TargetX, cc.TargetY).LandscapeType = landscapeFilter) Then

                                            oldLandscapeValue = tempValue

                                            If tempValue < impactMaximum Then
                                                tempValue = tempValue + impactModifier

                                                If tempValue > impactMaximum Then
                                                    tempValue = impactMaximum
                                                End If

                                                s9 = individualAttFeat + " changed landscape modifier from " + (oldLandscapeValue - 100).ToString + "% to " + (tempValue - 100).ToString + "%."
                                            End If

                                        End If

                                        ' Effect 35 acts only in the second pass, on the
                                        ' defender's feats, with column 7 matched against
                                        ' riverType. The cap is a fixed 100, so it can only shrink
                                        ' a river penalty toward neutral. Example: 70 plus 20
                                        ' gives 90, reported as "-30% to -10%".
                                        If effectType = 35 AndAlso attackType = defnr AndAlso (landscapeFilter = -1 Or riverType = landscapeFilter) Then
                                            tempvalue3 = tempValue

                                            If tempValue < 100 Then
                                                tempValue = tempValue + impactModifier

                                                If tempValue > 100 Then
                                                    tempValue = 100
                                                End If

                                                s9 = individualAttFeat + "  changed river modifier from " + (tempvalue3 - 100).ToString + "% to " + (tempValue - 100).ToString + "%."
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next
            End If

        Next

        IndividualCombatCall_RiverTypeAndLandscapeTypeModifier = tempValue

    End Function

    ''' <summary>
    ''' Uses the attacker's type id as the key in column 5 of the models list and reads column 2,
    ''' which holds a regime id. That id is then turned into a regime index. The modifier applies
    ''' only when that index is above zero, so both index 0 and a failed lookup return False.
    ''' </summary>
    Public Function IndividualCombatCall_SmallSizeBGmodifierApplies(ByRef cc As CombatClass, ByVal game As GameClass, ByVal attnr As Integer, ByVal defnr As Integer) As Boolean
        Dim attSfTypeNr As Integer
        Dim attSfTypeId As Integer
        Dim modelsRegimeId As Integer
        Dim realRegime As Integer

        attSfTypeNr = cc.IList(attnr).ISFType
        attSfTypeId = game.Data.SFTypeObj(attSfTypeNr).Id
        modelsRegimeId = game.Data.StringListObj(slotModels).GetData(5, attSfTypeId, 2)
        realRegime = game.HandyFunctionsObj.GetRegimeByID(modelsRegimeId)

        If realRegime <= 0 Then
            Return (False)
        End If


        Return (True)
    End Function

    ''' <summary>
    ''' Takes the raw result code of one hit and returns the final one. The messages here use 1 for
    ''' KILL, 3 for RETREAT and 4 for PINNED, and the statistics further down treat any code other
    ''' than 0 as a hit. The steps run in a fixed order and each one sees the result left by the one
    ''' before it. Most steps replace s9, so usually only the last message survives; the fauna steps
    ''' at the end append to it.
    ''' </summary>
    Public Function IndividualCombatCall_ResultModifier(ByVal result As Integer, ByRef cc As CombatClass, ByVal game As GameClass, ByVal attnr As Integer, ByVal defnr As Integer _
                                                        , ByVal isCounterAttack As Boolean, ByVal attval As Single, ByVal defval As Single, ByRef s9 As String) As Integer
        Dim ISFType As Integer
        Dim chainUnit As Integer
        Dim featIndex As Integer
        Dim effectType As Integer
        Dim tempvalue As Integer
        Dim tempvalue2 As Integer
        Dim tempvalue3 As Integer
        Dim normattack As Integer
        Dim attselect As Integer
        Dim tempKI As Integer
        Dim effect As String
        Dim cycleNr As Integer
        Dim historicalUnit As Integer
        Dim attackingHQ As Integer
        Dim attackingParentHQ As Integer
        Dim attackerRegimeId As Integer
        Dim defendingHQ As Integer
        Dim defendingParentHQ As Integer
        Dim unitHisNr As Integer
        Dim defendingHQCapital As Integer
        Dim defenseRegimeID As Integer
        Dim individualAttFeat As String
        Dim impactModifier As Integer
        Dim impactMaximum As Integer
        Dim attackingHQCapital As Integer
        Dim attackShockFrontModifier As Integer
        Dim unitGroupFilter As Integer
        Dim impactMinimum As Integer
        Dim defenseUnit As Integer
        Dim attackType As Integer
        Dim defenseType As Integer
        Dim attackHQLevel As Integer
        Dim defenseHQLevel As Integer
        Dim featChance As Integer

        ' A value of -1 means no HQ of that kind was found in the command chain.
        attackingHQ = -1
        attackingParentHQ = -1
        defendingHQ = -1
        defendingParentHQ = -1
        attackingHQCapital = -1
        defendingHQCapital = -1
        normattack = game.Data.SFTypeObj(cc.IList(attnr).ISFType).UnitGroup
        attackType = cc.IList(attnr).IUnr
        historicalUnit = game.Data.UnitObj(attackType).Historical
        attackerRegimeId = game.Data.RegimeObj(game.Data.UnitObj(cc.IList(attnr).IUnr).Regime).id

        If historicalUnit > -1 Then
            attackingHQ = game.Data.HistoricalUnitObj(historicalUnit).ID
        End If

        ' Walks up the attacker's command chain, starting with its own unit, until HQ is -1. Every
        ' HQ found overwrites the earlier match: historical type 8 is recorded as the capital and
        ' type 5 or above as the parent, so the highest match up the chain wins. Each HQ is looked
        ' up through its Historical index, so an HQ in the chain needs a historical unit.
        chainUnit = attackType

        While chainUnit > -1
            unitHisNr = game.Data.UnitObj(chainUnit).Historical
            If game.Data.UnitObj(chainUnit).IsHQ = True Then
                If game.Data.HistoricalUnitObj(unitHisNr).Type = 8 Then
                    attackingHQCapital = game.Data.HistoricalUnitObj(unitHisNr).ID
                ElseIf game.Data.HistoricalUnitObj(unitHisNr).Type >= 5 Then
                    attackingParentHQ = game.Data.HistoricalUnitObj(unitHisNr).ID
                End If
            End If
            chainUnit = game.Data.UnitObj(chainUnit).HQ
        End While

        ' Turns the parent HQ's ID into a historical unit index. It stays -1 when the walk found
        ' no parent HQ.
        attackHQLevel = -1
        If attackingParentHQ > -1 Then
            attackHQLevel = game.HandyFunctionsObj.GetHistoricalUnitByID(attackingParentHQ)
        End If


        defenseType = game.Data.SFTypeObj(cc.IList(defnr).ISFType).UnitGroup
        defenseUnit = cc.IList(defnr).IUnr
        unitHisNr = game.Data.UnitObj(defenseUnit).Historical
        defenseRegimeID = game.Data.RegimeObj(game.Data.UnitObj(cc.IList(defnr).IUnr).Regime).id

        If unitHisNr > -1 Then
            defendingHQ = game.Data.HistoricalUnitObj(unitHisNr).ID
        End If

        ' Walks the defender's command chain in the same way as the attacker's, with the same
        ' overwrite rule.
        chainUnit = defenseUnit

        While chainUnit > -1
            unitHisNr = game.Data.UnitObj(chainUnit).Historical
            If game.Data.UnitObj(chainUnit).IsHQ = True Then
                If game.Data.HistoricalUnitObj(unitHisNr).Type = 8 Then
                    defendingHQCapital = game.Data.HistoricalUnitObj(unitHisNr).ID
                ElseIf game.Data.HistoricalUnitObj(unitHisNr).Type >= 5 Then
                    defendingParentHQ = game.Data.HistoricalUnitObj(unitHisNr).ID
                End If
            End If
            chainUnit = game.Data.UnitObj(chainUnit).HQ
        End While

        defenseHQLevel = -1
        If defendingParentHQ > -1 Then
            defenseHQLevel = game.HandyFunctionsObj.GetHistoricalUnitByID(defendingParentHQ)
        End If

        ' Clears s9 so that the text comes only from this call.
        s9 = ""
        ISFType = cc.IList(attnr).ISFType
        attselect = game.Data.SFTypeObj(ISFType).Id
        ' Applies the extra kill chance from additive model data. Column 0 of the models row keyed
        ' by the attacker's type id gives a model number. When that number is above zero, the
        ' additive list entry for key 540 gives a percentage bonus. The chance is
        ' ceiling(KillPercent × bonus / 100); example: KillPercent 30 and bonus 50 give 15%.
        ' Next(0, 100) returns 0 to 99, so N% succeeds when the roll is below N.
        tempvalue = game.Data.StringListObj(slotModels).GetData(5, attselect, 0)
        If tempvalue > 0 Then
            tempvalue2 = Val(game.Data.StringListObj(slotModelsAdditive).GetData2(0, tempvalue, 1, 540, 2))
            If tempvalue2 > 0 Then
                If result <> 1 Then
                    tempvalue3 = Math.Ceiling(game.Data.SFTypeObj(ISFType).KillPercent * tempvalue2 / 100)
                    s9 = individualAttFeat + " extra chance to KILL the target. " + tempvalue3.ToString + "% chance. "
                    If RandyNumber.Next(0, 100) < tempvalue3 Then
                        result = 1
                        s9 = s9 + "Succes!"
                    Else
                        s9 = s9 + "Failure. "
                    End If
                End If
            End If
        End If

        ' The feats run in the same two passes as the landscape function. Here column 7 holds a
        ' chance in percent and column 2 holds an effect text, which the plunder effect uses as a
        ' resource key.
        For cycleNr = 1 To 2
            attackType = -1
            defenseType = -1

            If cycleNr = 1 Then
                attackType = attnr
                defenseType = defnr
            End If
            If cycleNr = 2 Then
                attackType = defnr
                defenseType = attnr
            End If

            'feats that modify impact
            If Not IsNothing(cc.IList(attackType).IunitFeat) Then
                For featIndex = 0 To cc.IList(attackType).IunitFeat.Counter
                    If cc.IList(attackType).IunitFeat.Id(featIndex) > 0 Then
                        ' The feat counts only while its Data1 individual is still in the fight,
                        ' as in the landscape function.
                        If cc.IList(cc.FindISlot(cc.IList(attackType).IunitFeat.Data1(featIndex))).IKilled = 0 And cc.IList(cc.FindISlot(cc.IList(attackType).IunitFeat.Data1(featIndex))).IRetreated = 0 And cc.IList(cc.FindISlot(cc.IList(attackType).IunitFeat.Data1(featIndex))).IRetreat = 0 Then
                            tempKI = cc.IList(attackType).IunitFeat.Id(featIndex)
                            individualAttFeat = game.Data.StringListObj(slotUnitFeats).GetData(0, tempKI, 2)
                            For attselect = 0 To game.Data.StringListObj(slotBehaviour).Length
                                effectType = Val(game.Data.StringListObj(slotBehaviour).Data(attselect, 0))
                                tempvalue3 = Val(game.Data.StringListObj(slotBehaviour).Data(attselect, 1))
                                If tempvalue3 = tempKI Then
                                    normattack = Val(game.Data.StringListObj(slotBehaviour).Data(attselect, 3))
                                    tempvalue = Val(game.Data.StringListObj(slotBehaviour).Data(attselect, 4))
                                    attackShockFrontModifier = Val(game.Data.StringListObj(slotBehaviour).Data(attselect, 5))
                                    unitGroupFilter = Val(game.Data.StringListObj(slotBehaviour).Data(attselect, 6))
                                    featChance = Val(game.Data.StringListObj(slotBehaviour).Data(attselect, 7))
                                    effect = game.Data.StringListObj(slotBehaviour).Data(attselect, 2)
                                    impactModifier = Val(game.Data.StringListObj(slotBehaviour).Data(attselect, 8))
                                    impactMaximum = Val(game.Data.StringListObj(slotBehaviour).Data(attselect, 9))

                                    ' The gate is the same as in the landscape function, except
                                    ' that column 5 must equal 4 for the row to apply.
                                    Dim blockLocalType As Boolean = False
                                    'check all important variables if feat works
                                    If cc.CombatType = 1 And normattack = 1 Then
                                        blockLocalType = True
                                    End If

                                    If cc.CombatType = 3 And tempvalue = 1 Then
                                        blockLocalType = True
                                    End If

                                    If tempvalue = 1 And cc.game.Data.SFTypeObj(cc.IList(attackType).ISFType).ArtRange > 0 Then
                                        blockLocalType = True
                                    End If

                                    If attackShockFrontModifier <> 4 Then
                                        blockLocalType = False
                                    End If

                                    If unitGroupFilter > -1 And unitGroupFilter <> game.Data.SFTypeObj(cc.IList(defenseType).ISFType).UnitGroup Then
                                        blockLocalType = False
                                    End If

                                    If blockLocalType = True Then

                                        ' Effect 14 uses the defender's feats in the second pass
                                        ' to turn RETREAT into 0. Rows are applied in order, so a
                                        ' kill that an earlier effect 24 row turned into a retreat
                                        ' can still be cancelled here by a later row.
                                        If effectType = 14 AndAlso attackType = defnr AndAlso result = 3 Then
                                            s9 = individualAttFeat + " tried to prevent RETREAT result. " + featChance.ToString + "% chance. "
                                            If RandyNumber.Next(0, 100) < featChance Then
                                                result = 0
                                                s9 = s9 + "Succes!"
                                            Else
                                                s9 = s9 + "Failed."
                                            End If
                                        End If

                                        ' Effect 24 uses the defender's feats to turn a KILL into
                                        ' a RETREAT, not into a miss.
                                        If effectType = 24 AndAlso attackType = defnr AndAlso result = 1 Then
                                            s9 = individualAttFeat + " tried to prevent KILL result. " + featChance.ToString + "% chance. "
                                            If RandyNumber.Next(0, 100) < featChance Then
                                                result = 3
                                                s9 = s9 + "Succes!"
                                            Else
                                                s9 = s9 + "Failed."
                                            End If
                                        End If

                                        ' Effect 27 moves a share of the defender's readiness to
                                        ' the attacker on any hit. Example: defender readiness 55
                                        ' with a chance of 20 moves 11. The attacker's readiness
                                        ' is capped at 100, but the message reports the full
                                        ' amount moved.
                                        If effectType = 27 AndAlso attackType = attnr AndAlso result > 0 Then
                                            tempvalue3 = cc.IList(defnr).IRdn * featChance / 100
                                            cc.IList(defnr).IRdn -= tempvalue3
                                            cc.IList(attnr).IRdn += tempvalue3
                                            If cc.IList(attnr).IRdn > 100 Then cc.IList(attnr).IRdn = 100
                                            s9 = individualAttFeat + " took " + tempvalue3.ToString + " readiness from target and added it to own readiness."
                                        End If

                                        ' Effect 31 removes a share of the defender's experience
                                        ' on any hit. Example: experience 40 with 25 removes 10.
                                        If effectType = 31 AndAlso attackType = attnr AndAlso result > 0 Then
                                            tempvalue3 = cc.IList(defnr).IXp * featChance / 100
                                            cc.IList(defnr).IXp -= tempvalue3
                                            s9 = individualAttFeat + " destroyed " + tempvalue3.ToString + " experience of target."
                                        End If

                                        ' Effect 6 uses the attacker's feats to turn a miss (0) or
                                        ' a PINNED result (4) into a RETREAT.
                                        If effectType = 6 AndAlso attackType = attnr AndAlso (result = 0 Or result = 4) Then
                                            s9 = individualAttFeat + " tried to make enemy RETREAT. " + featChance.ToString + "% chance. "
                                            If RandyNumber.Next(0, 100) < featChance Then
                                                result = 3
                                                s9 = s9 + "Succes!"
                                            Else
                                                s9 = s9 + "Failed."
                                            End If
                                        End If

                                        ' Effect 4 gives plunder on a kill. The amount is the
                                        ' defender type's hit points against the attacker's unit
                                        ' group, times column 8, divided by 1000, plus 1. Example:
                                        ' 200 hit points and a modifier of 25 give 5 + 1 = 6. The
                                        ' amount is added to the attacker regime's entry under the
                                        ' effect text in the regime key list.
                                        If effectType = 4 AndAlso attackType = attnr AndAlso result = 1 Then
                                            tempvalue2 = game.Data.SFTypeObj(cc.IList(defnr).ISFType).HitPoints(game.Data.SFTypeObj(cc.IList(attnr).ISFType).UnitGroup)
                                            tempvalue = Val(impactModifier) * tempvalue2 / 1000
                                            tempvalue += 1
                                            If tempvalue > 0 Then
                                                s9 = individualAttFeat + " took " + tempvalue.ToString + " " + effect + " of plunder from killed target."
                                                tempvalue3 = Val(game.Data.StringListObj(slotRegimeKey).GetData2(0, attackerRegimeId, 1, effect, 2))
                                                tempvalue3 += tempvalue
                                                game.Data.StringListObj(slotRegimeKey).SetData2(0, attackerRegimeId, 1, effect, 2, tempvalue3, False)
                                            End If

                                        End If

                                        ' Effect 28 can turn any result other than KILL into a
                                        ' KILL, including a miss.
                                        If effectType = 28 AndAlso attackType = attnr AndAlso result <> 1 Then
                                            s9 = individualAttFeat + " tried to KILL the target. " + featChance.ToString + "% chance. "
                                            If RandyNumber.Next(0, 100) < featChance Then
                                                result = 1
                                                s9 = s9 + "Succes!"
                                            Else
                                                s9 = s9 + "Failed."
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next
            End If
        Next

        ' A RETREAT against a defender whose people have tv0 equal to game key 37 is always
        ' replaced. It becomes a kill when twice the attacker's KillPercent is at least a 0–99
        ' roll, and PINNED otherwise. Example: KillPercent 30 gives a kill on rolls 0 to 60, a 61%
        ' chance. The people and keys are read through TGame, not through the game parameter.
        If result = 3 Then
            Dim defPeople As Integer
            Dim tempvalue4 As Integer
            Dim defPeopleTax As Integer
            Dim taxrate As Integer
            Dim joyTaxRate As Integer

            defPeople = game.Data.SFObj(cc.IList(defnr).ISFNr).People

            If defPeople > -1 Then
                defPeopleTax = TGame.Data.PeopleObj(defPeople).tv0
                taxrate = Val(TGame.Data.StringListObj(slotGameKeys).GetData(0, 37, 2))

                If defPeopleTax = taxrate Then
                    If game.Data.SFTypeObj(cc.IList(attnr).ISFType).KillPercent * 2 >= RandyNumber.Next(0, 100) Then
                        result = 1
                    Else
                        result = 4
                    End If
                End If
            End If
        End If

        ' The hazard step runs only when the numeric value of Data.Designer is at least 186, the
        ' result is a hit other than KILL, and the shared hazardLevel is above zero. A defender
        ' without people is never affected.
        If CInt(Val(game.Data.Designer)) >= 186 Then
            If result <> 0 And result <> 1 And hazardLevel > 0 Then
                Dim defPeople As Integer
                Dim defCulture As Integer
                Dim tempvalue4 As Integer
                Dim defPeopleTax As Integer
                Dim taxrate As Integer
                Dim joyTaxRate As Integer
                Dim ex As Integer
                Dim hazardType As Integer
                Dim hazardRoll As Integer
                Dim roll As Integer
                Dim armorTypeId As Integer
                Dim hazardExempt As Boolean
                Dim ee As Integer
                Dim armorPoints As Integer
                Dim roll3 As Integer
                Dim percentChanceOfRiskAversion As Integer


                defPeople = game.Data.SFObj(cc.IList(defnr).ISFNr).People

                If defPeople > -1 Then
                    defPeopleTax = TGame.Data.PeopleObj(defPeople).tv0
                    taxrate = Val(TGame.Data.StringListObj(slotGameKeys).GetData(0, 37, 2))
                    joyTaxRate = Val(TGame.Data.StringListObj(slotGameKeys).GetData(0, 58, 2))

                    ' The culture is found by looking up the people's tv0 in the culture list and
                    ' reading column 1.
                    defCulture = Val(TGame.Data.StringListObj(slotCulture).GetData(0, defPeopleTax, 1))

                    ' The defender is exempt from hazards if any one of these holds: its type has
                    ' SFTypeVar 82 above zero; its culture is 105, 108, 109 or equals game key 58;
                    ' or its tv0 equals game key 37.
                    hazardExempt = False

                    If cc.game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(82) > 0 Then 'ignore hazards on target
                        hazardExempt = True
                    End If

                    If defCulture = 105 Then
                        hazardExempt = True
                    End If

                    If defCulture = 108 Then
                        hazardExempt = True
                    End If

                    If defCulture = 109 Then
                        hazardExempt = True
                    End If


                    If defCulture = joyTaxRate Then
                        hazardExempt = True
                    End If

                    If defPeopleTax = taxrate Then
                        hazardExempt = True
                    End If

                    If Not hazardExempt Then
                        ' The defender type's SFTypeVar 42 selects a row in the MM list, and
                        ' column 1 of that row gives the armor points that widen the resistance
                        ' draw.
                        armorTypeId = game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(42)
                        armorPoints = Val(game.Data.StringListObj(slotMM).GetData(0, armorTypeId, 1))

                        hazardType = TGame.Data.PeopleObj(defPeople).tv1

                        ' Exposure is drawn by Next(0, hazardLevel × 10 + 1). Resistance is 20
                        ' plus a draw from Next(0, armorPoints + 61), then raised by the entrenchment
                        ' percent. Example: entrenchment 50 turns a resistance of 60 into 90. The
                        ' hazard hits only when exposure is strictly greater.
                        roll = RandyNumber.Next(0, hazardLevel * 10 + 1)

                        roll3 = RandyNumber.Next(0, armorPoints + 61) + 20
                        If cc.IList(defnr).IEntrench > 0 Then
                            roll3 = roll3 + CInt(roll3 * cc.IList(defnr).IEntrench / 100)
                        End If

                        ' Resistance is never below 20, while exposure tops out at hazardLevel ×
                        ' 10. So at hazardLevel 1 the exposure, at most 10, can never win; at
                        ' level 3 it can reach 30 against an unarmored, unentrenched resistance of
                        ' 20 to 80.
                        If roll > roll3 Then
                            'roll failed

                            percentChanceOfRiskAversion = 35

                            If hazardType = 2 Then
                                percentChanceOfRiskAversion = 65
                            End If


                            If hazardType = 3 Then
                                percentChanceOfRiskAversion = 80
                            End If

                            If hazardType = 4 Then
                                percentChanceOfRiskAversion = 95
                            End If

                            If hazardType = 12 Then
                                percentChanceOfRiskAversion = 65
                            End If


                            If hazardType = 13 Then
                                percentChanceOfRiskAversion = 80
                            End If


                            If hazardType = 14 Then
                                percentChanceOfRiskAversion = 95
                            End If

                            ' When the hazard hits, s9 is rebuilt from scratch, so any earlier
                            ' feat or kill-chance message is lost.
                            s9 = ""

                            If result = 4 Then
                                s9 = "Result is PINNED. "
                            End If

                            If result = 3 Then
                                s9 = "Result is RETREAT. "
                            End If


                            s9 = s9 + "Hazard Exposure Roll (1d" + (hazardLevel * 10).ToString + ") > 1d" + (armorPoints + 60).ToString + "+20 => Suffered pressure loss. " + percentChanceOfRiskAversion.ToString + "% chance to avoid death. "
                            ' A failed save turns the PINNED or RETREAT result into a KILL. A
                            ' successful save leaves the result unchanged.
                            If RandyNumber.Next(0, 100) < percentChanceOfRiskAversion Then
                                s9 = s9 + "Save roll is Succes!"
                            Else
                                result = 1
                                s9 = s9 + "Save roll Failed."
                            End If
                        End If
                    End If
                End If
            End If
        End If

        ' A kill on a sea hex against a defender with a MoveType from 16 to 18 has a fixed 50%
        ' chance to become a RETREAT. tempKI is reused here only to hold that chance, and s9 is
        ' replaced.
        If result = 1 Then
            If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(cc.TargetX, cc.TargetY).LandscapeType).IsSea = True Then
                If game.Data.SFTypeObj(cc.IList(defnr).ISFType).MoveType >= 16 AndAlso game.Data.SFTypeObj(cc.IList(defnr).ISFType).MoveType <= 18 Then
                    tempKI = 50
                    s9 = "Sea Critter trying to use retreat into the deep sea to avoid the KILL hit. " + tempKI.ToString + "% chance. "
                    If RandyNumber.Next(0, 100) < tempKI Then
                        result = 3
                        s9 = s9 + "Succes!"
                    Else
                        s9 = s9 + "Failed."
                    End If
                End If
            End If
        End If

        ' This runs after every conversion above, so only a final KILL starts the personal combat
        ' roll. The regeneration step at the end can still reset the result to 0 after this call
        ' has run.
        If result = 1 Then
            PersonalCombatRoll(cc, game, cc.IList(defnr).IUnr, defnr, 50, "", False, False)
        End If

        ' On any hit, an SFTypeVar 81 above zero on either side's type is passed to
        ' MODL.AddWeight: the attacker's with 1 and the defender's with 5.
        If result <> 0 Then
            Dim tempValueA As Integer
            Dim tempvalueB As Integer
            tempValueA = game.Data.SFTypeObj(cc.IList(attnr).ISFType).SFTypeVar(81)
            tempvalueB = game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(81)

            If tempValueA > 0 Then
                MODL.AddWeight(tempValueA, 1, 0, 0, 0, 0, 0, True, False, False)
            End If

            If tempvalueB > 0 Then
                MODL.AddWeight(tempvalueB, 5, 0, 0, 0, 0, 0, True, False, False)
            End If
        End If

        ' The hit counters live on the SFType objects, so every individual of a type adds to the
        ' same totals. The attacker's var 4 counts all hits, var 5 hits on groups 3 or 4 and var 6
        ' hits on groups 8 or 9. The defender's vars 1, 2 and 3 count hits taken in the same way.
        If Not result = 0 Then
            'hit success for attacker
            game.Data.SFTypeObj(cc.IList(attnr).ISFType).SFTypeVar(4) += 1
            If game.Data.SFTypeObj(cc.IList(defnr).ISFType).UnitGroup = 3 Or game.Data.SFTypeObj(cc.IList(defnr).ISFType).UnitGroup = 4 Then
                game.Data.SFTypeObj(cc.IList(attnr).ISFType).SFTypeVar(5) += 1
            ElseIf game.Data.SFTypeObj(cc.IList(defnr).ISFType).UnitGroup = 8 Or game.Data.SFTypeObj(cc.IList(defnr).ISFType).UnitGroup = 9 Then
                game.Data.SFTypeObj(cc.IList(attnr).ISFType).SFTypeVar(6) += 1
            End If
            'hit taken
            game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(1) += 1
            If game.Data.SFTypeObj(cc.IList(attnr).ISFType).UnitGroup = 3 Or game.Data.SFTypeObj(cc.IList(attnr).ISFType).UnitGroup = 4 Then
                game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(2) += 1
            ElseIf game.Data.SFTypeObj(cc.IList(attnr).ISFType).UnitGroup = 8 Or game.Data.SFTypeObj(cc.IList(attnr).ISFType).UnitGroup = 9 Then
                game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(3) += 1
            End If
        End If

        ' On a miss, a defender type with SFTypeVar 82 above zero and SFTypeVar 8 above 100000 has
        ' the decimal digits of var 8 read. Being above 100000 ensures positions 5 and 6 exist.
        ' Digit 5 sets the attacker's morale loss as ceiling(morale × digit / 20), never going
        ' below 1. Example: morale 60 with digit 3 loses 9 and ends at 51.
        If result = 0 Then
            If cc.game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(82) > 0 Then
                If cc.game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(8) > 100000 Then
                    tempvalue3 = cc.IList(defnr).ISFType
                    If cc.game.Data.SFTypeObj(tempvalue3).SFTypeVar(8) > 0 Then
                        effect = cc.game.Data.SFTypeObj(tempvalue3).SFTypeVar(8).ToString

                        tempvalue2 = Val(Mid(effect, 5, 1))
                        If tempvalue2 > 0 Then
                            tempvalue3 = cc.IList(attnr).IMor
                            tempvalue = Math.Ceiling(tempvalue3 * tempvalue2 / 20)
                            cc.IList(attnr).IMor -= tempvalue
                            If cc.IList(attnr).IMor < 1 Then cc.IList(attnr).IMor = 1
                            s9 += "Morale loss for attacker due to Bane Fauna Feat. "
                        End If
                    End If
                End If
            End If
        End If


        ' Any hit on such a fauna defender uses digit 6 of SFTypeVar 8 for a 40 + 10 × digit
        ' percent chance to set the result back to 0; digit 2 gives 60%. This runs after the hit
        ' statistics, the weights and the personal roll, so their effects are not undone.
        If result <> 0 Then
            If cc.game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(82) > 0 Then
                If cc.game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(8) > 100000 Then
                    tempvalue3 = cc.IList(defnr).ISFType
                    If cc.game.Data.SFTypeObj(tempvalue3).SFTypeVar(8) > 0 Then
                        effect = cc.game.Data.SFTypeObj(tempvalue3).SFTypeVar(8).ToString

                        tempvalue2 = Val(Mid(effect, 6, 1))
                        If tempvalue2 > 0 Then
                            If RandyNumber.Next(0, 100) < 40 + tempvalue2 * 10 Then
                                'allow to negate unit damage
                                s9 += "Regenerate Fauna Feat cancels effects of hit. "
                                result = 0
                            End If
                        End If
                    End If
                End If
            End If
        End If

        ' The returned code is the one left after the regeneration step, and the caller acts on
        ' this value.
        IndividualCombatCall_ResultModifier = result

    End Function

 End Class
