' Drives a game character that has two modes. While posing, the articulated parts from
' RagdollParts have their bodies, collisions and joints switched off and are steered directly. A
' circle (RotGeo) and a box (ColGeo) pinned to it are the simulated bodies, Update passes the
' circle's per-frame displacement on to the parts, and MakeWalk and SetHandPositions place the
' feet and hands. SetIsPosing(False), reached through Kill, swaps this over: the proxy pair is
' disabled and the parts become physical with their joints enabled, while Revive swaps back. Each
' Update switches the proxies from the posing flags, checks impulse damage, keeps the box over the
' circle and refreshes the cached bounding box.
Imports System.Math
Imports FarseerGames.FarseerPhysics
Imports MathFramework
Imports Grandshot2.Math
Imports FarseerGames.FarseerPhysics.Dynamics
Imports FarseerGames.FarseerPhysics.Collisions.Shapes
Imports FarseerGames.FarseerPhysics.Dynamics.Joints
Imports FarseerGames.FarseerPhysics.Collisions
Imports FarseerGames.FarseerPhysics.Factories
Namespace Physics
Public Class Ragdoll
    ''' <summary>
    ''' Shared counter that every constructor increments, so each ragdoll built in the process
    ''' starts with a distinct RagdollID.
    ''' </summary>
    Public Shared ConRagdollID As Integer = 0
    ' Konstanten Verhalten'
    Private Shared DefaultMaxDammage As Single = 130
    Public Delegate Function HasKilledDelegate(ByVal Dammage As Single) As Boolean
    ''' <summary>
    ''' Default rule: a damage value above 1 counts as a kill.
    ''' </summary>
    Public HasKilled As HasKilledDelegate = Function(X As Single) X > 1
    ' Teile '
    Public Parts As RagdollParts
    '   Schaukelt
    Private TurnOffPosing As Boolean = False
    '   Werden in der nächsten frame die Joints eingeschaltet?
    Private _EnableJointsAtNextUpdate As Boolean
    ' 2 Geometrien und ein Joint, die die Hälfte des Körpers bilden. LegSize*3  , LegWidth*3'
    Private OriginalCircleGeoPos As Vector2
    ''' <summary>
    ''' Simulated circle used while posing; its position drives the parts and its spin is set from
    ''' the walk speed.
    ''' </summary>
    Public RotGeo As Geom
    Private RotGeoOffset As Single, RotGeoRadius As Single
    ''' <summary>
    ''' Box kept above RotGeo by a pin joint and held upright by a fixed-angle joint.
    ''' </summary>
    Public ColGeo As Geom
    Private ColGeoJoint As PinJoint, ColGeoAngleJoint As FixedAngleJoint, ColGeoOffset As Single
    ' Allg. '
    Public Tag As Object
    ''' <summary>
    ''' Read only in the constructor, which runs after field initializers, so the value 2 applies
    ''' there and later changes do not alter the masses.
    ''' </summary>
    Public RotGeoMassMul As Single = 2
    Public Function GetGeoms() As List(Of Geom)
        ' Builds a new list on each call: all part geoms, then ColGeo and RotGeo.
        Dim Element As New List(Of Geom)(Parts.Geoms)
        Element.Add(ColGeo)
        Element.Add(RotGeo)
        Return Element
    End Function
    Public RagdollID As Integer
    ''' <summary>
    ''' Overrides the constructor's id and writes it into the parameters of every part geom and both
    ''' proxies.
    ''' </summary>
    Public Sub SetRagdollID(ByVal Id As Integer)
        RagdollID = Id
        For Each Element In GetGeoms()
            Element.Parameters.ragdoll = Id
        Next
    End Sub
    Public Sub New(ByVal Sim As PhysicsSimulator, ByVal Pos As Vector2, ByVal Scale As Single, ByVal MaxDammage As Single)
        ConRagdollID += 1
        RagdollID = ConRagdollID
        ' Overrides the field initializer of MaxAcel; for example, MaxDammage 5 gives 130 * 5 =
        ' 650 as the impulse divisor in CheckDammage.
        Me.MaxAcel = DefaultMaxDammage * MaxDammage
        Parts = New RagdollParts(Sim, Pos, Scale)
        For i = 0 To Parts.Geoms.Count - 1
            Parts.Geoms(i).Parameters.ragdoll = RagdollID
        Next
        ' Kreis erstellen
        RotGeoRadius = 0.75 * Parts.LegSize
        ' Y=Unten
        RotGeoOffset = Parts.LegSize * 3 - RotGeoRadius * 0.5
        Dim RotGeoPos As New Vector2(Pos.X, Pos.Y + RotGeoOffset)
        ' The box passed to the factory starts 5 units lower than a box centred on RotGeoPos.
        RotGeo = Factory.Factory.CreateCircle(Sim, New Math.Box(RotGeoPos.X - RotGeoRadius, RotGeoPos.Y - RotGeoRadius + 5, RotGeoRadius * 2, RotGeoRadius * 2), Vector2.Zero, 20, 16)
        RotGeo.FrictionCoefficient = 1
        RotGeo.CollisionEnabled = False
        RotGeo.Body.Enabled = False
        ' Baseline for Update, which passes the circle's movement since this position on to the
        ' parts.
        OriginalCircleGeoPos = RotGeo.Body.Position
        ' Kollisionsgeometrie erstellen
        ' X=Breite  Y=Höhe
        RotGeoRadius = Parts.LegWidth * 3 * 0.5F
        RotGeo.OnCollision = AddressOf OnCollide
        RotGeo.Parameters.Visible = False
        Dim ColGeoScale As Single = 1.75
        Dim ColGeoOff As Single = 0
        ' Centred on Pos.X and 3.5 radii wide; its top is 10 above Pos and its height ends it one
        ' radius above the circle offset.
        Dim ColGeoBox As New Math.Box(Pos.X - RotGeoRadius * ColGeoScale, Pos.Y - 10 - ColGeoOff, RotGeoRadius * 2 * ColGeoScale, RotGeoOffset - RotGeoRadius + 10 + ColGeoOff)
        ColGeo = Factory.Factory.CreateRectangle(Sim, ColGeoBox, Vector2.Zero, 1)
        ColGeoJoint = JointFactory.Instance.CreatePinJoint(Sim, ColGeo.Body, Vector2.Zero, RotGeo.Body, Vector2.Zero)
        ' Vertical distance from the circle to the box centre; Revive and SetPosingPosition
        ' restore the box with it.
        ColGeoOffset = (ColGeoBox.Y + ColGeoBox.Height * 0.5F) - RotGeo.Position.Y
        ColGeoAngleJoint = JointFactory.Instance.CreateFixedAngleJoint(Sim, ColGeo.Body)
        RotGeo.CollisionGroup = Parts.CollisionGroup
        ColGeo.CollisionGroup = RotGeo.CollisionGroup
        ColGeo.Body.Enabled = False
        ColGeo.Parameters.Visible = False
        ' The two masses add up to 2 * Parts.Mass with the default multiplier: three quarters in
        ' the circle and one quarter in the box.
        RotGeo.Body.Mass = (Parts.Mass * 0.75) * RotGeoMassMul
        ColGeo.Body.Mass = (Parts.Mass * 0.25) * RotGeoMassMul
        RotGeo.Parameters.ragdoll = RagdollID
        RotGeo.Parameters.ragPart = 0
        ColGeo.Parameters.ragdoll = RagdollID
        ColGeo.Parameters.ragPart = 1
        ' Starts in posing mode; _Posing is still False here, so the branch that sets every part's
        ' collision group to 0 runs.
        SetIsPosing(True)
    End Sub
    Public ReadOnly Property Position() As Vector2
        Get
            Return Parts.Position
        End Get
    End Property
    Public Event RagdollKilled()
    Private _Posing As Boolean = False
    Public ReadOnly Property IsPosing() As Boolean
        Get
            Return _Posing
        End Get
    End Property
    Public Property PosingSimulationEnabled() As Boolean
        Get
            Return PosingSimulation
        End Get
        Set(ByVal value As Boolean)
            PosingSimulation = value
            ' The circle and box stop colliding at once, so a driver set inside the car does not
            ' push it in the step before the next Update.
            RotGeo.CollisionEnabled = IsPosing And value
            ColGeo.CollisionEnabled = IsPosing And value
        End Set
    End Property
    Public Sub BreakJoints()
        ' Disables every part joint and cancels a pending re-enable from SetIsPosing(False).
        For Each Joint In Parts.Joints
            Joint.Enabled = False
        Next
        _EnableJointsAtNextUpdate = False
    End Sub
    ''' <summary>
    ''' Starts at 1, is reset to 1 by SetIsPosing and is lowered by part damage only while not
    ''' posing.
    ''' </summary>
    Public InternLive As Single = 1
    Private MaxAcel As Single = DefaultMaxDammage * 5
    ''' <summary>
    ''' Switches between posing (proxies simulated, parts passive) and free ragdoll (parts physical,
    ''' proxies off); the transition branches run only when the value actually changes.
    ''' </summary>
    Private Sub SetIsPosing(ByVal value As Boolean)
        InternLive = 1
        ' Beim Ausschalten
        If _Posing And Not value Then
            ' Walk is zeroed and one walk step with StableMul 0 and dt 1 is taken while _Posing
            ' still holds the old value; the hands are then reset.
            Walk = 0
            MakeWalk(0.1, 0, 1, 1, 1)
            ResetHands()
        End If
        For Each C In Parts.Geoms
            C.Parameters.OriEnabled = Not value
            C.Parameters.OriColEnabled = Not value
            C.Parameters.MustDelete = False
            C.Body.Enabled = Not value
            C.CollisionEnabled = Not value
            ' Parts take the circle's velocity so they carry on with the character's motion when
            ' they become physical.
            C.Body.LinearVelocity = RotGeo.Body.LinearVelocity
            ' Reads the old _Posing value, so leaving posing leaves every part visible.
            C.Parameters.Visible = C.Parameters.Visible Or _Posing
        Next
        For Each Joint In Parts.Joints
            Joint.Enabled = Not value
        Next
        RotGeo.Body.Enabled = value
        RotGeo.CollisionEnabled = value
        ColGeo.Body.Enabled = value
        ColGeo.CollisionEnabled = value
        ColGeoAngleJoint.Enabled = value
        ColGeoJoint.Enabled = value
        If _Posing And Not value Then
            For i = 0 To Parts.Geoms.Count - 1
                Parts.Geoms(i).CollisionGroup = Parts.GeomOriginalCG(i)
                ' Removes whole turns from the accumulated rotation before the joints are used.
                Parts.Geoms(i).Body.Rotation -= Parts.Geoms(i).Body.Revolutions * 2 * PI
                ' Fire on either proxy is passed on to all parts as OnFire 200.
                If ColGeo.Parameters.OnFire > 0 Or RotGeo.Parameters.OnFire > 0 Then
                    Parts.Geoms(i).Parameters.OnFire = 200
                End If
            Next
            ' These three right-side parts get one extra turn of -2π beyond that normalisation.
            Parts.RightUpLeg.Body.Rotation -= PI * 2
            Parts.RightArm.Body.Rotation -= PI * 2
            Parts.RightForearm.Body.Rotation -= PI * 2
            ' Parts.EnableJoints is deferred to the next Update, after the parts have been placed
            ' and freed.
            _EnableJointsAtNextUpdate = True
        ElseIf Not _Posing And value Then
            For i = 0 To Parts.Geoms.Count - 1
                ' Group 0 while posing; the original groups from Parts.GeomOriginalCG are restored
                ' when posing ends.
                Parts.Geoms(i).CollisionGroup = 0
            Next
        End If
        _Posing = value
    End Sub
    Public Sub Revive(ByVal NewPos As Vector2)
        SetIsPosing(True)
        Reset(NewPos)
        ' The proxies are placed around NewPos with the same offsets as in the constructor: the
        ' circle RotGeoOffset below it, the box ColGeoOffset below the circle.
        Dim RotGeoPos As New Vector2(NewPos.X, NewPos.Y + RotGeoOffset)
        RotGeo.Body.Position = RotGeoPos
        ' Resetting the baseline makes the next Update pass a zero displacement to Parts.AddVel,
        ' so the teleport does not become part velocity.
        OriginalCircleGeoPos = RotGeo.Position
        ColGeo.Body.Rotation -= ColGeo.Body.Revolutions
        ColGeo.Body.Rotation = 0
        ColGeo.Body.Position = RotGeo.Body.Position + New Vector2(0, ColGeoOffset)
        ColGeo.Body.LinearVelocity = Vector2.Zero
        RotGeo.Body.LinearVelocity = Vector2.Zero
    End Sub
    Public Sub Reset(ByVal Pos As Vector2)
        Parts.Reset(Pos)
    End Sub
    ''' <summary>
    ''' Leaves posing, which makes the parts physical, and then raises RagdollKilled.
    ''' </summary>
    Public Sub Kill()
        SetIsPosing(False)
        RaiseEvent RagdollKilled()
    End Sub
    Public IsFreezed As Boolean = False
    Public Event PhysicalDammage(ByVal Damage As Single, ByVal Pos As Vector2, ByVal Impulse As Vector2)
    Private Sub CheckDammage(ByVal dt As Single)
        ' Only ColGeo's impulse is divided by 3, since division binds tighter than addition; with
        ' MaxAcel 650 and both impulses at 300, Damage is (300 + 100) / 650 ≈ 0.62, above the 0.25
        ' threshold.
        If IsPosing And PosingSimulation Then
            Dim GibDMG As Single = (RotGeo.Body.TotalImpulse + ColGeo.Body.TotalImpulse / 3)
            Dim Damage As Single = GibDMG / MaxAcel
            ' While frozen the same impulse counts 20 times as much.
            If IsFreezed Then Damage *= 20
            If Damage > 0.25 Then
                RaiseEvent PhysicalDammage(Damage, Parts.Position, RotGeo.Body.LinearVelocity + ColGeo.Body.LinearVelocity)
            End If
        Else
            Dim GibDMG As Single
            ' Not posing: each part is checked on its own and each hit above 0.25 is subtracted
            ' from InternLive and reported at that part's position.
            For Each Geom In Parts.Geoms
                GibDMG = Geom.Body.TotalImpulse
                Dim Damage As Single = GibDMG / MaxAcel
                If Damage > 0.25 Then
                    InternLive -= Damage
                    RaiseEvent PhysicalDammage(Damage, Geom.Position, Geom.Body.LinearVelocity)
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Moves both proxies while keeping the box ColGeoOffset below the circle; OriginalCircleGeoPos
    ''' is left unchanged, so the next Update passes the jump on to the parts.
    ''' </summary>
    Public Sub SetPosingPosition(ByVal Pos As Vector2)
        RotGeo.Body.Position = Pos
        ColGeo.Body.Position = New Vector2(Pos.X, Pos.Y + ColGeoOffset)
    End Sub
    ''' <summary>
    ''' Zeroes the proxies' velocities and the impulses that CheckDammage reads.
    ''' </summary>
    Public Sub StopMoving()
        RotGeo.Body.LinearVelocity = Vector2.Zero
        RotGeo.Body.TotalImpulse = 0
        ColGeo.Body.LinearVelocity = Vector2.Zero
        ColGeo.Body.TotalImpulse = 0
    End Sub
    Private LastAABB As AABB
    ''' <summary>
    ''' Computed on first access; afterwards the value stored by the last Update is returned.
    ''' </summary>
    Public ReadOnly Property AABB() As AABB
        Get
            If IsNothing(LastAABB) Then CalcAABB()
            Return LastAABB
        End Get
    End Property
    Public Sub Update(ByVal dt As Single, ByVal Gravity As Vector2)
        If IsPosing Then
            ' Moves the parts by the circle's displacement since the previous Update.
            Parts.AddVel(RotGeo.Position - OriginalCircleGeoPos)
            OriginalCircleGeoPos = RotGeo.Position
        End If
        RotGeo.Body.Enabled = IsPosing And PosingSimulation
        ColGeo.Body.Enabled = IsPosing And PosingSimulation
        ColGeo.CollisionEnabled = IsPosing And PosingSimulation
        RotGeo.CollisionEnabled = IsPosing And PosingSimulation
        ColGeo.Parameters.OriColEnabled = ColGeo.CollisionEnabled
        RotGeo.Parameters.OriColEnabled = RotGeo.CollisionEnabled
        CheckDammage(dt)
        ' Half the horizontal gap is added to the box's velocity and taken from the circle's; with
        ' the circle at X 100 and the box at X 96, the box gains 2 and the circle loses 2.
        Dim TargetColPos As Vector2 = New Vector2(RotGeo.Body.Position.X, ColGeo.Body.Position.Y)
        Dim epos As Vector2 = TargetColPos - ColGeo.Position
        epos *= 0.5F
        ColGeo.Body.LinearVelocity += New Vector2(epos.X, 0)
        RotGeo.Body.LinearVelocity -= New Vector2(epos.X, 0)
        ' If the circle has ended up above the box, it is pushed down by 1.5 box heights to
        ' restore the order.
        If RotGeo.Position.Y < ColGeo.Position.Y Then
            RotGeo.Body.Position += New Vector2(0, ColGeo.AABB.Height * 1.5F)
        End If
        Parts.UpdateDependences(IsPosing)
        ' Carries out the deferred joint enabling requested by SetIsPosing(False).
        If _EnableJointsAtNextUpdate Then
            Parts.EnableJoints()
            _EnableJointsAtNextUpdate = False
        End If
        CalcAABB()
    End Sub
    Private Sub CalcAABB()
        ' While posing, the bounds are the union of both proxy boxes, widened to include the end
        ' of the pointing arm.
        If IsPosing Then
            Dim HB As Vector2 = Vector2.Min(RotGeo.AABB.Min, ColGeo.AABB.Min)
            Dim BE As Vector2 = Vector2.Max(RotGeo.AABB.Max, ColGeo.AABB.Max)
            Dim PA As Vector2 = PointingArmEnd
            HB = Vector2.Min(HB, PA)
            BE = Vector2.Max(BE, PA)
            LastAABB = New AABB(HB, BE)
        Else
            Dim Box As Math.Box = Parts.AABB
            LastAABB = New AABB(Box.Min, Box.Max)
        End If
    End Sub
    Private PosingSimulation As Boolean = True
    Private SemideadAni As Single = 0
    Public Function GetUnionPolygons() As Vector2()()
        Return GetUnionPolygons(Parts, IsPosing)
    End Function
    ''' <summary>
    ''' Builds one quadrilateral per connection (torso, both elbows, both knees, pelvis, both
    ''' shoulders, head) that bridges two adjacent parts. Each is included only while its joint is
    ''' enabled or while posing, so a free ragdoll loses the bridges of broken joints. The corners
    ''' come from fixed indices (0, 4, 8, 12) of the parts' world vertices; the head uses the world
    ''' anchors of the two neck joints.
    ''' </summary>
    Private Shared Function GetUnionPolygons(ByVal Parts As RagdollParts, ByVal IsPosing As Boolean) As Vector2()()
        Dim HB As Vertices = Parts.UpTorso.WorldVertices
        Dim BE As Vertices = Parts.DownTorso.WorldVertices
        Dim LA As Vertices = Parts.LeftForearm.WorldVertices
        Dim RA As Vertices = Parts.RightForearm.WorldVertices
        Dim LU As Vertices = Parts.LeftArm.WorldVertices
        Dim RU As Vertices = Parts.RightArm.WorldVertices
        Dim LO As Vertices = Parts.LeftUpLeg.WorldVertices
        Dim LB As Vertices = Parts.LeftDownLeg.WorldVertices
        Dim RO As Vertices = Parts.RightUpLeg.WorldVertices
        Dim RB As Vertices = Parts.RightDownLeg.WorldVertices
        Dim uList As New List(Of Vector2())
        Dim Polys As Vector2()() = New Vector2(8)() {}
        Dim RED As Vector2() = New Vector2(3) {}
        ' Torso
        If Parts.Torso.Enabled Or IsPosing Then
            RED(0) = HB(4)
            RED(1) = HB(8)
            RED(2) = BE(12)
            RED(3) = BE(0)
            ' RED is reused for every quad, so each entry is a clone; without it, every list
            ' element would be the same array holding the last values.
            uList.Add(RED.Clone)
        End If
        ' Rechter Ellbogen
        If Parts.RightElbow.Enabled Or IsPosing Then
            RED(0) = RA(12)
            RED(1) = RU(0)
            RED(2) = RU(4)
            RED(3) = RA(8)
            uList.Add(RED.Clone)
        End If
        ' Linker Ellbogen
        If Parts.LeftElbow.Enabled Or IsPosing Then
            RED(0) = LU(12)
            RED(1) = LA(0)
            RED(2) = LA(4)
            RED(3) = LU(8)
            uList.Add(RED.Clone)
        End If
        ' Rechtes Knie
        If Parts.RightKnee.Enabled Or IsPosing Then
            RED(0) = RO(4)
            RED(1) = RO(8)
            RED(2) = RB(12)
            RED(3) = RB(0)
            uList.Add(RED.Clone)
        End If
        ' Linkes Knie
        If Parts.LeftKnee.Enabled Or IsPosing Then
            RED(0) = LO(4)
            RED(1) = LO(8)
            RED(2) = LB(12)
            RED(3) = LB(0)
            uList.Add(RED.Clone)
        End If
        ' Bein
        If (Parts.RightPelvis.Enabled AndAlso Parts.LeftPelvis.Enabled) Or IsPosing Then
            RED(0) = LO(0)
            RED(1) = RO(12)
            RED(2) = RO(0)
            RED(3) = LO(12)
            uList.Add(RED.Clone)
        End If
        ' Rechter Arm
        If Parts.RightShoulder.Enabled Or IsPosing Then
            RED(0) = RA(0)
            RED(1) = RA(4)
            RED(2) = HB(8)
            RED(3) = HB(12)
            uList.Add(RED.Clone)
        End If
        ' Linker Arm
        If Parts.LeftShoulder.Enabled Or IsPosing Then
            RED(0) = LA(12)
            RED(1) = LA(8)
            RED(2) = HB(4)
            RED(3) = HB(0)
            uList.Add(RED.Clone)
        End If
        ' Kopf
        If Parts.Neck(0).Enabled AndAlso Parts.Neck(1).Enabled Or IsPosing Then
            RED(0) = Parts.Neck(0).Body1.GetWorldPosition(Parts.Neck(0).Anchor1)
            RED(1) = Parts.Neck(1).Body1.GetWorldPosition(Parts.Neck(1).Anchor1)
            RED(2) = Parts.Neck(1).Body2.GetWorldPosition(Parts.Neck(1).Anchor2)
            RED(3) = Parts.Neck(0).Body2.GetWorldPosition(Parts.Neck(0).Anchor2)
            uList.Add(RED.Clone)
        End If
        Polys = uList.ToArray
        Return Polys
    End Function
    ''' <summary>
    ''' Places a foot on a circle of radius WalkRad around a point 2 * LegSize below Origin, at
    ''' angle Walk + WalkOffset. When that point has a negative relation to plane P, it is instead
    ''' interpolated between the plane projections of the points at angle 0 and π/2. The fraction
    ''' runs from 0 to 2; for example, an angle of 3π/4 gives 1.5, which Vector2.Lerp extrapolates
    ''' past footB.
    ''' </summary>
    Private Function GetFootPos(ByVal Origin As Vector2, ByVal WalkRad As Single, ByVal P As Math.Plane, ByVal Walk As Single, ByVal WalkOffset As Single) As Vector2
        Dim Fo As Vector2 = Origin + New Vector2(0, Parts.LegSize * 2)
        Dim footPos As Vector2 = Fo + Geo.FromRotation(Walk + WalkOffset) * WalkRad
        If P.Relation(footPos) < 0 Then
            Dim footA As Vector2 = P.ClosestPoint(Fo + Geo.FromRotation(0) * WalkRad)
            Dim footB As Vector2 = P.ClosestPoint(Fo + Geo.FromRotation(PI / 2) * WalkRad)
            Dim relWal As Single = ((Walk + WalkOffset) Mod PI) / (PI / 2)
            footPos = Vector2.Lerp(footA, footB, relWal)
        End If
        Return footPos
    End Function
    Public FreezedTorque As Single
    Public FreezedStableMul As Single
    ''' <summary>
    ''' Records the last walk speed and stability; while frozen, MakeWalk replays them, the walk
    ''' phase stops, the circle's spin is zeroed, the hands are not updated and posing damage is
    ''' multiplied by 20.
    ''' </summary>
    Public Sub Freeze()
        IsFreezed = True
        FreezedTorque = LastWalkingVel
        FreezedStableMul = lastStableMul
    End Sub
    Public Sub Unfreeze()
        IsFreezed = False
    End Sub
    Public Sub ApplyVelocity(ByVal V As Vector2)
        Parts.ApplyVelocity(V)
    End Sub
    Public Sub SetMarked(ByVal Mark As Boolean)
        Parts.SetMarked(Mark)
    End Sub
    ''' <summary>
    ''' Any contact of the circle marks the character as on the floor until the next MakeWalk call
    ''' clears the flag.
    ''' </summary>
    Private Function OnCollide(ByVal Geom1 As Geom, ByVal Geom2 As Geom, ByVal Contacts As ContactList) As Boolean
        Jumps = 1
        OnFloor = True
        Return True
    End Function
    Private Jumps As Integer
    Public OnFloor As Boolean
    Public Sub MakeJump(ByVal Force As Single)
        ' Jumps does not go below zero; the upward force (negative Y) scales with the circle's
        ' mass times 0.05.
        If Jumps > 0 Then Jumps -= 1
        RotGeo.Body.ApplyForce(New Vector2(0, -Force * RotGeo.Body.Mass * 0.05F))
    End Sub
    Private WalkSign As Single
    Private WalkVel As Single
    Public Walk As Single

    Private StableMul As Single
    Private LastWalkingVel As Single
    Private lastStableMul As Single
    ''' <summary>
    ''' Eases WalkVel toward Direction * 0.225 and StableMul toward 1 - |Direction| clamped to [0,
    ''' 1]. For example, Direction 0 aims StableMul at 1 (feet planted), and ±1 aims it at 0. While
    ''' frozen, the stored stability is used instead.
    ''' </summary>
    Public Sub MakeWalk(ByVal Direction As Single, ByVal dt As Single, ByVal VelMulti As Single)
        WalkVel = Geo.Lerp(WalkVel, Direction * 0.225, 0.05 * dt)
        If IsFreezed Then
            StableMul = FreezedStableMul
        Else
            StableMul = Geo.Lerp(StableMul, MathHelper.Clamp(1 - System.Math.Abs(Direction), 0, 1), 0.1F * dt)
        End If
        MakeWalk(WalkVel, StableMul, dt, VelMulti, 0)
    End Sub
    ''' <summary>
    ''' Advances the walk phase, places both feet through GetFootPos and
    ''' Parts.SetRightFoot/SetLeftFoot, spins the circle to match the step, corrects airborne
    ''' horizontal speed and then updates the hands.
    ''' </summary>
    Private Sub MakeWalk(ByVal Torque As Single, ByVal StableMul As Single, ByVal dt As Single, ByVal VelMulti As Single, ByVal ElbowMul As Single)
        lastStableMul = StableMul
        If IsFreezed Then Torque = FreezedTorque
        Dim WalkingVel As Single = Torque
        LastWalkingVel = WalkingVel
        If Not IsFreezed Then
            Walk += WalkingVel * dt
            ' Keeps Walk within 0 to 2π.
            If Walk < 0 Then Walk += PI * 2
            If Walk > PI * 2 Then Walk -= PI * 2
        End If
        Dim DownTorso As Vertices = Parts.DownTorso.WorldVertices
        Dim UnderCenter As New Vector2(0, 0)
        Dim UnderOff As Vector2 = UnderCenter * -Parts.LegSize
        ' Higher stability moves each hip inward by up to 0.1 * LegSize.
        Dim FoS As Single = Parts.LegSize * StableMul * 0.1F
        Dim RightHip As Vector2 = DownTorso(4) + Geo.FromRotation(Parts.DownTorso.Body.Rotation) * Parts.LegWidth * 0.5F + UnderOff - New Vector2(FoS, 0)
        Dim LeftHip As Vector2 = DownTorso(8) - Geo.FromRotation(Parts.DownTorso.Body.Rotation) * Parts.LegWidth * 0.5F + UnderOff + New Vector2(FoS, 0)
        ' Steps grow with speed: with LegSize 20 and speed 0.225, WalkRad = 22.5 + 2 = 24.5.
        Dim WalkRad As Single = System.Math.Abs(WalkingVel) * 5 * Parts.LegSize + Parts.LegSize * 0.1F
        Dim P As New Math.Plane(RightHip + New Vector2(0, Parts.LegSize * 2), -Vector2.UnitY)
        ' The right foot is computed from LeftHip with offset 0, and the left from RightHip with
        ' offset π, so the feet stay half a cycle apart.
        Dim RightFoot As Vector2 = GetFootPos(LeftHip, WalkRad, P, Walk, 0)
        Dim LeftFoot As Vector2 = GetFootPos(RightHip, WalkRad, P, Walk, PI)
        Dim RightFootPos As Vector2 = RightFoot
        Dim LeftFootPos As Vector2 = LeftFoot
        ' StableMul 1 puts each foot fully onto the ground plane; 0 keeps the raw circular step.
        RightFootPos = Vector2.Lerp(RightFootPos, P.ClosestPoint(RightFootPos), StableMul)
        LeftFootPos = Vector2.Lerp(LeftFootPos, P.ClosestPoint(LeftFootPos), StableMul)
        WalkSign = Geo.Lerp(WalkSign, Sign(WalkingVel), 0.1)
        Parts.SetRightFoot(RightFootPos, WalkSign, ElbowMul)
        Dim LefKneePos As Vector2 = RightHip + New Vector2(0, Parts.LegSize * 2)
        Dim LeftKneeTarget As Vector2 = LefKneePos + Geo.FromRotation(Walk + PI) * WalkRad
        Parts.SetLeftFoot(LeftFootPos, WalkSign, ElbowMul)
        If Not IsFreezed Then
            ' With speed 0.225, VelMulti 1, WalkRad 24.5 and radius 15, the circle spins at about
            ' 0.37.
            RotGeo.Body.AngularVelocity = WalkingVel * VelMulti * WalkRad / RotGeoRadius
        Else
            RotGeo.Body.AngularVelocity = 0
        End If
        If Not OnFloor Then
            ' In the air, the X velocity moves toward the spin-derived speed by at most 5 * dt per
            ' call, scaled by VelMulti.
            Dim TargetVel As Single = RotGeo.Body.AngularVelocity * RotGeoRadius * 2
            Dim AddPow As New Vector2(Geo.Min(5 * dt, System.Math.Abs(RotGeo.Body.LinearVelocity.X - TargetVel)), 0)
            If RotGeo.Body.LinearVelocity.X > TargetVel Then
                RotGeo.Body.LinearVelocity -= (AddPow) * VelMulti
            Else
                RotGeo.Body.LinearVelocity += (AddPow) * VelMulti
            End If
        End If
        ' Cleared on every call; only a circle contact through OnCollide sets it again.
        OnFloor = False
        SetHandPositions(dt)
    End Sub
    Private Sub ResetHands()
        ' Sets the hand targets 80 units out from the upper torso's outer vertices and stops all
        ' four arm segments.
        Parts.SetRightHand(Parts.UpTorso.WorldVertices(12) + New Vector2(80, 0), 1)
        Parts.SetLeftHand(Parts.UpTorso.WorldVertices(0) - New Vector2(80, 0), -1)
        Parts.RightArm.Body.LinearVelocity = Vector2.Zero
        Parts.RightArm.Body.AngularVelocity = 0
        Parts.RightForearm.Body.LinearVelocity = Vector2.Zero
        Parts.RightForearm.Body.AngularVelocity = 0
        Parts.LeftArm.Body.LinearVelocity = Vector2.Zero
        Parts.LeftArm.Body.AngularVelocity = 0
        Parts.LeftForearm.Body.LinearVelocity = Vector2.Zero
        Parts.LeftForearm.Body.AngularVelocity = 0
    End Sub
    Private ArmAngle As Single
    Public AimingOrigin As Vector2
    Public Angle As Single
    Private Sub SetHandPositions(ByVal dt As Single)
        If IsFreezed Then Exit Sub
        ' dt = -1 is a special value that stretches the hands 1000 units to either side and skips
        ' aiming.
        If dt = -1 Then
            Parts.SetRightHand(Position - New Vector2(1000, 0), 1)
            Parts.SetLeftHand(Position + New Vector2(1000, 0), 1)
            Exit Sub
        End If
        Angle = Geo.Angle(AimingPoint - Position)
        ArmAngle = Angle
        ' Aiming with Angle strictly between -π/2 and π/2 uses the right hand from torso vertex
        ' 12; otherwise the left hand from vertex 0 is used.
        Dim isLeft As Boolean = (Angle > -PI / 2 AndAlso Angle < PI / 2)
        Dim AimOrig As Vector2
        If isLeft Then
            AimOrig = Parts.UpTorso.WorldVertices(12)
        Else
            AimOrig = Parts.UpTorso.WorldVertices(0)
        End If
        AimOrig += New Vector2(0, 0.108333334F * Parts.ArmSize)
        AimingOrigin = AimOrig
        Angle = Geo.Angle(AimingPoint - AimOrig)
        Dim AimDir As Vector2 = New Vector2(Cos(Angle), Sin(Angle))
        ' Raising |AimDir.Y| to the 4th power keeps the support hand near vertex 4 (or 8) of the
        ' aiming arm unless the aim is steep; |Y| = 0.5 gives 0.0625.
        Dim Percentual As Single = Abs(AimDir.Y) ^ 4

        If isLeft Then
            RightHandTo = AimOrig + AimDir * Parts.ArmSize * 3
            LeftHandTo = Vector2.Lerp(Parts.RightArm.WorldVertices(4), Parts.RightArm.WorldVertices(8), Percentual)
            RightHandSign = 1
            LeftHandSign = 1
        Else
            LeftHandTo = AimOrig + AimDir * Parts.ArmSize * 3
            LeftHandSign = -1
            RightHandTo = Vector2.Lerp(Parts.LeftArm.WorldVertices(8), Parts.LeftArm.WorldVertices(4), Percentual)
            RightHandSign = -1
        End If
        ' Targets are stored relative to Position so the smoothing does not lag behind the body's
        ' own movement.
        RightHandTo -= Position
        LeftHandTo -= Position
        ' Each call closes 0.8 * dt of the remaining distance to the target.
        RightHandAni = Vector2.Lerp(RightHandAni, RightHandTo, 0.8 * dt)
        LeftHandAni = Vector2.Lerp(LeftHandAni, LeftHandTo, 0.8 * dt)
        Parts.SetRightHand(RightHandAni + Position, RightHandSign)
        Parts.SetLeftHand(LeftHandAni + Position, LeftHandSign)
    End Sub
    Public ReadOnly Property PointingArmEnd() As Vector2
        Get
            ' Uses the same half-plane test as SetHandPositions, so it returns the end of the arm
            ' that is currently aiming.
            If ArmAngle > -PI / 2 AndAlso ArmAngle < PI / 2 Then
                Return Parts.RightArm.WorldVertices(10)
            Else
                Return Parts.LeftArm.WorldVertices(2)
            End If
        End Get
    End Property
    Public ReadOnly Property PointingArm() As Geom
        Get
            If ArmAngle > -PI / 2 AndAlso ArmAngle < PI / 2 Then
                Return Parts.RightArm
            Else
                Return Parts.LeftArm
            End If
        End Get
    End Property
    Private RightHandAni As Vector2
    Private LeftHandAni As Vector2
    Private LeftHandTo As Vector2
    Private RightHandTo As Vector2
    Private LeftHandSign As Single
    Private RightHandSign As Single
    Private HandAngle As Single
    Public AimingPoint As Vector2
End Class
End Namespace
