' Supplies the shared toolkit that concrete AI controllers build on. It holds the controlled
' Person, the game, a pathfinder and cover and min/max-height queries, plus a per-frame steering
' Velocity that Preupdate zeroes and the movement, evasion and fire-avoidance helpers then add to.
' Knowledge of other persons lives in arrays indexed by Person.Index: last known positions, fed by
' InformEnemPos and rocket alerts; last known velocities, refreshed only while a person is seen;
' and timers that Update advances. GetTo clamps a goal to the canvas, reuses or recomputes a path,
' and steers toward the furthest waypoint in clear line of sight. Aim leads moving targets for
' bullets or computes a throw velocity for projectiles, and subclasses react to sightings through
' JustInformedEnemPos.
Imports Grandshot2.Math.Geo
Imports MathFramework
Imports FarseerGames.FarseerPhysics.Collisions
Imports Grandshot2.Gaming.Weapons
Imports Grandshot2.Gaming.Weapons.Weapon
Imports Grandshot2.Gaming.Effects
Imports Grandshot2.Gaming.AI

Namespace Gaming.AI

    Partial Public MustInherit Class AIHelper
        Implements IArtificialInteligence

        ''' <summary>
        ''' The game world, used for static geoms, particles, canvas bounds and ragdoll-to-person
        ''' lookup.
        ''' </summary>
        Private mEnviroment As Game

        ''' <summary>
        ''' The person being steered; most helpers measure from its Pos, FeetPos or gun origin.
        ''' </summary>
        Private mParent As Person

        Private mPathfinder As IPathfinder

        Private mCoverQuery As ICoverQuery

        ''' <summary>
        ''' Steering vector built up during a frame: Preupdate resets it to zero, then StraightGoTo,
        ''' StraightAwayFrom and EvadeGeoms add to it.
        ''' </summary>
        Private mVelocity As Vector2

        ''' <summary>
        ''' Protected so subclasses can set the goal, which callers see read-only through Objetive.
        ''' </summary>
        Protected mObjetive As Vector2

        Private mShotQueue As New Queue(Of Bullet)

        Private mDoAction As Boolean

        Private mTeamPosition As Vector2

        Private mMinMaxQuery As IMinMaxQuery

        Public mFogwar As FogWar

        Public Path As List(Of Vector2)

        ''' <summary>
        ''' Each array has 41 slots (upper bound 40) addressed by Person.Index, so an index above 40
        ''' is out of range; positions are written through SetLaskKnown.
        ''' </summary>
        Public LastPersonKnownPositions(40) As Vector2
        ''' <summary>
        ''' Written only by GetLastKnownVelocity, so a slot keeps its old value (zero if never set)
        ''' while the person is unseen.
        ''' </summary>
        Public LastPersonKnownVelocities(40) As Vector2
        ''' <summary>
        ''' Each slot grows by dt on every Update; Init starts them all at 100.
        ''' </summary>
        Public LastTimeInvisibleInfo(40) As Single

        ''' <summary>
        ''' Set by Aim: true once a throw velocity is computed, or when the gun points close enough
        ''' to the aim point.
        ''' </summary>
        Public Aiming As Boolean


        Public Property Enviroment() As Game Implements IArtificialInteligence.Enviroment
            Get
                Return mEnviroment
            End Get
            Set(ByVal value As Game)
                mEnviroment = value
            End Set
        End Property

        Public Property Parent() As Person Implements IArtificialInteligence.Parent
            Get
                Return mParent
            End Get
            Set(ByVal value As Person)
                mParent = value
            End Set
        End Property

        Public Property Pathfinder() As IPathfinder Implements IArtificialInteligence.Pathfinder
            Get
                Return mPathfinder
            End Get
            Set(ByVal value As IPathfinder)
                mPathfinder = value
            End Set
        End Property

        Public Property CoverQuery() As ICoverQuery Implements IArtificialInteligence.CoverQuery
            Get
                Return mCoverQuery
            End Get
            Set(ByVal value As ICoverQuery)
                mCoverQuery = value
            End Set
        End Property

        Public Property Velocity() As Vector2 Implements IArtificialInteligence.Velocity
            Get
                Return mVelocity
            End Get
            Set(ByVal value As Vector2)
                mVelocity = value
            End Set
        End Property

        Public ReadOnly Property Objetive() As Vector2 Implements IArtificialInteligence.Objetive
            Get
                Return mObjetive
            End Get
        End Property

        Public ReadOnly Property ShotQueue() As Queue(Of Bullet) Implements IArtificialInteligence.ShotQueue
            Get
                Return mShotQueue
            End Get
        End Property

        Public Property DoAction() As Boolean Implements IArtificialInteligence.DoAction
            Get
                Return mDoAction
            End Get
            Set(ByVal value As Boolean)
                mDoAction = value
            End Set
        End Property

        Public Sub InformEnemPos(ByVal Person As Person, ByVal Position As Vector2) Implements IArtificialInteligence.InformEnemPos
            ' The position is stored before the hook runs so overrides of JustInformedEnemPos
            ' already find it in LastPersonKnownPositions.
            SetLaskKnown(Person, Position)
            JustInformedEnemPos(Person, Position)
        End Sub

        ''' <summary>
        ''' Hook for subclasses; GetEvasiveVector also calls it when an incoming rocket gives away
        ''' its shooter.
        ''' </summary>
        Public MustOverride Sub JustInformedEnemPos(ByVal Person As Person, ByVal Position As Vector2)

        Public Property TeamPosition() As Vector2 Implements IArtificialInteligence.TeamPosition
            Get
                Return mTeamPosition
            End Get
            Set(ByVal value As Vector2)
                mTeamPosition = value
            End Set
        End Property

        Public Property MinMaxQuery() As IMinMaxQuery Implements IArtificialInteligence.MinMaxQuery
            Get
                Return mMinMaxQuery
            End Get
            Set(ByVal value As IMinMaxQuery)
                mMinMaxQuery = value
            End Set
        End Property

        ''' <summary>
        ''' These overloads forward to the generic search and measure from Parent.Pos unless a
        ''' position is given.
        ''' </summary>
        Protected Function GetClosest(ByVal Geoms As IEnumerable(Of Geom)) As Geom
            Return GetClosest(Of Geom)(Geoms, Function(G) G.Position, Parent.Pos)
        End Function

        Protected Function GetClosest(ByVal Ammo As IEnumerable(Of Grandshot2.Gaming.Weapons.Ammo)) As Grandshot2.Gaming.Weapons.Ammo
            Return GetClosest(Of Grandshot2.Gaming.Weapons.Ammo)(Ammo, Function(A) A.Position, Parent.Pos)
        End Function

        Protected Function GetClosest(ByVal Points As IEnumerable(Of Vector2)) As Vector2
            Return GetClosest(Of Vector2)(Points, Function(P) P, Parent.Pos)
        End Function

        Protected Function GetClosest(ByVal Points As IEnumerable(Of Vector2), ByVal Pos As Vector2) As Vector2
            Return GetClosest(Of Vector2)(Points, Function(P) P, Pos)
        End Function

        Protected Function GetClosest(ByVal Geoms As IEnumerable(Of Geom), ByVal Position As Vector2) As Geom
            Return GetClosest(Of Geom)(Geoms, Function(G) G.Position, Position)
        End Function

        Protected Function GetClosest(ByVal Persons As IEnumerable(Of Person)) As Person
            Return GetClosest(Persons, Parent.Pos)
        End Function

        ''' <summary>
        ''' Unlike the generic search, a flamethrower carrier's squared distance is scaled by 0.2,
        ''' so such a person ranks as closer: one at 400 units (160000 becomes 32000) beats a
        ''' rifleman at 200 (40000). Returns Nothing for Nothing or empty input, and on a tie keeps
        ''' the earlier person.
        ''' </summary>
        Public Shared Function GetClosest(ByVal Persons As IEnumerable(Of Person), ByVal Position As Vector2) As Person
            If IsNothing(Persons) Then
                Return Nothing
            End If
            ' -1 means no candidate yet; squared lengths are never negative, so the first person
            ' always takes the slot.
            Dim dis As Single = -1
            Dim cp As Person = Nothing
            For Each P In Persons
                Dim vec As Vector2 = P.Pos - Position
                Dim d As Single = vec.LengthSquared
                If P.Weapon.ID = Weapon.WeaponID.Flamethrower Then d *= 0.2F
                If dis < 0 OrElse d < dis Then
                    dis = d
                    cp = P
                End If
            Next
            Return cp
        End Function

        ''' <summary>
        ''' Compares squared lengths, which keeps the same order as real distances without a square
        ''' root; ties keep the earlier item. Nothing or empty input gives the default of T, which
        ''' for the Vector2 overloads is Vector2.Zero.
        ''' </summary>
        Public Shared Function GetClosest(Of T)(ByVal Objects As IEnumerable(Of T), ByVal GetPosition As Func(Of T, Vector2), ByVal Position As Vector2) As T
            If IsNothing(Objects) Then Return Nothing
            Dim dis As Single = -1
            Dim cp As T = Nothing
            For Each P In Objects
                Dim vec As Vector2 = GetPosition(P) - Position
                Dim d As Single = vec.LengthSquared
                If dis < 0 OrElse d < dis Then
                    dis = d
                    cp = P
                End If
            Next
            Return cp
        End Function

        ''' <summary>
        ''' Casts a 10000-unit ray from the gun origin along the gun direction and reports whether
        ''' it touches any of the person's game geoms.
        ''' </summary>
        Protected Function InFront(ByVal Person As Person) As Boolean
            Dim Origin As Vector2 = Parent.GunOrigin
            Dim Dest As Vector2 = Origin + Parent.GunDirection * 10000
            Dim Intersections As List(Of Intersection) = GunManager.GetIntersections(Origin, Dest, Person.GetGameGeoms)
            Return Intersections.Count <> 0
        End Function

        Protected Function IsFriendInFront() As Boolean
            ' A ragdoll value of -1 marks a geom that is not part of a ragdoll, so only geoms of a
            ' person's body are checked for a friendly team.
            If Not IsNothing(Parent.PointingGeom) AndAlso Parent.PointingGeom.Parameters.ragdoll <> -1 Then
                Dim Person As Person = Enviroment.GetPersonByRagdollID(Parent.PointingGeom.Parameters.ragdoll)
                If Parent.IsFriend(Person.Team) Then Return True
            End If
            Return False
        End Function

        Public Property Fogwar() As FogWar Implements IArtificialInteligence.Fogwar
            Get
                Return mFogwar
            End Get
            Set(ByVal value As FogWar)
                mFogwar = value
            End Set
        End Property

        ''' <summary>
        ''' Steers toward the last path waypoint, in path order, that is visible from both Pos and
        ''' FeetPos past static geoms. Returns true when the feet are within 120 units of the
        ''' clamped goal, whatever MinDis is. Example: path A, B, C where only A and B are visible
        ''' gives j = 1, and B is approached with MinDis 0.
        ''' </summary>
        Public Function GetTo(ByVal Pos As Vector2, ByVal MinDis As Single) As Boolean
            Pos = ClampToWorld(Pos)
            CalcPath(Pos)
            Dim GoPos As Vector2 = Path(0)
            ' j starts at 0, so if no waypoint is visible the AI still heads for Path(0).
            Dim j As Integer
            For i As Integer = 0 To Path.Count - 1
                Dim P As Vector2 = Path(i)
                If IsVisible(P, Enviroment.GetStaticGeoms) Then
                    GoPos = P
                    j = i
                End If
            Next
            ' Only the final waypoint honours MinDis; intermediate ones are approached all the way
            ' so the path is followed around corners.
            If j = Path.Count - 1 Then
                StraightGoTo(GoPos, MinDis)
            Else
                StraightGoTo(GoPos, 0)
            End If
            Dim Vec As Vector2 = Pos - Parent.FeetPos
            Dim ReachedEndPoint As Boolean = Vec.Length < 120
            If ReachedEndPoint Then
                ' On arrival the waypoints up to and including the one steered at are dropped from
                ' the cached path.
                Path.RemoveRange(0, j + 1)
            End If
            Return ReachedEndPoint
        End Function

        Public Function GetLastKnownVelocity(ByVal P As Person) As Vector2
            ' Friends' velocities are always refreshed. An enemy's is refreshed only within 650
            ' units, with no smoke or fire in between and a clear line past static geoms;
            ' otherwise the stored value is returned.
            If P.IsFriend(Parent.Team) Then
                LastPersonKnownVelocities(P.Index) = P.Velocity
            Else
                Dim vec As Vector2 = P.Pos - Parent.Pos
                If vec.Length < 650 AndAlso IsVisibleThroughSmoke(P.Pos) AndAlso IsVisible(P.Pos) Then
                    LastPersonKnownVelocities(P.Index) = P.Velocity
                End If
            End If
            Return LastPersonKnownVelocities(P.Index)
        End Function

        Public Sub SetLaskKnown(ByVal P As Person, ByVal Position As Vector2)
            LastPersonKnownPositions(P.Index) = Position
        End Sub

        Public Function GetTo(ByVal P As Person, ByVal MinDis As Single) As Boolean
            ' Uses the remembered position, not the person's true one.
            Dim Pos As Vector2 = GetLastKnown(P)
            Return GetTo(Pos, MinDis)
        End Function

        Public Function GetTo(ByVal G As Geom, ByVal MinDis As Single) As Boolean
            Return GetTo(G.Position, MinDis)
        End Function

        ''' <summary>
        ''' Tests the segment from Parent.Pos to Point against circles around smoke and fire
        ''' particles, and returns false on the first one it crosses.
        ''' </summary>
        Public Function IsVisibleThroughSmoke(ByVal Point As Vector2) As Boolean
            For Each P In Enviroment.Parts.Particles

                If P.Type = ParticleType.Smoke Or P.Type = ParticleType.Fire Then
                    Dim rad As Single
                    Select Case P.Type
                        Case ParticleType.Smoke
                            rad = ParticleSystem.GetSmokeRadius(P.Life, P.LifeTime)
                        Case ParticleType.Fire
                            rad = ParticleSystem.GetFireRadius(P.Life, P.LifeTime)
                    End Select
                    ' The shrink factor stays 1 until Life/LifeTime reaches 0.3 and then falls
                    ' linearly. At a ratio of 0.8 it is 0.5, so the radius is a quarter of the
                    ' base radius.
                    Dim Radius As Single = rad * (1 - Max(P.Life / P.LifeTime - 0.3F, 0)) * 0.5F

                    ' Particles at a ratio of 0.9 or more never block the view.
                    If P.Life / P.LifeTime < 0.9F Then
                        If LineCircle_Intersection(P.Pos, Radius, Parent.Pos, Point) Then
                            Return False
                        End If
                    End If
                End If

            Next
            Return True
        End Function

        ''' <summary>
        ''' Only static geoms block this line from Parent.Pos; moving bodies and persons do not.
        ''' </summary>
        Public Function IsVisible(ByVal Point As Vector2) As Boolean
            Dim Origin As Vector2 = Parent.Pos
            Dim Intersections As List(Of Intersection) = GunManager.GetIntersections(Origin, Point, Enviroment.GetStaticGeoms)
            Return Intersections.Count = 0
        End Function

        ''' <summary>
        ''' Needs clear lines from both Pos and FeetPos, so a point hidden from the feet by a low
        ''' ledge counts as not visible. This keeps GetTo from choosing waypoints the body cannot
        ''' reach in a straight line.
        ''' </summary>
        Public Function IsVisible(ByVal Point As Vector2, ByVal Geoms As IEnumerable(Of Geom)) As Boolean
            Dim Origin As Vector2 = Parent.Pos
            Dim Intersections As List(Of Intersection) = GunManager.GetIntersections(Origin, Point, Geoms)
            Return Intersections.Count = 0 AndAlso GunManager.GetIntersections(Parent.FeetPos, Point, Geoms).Count = 0
        End Function

        Public Function IsVisible(ByVal Origin As Vector2, ByVal Point As Vector2, ByVal Geoms As IEnumerable(Of Geom)) As Boolean
            Dim Intersections As List(Of Intersection) = GunManager.GetIntersections(Origin, Point, Geoms)
            Return Intersections.Count = 0
        End Function

        ''' <summary>
        ''' Adds a unit push with a dead band of 10 either side of MinDis. With MinDis 100 the AI
        ''' approaches beyond 110, backs off under 90 and holds still between; with MinDis 0 it
        ''' approaches until within 10.
        ''' </summary>
        Public Function StraightGoTo(ByVal Pos As Vector2, ByVal MinDis As Single) As Vector2
            Dim vec As Vector2 = Pos - Parent.FeetPos
            If vec.Length > MinDis + 10 Then
                Velocity += Vector2.Normalize(vec)
            ElseIf vec.Length < MinDis - 10 Then
                Velocity -= Vector2.Normalize(vec)
            End If
        End Function

        ''' <summary>
        ''' Pushes away 1.7 times as hard as StraightGoTo pulls, and returns whether it pushed.
        ''' </summary>
        Public Function StraightAwayFrom(ByVal Pos As Vector2, ByVal MaxDis As Single) As Boolean
            Dim vec As Vector2 = Pos - Parent.FeetPos
            If vec.Length < MaxDis Then
                Velocity -= Vector2.Normalize(vec) * 1.7F
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Aims at the last known position shifted by +20 on Y. For guns the point is led by the
        ''' last known velocity and the bullet speed; for throws the point is used as it is.
        ''' </summary>
        Public Sub Aim(ByVal Person As Person)
            Dim Pos As Vector2 = GetLastKnown(Person)
            Dim _NewPos As Vector2 = Pos + New Vector2(0, 20)
            Dim Vel As Vector2 = GetLastKnownVelocity(Person)
            Dim NewPos As Vector2
            If Parent.ThrowingProjectile Then
                NewPos = _NewPos
            Else
                NewPos = PredictPosition(Parent.GunOrigin, Parent.Weapon.Bullet.Velocity, _NewPos, Vel)
            End If
            Aim(NewPos, 13)
        End Sub

        Public Sub Aim(ByVal Point As Vector2)
            Aim(Point, 13)
        End Sub

        Public Sub Aim(ByVal Point As Vector2, ByVal ProjectileVelMul As Single)
            If Parent.ThrowingProjectile Then
                ' Gravity's Y is negated before the throw is solved; ProjectileVelMul is passed
                ' through unchanged (13 from the other overloads).
                Dim vel As Vector2 = ComputeProjectileShotVel(Parent.ProjectileInitialPosition, Point, -Parent.Simulator.Gravity.Y, ProjectileVelMul)
                Parent.ProjectileVelocity = vel
                ' A throw counts as aimed as soon as its velocity is set.
                Aiming = True
            Else
                Parent.Ragdoll.AimingPoint = Point
                ' True when 1 minus the dot of the unit aim direction and GunDirection is under
                ' 0.02. If GunDirection has unit length, that is an angle under about 11.5 degrees
                ' (the arccos of 0.98).
                Aiming = System.Math.Abs(1 - Vector2.Dot(Vector2.Normalize(Parent.Ragdoll.AimingPoint - Parent.GunOrigin), Parent.GunDirection)) < 0.02F
            End If
        End Sub

        ''' <summary>
        ''' If the goal is directly visible, the path becomes just the goal and the result is true.
        ''' Otherwise the cached path is kept only while its last waypoint sees the goal and its
        ''' first is visible from the AI; failing that, a new path is requested from the feet.
        ''' </summary>
        Private Function CalcPath(ByVal Pos As Vector2) As Boolean
            Dim Geoms As IEnumerable(Of FarseerGames.FarseerPhysics.Collisions.Geom) = Enviroment.GetStaticGeoms
            If IsNothing(Path) Then Path = New List(Of Vector2)
            If IsVisible(Pos, Geoms) Then
                Path.Clear()
                Path.Add(Pos)
                Return True
            End If
            If Path.Count = 0 OrElse Not IsVisible(Path(Path.Count - 1), Pos, Geoms) OrElse Not IsVisible(Path(0), Geoms) Then
                Path = Pathfinder.FindPath(Parent.FeetPos, Pos)
            End If
            Return False
        End Function

        ''' <summary>
        ''' Linear lead: flight time is distance divided by projectile speed, capped at 10. Example:
        ''' a target 500 units away, speed 100, gives 5; a target moving (2, 0) is aimed 10 units
        ''' further along X.
        ''' </summary>
        Public Shared Function PredictPosition(ByVal Origin As Vector2, ByVal ProjVelocity As Single, ByVal Objetive As Vector2, ByVal ObjVelocity As Vector2) As Vector2
            Dim Distance As Single = (Objetive - Origin).Length
            Dim Time As Single = Distance / ProjVelocity
            Time = Min(Time, 10)
            Return Objetive + ObjVelocity * Time
        End Function

        ''' <summary>
        ''' Two parts. An enemy rocket within 700 units and in sight reveals its shooter at the
        ''' clamped PositionHint, raises TimeToRelax to at least 1000 and adds a push away from the
        ''' rocket's static impact point when that lies within 600. Any bullet whose look-ahead
        ''' segment crosses a circle around the AI's box then adds a sideways dodge.
        ''' </summary>
        Public Function GetEvasiveVector(ByVal Bullet As Bullet, ByVal Enem As Person, ByRef TimeToRelax As Single) As Vector2
            Dim Vec As Vector2
            Dim PeekRange As Single = 20
            If Bullet.Type = BulletType.Rocket Then
                PeekRange = 100
            End If
            If Not Bullet.AlertPass AndAlso Not Parent.IsFriend(Bullet.Team) AndAlso Not IsNothing(Enem) Then
                If Bullet.Type = BulletType.Rocket Then
                    Dim vec1 As Vector2 = Parent.Pos - Bullet.Position
                    If vec1.Length < 700 Then
                        If IsVisible(Bullet.Position) Then
                            ' The flag is stored on the bullet, so this alert block runs once per
                            ' bullet.
                            Bullet.AlertPass = True

                            SetLaskKnown(Enem, ClampToWorld(Bullet.PositionHint))
                            TimeToRelax = Max(TimeToRelax, 1000)

                            JustInformedEnemPos(Enem, ClampToWorld(Bullet.PositionHint))

                            Dim vec2 As Vector2 = Parent.Pos - Bullet.StaticIntersection.Pos
                            If Not IsNothing(Bullet.StaticIntersection.Geom) AndAlso vec2.Length < 600 Then
                                Vec += Vector2.Normalize(Parent.Pos - Bullet.StaticIntersection.Pos) * 1.0F
                            End If
                        End If
                    End If
                End If
            End If
            ' Rockets use a circle six times the box's shortest side and look 100 velocity steps
            ' ahead; other bullets use three times and 20 steps.
            Dim Mul As Single = If(Bullet.Type = BulletType.Rocket, 6, 3)
            If LineCircle_Intersection(Parent.AABB.GetCenter, Parent.AABB.GetShortestSide * Mul, Bullet.Position, Bullet.Position + Bullet.Velocity * PeekRange) Then
                Dim Fwd As Vector2 = Vector2.Normalize(Bullet.Velocity)
                ' The perpendicular to the flight is first flipped so that its dot with (0, 1) is
                ' not positive, giving a fixed baseline before the height test.
                Dim Left As Vector2 = Vector2.Normalize(New Vector2(-Fwd.Y, Fwd.X))
                Dim Evasive As Vector2 = Left
                If Vector2.Dot(Evasive, New Vector2(0, 1)) > 0 Then
                    Evasive = -Evasive
                End If
                Dim MinY As Single = MinMaxQuery.GetMinY(Parent.Pos)
                Dim MaxY As Single = MinMaxQuery.GetMaxY(Parent.Pos)
                ' With less than 150 units of vertical span here, the result is a fixed horizontal
                ' 10 in the bullet's X direction, and any rocket-impact push is not included.
                If System.Math.Abs(MinY - MaxY) < 150 Then
                    Return New Vector2(If(Bullet.Velocity.X > 0, 10, -10), 0)
                End If
                Dim Proj As Vector2 = Project(Parent.Pos - Bullet.Position, Bullet.Velocity) + Bullet.Position

                ' Flips the dodge when Proj.Y is below the midpoint of MinY and MaxY.
                If Proj.Y < (MinY + MaxY) * 0.5F Then
                    Evasive = -Evasive
                End If

                ' The dodge is weighted 2 and added to any rocket-impact push.
                Return Evasive * 2 + Vec
            End If
            Return Vec
        End Function

        ''' <summary>
        ''' Turns a normal so its dot with (0, 1) is not positive. Then, if the vertical span is
        ''' under 150, it is replaced by the direction from HotPoint to the AI at the same length;
        ''' otherwise it flips when HotPoint lies below the span's midpoint.
        ''' </summary>
        Public Function SetEvasiveVectorDirection(ByVal Normal As Vector2, ByVal HotPoint As Vector2) As Vector2
            Dim Evasive As Vector2 = Normal
            If Vector2.Dot(Evasive, New Vector2(0, 1)) > 0 Then
                Normal = -Normal
            End If
            Dim MinY As Single = MinMaxQuery.GetMinY(Parent.Pos)
            Dim MaxY As Single = MinMaxQuery.GetMaxY(Parent.Pos)
            If System.Math.Abs(MinY - MaxY) < 150 Then
                Normal = Vector2.Normalize((Parent.Pos - HotPoint)) * Normal.Length
            ElseIf HotPoint.Y < (MinY + MaxY) * 0.5F Then
                Normal = -Normal
            End If
            Return Normal
        End Function

        Public Function GetEvasiveVector(ByVal Geom As Geom) As Vector2
            Dim AABB As AABB = Parent.AABB
            Dim P1 As Vector2 = (AABB.Min + AABB.Max) * 0.5F
            ' Half the box's diagonal, then enlarged by 20%: a 40 by 100 box gives about 53.9,
            ' then about 64.6.
            Dim R As Single = (AABB.Min - P1).Length
            R *= 1.2F
            Dim t As Single = 15
            Dim Velocity As Vector2
            Velocity = (Geom.center + Geom.Body.LinearVelocity * t)
            Dim HotPoint As Vector2
            ' Sweeps the geom's circle over 15 steps of its velocity as a capsule; a hit returns a
            ' unit normal of that velocity oriented by SetEvasiveVectorDirection, and a miss
            ' returns zero.
            If CircleCapsuleIntersection(P1, R, Geom.center + Geom.Position, Velocity + Geom.Position, Geom.radius, HotPoint) Then
                Return SetEvasiveVectorDirection(Vector2.Normalize(Normal(Geom.Body.LinearVelocity)), HotPoint)
            End If
            Return Vector2.Zero
        End Function

        Public Sub EvadeGeoms(ByVal Geoms As IEnumerable(Of Geom))
            Dim Vec As Vector2
            For Each G In Geoms
                If Not G.Body.IsStatic Then
                    Dim w As Single = (System.Math.Abs(G.Body.AngularVelocity) + G.Body.LinearVelocity.Length) * G.Body.Mass
                    ' Only moving geoms with (angular + linear speed) × mass above 10 are dodged,
                    ' whichever way they spin.
                    ' E.g. mass 2 at speed 4 gives 8 and is ignored.
                    If w > 10 Then
                        Vec += GetEvasiveVector(G)
                    End If
                End If
            Next
            ' The horizontal part is discarded, so moving bodies are dodged only vertically,
            ' scaled by 5.
            Vec.X = 0
            Me.Velocity += Vec * 5
        End Sub

        Public Sub EvadeFire(ByVal Parts As ParticleSystem)
            Dim R As Single = 200
            ' Collects small fire emitters within 200 units of the AI.
            Dim FireParts As IEnumerable(Of Particle) = (From P As Particle In Parts.Particles Where P.Type = ParticleType.SmallFireEmiter And (P.Pos - Parent.Pos).Length < R)
            Dim Pos As Vector2
            Dim Count As Integer
            If Not IsNothing(FireParts) Then
                For Each P In FireParts
                    Pos += P.Pos
                    Count += 1
                Next
                If Count > 0 Then
                    ' The centroid of emitters within 200 lies within 200 of the AI, inside the
                    ' 400 limit passed on, so any emitter found always causes a push away.
                    Pos /= Count
                    StraightAwayFrom(Pos, R * 2)
                End If
            End If

        End Sub

        ''' <summary>
        ''' Only advances the per-person timers; an override that skips MyBase.Update leaves them
        ''' frozen.
        ''' </summary>
        Public Overridable Sub Update(ByVal dt As Single) Implements IArtificialInteligence.Update
            For i As Integer = 0 To LastTimeInvisibleInfo.Length - 1
                LastTimeInvisibleInfo(i) += dt
            Next
        End Sub

        Public Overridable Sub Preupdate(ByVal dt As Single) Implements IArtificialInteligence.Preupdate
            ' Clears last frame's steering so the helpers called this frame start from zero.
            Velocity = Vector2.Zero
        End Sub

        Dim ParentInitialPosition As Vector2

        Public Sub Init(ByVal Pos As Vector2) Implements IArtificialInteligence.Init
            ParentInitialPosition = Pos
            For i As Integer = 0 To LastTimeInvisibleInfo.Length - 1
                ' 100 makes every person start as if unseen for a long time.
                LastTimeInvisibleInfo(i) = 100
            Next
        End Sub

        Public Function ClampToWorld(ByVal Position As Vector2) As Vector2
            ' Clamps each component into the canvas bounds, so goals and sighting hints never
            ' leave the world.
            Return Vector2.Clamp(Position, Enviroment.Canvas.Min, Enviroment.Canvas.Max)
        End Function

        Public Overridable Sub Reset() Implements IArtificialInteligence.Reset
            ' Clears the defended position so the nullable holds no value.
            PositionalDefence = Nothing
        End Sub

        Public Property PositionalDefence As Vector2? Implements IArtificialInteligence.PositionalDefence

    End Class

End Namespace
