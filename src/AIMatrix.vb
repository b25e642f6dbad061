''' <summary>
''' An Integer value per hex of map 0 (inclusive bounds MapWidth x MapHeight) and the spreading operations the
''' strategic AI builds its fields with. Every spread goes ring by ring, one hex per pass, from the cells holding a
''' value above 0 at the start of the pass. It runs at least one pass (so a limit of 0 still spreads one hex; the AI
''' uses 0 for a one-hex step) and stops early when a pass changes nothing.
''' Arguments whose meaning cannot be inferred from the callers (the -1 they always pass, and some
''' Booleans) are named unused and ignored, as noted per method.
''' </summary>
Public Class AIMatrix
    Public Value As Integer(,)
    Private game As GameClass

    Private Enum SpreadMode
        Distance ' a zero cell takes its lowest neighbour value + 1
        Copy ' a zero cell takes its highest neighbour value
        Diminish ' any cell rises to its highest neighbour value - 1
    End Enum

    Public Sub New(ByVal ai As DC2AIClass)
        game = ai.game
        Value = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}
    End Sub

    Public Sub New()
        Me.New(DrawMod.TGame.DC2AIObj)
    End Sub

    Public Function Clone() As AIMatrix
        Dim copy As AIMatrix = DirectCast(MemberwiseClone(), AIMatrix)
        copy.Value = DirectCast(Value.Clone(), Integer(,))
        Return copy
    End Function

    Private Function IsSea(ByVal x As Integer, ByVal y As Integer) As Boolean
        Return game.HandyFunctionsObj.IsHexSea(x, y, 0)
    End Function

    ' canEnter(toX, toY, fromX, fromY, dirNr): may the value pass from the neighbour (from) into the cell (to);
    ' dirNr (1-6) is the direction from the cell to that neighbour.
    Private Sub Spread(ByVal maxPasses As Integer, ByVal mode As SpreadMode, ByVal canEnter As Func(Of Integer, Integer, Integer, Integer, Integer, Boolean), Optional ByVal maxValue As Integer = Integer.MaxValue)
        Dim passes As Integer = 0
        Dim changed As Boolean
        Do
            changed = False
            passes += 1
            Dim before As Integer(,) = DirectCast(Value.Clone(), Integer(,))
            For x = 0 To Value.GetUpperBound(0)
                For y = 0 To Value.GetUpperBound(1)
                    If before(x, y) <> 0 AndAlso mode <> SpreadMode.Diminish Then Continue For
                    Dim best As Integer = 0
                    For direction = 1 To 6
                        Dim n As Coordinate = game.HandyFunctionsObj.HexNeighbour(x, y, 0, direction)
                        If n.onmap AndAlso before(n.x, n.y) > 0 AndAlso canEnter(x, y, n.x, n.y, direction) Then
                            Select Case mode
                                Case SpreadMode.Distance
                                    If best = 0 OrElse before(n.x, n.y) + 1 < best Then best = before(n.x, n.y) + 1
                                Case SpreadMode.Copy
                                    best = Math.Max(best, before(n.x, n.y))
                                Case SpreadMode.Diminish
                                    best = Math.Max(best, before(n.x, n.y) - 1)
                            End Select
                        End If
                    Next
                    If best > before(x, y) AndAlso best <= maxValue Then
                        Value(x, y) = best
                        changed = True
                    End If
                Next
            Next
        Loop While changed AndAlso passes < maxPasses
    End Sub

    ''' <summary>Distance field: every empty (0) hex reached takes the lowest neighbour value + 1, for up to
    ''' maxPasses hexes outward; unreached hexes stay 0. landOnly: do not enter sea hexes (the AI passes True when
    ''' the navy is off). maxValue: no hex is given a value above it (callers pass 9999). The last Boolean's
    ''' meaning cannot be inferred; ignored.</summary>
    Public Sub ExpandAndAddValueForAnyRegime(ByVal maxPasses As Integer, ByVal landOnly As Boolean, ByVal maxValue As Integer, ByVal unused As Boolean)
        Spread(maxPasses, SpreadMode.Distance, Function(tx, ty, fx, fy, d) Not (landOnly AndAlso IsSea(tx, ty)), maxValue)
    End Sub

    ''' <summary>As ExpandAndAddValueForAnyRegime, entering only hexes where mask is above 0.</summary>
    Public Sub ExpandAndAddValueForAnyRegimeMask(ByVal maxPasses As Integer, ByVal mask As AIMatrix, ByVal landOnly As Boolean, ByVal maxValue As Integer, ByVal unused As Boolean)
        Spread(maxPasses, SpreadMode.Distance, Function(tx, ty, fx, fy, d) mask.Value(tx, ty) > 0 AndAlso Not (landOnly AndAlso IsSea(tx, ty)), maxValue)
    End Sub

    ''' <summary>Distance field (lowest neighbour + 1) entering only hexes where mask is above 0. The Boolean's
    ''' meaning cannot be inferred; ignored.</summary>
    Public Sub AddValueForAnyRegimeWithinMask(ByVal mask As AIMatrix, ByVal maxPasses As Integer, ByVal unused As Boolean)
        Spread(maxPasses, SpreadMode.Distance, Function(tx, ty, fx, fy, d) mask.Value(tx, ty) > 0)
    End Sub

    ''' <summary>Flood fill: each value above 0 spreads unchanged into connected empty hexes, over sea hexes only
    ''' (seaFill True) or land hexes only (False); labels land masses. The last argument (always -1) is ignored.</summary>
    Public Sub ExpandUniquesValuesForAnyRegime(ByVal maxPasses As Integer, ByVal seaFill As Boolean, ByVal unused As Integer)
        Spread(maxPasses, SpreadMode.Copy, Function(tx, ty, fx, fy, d) IsSea(tx, ty) = seaFill)
    End Sub

    ''' <summary>Flood fill into empty hexes where mask is above 0 and the hex has the owner (Regime) of the hex
    ''' the value comes from.</summary>
    Public Sub ExpandValueForSameRegimeWithinMask(ByVal mask As AIMatrix, ByVal maxPasses As Integer)
        Dim hexes As HexClass(,) = game.Data.MapObj(0).HexObj
        Spread(maxPasses, SpreadMode.Copy, Function(tx, ty, fx, fy, d) mask.Value(tx, ty) > 0 AndAlso hexes(tx, ty).Regime = hexes(fx, fy).Regime)
    End Sub

    ''' <summary>Flood fill into empty hexes where mask is above 0, whoever owns them.</summary>
    Public Sub ExpandValueForAnyRegimeWithinMask(ByVal mask As AIMatrix, ByVal maxPasses As Integer)
        Spread(maxPasses, SpreadMode.Copy, Function(tx, ty, fx, fy, d) mask.Value(tx, ty) > 0)
    End Sub

    ''' <summary>Widens the values by maxPasses hexes (empty hexes take the highest neighbour value); landOnly
    ''' keeps them off sea hexes. The -1 argument is ignored.</summary>
    Public Sub ExpandValueForAnyRegime(ByVal maxPasses As Integer, ByVal unused As Integer, ByVal landOnly As Boolean)
        Spread(maxPasses, SpreadMode.Copy, Function(tx, ty, fx, fy, d) Not (landOnly AndAlso IsSea(tx, ty)))
    End Sub

    ''' <summary>Widens the values by maxPasses hexes over any terrain. The -1 argument is ignored.</summary>
    Public Sub ExpandValueWithoutConditions(ByVal maxPasses As Integer, ByVal unused As Integer)
        Spread(maxPasses, SpreadMode.Copy, Function(tx, ty, fx, fy, d) True)
    End Sub

    ''' <summary>Widens the values by maxPasses hexes, only along roads (RoadType of the side toward the neighbour
    ''' above -1). maxValue as in ExpandAndAddValueForAnyRegime; the -1 argument is ignored.</summary>
    Public Sub ExpandValueForAnyRegimeOverRoadOnly(ByVal maxPasses As Integer, ByVal maxValue As Integer, ByVal unused As Integer)
        Dim hexes As HexClass(,) = game.Data.MapObj(0).HexObj
        Spread(maxPasses, SpreadMode.Copy, Function(tx, ty, fx, fy, d) hexes(tx, ty).RoadType(d - 1) > -1, maxValue)
    End Sub

    ''' <summary>Spreads every value outward losing 1 per hex (a hex keeps the higher of its own value and its
    ''' highest neighbour - 1), for up to maxPasses hexes.</summary>
    Public Sub ExpandValueWithoutConditionsDimishWithOne(ByVal maxPasses As Integer)
        Spread(maxPasses, SpreadMode.Diminish, Function(tx, ty, fx, fy, d) True)
    End Sub

    ''' <summary>A new matrix holding, per hex, the average of the values of the hexes within range steps
    ''' (itself included). The two Booleans' meaning cannot be inferred; ignored.</summary>
    Public Function AverageValuesForAnyRegime(ByVal range As Integer, ByVal unused1 As Boolean, ByVal unused2 As Boolean) As AIMatrix
        Dim result As AIMatrix = Clone()
        For x = 0 To Value.GetUpperBound(0)
            For y = 0 To Value.GetUpperBound(1)
                Dim total As Long = 0, count As Integer = 0
                For x2 = Math.Max(0, x - range) To Math.Min(Value.GetUpperBound(0), x + range)
                    For y2 = Math.Max(0, y - range) To Math.Min(Value.GetUpperBound(1), y + range)
                        If game.HandyFunctionsObj.Distance(x, y, 0, x2, y2, 0, range + 1) <= range Then
                            total += Value(x2, y2)
                            count += 1
                        End If
                    Next
                Next
                result.Value(x, y) = CInt(total \ count)
            Next
        Next
        Return result
    End Function

    Public Sub SetAllValuesTo(ByVal newValue As Integer)
        SetWhere(Function(x, y) True, newValue)
    End Sub

    ''' <summary>Every hex holding oldValue gets newValue.</summary>
    Public Sub SetValueXToValueY(ByVal oldValue As Integer, ByVal newValue As Integer)
        SetWhere(Function(x, y) Value(x, y) = oldValue, newValue)
    End Sub

    ''' <summary>Every hex not holding keptValue gets newValue (callers: (0, id) keeps only id).</summary>
    Public Sub SetAllValuesNotValueXTo(ByVal newValue As Integer, ByVal keptValue As Integer)
        SetWhere(Function(x, y) Value(x, y) <> keptValue, newValue)
    End Sub

    ''' <summary>Every hex where mask holds maskValue gets newValue.</summary>
    Public Sub SetAllValuesToWithMask(ByVal newValue As Integer, ByVal mask As AIMatrix, ByVal maskValue As Integer)
        SetWhere(Function(x, y) mask.Value(x, y) = maskValue, newValue)
    End Sub

    Private Sub SetWhere(ByVal condition As Func(Of Integer, Integer, Boolean), ByVal newValue As Integer)
        For x = 0 To Value.GetUpperBound(0)
            For y = 0 To Value.GetUpperBound(1)
                If condition(x, y) Then Value(x, y) = newValue
            Next
        Next
    End Sub

    ''' <summary>Subtracts other's value from each hex.</summary>
    Public Sub SetAllValuesSubtractWith(ByVal other As AIMatrix)
        For x = 0 To Value.GetUpperBound(0)
            For y = 0 To Value.GetUpperBound(1)
                Value(x, y) -= other.Value(x, y)
            Next
        Next
    End Sub

    ''' <summary>The first hex (by x, then y) holding the value; onmap False when there is none.</summary>
    Public Function FindValue(ByVal wanted As Integer) As Coordinate
        Dim found As Coordinate
        For x = 0 To Value.GetUpperBound(0)
            For y = 0 To Value.GetUpperBound(1)
                If Value(x, y) = wanted Then
                    found.x = x
                    found.y = y
                    found.onmap = True
                    Return found
                End If
            Next
        Next
        Return found
    End Function
End Class
