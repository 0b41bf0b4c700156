' Holds the layered colour bands that a weapon's shot is drawn with, where each band pairs a
' colour with a width, plus their average colour and a shared width multiplier. The shared
' properties build one preset band set per weapon. Draw strokes the segment once per band, and
' DrawCircle fills concentric circles from the same bands, scaled to a radius and faded by an
' alpha.
Imports MathFramework
Imports Grandshot2.Math

Namespace Gaming.Weapons
Public Structure GunColors
    Public Colors As List(Of Pair(Of Vector4, Single))
    Public WidthMultiplier As Single
    Public AverageColor As Vector4

    ''' <summary>
    ''' Widths are paired with colours by position, so Ws needs at least as many entries as Color or
    ''' Widths(I) throws; any extra widths are ignored.
    ''' </summary>
    Public Sub New(ByVal Color As IEnumerable(Of Vector4), ByVal Ws As IEnumerable(Of Single), ByVal WidthMul As Single)
        Colors = New List(Of Pair(Of Vector4, Single))
        Dim Widths As New List(Of Single)(Ws)
        Dim I As Integer = 0
        AverageColor = Vector4.Zero
        For Each C As Vector4 In Color
            Colors.Add(New Pair(Of Vector4, Single)(C, Widths(I)))
            AverageColor += C
            I += 1
        Next
        ' The average is a plain per-component mean: (1,1,1,1) and (0,0,0,1) give (0.5,0.5,0.5,1).
        AverageColor /= Colors.Count
        WidthMultiplier = WidthMul
    End Sub

    Shared ReadOnly Property Pistol() As GunColors
        Get
            Return New GunColors(New Vector4() {Drawer.White, Drawer.Red, Drawer.DarkRed, Drawer.Black, Drawer.White}, New Single() {2.0F, 3.0F, 6.0F, 8.0F, 8.5F}, 1.6F)
        End Get
    End Property

    Shared ReadOnly Property MachineGun() As GunColors
        Get
            Return New GunColors(New Vector4() {Drawer.White, Drawer.Gold, Drawer.GoldenRod, Drawer.Black, Drawer.White}, New Single() {2.0F, 3.0F, 6.0F, 8.0F, 8.5F}, 1.6F)
        End Get
    End Property

    Shared ReadOnly Property ShotGun() As GunColors
        Get
            Return New GunColors(New Vector4() {Drawer.White, Drawer.Gray, Drawer.Black, Drawer.Gray}, New Single() {2.0F, 3.0F, 6.0F, 8.0F}, 1.6F)
        End Get
    End Property

    Shared ReadOnly Property RocketLauncher() As GunColors
        Get
            Return New GunColors(New Vector4() {Drawer.Yellow, Drawer.Gold, Drawer.Orange, Drawer.DarkRed, Drawer.White}, New Single() {3.0F, 5.0F, 7.0F, 9.0F, 10.0F}, 1.6F)
        End Get
    End Property

    Shared ReadOnly Property FlameThrower() As GunColors
        Get
            Return New GunColors(New Vector4() {Drawer.White, Drawer.Yellow, Drawer.Red, Drawer.Black, Drawer.White}, New Single() {3.0F, 5.0F, 7.0F, 9.0F, 10.0F}, 1.6F)
        End Get
    End Property

    Shared ReadOnly Property FreezerColors() As GunColors
        Get
            Return New GunColors(New Vector4() {Drawer.White, Drawer.Cyan, Drawer.SteelBlue, Drawer.Black}, New Single() {1.0F, 5.0F, 7.0F, 9.0F}, 1.6F)
        End Get
    End Property

    Shared ReadOnly Property RifleColors() As GunColors
        Get
            Return New GunColors(New Vector4() {Drawer.DarkRed, Drawer.Red, Drawer.Black, Drawer.Red, Drawer.White}, New Single() {3.0F, 5.0F, 7.0F, 8.0F, 9.0F}, 1.6F)
        End Get
    End Property

    Public Sub Draw(ByVal Drawer As Drawer, ByVal P1 As Vector2, ByVal P2 As Vector2)
        If IsNothing(Colors) OrElse Colors.Count = 0 Then Exit Sub
        ' Bands are drawn from last to first, and the presets list widths in rising order, so the
        ' widest stroke goes down first and each narrower one lands on top of it.
        For I As Integer = Colors.Count - 1 To 0 Step -1
            Dim Color As Vector4 = Colors(I).A
            Dim Width As Single = Colors(I).B
            Drawer.DrawLine(P1, P2, Color, Width * WidthMultiplier)
        Next
    End Sub

    Public Sub DrawCircle(ByVal Drawer As Drawer, ByVal Pos As Vector2, ByVal Radius As Single, ByVal Alpha As Single)
        If Not IsNothing(Colors) AndAlso Colors.Count > 0 Then
            Dim L As Single = Colors(Colors.Count - 1).B
            ' The last band's width maps to Radius. For RocketLauncher, L is 10, so a radius of 20
            ' gives Rad 2 and band radii from 6 up to 20.
            Dim Rad As Single = Radius / L
            For I As Integer = Colors.Count - 1 To 0 Step -1
                Dim Color As Vector4 = Colors(I).A
                Dim Width As Single = Colors(I).B
                ' Blends, by Alpha, between an evenly spaced width of (I+1)/Count*L and the band's
                ' own width. For ShotGun band 0, the even width is 1/4*8 = 2.
                Width = Geo.Lerp((I + 1) / Colors.Count * L, Width, Alpha)
                ' The square root moves colours away from the average faster than Alpha rises, so
                ' an Alpha of 0.25 gives a weight of 0.5.
                Color = Vector4.Lerp(AverageColor, Color, Alpha ^ 0.5)
                Drawer.FillCircle(Pos, Width * Rad, New Vector4(Color.X, Color.Y, Color.Z, Alpha), 24)
            Next
        End If
    End Sub
End Structure
End Namespace
