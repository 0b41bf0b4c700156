' Abstract base that describes a physics geometry by position, density and a static flag.
' Subclasses supply the shape's area, the Farseer geoms and their own XML data. Save writes the
' shared fields and nests the subclass data under an element named by the type string.
Imports FarseerGames.FarseerPhysics.Collisions
Imports MathFramework
Imports System.Xml
Imports Grandshot2.Math.Extensions
Imports Grandshot2.Physics

Namespace Gaming.Creators
    Public MustInherit Class GeomCreator

        Public Position As Vector2
        Public Density As Single
        Public IsStatic As Boolean

        Public MustOverride Function Area() As Single
        Public MustOverride Function Create(ByVal Simulator As FarseerGames.FarseerPhysics.PhysicsSimulator) As FarseerGames.FarseerPhysics.Collisions.Geom()

        Protected MustOverride Sub SaveIntern(ByVal Writer As XmlTextWriter)

        Friend MustOverride Sub LoadIntern(ByVal Reader As XmlReader)

        Protected MustOverride Function GetTypeString() As String
#Region "Constructors"
        Public Sub New()

        End Sub
        Public Sub New(ByVal Position As Vector2, ByVal Density As Single, ByVal IsStatic As Boolean)
            Me.Position = Position
            Me.Density = Density
            Me.IsStatic = IsStatic
        End Sub
#End Region

        Public Sub Save(ByVal Writer As XmlTextWriter)
            With Writer
                .WriteElementString("Position", Position.GetSaveString)
                ' Static geoms omit Density, so their saved XML has no Density element.
                If Not IsStatic Then
                    .WriteElementString("Density", CStr(Density))
                End If
                .WriteElementString("IsStatic", CStr(IsStatic))
                ' The subclass fields end up two levels deep: inside Intern, then inside an
                ' element named by GetTypeString.
                .WriteStartElement("Intern")
                .WriteStartElement(GetTypeString())
                SaveIntern(Writer)
                .WriteEndElement()
                .WriteEndElement()
            End With
        End Sub

        ''' <summary>
        ''' Multiplies the subclass's area by Density; for example, an area of 4 and a density of
        ''' 2.5 give 10.
        ''' </summary>
        Public Function Mass() As Single
            Return Area() * Density
        End Function

    End Class


End Namespace
