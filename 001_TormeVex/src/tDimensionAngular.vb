Imports System.Drawing
Imports System.Windows.Forms
Imports MainClassLibrary

''' <summary>
''' Angular dimension command with three picks: the centre, then the end of the first span, then
''' the end of the second span. The finished eDimensionAngular is added to the current entity
''' list on the dimensions layer.
''' </summary>
Public Class tDimensionAngular
    Inherits tTransactorConstrained
    Implements ItCommand, ItCreator

#Region " Private Fields"

    ''' <summary>
    ''' The steps run in this order. The U command steps back one mode at a time.
    ''' </summary>
    Private Enum ModeEnum
        FirstPoint
        SecondPoint
        ThirdPoint
    End Enum
    Private lMode As ModeEnum
    Private lCommands() As String = {"DimensionAngular", "da"}

#End Region 'Private Fields

#Region "Interface Implementation"

    Private lEnabled As Boolean = True
    Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged
    Public Overridable ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return 1
        End Get
    End Property
    Public Overridable ReadOnly Property Commands As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property
    Public Property Enabled As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(value As Boolean)
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property
    Public Overridable ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_DimensionAngular
        End Get
    End Property
    Public Overridable ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Draw Angular Dimension"
        End Get
    End Property

#End Region 'Interface Implementation

#Region " Public Nested Class Methods"

    ' PUBLIC NESTED CLASSES METHODS ================================================
    '   Public Functions and Properties.

#Region "Public Overridable Properties"

    ''' <summary>
    ''' This is a one-element array naming the entity class this command produces.
    ''' </summary>
    Public Overridable ReadOnly Property EntityClassesCreated As eEntity.cEntity() Implements ItCreator.EntityClassesCreated
        Get
            Dim creates(0) As eEntity.cEntity
            creates(0) = CadPanel.GetEntityClass(GetType(eDimensionAngular.cDimensionAngular))
            Return creates
        End Get
    End Property

#End Region 'Public Overridable Properties

#Region "Public Overrides Functions"

    Public Overrides Sub BeginTransaction(e As TransactionArgs)
        MyBase.BeginTransaction(e)
        With CadPanel
            ' The dimensions layer is shown, unlocked and made current before the first pick.
            Layer.ShowUnlockMakeCurrent(GetNewEntityLayer, True, True, False)
        End With
        lMode = ModeEnum.FirstPoint
        SetConsolePrompt("Select or enter first point: ")
    End Sub

#End Region 'Public Overrides Functions

#End Region 'Public Nested Class Methods

#Region " Private Nested Class Methods"

    ' PRIVATE NESTED CLASS METHODS ==================================================

#Region "End Transaction"

    ''' <summary>
    ''' End transaction.
    ''' </summary>
    ''' <param name="result">Successful or failed.</param>
    ''' <param name="returnMessage">This message will be sent to the console when the transaction is terminated.</param>
    Protected Overrides Sub EndTransaction(result As TransactorResultEnum, returnMessage As String)
        NewEntity = PendingEntity
        If result = TransactorResultEnum.Successful Then
            ' On success the centre is copied into the cursor's previous point, so later input
            ' can refer back to it.
            Vector2d.Assign(Dimension.Center, CadPanel.CursorCP.PreviousPoint)
        End If
        ' Note that base transactor end transaction clears the pendingentity,
        ' so the newentity has to be assigned first!
        MyBase.EndTransaction(result, returnMessage)
    End Sub

#End Region 'End Transaction

#Region "Get New Entity"

    ''' <summary>
    ''' Get a new entity.
    ''' </summary>
    ''' <param name="cp">The CadPanel used to create the entity.</param>
    ''' <returns>The new entity.</returns>
    Protected Overridable Function GetNewEntity(cp As CadPanel) As eEntity
        Return New eDimensionAngular(CadPanel.CurrentEntityList)
    End Function

#End Region 'Get New Entity

#Region "Get New Entity's Layer"

    ''' <returns>The layer to place the new entity on.</returns>
    Protected Overridable Function GetNewEntityLayer() As Layer
        Return CadPanel.LayerDictionary.DimensionsLayer
    End Function

#End Region 'Get New Entity's Layer

