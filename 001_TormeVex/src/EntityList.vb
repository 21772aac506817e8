' Supplies the padding switch and class-based comparer used by the EntityList members, and the
' spatial index that answers area queries. The index splits the list's extents, taken when it is
' built, into a grid of bins and stores each entity in the bins its entity class accepts, with a
' dictionary from entity to bins so it can be removed again. Entities to place wait in a queue
' that a thread-pool worker drains; the grid is rebuilt first when the list's extents have
' changed. The list's events drive it: ListChanged queues or removes entities, Closed starts the
' worker, and Opened and extents changes cancel it. Queries hold lockingObject, gather bin
' contents plus any still-queued entities, and use a per-query tag to return each entity once.
Imports MainClassLibrary
Imports MainClassLibrary.IO1
Imports System.Drawing
Imports System.Drawing.Drawing2D

Partial Public Class EntityList
    'members of EntityList defined in other files:
    '    Fields, events, properties and constructor: see EntityList.Declarations.vb
    '    Methods: see EntityList.Methods.vb

    'Overridable read-only properties:
    Protected Overridable ReadOnly Property AddExtentsPadding() As Boolean
        Get
            ' With False, CalculateExtents only widens a zero width or height by 1% of the
            ' annotation scale on each side; a subclass returning True gets the padding to at
            ' least one annotation scale plus a 1% margin.
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Compares by the entity class's DrawOrderPriority, so in an ascending sort the lower priority
    ''' comes first, i.e. is drawn behind. On equal priority a shape comes before a non-shape, and
    ''' between two shapes the order is Solid hatch, then None, then any other pattern; two entities
    ''' of the same group compare equal. SetDrawOrder's ByEntityType puts e1 above e2 only when this
    ''' returns more than 0.
    ''' </summary>
    Private Class EntityComparerByClass
        Implements IComparer(Of eEntity)

        Public Function Compare(x As eEntity, y As eEntity) As Integer Implements IComparer(Of eEntity).Compare
            Dim result As Integer = x.EntityClass.DrawOrderPriority.CompareTo(y.EntityClass.DrawOrderPriority)
            If result = 0 Then
                If GetType(IeShape).IsAssignableFrom(x.GetType) AndAlso GetType(IeShape).IsAssignableFrom(y.GetType) Then
                    Dim shapeX As IeShape = DirectCast(x, IeShape)
                    Dim shapeY As IeShape = DirectCast(y, IeShape)
                    If shapeX.HatchPattern = HatchPatternEnum.Solid AndAlso shapeY.HatchPattern <> HatchPatternEnum.Solid Then Return -1
                    If shapeX.HatchPattern <> HatchPatternEnum.Solid AndAlso shapeY.HatchPattern = HatchPatternEnum.Solid Then Return 1
                    If shapeX.HatchPattern = HatchPatternEnum.None AndAlso shapeY.HatchPattern <> HatchPatternEnum.None Then Return -1
                    If shapeX.HatchPattern <> HatchPatternEnum.None AndAlso shapeY.HatchPattern = HatchPatternEnum.None Then Return 1
                Else
                    If GetType(IeShape).IsAssignableFrom(x.GetType) Then Return -1
                    If GetType(IeShape).IsAssignableFrom(y.GetType) Then Return 1
                    Return 0
                End If
            Else
                Return result
            End If
            Return 0
        End Function
    End Class

    ''' <summary>
    ''' Stores the enumerable reference it is given and exposes it through Entities.
    ''' </summary>
    Public Class EntitiesInvalidatedEventArgs
        Inherits EventArgs
        Public ReadOnly Property Entities() As IEnumerable
            Get
                Return lEntities
            End Get
        End Property
        Sub New(ByVal entities As IEnumerable)
            lEntities = entities
        End Sub
        Private lEntities As IEnumerable
    End Class

    'This class is used to define a spacial index to this particular list.
    Friend Class SpacialIndexClass
        Implements IDisposable

        ''' <summary>
        ''' An axis-aligned grid cell with its own entity list. Dispose empties the list and sets it
        ''' to Nothing, so a disposed bin must not be used again; Clear disposes all bins before the
        ''' grid is rebuilt.
        ''' </summary>
        Public Class BinClass
            Inherits BoxAligned
            Public ReadOnly Property IsDisposed As Boolean
                Get
                    Return lIsDisposed
                End Get
            End Property

            ''' <summary>
            ''' No duplicate check: the worker relies on RemoveInternal having taken the entity out
            ''' of its old bins before it is queued again.
            ''' </summary>
            Protected Friend Overridable Sub Add(e As eEntity)
                entities.Add(e, False)
            End Sub

            Protected Friend Overridable Sub Dispose()
                lIsDisposed = True
                entities.Clear()
                entities = Nothing
            End Sub

            Public Sub New(location As Vector2d, width As Double, height As Double)
                MyBase.New(location, width, height)
            End Sub

            Protected Friend Overridable Sub Remove(e As eEntity)
                entities.Remove(e)
            End Sub

            ''' <summary>
            ''' Friend so that queries read bin contents directly under the index's lock.
            ''' </summary>
            Friend entities As New List(Of eEntity)({})
            Private lIsDisposed As Boolean
        End Class

        'Fields:
        Private baseExtents As New BoundingBox 'initial extents at time of the creation of the bins.
        'default values for constructing the index
        Friend binCapacity As Int32 = 20
        'at minimum there will be 5 bins in the shorter direction, probably more in the other direction
        Friend binCountMin As Int32 = 5
        Private cadPanel As CadPanel
        ''' <summary>
        ''' lColumnCount and lRowCount are set by ProcessExtents to between 1 and 50 each, and are 0
        ''' after Clear.
        ''' </summary>
        Private lColumnCount As Int32
        Private binCountTotal As Int32
        Private lBinHeight As Double
        ''' <summary>
        ''' A fraction of a bin added on each side when a box is mapped to bins, so that an edge
        ''' just past a bin boundary still includes the neighbouring bin.
        ''' </summary>
        Private binIndexFuzz As Double = 0.05
        Private lBins As BinClass(,)
        Private lBinWidth As Double
        ''' <summary>
        ''' Lists the bins an indexed entity is in; an entry also means this index has subscribed to
        ''' the entity's bounding box Changed event.
        ''' </summary>
        Private dictEntity_Bins As New Dictionary(Of eEntity, List(Of BinClass))
        Private lEntityList As EntityList
        ''' <summary>
        ''' True once the grid matches the current extents; cleared when the list's extents change.
        ''' While it is False every query returns an empty list and ListChanged is ignored.
        ''' </summary>
        Private extentsValid As Boolean
        ''' <summary>
        ''' Entities waiting to be put into bins; queries also scan it, so entities not yet indexed
        ''' are still found.
        ''' </summary>
        Private indexQueue As New ListSyncLock(Of eEntity)
        Private isNullExtents As Boolean
        ''' <summary>
        ''' Set only when the worker drains the queue without being cancelled; queuing or removing
        ''' any entity clears it, and ProcessQueue does nothing while it is True.
        ''' </summary>
        Private lIsUpdated As Boolean
        ''' <summary>
        ''' Guards the bins, the dictionary, the queue and the flags between the worker thread and
        ''' callers; it is separate from the list's own lockingObject.
        ''' </summary>
        Private lockingObject As New Object
        Private lRowCount As Int32
        ''' <summary>
        ''' Stamp for the current query. tagNext is Shared, so tags are unique across every index,
        ''' and after Int32.MaxValue it starts again at 0.
        ''' </summary>
        Private tag As Int32
        ''' <summary>
        ''' Coordinates the single worker: cancel requests, restarts and the finished state.
        ''' </summary>
        Private lThreadState As New ThreadState
        Private disposedValue As Boolean ' To detect redundant calls
        Private Shared tagNext As Int32 = 1

        'Properties:
        Default Public ReadOnly Property Bin(rowIndex As Int32, columnIndex As Int32) As BinClass
            Get
                ' Indexed by row and then column; row 0 is the bottom row.
                Return lBins(rowIndex, columnIndex)
            End Get
        End Property

        Public ReadOnly Property BinHeight() As Double
            Get
                Return lBinHeight
            End Get
        End Property

        Public ReadOnly Property BinWidth() As Double
            Get
                Return lBinWidth
            End Get
        End Property

        Public ReadOnly Property Bins(e As eEntity) As ReadOnlyList(Of BinClass)
            Get
                If dictEntity_Bins.ContainsKey(e) = True Then
                    ' Nothing when the entity is in no bin: not yet processed, still queued, or
                    ' accepted by no bin.
                    Return dictEntity_Bins(e).ReadOnlyList
                Else
                    Return Nothing
                End If
            End Get
        End Property

        Public ReadOnly Property Bins() As BinClass(,)
            Get
                If lBins Is Nothing Then Return Nothing
                ' A shallow copy: the array is new, but the bins are the same objects.
                Return DirectCast(lBins.Clone, BinClass(,))
            End Get
        End Property

        Public ReadOnly Property ColumnCount() As Int32
            Get
                Return lColumnCount
            End Get
        End Property

        Public ReadOnly Property EntityList() As EntityList
            Get
                Return lEntityList
            End Get
        End Property

        Public ReadOnly Property IsBuilt() As Boolean
            Get
                Return Not (lBins Is Nothing)
            End Get
        End Property

        Public ReadOnly Property IsQueued(e As eEntity) As Boolean
            Get
                Return indexQueue.Contains(e)
            End Get
        End Property

        Public ReadOnly Property IsUpdated() As Boolean
            Get
                Return lIsUpdated
            End Get
        End Property

        Public ReadOnly Property RowCount() As Int32
            Get
                Return lRowCount
            End Get
        End Property

        Public ReadOnly Property ThreadState() As ThreadState
            Get
                Return lThreadState
            End Get
        End Property

        ''' <summary>
        ''' Callers hold lockingObject. The queue is emptied too, and this is safe because the
        ''' following ProcessExtents queues every entity of the list again. When no grid exists the
        ''' counts are 0 and the loops do nothing.
        ''' </summary>
        Private Sub Clear()
            For Each e As eEntity In dictEntity_Bins.Keys
                RemoveHandler e.BoundingBox.Changed, AddressOf EntityBoundingBox_Changed
            Next e
            For r As Int32 = 0 To lRowCount - 1
                For c As Int32 = 0 To lColumnCount - 1
                    lBins(r, c).Dispose()
                Next c
            Next r
            dictEntity_Bins.Clear()
            indexQueue.Clear()
            lBins = Nothing
            lRowCount = 0
            lColumnCount = 0
            binCountTotal = 0
        End Sub

        ''' <summary>
        ''' Debug drawing: fills in translucent red the bins that hold atPoint, then draws the
        ''' entities the index returns for that point highlighted. It does nothing when the base
        ''' extents have a zero diagonal.
        ''' </summary>
        Friend Sub DrawBin(g As Graphics, cp As CadPanel, atPoint As Vector2d)
            If baseExtents.Diagonal = 0 Then Exit Sub
            Dim rowIndexRange(1) As Int32
            Dim colIndexRange(1) As Int32
            GetBinIndices(atPoint, 0, rowIndexRange, colIndexRange)
            Dim binPen As New Pen(Brushes.Red)
            Dim binBrush As New SolidBrush(Color.FromArgb(100, Color.Red))
            Dim matrix As New Drawing2D.Matrix
            Dim rot As Single
            Dim loc As PointF
            Dim rect As RectangleF
            Dim bin As BinClass
            For i As Int32 = rowIndexRange(0) To rowIndexRange(1)
                For j As Int32 = colIndexRange(0) To colIndexRange(1)
                    bin = lBins(i, j)
                    ' Each bin is converted to panel coordinates with a rotation; the graphics
                    ' state is saved and restored around the rotated fill, so the transform set
                    ' for it does not carry over to later drawing.
                    cp.ToPCS(bin, rect, loc, rot)
                    Dim gs As GraphicsState = g.Save
                    matrix.Reset()
                    matrix.RotateAt(rot, loc)
                    g.Transform = matrix
                    g.FillRectangle(binBrush, Rectangle.Round(rect))
                    g.Restore(gs)
                Next j
            Next i
            binPen.Dispose()
            binBrush.Dispose()
            matrix.Dispose()
            Dim nbyEnts As ReadOnlyList(Of eEntity) = GetNearbyEntities(atPoint, 0, False)
            If nbyEnts.Count > 0 Then
                Dim dArgs As New DrawArgs(DirectCast(cp.CurrentEntityList, EntityList), g, cp, cp, DrawContextEnum.Highlight Or DrawContextEnum.SelectedTemp, False, Color.Transparent)
                eEntity.Draw(nbyEnts, dArgs)
            End If
        End Sub

        ''' <summary>
        ''' Debug drawing: outlines every bin and writes its entity count at the bin's corner.
        ''' </summary>
        Friend Sub DrawBins(g As Graphics, t As ITransformPCS)
            If baseExtents.Diagonal = 0 Then Exit Sub
            Dim binPen As New Pen(Brushes.Red)
            Dim matrix As New Drawing2D.Matrix
            Dim rot As Single
            Dim loc As PointF
            For i As Int32 = 0 To lRowCount - 1
                For j As Int32 = 0 To lColumnCount - 1
                    Dim rect As RectangleF
                    t.ToPCS(lBins(i, j), rect, loc, rot)
                    Dim gs As GraphicsState = g.Save
                    matrix.Reset()
                    matrix.RotateAt(rot, loc)
                    g.Transform = matrix
                    g.DrawString(lBins(i, j).entities.Count.ToString, FontManager.GetFont("Arial", 10, FontStyle.Regular, GraphicsUnit.Point, 1, False), binPen.Brush, rect.Location)
                    g.DrawRectangle(Pens.Red, Rectangle.Round(rect))
                    g.Restore(gs)
                Next j
            Next i
            binPen.Dispose()
            matrix.Dispose()
        End Sub

        Private Sub EntityBoundingBox_Changed(sender As Object, e As EventArgs)
            ' The sender is the entity's bounding box, and its Entity leads back to the entity to
            ' queue again.
            QueueEntity(DirectCast(sender, eEntity.EntityBoundingBox).Entity)
        End Sub

        ''' <summary>
        ''' The worker is cancelled and both flags are cleared, so the next worker run throws away
        ''' the grid and builds a new one from the current extents; until then queries return
        ''' nothing.
        ''' </summary>
        Private Sub EntityListExtents_Changed(sender As Object, e As EventArgs)
            If lThreadState.IsWorking = True Then
                lThreadState.Cancel()
            End If
            SyncLock lockingObject
                extentsValid = False
                lIsUpdated = False
            End SyncLock
        End Sub

        Private Sub EntityList_Closed(sender As Object, e As EventArgs)
            ' Indexing of queued entities is deferred until the list is closed.
            ProcessQueue()
        End Sub

        Private Sub EntityList_ListChanged(sender As Object, e As ListChangedEventArgs)
            ' Ignored while no valid grid exists, because building the grid queues every entity of
            ' the list anyway.
            If extentsValid = False Then Exit Sub
            Select Case e.ListChangedType
                Case ListChangedType.AddItems
                    QueueEntities(e.ItemsAddedOrRemoved)

                Case ListChangedType.RemoveItems
                    ' By the time this event arrives, the removed entities already have handle 0.
                    RemoveRange(e.ItemsAddedOrRemoved)

                Case ListChangedType.ItemChanged
                    QueueEntity(DirectCast(e.ChangedItem, eEntity))
            End Select
        End Sub

        Private Sub EntityList_Opened(sender As Object, e As EventArgs)
            ' Cancels a running worker so that editing does not race with indexing; the worker is
            ' restarted on Closed.
            If lThreadState.IsWorking = True Then
                lThreadState.Cancel()
            End If
        End Sub

        'Internal/Protected functions
        Protected Overridable Function GetNewBin(location As Vector2d, width As Double, height As Double) As BinClass
            ' Overridable factory, so that a subclass can fill the grid with its own bin type.
            Return New BinClass(location, width, height)
        End Function

        Private Function GetBinIndices(point As Vector2d, fuzz As Double,
                                       ByRef rowIndexRange As Int32(), ByRef colIndexRange As Int32()) As Boolean
            'Returns True if successful, False if the SpacialIndex has not been initialized
            'by virtue of a call to ProcessExtents.
            'if the returned indexRange is such that BinIndex1 > BinIndex2, then the point
            'is not inside of the range covered by the bins.
            If extentsValid = False Then Return False
            ' fuzz is the full width of a square centred on the point, so half of it is applied on
            ' each side. Because the bin width is the extents width divided by the column count,
            ' the high column equals floor((x + fuzz/2 - left) / binWidth). Example: left 0, 10
            ' columns 10 wide, x = 25, fuzz 0: both ends are 2; x = 30 gives 3. Both ends are
            ' clamped to 0..count-1, so x = 150 maps to column 9 and x = -50 to column 0, and with
            ' a non-negative fuzz the high end is never below the low end.
            fuzz /= 2.0#
            colIndexRange(0) = CInt(Math.Max(0, Math.Min(lColumnCount - 1, Math.Floor((point.Item(0) - fuzz - baseExtents.Left) / lBinWidth))))
            colIndexRange(1) = CInt(Math.Min(lColumnCount - 1, Math.Max(0, Math.Floor(lColumnCount - (baseExtents.Right - point.Item(0) - fuzz) / lBinWidth))))
            rowIndexRange(0) = CInt(Math.Max(0, Math.Min(lRowCount - 1, Math.Floor((point.Item(1) - fuzz - baseExtents.Bottom) / lBinHeight))))
            rowIndexRange(1) = CInt(Math.Min(lRowCount - 1, Math.Max(0, Math.Floor(lRowCount - (baseExtents.Top - point.Item(1) - fuzz) / lBinHeight))))
            Return True
        End Function

        ''' <summary>
        ''' Does not check extentsValid, so callers check it first. Example with 10-wide columns
        ''' from 0: a box left of 20.3 gives floor(2.03 - 0.05) = 1, so bin 1 is included; a box
        ''' right of 29.7 gives floor(2.97 + 0.05) = 3.
        ''' </summary>
        Friend Sub GetBinIndices(b As IBox, ByRef rowIndexRange As Int32(), ByRef colIndexRange As Int32())
            'If the returned indexRange is such that R1 > R2 or C1 > C2 then the box is
            'wholely off of the bins array.
            colIndexRange(0) = CInt(Math.Max(0, Math.Min(lColumnCount - 1, Math.Floor((b.Left - baseExtents.Left) / lBinWidth - binIndexFuzz))))
            colIndexRange(1) = CInt(Math.Min(lColumnCount - 1, Math.Max(0, Math.Floor(lColumnCount - (baseExtents.Right - b.Right) / lBinWidth + binIndexFuzz))))
            rowIndexRange(0) = CInt(Math.Max(0, Math.Min(lRowCount - 1, Math.Floor((b.Bottom - baseExtents.Bottom) / lBinHeight - binIndexFuzz))))
            rowIndexRange(1) = CInt(Math.Min(lRowCount - 1, Math.Max(0, Math.Floor(lRowCount - (baseExtents.Top - b.Top) / lBinHeight + binIndexFuzz))))
        End Sub

        Private Function GetBinIndices(point0 As Vector2d, point1 As Vector2d,
                                       ByRef rowIndexRange As Int32(), ByRef colIndexRange As Int32()) As Boolean
            'This returns the bin index values for the range covered by a box defined by
            'point0 and point1. Returns False if the SpacialIndex has not been initialized
            'by virtue of a call to ProcessExtents.
            'If the returned indexRange is such that rLow > rHigh or
            'cLow > cHigh, then the box defined by point0/point1 is wholely outside of the range covered
            'by the bins.
            If extentsValid = False Then
                Return False
            End If
            Dim lDouble As Double
            ' The two points are ordered with Min and Max first, so either pair of opposite
            ' corners gives the same range.
            Dim l As Double = Math.Min(point0.Item(0), point1.Item(0))
            Dim r As Double = Math.Max(point0.Item(0), point1.Item(0))
            colIndexRange(0) = CInt(Math.Max(0, Math.Min(lColumnCount - 1, Math.Floor((l - baseExtents.Left) / lBinWidth - binIndexFuzz))))
            colIndexRange(1) = CInt(Math.Min(lColumnCount - 1, Math.Max(0, Math.Floor(lColumnCount - (baseExtents.Right - r) / lBinWidth + binIndexFuzz))))
            lDouble = Math.Min(point0.Item(1), point1.Item(1))
            Dim rDouble As Double = Math.Max(point0.Item(1), point1.Item(1))
            rowIndexRange(0) = CInt(Math.Max(0, Math.Min(lRowCount - 1, Math.Floor((lDouble - baseExtents.Bottom) / lBinHeight - binIndexFuzz))))
            rowIndexRange(1) = CInt(Math.Min(lRowCount - 1, Math.Max(0, Math.Floor(lRowCount - (baseExtents.Top - rDouble) / lBinHeight + binIndexFuzz))))
            Return True
        End Function

        Friend Sub New(cp As CadPanel, lst As EntityList)
            cadPanel = cp
            lEntityList = lst
            ' The grid is built at once from the list's current extents, and all existing entities
            ' are queued.
            ProcessExtents()                                      'this process will not start a thread
            ' These subscriptions are removed again in Dispose.
            AddHandler lEntityList.Closed, AddressOf EntityList_Closed
            AddHandler lEntityList.ListChanged, AddressOf EntityList_ListChanged
            AddHandler lEntityList.Opened, AddressOf EntityList_Opened
            AddHandler lEntityList.Extents.Changed, AddressOf EntityListExtents_Changed
        End Sub

        Public Sub ProcessQueue()
            'Manage spacial index
            If lIsUpdated = False Then
                ' A worker is queued on the thread pool only when lThreadState.CancelAndRestart
                ' returns True.
                If lThreadState.CancelAndRestart Then
                    System.Threading.ThreadPool.QueueUserWorkItem(AddressOf ProcessQueueInternal)
                End If
            End If
        End Sub

        Private Sub ProcessExtents()
            'Subroutine used to initialize class data and load any entities present at the time
            'this procedure is called.
            '
            'No lock is taken here because this is called within an executing thread by another
            'synchronized subroutine that already holds the lock.
            Box.Assign(lEntityList.Extents, baseExtents)
            ' A zero width or height builds no bins and leaves extentsValid False, so queries
            ' return nothing until the extents change.
            isNullExtents = Not (baseExtents.Height <> 0 AndAlso baseExtents.Width <> 0)
            If isNullExtents = False Then
                Dim newBin As BinClass
                With baseExtents
                    ' Example: 2000 entities with a bin capacity of 20 gives ceiling(sqrt(100)) =
                    ' 10. Extents 400 by 200 at scale 100 then give a bin size of min(400/10,
                    ' 1000) = 40, so 10 columns and 5 rows of 40 by 40. The 100 by 100 extents of
                    ' an empty list give 5 by 5 bins of 20. Counts are rounded, not truncated,
                    ' when stored, and capped at 50 per direction.
                    Dim desiredCount As Int32 = Math.Max(Me.binCountMin, Math.Ceiling(Math.Sqrt(lEntityList.Count / Me.binCapacity)))
                    Dim desiredBinDiagonal As Double = Math.Min(Math.Max(.Width, .Height) / desiredCount, lEntityList.AnnotationScale * 10)
                    lColumnCount = Math.Min(50, Math.Max(1, .Width / desiredBinDiagonal))
                    lRowCount = Math.Min(50, Math.Max(1, .Height / desiredBinDiagonal))
                    binCountTotal = lColumnCount * lRowCount
                    lBins = New BinClass(lRowCount - 1, lColumnCount - 1) {}
                    lBinWidth = .Width / lColumnCount
                    lBinHeight = .Height / lRowCount
                    ' Bins are laid out from the extents' location, moving right along each row
                    ' and then up by one row, matching GetBinIndices, which counts rows from the
                    ' bottom.
                    Dim pt As Vector2d = .Location.Clone
                    For i As Int32 = 0 To lRowCount - 1
                        For j As Int32 = 0 To lColumnCount - 1
                            newBin = GetNewBin(pt, lBinWidth, lBinHeight)
                            lBins(i, j) = newBin
                            pt.Item(0) += lBinWidth
                        Next j
                        pt.Item(0) = .Location.Item(0)
                        pt.Item(1) += lBinHeight
                    Next i
                    extentsValid = True
                    ' The list's lock is taken because Add and Remove change the list under it, so
                    ' the copy into the queue never sees a list changing midway.
                    SyncLock lEntityList.lockingObject
                        indexQueue.AddRange(lEntityList)
                    End SyncLock
                End With
            End If 'If isNullExtents = False Then

        End Sub

        ''' <summary>
        ''' Runs on a thread-pool thread. It rebuilds the grid if it is stale, then takes queued
        ''' entities from the head one at a time. The candidate bins come from the bounding box, but
        ''' the entity's class decides through Indexes which of them actually hold it. The bin
        ''' checks run outside the lock, so queries are not blocked; the commit rechecks
        ''' cancellation under the lock. FinishWorking is reached whether or not any work was done.
        ''' </summary>
        Private Sub ProcessQueueInternal()

            If lIsUpdated = False Then
                SyncLock lockingObject
                    If extentsValid = False Then
                        Clear()
                        ProcessExtents()
                    End If
                End SyncLock

                Dim colIndexRange(1) As Int32
                Dim rowIndexRange(1) As Int32
                Dim addToBins As New List(Of BinClass)({})
                Dim bin As BinClass
                Dim e As eEntity
                Dim eClass As eEntity.cEntity
                Dim canceled As Boolean

                While indexQueue.Count > 0
                    e = indexQueue(0)
                    eClass = e.EntityClass
                    GetBinIndices(e.BoundingBox, rowIndexRange, colIndexRange)
                    addToBins.Clear()
                    For i As Int32 = rowIndexRange(0) To rowIndexRange(1)
                        For j As Int32 = colIndexRange(0) To colIndexRange(1)
                            bin = lBins(i, j)
                            ' Cancellation is checked after each bin, so a large entity can be
                            ' abandoned partway; it stays at the head of the queue for the next
                            ' run.
                            If eClass.Indexes(e, bin) Then addToBins.Add(bin, False)
                            If lThreadState.IsCanceled Then
                                canceled = True
                                Exit While
                            End If
                        Next j
                    Next i
                    SyncLock lockingObject
                        If lThreadState.IsCanceled Then
                            canceled = True
                            Exit While
                        End If
                        ' An entity that no bin accepts is still removed from the queue, but it
                        ' gets no dictionary entry and no bounding box subscription from this
                        ' index.
                        If addToBins.Count > 0 AndAlso dictEntity_Bins.ContainsKey(e) = False Then
                            dictEntity_Bins.Add(e, New List(Of BinClass)({}))
                            AddHandler e.BoundingBox.Changed, AddressOf EntityBoundingBox_Changed
                        End If
                        For Each bin In addToBins
                            dictEntity_Bins(e).Add(bin, False)
                            bin.Add(e)
                        Next bin
                        indexQueue.RemoveAt(0)
                    End SyncLock
                End While
                If canceled = False Then
                    SyncLock lockingObject
                        If lThreadState.IsCanceled Then
                            canceled = True
                        Else
                            ' Set under the lock, after a last cancel check, so a queue or remove
                            ' arriving meanwhile cannot be lost behind a True flag.
                            lIsUpdated = True
                        End If
                    End SyncLock
                    If canceled = False Then
                        ' The event is handed to the panel's InvocationQueue instead of being
                        ' raised on this worker thread.
                        lEntityList.CadPanel.InvocationQueue.Enqueue(New IO1.GenericDelegate(AddressOf lEntityList.NotifySpacialIndexUpdated))
                    End If
                End If
            End If
            lThreadState.FinishWorking()
        End Sub

        ''' <summary>
        ''' Does nothing if the entity is already queued. Otherwise it takes the entity out of its
        ''' bins, which cancels a running worker, and queues it again. Only a cancelled worker is
        ''' restarted here, and only if the list is closed; if the list is open, Closed restarts it,
        ''' and Invalidate starts processing itself.
        ''' </summary>
        Friend Sub QueueEntity(e As eEntity)
            Dim canceled As Boolean
            SyncLock lockingObject
                If indexQueue.Contains(e) = False Then
                    RemoveInternal(e, canceled)
                    indexQueue.Add(e, False)
                    lIsUpdated = False
                End If
            End SyncLock
            'if a running thread was canceled and the entity list is closed, reprocessing is started here.
            If canceled = True AndAlso lEntityList.lIsOpen = False Then ProcessQueue()
        End Sub

        ''' <summary>
        ''' Same as QueueEntity for many entities, under one acquisition of the lock.
        ''' </summary>
        Private Sub QueueEntities(entities As IEnumerable)
            Dim canceled As Boolean
            SyncLock lockingObject
                For Each e As eEntity In entities
                    If indexQueue.Contains(e) = False Then
                        RemoveInternal(e, canceled)
                        indexQueue.Add(e, False)
                        lIsUpdated = False
                    End If
                Next e
            End SyncLock
            'if a running thread was canceled and the entity list is closed, reprocessing is started here.
            If canceled = True AndAlso lEntityList.lIsOpen = False Then ProcessQueue()
        End Sub

        Private Sub Remove(e As eEntity)
            'this procedure should cancel a thread and therefore potentially restart a task track
            Dim canceled As Boolean
            SyncLock lockingObject
                RemoveInternal(e, canceled)
            End SyncLock
            'if a running thread was canceled and the entity list is closed, reprocessing is started here.
            If canceled = True AndAlso lEntityList.lIsOpen = False Then ProcessQueue()
        End Sub

        ''' <summary>
        ''' Callers must hold lockingObject. canceled is only ever set to True, so callers start it
        ''' at False. lIsUpdated is cleared even when the entity was in neither the queue nor any
        ''' bin.
        ''' </summary>
        Private Sub RemoveInternal(e As eEntity, ByRef canceled As Boolean)

            'this procedure should cancel a thread but not, this time, restart a task track
            If lThreadState.IsWorking Then
                lThreadState.Cancel()
                canceled = True
            End If
            If indexQueue.Contains(e) Then indexQueue.Remove(e)
            If dictEntity_Bins.ContainsKey(e) Then
                RemoveHandler e.BoundingBox.Changed, AddressOf EntityBoundingBox_Changed
                For Each b As BinClass In dictEntity_Bins(e)
                    b.Remove(e)
                Next b
                dictEntity_Bins.Remove(e)
            End If
            lIsUpdated = False

        End Sub

        ''' <summary>
        ''' Removes many entities under one lock, cancelling a running worker first; it is used for
        ''' ListChanged removals.
        ''' </summary>
        Private Sub RemoveRange(entities As IEnumerable)
            'this procedure should cancel a thread but not, this time, restart a task track
            Dim canceled As Boolean
            SyncLock lockingObject
                If lThreadState.IsWorking Then
                    lThreadState.Cancel()
                    canceled = True
                End If
                For Each e As eEntity In entities
                    If indexQueue.Contains(e) Then indexQueue.Remove(e)
                    If dictEntity_Bins.ContainsKey(e) Then
                        RemoveHandler e.BoundingBox.Changed, AddressOf EntityBoundingBox_Changed
                        For Each b As BinClass In dictEntity_Bins(e)
                            b.Remove(e)
                        Next b
                        dictEntity_Bins.Remove(e)
                    End If
                Next e
                lIsUpdated = False
            End SyncLock
            'if a running thread was canceled and the entity list is closed, reprocessing is started here.
            If canceled = True AndAlso lEntityList.lIsOpen = False Then ProcessQueue()
        End Sub

        Public Overrides Function ToString() As String
            Return "SpacialIndex (entity list: " & lEntityList.ToString & ")"
        End Function

        ''' <summary>
        ''' Every call takes a new tag, and entities are stamped as they are added, so an entity
        ''' found in several bins, or in both a bin and the queue, is returned once. sortLimit -1
        ''' always sorts; otherwise the result is sorted only when its count is at most the limit,
        ''' so a limit of 50 sorts 30 results, while 0 sorts only an empty result. Unsorted results
        ''' follow bin order and then queue order. Callers hold lockingObject.
        ''' </summary>
        Private Function GetEntities(rowIndexRange As Int32(), colIndexRange As Int32(), sortLimit As Integer,
                               filter As EntityFilter, regenMonitor As CadPanel.RegenMonitorClass,
                               ByRef filteredSomeOut As Boolean) As ReadOnlyList(Of eEntity)

            'if either index range is reversed, the returned list is empty.
            tag = tagNext
            If tagNext = Int32.MaxValue Then
                tagNext = 0
            Else
                tagNext += 1
            End If
            Dim rLst As New List(Of eEntity)({})
            GetEntities(rowIndexRange, colIndexRange, filter, regenMonitor, filteredSomeOut, rLst)
            If indexQueue.Count > 0 Then GetFromIndexQueue(filter, rLst, filteredSomeOut)
            If sortLimit = -1 OrElse rLst.Count <= sortLimit Then
                rLst.SortStacked(eEntity.DrawOrderComparer)
            End If
            Return rLst.ReadOnlyList
        End Function

        ''' <summary>
        ''' Collects one bin's entities under the current tag. In the filtered branch
        ''' filteredSomeOut also becomes True for a removed entity with handle 0, not only for one
        ''' the filter rejects.
        ''' </summary>
        Private Sub GetEntities(i As Int32, j As Int32, filter As EntityFilter, ByRef filteredSomeOut As Boolean,
                                ByRef retList As List(Of eEntity))
            If filter Is Nothing Then
                Dim e As eEntity
                Dim list As List(Of eEntity) = lBins(i, j).entities
                For k As Int32 = 0 To list.Count - 1
                    e = list(k)
                    If e.tagSpacialIndex <> tag AndAlso e.Handle <> 0 Then 'the handle 0 check skips entities that have been removed
                        retList.Add(e, False)
                        e.tagSpacialIndex = tag
                    End If
                Next k
            Else
                Dim e As eEntity
                Dim list As List(Of eEntity) = lBins(i, j).entities
                For k As Int32 = 0 To list.Count - 1
                    e = list(k)
                    If e.Handle <> 0 AndAlso filter.Invoke(e) Then
                        If e.tagSpacialIndex <> tag Then
                            retList.Add(e, False)
                            e.tagSpacialIndex = tag
                        End If
                    Else
                        filteredSomeOut = True
                    End If
                Next k
            End If
        End Sub

        ''' <summary>
        ''' Walks rows and then columns; a reversed range yields nothing. A cancel reported by
        ''' regenMonitor after any entity stops the walk, and the partial list still gets queued
        ''' entities added and may be sorted.
        ''' </summary>
        Private Sub GetEntities(rowIndexRange As Int32(), colIndexRange As Int32(),
                               filter As EntityFilter, regenMonitor As CadPanel.RegenMonitorClass,
                               ByRef filteredSomeOut As Boolean, ByRef retList As List(Of eEntity))

            If filter Is Nothing Then
                Dim e As eEntity
                For i As Int32 = rowIndexRange(0) To rowIndexRange(1)
                    For j As Int32 = colIndexRange(0) To colIndexRange(1)
                        Dim list As List(Of eEntity) = lBins(i, j).entities
                        For k As Int32 = 0 To list.Count - 1
                            e = list(k)
                            If e.tagSpacialIndex <> tag AndAlso e.Handle <> 0 Then  'the handle 0 check skips entities that have been removed
                                retList.Add(e, False)
                                e.tagSpacialIndex = tag
                            End If
                            If regenMonitor IsNot Nothing AndAlso regenMonitor.CheckIfCanceled() = True Then Exit Sub
                        Next k
                    Next j
                Next i
            Else
                Dim e As eEntity
                For i As Int32 = rowIndexRange(0) To rowIndexRange(1)
                    For j As Int32 = colIndexRange(0) To colIndexRange(1)
                        Dim list As List(Of eEntity) = lBins(i, j).entities
                        For k As Int32 = 0 To list.Count - 1
                            e = list(k)
                            If e.Handle <> 0 AndAlso filter.Invoke(e) Then
                                If e.tagSpacialIndex <> tag Then
                                    retList.Add(e, False)
                                    e.tagSpacialIndex = tag
                                End If
                            Else
                                filteredSomeOut = True
                            End If
                            If regenMonitor IsNot Nothing AndAlso regenMonitor.CheckIfCanceled() = True Then Exit Sub
                        Next k
                    Next j
                Next i
            End If

        End Sub

        ''' <summary>
        ''' Queued entities are added without any position or handle check, so a query can return
        ''' queued entities outside the searched area.
        ''' </summary>
        Private Sub GetFromIndexQueue(filter As EntityFilter, ByRef retList As List(Of eEntity), Optional ByRef filteredSomeOut As Boolean = False)
            Dim i As Int32
            If filter Is Nothing Then
                Dim e As eEntity
                While i < indexQueue.Count
                    e = indexQueue(i)
                    If e.tagSpacialIndex <> tag Then
                        retList.Add(e, False)
                        e.tagSpacialIndex = tag
                    End If
                    i += 1
                End While
            Else
                While i < indexQueue.Count
                    Dim e As eEntity = indexQueue(i)
                    If e.tagSpacialIndex <> tag Then
                        If filter.Invoke(e) Then
                            retList.Add(e, False)
                            e.tagSpacialIndex = tag
                        Else
                            filteredSomeOut = True
                        End If
                    End If
                    i += 1
                End While
            End If
        End Sub

        Friend Function GetNearbyEntities(point As Vector2d, fuzz As Double, sorted As Boolean,
                                          Optional filter As EntityFilter = Nothing,
                                          Optional ByRef filteredSomeOut As Boolean = False) As ReadOnlyList(Of eEntity)
            SyncLock lockingObject
                If extentsValid Then
                    ' An unsorted request uses a limit of 0, which sorts only an empty result.
                    Dim sortLimit As Int32 = 0
                    If sorted Then sortLimit = -1 'disable limit
                    Dim rowIndexRange(1) As Int32
                    Dim colIndexRange(1) As Int32
                    GetBinIndices(point, fuzz, rowIndexRange, colIndexRange)
                    Return GetEntities(rowIndexRange, colIndexRange, sortLimit, filter, Nothing, filteredSomeOut)
                End If
                Dim emptyList As New List(Of eEntity)({})
                Return emptyList.ReadOnlyList
            End SyncLock
        End Function

        Friend Function GetNearbyEntities(box As IBox,
                                          Optional filter As EntityFilter = Nothing, Optional ByRef filteredSomeOut As Boolean = False) As ReadOnlyList(Of eEntity)
            ' The literal 0 chooses the Integer overload, so the result is left unsorted.
            Return GetNearbyEntities(box, 0, filter, filteredSomeOut)
        End Function

        Friend Function GetNearbyEntities(box As IBox, sortLimit As Integer,
                                          Optional filter As EntityFilter = Nothing, Optional ByRef filteredSomeOut As Boolean = False) As ReadOnlyList(Of eEntity)
            SyncLock lockingObject
                If extentsValid Then
                    Dim rowIndexRange(1) As Int32
                    Dim colIndexRange(1) As Int32
                    GetBinIndices(box, rowIndexRange, colIndexRange)
                    Return GetEntities(rowIndexRange, colIndexRange, sortLimit, filter, Nothing, filteredSomeOut)
                End If
                Dim emptyList As New List(Of eEntity)({})
                Return emptyList.ReadOnlyList
            End SyncLock
        End Function

        Friend Function GetNearbyEntities(box As IBox, sorted As Boolean,
                                          Optional filter As EntityFilter = Nothing, Optional ByRef filteredSomeOut As Boolean = False) As ReadOnlyList(Of eEntity)
            SyncLock lockingObject
                If extentsValid Then
                    Dim sortLimit As Int32 = 0
                    If sorted Then sortLimit = -1 'disable limit
                    Dim rowIndexRange(1) As Int32
                    Dim colIndexRange(1) As Int32
                    GetBinIndices(box, rowIndexRange, colIndexRange)
                    Return GetEntities(rowIndexRange, colIndexRange, sortLimit, filter, Nothing, filteredSomeOut)
                End If
                Dim emptyList As New List(Of eEntity)({})
                Return emptyList.ReadOnlyList
            End SyncLock
        End Function

        Friend Function GetNearbyEntities(box As IBox, sortLimit As Integer, regenMonitor As CadPanel.RegenMonitorClass,
                                          Optional filter As EntityFilter = Nothing, Optional ByRef filteredSomeOut As Boolean = False) As ReadOnlyList(Of eEntity)
            SyncLock lockingObject
                If extentsValid Then
                    Dim rowIndexRange(1) As Int32
                    Dim colIndexRange(1) As Int32
                    GetBinIndices(box, rowIndexRange, colIndexRange)
                    Return GetEntities(rowIndexRange, colIndexRange, sortLimit, filter, regenMonitor, filteredSomeOut)
                End If
                Dim emptyList As New List(Of eEntity)({})
                Return emptyList.ReadOnlyList
            End SyncLock
        End Function

        ''' <summary>
        ''' Returns entities ring by ring outward from the focal point's bin, so the nearer bins
        ''' come first. The focal bin is always read, even if it lies outside the box. regenMonitor
        ''' is dereferenced without a null check, so it must be non-null once the search passes the
        ''' focal bin. A cancel stops the rings, but queued entities are still appended.
        ''' </summary>
        Friend Function GetNearbyEntities(box As IBox, focalPoint As Vector2d,
                                          sorted As Boolean, regenMonitor As CadPanel.RegenMonitorClass,
                                          Optional filter As EntityFilter = Nothing, Optional ByRef filteredSomeOut As Boolean = False) As ReadOnlyList(Of eEntity)
            'searches outward from the bin of the focal point, one ring of bins at a time,
            'limited to the bins covered by the box. the search ends when a ring holds no bins inside the box.
            SyncLock lockingObject
                ' The query tag is taken here directly, as this overload does not go through the
                ' range version of GetEntities.
                If extentsValid Then
                    tag = tagNext
                    If tagNext = Int32.MaxValue Then
                        tagNext = 0
                    Else
                        tagNext += 1
                    End If
                    Dim retList As New List(Of eEntity)({})
                    Dim colIndexRange(1) As Int32
                    Dim rowIndexRange(1) As Int32
                    Dim startRow As Int32
                    Dim endRow As Int32
                    Dim startCol As Int32
                    Dim endCol As Int32
                    Dim stepValue As Int32
                    GetBinIndices(focalPoint, 0, rowIndexRange, colIndexRange)
                    Dim focalRow As Int32 = rowIndexRange(0)
                    Dim focalCol As Int32 = colIndexRange(0)
                    'from here on, the index ranges hold the bins covered by "box"
                    GetBinIndices(box, rowIndexRange, colIndexRange)
                    Dim offsetValue As Int32 = 0
                    Dim continueSearch As Boolean = True

                    If sorted Then
                        'the entities of each bin are sorted among themselves before being added.
                        Dim sortedResults As New List(Of eEntity)({})
                        While continueSearch
                            continueSearch = False
                            If offsetValue = 0 Then
                                sortedResults.Clear()
                                GetEntities(focalRow, focalCol, filter, filteredSomeOut, sortedResults)
                                ' Each bin is sorted on its own, so the result is ordered by ring
                                ' first and by draw order within each bin.
                                sortedResults.SortStacked(eEntity.DrawOrderComparer)
                                retList.AddRange(sortedResults)
                                continueSearch = True
                            Else
                                'each ring is walked in five segments
                                For side As Int32 = 1 To 5
                                    ' Ring n is walked in five pieces that meet at the corners.
                                    ' For n = 1 the fifth piece runs from focalRow to focalRow + 1
                                    ' and visits two bins again, and the tag keeps their entities
                                    ' from being added twice.
                                    Select Case side
                                        Case 1
                                            startRow = focalRow
                                            endRow = focalRow - offsetValue
                                            startCol = focalCol + offsetValue
                                            endCol = startCol
                                        Case 2
                                            startRow = focalRow - offsetValue
                                            endRow = startRow
                                            startCol = focalCol + offsetValue - 1
                                            endCol = focalCol - offsetValue
                                        Case 3
                                            startRow = focalRow - offsetValue + 1
                                            endRow = focalRow + offsetValue
                                            startCol = focalCol - offsetValue
                                            endCol = startCol
                                        Case 4
                                            startRow = focalRow + offsetValue
                                            endRow = startRow
                                            startCol = focalCol - offsetValue + 1
                                            endCol = focalCol + offsetValue
                                        Case 5
                                            startRow = focalRow + offsetValue - 1
                                            endRow = focalRow + 1
                                            startCol = focalCol + offsetValue
                                            endCol = startCol
                                    End Select
                                    stepValue = 1
                                    ' A piece whose start and end row are equal is walked along
                                    ' the row, even when it is a single bin.
                                    If startRow = endRow Then
                                        'walk along the row
                                        If startCol > endCol Then stepValue = -1
                                        ' Bins outside the box's range are skipped; continueSearch
                                        ' stays False for a ring with no bin inside the box, and
                                        ' that ends the search.
                                        If startRow >= rowIndexRange(0) AndAlso startRow <= rowIndexRange(1) Then
                                            For col As Int32 = startCol To endCol Step stepValue
                                                If col >= colIndexRange(0) AndAlso col <= colIndexRange(1) Then
                                                    sortedResults.Clear()
                                                    GetEntities(startRow, col, filter, filteredSomeOut, sortedResults)
                                                    sortedResults.SortStacked(eEntity.DrawOrderComparer)
                                                    retList.AddRange(sortedResults)
                                                    continueSearch = True
                                                    If regenMonitor.IsCanceled Then Exit While
                                                End If
                                            Next col
                                        End If
                                    Else
                                        'walk along the column
                                        If startRow > endRow Then stepValue = -1
                                        If startCol >= colIndexRange(0) AndAlso startCol <= colIndexRange(1) Then
                                            For row As Int32 = startRow To endRow Step stepValue
                                                If row >= rowIndexRange(0) AndAlso row <= rowIndexRange(1) Then
                                                    sortedResults.Clear()
                                                    GetEntities(row, startCol, filter, filteredSomeOut, sortedResults)
                                                    sortedResults.SortStacked(eEntity.DrawOrderComparer)
                                                    retList.AddRange(sortedResults)
                                                    continueSearch = True
                                                    If regenMonitor.IsCanceled Then Exit While
                                                End If
                                            Next row
                                        End If
                                    End If
                                Next side
                            End If
                            offsetValue += 1
                        End While
                    Else
                        While continueSearch
                            continueSearch = False
                            If offsetValue = 0 Then
                                GetEntities(focalRow, focalCol, filter, filteredSomeOut, retList)
                                continueSearch = True
                            Else
                                For side As Int32 = 1 To 5
                                    Select Case side
                                        Case 1
                                            startRow = focalRow
                                            endRow = focalRow - offsetValue
                                            startCol = focalCol + offsetValue
                                            endCol = startCol
                                        Case 2
                                            startRow = focalRow - offsetValue
                                            endRow = startRow
                                            startCol = focalCol + offsetValue - 1
                                            endCol = focalCol - offsetValue
                                        Case 3
                                            startRow = focalRow - offsetValue + 1
                                            endRow = focalRow + offsetValue
                                            startCol = focalCol - offsetValue
                                            endCol = startCol
                                        Case 4
                                            startRow = focalRow + offsetValue
                                            endRow = startRow
                                            startCol = focalCol - offsetValue + 1
                                            endCol = focalCol + offsetValue
                                        Case 5
                                            startRow = focalRow + offsetValue - 1
                                            endRow = focalRow + 1
                                            startCol = focalCol + offsetValue
                                            endCol = startCol
                                    End Select
                                    stepValue = 1
                                    If startRow = endRow Then
                                        If startCol > endCol Then stepValue = -1
                                        If startRow >= rowIndexRange(0) AndAlso startRow <= rowIndexRange(1) Then
                                            For col As Int32 = startCol To endCol Step stepValue
                                                If col >= colIndexRange(0) AndAlso col <= colIndexRange(1) Then
                                                    GetEntities(startRow, col, filter, filteredSomeOut, retList)
                                                    continueSearch = True
                                                    If regenMonitor.IsCanceled Then Exit While
                                                End If
                                            Next col
                                        End If
                                    Else
                                        If startRow > endRow Then stepValue = -1
                                        If startCol >= colIndexRange(0) AndAlso startCol <= colIndexRange(1) Then
                                            For row As Int32 = startRow To endRow Step stepValue
                                                If row >= rowIndexRange(0) AndAlso row <= rowIndexRange(1) Then
                                                    GetEntities(row, startCol, filter, filteredSomeOut, retList)
                                                    continueSearch = True
                                                    If regenMonitor.IsCanceled Then Exit While
                                                End If
                                            Next row
                                        End If
                                    End If
                                Next side
                            End If
                            offsetValue += 1
                        End While
                    End If
                    ' Queued entities go at the end, whatever their position.
                    If indexQueue.Count > 0 Then GetFromIndexQueue(filter, retList, filteredSomeOut)
                    Return retList.ReadOnlyList
                End If
                Dim emptyList As New List(Of eEntity)({})
                Return emptyList.ReadOnlyList
            End SyncLock
        End Function

        Friend Function GetNearbyEntities(point0 As Vector2d, point1 As Vector2d,
                                          sorted As Boolean, Optional filter As EntityFilter = Nothing,
                                          Optional ByRef filteredSomeOut As Boolean = False) As ReadOnlyList(Of eEntity)
            'There currently is no regen monitor integration into this function.
            SyncLock lockingObject
                If extentsValid Then
                    Dim sortLimit As Int32 = 0
                    If sorted Then sortLimit = -1 'disable limit
                    Dim rowIndexRange(1) As Int32
                    Dim colIndexRange(1) As Int32
                    ' Unlike the box overloads, no regen monitor is used, so this query cannot be
                    ' cancelled.
                    GetBinIndices(point0, point1, rowIndexRange, colIndexRange)
                    Return GetEntities(rowIndexRange, colIndexRange, sortLimit, filter, Nothing, filteredSomeOut)
                End If
                Dim emptyList As New List(Of eEntity)({})
                Return emptyList.ReadOnlyList
            End SyncLock
        End Function

#Region "IDisposable Support"
        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' The list's events are unhooked first so no new work arrives, then the worker is
            ' cancelled and waited for before the bins are cleared under the lock.
            If Not Me.disposedValue Then
                If disposing Then
                    RemoveHandler lEntityList.Closed, AddressOf EntityList_Closed
                    RemoveHandler lEntityList.ListChanged, AddressOf EntityList_ListChanged
                    RemoveHandler lEntityList.Opened, AddressOf EntityList_Opened
                    RemoveHandler lEntityList.Extents.Changed, AddressOf EntityListExtents_Changed
                    lThreadState.CancelAndWait()
                    SyncLock lockingObject
                        Clear()
                    End SyncLock
                End If

            End If
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Standard dispose pattern; the class declares no finalizer.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class 'SpacialIndexClass

End Class 'EntityList
