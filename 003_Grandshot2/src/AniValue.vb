''' <summary>
''' Eases Value toward ToValue by blending: each Update moves it the fraction Speed*Dt of the
''' remaining gap, so Speed 5, Dt 0.1, Value 0 and target 10 give 5. Passing a target to Update also
''' stores it as ToValue. The one-argument constructor leaves both values at zero.
''' </summary>
Public Structure AniValue
    Public Value As Single
    Public ToValue As Single
    Public Speed As Single
    Public Sub New(ByVal Speed As Single, ByVal DefaultValue As Single)
        Me.Speed = Speed
        Me.Value = DefaultValue
        Me.ToValue = DefaultValue
    End Sub

    Public Sub New(ByVal Speed As Single)
        Me.Speed = Speed
    End Sub

    Public Sub Update(ByVal Dt As Single)
        Update(Dt, ToValue)
    End Sub
    Public Sub Update(ByVal Dt As Single, ByVal ToValue As Single)
        Me.ToValue = ToValue

        Dim V1 As Single = (Speed * Dt)
        Me.Value = Value * (1 - V1) + ToValue * V1
    End Sub
End Structure
