' Builds a noisy, roughly circular blood outline clipped to a physics geometry. CalcPoly walks
' points around Area, displaces them with two PerlinNoise fields, and keeps only the points inside
' Geom. Where the outline crosses the Geom boundary, it inserts the point from
' GunManager.GetIntersections. The result goes to Poly and, as an array, to ArrayPoly.
Namespace Gaming.Effects
Public Class StaticBlood
    Public Area As Grandshot2.Math.Circle
    Public BloodCount As Integer
    Public Poly As New List(Of MathFramework.Vector2)
    Public ArrayPoly() As MathFramework.Vector2
    Public Sub New(ByVal Area As Math.Circle)
        Me.Area = Area
        BloodCount = 0
    End Sub


    Public Sub CalcPoly(ByVal Geom As FarseerGames.FarseerPhysics.Collisions.Geom, ByVal NoiseX As PerlinNoise, ByVal NoiseY As PerlinNoise)
        Poly.Clear()

        ' One vertex per five radius units plus three: Radius 50 gives 13 vertices, about 0.483
        ' radians apart. The loop runs to VCount inclusive, so the last point repeats angle 0 and
        ' closes the ring.
        Dim VCount As Integer = CInt(3 + Area.Radius * 0.2)

        ' шаг угла
        Dim [Step] As Single = CSng(2 * System.Math.PI) / VCount

        ' вершинка полигона
        Dim V As MathFramework.Vector2

        ' предыдущая вершинка
        Dim HasV As Boolean, oldV As MathFramework.Vector2

        ' цикл генерации контурных вершин
        For xVit As Integer = 0 To VCount
            ' опорная вершинка
            V = New MathFramework.Vector2(Math.Geo.Cos(xVit * [Step]), Math.Geo.Sin(xVit * [Step]))
            V *= Area.Radius
            V += Area.Position

            ' Добавляем шум
            Const NOISE_SCALE As Single = 0.01F
            ' Шумок
            Dim Noise As New MathFramework.Vector2(NoiseX.GetNoise(V * NOISE_SCALE) * 2 - 1, NoiseY.GetNoise(V * NOISE_SCALE) * 2 - 1)
            ' After *2-1, Y is doubled, so vertical displacement spans twice the horizontal range
            ' before the scale by 20.
            Noise.Y *= 2
            V += Noise * 20

            Dim Inside As Boolean = Geom.Collide(V)

            If Inside Then
                ' The outline re-enters Geom, so the crossing from the previous outside point goes
                ' in before V. This is skipped at xVit 0, where HasV is still False.
                If Not HasV AndAlso xVit <> 0 Then
                    Dim Cash As New List(Of Grandshot2.Gaming.Weapons.Intersection)
                    Grandshot2.Gaming.Weapons.GunManager.GetIntersections(V, oldV, Geom, Cash)

                    If Cash.Count > 0 Then
                        Poly.Add(Cash.Item(0).Pos)
                    End If

                End If
                Poly.Add(V)
            Else
                ' The outline leaves Geom: the crossing towards the last kept point ends that
                ' inside run, and the outside point itself is dropped.
                If HasV AndAlso xVit <> 0 Then
                    Dim Cash As New List(Of Grandshot2.Gaming.Weapons.Intersection)
                    Grandshot2.Gaming.Weapons.GunManager.GetIntersections(V, Poly.Item(Poly.Count - 1), Geom, Cash)

                    If Cash.Count > 0 Then
                        Poly.Add(Cash.Item(0).Pos)
                    End If
                End If
            End If
            ' пометка, что вершинка внутри
            HasV = Inside
            ' запоминаем
            oldV = V
        Next

        ArrayPoly = Poly.ToArray()
    End Sub

End Class
End Namespace
