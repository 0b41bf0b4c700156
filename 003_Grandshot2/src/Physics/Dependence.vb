' Records one Int32 parent and an initially empty list of Int32 children.
Namespace Physics
    Public Class Dependence
        Public Parent As Int32
        Public Childs As New List(Of Int32)
        Sub New(ByVal Parent As Int32)
            Me.Parent = Parent
        End Sub
    End Class
End Namespace
