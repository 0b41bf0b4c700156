' Drives a physics wheel. Wheel holds a Farseer Geom and its PinJoint and turns throttle input
' into torque and impulses. It tracks ground contact through a collision handler that sets
' OnFloor, which Jump clears. AutoWheelProps carries a wheel's settings and writes or reads them
' as XML elements.
Imports MathFramework
Imports FarseerGames.FarseerPhysics.Dynamics.Joints
Imports FarseerGames.FarseerPhysics.Collisions
Imports Grandshot2.Math

Namespace Physics
Public Class Wheel
    Public Radius As Single 'Radio
    Public WheelGeom As Geom 'Rueda
    Public Trans As PinJoint 'Joint de traslacion
    Public OnFloor As Boolean 'Verdadero cuando detecta suelo
    Public AcelMulti As Single = 1.0F 'Multiplicador de aceleracin
    Public MaxVel As Single = 1.2F 'velocidad maxima
    '---------------------------------------------------------------------------------------------------------------------------------------
    Public Sub New(ByVal Wheel As Geom, ByVal Trans As PinJoint, ByVal R As Single, ByVal Acel As Single) 'Constructor
        Me.WheelGeom = Wheel
        Me.Trans = Trans
        Radius = R
        AcelMulti = Acel
        ' Assigning the handler replaces any handler already set on the Geom.
        Wheel.OnCollision = AddressOf OnCollide 'CheckWheelCollision
    End Sub
    Public Sub Aceletate(ByVal V As Single, ByVal Fly As Single) 'Acelera si V>0 Y frena si V<0
        ' Torque scales with the body's inertia, so V and AcelMulti set the angular acceleration;
        ' e.g. V 1, inertia 2 and AcelMulti 1 give torque 6. Torque is applied only while spin in
        ' that direction is under MaxVel, but the sideways impulse V * Fly is applied regardless.
        Dim Acel As Single = V * WheelGeom.Body.MomentOfInertia * 3.0F * AcelMulti
        If Acel > 0.0F AndAlso WheelGeom.Body.AngularVelocity < MaxVel Then WheelGeom.Body.ApplyTorque(Acel)
        If Acel < 0.0F AndAlso WheelGeom.Body.AngularVelocity > -MaxVel Then WheelGeom.Body.ApplyTorque(Acel)
        WheelGeom.Body.ApplyImpulse(New Vector2(1.0F, 0.0F) * V * Fly)
    End Sub
    Public Sub Jump(ByVal JumpForce As Single, ByVal FlyForce As Single) 'Da un impulso para saltar o volar
        ' Multiplying by mass makes the velocity change equal to JumpForce along -Y, whatever the
        ' wheel weighs.
        WheelGeom.Body.ApplyImpulse(New Vector2(0.0F, -1.0F) * JumpForce * WheelGeom.Body.Mass)
        OnFloor = False
    End Sub
    Public Sub [Break]() 'No hay calado
        WheelGeom.Body.AngularVelocity = 0.0F
    End Sub
    Public ReadOnly Property AABB() As Box 'Bounding Box
        Get
            Return New Box(WheelGeom.Position.X - Radius, WheelGeom.Position.Y - Radius, Radius * 2.0F, Radius * 2.0F)
        End Get
    End Property
    ''' <summary>
    ''' Any contact sets OnFloor, whatever the other Geom is; returning True lets the collision
    ''' proceed.
    ''' </summary>
    Private Function OnCollide(ByVal Geom1 As Geom, ByVal Geom2 As Geom, ByVal Contacts As ContactList) As Boolean 'Colision con el suelo
        OnFloor = True
        Return True
    End Function
End Class

Public Structure AutoWheelProps
    Public Vel As Single
    Public Pos As Vector2
    Public Size As Single
    Public SideCount As Integer
    Public Mass As Single
    Public Sub New(ByVal Vel As Single, ByVal Pos As Vector2, ByVal Size As Single, ByVal SideCount As Integer, ByVal Mass As Single)
        Me.Vel = Vel
        Me.Pos = Pos
        Me.Size = Size
        Me.SideCount = SideCount
        Me.Mass = Mass
    End Sub
    ''' <summary>
    ''' Values are written as element text in this order; Load matches them by name, so order does
    ''' not matter there.
    ''' </summary>
    Public Sub Save(ByVal Writer As Xml.XmlTextWriter)
        With Writer
            .WriteElementString("Vel", Vel)
            .WriteElementString("PosX", Pos.X)
            .WriteElementString("PosY", Pos.Y)
            .WriteElementString("Size", Size)
            .WriteElementString("SideCount", SideCount)
            .WriteElementString("Mass", Mass)
        End With
    End Sub
    Public Sub Load(ByVal Reader As Xml.XmlReader)
        With Reader
            ' Reads until the closing AutoWheelProps tag, so the reader should be positioned
            ' inside that element. Unknown elements are passed over.
            While .Read
                Select Case .NodeType
                    Case Xml.XmlNodeType.Element
                        Select Case .Name
                            Case "Vel"
                                ' The first Read moves onto the text node holding the value, and
                                ' the second moves past it toward the end tag.
                                .Read()
                                Vel = CSng(.Value)
                                .Read()
                            Case "PosX"
                                .Read()
                                Pos.X = CSng(.Value)
                                .Read()
                            Case "PosY"
                                .Read()
                                Pos.Y = CSng(.Value)
                                .Read()
                            Case "Size"
                                .Read()
                                Size = CSng(.Value)
                                .Read()
                            Case "SideCount"
                                .Read()
                                SideCount = CInt(.Value)
                                .Read()
                            Case "Mass"
                                .Read()
                                Mass = CSng(.Value)
                                .Read()
                        End Select
                    Case Xml.XmlNodeType.EndElement
                        If .Name = "AutoWheelProps" Then Exit While
                End Select
            End While
        End With
    End Sub
End Structure
End Namespace
