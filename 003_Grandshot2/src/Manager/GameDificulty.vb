' Value type that bundles four tuning numbers with a display name, plus shared presets that each
' build a fresh value.
Imports Grandshot2.Gaming
Namespace Manager
    Public Structure GameDificulty
        Public DifMul As Single
        Public AISpeed As Single
        Public Name As String
        Public AdrenalineMulti As Single

        Public Sub New(DifMul As Single, AISpeed As Single, Name As String, AdrenalineMulti As Single)
            Me.DifMul = DifMul
            Me.AISpeed = AISpeed
            Me.Name = Name
            Me.AdrenalineMulti = AdrenalineMulti
        End Sub
        ''' <summary>
        ''' From Easy to Imposible, DifMul and AISpeed rise at every step, while AdrenalineMulti
        ''' never falls and stays at 1 from Expert on.
        ''' </summary>
        Public Shared ReadOnly Property Easy() As GameDificulty
            Get
                Return New GameDificulty(0.1, 0.02, "Easy", 0.3)
            End Get
        End Property
        Public Shared ReadOnly Property Normal() As GameDificulty
            Get
                Return New GameDificulty(0.2, 0.03, "Normal", 0.5)
            End Get
        End Property
        Public Shared ReadOnly Property Hard() As GameDificulty
            Get
                Return New GameDificulty(0.3, 0.2, "Hard", 0.7)
            End Get
        End Property
        Public Shared ReadOnly Property Expert() As GameDificulty
            Get
                Return New GameDificulty(0.5, 0.25, "Expert", 1)
            End Get
        End Property
        Public Shared ReadOnly Property Suicide() As GameDificulty
            Get
                Return New GameDificulty(0.7, 0.5, "Suicide", 1)
            End Get
        End Property

        Public Shared ReadOnly Property Imposible As GameDificulty
            Get
                ' This preset's display name is Hell, not the property name.
                Return New GameDificulty(1, 1, "Hell", 1)
            End Get
        End Property

    End Structure
End Namespace
