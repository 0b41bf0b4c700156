''' <summary>
''' Holds user-facing text; the {0} in TeamXHasWon receives the team.
''' </summary>
Module Language

    Public TeamXHasWon As String = "Team {0} has won!"

End Module
