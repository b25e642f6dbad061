''' <summary>
''' A table of string cells, Data(row, col), rows 0..Length and columns 0..Width. Lists are found
''' through their library name and library id (EventRelatedClass.CheckStringlistID gives ID,
''' HandyFunctionsclass.GetStringListByID gives the slot in DataClass.StringListObj).
''' Keys are compared as text, ignoring case: 5 matches "5", "zones" matches "Zones".
''' </summary>
Public Class StringListClass
    Public ID As Integer
    Public LibName As String
    Public LibId As Integer
    Public Data As String(,) = New String(-1, -1) {}
    Public Length As Integer = -1
    Public Width As Integer = -1

    Public Sub New(ByVal libraryName As String, ByVal libraryId As Integer, ByVal listId As Integer)
        LibName = libraryName
        LibId = libraryId
        ID = listId
    End Sub

    ' Copies the cells into a table of the new size; new cells are "".
    Private Sub Resize(ByVal lastRow As Integer, ByVal lastCol As Integer)
        Dim cells As String(,) = New String(lastRow, lastCol) {}
        For r = 0 To lastRow
            For c = 0 To lastCol
                If r <= Length And c <= Width Then cells(r, c) = Data(r, c) Else cells(r, c) = ""
            Next
        Next
        Data = cells
        Length = lastRow
        Width = lastCol
    End Sub

    Private Function Match(ByVal row As Integer, ByVal col As Integer, ByVal key As String) As Boolean
        Return String.Equals(If(col > Width, "", Data(row, col)), If(key, ""), StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function FindRow(ByVal col As Integer, ByVal key As String) As Integer
        For r = 0 To Length
            If Match(r, col, key) Then Return r
        Next
        Return -1
    End Function

    Public Function FindRow2(ByVal col1 As Integer, ByVal key1 As String, ByVal col2 As Integer, ByVal key2 As String) As Integer
        For r = 0 To Length
            If Match(r, col1, key1) AndAlso Match(r, col2, key2) Then Return r
        Next
        Return -1
    End Function

    Public Function FindRow3(ByVal col1 As Integer, ByVal key1 As String, ByVal col2 As Integer, ByVal key2 As String, ByVal col3 As Integer, ByVal key3 As String) As Integer
        For r = 0 To Length
            If Match(r, col1, key1) AndAlso Match(r, col2, key2) AndAlso Match(r, col3, key3) Then Return r
        Next
        Return -1
    End Function

    Public Function FindValue2(ByVal col1 As Integer, ByVal key1 As String, ByVal col2 As Integer, ByVal key2 As String) As Boolean
        Return FindRow2(col1, key1, col2, key2) > -1
    End Function

    ' A missing row gives Nothing, not "": callers put the result through Val, into Strings, and
    ' straight into Integers (UTL = ...GetData3(...), CustomCombatCalls.LeadersAndPreCombat.vb:145, where 0 means
    ' "no leader"). Nothing converts to 0, compares equal to "" and concatenates as "", while
    ' CInt("") would throw. Cells of rows that exist are never Nothing, so callers that read
    ' .Length of a name (GetUnitFeatName) get "" for an empty cell or one past the last column.
    Private Function Cell(ByVal row As Integer, ByVal col As Integer) As String
        If row < 0 Then Return Nothing
        If col > Width Then Return ""
        Return Data(row, col)
    End Function

    Public Function GetData(ByVal keyCol As Integer, ByVal key As String, ByVal outCol As Integer) As String
        Return Cell(FindRow(keyCol, key), outCol)
    End Function

    Public Function GetData2(ByVal col1 As Integer, ByVal key1 As String, ByVal col2 As Integer, ByVal key2 As String, ByVal outCol As Integer) As String
        Return Cell(FindRow2(col1, key1, col2, key2), outCol)
    End Function

    Public Function GetData3(ByVal col1 As Integer, ByVal key1 As String, ByVal col2 As Integer, ByVal key2 As String, ByVal col3 As Integer, ByVal key3 As String, ByVal outCol As Integer) As String
        Return Cell(FindRow3(col1, key1, col2, key2, col3, key3), outCol)
    End Function

    ''' <summary>Number of rows whose col1 is key1 and col2 is key2.</summary>
    Public Function GetData2Count(ByVal col1 As Integer, ByVal key1 As String, ByVal col2 As Integer, ByVal key2 As String) As Integer
        Dim count As Integer = 0
        For r = 0 To Length
            If Match(r, col1, key1) AndAlso Match(r, col2, key2) Then count += 1
        Next
        Return count
    End Function

    ' Writes a cell of the found row; when none is found and addIfMissing is set, a new row gets
    ' the keys and the value. Writing past the last column widens the list.
    Private Sub WriteCell(ByVal row As Integer, ByVal addIfMissing As Boolean, ByVal outCol As Integer, ByVal value As String, ByVal ParamArray colKeys As Object())
        If row < 0 Then
            If Not addIfMissing Then Exit Sub
            Resize(Length + 1, Math.Max(Width, outCol))
            row = Length
            For i = 0 To colKeys.Length - 1 Step 2
                If colKeys(i) > Width Then Resize(Length, colKeys(i))
                Data(row, colKeys(i)) = CStr(colKeys(i + 1))
            Next
        End If
        If outCol > Width Then Resize(Length, outCol)
        Data(row, outCol) = value
    End Sub

    Public Sub SetData(ByVal keyCol As Integer, ByVal key As String, ByVal outCol As Integer, ByVal value As String, ByVal addIfMissing As Boolean)
        WriteCell(FindRow(keyCol, key), addIfMissing, outCol, value, keyCol, key)
    End Sub

    Public Sub SetData2(ByVal col1 As Integer, ByVal key1 As String, ByVal col2 As Integer, ByVal key2 As String, ByVal outCol As Integer, ByVal value As String, ByVal addIfMissing As Boolean)
        WriteCell(FindRow2(col1, key1, col2, key2), addIfMissing, outCol, value, col1, key1, col2, key2)
    End Sub

    Public Sub SetData3(ByVal col1 As Integer, ByVal key1 As String, ByVal col2 As Integer, ByVal key2 As String, ByVal col3 As Integer, ByVal key3 As String, ByVal outCol As Integer, ByVal value As String, ByVal addIfMissing As Boolean)
        WriteCell(FindRow3(col1, key1, col2, key2, col3, key3), addIfMissing, outCol, value, col1, key1, col2, key2, col3, key3)
    End Sub

    Public Sub RemoveRow(ByVal row As Integer)
        For r = row To Length - 1
            For c = 0 To Width
                Data(r, c) = Data(r + 1, c)
            Next
        Next
        Resize(Length - 1, Width)
    End Sub

    ''' <summary>Appends a row; more cells than columns widen the list, fewer leave "".</summary>
    Public Sub AddRowWithData(ByVal ParamArray cells As String())
        Resize(Length + 1, Math.Max(Width, cells.Length - 1))
        For c = 0 To cells.Length - 1
            Data(Length, c) = If(cells(c), "")
        Next
    End Sub

    ''' <summary>Inserts an empty column after afterCol. The lists keep no headers, so the name is not stored.</summary>
    Public Sub AddCol(ByVal afterCol As Integer, ByVal columnName As String)
        Resize(Length, Width + 1)
        For r = 0 To Length
            For c = Width To afterCol + 2 Step -1
                Data(r, c) = Data(r, c - 1)
            Next
            Data(r, afterCol + 1) = ""
        Next
    End Sub

    ''' <summary>Highest value in a column (0 for an empty list). The flag is False at every call; its meaning is not shown, so it is not used.</summary>
    Public Function GetHighestValue(ByVal col As Integer, ByVal unusedFlag As Boolean) As Integer
        Dim highest As Integer = 0
        For r = 0 To Length
            If Val(Data(r, col)) > highest Then highest = CInt(Val(Data(r, col)))
        Next
        Return highest
    End Function
End Class
