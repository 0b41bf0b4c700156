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
