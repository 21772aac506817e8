' Selects and deselects drawing entities and their grips by pick point, crossing line or window,
' and reports each change through OnSelectionChanged. It hands control from the main transactor to
' a command transactor and back, placing undo marks when a command succeeds. It converts between
' world coordinates (WCS) and panel pixels (PCS) using the current view limit, the WCS-per-pixel
' scale factor and the view angle, and it sets that view limit when zooming or centering. The
' selection methods share lCurrentEntityList and lSelectedEntities, the transaction methods share
' lCurrentTransactor and lMainTransactor, and the coordinate and zoom methods share
' lCurrentViewLimit, lWCS_PCSScaleFactor and lViewAngle.
Imports MainClassLibrary.Math
Imports MainClassLibrary
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports MainClassLibrary.Entities.TextEntityClass

Partial Public Class CadPanel
    Inherits Panel
    Implements IHelpProvider, IRaisesObjectChangedEvent, IRaisesStatusEvents, ITransformPCS, IUnitsProvider

    ''' <summary>
    ''' Event data that carries the dictionary reference passed to the constructor.
    ''' </summary>
    Public Class DictionaryClosedEventArgs : Inherits EventArgs
        Private lDictionary As IReferenceDictionary
        ReadOnly Property Dictionary As IReferenceDictionary
            Get
                Return lDictionary
            End Get
        End Property
        Public Sub New(dict As IReferenceDictionary)
            lDictionary = dict
        End Sub
    End Class
    ''' <summary>
    ''' Gathers the entities whose selection state changed in one operation; Add ignores an entity
    ''' already present, so each entity is reported at most once.
    ''' </summary>
    Public Class SelectionChangedEventArgs : Inherits EventArgs
        Private lAffectedEntities As List(Of eEntity)
        ReadOnly Property AffectedEntities As ReadOnlyList(Of eEntity)
            Get
                Return lAffectedEntities.ReadOnlyList
            End Get
        End Property
        ReadOnly Property Count As Integer
            Get
                Return lAffectedEntities.Count
            End Get
        End Property
        Public Sub Add(ByVal e As eEntity)
            ' Contains is a linear search, so building a large report costs time proportional to
            ' the square of its size.
            If Not lAffectedEntities.Contains(e) Then lAffectedEntities.Add(e)
        End Sub
        Public Sub New()
            lAffectedEntities = New List(Of eEntity)
        End Sub
        ''' <summary>
        ''' Copies the given entries into a new list, so later changes to the source collection do
        ''' not alter the report; SyncSelectedEntitiesWithSelectedGrips relies on this to keep the
        ''' old selection before clearing it.
        ''' </summary>
        Public Sub New(ByVal affectedEntities As UniqueList(Of eEntity))
            lAffectedEntities = New List(Of eEntity)
            lAffectedEntities.AddRange(affectedEntities)
        End Sub
    End Class

