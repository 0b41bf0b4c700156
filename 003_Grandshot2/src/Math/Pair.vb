' Holds two values of one type T, set together by the constructor.
Namespace Math
Public Structure Pair(Of T)
    Public P1, P2 As T
    Sub New(ByVal P1 As T, ByVal P2 As T)
        Me.P1 = P1
        Me.P2 = P2
    End Sub
End Structure
End Namespace
