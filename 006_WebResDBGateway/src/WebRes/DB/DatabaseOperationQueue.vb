' Runs queued database work one item at a time on a single background thread owned by a shared
' singleton. Callers add Action delegates, or a function plus a callback, to a shared queue. The
' worker polls that queue in an endless loop, dequeues items in arrival order and invokes each
' one, discarding any exception it throws. Results reach callers only through their callback,
' which runs on the worker thread.
Imports WebRes.DB.Gateway
Imports System.Threading
Namespace Global.WebRes.DB

Public Class DatabaseOperationQueue
    Private ReadOnly databaseQueue As Queue(Of Action)
    Private processingThread As Thread

    ''' <summary>
    ''' The single instance is built during shared initialization, which also starts the worker
    ''' thread.
    ''' </summary>
    Private Shared ReadOnly _instance As New DatabaseOperationQueue()
    Private Sub New()
        databaseQueue = New Queue(Of Action)()
        processingThread = New Thread(AddressOf ProcessOperations)
        processingThread.Start()
    End Sub

    Public Shared ReadOnly Property Instance As DatabaseOperationQueue
        Get
            Return _instance
        End Get
    End Property

    Public Sub EnqueueOperation(operation As Action)
        databaseQueue.Enqueue(operation)
    End Sub

    ''' <summary>
    ''' Checks the count and dequeues without waiting, so the loop keeps spinning while the queue is
    ''' empty.
    ''' </summary>
    Private Sub ProcessOperations()
        While True
            If databaseQueue.Count > 0 Then
                Dim operation = databaseQueue.Dequeue()

                ' Execute the database operation synchronously
                Try
                    operation.Invoke()
                Catch ex As Exception
                End Try
            End If
        End While
    End Sub

    ''' <summary>
    ''' Wraps the function and callback in one Action, so the callback receives the result on the
    ''' worker thread. If the function throws, the callback is skipped and the worker discards the
    ''' exception.
    ''' </summary>
    Public Sub EnqueueOperationWithResult(Of T)(operation As Func(Of T), resultCallback As Action(Of T))
        ' Encapsulate the operation and resultCallback in a lambda expression
        Dim operationWithResult As Action = Sub()
                                                Dim result As T = operation.Invoke()

                                                ' Invoke the resultCallback with the returned result
                                                resultCallback.Invoke(result)
                                            End Sub

        databaseQueue.Enqueue(operationWithResult)
    End Sub

    Private Sub ProcessOperationWithResult(Of T)(operation As Func(Of T), resultCallback As Action(Of T))
        Try
            ' Execute the database operation and get the result
            Dim result As T = operation.Invoke()

            ' Invoke the resultCallback with the returned result
            resultCallback.Invoke(result)
        Catch ex As Exception
        End Try
    End Sub
End Class
End Namespace
