' Implements a linear array command that copies the selected unlocked entities along a line the
' user picks. Control passes through a chain of sub-prompts: the selector if nothing usable is
' preselected, then the array type, then a spacing distance or a copy count, an optional omit-last
' answer, and finally a base point and a next point. Each prompt suspends this transactor, and its
' callback resumes it. The clones table maps each source entity to its preview copies.
' UpdateEntities keeps every copy list the same length and moves the copies each time the tracking
' point validates, and the second entered point adds all copies to the drawing.
Imports MainClassLibrary

''' <summary>
''' Returns a set of transformations by making a set of absolute Distance vectors for Translate.
''' </summary>
Public Class tArrayLinear
    Inherits tTransactorConstrained
    Implements ItCommand

#Region " Fields "

    ''' <summary>
    ''' Array type used until the keyword prompt returns; GetArrayType_TransactionEnded overwrites
    ''' it on each run.
    ''' </summary>
    Private arrayType As ArrayTypeEnum = ArrayTypeEnum.MaxSpacing_Extents
    ''' <summary>
    ''' Boundary segments hit by the ray in RayIntersections mode; UpdateEntities rebuilds it on
    ''' each update and DrawTemp draws it as feedback.
    ''' </summary>
    Private boundaries As New List(Of BoundarySegment)
    'Key=basic ent, value=transformed clones
    Private clones As New Dictionary(Of eEntity, List(Of eEntity))
    ''' <summary>
    ''' Current length of every list in clones; UpdateEntities compares it with the new count to
    ''' decide how many copies to add or remove.
    ''' </summary>
    Private cloneCount As Integer
    Private lGetArrayType As tGetKeyWord
    Private lGetDistance As tGetDistance
    Private lGetQuantity As tGetNumber
    Private lGetOmitLast As tGetKeyWord
    ''' <summary>
    ''' True when this command opened the selector itself, so EndTransaction knows to clear the
    ''' selection it made.
    ''' </summary>
    Protected hasPostSelected As Boolean
    Private omitLast As Boolean
    ''' <summary>
    ''' Holds the spacing distance for the three spacing types and the copy count for the two
    ''' quantity types; UpdateEntities reads it according to arrayType.
    ''' </summary>
    Private quantity As Double
    Protected lSelectedGrips As ReadOnlyList(Of Grip)

#End Region 'Fields

#Region " Methods "


    ''' <summary>
    ''' Locked entities are dropped from the preselection first. If nothing is left, the selector
    ''' runs with the same unlocked filter and calls back into Selector_TransactionEnded; otherwise
    ''' that callback is called directly with Nothing, so it skips its Resume.
    ''' </summary>
    Public Overrides Sub BeginTransaction(e As TransactionArgs)
        MyBase.BeginTransaction(e)

        'deseelct all entites that are not EntityUnlocked.
        CadPanel.DeselectByFilterCurrentSelection(New EntityFilter(AddressOf CadPanel.FilterEntityUnlocked), False)

        'next, look to select entities.
        If CadPanel.SelectedEntityCount = 0 Then
            hasPostSelected = True
            'suspend operation -- tTransactor
            Suspend()

            'get entities to copy.
            With CadPanel.Selector
                .EntityFilter = New EntityFilter(AddressOf CadPanel.FilterEntityUnlocked)
                .BeginTransaction(New TransactionArgs(Me, AddressOf Selector_TransactionEnded, Nothing))
            End With
        Else
            hasPostSelected = False
            Selector_TransactionEnded(Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Detaches the tracking handler so no further UpdateEntities runs, then flattens all
    ''' per-entity copy lists into one list and adds it to the current entity list inside an
    ''' Open/Close pair.
    ''' </summary>
    Protected Sub CommitCopiedEntities()

        RemoveHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
        TrackingPoint = Nothing

        'commit the duplicated entities...
        Dim el As New List(Of eEntity)()
        Dim ents As List(Of eEntity)
        For Each ents In clones.Values
            el.AddRange(ents)
        Next

        'lets try & add them to the drawing.
        CadPanel.CurrentEntityList.Open()
        CadPanel.CurrentEntityList.AddRange(el)
        CadPanel.CurrentEntityList.Close()

    End Sub

    ''' <summary>
    ''' Resets every per-run field so the same instance can run again; the base class call comes
    ''' last, after the handler is detached and the preview state is cleared.
    ''' </summary>
    Protected Overrides Sub EndTransaction(result As TransactorResultEnum, returnMessage As String)

        If HasTrackingPoint Then
            RemoveHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
        End If

        If hasPostSelected Then
            'deselect any entities we selected in BeginTransaction.
            CadPanel.DeselectEntities(False)
        End If

        hasPostSelected = False
        omitLast = False
        ' Clearing boundaries and clones here empties the preview that DrawTemp paints.
        boundaries.Clear()
        clones.Clear()
        cloneCount = 0
        lStatusMessage = "Linear array: "
        SetConsolePrompt("")

        MyBase.EndTransaction(result, returnMessage)

    End Sub

    ''' <summary>
    ''' Selection filter for the ray mode: accepts only entities whose class object implements
    ''' IcBoundary, so GetAllBoundaries can be called on them.
    ''' </summary>
    Private Function FilterBoundaryEnt(e As eEntity) As Boolean

        Return GetType(IcBoundary).IsAssignableFrom(e.EntityClass.GetType)

    End Function

    Private Sub GetArrayType()
        'suspend operation -- tTransactor
        Suspend()

        'get exact spacing + extents.
        lGetArrayType.BeginTransaction(New TransactionArgs(Me, AddressOf GetArrayType_TransactionEnded, Nothing))

    End Sub

    ''' <summary>
    ''' Callback of the array-type prompt: cancel or failure ends the whole command, and success
    ''' stores the chosen type and moves on to GetQuantity.
    ''' </summary>
    Private Sub GetArrayType_TransactionEnded(e As TransactionArgs)
        Dim gt As tGetKeyWord = DirectCast(e.Transactor, tGetKeyWord)

        ' Every callback resumes first; each branch below then ends the command, suspends again
        ' for the next prompt or waits for the base point.
        Me.Resume(False, False)

        Select Case e.Result
            Case TransactorResultEnum.Canceled
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")
            Case TransactorResultEnum.Failed
                EndTransaction(TransactorResultEnum.Failed, String.Concat("failed; ", e.ReturnMessage))
            Case TransactorResultEnum.Successful
                arrayType = CType(gt.ReturnValue, ArrayTypeEnum)

                SetDefaultStatusMessage()

                GetQuantity()
        End Select

    End Sub

    ''' <summary>
    ''' Stores the picked distance in quantity as the spacing. Exact spacing goes straight to the
    ''' base point; max and min spacing first ask whether to omit the last copy.
    ''' </summary>
    Private Sub GetDistance_TransactionEnded(e As TransactionArgs)

        Me.Resume(False, False)

        Select Case e.Result
            Case TransactorResultEnum.Canceled
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")
            Case TransactorResultEnum.Failed
                EndTransaction(TransactorResultEnum.Failed, String.Concat("failed; ", e.ReturnMessage))
            Case TransactorResultEnum.Successful
                quantity = lGetDistance.ReturnValue

                If arrayType = ArrayTypeEnum.Spacing_Extents Then
                    'get the base point.
                    SetConsolePrompt("Base point: ")
                    ResetStatus()
                Else
                    Suspend()

                    'get OmiLast
                    lGetOmitLast.BeginTransaction(New TransactionArgs(Me, AddressOf GetOmitLast_TransactionEnded, Nothing))
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Yes sets omitLast, which UpdateEntities uses to drop the copy that would land on the
    ''' tracking point; any other answer leaves it False.
    ''' </summary>
    Private Sub GetOmitLast_TransactionEnded(e As TransactionArgs)

        Me.Resume(False, False)

        Select Case e.Result
            Case TransactorResultEnum.Canceled
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")
            Case TransactorResultEnum.Failed
                EndTransaction(TransactorResultEnum.Failed, String.Concat("failed; ", e.ReturnMessage))
            Case TransactorResultEnum.Successful
                omitLast = (lGetOmitLast.ReturnValue = System.Windows.Forms.DialogResult.Yes)

                ResetStatus()
                SetConsolePrompt("Base point: ")
        End Select

    End Sub

    ''' <summary>
    ''' Branches by arrayType to the input it needs: a distance for the spacing types, a count for
    ''' the quantity types, and nothing for ray intersections, which resumes at once and waits for
    ''' the base point.
    ''' </summary>
    Private Sub GetQuantity()
        'suspend operation -- tTransactor
        Suspend()

        Select Case arrayType
            Case ArrayTypeEnum.MaxSpacing_Extents, ArrayTypeEnum.MinSpacing_Extents, ArrayTypeEnum.Spacing_Extents
                Dim t As String = ""
                Select Case arrayType
                    Case ArrayTypeEnum.MaxSpacing_Extents : t = "Enter maximum spacing; "
                    Case ArrayTypeEnum.MinSpacing_Extents : t = "Enter minimum spacing; "
                    Case ArrayTypeEnum.Spacing_Extents : t = "Enter exact spacing; "
                End Select

                'get max spacing by default.
                lGetDistance.FirstPrompt = String.Concat(t, "enter first point: ")
                lGetDistance.NextPrompt = String.Concat(t, "enter next point: ")
                lGetDistance.BeginTransaction(New TransactionArgs(Me, AddressOf GetDistance_TransactionEnded, Nothing))

            Case ArrayTypeEnum.Quantity_Exents, ArrayTypeEnum.Quantity_Spacing
                lGetQuantity.BeginTransaction(New TransactionArgs(Me, AddressOf GetQuantity_TransactionEnded, Nothing))

            Case ArrayTypeEnum.RayIntersections
                Me.Resume(False, False)
                'get base.
                SetConsolePrompt("Base point: ")

        End Select

    End Sub

    ''' <summary>
    ''' Stores the count and feeds it back as DefaultValue, so the next run of the command offers
    ''' the last count. Only quantity + extents asks about omitting the last copy; quantity +
    ''' spacing goes straight to the base point.
    ''' </summary>
    Private Sub GetQuantity_TransactionEnded(e As TransactionArgs)

        Me.Resume(False, False)

        Select Case e.Result
            Case TransactorResultEnum.Canceled
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")
            Case TransactorResultEnum.Failed
                EndTransaction(TransactorResultEnum.Failed, String.Concat("failed; ", e.ReturnMessage))
            Case TransactorResultEnum.Successful
                quantity = lGetQuantity.ReturnValue
                'set up numberdefaultvalue.
                lGetQuantity.DefaultValue = quantity

                If arrayType = ArrayTypeEnum.Quantity_Exents Then
                    Suspend()

                    'get OmiLast
                    lGetOmitLast.BeginTransaction(New TransactionArgs(Me, AddressOf GetOmitLast_TransactionEnded, Nothing))
                Else
                    ResetStatus()

                    'get base.
                    SetConsolePrompt("Base point: ")
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Called for each entered point. The first call records the cursor location as both
    ''' TrackingPoint and a cloned BasePoint and subscribes to Validated so the preview follows the
    ''' point. The second call, with a base point present, commits the copies and ends successfully.
    ''' </summary>
    Protected Friend Overrides Sub HandleEnteredData()

        If HasBasePoint Then

            Me.Suspend()

            'commits the dragged entites.
            CommitCopiedEntities()

            EndTransaction(TransactorResultEnum.Successful, "successful.")
        Else
            'remember that we 'had' a base point.
            TrackingPoint = CadPanel.CursorCP.ReturnLocation
            ' A separate copy keeps BasePoint from following later changes to TrackingPoint.
            BasePoint = TrackingPoint.Clone
            AddHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated

            'next, get the distance.
            SetConsolePrompt("Next point: ")
        End If
    End Sub

    ''' <summary>
    ''' Builds the four sub-prompts once; they are reused across runs, and only the callbacks passed
    ''' in TransactionArgs differ per call.
    ''' </summary>
    Public Sub New(cp As CadPanel)
        MyBase.New(cp, "Linear Array")

        lMonitorSelected = True
        lStatusMessage = "Linear array: "

        'get array type.
        lGetArrayType = New tGetKeyWord(cp)
        With lGetArrayType
            .ConsolePrompt = "Enter array type: "
            ' Display strings and enum values pair by position; GetArrayType_TransactionEnded
            ' casts ReturnValue back to ArrayTypeEnum.
            .SetKeyWords({"Exact spacing + extents", "Max spacing + extents", "Min spacing + extents", _
                          "Quantity + extents", "Quantity + spacing", "Ray intersections"}, _
                         {ArrayTypeEnum.Spacing_Extents, ArrayTypeEnum.MaxSpacing_Extents, ArrayTypeEnum.MinSpacing_Extents, _
                          ArrayTypeEnum.Quantity_Exents, ArrayTypeEnum.Quantity_Spacing, ArrayTypeEnum.RayIntersections})
        End With

        'get distance.
        lGetDistance = New tGetDistance(cp)
        With lGetDistance
            .DefaultValue = 1.0
        End With

        'get quantity (integer).
        lGetQuantity = New tGetNumber(cp)
        ' Validation asks for a count of 1 or more, inclusive of 1, and rejects blank input.
        With lGetQuantity
            .DefaultValue = 1.0
            .ValidationRules.UseRange = UseRangeEnum.Minimum
            .ValidationRules.ExclusiveMin = False
            .ValidationRules.Minimum = 1
            .ValidationRules.AllowBlank = False

            .ConsolePrompt = "Enter number of copies: "
        End With

        'get omit last.
        lGetOmitLast = New tGetKeyWord(cp)
        With lGetOmitLast
            .ConsolePrompt = "Omit last?"
            ' Yes/No keywords built from the dialog buttons; GetOmitLast_TransactionEnded compares
            ' ReturnValue against DialogResult.Yes.
            .SetKeyWords(tGetKeyWord.GetDialogResultArgs(Windows.Forms.MessageBoxButtons.YesNo))
        End With

    End Sub

    ''' <summary>
    ''' Runs after selection, either directly or as the selector callback. e is Nothing on the
    ''' direct path, so Resume runs only after the selector has suspended this transactor. Each
    ''' selected entity becomes a key in clones with an empty copy list before the array type is
    ''' asked.
    ''' </summary>
    Protected Sub Selector_TransactionEnded(e As TransactionArgs)
        If e IsNot Nothing Then Me.Resume(True, False) 'tTransactor
        If CadPanel.SelectedEntityCount = 0 Then
            EndTransaction(TransactorResultEnum.Failed, "failed; No entities selected.")
            Exit Sub
        End If

        'set up clone table.
        For Each ent As eEntity In CadPanel.SelectedEntities
            clones.Add(ent, New List(Of eEntity))
        Next

        SetCursor()
        GetArrayType() 'suspends & begin new transaction.

    End Sub

    ''' <summary>
    ''' RayIntersections has no case here, so its status stays at the bare prefix "Linear array
    ''' given ".
    ''' </summary>
    Private Sub SetDefaultStatusMessage()
        Dim s As String = "Linear array given "

        Select Case arrayType
            Case ArrayTypeEnum.Spacing_Extents : s = String.Concat(s, "exact spacing + extents: ")
            Case ArrayTypeEnum.MaxSpacing_Extents : s = String.Concat(s, "maximum spacing + extents: ")
            Case ArrayTypeEnum.MinSpacing_Extents : s = String.Concat(s, "minimum spacing + extents: ")
            Case ArrayTypeEnum.Quantity_Exents : s = String.Concat(s, "quantity + extents: ")
            Case ArrayTypeEnum.Quantity_Spacing : s = String.Concat(s, "quantity + spacing: ")
        End Select

        'set the status message
        lStatusMessage = s

    End Sub

    Protected Sub TrackingPoint_Validated(sender As Object, e As ValidatingEventArgs)
        UpdateEntities()
    End Sub

    ''' <summary>
    ''' Recomputes the preview. It picks a step vector and a copy count from arrayType, resizes
    ''' every copy list to that count, then moves each copy away from its source. It exits when
    ''' tracking equals base, before any division involving the zero-length offset.
    ''' </summary>
    Protected Sub UpdateEntities()
        Dim offset As Vector2d = TrackingPoint - BasePoint
        Dim magn As Double = Vector2d.Magnitude(offset)
        If magn = 0 Then Exit Sub

        Dim count As Integer
        Dim arrayVectors As List(Of Vector2d) = Nothing

        ' Max rounds the count up so the step stays at or below the spacing, and min rounds down
        ' so it stays at or above it. For example, length 10 with spacing 3 gives 4 copies 2.5
        ' apart for max and 3 copies about 3.33 apart for min.
        Select Case arrayType
            'Max spacing = Array extents and ? of spacing
            'Min spacing = Array extents and ? of spacing
            Case ArrayTypeEnum.MaxSpacing_Extents, ArrayTypeEnum.MinSpacing_Extents
                'Spacing + extents -- spacing comes from array type chosen

                If arrayType = ArrayTypeEnum.MaxSpacing_Extents Then
                    'max spacing = array extents and ? of spacing
                    count = Math.Ceiling(Vector2d.Magnitude(offset) / quantity)
                ElseIf arrayType = ArrayTypeEnum.MinSpacing_Extents Then
                    'min spacing = array extents and ? of spacing
                    count = Math.Floor(Vector2d.Magnitude(offset) / quantity)
                End If

                ' Offset becomes the step; with omitLast the copy that would sit on the tracking
                ' point is dropped, for example 4 copies become 3.
                offset = offset / count
                If omitLast Then
                    count -= 1
                End If

            ' Copies fill the picked extent evenly: quantity 4 over length 10 gives a step of 2.5
            ' and copies at 2.5, 5, 7.5 and 10.
            Case ArrayTypeEnum.Quantity_Exents
                'Quantity + extents
                offset = offset / quantity
                count = quantity

                If omitLast Then
                    count -= 1
                End If

            ' The picked vector itself is the step, so quantity 3 places copies at 1, 2 and 3
            ' times the offset.
            Case ArrayTypeEnum.Quantity_Spacing
                'Quantity + spacing
                count = quantity

            ' Exact spacing along the picked direction, with as many copies as fit: length 10 with
            ' spacing 3 gives 3 copies at 3, 6 and 9.
            Case ArrayTypeEnum.Spacing_Extents
                count = Math.Floor(Vector2d.Magnitude(offset) / quantity)
                offset = Vector2d.UnitVector(offset) * quantity

            ' Collects the boundary entities crossing the base–tracking line, then their segments
            ' for a crossing-line context.
            Case ArrayTypeEnum.RayIntersections
                'ray intersections.

                'this should get the rayboundary segments.
                Dim l As New List(Of eEntity)

                With CadPanel.CurrentEntityList
                    CadPanel.GetSelectionPreview(CadPanel.CurrentEntityList, BasePoint, TrackingPoint, False, AddressOf FilterBoundaryEnt, l)
                End With

                Dim context As SelectionContext = SelectionContext.GetNewCrossingLineSelectionContext(TrackingPoint, BasePoint)
                boundaries.Clear()
                For Each e As eEntity In l
                    boundaries.AddRange(CType(e.EntityClass, IcBoundary).GetAllBoundaries(e, context))
                Next

                arrayVectors = New List(Of Vector2d)
                Dim intersections() As Vector2d = Nothing

                'first, find intersections between rayboundary and children.
                Dim b As BoundarySegment = BoundarySegment.NewLineSegment(Nothing, BasePoint, CadPanel.CursorCP.ReturnLocation, OnSegmentOptionEnum.IncludingEnds)
                ' Intersections within this tolerance of the base point are skipped so no copy
                ' lands on the source position; the tolerance scales with the annotation scale,
                ' for example scale 50 gives 1 drawing unit.
                Dim pTol As Double = (CadPanel.CurrentEntityList.AnnotationScale / 50)
                Dim i As Integer = 0
                Dim keepSegment As Boolean
                Dim seg As BoundarySegment
                ' Segments that give no usable intersection are removed in place, and i advances
                ' only past kept ones, so boundaries ends up holding just the segments that
                ' produced copy positions.
                Do While i < boundaries.Count
                    keepSegment = True

                    seg = boundaries(i)
                    If BoundarySegment.Intersect(b, seg, intersections) Then
                        For Each v As Vector2d In intersections
                            'verify that no int is 0.
                            If Vector2d.Distance(v, BasePoint) > pTol Then
                                arrayVectors.Add(v)
                                keepSegment = False
                            End If
                        Next
                    Else
                        keepSegment = True
                    End If

                    If keepSegment Then
                        boundaries.RemoveAt(i)
                    Else
                        i += 1
                    End If
                Loop

                'Order children vectors by distance.
                Dim vc As New Vector2d.LinearComparer()
                ' The comparer is reset to the ray's two endpoints before sorting, so it orders
                ' the intersection points relative to this ray.
                vc.Reset(b.Point0, b.Point1)
                arrayVectors.SortStacked(vc)

                'number of ray intersections.
                count = arrayVectors.Count

        End Select

        ' A count of zero or less empties every list, which removes the whole preview.
        If count <= 0 Then

            'hide all clones.
            cloneCount = 0
            For Each l As List(Of eEntity) In clones.Values
                l.Clear()
            Next

        Else
            ' Shrinking trims from the front of each list and growing appends fresh clones of the
            ' key, so every list ends with exactly count entries; for example, cloneCount 5 and
            ' count 3 removes two per list.
            If cloneCount > count Then
                'remove extra clones.
                For Each l As List(Of eEntity) In clones.Values
                    l.RemoveRange(0, cloneCount - count)
                Next
            ElseIf cloneCount < count Then
                'set up draw clones.
                Dim el As List(Of eEntity)
                For Each tablekey As eEntity In clones.Keys
                    el = clones(tablekey)
                    For i As Integer = 1 To count - cloneCount
                        el.Add(tablekey.Clone)
                    Next
                Next
            End If

            cloneCount = count

            ' Each copy i gets its own absolute offset, from the base point to sorted intersection
            ' i.
            If arrayType = ArrayTypeEnum.RayIntersections Then
                'Distance between each offsetvector is static; Mult(offsetVector, count).
                Dim copyEnts As New List(Of eEntity)
                Dim dupEnt As eEntity
                Dim dupList As List(Of eEntity)
                Dim keyEnt As eEntity
                Dim cEnt As eEntity.cEntity
                Dim tol As Double = (CadPanel.CurrentEntityList.AnnotationScale / 50)

                For Each tableKey As eEntity In clones.Keys
                    dupList = clones(tableKey)
                    keyEnt = tableKey
                    cEnt = keyEnt.EntityClass

                    For i As Integer = 0 To count - 1
                        offset = arrayVectors(i) - BasePoint

                        dupEnt = dupList(i)
                        dupEnt.Open()

                        cEnt.Translate(keyEnt, dupEnt, offset)
                        dupEnt.Close()
                    Next
                Next
            Else
                ' del starts at one step and grows by one step per copy, so copy i is moved i+1
                ' steps from its source.
                Dim del As Vector2d = offset.Clone
                Dim dupList As List(Of eEntity)
                Dim dupEnt As eEntity
                Dim keyEnt As eEntity
                Dim cEnt As eEntity.cEntity

                For Each tableKey As eEntity In clones.Keys
                    dupList = clones(tableKey)
                    keyEnt = tableKey
                    cEnt = keyEnt.EntityClass
                    ' Resets del to a single step for each source entity, so every entity's copies
                    ' restart from the first position.
                    Vector2d.Assign(offset, del)

                    For i As Integer = 0 To count - 1
                        dupEnt = dupList(i)
                        dupEnt.Open()

                        cEnt.Translate(keyEnt, dupEnt, del)
                        dupEnt.Close()

                        Vector2d.Add(offset, del)
                    Next
                Next
            End If

        End If

    End Sub

    ''' <summary>
    ''' Draws the preview only once a base point exists: every copy list, then the hit boundary
    ''' segments with the selected temp pen.
    ''' </summary>
    Protected Friend Overrides Sub DrawTemp(g As Drawing.Graphics)
        MyBase.DrawTemp(g)

        If HasBasePoint Then
            'drawargs.
            Dim da As New DrawArgs(CadPanel.CurrentEntityList, g, CadPanel, CadPanel, DrawContextEnum.Normal, _
                           CadPanel.DisplayAlternateColors, CadPanel.BackColor)

            'lets draw our ent.
            For Each cl As List(Of eEntity) In clones.Values
                eEntity.Draw(cl, da)
            Next

            'draw boundaries.
            If boundaries.Count > 0 Then BoundarySegment.Draw(boundaries, g, Layer.SelectedTempPen(CadPanel.DisplayAlternateColors), CadPanel)

        End If

    End Sub

#End Region 'Methods

#Region " ItCommand "

    ''' <summary>
    ''' Values match the keywords paired with them in the constructor.
    ''' </summary>
    Enum ArrayTypeEnum
        Spacing_Extents = 1
        MaxSpacing_Extents = 2
        MinSpacing_Extents = 3
        Quantity_Exents = 4
        Quantity_Spacing = 5
        RayIntersections = 6
    End Enum

    ''' <summary>
    ''' Command name and its short alias.
    ''' </summary>
    Private lCommands() As String = {"ArrayLinear", "ar"}
    Private lEnabled As Boolean = True
    Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged

    ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return 4
        End Get
    End Property

    ReadOnly Property Commands As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property

    ''' <summary>
    ''' The setter raises EnabledChanged on every assignment, even when the value does not change.
    ''' </summary>
    Property Enabled As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(value As Boolean)
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New System.EventArgs)
        End Set
    End Property

    ReadOnly Property Icon As System.Drawing.Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_ArrayLinear
        End Get
    End Property

    ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Copy entities using a linear array."
        End Get
    End Property

#End Region 'ItCommand

End Class 'tArrayLinear
