' Lists the invalid mesh input shapes and lets the user browse, zoom to and delete them on a CAD
' panel. The list selection drives everything else: each selection change rebuilds selEnts from
' the selected entries' CAD entities, and the panel's DrawTemp event then highlights them. Zooming
' follows the selection only after Zoom has been pressed, until Zoom Extents resets it. Deleting
' removes entities from the panel's entity list and the matching entries from the list box, then
' raises ShapesDeleted.
Option Strict On
Option Explicit On 
Option Infer Off

Imports System.Windows.Forms
Imports MainClassLibrary

Public Class MeshInvalidShapesDialog

    Private cadPanel As CadPanel
    ''' <summary>
    ''' True after Zoom and false after Zoom Extents; while true, each selection change re-zooms to
    ''' the new selection.
    ''' </summary>
    Private isZoomedIn As Boolean
    Private meshBB As BoundingBox
    ''' <summary>
    ''' Holds one CAD entity per selected list entry, rebuilt on every selection change, so its
    ''' count also sizes the selected-items copies below.
    ''' </summary>
    Private selEnts As New List(Of eEntity)
    Private lShapesDeleted As Boolean

    Private Sub bClose_Click(sender As System.Object, e As System.EventArgs) Handles bClose.Click
        Me.Close()
    End Sub

    Private Sub bDelete_Click(sender As System.Object, e As System.EventArgs) Handles bDelete.Click
        If selEnts.Count = 0 Then Exit Sub

        Dim delEnts As New List(Of eEntity)
        Dim delInvShapes As New List(Of TormeVex.Meshing.Mesh.InvalidShape)
        ' The selection is copied into an array before the loop, because removing list items
        ' directly while enumerating SelectedItems would change that collection.
        Dim selObjs(selEnts.Count - 1) As Object

        ListBox1.SelectedItems.CopyTo(selObjs, 0)

        ' An entry already queued because it overlapped an earlier selected shape is skipped, so a
        ' pair with both sides selected loses only one entity.
        For Each invShape As TormeVex.Meshing.Mesh.InvalidShape In selObjs
            If delInvShapes.Contains(invShape) Then Continue For
            'Only overlapping shapes can be deleted
            If invShape.ErrorType <> TormeVex.Meshing.Mesh.InvalidShape.ErrorTypeEnum.OverlappingShape Then Continue For
            'Add shape to be deleted
            delInvShapes.Add(invShape, False)
            selEnts.Remove(invShape.CadShape)
            'If this shape has higher priority
            If invShape.Shape.Priority < invShape.OverlapsWith.Priority Then
                ' Only one shape of an overlapping pair is removed: this one when its Priority
                ' value is smaller than its partner's, otherwise the partner found below.
                If Not delEnts.Contains(invShape.CadShape) Then
                    delEnts.Add(invShape.CadShape, False)
                End If
            Else
                ' The partner is the list entry whose Shape is the exact object this one overlaps
                ' with. Its entry also leaves the list, and it leaves the selection if it was
                ' selected.
                For Each invShapeForList As TormeVex.Meshing.Mesh.InvalidShape In ListBox1.Items
                    If invShapeForList.Shape Is invShape.OverlapsWith Then
                        If Not delEnts.Contains(invShapeForList.CadShape) Then
                            delEnts.Add(invShapeForList.CadShape, False)
                        End If
                        'Remove Overlapping Shape from Error List
                        delInvShapes.Add(invShapeForList, False)
                        'Remove Overlapping Shape from selection list
                        If Not selEnts.Contains(invShapeForList.CadShape) Then
                            Exit For
                        End If
                        selEnts.Remove(invShapeForList.CadShape)
                        Exit For
                    End If
                Next
            End If
        Next

        ' Removals happen between Open and Close on the entity list, as in the Delete key handler.
        cadPanel.CurrentEntityList.Open()
        cadPanel.CurrentEntityList.RemoveRange(delEnts)
        cadPanel.CurrentEntityList.Close()

        ' Entries are removed only after the entity list is updated, and the collected list is
        ' used rather than the live selection.
        For Each delInvShape As Object In delInvShapes
            ListBox1.Items.Remove(delInvShape)
        Next

        lShapesDeleted = True
    End Sub

    Private Sub bZoom_Click(sender As System.Object, e As System.EventArgs) Handles bZoom.Click
        If selEnts.Count = 0 Then Exit Sub

        ' Zooms only to the current selection, so nothing happens when the selection is empty.
        cadPanel.Zoom(selEnts, 0.1, False)
        isZoomedIn = True
    End Sub

    Private Sub bZoomExt_Click(sender As System.Object, e As System.EventArgs) Handles bZoomExt.Click
        ' The margin-inflated mesh box is used, so the whole mesh fits with space around it.
        cadPanel.ZoomBox(meshBB, False)
        isZoomedIn = False
    End Sub

    Private Sub CadPanel_DrawTemp(ByVal sender As Object, ByVal e As System.EventArgs, ByVal g As System.Drawing.Graphics)
        If selEnts.Count = 0 Then Exit Sub
        ' Runs on every panel redraw while the dialog is open, re-highlighting the current
        ' selection as a temporary overlay.
        cadPanel.Highlight(selEnts, DrawContextEnum.SelectedTemp)
    End Sub


    Private Sub ListBox1_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles ListBox1.KeyDown
        If e.KeyCode <> Keys.Delete Then Exit Sub
        If selEnts.Count = 0 Then Exit Sub

        cadPanel.CurrentEntityList.Open()
        ' Unlike the Delete button, this removes every selected entity whatever its error type,
        ' with no priority check.
        cadPanel.CurrentEntityList.RemoveRange(selEnts)
        cadPanel.CurrentEntityList.Close()


        Dim selObjs(selEnts.Count - 1) As Object
        ListBox1.SelectedItems.CopyTo(selObjs, 0)
        For Each selObj As Object In selObjs
            ListBox1.Items.Remove(selObj)
        Next

        selEnts.Clear()
        lShapesDeleted = True
    End Sub

    Private Sub ListBox1_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles ListBox1.SelectedIndexChanged
        ' Returns while cadPanel is unset, as after the parameterless constructor.
        If cadPanel Is Nothing Then Exit Sub
        selEnts.Clear()
        For Each invSh As TormeVex.Meshing.Mesh.InvalidShape In ListBox1.SelectedItems
            selEnts.Add(invSh.CadShape, False)
        Next

        If isZoomedIn Then cadPanel.Zoom(selEnts, 0.1, False)

        cadPanel.Refresh()

    End Sub

    ''' <summary>
    ''' Set by the Delete button or the Delete key so the caller can read it after the dialog closes.
    ''' </summary>
    ReadOnly Property ShapesDeleted() As Boolean
        Get
            Return lShapesDeleted
        End Get
    End Property

    Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    Sub New(cp As CadPanel, invShapes As ReadOnlyList(Of TormeVex.Meshing.Mesh.InvalidShape), meshBB As BoundingBox)
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        cadPanel = cp
        ' Inflate acts on the clone, not on the box object passed in.
        Me.meshBB = meshBB.Clone
        ' Adds a margin of a tenth of the diagonal, for example 5 units for a diagonal of 50.
        Box.Inflate(Me.meshBB, 0.1 * meshBB.Diagonal)
        For Each invShape As TormeVex.Meshing.Mesh.InvalidShape In invShapes
            ListBox1.Items.Add(invShape)
        Next
        ' Paired with the RemoveHandler in OnFormClosing, so the panel stops calling this dialog's
        ' highlighter after it closes.
        AddHandler cp.DrawTemp, AddressOf CadPanel_DrawTemp
        Label1.Text = "(" & invShapes.Count.ToString & ") input shapes were not valid." & ControlChars.Lf & _
                      "You may browse (and delete) them in the list below. " & ControlChars.Lf & ControlChars.Lf & _
                      "The angle of every intersection of shape segments must be greater than 0.1 rad (5.7°). " & ControlChars.Lf & ControlChars.Lf & _
                      "Shapes that appear to completely overlap but are reported as overlapping an edge may" & ControlChars.Lf & _
                      "have extraneous points along segments; they can be removed with the 'CleanShapes' command."
        cadPanel.ZoomBox(Me.meshBB, False)
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As System.Windows.Forms.FormClosingEventArgs)
        RemoveHandler cadPanel.DrawTemp, AddressOf CadPanel_DrawTemp
        MyBase.OnFormClosing(e)
    End Sub

End Class
