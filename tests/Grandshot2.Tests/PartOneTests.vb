Imports MathFramework
Imports Grandshot2
Imports Grandshot2.Gaming.Effects
Imports Grandshot2.Manager
Imports Grandshot2.NewMainMenu
Imports Grandshot2.UI
Imports FarseerGames.FarseerPhysics

''' <summary>
''' The menus read from the resources, and the particle system.
''' </summary>
Public Class PartOneTests

#Region "Menus"
    Const KeyUp = 38, KeyDown = 40, KeyLeft = 37, KeyEnter = 13, KeyEscape = 27

    ''' <summary>
    ''' The key is held for exactly one GM.Update, then the held list is cleared.
    ''' </summary>
    Private Shared Sub Press(ByVal GM As GameManager, ByVal Keys As OnlineTests.TestKeyboard, ByVal Key As Integer)
        Keys.Held.Add(Key)
        GM.Update()
        ' Released before the next frame, so that the same key counts as pressed again.
        Keys.Held.Clear()
        Keys.Update()
    End Sub

    ''' <summary>
    ''' Goes back to the top of Menu with Left, then walks Path down with Down and Enter.
    ''' </summary>
    Private Shared Sub Choose(ByVal GM As GameManager, ByVal Keys As OnlineTests.TestKeyboard, ByVal Menu As Menu, ByVal ParamArray Path() As String)
        ' Left goes up one level. ActualMenu is read again after each press, so the loop ends at
        ' the root, whose Parent is Nothing.
        While Menu.ActualMenu.Parent IsNot Nothing
            Press(GM, Keys, KeyLeft)
        End While
        For Each Name In Path
            ' Each name is looked up in the current submenu. A missing one fails with its name
            ' before the loop below could chase an index of -1.
            Dim Index = Menu.ActualMenu.Items.FindIndex(Function(I) I.Name = Name)
            Assert.True(Index >= 0, Name)
            While Menu.ActualMenu.Selected <> Index
                ' Down is pressed while the selection is above the target and Up while it is
                ' below, one step per press, so no wrap-around is needed.
                Press(GM, Keys, If(Menu.ActualMenu.Selected < Index, KeyDown, KeyUp))
            End While
            ' Enter either opens the item's submenu for the next name or runs its handler.
            Press(GM, Keys, KeyEnter)
        Next
    End Sub

    ''' <summary>
    ''' Leaf names are collected depth first. Items with SubItems are branches and "_BACK_" entries
    ''' only navigate, so neither kind is counted.
    ''' </summary>
    Private Shared Function Leaves(ByVal Menu As SubMenu) As List(Of String)
        Dim L As New List(Of String)
        For Each It In Menu.Items
            If It.SubItems IsNot Nothing Then
                L.AddRange(Leaves(It.SubItems))
            ElseIf It.Name <> "_BACK_" Then
                L.Add(It.Name)
            End If
        Next
        Return L
    End Function

    <Fact>
    Public Sub MenuResourcesHoldEveryHandledItemAndReachTheHandlers()
        Dim Keys As New OnlineTests.TestKeyboard
        Dim GM As New GameManager(New UIConnection(Keys, New OnlineTests.TestMouse), New AITests.NullDrawer, Nothing)
        Try
            ' Comparing sorted lists catches items missing from the resources, extra items and
            ' duplicates.
            Dim Handled = {"PlayHill2", "PlayHill3", "PlayHill4", "PlayKiller", "PlayTeamKiller", "PlayClasicTeamKiller",
                           "PlaySerialKiller", "PlayLevel", "PlayHorde", "PlayDuel", "PlayPair", "TestLevel", "Online",
                           "Continue", "DeepShitYes", "DeepShitNo", "ShowInfo", "DrawDebug", "VolNone", "VolLow", "VolMed",
                           "VolHi", "VolVeryHi", "DifEasy", "DifNormal", "DifHard", "DifExpert", "DifSuicide",
                           "DifImposible", "VelvoLin", "USFSYes", "USFSNo", "ViewControls", "Exit"}
            Assert.Equal(Handled.OrderBy(Function(N) N), Leaves(GM.MainMenu.Menu.ActualMenu).OrderBy(Function(N) N))
            ' The pause menu's leaves are compared in their menu order.
            Assert.Equal({"Resume", "Exit"}, Leaves(GM.PauseMenu.ActualMenu))

            ' Choosing DifImposible must select the difficulty whose Name is "Hell".
            Choose(GM, Keys, GM.MainMenu.Menu, "Options", "Difficulty", "DifImposible")
            Assert.Equal("Hell", GM.ActualGameDif.Name)
            ' Exit only sets ExitGameFlag. The manager keeps updating, so Online can still be
            ' chosen right after.
            Choose(GM, Keys, GM.MainMenu.Menu, "Exit")
            Assert.True(GM.ExitGameFlag)
            Choose(GM, Keys, GM.MainMenu.Menu, "Online")
            Assert.Equal(GameState.OnlineMenu, GM.State)

            ' The state is set by hand, so the pause menu is used without a running match.
            GM.State = GameState.Paused
            Choose(GM, Keys, GM.PauseMenu, "Exit")
            Assert.Equal(GameState.MainMenu, GM.State)
            GM.State = GameState.Paused
            Choose(GM, Keys, GM.PauseMenu, "Resume")
            Assert.Equal(GameState.Playing, GM.State)
        Finally
            GM.Close()
        End Try
    End Sub
    <Fact>
    Public Sub AClickOnThePauseMenusExitShowsTheMainMenuWhichWaitsForANewClick()
        Dim Keys As New OnlineTests.TestKeyboard, Mouse As New OnlineTests.TestMouse
        Dim GM = AITests.StartMatch("PlayDuel", 8, Keys, Mouse)
        Try
            ' Escape during the match pauses it.
            Press(GM, Keys, KeyEscape)
            Assert.Equal(GameState.Paused, GM.State)
            Dim ExitIndex = GM.PauseMenu.ActualMenu.Items.FindIndex(Function(I) I.Name = "Exit")
            ' Y is scanned from 0 to 767 at X 512 for the first row that GetIndexAtMouse maps to
            ' Exit, so the click does not depend on layout numbers. First throws if no row maps
            ' there.
            Mouse.Pos = New Vector2(512, Enumerable.Range(0, 768).First(Function(Y) GM.PauseMenu.GetIndexAtMouse(New Vector2(512, Y)) = ExitIndex))
            ' The button stays down for all six updates. From the second update on, the state must
            ' remain MainMenu, so the held button must not also choose a main menu item.
            Mouse.Left = True
            For I = 1 To 6
                GM.Update()
                If I >= 2 Then Assert.Equal(GameState.MainMenu, GM.State)
            Next
        Finally
            GM.Close()
        End Try
    End Sub
#End Region

#Region "Particles"
    ''' <summary>
    ''' This one sound manager, built on EmptySoundCreator, is shared by every Run call.
    ''' </summary>
    Private Shared ReadOnly Silent As New Sound.SoundManager(New Sound.EmptySoundCreator)
    ''' <summary>
    ''' The box serves both as the particle system's bounds and as the area passed to Draw.
    ''' </summary>
    Private Shared ReadOnly Bounds As New Math.Box(0, 0, 1000, 1000)
    ''' <summary>
    ''' Positive Y, so particles fall toward larger Y.
    ''' </summary>
    Private Shared ReadOnly Gravity As New Vector2(0, 0.35F)

    ''' <summary>
    ''' Counts the lines drawn, as the blood streaks are.
    ''' </summary>
    Private Class LineCounter
        Inherits AITests.NullDrawer
        Public Lines As Integer
        Public Overrides Sub DrawLine(ByVal P1 As Vector2, ByVal P2 As Vector2, ByVal Color As Vector4, ByVal Width As Single)
            Lines += 1
        End Sub
    End Class

    ''' <summary>
    ''' Each call to Update is one time unit, using the shared gravity, sound and bounds and the
    ''' given geoms.
    ''' </summary>
    Private Shared Sub Run(ByVal Parts As ParticleSystem, ByVal Time As Integer, ByVal Geoms As IEnumerable(Of Collisions.Geom))
        For I = 1 To Time
            Parts.Update(1, Gravity, Silent, Geoms, Bounds)
        Next
    End Sub

    <Fact>
    Public Sub SpawnedParticlesMoveAndExpire()
        Dim Parts As New ParticleSystem(Bounds, New Parallel.EmptyTaskManager)
        Dim NoGeoms As New List(Of Collisions.Geom)
        Parts.AddSparks(New Vector2(500, 500), New Vector2(0, -150))
        Parts.AddFire(New Vector2(500, 500), New Vector2(0, -2))
        Parts.AddSmallSmoke(New Vector2(500, 500), New Vector2(0, -1))
        ' Together the three calls add 8 particles.
        Assert.Equal(8, Parts.Particles.Count)

        Run(Parts, 1, NoGeoms)
        Dim Fire = Parts.Particles.Single(Function(P) P.Type = ParticleType.Fire)
        ' After one step, the fire has moved up, since its Y velocity is -2, and its Life is 1.
        Assert.True(Fire.Pos.Y < 500 AndAlso Fire.Life = 1)
        ' Sparks live 10 to 20, fire 20 to 30 and small smoke 60 to 100.
        Run(Parts, 20, NoGeoms)
        ' 21 steps outlast the longest spark life.
        Assert.DoesNotContain(Parts.Particles, Function(P) P.Type = ParticleType.BulletSpark)
        Run(Parts, 10, NoGeoms)
        ' At 31 steps, the fire is gone too, which leaves one small smoke.
        Assert.Equal(ParticleType.SmallSmoke, Parts.Particles.Single.Type)
        Run(Parts, 70, NoGeoms)
        ' At 101 steps, the smoke's longest life has passed.
        Assert.Empty(Parts.Particles)

        ' Leaving the bounds by half their size ends a particle at once.
        Parts.AddBulletRem(New Vector2(-600, 500), New Vector2(1, 0))
        ' X = -600 lies 600 left of the bounds, more than half of their 1000 width, so one step
        ' removes the particle.
        Run(Parts, 1, NoGeoms)
        Assert.Empty(Parts.Particles)
    End Sub

    <Fact>
    Public Sub ExplosionLeavesAFireThatBurnsOut()
        Dim Parts As New ParticleSystem(Bounds, New Parallel.EmptyTaskManager)
        Dim NoGeoms As New List(Of Collisions.Geom)
        Parts.AddExplosion(New Vector2(500, 500))
        ' The blast's own big fire is gone by 60; the emitter it left keeps adding more until 100.
        Run(Parts, 70, NoGeoms)
        ' At 70 steps, a BigFire can only come from the emitter.
        Assert.Contains(Parts.Particles, Function(P) P.Type = ParticleType.BigFire)
        Run(Parts, 131, NoGeoms)
        ' 201 steps in all, well past the emitter's 100.
        Assert.Empty(Parts.Particles)
    End Sub

    <Fact>
    Public Sub BloodSplatsOnTheStaticWorldAndRidesOnMovingBodies()
        Dim Sim As New PhysicsSimulator(Gravity)
        Dim Floor = Physics.Factory.AddStaticRectangle(Sim, New Math.Box(0, 600, 1000, 100))
        ' The simulator is never stepped, so the crate stays at X 700 to 800, Y 300 to 400 until
        ' it is moved by hand below.
        Dim Crate = Physics.Factory.CreateRectangle(Sim, New Math.Box(700, 300, 100, 100), Vector2.Zero, 1)
        ' A fixed seed gives the same drops and splat outline on every run.
        Rnd(-1)
        ' In Visual Basic, Rnd(-1) must run before Randomize for the same seed to repeat the
        ' sequence.
        Randomize(5)
        Dim Parts As New ParticleSystem(Bounds, New Parallel.EmptyTaskManager)

        ' Ten drops on one spot make one splat of radius 5 + 3 * Sqrt(10), about 14.
        For I = 1 To 10
            ' The drops start 10 units above the floor's top at 600, falling.
            Parts.AddBloodDrops(New Vector2(300, 590), New Vector2(0, 1))
        Next
        ' After one step, all ten drops are still in flight for the draw.
        Run(Parts, 1, {Floor, Crate})
        ' Each drop in flight is drawn as a streak.
        Dim Counter As New LineCounter
        Parts.Draw(Counter, Bounds)
        Assert.Equal(10, Counter.Lines)
        ' By 30 steps in all, every drop has landed and no particle is left.
        Run(Parts, 29, {Floor, Crate})
        Assert.Empty(Parts.Particles)
        Dim Splat = Parts.StaticBlood.Splats.Single
        Assert.Equal(10, Splat.BloodCount)
        Assert.True(Splat.ArrayPoly.Length >= 3)
        ' The outline lies at Y 599 or more, on the floor's top within one unit.
        Assert.All(Splat.ArrayPoly, Sub(V) Assert.True(V.Y >= 599))

        ' This drop falls onto the crate's top at 300, not onto the floor.
        Parts.AddBloodDrops(New Vector2(750, 280), New Vector2(0, 1))
        Run(Parts, 30, {Floor, Crate})
        Dim Mark = Parts.Particles.Single
        Assert.Equal(ParticleType.Blood, Mark.Type)
        ' Relative is the geom the mark is stuck to.
        Assert.Same(Crate, Mark.Relative)
        Dim Before = Mark.OriginP
        Crate.Body.Position += New Vector2(50, 0)
        Run(Parts, 1, {Floor, Crate})
        ' OriginP must follow the crate's 50-unit shift, to two decimal places.
        Assert.Equal(Before.X + 50, Mark.OriginP.X, 2)
    End Sub

    <Fact>
    Public Sub AKillingHitStartsTheKillWaves()
        Dim Live As New Gaming.LiveManager(1, 1)
        ' True from Dammage marks the hit as killing.
        Assert.True(Live.Dammage(100))
        Assert.NotEmpty(Live.KillWaves.Waves)
    End Sub

    ''' <summary>
    ''' A big fire on camera adds one line to a frame, and every edge of every wall casts a shadow.
    ''' </summary>
    <Fact>
    Public Sub AMatchDrawsABigFireOnceAndShadowsEveryWallEdge()
        Dim GM = AITests.StartMatch("PlayDuel", 8)
        Try
            Dim Game = GM.Game, Counter As New LineCounter
            AITests.RunUntil(GM, 5, Function() False)
            ' The drawer is swapped in after the first frames, so only the draws below are
            ' counted.
            Game.Drawer = Counter
            ' Particles are cleared, so Plain counts only lines that do not come from particles.
            Game.Parts.Particles.Clear()
            Game.Draw()
            Dim Plain = Counter.Lines
            Counter.Lines = 0
            ' The fire is placed at the camera's centre so that it is on screen.
            Game.Parts.Particles.Add(New Particle(ParticleType.BigFire, Game.Cam.CameraRectangle.Center, New Vector2(0, -1), 40))
            Game.Draw()
            Assert.Equal(Plain + 1, Counter.Lines)

            Dim Walls = Game.World.Where(Function(G) G.Body.IsStatic)
            ' A closed polygon has as many edges as vertices. The count of occlusion polygons seen
            ' from the player must therefore equal the total vertex count of the static geoms.
            Assert.Equal(Walls.Sum(Function(G) G.WorldVertices.Count), Game.GetOclussionVisionPolygons(Game.MainPerson.Pos).Count)
        Finally
            GM.Close()
        End Try
    End Sub

    <Fact>
    Public Sub GroundFireSetsAlightWhoeverStandsInItForTheShooter()
        Dim GM = AITests.StartMatch("PlayDuel", 8)
        Try
            Dim Game = GM.Game, Player = Game.MainPerson, Shooter = Game.Persons.First(Function(P) P IsNot Player)
            ' Sixty frames let the player land.
            AITests.RunUntil(GM, 60, Function() False)
            ' A ray 200 units down from the player, with its nearest static hit, gives the ground
            ' under the player's feet.
            Dim Ground = Gaming.Weapons.GunManager.GetIntersections(Player.Pos, Player.Pos + New Vector2(0, 200), Game.GetStaticGeoms).OrderBy(Function(I) I.Distance).First.Pos
            ' The emitter carries the shooter's ragdoll ID.
            Game.Parts.AddFlameThrowerFireEm(Ground, Shooter.Ragdoll.RagdollID)
            Assert.True(AITests.RunUntil(GM, 5, Function() Player.Ragdoll.RotGeo.Parameters.OnFire > 0))
            ' OnFireByID credits the burn to the shooter, not to the player.
            Assert.Equal(Shooter.Ragdoll.RagdollID, Player.OnFireByID)
        Finally
            GM.Close()
        End Try
    End Sub
#End Region

End Class
