' Defines one property-panel editor for each of several drawing entity kinds, all derived from
' EntityEditorClassSpecific. Each editor supplies three things: the entity class descriptor,
' looked up from the CadPanel by the entity's nested class type; a title prefix; and the entity
' type it edits. It then builds its controls in InitilizePropertyEditorControls, binding each
' control to a property path on the selected items. Most editors reuse base helpers for hatch,
' point-list and linear-style controls. The viewport editor also adds buttons that start CadPanel
' command transactions, and it changes the selected viewports' transforms directly.
#Region "References"

Imports System.Runtime.CompilerServices
Imports MainClassLibrary
Imports TormeVex.EditorBase
Imports CadInterfaces

#End Region 'References

#Region "EntityEditor"

#Region "Specific classes"

''' <summary>
''' Editor for rebar cross-section markers, with controls for location, bar size, display flags,
''' termination style and orientation angle.
''' </summary>
Public Class EntityEditorRebarSect
   Inherits EntityEditorClassSpecific

   Public Sub New(cp As CadPanel)
      MyBase.New(cp)
   End Sub

   Public Overrides ReadOnly Property EntityClass() As eEntity.cEntity
      Get
         ' EntityClass is found through the nested cRebarSect type while TypeEdited returns the
         ' outer eRebarSect, so the two must keep naming the same entity kind.
         Return CadPanel.GetEntityClass(GetType(eRebarSect.cRebarSect))
      End Get
   End Property

   Public Overrides ReadOnly Property TitlePrefix As String
      Get
         Return "Rebar Cross-Section"
      End Get
   End Property

   Public Overrides ReadOnly Property TypeEdited As Type
      Get
         Return GetType(eRebarSect)
      End Get
   End Property

   Protected Overrides Sub InitilizePropertyEditorControls(ByRef pe As PropertyEditor.Container)
      ' The location box is bound to "Location" with grip index 0, and its button picks a point
      ' interactively through the base GetGripLocation_ButtonClick.
      pe.Add(New EditorBase.GripLocationTextBox(CadPanel, propertyEditor, "Location", 0, "Enter location.", False, AddressOf GetGripLocation_ButtonClick))
      ' Bar size choices are boxed integers 3 through 11, then 14 and 18, in that order; the combo
      ' writes the chosen value to the Size property.
      pe.Add(New PropertyEditor.ComboBox(pe, "Bar size", "Size", "Select bar size.", False, Nothing, Nothing, Nothing, New Object() {3, 4, 5, 6, 7, 8, 9, 10, 11, 14, 18}, Nothing, Nothing, 13))
      pe.Add(New PropertyEditor.CheckBox(pe, "Display Size", "DisplaySize", "Determines whether the rebar size is displayed.", False))
      pe.Add(New PropertyEditor.CheckBox(pe, "Display Location Text", "DisplayLocationText", "Determines whether the point location text is displayed.", False))
      ' The enum combo takes its choices from the members of TerminationTypeEnum and writes the
      ' chosen member to the Termination property.
      pe.Add(New PropertyEditor.ComboBoxEnum(pe, "Termination", "Termination", GetType(eRebarSect.TerminationTypeEnum), "Select termination.", False, Nothing, Nothing, Nothing, Nothing, 13))
      ' Angle is displayed in CadPanel.AngleFormatTracking units, and its button starts the
      ' interactive angle pick through GetAngle_ButtonClick.
      pe.Add(New EditorBase.NumericTextBoxWithUnits(CadPanel, pe, "Angle", "Angle", CadPanel.AngleFormatTracking, 1, "Enter orientation angle.", False, AddressOf GetAngle_ButtonClick))
   End Sub

End Class

