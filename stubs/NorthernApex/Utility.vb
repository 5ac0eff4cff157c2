' Stand-in for the maker's NorthernApex.Utility library, which cannot be had.
Imports System.Threading

Namespace Utility

    ''' <summary>
    ''' A thread-safe queue. WaitDequeue is set while items wait.
    ''' </summary>
    Public Class BlockingQueue(Of T)
        Private ReadOnly mItems As New Queue(Of T)
        Private ReadOnly mWaiting As New ManualResetEvent(False)
        Private ReadOnly mTimeout_ms As Integer

        ''' <summary>
        ''' Timeout_ms bounds how long TryEnqueue waits for the queue's lock.
        ''' </summary>
        Public Sub New(Timeout_ms As Integer)
            mTimeout_ms = Timeout_ms
        End Sub

        Public ReadOnly Property WaitDequeue As WaitHandle
            Get
                Return mWaiting
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean
            Get
                SyncLock mItems
                    Return mItems.Count = 0
                End SyncLock
            End Get
        End Property

        Public Function TryEnqueue(Item As T) As Boolean
            If Not Monitor.TryEnter(mItems, mTimeout_ms) Then Return False
            Try
                mItems.Enqueue(Item)
                mWaiting.Set()
            Finally
                Monitor.Exit(mItems)
            End Try
            Return True
        End Function

        Public Function Dequeue() As T
            SyncLock mItems
                Dequeue = mItems.Dequeue()
                If mItems.Count = 0 Then mWaiting.Reset()
            End SyncLock
        End Function
    End Class

End Namespace
