Imports MathFramework

Namespace Physics
    Partial Public Class CarProps
        Public Sub New()
            Autowheels = New List(Of AutoWheelProps)
        End Sub
        ''' <summary>
        ''' Sets the fields from Name to Jump in the order they are declared; Fly, MaxVel and
        ''' CarFriction are left for the caller. Sizes are in car units (15 per unit at scale 1).
        ''' </summary>
        Public Sub New(ByVal Name As String, ByVal Shape As CarVertices.CarShape, ByVal WheelMass As Single, ByVal LastWheelMass As Single, ByVal CarMass As Single, ByVal CarSize As Vector2,
                       ByVal WheelRadius As Single, ByVal LastWheelRadius As Single, ByVal WheelCount As Single, ByVal WheelSideCount As Integer, ByVal WheelSepMul As Single,
                       ByVal Center As Single, ByVal LastCenter As Single, ByVal Softness As Single, ByVal LineSoftness As Single, ByVal Vel As Single, ByVal Jump As Single)
            Me.New()
            Me.Name = Name
            Me.Shape = Shape
            Me.WheelMass = WheelMass
            Me.LastWheelMass = LastWheelMass
            Me.CarMass = CarMass
            Me.CarSize = CarSize
            Me.WheelRadius = WheelRadius
            Me.LastWheelRadius = LastWheelRadius
            Me.WheelCount = WheelCount
            Me.WheelSideCount = WheelSideCount
            Me.WheelSepMul = WheelSepMul
            Me.Center = Center
            Me.LastCenter = LastCenter
            Me.Softness = Softness
            Me.LineSoftness = LineSoftness
            Me.Vel = Vel
            Me.Jump = Jump
        End Sub

        ''' <summary>
        ''' A light two-wheeled box, the car of the level modes.
        ''' </summary>
        Public Shared ReadOnly Property MopCar() As CarProps
            Get
                Dim Car As New CarProps("MopCar", CarVertices.CarShape.Square, 20, 20, 60, New Vector2(5, 1.5F), 1, 1, 2, 16, 1, 0.3F, 0.3F, 0, 0, 1, 1)
                Car.MaxVel = 1.2F
                Car.CarFriction = 0.5F
                Return Car
            End Get
        End Property
    End Class
End Namespace