''' <summary>
''' Shape editor: hatch controls, a boundary-only hatch flag, the point list and the linear-style
''' controls for the Shapes selection.
''' </summary>
Public Class EntityEditorShape
   Inherits EntityEditorClassSpecific

   Public Sub New(cp As CadPanel)
      MyBase.New(cp)
   End Sub

   Public Overrides ReadOnly Property EntityClass() As eEntity.cEntity
      Get
         Return CadPanel.GetEntityClass(GetType(eShape.cShape))
      End Get
   End Property

   Public Overrides ReadOnly Property TitlePrefix As String
      Get
         Return "Shape"
      End Get
   End Property

   Public Overrides ReadOnly Property TypeEdited As Type
      Get
         Return GetType(eShape)
      End Get
   End Property

   Protected Overrides Sub InitilizePropertyEditorControls(ByRef pe As PropertyEditor.Container)
      ' Each helper call comes before the controls that follow it, and that call order sets the
      ' order in which the hatch, point-list and linear groups are added.
      AddIeHatchControls(True)
      pe.Add(New PropertyEditor.CheckBox(propertyEditor, "Hatch Only Boundary", "HatchOnlyBoundary", "Determines whether the hatch pattern fills the entire shape or just near the edges", False))
      AddPointsListPropertyControls()
      ' Shapes is passed here and for spline-shapes, while splines, breaklines, clouds and pipes
      ' pass Lines.
      GetIeLinearPropertyControls(pe, IeLinearSelectionEnum.Shapes)
   End Sub

End Class

Public Class EntityEditorSpline
   Inherits EntityEditorClassSpecific

   Public Sub New(cp As CadPanel)
      MyBase.New(cp)
   End Sub

   Public Overrides ReadOnly Property EntityClass() As eEntity.cEntity
      Get
         Return CadPanel.GetEntityClass(GetType(eSpline.cSpline))
      End Get
   End Property

   Public Overrides ReadOnly Property TitlePrefix As String
      Get
         Return "Spline"
      End Get
   End Property

   Public Overrides ReadOnly Property TypeEdited As Type
      Get
         Return GetType(eSpline)
      End Get
   End Property

   ''' <summary>
   ''' Reset handler for the tangent length factor track bar: clicking its undo icon writes 0.2 back
   ''' into the control.
   ''' </summary>
   Protected Sub GetTangentLengthFactor_ButtonClick(sender As Object, e As PropertyEditor.ButtonClickArgs)
      e.Control.InputControlValue = 0.2
   End Sub

   ''' <summary>
   ''' Reset handler for the discretization tolerance track bar: clicking its undo icon writes 0.001
   ''' back into the control.
   ''' </summary>
   Protected Sub GetDiscretezationTolerance_ButtonClick(sender As Object, e As PropertyEditor.ButtonClickArgs)
      e.Control.InputControlValue = 0.001
   End Sub

   ''' <summary>
   ''' Builds the four curve track bars as one "Curve Properties" group, then adds the point-list
   ''' and linear controls.
   ''' </summary>
   Protected Overrides Sub InitilizePropertyEditorControls(ByRef pe As PropertyEditor.Container)
      Dim curvePropertyControls As New List(Of PropertyEditor.Control)
      With curvePropertyControls : .Clear()
         ' Each track bar spans 0 to 1. Tension resets through the base
         ' GetOneHalfValue_ButtonClick, and tangent opacity resets through
         ' GetUnityValue_ButtonClick.
         .Add(New PropertyEditor.TrackBar(propertyEditor, "Tension", "Tension", "Enter spline tension.", False, AddressOf GetOneHalfValue_ButtonClick,
                                          My.Resources.Icon_Undo, Nothing, 0, 1, False, False, 50), False)
         .Add(New PropertyEditor.TrackBar(propertyEditor, "Tangent opacity", "TangentOpacity", "Enter opacity of tangents.", False, AddressOf GetUnityValue_ButtonClick,
                                          My.Resources.Icon_Undo, Nothing, 0, 1, False, False, 50), False)
         .Add(New PropertyEditor.TrackBar(propertyEditor, "Discretezation tolerance", "DiscretezationTolerance", "Enter discretization tolerance. There is a trade-off between performance and curve smoothness.", False, AddressOf GetDiscretezationTolerance_ButtonClick,
                                          My.Resources.Icon_Undo, Nothing, 0, 1, False, False, 50), False)
         .Add(New PropertyEditor.TrackBar(propertyEditor, "Tangent length factor", "TangentLengthFactor", "Enter length factor of tangents.", False, AddressOf GetTangentLengthFactor_ButtonClick,
                                          My.Resources.Icon_Undo, Nothing, 0, 1, False, False, 50), False) : End With
      ' The list is handed to AddGroup as a unit, so the group's controls appear in the order they
      ' were added to the list.
      pe.AddGroup("Curve Properties", curvePropertyControls)
      AddPointsListPropertyControls()
      GetIeLinearPropertyControls(pe, IeLinearSelectionEnum.Lines)
   End Sub

