Imports MathFramework
Imports Grandshot2
Imports Grandshot2.Gaming
Imports Grandshot2.Gaming.AI
Imports Grandshot2.Gaming.Weapons
Imports Grandshot2.Manager
Imports Grandshot2.NewMainMenu
Imports Grandshot2.UI
Imports Grandshot2.UI.Keyboard

''' <summary>
''' The fighting AI and the level mode's next level, in matches started from the main menu.
''' </summary>
Public Class AITests

    ''' <summary>
    ''' Stands in for the screen: draws nothing and keeps the texts of a frame.
    ''' </summary>
    Friend Class NullDrawer
        Inherits Drawer
        Public Texts As New List(Of String)
        Public Overrides Sub BeginScene()
            Texts.Clear()
        End Sub
        Public Overrides Sub EndScene()
        End Sub
        Public Overrides Sub FillPolygon(ByVal Polygon() As Vector2, ByVal Color As Vector4)
        End Sub
        Public Overrides Sub FillRectangle(ByVal Rect As Math.Box, ByVal Color As Vector4)
        End Sub
        Public Overrides Sub FillCircle(ByVal Position As Vector2, ByVal Radius As Single, ByVal Color As Vector4, ByVal CenterColor As Vector4, ByVal Sides As Integer)
        End Sub
        Public Overrides Sub FillGradientRectangle(ByVal Rect As Math.Box, ByVal Color1 As Vector4, ByVal Color2 As Vector4, ByVal IsVertical As Boolean)
        End Sub
        Public Overrides Sub FillDoubleRadiusCircle(ByVal Position As Vector2, ByVal MinRadius As Single, ByVal MaxRadius As Single, ByVal CenterColor As Vector4, ByVal OutterColor As Vector4, ByVal Sides As Integer)
        End Sub
        Public Overrides Sub FillCircle(ByVal Position As Vector2, ByVal Radius As Single, ByVal Color As Vector4, ByVal Sides As Integer)
        End Sub
        Public Overrides Sub FillCapsule(ByVal P1 As Vector2, ByVal P2 As Vector2, ByVal Color As Vector4, ByVal Width As Single)
        End Sub
        Public Overrides Sub FillCapsule(ByVal P1 As Vector2, ByVal P2 As Vector2, ByVal Color As Vector4, ByVal CenterColor As Vector4, ByVal Width As Single)
        End Sub
        Public Overrides Sub DrawCircle(ByVal Position As Vector2, ByVal Radius As Single, ByVal Color As Vector4, ByVal Width As Single, ByVal Sides As Integer)
        End Sub
        Public Overrides Sub DrawLine(ByVal P1 As Vector2, ByVal P2 As Vector2, ByVal Color As Vector4, ByVal Width As Single)
        End Sub
        Public Overrides Sub DrawGradientLine(ByVal P1 As Vector2, ByVal P2 As Vector2, ByVal Color1 As Vector4, ByVal Color2 As Vector4, ByVal Width As Single)
        End Sub
        Public Overrides Function GetScreenSize() As Vector2
            Return New Vector2(1024, 768)
        End Function
        Public Overrides Sub BeginDrawScreenSpace()
        End Sub
        Public Overrides Function GetTextSize(ByVal Text As String, ByVal Type As TextType) As Vector2
            Return New Vector2(Text.Length * 8, 16)
        End Function
        Public Overrides Function GetTextHeight(ByVal Type As TextType) As Single
            Return 16
        End Function
        Public Overrides Sub DrawText(ByVal Text As String, ByVal Position As Vector2, ByVal Type As TextType, ByVal Color As Vector4)
            Texts.Add(Text)
        End Sub
    End Class

    ''' <summary>
    ''' Selects the menu item Name wherever it lies in the main menu and presses Enter on it. Seed
    ''' fixes the random blocks.
    ''' </summary>
    Friend Shared Function StartMatch(ByVal Name As String, ByVal Seed As Integer, Optional ByVal Keys As OnlineTests.TestKeyboard = Nothing,
                                      Optional ByVal Mouse As OnlineTests.TestMouse = Nothing) As GameManager
        Rnd(-1)
        Randomize(Seed)
        Keys = If(Keys, New OnlineTests.TestKeyboard)
        Dim GM As New GameManager(New UIConnection(Keys, If(Mouse, New OnlineTests.TestMouse)), New NullDrawer, Nothing)
        GM.MainMenu.Menu.ActualMenu = FindItem(GM.MainMenu.Menu.ActualMenu, Name)
        Keys.Held.Add(13)
        GM.Update()
        Keys.Held.Clear()
        Assert.Equal(GameState.Playing, GM.State)
        Return GM
    End Function

    Friend Shared Function FindItem(ByVal Menu As SubMenu, ByVal Name As String) As SubMenu
        For I = 0 To Menu.Items.Count - 1
            If Menu.Items(I).Name = Name Then
                Menu.Selected = I
                Return Menu
            End If
            If Menu.Items(I).SubItems IsNot Nothing Then
                Dim Found = FindItem(Menu.Items(I).SubItems, Name)
                If Found IsNot Nothing Then Return Found
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs frames about 1/60 s apart until Done holds or the game time reaches Time (in 60 Hz
    ''' frames). Returns whether Done held.
    ''' </summary>
    Friend Shared Function RunUntil(ByVal GM As GameManager, ByVal Time As Single, ByVal Done As Func(Of Boolean)) As Boolean
        Dim T As Single = 0
        While T < Time
            Threading.Thread.Sleep(15)
            GM.Update()
            T += GM.Game.dT
            If Done() Then Return True
        End While
        Return False
    End Function

    Private Shared Function Enemy(ByVal Game As Game) As Person
        Return Game.Persons.First(Function(P) P.Team = 2)
    End Function

    ''' <summary>
    ''' Once both have landed, brings the enemy to the first spot 300 (or Nearest * 50) to 550 units
    ''' right of the player with no block in between.
    ''' </summary>
    Private Shared Function EnemyInSight(ByVal GM As GameManager, Optional ByVal Nearest As Integer = 6) As Person
        Dim Game = GM.Game, Player = Game.MainPerson, Enem = Enemy(Game)
        RunUntil(GM, 60, Function() False)
        Dim Spot = Enumerable.Range(Nearest, 12 - Nearest).Select(Function(I) Player.Pos + New Vector2(I * 50, 0)).
            First(Function(S) GunManager.GetIntersections(Player.Pos, S, Game.GetStaticGeoms).Count = 0)
        Enem.Revive(Spot)
        Return Enem
    End Function

    <Fact>
    Public Sub EnemyInSightTurnsOnThePlayerAndFires()
        Dim GM = StartMatch("PlayDuel", 8)
        Try
            Dim Game = GM.Game, Player = Game.MainPerson, Enem = EnemyInSight(GM)
            Assert.True(RunUntil(GM, 240, Function() Game.Guns.TotalBullets > 0UL))
            Assert.True((Enem.AI.Objetive - Player.Pos).Length < 100)
            Assert.True(Vector2.Dot(Vector2.Normalize(Player.Pos - Enem.GunOrigin), Enem.GunDirection) > 0.9F)
        Finally
            GM.Close()
        End Try
    End Sub

    <Fact>
    Public Sub EnemyThatLosesSightSearchesWhereThePlayerWasSeen()
        Dim GM = StartMatch("PlayDuel", 8)
        Try
            Dim Game = GM.Game, Player = Game.MainPerson, Enem = EnemyInSight(GM)
            Assert.True(RunUntil(GM, 120, Function() (Enem.AI.Objetive - Player.Pos).Length < 100))
            Dim Seen = Player.Pos
            ' The player goes to the far end, out of the enemy's sight.
            Player.Revive(New Vector2(Game.Canvas.Max.X - 100, Seen.Y))
            RunUntil(GM, 10, Function() False)
            Assert.True((Enem.AI.Objetive - Seen).Length < 100)
            Assert.False(Enem.Shoting)
        Finally
            GM.Close()
        End Try
    End Sub

    <Fact>
    Public Sub EnemyOutOfSightHoldsFire()
        Dim GM = StartMatch("PlayDuel", 8)
        Try
            Dim Game = GM.Game, Player = Game.MainPerson, Enem = Enemy(Game)
            ' The duel starts them about 2200 units apart, beyond the 650 that an AI sees.
            RunUntil(GM, 180, Function() (Enem.Pos - Player.Pos).Length < 700)
            Assert.Equal(0UL, Game.Guns.TotalBullets)
            Assert.False(Enem.Shoting)
        Finally
            GM.Close()
        End Try
    End Sub

    <Fact>
    Public Sub DuelGoesOnToLevelTwoWhileThePlayerKeepsClicking()
        Dim Mouse As New OnlineTests.TestMouse
        Dim GM = StartMatch("PlayDuel", 8, Mouse:=Mouse)
        Try
            Dim Game = GM.Game, First = Enemy(Game)
            RunUntil(GM, 20, Function() False)
            First.IsLive = False
            ' The button is held, aimed straight up, through the 5-second break.
            Mouse.Pos = Game.Cam.ToViewCoordinates(Game.MainPerson.Pos - New Vector2(0, 1000))
            Mouse.Left = True
            Assert.True(RunUntil(GM, 400, Function() Enemy(Game) IsNot First))
            Assert.False(Game.SubGame.ExitFlag)
            Assert.Equal(GameState.Playing, GM.State)
            Assert.True(Enemy(Game).IsLive)
            GM.Draw()
            Assert.Contains("2", CType(GM.Drawer, NullDrawer).Texts)
        Finally
            GM.Close()
        End Try
    End Sub

    <Fact>
    Public Sub EnemyHoldsARocketAimedUnder600UnitsAway()
        Dim GM = StartMatch("PlayPair", 8)
        Try
            Dim Game = GM.Game, Enem = Enemy(Game), Rocket = Game.Guns.RocketLauncher
            ' The player's friend and the other enemy, at the far right, stand still: this enemy
            ' finds the player and his friend together, more foes than friends near its aim.
            Dim Mate = Game.Persons.First(Function(P) P.Team = 1 AndAlso P IsNot Game.MainPerson)
            Mate.AI = New EmptyAI
            Dim Other = Game.Persons.Last(Function(P) P.Team = 2)
            Other.AI = New EmptyAI
            Other.Revive(New Vector2(Game.Canvas.Max.X - 50, 100))
            EnemyInSight(GM, 8)
            ' The friend stands beside the player, on the clear side toward the enemy.
            Mate.Revive(Game.MainPerson.Pos + New Vector2(40, 0))
            Rocket.ColGroup = Enem.Ragdoll.Parts.CollisionGroup
            Rocket.RagdollID = Enem.Ragdoll.RagdollID
            For K = 0 To Enem.Weapons.Count - 1
                Enem.SetWeapon(Rocket, K)
            Next
            ' The run ends when a rocket leaves while the aim lies under 600 units away (590 leaves the
            ' enemy a frame's step), or once the enemy has pulled the trigger there for half a second
            ' with the player and his friend both near its aim.
            Dim Foes = Game.Persons.Where(Function(P) P.Team = 1).ToList
            Dim Left = Rocket.TotalBullets, AimedTime As Single = 0, FiredClose = False
            RunUntil(GM, 900, Function()
                                  Dim Close = (Enem.PointingLaser - Enem.Pos).Length < 590
                                  If Close AndAlso Enem.Shoting AndAlso Foes.All(Function(P) (Enem.PointingLaser - P.Pos).Length < 300) Then AimedTime += Game.dT
                                  FiredClose = FiredClose OrElse (Close AndAlso Rocket.TotalBullets < Left)
                                  Left = Rocket.TotalBullets
                                  Return FiredClose OrElse AimedTime > 30
                              End Function)
            Assert.False(FiredClose)
            Assert.True(AimedTime > 30)
        Finally
            GM.Close()
        End Try
    End Sub

    <Fact>
    Public Sub WeighingAReadyGunLeavesItReady()
        Dim Rocket = New GunManager(Nothing).RocketLauncher, Target As New Math.Box(New Vector2(290, -20), New Vector2(310, 20))
        ' One rocket kills, and a ready gun fires it at once.
        Assert.Equal(0F, Rocket.EvaluateWeapon(Vector2.Zero, Vector2.UnitX, Target, 1, 0))
        Assert.True(Rocket.ReadyToFire)
    End Sub

    ''' <summary>
    ''' One wall cell in the middle row of a 7 x 3 grid: its open neighbours are the cover points,
    ''' and from each side only the one straight behind the wall is hidden.
    ''' </summary>
    <Fact>
    Public Sub CoverPointsAreThoseHiddenFromTheEnemyCell()
        Dim Squares(6, 2) As Square
        For X = 0 To 6
            For Y = 0 To 2
                Squares(X, Y) = New Square(New System.Drawing.Point(X, Y), X = 3 AndAlso Y = 1)
            Next
        Next
        Dim Optimizer As New PathOptimizer(Squares)
        Optimizer.Optimize()

        Assert.Equal({New Vector2(4, 1)}, Optimizer.GetCoverPoints(New Vector2(0, 1)))
        Assert.Equal({New Vector2(2, 1)}, Optimizer.GetCoverPoints(New Vector2(6, 1)))
        Assert.Empty(Optimizer.GetCoverPoints(New Vector2(3, 1)))
    End Sub

End Class
