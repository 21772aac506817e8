' Runs delegates on a control's thread through a background pump, ignoring any request that
' matches one still listed. Enqueue adds an item under the shared lock and starts a LoopQueue
' thread when none is running. That thread repeatedly begins each unstarted item through the
' control and drops items whose asynchronous call has completed. When the list drains the pump
' thread ends, and the next Enqueue starts a new one.
Imports System.Threading
Imports System.Windows.Forms
Public Class InvocationQueue
    Implements IDisposable

    Private ctrl As Control
    Private isLooping As Boolean
    Private list As New List(Of InvocationItem)({})
    Private lockingObject As New Object
    Private loopOn As Boolean = True

    Public Sub Enqueue(ByVal del As [Delegate])
        Enqueue(del, Nothing)
    End Sub

    ''' <summary>
    ''' A request is ignored when a listed item has the same method and target and either both
    ''' argument arrays are Nothing or they have equal length and pairwise Equals elements; this
    ''' holds even if the earlier item has already been begun.
    ''' </summary>
    Public Sub Enqueue(ByVal del As [Delegate], ByVal ParamArray args() As Object)
        Dim found As Boolean
        SyncLock lockingObject
            For Each item In list
                If DelegatesEqual(del, item.Delegate) Then
                    If args Is Nothing AndAlso item.Args Is Nothing Then
                        found = True
                        Exit For
                    ElseIf args IsNot Nothing AndAlso item.Args IsNot Nothing _
                    AndAlso args.Length = item.Args.Length Then
                        found = True
                        For i = 0 To args.Length - 1
                            If Not args(i).Equals(item.Args(i)) Then
                                found = False
                                Exit For
                            End If
                        Next
                        If found Then Exit For
                    End If
                End If
            Next
            If Not found Then
                list.Add(New InvocationItem(del, args), False)
                ' Checked and set under the lock, so two concurrent Enqueue calls cannot both
                ' start a pump thread.
                If Not isLooping Then
                    isLooping = True
                    Dim t As New Thread(AddressOf LoopQueue)
                    t.Start()
                End If
            End If
        End SyncLock
    End Sub

    Private Shared Function DelegatesEqual(ByVal del0 As [Delegate], ByVal del1 As [Delegate]) As Boolean
        ' Compares method and target by reference rather than with Equals; for a shared method
        ' both targets are Nothing and pass this test.
        If del0.Method IsNot del1.Method OrElse del0.Target IsNot del1.Target Then
            Return False
        End If
        Return True
    End Function

    Private Sub LoopQueue()
        isLooping = True
        While loopOn
            Dim i As Integer = 0
            SyncLock lockingObject
                While i < list.Count
                    Dim item As InvocationItem = list(i)
                    ' Each item is either not begun (asyncRes Nothing), begun and pending, or
                    ' completed and removed; a Nothing result from TryBeginInvoke leaves the item
                    ' to be tried again on the next pass.
                    If item.asyncRes Is Nothing Then
                        item.asyncRes = ctrl.TryBeginInvoke(item.Delegate, item.Args)
                        i += 1
                    ElseIf item.asyncRes.IsCompleted Then
                        ' i is not advanced because the next item has shifted into slot i: with
                        ' [completed A, new B], A is removed and B, now at 0, is begun in the same
                        ' pass.
                        list.RemoveAt(i)
                    Else
                        i += 1
                    End If
                End While
                ' Clearing isLooping and returning while still holding the lock means any later
                ' Enqueue sees no pump and starts a fresh thread.
                If list.Count = 0 Then
                    isLooping = False
                    Return
                End If
            End SyncLock
            ' Yields outside the lock so Enqueue callers can get in between passes.
            Thread.Sleep(0)
        End While
        isLooping = False
    End Sub

    Public Sub New(ByVal ctrl As Control)
        Me.ctrl = ctrl
    End Sub

    Private Class InvocationItem
        Private lArgs() As Object
        Public asyncRes As IAsyncResult
        Private lDelegate As [Delegate]
        Public ReadOnly Property Args As Object()
            Get
                Return lArgs
            End Get
        End Property
        Public ReadOnly Property [Delegate] As [Delegate]
            Get
                Return lDelegate
            End Get
        End Property
        Public Sub New(ByVal del As [Delegate], ByVal args() As Object)
            lDelegate = del
            lArgs = args
        End Sub
    End Class

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                loopOn = False
                ' When loopOn is false, the loopQueue Sub returns and
                ' the thread exits.
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
