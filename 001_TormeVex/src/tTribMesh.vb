' Splits the area of each selected shape equally among the selected points that lie on its
' vertices, and writes each point's total as a new text at that point. OperateOnSelected sorts the
' selection into points and shapes and rejects redundant pairs within each group. It sums
' tributary areas per point in a dictionary and can remove shapes that touch no point. It then
' adds one centered text for each point that has area. Matching uses a tolerance of one thousandth
' of the annotation scale.
Imports MainClassLibrary

Public Class tTribMesh
    Inherits tEditGeneric

    Private lCommands As String()
    Public Overrides ReadOnly Property Category As Integer
        Get
            Return 1
        End Get
    End Property
    Public Overrides ReadOnly Property Commands As String()
        Get
            Return lCommands
        End Get
    End Property
    Public Overrides ReadOnly Property Icon As Bitmap
        Get
            Return My.Resources.Icon_Mesh
        End Get
    End Property
    Public Overrides ReadOnly Property SelectionFilter As EntityFilter
        Get
            Return New EntityFilter(AddressOf FilterEnts)
        End Get
    End Property
    Public Overrides ReadOnly Property TipText As String
        Get
            Return "Create text with mesh tributary areas."
        End Get
    End Property
    Public Overrides Sub BeginTransaction(e As TransactionArgs)
        ' The annotations layer is prepared before the base BeginTransaction runs.
        Layer.ShowUnlockMakeCurrent(CadPanel.LayerDictionary.AnnotationsLayer, True, True, False)
        MyBase.BeginTransaction(e)
    End Sub
    ''' <summary>
    ''' A locked current layer blocks the command, while an off or frozen one is made visible
    ''' instead, since the new texts go on the current layer.
    ''' </summary>
    Protected Overrides Function CheckIfAllowed(ByRef msg As String) As Boolean
        If CadPanel.CurrentLayer.IsLocked Then
            msg = "Current layer is read-only."
            Return False
        End If
        If CadPanel.CurrentLayer.IsOff OrElse CadPanel.CurrentLayer.IsFrozen Then
            Layer.ShowUnlockMakeCurrent(CadPanel.CurrentLayer, True, False, False)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Accepts only ePoint or eShape entities, including their subclasses.
    ''' </summary>
    Private Function FilterEnts(e As IeEntity) As Boolean
        If Not GetType(ePoint).IsAssignableFrom(e.GetType) AndAlso
           Not GetType(eShape).IsAssignableFrom(e.GetType) Then Return False
        Return True
    End Function
    Public Sub New(cp As CadPanel)
        MyBase.New(cp, "TribMesh", "Create text with mesh tributary areas: ")
        lCommands = {"TribMesh", "tribm"}
    End Sub
    Protected Overrides Sub OperateOnSelected()
        Dim txts As New Dictionary(Of ePoint, Double)
        Dim IRed As IcRedundant
        Dim i, j As Integer
        ' Example: an annotation scale of 50 gives a tolerance of 0.05, used both for redundancy
        ' checks and for vertex matching.
        Dim tolerance As Double = CadPanel.CurrentEntityList.AnnotationScale / 1000
        Dim tributaryArea, areaLost, totalArea As Double
        Dim pt As Vector2d
        Dim pts As ReadOnlyList(Of Vector2d)
        Dim shape As eShape
        Dim dishapes As New List(Of eEntity)
        Dim shapes As New List(Of eShape)
        Dim points As New List(Of ePoint)
        Dim matches As New List(Of ePoint)

        For Each ent In CadPanel.SelectedEntities
            If GetType(ePoint).IsAssignableFrom(ent.GetType) Then
                points.Add(CType(ent, ePoint))
            ElseIf GetType(eShape).IsAssignableFrom(ent.GetType) Then
                shapes.Add(CType(ent, eShape))
            End If
        Next
        'make sure no redundant shapes
        For i = 0 To shapes.Count - 2
            ' Each pair i < j is compared once using the first shape's entity class; the first
            ' redundant pair found ends the transaction as Failed and names both handles.
            IRed = shapes.Item(i).EntityClass
            For j = i + 1 To shapes.Count - 1
                If IRed.IsRedundant(shapes.Item(i), shapes.Item(j), tolerance) Then
                    EndTransaction(TransactorResultEnum.Failed,
                                   "failed; redundant shapes (handles " & shapes.Item(i).Handle.ToString & " and " &
                                   shapes.Item(j).Handle.ToString & "). Run EraseRedundant command.")
                    Exit Sub
                End If
            Next
        Next
        'make sure no redundant points
        For i = 0 To points.Count - 2
            IRed = points.Item(i).EntityClass
            For j = i + 1 To points.Count - 1
                If IRed.IsRedundant(points.Item(i), points.Item(j), tolerance) Then
                    EndTransaction(TransactorResultEnum.Failed,
                                   "failed; redundant points (handles " & points.Item(i).Handle.ToString & " and " &
                                   points.Item(j).Handle.ToString & "). Run EraseRedundant command.")
                    Exit Sub
                End If
            Next
        Next

        'find intersections
        For Each shape In shapes
            matches.Clear()
            pts = shape.Points
            'find intersecting points
            For i = 0 To pts.Count - 2
                pt = pts.Item(i)
                For Each node In points
                    If VectorBase.Eq(pt, node.Location, tolerance) Then
                        matches.Add(node)
                    End If
                Next
            Next
            ' Example: a shape of area 12 matched by three points gives each point 4, which is
            ' added to any share it already holds from other shapes.
            tributaryArea = shape.Area / matches.Count
            ' Shapes with no matching point add their area to areaLost and are collected for
            ' possible removal.
            If matches.Count = 0 Then
                areaLost += shape.Area
                dishapes.Add(shape)
            Else
                'add to lists
                For Each node In matches
                    If txts.ContainsKey(node) = False Then txts.Add(node, 0)
                    txts(node) += tributaryArea
                Next
            End If
            totalArea += shape.Area
        Next
        If txts.Count = 0 Then
            EndTransaction(TransactorResultEnum.Failed, "failed: no points have area.")
            Exit Sub
        End If
        If areaLost > 0 Then
            ' Converts areaLost to a fraction of all shape area; for example, 5 lost out of 20
            ' shows as 0.250.
            areaLost /= totalArea
            If MessageBox.Show(CadPanel,
                               "Some shapes were not connected to any points; fraction of area lost = " &
                               areaLost.ToString("0.000") & "." & vbLf & vbLf &
                               "Do you want to cancel?",
                               "Disconnected Shapes", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) =
                    Windows.Forms.DialogResult.Yes Then
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")
                Exit Sub
            Else
                ' Answering No removes the disconnected shapes from the current entity list before
                ' any texts are made.
                CadPanel.CurrentEntityList.Open()
                CadPanel.CurrentEntityList.RemoveRange(dishapes)
                CadPanel.CurrentEntityList.Close()
            End If
        End If
        'create & display texts
        Dim txt As eText
        Dim txts2 As New List(Of eEntity)
        ' Iterating over points creates texts in selection order, and only points present in txts
        ' get a text.
        For Each node In points
            If txts.ContainsKey(node) Then
                txt = New eText(CadPanel.CurrentEntityList)
                txt.Open()
                txt.Layer = CadPanel.CurrentLayer
                ' The summed area is converted to a string and back to Double, then formatted with
                ' the panel's units at index 4 and the "auto" option.
                txt.Text = Units.GetFormattedString(CDbl(txts(node).ToString), CadPanel.GetUnits(4), "auto")
                Vector2d.Assign(node.Location, txt.TextLocation)
                txt.Alignment = Alignment.CenterCenter
                txt.Close()
                txts2.Add(txt)
            End If
        Next
        'add texts to list
        CadPanel.CurrentEntityList.Open()
        CadPanel.CurrentEntityList.AddRange(txts2)
        CadPanel.CurrentEntityList.Close()
        EndTransaction(TransactorResultEnum.Successful, "(" & txts2.Count.ToString & ") texts created.")
    End Sub

End Class
