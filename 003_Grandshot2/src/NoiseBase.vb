''' <summary>
''' A square grid of random values in 0..1 that repeats in both directions. GetBicubic reads it
''' between the grid points with a Catmull-Rom curve, kept in 0..1.
''' </summary>
Public Class NoiseBase
    Public Items As Single(,)

    Public Sub New(ByVal KernelSize As Integer)
        ReDim Items(KernelSize - 1, KernelSize - 1)
        For X As Integer = 0 To KernelSize - 1
            For Y As Integer = 0 To KernelSize - 1
                Items(X, Y) = Rnd()
            Next
        Next
    End Sub

    ''' <summary>
    ''' Pos is in grid cells; (1.5, 0) lies halfway between Items(1, 0) and Items(2, 0).
    ''' </summary>
    Public Function GetBicubic(ByVal Pos As MathFramework.Vector2) As Single
        Dim X0 As Integer = CInt(System.Math.Floor(Pos.X)), Y0 As Integer = CInt(System.Math.Floor(Pos.Y))
        Dim FX As Single = Pos.X - X0, FY As Single = Pos.Y - Y0
        Dim Rows(3) As Single
        For J As Integer = 0 To 3
            Rows(J) = Cubic(Item(X0 - 1, Y0 + J - 1), Item(X0, Y0 + J - 1), Item(X0 + 1, Y0 + J - 1), Item(X0 + 2, Y0 + J - 1), FX)
        Next
        Return Math.Geo.Max(Math.Geo.Min(Cubic(Rows(0), Rows(1), Rows(2), Rows(3), FY), 1), 0)
    End Function

    Private Function Item(ByVal X As Integer, ByVal Y As Integer) As Single
        Dim Size As Integer = Items.GetLength(0)
        Return Items(((X Mod Size) + Size) Mod Size, ((Y Mod Size) + Size) Mod Size)
    End Function

    Private Shared Function Cubic(ByVal P0 As Single, ByVal P1 As Single, ByVal P2 As Single, ByVal P3 As Single, ByVal T As Single) As Single
        Return P1 + 0.5F * T * (P2 - P0 + T * (2 * P0 - 5 * P1 + 4 * P2 - P3 + T * (3 * (P1 - P2) + P3 - P0)))
    End Function
End Class

''' <summary>
''' One layer of PerlinNoise: the noise read at Freq times the position, weighted by Amplitude.
''' </summary>
Public Class Harmonic
    Public Freq As Single
    Public Amplitude As Single

    Public Sub New(ByVal Freq As Single, ByVal Amplitude As Single)
        Me.Freq = Freq
        Me.Amplitude = Amplitude
    End Sub
End Class
