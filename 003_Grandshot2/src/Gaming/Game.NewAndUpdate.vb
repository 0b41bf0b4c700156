Imports Grandshot2.Gaming.Creators
Imports Grandshot2.Gaming.Effects
Imports Grandshot2.Gaming.Weapons
Imports Grandshot2.UI
Imports Grandshot2.Math
Imports MathFramework

Namespace Gaming
Partial Public Class Game
    Public Sub New(ByVal Canvas As Box, ByVal AspectRatio As Single, ByVal UI As UIConnection, ByVal Drawer As Drawer, ByVal Sound As Grandshot2.Sound.SoundManager, ByVal TaskManager As Parallel.TaskManager)
        Me.Canvas = Canvas
        Me.UI = UI
        Me.Drawer = Drawer
        Me.Sound = Sound
        Me.TaskManager = TaskManager
        ' A 600-high view until GameManager.InformResize gives the screen size.
        ViewingFrustrum = New Vector2(600 * AspectRatio, 600)
        ' Gravity still returns its fallback here, as the simulator does not exist yet.
        Simulator = New FarseerGames.FarseerPhysics.PhysicsSimulator(Gravity)
        Optimizer = New Physics.Optimizer.Optimizer(Canvas)
        Guns = New GunManager(Sound)
        Ammo = New AmmoManager(Drawer, Simulator)
        Parts = New ParticleSystem(Canvas, TaskManager)
        Cam = New Graphics.Camera
        Diag = New Timing.Diagnostics
        PathfinderProcTask = New Parallel.Task(AddressOf DoPathfinderProc)
        Persons = New List(Of Person)
        Cars = New List(Of Physics.Car)
        World = New List(Of FarseerGames.FarseerPhysics.Collisions.Geom)
        Turrets = New List(Of Turret)
        SubCreators = New List(Of GameCreator)
        PerIndexID = New Dictionary(Of Integer, Integer)
        StaticGeomQueue = New Queue(Of FarseerGames.FarseerPhysics.Collisions.Geom)
        st = New Stopwatch
        DefaultControls = UI.Keyboard.GetControlsCombinations()(0)
        TimeMul = 1
        _AdrenalineMulti = 1
        ' FromCreator's Reset resets the subgame before GameManager sets the real one.
        _SubGame = New Subgames.EmptySubGame(Me)
    End Sub

    ''' <summary>
    ''' The gameplay step, after physics. PersonsTime, CarsTime, BulletTime and ParticleTime get
    ''' the milliseconds of their parts.
    ''' </summary>
    Private Sub UpdateGame(ByVal Stopwatch As Single)
        Diag.BeginSomething()
        ' Raises MouseDown and MouseUp, which fire and throw for the keyboard person.
        UI.Mouse.Update()
        MousePos = Cam.ToWorldCoordinates(UI.Mouse.Position)
        Cam.TargetPos = GetCammeraTarget(MainPerson)
        UpdateCam()

        st.Restart()
        For Each P In Persons
            P.Update(Me, dT, Stopwatch)
        Next
        PersonsTime = st.ElapsedMilliseconds
        st.Restart()
        For Each C In Cars
            C.Update(Simulator, dT)
        Next
        For Each T In Turrets
            T.Update(dT)
        Next
        CarsTime = st.ElapsedMilliseconds
        st.Restart()
        Guns.Update(dT, Me, Optimizer, Parts)
        Ammo.Update(dT, Canvas)
        BulletTime = st.ElapsedMilliseconds
        st.Restart()
        Parts.Update(dT, Gravity, Sound, GetGeoms(), Canvas)
        ParticleTime = st.ElapsedMilliseconds

        UpdateSpecialAmmo(dT)
        UpdateTeamAI()
        Diag.EndSomething(Diag.GameTime)
    End Sub
End Class
End Namespace
