' Runs one match: it builds the persons, cars, world geoms and turrets from a GameCreator,
' advances them each frame, and draws them. Reset and ResetPersons rebuild the shared lists, and
' each then calls PersonsChanged so that PerIndexID and Teams match the new Persons list;
' GetPersonByRagdollID depends on that map. Update scales the frame time by TimeMul, steps the
' physics in sub-steps, drains each person's queued impulses and runs the optimizer before the
' game logic, sub-game and sound. FillPathFinder marks grid squares inside static geoms as walls
' and queues the slow grid optimization only when the grid's hash changes. Team AI groups friendly
' persons and spreads them around a shared objective.
Imports Grandshot2.Gaming.Creators
Imports Grandshot2.Physics
Imports MathFramework
Imports Grandshot2.Gaming.Effects
Imports Grandshot2.Gaming.Weapons
Imports Grandshot2.Gaming.Weapons.Armory
Imports Grandshot2.UI
Imports Grandshot2.Math
Imports Grandshot2.Manager

Namespace Gaming
Partial Public Class Game
    Public Shared UseSpaceForShooting As Boolean
    Public Initializer As GameInitializer

    Public CameraHeight As Single
    ''' <summary>
    ''' Setting this also copies the value into LiveDammageMul of each person friendly to
    ''' MainPerson's team, so MainPerson must exist whenever Persons is not empty.
    ''' </summary>
    Public Property Difficulty As Single
        Get
            Return _Difficulty
        End Get
        Set(value As Single)
            _Difficulty = value
            ' On an empty list nothing is written and MainPerson is not read.
            If Persons.Count > 0 Then
                For X = 0 To Persons.Count - 1
                    If MainPerson.IsFriend(Persons(X).Team) Then
                        Persons(X).Live.LiveDammageMul = _Difficulty
                    End If
                Next
            End If
        End Set
    End Property
    Private _Difficulty As Single
    Public DifficultyLevel As String
    Public Creator As GameCreator

    ''' <summary>
    ''' Rebuilt by PersonsChanged, so it is only valid while Persons has not changed since that
    ''' call.
    ''' </summary>
    Public PerIndexID As Dictionary(Of Integer, Integer) 'from ragdollID, to index
    Public LoadingStopwatch As New Stopwatch

    ''' <summary>
    ''' Hash of the last wall grid whose optimization was queued. It starts at 0, so the first grid
    ''' with a non-zero hash is always queued.
    ''' </summary>
    Private LastOptimizerHash As Integer
    ''' <summary>
    ''' Queued by FillPathFinder; its state and run time are shown by DrawInfo.
    ''' </summary>
    Private PathfinderProcTask As Parallel.Task

    Public ReadOnly Property AspectRatio As Single
        Get
            ' Width over height of the view, e.g. a frustum of (800, 600) gives 1.333.
            Return ViewingFrustrum.X / ViewingFrustrum.Y
        End Get
    End Property

    Public Sub SetMainPerson(ByVal Position As Vector2)
        ' With no persons the main person is created at Position; otherwise the person at index 0
        ' is revived there, so that index is taken to be the main person.
        If Me.Persons.Count = 0 Then
            Me.Persons.Add(New Person(Me, Simulator, Guns, Position, 1, 1, 0, UI, AdrenalineMulti))
        Else
            Persons(0).Revive(Position)
        End If
    End Sub
    ''' <summary>
    ''' Collects every geom from person ragdolls, the world, car bodies, both wheel lists, ammo
    ''' pickups and turrets into a new list. No camera test is made here.
    ''' </summary>
    Public Function GetVisibleGeoms() As List(Of FarseerGames.FarseerPhysics.Collisions.Geom)
        Dim Geoms As New List(Of FarseerGames.FarseerPhysics.Collisions.Geom)
        For Each P As Person In Persons
            Geoms.AddRange(P.Ragdoll.Parts.Geoms)
        Next
        Geoms.AddRange(World)
        For Each C As Car In Cars
            Geoms.Add(C.Geom)
            For Each Wheel As Wheel In C.Wheels
                Geoms.Add(Wheel.WheelGeom)
            Next
            For Each W As Wheel In C.Autowheels
                Geoms.Add(W.WheelGeom)
            Next
        Next
        For Each A As Ammo In Me.Ammo.Ammo
            Geoms.Add(A.Geom)
        Next
        For Each T As Turret In Turrets
            Geoms.Add(T.Geom)
        Next
        Return Geoms
    End Function
    Public Function GetStaticGeoms() As IEnumerable(Of FarseerGames.FarseerPhysics.Collisions.Geom)
        ' A deferred query, so each enumeration reads World as it is at that moment.
        Return From Geom In World Where Geom.Body.IsStatic
    End Function
    Public Function GetGeoms() As IEnumerable(Of FarseerGames.FarseerPhysics.Collisions.Geom)
        ' Unlike GetVisibleGeoms, this leaves out ragdolls, ammo and turrets.
        Dim Geoms As New List(Of FarseerGames.FarseerPhysics.Collisions.Geom)
        Geoms.AddRange(World)
        For Each C In Cars
            Geoms.Add(C.Geom)
            For Each Wheel In C.Wheels
                Geoms.Add(Wheel.WheelGeom)
            Next
            For Each Wheel In C.Autowheels
                Geoms.Add(Wheel.WheelGeom)
            Next
        Next
        Return Geoms
    End Function
    Public Function GetPersonByRagdollID(ByVal ID As Integer) As Person
        ' An ID missing from PerIndexID makes the dictionary throw KeyNotFoundException.
        Return Me.Persons(PerIndexID(ID))
    End Function
    Public Name As String
    Public Persons As List(Of Person)
    Public Cars As List(Of Car)
    Public World As List(Of FarseerGames.FarseerPhysics.Collisions.Geom)
    Public Turrets As List(Of Turret)
    Public Guns As GunManager
    Public Ammo As AmmoManager
    Public Parts As ParticleSystem
    Public Canvas As Box

    Public Sub FromCreator(ByVal Creator As GameCreator)
        ' The creator is kept so that later Reset calls rebuild the same setup.
        Me.Creator = Creator
        Reset()


    End Sub
    ''' <summary>
    ''' Creators whose trigger adds more persons during play. UpdateSubCreators requires each one to
    ''' be PersonsOnly.
    ''' </summary>
    Public SubCreators As List(Of GameCreator)
    Public Sub Reset()

        ' The stopwatch runs across the whole rebuild, and DrawInfo shows the result as loading
        ' time.
        LoadingStopwatch.Reset()
        LoadingStopwatch.Start()

        Sound.Creator.StopAll()
        ' The ragdoll ID counter is reset before any person is created, so the new ragdolls are
        ' numbered again from the start.
        Ragdoll.ConRagdollID = 0
        Simulator.Clear()
        Optimizer.Clear()
        Guns.Bullets.Clear()
        Guns.Smoke.Clear()
        Me.Persons.Clear()

        For Each CP In Creator.Persons
            ' Persons.Count is passed as the new person's index, which keeps each index equal to
            ' its position in the list.
            Dim P As Person = CP.CreatePerson(Me, Simulator, Guns, UI, Persons.Count)
            ' When several creators use the keyboard, the last one becomes MainPerson.
            If CP.Control = ControlType.Keyboard Then
                MainPerson = P
            End If
            Persons.Add(P)
        Next
        Me.Cars.Clear()
        For Each CC In Creator.Cars
            Cars.Add(CC.CreateCar(Simulator, Sound, Cars.Count))
        Next


        Me.World.Clear()
        For Each CG In Creator.World
            World.AddRange(CG.Create(Simulator))
        Next

        Me.Turrets.Clear()
        For Each CT In Creator.Turrets
            Turrets.Add(CT.Create(Me))
        Next

        For Each SubC In SubCreators
            SubC.Triger.Reset()
        Next

        ' This must run after World has been refilled, because the wall grid is read from the
        ' static world geoms.
        FillPathFinder()

        ' Assigning the property to itself runs its setter, which pushes the stored difficulty
        ' onto the persons just created.
        Difficulty = Difficulty

        ' This is a query over World, not a copy, so Guns sees later changes to World.
        Guns.StaticGeoms = From [G] In World Where [G].Body.IsStatic

        ' PerIndexID and Teams are rebuilt only after every person exists.
        PersonsChanged()
        SubGame.Reset()
        LoadingStopwatch.Stop()
    End Sub

    ''' <summary>
    ''' Keeps the person whose Index equals SkipIndexes, removes everyone else from the list and
    ''' from the simulator, appends persons from Creator, and then renumbers everyone.
    ''' </summary>
    Public Sub ResetPersons(ByVal SkipIndexes As Integer, ByVal Creator As List(Of PersonCreator))
        ' The optimizer's cache is handed back to the simulator and then cleared before any body
        ' is removed.
        Optimizer.RestoreCache(Simulator)
        Optimizer.Clear()

        Dim RemoveIndexes As New List(Of Integer)
        For X = 0 To Persons.Count - 1
            If Not Persons(X).Index = SkipIndexes Then RemoveIndexes.Add(X)
        Next

        ' Removal runs from the highest index down so the earlier indexes stay valid. Going
        ' upward, removing index 1 would shift a pending index 3 down to 2.
        For X = RemoveIndexes.Count - 1 To 0 Step -1
            For Each Geom In Persons(RemoveIndexes(X)).Ragdoll.GetGeoms
                Simulator.Remove(Geom)
                ' Each geom and its body are removed separately from the simulator.
                Simulator.Remove(Geom.Body)
            Next
            Persons.RemoveAt(RemoveIndexes(X))
        Next
        For Each CP In Creator
            Dim P As Person = CP.CreatePerson(Me, Simulator, Guns, UI, Me.Persons.Count)
            If CP.Control = ControlType.Keyboard Then
                MainPerson = P
            End If
            Persons.Add(P)
        Next
        ' Ragdoll IDs start at 1 and Index starts at 0. For example, three persons get IDs 1, 2, 3
        ' and indexes 0, 1, 2.
        For X = 0 To Persons.Count - 1
            Persons(X).Ragdoll.SetRagdollID(X + 1)
            Persons(X).Index = X
        Next
        PersonsChanged()

    End Sub
    Private Sub PersonsChanged()
        ' Dictionary.Add throws ArgumentException if two ragdolls share an ID.
        PerIndexID.Clear()
        For X = 0 To Me.Persons.Count - 1
            PerIndexID.Add(Me.Persons(X).Ragdoll.RagdollID, X)
        Next

        ' Persons are grouped into teams by friendship, using the first member of each group as
        ' the reference.
        Teams = InitTeams(Persons, Function(A, B) A.IsFriend(B.Team))
    End Sub
    Private _SubGame As Subgames.SubGame
    Public Property SubGame As Subgames.SubGame
        Get
            Return _SubGame
        End Get
        Set(ByVal value As Subgames.SubGame)
            ' The back-reference is set before the sub-game is stored and reset, because its Reset
            ' may need the game. Assigning Nothing would fail on this line.
            value.Game = Me
            _SubGame = value
            _SubGame.Reset()
        End Set
    End Property
    Public TimeToNext As Single
    ''' <summary>
    ''' Each trigger is polled until it fires once. It is then marked processed, so its persons are
    ''' added a single time.
    ''' </summary>
    Private Sub UpdateSubCreators()
        For X = 0 To SubCreators.Count - 1
            Dim Creator = SubCreators(X)
            If Not Creator.Triger.HasProcesed Then
                Creator.Triger.Update(Me)
                If Creator.Triger.HasTrigered Then
                    ' The creator is marked processed before the PersonsOnly check, so one that
                    ' fails the check throws only once.
                    Creator.Triger.HasProcesed = True
                    If Not Creator.PersonsOnly Then Throw New ApplicationException("SubCreators must be PersonsOnly creators")
                    AddSubCreator(Creator)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Appends the creator's persons after the existing ones without renumbering, then rebuilds the
    ''' ragdoll map and teams.
    ''' </summary>
    Private Sub AddSubCreator(ByVal Creator As GameCreator)
        For Each CP In Creator.Persons
            Dim P As Person = CP.CreatePerson(Me, Simulator, Guns, UI, Me.Persons.Count)
            If CP.Control = ControlType.Keyboard Then
                MainPerson = P
            End If
            Persons.Add(P)
        Next
        PersonsChanged()
    End Sub
#Region " PathFinder "
    Private Sub DoPathfinderProc()
        ' This is the slow step that FillPathFinder hands to the task manager.
        Pathfinder.Optimize()
    End Sub
    Private Sub FillPathFinder()
        Dim OldPathfinder = Me.Pathfinder
        ' A new grid is made over the canvas size, with the vector (50, 50) passed to the grid
        ' constructor.
        Me.Pathfinder = New AI.FastPathFinder(Me.Canvas.Size, New Vector2(50, 50))
        For X = 0 To Pathfinder.Squares.GetLength(0) - 1
            For Y = 0 To Pathfinder.Squares.GetLength(1) - 1
                ' Each square is tested at the world position that GridMapper gives for its grid
                ' coordinates.
                Dim Pos As Vector2 = Pathfinder.GridMapper(New Vector2(X, Y))
                For G = 0 To World.Count - 1
                    If World(G).Body.IsStatic Then
                        ' Only static geoms make walls. The cost grows with the number of squares
                        ' times the number of world geoms.
                        If Math.Geo.PointInPolygon(Pos, Math.Geo.ToVector2(World(G).WorldVertices)) Then
                            Pathfinder.Squares(X, Y).IsWall = True
                        End If
                    End If
                Next
            Next
        Next
        Pathfinder.Optimizer = New AI.PathOptimizer(Pathfinder.Squares)

        Dim Hash As Integer = AI.FastPathFinder.CalcHash(Pathfinder.Squares)
        ' If the wall layout is unchanged, the new grid is discarded and the previous pathfinder
        ' is kept, along with the optimization already queued for it.
        If Not Hash = LastOptimizerHash Then
            LastOptimizerHash = Hash
            TaskManager.EnqueueTask(PathfinderProcTask)
        Else
            Me.Pathfinder = OldPathfinder
        End If
    End Sub
#End Region
#Region " Team AI "
    Public Function GetTeamPositionalAttack(ByVal Objetive As Vector2, ByVal TeamCount As Integer, ByVal DesiredDistance As Single) As List(Of Vector2)
        ' Casts twice as many rays as there are team members, evenly spaced around the objective.
        ' For a team of 2 this gives 4 rays, 90 degrees apart.
        Dim DifAngle As Single = CSng(2 * System.Math.PI) / (TeamCount * 2)
        Dim AimVectors As New List(Of Vector3)
        For X = 0 To TeamCount * 2 - 1
            Dim Angle As Single = DifAngle * X
            Dim Aim As New Vector2(System.Math.Cos(Angle), System.Math.Sin(Angle))
            ' The direction is scaled far enough that the ray reaches the nearest static wall.
            Aim = Aim * 100000.0F
            Dim Intersections As List(Of Weapons.Intersection) = GunManager.GetIntersections(Objetive, Aim, GetStaticGeoms)
            If Intersections.Count > 0 Then
                ' Only the first intersection returned is used; rays that hit nothing add no
                ' candidate.
                Dim I As Weapons.Intersection = Intersections(0)
                Dim Dist As Vector2 = (I.Pos - Objetive)
                Dim d As Single = Dist.Length
                If d > DesiredDistance Then
                    Dist = Dist * (DesiredDistance / d)
                    d = DesiredDistance
                End If
                ' The score is 1 when the wall is at least DesiredDistance away, because d is
                ' clamped. It falls as the wall gets closer. With a distance of 300, a wall at 200
                ' scores 1/(1/3+1)=0.75 and is kept, while a wall at 150 scores 1/1.5≈0.667 and is
                ' dropped.
                Dim L As Single = 1.0F / (System.Math.Abs((d - DesiredDistance) / DesiredDistance) + 1)
                If (L > 0.7F) Then
                    AimVectors.Add(New Vector3(Dist + Objetive, L))
                End If
            End If

        Next
        ' Candidates are sorted by ascending score.
        AimVectors.Sort(Function(X, Y) X.Z.CompareTo(Y.Z))
        If AimVectors.Count = 0 Then
            ' With no usable ray, every member is sent to the objective itself.
            AimVectors.Add(New Vector3(Objetive, 0))
        End If

        Dim Mappings As New List(Of Vector2)

        ' Candidates are picked at evenly spaced fractional steps. With 5 candidates and 2 members
        ' the step is 2.5, giving indexes 0 and 2. With 1 candidate and 3 members the step is
        ' 0.333, so index 0 is used three times.
        Dim Fraction As Single = AimVectors.Count / TeamCount
        Dim CurFrac As Single = 0
        For X = 0 To TeamCount - 1
            Dim Index As Double = System.Math.Floor(CurFrac)
            Mappings.Add(New Vector2(AimVectors(Index).X, AimVectors(Index).Y))
            CurFrac += Fraction
        Next

        Return Mappings
    End Function
    ''' <summary>
    ''' Returns locked teams (Of structure) Meaning TeamA = Team B is impossible.
    ''' </summary>
    ''' <param name="IsSameTeam">If of Team A = Team B</param>
    Private Shared Function InitTeams(ByVal Persons As List(Of Person), ByVal IsSameTeam As Func(Of Person, Person, Boolean)) As List(Of List(Of Person))
        Dim Teams As New List(Of List(Of Person))
        ' Each person joins the first group whose first member matches IsSameTeam, or else starts
        ' a new group. Members are only compared with that first member.
        Teams.Clear()
        Teams.Add(New List(Of Person))
        For X = 0 To Persons.Count - 1
            Dim Added As Boolean = False
            For A = 0 To Teams.Count - 1
                ' Only the initial group can be empty, so the first person always seeds it. An
                ' empty Persons list returns one empty group.
                If Teams(A).Count = 0 Then
                    Teams(A).Add(Persons(X))
                    Added = True
                    Exit For
                Else
                    If IsSameTeam(Teams(A)(0), Persons(X)) Then
                        Teams(A).Add(Persons(X))
                        Added = True
                        Exit For
                    End If
                End If
            Next
            If Not Added Then Teams.Add(New List(Of Person)) : Teams(Teams.Count - 1).Add(Persons(X))
        Next
        Return Teams
    End Function
    Public Function GetTeamColor(ByVal Team As Integer) As Vector3
        ' Any team friendly to MainPerson gets the friend color. Team 2 gets the first enemy color
        ' and every other team gets the second.
        If MainPerson.IsFriend(Team) Then Return FriendColor
        Select Case Team
            Case 2
                Return EnemColor(0)
            Case Else
                Return EnemColor(1)
        End Select
    End Function
    Private Teams As List(Of List(Of Person))
    Private Sub UpdateTeamAI()
        For Each T In Teams
            ' Members of a team are split into sub-groups whose AI objectives lie within 10 units
            ' of the sub-group's first member. Each sub-group is then placed separately.
            Dim DeepTeam = InitTeams(T, Function(A, B) (A.AI.Objetive - B.AI.Objetive).Length < 10)
            For Each Team In DeepTeam
                UpdateTeamAI(Team)
            Next
        Next
    End Sub
    Private Sub UpdateTeamAI(ByVal Team As List(Of Person))
        If Team.Count > 1 Then
            ' Positions are spread around the first member's objective at a desired distance of
            ' 300, one position per member.
            Dim Position As List(Of Vector2) = GetTeamPositionalAttack(Team(0).AI.Objetive, Team.Count, 300)
            ' Greedy assignment: each member in list order takes the nearest remaining position,
            ' which is then removed. Because the list holds exactly Team.Count entries, it never
            ' runs out.
            For X = 0 To Team.Count - 1
                Dim BestIndex As Integer
                Dim Dist As Single
                Dim BestDist As Single = Single.MaxValue
                For Y = 0 To Position.Count - 1
                    Dist = (Position(Y) - Team(X).Pos).Length
                    If Dist < BestDist Then
                        BestIndex = Y
                        BestDist = Dist
                    End If
                Next

                Team(X).AI.TeamPosition = Position(BestIndex)
                Position.RemoveAt(BestIndex)
            Next
        Else
            ' A lone member simply targets its own objective.
            For Each P In Team
                If Not IsNothing(P.AI) Then
                    P.AI.TeamPosition = P.AI.Objetive
                End If
            Next
        End If
    End Sub
#End Region
    ''' <summary>
    ''' Builds shadow quads behind every static world geom as seen from Pos.
    ''' </summary>
    Public Function GetOclussionVisionPolygons(ByVal Pos As Vector2) As List(Of List(Of Vector2))
        Dim Polygons As New List(Of List(Of Vector2))
        For Each Geom In World
            If Geom.Body.IsStatic Then Polygons.AddRange(GetOclussionVision(Geom, Pos))
        Next
        Return Polygons
    End Function
    Private Function GetOclussionVision(ByVal Geom As FarseerGames.FarseerPhysics.Collisions.Geom, ByVal Pos As Vector2) As List(Of List(Of Vector2))
        Dim Vertices As FarseerGames.FarseerPhysics.Collisions.Vertices = Geom.WorldVertices
        Dim LastVertex As Vector2 = Vertices(0)
        Dim Polygons As New List(Of List(Of Vector2))
        ' The last pass takes the closing edge, from the last vertex back to the first.
        For X = 1 To Vertices.Count
            Dim Vertex As Vector2 = Vertices(X Mod Vertices.Count)
            Dim Polygon As New List(Of Vector2)
            ' Each quad is the edge, then its end vertex pushed away, then its start vertex pushed
            ' away. This order keeps the four corners going around the quad rather than crossing.
            Polygon.Add(LastVertex)
            Polygon.Add(Vertex)
            Polygon.Add(GetOclussionVision(Vertex, Pos))
            Polygon.Add(GetOclussionVision(LastVertex, Pos))
            Polygons.Add(Polygon)
            LastVertex = Vertex
        Next
        Return Polygons
    End Function
    Private Function GetOclussionVision(ByVal Vertex As Vector2, ByVal Pos As Vector2) As Vector2
        ' The vertex is moved directly away from the viewer by the canvas width, so it reaches
        ' past the canvas before being clamped back onto its bounds.
        Dim Projected As Vector2 = Vertex - Vector2.Normalize(Pos - Vertex) * Canvas.Width
        Projected = Vector2.Clamp(Projected, Canvas.Min, Canvas.Max)
        Return Projected
    End Function
    Public Sub Draw()
        ' Layers are drawn back to front. The debug view replaces the whole scene, but the
        ' sub-game overlay and screen HUD are drawn in both cases.
        If Not UseDrawDebug Then
            DrawWorld()
            DrawCars()
            Ammo.Draw()
            DrawPersons()
            DrawTurrets()
            DrawSmoke()
            DrawBullets()
            DrawShells()
            Drawer.StartDrawingBlood()
            Me.Parts.StaticBlood.DrawPolygons(Drawer, Cam.CameraRectangle)
            Drawer.StopDrawingBlood()

            ' Particles are drawn in two passes so smoke and both fire types land on top of all
            ' other particles.
            DrawParticles(From P In Parts.Particles Where Not (P.Type = ParticleType.Smoke OrElse P.Type = ParticleType.Fire OrElse P.Type = ParticleType.BigFire))
            DrawParticles(From P In Parts.Particles Where P.Type = ParticleType.Smoke OrElse P.Type = ParticleType.Fire OrElse P.Type = ParticleType.BigFire)
            DrawGunFire()
        Else
            DrawDebug()
        End If
        SubGame.GameDraw()
        DrawScreen()
    End Sub
    Public Diag As Timing.Diagnostics
    Public Sub Draw(ByVal DrawFunc As Func(Of Integer))
        ' Times the given drawing call into Diag.DrawTime; the call's integer result is ignored.
        Diag.BeginSomething()
        DrawFunc.Invoke()
        Diag.EndSomething(Diag.DrawTime)
    End Sub

    Public Sub DrawDebug()
        Dim LightBlue As Vector4 = Drawer.LightBlue
        Dim Blood As Vector4 = Drawer.Red
        LightBlue.W = 0.7
        Blood.W = 0.7


        For Each Geom In Simulator.GeomList
            Dim Color As Vector4 = Drawer.White
            ' Geoms whose body is disabled are tinted gold, and all geoms are drawn at 0.4 alpha.
            If Not Geom.Body.Enabled Then
                Color = Drawer.Gold
            End If
            Color.W = 0.4
            Drawer.InconditionalFillBody(Geom, Color)
        Next

        For Each B In Guns.Bullets
            Drawer.DrawLine(B.DrawP1, B.DrawP2, Drawer.Yellow, 1)
        Next


        For Each Joint In Simulator.JointList
            ' Only enabled pin joints are drawn, as a line between their two world anchors.
            If Joint.Enabled AndAlso TypeOf Joint Is FarseerGames.FarseerPhysics.Dynamics.Joints.PinJoint Then
                Dim J As FarseerGames.FarseerPhysics.Dynamics.Joints.PinJoint = DirectCast(Joint, FarseerGames.FarseerPhysics.Dynamics.Joints.PinJoint)
                Drawer.DrawLine(J.WorldAnchor1, J.WorldAnchor2, LightBlue, 1)
            End If
        Next
        Me.Parts.StaticBlood.DrawPolygons(Drawer, Cam.CameraRectangle)
        For Each P In Parts.Particles
            Select Case P.Type
                Case ParticleType.Fire, ParticleType.LittleFire, ParticleType.FireSpark, ParticleType.FireEmiter
                    Drawer.DrawLine(P.OriginP, P.DrawP, Blood, 1)
                Case ParticleType.BloodMark, ParticleType.BigFire, ParticleType.Shock, ParticleType.Smoke
                    Drawer.FillCircle(P.Pos, 5, Blood, 5)
                Case Else
                    Dim C As Vector4 = Drawer.White
                    Select Case P.Type
                        Case ParticleType.Blood
                            C = Drawer.Red
                    End Select
                    C.W = 0.7
                    Drawer.DrawLine(P.Pos, P.DrawP, C, 1)
            End Select
        Next

    End Sub
