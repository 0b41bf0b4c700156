' Returns a minimum and a maximum Y value for a given position.
Imports MathFramework
Namespace Gaming.AI
Public Interface IMinMaxQuery
    Function GetMinY(ByVal Pos As Vector2) As Single
    Function GetMaxY(ByVal Pos As Vector2) As Single
End Interface

End Namespace
