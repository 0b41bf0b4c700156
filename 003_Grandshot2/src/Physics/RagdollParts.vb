' Builds and drives a jointed ragdoll of eleven Farseer geoms linked by eleven pin joints, all
' sized from one scale factor. The constructor creates the parts and fills Geoms and Joints in a
' fixed order. It then sets breakpoints and snapshots each geom's offset, rotation, collision
' group and attached joint indices. Reset, EnableJoints and UpdateDependences all rely on that
' snapshot and on the shared index order. While posing, the foot and hand routines place limb
' pairs with a simple two-segment reach; afterwards UpdateDependences disables dependent joints
' and drops parts that are left with no enabled joint.
Imports FarseerGames.FarseerPhysics
Imports FarseerGames.FarseerPhysics.Collisions
Imports FarseerGames.FarseerPhysics.Dynamics
Imports FarseerGames.FarseerPhysics.Dynamics.Joints
Imports FarseerGames.FarseerPhysics.Mathematics
Imports MathFramework
Imports Grandshot2.Math
Namespace Physics
''' <summary>
''' Represents the ragdoll or the body of a physics-controlled projectile
''' </summary>
''' <remarks></remarks>
Public Class RagdollParts
#Region " Ragdoll Geoms"
    ''' <summary>
    ''' Shared by every geom of this ragdoll so its parts do not collide with one another. The value
    ''' comes from a global counter that the constructor then increments, so each ragdoll gets its
    ''' own group number.
    ''' </summary>
    Public CollisionGroup As Integer
#End Region

#Region " Death parameteres"
    ''' <summary>
    ''' Backs Destructible; reading it does not reflect breakpoints later changed by
    ''' SetJointBreakPoints or EnableJoints.
    ''' </summary>
    Private _Destructible As Boolean
#End Region

#Region "Parameteres"
    Private _Scale As Single
    ''' <summary>
    ''' Shared proportions set once in the shared constructor and multiplied by LegSize, so at scale
    ''' 1 the head radius is 8 and the torso is 16 by 21.
    ''' </summary>
    Private Shared HeadRadiusRatio As Single
    Private Shared Slim As Single
    Private Shared TorsoSizeRatio As Vector2
    Private HeadRadius As Single
    Private HeadMass As Single
    Private TorsoSize As Vector2
    ''' <summary>
    ''' Size of the gaps between neighbouring parts, also used as slack in limb reach; 2 at scale 1.
    ''' </summary>
    Public ElbowSize As Single

    Private UpTorsoRect As Box, ArmRect As Box
    ''' <summary>
    ''' Sum of all part masses: CreatePart adds each box to the head mass, and later joint breaks do
    ''' not change it.
    ''' </summary>
    Private _Mass As Single

#End Region