#Region " TeamMaster "
    ''' <summary>
    ''' When set, control passes from a dead main person to the closest living AI friend after a
    ''' delay.
    ''' </summary>
    Public Property TeamMaster As Boolean
    Private TimeToChange As Single
    Private NextTeamMaster As Person
    Public Sub UpdateTeamMaster()
        ' Team 0 turns the hand-over off.
        If MainPerson.Team = 0 Then Return
        If Not MainPerson.IsLive Then
            Dim Friends As IEnumerable(Of Person) = From P In Persons Where P.IsLive And P.IsFriend(MainPerson.Team) And P.ControlType = ControlType.AI
            NextTeamMaster = Nothing
            If Friends.Any Then
                Dim Masters As Person = AI.AIHelper.GetClosest(Friends, MainPerson.Pos)
                NextTeamMaster = Masters
                ' Dividing by TimeMul removes the slow-down that dT already contains, so the
                ' 60-unit delay is not stretched by slow motion. If there are no live AI friends,
                ' the countdown pauses.
                TimeToChange -= dT / Me.TimeMul
                If TimeToChange < 0 Then
                    ' The successor takes over the keyboard controls, UI and mouse handlers, and
                    ' the previous main person becomes AI-controlled.
                    Masters.ControlType = ControlType.Keyboard
                    Masters.UI = MainPerson.UI
                    Masters.KeyboardControls = MainPerson.KeyboardControls
                    AddHandler Masters.UI.Mouse.MouseDown, AddressOf Masters.MouseDown
                    AddHandler Masters.UI.Mouse.MouseUp, AddressOf Masters.MouseUp
                    MainPerson.ControlType = ControlType.AI
                    MainPerson = Masters
                End If
            End If
        Else
            ' While the main person is alive, the countdown is held at its full value.
            TimeToChange = 60
        End If
    End Sub
