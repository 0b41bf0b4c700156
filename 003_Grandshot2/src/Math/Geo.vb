' Collects 2D geometry helpers for the game: angle wrapping and turning, PU-to-meter conversion,
' projectile aiming and path prediction, segment, circle, capsule and polygon tests, ear-clipping
' triangulation, and Follower strategies for chasing a target point. Triangulate hands a copy of
' the points to InternEarTriangulate, whose IsDiagonal check is built from PointInPolygon,
' LineInsidePoly, IntersectLinePoly and LineLine. The physics-based trajectory preview steps the
' shared simulator ahead and then puts body positions and velocities back.
Imports FarseerGames.FarseerPhysics
Imports FarseerGames.FarseerPhysics.Collisions
Imports FarseerGames.FarseerPhysics.Dynamics
Imports FarseerGames.FarseerPhysics.Dynamics.Joints
Imports MathFramework
Namespace Math
Public Module Geo
#Region "Constantes"
    Public Const Pi As Single = System.Math.PI
    Public Const TwoPi As Single = Pi * 2
    Public Const PiOverTwo As Single = Pi / 2
    Public Const PiToDeg As Single = 180 / Pi
    ''' <summary>
    ''' PUToMetters multiplies by this and MettersToPU divides by it, so 100 PU is about 1.957
    ''' meters.
    ''' </summary>
    Public Const MettersPerPU As Single = 0.019565217
