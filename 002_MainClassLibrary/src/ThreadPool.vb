' Runs a fixed set of tasks in parallel, each on its own dedicated thread that stays alive between
' runs. Tasks are added while the pool is NotStarted; the first RunAll starts one Wait loop per
' task, and each RunAll call switches status to Running, sets every task's start flag and spins
' until all flags have cleared. Worker threads and RunAll coordinate through the shared lStatus
' value and the per-task TaskState flags, and Stop sets Stopped so every Wait loop ends.
' ThreadInWaiting applies the same scheme to one thread, and TaskArgsIndexRange with the factory
' methods splits an index range across tasks.
Imports System.Threading
Public Class ThreadPool
    Implements IEnumerable(Of ThreadPool.TaskArgs)

#Region "Public events and delegates"
    Public Delegate Sub TaskDelegate(ByVal args As TaskArgs)
    Public Delegate Sub TasksCompleteCallback(ByVal tp As ThreadPool)
#End Region

#Region "Private class members"
    Private callback As TasksCompleteCallback
    Private lStatus As StatusEnum
    Private lTasks As New List(Of TaskArgs)({})
    ''' <summary>
    ''' Records which thread runs which task as RunAll creates them; taskStates holds one start flag
    ''' per TaskArgs instance.
    ''' </summary>
    Private tasksByThread As New Dictionary(Of Thread, TaskArgs)
    Private taskStates As New Dictionary(Of TaskArgs, TaskState)
    Private statusLock As New Object
#End Region

#Region "TaskState class"
    Private Class TaskState
        ''' <summary>
        ''' Set by the starting side and cleared by the worker only after the task delegate returns,
        ''' so a cleared flag means that run is finished.
        ''' </summary>
        Friend signaledToStart As Boolean
    End Class
#End Region

#Region "TaskArgs class and related properties and methods"
    Public Class TaskArgs
        Private lTaskDelegate As TaskDelegate
        Private lID As Integer

        Public ReadOnly Property ID As Integer
            Get
                Return lID
            End Get
        End Property

        Public ReadOnly Property TaskDelegate As TaskDelegate
            Get
                Return lTaskDelegate
            End Get
        End Property

        Public Sub New(ByVal taskDelegate As TaskDelegate, ByVal id As Integer)
            lTaskDelegate = taskDelegate
            lID = id
        End Sub
    End Class

    Public Class TaskArgsIndexRange
        Inherits TaskArgs

        Private lArgs As Object
        Private lIndex0, lIndex1 As Integer

        Public Property Args As Object
            Get
                Return lArgs
            End Get
            Set(ByVal value As Object)
                lArgs = value
            End Set
        End Property

        Public ReadOnly Property Index0 As Integer
            Get
                Return lIndex0
            End Get
        End Property

        Public ReadOnly Property Index1 As Integer
            Get
                Return lIndex1
            End Get
        End Property

        ''' <summary>
        ''' Re-splits taskCount indices across the pool's existing tasks in list order, assigning
        ''' inclusive ranges; every task must be a TaskArgsIndexRange or the loop's cast throws. For
        ''' taskCount 10 and 3 tasks, partTaskCount is 3 and the remainder 1 goes to the last task:
        ''' 0-2, 3-5, 6-9.
        ''' </summary>
        Public Shared Sub SetIndices(ByVal taskCount As Integer, ByVal tp As ThreadPool)
            Dim threadCount As Integer = tp.lTasks.Count
            ' When taskCount is below the task count the floor is 0, so every task but the last
            ' gets Index1 = Index0 - 1; with 2 indices over 3 tasks the last covers 0-1.
            Dim partTaskCount As Integer = Math.Floor(CSng(taskCount) / CSng(threadCount))
            Dim remainderTasks As Integer = taskCount - partTaskCount * threadCount
            Dim index0 As Integer = 0, i As Integer
            For Each t As TaskArgsIndexRange In tp.lTasks
                t.lIndex0 = index0
                t.lIndex1 = index0 + partTaskCount - 1
                If i = threadCount - 1 Then
                    t.lIndex1 += remainderTasks
                End If
                index0 += partTaskCount
                i += 1
            Next
        End Sub

        Public Sub New(ByVal taskDelegate As TaskDelegate, ByVal id As Integer,
                       ByVal index0 As Integer, ByVal index1 As Integer, ByVal args As Object)
            MyBase.New(taskDelegate, id)
            lIndex0 = index0
            lIndex1 = index1
            lArgs = args
        End Sub

        Public Overrides Function ToString() As String
            Return "TaskArgs " & lIndex0.ToString & ":" & lIndex1.ToString
        End Function
    End Class
