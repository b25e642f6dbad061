Partial Public Class EventRelatedClass
    Public Function CheckGetEventByLib(ByVal p1 As String, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function CheckHardcoded_AssetFamilyLevel(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer, ByVal p5 As Boolean) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function CheckHardcoded_DiplomaticModifier(ByVal p1 As Integer, ByVal p2 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function checkHardcodedIF(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function CheckLogicStringStart(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As String, ByVal p4 As Integer, ByVal p5 As Object) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function Checksftypeinarea(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Sub DoCheckSpecificEvent(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer, ByVal p5 As Integer, ByVal p6 As Integer, ByVal p7 As Integer, ByVal p8 As Integer, ByVal p9 As Integer, ByVal p10 As Boolean)
        Throw New NotImplementedException()
    End Sub
    Public Sub DoExec(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As String, ByVal p4 As String, ByVal p5 As String, ByVal p6 As String, ByVal p7 As String)
        Throw New NotImplementedException()
    End Sub
    Public Sub ExecHardcoded_AssetDecreaseLevel(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer, ByVal p5 As Integer, ByVal p6 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public Sub ExecHardcoded_AssetIncreaseLevel(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public Sub ExecHardcodedDecision_MTH_Policy(ByVal p1 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public Sub ExecHardcodedDecision_TradeContractMaritime(ByVal p1 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public Sub ExecKey(ByVal p1 As Integer, ByVal p2 As String, ByVal p3 As String, ByVal p4 As String, ByVal p5 As String)
        Throw New NotImplementedException()
    End Sub
    Public Sub ExecMakeAssetPresentation(ByVal p1 As String, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer, ByVal p5 As String, ByVal p6 As Boolean, ByVal p7 As Boolean, ByVal p8 As Boolean, ByVal p9 As Boolean, ByVal p10 As Boolean, ByVal p11 As Boolean, ByVal p12 As Boolean, ByVal p13 As Object, ByVal p14 As Object, ByVal p15 As Boolean, ByVal p16 As Boolean, ByVal p17 As Boolean)
        Throw New NotImplementedException()
    End Sub
    Public Sub ExecSetLogic(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As String, ByVal p4 As Integer, ByVal p5 As String)
        Throw New NotImplementedException()
    End Sub
    Public Sub Hardcoded_Gui_CardMapSelect(ByVal p1 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public Sub Hardcoded_Gui_Naval_Contract_Details(ByVal p1 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public Sub Hardcoded_Gui_Scrap_Commence(ByVal p1 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public Sub Helper_AddAirOHQ(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public Sub Helper_AddAsset(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer, ByVal p5 As Boolean)
        Throw New NotImplementedException()
    End Sub
    Public Sub Helper_AddFreeTech(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public Sub Helper_AddShq(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public Function Helper_AreZonesNeighbour(ByVal p1 As String, ByVal p2 As Integer, ByVal p3 As Integer) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Function Helper_GetCharacterName(ByVal p1 As Integer) As String
        Throw New NotImplementedException()
    End Function
    Public Function Helper_GetCharacterSuitabilityRating(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function Helper_GetMinimumTemperature() As Integer
        Throw New NotImplementedException()
    End Function
    Public Function Helper_GetModelCost(ByVal p1 As Integer, ByVal p2 As Boolean, ByVal p3 As Integer, ByVal p4 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function Helper_GetReinfListForOob(ByVal p1 As Integer, ByVal p2 As Integer) As SimpleList
        Throw New NotImplementedException()
    End Function
    Public Function Helper_GetReinfListForToe(ByVal p1 As Integer) As SimpleList
        Throw New NotImplementedException()
    End Function
    Public Function Helper_GetSFtypes_ForReinfList(ByVal p1 As SimpleList, ByVal p2 As Boolean, ByVal p3 As Boolean, ByVal p4 As Boolean, ByVal p5 As Boolean, ByVal p6 As Integer, ByVal p7 As Boolean, ByVal p8 As Boolean, ByVal p9 As Object, ByVal p10 As Boolean) As SimpleList
        Throw New NotImplementedException()
    End Function
    Public Function Helper_GetSimilarityWithFaction(ByVal p1 As SimpleStringList, ByVal p2 As Integer) As Integer
        Throw New NotImplementedException()
    End Function
    Public Function Helper_GetViableNewAirModel(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer, ByVal p5 As Integer, ByVal p6 As Integer, ByVal p7 As Integer, ByVal p8 As Integer, ByVal p9 As Integer, ByVal p10 As Integer, ByVal p11 As Boolean, ByVal p12 As Boolean) As SimpleList
        Throw New NotImplementedException()
    End Function
    Public Function helper_GetZoneNeighbourSlots(ByVal p1 As Integer) As SimpleList
        Throw New NotImplementedException()
    End Function
    Public Function Helper_IsDebug() As Boolean
        Throw New NotImplementedException()
    End Function
    Public Function Helper_ItemList_ForSFTypeList(ByVal p1 As SimpleList, ByVal p2 As Boolean, ByVal p3 As Single, ByVal p4 As Integer) As SimpleList
        Throw New NotImplementedException()
    End Function
    Public Function Helper_NavyEnabled() As Boolean
        Throw New NotImplementedException()
    End Function
    Public Sub Helper_NewModel(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer, ByVal p5 As Integer, ByVal p6 As Integer, ByVal p7 As Integer, ByVal p8 As Integer, ByVal p9 As Integer, ByVal p10 As Boolean, ByVal p11 As Boolean, ByVal p12 As Integer, ByVal p13 As Integer)
        Throw New NotImplementedException()
    End Sub
    Public Function Helper_RollCharacter(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As String, ByVal p4 As Integer, ByVal p5 As Integer, ByVal p6 As String, ByVal p7 As Integer, ByVal p8 As Integer, ByVal p9 As Integer, ByVal p10 As Boolean, ByVal p11 As Integer, ByVal p12 As Integer, ByVal p13 As Boolean, ByVal p14 As Integer, ByVal p15 As Boolean) As Integer
        Throw New NotImplementedException()
    End Function
    Public Sub IO_AddClear()
        Throw New NotImplementedException()
    End Sub
    Public Function Maritime_Ports_BasePrice(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer, ByVal p5 As Integer, ByVal p6 As Integer) As Coordinate
        Throw New NotImplementedException()
    End Function
    Public Function Maritime_Ports_GetSourcePortsForTarget(ByVal p1 As Integer) As CoordList
        Throw New NotImplementedException()
    End Function
    Public Function Maritime_Ports_LandingZones_Around_Sea(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer) As CoordList
        Throw New NotImplementedException()
    End Function
    Public Function Maritime_Ports_PriceMod(ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Boolean) As Single
        Throw New NotImplementedException()
    End Function
    Public Function Martime_Liquidity_PriceMod(ByVal p1 As Integer) As Single
        Throw New NotImplementedException()
    End Function
End Class
