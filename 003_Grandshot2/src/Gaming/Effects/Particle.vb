Imports MathFramework
Imports FarseerGames.FarseerPhysics.Collisions
Imports Grandshot2.Physics

Namespace Gaming.Effects
    ''' <summary>
    ''' One particle. Life is its age and grows to LifeTime, when it dies. OriginP and DrawP are the
    ''' ends of the streak drawn for a blood drop, from where it started to where it is; a drop that
    ''' has landed on a moving body rides on Relative, at RelativeP1 and RelativeP2 in that body's
    ''' own coordinates.
    ''' </summary>
    Public Class Particle
        Public Type As ParticleType
        Public Verlet As VerletParticle
        Public OriginP As Vector2
        Public DrawP As Vector2
        Public Life As Single
        Public LifeTime As Single
        Public Rand As Single = Rnd()
        Public Size As Single = 1
        Public Relative As Geom
        Public RelativeP1, RelativeP2 As Vector2
        ' Emitters count down to their next flame.
        Public TimeToEmit As Single
        ' A ground fire burns on behalf of the shooter with this RagdollID.
        Public RagdollID As Integer

        Public Sub New(ByVal Type As ParticleType, ByVal Pos As Vector2, ByVal Vel As Vector2, ByVal LifeTime As Single)
            Me.Type = Type
            Me.Verlet = New VerletParticle(Pos, Vel)
            Me.LifeTime = LifeTime
            OriginP = Pos
            DrawP = Pos
        End Sub

        Public ReadOnly Property Pos As Vector2
            Get
                Return Verlet.Pos
            End Get
        End Property

        ''' <summary>
        ''' Movement per unit of time over the last step.
        ''' </summary>
        Public ReadOnly Property Vel As Vector2
            Get
                Return (Verlet.Pos - Verlet.OldPos) / Verlet.OldDt
            End Get
        End Property
    End Class
End Namespace