#End Region

#Region "StatusEnum enum"
    Public Enum StatusEnum
        NotStarted
        Waiting
        Running
        Stopped
    End Enum
#End Region

#Region "Public properties"
    Public ReadOnly Property Item(ByVal index As Integer) As TaskArgs
        Get
            Return lTasks(index)
        End Get
    End Property

    Public ReadOnly Property Status As StatusEnum
        Get
            Return lStatus
        End Get
    End Property

    Public ReadOnly Property Tasks As ReadOnlyList(Of TaskArgs)
        Get
            Return lTasks.ReadOnlyList
        End Get
    End Property
#End Region

#Region "Public methods"
    Public Sub Add(ByVal t As TaskArgs)
        ' Tasks can only be added before the first RunAll; adding the same TaskArgs instance twice
        ' makes taskStates.Add throw, since states are keyed by instance.
        If lStatus <> StatusEnum.NotStarted Then
            Throw New Exception("Can't add a task if started already.")
        Else
            lTasks.Add(t, False)
            taskStates.Add(t, New TaskState)
        End If
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of TaskArgs) Implements IEnumerable(Of TaskArgs).GetEnumerator
        Return lTasks.GetEnumerator
    End Function

    Public Function GetEnumerator1() As System.Collections.IEnumerator Implements IEnumerable.GetEnumerator
        Return lTasks.GetEnumerator
    End Function

    Public Shared Function GetThreadPoolGivenTaskCount(ByVal taskDelegate As TaskDelegate, ByVal taskCount As Integer,
                                                       ByVal threadCount As Integer) As ThreadPool
        Return GetThreadPoolGivenTaskCount(taskDelegate, taskCount, threadCount, Nothing)
    End Function

    ''' <summary>
    ''' Builds threadCount tasks with IDs 0 to threadCount - 1, the same args object for all, and
    ''' inclusive ranges that together cover 0 to taskCount - 1; 7 indices on 2 threads give 0-2 and
    ''' 3-6.
    ''' </summary>
    Public Shared Function GetThreadPoolGivenTaskCount(ByVal taskDelegate As TaskDelegate, ByVal taskCount As Integer,
                                                       ByVal threadCount As Integer, ByVal args As Object) As ThreadPool
        Dim tp As New ThreadPool
        Dim partTaskCount As Integer = Math.Floor(CSng(taskCount) / CSng(threadCount))
        Dim remainderTasks As Integer = taskCount - partTaskCount * threadCount
        Dim index0 As Integer = 0
        For i = 0 To threadCount - 1
            If i = threadCount - 1 Then
                tp.Add(New TaskArgsIndexRange(taskDelegate, i, index0, index0 + partTaskCount - 1 + remainderTasks, args))
            Else
                tp.Add(New TaskArgsIndexRange(taskDelegate, i, index0, index0 + partTaskCount - 1, args))
            End If
            index0 += partTaskCount
        Next
        Return tp
    End Function

    Public Sub [Stop]()
        SyncLock statusLock
            lStatus = StatusEnum.Stopped
        End SyncLock
    End Sub

    Public Sub RunAll()
        ' The first call creates and starts the worker threads; a later call from Waiting reuses
        ' them, and a call in any other status throws.
        If lStatus = StatusEnum.NotStarted Then
            lStatus = StatusEnum.Waiting
            For Each t In lTasks
                Dim thread As New Thread(AddressOf Wait)
                tasksByThread.Add(thread, t)
                thread.Start(t)
            Next
        ElseIf lStatus <> StatusEnum.Waiting Then
            Throw New Exception("Can't call RunAll method while already running.")
        End If
        ' Status becomes Running before the flags are set, and a worker starts only once it sees
        ' both.
        lStatus = StatusEnum.Running
        For Each taskState In taskStates.Values
            taskState.signaledToStart = True
        Next
        ' Each flag clears only after its delegate returns, so this spin is the wait for
        ' completion, unless Stop ends it early.
        For Each taskState In taskStates.Values
            While taskState.signaledToStart AndAlso lStatus <> StatusEnum.Stopped
                Thread.Sleep(0)
            End While
        Next
        SyncLock statusLock
            ' Returns to Waiting only if Stop has not set Stopped meanwhile, so the next RunAll
            ' can reuse the threads while a stop is never undone.
            If lStatus = StatusEnum.Running Then
                lStatus = StatusEnum.Waiting
            End If
        End SyncLock
    End Sub

    Public Sub RunAll(ByVal callback As TasksCompleteCallback)
        ' Runs the blocking RunAll on a new thread and invokes the callback there once all flags
        ' have cleared or Stop has ended the wait.
        Me.callback = callback
        Dim t As New Thread(AddressOf RunAllAsync)
        t.Start()
    End Sub
#End Region

#Region "Private methods"
    Private Sub RunAllAsync()
        RunAll()
        If callback IsNot Nothing Then
            callback.Invoke(Me)
        End If
    End Sub

    Private Sub Wait(ByVal ta As TaskArgs)
        Dim taskState As TaskState = taskStates(ta)
        ' Yields each pass and runs the delegate once per start signal; the loop continues until
        ' Stopped, so the thread waits for the next RunAll instead of exiting.
        While lStatus <> StatusEnum.Stopped
            Thread.Sleep(0)
            If lStatus = StatusEnum.Running AndAlso taskState.signaledToStart Then
                ta.TaskDelegate.Invoke(ta)
                taskState.signaledToStart = False
            End If
        End While
    End Sub
#End Region

#Region "ThreadInWaiting class"
    ''' <summary>A pool that consists of a single thread in waiting.</summary>
    Public Class ThreadInWaiting

