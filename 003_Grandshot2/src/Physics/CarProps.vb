' Holds the parameter set that Car's constructor reads: chassis shape, size, mass and friction, a
' wheel row whose mass, radius and centre offset can vary from first to last wheel, drive
' strengths and extra autowheels. Setting WheelMass, WheelRadius, Center or Softness also sets its
' Last or Line twin, so a uniform car needs only the first value, and a gradient needs the twin
' assigned afterwards. Save writes XML child elements and writes a twin only when it differs. Load
' reads them back until a CarProps end tag and can copy a whole set from a pool by name. The
' shared properties at the end build a new preset on every access.
Imports MathFramework, Grandshot2.Math

Namespace Physics
    Partial Public Class CarProps
        Public Name As String
        Public Shape As CarVertices.CarShape

        ''' <summary>
        ''' Backing field set only through WheelMass, which also resets LastWheelMass.
        ''' </summary>
        Private _WheelMass As Single
        Public LastWheelMass As Single
        Public CarMass As Single
        Public CarSize As Vector2

        Private _WheelRadius As Single
        Public LastWheelRadius As Single
        ''' <summary>
        ''' Stored as Single. Car rounds it with CInt, and Load parses it as an Integer.
        ''' </summary>
        Public WheelCount As Single
        Public WheelSideCount As Integer
        Public WheelSepMul As Single

        Private _Center As Single
        Public LastCenter As Single

        Private _Softness As Single
        Public LineSoftness As Single
        Public Vel As Single
        Public Jump As Single
        Public Fly As Single
        Public MaxVel As Single
        Public CarFriction As Single
        ''' <summary>
        ''' Assigning this overwrites LastWheelMass, so the twin must be assigned after it to make
        ''' the wheels differ.
        ''' </summary>
        Public Property WheelMass() As Single
            Set(ByVal value As Single)
                _WheelMass = value
                LastWheelMass = value
            End Set
            Get
                Return _WheelMass
            End Get
        End Property
        Public Property WheelRadius() As Single
            Set(ByVal value As Single)
                _WheelRadius = value
                LastWheelRadius = value
            End Set
            Get
                Return _WheelRadius
            End Get
        End Property
        Public Property Center() As Single
            Set(ByVal value As Single)
                _Center = value
                LastCenter = value
            End Set
            Get
                Return _Center
            End Get
        End Property
        Public Property Softness() As Single
            Set(ByVal value As Single)
                _Softness = value
                LineSoftness = value
            End Set
            Get
                Return _Softness
            End Get
        End Property
        Public Inverse As Boolean
        ''' <summary>
        ''' Must hold a list before Save is called or Load meets an AutoWheelProps element, because
        ''' both use it directly.
        ''' </summary>
        Public Autowheels As List(Of AutoWheelProps)

        ''' <summary>
        ''' Writes only the child elements. The enclosing element comes from the caller, and Load
        ''' stops at a CarProps end tag.
        ''' </summary>
        Public Sub Save(ByVal Writer As System.Xml.XmlTextWriter)
            With Writer
                .WriteElementString("Name", Name)
                ' Writes the enum member's name, which Load turns back into a value with the
                ' enum's Parse.
                .WriteElementString("Shape", [Enum].GetName(GetType(CarVertices.CarShape), Shape))

                ' Numbers become text in the current culture, and Load's Single.Parse also reads
                ' in the current culture.
                .WriteElementString("WheelMass", WheelMass)
                ' The twin follows its base value on purpose. Load's WheelMass setter resets
                ' LastWheelMass, so a twin read first would be lost.
                If LastWheelMass <> WheelMass Then
                    .WriteElementString("LastWheelMass", LastWheelMass)
                End If

                .WriteElementString("Center", Center)
                If LastCenter <> Center Then
                    .WriteElementString("LastCenter", LastCenter)
                End If

                .WriteElementString("CarMass", CarMass)
                ' Load reads this back with Vector2FromString.
                .WriteElementString("CarSize", CarSize.GetSaveString)

                .WriteElementString("WheelRadius", WheelRadius)
                If LastWheelRadius <> WheelRadius Then
                    .WriteElementString("LastWheelRadius", LastWheelRadius)
                End If

                .WriteElementString("WheelCount", WheelCount)
                .WriteElementString("WheelSideCount", WheelSideCount)
                .WriteElementString("WheelSepMul", WheelSepMul)

                .WriteElementString("Softness", Softness)
                If LineSoftness <> Softness Then
                    .WriteElementString("LineSoftness", LineSoftness)
                End If

                .WriteElementString("CarFriction", CarFriction)
                .WriteElementString("Vel", Vel)
                .WriteElementString("Jump", Jump)
                .WriteElementString("Fly", Fly)
                .WriteElementString("MaxVel", MaxVel)

                ' Written only when true. A missing element leaves the loaded field at whatever it
                ' already held.
                If Inverse Then
                    .WriteElementString("Inverse", Inverse)
                End If

                ' Each autowheel gets its own AutoWheelProps element, and AutoWheelProps.Save
                ' fills in its contents, matching the case in Load.
                For i As Integer = 0 To Autowheels.Count - 1
                    .WriteStartElement("AutoWheelProps")
                    Dim Autowheel As AutoWheelProps = Autowheels(i)
                    Autowheel.Save(Writer)
                    .WriteEndElement()
                Next
            End With
        End Sub

        ''' <summary>
        ''' Walks nodes until a CarProps end tag or the end of input. Each known element runs Read
        ''' to reach its text, takes Value, then runs Read again to step past the text. Unknown
        ''' elements are skipped, and fields with no element keep their current values.
        ''' </summary>
        Public Sub Load(ByVal Reader As System.Xml.XmlReader, ByVal Pool As Dictionary(Of String, CarProps))
            With Reader
                Do While .Read
                    Select Case .NodeType
                        Case Xml.XmlNodeType.Element
                            Select Case .Name
                                ' Copies every field from the pool entry with that name. If Pool
                                ' is Nothing or lacks the name, nothing is copied.
                                Case "Reference"
                                    .Read()
                                    Dim Name As String = .Value
                                    .Read()
                                    If Not IsNothing(Pool) AndAlso Pool.ContainsKey(Name) Then
                                        Dim Car As CarProps = Pool(Name)
                                        Me.Name = Car.Name
                                        Shape = Car.Shape

                                        ' Each base value is copied before its twin, so the
                                        ' setter's reset is overwritten and a gradient survives.
                                        WheelMass = Car.WheelMass
                                        LastWheelMass = Car.LastWheelMass
                                        Center = Car.Center
                                        LastCenter = Car.LastCenter
                                        CarMass = Car.CarMass
                                        CarSize = Car.CarSize
                                        WheelRadius = Car.WheelRadius
                                        LastWheelRadius = Car.LastWheelRadius
                                        WheelCount = Car.WheelCount
                                        WheelSideCount = Car.WheelSideCount
                                        WheelSepMul = Car.WheelSepMul
                                        Softness = Car.Softness
                                        LineSoftness = Car.LineSoftness
                                        CarFriction = Car.CarFriction
                                        Vel = Car.Vel
                                        Jump = Car.Jump
                                        Fly = Car.Fly
                                        MaxVel = Car.MaxVel
                                        Inverse = Car.Inverse
                                        ' Builds a new list, but it holds the same AutoWheelProps
                                        ' objects as the pool entry, so editing one of them
                                        ' affects both.
                                        Autowheels = New List(Of AutoWheelProps)(Car.Autowheels)
                                    End If
                                Case "AutoWheelProps"
                                    Dim AutoWheel As New AutoWheelProps
                                    AutoWheel.Load(Reader)
                                    ' Appends to the list, so autowheels listed after a Reference
                                    ' add to the copied ones.
                                    Autowheels.Add(AutoWheel)
                                Case "Name"
                                    .Read()
                                    Name = .Value
                                    .Read()
                                Case "Shape"
                                    .Read()
                                    ' Enum.Parse is reached through the enum type. An unknown name
                                    ' throws.
                                    Shape = CarVertices.CarShape.Parse(GetType(CarVertices.CarShape), .Value)
                                    .Read()
                                Case "WheelMass"
                                    .Read()
                                    WheelMass = Single.Parse(.Value)
                                    .Read()
                                Case "LastWheelMass"
                                    .Read()
                                    LastWheelMass = Single.Parse(.Value)
                                    .Read()
                                Case "Center"
                                    .Read()
                                    Center = Single.Parse(.Value)
                                    .Read()
                                Case "LastCenter"
                                    .Read()
                                    LastCenter = Single.Parse(.Value)
                                    .Read()
                                Case "CarMass"
                                    .Read()
                                    CarMass = Single.Parse(.Value)
                                    .Read()
                                Case "CarSize"
                                    .Read()
                                    CarSize = .Value.Vector2FromString
                                    .Read()
                                Case "WheelRadius"
                                    .Read()
                                    WheelRadius = Single.Parse(.Value)
                                    .Read()
                                Case "LastWheelRadius"
                                    .Read()
                                    LastWheelRadius = Single.Parse(.Value)
                                    .Read()
                                Case "WheelCount"
                                    .Read()
                                    ' Save writes a whole count as text such as "4", which
                                    ' Integer.Parse accepts. A fractional count would throw.
                                    WheelCount = Integer.Parse(.Value)
                                    .Read()
                                Case "WheelSideCount"
                                    .Read()
                                    WheelSideCount = Integer.Parse(.Value)
                                    .Read()
                                Case "WheelSepMul"
                                    .Read()
                                    WheelSepMul = Single.Parse(.Value)
                                    .Read()
                                Case "Softness"
                                    .Read()
                                    Softness = Single.Parse(.Value)
                                    .Read()
                                Case "LineSoftness"
                                    .Read()
                                    LineSoftness = Single.Parse(.Value)
                                    .Read()
                                Case "CarFriction"
                                    .Read()
                                    CarFriction = Single.Parse(.Value)
                                    .Read()
                                Case "Vel"
                                    .Read()
                                    Vel = Single.Parse(.Value)
                                    .Read()
                                Case "Jump"
                                    .Read()
                                    Jump = Single.Parse(.Value)
                                    .Read()
                                Case "Fly"
                                    .Read()
                                    Fly = Single.Parse(.Value)
                                    .Read()
                                Case "MaxVel"
                                    .Read()
                                    MaxVel = Single.Parse(.Value)
                                    .Read()
                                Case "Inverse"
                                    .Read()
                                    Inverse = Boolean.Parse(.Value)
                                    .Read()
                            End Select
                        Case Xml.XmlNodeType.EndElement
                            ' Other end tags, including those of the child elements, are passed
                            ' over.
                            If .Name = "CarProps" Then
                                Exit Sub
                            End If
                    End Select
                Loop
            End With
        End Sub

        ''' <summary>
        ''' If a car of this name is already in the dictionary, writes only a Reference element,
        ''' which Load resolves against its pool. Otherwise writes the full set. Name must not be
        ''' Nothing, since ContainsKey rejects a null key. The dictionary is only read here, never
        ''' added to.
        ''' </summary>
        Public Sub Save(ByRef CarDictionary As Dictionary(Of String, CarProps), ByVal Writer As System.Xml.XmlTextWriter)
            If CarDictionary.ContainsKey(Name) Then
                With Writer
                    .WriteElementString("Reference", Name)
                End With
            Else
                Save(Writer)
            End If
        End Sub

        ''' <summary>
        ''' Returns a new instance on each access, so callers can change it without affecting
        ''' others.
        ''' </summary>
        Public Shared ReadOnly Property DefaultCar() As CarProps
            Get
                Return New CarProps
            End Get
        End Property

        Public Shared ReadOnly Property TruckWormCompact() As CarProps
            Get
                ' Masses are multiplied by this value. With Scale 100, WhMass and ChMass are 8000
                ' and Mass is 38000.
                Dim Scale As Single = 100
                Dim Name As String = "TruckWormCompact"
                Dim Shape As CarVertices.CarShape = CarVertices.CarShape.Square
                Dim WhMass As Single = 80 * Scale
                Dim ChMass As Single = 80 * Scale
                Dim Mass As Single = 380 * Scale
                Dim size As New Vector2(6.2F, 3)
                ' Car.Inverse is set after construction, so the constructor's own value for it
                ' does not matter.
                Dim Car As New CarProps(Name, Shape, WhMass, ChMass, Mass, size, 0.9, 0.9, 4, 3, 0, 0, 0.7, 0, 0, 1, 1)
                Car.Inverse = True
                Return Car
            End Get
        End Property

        Public Shared ReadOnly Property Blender() As CarProps
            Get
                ' Scale 500 gives WhMass and ChMass 40000 and Mass 190000.
                Dim Scale As Single = 500
                Dim Name As String = "Blender"
                Dim Shape As CarVertices.CarShape = CarVertices.CarShape.Shield
                Dim WhMass As Single = 80 * Scale
                Dim ChMass As Single = 80 * Scale
                Dim Mass As Single = 380 * Scale
                Dim size As New Vector2(13.8, 4)
                Dim Car As New CarProps(Name, Shape, WhMass, ChMass, Mass, size, 1.6, 1.6, 5, 3, 1.3, 1.3, 0.6, 0, 30, 0.05, 1)
                Car.Inverse = True
                Car.CarFriction = 1
                ' These override the constructor's values. In Car, a MaxVel of 0.2 starts damping
                ' the wheels once their spin passes 0.16.
                Car.MaxVel = 0.2
                Return Car
            End Get
        End Property

        Public Shared ReadOnly Property Worm() As CarProps
            Get
                Dim Name As String = "Worm"
                Dim Shape As CarVertices.CarShape = CarVertices.CarShape.Square
                Dim WhMass As Single = 40
                Dim ChMass As Single = 40
                Dim Mass As Single = 0.02
                Dim size As New Vector2(4, 0.1)
                Dim Car As New CarProps(Name, Shape, WhMass, ChMass, Mass, size, 0.75, 0.75, 6, 15, 1, 1, 0.8, 10, 5, 1, 1)
                ' Set after construction, so these replace the constructor's Jump and Fly values.
                Car.Jump = 210
                Car.Fly = 120
                Return Car
            End Get
        End Property

        Public Shared ReadOnly Property Ball() As CarProps
            Get
                Dim Name As String = "Ball"
                Dim Shape As CarVertices.CarShape = CarVertices.CarShape.Square
                Dim WhMass As Single = 60
                Dim ChMass As Single = 60
                Dim Mass As Single = 64
                Dim size As New Vector2(1, 1)
                ' Used exactly as the constructor builds it, with no overrides.
                Dim Car As New CarProps(Name, Shape, WhMass, ChMass, Mass, size, 2, 2, 1, 32, 1, 1, 0, 0, 0, 1, 1)
                Return Car
            End Get
        End Property
    End Class
End Namespace
