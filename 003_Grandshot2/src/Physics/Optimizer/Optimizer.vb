Imports FarseerGames.FarseerPhysics.Dynamics
Imports FarseerGames.FarseerPhysics.Collisions
Imports FarseerGames.FarseerPhysics
Imports MathFramework
Imports Grandshot2.Graphics
Imports Grandshot2.Math

Namespace Physics.Optimizer

    ''' <summary>
    ''' Buckets items of type T into a fixed 2D array of lists covering Canvas, indexed (column,
    ''' row). Points and boxes outside Canvas are clamped into the edge cells rather than rejected.
    ''' </summary>
    Public Class DensityGrid(Of T)

#Region " Fields "

        Public Grid As List(Of T)(,)

        Public Canvas As Box ' The scene/world in which is contained

        ' Size of each cell
        Public CellSize As Vector2

#End Region

        ' A delegate that takes as input a box and a number
        ' (used for visualizing the density of the grid cells)
        Public Delegate Sub DensityDrawer(ByVal Box As Box, ByVal Density As Integer)

#Region " Constructors "

        Public Sub New(ByVal CellSize As Vector2, ByVal Canvas As Box)
            ' Both CellSize components must be positive. Cell counts round up, so a 1000 wide
            ' canvas with 300 wide cells gets 4 columns.
            Dim NumberOfCells As New Vector2( _
                                CSng(System.Math.Ceiling(Canvas.Width / CellSize.X)), _
                                CSng(System.Math.Ceiling(Canvas.Height / CellSize.Y)))

            ' Cell size is recomputed so the cells tile Canvas exactly. In the 1000 / 300 case
            ' each cell becomes 250 wide, not 300.
            Me.CellSize = Canvas.Size / NumberOfCells

            Me.Canvas = Canvas

            Grid = New List(Of T)(CInt(NumberOfCells.X) - 1, CInt(NumberOfCells.Y) - 1) {}

            Initialize()
        End Sub

#End Region

        Private Sub Initialize()
            Dim HiX As Integer = Grid.GetLength(0)

            Dim X As Integer, Y As Integer

            For I As Integer = 0 To Grid.Length - 1
                ' Every cell gets its own list, so Add and Query never meet an empty slot. A
                ' single counter walks the cells row by row, with X wrapping at HiX.
                Grid(X, Y) = New List(Of T)
                X += 1

                If X >= HiX Then
                    X = 0
                    Y += 1
                End If
            Next
        End Sub

#Region " Functions "

        ' Clears the whole grid
        Public Sub Clear()
            Dim HiX As Integer = Grid.GetLength(0)

            Dim X As Integer, Y As Integer

            For I As Integer = 0 To Grid.Length - 1
                Grid(X, Y).Clear()
                X += 1

                If X >= HiX Then
                    X = 0
                    Y += 1
                End If
            Next
        End Sub

#Region " Hidden "

        ' Takes as input a rectangle and returns the grid coordinates of the
        ' cells to wich it corresponds
        Private Sub GetRect(ByVal R As Box, ByRef X1 As Integer, ByRef X2 As Integer, ByRef Y1 As Integer, ByRef Y2 As Integer, ByRef W As Integer, ByRef H As Integer)
            ' W and H are used by the Add() and Query() functions
            Dim HiX As Integer, HiY As Integer

            ' Translate the rectangle
            R.Min -= Canvas.Min
            ' From here on coordinates are relative to the canvas corner.
            R.Max -= Canvas.Min

            ' Get the grid dimensions
            HiX = Grid.GetLength(0)
            HiY = Grid.GetLength(1)

            ' Get coordinates

            X1 = CInt(R.X \ CellSize.X)
            Y1 = CInt(R.Y \ CellSize.Y)

            ' The range is widened by one cell on each side, so a box lying near a cell border
            ' also reaches the neighbouring cells.
            X1 -= 1
            Y1 -= 1

            ' Clamp
            X1 = System.Math.Min(System.Math.Max(X1, 0), HiX - 1)
            Y1 = System.Math.Min(System.Math.Max(Y1, 0), HiY - 1)

            ' Next
            X2 = CInt(System.Math.Ceiling((R.X + R.Width) / CellSize.X))
            Y2 = CInt(System.Math.Ceiling((R.Y + R.Height) / CellSize.Y))

            X2 += 1
            Y2 += 1

            ' Clamp
            X2 = System.Math.Max(System.Math.Min(X2, HiX - 1), 0)
            Y2 = System.Math.Max(System.Math.Min(Y2, HiY - 1), 0)

            ' This is the width and hight of the rectangle affected

            W = X2 - X1 + 1
            H = Y2 - Y1 + 1
        End Sub

#End Region

        ' Returns the grid index for the specified screen point
        Public Sub GetPosIndex(ByVal P As Vector2, ByRef X As Integer, ByRef Y As Integer)
            P -= Canvas.Min
            X = CInt(P.X \ CellSize.X)
            Y = CInt(P.Y \ CellSize.Y)

            ' Clamp
            Dim HiX As Integer = Grid.GetLength(0)
            Dim HiY As Integer = Grid.GetLength(1)

            ' Out-of-range points land in the nearest edge cell instead of throwing.
            X = System.Math.Min(System.Math.Max(X, 0), HiX - 1)
            Y = System.Math.Min(System.Math.Max(Y, 0), HiY - 1)
        End Sub

        ' Adds an Item to the cells affected by the box R
        Public Sub Add(ByVal R As Box, ByVal Item As T)
            Dim X As Integer, Y As Integer
            Dim W As Integer, H As Integer
            Dim X1 As Integer, X2 As Integer
            Dim Y1 As Integer, Y2 As Integer

            GetRect(R, X1, X2, Y1, Y2, W, H)

            X = X1
            Y = Y1

            ' Walks W*H cells row by row and stores the item in each one, so one item can sit in
            ' many cells.
            For I As Integer = 0 To W * H - 1
                Grid(X, Y).Add(Item)

                X += 1

                If X > X2 Then
                    X = X1
                    Y += 1
                End If
            Next
        End Sub

        ' Adds an Item to the cell that contains the specified screen point
        Public Sub Add(ByVal Pos As Vector2, ByVal Item As T)
            Dim X As Integer, Y As Integer

            GetPosIndex(Pos, X, Y)

            Grid(X, Y).Add(Item)
        End Sub

        ' This imis the general function that queries for the (unique) objects
        ' inside the specified box. Android's way.
        Public Sub Query(ByVal R As Box, ByRef L As List(Of T))
            Dim X As Integer, Y As Integer
            Dim W As Integer, H As Integer
            Dim X1 As Integer, X2 As Integer
            Dim Y1 As Integer, Y2 As Integer

            GetRect(R, X1, X2, Y1, Y2, W, H)

            X = X1
            Y = Y1

            For I As Integer = 0 To W * H - 1

                ' L is appended to, not cleared. An item stored in several cells of the range
                ' appears once per cell.
                L.AddRange(Grid(X, Y))

                X += 1

                If X > X2 Then
                    X = X1
                    Y += 1
                End If
            Next
        End Sub

        ' Same as above. visual studio's way.
        Public Function Query(ByVal AABB As Box) As List(Of T)
            Dim L As New List(Of T)

            Query(AABB, L)

            Return L
        End Function

        ' Returns the content of the cell that contains the specified screen point
        Public Function Query(ByVal Pos As Vector2) As List(Of T)
            Dim L As New List(Of T)

            Query(Pos, L)

            Return L
        End Function

        ' Java's way
        Public Sub Query(ByVal Pos As Vector2, ByVal L As List(Of T))
            Dim X As Integer, Y As Integer

            GetPosIndex(Pos, X, Y)

            ' Appends to L without clearing it.
            L.AddRange(Grid(X, Y))
        End Sub

        ' Returns the screen coordinates of the gtid index
        Public Function GetPosition(ByVal IndexX As Single, ByVal IndexY As Single) As Vector2
            ' Subtracting one returns the corner of the previous cell. With 100 wide cells and the
            ' canvas starting at 0, IndexX = 3 gives X = 200, the corner of cell 2.
            Dim BasePos As New Vector2( _
            (IndexX - 1) * CellSize.X, _
            (IndexY - 1) * CellSize.Y)

            BasePos += Canvas.Min

            Return BasePos
        End Function

        ' Finds the cell with most objects
        Public Sub GetMaxDensityIndexes(ByRef IndexX As Integer, ByRef IndexY As Integer)
            Dim C As Integer, MaxDensity As Integer
            Dim HiX As Integer = Grid.GetLength(0)

            Dim X As Integer, Y As Integer

            For I As Integer = 0 To Grid.Length - 1
                C = Grid(X, Y).Count

                If I = 0 Then
                    IndexX = X
                    IndexY = Y
                    MaxDensity = C

                Else
                    ' The first cell seeds the result. Strict comparison keeps the earliest cell
                    ' in row order on ties.
                    If C > MaxDensity Then
                        IndexX = X
                        IndexY = Y
                        MaxDensity = C
                    End If
                End If

                X += 1

                If X >= HiX Then
                    X = 0
                    Y += 1
                End If
            Next
        End Sub

        ' Finds the cell with less objects
        Public Sub GetMinDensityIndexes(ByRef IndexX As Integer, ByRef IndexY As Integer)
            Dim C As Integer, MaxDensity As Integer
            Dim HiX As Integer = Grid.GetLength(0)

            Dim X As Integer, Y As Integer

            For I As Integer = 0 To Grid.Length - 1
                C = Grid(X, Y).Count

                If I = 0 Then
                    IndexX = X
                    IndexY = Y
                    MaxDensity = C

                Else
                    ' As in the maximum search, ties keep the earliest cell in row order.
                    If C < MaxDensity Then
                        IndexX = X
                        IndexY = Y
                        MaxDensity = C
                    End If
                End If


                X += 1

                If X >= HiX Then
                    X = 0
                    Y += 1
                End If
            Next
        End Sub

        ' Returns the rectangle for the specified cell
        Public Function GetRectangle(ByVal X As Integer, ByVal Y As Integer) As Box
            ' The indices are not clamped, so any cell index, even outside the grid, yields a box.
            Dim MinCorner As New Vector2(X * CellSize.X, Y * CellSize.Y)

            MinCorner += Canvas.Min
            Return New Box(MinCorner, MinCorner + CellSize)
        End Function

        ' Draws the grid
        Public Sub Draw(ByVal Drawer As DensityDrawer)
            Dim HiX As Integer = Grid.GetLength(0)

            Dim X As Integer, Y As Integer

            For I As Integer = 0 To Grid.Length - 1
                Drawer.Invoke(GetRectangle(X, Y), Grid(X, Y).Count)

                X += 1

                If X >= HiX Then
                    X = 0
                    Y += 1
                End If
            Next
        End Sub

#End Region

    End Class

#Region " Optimizer "

    ''' <summary>
    ''' Per-frame helpers that sort geoms into grids, put resting bodies to sleep, remove
    ''' overlapping bodies and park geoms in Cache.
    ''' </summary>
    Public Class Optimizer

        ' Inactivity threshold in seconds
        Const InactivityCount As Single = 119.99999F

        ' Number of fracs the engine must excess to delete it
        Const MaxOverlapingTime As Integer = 5

        ''' <summary>
        ''' Holds sampled on-screen geoms by view-space position.
        ''' </summary>
        Public Grid As DensityGrid(Of Geom)
        ''' <summary>
        ''' Holds every collision-enabled geom by its AABB.
        ''' </summary>
        Public ColGrid As DensityGrid(Of Geom) ' The collision grid uses smaller cells

        Private MaxTotalImpulse As Single

        ' this is the temp list that caches objects
        Public Cache As New List(Of Geom)


        Public Sub New(ByVal Canvas As Box)
            InitializeOptimizer(Canvas)
        End Sub

        Public Sub Clear()
            Cache.Clear()
            Grid.Clear()
        End Sub

        Public Sub InitializeOptimizer(ByVal Canvas As Box)

            ' Cells span the full canvas height, so this grid has one row. Columns are at least
            ' 200 wide. A 6800 wide canvas gives 34 columns, and narrower canvases give fewer.
            Dim CellSize As New Vector2( _
Math.Geo.Max(200.0F, Canvas.Width / 34), Canvas.Height)

            Grid = New DensityGrid(Of Geom)(CellSize, _
                                        New Box(Canvas.X, Canvas.Y, Canvas.Width, Canvas.Height))

            ' Cells are at least 50 units on each axis, or about 1/112 of the canvas on larger
            ' canvases.
            CellSize = New Vector2(Math.Geo.Max(50.0F, Canvas.Width / 112), _
                                   Math.Geo.Max(50.0F, Canvas.Height / 112))

            ColGrid = New DensityGrid(Of Geom)(CellSize, _
                                               New Box(Canvas.X - 500, Canvas.Y - 500, _
                                               Canvas.Width + 1000, Canvas.Height + 1000))

        End Sub

        Public Sub UpdateOptimizer(ByVal Sim As PhysicsSimulator, ByVal Cam As Camera)
            ' Clear and refill the grids
            Grid.Clear()
            ColGrid.Clear()

            ' Add items to density grid
            For Each G As Geom In Sim.GeomList
                ' Only about half of the on-camera geoms are added each call, so the counts in
                ' Grid are a random sample.
                If (Rnd() > 0.5F AndAlso Cam.CameraRectangle.IntersectsWith(G.AABB)) Then
                    Grid.Add(Cam.ToViewCoordinates(G.Position), G)
                End If

                If G.CollisionEnabled = True Then
                    ' Added by AABB, so one geom can fill several cells.
                    ColGrid.Add(G.AABB, G)
                End If
            Next

        End Sub

        Public Sub BodyDestroyer(ByRef Sim As PhysicsSimulator, ByVal dt As Single, ByVal Cam As Camera)

            Dim ColDic As New Dictionary(Of Integer, Geom)
            Dim A As Geom, B As Geom
            Dim Dist As Single

            ' Only contacts where at least one geom is flagged ExitSimulator and both collide are
            ' considered.
            For I As Integer = 0 To Sim.ArbiterList.Count - 1

                A = Sim.ArbiterList(I).GeomA
                B = Sim.ArbiterList(I).GeomB

                If (A.Parameters.ExitSimulator Or B.Parameters.ExitSimulator) = True Then
                    ' that object must be destroyed
                    If A.CollisionEnabled AndAlso _
                    B.CollisionEnabled Then

                        Dist = (A.Position - B.Position).Length

                        ' Centres closer than 0.5 units count as an overlap to be resolved.
                        If Dist < 0.5F Then
                            ' At most one geom leaves per contact, and A is preferred when both
                            ' are flagged.
                            If A.Parameters.ExitSimulator = True Then
                                MakeBodyExit(A, dt, Cam)

                            ElseIf B.Parameters.ExitSimulator = True Then
                                MakeBodyExit(B, dt, Cam)
                            End If

                            If ColDic.ContainsKey(A.Id) = False Then
                                ColDic.Add(A.Id, A)
                            End If

                            If ColDic.ContainsKey(B.Id) = False Then
                                ColDic.Add(B.Id, B)
                            End If
                        End If

                    End If
                End If
            Next


        End Sub

        ''' <summary>
        ''' Setting MustDelete only marks the geom. The next BodyCache call removes it from Sim and
        ''' puts it in Cache.
        ''' </summary>
        Private Sub MakeBodyExit(ByVal Geom As Geom, ByVal dt As Single, ByVal Cam As Camera)
            Dim Pos As Vector2

            Dim I As Integer, J As Integer

            If (Rnd() > 1.0F) Then

                ' Calculate new posotion (left or right)
                Grid.GetPosIndex(Geom.Position, I, J)

                If I = 0 Then
                    I += 2

                ElseIf I = Grid.Grid.GetLength(0) - 1 Then
                    I -= 1

                Else
                    If (Rnd() > 0.5F) Then
                        I -= 1
                    Else
                        I += 2
                    End If
                End If


                Pos = Cam.ToWorldCoordinates(Grid.GetPosition(I, 0))

                Pos.X += (Grid.CellSize.X * Rnd())
                Pos.Y = Geom.Body.Position.Y

                Geom.Body.Position = Pos


            Else
                ' Set Geom.Parameters.MustDelete true so that it gets backed up
                ' to the Cache List when ColectibeSimulation would have time
                Geom.Parameters.MustDelete = True
            End If


        End Sub

        ' Disables the collision of the inactive bodies and also wakes them up
        ' when neccessary.
        Public Sub BodyInactivity(ByRef Sim As PhysicsSimulator, ByVal dt As Single, ByVal CamRect As Box)
            Dim Body As Body

            ' A flag used to determin whether to iterate to infinity
            Dim InAccelerationFlag As Boolean = True

            For Each G As Geom In Sim.GeomList

                ' Update Visible flag
                With CamRect

                    G.Parameters.Visible = .IntersectsWith(G.AABB)

                    ' Update unvisible flag
                    ' Invisible bodys are iterated for the same time after they
                    ' left the screen
                    ' this is not important so i will just test it against itself
                    ' rather that passing an array of Cam.Centers

                    .Min.Y -= 1000
                    .Max.Y += 1000

                    InAccelerationFlag = True

                    ' The stretch is undone, so the next geom's Visible test sees the camera box.
                    .Min.Y += 1000
                    .Max.Y -= 1000

                End With


                ' Only geoms with Parameters.Inactivity set take part in sleeping and waking.
                ' WakeUp clears that flag.
                If G.Parameters.Inactivity = True Then

                    Body = G.Body

                    If Body.Enabled = True Then

                        ' Body is in bussines
                        If IsInactive(Body, Sim.Gravity * dt) = True _
                        Or InAccelerationFlag = False Then

                            ' Body is not doing anything inside screen, start counting
                            ' how long. ' InAccelerationFlag = false handles the case
                            ' that body has stacked down of the screen
                            G.Parameters.InCount += dt


                            ' Check if it's the time to disable it
                            If G.Parameters.InCount >= InactivityCount Then

                                ' Sleep it
                                G.Parameters.OriEnabled = True

                                ' InCount adds up dt, so sleep starts after about 120 seconds of
                                ' continuous rest. Any active frame resets it to zero. OriEnabled
                                ' marks the bodies put to sleep here, and the wake branch only
                                ' touches those.
                                G.Body.LinearVelocity = Vector2.Zero

                                G.Body.Enabled = False
                                G.CollisionEnabled = InAccelerationFlag

                            Else
                                ' Body is not doing anything outside screen
                                ' just slow it down to save some cpu time
                                If InAccelerationFlag = False Then
                                    G.Body.LinearVelocity = Vector2.Zero
                                End If
                            End If

                        Else
                            ' Body is doing something, reset inactivitytick
                            G.Parameters.InCount = 0
                        End If

                    ElseIf Body.Enabled = False Then
                        ' The body is asleep

                        If G.Parameters.OriEnabled = True Then
                            ' Check if it's the time to wake it up
                            If IsInactive(Body, Sim.Gravity * dt) = False _
                            And InAccelerationFlag = True Then

                                ' Body is doing something, awake it
                                G.Parameters.InCount = 0
                                ' A sleeping body is judged against the lower 0.8 threshold in
                                ' IsInactive, so it wakes once its activity sum reaches 0.8.
                                G.Body.Enabled = True
                                G.CollisionEnabled = InAccelerationFlag

                            Else
                                ' Body is not doing something what so ever
                                ' slow it down and disable collision to save cpu time
                                G.CollisionEnabled = InAccelerationFlag

                            End If
                            ' Body is not doing anything outside screen, just slow it down
                            If InAccelerationFlag = False Then
                                G.Body.LinearVelocity = Vector2.Zero
                            End If
                            ' A body put to sleep here has its velocity zeroed on every call while
                            ' it stays asleep.
                            G.Body.LinearVelocity = Vector2.Zero

                        End If

                    End If

                End If
            Next
        End Sub

        ' To use in Geom.Paramaters.UpdateImpulse Event handler
        Public Shared Sub WakeUp(ByVal G As Geom)
            ' this is the event handler that will wake the body up when it reenters
            ' the screen or collides with something
            G.Body.Enabled = True
            ' Clearing Inactivity takes the geom out of BodyInactivity handling until something
            ' sets the flag again.
            G.Parameters.Inactivity = False
            G.CollisionEnabled = True
        End Sub

        ' Re-adds cached bodies that need to colide or just tend to
        ' activate the simulation and have not been activated in this frame
        Public Sub RestoreCache(ByVal Sim As PhysicsSimulator)
            ' Every cached geom is restored, so Cache is empty afterwards.
            Dim Index As List(Of Integer) = New List(Of Integer)

            For I As Integer = 0 To Cache.Count - 1
                Index.Add(I)
            Next

            ' Indices are removed from highest to lowest, so RemoveAt never shifts an index still
            ' waiting to be used.
            For I As Integer = Index.Count - 1 To 0 Step -1
                Cache(Index(I)).Parameters.CacheType = GeomParameters.CacheDelteType.NotDeleted
                Cache(Index(I)).Body._acceleration = Vector2.Zero
                Cache(Index(I)).Body.LinearVelocity = Vector2.Zero
                Cache(Index(I)).Body.AngularVelocity = 0.0F

                ' The body is added before its geom, the reverse of the order BodyCache removes
                ' them in. Motion is zeroed so restored bodies start at rest.
                Sim.Add(Cache(Index(I)).Body)
                Sim.Add(Cache(Index(I)))

                Cache.RemoveAt(Index(I))
            Next
        End Sub
        ''' <summary>
        ''' Moves flagged or horizontally off-screen geoms out of Sim into Cache, then puts back the
        ''' ones whose condition has cleared.
        ''' </summary>
        Public Sub BodyCache(ByVal Sim As PhysicsSimulator, ByVal CamRect As Box)
            ' Move objects infinity lower
            With CamRect

                ' Update unvisible flag
                ' Invisible bodys are iterated for the same time after they
                ' left the screen
                ' this is not important so i will just test it against itself
                ' rather that passing an array of Cam.Centers

                .Min.Y -= 1000
                ' The camera box is stretched 1000 units up and down before the off-screen tests.
                .Max.Y += 1000

            End With
            ' The stretched camera box, kept for the restore test below.
            Dim CamBox As Box = CamRect

            ' Collect bodies that are not in the cache
            ' Move them to the cache
            Dim G As Geom

            For Each G In Sim.GeomList

                If G.Parameters.MustDelete = True Then
                    ' Insert it into cache
                    ' Deleted entries come back only after something clears MustDelete.
                    G.Parameters.CacheType = GeomParameters.CacheDelteType.Deleted
                    Cache.Add(G)

                    ' Remove it from the en
                    Sim.Remove(G)
                    Sim.Remove(G.Body)

                ElseIf G.Parameters.Cache = True Then

                    With CamRect
                        ' Matching the box's vertical span to the geom leaves only the horizontal
                        ' overlap to decide whether it is cached.
                        .Min.Y = G.AABB.Min.Y

                        .Max.Y = G.AABB.Max.Y
                    End With

                    If CamRect.IntersectsWith(G.AABB) = False Then
                        G.Parameters.CacheType = GeomParameters.CacheDelteType.Cached
                        Cache.Add(G)

                        ' Remove it from the en
                        Sim.Remove(G)
                        Sim.Remove(G.Body)
                    End If
                End If
            Next

            ' Collect bodies that have passed back the threshold

            Dim Index As New List(Of Integer)

            ' Cached entries return when they touch the camera box, Deleted ones once MustDelete
            ' is cleared, and Disabled ones when their body is disabled.
            For I As Integer = 0 To Cache.Count - 1
                Select Case Cache(I).Parameters.CacheType

                    Case GeomParameters.CacheDelteType.Cached

                        If CamBox.IntersectsWith(Cache(I).AABB) = True Then
                            Index.Add(I)
                        End If

                    Case GeomParameters.CacheDelteType.Deleted

                        If Cache(I).Parameters.MustDelete = False Then ' if this is retrived from cache
                            ' before deletion command gets handled
                            Index.Add(I)
                        End If

                    Case GeomParameters.CacheDelteType.Disabled

                        If Cache(I).Body.Enabled = False Then
                            Index.Add(I)
                        End If

                End Select
            Next

            ' Re-add bodies or just re-enable them
            For I As Integer = Index.Count - 1 To 0 Step -1
                ' Restored in descending index order with motion zeroed, as in RestoreCache.
                Cache(Index(I)).Parameters.CacheType = GeomParameters.CacheDelteType.NotDeleted
                Cache(Index(I)).Body._acceleration = Vector2.Zero
                Cache(Index(I)).Body.LinearVelocity = Vector2.Zero
                Cache(Index(I)).Body.AngularVelocity = 0.0F

                Sim.Add(Cache(Index(I)).Body)
                Sim.Add(Cache(Index(I)))

                Cache.RemoveAt(Index(I))
            Next
        End Sub


        ' Returns false if not inactive, else true
        Public Function IsInactive(ByRef B As Body, ByVal Gravity As Vector2) As Boolean

            ' A running body counts as resting below 2.0 and a disabled body below 0.8.
            Dim InActivitySum As Single = IIf(B.Enabled = True, 2.0F, 0.8F)

            ' Angular velocity is weighted by 50. Speed 1.5 with angular velocity 0.01 sums to
            ' 2.0, which is not below 2.0, so that running body is active.
            Dim InacC As Single = B.LinearVelocity.Length +
                                  B.Force.Length +
                                  System.Math.Abs(B.AngularVelocity * 50I) +
                                  System.Math.Abs(B.Torque)

            Return InacC < InActivitySum
        End Function
    End Class

#End Region

End Namespace
