' Stand-in for the outside NorthernApex library's threading helpers: a worker-thread base class
' and a queue that a thread can wait on.
Imports System.Threading

Namespace NorthernApex.Threading

    Public MustInherit Class ThreadManager

        Private mThread As Thread
        Private ReadOnly mStopEvent As New ManualResetEvent(False)

        Protected ReadOnly Property StopEvent As ManualResetEvent
            Get
                Return mStopEvent
            End Get
        End Property

        Public Overridable ReadOnly Property Name As String
            Get
                Return Me.GetType().Name
            End Get
        End Property

        ''' <summary>
        ''' True while the worker thread runs.
        ''' </summary>
        Public Overridable ReadOnly Property Enabled As Boolean
            Get
                Return mThread IsNot Nothing AndAlso mThread.IsAlive
            End Get
        End Property

        Protected MustOverride Sub ThreadMain()

        ''' <summary>
        ''' Starts the worker thread; does nothing while it already runs.
        ''' </summary>
        Public Sub Start()
            If mThread IsNot Nothing AndAlso mThread.IsAlive Then Return
            mStopEvent.Reset()
            mThread = New Thread(AddressOf ThreadMain) With {.IsBackground = True, .Name = Name}
            mThread.Start()
        End Sub

        ''' <summary>
        ''' Signals the thread to stop and waits up to Timeout_ms for it to end.
        ''' </summary>
        Public Function [Stop](ByVal Timeout_ms As Integer) As Boolean
            mStopEvent.Set()
            If mThread Is Nothing Then Return True
            Return mThread.Join(Timeout_ms)
        End Function

    End Class

    Public Class BlockingQueue(Of T)

        Private ReadOnly mItems As New Queue(Of T)
        Private ReadOnly mNotEmpty As New ManualResetEvent(False)

        ''' <summary>
        ''' Signalled while the queue holds an item.
        ''' </summary>
        Public ReadOnly Property WaitHandle As WaitHandle
            Get
                Return mNotEmpty
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean
            Get
                SyncLock mItems
                    Return mItems.Count = 0
                End SyncLock
            End Get
        End Property

        Public Sub Enqueue(ByVal item As T)
            SyncLock mItems
                mItems.Enqueue(item)
                mNotEmpty.Set()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Takes the oldest item, waiting for one while the queue is empty.
        ''' </summary>
        Public Function Dequeue() As T
            Do
                SyncLock mItems
                    If mItems.Count > 0 Then
                        Dim item As T = mItems.Dequeue()
                        If mItems.Count = 0 Then mNotEmpty.Reset()
                        Return item
                    End If
                End SyncLock
                mNotEmpty.WaitOne()
            Loop
        End Function

    End Class

End Namespace
