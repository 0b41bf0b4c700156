' Runs a team kill race in which a team's score is its members' kills times that team's
' multiplier. The first team in Teams to reach WinningPoints wins and ends the game. Each update
' checks for a winner, revives persons dead for at least RespawnTime at spawn slots on either
' side, and clears each AI's positional defence. Teams stays empty until Reset fills it from the
' current persons, so no team can score or appear on the scoreboard before then.
Imports Grandshot2.Math
Imports MathFramework
Imports Grandshot2.Drawer
Namespace Gaming.Subgames
Public Class KillerGame
    Inherits SubGame
    Public RespawnTime As Single = 5
    Public WinningPoints As Integer = 25
    Dim TeamMultipliers As New Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Adds or overwrites the multiplier; teams never set here score with a multiplier of 1.
    ''' </summary>
    Public Sub SetTeamMultiplier(ByVal Team As Integer, ByVal Multiplier As Integer)
        If Not TeamMultipliers.ContainsKey(Team) Then
            TeamMultipliers.Add(Team, Multiplier)
        Else : TeamMultipliers(Team) = Multiplier
        End If
    End Sub
    Private Function GetTeamMultiplier(ByVal Team As Integer) As Integer
        If TeamMultipliers.ContainsKey(Team) Then Return TeamMultipliers(Team)
        Return 1
    End Function
    Public Teams As New List(Of Integer)
    Default Public ReadOnly Property TeamPoints(ByVal Team As Integer) As Integer
        Get
            Dim MainTeamPoints As Integer = 0
            For Each P As Person In Game.Persons
                If P.IsFriend(Team) Then
                    ' The multiplier applies per member, so members with 3 and 4 kills on a team
                    ' with multiplier 2 score 14.
                    MainTeamPoints += P.Stats.Killings * GetTeamMultiplier(Team)
                End If
            Next
            Return MainTeamPoints
        End Get
    End Property
    Private Sub DrawTeamPoints()
        Dim TeamPoinsList As New List(Of Pair(Of Integer))
        For Each Team As Integer In Teams
            TeamPoinsList.Add(New Pair(Of Integer)(Team, TeamPoints(Team)))
        Next
        ' Sorts by points in descending order, so the leading team's row is drawn at the top.
        TeamPoinsList.Sort(Function(A, B) B.B - A.B)
        Dim WH = Drawer.GetScreenSize
        ' Rows are 20 tall starting at y 100, and two 80-wide cells with a 1-unit gap start 170
        ' left of the screen's right edge.
        Dim LeftTop As New Vector2(WH.X - 160 - 10, 100), Height As Single = 20, Alpha As Single = 0.3
        Dim RectLeft = New Box(LeftTop.X, LeftTop.Y + 1, 80, Height - 2)
        Dim RectRight = New Box(LeftTop.X + RectLeft.Width + 1, RectLeft.Y, 80, RectLeft.Height)
        For Each Team As Pair(Of Integer) In TeamPoinsList
            Dim C As New Vector4(Game.GetTeamColor(Team.A), Alpha), Text As String = "Enem's"
            ' Any team allied with the main person gets the friend label and colour, and the
            ' others use their own team colour.
            If Game.MainPerson.IsFriend(Team.A) Then C = New Vector4(Game.FriendColor, Alpha) : Text = "Friend's"
            C.W = Alpha
            Drawer.FillRectangle(Box.Union(RectLeft, RectRight), C)
            Drawer.DrawCenteredText(Text, RectLeft, TextType.SmallText, White)
            Dim StrP As String = Team.B
            Drawer.DrawCenteredText(StrP, RectRight, TextType.SmallText, White)
            LeftTop.Y += Height
            RectLeft.Y += Height
            RectRight.Y += Height
        Next
    End Sub
    Public Sub New(ByVal Game As Game)
        MyBase.New(Game)
    End Sub
    Dim RespawnPos1, RespawnPos2 As Integer
    Private Sub UpdateRespawn()
        For Each P As Person In Game.Persons
            If Not P.IsLive Then
                If P.TimeDead >= RespawnTime Then
                    Dim RespPos As Vector2
                    If VBMath.Rnd() > 0.5 Then
                        ' Each side's slots are 50 apart on a line at 80% of canvas height,
                        ' counted from the left edge or from the right edge.
                        Dim XRespawn = RespawnPos1 * 50
                        RespawnPos1 += 1
                        RespPos = New Vector2(XRespawn, Game.Canvas.Height * 0.8)
                    Else
                        Dim XRespawn = RespawnPos2 * 50
                        RespawnPos2 += 1
                        RespPos = New Vector2(Game.Canvas.Width - XRespawn, Game.Canvas.Height * 0.8)
                    End If
                    P.Revive(RespPos)
                End If
                ' After slot 7 is used, the counter reaches 8 and wraps to 0, which gives eight
                ' slots per side at 0 to 350 from the edge.
                If RespawnPos1 > 7 Then RespawnPos1 = 0
                If RespawnPos2 > 7 Then RespawnPos2 = 0
            End If
        Next
    End Sub
    Private WinnerTeam As Integer = -1
    Private Sub UpdatePointing()
        ' A winner, once found, is kept, and if several teams pass the target together, the one
        ' earlier in Teams wins.
        If WinnerTeam = -1 Then
            For Each Team As Integer In Teams
                If TeamPoints(Team) >= WinningPoints Then WinnerTeam = Team : Exit For
            Next
        End If
    End Sub

    Public Overrides Sub HUDDraw()
        Drawer.StartPostScreen()
        DrawTeamPoints()
        ' While no team has won, the clock shows the main person's remaining respawn wait, clamped
        ' at 0.
        If Not Game.MainPerson.IsLive And WinnerTeam = -1 Then DrawRespawnClock(Geo.Max(RespawnTime - Game.MainPerson.TimeDead, 0))
        If Not WinnerTeam = -1 Then DrawWiningRect(String.Format(Language.TeamXHasWon, WinnerTeam))
        Drawer.StopPostScreen()
    End Sub
    Protected Overrides Sub InternUpdate(ByVal dt As Single)
        UpdatePointing()
        UpdateRespawn()
        For Each P As Person In Game.Persons
            P.AI.PositionalDefence = Nothing
        Next
    End Sub
    Public Overrides Sub Reset()
        WinnerTeam = -1
        Teams.Clear()
        For Each P As Person In Game.Persons
            If Not Teams.Contains(P.Team) Then Teams.Add(P.Team)
        Next
    End Sub
    Public Overrides Sub GameDraw()

    End Sub
    Public Overrides ReadOnly Property GameEnded() As Boolean
        Get
            Return Not WinnerTeam = -1
        End Get
    End Property
End Class
End Namespace