#End Region
    ''' <summary>
    ''' Conversor de PU para Metros (1pu = 0,019565217 metros)
    ''' </summary>
    ''' <param name="PU">PU pra serem convetidos</param>
    ''' <returns>Valor em metros</returns>
    Public Function PUToMetters(ByVal PU As Single) As Single
        Return PU * MettersPerPU
    End Function
    ''' <summary>
    ''' Converte Metros Para PU
    ''' </summary>
    ''' <param name="Metters">Metros pra serem convetidos</param>
    ''' <returns>Valor em PU</returns>
    Public Function MettersToPU(ByVal Metters As Single) As Single
        Return Metters / MettersPerPU
    End Function
    ''' <summary>
    ''' The list copy lets the clipper remove vertices without touching the caller's array; clipping
    ''' starts at index 2, and the result is triangles followed by the remaining vertices as a final
    ''' piece.
    ''' </summary>
    Public Function Triangulate(ByVal Points As Vector2()) As List(Of Vector2())
        Return InternEarTriangulate(New List(Of Vector2)(Points), 2)
    End Function
    ''' <summary>
    ''' Corrigie o angulo(Somente entre 0 e 2Pi)
    ''' </summary>
    ''' <param name="A">Angulo</param>
    Public Function FixAngle(ByVal A As Single) As Single
        If A < 0 Then
            A += Ceiling(-A / TwoPi) * TwoPi
        ElseIf A > TwoPi Then
            A -= Floor(A / TwoPi) * TwoPi
        End If
        Return A
    End Function
    ''' <summary>
    ''' Steps A toward ToN by at most Res along the shorter way round; Clocwise and Anti are the
    ''' gaps measured each way, and a tie goes to the increasing side. A 0.1, ToN 6.0, Res 0.5: gaps
    ''' 5.9 and 0.383, so the result is -0.283, which is not rewrapped.
    ''' </summary>
    Public Function AniAng(ByVal A As Single, ByVal ToN As Single, ByVal Res As Single) As Single
        A = FixAngle(A)
        ToN = FixAngle(ToN)

        Dim Clocwise As Single = ToN - A
        If Clocwise < 0 Then Clocwise += TwoPi
        Dim Anti As Single = A - ToN
        If Anti < 0 Then Anti += TwoPi

        If Clocwise <= Anti Then
            Return A + Min(Res, Clocwise)
        Else
            Return A - Min(Res, Anti)
        End If
    End Function
    ''' <summary>
    ''' Same two gaps as AniAng, returning the smaller: 0.1 and 6.0 give about 0.383.
    ''' </summary>
    Public Function AngleDif(ByVal A As Single, ByVal ToN As Single) As Single
        A = FixAngle(A)
        ToN = FixAngle(ToN)

        Dim Clocwise As Single = ToN - A
        If Clocwise < 0 Then Clocwise += TwoPi
        Dim Anti As Single = A - ToN
        If Anti < 0 Then Anti += TwoPi
        Return Min(Clocwise, Anti)
    End Function
#Region "Projéteis"
    Public Function PickRandomDirection() As Vector2
        Dim Angle As Single = Rnd() * TwoPi
        Return New Vector2(Cos(Angle), Sin(Angle))
    End Function
    ''' <summary>
    ''' Calcula um tragetoria baseado em parametros fixos
    ''' </summary>
    ''' <param name="Origin">Ponto Inicial</param>
    ''' <param name="Velocity">Velocidade</param>
    ''' <param name="Gravity">Gravidade</param>
    ''' <returns>Lista de Pontos representando o trajeto</returns>
    Public Function ComputeProjectileTrajectory(ByVal Origin As Vector2, ByVal Velocity As Vector2, ByVal Gravity As Vector2) As List(Of Vector2)
        Const Res As Single = 1 'Resolução
        Const Max As Single = 500
        Dim Pos As Vector2 = Origin
        Dim Result As New List(Of Vector2)
        Result.Add(Pos)
        ' Explicit Euler with step 1: position moves by the old velocity before gravity changes
        ' it, and 501 steps plus Origin give 502 points.
        For T As Single = 0 To Max Step Res
            Pos += Velocity * Res
            Velocity += Gravity * Res
            Result.Add(Pos)
        Next
        Return Result
    End Function
    ''' <summary>
    ''' Calcula o angulo de lançamento para um objeto atingir o Target
    ''' </summary>
    ''' <param name="Target">Alvo</param>
    ''' <param name="Vel">Velocidade do Objeto</param>
    ''' <param name="Gravity">Gravidade</param>
    ''' <returns>Angulo necessário para acertar o alvo, se for -1 ele não conseguiu acertar o alvo</returns>
    Public Function ComputeProjectileAngle(ByVal Target As Vector2, ByVal Vel As Single, ByVal Gravity As Single) As Single
        ' Solves tan θ = (v² − √(v⁴ − g(g·x² + 2·y·v²))) / (g·x) with the minus root, for Target
        ' taken relative to the launch point; a discriminant of zero or less means no shot at
        ' speed Vel reaches it, reported as -1.
        Dim Square As Single = Vel * Vel
        Dim Root As Single = Square * Square - Gravity * (Gravity * Target.X * Target.X + 2 * Target.Y * Square)
        If Root > 0 Then
            Root = System.Math.Sqrt(Root)
            Return System.Math.Atan((Square - Root) / (Gravity * Target.X))
        End If
        Return -1
    End Function
    Public Function ComputeProjectileShotVel(ByVal Origin As Vector2, ByVal Target As Vector2, ByVal Gravity As Single, ByVal VelMul As Single) As Vector2
        ' Begins with a speed of distance/50, so 500 units gives 10, scales it by VelMul, and
        ' raises it 10% per retry for up to 41 retries until an angle exists.
        Dim D As Vector2 = Origin - Target
        Dim L As Single = D.Length
        Dim Vel As Single = L / 50
        Dim Angle As Single = ComputeProjectileAngle(Target - Origin, Vel, Gravity)
        Dim Tries As Integer = 0
        Vel *= VelMul
        While Angle = -1 And Tries <= 40
            'Limitado em tentativas para não travar
            Vel *= 1.1
            Angle = ComputeProjectileAngle(Target - Origin, Vel, Gravity)
            Tries += 1
        End While
        ' Atan yields an angle between -Pi/2 and Pi/2, aiming right; adding Pi turns the shot
        ' around for a target on the left.
        If Target.X < Origin.X Then Angle += Pi
        D = New Vector2(System.Math.Cos(Angle), System.Math.Sin(Angle))
        Return D * Vel
    End Function
    ''' <summary>
    ''' Calcula Trajetria da bala baseado no momento do disparo
    ''' </summary>
    Public Function ComputeProjectileTrajectory(ByVal Proj As Geom, ByVal Vel As Vector2, ByVal Sim As PhysicsSimulator, ByVal ProjJoint As PinJoint) As List(Of Vector2)
        ' Previews the shot on the live simulator: saves each body's position and linear velocity,
        ' frees the projectile from its pin joint, gives it Vel with no spin, records its position
        ' before each of 91 unit steps, then restores the saved values by index and the joint's
        ' former Enabled state. The restore relies on BodyList keeping the same order and count
        ' during the run.
        Dim PosBack As New List(Of Vector2)
        Dim VelBack As New List(Of Vector2)
        For I As Integer = 0 To Sim.BodyList.Count - 1
            PosBack.Add(Sim.BodyList(I).Position)
            VelBack.Add(Sim.BodyList(I).LinearVelocity)
        Next
        Dim Result As New List(Of Vector2)
        Dim Jo As Boolean
        If Not IsNothing(ProjJoint) Then
            Jo = ProjJoint.Enabled
            ProjJoint.Enabled = False
        End If
        Proj.Body.LinearVelocity = Vel
        Proj.Body.AngularVelocity = 0
        Proj.Body.Rotation = 0
        For I As Integer = 0 To 90
            Result.Add(Proj.Position)
            Sim.Update(1)
        Next
        For I As Integer = 0 To Sim.BodyList.Count - 1
            Sim.BodyList(I).Position = PosBack(I)
            Sim.BodyList(I).LinearVelocity = VelBack(I)
        Next
        If Not IsNothing(ProjJoint) Then
            ProjJoint.Enabled = Jo
        End If
        Return Result
    End Function
