' Satisfies the AI interface with a controller that does nothing: it never asks for an action,
' gives no fog of war and steers nowhere. Only the game environment and a shot queue are kept.
' Every other getter returns its type's default value, and every setter drops what it is given.
' Update throws away any queued shots, so the queue never grows from one frame to the next.
Imports Grandshot2.Gaming.Weapons
Imports MathFramework

Namespace Gaming.AI
Public Class EmptyAI
    Implements IArtificialInteligence
    ''' <summary>
    ''' Handed out through ShotQueue and emptied on each Update.
    ''' </summary>
    Private dShotQueue As New Queue(Of Bullet)
    Private Game As Game
    Public Property DoAction() As Boolean Implements IArtificialInteligence.DoAction
        Get
            ' Always False, so this controller never triggers an action, and the setter ignores
            ' the value.
            Return False
        End Get
        Set(ByVal p_value As Boolean)

        End Set
    End Property
    Public Property Enviroment() As Game Implements IArtificialInteligence.Enviroment
        Get
            Return Game
        End Get
        Set(ByVal p_value As Game)
            Game = p_value
        End Set
    End Property
    Public Property Fogwar() As FogWar Implements IArtificialInteligence.Fogwar
        Get
            ' Returns Nothing whatever was set, so no fog-of-war grid is available from this
            ' controller.
            Return Nothing
        End Get
        Set(ByVal p_value As FogWar)

        End Set
    End Property
    Public Sub Init(ByVal Pos As Vector2) Implements IArtificialInteligence.Init

    End Sub
    ''' <summary>
    ''' The empty getter yields the default Vector2, and the empty getters below likewise return
    ''' their type's default.
    ''' </summary>
    Public ReadOnly Property Objetive() As Vector2 Implements IArtificialInteligence.Objetive
        Get

        End Get
    End Property
    Public Property Parent() As Person Implements IArtificialInteligence.Parent
        Get

        End Get
        Set(ByVal p_value As Person)

        End Set
    End Property
    Public Property Pathfinder() As IPathfinder Implements IArtificialInteligence.Pathfinder
        Get

        End Get
        Set(ByVal p_value As IPathfinder)

        End Set
    End Property
    Public Sub Preupdate(ByVal dt As Single) Implements IArtificialInteligence.Preupdate

    End Sub
    Public ReadOnly Property ShotQueue() As System.Collections.Generic.Queue(Of Bullet) Implements IArtificialInteligence.ShotQueue
        Get
            Return dShotQueue
        End Get
    End Property
    Public Sub Update(ByVal dt As Single) Implements IArtificialInteligence.Update
        ' Dropping the queued bullets keeps shots from piling up when nothing reads them.
        dShotQueue.Clear()
    End Sub
    Public Property Velocity() As Vector2 Implements IArtificialInteligence.Velocity
        Get

        End Get
        Set(ByVal p_value As Vector2)

        End Set
    End Property
    Public Sub InformEnemPos(ByVal Person As Person, ByVal Position As Vector2) Implements IArtificialInteligence.InformEnemPos

    End Sub
    Public Property TeamPosition() As Vector2 Implements IArtificialInteligence.TeamPosition
        Get

        End Get
        Set(ByVal p_value As Vector2)

        End Set
    End Property
    Public Property CoverQuery() As ICoverQuery Implements IArtificialInteligence.CoverQuery
        Get

        End Get
        Set(ByVal p_value As ICoverQuery)

        End Set
    End Property
    Public Property MinMaxQuery() As IMinMaxQuery Implements IArtificialInteligence.MinMaxQuery
        Get

        End Get
        Set(ByVal p_value As IMinMaxQuery)

        End Set
    End Property
    Public Sub Reset() Implements IArtificialInteligence.Reset
        ' The setter keeps nothing, so PositionalDefence still reads as an empty Nullable
        ' afterwards.
        Me.PositionalDefence = Nothing
    End Sub
    Public Property PositionalDefence() As System.Nullable(Of Vector2) Implements IArtificialInteligence.PositionalDefence
        Get

        End Get
        Set(ByVal p_value As System.Nullable(Of Vector2))

        End Set
    End Property
End Class
End Namespace
