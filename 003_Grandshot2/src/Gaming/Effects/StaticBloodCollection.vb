Imports MathFramework
Imports FarseerGames.FarseerPhysics.Collisions

Namespace Gaming.Effects
    ''' <summary>
    ''' The blood splats on the static world. A drop that lands within a splat of the same geom
    ''' makes it grow; elsewhere it starts a new one. Each splat's outline is the noisy circle of
    ''' StaticBlood.CalcPoly, cut to the geom it lies on.
    ''' </summary>
    Public Class StaticBloodCollection
        Public Splats As New List(Of StaticBlood)
        Private SplatGeoms As New List(Of Geom)
        Private NoiseX As New PerlinNoise(16), NoiseY As New PerlinNoise(16)
        Private Shared BloodColor As New Vector4(0.5, 0.02, 0.03, 0.8)

        Public Sub AddDrop(ByVal Pos As Vector2, ByVal Geom As Geom)
            For I As Integer = 0 To Splats.Count - 1
                Dim S As StaticBlood = Splats(I)
                If SplatGeoms(I) Is Geom AndAlso S.Area.IntersectsWidth(Pos) Then
                    ' The radius grows with the square root of the drops, from 5 up to 60.
                    S.BloodCount += 1
                    S.Area.Radius = Math.Geo.Min(5 + 3 * CSng(System.Math.Sqrt(S.BloodCount)), 60)
                    S.CalcPoly(Geom, NoiseX, NoiseY)
                    Exit Sub
                End If
            Next
            Dim N As New StaticBlood(New Math.Circle(Pos, 8))
            N.BloodCount = 1
            N.CalcPoly(Geom, NoiseX, NoiseY)
            Splats.Add(N)
            SplatGeoms.Add(Geom)
        End Sub

        Public Sub DrawPolygons(ByVal Drawer As Drawer, ByVal View As Math.Box)
            For Each S In Splats
                Dim R As Single = S.Area.Radius + 40
                If S.ArrayPoly.Length >= 3 AndAlso View.IntersectsWith(New Math.Box(S.Area.Position.X - R, S.Area.Position.Y - R, R * 2, R * 2)) Then
                    Drawer.FillPolygon(S.ArrayPoly, BloodColor)
                End If
            Next
        End Sub
    End Class
End Namespace
