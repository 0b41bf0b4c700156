' Maintains a moving average over a ring buffer of the last Samples values: a running mean until
' the buffer fills, then each new value swaps out the oldest. Once more than 200 updates are
' counted, the average is rebuilt from the buffer so rounding does not pile up. While disabled,
' Average mirrors the latest value.
Namespace Math
Public Class Averager
    Private Const UpdatesToCompleteCalc As Byte = 200
    Public Enabled As Boolean
    Private SamplesCount As Integer
    Private _Average As Single
    Private Values As Single()
    Private Index As Integer
    Private UpdateCount As Byte
    Public Sub New(ByVal Samples As Integer)
        Values = New Single(Samples - 1) {}
        Me.SamplesCount = 0
        Enabled = True
    End Sub
    Public Sub Update(ByVal ActualValue As Single)
        If Enabled Then
            If UpdateCount > UpdatesToCompleteCalc Then
                UpdateCount = 0
                _Average = 0
                For I As Integer = 0 To SamplesCount - 1
                    _Average += Values(I)
                Next
                _Average /= SamplesCount
            Else
                If SamplesCount = Values.Length Then
                    ' Values(Index) still holds the oldest sample, as the new one is stored below:
                    ' length 4, average 10, 8 swapped for 12 gives 11.
                    _Average += (ActualValue - Values(Index)) / Values.Length
                Else
                    _Average = (_Average * SamplesCount + ActualValue) / (SamplesCount + 1)
                    SamplesCount += 1
                End If
            End If
            UpdateCount += 1
        Else
            _Average = ActualValue
        End If

        Values(Index) = ActualValue
        Index += 1
        If Index >= Values.Length Then
            Index = 0
        End If
    End Sub
    Public ReadOnly Property Average() As Single
        Get
            Return _Average
        End Get
    End Property
End Class
End Namespace
