' Shows mesh elements that failed to be created and lets the user browse them in a CAD panel. The
' constructor lists the elements, keeps an inflated copy of the mesh box, attaches a DrawTemp
' handler and zooms to the whole mesh; OnFormClosing detaches that handler. Picking list items
' rebuilds selEls, which the DrawTemp handler outlines. The zoom buttons set isZoomedIn, which
' decides whether a new selection also moves the view.
Imports MainClassLibrary

Public Class MeshInvalidElementsDialog
    Private cadPanel As CadPanel
    Private isZoomedIn As Boolean

    ''' <summary>Selected elements.</summary>
    Private selEls As New List(Of Meshing.Mesh.Element)()

    ''' <summary>Mesh bounding box (inflated).</summary>
    Private meshBB As BoundingBox


#Region "Controls"

    Private Sub bClose_Click(sender As Object, e As EventArgs) Handles bClose.Click
        Me.Close()
    End Sub

    Private Sub bZoom_Click(sender As Object, e As EventArgs) Handles bZoom.Click
        ' Nothing to frame when nothing is selected; once zoomed in, later selection changes
        ' re-zoom to follow the selection.
        If selEls.Count = 0 Then Return
        cadPanel.Zoom(selEls, 0.1, False)
        isZoomedIn = True
        bZoomOut.Enabled = True
    End Sub

    Private Sub bZoomExt_Click(sender As Object, e As EventArgs) Handles bZoomExt.Click
        ' Going back to the whole mesh clears the zoomed state, so selection changes stop moving
        ' the view.
        cadPanel.ZoomBox(meshBB, False)
        isZoomedIn = False
        bZoomOut.Enabled = False
    End Sub

    Private Sub bZoomOut_Click(sender As Object, e As EventArgs) Handles bZoomOut.Click
        ' Works on a clone of the current view limit, grown by 0.1 of its diagonal, e.g. 10 units
        ' for a diagonal of 100.
        Dim bb As BoxAligned = cadPanel.CurrentLayout.ViewLimit.Clone
        Box.Inflate(bb, 0.1 * bb.Diagonal)

        ' Zooming out stops at the inflated mesh box: once the grown view is larger, it snaps to
        ' the mesh box and leaves the zoomed state.
        If bb.Diagonal > meshBB.Diagonal Then
            isZoomedIn = False
            bZoomOut.Enabled = False
            cadPanel.ZoomBox(meshBB, False)
        Else
            cadPanel.ZoomBox(bb, False)
        End If
    End Sub

    Private Sub CadPanel_DrawTemp(sender As Object, e As EventArgs, g As Graphics)
        If selEls.Count = 0 Then Return

        Dim drawArguments As New DrawArgs(CType(cadPanel.CurrentEntityList, EntityList), g, CType(cadPanel, ITransformPCS),
                                          CType(cadPanel, ITransformPCS), DrawContextEnum.Highlight Or DrawContextEnum.SelectedTemp,
                                          cadPanel.DisplayAlternateColors, cadPanel.BackColor)

        Dim i As Integer
        ' One pen, taken from the current layer's Selected style, outlines every element.
        Dim pen As Pen = Layer.GetPen(cadPanel.CurrentLayer, Layer.PenTypeEnum.Selected, drawArguments)

        For Each el As Meshing.Mesh.Element In selEls
            ' VB upper bounds are inclusive, so a VertexBound of 2 gives three points, one per
            ' triangle corner.
            Dim pointArray(el.VertexBound) As PointF
            For i = 0 To el.VertexBound
                pointArray(i) = cadPanel.ToPCS(CType(el(i), Vector2d))
            Next i
            g.DrawPolygon(pen, pointArray)
        Next el
    End Sub

    Private Sub ListBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ListBox1.SelectedIndexChanged
        ' Only the parameterless constructor leaves cadPanel unset.
        If cadPanel Is Nothing Then Return

        selEls.Clear()
        Dim selEl As Meshing.Mesh.Element
        For Each selEl In ListBox1.SelectedItems
            selEls.Add(selEl, False)
        Next
        ' Keeps the view on the selection only if the user has zoomed in.
        If isZoomedIn Then cadPanel.Zoom(selEls, 0.1, False)
        cadPanel.Refresh()
    End Sub

#End Region

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    ''' <summary>
    ''' Costruttore.
    ''' </summary>
    ''' <param name="cp">CadPanel.</param>
    ''' <param name="invElements">Lista degli elementi con errore.</param>
    ''' <param name="meshBB">Bounding box della maglia, non inflazionato.</param>
    Public Sub New(cp As CadPanel, invElements As ReadOnlyList(Of Meshing.Mesh.Element), meshBB As BoundingBox)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

        cadPanel = cp

        ' The caller's box is cloned before it is inflated, so inflating it leaves the caller's
        ' box unchanged.
        Me.meshBB = meshBB.Clone
        Box.Inflate(Me.meshBB, 0.1 * meshBB.Diagonal)

        For Each el As Meshing.Mesh.Element In invElements
            ListBox1.Items.Add(el)
        Next el
        AddHandler cp.DrawTemp, AddressOf Me.CadPanel_DrawTemp

        Label1.Text = "(" & invElements.Count.ToString & ") input elements were not valid and therefore could not be created." &
                      vbLf & vbLf & "You may browse them in the list below."

        cadPanel.ZoomBox(CType(Me.meshBB, BoxAligned), False)
    End Sub

    ''' <summary>
    ''' Raises the FormClosing event.
    ''' </summary>
    ''' <param name="e">A FormClosingEventArgs that contains the event data.</param>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Detaches the handler so the panel stops drawing this dialog's selection after it closes.
        RemoveHandler cadPanel.DrawTemp, AddressOf Me.CadPanel_DrawTemp

        MyBase.OnFormClosing(e)
    End Sub

End Class
