' Builds a list of Vector2 points between two positions and exposes a path through the read-only
' Result.
Imports MathFramework
Namespace Gaming.AI
Public Interface IPathfinder
    Function FindPath(ByVal Origin As Vector2, ByVal Target As Vector2) As List(Of Vector2)
    ReadOnly Property Result() As List(Of Vector2)
End Interface
End Namespace
