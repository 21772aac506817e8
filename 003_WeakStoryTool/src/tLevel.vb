Option Strict On
Option Explicit On
Option Infer Off

Imports TormeVex
Imports MainClassLibrary

''' <summary>
''' Command that draws the shape of a level point by point.
''' </summary>
''' <remarks>
''' Originally custom transactor was derived from Transactor but existing
''' vertical in y at start of command seemed to change to a cross after first
''' click.
''' </remarks>
Public Class tLevel
    Inherits tTransactorConstrained
    Implements ItCommand

    ''' <summary>
    ''' Click counter: 0 before the first point, then one more per accepted point; each undo takes
    ''' one away.
    ''' </summary>
    Private lPointCount As Integer

    ''' <summary>
    ''' handles key shortcut for poper shape undo where pointcount equal 1,2,3,...
    ''' for fresh start, first point, second point, ..., etc.
    ''' </summary>
    ''' <param name="cmd"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Overrided to prevent sending fresh start shape key command of U to base class.
    ''' Gives our undo tracking point count priority over default undo behavior.
    ''' </remarks>
    Protected Overrides ReadOnly Property HandlesCharCommandInternal(ByVal cmd As Char) As Boolean
        Get
            ' U is claimed only once a point exists, so with no points the base class still gets
            ' the key.
            If lPointCount <= 0 OrElse cmd <> "U"c Then
                Return False
            End If
            Return True
        End Get
    End Property

    Private ReadOnly Property Level() As eLevel
        Get
            Return CType(PendingEntity, eLevel)
        End Get
    End Property

    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        Me.lStatusMessage = "Draw shape: "
        MyBase.BeginTransaction(e)
        Me.SetConsolePrompt("Select or enter first point: ")
        lPointCount = 0
        ' Clears what a previous run may have left, so a new shape never continues an old one.
        Me.PendingEntity = Nothing
        Me.BasePoint = Nothing
        Me.TrackingPoint = Nothing
    End Sub

    ''' <summary>
    ''' An exact replica of base class end transaction.
    ''' </summary>
    ''' <param name="result"></param>
    ''' <param name="returnMessage"></param>
    ''' <remarks>
    ''' Avoid bad things like drawing extra line from last point click to start point by 
    ''' failing to have this rather than change original source.
    ''' Replica intended to serve as a readily available example for others.
    ''' </remarks>
    Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
        ' NewEntity has to take PendingEntity before PendingEntity is cleared on the next line.
        Me.NewEntity = Me.PendingEntity
        Me.PendingEntity = Nothing
        Me.BasePoint = Nothing
        Me.TrackingPoint = Nothing
        MyBase.EndTransaction(result, returnMessage)
    End Sub

    ''' <summary>
    ''' Undo latest point but only when getting fresh points.
    ''' </summary>
    ''' <param name="cmd"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub HandleCharCommandInternal(ByVal cmd As Char)
        Select Case cmd
            Case "U"c
                ' Only the first click exists, so the whole pending shape is dropped and the next
                ' click starts a new one.
                If lPointCount = 1 Then
                    Me.SetConsolePrompt("Select or enter first point: ")
                    PendingEntity = Nothing
                    Me.BasePoint = Nothing
                    Me.TrackingPoint = Nothing
                Else
                    Me.SetConsolePrompt("Select or enter next point or enter U to undo: ")
                    ' Need to handle differently than default.
                    Dim lvPoints As ReadOnlyList(Of Vector2d) = Level.Points
                    ' The last entry is the tracking point that follows the cursor, so the one
                    ' before it is the most recent click.
                    Dim lv2d As Vector2d = lvPoints.Item(lvPoints.Count - 2)
                    eLevel.RemovePoint(Level, lv2d)

                    Me.BasePoint = lvPoints(lvPoints.Count - 3)
                    Me.TrackingPoint = lvPoints(lvPoints.Count - 2)
                    ' Moves the cursor onto the restored tracking point so the rubber band
                    ' continues from there.
                    Vector2d.Assign(Me.CadPanel.CursorCP.ConstrainedLocation, TrackingPoint)
                End If
                ' Runs in both branches; reaching 0 makes the next click build a fresh eLevel.
                lPointCount -= 1
        End Select
    End Sub


    Protected Overrides Sub HandleControlCommand(ByVal e As ConsoleEventArgs)
        Select Case e.Control
            Case ConsoleControlEnum.Enter
                Dim failureMesssage As String
                ' Level is Nothing when nothing was clicked or every point was undone.
                If Level Is Nothing Then
                    Me.EndTransaction(TransactorResultEnum.Failed, "No points entered.")
                Else
                    ' Remove redundant dangling last point on shape drawing
                    Dim lvPoints As ReadOnlyList(Of Vector2d) = Level.Points
                    ' The trailing tracking point was never clicked, so it is dropped before the
                    ' shape is closed.
                    eLevel.RemovePoint(Level, lvPoints(1, True))
                    failureMesssage = ""
                    ' Close reports its reason through failureMesssage, which goes into the
                    ' failure text below.
                    Level.Close(failureMesssage)
                    If Level.IsValid Then
                        ' Successful draw of shape.
                        ' The command output messaging should be customized for specific application
                        ' rather than just leaving this example to present default message.
                        Me.CadPanel.CurrentEntityList.Open()
                        ' Grips are hidden before the finished shape goes into the entity list;
                        ' Add sits inside the Open/Close pair.
                        Level.GripsVisible = False
                        Me.CadPanel.CurrentEntityList.Add(Level)
                        Me.CadPanel.CurrentEntityList.Close()
                        Me.EndTransaction(TransactorResultEnum.Successful, "")
                    Else
                        Me.EndTransaction(TransactorResultEnum.Failed, "Shape not valid. " & failureMesssage & " Transaction failed.")
                    End If
                End If
            Case ConsoleControlEnum.Escape
                Me.EndTransaction(TransactorResultEnum.Canceled, "Shape operation canceled.")
        End Select
    End Sub

    Protected Overrides Sub HandleEnteredData()
        'Create level bottom shape
        Dim v1 As Vector2d = Vector2d.ConvertFrom(Me.CadPanel.CursorCP.ReturnLocation)
        ' The first click adds two points at the same spot: a clone fixed as base point and v1 as
        ' the moving tracking point.
        If lPointCount = 0 Then
            ' Getting first point.
            Me.SetConsolePrompt("Select or enter next point or enter U to undo: ")
            ' The clone gives the fixed point its own instance, separate from v1, which keeps
            ' tracking.
            Dim v2 As Vector2d = v1.Clone()
            PendingEntity = New eLevel(CadPanel.CurrentEntityList)
            Level.Open()
            Level.GripsVisible = True
            eLevel.AddPoint(Level, v2)
            eLevel.AddPoint(Level, v1)

            Me.BasePoint = v2
            Me.TrackingPoint = v1
        Else
            ' after first point - using resize tracking the last point
            Me.SetConsolePrompt("Select or enter next point or enter U to undo: ")
            eLevel.AddPoint(Level, v1)

            ' The point that was tracking becomes the fixed base of the next segment.
            Me.BasePoint = Me.TrackingPoint
            Me.TrackingPoint = v1
        End If
        lPointCount += 1
    End Sub

    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "Level")
    End Sub

#Region " ItCommand Members "

    Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged

    Public ReadOnly Property Category() As Integer Implements ItCommand.Category
        Get
            Return 0
        End Get
    End Property

    Private ReadOnly lCommands() As String = New String() {"Level", "lv"}
    Public ReadOnly Property Commands() As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property

    Private lEnabled As Boolean = True
    Public Property Enabled() As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(ByVal value As Boolean)
            lEnabled = value
            ' Raised on every set, even when the value does not change.
            RaiseEvent EnabledChanged(Me, New EventArgs())
        End Set
    End Property

    Public ReadOnly Property Icon() As System.Drawing.Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon16_EditLevelShape
        End Get
    End Property

    Public ReadOnly Property TipText() As String Implements ItCommand.TipText
        Get
            Return "Draw shape of level."
        End Get
    End Property


#End Region

End Class
