''' <summary>
''' A window: its own canvas (OwnBitmap) plus parts at window-relative places. Parts are kept in
''' slots 0..SubPartCounter; each gets an ID (from 1 up) that callers use through SubpartNr.
''' A flagged part is redrawn by DrawFlaggedParts; the hovered part (if its hover kind is on) is
''' drawn with PaintOverlay.
''' </summary>
Public Class WindowClass
    Public game As GameClass
    Public OwnBitmap As Bitmap
    Public BackBitmap As Bitmap
    Public SubPartCounter As Integer = -1
    Public SubPartList As SubPartClass()
    Public SubPartX As Integer()
    Public SubPartY As Integer()
    Public SubPartW As Integer()
    Public SubPartH As Integer()
    Public SubPartID As Integer()
    Public SubPartFlag As Boolean()
    Public SubPartHover As Boolean()
    Public MouseOverSlot As Integer = -1
    Private LastID As Integer

    Public Sub New(ByVal tGame As GameClass, ByVal width As Integer, ByVal height As Integer, ByVal style As Integer, ByVal backgroundNr As Integer, ByVal modal As Boolean, ByVal layer As Integer, ByVal isPopup As Boolean, ByVal title As String, ByVal drawFrame As Boolean, ByVal patchBitmap As Object, ByVal patchX As Integer, ByVal patchY As Integer, ByVal other As Boolean)
        game = tGame
        NewBackGroundAndClearAll(width, height, backgroundNr)
    End Sub

    ''' <summary>Adds a part at (x, y) in the window; hoverKind 1 = drawn with PaintOverlay on hover. Returns its ID.</summary>
    Public Function AddSubPart(ByVal part As SubPartClass, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal hoverKind As Integer) As Integer
        SubPartCounter += 1
        ReDim Preserve SubPartList(SubPartCounter), SubPartX(SubPartCounter), SubPartY(SubPartCounter), SubPartW(SubPartCounter), SubPartH(SubPartCounter), SubPartID(SubPartCounter), SubPartFlag(SubPartCounter), SubPartHover(SubPartCounter)
        LastID += 1
        SubPartList(SubPartCounter) = part
        SubPartX(SubPartCounter) = x : SubPartY(SubPartCounter) = y
        SubPartW(SubPartCounter) = w : SubPartH(SubPartCounter) = h
        SubPartID(SubPartCounter) = LastID
        SubPartFlag(SubPartCounter) = True
        SubPartHover(SubPartCounter) = (hoverKind = 1)
        Return LastID
    End Function

    Public Function SubpartNr(ByVal id As Integer) As Integer
        For i As Integer = 0 To SubPartCounter
            If SubPartID(i) = id Then Return i
        Next
        Return -1
    End Function

    Public Sub ClearMouse()
        MouseOverSlot = -1
    End Sub

    ''' <summary>Removes all parts and starts a new, empty canvas of the given size (bgNr -1 = no art).</summary>
    Public Sub NewBackGroundAndClearAll(ByVal width As Integer, ByVal height As Integer, ByVal bgNr As Integer)
        For i As Integer = 0 To SubPartCounter
            SubPartList(i).SubDispose()
            SubPartList(i).OwnBitmap.Dispose()
        Next
        SubPartCounter = -1
        MouseOverSlot = -1
        OwnBitmap = New Bitmap(width, height, Imaging.PixelFormat.Format32bppPArgb)
        OwnBitmap.SetResolution(DPIx, DPIy)
    End Sub

    ''' <summary>Strict hit test: a point on a part's edge is outside it. Returns the slot or -1.</summary>
    Public Function SlotAt(ByVal x As Integer, ByVal y As Integer) As Integer
        For i As Integer = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) AndAlso y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>Hover bookkeeping: the old and the new hovered part are flagged for redrawing.</summary>
    Public Sub HandleMouseMove(ByVal x As Integer, ByVal y As Integer)
        Dim slot As Integer = SlotAt(x, y)
        If slot > -1 AndAlso Not SubPartHover(slot) Then slot = -1
        If slot = MouseOverSlot Then Return
        If MouseOverSlot > -1 Then SubPartFlag(MouseOverSlot) = True
        If slot > -1 Then SubPartFlag(slot) = True
        MouseOverSlot = slot
    End Sub

    ''' <summary>Redraws every flagged part onto OwnBitmap (background first from BackBitmap) and clears the flags.</summary>
    Public Sub DrawFlaggedParts()
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        For i As Integer = 0 To SubPartCounter
            If SubPartFlag(i) Then
                Dim rect As New Rectangle(SubPartX(i), SubPartY(i), SubPartW(i), SubPartH(i))
                g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
                DrawSimplePart2(g, BackBitmap, rect, rect)
                g.CompositingMode = Drawing2D.CompositingMode.SourceOver
                DrawSimple(g, If(i = MouseOverSlot, SubPartList(i).PaintOverlay(), SubPartList(i).Paint()), SubPartX(i), SubPartY(i))
                SubPartFlag(i) = False
            End If
        Next
        g.Dispose()
    End Sub

    Public Overridable Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)
    End Sub

    Public Overridable Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        Return New WindowReturnClass
    End Function

    Public Overridable Function HandleTimer() As WindowReturnClass
        Return New WindowReturnClass
    End Function

    Public Overridable Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Return New WindowReturnClass
    End Function
End Class
