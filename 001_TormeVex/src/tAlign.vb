Imports MainClassLibrary

''' <summary>
''' Moves selected grips to the closest point on chosen boundary entities, or on a line drawn after
''' pressing Enter with nothing selected.
''' </summary>
Public Class tAlign
    Inherits tTransactor
    Implements ItCommand

    Private boundaries As New List(Of BoundarySegment)
    Private grips As New List(Of Grip)
    Private highlighter As New Pen(Color.FromArgb(150, 255, 255, 0), 3.0F)
    Private lCommands As String() = New String() {"Align", "al"}
    Private lEnabled As Boolean = True

    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "Align")
        Me.StatusMessage = "Align entities' grips: "
    End Sub

    Default Protected Friend Overrides ReadOnly Property HandlesCharCommandInternal(ByVal cmd As Char) As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Grips are grouped by entity so each entity is cloned and transformed once, whatever number
    ''' of its grips are selected.
    ''' </summary>
    Private Sub AlignGrips()
        ' align grip points to closest boundary
        Dim totalGrips As Integer = Me.Grips.Count
        Dim errorCount As Integer        ' not counting copies within copies
        Dim g As Grip
        Dim gl As List(Of Grip)
        Dim lastEntity As eEntity
        Dim newEntity As eEntity
        Dim entities As New List(Of eEntity)
        Dim lastToNew As New Dictionary(Of eEntity, eEntity)
        Dim lastEntityGrips As New Dictionary(Of eEntity, List(Of Grip))

        Me.CadPanel.CurrentEntityList.Open()
        ' collect all distinct entity groups (new and original) and their grips
        For Each g In Me.Grips
            lastEntity = g.Entity
            ' IsOpen marks an entity already seen in this pass. Grip entities must be closed on
            ' entry, or the dictionary lookups below find no key.
            If lastEntity.IsOpen Then
                newEntity = lastToNew(lastEntity)
                gl = lastEntityGrips(lastEntity)
            Else
                lastEntity.Open()
                entities.Add(lastEntity, False)
                newEntity = lastEntity.Clone()
                newEntity.Open()
                lastToNew.Add(lastEntity, newEntity)
                ' collect all grips on the same entity
                gl = New List(Of Grip)
                lastEntityGrips.Add(lastEntity, gl)
            End If
            ' collect all grips on the same entity
            gl.Add(g, False)
        Next
        ' translate entity so that it's first grip equals it's grippedpoint
        For Each lastEntity In entities
            newEntity = lastToNew(lastEntity)
            gl = lastEntityGrips(lastEntity)

            ' PreTransform and PostTransform bracket the grip moves and receive the grips being
            ' moved.
            newEntity.EntityClass.PreTransform(eEntity.TransformTypeEnum.Translate, newEntity, gl)
            For Each g In gl
                ' Depends on the clone exposing its grips at the same indices as the original.
                Dim newGrip As Grip = newEntity.Grips(g.Index)
                ' GetClosestPoint does not allow for negative entity offsets, current disallowed by CAD.
                Vector2d.Assign(BoundarySegment.GetClosestPoint(g.GrippedPoint, Me.Boundaries), newGrip.GrippedPoint)
            Next
            newEntity.EntityClass.PostTransform(eEntity.TransformTypeEnum.Translate, newEntity, gl)
            ' if new entity closes successfully transfer new to old entity, otherwise keep old as is
            If newEntity.Close("") Then
                eEntity.Assign(newEntity, lastEntity)
            Else
                errorCount += 1         ' this is the error count based on pointrecords used as handles, not counting copies within copies
            End If
            ' The original is closed in both branches, balancing the Open done on first visit.
            lastEntity.Close("")
        Next
        Me.CadPanel.CurrentEntityList.Close()
        If errorCount = entities.Count Then
            Me.EndTransaction(TransactorResultEnum.Failed, "failed; no valid grips.")
        ElseIf errorCount > 0 Then
            Me.EndTransaction(TransactorResultEnum.Successful, "succeeded except in (" & errorCount.ToString & ") places.")
        Else
            Me.EndTransaction(TransactorResultEnum.Successful, "succeeded.")
        End If
    End Sub
    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        MyBase.BeginTransaction(e)
        ' get grips to be aligned
        If Me.CadPanel.SelectedGrips.Count = 0 Then
            With Me.CadPanel.Selector
                Me.SetConsolePrompt("Select grips to be aligned: ")
                .EntityFilter = AddressOf CadPanel.FilterEntityUnlocked
                .SelectionMode = tSelector.SelectionModeEnum.GripsSyncEntities
                Me.Suspend()
                .BeginTransaction(New TransactionArgs(Me, AddressOf SelectGripsToAlign_TransactionEnded,
                                                      Nothing, True, True))
            End With
        Else
            ' there are grips to be aligned
            Me.SelectGripsToAlign_TransactionEnded(Nothing)
        End If
    End Sub
    Private Sub CreateLineBoundary_TransactionEnded(ByVal e As TransactionArgs)
        Me.Resume(False, False)
        ' This is the tGetVector started for the line boundary.
        Dim t As tGetVector = CType(e.Transactor, tGetVector)

        Select Case e.Result
            Case TransactorResultEnum.Canceled
                Me.EndTransaction(TransactorResultEnum.Canceled, "canceled.")
            Case TransactorResultEnum.Failed
                Me.EndTransaction(TransactorResultEnum.Failed, e.ReturnMessage)
            Case TransactorResultEnum.Successful
                ' The line boundary runs from the vector's base point to its tracking point.
                Me.Boundaries.Add(BoundarySegment.NewLineSegment(Nothing, t.BasePoint, t.TrackingPoint, OnSegmentOptionEnum.Extend), False)
                Me.AlignGrips()
        End Select
    End Sub
    Protected Friend Overrides Sub DrawTemp(ByVal g As Graphics)
        If Me.Boundaries.Count > 0 Then
            BoundarySegment.Draw(Me.boundaries, g, Layer.SelectedTempPen(Me.CadPanel.DisplayAlternateColors), Me.CadPanel)
        End If
        MyBase.DrawTemp(g)
    End Sub
    Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
        Me.CadPanel.DeselectEntities(False)
        Me.Grips.Clear()
        Me.Boundaries.Clear()
        MyBase.EndTransaction(result, returnMessage)
    End Sub
    Private Function FilterBoundaryEntities(ByVal e As eEntity) As Boolean
        ' The test is on EntityClass, not the entity. The cast to IcBoundary in
        ' SelectBoundaries_TransactionEnded relies on this.
        If e.IsLocked = False AndAlso GetType(IcBoundary).IsAssignableFrom(e.EntityClass.GetType) Then
            Return True
        Else
            Return False
        End If
    End Function
    Protected Overridable Sub SelectBoundaries_TransactionEnded(ByVal e As TormeVex.TransactionArgs)
        Me.Resume(False, False)

        Dim selector As tSelector = Me.CadPanel.Selector
        If Me.CadPanel.SelectedEntityCount = 0 Then
            ' Only an Enter exit with nothing selected leads to a line boundary; any other empty
            ' exit fails.
            If selector.ExitedByEnterKey Then
                ' if the user escaped selecting boundaries by pressing the enter key
                ' then assume that the boundary is a line.
                Me.ConsolePrompt = "Create line boundary: "
                Me.Suspend()
                ' A new tGetVector is made on each use.
                Dim prevTrans As New tGetVector(Me.CadPanel)
                prevTrans.BeginTransaction(
                    New TransactionArgs(Me, AddressOf CreateLineBoundary_TransactionEnded, Nothing, True, True))
            Else
                EndTransaction(TransactorResultEnum.Failed, "failed; no boundaries selected.")
            End If
        Else
            ' Step through all selected entities and add their boundaries to the list if
            ' they are a boundary entity type: ICurve, Shape, CompoundShape, Hatch. 
            ' Note SelectedEntitiesAreCopies has no effect on local versions of entities
            ' as boundaries are the same regardless if the entities are copies.
            Dim cBoundary As IcBoundary
            Dim entity As eEntity
            For Each entity In Me.CadPanel.SelectedEntities
                cBoundary = CType(entity.EntityClass, IcBoundary)
                ' Boundaries depend on each entity's selection context.
                Me.Boundaries.AddRange(cBoundary.GetAllBoundaries(entity, entity.SelectionContext))
            Next
            ' Deselected before AlignGrips, which reads only the saved grips and boundaries.
            Me.CadPanel.DeselectEntities(False)
            Me.AlignGrips()
        End If
    End Sub
    Protected Overridable Sub SelectGripsToAlign_TransactionEnded(ByVal e As TransactionArgs)
        If e IsNot Nothing Then
            Me.Resume(False, False)
        End If
        If Me.CadPanel.SelectedGrips.Count = 0 Then
            Me.EndTransaction(TransactorResultEnum.Failed, "failed; no grips selected.")
        Else
            ' Step through each selected grip, set each component to where the closest 
            ' boundary segment is. First get a list of boundary entities.
            Me.Grips.AddRange(Me.CadPanel.SelectedGrips)
            Me.CadPanel.DeselectEntities(False)
            Me.Suspend()
            With Me.CadPanel.Selector
                Me.SetConsolePrompt("Select boundaries or hit 'Enter' key to create line boundary: ")
                .EntityFilter = AddressOf FilterBoundaryEntities
                .BeginTransaction(New TransactionArgs(Me, AddressOf SelectBoundaries_TransactionEnded,
                                                      Nothing, False, True))
            End With
        End If
    End Sub

    Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged

    Public ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return 6
        End Get
    End Property
    Public ReadOnly Property Commands As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property
    Public Property Enabled() As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(ByVal value As Boolean)
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property
    Public ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_Align
        End Get
    End Property
    Public ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Align entities' grips with selected boundaries."
        End Get
    End Property

End Class
