' Euler3 pairs a 3D position with a 3D velocity. BasicSound is the abstract base for one playable
' sound. It stores a type, a 2D position and a velocity, and leaves playing, stopping, updating
' and car-speed handling to subclasses. Its shared helpers turn 2D game vectors into 3D audio
' vectors. They scale by Geo.MettersPerPU and keep Z at zero, except that the listener is pushed
' one unit off the plane. The CarSpeed setter stores the value and then passes it to the subclass
' through SetCarSpeed.
Imports MathFramework
Namespace Sound
Public Structure Euler3
    Public Position As Vector3
    Public Velocity As Vector3

    Public Sub New(ByVal Position As Vector3, ByVal Velocity As Vector3)
        Me.Position = Position
        Me.Velocity = Velocity
    End Sub
End Structure

Public MustInherit Class BasicSound
    Public Type As SoundType
    Private _Position As Vector2
    Public MustOverride ReadOnly Property IsPlayinng() As Boolean
    Public MustOverride Sub Update(ByVal dt As Single)
    Public MustOverride Sub Play()
    Public MustOverride Sub [Stop]()
    Protected MustOverride Sub SetCarSpeed(ByVal Value As Single)
    ''' <summary>
    ''' Position and Velocity are set through their Overridable properties, so a subclass override
    ''' runs here during base construction, before the subclass's own field initialisers.
    ''' </summary>
    Public Sub New(ByVal Type As SoundType, ByVal Pos As Vector2, ByVal Velocity As Vector2)
        Me.Type = Type
        Me.Position = Pos
        Me.Velocity = Velocity
    End Sub
    Public Overridable Property Position() As Vector2
        Get
            Return _Position
        End Get
        Set(ByVal Value As Vector2)
            _Position = Value
        End Set
    End Property
    Private _Velocity As Vector2

    Public Overridable Property Velocity() As Vector2
        Get
            Return _Velocity
        End Get
        Set(ByVal Value As Vector2)
            _Velocity = Value
        End Set
    End Property

    ''' <summary>
    ''' Scales the 2D vector by Geo.MettersPerPU and places it in the XY plane with Z = 0.
    ''' </summary>
    Public Shared Function ConvertTo3D(ByVal Vector As Vector2) As Vector3
        ConvertTo3D = New Vector3(Vector * Math.Geo.MettersPerPU, 0)
    End Function
    ''' <summary>
    ''' The Z offset is added after scaling, so it is in output units rather than game units;
    ''' velocity gets no offset.
    ''' </summary>
    Public Shared Function ConvertTo3D(ByVal Position As Vector2, ByVal Velocity As Vector2, ByVal ZOffset As Single) As Euler3
        ConvertTo3D.Position = ConvertTo3D(Position)
        ConvertTo3D.Position.Z += ZOffset
        ConvertTo3D.Velocity = ConvertTo3D(Velocity)
    End Function
    ''' <summary>
    ''' The listener sits at Z = -1 while emitters stay at Z = 0, so a sound at the listener's exact
    ''' 2D position is still one unit away from it.
    ''' </summary>
    Public Shared Function ConvertListenerTo3D(ByVal Position As Vector2, ByVal Velocity As Vector2) As Euler3
        ConvertListenerTo3D = ConvertTo3D(Position, Velocity, -1)
    End Function
    Public Shared Function ConvertEmiterTo3D(ByVal Position As Vector2, ByVal Velocity As Vector2) As Euler3
        ConvertEmiterTo3D = ConvertTo3D(Position, Velocity, 0)
    End Function
    Private _CarSpeed As Single = 0
    Public Property CarSpeed() As Single
        Get
            Return _CarSpeed
        End Get
        Set(ByVal Value As Single)
            ' The value is stored before SetCarSpeed runs, so the subclass can read CarSpeed
            ' inside its override.
            _CarSpeed = Value
            SetCarSpeed(Value)
        End Set
    End Property

End Class
End Namespace
