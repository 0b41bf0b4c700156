' Builds a drivable vehicle in the Farseer simulator from a chassis geom and wheel geoms pinned to
' it, and advances it once per frame through Update. All of the car's bodies ignore built-in
' gravity, so Update adds gravity itself, damps fast-spinning wheels, and recomputes the bounding
' box that CanGrab, Distance and the Vel estimate read. The wheels are driven either from the
' driver's GoDirection inside Update or by outside calls to ApplyTorque and MakeJump. Engine
' loudness is held in CarSound: ApplyTorque raises it using the dt saved by the last Update, and
' Update lets it decay and caps it.
Imports FarseerGames.FarseerPhysics.Collisions, FarseerGames.FarseerPhysics.Dynamics, FarseerGames.FarseerPhysics.Dynamics.Joints, MathFramework, Grandshot2.Math

Namespace Physics
    Public Class Car
        Public Geom As Geom
        Private LastPos As Vector2
        Public Vel As Vector2
        ''' <summary>
        ''' Counts consecutive Update calls in which the chassis is tipped over. It stops at 100 and
        ''' is reset to 0 by any upright update.
        ''' </summary>
        Private TurnCount As Integer
        ''' <summary>
        ''' Only becomes true after 100 tipped updates in a row, so a brief roll does not count.
        ''' </summary>
        Public ReadOnly Property Turned() As Boolean
            Get
                Return TurnCount = 100
            End Get
        End Property

        ''' <summary>
        ''' Measures from both the person's position and the ragdoll's rotation geo to the cached
        ''' box, which includes the wheels, and takes the nearer of the two.
        ''' </summary>
        Public Function CanGrab(ByVal Person As Gaming.Person) As Boolean
            Return Geo.Min(Distance(Person.Pos), _
                Distance(Person.Ragdoll.RotGeo.Position)) < 50
        End Function

        ''' <summary>
        ''' Wheels carry the driver's torque, jumps and brakes. Autowheels are pushed on every
        ''' Update whether or not a driver is present, and each is damped against its own MaxVel.
        ''' </summary>
        Public Wheels, Autowheels As List(Of Wheel)
        Public VelMul As Single
        Public Jump As Single
        Public FlyForce As Single
        Public MaxVelMul As Single
        Public Index As Integer
        Private Joints As List(Of Joint)
        Public SoundCreator As Sound.SoundManager
        Private Sound As Sound.BasicSound
        ''' <summary>
        ''' Engine level handed to the sound each Update. ApplyTorque clamps it to 1, Update decays
        ''' it, and Update caps it by the mean wheel spin.
        ''' </summary>
        Private CarSound As Single
        Public Driver As Gaming.Person
        ''' <summary>
        ''' Holds the dt of the most recent Update. ApplyTorque reads it, so calls made before the
        ''' first Update add no engine sound.
        ''' </summary>
        Private LastDt As Single
        ''' <summary>
        ''' Builds the chassis of Props.Shape, CarSize * Scale, centred on Position, with the wheels in
        ''' a row under it: wheel I of N takes mass, radius and depth from the first values to the Last
        ''' ones, is spaced by the first diameter times 1 + WheelSepMul, hangs Center radii below the chassis
        ''' and turns on a pin at its centre. The car's geoms share one collision group.
        ''' </summary>
        Public Sub New(ByVal Simulator As FarseerGames.FarseerPhysics.PhysicsSimulator, ByVal Position As Vector2, ByVal Scale As Single, ByVal Props As CarProps, ByVal Index As Integer, ByVal Sound As Sound.SoundManager)
            Me.Index = Index
            SoundCreator = Sound
            Me.Sound = Sound.PlaySound(Grandshot2.Sound.SoundType.Car, Position, Vector2.Zero)
            VelMul = Props.Vel
            Jump = Props.Jump
            FlyForce = Props.Fly
            MaxVelMul = Props.MaxVel
            ' Starts at the same dim grey that Update fades toward when no driver is set.
            Color = Vector3.One * 0.6F
            Wheels = New List(Of Wheel)
            Autowheels = New List(Of Wheel)
            Joints = New List(Of Joint)
            ' Gives the half extents. For example, CarSize (6.2, 3) at Scale 1 gives Half (3.1,
            ' 1.5).
            Dim Half As Vector2 = Props.CarSize * Scale * 0.5F
            Dim Shape As Single()
            Select Case Props.Shape
                Case CarVertices.CarShape.Triangle
                    ' Each list holds x,y pairs in the range -1..1, scaled by Half below. With
                    ' Half (3.1, 1.5) the triangle becomes (-3.1, 1.5), (0, -1.5), (3.1, 1.5).
                    Shape = {-1, 1, 0, -1, 1, 1}
                Case CarVertices.CarShape.BiTriangle
                    Shape = {-1, 0, 0, -1, 1, 0, 0, 1}
                Case CarVertices.CarShape.Shield
                    Shape = {-1, -1, 1, -1, 1, 0, 0, 1, -1, 0}
                Case CarVertices.CarShape.InvShield
                    Shape = {-1, 1, -1, 0, 0, -1, 1, 0, 1, 1}
                Case CarVertices.CarShape.Tractor
                    Shape = {-1, -1, 0, -1, 0, 0, 1, 0, 1, 1, -1, 1}
                ' Square, and any shape not listed, leaves Shape Nothing, which selects the plain
                ' rectangle.
                Case Else
                    Shape = Nothing
            End Select
            If IsNothing(Shape) Then
                Geom = Factory.CreateRectangle(Simulator, New Box(Position - Half, Position + Half), Vector2.Zero, Props.CarMass)
            Else
                Dim Vertices As New Vertices
                For I As Integer = 0 To Shape.Length - 1 Step 2
                    Vertices.Add(New Vector2(Shape(I), Shape(I + 1)) * Half)
                Next
                Geom = Factory.CreatePolygon(Simulator, Vertices, Position, Props.CarMass)
            End If
            Geom.FrictionCoefficient = Props.CarFriction
            ' Gravity is added by hand in Update, so a car that is never updated does not fall.
            Geom.Body.IgnoreGravity = True
            ' Takes the current group number and advances the shared counter, so each car gets its
            ' own group. Farseer does not collide geoms that share a non-zero group, so the
            ' chassis and its own wheels pass through each other.
            Dim Group As Integer = Factory.ActualCollisionGroup
            Factory.ActualCollisionGroup += 1
            Geom.CollisionGroup = Group
            Geom.Parameters.car = Index
            ' WheelCount is a Single, and CInt rounds it. A count of 0 creates no driven wheels.
            Dim Count As Integer = CInt(Props.WheelCount)
            Dim Spacing As Single = Props.WheelRadius * Scale * 2 * (1 + Props.WheelSepMul)
            For I As Integer = 0 To Count - 1
                ' T runs from 0 at the first wheel to 1 at the last. A single wheel uses T = 0,
                ' which means the first values only.
                Dim T As Single = If(Count > 1, I / (Count - 1), 0)
                Dim R As Single = Geo.Lerp(Props.WheelRadius, Props.LastWheelRadius, T) * Scale
                ' Centres the row on the chassis. For example, with Count 4, WheelRadius 0.9,
                ' Scale 1 and WheelSepMul 0, Spacing is 1.8 and the x offsets are -2.7, -0.9, 0.9
                ' and 2.7.
                Dim Axle As New Vector2((I - (Count - 1) * 0.5F) * Spacing, Half.Y + Geo.Lerp(Props.Center, Props.LastCenter, T) * R)
                Wheels.Add(AddWheel(Simulator, Position, Axle, R, Geo.Lerp(Props.WheelMass, Props.LastWheelMass, T), Props.WheelSideCount, Group))
            Next
            For Each A In Props.Autowheels
                ' Position and size are scaled by Scale, but mass is not.
                Dim W As Wheel = AddWheel(Simulator, Position, A.Pos * Scale, A.Size * Scale, A.Mass, A.SideCount, Group)
                W.MaxVel = A.Vel
                Autowheels.Add(W)
            Next
            ' Covers the chassis only at this point. The wheels are added to the box from the
            ' first Update on.
            MyAABB = Geom.AABB
            ' Seeds the previous centre so the first Vel is the motion since construction rather
            ' than the distance from the origin.
            LastPos = MyAABB.Center
        End Sub
        Private Function AddWheel(ByVal Simulator As FarseerGames.FarseerPhysics.PhysicsSimulator, ByVal Position As Vector2, ByVal Axle As Vector2, ByVal Radius As Single, ByVal Mass As Single, ByVal Sides As Integer, ByVal Group As Integer) As Wheel
            ' The box is centred on Position + Axle, which is the same point the pin anchors on
            ' the chassis.
            Dim G As Geom = Factory.CreateCircle(Simulator, New Box(Position.X + Axle.X - Radius, Position.Y + Axle.Y - Radius, Radius * 2, Radius * 2), Vector2.Zero, Mass, Sides)
            ' Wheel friction is fixed at 1 regardless of CarFriction.
            G.FrictionCoefficient = 1
            G.Body.IgnoreGravity = True
            G.CollisionGroup = Group
            G.Parameters.car = Index
            Dim Pin As PinJoint = FarseerGames.FarseerPhysics.Factories.JointFactory.Instance.CreatePinJoint(Simulator, Geom.Body, Axle, G.Body, Vector2.Zero)
            Joints.Add(Pin)
            Return New Wheel(G, Pin, Radius, 1)
        End Function
        Public Sub ApplyTorque(ByVal Aceleration As Single)
            ' Adds |Aceleration| × LastDt × 0.3. For example, 0.025 at dt 1 adds 0.0075.
            CarSound += System.Math.Abs(Aceleration) * LastDt * 0.3F
            If CarSound > 1 Then CarSound = 1
            Optimizer.Optimizer.WakeUp(Geom)
            ' Reads the first wheel's radius, so at least one driven wheel is required. Wheels
            ' larger than the first get proportionally less acceleration: a wheel of 1.8 behind a
            ' first wheel of 0.9 gets half.
            Dim MinRad As Single = Wheels(0).Radius
            For Each Wheel As Wheel In Wheels
                Wheel.Aceletate(Aceleration * 2 * VelMul * (MinRad / Wheel.Radius), FlyForce)
            Next
        End Sub
        ''' <summary>
        ''' Update calls this on every frame while GoDirection.Y is negative, so holding the input
        ''' jumps repeatedly.
        ''' </summary>
        Public Sub MakeJump()
            For Each Wheel As Wheel In Wheels
                Wheel.Jump(Jump, FlyForce)
            Next
        End Sub
        Public ReadOnly Property HasDriver()
            Get
                ' Requires the driver to be both assigned and alive.
                Return Not IsNothing(Driver) AndAlso Driver.IsLive
            End Get
        End Property
        Public Function Distance(ByVal Point As Vector2) As Single
            ' Uses the box cached by the last Update, not the live geometry.
            Return AABB.Distance(Point)
        End Function
        Public ReadOnly Property AABB() As Box
            Get
                Return MyAABB
            End Get
        End Property

        Private MyAABB As Box
        Private Sub ProcTurned()
            ' Builds a unit vector at the body's angle. Its dot product with (-1, 0) equals
            ' -cos(rotation), which exceeds 0.3 once the chassis has turned more than about 107°
            ' either way from its starting angle.
            Dim normal As New Vector2(CSng(System.Math.Cos(Geom.Body.Rotation)), CSng(System.Math.Sin(Geom.Body.Rotation)))
            If Vector2.Dot(normal, New Vector2(-1, 0)) > 0.3 Then
                If TurnCount < 100 Then
                    TurnCount += 1
                Else
                    TurnCount = 100
                End If
            Else
                TurnCount = 0
            End If
        End Sub
        Public Sub Update(ByVal Simulator As FarseerGames.FarseerPhysics.PhysicsSimulator, ByVal dt As Single)
            ' Stored first so that the ApplyTorque call below uses this frame's dt.
            LastDt = dt
            ProcTurned()
            Dim ColorDes As Vector3
            If HasDriver Then
                ' Scales GoDirection.X by 0.025 before it reaches the wheels.
                ApplyTorque(Driver.GoDirection.X * 0.025F)
                If Driver.GoDirection.Y < 0 Then
                    MakeJump()
                End If
            End If
            ' Adds gravity by hand to the chassis and, in the loops below, to every wheel, because
            ' all of them were created with IgnoreGravity set.
            Geom.Body.LinearVelocity += Simulator.Gravity * dt
            For Each W In Wheels
                W.WheelGeom.Body.LinearVelocity += Simulator.Gravity * dt
                ' Cuts spin by 5% on each call, not scaled by dt, while it stays above 80% of
                ' MaxVelMul. For example, with MaxVelMul 1 a spin of 1.0 drops to 0.95, and
                ' damping stops at or below 0.8.
                If System.Math.Abs(W.WheelGeom.Body.AngularVelocity) > 0.8 * MaxVelMul Then
                    W.WheelGeom.Body.AngularVelocity *= 0.95F
                End If
            Next
            For Each AW In Autowheels
                AW.WheelGeom.Body.LinearVelocity += Simulator.Gravity * dt
                If System.Math.Abs(AW.WheelGeom.Body.AngularVelocity) > 0.8 * AW.MaxVel Then
                    AW.WheelGeom.Body.AngularVelocity *= 0.95F
                End If
            Next
            For Each W In Autowheels
                ' Autowheels always push with 1 and no fly force, whether or not a driver is
                ' present.
                W.Aceletate(1, 0)
            Next
            ' Rebuilds the box as the union of the chassis and every wheel. It also sums the
            ' driven wheels' spin for the engine cap.
            MyAABB = Geom.AABB
            Dim AngularVelocity As Single
            For Each W As Wheel In Wheels
                MyAABB = Box.Union(MyAABB, W.AABB)
                AngularVelocity += W.WheelGeom.Body.AngularVelocity
            Next
            For Each W As Wheel In Autowheels
                MyAABB = Box.Union(MyAABB, W.AABB)
            Next
            AngularVelocity /= Wheels.Count
            ' Checks only that a driver is assigned, not that the driver is alive as HasDriver
            ' requires.
            If Not IsNothing(Driver) Then
                ColorDes = Vector3.One
            Else
                ColorDes = Vector3.One * 0.6F
            End If
            ' Moves dt × 0.2 of the remaining way toward the target on each call. For example, at
            ' dt 1 it covers 20% per update.
            Color = Vector3.Lerp(Color, ColorDes, dt * 0.2F)
            ' Gives the displacement of the box centre per Update, not divided by dt.
            Vel = AABB.Center - LastPos
            LastPos = AABB.Center
            Sound.Position = Geom.Position
            Sound.Velocity = Geom.Body.LinearVelocity
            Sound.CarSpeed = CarSound
            Sound.Update(dt)
            If CarSound > 0 Then
                CarSound -= dt * 0.002F
            Else
                CarSound = 0
            End If
            ' Caps the engine level at the mean absolute spin of the driven wheels. For example, a
            ' level of 0.5 with a mean spin of 0.1 becomes 0.1, so stalled wheels silence it at
            ' once.
            CarSound = Geo.Min(CarSound, System.Math.Abs(AngularVelocity))
        End Sub
        Public Sub Break()
            ' Only driven wheels are braked. Autowheels keep running.
            For Each W In Wheels
                W.Break()
            Next
        End Sub
        Public Color As Vector3
        Public Delegate Sub CarDrawer(ByVal Car As Car)
    End Class
End Namespace
