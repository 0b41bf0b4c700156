' Returns candidate cover points for a position facing an enemy position, and lets one be
' suppressed.
Imports MathFramework
Namespace Gaming.AI
Public Interface ICoverQuery
    Function GetCoverPoints(ByVal Pos As Vector2, ByVal EnemPos As Vector2) As List(Of Vector2)
    Sub SupressCoverPoint(ByVal Pos As Vector2, ByVal EnemPos As Vector2)

End Interface
End Namespace
