' A user control for editing a mesh's generation settings. SyncWith loads a Mesh's values into the
' check boxes, number boxes and refinement combo, and AssignTo writes the current control values
' back into a Mesh. Choosing a refinement mode enables the nearness input only for NearPoints, and
' LengthUnits sets the units of the target-size box.
Imports MainClassLibrary

Public Class MeshOptionsControl
    Public Property LengthUnits As Units
        Get
            Return tbTargetSize.DefaultUnits
        End Get
        Set(ByVal units As Units)
            tbTargetSize.DefaultUnits = units
        End Set
    End Property

    Public Sub AssignTo(ByVal msh As Meshing.Mesh)
        msh.CreateFourNodeElements = chkbCreateFourNode.Checked
        msh.TargetSize = tbTargetSize.Number
        msh.NearnessFactor = tbNearness.Number
        msh.Regularize = chkbRegularize.Checked
        msh.ShapeCoarseningFactor = tbCoarseningFactor.Number
        ' The combo's selected value is converted to an Integer before it is cast to the mesh's
        ' refinement enum.
        msh.RefinementMode = CType(CInt(cobRefinement.SelectedEnumValue), Meshing.Mesh.RefinementModeEnum)
        msh.ShowMeshingDialog = chkbShowMeshDialog.Checked
        msh.TreatOverlappingEdgeAsError = chkbOverlappingEdgeError.Checked
    End Sub

    Private Sub cobRefinement_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cobRefinement.SelectedIndexChanged
        ' The nearness factor and its label are enabled only while NearPoints is the selected
        ' mode.
        Dim b As Boolean = (cobRefinement.SelectedEnumValue = Meshing.Mesh.RefinementModeEnum.NearPoints)
        tbNearness.Enabled = b
        Label4.Enabled = b
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        cobRefinement.SetUINames(GetType(Meshing.Mesh.RefinementModeEnum))
        cobRefinement.SelectedEnumValue = Meshing.Mesh.RefinementModeEnum.NearPoints
    End Sub

    Public Sub SyncWith(ByVal msh As Meshing.Mesh)
        chkbCreateFourNode.Checked = msh.CreateFourNodeElements
        chkbRegularize.Checked = msh.Regularize
        chkbShowMeshDialog.Checked = msh.ShowMeshingDialog
        cobRefinement.SelectedEnumValue = msh.RefinementMode
        tbTargetSize.SetNumber(msh.TargetSize)
        ' Unlike the other two number boxes, nearness is loaded through the call that skips
        ' validation.
        tbNearness.SetNumberWithoutValidation(msh.NearnessFactor)
        tbCoarseningFactor.SetNumber(msh.ShapeCoarseningFactor)
        chkbOverlappingEdgeError.Checked = msh.TreatOverlappingEdgeAsError
    End Sub
End Class
