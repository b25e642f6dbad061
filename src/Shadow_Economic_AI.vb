''' <summary>
''' Economic side of the strategic AI: what the regime on turn produces, needs and holds of each
''' item type (1-16). Run1 is read by InitializeAir2 and BuyTechModelsOobs.
''' </summary>
Public Class Shadow_Economic_AI
    Public strategic As Shadow_Strategic_AI
    Public Const MaxItemType As Integer = 16
    ' Indexed by item type 1-16: per turn produced, per turn needed, and in stock.
    Public itemProduction(MaxItemType) As Integer
    Public itemNeed(MaxItemType) As Integer
    Public itemQty(MaxItemType) As Integer

    ' The AI engine object the caller passes is not needed: the regime's data come through strategicAi.
    Public Sub New(ByVal aiObj As DC2AIClass, ByVal strategicAi As Shadow_Strategic_AI)
        strategic = strategicAi
    End Sub

    ''' <summary>
    ''' Stock is what the regime's units carry (items list: Id item type, Weight quantity).
    ''' Production and need come from the assets in the regime's zones that are not blocked
    ''' (slotAssets col 8 = 0): slotProdType holds per asset type (col 0) and item name (col 3, the
    ''' name in slotItemType col 1) the amount per asset level (col 4); a positive amount is
    ''' produced, a negative one consumed.
    ''' </summary>
    Public Sub Run1()
        Dim data As DataClass = strategic.data
        Dim assets As StringListClass = data.StringListObj(strategic.slotAssets)
        Dim zones As StringListClass = data.StringListObj(strategic.slotZones)
        Dim prodTypes As StringListClass = data.StringListObj(strategic.slotProdType)
        Dim unitNr, n, row, itemType, assetType, level, amount As Integer
        Dim itemName(MaxItemType) As String

        For itemType = 1 To MaxItemType
            itemName(itemType) = data.StringListObj(strategic.slotItemType).GetData(0, itemType, 1)
        Next
        For unitNr = 0 To data.UnitCounter
            If data.UnitObj(unitNr).Regime = data.Turn And data.UnitObj(unitNr).PreDef = -1 Then
                For n = 0 To data.UnitObj(unitNr).items.list.Counter
                    itemType = data.UnitObj(unitNr).items.list.Id(n)
                    If itemType >= 1 And itemType <= MaxItemType Then itemQty(itemType) += data.UnitObj(unitNr).items.list.Weight(n)
                Next
            End If
        Next
        For row = 0 To assets.Length
            If CInt(Val(zones.GetData(0, CInt(Val(assets.Data(row, 0))), 8))) = strategic.RegimeId And Val(assets.Data(row, 8)) = 0 Then
                assetType = CInt(Val(assets.Data(row, 1)))
                level = CInt(Val(assets.Data(row, 2)))
                For itemType = 1 To MaxItemType
                    If itemName(itemType) <> "" Then
                        amount = level * CInt(Val(prodTypes.GetData2(0, assetType, 3, itemName(itemType), 4)))
                        If amount > 0 Then itemProduction(itemType) += amount Else itemNeed(itemType) -= amount
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Margin added to the need before it is set against production: a tenth of the need plus
    ''' one, so that an item nobody produces always counts as short. The callers give no margin;
    ''' this one is a stand-in.
    ''' </summary>
    Public Function GetMinimumProdForShortageCalcs(ByVal itemType As Integer) As Integer
        Return 1 + CInt(itemNeed(itemType) / 10)
    End Function

    ''' <summary>
    ''' STAND-IN: no file shows what the second economic pass does, so it does nothing.
    ''' </summary>
    Public Sub Run2()
    End Sub
End Class