End Class

''' <summary>
''' Spline-shape editor: the same curve group as the spline editor, plus hatch controls first and
''' the Shapes linear selection.
''' </summary>
Public Class EntityEditorSplineShape
   Inherits EntityEditorClassSpecific

   Public Sub New(cp As CadPanel)
      MyBase.New(cp)
   End Sub

   Public Overrides ReadOnly Property EntityClass() As eEntity.cEntity
      Get
         Return CadPanel.GetEntityClass(GetType(eSplineShape.cSplineShape))
      End Get
   End Property

   Public Overrides ReadOnly Property TitlePrefix As String
      Get
         Return "Spline-shape"
      End Get
   End Property

   Public Overrides ReadOnly Property TypeEdited As Type
      Get
         Return GetType(eSplineShape)
      End Get
   End Property

   ''' <summary>
   ''' Duplicates the spline editor's reset default of 0.2. Changing the default in one class does
   ''' not change it in the other.
   ''' </summary>
   Protected Sub GetTangentLengthFactor_ButtonClick(sender As Object, e As PropertyEditor.ButtonClickArgs)
      e.Control.InputControlValue = 0.2
   End Sub

   ''' <summary>
   ''' Duplicates the spline editor's reset default of 0.001, so any change must be made in both
   ''' classes.
   ''' </summary>
   Protected Sub GetDiscretezationTolerance_ButtonClick(sender As Object, e As PropertyEditor.ButtonClickArgs)
      e.Control.InputControlValue = 0.001
   End Sub

   ''' <summary>
   ''' The hatch controls are added before the curve group here, unlike in the spline editor, which
   ''' has no hatch controls.
   ''' </summary>
   Protected Overrides Sub InitilizePropertyEditorControls(ByRef pe As PropertyEditor.Container)
      AddIeHatchControls(True)
      Dim curvePropertyControls As New List(Of PropertyEditor.Control)
      With curvePropertyControls : .Clear()
         .Add(New PropertyEditor.TrackBar(propertyEditor, "Tension", "Tension", "Enter spline tension.", False, AddressOf GetOneHalfValue_ButtonClick,
                                          My.Resources.Icon_Undo, Nothing, 0, 1, False, False, 50), False)
         .Add(New PropertyEditor.TrackBar(propertyEditor, "Tangent opacity", "TangentOpacity", "Enter opacity of tangents.", False, AddressOf GetUnityValue_ButtonClick,
                                          My.Resources.Icon_Undo, Nothing, 0, 1, False, False, 50), False)
         .Add(New PropertyEditor.TrackBar(propertyEditor, "Discretezation tolerance", "DiscretezationTolerance", "Enter discretization tolerance. There is a trade-off between performance and curve smoothness.", False, AddressOf GetDiscretezationTolerance_ButtonClick,
                                          My.Resources.Icon_Undo, Nothing, 0, 1, False, False, 50), False)
         .Add(New PropertyEditor.TrackBar(propertyEditor, "Tangent length factor", "TangentLengthFactor", "Enter length factor of tangents.", False, AddressOf GetTangentLengthFactor_ButtonClick,
                                          My.Resources.Icon_Undo, Nothing, 0, 1, False, False, 50), False) : End With
      pe.AddGroup("Curve Properties", curvePropertyControls)
      AddPointsListPropertyControls()
      GetIeLinearPropertyControls(pe, IeLinearSelectionEnum.Shapes)
   End Sub

End Class

