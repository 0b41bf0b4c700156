Imports System.Threading

Namespace Parallel
''' <summary>
''' Holds the task queue. Subclasses decide when queued tasks run; the base EnqueueTask only queues.
''' </summary>
Public MustInherit Class TaskManager
    Public Tasks As New Queue(Of BaseTask) 'Cola de procesos
    Protected SyncObject As New Object 'Guarda la cola y el contador de errores
    Public TaskManagerErrors As Integer 'Errores que se pueden producir al encolar

    Protected Sub New()
    End Sub
    Public Overridable Sub EnqueueTask(ByVal Task As BaseTask) 'Encola una tarea
        ' Restarts the task's stopwatch so its time counts from enqueuing.
        Task.Enqueued()
        Try
            SyncLock SyncObject
                Tasks.Enqueue(Task)
            End SyncLock
        Catch ex As Exception
            SyncLock SyncObject
                TaskManagerErrors += 1
            End SyncLock
        End Try
    End Sub
    Public Overridable Sub Close() 'Cierra el TaskManager (Cuando se deje de usar)
    End Sub
End Class
''' <summary>
''' Runs each task at once on the calling thread, so nothing reaches the queue.
''' </summary>
Public Class EmptyTaskManager
    Inherits TaskManager

    Public Overrides Sub EnqueueTask(ByVal Task As BaseTask)
        Task.Enqueued()
        Task.DoWork()
    End Sub
End Class
Public Class SingleTaskManager
    Inherits TaskManager

    Public Thread As New Thread(AddressOf ThreadLoop) 'Hilo
    Private ThreadStarted As Boolean = False 'Para evitar crear mas de 1 hilo
    Private _Close As Boolean 'Para indicar al hilo que se cierre

    Public Overrides Sub EnqueueTask(ByVal Task As BaseTask)
        MyBase.EnqueueTask(Task)
        ' The worker thread is started by the first enqueue.
        If ThreadStarted = False Then
            ThreadStarted = True
            Thread.Start()
        End If
    End Sub
    Public Overrides Sub Close()
        _Close = True
    End Sub
    Private Sub ThreadLoop() 'Rutina de procesamiento
        While True
            While Tasks.Count
                Dim Task As BaseTask
                SyncLock SyncObject
                    Task = Tasks.Dequeue
                End SyncLock
                If IsNothing(Task) = False Then Task.DoWork()
                ' Close is checked after each task, so tasks still queued after Close are left
                ' unrun.
                If _Close = True Then GoTo CloseNow
            End While
CloseNow:
            If _Close = True Then Exit While
            ' When the queue is empty the thread polls every 60 ms.
            Thread.Sleep(60)
        End While
    End Sub
End Class
End Namespace
