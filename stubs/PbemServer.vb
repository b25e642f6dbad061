''' <summary>
''' STAND-IN for the outside PBEM++ game server (the real one is reached over the network and is not
''' part of this program). It does the account work locally: accounts are kept one per line
''' (user, password, serial, email, tab-separated) in pbemaccounts.txt under the game's AppPath.
''' It refuses an empty or already taken user name and stores the rest as given. It makes and
''' judges no serial codes. No network.
''' </summary>
Public Module PbemServer
    Public Const AccountsFile As String = "pbemaccounts.txt"

    ''' <summary>Registers an account and returns the server's answer for the player.</summary>
    Public Function Register(ByVal appPath As String, ByVal userName As String, ByVal password As String, ByVal serial As String, ByVal email As String) As String
        Dim path As String = appPath & AccountsFile
        If userName = "" Then Return "PBEM++ server: registration refused, the user name is empty."
        If IO.File.Exists(path) Then
            For Each line As String In IO.File.ReadAllLines(path)
                If line.Split(vbTab(0))(0) = userName Then Return "PBEM++ server: registration refused, user name '" & userName & "' is already taken."
            Next
        End If
        IO.File.AppendAllLines(path, {String.Join(vbTab, userName, password, serial, email)})
        Return "PBEM++ server: user '" & userName & "' registered."
    End Function
End Module
