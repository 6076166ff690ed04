' Runs caller-supplied unstarted tasks with at most a fixed number executing at once, tracking
' pending ones in a shared list and reporting each outcome through the two callbacks.
Imports System.Threading
Imports ImageConversionService.Common

Public Class TaskQueue
    Private ReadOnly semaphore As SemaphoreSlim
    Public Property TaskComplete As Action(Of ProcessDocument)
    Public Property TaskError As Action(Of ProcessDocument, String)
    Public ReadOnly Tasks As New List(Of Task(Of Integer))()

    Public Sub New(cores As Integer)
        ' The count caps concurrent tasks; with 4, a fifth Enqueue waits until one finishes.
        semaphore = New SemaphoreSlim(cores)
    End Sub

    Public Async Function Enqueue(
        d As cDocument,
        log As String,
        task As Task(Of Integer)
    ) As Task
        ' register this queue item
        SyncLock Tasks
            Tasks.Add(task)
        End SyncLock

        ' wait to reserve an available slot
        Await semaphore.WaitAsync()
        Dim result As New ProcessDocument
        Try
            result.Document = d
            ' The task must not have been started yet, or Start throws and the error goes to
            ' TaskError.
            task.Start()
            result.Result = Await task
        Catch ex As Exception
            result.Exception = ex
            TaskError.Invoke(result, log)
        Finally
            ' raise the task complete
            TaskComplete.Invoke(result)
            semaphore.Release()

            ' remove this completed task
            SyncLock Tasks
                Tasks.Remove(task)
            End SyncLock
        End Try
    End Function

    ' busy wait problems for checking all tasks completed
    Public Async Function WaitForAll() As Task
        ' Polls every 500 ms until every enqueued task has been removed in Enqueue's Finally.
        While Tasks.Count > 0
            Await Task.Delay(500)
        End While
    End Function
End Class
