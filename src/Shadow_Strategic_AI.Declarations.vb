Partial Public Class Shadow_Strategic_AI
    ' Attitude of this AI, percent, 100 = neutral. No file shows where they come from; the creator
    ' (DC2AIClass.NewStrategicAI) starts them at 100.
    Public aiHawk As Integer
    Public aiFear As Integer
    Public aiLoyal As Integer

    ' Air planning, set by InitializeAir.
    Public Air_Yes As Boolean
    Public Air_JustFlak As Boolean
    Public Air_None As Boolean
    Public Air_Flak_AsPercentage_Of_Land As Integer
    Public Air_Economical_AirBased As Integer
    Public Air_Economical_RocketBased As Integer
    Public Air_Economical_ThopterBased As Integer
    Public Air_Cover As Integer
    Public Air_Support As Integer
    Public OurLossDueToTank As Integer
    Public OurLossDueToAir As Integer
    Public OurKillDueToTank As Integer
    Public OurKillDueToAir As Integer

    ' Per SHQ (index into ShqList), ReDim'd by SetStrategicAnalysis.
    Public friendlyAir As Integer()
    Public enemyAir As Integer(,)
    Public enemyAllEco As Integer()
    Public enemyHexes As Integer()
    Public enemyTotalValueWeAtt As Integer()
    Public enemyTotalValueWeDef As Integer()
    Public friendlyMilitaryValueUnMod As Integer()
    Public shqEmptyZones As Integer()

    ' Per island, filled by the ocean analysis.
    Public islandPortLevel As Integer()
    Public islandrealPortLevel As Integer()
    Public islandrealPortAssetId As Integer()
    Public islandFriendlyTroops As Integer()
    Public islandEnemyTroops As Integer()
    Public iTradeHouseShipShortageFactor As Integer()
    Public iContractCreditsMissing As Integer
    Public iWar As SimpleList
    Public iTarget As SimpleList

    ' Indexes into data.StringListObj, set by the creator.
    Public slotAiCards As Integer
    Public slotAiTech As Integer
    Public slotAssetPresentation As Integer
    Public slotCards As Integer
    Public slotDipCards As Integer
    Public slotModelHistory As Integer
    Public slotNeighbours As Integer
    Public slotProdType As Integer
    Public slotProfileDoc As Integer
    Public slotRegimeTech As Integer
    Public slotTechType As Integer
    Public slotToeTypes As Integer
    Public slotTraderItems As Integer
    Public slotTraders As Integer
    Public slotTraderZones As Integer

    ''' <summary>
    ''' Design choices for an air model type (101-129), as pairs of choice slot (Id) and part
    ''' (Weight), like ModelsChoicesForAI. No file shows a rule of its own for air designs, so the
    ''' per-slot choice of ModelsChoicesForAI is used; a follow-up version keeps the parts the
    ''' choice list gives, since no file records the parts of the previous version.
    ''' </summary>
    Public Function ModelsChoicesForAI_Air(modelTypeId As Integer, ByRef ecoAi As Shadow_Economic_AI, lowBudgetVersion As Boolean, tStage As Integer, isFirstVersion As Boolean, previousVersion As Integer) As SimpleList
        Return ModelsChoicesForAI(modelTypeId, ecoAi, lowBudgetVersion, tStage)
    End Function

    ''' <summary>
    ''' Multiplier on a design's weight from its weapon type or its armour type (-1 = not given):
    ''' the type's value in SE_Data 446 (column 1) against the average of the positive values in
    ''' that list, so an average type gives 1; a type without a positive value gives 1. The callers
    ''' show the list but no formula; this one is a stand-in.
    ''' </summary>
    Public Function GetWeaponArmourScore(weaponType As Integer, armourType As Integer) As Single
        Dim values As StringListClass = data.StringListObj(DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 446, 0, 0)))
        Dim score As Single = 1
        Dim total, count, row As Integer
        For row = 0 To values.Length
            If Val(values.Data(row, 1)) > 0 Then
                total += CInt(Val(values.Data(row, 1)))
                count += 1
            End If
        Next
        For Each typeId As Integer In {weaponType, armourType}
            If typeId > -1 AndAlso Val(values.GetData(0, typeId, 1)) > 0 Then
                score *= CSng(Val(values.GetData(0, typeId, 1)) * count / total)
            End If
        Next
        Return score
    End Function
End Class
