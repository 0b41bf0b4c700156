' A silent BasicSound that never reports playing and ignores Play, Stop, Update and car speed.
' SoundCreator.Create returns it when sound is disabled, and SoundManager.GetSound returns it when
' no creator is set.
Imports MathFramework
Namespace Sound
Public Class EmptySound
    Inherits BasicSound

    Public Sub New(ByVal Type As SoundType, ByVal Pos As Vector2, ByVal Velocity As Vector2)
        MyBase.New(Type, Pos, Velocity)
    End Sub

    Public Overrides ReadOnly Property IsPlayinng() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Sub Play()

    End Sub

    Public Overrides Sub [Stop]()

    End Sub

    Public Overrides Sub Update(ByVal dt As Single)

    End Sub

    Protected Overrides Sub SetCarSpeed(ByVal Value As Single)

    End Sub
End Class
End Namespace
