' Circle with center Position and size Radius, plus overlap, containment and merge helpers. Union
' builds its result through GetCircle, and GetAABB hands a Box to box-based code.
Imports MathFramework

Namespace Math
Public Structure Circle
    Public Position As Vector2
    Public Radius As Single 'Radio

    Public Sub New(ByVal Position As Vector2, ByVal Radius As Single)
        Me.Position = Position
        Me.Radius = Radius
    End Sub
    Public Function IntersectsWidth(ByVal Circle As Circle) As Boolean 'Circle-Circle test
        Dim dpos As Vector2 = Circle.Position - Position
        Dim r As Single = Radius + Circle.Radius
        r *= r
        ' Squared lengths avoid a square root. The test is strict, so tangent circles do not
        ' intersect: radii 1 and 2 with centers 3 apart give 9 < 9.
        Return (dpos.LengthSquared < r)
    End Function
    Public Function IntersectsWidth(ByVal Pos As Vector2) As Boolean
        Return (Pos - Position).LengthSquared < Radius * Radius
    End Function

    Public Shared Function GetCircle(ByVal P1 As Vector2, ByVal P2 As Vector2) As Circle 'Create a circle from 2 points
        ' The two points become the ends of a diameter: (0,0) and (4,0) give center (2,0) and
        ' radius 2.
        Dim VOrig As Vector2 = (P2 - P1) * 0.5F
        Dim Origin As Vector2 = P1 + VOrig
        Dim Radius As Single = VOrig.Length()
        Return New Circle(Origin, Radius)
    End Function
    Public Shared Function Union(ByVal C1 As Circle, ByVal C2 As Circle) As Circle
        ' Equal centers would make L zero and the division below undefined, so this case is
        ' handled first.
        If C1.Position = C2.Position Then
            Return New Circle(C1.Position, Geo.Max(C1.Radius, C2.Radius))
        End If
        Dim VDist As Vector2 = C2.Position - C1.Position
        Dim L As Single = VDist.Length
        Dim VDistN As Vector2 = VDist / L
        Dim BigCircle, SmallCircle As Circle
        If C1.Radius > C2.Radius Then
            BigCircle = C1
            SmallCircle = C2
        Else
            BigCircle = C2
            SmallCircle = C1
        End If

        If L + SmallCircle.Radius < BigCircle.Radius Then
            Return BigCircle
        End If

        ' Takes the far side of each circle along the center line as the ends of a diameter. For
        ' example, unit circles at (0,0) and (4,0) give ends (-1,0) and (5,0), so the result has
        ' center (2,0) and radius 3.
        Return GetCircle(C1.Position - VDistN * C1.Radius, C2.Position + VDistN * C2.Radius)
    End Function
    Public Function Contains(ByVal Other As Circle) As Boolean 'Is Contained inside
        Dim Av As Single = Radius - Other.Radius
        ' Needs a strictly larger radius; with radii 5 and 2, the centers must be closer than 3.
        If Av > 0.0F Then Return (Position - Other.Position).LengthSquared < Av * Av
        Return False
    End Function
    Public Function RadiusToContain(ByVal C As Circle) As Single 'Get Radius Necesary to contain C
        Return (Position - C.Position).Length() + C.Radius
    End Function

    Public Function GetAABB(ByVal RadiusBias As Single) As Box 'Get the AABB of the Circle
        Dim R As Single = Radius + RadiusBias
        Return New Box(Position.X - R, Position.Y - R, R * 2, R * 2)
    End Function
End Structure
End Namespace
