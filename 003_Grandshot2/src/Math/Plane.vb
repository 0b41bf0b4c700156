Imports MathFramework

Namespace Math
Public Structure Plane
    Public D As Single 'Distancia plano origen
    Public P As Vector2 'Punto
    Public N As Vector2 'Normal

    Public Sub FromLine(ByVal P1 As Vector2, ByVal P2 As Vector2) 'Calcula plano desde recta
        P = P1
        N = P2 - P1
        ' N comes from the line direction and is normalized, so Relation gives a signed distance.
        N = Geo.Normal(N)
        N.Normalize()
        D = Vector2.Dot(P, N)
    End Sub
    ''' <summary>
    ''' N is stored as given. Relation is a true distance only when N has length 1.
    ''' </summary>
    Public Sub New(ByVal P As Vector2, ByVal N As Vector2)
        Me.P = P
        Me.N = N
        ' For P (0,5) and N (0,1), D is 5.
        D = Vector2.Dot(P, N)
    End Sub

    Public Function Relation(ByVal R As Vector2) As Single 'Relacion punto-plano (Si es >=0 esta dentro del plano) (Si Plane es normalizado, esto es la distancia al plano desde R siguiendo normal
        Return Vector2.Dot(N, R - P)
    End Function
    Public Function Distance(ByVal R As Vector2) As Single 'Distancia de R al plano
        Return System.Math.Abs(Relation(R))
    End Function
    Public Function ClosestPoint(ByVal R As Vector2) As Vector2 'Punto mas cercano a R en el plano
        ' Subtracts the signed offset along N. The projection is exact only for a unit N.
        Return R - Relation(R) * N
    End Function
End Structure
End Namespace
