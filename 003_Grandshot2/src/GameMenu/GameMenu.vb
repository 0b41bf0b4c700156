' Animated main-menu screen: a ParticleSystem of smoke and fire sits behind a glowing title band
' and the menu list. The host calls Update each frame, which advances the particles from a
' stopwatch and then lets the Menu read input. It also calls Draw, which reads the screen size
' that particle spawning later uses. The first Draw pre-warms the particles with many
' spawn-and-update rounds. Menu events become sounds or are forwarded as MenuItemClick.
Imports Grandshot2.Math
Imports Grandshot2.Graphics
Imports Grandshot2.Parallel
Imports Grandshot2.Sound
Imports Grandshot2.UI
Imports Grandshot2.Gaming.Effects
Imports FarseerGames.FarseerPhysics.Collisions
Imports MathFramework
Namespace GameMenu
    Public Class GameMenu
        Public Parts As ParticleSystem

        Dim Sound As SoundManager
        Dim Geoms As New List(Of Geom)
        Dim Noise As New PerlinNoise(16)
        Dim Screen As Vector2

        Public WithEvents Menu As Grandshot2.NewMainMenu.Menu
        Public Event MenuItemClick(Name As String)
        Dim FirstDraw As Boolean = True
        Dim Time As Single
        Dim timeToFire As Single
        Dim timeToSmoke As Single
        Dim watch As New Stopwatch

        Public dt As Single
        Public Sub New(Sound As SoundManager, UI As UIConnection, Keys As Keyboard.KeyboardControls, Drawer As Drawer)
            Me.Sound = Sound
            ' The rectangle given to the mouse mapper must match the one Draw passes to
            ' DrawMainMenu, or the mouse rows would not line up with the drawn items.
            Menu = New Grandshot2.NewMainMenu.Menu(UI, Keys, NewMainMenu.SubMenu.Load(My.Resources.MainMenu), New Grandshot2.NewMainMenu.GetIndexAtMouseCreator(Drawer, Function(Screen) New Math.Box(Screen.X / 6, Screen.Y / 3, Screen.X / 3, Screen.Y / 3)).GetIndexAtMousePos)


            Parts = New ParticleSystem(New Math.Box(Vector2.Zero, New Vector2(800, 600)), New EmptyTaskManager)


        End Sub


        Public Sub DrawParticles(Drawer As Drawer)
            Parts.Draw(Drawer, New Math.Box(0, 0, Screen.X, Screen.Y))
        End Sub


        Public Sub Draw(Drawer As Drawer)
            Drawer.BeginDrawScreenSpace()
            ' Screen is assigned only here, so particle spawning in Update and InitFire uses the
            ' size from the most recent Draw.
            Screen = Drawer.GetScreenSize()
            Dim H As Single = 100
            Dim Y As Single = Screen.Y / 6
            ' The title band is 100 high and centred at a sixth of the height; on an 800x600
            ' screen Y is 100, so the band spans 50 to 150.
            Dim El As Math.Box = New Math.Box(0, Y - H * 0.5F, Screen.X, H)
            DrawParticles(Drawer)

            Drawer.StartPostScreen()

            Drawer.DrawFireRect(El, New Vector3(0, 1, 1), New Vector3(0, 0.2, 1))

            Drawer.DrawMainMenu(Menu, New Math.Box(Screen.X / 6, Screen.Y / 3, Screen.X / 3, Screen.Y / 3))

            Drawer.StopPostScreen()
            ' InitFire runs after Screen is set, so the pre-warmed particles spread over the real
            ' screen size.
            If FirstDraw Then
                FirstDraw = False
                InitFire()
            End If

            Drawer.DrawCenteredText("Grandshot 2", El, TextType.GameTitle, Drawer.White)

        End Sub

        Private Sub InitFire()
            ' Pre-warm: 81 smoke and then 201 fire particles, each spawn followed by an update
            ' step, so the first frames already show spread-out smoke and flames.
            For i = 0 To 80


                Parts.AddSmallSmoke(New Vector2(Rnd(), Rnd()) * Screen, New Vector2(0, -Rnd() * 10))

                Parts.Update(0.4, Vector2.Zero, Sound, Geoms, New Math.Box(0, 0, Screen.X, Screen.Y))

            Next

            For i = 0 To 200
                ' Fire starts at 0.9 to 1.2 of the screen height, at or below the bottom edge.
                Parts.AddFire(New Vector2(Rnd, 1.2F - Rnd * 0.3F) * Screen, New Vector2(0, -Rnd() * 10))

                Parts.Update(0.1, Vector2.Zero, Sound, Geoms, New Math.Box(0, 0, Screen.X, Screen.Y))

            Next
        End Sub
        Public Sub UpdateParticles()
            ' dt is the scaled time since the last call; on the first call the stopwatch was never
            ' started, so dt is 0.
            dt = watch.ElapsedMilliseconds / 1000.0F * Timing.InverseTimeUnit * 0.2F
            watch.Reset()
            watch.Start()
            Time += dt


            Parts.Update(dt, New Vector2(0, 1), Sound, Geoms, New Math.Box(0, 0, Screen.X, Screen.Y))

            ' Both accumulators reset to 0 instead of subtracting, giving one smoke puff per 4
            ' units of dt and six fire particles per 0.5.
            If timeToSmoke < 4 Then
                timeToSmoke += dt
            Else
                timeToSmoke = 0

                Parts.AddSmallSmoke(New Vector2(Rnd(), 0.9) * Screen, New Vector2(0, -Rnd() * 10))
            End If


            If timeToFire < 0.5 Then
                timeToFire += dt
            Else
                timeToFire = 0
                For i = 1 To 6

                    AddFirePart()
                Next
            End If

        End Sub

        Public Sub Update()
            UpdateParticles()


            Menu.Update()
        End Sub

        Private Sub AddFirePart()
            ' Y is the horizontal fraction of the screen. The noise is sampled at Y and at the
            ' slowly advancing Time, so neighbouring columns and frames get similar flame speeds.
            Dim Y As Single = Rnd()
            Dim Quant As Single = Noise.GetNoise(New Vector2(Y, Time * 0.01))

            ' Quant becomes 40·n²: for noise 0.5 it becomes 0.5·1 = 0.5, then 10, giving an upward
            ' velocity of 20.
            Quant *= Quant * 2
            Quant *= 20

            Dim HP As Single = 1.1

            Parts.AddFire(New Vector2(Y, HP) * Screen, New Vector2(0, -Quant * 2))
        End Sub
        Private Sub Menu_MenuItemClick(Name As String) Handles Menu.MenuItemClick
            RaiseEvent MenuItemClick(Name)
        End Sub

        Private Sub Menu_PlayMenuClicker() Handles Menu.PlayMenuClicker
            Sound.PlaySound(SoundType.Beep)
        End Sub

        Private Sub Menu_PlayMenuEnter() Handles Menu.PlayMenuEnter
            Sound.PlaySound(SoundType.BeepEnter)
        End Sub
    End Class
End Namespace
