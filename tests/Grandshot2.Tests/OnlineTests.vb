Imports Grandshot2
Imports Grandshot2.Manager
Imports Grandshot2.UI
Imports Grandshot2.UI.Controls
Imports Grandshot2.UI.Keyboard
Imports MathFramework

' Two games on this machine, each with its own NetManager, driven through their own keys. UDP
' port 1000 is fixed, so these tests don't run beside other tests here that use it.
<Collection("UDP port 1000")>
Public Class OnlineTests
    ''' <summary>
    ''' These are the key codes the online menu reads. NumDecimal is what Type sends for a dot.
    ''' </summary>
    Const Enter = 13, Escape = 27, Up = 38, Down = 40, NumDecimal = 110

    ''' <summary>
    ''' IsKeyDown and IsKeyUp read Held directly. Presses come from UIKeyPressController, which sees
    ''' only the keys Update hands it.
    ''' </summary>
    Friend Class TestKeyboard
        Implements IKeyboardConnection
        Public Held As New List(Of Integer)
        Private Press As New UIKeyPressController(16)
        Public Function IsKeyDown(ByVal Key As Integer) As Boolean Implements IKeyboardConnection.IsKeyDown
            Return Held.Contains(Key)
        End Function
        Public Function IsKeyUp(ByVal Key As Integer) As Boolean Implements IKeyboardConnection.IsKeyUp
            Return Not Held.Contains(Key)
        End Function
        Public Function IsKeyPress(ByVal Key As Integer) As Boolean Implements IKeyboardConnection.IsKeyPress
            ' Presses are whatever the controller derived at its last Update, not Held itself.
            Return Press.IsPressed(Key)
        End Function
        Public Function GetPressedKeys() As Integer() Implements IKeyboardConnection.GetPressedKeys
            Return Held.ToArray()
        End Function
        Public Function GetControlsCombinations() As KeyboardControls() Implements IKeyboardConnection.GetControlsCombinations
            Return {New KeyboardControls("WASD", 87, 83, 65, 68, 32, 88, 16, 13, 13, 49, 50, 51, 82),
                    New KeyboardControls("Arrows", Up, Down, 37, 39, 32, Enter, Escape, 35, Enter, 49, 50, 51, 82)}
        End Function
        Public Sub Update() Implements IKeyboardConnection.Update
            ' The controller's only input is the held keys passed here.
            Press.Update(GetPressedKeys())
        End Sub
    End Class

    Friend Class TestMouse
        Inherits Mouse.MouseConnection
        ''' <summary>
        ''' Pos starts off screen at (-1, -1) until a test moves it.
        ''' </summary>
        Public Pos As New Vector2(-1, -1), Left As Boolean
        Public Overrides Function Position() As Vector2
            Return Pos
        End Function
        Public Overrides Function LeftButton() As Boolean
            Return Left
        End Function
        ''' <summary>
        ''' The middle button, right button and wheel are fixed off, so only the position and the
        ''' left button can reach the UI.
        ''' </summary>
        Public Overrides Function MiddleButton() As Boolean
            Return False
        End Function
        Public Overrides Function RightButton() As Boolean
            Return False
        End Function
        Public Overrides Function ScrollWheel() As Integer
            Return 0
        End Function
    End Class

    ''' <summary>One game in its online menu.</summary>
    Private Class Side
        ''' <summary>
        ''' Each side has its own input and its own NullDrawer, so Shows reads only the texts of its
        ''' own game.
        ''' </summary>
        Public Keyboard As New TestKeyboard, Mouse As New TestMouse, Screen As New AITests.NullDrawer
        Public Game As GameManager

        Sub New()
            ' The state is set straight to OnlineMenu, so the tests start there instead of at the
            ' main menu.
            Game = New GameManager(New UIConnection(Keyboard, Mouse), Screen, Nothing)
            Game.State = GameState.OnlineMenu
        End Sub

        ''' <summary>
        ''' Draw runs after Update because Shows and WaitFor read the texts the drawer received.
        ''' </summary>
        Sub Frame()
            Game.Update()
            Game.Draw()
        End Sub

        ''' <summary>
        ''' Each key is held for one frame and released for the next, so a repeated code registers
        ''' as separate presses.
        ''' </summary>
        Sub Keys(ByVal ParamArray Codes() As Integer)
            For Each Code In Codes
                Keyboard.Held.Add(Code)
                Frame()
                Keyboard.Held.Remove(Code)
                Frame()
            Next
        End Sub

        ''' <summary>Types upper-case letters, digits and dots (numpad Decimal), then Enter.</summary>
        Sub Type(ByVal Text As String)
            For Each C In Text
                ' A character's code is sent as its key code. A dot goes as NumDecimal.
                Keys(If(C = "."c, NumDecimal, AscW(C)))
            Next
            Keys(Enter)
        End Sub

        Sub Click(ByVal X As Single, ByVal Y As Single)
            ' The mouse moves first, then presses and releases in later frames, so the click lands
            ' on whatever is under the new position.
            Mouse.Pos = New Vector2(X, Y)
            Frame()
            Mouse.Left = True
            Frame()
            Mouse.Left = False
            Frame()
        End Sub

        ReadOnly Property Stage As OnlineStage
            Get
                Return Game.OnlineMenu.Stage
            End Get
        End Property

        ''' <summary>Runs frames for up to three seconds until the condition holds.</summary>
        Sub WaitFor(ByVal Condition As Func(Of Side, Boolean))
            ' Up to 100 frames with 30 ms sleeps give the UDP exchange real time. On timeout, the
            ' message lists every text on screen.
            For I = 1 To 100
                Frame()
                If Condition(Me) Then Return
                Threading.Thread.Sleep(30)
            Next
            Assert.True(Condition(Me), String.Join("|", Screen.Texts))
        End Sub

        Function Shows(ByVal Text As String) As Boolean
            ' Contains on a list needs an exact match with one drawn text, so parts like "ANN" and
            ' " is connected" are checked separately.
            Return Screen.Texts.Contains(Text)
        End Function
    End Class

    <Fact>
    Public Sub HostAndGuestTakeNamesChatAndLeave()
        Dim Host As New Side, Guest As New Side
        Try
            ' Enter on the first item leads to naming the server.
            Host.Keys(Enter)
            Assert.Equal(OnlineStage.ServerName, Host.Stage)
            Host.Type("HOST")
            Assert.Equal(OnlineStage.Main, Host.Stage)

            ' Down then Enter picks the second item, which asks for an IP.
            Guest.Keys(Down, Enter)
            Assert.Equal(OnlineStage.IP, Guest.Stage)
            ' The stage moves to ClientName at once, but the connection message arrives over UDP
            ' and has to be waited for.
            Guest.Type("127.0.0.1")
            Assert.Equal(OnlineStage.ClientName, Guest.Stage)
            Guest.WaitFor(Function(S) S.Shows("Connected to 127.0.0.1:1000"))

            ' The host already uses HOST, so the guest is refused and stays at ClientName.
            Guest.Type("HOST")
            Guest.WaitFor(Function(S) S.Shows("HOST is taken, choose another name"))
            Assert.Equal(OnlineStage.ClientName, Guest.Stage)
            Guest.Type("ANN")
            Guest.WaitFor(Function(S) S.Stage = OnlineStage.Main)
            Host.WaitFor(Function(S) S.Shows("ANN") And S.Shows(" is connected"))

            ' In the Main stage, typed text followed by Enter is sent as chat to the other side.
            Guest.Type("HI THERE")
            Host.WaitFor(Function(S) S.Shows("ANN: ") And S.Shows("HI THERE"))
            Host.Type("WELCOME")
            Guest.WaitFor(Function(S) S.Shows("HOST: ") And S.Shows("WELCOME"))
            Assert.True(Host.Shows("WELCOME"))

            ' Escape opens the menu; Up from its first item reaches the last, Exit.
            Guest.Keys(Escape)
            Assert.Equal(OnlineStage.Menu, Guest.Stage)
            ' Up from the first item wraps round to the last.
            Guest.Keys(Up, Enter)
            Assert.Equal(GameState.MainMenu, Guest.Game.State)
            Assert.Equal(OnlineStage.CreateJoin, Guest.Stage)
            ' LastState shows that the guest's connection ended, not just that the menu changed.
            Assert.Equal(UDP.Networking.HLState.Disconnected, Guest.Game.Net.Net.EventDriver.LastState)

            ' The host leaves by Escape, Down, Enter, then one more Escape takes it from
            ' CreateJoin back to the main menu.
            Host.Keys(Escape, Down, Enter)
            Assert.Equal(OnlineStage.CreateJoin, Host.Stage)
            Assert.Equal(UDP.Networking.HLState.Disconnected, Host.Game.Net.Net.EventDriver.LastState)
            Host.Keys(Escape)
            Assert.Equal(GameState.MainMenu, Host.Game.State)
        Finally
            ' Disconect is called on both sides in Finally, so it runs whether or not an assertion
            ' failed.
            Guest.Game.Net.Net.Disconect()
            Host.Game.Net.Net.Disconect()
        End Try
    End Sub

    <Fact>
    Public Sub ABadAddressIsToldAndEscapeGoesBack()
        ' There is no Try here because the guest never gets as far as connecting.
        Dim Guest As New Side
        ' The Join button, clicked with the mouse in the middle of the screen.
        Guest.Click(512, 384)
        Assert.Equal(OnlineStage.IP, Guest.Stage)
        ' The stage stays at IP, and the message quotes the rejected text.
        Guest.Type("NOWHERE")
        Assert.Equal(OnlineStage.IP, Guest.Stage)
        Assert.True(Guest.Shows("NOWHERE is not a valid IP address"))

        ' Escape goes back one stage at a time: from IP to CreateJoin, then to the main menu.
        Guest.Keys(Escape)
        Assert.Equal(OnlineStage.CreateJoin, Guest.Stage)
        Guest.Keys(Escape)
        Assert.Equal(GameState.MainMenu, Guest.Game.State)
    End Sub
End Class
