''' <summary>
''' Tracks one unit of work running on a thread, and lets other threads ask it to cancel or pause
''' and then wait until it complies. The worker calls StartWorking first, which records its thread
''' and resets the cancel and pause flags. It then polls IsCanceled and IsPausing, and calls
''' FinishWorking at the end. The waiting methods spin with Sleep(0) on IsWorking, which clears the
''' working flag itself if the recorded thread has died, so a worker that exits without
''' FinishWorking does not hang its waiters. A shared lock object guards the flag changes.
''' </summary>
Public Class ThreadState

    Private cancelingThread As Threading.Thread
    Private lIsCanceled As Boolean
    Private lIsWorking As Boolean
    Private lockingObject As New Object
    Private lThread As Threading.Thread


    Public ReadOnly Property IsCanceled As Boolean
        Get
            Return lIsCanceled
        End Get
    End Property


    Public ReadOnly Property IsWorking As Boolean
        Get
            ' If the recorded thread has ended without calling FinishWorking, the state is cleared
            ' here so that spinning waiters stop.
            If lIsWorking AndAlso Not lThread.IsAlive Then FinishWorking()

            Return lIsWorking
        End Get
    End Property

    Public ReadOnly Property Thread As Threading.Thread
        Get
            Return lThread
        End Get
    End Property

    Public Overridable Sub Cancel()
        ' A cancel requested while not working is ignored, and StartWorking would reset the flag
        ' anyway.
        If lIsWorking Then lIsCanceled = True
    End Sub

    Public Function CancelAndRestart() As Boolean
        If IsWorking Then
            SyncLock lockingObject
                ' Only the first caller to request cancellation goes on; a concurrent second
                ' caller gets False and does not restart the work.
                If cancelingThread Is Nothing Then
                    cancelingThread = Threading.Thread.CurrentThread
                Else
                    Return False
                End If
            End SyncLock

            lIsCanceled = True

            Do While IsWorking
                Threading.Thread.Sleep(0)
            Loop
        End If

        ' StartWorking records the current thread, so after a restart the tracked thread is the
        ' caller of this method.
        StartWorking()

        Return True
    End Function

    Public Function CancelAndWait() As Boolean
        Return CancelAndWait(-1, False, False)
    End Function

    Public Function CancelAndWait(millisecondsTimeout As Integer, abortThread As Boolean, ByRef reachedTimeout As Boolean) As Boolean
        If IsWorking Then
            If cancelingThread Is Nothing Then
                cancelingThread = Threading.Thread.CurrentThread
            Else
                Return False
            End If

            lIsCanceled = True

            ' A timeout of zero or less, such as the -1 passed by the overload without arguments,
            ' waits with no limit.
            If millisecondsTimeout > 0 Then
                Dim canceledDate = Date.Now

                Do While IsWorking AndAlso
                (Date.Now - canceledDate).TotalMilliseconds < millisecondsTimeout

                    Threading.Thread.Sleep(0)
                Loop

                ' Still working when the time runs out: the state is marked finished anyway. For
                ' example, with 500 the caller returns after about 500 ms with reachedTimeout
                ' True; otherwise reachedTimeout is left unchanged.
                If lIsWorking Then
                    If abortThread Then lThread.Abort()

                    FinishWorking()
                    reachedTimeout = True
                End If
            Else
                Do While IsWorking
                    Threading.Thread.Sleep(0)
                Loop
            End If
        End If

        Return True
    End Function

    Public Overridable Sub FinishWorking()
        SyncLock lockingObject
            lIsWorking = False
        End SyncLock
    End Sub

    Public Overridable Sub StartWorking()
        SyncLock lockingObject
            If lIsWorking Then
                Throw New Exception("Calling the " &
                                    "ThreadState.StartWorking method is not " &
                                    "allowed when ThreadState.IsWorking is " &
                                    "set to already True.")
            End If

            lIsWorking = True

            lIsCanceled = False
            lIsPausing = False
            lIsPaused = False
            ' Starting new work forgets every thread that had requested a pause.
            pausingThreads.Clear()

            cancelingThread = Nothing
            lThread = Threading.Thread.CurrentThread
        End SyncLock
    End Sub


    Private lIsPaused As Boolean
    Private lIsPausing As Boolean
    Private pausingThreads As New UniqueList(Of Threading.Thread)


    Public ReadOnly Property IsPaused As Boolean
        Get
            Return lIsPaused
        End Get
    End Property


    Public ReadOnly Property IsPausing As Boolean
        Get
            Return lIsPausing
        End Get
    End Property

    ''' <summary>
    ''' Called by the worker once it sees IsPausing; it blocks the worker until Unpause clears the
    ''' paused flag.
    ''' </summary>
    Public Sub CommitPause()
        SyncLock lockingObject
            lIsPaused = True
            lIsPausing = False
        End SyncLock

        Do While lIsPaused
            Threading.Thread.Sleep(0)
        Loop
    End Sub

    Public Sub Pause()
        SyncLock lockingObject
            pausingThreads.Add(Threading.Thread.CurrentThread)

            ' If the work is already paused, the caller is only registered and returns without
            ' waiting; the lock is released on exit.
            If lIsPaused Then Exit Sub

            lIsPausing = True
        End SyncLock

        ' Waits until the worker commits the pause or stops working.
        Do While IsWorking AndAlso Not lIsPaused
            Threading.Thread.Sleep(0)
        Loop
    End Sub

    Public Sub Unpause()
        SyncLock lockingObject
            pausingThreads.Remove(Threading.Thread.CurrentThread)

            lIsPausing = False
            ' The pause stays in effect while pausingThreads still holds any thread, so each
            ' pausing thread must call Unpause before the worker resumes.
            lIsPaused = (pausingThreads.Count > 0)
        End SyncLock
    End Sub

End Class