#Region " Ragdoll physical components"

    ''' <summary>
    ''' Joints holds the pin joints in creation order: Neck 0 and 1, Torso, right shoulder and
    ''' elbow, left shoulder and elbow, right pelvis and knee, left pelvis and knee. Dependences and
    ''' GeomJoint store indices into it, so this order must not change after construction.
    ''' </summary>
    Public Joints As JointList
    ''' <summary>
    ''' Geoms follows the order of AddGeoms, and the per-geom arrays below are indexed by the same
    ''' positions.
    ''' </summary>
    Public Geoms As GeomList

    Public Head As Geom
    Public UpTorso As Geom
    Public DownTorso As Geom
    Public RightForearm As Geom
    Public RightArm As Geom
    Public LeftForearm As Geom
    Public LeftArm As Geom
    Public RightUpLeg As Geom
    Public RightDownLeg As Geom
    Public LeftUpLeg As Geom
    Public LeftDownLeg As Geom
    Public Neck() As PinJoint
    Public Torso As PinJoint
    Public RightShoulder As PinJoint
    Public LeftShoulder As PinJoint
    Public RightKnee As PinJoint
    Public LeftKnee As PinJoint
    Public RightElbow As PinJoint
    Public LeftElbow As PinJoint
    Public RightPelvis As PinJoint
    Public LeftPelvis As PinJoint
    Public RightArmAnimator As PinJoint
#End Region

#Region " XML support"
    ''' <summary>
    ''' Stores dependences between joint
    ''' </summary>
    ''' <remarks></remarks>
    Friend Dependences As Dictionary(Of String, Dependence)
#End Region

#Region "Internal"
    ''' <summary>
    ''' Maps each geom index to the indices of the joints whose bodies include that geom's body;
    ''' built once by GenerateGeomJoint.
    ''' </summary>
    Friend GeomJoint As Dictionary(Of Integer, List(Of Integer))
    Friend GeomOriginalCG() As Integer
#Region "Limb size"
    Friend LegSize As Single
    Friend LegWidth As Single
    Friend ArmSize As Single
    Friend ArmWidth As Single
#End Region
    Private OriginalUpTorsoPos As Vector2
    Private OriginalDownTorsoPos As Vector2
    ''' <summary>
    ''' Body positions relative to the construction point Pos (the head centre), plus rotations,
    ''' captured after construction so Reset can rebuild the starting pose elsewhere.
    ''' </summary>
    Friend BodyOriginalPosition() As Vector2
    Friend BodyOriginalRotation() As Single
#End Region

#Region " Constructor "
    Shared Sub New()
        HeadRadiusRatio = 0.4F
        Slim = 0.4F
        TorsoSizeRatio = New Vector2(0.8F, 1.05F)
    End Sub
    ''' <summary>
    ''' Builds the body standing with its arms stretched out, the head centred on Pos. Sizes follow
    ''' LegSize, 20 at scale 1; limbs weigh 0.01 per unit of area. Joints are hinges where two parts
    ''' meet and start disabled, as the ragdoll begins posing.
    ''' </summary>
    Public Sub New(ByVal Sim As PhysicsSimulator, ByVal Pos As Vector2, ByVal Scale As Single)
        _Scale = Scale
        ' Every size derives from LegSize; at scale 1 this gives LegWidth 8, ArmSize 15, ArmWidth
        ' 6, ElbowSize 2, HeadRadius 8 and TorsoSize 16 by 21.
        LegSize = 20 * Scale
        LegWidth = LegSize * Slim
        ArmSize = LegSize * 0.75F
        ArmWidth = ArmSize * Slim
        ElbowSize = LegSize * 0.1F
        HeadRadius = LegSize * HeadRadiusRatio
        TorsoSize = TorsoSizeRatio * LegSize
        CollisionGroup = Factory.Factory.ActualCollisionGroup
        Factory.Factory.ActualCollisionGroup += 1
        Joints = New JointList
        Geoms = New GeomList
        Dependences = New Dictionary(Of String, Dependence)
        GeomJoint = New Dictionary(Of Integer, List(Of Integer))

        ' Mass is area times 0.01, as for the boxes, so at scale 1 the head weighs about 2.01.
        HeadMass = Geo.Pi * HeadRadius * HeadRadius * 0.01F
        Head = Factory.Factory.CreateCircle(Sim, New Box(Pos.X - HeadRadius, Pos.Y - HeadRadius, HeadRadius * 2, HeadRadius * 2), Vector2.Zero, HeadMass, 16)
        _Mass = HeadMass
        ' The torso is split 60/40 below a neck gap of ElbowSize.
        UpTorsoRect = New Box(Pos.X - TorsoSize.X * 0.5F, Pos.Y + HeadRadius + ElbowSize, TorsoSize.X, TorsoSize.Y * 0.6F)
        UpTorso = CreatePart(Sim, UpTorsoRect)
        ' The lower torso starts half a gap below the upper one and loses that half from its 40
        ' percent share: at scale 1 it is 16 by 7.4 and weighs 1.184.
        Dim DownTorsoRect As New Box(UpTorsoRect.X, UpTorsoRect.Max.Y + ElbowSize * 0.5F, TorsoSize.X, TorsoSize.Y * 0.4F - ElbowSize * 0.5F)
        DownTorso = CreatePart(Sim, DownTorsoRect)
        ' Arms stretch sideways at shoulder height: the right forearm touches the torso's right
        ' edge and the right arm continues outward. The left pair is shifted by the torso width
        ' plus one or two arm lengths, mirroring them on the left.
        ArmRect = New Box(UpTorsoRect.Max.X, UpTorsoRect.Y, ArmSize, ArmWidth)
        RightForearm = CreatePart(Sim, ArmRect)
        RightArm = CreatePart(Sim, ArmRect + New Vector2(ArmSize, 0))
        LeftForearm = CreatePart(Sim, ArmRect + New Vector2(-TorsoSize.X - ArmSize, 0))
        LeftArm = CreatePart(Sim, ArmRect + New Vector2(-TorsoSize.X - ArmSize * 2, 0))
        ' Legs sit flush with the torso's outer edges, first the right and then, after moving X,
        ' the left; lower legs hang one LegSize below the upper ones.
        Dim Leg As New Box(UpTorsoRect.Max.X - LegWidth, DownTorsoRect.Max.Y, LegWidth, LegSize)
        RightUpLeg = CreatePart(Sim, Leg)
        RightDownLeg = CreatePart(Sim, Leg + New Vector2(0, LegSize))
        Leg.X = UpTorsoRect.X
        LeftUpLeg = CreatePart(Sim, Leg)
        LeftDownLeg = CreatePart(Sim, Leg + New Vector2(0, LegSize))
        ' Geoms must be filled before the group and friction loops and before GenerateGeomJoint,
        ' all of which iterate it.
        AddGeoms()
        For Each G As Geom In Geoms
            G.CollisionGroup = CollisionGroup
        Next
        SetFriction(0.001F, 0.5F, 0)

        ' Two neck pins across the gap below the head; the second goes with the first.
        ReDim Neck(1)
        Dim UpH As Single = UpTorsoRect.Height * 0.5F, DownH As Single = DownTorsoRect.Height
        ' Anchors are relative to each body's centre. The head anchors sit on the lower head
        ' circle, 30 degrees either side of straight down (0.5 and 0.866 are the sine and cosine
        ' of 30), pinned to the top edge of the upper torso.
        Neck(0) = AddJoint(Sim, Head, New Vector2(-HeadRadius * 0.5F, HeadRadius * 0.866F), UpTorso, New Vector2(-HeadRadius * 0.5F, -UpH))
        ' AddParentJoint and AddChildJoint use Joints.Count - 1, so each must follow the AddJoint
        ' it refers to; here the parent is index 0 and the child index 1.
        AddParentJoint("Neck")
        Neck(1) = AddJoint(Sim, Head, New Vector2(HeadRadius * 0.5F, HeadRadius * 0.866F), UpTorso, New Vector2(HeadRadius * 0.5F, -UpH))
        AddChildJoint("Neck")
        Torso = AddJoint(Sim, UpTorso, New Vector2(0, UpH), DownTorso, New Vector2(0, -DownH * 0.5F))
        ' The shoulder lies on the upper torso's side edge at the arm's centre height, half an
        ' ArmWidth below the top; ArmEnd is half an arm length along the arm.
        Dim Shoulder As New Vector2(TorsoSize.X * 0.5F, ArmWidth * 0.5F - UpH), ArmEnd As New Vector2(ArmSize * 0.5F, 0)
        RightShoulder = AddJoint(Sim, UpTorso, Shoulder, RightForearm, -ArmEnd)
        RightElbow = AddJoint(Sim, RightForearm, ArmEnd, RightArm, -ArmEnd)
        ' The left side mirrors X, and because the left pieces lie left of the shoulder, their
        ' inner ends are at +ArmEnd.
        LeftShoulder = AddJoint(Sim, UpTorso, Shoulder * New Vector2(-1, 1), LeftForearm, ArmEnd)
        LeftElbow = AddJoint(Sim, LeftForearm, -ArmEnd, LeftArm, ArmEnd)
        ' Hips sit on the lower torso's bottom edge at the centre of each leg, half a LegWidth in
        ' from the side.
        Dim Hip As New Vector2(TorsoSize.X * 0.5F - LegWidth * 0.5F, DownH * 0.5F), LegEnd As New Vector2(0, LegSize * 0.5F)
        RightPelvis = AddJoint(Sim, DownTorso, Hip, RightUpLeg, -LegEnd)
        RightKnee = AddJoint(Sim, RightUpLeg, LegEnd, RightDownLeg, -LegEnd)
        LeftPelvis = AddJoint(Sim, DownTorso, Hip * New Vector2(-1, 1), LeftUpLeg, -LegEnd)
        LeftKnee = AddJoint(Sim, LeftUpLeg, LegEnd, LeftDownLeg, -LegEnd)
        SetJointBreakPoints()
        ' Must run last, because it snapshots the final positions and joint lists.
        GenerateGeomJoint(Pos)
    End Sub
    ''' <summary>
    ''' Creates a rectangle geom weighing 0.01 per unit area and adds that weight to _Mass; for
    ''' example, a 15 by 6 arm at scale 1 weighs 0.9.
    ''' </summary>
    Private Function CreatePart(ByVal Sim As PhysicsSimulator, ByVal R As Box) As Geom
        Dim Mass As Single = R.Width * R.Height * 0.01F
        _Mass += Mass
        Return Factory.Factory.CreateRectangle(Sim, R, Vector2.Zero, Mass)
    End Function
    ''' <summary>
    ''' Pins G1 and G2 at the given body-local anchors and appends the joint to Joints, whose index
    ''' order the dependence and GeomJoint tables rely on.
    ''' </summary>
    Private Function AddJoint(ByVal Sim As PhysicsSimulator, ByVal G1 As Geom, ByVal Anchor1 As Vector2, ByVal G2 As Geom, ByVal Anchor2 As Vector2) As PinJoint
        Dim J As PinJoint = Factories.JointFactory.Instance.CreatePinJoint(Sim, G1.Body, Anchor1, G2.Body, Anchor2)
        Joints.Add(J)
        Return J
    End Function