#Region "Public events and delegates"
        Public Delegate Sub TasksCompleteCallback(ByVal tiw As ThreadInWaiting)
#End Region

#Region "Private members"
        Private callback As TasksCompleteCallback
        Private lStatus As StatusEnum
        Private lTask As TaskArgs
        Private thread As Thread
        Private taskState As New TaskState
        Private statusLock As New Object
#End Region

#Region "Public constructors"
        Public Sub New()
        End Sub

        Public Sub New(ByVal ta As TaskArgs)
            lTask = ta
        End Sub
#End Region

#Region "Public properties"
        Public ReadOnly Property Status As StatusEnum
            Get
                Return lStatus
            End Get
        End Property

        Public Property Task As TaskArgs
            Get
                Return lTask
            End Get
            Set(ByVal value As TaskArgs)
                If lStatus <> StatusEnum.NotStarted Then
                    Throw New Exception("Can't set task if started already.")
                Else
                    lTask = value
                End If
            End Set
        End Property
#End Region

#Region "Public methods"
        ''' <summary>
        ''' Unlike ThreadPool.RunAll, Run does not wait: it starts the thread on first use, sets the
        ''' start flag and status, and returns, leaving Wait to put the status back to Waiting when
        ''' the task ends. A call while Running or Stopped throws.
        ''' </summary>
        Public Sub Run()
            If lStatus = StatusEnum.NotStarted Then
                lStatus = StatusEnum.Waiting
                thread = New Thread(AddressOf Wait)
                thread.Start()
            ElseIf lStatus <> StatusEnum.Waiting Then
                Throw New Exception("Can't call RunAll method while already running.")
            End If
            taskState.signaledToStart = True
            lStatus = StatusEnum.Running
        End Sub

        Public Sub Run(ByVal callback As TasksCompleteCallback)
            Me.callback = callback
            ' Because Run returns as soon as the start is signalled, the callback is invoked on
            ' the new thread without waiting for the task to finish.
            Dim t As New Thread(AddressOf RunAsync)
            t.Start()
        End Sub

        Public Sub [Stop]()
            SyncLock statusLock
                lStatus = StatusEnum.Stopped
            End SyncLock
        End Sub
#End Region

#Region "Private methods"
        Private Sub RunAsync()
            Run()
            If callback IsNot Nothing Then
                callback.Invoke(Me)
            End If
        End Sub
        Private Sub Wait()
            While lStatus <> StatusEnum.Stopped
                Thread.Sleep(0)
                If lStatus = StatusEnum.Running AndAlso taskState.signaledToStart Then
                    lTask.TaskDelegate.Invoke(lTask)
                    taskState.signaledToStart = False
                    SyncLock statusLock
                        ' Returns to Waiting under the lock so a Stop issued during the task is
                        ' kept and ends the loop; from Waiting, another Run can signal the same
                        ' thread again.
                        If lStatus = StatusEnum.Running Then lStatus = StatusEnum.Waiting
                    End SyncLock
                End If
            End While
        End Sub
#End Region

    End Class
#End Region

End Class
