' Work items for a task queue. Enqueued restarts TaskWatch, and DoWork runs the subclass's work
' between the Working and Done states and then stops the watch, so the elapsed time covers waiting
' plus running.
Namespace Parallel
Public MustInherit Class BaseTask
    Public TaskWatch As New Stopwatch
    Public State As TaskState
    Protected MustOverride Sub InternDoWork()

    Protected Sub New()
    End Sub
    Public Sub DoWork()
        State = TaskState.Working
        ' If this throws, State stays Working and TaskWatch keeps running.
        InternDoWork()
        State = TaskState.Done
        TaskWatch.Stop()
    End Sub
    Public Sub Enqueued()
        TaskWatch.Reset()
        TaskWatch.Start()
    End Sub
End Class
Public Class Task
    Inherits BaseTask
    Private WorkToDo As Action

    Public Sub New(ByVal Work As Action)
        WorkToDo = Work
    End Sub

    Protected Overrides Sub InternDoWork()
        WorkToDo()
    End Sub
End Class
Public Class TaskArgs
    Inherits BaseTask
    Private WorkToDo As GenericAction
    Private Args() As Object

    Public Sub New(ByVal Work As GenericAction, ByVal ParamArray Args() As Object)
        WorkToDo = Work
        Me.Args = Args
    End Sub

    Protected Overrides Sub InternDoWork()
        WorkToDo(Args)
    End Sub
End Class
End Namespace
