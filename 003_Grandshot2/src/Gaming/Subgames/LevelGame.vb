' Runs an endless level mode. Clearing every enemy of the main person's team raises the level and
' rebuilds the field with stronger AI, and the main person's death restarts the whole game.
' InternUpdate arms a 5-unit countdown on either outcome and acts only when it reaches zero, and
' HUDDraw flashes the level number during that countdown. The constructor captures the starting
' difficulty and AI speed so that Reset can restore them.
Imports Grandshot2.Math
Imports MathFramework
Imports Grandshot2.Drawer
Imports Grandshot2.Gaming.Creators
Namespace Gaming.Subgames
Public Class LevelGame
    Inherits SubGame
    ''' <summary>
    ''' EnemCount is set only by Reset, so every level spawns the same number of enemies and gets
    ''' harder only through difficulty and AI speed.
    ''' </summary>
    Dim ActualLevel As Integer = 1 : Public EnemCount As Integer = 1
    Dim OriginalDificulty, OriginalAISpeed As Single
    Public Sub New(ByVal Game As Game)
        MyBase.New(Game)
        OriginalDificulty = Game.Difficulty
        OriginalAISpeed = Game.AISpeed
    End Sub
    Private Sub AdvanceLevel()
        ' Each level raises difficulty by 20% and AI speed by 10%, so after three advances
        ' difficulty is 1.2^3 = 1.728 times the start.
        Game.Difficulty *= 1.2
        Game.AISpeed *= 1.1
        Dim EnemCreators As New List(Of PersonCreator)
        Dim R As New Random
        For i As Integer = 1 To EnemCount
            EnemCreators.Add(New PersonCreator(New Vector2(R.NextDouble, R.NextDouble) * Game.Canvas.Max, 2, ControlType.AI))
        Next
        For Each P As Person In Game.Persons
            If P.IsFriend(Game.MainPerson.Team) And Not P.Index = Game.MainPerson.Index Then
                ' The multiplier ends between 1 and 2 with a random sign, so allies reappear 100
                ' to 200 units left or right of the main person.
                Dim MultiplierX As Single = VBMath.Rnd() * 2
                MultiplierX = Geo.Max(MultiplierX, 1)
                If VBMath.Rnd > 0.5 Then MultiplierX = -MultiplierX
                EnemCreators.Add(New PersonCreator(Game.MainPerson.Pos + New Vector2(MultiplierX * 100, 0), P.Team, ControlType.AI))
            End If
        Next
        Game.ResetPersons(Game.MainPerson.Index, EnemCreators)
    End Sub
    Private Sub RepeatLevel()
        ' A lost level restarts the whole game through Game.Reset instead of rebuilding the
        ' current level.
        Game.Reset()
    End Sub
    Private Function MainTeamLeft() As Boolean
        Dim MainTeam As Integer = Game.MainPerson.Team
        For Each P As Person In Game.Persons
            If P.IsLive Then
                If Not P.IsFriend(MainTeam) And Not P.Index = Game.MainPerson.Index Then Return False
            End If
        Next
        Return True
    End Function
    Private Function MainTeamDie() As Boolean
        Dim MainTeam As Integer = Game.MainPerson.Team
        For Each P As Person In Game.Persons
            If P.IsLive Then
                If P.IsFriend(Game.MainPerson.Team) Then Return False
            End If
        Next
        Return True
    End Function
    Public Overrides Sub GameDraw()

    End Sub
    Public Overrides ReadOnly Property GameEnded() As Boolean
        Get
            ' An endless mode: the break between levels leads to the next one, and the pause menu's Exit leaves it.
            Return False
        End Get
    End Property
    Public Overrides Sub HUDDraw()
        Drawer.StartPostScreen()
        Dim WH = Drawer.GetScreenSize
        If timeToNextLevel > 2 And timeToNextLevel < 4 Then Drawer.DrawCenteredText(ActualLevel.ToString, New Box(Vector2.Zero, WH), TextType.GameTitle, White)
        Drawer.DrawText(ActualLevel.ToString, Vector2.Zero, TextType.SmallText, White)
        Drawer.StopPostScreen()
    End Sub
    Dim timeToNextLevel As Single = 5 : Dim advaceAtNext As Boolean = False : Dim winner As Boolean
    Protected Overrides Sub InternUpdate(ByVal dt As Single)
        If Not advaceAtNext Then
            ' The advaceAtNext guard stops this check from re-arming during the countdown, and a
            ' cleared level counts as won even if the main person fell in the same update.
            If MainTeamLeft() Then
                advaceAtNext = True : timeToNextLevel = 5
                ActualLevel += 1 : winner = True
            ElseIf Not Game.MainPerson.IsLive Then
                advaceAtNext = True : timeToNextLevel = 5
                winner = False
            End If
        End If
        If timeToNextLevel > 0 Then
            ' With a dt of 1 per update, the countdown from 5 lasts 300 updates, and the level
            ' number is centred on screen while it is between 2 and 4.
            timeToNextLevel -= dt / 60
        Else : timeToNextLevel = 0
            If advaceAtNext Then
                advaceAtNext = False
                If winner Then
                    AdvanceLevel()
                Else : RepeatLevel()
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' The enemy count becomes the number of persons not friendly to the main team, and the game
    ''' goes back to level 1 at the difficulty and AI speed it started with.
    ''' </summary>
    Public Overrides Sub Reset()
        ActualLevel = 1 : Game.Difficulty = OriginalDificulty : Game.AISpeed = OriginalAISpeed
        EnemCount = 0
        For Each P As Person In Game.Persons
            If Not P.IsFriend(Game.MainPerson.Team) Then EnemCount += 1
        Next
    End Sub
End Class
End Namespace