#End Region

#Region "Deacy"
    ''' <summary>
    ''' Gives every joint the same breakpoint, then overrides the torso joint to 100 and both neck
    ''' pins to 1200 whatever the argument, so these hold under more stress than the limbs.
    ''' </summary>
    Public Sub SetJointBreakPoints(ByVal Breackpoint As Single)

        For Each J As Joint In Joints
            J.Breakpoint = Breackpoint
        Next
        Torso.Breakpoint = 100
        For II As Integer = 0 To Neck.Length - 1
            Neck(II).Breakpoint = 1200
        Next

    End Sub
    ''' <summary>
    ''' Default limb breakpoint of 30, used at construction and by EnableJoints.
    ''' </summary>
    Public Sub SetJointBreakPoints()
        SetJointBreakPoints(30)
    End Sub
#End Region

    ''' <summary>
    ''' Only pin and angle-limit joints are recognised; for any other joint the ByRef outputs keep
    ''' whatever they held before.
    ''' </summary>
    Private Sub GetBodies(ByVal J As Joint, ByRef OutBody1 As Body, ByRef OutBody2 As Body)
        If TypeOf J Is PinJoint Then
            Dim PJ As PinJoint = J
            OutBody1 = PJ.Body1
            OutBody2 = PJ.Body2
        ElseIf TypeOf J Is AngleLimitJoint Then
            Dim ALJ As AngleLimitJoint = J
            OutBody1 = ALJ.Body1
            OutBody2 = ALJ.Body2
        End If
    End Sub

    ''' <summary>
    ''' Union of every geom's box, starting from the first geom's own box; with no geoms it returns
    ''' Box.Empty.
    ''' </summary>
    Public ReadOnly Property AABB() As Box
        Get
            Dim b As Box = b.Empty()
            For Each g As Geom In Geoms
                If b = b.Empty Then
                    b = g.AABB
                Else
                    b = b.Union(b, g.AABB)
                End If
            Next
            Return b
        End Get
    End Property

    ''' <summary>
    ''' Matches bodies by state rather than by reference: position, mass, linear velocity and total
    ''' rotation must all be equal.
    ''' </summary>
    Private Function BodyEquals(ByVal A As Body, ByVal B As Body) As Boolean
        Return (A.Position = B.Position AndAlso A.Mass = B.Mass AndAlso A.LinearVelocity = B.LinearVelocity AndAlso A.TotalRotation = B.TotalRotation)
    End Function
    ''' <summary>
    ''' For each geom it records the collision group, the offset from Pos, the rotation and every
    ''' joint whose first or second body matches its own. For example, UpTorso (index 1) collects
    ''' joints 0, 1, 2, 3 and 5.
    ''' </summary>
    Private Sub GenerateGeomJoint(ByVal Pos As Vector2)
        GeomJoint.Clear()
        ReDim GeomOriginalCG(Geoms.Count - 1)
        ReDim Me.BodyOriginalPosition(Geoms.Count - 1)
        ReDim Me.BodyOriginalRotation(Geoms.Count - 1)
        Dim B1 As Body = Nothing, B2 As Body = Nothing
        For I As Integer = 0 To Geoms.Count - 1
            GeomOriginalCG(I) = Geoms(I).CollisionGroup
            Me.BodyOriginalPosition(I) = Geoms(I).Body.Position - Pos
            Me.BodyOriginalRotation(I) = Geoms(I).Body.Rotation
            GeomJoint.Add(I, New List(Of Integer))
            For J As Integer = 0 To Joints.Count - 1
                GetBodies(Joints(J), B1, B2)
                If IsNothing(B1) Or IsNothing(B2) Then B1 = B1
                If BodyEquals(Geoms(I).Body, B1) OrElse BodyEquals(Geoms(I).Body, B2) Then
                    GeomJoint(I).Add(J)
                End If
            Next
        Next
    End Sub

    Private Sub AddParentJoint(ByVal Name As String)
        ' Keys are upper-cased, so names are case-insensitive; registering the same name twice
        ' throws from Dictionary.Add.
        Dependences.Add(UCase(Name), New Dependence(Joints.Count - 1))
    End Sub
    Private Sub AddChildJoint(ByVal Parent As String)
        ' The parent name must already be registered, otherwise the lookup throws
        ' KeyNotFoundException.
        Dependences(UCase(Parent)).Childs.Add(Joints.Count - 1)
    End Sub

    ''' <summary>
    ''' This order defines the geom indices used by GeomJoint, GeomOriginalCG and the original-pose
    ''' arrays.
    ''' </summary>
    Private Sub AddGeoms()
        Geoms.Add(Head)
        Geoms.Add(UpTorso)
        Geoms.Add(DownTorso)
        Geoms.Add(RightForearm)
        Geoms.Add(RightArm)
        Geoms.Add(LeftForearm)
        Geoms.Add(LeftArm)
        Geoms.Add(RightUpLeg)
        Geoms.Add(RightDownLeg)
        Geoms.Add(LeftUpLeg)
        Geoms.Add(LeftDownLeg)
    End Sub
    ''' <summary>
    ''' Applies drag to each body and friction and restitution to each geom; the constructor uses
    ''' drag 0.001, friction 0.5 and no bounce.
    ''' </summary>
    Private Sub SetFriction(ByVal AirFriction As Single, ByVal Friction As Single, ByVal Restitution As Single)
        For Each G As Geom In Geoms
            G.Body.LinearDragCoefficient = AirFriction
            G.FrictionCoefficient = Friction
            G.RestitutionCoefficient = Restitution
        Next
    End Sub
