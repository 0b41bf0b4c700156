Imports MathFramework
Imports Grandshot2.Math
Namespace Physics
''' <summary>
''' Position-based particle: velocity is implied by Pos minus OldPos, scaled by the ratio of the new
''' step to the previous one.
''' </summary>
Public Structure VerletParticle

    ''' <summary>
    ''' Crea una nueva particula
    ''' </summary>
    ''' <param name="Pos"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal Pos As Vector2)
        ' OldPos equals Pos, so the particle starts at rest.
        Me.Pos = Pos
        Me.OldPos = Pos
        Life = 10
        OldDt = 1
    End Sub
    ''' <summary>
    ''' Crea una nueva particula
    ''' </summary>
    ''' <param name="Pos"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal Pos As Vector2, ByVal Velocity As Vector2)
        Me.Pos = Pos
        ' Velocity is a displacement per step, which matches the initial OldDt of 1.
        Me.OldPos = Pos - Velocity
        Life = 200
        OldDt = 1
    End Sub
    ''' <summary>
    ''' Crea una nueva particula
    ''' </summary>
    ''' <param name="Pos"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal Pos As Vector2, ByVal Velocity As Vector2, ByVal Life As Single)
        Me.Pos = Pos
        Me.OldPos = Pos - Velocity
        Me.Life = Life
        OldDt = 1
    End Sub

    ''' <summary>
    ''' Posición de la partícula
    ''' </summary>
    ''' <remarks></remarks>
    Public Pos As Vector2
    Public OldPos As Vector2
    Public OldDt As Single
    Public Life As Single

    ''' <summary>
    ''' Actualiza la partícula
    ''' </summary>
    Public Sub Update(ByVal ExternForce As Vector2, ByVal dt As Single)
        Dim swap As Vector2
        ' Keep the position from before the step; it becomes OldPos.
        swap = Pos
        ' Time-corrected step. With a last move of (2,0), OldDt 1 and dt 0.5, the carried motion
        ' is (1,0), plus ExternForce*0.25.
        Pos += (Pos - OldPos) * (dt / OldDt) + ExternForce * dt * dt
        OldPos = swap
        ' The 0.001 floor keeps the next dt/OldDt ratio finite when dt is zero.
        OldDt = Geo.Max(dt, 0.001F)
        Life -= dt

    End Sub

    Public Function Collide(ByVal Geom As FarseerGames.FarseerPhysics.Collisions.Geom) As Boolean
        ' A point outside the bounding box returns False at once; a point inside the Geom itself
        ' bounces and returns True.
        If Not (Pos.X >= Geom.AABB.Min.X And Pos.X <= Geom.AABB.Max.X And _
            Pos.Y >= Geom.AABB.Min.Y AndAlso Pos.Y <= Geom.AABB.Max.Y) Then
            Return False
        ElseIf Geom.Collide(Pos) Then

            Dim F As FarseerGames.FarseerPhysics.Collisions.Feature
            F = Geom.GetNearesFeature(Pos)
            Dim Normal As Vector2
            Normal = Vector2.Normalize(F.Normal)
            Geom.TransformNormalToWorld(Normal, Normal)
            Dim Tang As Vector2 = New Vector2(-Normal.Y, Normal.X)
            ' The normal part is damped to 0.9 and reversed below; the tangential part keeps its
            ' full weight.
            Dim VelN As Vector2 = (Vector2.Dot(Pos - OldPos, Normal) * Normal) * 0.9F
            Dim VelT As Vector2 = (Vector2.Dot(Pos - OldPos, Tang) * Tang) * 1
            Dim VelO As Vector2 = VelT - VelN
            ' Moving OldPos sets the outgoing velocity for the next Update.
            OldPos = Pos - VelO
            Return True
        End If
        Return False
    End Function

    Public Sub ConstraintTo(ByVal Position As Vector2, ByVal Amount As Single)

        ' Amount 0 leaves Pos unchanged; Amount 1 moves it onto Position.
        Dim d As Vector2 = (Position - Pos)
        Pos += d * Amount
    End Sub
    Public Shared Sub ConstraintDistance(ByRef P1 As VerletParticle, ByRef P2 As VerletParticle, ByVal Distance As Single)
        Dim d As Vector2 = (P2.Pos - P1.Pos)

        Dim L As Single = d.Length
        ' Particles at the same point are pushed apart along X, which avoids dividing by zero.
        If L = 0 Then
            d = Vector2.UnitX
            L = 1
        End If
        ' Each call removes half the error. With L 10 and Distance 6, diff is 0.2, each particle
        ' moves 1 unit and the gap becomes 8.
        Dim diff As Single = (L - Distance) / (L * 2)
        P1.Pos += d * diff * 0.5F
        P2.Pos -= d * diff * 0.5F
    End Sub

    Public Shared Sub ConstraintDistance(ByRef P1 As VerletParticle, ByRef P2 As Vector2, ByVal Distance As Single)
        Dim d As Vector2 = (P2 - P1.Pos)

        Dim L As Single = d.Length
        ' As above, a particle sitting on P2 is moved along X rather than divided by zero.
        If L = 0 Then
            d = Vector2.UnitX
            L = 1
        End If
        ' Only P1 moves, by half the error; P2 is read and never written.
        Dim diff As Single = (L - Distance) / (L * 2)
        P1.Pos += d * diff * 1
    End Sub

End Structure
End Namespace
