Imports OpenTK

''' <summary>
''' The program's window: the game draws on an OpenGL control, one frame per timer tick.
''' </summary>
Public Class MainForm
    Inherits Form

    WithEvents GL1 As New GLControl(New OpenTK.Graphics.GraphicsMode(32, 24, 0, 0))
    WithEvents FrameTimer As New Timer With {.Interval = 15}
    Public Implementer As GameImplementer
    Dim SlowTime As Boolean

    Public Sub New()
        Text = "Grandshot 2"
        ClientSize = New Size(1024, 768)
        GL1.Dock = DockStyle.Fill
        Controls.Add(GL1)
        ' The control makes its GL context in its window procedure, where a failure doesn't reach the
        ' caller: until setup is done, it goes to the setup log.
        AddHandler Application.ThreadException, AddressOf LogSetupError
    End Sub

    Private Sub LogSetupError(ByVal sender As Object, ByVal e As Threading.ThreadExceptionEventArgs)
        GameImplementer.Log("Generic error: " & e.Exception.Message)
    End Sub

    ''' <summary>
    ''' The control's GL context is current from its creation; a failed setup shows its log.
    ''' </summary>
    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Implementer = New GameImplementer(Me, GL1)
        RemoveHandler Application.ThreadException, AddressOf LogSetupError
        If Implementer.Game Is Nothing Then
            ' A control with no GL context would try to make one again on every paint.
            GL1.Dispose()
            Dim Dialog As New LogDialog
            Dialog.TextBox1.Text = GameImplementer.MemoryLog.ToString()
            Dialog.ShowDialog(Me)
            BeginInvoke(New MethodInvoker(AddressOf Close))
            Return
        End If
        GL1.Focus()
        FrameTimer.Start()
    End Sub

    Private Sub FrameTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles FrameTimer.Tick
        Implementer.Update()
        If Implementer.Game.ExitGameFlag Then
            Close()
            Return
        End If
        FollowSlowTime()
        GL1.Invalidate()
    End Sub

    ''' <summary>
    ''' The reverb follows the main person's bullet time while a match runs.
    ''' </summary>
    Private Sub FollowSlowTime()
        Dim Manager = Implementer.Game
        Dim Slow = Manager.State = Grandshot2.Manager.GameState.Playing AndAlso Manager.Game.MainPerson.OnBulletTime
        If Slow <> SlowTime Then
            SlowTime = Slow
            If Slow Then Implementer.SetReverbSlowtime() Else Implementer.SetReverbDefault()
        End If
    End Sub

    Private Sub GL1_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles GL1.Paint
        If Implementer Is Nothing OrElse Implementer.Game Is Nothing Then Return
        GL1.MakeCurrent()
        Implementer.Draw()
        GL1.SwapBuffers()
    End Sub

    Private Sub GL1_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles GL1.Resize
        If Implementer Is Nothing OrElse Implementer.Game Is Nothing Then Return
        GL1.MakeCurrent()
        Implementer.Drawer.G.Resize(GL1.Width, GL1.Height)
        Implementer.Game.InformResize(New MathFramework.Vector2(GL1.Width, GL1.Height))
    End Sub

    ''' <summary>
    ''' Without this the arrow keys never reach the form's key events.
    ''' </summary>
    Private Sub GL1_PreviewKeyDown(ByVal sender As Object, ByVal e As PreviewKeyDownEventArgs) Handles GL1.PreviewKeyDown
        e.IsInputKey = True
    End Sub

    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        FrameTimer.Stop()
        If Implementer Is Nothing OrElse Implementer.Game Is Nothing Then Return
        Implementer.Sound.StopAll()
        Implementer.Game.Close()
    End Sub
End Class
