' Plain data for one smoke particle: position, velocity and a life value.
Imports MathFramework
Namespace Gaming.Effects
Public Structure BulletSmokePart
    Public Pos As Vector2
    Public Vel As Vector2
    Public Life As Single
End Structure
End Namespace
