Imports System.Reflection

''' <summary>
''' The game's data: game values, regimes, the map, units and their subformations (SFs), the types
''' they refer to and the string lists. Every array is indexed 0..its counter. Read from the
''' scenario file by LoadFromFile (the format is described there).
''' </summary>
Public Class DataClass
    Public Turn As Integer
    Public Round As Integer
    Public GameID As Integer
    Public Designer As String = "0"
    Public FOWOn As Boolean
    Public ShrowdOn As Boolean
    Public DontShowAIMove As Boolean
    Public RuleVar As Single() = New Single(999) {}
    Public LibVarObj As LibVarClass() = {}
    Public StringListObj As New List(Of StringListClass)
    Public MapObj As MapClass() = {}
    Public RegimeCounter As Integer = -1
    Public RegimeObj As RegimeClass() = {}
    Public LandscapeTypeCounter As Integer = -1
    Public LandscapeTypeObj As LandscapeTypeClass() = {}
    Public RoadTypeCounter As Integer = -1
    Public RoadTypeObj As RoadTypeClass() = {}
    Public RiverTypeCounter As Integer = -1
    Public RiverTypeObj As RiverTypeClass() = {}
    Public LocCounter As Integer = -1
    Public LocObj As LocationClass() = {}
    Public PeopleObj As PeopleClass() = {}
    Public SFTypeCounter As Integer = -1
    Public SFTypeObj As SFTypeClass() = {}
    Public SFObj As SFClass() = {}
    Public UnitCounter As Integer = -1
    Public UnitObj As UnitClass() = {}
    Public HistoricalUnitObj As HistoricalClass() = {}
    Public ActionCardCounter As Integer = -1
    Public ActionCardObj As ActionCardClass() = {}
    ' Reinforcement types, indexed by SFTypeClass.ReinforcementType.
    Public ReinfCounter As Integer = -1
    Public ReinfId As Integer() = {}
    Public ReinfName As String() = {}
    Public ReinfLibId As LibIdClass() = {}

    ''' <summary>Index of the library variable with this name in this library (names ignore case); -1 when none.</summary>
    Public Function FindLibVar(ByVal name As String, ByVal libName As String) As Integer
        For i = 0 To LibVarObj.Length - 1
            If String.Equals(LibVarObj(i).Name, name, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(LibVarObj(i).LibName, libName, StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>Appends an empty action card; ActionCardCounter is then its index.</summary>
    Public Sub AddActionCard()
        ActionCardCounter += 1
        ReDim Preserve ActionCardObj(ActionCardCounter)
        ActionCardObj(ActionCardCounter) = New ActionCardClass()
    End Sub

    ''' <summary>Removes a card, takes it out of every regime's hand and renumbers the later cards there. The flag is False at every call and not used.</summary>
    Public Sub RemoveActionCard(ByVal cardNr As Integer, ByVal unusedFlag As Boolean)
        For i = cardNr To ActionCardCounter - 1
            ActionCardObj(i) = ActionCardObj(i + 1)
        Next
        ActionCardCounter -= 1
        ReDim Preserve ActionCardObj(ActionCardCounter)
        For Each reg In RegimeObj
            For i = reg.ActionCardCounter To 0 Step -1
                If reg.ActionCard(i) = cardNr Then
                    For j = i To reg.ActionCardCounter - 1
                        reg.ActionCard(j) = reg.ActionCard(j + 1)
                    Next
                    reg.ActionCardCounter -= 1
                ElseIf reg.ActionCard(i) > cardNr Then
                    reg.ActionCard(i) -= 1
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Removes a unit: it leaves its hex, and every unit index above it (hex unit lists, unit and
    ''' location HQs) moves down by one; HQ links to the removed unit become -1. Its SFs stay in
    ''' SFObj unused. The 2nd argument is Nothing and the flag False at every call; neither is used.
    ''' </summary>
    Public Sub RemoveUnit(ByVal unr As Integer, ByVal unused As Object, ByVal unusedFlag As Boolean)
        Dim hex As HexClass = MapObj(UnitObj(unr).Map).HexObj(UnitObj(unr).X, UnitObj(unr).Y)
        Dim kept As New List(Of Integer)
        For i = 0 To hex.UnitCounter
            If hex.UnitList(i) <> unr Then kept.Add(hex.UnitList(i))
        Next
        hex.UnitList = kept.ToArray()
        hex.UnitCounter = kept.Count - 1
        For i = unr To UnitCounter - 1
            UnitObj(i) = UnitObj(i + 1)
        Next
        UnitCounter -= 1
        ReDim Preserve UnitObj(UnitCounter)
        For Each map In MapObj
            For Each h In map.HexObj
                For i = 0 To h.UnitCounter
                    If h.UnitList(i) > unr Then h.UnitList(i) -= 1
                Next
            Next
        Next
        For Each u In UnitObj
            u.HQ = ShiftedUnit(u.HQ, unr)
        Next
        For Each location In LocObj
            location.HQ = ShiftedUnit(location.HQ, unr)
        Next
    End Sub

    Private Shared Function ShiftedUnit(ByVal nr As Integer, ByVal removed As Integer) As Integer
        If nr = removed Then Return -1
        If nr > removed Then Return nr - 1
        Return nr
    End Function

    ''' <summary>
    ''' Reads a scenario file. Lines: "# comment", blank, "[section]" headers, then per section:
    ''' [game] "Field = value"; [rulevar] "index = value"; [map] "Width = n", "Height = n" (counts);
    ''' [grid Field] one map row per line, one token per hex ("-" = -1; Field may be LibVar(name));
    ''' record sections ([libvar] [regime] [landscape] [road] [river] [location] [people] [sftype]
    ''' [sf] [historical] [unit] [reinf] [actioncard] [hex]) one object per line as
    ''' "Field=value | Field(i)=value | Field=a,b,c"; [list LIBNAME LIBID] string-list rows "a | b | c",
    ''' "@n=value" jumping to column n (a list named again gets the new rows appended).
    ''' </summary>
    Public Shared Function LoadFromFile(ByVal path As String) As DataClass
        Dim d As New DataClass()
        Dim lists As New Dictionary(Of String, List(Of Object))
        Dim section As String = ""
        Dim list As StringListClass = Nothing
        Dim gridRow As Integer = 0
        For Each rawLine In IO.File.ReadAllLines(path)
            Dim line As String = rawLine.Trim()
            If line = "" Or line.StartsWith("#") Then Continue For
            If line.StartsWith("[") Then
                Dim words As String() = line.Trim("["c, "]"c).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                section = words(0).ToLower()
                gridRow = 0
                If section = "list" Then list = d.GetOrAddList(words(1), CInt(words(2)))
                If section = "grid" Then section = "grid " & words(1)
                Continue For
            End If
            Dim cells As String() = line.Split("|"c).Select(Function(c) c.Trim()).ToArray()
            Select Case section
                Case "game"
                    SetField(d, line.Split("="c)(0).Trim(), line.Substring(line.IndexOf("="c) + 1).Trim())
                Case "rulevar"
                    d.RuleVar(CInt(line.Split("="c)(0))) = CSng(Val(line.Split("="c)(1)))
                Case "map"
                    If d.MapObj.Length = 0 Then d.MapObj = {New MapClass()}
                    If line.ToLower().StartsWith("width") Then d.MapObj(0).MapWidth = CInt(Val(line.Split("="c)(1))) - 1
                    If line.ToLower().StartsWith("height") Then d.MapObj(0).MapHeight = CInt(Val(line.Split("="c)(1))) - 1
                Case "list"
                    list.AddRowWithData(RowCells(cells))
                Case Else
                    If section.StartsWith("grid ") Then
                        d.EnsureHexes()
                        Dim tokens As String() = line.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                        For x = 0 To tokens.Length - 1
                            d.SetHexField(d.MapObj(0).HexObj(x, gridRow), section.Substring(5), If(tokens(x) = "-", "-1", tokens(x)))
                        Next
                        gridRow += 1
                    ElseIf section = "hex" Then
                        d.EnsureHexes()
                        Dim hex As HexClass = d.MapObj(0).HexObj(CInt(FieldValue(cells, "X")), CInt(FieldValue(cells, "Y")))
                        For Each cell In cells
                            Dim name As String = cell.Split("="c)(0).Trim()
                            If name.ToUpper() <> "X" And name.ToUpper() <> "Y" Then d.SetHexField(hex, name, cell.Substring(cell.IndexOf("="c) + 1).Trim())
                        Next
                    ElseIf section = "libvar" Then
                        ' Taken at once: later hex lines look lib vars up by name.
                        d.LibVarObj = d.LibVarObj.Concat({CType(NewRecord(section, cells), LibVarClass)}).ToArray()
                    Else
                        If Not lists.ContainsKey(section) Then lists(section) = New List(Of Object)
                        lists(section).Add(NewRecord(section, cells))
                    End If
            End Select
        Next
        d.TakeRecords(lists)
        Return d
    End Function

    ' A row's cells in column order; a cell "@n=value" puts value in column n and the cells after
    ' it in the columns after n.
    Private Shared Function RowCells(ByVal cells As String()) As String()
        Dim row As New List(Of String)
        For Each cell In cells
            If cell.StartsWith("@") And cell.Contains("=") Then
                Dim col As Integer = CInt(Val(cell.Substring(1)))
                While row.Count < col
                    row.Add("")
                End While
                cell = cell.Substring(cell.IndexOf("="c) + 1).Trim()
            End If
            row.Add(cell)
        Next
        Return row.ToArray()
    End Function

    Private Shared Function FieldValue(ByVal cells As String(), ByVal name As String) As String
        For Each cell In cells
            If String.Equals(cell.Split("="c)(0).Trim(), name, StringComparison.OrdinalIgnoreCase) Then Return cell.Substring(cell.IndexOf("="c) + 1).Trim()
        Next
        Return Nothing
    End Function

    Private Function GetOrAddList(ByVal libName As String, ByVal libId As Integer) As StringListClass
        For Each sl In StringListObj
            If sl.LibName = libName And sl.LibId = libId Then Return sl
        Next
        ' List IDs are not slots or library ids, so a mix-up of the three shows at once.
        StringListObj.Add(New StringListClass(libName, libId, 1001 + StringListObj.Count))
        Return StringListObj(StringListObj.Count - 1)
    End Function

    Private Sub EnsureHexes()
        Dim map As MapClass = MapObj(0)
        If Not IsNothing(map.HexObj) Then Exit Sub
        map.HexObj = New HexClass(map.MapWidth, map.MapHeight) {}
        For x = 0 To map.MapWidth
            For y = 0 To map.MapHeight
                map.HexObj(x, y) = New HexClass()
            Next
        Next
    End Sub

    Private Sub SetHexField(ByVal hex As HexClass, ByVal name As String, ByVal value As String)
        If name.ToLower().StartsWith("libvar(") Then
            Dim varName As String = name.Substring(7).TrimEnd(")"c)
            hex.SetHexLibVarValue(Array.FindIndex(LibVarObj, Function(v) String.Equals(v.Name, varName, StringComparison.OrdinalIgnoreCase)), CInt(Val(value)))
        Else
            SetField(hex, name, value)
        End If
    End Sub

    ' One object of a record section, its fields set from "Field=value" cells.
    Private Shared Function NewRecord(ByVal section As String, ByVal cells As String()) As Object
        Dim obj As Object
        Select Case section
            Case "libvar" : obj = New LibVarClass()
            Case "regime" : obj = New RegimeClass()
            Case "landscape" : obj = New LandscapeTypeClass()
            Case "road" : obj = New RoadTypeClass()
            Case "river" : obj = New RiverTypeClass()
            Case "location" : obj = New LocationClass()
            Case "people" : obj = New PeopleClass()
            Case "sftype" : obj = New SFTypeClass()
            Case "sf" : obj = New SFClass()
            Case "historical" : obj = New HistoricalClass()
            Case "unit" : obj = New UnitClass()
            Case "reinf" : obj = New ReinfRecord()
            Case "actioncard" : obj = New ActionCardClass()
            Case Else : Throw New IO.InvalidDataException("Unknown scenario section [" & section & "]")
        End Select
        For Each cell In cells
            Dim name As String = cell.Split("="c)(0).Trim()
            Dim value As String = cell.Substring(cell.IndexOf("="c) + 1).Trim()
            If TypeOf obj Is HistoricalClass AndAlso name.ToLower().StartsWith("hisvar(") Then
                CType(obj, HistoricalClass).SetHisVarValue(CInt(Val(name.Substring(7))), CInt(Val(value)))
            ElseIf TypeOf obj Is UnitClass AndAlso name.ToLower().StartsWith("item(") Then
                CType(obj, UnitClass).items.list.AddWeight(CInt(Val(name.Substring(5))), CInt(Val(value)), 0, 0, 0, 0, 0, True, False, False)
            Else
                SetField(obj, name, value)
            End If
        Next
        Return obj
    End Function

    ''' <summary>
    ''' Sets a public field by name (case ignored): "Name" gets the value converted to the field's
    ''' type (Boolean: 1/0/true/false); an array field "Name" gets "a,b,c" from index 0 on;
    ''' "Name(i)" sets element i. Arrays grow when written past their end.
    ''' </summary>
    Private Shared Sub SetField(ByVal obj As Object, ByVal name As String, ByVal value As String)
        Dim index As Integer = -1
        If name.Contains("(") Then
            index = CInt(Val(name.Substring(name.IndexOf("("c) + 1)))
            name = name.Substring(0, name.IndexOf("("c))
        End If
        Dim field As FieldInfo = obj.GetType().GetField(name, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
        If IsNothing(field) Then Throw New IO.InvalidDataException("Unknown scenario field " & obj.GetType().Name & "." & name)
        If Not field.FieldType.IsArray Then
            field.SetValue(obj, ConvertValue(value, field.FieldType))
            Exit Sub
        End If
        Dim values As String() = If(index > -1, {value}, value.Split(","c))
        Dim start As Integer = Math.Max(index, 0)
        Dim arr As Array = field.GetValue(obj)
        If IsNothing(arr) OrElse arr.Length < start + values.Length Then
            Dim bigger As Array = Array.CreateInstance(field.FieldType.GetElementType(), start + values.Length)
            If Not IsNothing(arr) Then Array.Copy(arr, bigger, arr.Length)
            arr = bigger
            field.SetValue(obj, arr)
        End If
        For i = 0 To values.Length - 1
            arr.SetValue(ConvertValue(values(i).Trim(), field.FieldType.GetElementType()), start + i)
        Next
    End Sub

    Private Shared Function ConvertValue(ByVal value As String, ByVal target As Type) As Object
        If target Is GetType(String) Then Return value
        If target Is GetType(Boolean) Then Return value = "1" Or value.ToLower() = "true"
        If target Is GetType(Single) Then Return CSng(Val(value))
        Return CInt(Val(value))
    End Function

    ' Turns the record lists into the arrays, sets the counters and joins the map to the
    ' locations and units.
    Private Sub TakeRecords(ByVal lists As Dictionary(Of String, List(Of Object)))
        Dim records = Function(section As String) If(lists.ContainsKey(section), lists(section), New List(Of Object))
        RegimeObj = records("regime").Cast(Of RegimeClass).ToArray() : RegimeCounter = RegimeObj.Length - 1
        LandscapeTypeObj = records("landscape").Cast(Of LandscapeTypeClass).ToArray() : LandscapeTypeCounter = LandscapeTypeObj.Length - 1
        RoadTypeObj = records("road").Cast(Of RoadTypeClass).ToArray() : RoadTypeCounter = RoadTypeObj.Length - 1
        RiverTypeObj = records("river").Cast(Of RiverTypeClass).ToArray() : RiverTypeCounter = RiverTypeObj.Length - 1
        LocObj = records("location").Cast(Of LocationClass).ToArray() : LocCounter = LocObj.Length - 1
        PeopleObj = records("people").Cast(Of PeopleClass).ToArray()
        SFTypeObj = records("sftype").Cast(Of SFTypeClass).ToArray() : SFTypeCounter = SFTypeObj.Length - 1
        SFObj = records("sf").Cast(Of SFClass).ToArray()
        HistoricalUnitObj = records("historical").Cast(Of HistoricalClass).ToArray()
        UnitObj = records("unit").Cast(Of UnitClass).ToArray() : UnitCounter = UnitObj.Length - 1
        ActionCardObj = records("actioncard").Cast(Of ActionCardClass).ToArray() : ActionCardCounter = ActionCardObj.Length - 1
        Dim reinfs = records("reinf").Cast(Of ReinfRecord).ToArray()
        ReinfCounter = reinfs.Length - 1
        ReinfId = reinfs.Select(Function(r) r.Id).ToArray()
        ReinfName = reinfs.Select(Function(r) r.Name).ToArray()
        ReinfLibId = reinfs.Select(Function(r) New LibIdClass With {.id = r.LibId}).ToArray()
        For Each reg In RegimeObj
            ReDim Preserve reg.RegimeRel(Math.Max(RegimeCounter, reg.RegimeRel.Length - 1))
        Next
        For Each u In UnitObj
            u.SFCount = u.SFList.Length - 1
        Next
        EnsureHexes()
        Dim map As MapClass = MapObj(0)
        For Each h In map.HexObj
            ReDim Preserve h.ReconPts(Math.Max(RegimeCounter, h.ReconPts.Length - 1))
        Next
        For i = 0 To LocCounter
            map.HexObj(LocObj(i).X, LocObj(i).Y).Location = i
        Next
        For i = 0 To UnitCounter
            Dim h As HexClass = map.HexObj(UnitObj(i).X, UnitObj(i).Y)
            h.UnitCounter += 1
            ReDim Preserve h.UnitList(h.UnitCounter)
            h.UnitList(h.UnitCounter) = i
        Next
    End Sub

    ' One line of [reinf]: a reinforcement type, taken apart into ReinfId, ReinfName, ReinfLibId.
    Private Class ReinfRecord
        Public Id As Integer
        Public Name As String = ""
        Public LibId As Integer = -1
    End Class
End Class

''' <summary>A library variable: a named per-hex value (hex lib var) of a library such as "SE_Data".</summary>
Public Class LibVarClass
    Public Name As String = ""
    Public LibName As String = ""
End Class

Public Class UnitClass
    Public Name As String = ""
    Public Regime As Integer
    Public Map As Integer
    Public X As Integer
    Public Y As Integer
    ' Index of the unit's HQ unit, -1 = none.
    Public HQ As Integer = -1
    Public IsHQ As Boolean
    ' Index into HistoricalUnitObj, -1 = none.
    Public Historical As Integer = -1
    Public PreDef As Integer = -1
    ' Indexes into SFObj, 0..SFCount.
    Public SFCount As Integer = -1
    Public SFList As Integer() = {}
    Public items As New ItemList With {.list = New SimpleList()}
    Public SupplyConsume As Integer = 100
    Public AIAttack As Integer
    Public AINavtargetX As Integer = -1
    Public AINavtargetY As Integer = -1
    Public AITempPortX As Integer = -1
    Public AITempPortY As Integer = -1
    Public tempAirAtt As Integer
    Public TempCategory As Integer
    Public TempCategory2 As Integer
    Public tempSFTypeBitmap As Bitmap
    Public TempUnitPower As Integer
    Public TempUnitPowerAbs As Integer
    Public TempUnitSelectable As Boolean
End Class

Public Class RegimeClass
    Public id As Integer
    Public Name As String = ""
    Public AI As Boolean
    ' Relation to each regime slot: 0 = war, 1 = peace.
    Public RegimeRel As Integer() = {}
    Public ResPts As Integer
    Public ProdBonus As Integer
    Public AIHelpCombat As Integer
    Public AIHelpMove As Integer
    ' AI victory points per hex; made by the AI (an AIMatrix needs the running game), Nothing after loading.
    Public AIVP As AIMatrix()
    ' The regime's hand: indexes into DataClass.ActionCardObj, 0..ActionCardCounter.
    Public ActionCardCounter As Integer = -1
    Public ActionCard As Integer() = {}
    Public TempSelectable As Boolean

    Public Sub AddActionCard(ByVal cardNr As Integer)
        ActionCardCounter += 1
        ReDim Preserve ActionCard(ActionCardCounter)
        ActionCard(ActionCardCounter) = cardNr
    End Sub
End Class

Public Class SFClass
    ' Index into SFTypeObj and PeopleObj.
    Public Type As Integer
    Public People As Integer
    Public Qty As Integer
    Public Mor As Integer
    Public Rdn As Integer
    Public CurrentEntrench As Integer
End Class

Public Class SFTypeClass
    Public Id As Integer
    Public Name As String = ""
    Public UnitGroup As Integer
    ' Indexed by the target's UnitGroup.
    Public AttackPower As Integer() = New Integer(19) {}
    Public HitPoints As Integer() = New Integer(19) {}
    Public Attacks As Integer = 1
    Public ArtRange As Integer
    Public AARange As Integer
    Public BackBench As Boolean
    Public Theater As Integer
    Public MoveType As Integer
    Public PowerPts As Integer
    Public KillPercent As Integer
    Public RetreatPercent As Integer
    Public EndCombatRound As Integer
    Public AirAPRule As Integer
    Public Weight As Integer
    ' Index into DataClass.ReinfId/ReinfName/ReinfLibId, -1 = none.
    Public ReinforcementType As Integer = -1
    Public SFTypeVar As Integer() = New Integer(99) {}
    Public AIRoleScore As Integer() = New Integer(19) {}
    Public TempAvgCombatMatrixAtt As Single
End Class

Public Class HistoricalClass
    Public ID As Integer
    Public Name As String = ""
    Public Type As Integer
    Public BattleGroup As Integer
    Public SmallGfx As Integer
    Public TempVar1 As Integer
    ' His vars: HisVarType(i) is the var number, HisVarValue(i) its value, i = 0..HisVarCount.
    Public HisVarCount As Integer = -1
    Public HisVarType As Integer() = {}
    Public HisVarValue As Integer() = {}

    ''' <summary>Value of his var varType, 0 when unset.</summary>
    Public Function GiveHisVarValue(ByVal varType As Integer) As Integer
        Dim i As Integer = Array.IndexOf(HisVarType, varType, 0, HisVarCount + 1)
        Return If(i > -1, HisVarValue(i), 0)
    End Function

    Public Sub SetHisVarValue(ByVal varType As Integer, ByVal value As Integer)
        Dim i As Integer = Array.IndexOf(HisVarType, varType, 0, HisVarCount + 1)
        If i = -1 Then
            HisVarCount += 1
            ReDim Preserve HisVarType(HisVarCount), HisVarValue(HisVarCount)
            i = HisVarCount
            HisVarType(i) = varType
        End If
        HisVarValue(i) = value
    End Sub
End Class

Public Class LocationClass
    Public ID As Integer
    Public Name As String = ""
    Public Map As Integer
    Public X As Integer
    Public Y As Integer
    ' Index of the unit that is this location's HQ, -1 = none.
    Public HQ As Integer = -1
    Public LogCounter As Integer = -1
    Public LogType As Integer() = {}
    Public LogData1 As Integer() = {}
    Public LogData3 As Integer() = {}
End Class

Public Class MapClass
    ' Hexes (0..MapWidth, 0..MapHeight): MapWidth and MapHeight are last indexes.
    Public MapWidth As Integer
    Public MapHeight As Integer
    Public HexObj As HexClass(,)
End Class

Public Class HexClass
    Public LandscapeType As Integer
    ' Owner regime slot, -1 = none.
    Public Regime As Integer = -1
    ' Index into LocObj, -1 = none.
    Public Location As Integer = -1
    ' Per side, 0..5 = directions 1..6 (HandyFunctionsclass.HexNeighbour): road/river type, -1 = none.
    Public RoadType As Integer() = {-1, -1, -1, -1, -1, -1}
    Public RiverType As Integer() = {-1, -1, -1, -1, -1, -1}
    ' Indexes into UnitObj, 0..UnitCounter.
    Public UnitCounter As Integer = -1
    Public UnitList As Integer() = {}
    ' Per regime slot.
    Public ReconPts As Integer() = {}
    Public MaxRecon As Integer
    Public VP As Integer
    Public AreaCode As Integer() = New Integer(9) {}
    ' Per side 0..5, 6 = the hex itself.
    Public LISpoints As Integer() = New Integer(6) {}
    Public LIStotalHistory As Integer() = New Integer(6) {}
    Public tempPreviewLIS As Integer() = New Integer(8) {}
    Public tempPreviewAssetLIS As Integer() = New Integer(8) {}
    ' Values of the library variables (DataClass.LibVarObj), by lib var index.
    Public LibVarValue As Integer() = {}

    ''' <summary>Value of a hex lib var; 0 when unset or for -1 (the lib var was not found).</summary>
    Public Function GetHexLibVarValue(ByVal libVarNr As Integer) As Integer
        If libVarNr < 0 Or libVarNr >= LibVarValue.Length Then Return 0
        Return LibVarValue(libVarNr)
    End Function

    Public Sub SetHexLibVarValue(ByVal libVarNr As Integer, ByVal value As Integer)
        If libVarNr >= LibVarValue.Length Then ReDim Preserve LibVarValue(libVarNr)
        LibVarValue(libVarNr) = value
    End Sub
End Class

Public Class PeopleClass
    ' tv0: people class, tv1: hazard type.
    Public tv0 As Integer
    Public tv1 As Integer
End Class

Public Class ActionCardClass
    Public Title As String = ""
    Public PPCost As Integer
    Public AreaSlot As Integer = -1
    Public AreaValue As Integer
    Public PreExecuteEvent As Integer = -1
    Public ExecuteEvent As Integer = -1
    Public TempVar0 As Integer
End Class

Public Class LandscapeTypeClass
    Public Name As String = ""
    Public IsSea As Boolean
    ' Per move type.
    Public MoveCost As Integer() = New Integer(99) {}
End Class

Public Class RoadTypeClass
    Public Name As String = ""
    ' Per move type.
    Public MoveCostOverrule As Integer() = New Integer(99) {}
End Class

Public Class RiverTypeClass
    Public Name As String = ""
    ' Per move type.
    Public MovePenalty As Integer() = New Integer(99) {}
End Class

Public Class LibIdClass
    Public id As Integer
End Class
