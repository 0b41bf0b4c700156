''' <summary>
''' Produces smooth noise by averaging bicubic samples of a NoiseBase kernel at several frequencies,
''' each weighted by its amplitude in Harmonics.
''' </summary>
Public Class PerlinNoise
    Dim Noise As NoiseBase
    Public Property Harmonics As New List(Of Harmonic)
    Public ReadOnly Property KernelSize As Integer
        Get
            KernelSize = Noise.Items.GetLength(0)
        End Get
    End Property
    Public Sub New(ByVal KernelSize As Integer)
        Noise = New NoiseBase(KernelSize)

        Harmonics.Clear()
        Harmonics.Add(New Harmonic(1, 1))
        Harmonics.Add(New Harmonic(2, 1 / 2))
        Harmonics.Add(New Harmonic(4, 1 / 4))
        Harmonics.Add(New Harmonic(8, 49 / 400))
        Harmonics.Add(New Harmonic(16, 0.064))
        Harmonics.Add(New Harmonic(100, 0.1))

    End Sub


    Public Function GetNoise(ByVal Pos As MathFramework.Vector2) As Single
        ' A KernelSize of 64 gives Scale 0.125, so the frequency-1 harmonic samples Pos*0.125.
        Dim Scale As Single = 8 / KernelSize

        Dim Result As Single
        Dim Devider As Single

        Dim Harmonics As New List(Of Harmonic)
        ' Гармоники
        Harmonics.Add(New Harmonic(1, 1))
        Harmonics.Add(New Harmonic(2, 1 / 2))
        Harmonics.Add(New Harmonic(4, 1 / 4))

        Harmonics.Add(New Harmonic(8, 49 / 400))
        Harmonics.Add(New Harmonic(16, 0.064))
        Harmonics.Add(New Harmonic(100, 0.1))


        For Each Harm In Me.Harmonics
            Result += Noise.GetBicubic(Pos * Harm.Freq * Scale) * Harm.Amplitude
            Devider += Harm.Amplitude
        Next

        ' Dividing by the summed amplitudes (2.0365 for the default list) makes the result a
        ' weighted average; an empty Harmonics list leaves Devider at 0 and yields NaN.
        Result /= Devider

        Return Result

    End Function

End Class