#Region "Layout"
    Public Function SelectEntities(pps As sPickPoint, showGrips As Boolean, [single] As Boolean,
                                           Optional filter As EntityFilter = Nothing,
                                           Optional deselect As Boolean = False) As Boolean
        ' Forwards the pick point's WCS position and WCS radius to the point-and-radius overload.
        Return SelectEntities(pps.PointWCS, pps.RadiusWCS, showGrips, [single], filter, deselect)
    End Function
    Public Function SelectEntities(point As Vector2d, radius As Double,
                                           showGrips As Boolean, [single] As Boolean,
                                           Optional filter As EntityFilter = Nothing,
                                           Optional deselect As Boolean = False) As Boolean
        ' With no entities in the current list, nothing can change, so no event is raised and
        ' False is returned.
        If lCurrentEntityList.Count = 0 Then Return False
        Dim reportSet As New SelectionChangedEventArgs
        ' The spatial index gives a coarse candidate set near the point; each candidate is then
        ' tested exactly by its entity class below.
        Dim selectables = lCurrentEntityList.spacialIndex.GetNearbyEntities(point, radius, [single], filter)
        Dim e As eEntity
        Dim i As Integer
        If deselect Then
            ' Candidates are walked from the last index to the first, so with [single] the
            ' highest-index candidate that passes the hit test is the one affected.
            For i = selectables.Count - 1 To 0 Step -1
                e = selectables(i)
                ' Entities that are not selectable, or already deselected, are skipped so
                ' reportSet holds only real state changes.
                If Not e.IsSelectable Then Continue For
                If Not e.IsSelected Then Continue For
                Dim entClass As eEntity.cEntity = e.EntityClass
                ' Exact hit test of the entity against the pick circle; only entities that pass
                ' are removed from lSelectedEntities.
                If entClass.Selects(e, point, radius) Then
                    e.Deselect()
                    lSelectedEntities.Remove(e)
                    reportSet.Add(e)
                    If [single] Then Exit For
                End If
            Next i
        Else
            For i = selectables.Count - 1 To 0 Step -1
                e = selectables(i)
                If Not e.IsSelectable Then Continue For
                If e.IsSelected Then Continue For
                Dim entClass As eEntity.cEntity = e.EntityClass
                If entClass.Selects(e, point, radius) Then
                    ' showGrips is passed through unchanged here, whereas the line and window
                    ' overloads turn grips off for locked entities; the selection context records
                    ' the pick point and radius.
                    e.Select(showGrips, SelectionContext.GetNewPickPointSelectionContext(point, radius))
                    lSelectedEntities.Add(e)
                    reportSet.Add(e)
                    If [single] Then Exit For
                End If
            Next i
        End If
        ' The event is raised only when at least one entity changed, and the Boolean result tells
        ' the caller the same thing.
        If reportSet.Count > 0 Then
            OnSelectionChanged(reportSet)
            Return True
        Else
            Return False
        End If
    End Function
    Public Function SelectEntities(wbs As sWindowBoxUI,
                                           showGrips As Boolean, [single] As Boolean,
                                           Optional filter As EntityFilter = Nothing,
                                           Optional deselect As Boolean = False) As Boolean
        ' The window box is treated as an IBox, and its Crossing flag picks crossing or window
        ' behaviour in the box overload.
        Return SelectEntities(CType(wbs, IBox), wbs.Crossing, showGrips,
                                      [single], filter, deselect)
    End Function
    Public Function SelectEntities(point0 As Vector2d, point1 As Vector2d,
                                           showGrips As Boolean, [single] As Boolean,
                                           Optional filter As EntityFilter = Nothing,
                                           Optional deselect As Boolean = False) As Boolean
        If lCurrentEntityList.Count = 0 Then Return False
        Dim reportSet As New SelectionChangedEventArgs
        ' False is passed for the single argument, so the index returns every candidate near the
        ' line and [single] is applied only inside the loops.
        Dim selectables = lCurrentEntityList.spacialIndex.GetNearbyEntities(point0, point1, False, filter)
        Dim e As eEntity
        Dim i As Integer
        If deselect Then
            For i = selectables.Count - 1 To 0 Step -1
                e = selectables(i)
                If Not e.IsSelectable Then Continue For
                If Not e.IsSelected Then Continue For
                Dim entClass As eEntity.cEntity = e.EntityClass
                ' The entity class decides whether the segment from point0 to point1 touches the
                ' entity.
                If entClass.Selects(e, point0, point1) Then
                    e.Deselect()
                    lSelectedEntities.Remove(e)
                    reportSet.Add(e)
                    If [single] Then Exit For
                End If
            Next i
        Else
            For i = selectables.Count - 1 To 0 Step -1
                e = selectables(i)
                If Not e.IsSelectable Then Continue For
                If e.IsSelected Then Continue For
                Dim entClass As eEntity.cEntity = e.EntityClass
                If entClass.Selects(e, point0, point1) Then
                    ' Grips are shown only when requested and the entity is not locked.
                    e.Select(showGrips AndAlso Not e.IsLocked,
                             SelectionContext.GetNewCrossingLineSelectionContext(point0, point1))
                    lSelectedEntities.Add(e)
                    reportSet.Add(e)
                    If [single] Then Exit For
                End If
            Next i
        End If
        If reportSet.Count > 0 Then
            OnSelectionChanged(reportSet)
            Return True
        Else
            Return False
        End If

    End Function
    Public Function SelectEntities(box As IBox, crossing As Boolean,
                                           showGrips As Boolean, [single] As Boolean,
                                           Optional filter As EntityFilter = Nothing,
                                           Optional deselect As Boolean = False) As Boolean
        If lCurrentEntityList.Count = 0 Then Return False
        Dim reportSet As New SelectionChangedEventArgs
        ' Candidates come from the box alone; crossing is applied only in the per-entity test
        ' below.
        Dim selectables = lCurrentEntityList.spacialIndex.GetNearbyEntities(box, filter)
        Dim e As eEntity
        Dim i As Integer
        If deselect Then
            For i = selectables.Count - 1 To 0 Step -1
                e = selectables(i)
                If Not e.IsSelectable Then Continue For
                If Not e.IsSelected Then Continue For
                Dim entClass As eEntity.cEntity = e.EntityClass
                ' With crossing set, the entity class decides the hit with crossing rules;
                ' otherwise with window rules.
                If entClass.Selects(e, box, crossing) Then
                    e.Deselect()
                    lSelectedEntities.Remove(e)
                    reportSet.Add(e)
                    If [single] Then Exit For
                End If
            Next i
        Else
            For i = selectables.Count - 1 To 0 Step -1
                e = selectables(i)
                If Not e.IsSelectable Then Continue For
                If e.IsSelected Then Continue For
                Dim entClass As eEntity.cEntity = e.EntityClass
                If entClass.Selects(e, box, crossing) Then
                    e.Select(showGrips AndAlso Not e.IsLocked,
                             SelectionContext.GetNewWindowSelectionContext(box, crossing))
                    lSelectedEntities.Add(e)
                    reportSet.Add(e)
                    If [single] Then Exit For
                End If
            Next i
        End If
        If reportSet.Count > 0 Then
            OnSelectionChanged(reportSet)

            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Makes the entity selection match the grip selection: every currently selected entity is
    ''' deselected, then the owner of each selected grip is selected again without grips. The report
    ''' holds the old selection plus every grip owner, and the event is raised even when nothing
    ''' changed.
    ''' </summary>
    Friend Sub SyncSelectedEntitiesWithSelectedGrips(ByVal Optional suppressRegen As Boolean = False)
        ' The old selection is copied into the report before the list is cleared, so entities that
        ' lose their selection are still reported.
        Dim reportEvent As New SelectionChangedEventArgs(lSelectedEntities)
        For Each e As eEntity In lSelectedEntities
            e.Deselect()
        Next
        lSelectedEntities.Clear()
        For Each g As Grip In lSelectedGrips
            ' An entity with several selected grips is selected once per grip; its report entry is
            ' deduplicated by Add.
            g.Entity.Select(False, SelectionContext.NullSelectionContext)
            lSelectedEntities.Add(g.Entity)
            reportEvent.Add(g.Entity)
        Next
        OnSelectionChanged(reportEvent)
        ' Regen runs unless the caller asks to batch redraws.
        If Not suppressRegen Then Regen()
    End Sub
    ''' <summary>
    ''' Returns the first grip of e (after the optional filter) lying within pick tolerance of the
    ''' pick point, without changing any selection state; Nothing when no grip is close enough or
    ''' the entity's grips cannot be selected.
    ''' </summary>
    Friend Function GetSelectedGripPreview(ByVal e As eEntity,
                                           ByVal pb As sPickPoint,
                                           Optional filter As GripFilter = Nothing) As Grip
        If Not e.GripsSelectable Then Return Nothing
        ' Tolerance is half of the grip size converted to WCS plus the pick radius; e.g. Size 8 at
        ' 0.5 WCS per pixel gives 4, with radius 2 the tolerance is 0.5 * (4 + 2) = 3.
        Dim gp As Double = 0.5 * (e.CadPanel.GripStyle.Size * e.CadPanel.WCS_PCSScaleFactor + pb.RadiusWCS)

        For Each g As Grip In e.Grips
            If filter Is Nothing OrElse filter(g) Then
                If Vector2d.Distance(g.GrippedPoint, pb.PointWCS) <= gp Then Return g

            End If
        Next
        Return Nothing
    End Function
    Friend Function SelectGrips(ByVal e As eEntity,
                                ByVal pb As sPickPoint,
                                Optional filter As GripFilter = Nothing,
                                Optional deselect As Boolean = False,
                                Optional first As Boolean = False,
                                Optional suppressRegen As Boolean = False) As Boolean
        ' In this Boolean function, Return Nothing yields False.
        If Not e.GripsSelectable Then Return Nothing
        ' Grips are added to or removed from the collection returned by SelectedGrips.
        Dim grips = SelectedGrips
        ' Same tolerance rule as GetSelectedGripPreview, so a grip previewed there is selected
        ' here from the same pick.
        Dim gp As Double = 0.5 * (e.CadPanel.GripStyle.Size * e.CadPanel.WCS_PCSScaleFactor + pb.RadiusWCS)
        For Each g As Grip In e.Grips
            If filter Is Nothing OrElse filter(g) Then
                If Vector2d.Distance(g.GrippedPoint, pb.PointWCS) <= gp Then
                    If deselect Then
                        grips.Remove(g)
                    Else
                        grips.Add(g)
                    End If
                    ' Sets the function's return value; it stays False if no grip matched.
                    SelectGrips = True
                    ' With first set, only the first matching grip in e.Grips is affected.
                    If first Then Exit For
                End If
            End If
        Next
        ' Each call redraws unless suppressed; the collection overloads pass True and redraw once
        ' at the end.
        If Not suppressRegen Then Regen()
    End Function
    Friend Sub SelectGrips(ByVal entities As IEnumerable(Of eEntity),
                           ByVal pb As sPickPoint,
                           Optional filter As GripFilter = Nothing,
                           Optional deselect As Boolean = False,
                           Optional first As Boolean = False,
                           Optional suppressRegen As Boolean = False)
        For Each e As eEntity In entities
            ' The inner call suppresses its own redraw; with first set, the loop stops at the
            ' first entity that had a matching grip.
            If SelectGrips(e, pb, filter, deselect, first, True) Then If first Then Exit For
        Next
        If Not suppressRegen Then Regen()
    End Sub
    Friend Function SelectGrips(ByVal e As eEntity,
                                ByVal wb As sWindowBoxUI,
                                Optional filter As GripFilter = Nothing,
                                Optional deselect As Boolean = False,
                                Optional suppressRegen As Boolean = False) As Boolean
        ' Returns False when the entity's grips cannot be selected.
        If Not e.GripsSelectable Then Return Nothing
        Dim grips = SelectedGrips
        For Each g As Grip In e.Grips
            If filter Is Nothing OrElse filter(g) Then
                ' Window selection of grips tests whether the gripped point lies inside the window
                ' box.
                If Box.Contains(wb, g.GrippedPoint, True) Then
                    If deselect Then
                        grips.Remove(g)
                        ' On deselect the grip's own IsSelected flag is cleared as well as
                        ' removing it from the collection.
                        g.IsSelected = False
                    Else
                        grips.Add(g)
                    End If
                    SelectGrips = True
                End If
            End If
        Next
        If Not suppressRegen Then Regen()
    End Function
    Friend Function SelectGrips(ByVal entities As IEnumerable(Of eEntity),
                                ByVal wb As sWindowBoxUI,
                                Optional filter As GripFilter = Nothing,
                                Optional deselect As Boolean = False,
                                Optional suppressRegen As Boolean = False) As Boolean
        For Each e As eEntity In entities
            ' The fifth positional True is suppressRegen; the result is True if any entity had at
            ' least one matching grip.
            If SelectGrips(e, wb, filter, deselect, True) Then SelectGrips = True

        Next
        If Not suppressRegen Then Regen()
    End Function
    ''' <summary>
    ''' Like the window overload above, but first filters entities with entFilter; a Nothing
    ''' entFilter means every entity is processed.
    ''' </summary>
    Friend Sub SelectGrips(ByVal entities As IEnumerable(Of eEntity),
                           ByVal wb As sWindowBoxUI,
                           ByVal entFilter As EntityFilter, ByVal gFilter As GripFilter,
                           Optional deselect As Boolean = False,
                           Optional suppressRegen As Boolean = False)
        If entFilter Is Nothing Then
            For Each e As eEntity In entities
                ' Positional True suppresses per-entity redraws so only the final Regen runs.
                SelectGrips(e, wb, gFilter, deselect, True)
            Next
        Else
            For Each e As eEntity In entities
                If entFilter(e) Then SelectGrips(e, wb, gFilter, deselect, True)
            Next
        End If
        If Not suppressRegen Then Regen()
    End Sub
#End Region 'Layout

#Region "Transactions"

    ''' <summary>
    ''' Starts a command transactor when the panel is idle. It fails silently while the regen
    ''' monitor is checking, and otherwise shows a message and fails while reading, while open,
    ''' while another transactor is current, or while the main transactor's grip editor is active.
    ''' </summary>
    Public Function BeginTransaction(ByVal t As tTransactor) As Boolean
        If lRegenMonitor.IsChecking Then Return False
        If isReading OrElse lIsOpen OrElse lCurrentTransactor IsNot lMainTransactor OrElse lMainTransactor.GripEditorActive Then
            MessageBox.Show(Me, "The command '" & t.Name & "' cannot be run at this time.", "Command cannot run now", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End If
        ' The main transactor is suspended before the command becomes current and is resumed in
        ' CurrentTransactor_TransactionEnded.
        lMainTransactor.Suspend()
        lCurrentTransactor = t
        ' This overload has no caller callback, so any callback left from an earlier command is
        ' cleared.
        lCurrentTransactorCallback = Nothing
        ' The args route the end of the transaction back to CurrentTransactor_TransactionEnded,
        ' which restores the main transactor.
        Dim args As New TransactionArgs(Nothing, AddressOf CurrentTransactor_TransactionEnded, Nothing)
        args.Transactor = t
        ' Listeners are told of the new transactor before the command starts, and the name is
        ' logged before the command begins.
        RaiseEvent CurrentTransactorChanged(Me, args)
        transactionLog.Push(t.Name)
        t.BeginTransaction(args)
        Return True
    End Function
    ''' <summary>
    ''' Same start sequence without the message box, for callers that supply their own
    ''' TransactionArgs and callback.
    ''' </summary>
    Public Function BeginTransaction(ByVal t As tTransactor, ByVal e As TransactionArgs) As Boolean
        If lRegenMonitor.IsChecking Then Return False
        If isReading OrElse lIsOpen OrElse lCurrentTransactor IsNot lMainTransactor OrElse lMainTransactor.GripEditorActive Then
            Return False
        End If
        lMainTransactor.Suspend()
        lCurrentTransactor = t
        ' The caller's callback is kept and replaced with this panel's end handler; the handler
        ' puts it back and invokes it after cleanup.
        lCurrentTransactorCallback = e.Callback
        e.Callback = AddressOf CurrentTransactor_TransactionEnded
        e.Transactor = t
        RaiseEvent CurrentTransactorChanged(Me, e)
        transactionLog.Push(t.Name)
        t.BeginTransaction(e)
        Return True
    End Function
    ''' <summary>
    ''' Runs when the command transactor finishes: restores the caller's callback, makes the main
    ''' transactor current again, places an undo mark only for a successful command that does not
    ''' suppress it, and sets the status message. It then resumes the main transactor, invokes the
    ''' caller's callback and raises CurrentTransactorChanged.
    ''' </summary>
    Private Sub CurrentTransactor_TransactionEnded(ByVal e As TransactionArgs)
        Dim t As tTransactor = e.Transactor
        e.Callback = lCurrentTransactorCallback
        lCurrentTransactor = lMainTransactor
        If Not t.SuppressUndoMark AndAlso e.Result = TransactorResultEnum.Successful Then
            lUndoStack.PlaceUndoMark(t.Name)
        End If
        ' An empty return message clears the status line; otherwise it is appended to the
        ' transactor's status text, e.g. "Move" and "3 objects" give "Move 3 objects".
        If e.ReturnMessage = "" Then
            StatusMessage = ""
        Else
            StatusMessage = t.StatusMessage & " " & e.ReturnMessage
        End If
        lMainTransactor.Resume(False, True)
        ' The caller's callback runs only after the main transactor is current and resumed, so it
        ' can start another transaction.
        If e.Callback IsNot Nothing Then e.Callback.Invoke(e)
        RaiseEvent CurrentTransactorChanged(Me, e)
    End Sub
    ''' <summary>
    ''' Swaps in a substitute main transactor and keeps the old one in frozenMainTransactor; it
    ''' requires the main transactor to be current and allows only one level, since a second freeze
    ''' throws.
    ''' </summary>
    Friend Sub FreezeMainTransactor(ByVal newTransactor As tMain)
        If lCurrentTransactor IsNot lMainTransactor Then Throw New Exception("Main transctor is not current.")
        If newTransactor Is Nothing Then Throw New ArgumentNullException("newTransactor is Null.")
        If frozenMainTransactor IsNot Nothing Then Throw New Exception("Main transctor already frozen.")
        frozenMainTransactor = lMainTransactor
        lMainTransactor = newTransactor
        lCurrentTransactor = lMainTransactor
    End Sub
    ''' <summary>
    ''' Restores the frozen main transactor and makes it current; it throws if FreezeMainTransactor
    ''' was not called first.
    ''' </summary>
    Friend Sub ThawMainTransactor()
        If frozenMainTransactor Is Nothing Then Throw New Exception("Main transctor is not frozen.")
        lMainTransactor = frozenMainTransactor
        lCurrentTransactor = lMainTransactor
        frozenMainTransactor = Nothing
    End Sub

    Partial Public Class GripStyleClass
        ''' <summary>
        ''' Drawing resources for grips in each state; the locked state has a pen but no brush.
        ''' </summary>
        Public Event Changed As ObjectChangedEventHandler

        Friend defaultPen As Pen
        Friend defaultBrush As SolidBrush

        Friend highlightedPen As Pen
        Friend highlightedBrush As SolidBrush

        Friend lockedPen As Pen

        Friend selectedPen As Pen
        Friend selectedBrush As SolidBrush

        Friend trackingPen As Pen
        Friend trackingBrush As SolidBrush
    End Class
#End Region 'Transactions

#Region "Stake Controls"
    ''' <summary>
    ''' Builds a vertical tool strip docked on the right with its grip hidden, registers eight
    ''' command categories with ids 1 to 8, and adds a separator after them.
    ''' </summary>
    Private Sub InitToolStrip()
        lToolStrip = New ToolStrip
        With lToolStrip
            .Cursor = Cursors.Arrow
            .Dock = DockStyle.Right
            .LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.VerticalStackWithOverflow
            .GripStyle = ToolStripGripStyle.Hidden
        End With
        Controls.Add(lToolStrip)

        Dim iconImage As Image = Nothing

        Dim selectorPen As New Pen(Brushes.Gray)


        RegisterCommandCategory(1, "Annotate", My.Resources.Icon_TextStyle)
        RegisterCommandCategory(2, "Block", My.Resources.Icon_InsBlock)
        RegisterCommandCategory(3, "Control", My.Resources.Icon16_Sprocket)
        RegisterCommandCategory(4, "Copy", My.Resources.Icon_Copy)
        RegisterCommandCategory(5, "Create", My.Resources.Icon16_New)
        RegisterCommandCategory(6, "Edit", My.Resources.Icon16_Pencil)
        RegisterCommandCategory(7, "Layer", My.Resources.Icon_Layer)
        RegisterCommandCategory(8, "Printing", My.Resources.Icon16_Print)
        lToolStrip.Items.Add(New ToolStripSeparator)
    End Sub
#End Region 'Stake Controls

#Region "Translation"
    ''' <summary>
    ''' Converts a pixel length to WCS by multiplying by the WCS-per-pixel scale; e.g. 100 px at
    ''' 0.25 gives 25.
    ''' </summary>
    Public Function FromPCS(ByVal distance As Single) As Double Implements ITransformPCS.FromPCS
        Return distance * lWCS_PCSScaleFactor
    End Function
    ''' <summary>
    ''' Maps a pixel position to WCS: x is scaled and offset by the view's Left; y is flipped
    ''' because pixel y grows downward, then scaled and offset by Bottom. E.g. scale 0.5, Left 10,
    ''' Bottom 20, area height 600, pixel (200, 100) gives (110, 270).
    ''' </summary>
    Public Function FromPCS(ByVal x As Single, ByVal y As Single) As Vector2d Implements ITransformPCS.FromPCS
        Dim p As New Vector2d( _
                    x * lWCS_PCSScaleFactor + lCurrentViewLimit.Left, _
                    (drawingAreaHeight - y) * lWCS_PCSScaleFactor + lCurrentViewLimit.Bottom)
        ' For a rotated view the point is rotated about the view-limit location by the view angle,
        ' the inverse of the -lViewAngle rotation in ToPCS.
        If lViewAngle <> 0 Then Vector2d.Rotate(p, lCurrentViewLimit.Location, lViewAngle)
        Return p
    End Function
    Public Function FromPCS(ByVal rf As RectangleF) As IBox Implements ITransformPCS.FromPCS
        ' The rectangle's pixel bottom-left becomes the box's WCS corner, since pixel bottom is
        ' the smaller WCS y.
        Return New BoxAligned(FromPCS(rf.Left, rf.Bottom), FromPCS(rf.Width), FromPCS(rf.Height))
    End Function
    Public Function ToPCS(ByVal distance As Double) As Single Implements ITransformPCS.ToPCS
        ' Inverse of FromPCS for lengths, narrowed to Single for drawing.
        Return CSng(distance / lWCS_PCSScaleFactor)
    End Function
    Public Function ToPCS(ByVal x As Double, ByVal y As Double) As PointF Implements ITransformPCS.ToPCS
        Dim xPCS As Double
        Dim yPCS As Double
        ToPCS(x, y, xPCS, yPCS)
        Dim p As New PointF(CSng(xPCS), CSng(yPCS))
        Return p
    End Function
    ''' <summary>
    ''' Inverse of the pixel-to-WCS mapping: the rotation is undone first, then the offset is
    ''' subtracted, the result is divided by the scale and y is flipped. E.g. (110, 270) with scale
    ''' 0.5, Left 10, Bottom 20, height 600 gives x = 100 / 0.5 = 200 and y = 600 - 250 / 0.5 = 100.
    ''' </summary>
    Public Sub ToPCS(ByVal x As Double, ByVal y As Double, ByRef xPCS As Double, ByRef yPCS As Double) Implements ITransformPCS.ToPCS
        Dim tempX As Double
        Dim tempY As Double
        If lViewAngle = 0 Then
            xPCS = (x - lCurrentViewLimit.Left) / lWCS_PCSScaleFactor
            yPCS = drawingAreaHeight - (y - lCurrentViewLimit.Bottom) / lWCS_PCSScaleFactor
        Else
            Vector2d.Rotate(x, y, lCurrentViewLimit.Location, -lViewAngle, tempX, tempY)
            xPCS = (tempX - lCurrentViewLimit.Left) / lWCS_PCSScaleFactor
            yPCS = drawingAreaHeight - (tempY - lCurrentViewLimit.Bottom) / lWCS_PCSScaleFactor
        End If
    End Sub

    Public Function ToPCS(ByVal p As Vector2d) As PointF Implements ITransformPCS.ToPCS
        Return ToPCS(p(0), p(1))
    End Function
    Public Function ToPCS(ByVal points() As Vector2d) As PointF() Implements ITransformPCS.ToPCS
        ' Converts each point through the single-point overload.
        Return Array.ConvertAll(Of Vector2d, PointF)(points, AddressOf ToPCS)
    End Function
    ''' <summary>
    ''' For boxes that may be rotated on screen: center receives the PCS position of the box's
    ''' top-left corner, angle is the direction from that corner to the top-right corner in degrees,
    ''' and rect holds the unrotated pixel size placed at that corner.
    ''' </summary>
    Public Sub ToPCS(ByVal box As IBox, ByRef rect As RectangleF, ByRef center As PointF, ByRef angle As Single) Implements ITransformPCS.ToPCS
        'Rotated Boxes may not Be Axis Aligned.
        Dim TopRight As PointF = ToPCS(box.GetTopRight)
        center = ToPCS(box.GetTopLeft)
        angle = CSng(Vector2d.Angle(TopRight.X - center.X, TopRight.Y - center.Y) * 180 / System.Math.PI)
        rect.X = center.X
        rect.Y = center.Y
        rect.Width = ToPCS(box.Width)
        rect.Height = ToPCS(box.Height)
    End Sub
    ''' <summary>
    ''' Axis-aligned conversion: the top-left corner becomes the rectangle origin and only the sizes
    ''' are scaled, so a box rotated on screen is not represented exactly.
    ''' </summary>
    Public Function ToPCS(ByVal box As IBox) As RectangleF
        Dim upperLeft As PointF = ToPCS(box.Left, box.Top)
        Return New RectangleF(upperLeft.X, upperLeft.Y, ToPCS(box.Width), ToPCS(box.Height))
    End Function
    ''' <summary>
    ''' Converts a WCS arc to the square bounding rectangle and degree angles that a pixel arc is
    ''' drawn with.
    ''' </summary>
    Public Sub ToPCS(ByVal center As Vector2d, ByVal radiusWCS As Double,
                     ByVal startAngleWCS As Double, ByVal sweepAngleWCS As Double,
                     ByRef rect As RectangleF, ByRef startAnglePCS As Single, ByRef sweepAnglePCS As Single) Implements ITransformPCS.ToPCS
        Dim radiusPCS As Double = ToPCS(radiusWCS)
        Dim centerPCS As PointF = ToPCS(center)
        rect.X = CSng(centerPCS.X - radiusPCS)
        rect.Y = CSng(centerPCS.Y - radiusPCS)
        rect.Width = CSng(2 * radiusPCS)
        rect.Height = rect.Width

        'The PCS angles are upsidedown.
        startAnglePCS = CSng(360 - 180 / System.Math.PI * (startAngleWCS - lViewAngle))
        sweepAnglePCS = CSng(-180 / System.Math.PI * sweepAngleWCS)
    End Sub

#End Region 'Translation

#Region "View Control"
    ''' <summary>
    ''' Moves the current layout's view limit so it is centered on point while keeping its size;
    ''' e.g. a 100 by 50 view centered on (500, 300) gets its location at (450, 275).
    ''' </summary>
    Public Sub CenterView(ByVal point As Vector2d, suppressRegen As Boolean)
        Dim vDims As BoxAligned = CurrentLayout.ViewLimit
        vDims.Location.SetValues(point(0) - vDims.Width / 2, point(1) - vDims.Height / 2)
        ' For a rotated view the corner is rotated about the new center so the center stays on
        ' point.
        If lViewAngle <> 0 Then Vector2d.Rotate(vDims.Location, point, lViewAngle)
        If Not suppressRegen Then Regen()
    End Sub
    ''' <summary>
    ''' Rotates the view-limit corner about basePoint and adds the same delta to ViewAngle, so the
    ''' base point keeps its position in the rotated view.
    ''' </summary>
    Public Sub RotateView(ByVal basePoint As Vector2d, ByVal deltaAngle As Double)

        Vector2d.Rotate(lCurrentViewLimit.Location, basePoint, deltaAngle)
        ViewAngle += deltaAngle

    End Sub
#End Region 'View Control

#Region "Zoom Control"
    ''' <summary>
    ''' Fits newViewLimit into the drawing area of layout lo. The scale is the larger of the width
    ''' and height ratios, so the whole box fits, clamped to the layout's view-scale range. The view
    ''' size is then recomputed from the area's pixel size, so the result keeps the screen's aspect
    ''' and is centered on the requested box.
    ''' </summary>
    Public Sub SetViewLimit(ByVal newViewLimit As IBox, ByVal lo As Layout, ByRef wcs_pcs As Double)
        'wcsToPCS scale ratio is expressed in wcs units per pixel. So
        'larger values correspond to larger areas in wcs.
        Dim drawingAreaH As Integer = CInt(drawingAreaHeight)
        Dim drawingAreaW As Integer = Width - GetWidthOfEditors()
        Dim desiredWidth As Double = newViewLimit.Width
        Dim desiredHeight As Double = newViewLimit.Height
        ' When the editors are wider than the panel, half the panel width is used instead of a
        ' negative width.
        If drawingAreaW < 0 Then drawingAreaW = CInt(0.5 * Width)
        ' E.g. a box 1000 by 300 in a 500 by 300 pixel area gives ratios 2 and 1, so the scale is
        ' 2 and the view becomes 1000 by 600, centered vertically on the box.
        Dim ratio As Double = System.Math.Max(desiredWidth / drawingAreaW, desiredHeight / drawingAreaH)
        If ratio > lo.MaxViewScale Then
            wcs_pcs = lo.MaxViewScale
        ElseIf ratio < lo.MinViewScale Then
            wcs_pcs = lo.MinViewScale
        Else
            wcs_pcs = ratio
        End If
        desiredWidth = wcs_pcs * drawingAreaW
        desiredHeight = wcs_pcs * drawingAreaH
        Dim corner As Vector2d
        corner = New Vector2d(
            (newViewLimit.Left + newViewLimit.Right - desiredWidth) / 2,
            (newViewLimit.Top + newViewLimit.Bottom - desiredHeight) / 2)

        ' The corner is rotated about the layout's previous view-limit location, the same pivot
        ' ZoomBox used to rotate the box back.
        If lViewAngle <> 0 Then Vector2d.Rotate(corner, lo.ViewLimit.Location, lViewAngle)
        lo.ViewLimit.SetValues(corner, desiredWidth, desiredHeight)
    End Sub
    Public Sub SetViewLimit(ByVal newViewLimit As IBox, ByVal suppressRegen As Boolean)

        ' lWCS_PCSScaleFactor is passed ByRef, so the current scale is updated directly.
        SetViewLimit(newViewLimit, lCurrentLayout, lWCS_PCSScaleFactor)
        If Not suppressRegen Then Regen()
    End Sub
    ''' <summary>
    ''' Applies the same target box to every layout; only the current layout's resulting scale is
    ''' stored in lWCS_PCSScaleFactor.
    ''' </summary>
    Public Sub SetViewLimitAll(ByVal newViewLimit As IBox, ByVal suppressRegen As Boolean)
        Dim scaleFactor As Double
        For Each lo As Layout In LayoutDictionary
            SetViewLimit(newViewLimit, lo, scaleFactor)
            If lo Is lCurrentLayout Then lWCS_PCSScaleFactor = scaleFactor
        Next
        If Not suppressRegen Then Regen()
    End Sub
    ''' <summary>
    ''' Zooms to the bounding extents of the given entities, grown by inflateRatio times their
    ''' diagonal; e.g. a diagonal of 200 with the default 0.01 inflates by 2 units.
    ''' </summary>
    Public Sub Zoom(ByVal entities As IEnumerable,
                    Optional ByVal inflateRatio As Double = 0.01,
                    Optional ByVal suppressRegen As Boolean = False)

        Dim be As New BoundingBox
        BoundingBox.CalculateExtents(be, False, entities)
        Box.Inflate(be, inflateRatio * be.Diagonal)
        ZoomBox(be, lCurrentLayout, lWCS_PCSScaleFactor)

        If Not suppressRegen Then Regen()
    End Sub
    Public Sub ZoomBox(ByVal b As BoxAligned, ByVal suppressRegen As Boolean)

        ZoomBox(b, lCurrentLayout, lWCS_PCSScaleFactor)
        If Not suppressRegen Then Regen()
    End Sub
    Public Sub ZoomBox(ByVal b As BoxAligned, ByVal suppressRegen As Boolean, ByVal inflateRatio As Double)
        ' Inflates a clone so the caller's box is left unchanged.
        Dim b2 As BoxAligned = b.Clone
        Box.Inflate(b2, inflateRatio * b.Diagonal)
        ZoomBox(b2, lCurrentLayout, lWCS_PCSScaleFactor)
        If Not suppressRegen Then Regen()
    End Sub
    ''' <summary>
    ''' With a view angle, the box corners are rotated back by -lViewAngle about the layout's
    ''' view-limit location and their bounding box is used, so SetViewLimit's rotation puts the view
    ''' over the requested area.
    ''' </summary>
    Public Sub ZoomBox(ByVal b As BoxAligned, ByVal lo As Layout, ByRef wcs_pc As Double)
        'Creates an an Axis Aligned Rectangle that will circumscribe b when
        'it has been rotated back by lViewAngle.
        Dim bb As IBox
        If lViewAngle = 0 Then
            bb = b
        Else
            Dim ppts As Vector2d() = b.GetPoints(False)
            Vector2d.Rotate(ppts, lo.ViewLimit.Location, -lViewAngle)
            Dim bbt As New BoundingBox
            BoundingBox.CalculateExtents(bbt, ppts)
            bb = bbt
        End If

        SetViewLimit(bb, lo, wcs_pc)
    End Sub
    Public Sub ZoomExtents(ByVal suppressRegen As Boolean)
        ' Zooms to the extents of the current entity list.
        ZoomBox(CurrentEntityList.Extents, suppressRegen)
    End Sub
    ''' <summary>
    ''' Zooms each layout to its own entity extents; only the current layout's scale is kept in
    ''' lWCS_PCSScaleFactor, and one Regen runs at the end.
    ''' </summary>
    Public Sub ZoomExtentsAll(ByVal suppressRegen As Boolean)
        Dim scaleFactor As Double
        For Each lo As Layout In LayoutDictionary
            ZoomBox(lo.EntityList.Extents, lo, scaleFactor)
            If lo Is lCurrentLayout Then lWCS_PCSScaleFactor = scaleFactor
        Next
        If Not suppressRegen Then Regen()
    End Sub
#End Region 'Zoom Control

End Class
