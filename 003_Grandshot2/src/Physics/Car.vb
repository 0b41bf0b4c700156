Imports FarseerGames.FarseerPhysics.Collisions, FarseerGames.FarseerPhysics.Dynamics, FarseerGames.FarseerPhysics.Dynamics.Joints, MathFramework, Grandshot2.Math

Namespace Physics
    Public Class Car
        Public Geom As Geom
        Private LastPos As Vector2
        Public Vel As Vector2
        Private TurnCount As Integer
        ''' <summary>
        ''' True only after 100 consecutive flipped frames, because ProcTurned caps the count at
        ''' 100.
        ''' </summary>
        Public ReadOnly Property Turned() As Boolean
            Get
                Return TurnCount = 100
            End Get
        End Property

        ''' <summary>
        ''' Measured from the combined body-and-wheel box to either the person's position or their
        ''' ragdoll's rotation geom, whichever is nearer.
        ''' </summary>
        Public Function CanGrab(ByVal Person As Gaming.Person) As Boolean
            Return Geo.Min(Distance(Person.Pos), _
                Distance(Person.Ragdoll.RotGeo.Position)) < 50
        End Function

        Public Wheels, Autowheels As List(Of Wheel)
        Public VelMul As Single
        Public Jump As Single
        Public FlyForce As Single
        Public MaxVelMul As Single
        Public Index As Integer
        Private Joints As List(Of Joint)
        Public SoundCreator As Sound.SoundManager
        Private Sound As Sound.BasicSound
        Private CarSound As Single
        Public Driver As Gaming.Person
        Private LastDt As Single
        Public Sub ApplyTorque(ByVal Aceleration As Single)
            ' LastDt comes from the last Update. Update sets it before calling this, so the
            ' driver's input uses the current frame time. The sound level is capped at 1.
            CarSound += System.Math.Abs(Aceleration) * LastDt * 0.3F
            If CarSound > 1 Then CarSound = 1
            Optimizer.Optimizer.WakeUp(Geom)
            ' Wheels must not be empty. Torque is scaled by the first wheel's radius over each
            ' wheel's radius. With a first radius of 1, a wheel of radius 2 gets half the input.
            Dim MinRad As Single = Wheels(0).Radius
            Dim Flag As Boolean = False
            For Each Wheel As Wheel In Wheels
                Wheel.Aceletate(Aceleration * 2 * VelMul * (MinRad / Wheel.Radius), FlyForce)
            Next
        End Sub
        Public Sub MakeJump()
            For Each Wheel As Wheel In Wheels
                Wheel.Jump(Jump, FlyForce)
            Next
        End Sub
        Public ReadOnly Property HasDriver()
            Get
                Return Not IsNothing(Driver) AndAlso Driver.IsLive
            End Get
        End Property
        Public Function Distance(ByVal Point As Vector2) As Single
            Return AABB.Distance(Point)
        End Function
        Public ReadOnly Property AABB() As Box
            Get
                Return MyAABB
            End Get
        End Property

        Private MyAABB As Box
        Private Sub ProcTurned()
            Dim normal As New Vector2(CSng(System.Math.Cos(Geom.Body.Rotation)), CSng(System.Math.Sin(Geom.Body.Rotation)))
            ' The dot product equals -cos(rotation). It exceeds 0.3 only when the body is turned
            ' more than about 107° from its rest angle, and any other frame resets the count.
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
            LastDt = dt
            ProcTurned()
            Dim ColorDes As Vector3
            If HasDriver Then
                ApplyTorque(Driver.GoDirection.X * 0.025F)
                ' The jump repeats on every frame while the input points up.
                If Driver.GoDirection.Y < 0 Then
                    MakeJump()
                End If
            End If
            Geom.Body.LinearVelocity += Simulator.Gravity * dt
            For Each W In Wheels
                W.Geom.Body.LinearVelocity += Simulator.Gravity * dt
                ' Above 0.8 × MaxVelMul, a wheel loses 5% of its spin each frame. This soft-limits
                ' the top speed.
                If System.Math.Abs(W.Geom.Body.AngularVelocity) > 0.8 * MaxVelMul Then
                    W.Geom.Body.AngularVelocity *= 0.95F
                End If
            Next
            For Each AW In Autowheels
                AW.Geom.Body.LinearVelocity += Simulator.Gravity * dt
                If System.Math.Abs(AW.Geom.Body.AngularVelocity) > 0.8 * AW.MaxVel Then
                    AW.Geom.Body.AngularVelocity *= 0.95F
                End If
            Next
            ' Auto wheels are always driven at a fixed acceleration, with or without a driver.
            For Each W In Autowheels
                W.Aceletate(1, 0)
            Next
            MyAABB = Geom.AABB
            Dim AngularVelocity As Single
            For Each W As Wheel In Wheels
                MyAABB = Box.Union(MyAABB, W.AABB)
                AngularVelocity += W.Geom.Body.AngularVelocity
            Next
            For Each W As Wheel In Autowheels
                MyAABB = Box.Union(MyAABB, W.AABB)
            Next
            ' This is the mean spin of the driven wheels only. The auto wheels are left out.
            AngularVelocity /= Wheels.Count
            ' Any driver, even a dead one, brightens the car to full white; otherwise it fades to
            ' 0.6 grey.
            If Not IsNothing(Driver) Then
                ColorDes = Vector3.One
            Else
                ColorDes = Vector3.One * 0.6F
            End If
            Color = Vector3.Lerp(Color, ColorDes, dt * 0.2F)
            ' This is the box centre's movement per frame, not per second.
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
            ' The sound level decays slowly and never exceeds the mean wheel spin, so it falls to
            ' zero once the wheels stop.
            CarSound = Geo.Min(CarSound, System.Math.Abs(AngularVelocity))
        End Sub
        Public Sub Break()
            For Each W In Wheels
                W.Break()
            Next
        End Sub
        Public Color As Vector3
        Public Delegate Sub CarDrawer(ByVal Car As Car)
    End Class
End Namespace