#End Region
#Region "Redução"
    Public Function Floor(ByVal X As Single) As Single
        Return System.Math.Floor(X)
    End Function
    Public Function Ceiling(ByVal X As Single) As Single
        Return System.Math.Ceiling(X)
    End Function

    ''' <summary>
    ''' Turns V by Angle radians, counterclockwise with y up: (1,0) by Pi/2 gives (0,1).
    ''' </summary>
    Public Function Rotate(ByVal V As Vector2, ByVal Angle As Single) As Vector2
        Dim Result As Vector2
        Result.X = Cos(Angle) * V.X - Sin(Angle) * V.Y
        Result.Y = Sin(Angle) * V.X + Cos(Angle) * V.Y
        Return Result
    End Function

    ''' <summary>
    ''' A quarter turn the opposite way to Rotate with a positive angle, keeping the length: (1,0)
    ''' gives (0,-1).
    ''' </summary>
    Public Function Normal(ByVal V As Vector2) As Vector2
        Return New Vector2(V.Y, -V.X)
    End Function
    ''' <summary>
    ''' Direction from Pos1 to Pos2 in radians, built from an absolute slope angle in degrees
    ''' adjusted per quadrant, then taken as 2Pi minus that angle. It matches Atan2 wrapped into (0,
    ''' 2Pi], so (0,0) to (1,1) gives Pi/4 and to (-1,-1) gives 5Pi/4; straight right gives 2Pi
    ''' rather than 0, and equal points give 3Pi/2.
    ''' </summary>
    Public Function GetAngle(ByVal Pos1 As Vector2, ByVal Pos2 As Vector2) As Single
        Dim X1 As Single = Pos1.X
        Dim Y1 As Single = Pos1.Y
        Dim X2 As Single = Pos2.X
        Dim Y2 As Single = Pos2.Y
        Dim Ang As Double
        If X2 <> X1 Then
            Ang = System.Math.Abs(System.Math.Atan((Y2 - Y1) / (X2 - X1)) * PiToDeg)
        Else
            Ang = 90
        End If
        If X1 > X2 And Y1 > Y2 Then
            Ang = 90 + (90 - Ang)
        ElseIf X1 > X2 And Y1 < Y2 Then
            Ang += 180
        ElseIf X1 < X2 And Y1 < Y2 Then
            Ang = 270 + (90 - Ang)
        ElseIf X1 > X2 And Y1 = Y2 Then
            Ang = 180
        ElseIf X1 < X2 And Y1 = Y2 Then
            Ang = 0
        ElseIf X1 = X2 And Y1 > Y2 Then
            Ang = 90
        ElseIf X1 = X2 And Y1 < Y2 Then
            Ang = 270
        End If
        Return System.Math.PI * 2 - Ang * (System.Math.PI / 180)
    End Function
    ''' <summary>
    ''' Unit vector at Angle, the same as FromRotation and VectorFromAngle.
    ''' </summary>
    Public Function GetVector(ByVal Angle As Single) As Vector2
        Return New Vector2(Cos(Angle), Sin(Angle))
    End Function
    ''' <summary>
    ''' Pulls Pos back onto the circle of radius MaxRad around CP when it lies outside, keeping its
    ''' direction: CP (0,0), MaxRad 5, Pos (6,8) gives (3,4).
    ''' </summary>
    Public Function LimitRadius(ByVal Pos As Vector2, ByVal CP As Vector2, ByVal MaxRad As Single) As Vector2
        Pos -= CP
        If Pos.Length > MaxRad Then
            Pos.Normalize()
            Pos *= MaxRad
        End If
        Pos += CP
        Return Pos
    End Function
    ''' <summary>
    ''' Atan2 result between -Pi and Pi, a different range from GetAngle.
    ''' </summary>
    Public Function Angle(ByVal V As Vector2) As Single
        Return System.Math.Atan2(V.Y, V.X)
    End Function
    Public Function FromRotation(ByVal Angle As Single) As Vector2
        Return New Vector2(System.Math.Cos(Angle), System.Math.Sin(Angle))
    End Function
#End Region
#Region "INTERSECTIONS"
    ''' <summary>
    ''' Dado uma Bola e uma linha
    ''' </summary>
    Public Function LineCircle_Intersection(ByVal Center As Vector2, ByVal Radius As Single, ByVal P1 As Vector2, ByVal P2 As Vector2) As Boolean
        Dim LineVec As Vector2 = P2 - P1
        Dim CP1 As Vector2 = Center - P1
        Dim V As Single = Vector2.Dot(CP1, LineVec) / Vector2.Dot(LineVec, LineVec)
        If V < 0 Then
            V = 0
        ElseIf V > 1 Then
            V = 1
        End If
        Dim IntersectionPoint As Vector2 = P1 + V * LineVec
        Dim FinalVector As Vector2 = Center - IntersectionPoint
        Dim DistSqr As Single = Vector2.Dot(FinalVector, FinalVector)
        Return (DistSqr <= Radius * Radius)
    End Function
#End Region
    ''' <summary>
    ''' Judges the whole segment by its midpoint; the perpendicular is scaled to 2000 times the
    ''' segment length so each test from the midpoint acts as a long ray.
    ''' </summary>
    Public Function LineInsidePoly(ByVal A As Vector2, ByVal B As Vector2, ByVal Poly As List(Of Vector2)) As Boolean
        Dim Nor As Vector2 = A - B
        Dim NN As New Vector2(Nor.Y, -Nor.X)
        Nor = NN * 2000
        Dim Cent As Vector2 = (A + B) / 2
        ' The midpoint counts as inside only when the even-odd test puts it inside and both halves
        ' cross an edge.
        Return PointInPolygon(Cent, Poly.ToArray) AndAlso (IntersectLinePoly(Cent, Cent + Nor, Poly, 0) AndAlso IntersectLinePoly(Cent, Cent - Nor, Poly, 0))
    End Function
    ''' <summary>
    ''' ToCen pulls each end that fraction of the way to the midpoint, so 0.1 on a length-10 segment
    ''' trims 0.5 from each end. Prev starts at the last vertex, so the closing edge is tested too.
    ''' </summary>
    Public Function IntersectLinePoly(ByVal A As Vector2, ByVal B As Vector2, ByVal Poly As List(Of Vector2), ByVal ToCen As Single) As Boolean
        Dim Cent As Vector2 = (A + B) / 2
        A = Vector2.Lerp(A, Cent, ToCen)
        B = Vector2.Lerp(B, Cent, ToCen)
        Dim Prev As Integer = Poly.Count - 1
        For I As Integer = 0 To Poly.Count - 1
            If LineLine(A, B, Poly(Prev), Poly(I), 0) Then
                Return True
            End If
            Prev = I
        Next
        Return False
    End Function
    ''' <summary>
    ''' Only the four box edges are tested, so a segment lying wholly inside the box gives False.
    ''' </summary>
    Public Function IntersectsLineAABB(ByVal P1 As Vector2, ByVal P2 As Vector2, ByVal Min As Vector2, ByVal Max As Vector2) As Boolean
        Dim V1 As Vector2 = Min
        Dim V2 As New Vector2(Max.X, Min.Y)
        Dim V3 As Vector2 = Max
        Dim V4 As New Vector2(Min.X, Max.Y)
        If LineLine(P1, P2, V1, V2, 0) Then Return True
        If LineLine(P1, P2, V2, V3, 0) Then Return True
        If LineLine(P1, P2, V3, V4, 0) Then Return True
        If LineLine(P1, P2, V4, V1, 0) Then Return True
        Return False
    End Function
    Public Function Lerp(ByVal A As Single, ByVal B As Single, ByVal Amount As Single) As Single
        Return A * (1 - Amount) + B * Amount
    End Function
    ''' <summary>
    ''' Projects A onto the line of B as (A·B / |B|²)·B: A (3,4) on B (2,0) gives (3,0).
    ''' </summary>
    Public Function Project(ByVal A As Vector2, ByVal B As Vector2) As Vector2
        'First Project A over B
        Dim X As Single = Vector2.Dot(A, B)
        Dim Pl As Single = B.X * B.X + B.Y * B.Y '"Power Length"
        Dim Result As Vector2
        Result.X = (X / Pl) * B.X
        Result.Y = (X / Pl) * B.Y
        Return Result
    End Function
    ''' <summary>
    ''' Like Project but measured from A and clamped to the segment: Pos (12,5) on (0,0)-(10,0)
    ''' gives (10,0).
    ''' </summary>
    Public Function ProjectOnLine(ByVal Pos As Vector2, ByVal A As Vector2, ByVal B As Vector2) As Vector2
        'A Projeção de pos ate o Line A-B
        'Altere o Pos para ser relativo ao A
        Pos -= A
        B -= A
        Dim Pl As Single = B.X * B.X + B.Y * B.Y '"Power Length"
        Dim X As Single = Vector2.Dot(Pos, B)
        X = Max(Min(X, Pl), 0)
        Dim Result As Vector2
        Result.X = (X / Pl) * B.X
        Result.Y = (X / Pl) * B.Y
        Return Result + A
    End Function
    ''' <summary>
    ''' A capsule is everything within CapRad of segment CapA-CapB, so the circle overlaps it when
    ''' its center is closer than CRad + CapRad to the nearest segment point, which is handed back
    ''' in Proj. Exact touching gives False.
    ''' </summary>
    Public Function CircleCapsuleIntersection(ByVal CPos As Vector2, ByVal CRad As Single, ByVal CapA As Vector2, ByVal CapB As Vector2, ByVal CapRad As Single, ByRef Proj As Vector2) As Boolean
        Proj = ProjectOnLine(CPos, CapA, CapB)
        Dim L As Single = (CPos - Proj).LengthSquared
        Dim Rad As Single = CRad + CapRad
        Return L < Rad * Rad
    End Function
    Public Function VectorFromAngle(ByVal Angle As Single) As Vector2
        Return New Vector2(System.Math.Cos(Angle), System.Math.Sin(Angle))
    End Function
    ''' <summary>
    ''' Solves A1 + t(A2−A1) = B1 + s(B2−B1) with 2D cross products; Part is the cross of the two
    ''' directions, and pairs with |Part| of 0.001 or less are treated as parallel. IP is s, along
    ''' B, and Relative is t, along A; both must lie strictly between 0 and 1, so meeting at an
    ''' endpoint is no hit. Relative is written whenever IP passes, even when False comes back.
    ''' </summary>
    Public Function LineLine(ByVal A1 As Vector2, ByVal A2 As Vector2, ByVal B1 As Vector2, ByVal B2 As Vector2, ByRef Relative As Single) As Boolean
        Dim DA As Vector2 = B2 - B1
        A2 -= A1
        B1 -= A1
        Dim Part As Single = DA.Y * A2.X - DA.X * A2.Y
        If System.Math.Abs(Part) > 0.001F Then
            Dim IP As Single = (A2.X * -B1.Y - A2.Y * -B1.X) / Part
            If IP > 0 AndAlso IP < 1 Then
                'A Interseça B
                Relative = (DA.X * -B1.Y - DA.Y * -B1.X) / Part
                If Relative > 0 AndAlso Relative < 1 Then
                    Return True
                End If
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' If either argument is NaN the comparison fails and B is returned; Min below behaves the
    ''' same.
    ''' </summary>
    Public Function Max(ByVal A As Single, ByVal B As Single) As Single
        Return If(A > B, A, B)
    End Function
    Public Function Min(ByVal A As Single, ByVal B As Single) As Single
        Return If(A < B, A, B)
    End Function
    ''' <summary>
    ''' Even-odd test: an edge counts when it straddles P's x, half-open so a shared vertex is
    ''' counted once, and its line passes above P (greater y) there; Top is the endpoint with the
    ''' smaller x so the cross-multiplied comparison keeps its sign. An empty array throws on the
    ''' first index.
    ''' </summary>
    Public Function PointInPolygon(ByVal P As Vector2, ByVal Poly As Vector2()) As Boolean
        Dim Result As Boolean = False
        Dim J As Vector2 = Poly(Poly.Length - 1)
        For I As Integer = 0 To Poly.Length - 1
            Dim JJ As Vector2 = Poly(I)
            Dim Top, Down As Vector2
            If JJ.X > J.X Then
                Top = J
                Down = JJ
            Else
                Top = JJ
                Down = J
            End If
            If (JJ.X < P.X) = (P.X <= J.X) AndAlso (P.Y - Top.Y) * (Down.X - Top.X) < (Down.Y - Top.Y) * (P.X - Top.X) Then
                Result = Not Result
            End If
            J = JJ
        Next
        Return Result
    End Function
    ''' <summary>
    ''' Single wrappers narrowing the System.Math results; Sin below matches.
    ''' </summary>
    Public Function Cos(ByVal Angle As Single) As Single
        Return System.Math.Cos(Angle)
    End Function
    Public Function Sin(ByVal Angle As Single) As Single
        Return System.Math.Sin(Angle)
    End Function
    Public Function ToVector2(ByVal Vertices As Vertices) As Vector2()
        Dim V As Vector2() = New Vector2(Vertices.Count - 1) {}
        For I As Integer = 0 To Vertices.Count - 1
            V(I) = Vertices(I)
        Next
        Return V
    End Function

#Region "Triangulação"
    ''' <summary>
    ''' Ear clipping: at Actual, if the chord joining its neighbours Pl and Nx is a diagonal,
    ''' triangle Pl-Actual-Nx is stored and Actual removed. A pass ends when Actual comes back to
    ''' Initial, and passes repeat while more than four vertices remain.
    ''' </summary>
    Private Function InternEarTriangulate(ByVal Polygon As List(Of Vector2), ByVal Initial As Integer) As List(Of Vector2())
        Dim Actual As Integer = Initial
        Dim Result As New List(Of Vector2())
        Dim Pl, Nx As Integer 'Last() and Next()
        Do While Polygon.Count > 4
            Do
                Pl = LastIndex(Actual, Polygon.Count - 1)
                Nx = NextIndex(Actual, Polygon.Count - 1)
                If IsDiagonal(Polygon(Pl), Polygon(Nx), Polygon) Then
                    'Adiciona!
                    Result.Add(New Vector2() {Polygon(Pl), Polygon(Actual), Polygon(Nx)})
                    Polygon.RemoveAt(Actual)


                    ' The removal shifts the triangle's far corner into Actual's slot, so these
                    ' two steps skip it and the vertex after it for the rest of this pass.
                    Actual = (Actual + 1) Mod Polygon.Count
                    If Actual = Initial Then Exit Do
                    Actual = (Actual + 1) Mod Polygon.Count
                    If Actual = Initial Then Exit Do
                Else

                    Actual = (Actual + 1) Mod Polygon.Count
                    If Actual = Initial Then Exit Do
                End If
            Loop
        Loop
        ' The last four vertices are split along diagonal 0-2 into (0,1,2) and (0,2,3), or along
        ' 1-3 into (1,2,3) and (0,1,3) when 0-2 lies outside; three or fewer are returned as one
        ' piece.
        If Polygon.Count = 4 Then
            Dim S As Integer = If(IsDiagonal(Polygon(0), Polygon(2), Polygon), 0, 1)
            Result.Add(New Vector2() {Polygon(S), Polygon(S + 1), Polygon(S + 2)})
            Polygon.RemoveAt(S + 1)
        End If
        Result.Add(Polygon.ToArray)
        Return Result
    End Function
    ''' <summary>
    ''' The chord must have its midpoint inside the polygon and, with each end pulled 10% toward the
    ''' middle, cross no edge; the trim keeps the edges meeting at A and B from counting.
    ''' </summary>
    Private Function IsDiagonal(ByVal A As Vector2, ByVal B As Vector2, ByVal Polygon As List(Of Vector2)) As Boolean
        Return LineInsidePoly(A, B, Polygon) AndAlso Not IntersectLinePoly(A, B, Polygon, 0.1F)
    End Function
    ''' <summary>
    ''' Wraps within 0..Bound, the last index: NextIndex(5, 5) is 0 and LastIndex(0, 5) is 5.
    ''' </summary>
    Private Function NextIndex(ByVal Actual As Integer, ByVal Bound As Integer) As Integer
        Actual += 1
        If Actual > Bound Then Actual = 0
        Return Actual
    End Function
    Private Function LastIndex(ByVal Actual As Integer, ByVal Bound As Integer) As Integer
        Actual -= 1
        If Actual < 0 Then Actual = Bound
        Return Actual
    End Function
#End Region
End Module

#Region "Follower"
''' <summary>
''' Interpolate returns the next position from the current one, the target and the elapsed time dt.
''' </summary>
Public MustInherit Class Follower
    Public MustOverride Function Interpolate(ByVal Actual As Vector2, ByVal Target As Vector2, ByVal dt As Single) As Vector2
End Class
Public Class StaticFollower
    Inherits Follower
    Public Overrides Function Interpolate(ByVal Actual As Vector2, ByVal Target As Vector2, ByVal dt As Single) As Vector2
        Return Target
    End Function
End Class
''' <summary>
''' Covers the fraction Soft·dt of the gap per call, capped at 1 so a long frame lands on the
''' target, not beyond: Soft 4, dt 0.1, (0,0) to (10,0) gives (4,0). LastTarget only records the
''' latest target.
''' </summary>
Public Class LinearFollower
    Inherits Follower
    Public Soft As Single
    Public LastTarget As Vector2
    Sub New(ByVal LerpAmount As Single)
        Soft = LerpAmount
    End Sub
    Public Overrides Function Interpolate(ByVal Actual As Vector2, ByVal Target As Vector2, ByVal dt As Single) As Vector2
        Dim Am As Single = Soft * dt
        Am = Min(Am, 1)
        LastTarget = Target
        Return Actual * (1 - Am) + Target * Am
    End Function
End Class
''' <summary>
''' Moves at speed Vel, using the supplied Lenght function for distance and taking the smaller of
''' Vel·dt and the distance so it stops on the target; a zero length divides by 1 instead. Dir is
''' typed Object, so its arithmetic binds at run time.
''' </summary>
Public Class VelocityFollower
    Inherits Follower
    Public Lenght As Func(Of Object, Single)
    Public Vel As Single
    Sub New(ByVal Vel As Single, ByVal CalcLenght As Func(Of Object, Single))
        Lenght = CalcLenght
        Me.Vel = Vel
    End Sub
    Public Overrides Function Interpolate(ByVal Actual As Vector2, ByVal Target As Vector2, ByVal dt As Single) As Vector2
        Dim L As Single = Lenght(Target - Actual)
        Dim Dir As Object = (Target - Actual) / IIf(L = 0, 1.0F, L)
        Return Actual + Dir * Min(Vel * dt, L)
    End Function
End Class
''' <summary>
''' Velocity persists across calls: each call adds Dir times the smaller of Aceleration and the
''' distance, moves by the whole velocity without using dt, then scales it by 1 − Drag for next
''' time. Aceleration 2, Drag 0.5, from rest 10 away: moves 2, carries velocity 1.
''' </summary>
Public Class AcelerationFollower
    Inherits Follower
    Public Lenght As Func(Of Object, Single)
    Public Velocity As Vector2
    Public Aceleration, Drag As Single
    Sub New(ByVal Aceleration As Single, ByVal Drag As Single, ByVal CalcLenght As Func(Of Object, Single))
        Me.Aceleration = Aceleration
        Lenght = CalcLenght
        Me.Drag = Drag
    End Sub
    Public Overrides Function Interpolate(ByVal Actual As Vector2, ByVal Target As Vector2, ByVal dt As Single) As Vector2
        Dim L As Single = Lenght(Target - Actual)
        Dim Dir As Object = (Target - Actual) / IIf(L = 0, 1.0F, L)
        Velocity += Dir * Min(Aceleration, L)
        Dim V As Object = Actual + Velocity
        Velocity *= 1 - Drag
        Return V
    End Function
End Class
#End Region
End Namespace
