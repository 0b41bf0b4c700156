' Plays a three-part sound controlled by the Active flag. Update compares Active with its value
' from the previous call. On a rise it starts Init and Mid and keeps the Mid sound; on a fall it
' stops that Mid sound and plays Ending. LifeTime adds up dt while active and resets to zero while
' inactive.
Imports MathFramework
Namespace Sound
Public Class ComplexSound
    Public Init, Mid, Ending As SoundType
    Public LifeTime As Single
    Public Active As Boolean = False
    Private LastActive As Boolean = False
    Public Sub Update(ByVal dt As Single, ByVal Pos As Vector2, ByVal Velocity As Vector2, ByVal Sound As SoundManager)
        If Active Then
            LifeTime += dt
        Else
            LifeTime = 0
        End If
        If Active And Not LastActive Then
            Sound.PlaySound(Init, Pos, Velocity)
            MidPlayingSound = Sound.PlaySound(Mid, Pos, Velocity)
        End If
        ' A fall needs an earlier rise seen by Update, since MidPlayingSound is only assigned on a
        ' rise.
        If Not Active And LastActive Then
            MidPlayingSound.Stop()
            Sound.PlaySound(Ending, Pos, Velocity)
        End If
        ' Storing the flag here is what makes each rise or fall trigger its sounds only once.
        LastActive = Active
    End Sub
    Private MidPlayingSound As BasicSound
    Public Sub New(ByVal Init As SoundType, ByVal Mid As SoundType, ByVal Ending As SoundType)
        Me.Init = Init
        Me.Mid = Mid
        Me.Ending = Ending
    End Sub
End Class
End Namespace
