' Keeps a grid over the canvas marking cells that are seen from a position or lie inside static
' geometry, and returns the nearest cell that is neither. The constructor fits the cells to the
' canvas and builds the mappers between positions and cells. The first Update lazily builds the
' unreachable mask. Each later call refreshes visibility and picks a target, with a time budget
' set whenever the target changes.
Imports FarseerGames.FarseerPhysics.Collisions
Imports Grandshot2.Math
Imports MathFramework

Namespace Gaming.AI
Public Class FogWar
    Public Grid(,) As Boolean
    Public Unreachable(,) As Boolean
    Public GridMapper As Func(Of Point, Vector2)
    Public PointMapper As Func(Of Vector2, Point)
    Public NearestHiddenPoint As Vector2
    Private UnreachableInited As Boolean = False
    Public Sub New(ByVal CellSize As Vector2, ByVal CanvasSize As Vector2)

        ' Cells are resized so a whole number fills the canvas: a 30-unit cell on an 800-unit
        ' canvas gives 26.67, which rounds to 27 cells of about 29.63 units.
        Dim CellCount = CanvasSize / CellSize
        CellCount.X = System.Math.Round(CellCount.X)
        CellCount.Y = System.Math.Round(CellCount.Y)
        CellSize = CanvasSize / CellCount
        ' PointMapper lets CInt round to the nearest index, while GridMapper returns a cell's
        ' centre, (P + 0.5) times the cell size.
        Init(CInt(CellCount.X), CInt(CellCount.Y), Function(V As Vector2) New Point(CInt(V.X / CellSize.X), CInt(V.Y / CellSize.Y)), Function(P As Point) New Vector2(P.X + 0.5F, P.Y + 0.5F) * CellSize)
    End Sub
    Public Sub Init(ByVal Width As Integer, ByVal Height As Integer, ByVal PointMapper As Func(Of Vector2, Point), ByVal GridMapper As Func(Of Point, Vector2))
        ' ReDim takes upper bounds, so each array is Width by Height and every cell centre lies on
        ' the canvas.
        ReDim Grid(Width - 1, Height - 1)
        ReDim Unreachable(Width - 1, Height - 1)
        Me.PointMapper = PointMapper
        Me.GridMapper = GridMapper
        UnreachableInited = False
    End Sub
    Public Sub InitUnreachable(ByVal Geoms As IEnumerable(Of Geom))

        For Each Geom As Geom In Geoms
            Dim polygon = Geo.ToVector2(Geom.WorldVertices)
            For x As Integer = 0 To Grid.GetLength(0) - 1
                For y As Integer = 0 To Grid.GetLength(1) - 1
                    ' A cell is unreachable when its centre falls inside any geom, and once marked
                    ' it skips later tests.
                    If Not Unreachable(x, y) Then Unreachable(x, y) = Geo.PointInPolygon(GridMapper(New Point(x, y)), polygon)
                Next
            Next
        Next
        UnreachableInited = True
    End Sub
    Private LastNearestPoint As Vector2
    Public MaxTimeToReach As Single
    Public TimeSinceObjetiveChange As Single
    Public Function Update(ByVal dt As Single, ByVal Pos As Vector2, ByVal Enviroment As Game, ByVal Incremental As Boolean) As Vector2

        If Not UnreachableInited Then InitUnreachable(Enviroment.GetStaticGeoms)
        Dim ss As Point = PointMapper(Pos)
        Dim shortest As Single = -1
        For i As Integer = 0 To Grid.GetLength(0) - 1
            For j As Integer = 0 To Grid.GetLength(1) - 1
                ' Incremental passes keep seen cells seen, so the target moves on to new ground.
                If Incremental AndAlso Grid(i, j) Then Continue For
                Dim nvec As Vector2 = GridMapper(New Point(i, j))
                Dim d = Pos - nvec
                Dim dist As Single = d.LengthSquared
                ' A cell counts as seen only within 650 units and when no static geometry lies
                ' between its centre and Pos. Farther cells stay hidden unless unreachable.
                If dist < (650I ^ 2I) Then
                    Grid(i, j) = Unreachable(i, j) OrElse Weapons.GunManager.GetIntersections(nvec, Pos, Enviroment.GetStaticGeoms).Count = 0
                Else
                    Grid(i, j) = Unreachable(i, j)
                End If
                If Not Grid(i, j) Then
                    If (shortest = -1 Or dist < shortest) Then
                        shortest = dist
                        NearestHiddenPoint = nvec
                    End If
                End If
            Next
        Next
        ' With nothing hidden, the grid falls back to the unreachable mask so exploring starts
        ' over, and the previous target is returned.
        If shortest = -1 Then
            For i As Integer = 0 To Grid.GetLength(0) - 1
                For j As Integer = 0 To Grid.GetLength(1) - 1
                    Grid(i, j) = Unreachable(i, j)
                Next
            Next
        End If

        If NearestHiddenPoint <> LastNearestPoint Then
            LastNearestPoint = NearestHiddenPoint
            ' At 0.4 per unit of distance, a target 500 units off gets 200.
            MaxTimeToReach = (Pos - NearestHiddenPoint).Length * 0.4F
        End If
        Return NearestHiddenPoint
    End Function
End Class
End Namespace
