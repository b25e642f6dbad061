''' <summary>
''' A list of entries held in parallel arrays Id, Weight, Data1..Data5, indexed 0..Counter
''' (Counter = -1 when empty). The arrays may be longer than Counter + 1.
''' </summary>
Public Class SimpleList
    Public Counter As Integer = -1
    Public Id As Integer()
    Public Weight As Integer()
    Public Data1 As Integer()
    Public Data2 As Integer()
    Public Data3 As Integer()
    Public Data4 As Integer()
    Public Data5 As Integer()

    Public Sub New()
        Me.New(9)
    End Sub

    Public Sub New(ByVal capacity As Integer)
        Grow(capacity)
    End Sub

    Private Sub Grow(ByVal lastIndex As Integer)
        ReDim Preserve Id(lastIndex), Weight(lastIndex), Data1(lastIndex), Data2(lastIndex), Data3(lastIndex), Data4(lastIndex), Data5(lastIndex)
    End Sub

    ' checkExisting: an entry with this id (and this Data1 when matchData1) is reused instead of
    ' appending a new one. -1 is returned when there is none to reuse.
    Private Function FindExisting(ByVal tid As Integer, ByVal tdata1 As Integer, ByVal checkExisting As Boolean, ByVal matchData1 As Boolean) As Integer
        If Not checkExisting Then Return -1
        Return FindNr(tid, If(matchData1, tdata1, -1))
    End Function

    Private Function Append(ByVal tid As Integer) As Integer
        Counter += 1
        If Counter > Id.Length - 1 Then Grow(Counter * 2 + 1)
        Id(Counter) = tid
        Return Counter
    End Function

    Private Sub SetEntry(ByVal nr As Integer, ByVal tweight As Integer, ByVal d1 As Integer, ByVal d2 As Integer, ByVal d3 As Integer, ByVal d4 As Integer, ByVal d5 As Integer)
        Weight(nr) = tweight : Data1(nr) = d1 : Data2(nr) = d2 : Data3(nr) = d3 : Data4(nr) = d4 : Data5(nr) = d5
    End Sub

    ''' <summary>Appends an entry; with checkExisting an entry with the same id (and Data1 when matchData1) is overwritten instead.</summary>
    Public Sub Add(ByVal tid As Integer, ByVal tweight As Integer, Optional ByVal d1 As Integer = 0, Optional ByVal d2 As Integer = 0, Optional ByVal d3 As Integer = 0, Optional ByVal d4 As Integer = 0, Optional ByVal d5 As Integer = 0, Optional ByVal checkExisting As Boolean = False, Optional ByVal matchData1 As Boolean = False)
        Dim nr As Integer = FindExisting(tid, d1, checkExisting, matchData1)
        If nr = -1 Then nr = Append(tid)
        SetEntry(nr, tweight, d1, d2, d3, d4, d5)
    End Sub

    ''' <summary>Adds the weight to the entry found like Add finds it, or appends a new entry. The last flag is False at every call and not used.</summary>
    Public Sub AddWeight(ByVal tid As Integer, ByVal tweight As Integer, ByVal d1 As Integer, ByVal d2 As Integer, ByVal d3 As Integer, ByVal d4 As Integer, ByVal d5 As Integer, ByVal checkExisting As Boolean, ByVal matchData1 As Boolean, ByVal unusedFlag As Boolean)
        Dim nr As Integer = FindExisting(tid, d1, checkExisting, matchData1)
        If nr > -1 Then
            Weight(nr) += tweight
        Else
            SetEntry(Append(tid), tweight, d1, d2, d3, d4, d5)
        End If
    End Sub

    ''' <summary>Adds every entry's weight to the entry with the same id.</summary>
    Public Sub AddWeight(ByVal other As SimpleList)
        For i = 0 To other.Counter
            AddWeight(other.Id(i), other.Weight(i), other.Data1(i), other.Data2(i), other.Data3(i), other.Data4(i), other.Data5(i), True, False, False)
        Next
    End Sub

    Public Sub RemoveWeight(ByVal tid As Integer, ByVal tweight As Integer, ByVal d1 As Integer, ByVal d2 As Integer, ByVal d3 As Integer, ByVal d4 As Integer, ByVal d5 As Integer, ByVal checkExisting As Boolean, ByVal matchData1 As Boolean)
        AddWeight(tid, -tweight, d1, d2, d3, d4, d5, checkExisting, matchData1, False)
    End Sub

    Public Sub RemoveWeight(ByVal other As SimpleList)
        For i = 0 To other.Counter
            RemoveWeight(other.Id(i), other.Weight(i), other.Data1(i), other.Data2(i), other.Data3(i), other.Data4(i), other.Data5(i), True, False)
        Next
    End Sub

    Public Sub removeWeight0orLower()
        For i = Counter To 0 Step -1
            If Weight(i) <= 0 Then RemoveNr(i)
        Next
    End Sub

    ''' <summary>Index of the first entry with this id and these Data values (-1 = any value); -1 when none.</summary>
    Public Function FindNr(ByVal tid As Integer, Optional ByVal d1 As Integer = -1, Optional ByVal d2 As Integer = -1, Optional ByVal d3 As Integer = -1, Optional ByVal d4 As Integer = -1, Optional ByVal d5 As Integer = -1) As Integer
        For i = 0 To Counter
            If Id(i) = tid AndAlso (d1 = -1 OrElse Data1(i) = d1) AndAlso (d2 = -1 OrElse Data2(i) = d2) AndAlso (d3 = -1 OrElse Data3(i) = d3) AndAlso (d4 = -1 OrElse Data4(i) = d4) AndAlso (d5 = -1 OrElse Data5(i) = d5) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>Weight of the entry FindNr finds, 0 when none.</summary>
    Public Function FindWeight(ByVal tid As Integer, Optional ByVal d1 As Integer = -1, Optional ByVal d2 As Integer = -1, Optional ByVal d3 As Integer = -1, Optional ByVal d4 As Integer = -1, Optional ByVal d5 As Integer = -1) As Integer
        Dim nr As Integer = FindNr(tid, d1, d2, d3, d4, d5)
        Return If(nr > -1, Weight(nr), 0)
    End Function

    ''' <summary>Data1..Data5 (dataNr 1..5) of the first entry with this id, 0 when none.</summary>
    Public Function FindData(ByVal tid As Integer, ByVal dataNr As Integer) As Integer
        Dim nr As Integer = FindNr(tid)
        If nr = -1 Then Return 0
        Return {Data1, Data2, Data3, Data4, Data5}(dataNr - 1)(nr)
    End Function

    ''' <summary>Removes the first entry with this id.</summary>
    Public Sub Remove(ByVal tid As Integer)
        Dim nr As Integer = FindNr(tid)
        If nr > -1 Then RemoveNr(nr)
    End Sub

    Public Sub RemoveNr(ByVal nr As Integer)
        For i = nr To Counter - 1
            Id(i) = Id(i + 1)
            SetEntry(i, Weight(i + 1), Data1(i + 1), Data2(i + 1), Data3(i + 1), Data4(i + 1), Data5(i + 1))
        Next
        Counter -= 1
    End Sub

    Public Function totalWeight() As Integer
        Dim total As Integer = 0
        For i = 0 To Counter
            total += Weight(i)
        Next
        Return total
    End Function

    ''' <summary>Highest id, 0 when empty.</summary>
    Public Function getHighestId() As Integer
        Dim highest As Integer = 0
        For i = 0 To Counter
            If Id(i) > highest Then highest = Id(i)
        Next
        Return highest
    End Function

    ' Puts the entries in the order of the key (stable: equal keys keep their order).
    Private Sub Reorder(ByVal key As Integer(), ByVal descending As Boolean)
        Dim order As Integer() = Enumerable.Range(0, Counter + 1).ToArray()
        If descending Then
            order = order.OrderByDescending(Function(i) key(i)).ToArray()
        Else
            order = order.OrderBy(Function(i) key(i)).ToArray()
        End If
        Dim copy As SimpleList = Clone()
        For n = 0 To Counter
            Id(n) = copy.Id(order(n))
            SetEntry(n, copy.Weight(order(n)), copy.Data1(order(n)), copy.Data2(order(n)), copy.Data3(order(n)), copy.Data4(order(n)), copy.Data5(order(n)))
        Next
    End Sub

    ''' <summary>Ascending by weight.</summary>
    Public Sub Sort()
        Reorder(Weight, False)
    End Sub

    Public Sub SortHighSpeed()
        Reorder(Weight, False)
    End Sub

    ''' <summary>Descending by weight.</summary>
    Public Sub ReverseSort()
        Reorder(Weight, True)
    End Sub

    ''' <summary>Descending by weight; the flag is False at every call and not used.</summary>
    Public Sub ReverseSortHighSpeed(ByVal unusedFlag As Boolean)
        Reorder(Weight, True)
    End Sub

    ''' <summary>Ascending by Data5.</summary>
    Public Sub SortOnData5()
        Reorder(Data5, False)
    End Sub

    Public Function Clone() As SimpleList
        Dim copy As New SimpleList(Id.Length - 1)
        copy.Counter = Counter
        Array.Copy(Id, copy.Id, Id.Length) : Array.Copy(Weight, copy.Weight, Id.Length)
        Array.Copy(Data1, copy.Data1, Id.Length) : Array.Copy(Data2, copy.Data2, Id.Length) : Array.Copy(Data3, copy.Data3, Id.Length)
        Array.Copy(Data4, copy.Data4, Id.Length) : Array.Copy(Data5, copy.Data5, Id.Length)
        Return copy
    End Function

    ' Index of the entry a roll in 0..total-1 lands on; entries with weight 0 or less never win.
    Private Function SlotForRoll(ByVal roll As Integer) As Integer
        For i = 0 To Counter
            If Weight(i) > 0 Then
                If roll < Weight(i) Then Return i
                roll -= Weight(i)
            End If
        Next
        Return -1
    End Function

    Private Function PositiveWeight() As Integer
        Dim total As Integer = 0
        For i = 0 To Counter
            If Weight(i) > 0 Then total += Weight(i)
        Next
        Return total
    End Function

    ''' <summary>Id of an entry drawn with chance in proportion to its weight (DrawMod.RandyNumber); -1 when no weight is above 0.</summary>
    Public Function GetRandomIdbasedOnWeight() As Integer
        Dim total As Integer = PositiveWeight()
        If total < 1 Then Return -1
        Return Id(SlotForRoll(DrawMod.RandyNumber.Next(0, total)))
    End Function

    ''' <summary>Index of an entry drawn in proportion to its weight; the same seed gives the same draw. -1 when no weight is above 0.</summary>
    Public Function GetRandomSlotbasedOnWeightWithSeed(ByVal seed As Integer) As Integer
        Dim total As Integer = PositiveWeight()
        If total < 1 Then Return -1
        Return SlotForRoll(New Random(seed).Next(0, total))
    End Function
End Class
