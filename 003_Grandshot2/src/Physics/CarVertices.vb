' Module that holds the CarShape enum naming the car body outlines.
Namespace Physics
Public Module CarVertices
    Public Enum CarShape
        Square
        Triangle
        BiTriangle
        Shield
        InvShield
        Tractor
    End Enum
End Module
End Namespace
