Imports MathFramework
Imports Grandshot2.Gaming.AI
Imports Grandshot2.Math

''' <summary>
''' The AI's path and sight grid, built from small wall pictures, and the polygon triangulation.
''' </summary>
Public Class PathTests

    ''' <summary>
    ''' Builds and optimizes a grid from rows of text: # is a wall cell and . an open one.
    ''' </summary>
    Private Shared Function Optimized(ByVal ParamArray Rows() As String) As PathOptimizer
        Dim Squares(Rows(0).Length - 1, Rows.Length - 1) As Square
        For X = 0 To Rows(0).Length - 1
            For Y = 0 To Rows.Length - 1
                Squares(X, Y) = New Square(New System.Drawing.Point(X, Y), Rows(Y)(X) = "#"c)
            Next
        Next
        Dim Optimizer As New PathOptimizer(Squares)
        Optimizer.Optimize()
        Return Optimizer
    End Function

    <Fact>
    Public Sub SquaresJoinAndLinkOnlyWhereTheirCellsTouch()
        ' A row's open run ends at X 2, where the next row's open cell starts.
        Dim Optimizer = Optimized("..#", "##.")
        Assert.Equal(-1, Optimizer.GetSquareIndex(New Vector2(0.5, 1.5)))
        Assert.NotEqual(-1, Optimizer.GetSquareIndex(New Vector2(0.5, 0.5)))
        ' A row of walls parts the two open rows.
        Assert.All(Optimized("..", "##", "..").Squares.Values, Sub(S) Assert.Empty(S.Childs))
        ' The cell at X 0 of the first two rows is one square two cells tall: the way from it to
        ' the right of the second row runs through open cells of the third.
        Optimizer = Optimized(".####", ".#...", ".....")
        Assert.All(Optimizer.GetPath(New Vector2(0.5, 0.5), New Vector2(2.5, 1.5)), Sub(P) Assert.NotEqual(-1, Optimizer.GetSquareIndex(P)))
    End Sub

    <Fact>
    Public Sub WallsRightOfTheLastOpenCellOrInAWholeRowBlockSight()
        Dim Optimizer = Optimized("....", ".###", "....")
        Assert.False(Optimizer.IsVisible(New Vector2(3.5, 0.5), New Vector2(3.5, 2.5)))
        Assert.Contains(New Vector2(3, 2), Optimizer.GetCoverPoints(New Vector2(3, 0)))
        Assert.False(Optimized("..", "##", "..").IsVisible(New Vector2(0.5, 0.5), New Vector2(0.5, 2.5)))
    End Sub

    <Fact>
    Public Sub PathDownAShaftOneCellWideKeepsToItsMiddle()
        Dim Path = Optimized("...", "#.#", "...").GetPath(New Vector2(0.5, 0.5), New Vector2(0.5, 2.5))
        Assert.Contains(New Vector2(1.5, 1.5), Path)
        Assert.DoesNotContain(Path, Function(P) P.Y > 1 AndAlso P.Y < 2 AndAlso P.X <> 1.5F)
    End Sub

    Private Shared Function Area(ByVal Polygon() As Vector2) As Single
        Dim Sum As Single = 0
        For I = 0 To Polygon.Length - 1
            Dim J = (I + 1) Mod Polygon.Length
            Sum += Polygon(I).X * Polygon(J).Y - Polygon(J).X * Polygon(I).Y
        Next
        Return System.Math.Abs(Sum / 2)
    End Function

    ''' <summary>
    ''' The pieces of a concave shape cover exactly its area: none lies outside or overlaps another.
    ''' </summary>
    <Fact>
    Public Sub ConcaveShapesSplitIntoTrianglesInsideThem()
        ' A U lying on its side, open to the right, and a dart whose vertex 3 is reflex.
        For Each Shape In New Vector2()() {
            New Vector2() {New Vector2(10, 0), New Vector2(10, 3), New Vector2(3, 3), New Vector2(3, 7), New Vector2(10, 7), New Vector2(10, 10), New Vector2(0, 10), New Vector2(0, 0)},
            New Vector2() {New Vector2(0, 0), New Vector2(4, 2), New Vector2(0, 4), New Vector2(1, 2)}}
            Assert.Equal(Area(Shape), Geo.Triangulate(Shape).Sum(Function(T) Area(T)), 3)
        Next
    End Sub

End Class
