' Front end for the game's sound, wrapping a SoundCreator and forwarding Enabled and Volume to it.
' Each PlaySound gets a BasicSound from GetSound, starts it and returns it so the caller can stop
' or move it later. Update copies the listener's position and velocity into the creator before
' letting it update, so sounds are placed against the current listener.
Imports MathFramework
Namespace Sound
Public Class SoundManager
    Public Creator As SoundCreator
    Public Sub New(ByVal Creator As SoundCreator)
        Me.Creator = Creator
    End Sub
    Public Property Enabled() As Boolean
        Get
            Return Creator.Enabled
        End Get
        Set(ByVal value As Boolean)
            Creator.Enabled = value
        End Set
    End Property
    Public Property Volume() As Single
        Get
            Return Creator.Volume
        End Get
        Set(ByVal value As Single)
            Creator.Volume = value
        End Set
    End Property
    Public Function PlaySound(ByVal Type As SoundType, ByVal Position As Vector2, ByVal Velocity As Vector2) As BasicSound
        PlaySound = GetSound(Type, Position, Velocity)
        PlaySound.Play()
    End Function
    ''' <summary>
    ''' Plays at the listener's stored position with zero velocity, so the sound has no offset from
    ''' the listener in the plane.
    ''' </summary>
    Public Function PlaySound(ByVal Type As SoundType) As BasicSound
        PlaySound = GetSound(Type, Creator.ListenerPosition, Vector2.Zero)
        PlaySound.Play()
    End Function
    ''' <summary>
    ''' Only GetSound checks Creator for Nothing and falls back to EmptySound. Enabled, Volume, the
    ''' one-argument PlaySound and Update use Creator directly and need it set.
    ''' </summary>
    Public Function GetSound(ByVal Type As SoundType, ByVal Position As Vector2, ByVal Velocity As Vector2) As BasicSound
        If Not IsNothing(Creator) Then
            GetSound = Creator.Create(Type, Position, Velocity)
        Else
            GetSound = New EmptySound(Type, Position, Velocity)
        End If
    End Function
    Public Sub Update(ByVal dt As Single, ByVal ListenerPos As Vector2, ByVal ListenerVel As Vector2)
        Creator.ListenerPosition = ListenerPos
        Creator.ListenerVelocity = ListenerVel
        Creator.Update(dt)
    End Sub

End Class
End Namespace
