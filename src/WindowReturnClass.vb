''' <summary>
''' What a window's handler tells the host: Flag = the window handled the event (repaint), and the
''' commands to carry out in order (6, 0 = close the popup; 5, n = open popup n).
''' </summary>
Public Class WindowReturnClass
    Public Flag As Boolean
    Public CommandType As New List(Of Integer)
    Public CommandData As New List(Of Integer)

    Public Sub AddCommand(ByVal commandNr As Integer, ByVal data As Integer)
        CommandType.Add(commandNr)
        CommandData.Add(data)
    End Sub

    Public Sub SetFlag(ByVal handled As Boolean)
        Flag = handled
    End Sub
End Class
