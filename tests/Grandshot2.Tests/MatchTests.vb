Imports MathFramework
Imports Grandshot2
Imports Grandshot2.Gaming
Imports Grandshot2.Gaming.Weapons
Imports Grandshot2.Manager
Imports Grandshot2.UI
Imports Grandshot2.UI.Keyboard

' Matches share the game's static counters (ragdoll IDs, collision groups), so no two run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Matches built from the main menu's play items, stepped frame by frame through GameManager.
''' </summary>
Public Class MatchTests
    ''' <summary>
    ''' These are the key codes the tests hold. D walks right, X gets into and out of the car, 1
    ''' selects the weapon later checked as Machingun, and Enter leaves the end screen.
    ''' </summary>
    Const KeyD As Integer = 68, KeyX As Integer = 88, Key1 As Integer = 49, KeyEnter As Integer = 13

    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so keys left in Held or a mouse
    ''' position do not carry over between tests.
    ''' </summary>
    Private Keys As New OnlineTests.TestKeyboard, Mouse As New OnlineTests.TestMouse

    ''' <summary>
    ''' Each row gives the play item, the expected counts of persons on teams 1, 2 and 3, the car
    ''' count and the type name of the sub-game it builds.
    ''' </summary>
    <Theory>
    <InlineData("PlayHill2", 2, 2, 0, 0, "PositionGame")>
    <InlineData("PlayKiller", 3, 4, 0, 0, "KillerGame")>
    <InlineData("PlayTeamKiller", 3, 4, 4, 0, "KillerGame")>
    <InlineData("PlayClasicTeamKiller", 3, 3, 0, 0, "KillerGame")>
    <InlineData("PlaySerialKiller", 5, 8, 0, 0, "KillerGame")>
    <InlineData("PlayLevel", 3, 6, 0, 1, "LevelGame")>
    <InlineData("PlayHorde", 3, 6, 0, 1, "HordeGame")>
    <InlineData("PlayDuel", 1, 1, 0, 0, "LevelGame")>
    <InlineData("PlayPair", 2, 2, 0, 0, "KillerGame")>
    <InlineData("TestLevel", 1, 1, 0, 0, "EmptySubGame")>
    Public Sub PlayItemBuildsItsMatchAndPersonsLand(ByVal Item As String, ByVal Team1 As Integer, ByVal Team2 As Integer, ByVal Team3 As Integer, ByVal CarCount As Integer, ByVal SubGame As String)
        ' The second argument is the seed, as in the horde loop below. Fixing it keeps the match
        ' the same from run to run.
        Dim GM = AITests.StartMatch(Item, 3, Keys, Mouse)
        Try
            Dim Game = GM.Game
            ' Counts for teams 1 to 3 go into one array, so a failure shows all three at once.
            ' Persons on any other team are not counted.
            Assert.Equal({Team1, Team2, Team3}, {1, 2, 3}.Select(Function(T) Game.Persons.Where(Function(P) P.Team = T).Count))
            Assert.Equal(ControlType.Keyboard, Game.MainPerson.ControlType)
            Assert.Equal(1, Game.MainPerson.Team)
            Assert.Equal(CarCount, Game.Cars.Count)
            Assert.Equal(SubGame, Game.SubGame.GetType.Name)

            ' Everyone starts at Y 200; the player falls to the ground.
            AITests.RunUntil(GM, 150, Function() False)
            ' Y grows downward, so a player who started at 200 and fell to the ground has Y above
            ' 600 after 150 frames.
            Assert.True(Game.MainPerson.Pos.Y > 600, $"player at {Game.MainPerson.Pos.Y}")
            For Each P In Game.Persons
                ' The message names the team and index, so a person who fell out of the level can
                ' be found.
                Assert.True(Game.Canvas.Contains(P.Pos), $"{P.Team}/{P.Index} left the canvas at {P.Pos.X}, {P.Pos.Y}")
            Next
            For Each C In Game.Cars
                Assert.True(Game.Canvas.Contains(C.Geom.Position))
            Next
            ' Drawing the settled match once exercises Draw for each sub-game type. Its output is
            ' not checked.
            GM.Draw()
        Finally
            GM.Close()
        End Try
    End Sub

    <Fact>
    Public Sub KeyboardPersonWalksFiresAndHitsWhatItAimsAt()
        Dim GM = AITests.StartMatch("TestLevel", 3, Keys, Mouse)
        Try
            Dim Game = GM.Game, Player = Game.MainPerson, Enem = Game.Persons.First(Function(P) P.Team = 2)
            ' The first 90 frames let the player land before the starting X is taken.
            AITests.RunUntil(GM, 90, Function() False)
            Dim X0 = Player.Pos.X
            ' D is held for 60 frames. A 30-unit margin separates walking from drift.
            Keys.Held.Add(KeyD)
            AITests.RunUntil(GM, 60, Function() False)
            Keys.Held.Clear()
            Assert.True(Player.Pos.X > X0 + 30, $"walked from {X0} to {Player.Pos.X}")

            ' The enemy is brought 250 to 1200 units beside the player, where no block is between.
            Dim Spot = Enumerable.Range(5, 20).SelectMany(Function(I) {I * 50, -I * 50}).Select(Function(X) Player.Pos + New Vector2(X, 0)).
                First(Function(S) Game.Canvas.Contains(S) AndAlso GunManager.GetIntersections(Player.Pos, S, Game.GetStaticGeoms).Count = 0)
            ' Spot tries offsets of 250, -250, 300, -300 and so on up to ±1200, alternating sides,
            ' nearest first. The first offset that lies inside the canvas and has no static geom
            ' on the line from the player is used. First throws if none qualifies.
            Enem.Revive(Spot)
            ' Twenty frames let the revived enemy settle before firing starts.
            AITests.RunUntil(GM, 20, Function() False)

            Keys.Held.Add(Key1)
            AITests.RunUntil(GM, 1, Function() False)
            Keys.Held.Clear()
            ' The bullet total is taken before the trigger, so a rise after the burst shows that
            ' firing happened.
            Dim Fired = Game.Guns.TotalBullets
            Mouse.Left = True
            Dim Hit = AITests.RunUntil(GM, 120, Function()
                                                    ' The aim is recomputed each frame because the enemy
                                                    ' can move. ToViewCoordinates turns its world
                                                    ' position into the screen position the mouse
                                                    ' reports.
                                                    Mouse.Pos = Game.Cam.ToViewCoordinates(Enem.Pos)
                                                    ' A hit counts when a shot carrying the player's
                                                    ' ragdoll ID appears in the enemy AI's ShotQueue.
                                                    ' RunUntil's result is kept as Hit.
                                                    Return Enem.AI.ShotQueue.Any(Function(B) B.RagdollID = Player.Ragdoll.RagdollID)
                                                End Function)
            Mouse.Left = False
            Assert.Equal(Weapon.WeaponID.Machingun, Player.Weapon.ID)
            Assert.True(Game.Guns.TotalBullets > Fired)
            Assert.True(Hit)
        Finally
            GM.Close()
        End Try
    End Sub

    <Fact>
    Public Sub HordeCarStandsOnItsWheelsAndItsDriverTakesItRight()
        ' A car counts as upright when its body rotation is under 0.3 and each wheel is more than
        ' 10 units below the car's centre. Since Y grows downward, that puts the wheels under the
        ' body.
        Dim Upright = Function(C As Physics.Car) System.Math.Abs(C.Geom.Body.Rotation) < 0.3 AndAlso C.Wheels.All(Function(W) W.WheelGeom.Position.Y > C.Geom.Position.Y + 10)
        ' Seeds 6, 38 and 47 once had a block's edge under the car's drop point, which rolled the car onto its roof.
        For Each Seed In {6, 38, 47}
            ' Each seed gets its own match without the test keyboard and mouse. It is closed in
            ' Finally before the next seed starts.
            Dim Other = AITests.StartMatch("PlayHorde", Seed)
            Try
                AITests.RunUntil(Other, 60, Function() False)
                Assert.True(Upright(Other.Game.Cars(0)), $"seed {Seed}: car turned {Other.Game.Cars(0).Geom.Body.Rotation}")
            Finally
                Other.Close()
            End Try
        Next

        ' The driving part runs with seed 3 and the test keyboard and mouse.
        Dim GM = AITests.StartMatch("PlayHorde", 3, Keys, Mouse)
        Try
            Dim Game = GM.Game, Player = Game.MainPerson, Car = Game.Cars(0)
            AITests.RunUntil(GM, 60, Function() False)
            Assert.True(Upright(Car), $"car turned {Car.Geom.Body.Rotation}")

            ' Placed beside the car, the player enters it at once, before anything can push it away.
            Player.Revive(New Vector2(Car.AABB.Min.X - 15, Car.Geom.Position.Y - 30))
            ' The player is revived 15 units left of the car's box and 30 above its centre, then X
            ' is held for one frame. Assert.Same checks that this very person became the driver.
            Keys.Held.Add(KeyX)
            AITests.RunUntil(GM, 1, Function() False)
            Keys.Held.Clear()
            Assert.Same(Player, Car.Driver)
            ' Entering and driving keep the car on the ground.
            Dim X0 = Car.Geom.Position.X, Y0 = Car.Geom.Position.Y, Top = Y0
            Keys.Held.Add(KeyD)
            AITests.RunUntil(GM, 180, Function()
                                          ' Top keeps the smallest Y seen, which is the highest
                                          ' point the car reached, since Y grows downward.
                                          Top = System.Math.Min(Top, Car.Geom.Position.Y)
                                          Return False
                                      End Function)
            Keys.Held.Clear()
            ' 180 frames of D must carry the car more than 150 units to the right.
            Assert.True(Car.Geom.Position.X > X0 + 150, $"drove from {X0} to {Car.Geom.Position.X}")
            Assert.True(Top > Y0 - 20, $"rose from {Y0} to {Top}")
            Assert.True(Upright(Car), $"car turned {Car.Geom.Body.Rotation}")

            ' A second one-frame X press gets out of the car, so Driver must be Nothing
            ' afterwards.
            Keys.Held.Add(KeyX)
            AITests.RunUntil(GM, 1, Function() False)
            Keys.Held.Clear()
            Assert.Null(Car.Driver)
        Finally
            GM.Close()
        End Try
    End Sub

    <Fact>
    Public Sub PairEndsAtFifteenPointsAndReturnsToTheMainMenu()
        Dim GM = AITests.StartMatch("PlayPair", 3, Keys, Mouse)
        Try
            Dim Game = GM.Game, Player = Game.MainPerson, Enem = Game.Persons.First(Function(P) P.Team = 2)
            ' Fourteen kills are credited to the player against the enemy's ragdoll, one short of
            ' the fifteen that end the match.
            For I = 1 To 14
                Game.PlayerKill(Player.Ragdoll.RagdollID, Enem.Ragdoll.RagdollID)
            Next
            ' Two frames let the sub-game take in the score before GameEnded is read.
            AITests.RunUntil(GM, 2, Function() False)
            Assert.False(Game.SubGame.GameEnded)

            Game.PlayerKill(Player.Ragdoll.RagdollID, Enem.Ragdoll.RagdollID)
            Assert.True(AITests.RunUntil(GM, 10, Function() Game.SubGame.GameEnded))
            ' Enter is taken only after a three-second countdown.
            Dim Watch = Stopwatch.StartNew
            ' Enter is held from the moment the match ends. The main menu appearing only after
            ' 2900 ms shows that the countdown, not the key, set the timing.
            Keys.Held.Add(KeyEnter)
            Assert.True(AITests.RunUntil(GM, 600, Function() GM.State = GameState.MainMenu))
            Assert.True(Watch.ElapsedMilliseconds > 2900)
            Keys.Held.Clear()
            Assert.False(Game.SubGame.ExitFlag)
        Finally
            GM.Close()
        End Try
    End Sub

    <Fact>
    Public Sub PairResetAfterItsEndCountsDownAgainAtItsNextEnd()
        Dim GM = AITests.StartMatch("PlayPair", 3, Keys, Mouse)
        Try
            Dim Game = GM.Game, Watch As New Stopwatch
            ' Player and enemy are looked up again in each round, since Reset runs between the two
            ' ends.
            For Round = 1 To 2
                Dim Player = Game.MainPerson, Enem = Game.Persons.First(Function(P) P.Team = 2)
                For I = 1 To 15
                    Game.PlayerKill(Player.Ragdoll.RagdollID, Enem.Ragdoll.RagdollID)
                Next
                Assert.True(AITests.RunUntil(GM, 10, Function() Game.SubGame.GameEnded))
                ' The watch restarts at each end, so the final timing measures from the second end
                ' only.
                Watch.Restart()
                If Round = 1 Then
                    ' The first end is left to count down, then the match is played again for four seconds.
                    AITests.RunUntil(GM, 10000, Function() Watch.ElapsedMilliseconds > 4000)
                    ' Reset comes at 4 s, after the first end's three-second countdown. GameEnded
                    ' being False at 8 s shows the match is running again.
                    Game.Reset()
                    AITests.RunUntil(GM, 10000, Function() Watch.ElapsedMilliseconds > 8000)
                    Assert.False(Game.SubGame.GameEnded)
                End If
            Next
            Keys.Held.Add(KeyEnter)
            Assert.True(AITests.RunUntil(GM, 600, Function() GM.State = GameState.MainMenu))
            ' More than 2900 ms from the second end shows its countdown ran again in full, instead
            ' of being taken as already done from the first end.
            Assert.True(Watch.ElapsedMilliseconds > 2900, $"left after {Watch.ElapsedMilliseconds} ms")
        Finally
            GM.Close()
        End Try
    End Sub

    <Fact>
    Public Sub DuelLostAfterAWinStartsAgainAtLevelOne()
        Dim GM = AITests.StartMatch("PlayDuel", 8, Keys, Mouse)
        Try
            Dim Game = GM.Game, First = Game.Persons.First(Function(P) P.Team = 2), Player = Game.MainPerson
            ' Difficulty and AISpeed are taken before the first win. After the loss they must be
            ' back to these values.
            Dim Start = {Game.Difficulty, Game.AISpeed}
            AITests.RunUntil(GM, 20, Function() False)
            ' The first enemy is killed directly. Leaving Persons within 400 frames marks the
            ' level as won.
            First.IsLive = False
            Assert.True(AITests.RunUntil(GM, 400, Function() Not Game.Persons.Contains(First)))
            ' A new enemy that lands dead (it spawns anywhere) wins one more level before the loss.
            Player.IsLive = False
            ' The loss is detected when MainPerson becomes a new object.
            Assert.True(AITests.RunUntil(GM, 700, Function() Game.MainPerson IsNot Player))
            Assert.Equal(Start, {Game.Difficulty, Game.AISpeed})
            GM.Draw()
            ' Of the texts the NullDrawer kept, the only all-digit one must be "1", so the level
            ' shown is back to one.
            Assert.Equal({"1"}, CType(GM.Drawer, AITests.NullDrawer).Texts.Where(Function(T) T.All(AddressOf Char.IsDigit)))
        Finally
            GM.Close()
        End Try
    End Sub

End Class