#Region " Death "
    ''' <summary>
    ''' Setting it overwrites every joint breakpoint, the torso and neck ones included: 15 when
    ''' true, and Single.MaxValue when false, which makes joints effectively unbreakable.
    ''' </summary>
    Public Property Destructible() As Boolean
        Get
            Return _Destructible
        End Get
        Set(ByVal value As Boolean)
            _Destructible = value
            For Each J As Joint In Me.Joints
                If value Then
                    J.Breakpoint = 15
                Else
                    J.Breakpoint = Single.MaxValue
                End If
            Next
        End Set
    End Property


#End Region

#Region " Internal "

    ''' <summary>
    ''' True if any joint listed for this geom in GeomJoint is enabled; a geom with no listed joints
    ''' returns False.
    ''' </summary>
    Private Function HasEnabledJoints(ByVal GeomIndex As Integer) As Boolean
        Dim L As List(Of Integer) = Me.GeomJoint.Item(GeomIndex)
        For II As Integer = 0 To L.Count - 1
            If Me.Joints.Item(L.Item(II)).Enabled Then
                Return True
            End If
        Next
        Return False
    End Function

    'This procedure is executed each PrOcessinG,
    'it enables the joints that need to be enabled.
    'and disbale if possible. Some kind of
    'Power management ,

    Friend Sub UpdateDependences(ByVal IsPosing As Boolean)
        ' When a parent joint is disabled, each child is set to the parent's state, that is,
        ' disabled; an enabled parent leaves its children alone.
        For Each KVP As KeyValuePair(Of String, Dependence) In Me.Dependences
            If Not Joints.Item(KVP.Value.Parent).Enabled Then
                For Each I As Integer In KVP.Value.Childs
                    Me.Joints.Item(I).Enabled = Me.Joints.Item(KVP.Value.Parent).Enabled
                Next
            End If
        Next

        ' Skipped while posing: a geom with no enabled joint is flagged to leave the simulator and
        ' moved to collision group 0, and otherwise gets its original group back.
        If Not IsPosing Then
            For I As Integer = 0 To Geoms.Count - 1
                Geoms.Item(I).Parameters.ExitSimulator = Not HasEnabledJoints(I)
                If Not HasEnabledJoints(I) Then
                    Geoms.Item(I).CollisionGroup = 0
                Else
                    Geoms.Item(I).CollisionGroup = GeomOriginalCG(I)
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Re-enables every joint, restores each geom's original group and then the default
    ''' breakpoints, overriding any Destructible setting; ExitSimulator flags stay as
    ''' UpdateDependences last left them.
    ''' </summary>
    Friend Sub EnableJoints()
        For Each J As Joint In Joints
            J.Enabled = True
        Next
        For I As Integer = 0 To Geoms.Count - 1
            Geoms(I).CollisionGroup = GeomOriginalCG(I)
        Next
        Me.SetJointBreakPoints()
    End Sub
    ''' <summary>
    ''' Restores the starting pose with the head centred on Pos, using the snapshot from
    ''' GenerateGeomJoint; velocities and joint states are untouched.
    ''' </summary>
    Friend Sub Reset(ByVal Pos As Vector2)
        For I As Integer = 0 To Geoms.Count - 1
            Geoms.Item(I).Body.Position = BodyOriginalPosition(I) + Pos
            Geoms.Item(I).Body.Rotation = BodyOriginalRotation(I)
        Next
    End Sub
    ''' <summary>
    ''' Adds Vel to each part's current velocity, so every part gets the same change regardless of
    ''' its mass.
    ''' </summary>
    Public Sub ApplyVelocity(ByVal Vel As Vector2)
        For Each G As Geom In Geoms
            With G.Body
                .LinearVelocity = .LinearVelocity + Vel
            End With
        Next
    End Sub
    Public Sub SetMarked(ByVal Marked As Boolean)
        For Each G As Geom In Geoms
            G.Parameters.Marked = Marked
        Next
    End Sub
    ''' <summary>
    ''' Translates every body by Vel, along with the stored torso positions; velocities are
    ''' unchanged.
    ''' </summary>
    Friend Sub AddVel(ByVal Vel As Vector2)
        For Each G As Geom In Geoms
            With G.Body
                .Position = .Position + Vel
            End With
        Next
        OriginalDownTorsoPos += Vel
        OriginalUpTorsoPos += Vel
    End Sub

#End Region

#Region " Positioning "
    ''' <summary>
    ''' Poses the left leg so the foot reaches toward Pos. It finds the hip point, limits the foot's
    ''' reach, puts the knee to one side of the hip-foot line (NSign picks the side) and lays both
    ''' leg parts along the two segments; ElbowMul scales the gap slack added to the reach.
    ''' </summary>
    Friend Sub SetLeftFoot(ByVal Pos As Vector2, ByVal NSign As Single, ByVal ElbowMul As Single)
        Dim UpLegCenter, DownLeg, Normal As Vector2
        Dim DistDT As Single
        With Me
            ' The hip point is vertex 4 of the lower torso, moved half a leg width along the
            ' torso's current direction.
            Dim DPL As Vector2 = .DownTorso.WorldVertices(4) + Geo.FromRotation(.DownTorso.Body.Rotation) * Me.LegWidth * 0.5!
            Normal = DPL - Pos
            Normal.Normalize()
            ' Turning the unit hip-to-foot direction by a quarter turn gives the sideways
            ' direction in which the knee is pushed.
            Normal = New Vector2(Normal.Y, -Normal.X)
            UpLegCenter = (.LeftUpLeg.WorldVertices(0) + .LeftUpLeg.WorldVertices(12)) * 0.5!
            ' The foot is held within two leg lengths plus the scaled gap of the upper leg's
            ' centre, taken between its vertices 0 and 12.
            Pos = Geo.LimitRadius(Pos, UpLegCenter, Me.LegSize * 2! + Me.ElbowSize * ElbowMul)
            DistDT = (Pos - DPL).Length
            DownLeg = (Pos + DPL) * 0.5!
            ' The knee starts at the hip-foot midpoint and is pushed sideways by the unused reach.
            ' At scale 1 with ElbowMul 1 the reach is 42, so a foot 30 from the hip pushes the
            ' knee 12 units, leaving it about 19.2 from the hip.
            DownLeg -= Normal * (Me.LegSize * 2! + Me.ElbowSize * ElbowMul - DistDT) * NSign
            ' The knee is then kept within one leg length of the hip.
            DownLeg = Geo.LimitRadius(DownLeg, DPL, Me.LegSize)
            ' Leg rectangles are long along their own Y axis, so quarter-turn offsets are added;
            ' the upper leg, aimed at the hip rather than the foot, takes a half turn less.
            AlingSimpleBody(.LeftDownLeg.Body, DownLeg, Pos)
            With .LeftDownLeg.Body
                .Rotation = .Rotation + Geo.PiOverTwo * 3
            End With
            AlingSimpleBody(.LeftUpLeg.Body, DownLeg, DPL)
            With .LeftUpLeg.Body
                .Rotation = .Rotation + Geo.PiOverTwo
            End With
        End With
    End Sub
    ''' <summary>
    ''' Same steps as SetLeftFoot, with the hip taken from lower-torso vertex 8, moved back half a
    ''' leg width, and applied to the right leg parts.
    ''' </summary>
    Friend Sub SetRightFoot(ByVal Pos As Vector2, ByVal NSign As Single, ByVal ElbowMul As Single)
        Dim UpLegCenter, DownLeg, Normal As Vector2
        Dim DistDT As Single
        With Me
            Dim DPR As Vector2 = .DownTorso.WorldVertices(8) - Geo.FromRotation(.DownTorso.Body.Rotation) * Me.LegWidth * 0.5!
            Normal = DPR - Pos
            Normal.Normalize()
            Normal = New Vector2(Normal.Y, -Normal.X)
            UpLegCenter = (.RightUpLeg.WorldVertices(0) + .RightUpLeg.WorldVertices(12)) * 0.5!
            Pos = Geo.LimitRadius(Pos, UpLegCenter, Me.LegSize * 2! + Me.ElbowSize * ElbowMul)
            DistDT = (Pos - DPR).Length
            DownLeg = (Pos + DPR) * 0.5!
            DownLeg -= Normal * (Me.LegSize * 2! + Me.ElbowSize * ElbowMul - DistDT) * NSign
            DownLeg = Geo.LimitRadius(DownLeg, DPR, Me.LegSize)
            AlingSimpleBody(.RightDownLeg.Body, DownLeg, Pos)
            With .RightDownLeg.Body
                .Rotation = .Rotation + Geo.PiOverTwo * 3
            End With
            AlingSimpleBody(.RightUpLeg.Body, DownLeg, DPR)
            With .RightUpLeg.Body
                .Rotation = .Rotation + Geo.PiOverTwo
            End With

        End With
    End Sub
    ''' <summary>
    ''' Places the right arm in two segments. The shoulder point is upper-torso vertex 12, offset by
    ''' half an arm width along a perpendicular, and the hand is held within two arm lengths plus
    ''' one gap of it. The elbow leaves the midpoint toward +Normal times NSign, opposite to the
    ''' legs; at scale 1 the reach is 32, so a hand 20 away moves the elbow 12.
    ''' </summary>
    Friend Sub SetRightHand(ByVal Pos As Vector2, ByVal NSign As Single)
        With Me
            Dim ElbowPos, Normal, ForearmCenter, UpTorsoR As Vector2
            Dim DistSE As Single

            UpTorsoR = .UpTorso.WorldVertices(12) - Geo.Normal(Geo.FromRotation(.UpTorso.Body.Rotation) * Me.ArmWidth * 0.5!)
            Normal = UpTorsoR - Pos
            Normal.Normalize()
            Normal = New Vector2(Normal.Y, -Normal.X)
            ForearmCenter = (.RightForearm.WorldVertices(4) + .RightForearm.WorldVertices(8)) * 0.5!
            Pos = Geo.LimitRadius(Pos, UpTorsoR, Me.ArmSize * 2! + Me.ElbowSize)
            DistSE = (Pos - UpTorsoR).Length
            ElbowPos = (Pos + UpTorsoR) * 0.5!
            ElbowPos += Normal * (Me.ArmSize * 2! + Me.ElbowSize - DistSE) * NSign
            ' Arm rectangles are long along X, so no angle offset is needed; on the right each
            ' part is aimed outward, from shoulder to elbow and from elbow to hand.
            AlingSimpleBody(.RightForearm.Body, UpTorsoR, ElbowPos)
            AlingSimpleBody(.RightArm.Body, ElbowPos, Pos)
        End With
    End Sub
    ''' <summary>
    ''' Mirror of SetRightHand, with the shoulder taken from upper-torso vertex 0.
    ''' </summary>
    Friend Sub SetLeftHand(ByVal Pos As Vector2, ByVal NSign As Single)
        With Me
            Dim ElbowPos, Normal, ForearmCenter, UpTorsoR As Vector2
            Dim DistSE As Single

            UpTorsoR = .UpTorso.WorldVertices(0) - Geo.Normal(Geo.FromRotation(.UpTorso.Body.Rotation) * Me.ArmWidth * 0.5!)
            Normal = UpTorsoR - Pos
            Normal.Normalize()
            Normal = New Vector2(Normal.Y, -Normal.X)
            ForearmCenter = (.LeftForearm.WorldVertices(4) + .LeftForearm.WorldVertices(8)) * 0.5!
            Pos = Geo.LimitRadius(Pos, UpTorsoR, Me.ArmSize * 2! + Me.ElbowSize)
            DistSE = (Pos - UpTorsoR).Length
            ElbowPos = (Pos + UpTorsoR) * 0.5!
            ElbowPos += Normal * (Me.ArmSize * 2! + Me.ElbowSize - DistSE) * NSign
            ' The left parts are aimed back toward the body, because at rest they lie left of
            ' their inner ends with rotation zero.
            AlingSimpleBody(.LeftForearm.Body, ElbowPos, UpTorsoR)
            AlingSimpleBody(.LeftArm.Body, Pos, ElbowPos)
        End With
    End Sub

    ''' <summary>
    ''' Puts Origin half a leg length from the body's centre, along the perpendicular of its current
    ''' heading, then turns the body to face from Origin toward Target plus AngleOffset. The offset
    ''' is computed from the rotation before it changes.
    ''' </summary>
    Friend Sub AlingBody(ByRef Body As Body, ByVal Origin As Vector2, ByVal Target As Vector2, ByVal AngleOffset As Single)

        Dim Pos As Vector2 = Geo.Normal(Geo.FromRotation(Body.Rotation) * LegSize * 0.5!)
        Body.Position = Origin + Pos
        Body.Rotation = Geo.GetAngle(Body.Position - Pos, Target) + AngleOffset

    End Sub
    ''' <summary>
    ''' Centres the body on the midpoint of Origin and Target and rotates it to the angle from that
    ''' midpoint toward Target; the span is not checked against the part's length.
    ''' </summary>
    Private Shared Sub AlingSimpleBody(ByRef Body As Body, ByVal Origin As Vector2, ByVal Target As Vector2)
        Dim Pos As Vector2 = Body.Position
        Body.Position = (Origin + Target) * 0.5!
        Body.Rotation = Geo.GetAngle((Origin + Target) * 0.5!, Target)
    End Sub
#End Region

#Region " Properties "
    Public ReadOnly Property Scale() As Single
        Get
            Return _Scale
        End Get
    End Property
    ''' <summary>
    ''' The head centre, which is the reference point Pos used at construction and by Reset.
    ''' </summary>
    Public ReadOnly Property Position() As Vector2
        Get
            Return Head.Body.Position
        End Get
    End Property
    ''' <summary>
    ''' Total part mass from construction, growing with the square of the scale: about 15.2 at scale
    ''' 1 (head 2.01, torso 3.2, arms 3.6, legs 6.4).
    ''' </summary>
    Public ReadOnly Property Mass() As Single
        Get
            Return _Mass
        End Get
    End Property
#End Region
End Class
End Namespace
