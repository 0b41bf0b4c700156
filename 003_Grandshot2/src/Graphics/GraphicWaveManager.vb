' Each wave eases Value from 0 toward 1 and exposes a fading Alpha of 1 − Value. The manager
' advances every wave by Speed·dt and drops those that pass 0.97.
Namespace Graphics
    Public Class GraphicWaveManager
        Public Waves As New List(Of GraphicWave)
        Public Speed As Single = 0.1
        Public Sub New(Speed As Single)

            Me.Speed = Speed

        End Sub

        Public Sub Update(dt As Single)
            Dim Remover As New List(Of Integer)
            For i = 0 To Waves.Count - 1
                ' A wave found dead is still updated on this pass. Indices are collected in
                ' ascending order and removed in reverse, so earlier removals don't shift later
                ' ones.
                If Not Waves(i).IsLive Then Remover.Add(i)

                Waves(i).Update(Speed * dt)

            Next

            For i = Remover.Count - 1 To 0 Step -1
                Waves.RemoveAt(Remover(i))
            Next
        End Sub

        Public Sub AddWave()
            Waves.Add(New GraphicWave)
        End Sub

    End Class

    Public Class GraphicWave
        Public Value As Single
        Public Sub Update(dtSpeed As Single)
            ' Exponential approach with the factor capped at 1: with dtSpeed 0.1, Value goes 0,
            ' 0.1, 0.19, so Alpha loses a tenth each step.
            Value = Math.Geo.Lerp(Value, 1, Math.Geo.Min(dtSpeed, 1))
        End Sub

        Public ReadOnly Property IsLive As Boolean
            Get
                Return Value < 0.97
            End Get
        End Property
        Public ReadOnly Property Alpha As Single
            Get
                Return 1 - Value
            End Get
        End Property
    End Class
End Namespace
