Imports MathFramework
Imports FarseerGames.FarseerPhysics.Collisions

Namespace Gaming.Weapons
Public Structure Intersection
    ''' <summary>The Intersection point's position</summary>
    Public Pos As Vector2
    ''' <summary>The distance of the Intersection point from the ray's origin</summary>
    Public Distance As Single
    ''' <summary>The geometry of the body with which the collision happened, if it happened with any geometries.</summary>
    Public Geom As Geom
    ''' <summary>The tag of the body with which the collision happened</summary>
    Public Tag As Integer
    Public Normal As Vector2
    Public ResultVel As Vector2
    Public BulletCol As Boolean

    ''' <summary>
    ''' BulletCol is not set here and stays False. As a structure, each assignment copies every
    ''' field, though Geom still refers to the same object.
    ''' </summary>
    Public Sub New(ByVal Pos As Vector2, ByVal Distance As Single, ByVal Geom As Geom, ByVal Tag As Integer, ByVal Normal As Vector2, ByVal ResultVel As Vector2)
        Me.Pos = Pos : Me.Distance = Distance : Me.Geom = Geom : Me.Tag = Tag : Me.Normal = Normal : Me.ResultVel = ResultVel
    End Sub
End Structure
End Namespace
