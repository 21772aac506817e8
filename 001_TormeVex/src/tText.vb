' Places a new text entity and hands it to the EditAnnotation command for its content.
' BeginTransaction creates an open eText on the layer from GetNewEntityLayer, and the text's
' location is tied to the cursor as the tracking point. When a point is entered, HandleEnteredData
' suspends this command and starts EditAnnotation on the pending entity, with
' EditAnnotation_TransactionEnded as the callback. That callback resumes this command and ends it.
' Subclasses can supply another entity type or layer through GetNewEntity and GetNewEntityLayer.
Imports MainClassLibrary

Public Class tText
    Inherits tTransactorConstrained
    Implements ItCommand, ItCreator

    Private lCommands As String()
    Private lEnabled As Boolean

    ''' <summary>
    ''' Raised when lEnabled property is changed
    ''' </summary>
    Public Event EnabledChanged(sender As Object, e As EventArgs) Implements ItCommand.EnabledChanged
    Public Overridable ReadOnly Property EntityClassesCreated As eEntity.cEntity() Implements ItCreator.EntityClassesCreated
        Get
            Return {CadPanel.GetEntityClass(GetType(eText.cText))}
        End Get
    End Property
    ''' <summary>
    ''' Returns False for every character, so this command claims no single-letter commands.
    ''' </summary>
    Protected Friend Overrides ReadOnly Property HandlesCharCommandInternal(cmd As Char) As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides Sub BeginTransaction(e As TransactionArgs)
        MyBase.BeginTransaction(e)
        ' Prepares the target layer before the entity is created, so the new text is made with
        ' that layer current.
        Layer.ShowUnlockMakeCurrent(GetNewEntityLayer, True, True, False)
        PendingEntity = GetNewEntity()
        PendingEntity.GripsVisible = True
        PendingEntity.Open()
        BasePoint = Nothing
        ' The tracking point is the text's location, seeded from the cursor's world location, and
        ' there is no base point for constrained input.
        TrackingPoint = CType(PendingEntity, eText).TextLocation
        Vector2d.Assign(CadPanel.CursorCP.LocationWCS, TrackingPoint)
        SetConsolePrompt("Select or enter base point: ")
        CadPanel.Refresh()
    End Sub

    ''' <summary>
    ''' Callback handed to EditAnnotation; it resumes this command and then ends it as Successful
    ''' whatever EditAnnotation's own result was.
    ''' </summary>
    Protected Overridable Sub EditAnnotation_TransactionEnded(e As TransactionArgs)
        'resume
        [Resume](False, False)
        'end transaction
        Dim ed As tEditAnnotation = CType(e.Transactor, tEditAnnotation)
        EndTransaction(TransactorResultEnum.Successful, "")
    End Sub
    Protected Overrides Sub EndTransaction(result As TransactorResultEnum, returnMessage As String)
        BasePoint = Nothing
        TrackingPoint = Nothing
        ' Only a successful end publishes the pending entity as NewEntity; a cancel or failure
        ' leaves NewEntity as Nothing.
        If result = TransactorResultEnum.Successful Then
            NewEntity = PendingEntity
        Else
            NewEntity = Nothing
        End If
        MyBase.EndTransaction(result, returnMessage)
    End Sub
    Protected Overridable Function GetNewEntity() As eEntity
        Return New eText(CadPanel.CurrentEntityList)
    End Function
    Protected Overridable Function GetNewEntityLayer() As Layer
        Return CadPanel.LayerDictionary.AnnotationsLayer
    End Function
    Protected Friend Overrides Sub HandleEnteredData()
        BasePoint = Nothing
        TrackingPoint = Nothing
        PendingEntity.GripsVisible = False
        Dim errMsg As String = ""
        ' Suspending first lets EditAnnotation run while this command waits;
        ' EditAnnotation_TransactionEnded later calls Resume.
        Suspend()
        Dim ed As tEditAnnotation = CType(CadPanel.GetCommandTransactor("EditAnnotation"), tEditAnnotation)
        ed.SetEditingEntity(PendingEntity)
        ed.BeginTransaction(New TransactionArgs(Me, AddressOf EditAnnotation_TransactionEnded, Nothing))
        ' The editor's pendingEnt gets the same eText after BeginTransaction. PendingEntity is
        ' then cleared, so this command no longer holds the entity.
        CType(ed.InternalEditor, InternalAnnotationEditorText).pendingEnt = CType(PendingEntity, eText)
        PendingEntity = Nothing
    End Sub

    ''' <summary>
    ''' Constructor for subclasses, which pass their own transactor name; it does not set a status
    ''' message.
    ''' </summary>
    Protected Sub New(cp As CadPanel, name As String)
        MyBase.New(cp, name)
        lCommands = {"Text", "t"}
        lEnabled = True
    End Sub
    Public Sub New(cp As CadPanel)
        MyBase.New(cp, "Insert Text")
        lCommands = {"Text", "t"}
        lEnabled = True
        lStatusMessage = "Insert Text: "
    End Sub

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
            Return My.Resources.Icon_InsText
        End Get
    End Property

    Public Overridable ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Insert Text"
        End Get
    End Property
End Class
