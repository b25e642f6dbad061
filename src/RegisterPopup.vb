''' <summary>
''' A 600x480 popup gathers a username, password, serial code and email for registering with the
''' PBEM++ server, and keeps them in the matching Pbem fields of game.EditObj. The constructor calls
''' View, which draws the frame and labels into OwnBitmap, adds four text inputs and two buttons,
''' and fills the inputs from EditObj. A click on an input stores its id in selectedid, and
''' handleTimer then routes game.EditObj.TextInputString into that input. The Register button copies
''' all four inputs back to EditObj, sets a Register server command, saves editobj.txt and returns
''' command (5, 14); Esc and the other button only save and return command 6.
''' </summary>
Public Class RegisterPopup : Inherits WindowClass
    ''' <summary>
    ''' Each id is the value AddSubPart returned, so it is matched against SubPartID and turned into
    ''' a list index with SubpartNr. selectedid is the input clicked last, and handleTimer uses it
    ''' to route typed text.
    ''' </summary>
    Dim okid, cancelid, userid, passid, serialid, emailid, selectedid As Integer

    Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 600, 480, 8, -1, False, 0, True, "", True, Nothing, -1, -1, False)
        ' View runs after the base constructor because it draws into OwnBitmap and registers
        ' subparts on the window it set up.
        View()
    End Sub

    Public Overloads Overrides Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)
        Dim i As Integer
        ' The hit test uses strict inequalities, so the outermost pixel of a part misses. Only the
        ' four inputs set a tip, because the buttons get their tooltip text through their own
        ' constructors. The loop does not stop at a match, so a later overlapping part would
        ' overwrite the tip.
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) AndAlso y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                Select Case SubPartID(i)
                    Case userid
                        game.EditObj.TipButton = True
                        game.EditObj.TipTitle = "USERNAME"
                        game.EditObj.TipText = "Enter a username of choice here."
                    Case passid
                        game.EditObj.TipButton = True
                        game.EditObj.TipTitle = "PASSWORD"
                        game.EditObj.TipText = "Enter a password of choice here."
                    Case serialid
                        game.EditObj.TipButton = True
                        game.EditObj.TipTitle = "SERIAL CODE"
                        game.EditObj.TipText = "Your serial code. You cannot change this field."
                    Case emailid
                        game.EditObj.TipButton = True
                        game.EditObj.TipTitle = "EMAIL"
                        game.EditObj.TipText = "Enter your email adress. This will probably be of use to notify you of new PBEM turns."
                End Select
            End If
        Next i
    End Sub
   
    Sub View()
        Dim g1 As Graphics
        ClearMouse()
        NewBackGroundAndClearAll(600, 480, -1)
        g1 = Graphics.FromImage(OwnBitmap)
        DrawMessFrame(OwnBitmap, g1, 0, 0, 600, 480, -1)
        ' The copy is taken after the frame is drawn and before any text, so BackBitmap holds only
        ' the bare frame.
        BackBitmap = OwnBitmap.Clone
        Call DrawTextColouredMarc(g1, "REGISTER WITH PBEM++ SERVER", game.MarcFont1, 98, 27, Color.White, False)
        Call DrawTextColouredMarc(g1, "Username:", game.MarcFont4, 80, 75, Color.White, False)
        userid = AddSubPart(New InputTextClass("", game.MarcFont4, 440, 36, False, 20, True, 50), 80, 100, 440, 36, 0)
        Call DrawTextColouredMarc(g1, "Password:", game.MarcFont4, 80, 155, Color.White, False)
        passid = AddSubPart(New InputTextClass("", game.MarcFont4, 440, 36, False, 20, True, 50), 80, 180, 440, 36, 0)
        Call DrawTextColouredMarc(g1, "Serial code:", game.MarcFont4, 80, 235, Color.White, False)
        serialid = AddSubPart(New InputTextClass("", game.MarcFont4, 440, 36, True, 19, True, 50), 80, 260, 440, 36, 0)
        Call DrawTextColouredMarc(g1, "Email:", game.MarcFont4, 80, 315, Color.White, False)
        emailid = AddSubPart(New InputTextClass("", game.MarcFont4, 440, 36, False, 40, True, 50), 80, 340, 440, 36, 0)
        ' Null fields become empty strings so that Refresh below always gets a string. The fix is
        ' also written back to EditObj.
        If IsNothing(game.EditObj.PbemEmail) = True Then game.EditObj.PbemEmail = ""
        If IsNothing(game.EditObj.PbemPassword) = True Then game.EditObj.PbemPassword = ""
        If IsNothing(game.EditObj.PbemUserName) = True Then game.EditObj.PbemUserName = ""
        If IsNothing(game.EditObj.PbemSerial) = True Then game.EditObj.PbemSerial = ""

        ' The inputs show whatever EditObj holds, so values saved to editobj.txt earlier reappear
        ' the next time the popup opens.
        SubPartList(SubpartNr(userid)).Refresh(game.EditObj.PbemUserName)
        SubPartList(SubpartNr(passid)).Refresh(game.EditObj.PbemPassword)
        SubPartList(SubpartNr(serialid)).Refresh(game.EditObj.PbemSerial)
        SubPartList(SubpartNr(emailid)).Refresh(game.EditObj.PbemEmail)

        ' Esc also triggers this button through a simulated click in HandleKeyPress.
        cancelid = AddSubPart(New TextButtonPartClass("Already Registered user", 200, _
           "Click to go directly to PBEM++ screen for login with an existing account.", OwnBitmap, 80, 410, False, False, 35, 13, game.MarcFont3, True, True, "", Nothing, False, 0, 0, 0, 0), 80, 410, 200, 36, 1)
        okid = AddSubPart(New TextButtonPartClass("Register User", 200, _
           "Register with the PBEM++ server if you do not have an existing user account yet.", OwnBitmap, 320, 410, False, False, 35, 13, game.MarcFont3, True, True, "", Nothing, False, 0, 0, 0, 0), 320, 410, 200, 36, 1)
        g1.Dispose()
    End Sub

    Public Overloads Overrides Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        Dim retval As New WindowReturnClass
        Try
            ' Key code 27 is Esc. The click lands one pixel inside the button's top-left corner,
            ' which is just enough to pass the strict hit test in HandleMouseClick.
            If nr = 27 Then ' Esc
                retval = HandleMouseClick(SubPartX(SubpartNr(cancelid)) + 1, SubPartY(SubpartNr(cancelid)) + 1, 1)
                ' The flag is forced to True whatever the click returned. An exception is
                ' swallowed, and the default retval is returned as if no key were handled.
                retval.SetFlag(True)
                Return retval
            End If
        Catch ex As Exception
        End Try
        Return retval
    End Function


   
    Public Overloads Overrides Function handleTimer() As WindowReturnClass
        Dim retval As New WindowReturnClass
        ' Text only reaches the username, password and email inputs. If serial or nothing is
        ' selected, the text is still cleared below and the flag is still set, so that input is
        ' lost.
        If IsNothing(game.EditObj.TextInputString) = False AndAlso game.EditObj.TextInputString.Length > 0 Then
            If selectedid = userid Then
                SubPartList(SubpartNr(selectedid)).Refresh(game.EditObj.TextInputString)
                SubPartFlag(SubpartNr(selectedid)) = True
            ElseIf selectedid = passid Then
                SubPartList(SubpartNr(passid)).Refresh(game.EditObj.TextInputString)
                SubPartFlag(SubpartNr(passid)) = True
            ElseIf selectedid = emailid Then
                SubPartList(SubpartNr(emailid)).Refresh(game.EditObj.TextInputString)
                SubPartFlag(SubpartNr(emailid)) = True
            End If
            retval.SetFlag(True)
        End If
        ' The buffer is emptied on every tick, so each piece of typed text is used at most once.
        game.EditObj.TextInputString = ""
        Return retval
    End Function

    Public Overloads Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim i As Integer
        Dim retval As New WindowReturnClass
        ' A SubPartCounter of -1 means no subparts exist, so the loop is skipped and the click is
        ' reported as unhandled.
        If (SubPartCounter > -1) Then
            For i = 0 To SubPartCounter
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) AndAlso y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                    If SubPartID(i) = cancelid Then
                        ' Saving before the command is returned keeps whatever was loaded into
                        ' EditObj on disk. The inputs are not read back here, so edits made in the
                        ' popup are not stored by this button.
                        game.EditObj.Save("editobj.txt")
                        retval.AddCommand(6, 0)
                        retval.SetFlag(True)
                        Return retval
                    ElseIf SubPartID(i) = okid Then
                        ' GetText reads each input's current content, which includes text routed
                        ' in by handleTimer. The serial input is read too, even though it has no
                        ' typing path.
                        game.EditObj.PbemUserName = SubPartList(SubpartNr(userid)).GetText
                        game.EditObj.PbemPassword = SubPartList(SubpartNr(passid)).GetText
                        game.EditObj.PbemSerial = SubPartList(SubpartNr(serialid)).GetText
                        game.EditObj.PbemEmail = SubPartList(SubpartNr(emailid)).GetText
                        ' The server command and the later save make the registration request
                        ' persist in editobj.txt before control returns to the PBEM popup.
                        game.EditObj.ServerCommand = ServerCommandType.Register
                        game.EditObj.Save("editobj.txt")
                        game.EditObj.PopupValue = 15 'sending right now
                        retval.AddCommand(5, 14)  ' go back to pbem popup 
                        retval.SetFlag(True)
                        Return retval
                    ElseIf SubPartID(i) = userid Then
                        ' All four selection branches follow one pattern: only the clicked input
                        ' gets Descript "select", and all four are flagged so the previous
                        ' selection redraws without its marker.
                        selectedid = userid
                        SubPartList(SubpartNr(userid)).Descript = "select"
                        SubPartList(SubpartNr(serialid)).Descript = ""
                        SubPartList(SubpartNr(passid)).Descript = ""
                        SubPartList(SubpartNr(emailid)).Descript = ""
                        SubPartFlag(SubpartNr(userid)) = True
                        SubPartFlag(SubpartNr(serialid)) = True
                        SubPartFlag(SubpartNr(passid)) = True
                        SubPartFlag(SubpartNr(emailid)) = True
                        retval.SetFlag(True)
                        Return retval
                    ElseIf SubPartID(i) = emailid Then
                        selectedid = emailid
                        SubPartList(SubpartNr(emailid)).Descript = "select"
                        SubPartList(SubpartNr(userid)).Descript = ""
                        SubPartList(SubpartNr(serialid)).Descript = ""
                        SubPartList(SubpartNr(passid)).Descript = ""
                        SubPartFlag(SubpartNr(userid)) = True
                        SubPartFlag(SubpartNr(serialid)) = True
                        SubPartFlag(SubpartNr(passid)) = True
                        SubPartFlag(SubpartNr(emailid)) = True
                        retval.SetFlag(True)
                        Return retval
                    ElseIf SubPartID(i) = serialid Then
                        ' Serial can be selected and marked, but handleTimer never feeds text to
                        ' it, so its content stays at what View loaded.
                        selectedid = serialid
                        SubPartList(SubpartNr(emailid)).Descript = ""
                        SubPartList(SubpartNr(userid)).Descript = ""
                        SubPartList(SubpartNr(serialid)).Descript = "select"
                        SubPartList(SubpartNr(passid)).Descript = ""
                        SubPartFlag(SubpartNr(userid)) = True
                        SubPartFlag(SubpartNr(serialid)) = True
                        SubPartFlag(SubpartNr(passid)) = True
                        SubPartFlag(SubpartNr(emailid)) = True
                        retval.SetFlag(True)
                        Return retval
                    ElseIf SubPartID(i) = passid Then
                        selectedid = passid
                        SubPartList(SubpartNr(passid)).Descript = "select"
                        SubPartList(SubpartNr(serialid)).Descript = ""
                        SubPartList(SubpartNr(userid)).Descript = ""
                        SubPartList(SubpartNr(emailid)).Descript = ""
                        SubPartFlag(SubpartNr(userid)) = True
                        SubPartFlag(SubpartNr(serialid)) = True
                        SubPartFlag(SubpartNr(passid)) = True
                        SubPartFlag(SubpartNr(emailid)) = True
                        retval.SetFlag(True)
                        Return retval
                    End If
                End If
            Next i
            retval.SetFlag(False)  'ingen gjorde noget
            Return retval
        End If
        retval.SetFlag(False)  'popup gjorde ikke noget
        Return retval
    End Function

End Class