''' <summary>
''' Viewport editor: binds layout, display flags, view angle and view scale, and adds buttons that
''' start viewport commands or rescale the selected viewports.
''' </summary>
Public Class EntityEditorViewport
   Inherits EntityEditorClassSpecific

   Public Sub New(cp As CadPanel)
      MyBase.New(cp)
   End Sub

   Public Overrides ReadOnly Property EntityClass() As eEntity.cEntity
      Get
         Return CadPanel.GetEntityClass(GetType(eViewport.cViewport))
      End Get
   End Property

   Public Overrides ReadOnly Property TitlePrefix As String
      Get
         Return "Viewport"
      End Get
   End Property

   Public Overrides ReadOnly Property TypeEdited As Type
      Get
         Return GetType(eViewport)
      End Get
   End Property

   ''' <summary>
   ''' For each selected viewport that views a layout, computes factor = current layout annoScale /
   ''' viewed layout annoScale / current Transform.Scale and scales the transform by it about the
   ''' bounding-box centre. For example, with current 48, viewed 12 and scale 2, the factor is
   ''' 48/12/2 = 2, which takes the scale from 2 to 48/12 = 4.
   ''' </summary>
   Private Sub bAutoSetViewScale_Click(sender As Object, e As PropertyEditor.ButtonClickArgs)
      With propertyEditor
         ' BoundItems holds the whole current selection, so one click rescales every selected
         ' viewport.
         Dim ents As IList = .BoundItems
         ' The current layout's annotation scale is read once, before the loop. The loop itself is
         ' wrapped in PropertyEditor_ItemsChanging and PropertyEditor_ItemsChanged calls so that
         ' the edits are reported as a single change.
         Dim curDocAnnoScale As Double = CadPanel.CurrentLayout.AnnotationScale

         'Set change routine
         PropertyEditor_ItemsChanging(Me, New PropertyEditor.ItemsChangingEventArgs(e.Control))

         'Cycle throug all selected viewports
         For Each ent As eViewport In ents
            ' A viewport with no LayoutViewed is skipped and keeps its present scale.
            If Not ent.LayoutViewed Is Nothing Then
               Dim entCurDocAnnoScale As Double = curDocAnnoScale / (ent.LayoutViewed.AnnotationScale) / (ent.Transform.Scale)
               TransformProvider.ScaleAt(ent.Transform, ent.BoundingBox.GetCenter, entCurDocAnnoScale)
            End If
         Next

         'Set change routine
         PropertyEditor_ItemsChanged(Me, New PropertyEditor.ItemsChangingEventArgs(e.Control))
      End With
   End Sub

   Private Sub bEditEnts_Click(sender As Object, e As PropertyEditor.ButtonClickArgs)
      ' Hands control to the command transactor registered as "ViewportEdit"; this method does not
      ' change the selection itself.
      CadPanel.BeginTransaction(CadPanel.GetCommandTransactor("ViewportEdit"))
   End Sub

   Private Sub bMoveViewedArea_Click(sender As Object, e As PropertyEditor.ButtonClickArgs)
      ' Starts the "ViewportSetView" command transaction, which the interactive session carries
      ' out.
      CadPanel.BeginTransaction(CadPanel.GetCommandTransactor("ViewportSetView"))
   End Sub

   Private Sub bOverrideLayers_Click(sender As Object, e As PropertyEditor.ButtonClickArgs)
      ' Starts the "OverrideLayers" command transaction.
      CadPanel.BeginTransaction(CadPanel.GetCommandTransactor("OverrideLayers"))
   End Sub

   Private Sub bPanZoom_Click(sender As Object, e As PropertyEditor.ButtonClickArgs)
      ' Starts the "ViewportPanZoom" command transaction.
      CadPanel.BeginTransaction(CadPanel.GetCommandTransactor("ViewportPanZoom"))
   End Sub

   ''' <summary>
   ''' Completes the view-angle pick started by the view-angle button. A canceled or failed result
   ''' only posts a status message, and a failed result includes the transactor's message. A
   ''' successful result rotates every selected viewport and then shows the new angle.
   ''' </summary>
   Protected Overrides Sub GetAngle_TransactionEnded(e As TransactionArgs)
      Select Case e.Result
         Case TransactorResultEnum.Canceled
            CadPanel.StatusMessage = "Getting angle canceled."
         Case TransactorResultEnum.Failed
            CadPanel.StatusMessage = "Getting angle failed: " & e.ReturnMessage
         Case TransactorResultEnum.Successful

            'Extract
            Dim cevArgs As PropertyEditor.ButtonClickArgs = e.Args
            ' The finished transactor is treated as a tGetAngle, whose BasePoint and ReturnValue
            ' hold the picked pivot and angle.
            Dim Tx As tGetAngle = e.Transactor
            Dim txtInput As TextBoxWithUnits = cevArgs.Control.InputControl

            With CadPanel
               ' The current entity list is opened around the loop, and each viewport is opened
               ' around its own change. These Open/Close pairs must stay balanced.
               .CurrentEntityList.Open()
               For Each ent As eViewport In propertyEditor.BoundItems
                  ent.Open()
                  ' The picked base point is converted into the viewport's local frame with
                  ' ToLocal before the rotation, because Rotate receives the pivot in that frame.
                  TransformProvider.Rotate(ent.Transform, TransformProvider.ToLocal(ent.Transform, Tx.BasePoint), Tx.ReturnValue)
                  ent.Close()
               Next
               .CurrentEntityList.Close()
            End With
            ' Writes the angle into the text box through SetNumberWithoutValidation, which skips
            ' the control's usual validation path.
            txtInput.SetNumberWithoutValidation(Tx.ReturnValue)
      End Select
   End Sub

   Protected Overrides Sub InitilizePropertyEditorControls(ByRef pe As PropertyEditor.Container)
      ' The layout combo takes its choices from CadPanel.LayoutDictionary and sets the
      ' LayoutViewed property, which the auto-scale button relies on.
      pe.Add(New PropertyEditor.ComboBoxBinding(pe, "Layout:", "LayoutViewed", "Select layout that the viewport looks into.", False, Nothing, Nothing, Nothing, CadPanel.LayoutDictionary,
                                                Nothing, 13, Nothing))
      pe.Add(New PropertyEditor.CheckBox(propertyEditor, "Override child layers", "OverrideChildLayers", "Determines whether viewport's layer overrides the layers of entities within the viewport.", False))
      pe.Add(New PropertyEditor.CheckBox(propertyEditor, "Hide content", "HideContent", "Determines whether viewport displayes content.", False))
      pe.Add(New PropertyEditor.CheckBox(propertyEditor, "Draw outline", "DrawOutline", "Determines whether the outline of the viewport is drawn.", False))
      pe.Add(New PropertyEditor.CheckBox(propertyEditor, "Sync view with bounding box", "SyncViewLimitWithViewportBoundingBox", "Determines whether the viewport automatically sets the view limit to the bounding box of the viewport.", False))
      pe.Add(New PropertyEditor.CheckBox(propertyEditor, "Move view with viewport", "MoveView", "Determines whether the viewport view moves when the viewport is moved.", False))
      ' Bound to the nested path "Transform.Angle". Its pick button leads to the
      ' GetAngle_TransactionEnded override above.
      pe.Add(New EditorBase.NumericTextBoxWithUnits(CadPanel, propertyEditor, "View angle", "Transform.Angle", CadPanel.AngleFormatTracking, 1, "Enter view angle.", False, AddressOf GetAngle_ButtonClick))
      pe.Add(New PropertyEditor.Button(propertyEditor, "Edit entities in layout viewed", AddressOf bEditEnts_Click, "Click to edit entities in the layout viewed by the selected viewport.", False))
      pe.Add(New PropertyEditor.Button(propertyEditor, "Move viewed area", AddressOf bMoveViewedArea_Click, "Click to move the target area for the selected viewport.", False))
      pe.Add(New PropertyEditor.Button(propertyEditor, "Pan and Zoom", AddressOf bPanZoom_Click, "Click to pan and zoom in the selected viewport.", False))
      ' Runs bAutoSetViewScale_Click, which makes each selected viewport's scale equal to current
      ' annoScale / viewed annoScale.
      pe.Add(New PropertyEditor.Button(propertyEditor, "Auto-set view scale", AddressOf bAutoSetViewScale_Click, "Click to set view scale to current layout annoScale divided by viewed layout annoScale.", False))
      pe.Add(New PropertyEditor.Button(propertyEditor, "Override Layers", AddressOf bOverrideLayers_Click, "Click to override layers.", False))
      ' The "0.######" format shows up to six decimal places, and trailing zeros are dropped.
      pe.Add(New PropertyEditor.NumericTextBox(propertyEditor, "View scale", "Transform.Scale", "Enter view scale (typically current layout annoScale/viewed layout annoScale).", False, Nothing, Nothing, Nothing, "0.######"))
      ' Bound to InverseScale, which is a separate property from Transform.Scale bound on the line
      ' above.
      pe.Add(New PropertyEditor.NumericTextBox(propertyEditor, "Inverse of view scale", "InverseScale", "Enter inverse of view scale (typically  viewed layout annoScale/current layout annoScale)", False, Nothing, Nothing, Nothing, "0.######"))
      ' The hatch and point-list controls come after all the viewport buttons, because they are
      ' added last.
      AddIeHatchControls(True)
      AddPointsListPropertyControls()
   End Sub

End Class

''' <summary>
''' Breakline editor: a flip flag, the point list and the Lines linear-style controls.
''' </summary>
Public Class EntityEditorBreakline
   Inherits EntityEditorClassSpecific

   Public Sub New(cp As CadPanel)
      MyBase.New(cp)
   End Sub

   Public Overrides ReadOnly Property EntityClass() As eEntity.cEntity
      Get
         Return CadPanel.GetEntityClass(GetType(eBreakLine.cBreakline))
      End Get
   End Property

   Public Overrides ReadOnly Property TitlePrefix As String
      Get
         Return "Breakline"
      End Get
   End Property

   Public Overrides ReadOnly Property TypeEdited As Type
      Get
         Return GetType(eBreakLine)
      End Get
   End Property

   Protected Overrides Sub InitilizePropertyEditorControls(ByRef pe As PropertyEditor.Container)
      ' Binds the Flip property, so a change applies to every selected breakline.
      pe.Add(New PropertyEditor.CheckBox(propertyEditor, "Flip", "Flip", "Determines whether the breakline is flipped.", False))
      AddPointsListPropertyControls()
      GetIeLinearPropertyControls(pe, IeLinearSelectionEnum.Lines)
   End Sub

