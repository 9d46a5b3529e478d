' Replacement for the maker's library (NorthernApex.Utility), written from SyvoMex's calls: a
' bounded thread-safe queue whose WaitHandle is signalled while items wait.
Imports System.Threading

Namespace Utility
    Public Class BlockingQueue(Of T)
        Private ReadOnly mItems As New Queue(Of T)
        Private ReadOnly mCapacity As Integer
        Private ReadOnly mItemsWaiting As New ManualResetEvent(False)

        Public Sub New(Capacity As Integer)
            mCapacity = Capacity
        End Sub

        Public ReadOnly Property WaitHandle As System.Threading.WaitHandle
            Get
                Return mItemsWaiting
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean
            Get
                SyncLock mItems
                    Return mItems.Count = 0
                End SyncLock
            End Get
        End Property

        ''' <summary>Waits while the queue is full.</summary>
        Public Sub Enqueue(Item As T)
            SyncLock mItems
                Do While mItems.Count >= mCapacity
                    Monitor.Wait(mItems)
                Loop
                mItems.Enqueue(Item)
                mItemsWaiting.Set()
                Monitor.PulseAll(mItems)
            End SyncLock
        End Sub

        ''' <summary>Waits while the queue is empty.</summary>
        Public Function Dequeue() As T
            SyncLock mItems
                Do While mItems.Count = 0
                    Monitor.Wait(mItems)
                Loop
                Dequeue = mItems.Dequeue()
                If mItems.Count = 0 Then mItemsWaiting.Reset()
                Monitor.PulseAll(mItems)
            End SyncLock
        End Function
    End Class
End Namespace