#Region "Handle Character Command"

    Protected Friend Overrides ReadOnly Property HandlesCharCommandInternal(cmd As Char) As Boolean
        Get
            ' U is reported as handled only while the second or third point is awaited.
            If lMode = ModeEnum.FirstPoint OrElse cmd <> "U"c Then
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Handle a character command from the console.
    ''' </summary>
    ''' <param name="cmd">The character command.</param>
    Protected Friend Overrides Sub HandleCharCommandInternal(cmd As Char)
        If cmd = "U"c Then
            If lMode = ModeEnum.SecondPoint Then
                ' Undo from the second step drops the pending entity and the base and tracking
                ' points. The command then starts over at the first point.
                lMode = ModeEnum.FirstPoint
                PendingEntity = Nothing
                BasePoint = Nothing
                TrackingPoint = Nothing
                SetConsolePrompt("Select or enter first point: ")
            ElseIf lMode = ModeEnum.ThirdPoint Then
                lMode = ModeEnum.SecondPoint
                BasePoint = Dimension.Center
                TrackingPoint = Dimension.Span0
                SetConsolePrompt("Select or enter second point: ")
            End If
        End If
    End Sub

#End Region 'Handle Character Command

#Region "Handle Entered Data"

    ''' <summary>
    ''' Handle entered data.
    ''' </summary>
    Protected Friend Overrides Sub HandleEnteredData()
        Select Case lMode
            Case ModeEnum.FirstPoint
                PendingEntity = GetNewEntity(CadPanel)
                PendingEntity.Open()
                PendingEntity.GripsVisible = True
                ' Give whatever initial values to the entity.
                Dim loc As Vector2d = CadPanel.CursorCP.ReturnLocation
                ' The placeholder spans are 10 units along +X and +Y from the centre. For
                ' example, a centre at (5,5) gives (15,5) and (5,15), so the preview shows a
                ' right angle until the spans are picked.
                Vector2d.Assign(New Vector2d(loc(0), loc(1)), Dimension.Center)
                Vector2d.Assign(New Vector2d(loc(0) + 10, loc(1)), Dimension.Span0)
                Vector2d.Assign(New Vector2d(loc(0), loc(1) + 10), Dimension.Span1)
                ' Constrained input is measured from the centre, and Span0 is the point
                ' tracked next.
                BasePoint = Dimension.Center
                TrackingPoint = Dimension.Span0
                lMode = ModeEnum.SecondPoint
                SetConsolePrompt("Select or enter next point or enter U to undo: ")
            ' The second pick moves tracking to Span1 with the centre still as base. The
            ' prompt is left unchanged.
            Case ModeEnum.SecondPoint
                BasePoint = Dimension.Center
                TrackingPoint = Dimension.Span1
                lMode = ModeEnum.ThirdPoint
            Case ModeEnum.ThirdPoint
                ' The third pick commits the dimension. Close reports any problem through
                ' errmsg, and IsValid decides the outcome.
                Dim errmsg As String = ""
                ' Important! Suspend this transaction (so the tracking and
                ' base points aren't reset) while committing the pending dimension.
                Suspend()
                PendingEntity.Close(errmsg)
                If PendingEntity.IsValid Then
                    ' The entity list is opened around Add, and grips are hidden before the
                    ' entity joins the list.
                    CadPanel.CurrentEntityList.Open()
                    PendingEntity.GripsVisible = False
                    CadPanel.CurrentEntityList.Add(PendingEntity)
                    CadPanel.CurrentEntityList.Close()
                    EndTransaction(TransactorResultEnum.Successful, "angular dimension added.")
                Else
                    ' On failure the text from Close is appended to the console message.
                    EndTransaction(TransactorResultEnum.Failed,
                        "failed. " & errmsg)
                End If
        End Select
    End Sub

#End Region 'Handle Entered Data

#End Region 'Private Nested Class Methods

#Region "Constructors"

    ''' <summary>
    ''' Create new instance.
    ''' </summary>
    Protected Sub New(cp As CadPanel, name As String)
        MyBase.New(cp, name)
    End Sub
    ''' <summary>
    ''' This is the public constructor, registered under the name "DimensionAngular". The
    ''' protected one lets a subclass pass its own name.
    ''' </summary>
    Public Sub New(cp As CadPanel)
        MyBase.New(cp, "DimensionAngular")
        lStatusMessage = "Draw angular dimension: "
    End Sub

#End Region 'Constructors

#Region " Private Methods "

    ' PRIVATE METHODS ===============================================================
    Private ReadOnly Property Dimension As eDimensionAngular
        Get
            ' This gives typed access to PendingEntity. It is Nothing before the first pick
            ' and after an undo from the second step.
            Return PendingEntity
        End Get
    End Property

#End Region 'Private Methods

End Class
