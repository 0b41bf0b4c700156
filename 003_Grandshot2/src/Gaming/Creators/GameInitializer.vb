' Stores the canvas, aspect ratio, UI link and drawer needed to build a Game, and creates a game
' on request with a copy of itself attached as its initializer.
Imports Grandshot2.Gaming.Dialog
Imports Grandshot2.Math
Imports FarseerGames.FarseerPhysics.Factories
Imports FarseerGames.FarseerPhysics
Imports MathFramework
Imports FarseerGames.FarseerPhysics.Common.Decomposition
Imports FarseerGames.FarseerPhysics.Mathematics
Imports FarseerGames.FarseerPhysics.Dynamics
Imports Grandshot2.UI
Imports Grandshot2.Physics
Imports Grandshot2.Sound
Imports Grandshot2.Parallel

Namespace Gaming.Creators
    Public Structure GameInitializer
        Public Canvas As Box
        Public AspectRatio As Single
        Public UI As UIConnection
        Public SoundCreator As SoundCreator
        Public Drawer As Drawer

        Public Sub New(ByVal Canvas As Box, ByVal AspectRatio As Single, ByVal UI As UIConnection, ByVal Drawer As Drawer)
            Me.Canvas = Canvas
            Me.AspectRatio = AspectRatio
            Me.UI = UI
            Me.Drawer = Drawer
        End Sub
        Public Function Create(ByVal Sound As Sound.SoundManager, ByVal TaskManager As TaskManager) As Game
            ' Falls back to an EmptySoundCreator when none was set. This happens before Me is
            ' assigned to Initializer, so the copy the game holds carries the fallback.
            If IsNothing(SoundCreator) Then
                SoundCreator = New EmptySoundCreator()
            End If
            Dim t = New Game(Canvas, AspectRatio, Me.UI, Drawer, Sound, TaskManager)
            t.Initializer = Me
            Return t
        End Function
    End Structure

End Namespace
