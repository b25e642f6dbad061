Imports System.IO

''' <summary>
''' Drives MainForm and RegisterPopup with simulated clicks, typed characters, keys and ticks, then
''' checks the returned command pairs, the saved editobj.txt, the accounts file, the messages, and
''' the colours and tip flag of the round buttons. MainForm takes screen coordinates, so clicks into
''' its popup add PopupX and PopupY. A RegisterPopup called directly takes coordinates relative to
''' itself. The slot constants index the popup's SubPartList. NewGame deletes the saved editobj.txt
''' first, so entries saved by an earlier test cannot show up in a new popup.
''' </summary>
Public Class UITests
    ' Slots of RegisterPopup's parts, in the order View adds them.
    Const UserSlot = 0, PassSlot = 1, SerialSlot = 2, EmailSlot = 3

    Private Function NewGame() As GameClass
        File.Delete(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "editobj.txt"))
        Return TestGame.NewGame()
    End Function

    ''' <summary>
    ''' Puts the text in the pending input buffer and runs one timer step, so the window takes in
    ''' the text as its timer would.
    ''' </summary>
    Private Sub TypeInto(ByVal window As WindowClass, ByVal text As String)
        window.game.EditObj.TextInputString = text
        window.HandleTimer()
    End Sub

    <Fact>
    Public Sub Register_SavesFieldsSendsOnceAndServerRefusesTakenName()
        Dim game = NewGame()
        ' Starts from an empty account store, so the name "bob" is free at first.
        File.Delete(game.AppPath & PbemServer.AccountsFile)
        game.EditObj.PbemSerial = "SER-1"
        Dim form As New MainForm(game)
        form.MouseClickAt(692, 92, 1) ' the round Register button
        Dim popup = Assert.IsType(Of RegisterPopup)(form.Popup)
        form.MouseClickAt(form.PopupX + 100, form.PopupY + 110, 1) ' username field
        For Each c In "bob" : form.TypeChar(c) : Next
        form.Tick()
        form.MouseClickAt(form.PopupX + 100, form.PopupY + 350, 1) ' email field
        TypeInto(popup, "b@x")
        ' Clicks Register User in popup coordinates; the returned command pair is checked before
        ' the form processes it.
        Dim r = popup.HandleMouseClick(330, 420, 1) ' Register User
        Assert.Equal({5, 14}, {r.CommandType(0), r.CommandData(0)})
        ' The fields are saved when Register is clicked, before processing; the password is empty
        ' because nothing was typed into it.
        Assert.Equal({"PbemUserName=bob", "PbemPassword=", "PbemSerial=SER-1", "PbemEmail=b@x"}, File.ReadAllLines(game.AppPath & "editobj.txt"))
        form.Process(r)
        ' Processing the same result a second time must neither send again nor add a second
        ' account line.
        form.Process(r) ' the request was already carried out: nothing is sent again
        Assert.Null(form.Popup)
        Assert.Equal(ServerCommandType.None, game.EditObj.ServerCommand)
        ' One account line holds user, password, serial and email, separated by tabs.
        Assert.Equal({"bob" & vbTab & vbTab & "SER-1" & vbTab & "b@x"}, File.ReadAllLines(game.AppPath & PbemServer.AccountsFile))
        Assert.Contains("registered", form.BaseWindow.Messages.Last)
        ' Reopened (also after a restart) the popup shows the last entries; the same name is refused.
        Assert.Equal("bob", New GameClass().EditObj.PbemUserName)
        form.MouseClickAt(692, 92, 1)
        Assert.Equal("bob", form.Popup.SubPartList(UserSlot).GetText)
        ' Same Register button as above, now given in screen coordinates.
        form.MouseClickAt(form.PopupX + 330, form.PopupY + 420, 1)
        Assert.Contains("already taken", form.BaseWindow.Messages.Last)
        ' The refused name leaves exactly the one account line written earlier.
        Assert.Single(File.ReadAllLines(game.AppPath & PbemServer.AccountsFile))
    End Sub

    <Fact>
    Public Sub CancelAndEsc_ClosePopupAndSave()
        Dim game = NewGame()
        Dim form As New MainForm(game)
        form.MouseClickAt(692, 92, 1)
        ' Key 27 is Escape; closing the popup this way still writes editobj.txt.
        form.KeyDownNr(27)
        Assert.Null(form.Popup)
        Assert.True(File.Exists(game.AppPath & "editobj.txt"))
        ' Removed so the next check shows that the Already Registered click saves the file again.
        File.Delete(game.AppPath & "editobj.txt")
        Dim popup As New RegisterPopup(game)
        Dim r = popup.HandleMouseClick(100, 420, 1) ' Already Registered user
        Assert.Equal({6, 0}, {r.CommandType(0), r.CommandData(0)})
        Assert.True(File.Exists(game.AppPath & "editobj.txt"))
        r = popup.HandleKeyPress(27)
        Assert.Equal({6, 0}, {r.CommandType(0), r.CommandData(0)})
    End Sub

    <Fact>
    Public Sub RoundButton_PaintsCircleColourAndHighlightOnHover()
        Dim game = NewGame()
        Dim form As New MainForm(game)
        ' Samples a point 26 pixels left of the button's click point, inside the painted circle.
        Dim pixel = Function() form.BaseWindow.OwnBitmap.GetPixel(666, 92).ToArgb
        Assert.Equal(Color.FromArgb(50, 110, 190).ToArgb, pixel())
        form.MouseMoveTo(692, 92)
        Assert.Equal(Color.FromArgb(120, 180, 255).ToArgb, pixel())
        Assert.True(game.EditObj.TipButton)
        ' Moving the pointer away from the button restores the base colour and clears the tip
        ' flag.
        form.MouseMoveTo(790, 5)
        Assert.Equal(Color.FromArgb(50, 110, 190).ToArgb, pixel())
        Assert.False(game.EditObj.TipButton)
    End Sub

    <Fact>
    Public Sub TypedText_OnlySelectedField_SerialNeverTyped_EdgeClickOutside()
        Dim game = NewGame()
        game.EditObj.PbemSerial = "SER-1"
        Dim popup As New RegisterPopup(game)
        Dim texts = Function() {UserSlot, PassSlot, SerialSlot, EmailSlot}.Select(Function(s) popup.SubPartList(s).GetText).ToArray
        TypeInto(popup, "x") ' nothing selected yet
        ' A click at x=80 falls on the edge and counts as outside, so the field is not selected;
        ' x=81 is inside.
        Assert.False(popup.HandleMouseClick(80, 101, 1).Flag) ' on the username field's left edge
        TypeInto(popup, "x")
        ' The serial field accepts the click, but typed text never reaches it, so "SER-1" stays.
        Assert.True(popup.HandleMouseClick(81, 261, 1).Flag) ' serial field
        TypeInto(popup, "x")
        popup.HandleMouseClick(81, 181, 1) ' password field
        ' ChrW(8) is a backspace: "pw" minus "w" plus "w" leaves "pw".
        TypeInto(popup, "pw" & ChrW(8) & "w")
        Assert.Equal({"", "pw", "SER-1", ""}, texts())
    End Sub

    <Fact>
    Public Sub BaseScreen_ClickSelectsHex_AttackTextShown()
        Dim game = NewGame()
        Dim form As New MainForm(game)
        ' A click 2 pixels inside the map origin selects hex (0, 0).
        form.MouseClickAt(BaseWindowClass.MapX + 2, BaseWindowClass.MapY + 2, 1)
        Assert.Equal({0, 0}, {game.SelectX, game.SelectY})
        form.MouseClickAt(692, 192, 1) ' the round Attack button
        Assert.NotEmpty(form.BaseWindow.Messages)
    End Sub
End Class
