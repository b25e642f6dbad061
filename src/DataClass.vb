Public Class DataClass
    ''' <summary>Reads the scenario file into a new DataClass.</summary>
    Public Shared Function LoadFromFile(ByVal path As String) As DataClass
        Throw New NotImplementedException()
    End Function
    Public ActionCardCounter As Integer
    Public ActionCardObj As ActionCardClass()
    Public Sub AddActionCard()
        Throw New NotImplementedException()
    End Sub
    Public Designer As String
    Public DontShowAIMove As Boolean
    Public Function FindLibVar(ByVal p1 As String, ByVal p2 As String) As Integer
        Throw New NotImplementedException()
    End Function
    Public FOWOn As Boolean
    Public GameID As Integer
    Public HistoricalUnitObj As HistoricalClass()
    Public LandscapeTypeCounter As Integer
    Public LandscapeTypeObj As LandscapeTypeClass()
    Public LocCounter As Integer
    Public LocObj As LocationClass()
    Public MapObj As MapClass()
    Public PeopleObj As PeopleClass()
    Public RegimeCounter As Integer
    Public RegimeObj As RegimeClass()
    Public ReinfCounter As Integer
    Public ReinfId As Integer()
    Public ReinfLibId As LibIdClass()
    Public ReinfName As String()
    Public Sub RemoveActionCard(ByVal p1 As Integer, ByVal p2 As Boolean)
        Throw New NotImplementedException()
    End Sub
    Public Sub RemoveUnit(ByVal p1 As Integer, ByVal p2 As Object, ByVal p3 As Boolean)
        Throw New NotImplementedException()
    End Sub
    Public RiverTypeCounter As Integer
    Public RiverTypeObj As RiverTypeClass()
    Public RoadTypeCounter As Integer
    Public RoadTypeObj As RoadTypeClass()
    Public Round As Integer
    Public RuleVar As Single()
    Public SFObj As SFClass()
    Public SFTypeCounter As Integer
    Public SFTypeObj As SFTypeClass()
    Public ShrowdOn As Boolean
    Public StringListObj As List(Of StringListClass)
    Public Turn As Integer
    Public UnitCounter As Integer
    Public UnitObj As UnitClass()
End Class

Public Class UnitClass
    Public AIAttack As Integer
    Public AINavtargetX As Integer
    Public AINavtargetY As Integer
    Public AITempPortX As Integer
    Public AITempPortY As Integer
    Public Historical As Integer
    Public HQ As Integer
    Public IsHQ As Boolean
    Public items As ItemList
    Public Map As Integer
    Public Name As String
    Public PreDef As Integer
    Public Regime As Integer
    Public SFCount As Integer
    Public SFList As Integer()
    Public SupplyConsume As Integer
    Public tempAirAtt As Integer
    Public TempCategory As Integer
    Public TempCategory2 As Integer
    Public tempSFTypeBitmap As Bitmap
    Public TempUnitPower As Integer
    Public TempUnitPowerAbs As Integer
    Public TempUnitSelectable As Boolean
    Public X As Integer
    Public Y As Integer
End Class

Public Class RegimeClass
    Public ActionCard As Integer()
    Public ActionCardCounter As Integer
    Public Sub AddActionCard(ByVal p1 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public AI As Boolean
    Public AIHelpCombat As Integer
    Public AIHelpMove As Integer
    Public AIVP As AIMatrix()
    Public id As Integer
    Public Name As String
    Public ProdBonus As Integer
    Public RegimeRel As Integer()
    Public ResPts As Integer
    Public TempSelectable As Boolean
End Class

Public Class SFClass
    Public CurrentEntrench As Integer
    Public Mor As Integer
    Public People As Integer
    Public Qty As Integer
    Public Rdn As Integer
    Public Type As Integer
End Class

Public Class SFTypeClass
    Public AARange As Integer
    Public AirAPRule As Integer
    Public AIRoleScore As Integer()
    Public ArtRange As Integer
    Public AttackPower As Integer()
    Public Attacks As Integer
    Public BackBench As Boolean
    Public EndCombatRound As Integer
    Public HitPoints As Integer()
    Public Id As Integer
    Public KillPercent As Integer
    Public MoveType As Integer
    Public Name As String
    Public PowerPts As Integer
    Public ReinforcementType As Integer
    Public RetreatPercent As Integer
    Public SFTypeVar As Integer()
    Public TempAvgCombatMatrixAtt As Single
    Public Theater As Integer
    Public UnitGroup As Integer
    Public Weight As Integer
End Class

Public Class HistoricalClass
    Public BattleGroup As Integer
    Public Function GiveHisVarValue(ByVal p1 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public HisVarCount As Integer
    Public HisVarType As Integer()
    Public HisVarValue As Integer()
    Public ID As Integer
    Public Name As String
    Public Sub SetHisVarValue(ByVal p1 As Integer, ByVal p2 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public SmallGfx As Integer
    Public TempVar1 As Integer
    Public Type As Integer
End Class

Public Class LocationClass
    Public HQ As Integer
    Public ID As Integer
    Public LogCounter As Integer
    Public LogData1 As Integer()
    Public LogData3 As Integer()
    Public LogType As Integer()
    Public Map As Integer
    Public Name As String
    Public X As Integer
    Public Y As Integer
End Class

Public Class MapClass
    Public HexObj As HexClass(,)
    Public MapHeight As Integer
    Public MapWidth As Integer
End Class

Public Class HexClass
    Public AreaCode As Integer()
    Public Function GetHexLibVarValue(ByVal p1 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public LandscapeType As Integer
    Public LISpoints As Integer()
    Public LIStotalHistory As Integer()
    Public Location As Integer
    Public MaxRecon As Integer
    Public ReconPts As Integer()
    Public Regime As Integer
    Public RoadType As Integer()
    Public Sub SetHexLibVarValue(ByVal p1 As Integer, ByVal p2 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public tempPreviewAssetLIS As Integer()
    Public tempPreviewLIS As Integer()
    Public UnitCounter As Integer
    Public UnitList As Integer()
    Public VP As Integer
End Class

Public Class PeopleClass
    Public tv0 As Integer
    Public tv1 As Integer
End Class

Public Class ActionCardClass
    Public AreaSlot As Integer
    Public AreaValue As Integer
    Public ExecuteEvent As Integer
    Public PPCost As Integer
    Public PreExecuteEvent As Integer
    Public TempVar0 As Integer
    Public Title As String
End Class

Public Class LandscapeTypeClass
    Public IsSea As Boolean
    Public MoveCost As Integer()
End Class

Public Class RoadTypeClass
    Public MoveCostOverrule As Integer()
End Class

Public Class RiverTypeClass
    Public MovePenalty As Integer()
End Class

Public Class LibIdClass
    Public id As Integer
End Class
