Partial Public Class Shadow_Strategic_AI
    Public aiFear As Integer
    Public aiHawk As Integer
    Public aiLoyal As Integer
    Public Air_Cover As Integer
    Public Air_Economical_AirBased As Integer
    Public Air_Economical_RocketBased As Integer
    Public Air_Economical_ThopterBased As Integer
    Public Air_Flak_AsPercentage_Of_Land As Integer
    Public Air_JustFlak As Boolean
    Public Air_None As Boolean
    Public Air_Support As Integer
    Public Air_Yes As Boolean
    Public enemyAir As Integer(,)
    Public enemyAllEco As Integer()
    Public enemyHexes As Integer()
    Public enemyTotalValueWeAtt As Integer()
    Public enemyTotalValueWeDef As Integer()
    Public friendlyAir As Integer()
    Public friendlyMilitaryValueUnMod As Integer()
    Public Function GetWeaponArmourScore(ByVal p1 As Integer, ByVal p2 As Integer) As Single
        Throw New NotImplementedException()
    End Function
    Public iContractCreditsMissing As Integer
    Public islandEnemyTroops As Integer()
    Public islandFriendlyTroops As Integer()
    Public islandPortLevel As Integer()
    Public islandrealPortAssetId As Integer()
    Public islandrealPortLevel As Integer()
    Public iTarget As SimpleList
    Public iTradeHouseShipShortageFactor As Integer()
    Public iWar As SimpleList
    Public Function ModelsChoicesForAI_Air(ByVal p1 As Integer, ByVal p2 As Shadow_Economic_AI, ByVal p3 As Boolean, ByVal p4 As Integer, ByVal p5 As Boolean, ByVal p6 As Integer) As SimpleList
        Throw New NotImplementedException()
    End Function
    Public OurKillDueToAir As Integer
    Public OurKillDueToTank As Integer
    Public OurLossDueToAir As Integer
    Public OurLossDueToTank As Integer
    Public shqEmptyZones As Integer()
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
End Class
