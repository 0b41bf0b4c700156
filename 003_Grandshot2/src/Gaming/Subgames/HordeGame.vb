' Runs an endless wave mode. When no enemy of the main person's team is left alive, the next wave
' has one more enemy and higher difficulty and AI speed. When the main person dies, the same wave
' is built again. InternUpdate only arms a countdown when a wave ends, and calls AdvanceLevel or
' RepeatLevel once it reaches zero. Both of those go through SetGame, which hands a fresh list of
' creators to Game.ResetPersons, while HUDDraw reads the countdown to flash the level number.
Imports Grandshot2.Math
Imports MathFramework
Imports Grandshot2.Drawer
Imports Grandshot2.Gaming.Creators
Namespace Gaming.Subgames
Public Class HordeGame
    Inherits SubGame
    ''' <summary>
    ''' ActualLevel is the number on screen, and EnemCount is how many enemies SetGame spawns; each
    ''' won wave adds one to it and Reset recounts it.
    ''' </summary>
    Dim ActualLevel As Integer = 1 :Public EnemCount As Integer = 1
    Dim OriginalDificulty As Single
    Public Sub New(ByVal Game As Game)
        MyBase.New(Game)
        OriginalDificulty = Game.Difficulty
    End Sub
    Private Sub AdvanceLevel()
        EnemCount += 1
        ' Growth compounds, so after three won waves difficulty is 1.04^3, about 1.125 times its
        ' earlier value.
        Game.Difficulty *= 1.04
        Game.AISpeed *= 1.025
        SetGame()
    End Sub
    Private Sub SetGame()
        Dim EnemCreators As New List(Of PersonCreator)
        Dim R As New Random
        For i As Integer = 1 To EnemCount
            ' Enemies join team 2 at a random point, scaled by Game.Canvas.Max.
            EnemCreators.Add(New PersonCreator(New Vector2(R.NextDouble, R.NextDouble) * Game.Canvas.Max, 2, ControlType.AI))
        Next
        For Each P As Person In Game.Persons
            If P.IsFriend(Game.MainPerson.Team) And Not P.Index = Game.MainPerson.Index Then
                ' The multiplier stays 1 before its sign is picked, so each ally reappears exactly
                ' 100 units left or right of the main person.
                Dim MultiplierX As Single = 1
                MultiplierX = Geo.Max(MultiplierX, 1)
                If VBMath.Rnd > 0.5 Then MultiplierX = -MultiplierX
                EnemCreators.Add(New PersonCreator(Game.MainPerson.Pos + New Vector2(MultiplierX * 100, 0), P.Team, ControlType.AI))
            End If
        Next
        ' After the reset every person is marked alive, which also brings a dead main person back
        ' for a repeated wave.
        Game.ResetPersons(Game.MainPerson.Index, EnemCreators)
        For Each P As Person In Game.Persons
            P.IsLive = True
        Next
    End Sub
    Private Sub RepeatLevel()
        SetGame()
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
            ' A cleared wave counts as won even if the main person fell in the same update, and
            ' advaceAtNext keeps this check from re-arming during the countdown.
            If MainTeamLeft() Then
                advaceAtNext = True : timeToNextLevel = 5
                ActualLevel += 1 : winner = True
            ElseIf Not Game.MainPerson.IsLive Then
                advaceAtNext = True : timeToNextLevel = 5
                winner = False
            End If
        End If
        If timeToNextLevel > 0 Then
            ' The countdown starts at 5 and drops by dt/60, so with a dt of 1 it lasts 300
            ' updates; the big level number shows while it is between 2 and 4, including at the
            ' start.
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
    Public Overrides Sub Reset()
        EnemCount = 0
        For Each P As Person In Game.Persons
            If Not P.IsFriend(Game.MainPerson.Team) Then EnemCount += 1
        Next
    End Sub
End Class
End Namespace
