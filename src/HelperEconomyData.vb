''' <summary>
''' The economy figures of one zone (population, workers, free folk, in hundreds), read from and
''' written back to the zone key list (rows zone id, key, value) of the library.
''' </summary>
Public Class HelperEconomyData
    Public game As GameClass
    Public slotZones As Integer
    Public slotZoneKeys As Integer
    Public zoneId As Integer
    Public zoneName As String
    Public locId As Integer
    Public locNr As Integer
    Public origRegimeId As Integer
    Public origRegimeNr As Integer
    Public regid As Integer
    Public pop As Integer
    Public worker As Integer
    Public freeFolk As Integer
    Const ZoneKeyListId As Integer = 902

    Public Sub New(ByVal tGame As GameClass, ByVal libName As String)
        game = tGame
        slotZones = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(libName, 123, 0, 0))
        slotZoneKeys = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(libName, ZoneKeyListId, 0, 0))
    End Sub

    ''' <summary>Reads the zone's figures; regimeId, the owner, is not read.</summary>
    Public Sub Input(ByVal regimeId As Integer)
        With game.Data.StringListObj(slotZoneKeys)
            pop = CInt(Val(.GetData2(0, zoneId, 1, "pop", 2)))
            worker = CInt(Val(.GetData2(0, zoneId, 1, "worker", 2)))
            freeFolk = CInt(Val(.GetData2(0, zoneId, 1, "freeFolk", 2)))
        End With
    End Sub

    ''' <summary>Writes the zone's figures back; regimeId, the owner, is not read.</summary>
    Public Sub Output(ByVal regimeId As Integer)
        With game.Data.StringListObj(slotZoneKeys)
            .SetData2(0, zoneId, 1, "pop", 2, pop, True)
            .SetData2(0, zoneId, 1, "worker", 2, worker, True)
            .SetData2(0, zoneId, 1, "freeFolk", 2, freeFolk, True)
        End With
    End Sub
End Class
