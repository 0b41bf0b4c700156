' Lays a grid of wall and open squares over a world-space canvas and answers path, cover and
' vertical-extent queries. Each query converts world coordinates to grid coordinates with
' PositionMapper, hands the work to a PathOptimizer, and converts the answers back with
' GridMapper. The constructor sizes the grid and installs both mappers through Init. The Optimizer
' field is not set here and must be assigned before any query runs. CalcHash reduces the wall
' layout to one integer by XOR-ing fixed pseudo-random values.
Imports MathFramework

Namespace Gaming.AI
    Public Class Square
        Implements IEquatable(Of Square)

        Public IsWall As Boolean
        Public Position As Point

        Public Sub New(ByVal Pos As Point, ByVal IsWall As Boolean)
            Me.IsWall = IsWall
            Me.Position = Pos
        End Sub

        ''' <summary>
        ''' Equality compares only the grid position and ignores IsWall, so a wall and an open
        ''' square at the same point count as equal.
        ''' </summary>
        Public Function Equals(ByVal other As Square) As Boolean Implements IEquatable(Of Square).Equals
            Return Me.Position = other.Position
        End Function
    End Class
    Public Class FastPathFinder
        Implements IPathfinder
        Implements ICoverQuery
        Implements IMinMaxQuery
        Public Squares As Square(,)
        Public PositionMapper As Func(Of Vector2, Vector2)
        Public GridMapper As Func(Of Vector2, Vector2)
        Public Optimizer As PathOptimizer
        Private LastResult As List(Of Vector2)
        ''' <summary>
        ''' A shared 121 by 21 table of random integers, built once and used by CalcHash for every
        ''' grid.
        ''' </summary>
        Private Shared RandInts As Integer(,) = InitRandInts()
        Private Shared Function InitRandInts() As Integer(,)
            ' The fixed seed gives the same table on each run, so a given wall layout hashes to
            ' the same value across runs.
            Dim R As New Random(123456)
            Dim Result As Integer(,) = New Integer(120, 20) {}
            Dim B(3) As Byte
            For X As Integer = 0 To Result.GetLength(0) - 1
                For Y As Integer = 0 To Result.GetLength(1) - 1
                    R.NextBytes(B)
                    ' Four random bytes become one Int32 that can take any value, negatives
                    ' included.
                    Result(X, Y) = BitConverter.ToInt32(B, 0)
                Next
            Next
            Return Result
        End Function
        Public Shared Function CalcHash(ByVal Squares As Square(,)) As Integer
            Dim Result As Integer
            For X As Integer = 0 To Squares.GetLength(0) - 1
                For Y As Integer = 0 To Squares.GetLength(1) - 1
                    If Squares(X, Y).IsWall Then
                        ' XOR makes the result independent of visiting order. The Mod wraps grids
                        ' larger than the table, so walls at X and X+121 on the same row share an
                        ' entry and cancel each other out.
                        Result = Result Xor RandInts(X Mod RandInts.GetLength(0), Y Mod RandInts.GetLength(1))
                    End If
                Next
            Next
            Return Result
        End Function
        Public Sub New(ByVal CanvasSize As Vector2, ByVal CellSize As Vector2)
            ' Canvas 1000 wide with cells 30 wide gives 33.33, which rounds to 33 columns. The
            ' cell width then becomes 1000/33, about 30.3, so whole cells exactly fill the canvas.
            Dim Nums As Vector2 = CanvasSize / CellSize
            Nums.X = System.Math.Round(Nums.X)
            Nums.Y = System.Math.Round(Nums.Y)
            CellSize = CanvasSize / Nums
            ' Both lambdas capture the adjusted CellSize. The first divides to go from world to
            ' grid, and the second multiplies to go back.
            Init(CInt(Nums.X), CInt(Nums.Y), Function(V) New Vector2(V.X / CellSize.X, V.Y / CellSize.Y), Function(P) P * CellSize)
        End Sub
        Public Sub Init(ByVal Width As Integer, ByVal Height As Integer,
                        ByVal PosMapper As Func(Of Vector2, Vector2), ByVal GridMapper As Func(Of Vector2, Vector2))
            ' Bounds are inclusive, so this gives Width by Height cells. Each starts open, with
            ' Position equal to its index.
            ReDim Me.Squares(Width - 1, Height - 1)
            For X As Integer = 0 To Me.Squares.GetLength(0) - 1
                For Y As Integer = 0 To Me.Squares.GetLength(1) - 1
                    Me.Squares(X, Y) = New Square(New Point(X, Y), False)
                Next
            Next
            Me.PositionMapper = PosMapper
            Me.GridMapper = GridMapper
        End Sub
        Public Sub Optimize()
            Me.Optimizer.Optimize()
        End Sub
        Public Function FindPath(ByVal Origin As Vector2, ByVal Target As Vector2) As List(Of Vector2) Implements IPathfinder.FindPath
            Dim SourcePoint As Vector2 = PositionMapper(Origin)
            Dim TargetPoint As Vector2 = PositionMapper(Target)
            ' The optimizer returns grid-space points. They are split and then mapped back to
            ' world space below.
            LastResult = Optimizer.GetPath(SourcePoint, TargetPoint)
            If Not IsNothing(LastResult) AndAlso LastResult.Count > 0 Then
                LastResult = Optimizer.SplitPath(LastResult)
                For I As Integer = 0 To LastResult.Count - 1
                    LastResult(I) = Me.GridMapper(LastResult(I))
                Next
            Else
                ' A null or empty path falls back to the untransformed Target, so callers always
                ' get at least one waypoint.
                LastResult = New List(Of Vector2)
                LastResult.Add(Target)
            End If
            Return LastResult
        End Function
        Public ReadOnly Property Result() As List(Of Vector2) Implements IPathfinder.Result
            Get
                Return Me.LastResult
            End Get
        End Property
        Public Function GetCoverPoints(ByVal Pos As Vector2, ByVal EnemPos As Vector2) As List(Of Vector2) Implements ICoverQuery.GetCoverPoints
            Dim Result As New List(Of Vector2)(Me.Optimizer.GetCoverPoints(Me.PositionMapper(EnemPos)))
            For I As Integer = 0 To Result.Count - 1
                Result(I) = Me.GridMapper(Result(I))
            Next
            Return Result
        End Function
        Public Sub SupressCoverPoint(ByVal Pos As Vector2, ByVal EnemPos As Vector2) Implements ICoverQuery.SupressCoverPoint
            Dim Position As Vector2 = Me.PositionMapper(EnemPos)
            Dim MyPos As Vector2 = Me.PositionMapper(Pos)
            Dim CP As List(Of Vector2) = Me.Optimizer.GetCoverPoints(Position)
            Dim ToSupress As New List(Of Integer)
            For I As Integer = 0 To CP.Count - 1
                ' 49 is 7 squared, so cover points within 7 grid units of this unit are collected.
                If (CP(I) - MyPos).LengthSquared < 49 Then ToSupress.Add(I)
            Next
            For I As Integer = ToSupress.Count - 1 To 0 Step -1
                CP.RemoveAt(ToSupress(I))
            Next
        End Sub
        Public Function GetMaxY(ByVal Pos As Vector2) As Single Implements IMinMaxQuery.GetMaxY
            Dim Position As Vector2 = Me.PositionMapper(Pos)
            ' CInt rounds to the nearest integer with halves going to even (2.5 becomes 2 and 3.5
            ' becomes 4), not truncation.
            Dim Y As Integer = Me.Optimizer.GetMaxY(CInt(Position.X), CInt(Position.Y))
            ' Only the Y of the mapped point is returned. Position.X just fills the vector.
            Return Me.GridMapper(New Vector2(Position.X, Y)).Y
        End Function
        Public Function GetMinY(ByVal Pos As Vector2) As Single Implements IMinMaxQuery.GetMinY
            Dim Position As Vector2 = Me.PositionMapper(Pos)
            Dim Y As Integer = Me.Optimizer.GetMinY(CInt(Position.X), CInt(Position.Y))
            Return Me.GridMapper(New Vector2(Position.X, Y)).Y
        End Function
    End Class
End Namespace
