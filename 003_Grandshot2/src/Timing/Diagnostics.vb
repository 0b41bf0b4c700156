' Collects frame timing. BeginSomething and EndSomething time one section in seconds and add it to
' a 25-sample averager. EndCounting measures the time since its previous call and derives FPS from
' the averaged frame time. It also sets dT in units of 1/60 s and gives physics, draw and game
' time as fractions of a 1/60 s frame.
Namespace Timing
Public Class Diagnostics
    Public Const AveragerSamples As Integer = 25
    ''' <summary>
    ''' One shared stopwatch, so Begin/End pairs must not nest or overlap.
    ''' </summary>
    Private st As New Stopwatch
    Public FPS As New Math.Averager(AveragerSamples)
    Public PhysicsTime As New Math.Averager(AveragerSamples)
    Public DrawTime As New Math.Averager(AveragerSamples)
    Public GameTime As New Math.Averager(AveragerSamples)
    Public SoundTime As New Math.Averager(AveragerSamples)
    Public AllTime As New Math.Averager(AveragerSamples)
    Public PhysicsPer As Double
    Public DrawPer As Double
    Public GamePer As Double
    Public dT As Single
    Public Sub BeginSomething()
        st.Reset()
        st.Start()
    End Sub

    Public Sub EndSomething(ByVal Variable As Math.Averager)
        st.Stop()
        ' ElapsedTicks divided by Stopwatch.Frequency gives seconds.
        Variable.Update(CSng(st.ElapsedTicks / Stopwatch.Frequency))
    End Sub
    Private TotalStopwatch As New Stopwatch

    Public Sub EndCounting(ByVal Game As Gaming.Game, ByVal Sim As FarseerGames.FarseerPhysics.PhysicsSimulator)

        ' TotalStopwatch is never started before the first call, so that call records zero.
        AllTime.Update(CSng(TotalStopwatch.ElapsedTicks / Stopwatch.Frequency))
        TotalStopwatch.Reset()
        TotalStopwatch.Start()
        Dim Time As Single = AllTime.Average
        FPS.Update(1 / Time)
        ' Example: an average frame of 1/30 s gives dT = (1/30) * 60 = 2, that is two 60 Hz steps.
        dT = Time * 1 * InverseTimeUnit

        ' A PhysicsPer of 0.5 means physics took on average half of a 1/60 s frame.
        PhysicsPer = PhysicsTime.Average / TimeUnit
        DrawPer = DrawTime.Average / TimeUnit
        GamePer = GameTime.Average / TimeUnit
    End Sub

End Class
End Namespace
