Imports Grandshot2.Math
Imports Grandshot2.Physics
Imports MathFramework
Namespace Graphics
Public Class Camera
    Public PosFollower As Grandshot2.Math.Follower
    Public TargetPos, Pos, Velocity As Vector2
    Public PosSoftness As Single
    Public TargetScale, Zoom, Scale, ScaleSoftness As Single
    Private CamRect As Box
    Private ShakeValue As VerletParticle
    Private BigShakeValue As VerletParticle

    Public DeadTime As Single
    Public LastTransform As Transform2D

    Public Sub New()
        PosSoftness = 0.1F
        PosFollower = New LinearFollower(PosSoftness)
        ScaleSoftness = 0.05F
        TargetScale = 1
        Zoom = 1
        Scale = 1
        ShakeValue = New VerletParticle(Vector2.Zero)
        BigShakeValue = New VerletParticle(Vector2.Zero)
    End Sub

    ''' <summary>
    ''' Eases Pos toward TargetPos and Scale toward TargetScale * Zoom (closer while the followed
    ''' person is dead), adds the shakes, which spring back to rest, and fits the view of ViewSize
    ''' screen units into Bounds (centred on them when larger). Mode puts the target in the centre
    ''' or in the left or right third. Returns the world-to-screen transform.
    ''' </summary>
    Public Function Update(ByVal Bounds As Box, ByVal ViewSize As Vector2, ByVal dt As Single, ByVal Mode As Gaming.CamFollow) As Transform2D
        Scale = Geo.Lerp(Scale, TargetScale * Zoom * (1 + Geo.Min(DeadTime * 0.001F, 0.5F)), Geo.Min(ScaleSoftness * dt, 1))
        Dim Size As Vector2 = ViewSize / Scale
        Dim Target As Vector2 = TargetPos
        If Mode = Gaming.CamFollow.LThird Then Target.X += Size.X / 6
        If Mode = Gaming.CamFollow.RThird Then Target.X -= Size.X / 6
        Dim NewPos As Vector2 = PosFollower.Interpolate(Pos, Target, dt)
        Velocity = NewPos - Pos
        Pos = NewPos
        If dt > 0 Then
            ShakeValue.Update(-ShakeValue.Pos * 0.3F, dt)
            ShakeValue.Pos *= Geo.Max(1 - 0.2F * dt, 0)
            BigShakeValue.Update(-BigShakeValue.Pos * 0.05F, dt)
            BigShakeValue.Pos *= Geo.Max(1 - 0.05F * dt, 0)
        End If
        Dim Min As Vector2 = Pos + ShakeValue.Pos + BigShakeValue.Pos - Size * 0.5F
        Min = Vector2.Max(Vector2.Min(Min, Bounds.Max - Size), Bounds.Min + Vector2.Min(Bounds.Size - Size, Vector2.Zero) * 0.5F)
        CamRect = New Box(Min, Min + Size)
        LastTransform = New Transform2D(-Min, New Vector2(Scale, Scale))
        Return LastTransform
    End Function

    Public Sub Shake(ByVal Amount As Single)
        ' The square root damps large hits, e.g. amount 4 moves the shake particle 6 units in a
        ' random direction.
        ShakeValue.Pos += Geo.PickRandomDirection * System.Math.Sqrt(Amount) * 3
    End Sub

    Public Sub BigShake(ByVal Amount As Single)
        BigShakeValue.Pos += Geo.PickRandomDirection * System.Math.Sqrt(Amount) * 3
    End Sub

    Public ReadOnly Property CameraRectangle() As Box
        Get
            Return CamRect
        End Get
    End Property

    ''' <summary>
    ''' Inverse of ToWorldCoordinates for nonzero Scale: the offset from the camera's minimum
    ''' corner, times Scale.
    ''' </summary>
    Public Function ToViewCoordinates(ByVal P As Vector2) As Vector2
        Return (P - CamRect.Min) * Scale
    End Function

    Public Function ToWorldCoordinates(ByVal P As Vector2) As Vector2
        Return P / Scale + CamRect.Min
    End Function
End Class
End Namespace
