' Drives a fighting bot as a four-state machine of Patrol, Search, Attack and RunAway, on top of
' AIHelper's movement, aiming and memory of enemy positions. Each Update splits the living persons
' into team and enemies. It turns queued incoming shots into an estimate of where the shooter is
' and adds evasive velocity. It then picks a weapon, decides whether to fire and moves according
' to the state. TimeToRelax, NeedAmmo and OnCoverPoint carry over between calls: ChoseGun sets
' NeedAmmo for the Attack branch, and reaching cover makes later hits suppress that cover point.
Imports System.Linq
Imports Grandshot2.Math
Imports Grandshot2.Math.Geo
Imports Grandshot2.Gaming
Imports Grandshot2.Gaming.Weapons
Imports MathFramework

Namespace Gaming.AI.Personality
Public Class FightAI
    Inherits AIHelper
    Public Sub New()
        ' Starts in Patrol until an enemy is seen, shoots or is reported.
        State = AIState.Patrol
    End Sub
    Private State As AIState
    Private PatrolPos As Vector2
    Private TimeToChangePatrol As Single
    Private LastEnem As Person
    ''' <summary>
    ''' Search time left after contact. Shots and lost sight raise it to at least CTimeToRelax, and
    ''' it only counts down once the search spot is reached.
    ''' </summary>
    Private TimeToRelax As Single
    Const CTimeToRelax As Single = 15.0F
    ''' <summary>
    ''' Set by ChoseGun and read by the Attack branch, and it keeps its value until ChoseGun runs
    ''' again.
    ''' </summary>
    Private NeedAmmo As Boolean
    Private OnCoverPoint As Boolean
    Public Shadows Sub Init(ByVal EnemPos As Vector2)
        MyBase.Init(EnemPos)
    End Sub
    Private Sub ProcessShotQueue(ByVal Enem As Person, ByVal Team As IEnumerable(Of Person))
        If Not IsNothing(Enem) Then
            ' Only enemy shots are counted, because K sums their hints alone and is divided by c
            ' afterwards. A queue of friendly shots alone is dropped.
            Dim c As Integer = Me.ShotQueue.Where(Function(S) Not Me.Parent.IsFriend(S.Team)).Count
            If c = 0 Then ShotQueue.Clear()
            If c > 0 Then
                Dim shot As Bullet
                Dim K As Vector2
                ' Being hit while on a cover point marks that point as exposed to the enemy's last
                ' known position.
                If OnCoverPoint Then CoverQuery.SupressCoverPoint(Me.Parent.Pos, Me.GetLastKnown(Enem))
                Do While ShotQueue.Count <> 0
                    shot = ShotQueue.Dequeue
                    If Not Me.Parent.IsFriend(shot.Team) Then
                        TimeToRelax = Max(TimeToRelax, CTimeToRelax)
                        K += shot.PositionHint
                    End If
                Loop
                ' Averages the enemy hints: (100,0) and (300,200) give (200,100), which is clamped
                ' to the world and stored as the enemy's last known position.
                K /= c
                K = ClampToWorld(K)
                SetLaskKnown(Enem, K)
                ' Only Patrol escalates here, so Attack and RunAway keep their state.
                If State = AIState.Patrol Then State = AIState.Search
            End If
        End If
    End Sub

    Private Sub TakeEvasive(ByVal Enem As Person)
        Dim Count As Integer
        Dim t As Vector2
        For Each b As Bullet In Me.Enviroment.Guns.Bullets
            If b.RagdollColGroup <> Parent.Ragdoll.Parts.CollisionGroup Then
                t += Me.GetEvasiveVector(b, Enem, Me.TimeToRelax)
                Count = Count + 1
            End If
        Next
        ' Adds the mean evasive vector. Three bullets add one third of their sum, and with none
        ' Velocity is left alone.
        If Count > 0 Then Me.Velocity += t / Count
    End Sub

    Private Sub ChoseGun(ByVal Enem As Person, ByVal Team As IEnumerable(Of Person))
        Dim a As List(Of Weapon) = Parent.Weapons
        Dim w As Weapon = a(0)
        Dim enembox As Box = Enem.AABB
        ' An enemy in a car counts as ten times tougher.
        Dim mul As Single = 1I
        If Not IsNothing(Enem.Car) Then mul = 10I
        Dim val As Single
        Dim Bestres As Single
        Dim bestIndex As Integer
        NeedAmmo = False
        For i As Integer = 0 To a.Count - 1
            If a(i).Bullet.BulletType = BulletType.Freezer Then
                ' For the freezer, the value is how much freezing is still left to apply.
                val = (1I - Enem.Freezer.Value)
            Else
                ' Life divided by the effective damage multiplier, which is floored at 0.001. For
                ' example, 100 life at a combined multiplier of 0.5 gives 200, or 2000 in a car.
                val = Enem.Live.TotalLive / (Max(Enem.Live.LiveDammageMul * LiveManager.GlobalLiveDamageMul, 10I ^ -3I)) * mul
            End If
            Dim res = a(i).EvaluateWeapon(Parent.GunOrigin, Vector2.Normalize(enembox.Center - Parent.GunOrigin), enembox, val, Parent.ClickerTime)
            If Enem.Freezer.IsFreezed And (a(i).Bullet.BulletType = BulletType.Freezer) Then res = 1.0E+20F
            ' Lower results win. A freezer on a frozen enemy scores 1e20 and an empty weapon 1e10,
            ' so such a freezer loses even to an empty gun. An empty freezer scores 1e10, because
            ' this check comes second.
            If a(i).TotalBullets <= 0 Then res = 1.0E+10F
            If a(i).TotalBullets <= a(i).BulletsPerCharge * 1.0F Then NeedAmmo = True
            If i = 0 Or (res < Bestres) Then
                Bestres = res
                w = a(i)
                bestIndex = i
            End If
        Next
        Dim Am = Me.GetClosest(Parent.Game.Ammo.Ammo)
        Dim WAM = Me.GetClosest(From Ammo As Ammo In Parent.Game.Ammo.Ammo Where Ammo.Weapon <> Weapon.WeaponID.None)
        ' Pickups then override the flag. With none on the map it is cleared, and any pickup
        ' within 200 units sets it. A weapon pickup sets it within 800 units, or within 200 once
        ' three or more weapons are carried.
        If IsNothing(Am) Then
            NeedAmmo = False
        Else
            Dim f = Am.Position - Parent.Pos
            If f.Length < 200I Then NeedAmmo = True
        End If
        Dim Dist As Single = 800I
        If Parent.Weapons.Count >= 3 Then Dist = 200I
        If Not IsNothing(WAM) Then
            Dim r = WAM.Position - Parent.Pos
            If r.Length < Dist Then NeedAmmo = True
        End If
        Parent.SetWeapon(w, bestIndex)
    End Sub
    Private Sub ChoseUnchargedGun()
        Dim a As List(Of Weapon) = Parent.Weapons
        Dim w As Weapon = a(0)
        ' Among weapons with TimePerBullet over 10, takes the one with the smallest TimeToAuto. If
        ' there is none, the first weapon stays.
        Dim r As Single = 100000I
        Dim ind As Integer
        For i As Integer = 0 To a.Count - 1
            Dim ta = a(i)
            If ta.TimePerBullet > 10.0F Then
                If ta.TimeToAuto < r Then
                    w = ta
                    ind = i
                    r = ta.TimeToAuto
                End If
            End If
        Next
        Parent.SetWeapon(w, ind)
    End Sub
    Private Sub TeamDistance(ByVal P As Person, ByVal Team As IEnumerable(Of Person))
        If Not IsNothing(P) Then
            Dim scape = Parent.Pos - P.Pos
            ' Closer than 150 units to the teammate, the bot is nudged away by a unit vector.
            If scape.Length < 150I Then Velocity += Vector2.Normalize(scape)
            If scape.Length > 400I Then
                ' Beyond 400 units, only the member nearest that teammate walks toward it, and
                ' only if that member is this bot.
                Dim UsedPerson = GetClosest((From Person In Team Where Person.Index <> P.Index), P.Pos)
                If UsedPerson.Index = Parent.Index Then Me.GetTo(P.Pos, 0.0F)
            End If
        End If
    End Sub
    Private NearestAmmo As Ammo
    Private Sub GetSomeAmmo()
        ' Weapon pickups come first, with any pickup as the fallback.
        NearestAmmo = GetClosest(From Ammo In Parent.Game.Ammo.Ammo Where Ammo.Weapon <> Weapon.WeaponID.None)
        If IsNothing(NearestAmmo) Then NearestAmmo = GetClosest(From Ammo In Parent.Game.Ammo.Ammo)
        If Not IsNothing(NearestAmmo) Then Me.GetTo(NearestAmmo.Position, 0.0F)
    End Sub
    Private Function IsRocketDangerous(ByVal Team As IEnumerable(Of Person), ByVal ExplosionPos As Vector2) As Boolean
        For Each Person As Person In Team
            Dim scape = Person.Pos - ExplosionPos
            ' The team includes the bot itself, so a blast within 300 units of it also counts.
            If scape.Length < 300I Then Return True
        Next
        Return False
    End Function
    Public Overrides Sub JustInformedEnemPos(ByVal Person As Person, ByVal Position As Vector2)
        LastPersonKnownPositions(Person.Index) = Position
        ' Zero invisibility time makes this enemy the freshest, so Update takes it as LastEnem
        ' while nobody is in sight.
        LastTimeInvisibleInfo(Person.Index) = 0I
        If State = AIState.Patrol Then State = AIState.Search
    End Sub
    Public Overrides Sub Reset()
        MyBase.Reset()
        TimeToRelax = 0I
        ShotQueue.Clear()
    End Sub
    ''' <summary>
    ''' One think step: Attack the closest enemy in sight, RunAway to cover while the shield is
    ''' down, Search where an enemy was last known, and otherwise Patrol the unseen cells.
    ''' </summary>
    Public Overrides Sub Update(ByVal dt As Single)
        MyBase.Update(dt)
        ' The team holds this fighter too, because TeamDistance looks for it among the members.
        Dim Team As List(Of Person) = (From P In Enviroment.Persons Where P.IsLive AndAlso (P.Index = Parent.Index OrElse P.IsFriend(Parent.Team))).ToList
        Dim Enems As List(Of Person) = (From P In Enviroment.Persons Where P.IsLive AndAlso P.Index <> Parent.Index AndAlso Not P.IsFriend(Parent.Team)).ToList
        Dim Enem As Person = GetClosest(From P In Enems Where CanSee(P))
        ' A gun is chosen on engaging, and again while it reloads, runs dry or ammo is wanted.
        Dim Engage As Boolean = State <> AIState.Attack OrElse Not Enem Is LastEnem
        ' With nobody in sight, the enemy with the freshest news is the one searched for and the
        ' one taken as the shooter.
        LastEnem = If(Enem, Enems.OrderBy(Function(P) LastTimeInvisibleInfo(P.Index)).FirstOrDefault)
        ' Seeing an enemy doesn't end RunAway, so fleeing goes on until the shield returns.
        If Not IsNothing(Enem) AndAlso State <> AIState.RunAway Then State = AIState.Attack
        ' With no living enemies, there is nothing to search for.
        If IsNothing(LastEnem) Then State = AIState.Patrol

        ProcessShotQueue(LastEnem, Team)
        TakeEvasive(LastEnem)
        EvadeGeoms(Enviroment.World)
        EvadeFire(Enviroment.Parts)

        Parent.Shoting = False
        If Not IsNothing(Enem) Then
            If Engage OrElse NeedAmmo OrElse Parent.Weapon.Reloading OrElse Parent.Weapon.TotalBullets <= 0 Then ChoseGun(Enem, Team)
            Aim(Enem)
            ' Fires when on target, with no friend in the line, and holds a rocket whose blast
            ' would reach the team.
            Parent.Shoting = (Aiming OrElse InFront(Enem)) AndAlso Not IsFriendInFront() AndAlso
                Not (Parent.Weapon.Bullet.BulletType = BulletType.Rocket AndAlso IsRocketDangerous(Team, Parent.PointingLaser))
        End If

        Select Case State
            Case AIState.Attack
                If IsNothing(Enem) Then
                    ' Losing sight guarantees at least CTimeToRelax of searching.
                    TimeToRelax = Max(TimeToRelax, CTimeToRelax)
                    State = AIState.Search
                ElseIf Parent.Live.Shield <= 0 Then
                    State = AIState.RunAway
                Else
                    mObjetive = GetLastKnown(Enem)
                    If NeedAmmo Then
                        GetSomeAmmo()
                        ' The action takes a weapon pickup once it is within reach.
                        If Not IsNothing(NearestAmmo) AndAlso NearestAmmo.Weapon <> Weapon.WeaponID.None AndAlso (NearestAmmo.Position - Parent.Pos).Length < 140I Then DoAction = True
                    ElseIf PositionalDefence.HasValue AndAlso (PositionalDefence.Value - Parent.Pos).Length > 300I Then
                        GetTo(PositionalDefence.Value, 0.0F)
                    Else
                        ' A shared objective gives each member a point about 300 units from it. A
                        ' lone fighter gets the objective itself and keeps 300 units off.
                        GetTo(TeamPosition, Max(300I - (TeamPosition - mObjetive).Length, 0I))
                    End If
                End If
            Case AIState.RunAway
                ' Fleeing ends once the shield is back to 1 or more, or once no enemy remains.
                If IsNothing(LastEnem) OrElse Parent.Live.Shield >= 1I Then
                    OnCoverPoint = False
                    State = AIState.Search
                Else
                    Dim EnemPos As Vector2 = GetLastKnown(LastEnem)
                    Dim Covers As List(Of Vector2) = CoverQuery.GetCoverPoints(Parent.Pos, EnemPos)
                    ' Heads for the nearest cover point, and moves straight away from the enemy
                    ' when there is none.
                    If Covers.Count > 0 Then
                        mObjetive = GetClosest(Covers)
                        OnCoverPoint = GetTo(mObjetive, 0.0F)
                    Else
                        StraightAwayFrom(EnemPos, 1000I)
                    End If
                End If
            Case AIState.Search
                If PositionalDefence.HasValue Then
                    mObjetive = PositionalDefence.Value
                Else
                    ' LastEnem is set here, because an empty enemy list has already forced Patrol.
                    mObjetive = LastPersonKnownPositions(LastEnem.Index)
                End If
                ' The relax time runs only once the place is reached.
                If GetTo(mObjetive, 0.0F) Then
                    TimeToRelax -= dt
                    If TimeToRelax <= 0 Then State = AIState.Patrol
                End If
            Case Else
                ' The first teammate other than the bot sets the spacing, and a lone bot passes
                ' Nothing and skips it.
                TeamDistance(Team.FirstOrDefault(Function(P) P.Index <> Parent.Index), Team)
                ChoseUnchargedGun()
                If PositionalDefence.HasValue Then
                    mObjetive = PositionalDefence.Value
                    GetTo(mObjetive, 0.0F)
                Else
                    ' Walks to the nearest cell not yet seen, and picks another once it is reached
                    ' or its time is up.
                    TimeToChangePatrol -= dt
                    If TimeToChangePatrol <= 0 Then
                        ' The fog's MaxTimeToReach for the new target becomes the time before the
                        ' next switch.
                        PatrolPos = Fogwar.Update(dt, Parent.Pos, Enviroment, True)
                        TimeToChangePatrol = Fogwar.MaxTimeToReach
                    End If
                    mObjetive = PatrolPos
                    If GetTo(PatrolPos, 0.0F) Then TimeToChangePatrol = 0I
                End If
        End Select
        ' With no enemy in sight, the bot looks toward its objective.
        If IsNothing(Enem) Then Aim(mObjetive)
    End Sub
End Class
End Namespace
