Imports MathFramework
Imports FarseerGames.FarseerPhysics
Imports Grandshot2.UI
Imports Grandshot2.Gaming.Weapons

Namespace Gaming.Creators
    Public Class PersonCreator
        Public Position As Vector2
        Public Team As Integer
        Public Control As ControlType
        Public ChangeCamTarget As Boolean
        Public Scale As Single
        Public WalkVelMulti As Single
        Public AISpeed As Single

        ''' <summary>
        ''' The camera moves to a friend after this person dies; scale, walk and AI speed are 1.
        ''' </summary>
        Public Sub New(ByVal Position As Vector2, ByVal Team As Integer, ByVal Control As ControlType)
            Me.New(Position, Team, Control, True, 1, 1, 1)
        End Sub
        Public Sub New(ByVal Position As Vector2, ByVal Team As Integer, ByVal Control As ControlType, ByVal ChangeCamTarget As Boolean, ByVal Scale As Single, ByVal WalkVelMulti As Single, ByVal AISpeed As Single)
            Me.Position = Position
            Me.Team = Team
            Me.Control = Control
            Me.ChangeCamTarget = ChangeCamTarget
            Me.Scale = Scale
            Me.WalkVelMulti = WalkVelMulti
            Me.AISpeed = AISpeed
        End Sub

        Public Function CreatePerson(ByVal Game As Game, ByVal Sim As PhysicsSimulator, ByVal Guns As GunManager, ByVal UI As UIConnection, ByVal Index As Integer) As Person
            Dim P As New Person(Game, Sim, Guns, Position, Team, Scale, Index, UI, Game.AdrenalineMulti)
            P.ControlType = Control
            P.ChangeCamTarget = ChangeCamTarget
            P.WalkVelMulti = WalkVelMulti
            P.AISpeed = AISpeed
            If Control = ControlType.Keyboard Then
                P.Color = Game.MainPersonColor
                AddHandler UI.Mouse.MouseDown, AddressOf P.MouseDown
                AddHandler UI.Mouse.MouseUp, AddressOf P.MouseUp
            Else
                ' Team colours are relative to MainPerson; a team built before it (the third team of
                ' PlayTeamKiller) is never its friend.
                P.Color = If(IsNothing(Game.MainPerson), Game.EnemColor(1), Game.GetTeamColor(Team))
                P.AI = New AI.Personality.FightAI
                P.AI.Init(Position)
                ' Reviving re-arms the person as AI, with the machine gun in slot 3.
                P.Revive(Position)
            End If
            Return P
        End Function
    End Class
End Namespace