#End Region


    Public dT As Single

    Private OrigialCamZoom As Single
    Private CamZoomVel As Single


    Private ShowInfo As Boolean
    Private FPS As Integer
    Private DrawInfoLine As Integer
    Private TimeSinceLowLife As Single
    Public LastStopwatchDT As Single

    Private targetTimeMul As Single
    Public Sub Update(ByVal TimeScale As Single, ByVal Stopwatch As Single)
        Me.LastStopwatchDT = Stopwatch
        Sound.Creator.TimeMul = TimeMul
        ' Diag.dT is read right after this call, so the counting must finish first.
        Diag.EndCounting(Me, Simulator)

        UpdateSubCreators()

        Drawer.Filter.Update(dT)
        Drawer.Update(dT, Me.Cam.LastTransform)

        OrigialCamZoom = Cam.Zoom
        ' The divisor is clamped to at least 0.1, which avoids dividing by zero on an empty frame.
        FPS = Timing.InverseTimeUnit / Math.Geo.Max(Diag.dT, 0.1)

        ' The frame time is scaled by TimeScale and the current TimeMul, then clamped to the range
        ' 0 to 2. For example, 1 × 1 × 0.2 gives 0.2.
        dT = Math.Geo.Max(Math.Geo.Min(Diag.dT * TimeScale * TimeMul, 2), 0)

        If MainPerson.OnBulletTime Then
            targetTimeMul = 0.2
        Else
            targetTimeMul = 1
        End If

        If MainPerson.Live.TotalLive <= 0 Then
            ' After death the target is scaled by min(0.2 + t·0.01, 1), where t is the time since
            ' death. It starts at one fifth of normal speed and returns to full speed at t = 80.
            targetTimeMul = targetTimeMul * Math.Geo.Min(0.2 + TimeSinceLowLife * 0.01F, 1)
            TimeSinceLowLife += dT
        Else
            TimeSinceLowLife = 0
        End If
        ' TimeMul closes min(dT·0.3, 1) of the gap to its target each update. For example, with dT
        ' = 1 it moves 30% of the way.
        TimeMul = Math.Geo.Lerp(TimeMul, targetTimeMul, Math.Geo.Min(dT * 0.3, 1))

        If TeamMaster Then UpdateTeamMaster()
        UI.Keyboard.Update()
        ' Physics runs before the game logic, so the logic sees positions from this frame.
        UpdatePhysics()

        UpdateGame(Stopwatch)
        SubGame.Update(dT)
        Sound.Update(dT, CameraTargetPerson.Pos, CameraTargetPerson.Velocity)
    End Sub
    Public ReadOnly Property MainPersonColor As Vector3
        Get
            Return New Vector3(0, 0, 0.78431374F)
        End Get
    End Property
    Public ReadOnly Property EnemColor As Vector3()
        Get
            Return New Vector3() {New Vector3(1, 0, 0), New Vector3(0.5, 0, 0.5)}
        End Get
    End Property
    Public ReadOnly Property FriendColor As Vector3
        Get
            Return New Vector3(0, 0.78431374F, 0)
        End Get
    End Property
    Private Sub UpdateSpecialAmmo(ByVal ElapsedTime As Single)
        ' When the timer runs out, it restarts at about 30 if someone drives a car or about 300
        ' otherwise. A new special pickup appears at the canvas center only if none exists yet.
        If timeToAddSpecialAmmo > 0 Then
            timeToAddSpecialAmmo -= ElapsedTime
        Else
            If AnyoneWithCar() Then
                timeToAddSpecialAmmo = 29.999998F
            Else
                timeToAddSpecialAmmo = 299.99997F
            End If
            ' With a single person the timer stays at 0, so this check runs on every update.
            If Persons.Count = 1 Then timeToAddSpecialAmmo = 0

            If Not Ammo.AnySpecialAmmo Then
                Ammo.Ammo.Add(New Ammo(Simulator, Canvas.Center, GetRandomSpecialAmmo))
            End If
        End If
    End Sub
    Private timeToAddSpecialAmmo As Single

    Public MainPerson As Person
    Public ViewingFrustrum As Vector2
    Public Cam As Graphics.Camera
    Private CamTransform As Transform2D
    Private Sub UpdateCam()
        Dim CR As Box = Canvas
        ' The camera is given the canvas padded by 20 units on each side.
        CR.Min -= Vector2.One * 20
        CR.Max += Vector2.One * 20
        CamTransform = Cam.Update(CR, Me.ViewingFrustrum, dT, 0)
    End Sub

    Public Optimizer As Physics.Optimizer.Optimizer
    Public TaskManager As Parallel.TaskManager
    Public Drawer As Drawer
    Public UseDrawDebug As Boolean
    Public Function AnyoneWithCar() As Boolean
        For Each C In Cars
            If C.HasDriver Then Return True
        Next
        Return False
    End Function
    Public Function GetRandomSpecialAmmo() As Weapon.WeaponID
        Dim IDs As Weapon.WeaponID()

        If AnyoneWithCar() Then
            ' Duplicate entries act as weights. With a driver, Rocket is 4 of 6. Without one,
            ' Pistol is 2, Rifle 1, Rocket 4, Freezer 3 and Flamethrower 4, out of 14.
            IDs = {Weapon.WeaponID.Rifle, Weapon.WeaponID.Freezer, Weapon.WeaponID.Rocket, Weapon.WeaponID.Rocket, Weapon.WeaponID.Rocket, Weapon.WeaponID.Rocket}
        Else
            IDs = {Weapon.WeaponID.Pistol, Weapon.WeaponID.Rifle, Weapon.WeaponID.Rocket, Weapon.WeaponID.Freezer, Weapon.WeaponID.Freezer, Weapon.WeaponID.Freezer, Weapon.WeaponID.Flamethrower, Weapon.WeaponID.Flamethrower, Weapon.WeaponID.Flamethrower, Weapon.WeaponID.Flamethrower, Weapon.WeaponID.Pistol, Weapon.WeaponID.Rocket, Weapon.WeaponID.Rocket, Weapon.WeaponID.Rocket}
        End If

        ' Rnd returns a value below 1; the Min clamp keeps the index within the array anyway.
        Dim X As Integer = Math.Geo.Min(System.Math.Floor(Rnd() * IDs.Length), IDs.Length - 1)

        Return IDs(X)
    End Function
    Public Function GetWeaponByID(ByVal ID As Weapon.WeaponID) As Weapon
        ' Maps an ID to the gun instance held by Guns. An ID not listed falls through and returns
        ' Nothing.
        Select Case ID
            Case Weapon.WeaponID.Machingun
                Return Me.Guns.MachineGun
            Case Weapon.WeaponID.Shotgun
                Return Me.Guns.ShotGun
            Case Weapon.WeaponID.Rocket
                Return Me.Guns.RocketLauncher
            Case Weapon.WeaponID.Rifle
                Return Me.Guns.RifleGun
            Case Weapon.WeaponID.Freezer
                Return Me.Guns.FreezerGun
            Case Weapon.WeaponID.Pistol
                Return Me.Guns.PistolGun
            Case Weapon.WeaponID.Flamethrower
                Return Me.Guns.FlameThrower
        End Select
    End Function
    Private CameraTargetPerson As Person
    Public ReadOnly Property CameraPerson As Person
        Get
            Return CameraTargetPerson
        End Get
    End Property
    Private Function GetCammeraTarget(ByVal OriginalTarget As Person) As Vector2
        Dim P As Person = OriginalTarget
        ' In team-master mode the camera switches to the chosen successor once the original person
        ' is dead and the successor is alive.
        If TeamMaster Then
            If Not P.IsLive AndAlso Not IsNothing(NextTeamMaster) AndAlso NextTeamMaster.IsLive Then
                P = NextTeamMaster
            End If
        Else
            If OriginalTarget.ChangeCamTarget AndAlso Not OriginalTarget.IsLive Then
                For X = 0 To Persons.Count - 1
                    ' Later matches overwrite earlier ones, so the last living friend in list
                    ' order is followed.
                    If Persons(X).IsLive AndAlso Persons(X).IsFriend(OriginalTarget.Team) Then P = Persons(X)
                Next
            End If
        End If
        CameraTargetPerson = P

        Cam.DeadTime = CameraTargetPerson.TimeDead * Timing.InverseTimeUnit
        ' Aims at where the target will be after one step of its current velocity.
        Return P.Pos + P.Velocity
    End Function

    Public Sub PlayerKill(ByVal KillerID As Integer, ByVal DeadID As Integer)
        ' A killer ID of -1 means nobody is credited. A frozen victim's kill is credited to
        ' whoever froze it.
        If Not KillerID = -1 Then
            Dim Dead As Person = GetPersonByRagdollID(DeadID)
            If Dead.Freezer.IsFreezed Then
                KillerID = Dead.Freezer.FreezedBy
            End If
            Dim Killer As Person = GetPersonByRagdollID(KillerID)
            Killer.Stats.PlayerKill()
        End If
    End Sub
    Private Sub UpdatePhysics()
        Me.Diag.BeginSomething()
        Dim Steps As Integer
        ' The frame is split into sub-steps. For example, dT 0.6 gives three steps of 0.2, dT 0.4
        ' gives two of 0.2, and 0.3 or less gives one.
        If dT > 0.5 Then
            Steps = 3
        ElseIf dT > 0.3 Then
            Steps = 2
        Else
            Steps = 1
        End If
        Dim stepT As Single = 1 / Steps

        For X = 1 To Steps
            Simulator.Update(dT * stepT)
        Next

        For Each P In Me.Persons
            ' Impulses queued on persons are applied after the simulator steps, and each queue is
            ' drained fully.
            While Not P.ImpulseQueue.Count = 0
                Dim Item As Person.ImpulseApplyer = P.ImpulseQueue.Dequeue
                Item.Apply()
            End While
        Next
        RunOptimizer()
        Me.Diag.EndSomething(Diag.PhysicsTime)
    End Sub
    Public Simulator As FarseerGames.FarseerPhysics.PhysicsSimulator
    Private Sub RunOptimizer()
        Me.Optimizer.UpdateOptimizer(Simulator, Me.Cam)
        Me.Optimizer.BodyDestroyer(Simulator, dT, Me.Cam)
        ' The camera rectangle is widened by 100 on the x axis only for the inactivity and cache
        ' passes.
        Dim CamR As Box = Me.Cam.CameraRectangle
        CamR.Min.X -= 100
        CamR.Max.X += 100
        Me.Optimizer.BodyInactivity(Simulator, dT, CamR)
        Me.Optimizer.BodyCache(Simulator, CamR)
    End Sub

    Public Sub MakeExplosion(ByVal Pos As Vector2, ByVal Force As Single, ByVal KillForce As Single, ByVal RagdollID As Integer)
        ' Every body is pushed away from Pos, with the force applied at the explosion point.
        KillForce = KillForce * 6

        For Each Body In Simulator.BodyList
            Dim Vel As Vector2 = Body.Position - Pos
            ' Bodies closer than 20 get a random push direction of length 20.
            If Vel.Length < 20 Then Vel = Math.Geo.PickRandomDirection * 20
            Dim R As Single = Vel.Length / 3

            ' The force is Vel / max(R², 200) × Force × 5, where R = distance / 3. At distance 30
            ' that is R² = 100, floored to 200, giving 0.75 × Force. At 90 it is 90/900 × 5 = 0.5
            ' × Force.
            Body.ApplyForceAtWorldPoint(Vel / Math.Geo.Max(R * R, 200) * Force * 5, Pos)
        Next
        For Each P In Me.Persons
            If P.IsLive Then
                Dim Difpos As Vector2 = P.Pos - Pos
                If Difpos.Length < 10 Then Difpos = Math.Geo.PickRandomDirection * 10
                If P.ControlType = ControlType.Keyboard Then
                    ' The shake is 10000 / max(distance, 30), so at most about 333; at distance
                    ' 200 it is 50. It is applied even when no damage follows.
                    Me.Cam.BigShake(10000 / Math.Geo.Max(Difpos.Length, 30))
                End If
                ' Damage is the multiplied kill force × 80000 / d². For example, an input kill
                ' force of 1 becomes 6, and at d = 100 that gives 48.
                Dim Force2 As Single = KillForce / ((Difpos.Length * Difpos.Length) / 80000)

                If Force2 * LiveManager.GlobalLiveDamageMul * P.Live.LiveDammageMul > 0.4F Then
                    ' Damage applies only when GetIntersections between the person and the
                    ' explosion finds no world geom.
                    Dim Intersections As List(Of Weapons.Intersection) = Weapons.GunManager.GetIntersections(P.Pos, Pos, Me.World)
                    If Intersections.Count = 0 Then
                        Dim IsLive As Boolean = P.IsLive
                        P.Live.Dammage(Force2)
                        ' A kill is credited only when this blast turned a live person dead, a
                        ' killer is given, and the killer is not friendly to the victim.
                        If IsLive And Not P.Live.IsLive Then
                            If Not RagdollID = -1 Then
                                Dim Killer As Person = GetPersonByRagdollID(RagdollID)
                                If Not P.IsFriend(Killer.Team) Then
                                    PlayerKill(RagdollID, P.Ragdoll.RagdollID)
                                End If
                            End If
                        End If
                        ' The number of blood drops is Force2 × 50, capped at 150.
                        For X As Integer = 1 To Math.Geo.Min(Force2 * 50, 150)
                            Me.Parts.AddBloodDrops(P.Pos, P.Pos - (Pos + Math.Geo.PickRandomDirection * 100))
                        Next
                    End If
                End If
            End If
        Next
    End Sub
    Public Sub DoSoundTest(ByVal ElapsedTime As Single)
        ' Uses the first non-static world geom. First throws InvalidOperationException if there is
        ' none.
        Dim Geom As FarseerGames.FarseerPhysics.Collisions.Geom = (From G In World Where Not G.Body.IsStatic).First
        Dim Pos As Vector2 = Geom.Position
        Dim Velocity As Vector2 = Geom.Body.LinearVelocity
        ' TimeToNext starts at 0, so the first beep plays only after it has been counted below
        ' zero.
        If TimeToNext < 0 Then
            Sound.PlaySound(Grandshot2.Sound.SoundType.Beep, Pos, Velocity)
            TimeToNext = 1
        Else
            TimeToNext -= ElapsedTime
        End If
    End Sub
    Private _AISpeed As Single
    Public Property AISpeed As Single
        Get
            Return _AISpeed
        End Get
        Set(ByVal value As Single)
            _AISpeed = value
        End Set
    End Property
    Private Property Gravity As Vector2
        Get
            If IsNothing(Simulator) Then
                ' Without a simulator, a default gravity is returned; the setter needs a
                ' simulator.
                Return New Vector2(0, 0.35)
            Else
                Return Simulator.Gravity
            End If
        End Get
        Set(ByVal value As Vector2)
            Simulator.Gravity = value
        End Set
    End Property

    Private Sub DrawPersons()
        For Each P In Persons
            ' Persons outside the camera rectangle are skipped entirely, including their weapon
            ' selector and flame glow.
            If Cam.CameraRectangle.IntersectsWith(P.AABB) Then
                Drawer.PersonDrawer(P)
                If P.ControlType = ControlType.Keyboard Then
                    ' The weapon selector is drawn only for keyboard-controlled persons while it
                    ' is still faded in.
                    If P.WeaponSelectorAlpha > 0.02F Then
                        Drawer.WeaponSelectorDrawer(Cam.ToWorldCoordinates(P.WeaponSelectorPos), P.WeaponSelectorAlpha, P.Weapons.Count, P.WeaponSelSelAngle, P.Weapons, P.WeaponSelectorTime)
                    End If
                End If

                If P.Weapon.ID = Weapons.Weapon.WeaponID.Flamethrower Then
                    Drawer.StartDrawingFire()
                    ' The flamethrower glow is two gradient circles 5 units ahead of the gun:
                    ' radius 10 from red to yellow, and radius 5 from yellow to white.
                    Dim Origin As Vector2 = P.GunOrigin + P.GunDirection * 5
                    Dim Color As Vector4 = Drawer.Yellow
                    Dim Color1 = Drawer.SetAlpha(Drawer.Red, 0)
                    Drawer.FillCircle(Origin, 10 * 1, Color1, Color, 8)
                    Color = Drawer.White
                    Color1 = Drawer.SetAlpha(Drawer.Yellow, 0)
                    Drawer.FillCircle(Origin, 5 * 1, Color1, Color, 8)

                    Drawer.StopDrawingFire()
                End If
            End If
        Next
    End Sub
    Private Sub DrawTurrets()
        For Each T In Turrets
            If Cam.CameraRectangle.IntersectsWith(T.AABB) Then
                T.Draw(Drawer)
            End If
        Next
    End Sub
    Private Sub DrawCars()
        For Each Car In Cars
            Drawer.CarDrawer(Car)
        Next
    End Sub
    Private Sub DrawWorld()
        For Each Geom In World
            If Cam.CameraRectangle.IntersectsWith(Geom.AABB) Then
                If Geom.Body.IsStatic Then
                    ' Static geoms are queued and then drawn together inside one static-geom
                    ' batch, after all visible dynamic geoms.
                    StaticGeomQueue.Enqueue(Geom)
                Else
                    Drawer.GeomDrawer(Geom)
                End If
            End If
        Next
        Drawer.StartDrawingStaticGeoms()
        While Not StaticGeomQueue.Count = 0
            Dim Geom As FarseerGames.FarseerPhysics.Collisions.Geom = StaticGeomQueue.Dequeue
            Drawer.GeomDrawer(Geom)
        End While

        Drawer.StopDrawingStaticGeoms()
    End Sub
    Private StaticGeomQueue As Queue(Of FarseerGames.FarseerPhysics.Collisions.Geom)
    Private Sub DrawBullets()
        Dim Bullets As New List(Of Bullet)
        For Each Bullet In Guns.Bullets
            If Cam.CameraRectangle.IntersectsWith(Bullet.LastAABB) Then
                ' Fire bullets are held back and drawn after the others, inside the fire drawing
                ' mode.
                If Bullet.Type = BulletType.Fire Then
                    Bullets.Add(Bullet)
                Else
                    Drawer.BulletDrawer(Bullet)
                End If
            End If
        Next
        Drawer.StartDrawingFire()
        For Each B In Bullets
            Drawer.BulletDrawer(B)
        Next
        Drawer.StopDrawingFire()
    End Sub
    Private Sub DrawSmoke()
        For Each Smoke In Guns.Smoke
            Drawer.SmokeDrawer(Smoke.Value, Cam.CameraRectangle)
        Next
    End Sub
    Private Sub DrawScreen()
        Drawer.ScreenDrawer(Me)
        SubGame.HUDDraw()
        If Person.DeepShit Then
            Drawer.DrawText("Deep shit mode", New Vector2(0, 15), TextType.SmallText, Drawer.White)
        End If
        If GameManager.ShowInfo Then DrawInfo()
    End Sub
    Private Function GetPercentage(ByVal V As Single) As String
        ' For example, 0.256 becomes "26%".
        Return CStr(System.Math.Round(CDbl(V * 100))) & "%"
    End Function
    Private Sub DrawInfo()
        ' Line numbering restarts on each frame, so each info line stacks below the previous one
        ' by one text height.
        DrawInfoLine = 0
        DrawInfo("FPS: " & System.Math.Round(FPS))
        DrawInfo("Loading time: " & System.Math.Round(LoadingStopwatch.ElapsedMilliseconds) / 1000.0F & " secs")
        DrawInfo("Parallel loading: " & PathfinderProcTask.State.ToString & "(" & System.Math.Round(PathfinderProcTask.TaskWatch.ElapsedMilliseconds) / 1000.0F & " secs)")
        ' Each bar is that section's share of the average total frame time.
        DrawInfo("Drawing: ", Me.Diag.DrawTime.Average / Me.Diag.AllTime.Average)
        DrawInfo("Physics: ", Me.Diag.PhysicsTime.Average / Me.Diag.AllTime.Average)
        DrawInfo("Gaming:  ", Me.Diag.GameTime.Average / Me.Diag.AllTime.Average)
    End Sub
    Private Sub DrawInfo(ByVal Info As String)
        Drawer.DrawText(Info, New Vector2(0, Drawer.GetTextHeight(TextType.SmallText) * DrawInfoLine), TextType.SmallText, Drawer.White)
        DrawInfoLine += 1
    End Sub
    Private Sub DrawInfo(ByVal Info As String, ByVal Percentage As Single)
        Dim BoxW As Single = 100
        Dim x As Single = Drawer.GetTextHeight(TextType.SmallText)
        Dim Pos As New Vector2(0, x * Me.DrawInfoLine)
        Drawer.DrawText(Info, Pos, TextType.SmallText, Drawer.White)
        ' A faint 100-wide bar is drawn at x = 100. The bright part is scaled by the percentage,
        ' capped at 1.
        Dim Box As New Box(Pos.X + BoxW, Pos.Y, BoxW, x * 0.9F)
        Drawer.FillRectangle(Box, New Vector4(1, 1, 1, 0.2))

        ' NaN or infinity, such as from a zero total average, draws only the empty bar.
        If Not (Single.IsNaN(Percentage) Or Single.IsInfinity(Percentage)) Then
            Box.Width = Box.Width * Math.Geo.Min(Percentage, 1)
            Drawer.FillRectangle(Box, New Vector4(1, 1, 1, 0.6))
        End If
        DrawInfoLine += 1
    End Sub
    Private Sub DrawParticles(ByVal Parts As IEnumerable(Of Particle))
        Me.Parts.Draw(Drawer, Cam.CameraRectangle, Parts)
    End Sub
    Private Sub DrawGunFire()
        Drawer.StartDrawingBright()
        For Each P In Persons
            ' Each person's muzzle flash is drawn at the gun origin, turned to the gun's angle,
            ' inside the bright drawing mode.
            P.GunFire.Draw(P.GunOrigin, Math.Geo.Angle(P.GunDirection), Drawer)
        Next
        Drawer.StopDrawingBright()
    End Sub
    Private Sub DrawShells()
        For Each Shell In Me.Parts.Shells
            ' A shell is drawn when either of its two end points is inside the camera rectangle.
            If Cam.CameraRectangle.Contains(Shell.P1Pos) Or Cam.CameraRectangle.Contains(Shell.P2Pos) Then
                Drawer.ShellDrawer(Shell)
            End If
        Next
    End Sub
    Public MousePos As Vector2
    Private MyTeam As Integer

    Public Pathfinder As AI.FastPathFinder
    ''' <summary>
    ''' Multiplies the frame time. Update eases it toward 0.2 in bullet time, and lower while the
    ''' main person is dead.
    ''' </summary>
    Public TimeMul As Single

    Public UI As UIConnection
    Public DefaultControls As Grandshot2.UI.Keyboard.KeyboardControls

    Private st As Stopwatch
    Public PersonsTime As Single
    Public CarsTime As Single
    Public BulletTime As Single
    Public ParticleTime As Single

    Private _AdrenalineMulti As Single
    Public Property AdrenalineMulti As Single
        Get
            Return _AdrenalineMulti
        End Get
        Set(value As Single)
            ' Like Difficulty, it is set after the persons exist, so it reaches them too.
            _AdrenalineMulti = value
            For Each P In Persons
                P.Adrenaline.ConsumeMultiplier = value
            Next
        End Set
    End Property

    Public Sound As Grandshot2.Sound.SoundManager
End Class
End Namespace
