Imports MathFramework
Imports Grandshot2.Gaming.Weapons
Imports Grandshot2.Manager
Imports Grandshot2.UI

''' <summary>
''' The mouse and keyboard front end: mouse events, the online menu's text box, the Action key.
''' </summary>
Public Class UITests

    <Fact>
    Public Sub MouseMoveGivesTheMovementSinceTheLastUpdate()
        Dim Mouse As New OnlineTests.TestMouse, Moves As New List(Of Vector2)
        AddHandler Mouse.MouseMove, Sub(Delta) Moves.Add(Delta)
        Mouse.Pos = New Vector2(100, 50)
        ' Moves(0) comes from this first update, so the assertion below reads the second event:
        ' 130 - 100 = 30 and 40 - 50 = -10.
        Mouse.Update()
        Mouse.Pos = New Vector2(130, 40)
        Mouse.Update()
        Assert.Equal(New Vector2(30, -10), Moves(1))
    End Sub

    <Fact>
    Public Sub OnlineTextBoxTypesAtTheCursorAndNotTheArrowOrDeleteKeys()
        Dim Keys As New OnlineTests.TestKeyboard, Screen As New AITests.NullDrawer
        Dim GM As New GameManager(New UIConnection(Keys, New OnlineTests.TestMouse), Screen, Nothing)
        Try
            GM.State = GameState.OnlineMenu
            ' Down and Enter choose Join; then 1, 2, Left, 3, Up and Delete go to the IP box.
            For Each Key In {40, 13, 49, 50, 37, 51, 38, 46}
                ' Each key is held for one update and released for the next, so each one counts as
                ' a single stroke.
                Keys.Held.Add(Key)
                GM.Update()
                Keys.Held.Clear()
                GM.Update()
            Next
            ' The null drawer only records text during Draw, so Draw must run before the texts are
            ' checked.
            GM.Draw()
            ' Typing 1 and 2, then Left, puts 3 between them; Up and Delete leave the text as it
            ' is.
            Assert.Contains("132", Screen.Texts)
        Finally
            GM.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ActionOnAWeaponPickupBesideATeammateTakesThePickupAlone()
        Dim Keys As New OnlineTests.TestKeyboard
        Dim GM = AITests.StartMatch("PlayPair", 3, Keys)
        Try
            Dim Game = GM.Game, Player = Game.MainPerson
            Dim Mate = Game.Persons.First(Function(P) P.Team = 1 AndAlso P IsNot Player)
            ' The condition is always False, so this simply runs the full 60 updates.
            AITests.RunUntil(GM, 60, Function() False)
            ' The teammate is revived 20 to the player's right, near the pickup that is dropped on
            ' the player next.
            Mate.Revive(Player.Pos + New Vector2(20, 0))
            AITests.RunUntil(GM, 1, Function() False)
            Game.Ammo.Ammo.Add(New Ammo(Game.Simulator, Player.Pos, Weapon.WeaponID.Freezer))
            ' Key 88 is X, used here as the Action key.
            Keys.Held.Add(88)
            AITests.RunUntil(GM, 1, Function() False)
            ' Without a swap, the teammate keeps its own gun.
            Assert.Equal(Weapon.WeaponID.Freezer, Player.Weapon.ID)
            Assert.NotEqual(Weapon.WeaponID.Freezer, Mate.Weapon.ID)
        Finally
            GM.Close()
        End Try
    End Sub
End Class
