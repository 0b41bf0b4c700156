' A sub-game with no rules of its own: it never ends, draws nothing, and ignores updates and
' resets.
Namespace Gaming.Subgames
Public Class EmptySubGame
    Inherits SubGame

    Sub New(ByVal Game As Game)
        MyBase.New(Game)
    End Sub
    Public Overrides Sub GameDraw()

    End Sub
    Public Overrides ReadOnly Property GameEnded() As Boolean
        Get
            ' Returning False means this mode never ends by itself.
            Return False
        End Get
    End Property
    Public Overrides Sub HUDDraw()

    End Sub
    Protected Overrides Sub InternUpdate(ByVal dt As Single)

    End Sub
    Public Overrides Sub Reset()

    End Sub
End Class
End Namespace
