Partial Public Class DC2AIClass

    ' Index into data.StringListObj of the list libName/libId.
    Private Function ListSlot(ByVal libName As String, ByVal libId As Integer) As Integer
        Return game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(libName, libId, 0, 0))
    End Function

    ''' <summary>
    ''' The strategic AI of the regime on turn (data.Turn), with everything Run reads before it
    ''' writes it. Ids 123-306 (SE_Data) and 252/253 (SE_Trade): the AI and combat files open lists
    ''' by these ids and read them as these slots are read (for the model history
    ''' 229 is chosen over 363, read the same way). The lists no file gives an id carry chosen
    ''' SE_Data ids 901-923 in the scenario.
    ''' </summary>
    Public Function NewStrategicAI() As Shadow_Strategic_AI
        Dim data As DataClass = game.Data
        Dim s As New Shadow_Strategic_AI
        s.ai = Me
        s.data = data
        s.RegimeId = data.RegimeObj(data.Turn).id
        s.shqUnitNr = -1
        ' The regime's AI value map, which Run fills.
        If IsNothing(data.RegimeObj(data.Turn).AIVP) Then data.RegimeObj(data.Turn).AIVP = {New AIMatrix(Me)}
        s.slotZones = ListSlot("SE_Data", 123)
        s.slotRegimes = ListSlot("SE_Data", 143)
        s.slotAssetTypes = ListSlot("SE_Data", 144)
        s.slotAssets = ListSlot("SE_Data", 148)
        s.slotGameKeys = ListSlot("SE_Data", 156)
        s.slotNeighbours = ListSlot("SE_Data", 157)
        s.slotRegimeTech = ListSlot("SE_Data", 187)
        s.slotChar = ListSlot("SE_Data", 196)
        s.slotRegimeKeys = ListSlot("SE_Data", 210)
        s.slotRegimeModels = ListSlot("SE_Data", 228)
        s.slotModelHistory = ListSlot("SE_Data", 229)
        s.slotOobTypes = ListSlot("SE_Data", 236)
        s.slotCards = ListSlot("SE_Data", 278)
        s.slotCulture = ListSlot("SE_Data", 306)
        s.slotTraders = ListSlot("SE_Trade", 252)
        s.slotTraderZones = ListSlot("SE_Trade", 253)
        s.slotCultureKey = ListSlot("SE_Data", 901)
        s.slotZoneKeys = ListSlot("SE_Data", 902)
        s.slotRegRegKeys = ListSlot("SE_Data", 903)
        s.slotImod = ListSlot("SE_Data", 904)
        s.slotFactions = ListSlot("SE_Data", 905)
        s.slotPersFile = ListSlot("SE_Data", 906)
        s.slotsftypequality = ListSlot("SE_Data", 907)
        s.slotItemType = ListSlot("SE_Data", 908)
        s.slotRegimeOobs = ListSlot("SE_Data", 909)
        s.slotModelTypes = ListSlot("SE_Data", 910)
        s.slotModelTypeChoices = ListSlot("SE_Data", 911)
        s.slotModelTypeStats = ListSlot("SE_Data", 912)
        s.slotFlags = ListSlot("SE_Data", 913)
        s.slotFlagInstructions = ListSlot("SE_Data", 914)
        s.slotTechType = ListSlot("SE_Data", 915)
        s.slotAiTech = ListSlot("SE_Data", 916)
        s.slotAiCards = ListSlot("SE_Data", 917)
        s.slotDipCards = ListSlot("SE_Data", 918)
        s.slotToeTypes = ListSlot("SE_Data", 919)
        s.slotTraderItems = ListSlot("SE_Data", 920)
        s.slotProdType = ListSlot("SE_Data", 921)
        s.slotProfileDoc = ListSlot("SE_Data", 922)
        s.slotAssetPresentation = ListSlot("SE_Data", 923)
        ' Run writes the paths back under these keys at its end; SetPaths starts from them.
        Dim keys As StringListClass = data.StringListObj(s.slotRegimeKeys)
        Dim PathKey = Function(name As String) CInt(Val(keys.GetData2(0, s.RegimeId, 1, name, 2)))
        s.pathEco_American = PathKey("pathEco_American")
        s.pathEco_German = PathKey("pathEco_German")
        s.pathEco_Soviet = PathKey("pathEco_Soviet")
        s.pathTech_Military = PathKey("pathTech_Military")
        s.pathTech_Economy = PathKey("pathTech_Economy")
        s.pathTech_Artillery = PathKey("pathTech_Artillery")
        s.pathWar_Offensive = PathKey("pathWar_Offensive")
        s.pathWar_Defensive = PathKey("pathWar_Defensive")
        ' Percent, 100 = neutral. No file shows where hawkishness, fear and loyalty come from, so
        ' every AI starts neutral.
        s.aiHawk = 100
        s.aiFear = 100
        s.aiLoyal = 100
        Return s
    End Function

    ''' <summary>End Turn: runs the AI of each AI regime in turn order, then advances turn and round. Returns what the base screen shows.</summary>
    Public Function EndTurn() As String
        Dim data As DataClass = game.Data
        Dim report As String = ""
        Dim humanTurn As Integer = -1
        ' Cut to whole seconds: some file systems keep write times only to the second.
        Dim start As DateTime = DateTime.Now
        start = start.AddTicks(-(start.Ticks Mod TimeSpan.TicksPerSecond))
        game.AIRunning = True
        For regimeNr = 0 To data.RegimeCounter
            If Not data.RegimeObj(regimeNr).AI Then
                If humanTurn = -1 Then humanTurn = regimeNr
                Continue For
            End If
            data.Turn = regimeNr
            se1ai = NewStrategicAI()
            se1ai.Run()
            report &= data.RegimeObj(regimeNr).Name & " (AI) has moved." & vbCrLf
        Next
        game.AIRunning = False
        data.Round += 1
        data.Turn = Math.Max(0, humanTurn)
        ' The logs this turn wrote in the folder WriteLog writes to.
        Dim logFolder As String = LogPath("")
        Dim written As String = String.Join(", ", IO.Directory.GetFiles(logFolder).Where(Function(f) IO.File.GetLastWriteTime(f) >= start).Select(Function(f) IO.Path.GetFileName(f)))
        report &= "AI log written to " & logFolder & ": " & If(written = "", "none this turn", written) & vbCrLf
        Return report & "Round " & data.Round.ToString() & ", " & data.RegimeObj(data.Turn).Name & " to move."
    End Function
End Class
