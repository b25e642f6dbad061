''' <summary>
''' A one-line text field. Typed text comes in through Refresh; Descript = "select" marks the field
''' that has the focus. A locked field shows its text grey (it is never typed into by its window).
''' </summary>
Public Class InputTextClass
    Inherits SubPartClass
    Private Text As String
    Private TextFont As Font
    Private Locked As Boolean
    Private MaxLength As Integer

    Public Sub New(ByVal startText As String, ByVal tFont As Font, ByVal width As Integer, ByVal height As Integer, ByVal tLocked As Boolean, ByVal tMaxLength As Integer, ByVal drawBox As Boolean, ByVal boxAlpha As Integer)
        MyBase.New(width, height)
        Text = startText
        TextFont = tFont
        Locked = tLocked
        MaxLength = tMaxLength
    End Sub

    ''' <summary>Applies typed characters; backspace deletes the last one.</summary>
    Public Overrides Sub Refresh(ByVal typed As String)
        For Each c As Char In typed
            If c = ChrW(8) Then
                If Text.Length > 0 Then Text = Text.Substring(0, Text.Length - 1)
            ElseIf Text.Length < MaxLength Then
                Text &= c
            End If
        Next
    End Sub

    Public Overrides Function GetText() As String
        Return Text
    End Function

    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        Dim selected As Boolean = (Descript = "select")
        g.Clear(Color.FromArgb(255, 20, 24, 32))
        g.DrawRectangle(If(selected, Pens.Gold, Pens.Gray), 0, 0, OwnBitmap.Width - 1, OwnBitmap.Height - 1)
        g.SetClip(New Rectangle(2, 2, OwnBitmap.Width - 4, OwnBitmap.Height - 4))
        DrawTextColouredMarc(g, Text & If(selected, "_", ""), TextFont, 6, CInt((OwnBitmap.Height - TextFont.Height) / 2), If(Locked, Color.Gray, Color.White), False)
        g.Dispose()
        Return OwnBitmap
    End Function
End Class
