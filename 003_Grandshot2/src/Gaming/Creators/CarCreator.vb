' Holds the position, car properties and scale needed to build a Car, writes them to XML, reads
' them back, and turns them into a physics-backed Car on demand. Save and Load share a dictionary
' pool with CarProps, which handles its own serialization inside the CarProps element. Load
' reverses Save and expects the reader to be inside the enclosing Car element.
Imports MathFramework
Imports FarseerGames.FarseerPhysics
Imports Grandshot2.Math.Extensions
Imports Grandshot2.Physics

Namespace Gaming.Creators
    Public Structure CarCreator
        Public Position As Vector2
        Public Properties As CarProps
        Public Scale As Single

        ''' <summary>
        ''' Scale defaults to 1 here and in the next constructor, so CreateCar passes 15 to Car
        ''' unless another scale is given.
        ''' </summary>
        Public Sub New(ByVal Position As Vector2)
            Me.Position = Position
            Properties = New CarProps
            Scale = 1
        End Sub

        Public Sub New(ByVal Position As Vector2, ByVal Props As CarProps)
            Me.Position = Position
            Properties = Props
            Scale = 1
        End Sub
        Public Sub New(ByVal Position As Vector2, ByVal Props As CarProps, ByVal Scale As Single)
            Me.Position = Position
            Properties = Props
            Me.Scale = Scale
        End Sub
        Public Sub Save(ByVal Writer As System.Xml.XmlTextWriter, ByVal Pool As Generic.Dictionary(Of String, Physics.CarProps))
            With Writer
                .WriteElementString("Position", Position.GetSaveString)
                .WriteStartElement("CarProps")
                Properties.Save(Pool, Writer)
                .WriteEndElement()
                .WriteElementString("Scale", Scale)
            End With
        End Sub
        Public Sub Load(ByVal Reader As System.Xml.XmlReader, ByVal Pool As Generic.Dictionary(Of String, Physics.CarProps))

            With Reader
                ' Fields may arrive in any order and unknown elements are skipped; the loop ends
                ' only at a closing Car element, and without one it reads to the end of the
                ' stream.
                Do While .Read()
                    Select Case .NodeType
                        Case Xml.XmlNodeType.Element
                            Select Case .Name
                                Case "Position"
                                    ' The first Read moves onto the text node so its value can be
                                    ' taken, and the second moves past it; Scale is read the same
                                    ' way.
                                    .Read()
                                    Position = Vector2FromString(.Value)
                                    .Read()
                                Case "CarProps"
                                    Properties = New CarProps
                                    Properties.Load(Reader, Pool)
                                    Properties = Properties
                                Case "Scale"
                                    .Read()
                                    Scale = Single.Parse(.Value)
                                    .Read()
                            End Select
                        Case Xml.XmlNodeType.EndElement
                            If Reader.Name = "Car" Then
                                Return
                            End If
                    End Select
                Loop
            End With
        End Sub
        ''' <summary>
        ''' The scale is multiplied by 15 before it is handed to Car, so a Scale of 2 gives 30.
        ''' </summary>
        Public Function CreateCar(ByVal Simulator As PhysicsSimulator, ByVal SoundCreator As Sound.SoundManager, ByVal Index As Integer) As Car
            Return New Car(Simulator, Position, Scale * 15, Properties, Index, SoundCreator)
        End Function
    End Structure

End Namespace
