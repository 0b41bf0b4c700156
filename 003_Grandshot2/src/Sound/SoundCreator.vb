' Abstract factory for BasicSound objects. Callers use Create, which hands off to the subclass's
' InternCreate while enabled and otherwise returns a silent EmptySound. The listener's position
' and velocity are public fields, and SoundManager.Update sets them just before it calls Update.
Imports MathFramework
Namespace Sound
Public MustInherit Class SoundCreator
    Public ListenerPosition As Vector2
    Public ListenerVelocity As Vector2
    Public MustOverride Sub Update(ByVal dt As Single)
    Public MustOverride Function InternCreate(ByVal Sound As SoundType, ByVal Position As Vector2, ByVal Velocity As Vector2) As BasicSound
    Public MustOverride Sub StopAll()
    Protected Sub New()

    End Sub
    Private _enabled As Boolean = True
    Public Property Enabled() As Boolean
        Get
            Return _enabled
        End Get
        Set(ByVal Value As Boolean)
            ' StopAll runs whenever the flag is currently True, whatever the new value. Setting
            ' True while already enabled still stops all sounds, and switching from False to True
            ' stops nothing.
            If _enabled Then
                StopAll()
            End If
            _enabled = Value
        End Set
    End Property
    ''' <summary>
    ''' The enabled check happens at creation time, so sounds created before disabling keep their
    ''' real type.
    ''' </summary>
    Public Function Create(ByVal Sound As SoundType, ByVal Position As Vector2, ByVal Velocity As Vector2) As BasicSound
        If _enabled Then
            Return InternCreate(Sound, Position, Velocity)
        Else
            Return New EmptySound(Sound, Position, Velocity)
        End If
    End Function
    Public MustOverride Property Volume() As Single
    Public MustOverride Property TimeMul() As Single
End Class
End Namespace
