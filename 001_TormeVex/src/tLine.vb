' Implements the two-point command that draws a line. The first entered point creates an open
' eLine with both ends at the cursor and sets base and tracking points from its ends. The second
' entered point closes the line and, if it is valid, adds it to the entity list. At any step "R"
' toggles rectangle display and "T" runs a distance sub-transaction to set thickness. Both
' settings are applied to the line in progress and reused for later lines. "U" after the first
' point discards the pending line.
Imports System.Drawing
Imports System.Windows.Forms

Imports MainClassLibrary

Public Class tLine
    Inherits tTransactorConstrained 'base class
    Implements ItCommand
    Implements ItCreator

    Private Enum ModeEnum
        FirstPoint
        SecondPoint
    End Enum

    ''' <summary>
    ''' Rectangle display and thickness are instance fields that EndTransaction never resets, so
    ''' they carry over to the next line. Thickness starts at 0.
    ''' </summary>
    Private asRect As Boolean
    Private mode As ModeEnum = ModeEnum.FirstPoint
    Private thickeness As Double

#Region "Constructors"
    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "Line")
        Me.lCommands = {"Line", "l"}
        Me.lStatusMessage = "Draw line: "
    End Sub
#End Region

#Region "Methods"
    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        MyBase.BeginTransaction(e)

        If Me.CadPanel.CurrentLayer.IsLocked = True Then
            Me.EndTransaction(TransactorResultEnum.Failed, "Current layer is read-only.")
            Exit Sub
        ElseIf Me.CadPanel.CurrentLayer.IsOff = True OrElse Me.CadPanel.CurrentLayer.IsFrozen = True Then
            Layer.ShowUnlockMakeCurrent(Me.CadPanel.CurrentLayer, True, False, False)
        End If

        ' The prompt shows the current thickness formatted with the panel's tracking length
        ' format.
        Me.SetConsolePrompt("Select or enter first point or enter 'R' to toggle rectangle or enter 'T' to set thickness (currently " & Me.CadPanel.LengthFormatTracking.GetFormattedString(Me.thickeness) & "): ")
    End Sub

    Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
        ' Publishes the pending line as NewEntity before the base class ends, whether the line was
        ' added or not.
        Me.NewEntity = Me.PendingEntity
        Me.mode = tLine.ModeEnum.FirstPoint
        MyBase.EndTransaction(result, returnMessage)
    End Sub

    ''' <summary>
    ''' Resumes this transactor first. Canceled or failed distance input leaves the thickness and
    ''' the prompt unchanged.
    ''' </summary>
    Private Sub GetThickness_TransactionEnded(ByVal e As TransactionArgs)
        Me.Resume(False, False)
        Select Case e.Result
            Case TransactorResultEnum.Canceled
                'do nothing
            Case TransactorResultEnum.Failed
                'do nothing
            Case TransactorResultEnum.Successful
                ' A successful distance becomes the thickness and is applied at once to a line in
                ' progress. The prompt is rebuilt for the current step.
                Dim t As tGetDistance = DirectCast(e.Transactor, tGetDistance)
                Me.thickeness = t.ReturnValue
                If Me.Line IsNot Nothing Then
                    Me.Line.Thickness = Me.thickeness
                End If
                If Me.mode = tLine.ModeEnum.SecondPoint Then
                    Me.SetConsolePrompt("Select or enter next point or enter 'U' to undo or enter 'R' to toggle rectangle or 'T' to set thickness (currently " & Me.CadPanel.LengthFormatTracking.GetFormattedString(Me.thickeness) & "): ")
                Else
                    Me.SetConsolePrompt("Select or enter first point or enter 'R' to toggle rectangle or enter 'T' to set thickness (currently " & Me.CadPanel.LengthFormatTracking.GetFormattedString(Me.thickeness) & "): ")
                End If
        End Select
    End Sub

    Protected Friend Overrides Sub HandleCharCommandInternal(ByVal cmd As Char)
        Select Case cmd
            Case "R"c
                ' The toggle also updates a line already being drawn, then re-shows the current
                ' prompt.
                Me.asRect = Not Me.asRect
                If Me.Line IsNot Nothing Then
                    Me.Line.DrawAsRectangle = Me.asRect
                End If
                Me.SetConsolePrompt()
            Case "T"c
                ' Suspends this transactor while tGetDistance runs. GetThickness_TransactionEnded
                ' resumes it.
                Me.Suspend()
                Dim t As New tGetDistance(Me.CadPanel)
                t.BeginTransaction(New TransactionArgs(Me, AddressOf Me.GetThickness_TransactionEnded, Nothing, False, False))
            Case "U"c
                ' Undo discards the pending line and its points and returns to the first step. The
                ' shorter prompt here omits the R and T options.
                Me.mode = tLine.ModeEnum.FirstPoint
                Me.PendingEntity = Nothing
                Me.BasePoint = Nothing
                Me.TrackingPoint = Nothing
                Me.SetConsolePrompt("Select or enter first point: ")
        End Select
    End Sub

    Protected Friend Overrides Sub HandleEnteredData()
        Select Case Me.mode
            Case tLine.ModeEnum.FirstPoint
                ' A new open line takes the current thickness and rectangle setting, with both
                ' ends at the picked location.
                Me.PendingEntity = New eLine(Me.CadPanel.CurrentEntityList)
                Me.Line.Open()
                Me.Line.Thickness = Me.thickeness
                Me.Line.DrawAsRectangle = Me.asRect
                Me.Line.GripsVisible = True
                Vector2d.Assign(Me.CadPanel.CursorCP.ReturnLocation, Me.Line.Point0)
                Vector2d.Assign(Me.CadPanel.CursorCP.ReturnLocation, Me.Line.Point1)
                ' Base and tracking points are set from the line's two ends, so the second end
                ' follows the cursor.
                Me.BasePoint = Me.Line.Point0
                Me.TrackingPoint = Me.Line.Point1
                Me.mode = tLine.ModeEnum.SecondPoint
                Me.SetConsolePrompt("Select or enter next point or enter 'U' to undo or enter 'R' to toggle rectangle or 'T' to set thickness (currently " & Me.CadPanel.LengthFormatTracking.GetFormattedString(Me.thickeness) & "): ")
            Case tLine.ModeEnum.SecondPoint
                Dim msg As String = ""
                Me.Suspend()
                ' IsValid, not the Close result, decides whether the line is added. msg is shown
                ' on failure.
                Me.Line.Close(msg)
                If Me.Line.IsValid Then
                    Me.CadPanel.CurrentEntityList.Open()
                    Me.Line.GripsVisible = False
                    Me.CadPanel.CurrentEntityList.Add(Me.Line)
                    Me.CadPanel.CurrentEntityList.Close()
                    Me.EndTransaction(TransactorResultEnum.Successful, "line added.")
                Else
                    Me.EndTransaction(TransactorResultEnum.Failed, "failed. " & msg)
                End If
        End Select
    End Sub

