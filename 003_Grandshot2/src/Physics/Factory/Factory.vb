' Builds Farseer bodies with their collision geoms: immovable walls and circles, plus movable
' polygons, rectangles and ellipses. Each function creates a Body, sets its mass and position,
' then attaches a Geom of the same shape to that body and returns only the Geom. Callers reach the
' body through the returned Geom. The overloads without a PhysicsSimulator call the library
' factories that take none, so nothing here adds those objects to a simulation.
Imports Grandshot2.Math
Imports FarseerGames.FarseerPhysics.Factories
Imports FarseerGames.FarseerPhysics.Dynamics
Imports FarseerGames.FarseerPhysics.Collisions
Imports FarseerGames.FarseerPhysics
Imports MathFramework

Namespace Physics.Factory
    Public Module Factory
        ''' <summary>
        ''' Module-level value shared by all callers, starting at 1.
        ''' </summary>
        Public ActualCollisionGroup As Int32 = 1
        ''' <summary>
        ''' Surrounds box R with four static walls of thickness Border lying just outside it. The
        ''' two horizontal walls extend Border past each side to close the corners. Example:
        ''' R=(0,0,100,50), Border=10 gives (-10,50,120,10), (-10,-10,120,10), (-10,0,10,50),
        ''' (100,0,10,50). The result array holds them in that order: the Y+Height edge, the Y edge,
        ''' left, right.
        ''' </summary>
        Public Function AddCanvas(ByVal Sim As PhysicsSimulator, ByVal R As Box, ByVal Border As Single) As Geom()
            Dim A(3) As Geom
            A(0) = AddStaticRectangle(Sim, New Box(R.X - Border, R.Y + R.Height, R.Width + Border * 2, Border))
            A(1) = AddStaticRectangle(Sim, New Box(R.X - Border, R.Y - Border, R.Width + Border * 2, Border))
            A(2) = AddStaticRectangle(Sim, New Box(R.X - Border, R.Y, Border, R.Height))
            A(3) = AddStaticRectangle(Sim, New Box(R.X + R.Width, R.Y, Border, R.Height))
            Return A
        End Function
        ''' <summary>
        ''' The density of 1 is replaced by a huge mass, so contacts barely move the wall even
        ''' before IsStatic is considered. The Box is read as corner plus size and converted to the
        ''' body's centre. Example: (10,20,40,6) centres at (30,23).
        ''' </summary>
        Public Function AddStaticRectangle(ByVal Sim As PhysicsSimulator, ByVal R As Box) As Geom
            Dim Body As Body = BodyFactory.Instance.CreateRectangleBody(Sim, R.Width, R.Height, 1)
            Body.IsStatic = True
            Body.Mass = 100000000000000
            Body.Position = New Vector2(R.Width * 0.5 + R.X, R.Height * 0.5 + R.Y)
            Dim Geom As Geom = GeomFactory.Instance.CreateRectangleGeom(Sim, Body, R.Width, R.Height)
            Geom.FrictionCoefficient = 1
            Return Geom
        End Function
        ''' <summary>
        ''' Unlike the rectangle functions, Pos is the centre itself. The geom approximates the
        ''' circle with 10 edges.
        ''' </summary>
        Public Function AddStaticCircle(ByVal Sim As PhysicsSimulator, ByVal Pos As Vector2, ByVal Radius As Single) As Geom
            Dim Body As Body = BodyFactory.Instance.CreateCircleBody(Sim, Radius, 1)
            Body.IsStatic = True
            Body.Mass = 100000000000000
            Body.Position = Pos
            Dim geom As Geom = GeomFactory.Instance.CreateCircleGeom(Sim, Body, Radius, 10)
            geom.FrictionCoefficient = 1
            Return geom
        End Function
        ''' <summary>
        ''' Position is used directly as the body position. The mass is given to the factory and
        ''' then assigned again. IsAutoIdle lets the engine idle the body once it comes to rest.
        ''' </summary>
        Public Function CreatePolygon(ByVal Sim As PhysicsSimulator, ByVal Points As Vertices, ByVal Position As Vector2, ByVal Mass As Single) As Geom
            Dim Body As Body = BodyFactory.Instance.CreatePolygonBody(Sim, Points, Mass)
            Body.Mass = Mass
            Body.Position = Position
            Body.IsAutoIdle = True
            Dim Geom As Geom = GeomFactory.Instance.CreatePolygonGeom(Sim, Body, Points, 0)
            Geom.FrictionCoefficient = 1
            Return Geom
        End Function
        Public Function CreatePolygon(ByVal Points As Vertices, ByVal Position As Vector2, ByVal Mass As Single) As Geom
            Dim Body As Body = BodyFactory.Instance.CreatePolygonBody(Points, Mass)
            Body.Mass = Mass
            Body.Position = Position
            Body.IsAutoIdle = True
            Dim Geom As Geom = GeomFactory.Instance.CreatePolygonGeom(Body, Points, 0)
            Geom.FrictionCoefficient = 1
            Return Geom
        End Function
        ''' <summary>
        ''' Places the centre of R, offset by Pos. Example: R=(-5,-5,10,10), Pos=(100,50) puts the
        ''' body at (100,50).
        ''' </summary>
        Public Function CreateRectangle(ByVal Sim As PhysicsSimulator, ByVal R As Box, ByVal Pos As Vector2, ByVal Mass As Single) As Geom
            Dim Body As Body = BodyFactory.Instance.CreateRectangleBody(Sim, R.Width, R.Height, 1)
            Body.Mass = Mass
            Body.Position = New Vector2(R.Width * 0.5 + R.X, R.Height * 0.5 + R.Y) + Pos
            Body.IsAutoIdle = True
            Dim Geom As Geom = GeomFactory.Instance.CreateRectangleGeom(Sim, Body, R.Width, R.Height)
            Geom.FrictionCoefficient = 1
            Return Geom
        End Function
        ''' <summary>
        ''' Same as the overload above, but also sets the restitution, which controls how much the
        ''' geom bounces on contact.
        ''' </summary>
        Public Function CreateRectangle(ByVal Sim As PhysicsSimulator, ByVal R As Box, ByVal Pos As Vector2, ByVal Mass As Single, ByVal COR As Single) As Geom
            Dim Body As Body = BodyFactory.Instance.CreateRectangleBody(Sim, R.Width, R.Height, 1)
            Body.Mass = Mass
            Body.Position = New Vector2(R.Width * 0.5 + R.X, R.Height * 0.5 + R.Y) + Pos
            Body.IsAutoIdle = True
            Dim Geom As Geom = GeomFactory.Instance.CreateRectangleGeom(Sim, Body, R.Width, R.Height)
            Geom.FrictionCoefficient = 1
            Geom.RestitutionCoefficient = COR
            Return Geom
        End Function
        ''' <summary>
        ''' Leaves the geom's friction at the library default.
        ''' </summary>
        Public Function CreateRectangle(ByVal R As Box, ByVal Pos As Vector2, ByVal Mass As Single) As Geom
            Dim Body As Body = BodyFactory.Instance.CreateRectangleBody(R.Width, R.Height, 1)
            Body.Mass = Mass
            Body.Position = New Vector2(R.Width * 0.5 + R.X, R.Height * 0.5 + R.Y) + Pos
            Body.IsAutoIdle = True
            Dim Geom As Geom = GeomFactory.Instance.CreateRectangleGeom(Body, R.Width, R.Height)
            Return Geom
        End Function
        ''' <summary>
        ''' Builds an ellipse whose radii are half of R's width and height, approximated by Sides
        ''' edges. The default is 8. Friction is left at the library default.
        ''' </summary>
        Public Function CreateCircle(ByVal Sim As PhysicsSimulator, ByVal R As Box, ByVal Pos As Vector2, ByVal Mass As Single, Optional ByVal Sides As Int32 = 8) As Geom
            Dim Body As Body = BodyFactory.Instance.CreateEllipseBody(Sim, R.Width * 0.5, R.Height * 0.5, Mass)
            Body.Mass = Mass
            Body.Position = New Vector2(R.Width * 0.5 + R.X, R.Height * 0.5 + R.Y) + Pos
            Body.IsAutoIdle = True
            Dim Geom As Geom = GeomFactory.Instance.CreateEllipseGeom(Sim, Body, R.Width * 0.5, R.Height * 0.5, Sides)
            Return Geom
        End Function
    End Module
End Namespace
