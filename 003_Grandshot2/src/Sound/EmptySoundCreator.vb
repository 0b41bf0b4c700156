' A SoundCreator whose every created sound is an EmptySound, and whose StopAll and Update do
' nothing. Volume and TimeMul discard writes. Their getters have empty bodies, so they return 0,
' the default for Single.
Namespace Sound
Public Class EmptySoundCreator
    Inherits SoundCreator

    Public Overrides Function InternCreate(ByVal Sound As Grandshot2.Sound.SoundType, ByVal Position As MathFramework.Vector2, ByVal Velocity As MathFramework.Vector2) As Grandshot2.Sound.BasicSound
        Return New EmptySound(Sound, Position, Velocity)
    End Function

    Public Overrides Sub StopAll()

    End Sub

    Public Overrides Sub Update(ByVal dt As Single)

    End Sub

    Public Overrides Property Volume() As Single
        Get

        End Get
        Set(ByVal value As Single)

        End Set
    End Property

    Public Overrides Property TimeMul() As Single
        Get

        End Get
        Set(ByVal value As Single)

        End Set
    End Property
End Class
End Namespace