#End Region

#Region "Properties"
    Protected Friend Overrides ReadOnly Property HandlesCharCommandInternal(ByVal cmd As Char) As Boolean
        Get
            ' T and R are handled in either step; U only once a first point exists.
            If (Me.mode = tLine.ModeEnum.SecondPoint AndAlso cmd = "U"c) OrElse cmd = "T"c OrElse cmd = "R"c Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Pending entity cast to eLine. It is Nothing before the first point and after undo.
    ''' </summary>
    Private ReadOnly Property Line As eLine
        Get
            Return CType(Me.PendingEntity, eLine)
        End Get
    End Property

#End Region

#Region "ItCommand"
    Private lCommands() As String
    Private lEnabled As Boolean = True

    Public ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return 5
        End Get
    End Property

    Public ReadOnly Property Commands As String() Implements ItCommand.Commands
        Get
            Return Me.lCommands
        End Get
    End Property

    Public Property Enabled As Boolean Implements ItCommand.Enabled
        Get
            Return Me.lEnabled
        End Get
        Set(value As Boolean)
            Me.lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property
    Public Event EnabledChanged(ByVal sender As Object, ByVal e As EventArgs) Implements ItCommand.EnabledChanged

    Public ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Resources.Icon_Line
        End Get
    End Property

    Public ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Draw line"
        End Get
    End Property
#End Region

#Region "ItCreator"
    ''' <summary>
    ''' Reports eLine as the only entity class this command creates.
    ''' </summary>
    Public ReadOnly Property EntityClassesCreated() As eEntity.cEntity() Implements ItCreator.EntityClassesCreated
        Get
            Return New eEntity.cEntity() { _
                Me.CadPanel.GetEntityClass(GetType(eLine.cLine)) _
                }

        End Get
    End Property
#End Region

End Class
