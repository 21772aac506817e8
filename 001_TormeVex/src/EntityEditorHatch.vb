Imports TormeVex.EditorBase
Imports MainClassLibrary
Imports MainClassLibrary.CadObjects.Entities
Imports MainClassLibrary.CadObjects.Entities.ClassSpecific
Imports MainClassLibrary.PropertyEditor
Imports System.ComponentModel
Imports System.Drawing

''' <summary>
''' Builds the hatch-entity editor and keeps its Gradient group enabled only while the hatch pattern
''' is GradientLinear or GradientRadial. The pattern combo returned by AddIeHatchControls gets an
''' Input_ValueChanged handler, so editing the pattern toggles the group at once.
''' PropertyEditor_BindingUpdated repeats the same test after each rebinding, so a newly bound
''' selection shows the right state. Both paths find the group by the name "Gradient", which must
''' match the name given to AddGroup. Fill and hole sub-shape lists, a boundary check box, gradient
''' settings and shape linear properties make up the rest.
''' </summary>
Public Class EntityEditorHatch
    Inherits EntityEditorClassSpecific

#Region " Constructors "

    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp)
    End Sub

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property EntityClass As eEntity.cEntity
        Get
            Return Me.CadPanel.GetEntityClass(GetType(eHatch.cHatch))
        End Get
    End Property

    Public Overrides ReadOnly Property TitlePrefix() As String
        Get
            Return "Hatch"
        End Get
    End Property

    Public Overrides ReadOnly Property TypeEdited As System.Type
        Get
            Return GetType(eHatch)
        End Get
    End Property

#End Region

#Region "EventHandlers"

    Private Sub HatchPatternComboBox_InputValueChanged(sender As Object, e As System.EventArgs)
        ' The sender is the pattern combo this handler is attached to, so the cast to ComboBoxEnum
        ' holds.
        Dim cb As PropertyEditor.ComboBoxEnum = sender
        Dim gr As PropertyEditor.Container.GroupBox = CType(MyBase.PropertyEditor.Controls("Gradient"), PropertyEditor.Container.GroupBox)
        ' For example, choosing GradientRadial enables the group, and any other pattern value
        ' disables it.
        gr.Enabled = If((cb.InputControlValue = HatchPatternEnum.GradientLinear OrElse cb.InputControlValue = HatchPatternEnum.GradientRadial), True, False)


    End Sub

#End Region

    Protected Overrides Sub InitilizePropertyEditorControls(ByRef pe As PropertyEditor.Container)
        ' False here, unlike the True passed by the other editors. The returned pattern combo is
        ' kept so its change event can drive the Gradient group.
        Dim hct As PropertyEditor.ComboBoxEnum = MyBase.AddIeHatchControls(False)

        AddHandler hct.Input_ValueChanged, AddressOf HatchPatternComboBox_InputValueChanged

        pe.Add(New PropertyEditor.CheckBox(pe, "Show boundaries", "ShowBoundaries", "Determines whether the boundaries of the hatch entity are drawn.", False, Nothing, Nothing, Nothing, Nothing, Nothing))

        ' Fills and Holes use the same list-box type; the last argument is True for fills and
        ' False for holes.
        pe.Add(New CompoundSubShapeListBox(pe, "Fills", "Fills", True))
        pe.Add(New CompoundSubShapeListBox(pe, "Holes", "Holes", False))


        ' These controls are collected apart from pe so that AddGroup can put them in one group
        ' named Gradient, which both enable handlers look up.
        Dim isg As New List(Of PropertyEditor.Control)


        ' Grip indices 0 and 1 are the two gradient end points.
        isg.Add(New GripLocationTextBox(Me.CadPanel, Me.PropertyEditor, "First gradient point", 0, "Enter location of first gradient point.", False, AddressOf Me.GetGripLocation_ButtonClick))

        isg.Add(New GripLocationTextBox(Me.CadPanel, Me.PropertyEditor, "Second gradient point", 1, "Enter location of second gradient point.", False, AddressOf Me.GetGripLocation_ButtonClick))

        isg.Add(New PropertyEditor.ComboBoxEnum(pe, "Interpolation mode", "GradientBlend", GetType(eHatch.GradientBlendEnum), "Select how gradient will be interpolated."))

        ' Both blend factors use a track bar ranging from 0 to 1, and their buttons route to
        ' GetOneHalfValue_ButtonClick.
        isg.Add(New PropertyEditor.TrackBar(pe, "Distance factor", "GradientBlendDistanceFactor", "Select factor of distance between gradient points" & vbLf & "to determine how the gradient is interpolated.",
                             Nothing, AddressOf Me.GetOneHalfValue_ButtonClick, Nothing, Nothing, 0, 1))
        isg.Add(New PropertyEditor.TrackBar(pe, "Color factor", "GradientBlendColorFactor", "Select factor of color between gradient points" & vbLf & "to determine how the gradient is interpolated.",
                             Nothing, AddressOf Me.GetOneHalfValue_ButtonClick, Nothing, Nothing, 0, 1))

        ' The values and display names are parallel arrays: position i of en labels position i of
        ' ew, so both must change together.
        Dim ew As System.Drawing.Drawing2D.WrapMode() = New System.Drawing.Drawing2D.WrapMode() {System.Drawing.Drawing2D.WrapMode.Tile, System.Drawing.Drawing2D.WrapMode.TileFlipX,
                                                                           System.Drawing.Drawing2D.WrapMode.TileFlipXY, System.Drawing.Drawing2D.WrapMode.TileFlipY}
        Dim en As String() = {"Tile", "TileFlipX", "TileFlipXY", "TileFlipY"}

        isg.Add(New PropertyEditor.ComboBoxEnum(pe, "Wrap mode", "GradientWrapMode", ew, en, "Select how gradient will wrap."))

        isg.Add(New PropertyEditor.CheckBox(pe, "Flip colors", "GradientFlipColors", "Determines whether the gradient colors are flipped.", False, Nothing, Nothing, Nothing, Nothing, Nothing))
        pe.AddGroup("Gradient", isg)
        MyBase.GetIeLinearPropertyControls(pe, IeLinearSelectionEnum.Shapes)


    End Sub

    ''' <summary>
    ''' Runs after the base handler. It exits when no HatchPattern control exists yet; otherwise it
    ''' applies the same gradient test as the change handler.
    ''' </summary>
    Protected Overrides Sub PropertyEditor_BindingUpdated(sender As Object, e As System.EventArgs)
        MyBase.PropertyEditor_BindingUpdated(sender, e)

        If PropertyEditor.ContainsKey("HatchPattern") = False Then Exit Sub
        Dim cb As PropertyEditor.ComboBoxEnum = CType(PropertyEditor.PropertyEditorControls("HatchPattern"), PropertyEditor.ComboBoxEnum)
        Dim gr As PropertyEditor.Container.GroupBox = CType(MyBase.PropertyEditor.Controls("Gradient"), PropertyEditor.Container.GroupBox)
        gr.Enabled = If((cb.InputControlValue = HatchPatternEnum.GradientLinear OrElse cb.InputControlValue = HatchPatternEnum.GradientRadial), True, False)


    End Sub

End Class
