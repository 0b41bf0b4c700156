' Defines an AI controller bound to a Person and a Game. Pathfinding, cover and Y-range queries
' are plugged in through properties. Init takes a start position, Preupdate and Update step it by
' dt, InformEnemPos passes in a sighted enemy, and Reset clears it. Callers read its objective,
' velocity and a queue of Bullet objects.
Imports MathFramework
Imports Grandshot2.Gaming.Weapons
Namespace Gaming.AI
Public Interface IArtificialInteligence

    Property Parent() As Person
    Property Enviroment() As Game
    Property Pathfinder() As IPathfinder
    Property CoverQuery() As ICoverQuery
    Property MinMaxQuery() As IMinMaxQuery
    Property DoAction() As Boolean
    Property Fogwar() As FogWar
    Property TeamPosition() As Vector2
    Property Velocity() As Vector2
    ReadOnly Property Objetive() As Vector2
    ReadOnly Property ShotQueue() As Queue(Of Bullet)
    Sub Update(ByVal dt As Single)
    Sub Preupdate(ByVal dt As Single)
    Sub InformEnemPos(ByVal Person As Person, ByVal Position As Vector2)
    Sub Init(ByVal Pos As Vector2)
    Sub Reset()
    ''' <summary>
    ''' Nullable, so Nothing means no defensive position is set.
    ''' </summary>
    Property PositionalDefence() As Vector2?
End Interface
End Namespace
