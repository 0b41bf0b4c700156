Imports MathFramework
Imports Grandshot2.Physics

Namespace Gaming.Effects
    ''' <summary>
    ''' An ejected casing: two ends 4 units apart that fall, rest on what they hit, and keep the
    ''' distance between them.
    ''' </summary>
    Public Class Shell
        Public P1, P2 As VerletParticle
        Public Life As Single
        Public HasHit As Boolean

        Public Sub New(ByVal Pos As Vector2, ByVal Vel As Vector2)
            Dim Side As Vector2 = Math.Geo.PickRandomDirection * 2
            P1 = New VerletParticle(Pos - Side, Vel)
            P2 = New VerletParticle(Pos + Side, Vel)
        End Sub

        Public ReadOnly Property P1Pos As Vector2
            Get
                Return P1.Pos
            End Get
        End Property

        Public ReadOnly Property P2Pos As Vector2
            Get
                Return P2.Pos
            End Get
        End Property
    End Class
End Namespace