End Class

''' <summary>
''' Cloud editor: an amplitude track bar, a side flag, the point list and the Lines linear-style
''' controls.
''' </summary>
Public Class EntityEditorCloud
   Inherits EntityEditorClassSpecific

   Public Sub New(cp As CadPanel)
      MyBase.New(cp)
   End Sub

   Public Overrides ReadOnly Property EntityClass() As eEntity.cEntity
      Get
         Return CadPanel.GetEntityClass(GetType(eCloud.cCloud))
      End Get
   End Property

   Public Overrides ReadOnly Property TitlePrefix As String
      Get
         Return "Cloud"
      End Get
   End Property

   Public Overrides ReadOnly Property TypeEdited As Type
      Get
         Return GetType(eCloud)
      End Get
   End Property

   Protected Overrides Sub InitilizePropertyEditorControls(ByRef pe As PropertyEditor.Container)
      ' Amplitude spans 0 to 1, and its undo button resets it through the base
      ' GetOneQuarterValue_ButtonClick.
      pe.Add(New PropertyEditor.TrackBar(propertyEditor, "Amplitude", "Amplitude", "Select amplitude.", False, AddressOf GetOneQuarterValue_ButtonClick, Nothing, Nothing, 0, 1, False, False, 50))
      pe.Add(New PropertyEditor.CheckBox(propertyEditor, "Flip", "Flip", "Determines whether the cloud is on the left or right of the spine.", False))
      AddPointsListPropertyControls()
      GetIeLinearPropertyControls(pe, IeLinearSelectionEnum.Lines)
   End Sub

End Class

''' <summary>
''' Pipe editor: adds only the shared point-list and Lines linear-style controls, with no controls
''' of its own.
''' </summary>
Public Class EntityEditorPipe
   Inherits EntityEditorClassSpecific

   Public Sub New(cp As CadPanel)
      MyBase.New(cp)
   End Sub

   Public Overrides ReadOnly Property EntityClass() As eEntity.cEntity
      Get
         Return CadPanel.GetEntityClass(GetType(ePipe.cPipe))
      End Get
   End Property

   Public Overrides ReadOnly Property TitlePrefix As String
      Get
         Return "Pipe"
      End Get
   End Property

   Public Overrides ReadOnly Property TypeEdited As Type
      Get
         Return GetType(ePipe)
      End Get
   End Property

   Protected Overrides Sub InitilizePropertyEditorControls(ByRef pe As PropertyEditor.Container)
      AddPointsListPropertyControls()
      GetIeLinearPropertyControls(pe, IeLinearSelectionEnum.Lines)
   End Sub

End Class

#End Region 'Specific classes

#End Region 'EntityEditor
