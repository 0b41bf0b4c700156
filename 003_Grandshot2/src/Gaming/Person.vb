' Models one fighter as a physics ragdoll steered either by keyboard and mouse or by an attached
' AI object. Update is the per-frame entry. It refreshes health and keeps the ragdoll's alive or
' dead pose in line with it, applies fire damage, and moves the ragdoll. It then runs the gun,
' freezing, bullet time, key shortcuts and the action button (cars, pickups, weapon swaps,
' grabbing), walking and queued bullet impulses. SetWeapon keeps Weapons, the current weapon and
' its slot index in step. GrabObject, GrabJoint and ObjectGrabber together form a pin-joint
' tether, and Car and Car.Driver point at each other while driving. Game is set in the constructor
' and again on every Update, and most methods read it.
Imports MathFramework
Imports Grandshot2.UI
Imports Grandshot2.UI.Keyboard
Imports FarseerGames.FarseerPhysics
Imports FarseerGames.FarseerPhysics.Collisions
Imports FarseerGames.FarseerPhysics.Dynamics
Imports FarseerGames.FarseerPhysics.Factories
Imports Grandshot2.Math
Imports FarseerGames.FarseerPhysics.Mathematics
Imports Grandshot2.Gaming.Weapons
Imports Grandshot2.Gaming.AI
Imports Grandshot2.Physics
Imports Grandshot2.Gaming.Assets
Imports FarseerGames.FarseerPhysics.Dynamics.Joints
Imports Grandshot2.Sound
Imports Grandshot2.Gaming.Effects
Namespace Gaming

    Public Class Person
        Public Const GoreMultiplier As Single = 3

        ''' <summary>
        ''' Position in the game's person list, used to leave this person out when gathering its
        ''' teammates.
        ''' </summary>
        Public Index As Integer
        Public SpecialAI As Boolean
        Public Live As LiveManager
        Public Adrenaline As AdrenalineManager
        Public Freezer As FreezeManager
        ''' <summary>
        ''' Zero while alive; while dead it grows by Stopwatch / 1000 on each Update.
        ''' </summary>
        Public TimeDead As Single
        ''' <summary>
        ''' Team 0 means no allies at all (see IsFriend); any other value makes everyone on the same
        ''' number a friend.
        ''' </summary>
        Public Team As Integer
        Public Stats As PlayerStats
        ''' <summary>
        ''' Passed straight to Ragdoll.MakeWalk; the constructor sets it to 1.
        ''' </summary>
        Public WalkVelMulti As Single
        Public Simulator As PhysicsSimulator

        Public Delegate Sub RagdollDrawer(ByVal Person As Person)
        Public Delegate Sub WeaponPickerDrawer(ByVal Pos As Vector2, ByVal MousePos As Vector2, ByVal Alpha As Single, ByVal Weapons As List(Of Gaming.Weapons.Weapon), ByVal SelectedAngle As Single)


        ''' <summary>
        ''' Reads and writes the LiveManager's flag, so health and this flag never disagree.
        ''' </summary>
        Public Property IsLive() As Boolean
            Get
                Return Live.IsLive
            End Get
            Set(ByVal value As Boolean)
                Live.IsLive = value
            End Set
        End Property

        Public WithEvents Ragdoll As Ragdoll

        ''' <summary>
        ''' Runs when the ragdoll reports a physical hit. Damage is applied only while alive, and
        ''' Killed is true only for the hit that takes the person from alive to dead. The blood
        ''' count is worked out after the damage, so it uses the state after the hit. For example,
        ''' Damage 0.5 with the person still alive gives CInt(0.5 * 8 * 2) = 8, so the loop runs 0
        ''' to 8 and makes 9 drops. If the same hit kills, the factor is 2, giving 3 drops, plus the
        ''' extra burst below.
        ''' </summary>
        Private Sub Ragdoll_PhysicalDammage(ByVal Damage As Single, ByVal Pos As Vector2, ByVal Impulse As Vector2) Handles Ragdoll.PhysicalDammage
            If ControlType = ControlType.Keyboard Then
                Game.Cam.Shake(Damage)
            End If
            Dim Killed As Boolean
            If Live.IsLive Then
                Live.Dammage(Damage)
                ' Parsed as Killed = (Live.IsLive = False), a comparison and not a second
                ' assignment.
                Killed = Live.IsLive = False
            End If
            If IsNothing(Game) = False Then
                For K As Integer = 0 To CInt(Damage * IIf(Me.Live.IsLive, 8, 2) * 2)
                    Game.Parts.AddBloodDrops(Pos, Impulse)
                Next
                If Killed Then
                    ' The killing blow adds 33 more drops flung in random directions at speed 100.
                    For K As Integer = 0 To 32
                        Game.Parts.AddBloodDrops(Pos, Vector2.Normalize(New Vector2(Rnd() - 0.5F, Rnd() - 0.5F)) * 100)
                    Next
                End If

            End If

        End Sub

        ''' <summary>
        ''' Keeps health in line when the ragdoll dies on its own; Update then sees Live.IsLive
        ''' false.
        ''' </summary>
        Private Sub RagdollKilled() Handles Ragdoll.RagdollKilled
            Live.Live = 0
        End Sub

        ''' <summary>
        ''' Refreshed from Ragdoll.Position after every ragdoll update, so it lags the physics by at
        ''' most one step.
        ''' </summary>
        Public Pos As Vector2

        Public ReadOnly Property FeetPos() As Vector2
            Get
                Return Ragdoll.RotGeo.Position
            End Get
        End Property

        Private Function IsPressed(ByVal [Control] As KeyboardControls.ControlsItem) As Boolean
            Return KeyboardControls.IsPressed(UI.Keyboard, [Control])
        End Function

        Public KeyboardControls As KeyboardControls
        Public UI As UIConnection
        Public ControlType As ControlType
        Public Color As Vector3

        Public AI As IArtificialInteligence

        Public Sub SetMarked(ByVal Value As Boolean)
            Ragdoll.SetMarked(Value)
        End Sub

        ''' <summary>
        ''' Builds a new list on each call holding the collision geom and the rotation (feet) geom.
        ''' </summary>
        Public Function GetGameGeoms() As IEnumerable(Of Geom)
            Dim Elements As New List(Of Geom)
            Elements.Add(Ragdoll.ColGeo)
            Elements.Add(Ragdoll.RotGeo)
            Return Elements
        End Function

        Private _AISpeed As Single
        ''' <summary>
        ''' Per-person factor; together with Game.AISpeed it sets how fast ToReflex drains.
        ''' </summary>
        Public Property AISpeed() As Single
            Get
                Return _AISpeed
            End Get
            Set(ByVal value As Single)
                _AISpeed = value
            End Set
        End Property
        ''' <summary>
        ''' Countdown to the next AI decision. UpdateAI lets the AI think only once this reaches
        ''' zero or below.
        ''' </summary>
        Private ToReflex As Single
        ''' <summary>
        ''' AIVelocityDesviation keeps the clamped steering vector before its vertical part is
        ''' damped. GoDirection is what WalkingControl turns into walking and jumping.
        ''' </summary>
        Public AIVelocityDesviation, GoDirection As Vector2
        Private ActionQueue As Queue(Of PersonAction)
        ''' <summary>
        ''' The AI's parent, environment and query objects are set on every call, so they always
        ''' point at the game of the current frame. The fog-of-war grid is created only the first
        ''' time. Between decisions the AI keeps its last Velocity, and this method keeps turning it
        ''' into GoDirection.
        ''' </summary>
        Private Sub UpdateAI(ByVal Game As Game, ByVal dt As Single)
            If IsNothing(AI) = False Then
                AI.Parent = Me
                AI.Enviroment = Game
                AI.Pathfinder = Game.Pathfinder
                AI.CoverQuery = Game.Pathfinder
                AI.MinMaxQuery = Game.Pathfinder
                If IsNothing(AI.Fogwar) Then
                    AI.Fogwar = New FogWar(New Vector2(100, 100), Game.Canvas.Size)
                End If
                ' AI persons refresh PointingLaser only here, at decision time. Keyboard persons
                ' refresh it on every Update.
                If ToReflex <= 0 Then
                    CalculatePointingLaser(Game)
                    AI.Preupdate(dt)
                    ' The next wait is 10 * Rnd * 1.5, a value in [0, 15). With both speed factors
                    ' at 1 and dt = 0.5, the drain is 5 per call, so a wait of 7.5 lasts two
                    ' calls.
                    Me.ToReflex = 10 * (Rnd() * 1.5F)
                    AI.Update(dt)
                Else
                    Me.ToReflex -= dt * 10 * Game.AISpeed * AISpeed
                End If

                Dim PosWeight As Single = 0.05F
                Dim VelMulti As Single = 3.0F

                ' Steers toward the AI's desired velocity. It subtracts 5% of the current velocity
                ' to damp overshoot, adds a small +Y bias, then triples the result. For example,
                ' AI.Velocity (1, 0) and zero current velocity give (3, 0.3).
                Dim v As Vector2 = (AI.Velocity + New Vector2(0, 0.1F) - Velocity * PosWeight) * VelMulti
                Dim Mag As Single = v.Length
                ' Mag is measured before any scaling, so these tests work on the raw vector. (3,
                ' 0.3) has length about 3.015, so it is cut to length 2.5, about (2.487, 0.249). A
                ' raw length below 0.3 becomes zero.
                If Mag > 2.5 Then v *= (2.5 / Mag)
                If Mag < 0.3F Then v *= 0
                ' Halving gives about (1.244, 0.124) in the example, which is stored as the
                ' deviation.
                v *= 0.5F
                AIVelocityDesviation = v
                ' Damping Y to 30% keeps AI jumps weak: in the example Y becomes about 0.037, and
                ' WalkingControl's MakeJump(-Y * 300) then receives about -11.
                v.Y *= 0.3F
                GoDirection = v
                ' Any NaN component coming from the AI's velocity resets both components to zero,
                ' so NaN never reaches walking or jumping.
                If (Single.IsNaN(GoDirection.X) = False) AndAlso (Single.IsNaN(GoDirection.Y) = False) Then
                Else
                    GoDirection = Vector2.Zero
                End If
            Else
                ' The constructor installs an EmptyAI, so this branch runs only if AI has been set
                ' to Nothing.
                GoDirection = Vector2.Zero
            End If
        End Sub

        ''' <summary>
        ''' Team 0 is friend to nobody, not even itself. Any other team counts itself and every
        ''' same-numbered team as friends. For example, Team 2 against 2 gives True, and Team 0
        ''' against 0 gives False.
        ''' </summary>
        Public Function IsFriend(ByVal OtherTeam As Integer) As Boolean
            Return If(Team = 0, False, Team = OtherTeam)
        End Function

        ''' <summary>
        ''' Update calls this when health is positive but the ragdoll isn't posing. The ragdoll is
        ''' revived before the flag is set. InitWeapons then rebuilds all three slots, so a keyboard
        ''' player gets a fresh random special weapon. Freezing, firing intent and fire on the geoms
        ''' are all cleared.
        ''' </summary>
        Public Sub Revive(ByVal Pos As Vector2)
            Ragdoll.Revive(Pos)
            CheckKill = False
            IsLive = True
            AI.Reset()
            Shoting = False
            InitWeapons(Game.Guns)
            Freezer.IsFreezed = False
            Freezer.Value = 0
            Ragdoll.ColGeo.Parameters.OnFire = 0
            Ragdoll.ColGeo.Parameters.OnFire = 0
            For Each k In Ragdoll.Parts.Geoms
                k.Parameters.OnFire = 0
            Next
        End Sub

        ''' <summary>
        ''' Resets GoDirection first, then fills it either from the keys or from UpdateAI. It
        ''' returns only the horizontal part, which Update passes to MakeWalk. Right beats Left and
        ''' Up beats Down when both keys are held. A frozen person gets zero in both axes.
        ''' </summary>
        Public Function WalkingControl(ByVal Game As Game, ByVal dt As Single) As Single
            GoDirection.X = 0
            GoDirection.Y = 0
            Select Case ControlType
                Case ControlType.Keyboard
                    If IsPressed(KeyboardControls.ControlsItem.Right) Then
                        GoDirection.X += 1
                    ElseIf IsPressed(KeyboardControls.ControlsItem.Left) Then
                        GoDirection.X -= 1
                    End If
                    If IsPressed(KeyboardControls.ControlsItem.Up) Then
                        GoDirection.Y -= 1
                    ElseIf IsPressed(KeyboardControls.ControlsItem.Down) Then
                        GoDirection.Y += 1
                    End If
                Case ControlType.AI
                    UpdateAI(Game, dt)
            End Select

            If Freezer.IsFreezed Then GoDirection = Vector2.Zero

            Dim Em As Single = GoDirection.X
            ' A Single used as a condition is True when nonzero. Up (Y = -1) calls MakeJump(300),
            ' and Down (Y = +1) calls MakeJump(-300).
            If GoDirection.Y Then
                Ragdoll.MakeJump(-GoDirection.Y * 300)
            End If
            Return Em
        End Function

        ''' <summary>
        ''' Drives the radial weapon picker while it is visible (alpha above 0.02). A zero-length
        ''' mouse offset falls back to +X so Normalize never sees a zero vector.
        ''' </summary>
        Private Sub CalcWeaponSelector(ByVal dt As Single)
            With Me
                If .WeaponSelectorAlpha > 0.02F Then
                    Dim v As Vector2 = UI.Mouse.Position - .WeaponSelectorPos
                    If v.Length = 0 Then
                        v = Vector2.UnitX
                    Else
                        v = Vector2.Normalize(v)
                    End If
                    ' The pointer angle is shifted by 3π/2 before it is snapped to one of
                    ' Weapons.Count equal slots around the circle.
                    Dim Add As Single = ((PI * 3) / 2)
                    Dim a As Single = Angle(v) - Add
                    ' Rounds the pointer's fraction of a turn to the nearest slot. With 3 weapons
                    ' and a = -π/2, the value is -0.75 * 3 / 3... precisely, -0.25 * 3 = -0.75
                    ' rounds to -1, so Delt = -1/3 and the index is -1. Math.Round uses banker's
                    ' rounding at exact halves.
                    Dim Delt As Double = (System.Math.Round(a / (PI * 2) * .Weapons.Count) / .Weapons.Count)
                    .WeaponSelectorIndex = CInt(Delt * .Weapons.Count)
                    ' Wraps a negative index into range. For -1 with 3 weapons, Ceiling(-1 / -3) =
                    ' 1, so the index becomes -1 + 3 = 2.
                    If (.WeaponSelectorIndex < 0) Then .WeaponSelectorIndex += (.Weapons.Count * System.Math.Ceiling(CDbl(.WeaponSelectorIndex) / -.Weapons.Count))
                    Dim SlotAngle As Single = CSng((Delt * (PI * 2)) + Add)
                    a += Add
                    ' Moves the drawn pointer halfway from the raw mouse angle toward the snapped
                    ' slot's angle, so it visibly leans into the chosen slot.
                    a = SlotAngle + (a - SlotAngle) * 0.5F
                    v = New Vector2(CSng(System.Math.Cos(a)), CSng(System.Math.Sin(a)))
                    ' Each call moves the stored direction halfway toward the new target,
                    ' smoothing the pointer over several frames. WeaponSelSelAngle is its
                    ' resulting angle.
                    .WeaponSelectorAngle = Vector2.Lerp(Vector2.Normalize(.WeaponSelectorAngle), v, 0.5)
                    a = Angle(.WeaponSelectorAngle)
                    .WeaponSelSelAngle = a
                    WeaponSelectorTime += dt
                Else
                    WeaponSelectorTime = 0
                End If
            End With
        End Sub

        ''' <summary>
        ''' Called for keyboard persons from UpdateActions. F measures how far the mouse has moved
        ''' from the picker center: 0 within 15 units and 1 beyond 30. For example, 22.5 units gives
        ''' (22.5 - 15) / 15 = 0.5.
        ''' </summary>
        Public Sub UpdateWeaponKeyboard(ByVal dt As Single)
            CalcWeaponSelector(dt)
            If IsLive Then
                Dim l As Vector2 = (WeaponSelectorPos - UI.Mouse.Position)
                Dim F As Single = Min(Max(((l.Length - 15) / 15), 0), 1)
                ' Once F exceeds 0.99 during a press, the flag latches to -1 and F stays at 1 for
                ' the rest of that press, even if the mouse moves back.
                If F > 0.99 Then
                    WeaponSelReachedRadius = -1
                End If
                If WeaponSelReachedRadius Then
                    F = 1
                End If
                If UI.Mouse.RightButton Or UI.Mouse.MiddleButton Then
                    ' On the first frame of a right or middle press, the picker is centered on the
                    ' mouse, starts hidden and clears the latch. While held, alpha moves 40% of
                    ' the way toward F each frame.
                    If Not OnRightButton Then
                        WeaponSelectorPos = UI.Mouse.Position
                        F = 0
                        OnRightButton = True
                        WeaponSelReachedRadius = 0
                    End If
                    WeaponSelectorAlpha = Lerp(WeaponSelectorAlpha, F, 0.4!)
                Else
                    If OnRightButton Then
                        ' On release, a weapon is picked if the radius was reached or the mouse
                        ' ended more than 15.75 units out (F > 0.05). CInt(True) is -1 in VB, so
                        ' the Or is nonzero whenever either condition holds.
                        If WeaponSelReachedRadius Or CInt(F > 0.05) Then
                            SetWeapon(Weapons(WeaponSelectorIndex), WeaponSelectorIndex)
                        End If
                        OnRightButton = False
                    End If
                    WeaponSelectorAlpha = Lerp(WeaponSelectorAlpha, 0!, 0.4!)
                End If
            Else
                WeaponSelectorAlpha = 0
            End If
        End Sub

        Public WeaponSelectorAlpha As Single, WeaponSelectorTime As Single
        Public WeaponSelectorPos As Vector2
        Public WeaponSelectorAngle As Vector2
        Public WeaponSelectorIndex As Integer
        Public WeaponSelSelAngle As Single
        Public OnRightButton As Boolean
        ''' <summary>
        ''' A Single used as a flag: -1 once the picker radius was reached during the current press,
        ''' 0 otherwise.
        ''' </summary>
        Public WeaponSelReachedRadius As Single

        ''' <summary>
        ''' While set, Car.Driver points back to this person. Every place that clears one side here
        ''' clears the other side too.
        ''' </summary>
        Public Car As Car
        Public GrabObject As Geom
        ''' <summary>
        ''' Static one-by-one body that the grabbed object is pinned to. Update moves it to the hand
        ''' each frame, so the object trails the hand.
        ''' </summary>
        Private ObjectGrabber As Body
        Public GrabJoint As PinJoint

        ''' <summary>
        ''' The action is edge-triggered for keyboard persons (pressed now but not on the last
        ''' call); AI persons pass their request in Grab. Priority goes as follows. While driving,
        ''' the action exits the car. While holding an object, it drops the object with zero
        ''' velocity. Otherwise it tries, in order: a free car, a weapon crate, a swap with a nearby
        ''' teammate (keyboard only), then a loose world object. Each step runs only if the ones
        ''' before it found nothing.
        ''' </summary>
        Public Sub UpdateActions(ByVal Enviroment As Game, ByVal Grab As Boolean, ByVal dt As Single)
            Dim AG As Boolean
            If ControlType = ControlType.Keyboard Then
                UpdateWeaponKeyboard(dt)
                AG = IsPressed(KeyboardControls.ControlsItem.Action) AndAlso (KeyboardControls.LastState(KeyboardControls.ControlsItem.Action) = False)
                KeyboardControls.LastState(KeyboardControls.ControlsItem.Action) = IsPressed(KeyboardControls.ControlsItem.Action)
            Else
                AG = Grab
            End If

            If AG Then
                If IsNothing(Car) Then
                    If IsNothing(GrabObject) Then
                        ' Reach limit for cars and world objects. Only a successful car grab
                        ' lowers it, and that skips the world search, so objects are always tested
                        ' against 50.
                        Dim Dis As Single = 50
                        Dim HasGrabbed As Boolean = False
                        For Each c In Enviroment.Cars
                            If IsNothing(c.Driver) Then
                                ' Measures from both the body position and the feet, whichever is
                                ' closer.
                                Dim L As Single = Min(c.Distance(Pos), c.Distance(Ragdoll.RotGeo.Position))
                                If (L < Dis) Then
                                    Dis = L
                                    ' When a closer free car turns up later in the loop, the
                                    ' earlier one is released, so only the nearest car within
                                    ' reach ends up with this person as driver.
                                    If Not IsNothing(Car) Then Car.Driver = Nothing
                                    Car = c
                                    Car.Driver = Me
                                    HasGrabbed = True
                                End If
                                If HasGrabbed Then
                                    Ragdoll.PosingSimulationEnabled = False
                                End If
                            End If
                        Next

                        If HasGrabbed = False Then
                            ' Crates that carry a weapon and are within 140. SetWeapon(2) first
                            ' makes slot 2 current, so a new gun always replaces the special slot.
                            ' A gun of the current type instead adds its TotalBullets to the held
                            ' one. The loop carries on, so one press can take several crates.
                            For Each k In Game.Ammo.Ammo
                                If k.Weapon <> Weapon.WeaponID.None Then
                                    If Not k.HasGrabbed Then
                                        Dim Diff As Vector2 = Pos - k.Position
                                        Dim Len As Single = Diff.Length
                                        If (Len < 140) Then
                                            SetWeapon(2)
                                            k.HasGrabbed = True
                                            HasGrabbed = True
                                            Dim G As Weapon = Game.GetWeaponByID(k.Weapon)
                                            If G.ID <> Weapon.ID Then
                                                SetWeapon(G, ActualWeaponIndex)
                                            Else
                                                Weapon.TotalBullets += G.TotalBullets
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If

                        If HasGrabbed = False Then
                            If ControlType = ControlType.Keyboard Then
                                ' Each nearby teammate (within 50, excluding this person) trades
                                ' current weapons with this one, and each side keeps its own slot
                                ' index.
                                For Each P In (From Person In Game.Persons Where Person.IsFriend(Team) AndAlso (Person.Index <> Index) Select Person)
                                    Dim Dif As Vector2 = P.Pos - Pos
                                    If Dif.Length < 50 Then
                                        Dim Re As Weapon = P.Weapon
                                        P.SetWeapon(Weapon, P.ActualWeaponIndex)
                                        SetWeapon(Re, ActualWeaponIndex)
                                    End If
                                Next
                            End If
                        End If

                        If HasGrabbed = False Then
                            ' Takes the first non-static, ungrabbed object within reach, not the
                            ' nearest one. Its body is pinned to ObjectGrabber with zero offsets
                            ' on both ends, after the grabber is placed on the object.
                            For Each O In Enviroment.World
                                If O.Body.IsStatic = False Then
                                    If O.Grabbed = False Then
                                        Dim Dis2 As Single = Min(O.GetNearestDistance(Ragdoll.Position - O.Position), O.GetNearestDistance(Ragdoll.RotGeo.Position - O.Position))
                                        If Dis2 < Dis Then
                                            GrabObject = O
                                            O.Grabbed = True
                                            ObjectGrabber.Position = O.Body.Position
                                            GrabJoint = JointFactory.Instance.CreatePinJoint(Simulator, O.Body, Vector2.Zero, ObjectGrabber, Vector2.Zero)
                                            HasGrabbed = True
                                            Exit For
                                        End If
                                    End If
                                End If
                            Next
                        End If
                        If HasGrabbed = False Then
                        End If
                    Else
                        ShotGrabbedObject(Vector2.Zero, Enviroment)
                    End If
                Else
                    ' Leaving a car places the pose 200 units toward -Y, the direction Up uses in
                    ' WalkingControl. It stops the ragdoll, unlinks both sides and gives walking
                    ' back to the posing simulation.
                    Ragdoll.SetPosingPosition(Pos + New Vector2(0, -200))
                    Ragdoll.StopMoving()
                    Car.Driver = Nothing
                    Car = Nothing
                    Ragdoll.PosingSimulationEnabled = True
                End If
            End If
            ' While driving, the pose is pinned 40 units along +Y from the car's box center on
            ' every call, and walking stays disabled.
            If Not IsNothing(Car) Then
                Ragdoll.PosingSimulationEnabled = False
                Ragdoll.SetPosingPosition(Car.AABB.Center + New Vector2(0, 40))
            End If
        End Sub

        Public ReadOnly Property HasCar() As Boolean
            Get
                Return Not IsNothing(Car)
            End Get
        End Property

        Public ReadOnly Property GunOrigin() As Vector2
            Get
                Return Ragdoll.PointingArmEnd
            End Get
        End Property

        ''' <summary>
        ''' Points from the pointing arm's body center to the arm's end.
        ''' </summary>
        Public ReadOnly Property GunDirection() As Vector2
            Get
                Return Vector2.Normalize(Ragdoll.PointingArmEnd - Ragdoll.PointingArm.Body.Position)
            End Get
        End Property

        Private _Weapon As Weapon

        Public ReadOnly Property Weapon() As Weapon
            Get
                Return _Weapon
            End Get
        End Property

        ''' <summary>
        ''' Slot in Weapons of the current weapon; SetWeapon is the only writer.
        ''' </summary>
        Private ActualWeaponIndex As Integer

        Private SpecialWeapon As Weapon.WeaponID
        Public Weapons As List(Of Gaming.Weapons.Weapon)
        ''' <summary>
        ''' Fills three slots. Slot 0 is the default gun and slot 1 the shotgun. Slot 2 is a random
        ''' special weapon for keyboard persons, or for everyone when DeepShit is set; AI persons
        ''' otherwise get the machine gun. Each weapon gets this ragdoll's collision group and
        ''' ragdoll ID, and slot 1 becomes current. It reads the Game field, so Game must be set
        ''' before the first call.
        ''' </summary>
        Private Sub InitWeapons(ByVal Guns As GunManager)
            If IsNothing(Weapons) Then
                Weapons = New List(Of Gaming.Weapons.Weapon)
            Else
                Weapons.Clear()
            End If
            Weapons.Add(Guns.DefaultGun)
            Weapons.Add(Guns.ShotGun)
            If ControlType = Gaming.ControlType.Keyboard Or DeepShit Then
                Weapons.Add(Game.GetWeaponByID(Game.GetRandomSpecialAmmo))
            Else
                Weapons.Add(Game.GetWeaponByID(Weapon.WeaponID.Machingun))
            End If
            For K As Integer = 0 To Weapons.Count - 1
                Weapons(K).ColGroup = Ragdoll.Parts.CollisionGroup
                Weapons(K).RagdollID = Ragdoll.RagdollID
            Next
            SetWeapon(Weapons(1), 1)
        End Sub

        Public Sub SetWeapon(ByVal Index As Integer)
            SetWeapon(Weapons(Index), Index)
        End Sub

        ''' <summary>
        ''' The weapon passed in overwrites whatever was in that slot. _Weapon, the list entry and
        ''' ActualWeaponIndex are all updated together.
        ''' </summary>
        Public Sub SetWeapon(ByVal W As Weapon, ByVal Index As Integer)
            Me._Weapon = W
            Weapons(Index) = W
            ActualWeaponIndex = Index
        End Sub

        ''' <summary>
        ''' Only throws a held object. Gun fire goes through Shoting and UpdateGun.
        ''' </summary>
        Public Sub Shot(ByVal Enviroment As Game)
            If Not IsNothing(GrabObject) Then
                ShotGrabbedObject(ProjectileVelocity, Enviroment)
            Else

            End If
        End Sub

        ''' <summary>
        ''' The aim offset scaled by 1/30, and the setter does the reverse. For example, an aiming
        ''' point 300 units right of the origin reads as (10, 0), and setting (10, 0) puts it back
        ''' there.
        ''' </summary>
        Public Property ProjectileVelocity() As Vector2
            Get
                Return (Ragdoll.AimingPoint - Ragdoll.AimingOrigin) * (1 / 30)
            End Get
            Set(ByVal value As Vector2)
                Ragdoll.AimingPoint = Ragdoll.AimingOrigin + (value * 30)
            End Set
        End Property

        ''' <summary>
        ''' While driving, the car's box stands in for the person's box.
        ''' </summary>
        Public ReadOnly Property AABB() As FarseerGames.FarseerPhysics.Collisions.AABB
            Get
                Return If(IsNothing(Car), Ragdoll.AABB, New FarseerGames.FarseerPhysics.Collisions.AABB(Car.AABB.Min, Car.AABB.Max))
            End Get
        End Property

        ''' <summary>
        ''' Zero whenever the ragdoll isn't posing. While driving it is the car body's velocity.
        ''' </summary>
        Public ReadOnly Property Velocity() As Vector2
            Get
                If Ragdoll.IsPosing Then
                    If IsNothing(Car) Then
                        Return Ragdoll.ColGeo.Body.LinearVelocity
                    Else
                        Return Car.Geom.Body.LinearVelocity
                    End If
                Else
                    Return Vector2.Zero
                End If
            End Get
        End Property

        ''' <summary>
        ''' Turns the gun direction by a uniform random angle in ±AngleRand / 2.
        ''' </summary>
        Private Function GetBulletDirection() As Vector2
            Dim Ang As Single = Angle(GunDirection)
            Ang += ((Rnd() - 0.5F) * (Weapon.AngleRand))
            Dim V As New Vector2(CSng(System.Math.Cos(Ang)), CSng(System.Math.Sin(Ang)))
            Return V
        End Function

        Public ReadOnly Property AngleVector() As Vector2
            Get
                Return Vector2.Normalize(Ragdoll.AimingPoint - Ragdoll.Position)
            End Get
        End Property

        ''' <summary>
        ''' A ReadOnly function left unassigned returns False, so this is False whenever nothing is
        ''' held.
        ''' </summary>
        Public ReadOnly Property ThrowingProjectile() As Boolean
            Get
                If Not IsNothing(GrabObject) Then
                    ThrowingProjectile = True
                End If
            End Get
        End Property

        ''' <summary>
        ''' The arm's position plus half the offset from the ragdoll center to the arm body; the
        ''' tether is moved here each frame.
        ''' </summary>
        Public ReadOnly Property ProjectileInitialPosition() As Vector2
            Get
                Return Ragdoll.PointingArm.Position + (Ragdoll.PointingArm.Body.Position - Ragdoll.Position) * 0.5F
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing when no object is held.
        ''' </summary>
        Public ReadOnly Property ProjectileGeom() As Geom
            Get
                If Not IsNothing(GrabObject) Then
                    ProjectileGeom = GrabObject
                End If
            End Get
        End Property

        ''' <summary>
        ''' Undoes a grab and does nothing when nothing is held. The joint is disabled and removed,
        ''' collision comes back with group 0, and all motion and pending forces are cleared. The
        ''' launch velocity is then queued in ImpulseQueue instead of being set here. If the object
        ''' is a part of some ragdoll, that person's joint break points are set.
        ''' </summary>
        Public Sub ShotGrabbedObject(ByVal Vel As Vector2, ByVal Enviroment As Game)
            If Not IsNothing(GrabObject) Then
                GrabJoint.Enabled = False
                Simulator.Remove(GrabJoint)
                GrabObject.CollisionEnabled = True
                GrabObject.Grabbed = False
                GrabObject.CollisionGroup = 0
                GrabObject.Parameters.Inactivity = True
                GrabObject.Body.LinearVelocity = Vector2.Zero
                GrabObject.Body.ClearForce()
                GrabObject.Body.ClearImpulse()
                GrabObject.Body.ClearTorque()
                ImpulseQueue.Enqueue(New ImpulseApplyer(GrabObject.Body, Vel))
                If GrabObject.Parameters.ragdoll <> -1 Then
                    Dim P As Person = Enviroment.GetPersonByRagdollID(GrabObject.Parameters.ragdoll)
                    P.Ragdoll.Parts.SetJointBreakPoints()
                End If
                GrabJoint = Nothing
                GrabObject = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Ignored when Space is the fire key. A left press starts firing, unless an object is
        ''' held, and always throws the held object at ProjectileVelocity.
        ''' </summary>
        Public Sub MouseDown(ByVal Button As Mouse.MouseButton)
            If Not Game.UseSpaceForShooting Then
                If Button = Mouse.MouseButton.Left Then
                    If Not ThrowingProjectile Then Shoting = True
                    Shot(LastEnviroment)
                End If
            End If
        End Sub

        Public Sub MouseUp(ByVal Button As Mouse.MouseButton)
            ' Any button release stops firing, not just the left one.
            If Not Game.UseSpaceForShooting Then Shoting = False
        End Sub

        ''' <summary>
        ''' Firing intent only. UpdateGun filters it through car, suppression and AI rules into
        ''' Weapon.Shotting.
        ''' </summary>
        Public Shoting As Boolean
        Public ImpulseQueue As Queue(Of ImpulseApplyer)
        Public SupressFire As Boolean
        ''' <summary>
        ''' Countdown used to pace AI persons with click guns; ClickerTime is what it resets to.
        ''' </summary>
        Public timeToClickShoot As Single
        Public ClickerTime As Single
        Public FlamethrowerSound As ComplexSound
        Private TimeToGunFlame As Single

        ''' <summary>
        ''' Updates the gun-fire effect, then aims the weapon from the arm. Firing is allowed only
        ''' outside a car and when fire isn't suppressed. AI persons get further filters before the
        ''' weapon updates. Dead persons never fire.
        ''' </summary>
        Public Sub UpdateGun(ByVal dt As Single)

            UpdateGunFire(dt)

            If IsLive Then
                Weapon.Origin = GunOrigin
                Weapon.Direction = GunDirection
                Weapon.Shotting = Shoting And IsNothing(Car) And (SupressFire = False)
                If Me.ControlType = ControlType.AI Then
                    If Freezer.IsFreezed Then Weapon.Shotting = False
                    ' An AI click gun fires on one call, then waits. With ClickerTime 10 and dt 1,
                    ' the timer runs from 10 down to -1 over 11 calls and fires on the 12th. The
                    ' timer counts down whether or not the AI wants to fire.
                    If Weapon.ClickerGun Then
                        Dim PastState As Boolean = Weapon.Shotting
                        Weapon.Shotting = False
                        If timeToClickShoot < 0 Then
                            Weapon.Shotting = PastState
                            timeToClickShoot = ClickerTime
                        Else
                            timeToClickShoot -= dt
                        End If
                    End If
                    If Weapon.Shotting Then
                        ' Precision weapons cast a ray 10000 long and check the nearest hit. A hit
                        ' that is neither a car nor a ragdoll holds fire, and so does a teammate
                        ' or a dead person. Car hits, and rays that hit nothing, leave firing as
                        ' it is.
                        If Weapon.IsPrecisionWeapon Then
                            Dim L As List(Of Intersection) = GunManager.GetIntersections(GunOrigin, GunOrigin + (GunDirection * 10000), Game.GetVisibleGeoms)
                            If L.Count > 0 Then
                                L.Sort(Function(X, Y) X.Distance.CompareTo(Y.Distance))
                                If L(0).Geom.Parameters.Car = -1 Then
                                    If L(0).Geom.Parameters.ragdoll = -1 Then
                                        Weapon.Shotting = False
                                    Else
                                        Dim M As Person = Game.GetPersonByRagdollID(L(0).Geom.Parameters.Ragdoll)
                                        If M.IsFriend(Team) Or (M.IsLive = False) Then
                                            Weapon.Shotting = False
                                        End If
                                    End If
                                End If
                            Else

                            End If
                        Else
                            If Weapon.Bullet.BulletType = BulletType.Rocket Then
                                ' A rocket aimed at a point within 600 of itself is held while
                                ' health is above 0.1.
                                Dim D As Single = (PointingLaser - Pos).Length
                                If (D < 600) AndAlso (Live.TotalLive > 0.1F) Then
                                    Weapon.Shotting = False
                                End If
                                Dim X As Integer = 0
                                Dim Y As Integer = 0
                                For Each e In Game.Persons
                                    If e.IsFriend(Me.Team) = False Then
                                        D = (PointingLaser - e.Pos).Length
                                        ' The AI fires rockets only when more enemies are within
                                        ' 300 units of the aimed point than friends within 450, and
                                        ' a point under 600 units away stays vetoed.
                                        ' For a nonzero team, this fighter counts among the
                                        ' friends.
                                        If D < 300 Then
                                            X += 1
                                        End If
                                    End If
                                Next
                                For Each e In Game.Persons
                                    If e.IsFriend(Me.Team) Then
                                        D = (PointingLaser - e.Pos).Length
                                        If D < 450 Then
                                            Y += 1
                                        End If
                                    End If
                                Next
                                Weapon.Shotting = Weapon.Shotting AndAlso X > Y
                            End If
                        End If
                    End If
                End If
            Else
                Weapon.Shotting = False
            End If

            ' The looping flame sound plays only while the flamethrower fires with rounds in the
            ' charger.
            If Weapon.ID = Weapon.WeaponID.Flamethrower Then
                FlamethrowerSound.Active = Weapon.Shotting And (Weapon.BulletsInCharger > 0)
            Else
                FlamethrowerSound.Active = False
            End If

            If IsLive Then
                Dim Recover As Single
                ' For keyboard persons, a True result shakes the camera by Recover. The freeze
                ' state is passed along too.
                If Weapon.Update(dt, Ragdoll.Parts.CollisionGroup, Ragdoll.RagdollID, Team, Recover, ControlType = Gaming.ControlType.Keyboard, GunFire, Freezer.IsFreezed) Then
                    If ControlType = ControlType.Keyboard Then
                        Game.Cam.Shake(Recover)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Run each frame for the keyboard person. Every non-friend within 320 is reported to each
        ''' teammate except this person. For team 0 the teammate list is always empty, so nobody is
        ''' told.
        ''' </summary>
        Public Sub UpdateTeamInformation(ByVal Game As Game)
            For Each P In Game.Persons
                If IsFriend(P.Team) = False Then
                    Dim L As Vector2 = P.Pos - Pos
                    If L.Length < 320 Then
                        Dim AP As IEnumerable(Of Person) = From Person In Game.Persons Where Person.IsFriend(Team) AndAlso (Person.Index <> Index) Select Person
                        For Each K In AP
                            K.AI.InformEnemPos(P, P.Pos)
                        Next
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Queues 21 bullet impulses between random points within Force of Pos on each axis, each
        ''' pushing along V2 - V. It also disables every ragdoll joint and throws 105 blood drops.
        ''' PlayerHasKilled calls it with Force 1 when a frozen body shatters.
        ''' </summary>
        Public Sub Explode(ByVal Force As Single)
            For K = 0 To 20
                Dim V As Vector2 = New Vector2(Rnd() * 2 - 1, Rnd() * 2 - 1) * Force
                Dim V2 As Vector2 = New Vector2(Rnd() * 2 - 1, Rnd() * 2 - 1) * Force
                BulletImpulses.Enqueue(New BulletImpulse(Pos + V, Pos + V2, V2 - V))
                For Each Joint As Joint In Ragdoll.Parts.Joints
                    Joint.Enabled = False
                Next
                For KK = 1 To 5
                    Game.Parts.AddBloodDrops(Pos, PickRandomDirection())
                Next
            Next
        End Sub

        ''' <summary>
        ''' Adds Impulse straight to the body's velocity, so it is a velocity change rather than a
        ''' force.
        ''' </summary>
        Public Structure ImpulseApplyer
            Public G As Body
            Public Impulse As Vector2

            Public Sub New(ByVal G As Body, ByVal Impulse As Vector2)
                Me.G = G
                Me.Impulse = Impulse
            End Sub

            Public Sub Apply()
                G.LinearVelocity += Impulse
            End Sub

        End Structure
        Public Structure BulletImpulse
            Public P1 As Vector2
            Public P2 As Vector2
            Public Force As Vector2

            Public Sub New(ByVal P1 As Vector2, ByVal P2 As Vector2, ByVal Force As Vector2)
                Me.P1 = P1
                Me.P2 = P2
                Me.Force = Force
            End Sub

            ''' <summary>
            ''' Casts P1 to P2 against the ragdoll's own geoms only and pushes the first geom hit at
            ''' the hit point. A miss does nothing.
            ''' </summary>
            Public Sub Apply(ByVal Parts As RagdollParts)
                Dim L As List(Of Intersection) = GunManager.GetIntersections(P1, P2, Parts.Geoms)
                If L.Count > 0 Then
                    L.Sort(AddressOf GunManager.CompareIntersections)
                    Dim G As Geom = L(0).Geom
                    G.Body.ApplyForceAtWorldPoint(Force, L(0).Pos)
                End If
            End Sub
        End Structure

        ''' <summary>
        ''' Reassigned at the start of every Update; the constructor sets it first because
        ''' InitWeapons needs it.
        ''' </summary>
        Public Game As Game

        Private Sub UpdateGunFire(ByVal dt As Single)
            GunFire.Update(dt)
        End Sub

        ''' <summary>
        ''' Feeds whether the weapon is firing into the freeze meter. It freezes or unfreezes the
        ''' ragdoll only when the two states differ, so each change happens once. The ice-crack
        ''' sound plays only for keyboard persons.
        ''' </summary>
        Private Sub UpdateFreezer(ByVal dt As Single)
            Freezer.Update(dt, Weapon.Shotting)
            If Freezer.IsFreezed And (Not Ragdoll.IsFreezed) Then
                Ragdoll.Freeze()
                If Me.ControlType = ControlType.Keyboard Then
                    Game.Sound.PlaySound(SoundType.IceCrack)
                End If
            End If
            If (Not Freezer.IsFreezed) And Ragdoll.IsFreezed Then
                Ragdoll.Unfreeze()
            End If
        End Sub

        ''' <summary>
        ''' Game of the latest Update, used by MouseDown when it throws.
        ''' </summary>
        Private LastEnviroment As Game

        ''' <summary>
        ''' Casts a ray 100000 long along the gun that skips this person's own ragdoll, and keeps
        ''' the nearest hit point and geom. On a miss it keeps the far end and Nothing.
        ''' </summary>
        Private Sub CalculatePointingLaser(ByVal Enviroment As Game)
            Dim L As List(Of Intersection) = Enviroment.Guns.GetIntersections(Ragdoll.RagdollID, GunOrigin, GunOrigin + (GunDirection * 100000), Enviroment.GetVisibleGeoms)
            L.Sort(Function(X, Y) X.Distance.CompareTo(Y.Distance))
            If L.Count > 0 Then
                PointingLaser = L(0).Pos
                PointingGeom = L(0).Geom
            Else
                PointingLaser = GunOrigin + (GunDirection * 100000)
                PointingGeom = Nothing
            End If
        End Sub
        Private PastSuicide As Boolean
        Public ChangeCamTarget As Boolean
        Public BulletImpulses As Queue(Of BulletImpulse)

        Public GunFire As GunFire

        ''' <summary>
        ''' Toggled by the Special key and forced off when dead or out of adrenaline;
        ''' Adrenaline.Update reads it each frame.
        ''' </summary>
        Public OnBulletTime As Boolean
        Public CheckKill As Boolean
        ''' <summary>
        ''' Ragdoll ID of whoever's ground fire last reached the feet; it gets the credit if burning
        ''' kills.
        ''' </summary>
        Public OnFireByID As Integer
        Public PointingLaser As Vector2
        Public PointingGeom As Geom
        ''' <summary>
        ''' The order matters. Health updates first and is paused while frozen. The ragdoll is then
        ''' revived at the current Pos or killed to match health. Fire damage follows, then the
        ''' ragdoll step refreshes Pos for everything after it. Gun, freezing and adrenaline come
        ''' next, then keyboard shortcuts, actions and walking, and finally queued impulses and ammo
        ''' pickup.
        ''' </summary>
        Public Sub Update(ByVal Enviroment As Game, ByVal dt As Single, ByVal Stopwatch As Single)
            LastEnviroment = Enviroment
            Game = Enviroment
            If ControlType = Gaming.ControlType.Keyboard Then
                CalculatePointingLaser(Enviroment)
            End If
            Live.Update(dt, Not Freezer.IsFreezed)

            If Live.IsLive And (Ragdoll.IsPosing = False) Then
                Revive(Pos)
            ElseIf (Live.IsLive = False And Ragdoll.IsPosing) Then
                Ragdoll.Kill()
            End If

            If Live.IsLive Then
                TimeDead = 0
            Else
                TimeDead += Stopwatch / 1000
                ' A dead person drops any held object on every call, with zero velocity.
                ShotGrabbedObject(Vector2.Zero, Enviroment)
            End If


            ' The flag is cleared as it is read, so PlayerHasKilled runs once per death.
            If Live.HasKilledFlag Then
                Live.HasKilledFlag = False
                PlayerHasKilled()
            End If

            FlamethrowerSound.Update(dt, Pos, Velocity, Game.Sound)
            If Live.IsLive Then
                Dim Dead As Boolean = False
                ' A ground fire left by a flamethrower sets alight the feet that come within 5 of it,
                ' where its flames start, on behalf of the shooter.
                For Each F In Game.Parts.Particles
                    If F.Type = Effects.ParticleType.SmallFireEmiter AndAlso Ragdoll.RotGeo.GetNearestDistance(F.Pos - Ragdoll.RotGeo.Position) < 5 Then
                        ' Each emitter in range adds 5 to the feet's fire value per call, capped
                        ' at 1000.
                        Ragdoll.RotGeo.Parameters.OnFire = Min(Ragdoll.RotGeo.Parameters.OnFire + 5, 1000)
                        OnFireByID = F.RagdollID
                    End If
                Next
                ' Each burning geom costs dt * 0.01 health per call. Dead becomes true if either
                ' call reports death, and the kill then goes to OnFireByID.
                If Ragdoll.ColGeo.Parameters.OnFire > 0 Then
                    Dead = Live.Dammage(dt * 0.01F)
                End If
                If Ragdoll.RotGeo.Parameters.OnFire > 0 Then
                    Dead = Dead Or Live.Dammage(dt * 0.01F)
                End If
                If Dead Then
                    Me.Game.PlayerKill(OnFireByID, Ragdoll.RagdollID)
                End If
            End If
            ' Stepped with the world's gravity, and Pos is copied right after so the gun and
            ' actions use this frame's position.
            Ragdoll.Update(dt, Enviroment.Simulator.Gravity)
            Pos = Ragdoll.Position

            UpdateGun(dt)
            UpdateFreezer(dt)
            Adrenaline.Update(dt, OnBulletTime)
            If ControlType = ControlType.Keyboard Then
                If KeyboardControls.HasBeenPressed(UI.Keyboard, KeyboardControls.ControlsItem.Special) Then
                    OnBulletTime = Not OnBulletTime
                    If Live.IsLive AndAlso Adrenaline.HasAny Then
                    End If
                End If
                ' Whatever the toggle did, bullet time stays on only while alive and holding
                ' adrenaline.
                OnBulletTime = OnBulletTime And Live.IsLive And Adrenaline.HasAny

                ' When Space isn't the fire key, Space is a second reload key.
                If KeyboardControls.HasBeenPressed(UI.Keyboard, KeyboardControls.ControlsItem.SecondaryReload) Then Weapon.Reload()

                If Game.UseSpaceForShooting Then
                    Shoting = KeyboardControls.IsPressed(UI.Keyboard, KeyboardControls.ControlsItem.Space)
                Else
                    If KeyboardControls.HasBeenPressed(UI.Keyboard, KeyboardControls.ControlsItem.Space) Then Weapon.Reload()
                End If

                ' Keys 1 to 3 pick slots 0 to 2.
                If KeyboardControls.HasBeenPressed(UI.Keyboard, KeyboardControls.ControlsItem.D1) Then SetWeapon(0)
                If KeyboardControls.HasBeenPressed(UI.Keyboard, KeyboardControls.ControlsItem.D2) Then SetWeapon(1)
                If KeyboardControls.HasBeenPressed(UI.Keyboard, KeyboardControls.ControlsItem.D3) Then SetWeapon(2)

            End If


            If (Live.IsLive) Then
                If ControlType = Gaming.ControlType.Keyboard Then UpdateTeamInformation(Enviroment)
                If Ragdoll.IsPosing Then
                    ' Actions and walking happen only while the ragdoll is posing. DoAction is
                    ' cleared right after, so one AI request triggers one action.
                    UpdateActions(Enviroment, AI.DoAction, dt)
                    AI.DoAction = False
                    Dim f As Single = WalkingControl(Enviroment, dt)
                    If Me.ControlType = Gaming.ControlType.Keyboard Then
                        Ragdoll.AimingPoint = Game.MousePos
                    End If
                    ' Posing simulation is off while driving, so walking is skipped in a car.
                    If Ragdoll.PosingSimulationEnabled Then
                        Ragdoll.MakeWalk(f, dt, WalkVelMulti)
                    End If
                    ' Keeps the held object awake and drags the tether to the hand, damping its
                    ' linear velocity 10% and its spin 5% per call. Sharing the ragdoll's
                    ' collision group keeps it, as Farseer groups do, from colliding with the
                    ' holder's parts.
                    If Not IsNothing(GrabObject) Then
                        GrabObject.Parameters.Inactivity = False
                        GrabObject.Body.Enabled = True
                        ObjectGrabber.Position = ProjectileInitialPosition
                        GrabObject.Body.LinearVelocity *= 0.9
                        GrabObject.Body.AngularVelocity *= 0.95
                        GrabObject.CollisionGroup = Ragdoll.Parts.CollisionGroup
                    End If
                End If
            Else
                ' Dead persons fade the picker and leave any car, unlinking both sides.
                WeaponSelectorAlpha = Lerp(WeaponSelectorAlpha, 0, 0.2F)
                If Not IsNothing(Car) Then
                    Car.Driver = Nothing
                    Car = Nothing
                    Ragdoll.PosingSimulationEnabled = True
                End If
            End If
            ' Drains the queue every call, after the ragdoll step, so queued hits always land on
            ' the current pose.
            ApplyBulletImpulses(dt)
            If IsLive Then
                ' Ammo-only crates (no weapon) within 100 are taken, and every slot gains
                ' BulletsPerCharge * 1.5 * Rnd rounds. For example, a charge of 30 adds between 0
                ' and 45.
                For Each K In Game.Ammo.Ammo
                    If K.HasGrabbed = False Then
                        If K.Weapon = Weapon.WeaponID.None Then
                            Dim Position As Vector2 = K.Position - Pos
                            Dim Len As Single = Position.Length
                            If (Len < 100) Then
                                K.HasGrabbed = True
                                For Each G In Weapons
                                    G.TotalBullets += G.BulletsPerCharge * (1.5F * Rnd())
                                Next
                            End If
                        End If
                    End If
                Next
            End If

        End Sub


        ''' <summary>
        ''' Records the death and drops an ammo-only crate where the body lies. A frozen body also
        ''' shatters: it explodes, breaks its joints, plays the ice sound and effect, and the kill
        ''' is credited to whoever froze it.
        ''' </summary>
        Private Sub PlayerHasKilled()
            Stats.PlayerIsDead()
            Game.Ammo.Ammo.Add(New Gaming.Weapons.Ammo(Game.Simulator, Pos, Weapon.WeaponID.None))
            If Freezer.IsFreezed Then
                Explode(((1)))
                Ragdoll.BreakJoints()
                Game.Sound.PlaySound(SoundType.IceBreak, Pos, Vector2.Zero)
                Game.Parts.AddIce(Pos)
                Game.PlayerKill(Freezer.FreezedBy, Ragdoll.RagdollID)
            End If
        End Sub

        Private Sub ApplyBulletImpulses(ByVal dt As Single)
            ' An Integer count used as a condition, so the loop runs until the queue is empty.
            While BulletImpulses.Count
                Dim I As BulletImpulse = BulletImpulses.Dequeue
                I.Apply(Ragdoll.Parts)
            End While
        End Sub

        ''' <summary>
        ''' A new person is keyboard-controlled (ControlType's default) with no AI of its own;
        ''' PersonCreator makes AI persons and hooks the mouse for keyboard ones.
        ''' </summary>
        Public Sub New(ByVal Game As Game, ByVal Simulator As PhysicsSimulator, ByVal Guns As GunManager, ByVal Pos As Vector2, ByVal Team As Integer, ByVal Scale As Single, ByVal Index As Integer, ByVal UI As UIConnection, ByVal AdrenalineMulti As Single)
            ' Game is set first and InitWeapons runs last, because InitWeapons needs both Game and
            ' the Ragdoll.
            Me.Game = Game
            Me.Simulator = Simulator
            Me.Pos = Pos
            Me.Team = Team
            Me.Index = Index
            Me.UI = UI
            KeyboardControls = Game.DefaultControls
            ' MaxDammage 5: a hit hurts above a quarter of 650 impulse.
            Ragdoll = New Ragdoll(Simulator, Pos, Scale, 5)
            ' Starts with full health, an adrenaline meter at 1 scaled by AdrenalineMulti, and
            ' empty impulse queues.
            Live = New LiveManager(1, 1)
            Adrenaline = New AdrenalineManager(1, AdrenalineMulti)
            Freezer = New FreezeManager
            Stats = New PlayerStats
            ImpulseQueue = New Queue(Of ImpulseApplyer)
            BulletImpulses = New Queue(Of BulletImpulse)
            ActionQueue = New Queue(Of PersonAction)
            ' The grab tether's other end, moved by hand and never simulated.
            ObjectGrabber = BodyFactory.Instance.CreateRectangleBody(1, 1, 1)
            ObjectGrabber.IsStatic = True
            GunFire = New GunFire
            FlamethrowerSound = New ComplexSound(SoundType.FlameInit, SoundType.FlameMid, SoundType.FlameEnd)
            AI = New EmptyAI
            ' Click-gun pause of 10 and both speed factors at 1 until callers change them.
            ClickerTime = 10
            WalkVelMulti = 1
            AISpeed = 1
            InitWeapons(Guns)
        End Sub

        ''' <summary>
        ''' Shared by every person. While True, AI persons also receive a random special weapon in
        ''' slot 2 whenever their weapons are rebuilt.
        ''' </summary>
        Public Shared DeepShit As Boolean = False

    End Class

End Namespace
