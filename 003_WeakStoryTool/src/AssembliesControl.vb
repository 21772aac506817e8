' Shows the document's sheathing layers and sheathing assemblies in two grids, each paired with a
' chart of load-deflection curves. The grids are built in code the first time the control gets a
' parent. Selection and validation handlers are attached while the control has a parent and
' removed when it loses one. Each selection change rebuilds the matching chart, drawing selected
' items at full weight and fading the rest. Selecting assemblies also selects their layers in the
' layer grid. Printing puts each grid and each chart on its own page.
Option Explicit On
Option Compare Binary

Imports MainClassLibrary

Imports MainClassLibrary.Utilities.EnumAttributes

Imports MainClassLibrary.ApplicationFramework

Imports MainClassLibrary.Charting

Imports MainClassLibrary.Printing

Public Class AssembliesControl
  Inherits BaseControl
  Implements IPrintContextProvider

  ''' <summary>
  ''' Set at the end of SetupDataView so that detaching and reattaching the control does not build
  ''' the grids a second time.
  ''' </summary>
  Private isDGVInit As Boolean

#Region "Add/Edit"

  ''' <summary>
  ''' The grid is bound to this collection in SetupDataView, so adding the item is all it takes to
  ''' show a new row.
  ''' </summary>
  Private Sub bAddNew_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bAddNew.Click

    Document.SheathingAssemblies.Add(Document.SheathingAssemblies.GetNew)

  End Sub

  ''' <summary>
  ''' This method instantiates and launches an EditAssemblySpecDialog form.
  ''' </summary>
  Private Sub bEditAssemblySpec_Click(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
    ' The row index maps straight into the bound collection because the grid's data source is
    ' Document.SheathingAssemblies.
    Dim assembly As SheathingAssembly = CType(dgvAssemblies.DataSource(e.RowIndex), SheathingAssembly)
    ' The And is a bitwise flag test, and any nonzero result counts as True. Custom-backbone
    ' assemblies are edited whole in their own form; every other type edits only the specification
    ' text of the clicked cell.
    If assembly.AssemblyType And AssemblyTypeEnum.CustomBackbone Then
      Dim form As New CustomAssemblyForm
      ' The form's changes are bracketed as one document edit, and the chart is rebuilt afterwards
      ' so it shows the edited backbone.
      Document.BeginEdit()
      form.ShowDialog(Document, assembly)
      Document.EndEdit()
      RefreshAssemblyChart(False)
    Else
      Dim form As New EditAssemblySpecDialog
      Dim cell As DataGridViewCell = dgvAssemblies(e.ColumnIndex, e.RowIndex)

      ' EditedFormattedValue passes the text as currently shown, including typing that has not yet
      ' been committed to the cell.
      If form.ShowDialog(Me, CStr(cell.EditedFormattedValue), Document) = DialogResult.OK Then
        Document.BeginEdit()
        ' The returned string is written back only on OK; a cancelled dialog leaves the cell and
        ' chart untouched.
        cell.Value = form.ReturnString
        Document.EndEdit()
        RefreshAssemblyChart(False)
      End If
    End If
  End Sub

#End Region

#Region "Save/Validation Events"

  Protected Overrides Sub Document_Saving(ByVal sender As Object, ByVal e As EventArgs)
    ' Commits a pending cell edit so that text typed but not yet committed is included in the
    ' save.
    If dgvAssemblies.IsCurrentCellDirty Then
      dgvAssemblies.EndEdit()
    End If
  End Sub

  Private Sub dgvAssemblies_CellValidated(ByVal sender As Object, ByVal e As EventArgs)
    ' A validated value may change an assembly's backbone, so the curves are rebuilt.
    RefreshAssemblyChart(False)
  End Sub

  Private Sub dgvAssemblies_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
    ' SelectedObject is Nothing when no row is selected; in that case the layer selection is left
    ' as it was and only the chart is rebuilt.
    Dim assembly As SheathingAssembly = DirectCast(dgvAssemblies.SelectedObject, SheathingAssembly)
    If assembly IsNot Nothing Then dgvLayers.SelectObjects(assembly.Layers)
    RefreshAssemblyChart(False)
  End Sub

  Private Sub dgvLayers_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
    RefreshLayerChart(False)
  End Sub

#End Region

#Region "Component Designer generated code"

  ''' <summary>
  ''' Control constructor
  ''' </summary>
  Public Sub New()
    MyBase.New()

    'This call is required by the Windows Form Designer
    InitializeComponent()

    ' Both charts get the same axes, drift in percent against unit force in plf, and print as
    ' bitmaps.
    chtLayers.BackColor = Color.White
    chtLayers.Title.Text = "Sheathing Layer Load-Deflection Curves"
    chtLayers.AxisX.Title.Text = "Drift, %"
    chtLayers.AxisY.Title.Text = "Unit Force, plf"
    chtLayers.PrintAsBitmap = True

    chtAssemblies.BackColor = Color.White
    chtAssemblies.Title.Text = "Sheathing Assembly Load-Deflection Curves"
    chtAssemblies.AxisX.Title.Text = "Drift, %"
    chtAssemblies.AxisY.Title.Text = "Unit Force, plf"
    chtAssemblies.PrintAsBitmap = True

  End Sub

#End Region

  Protected Overrides Sub OnParentChanged(ByVal e As System.EventArgs)

    'Call the base class method
    MyBase.OnParentChanged(e)

    'Check if the parent is set
    If Parent Is Nothing Then

      'If we have been initialised
      If isInit Then

        'Remove the current event handlers
        RemoveHandler dgvLayers.SelectionChanged, AddressOf dgvLayers_SelectionChanged
        RemoveHandler dgvAssemblies.SelectionChanged, AddressOf dgvAssemblies_SelectionChanged
        RemoveHandler dgvAssemblies.CellValidated, AddressOf dgvAssemblies_CellValidated

        'Set the initialisation flag
        isInit = False

      End If
    Else
      'If we have not been initialised
      If Not isInit Then

        ' The grids must exist before the handlers below are attached, because AddHandler needs
        ' the grid instances that SetupDataView creates.
        If Not (isDGVInit) Then SetupDataView()

        'Add the current event handlers
        AddHandler dgvLayers.SelectionChanged, AddressOf dgvLayers_SelectionChanged
        AddHandler dgvAssemblies.SelectionChanged, AddressOf dgvAssemblies_SelectionChanged
        AddHandler dgvAssemblies.CellValidated, AddressOf dgvAssemblies_CellValidated

        'Set the initialisation flag
        isInit = True

      End If
    End If

  End Sub

  Private Sub RefreshAssemblyChart(ByVal suppressRedraw As Boolean)

    ' Redraw stays suppressed while series are rebuilt; the parameter only decides whether the
    ' final RedrawChart call happens.
    With Me.chtAssemblies
      .SuppressRedraw = True

      .RemoveAllSeries()

      ' With no assemblies the chart is simply left empty.
      If Document.SheathingAssemblies.Count <> 0 Then

        Dim data(9) As Double
        Dim s As Series
        ' A selection of every row or of no rows means all curves are shown at full weight.
        ' Otherwise the series are split; for example, 5 assemblies with 2 selected give a
        ' selectedSeries of 2 and an otherSeries of 3.
        Dim selectedBrace As ArrayList = dgvAssemblies.SelectedObjects
        Dim selectedSeries(), otherSeries() As Series
        Dim showAllSeries As Boolean

        If (selectedBrace.Count = Document.SheathingAssemblies.Count OrElse selectedBrace.Count = 0) Then
          ReDim selectedSeries(Document.SheathingAssemblies.Count - 1)
          showAllSeries = True
        Else
          ReDim selectedSeries(selectedBrace.Count - 1)
          ReDim otherSeries(Document.SheathingAssemblies.Count - selectedBrace.Count - 1)
          showAllSeries = False
        End If


        Dim i As Integer = 0, j As Integer = 0, k As Integer = 0

        For Each a As SheathingAssembly In Document.SheathingAssemblies

          ' Absolute-force backbones are scaled by 1000/10, so a force of 2.5 plots as 250, and
          ' the name is tagged "(/10 ft)". Both branches copy exactly ten points, indices 0 to 9,
          ' into the shared data array.
          If a.AssemblyType And AssemblyTypeEnum.AbsoluteForceBackbone Then
            s = chtAssemblies.GetNewSeries(a.VerboseName & " (/10 ft)")
            For p As Integer = 0 To 9
              data(p) = a.Backbone.Force(p) * 1000 / 10
            Next
          Else
            s = chtAssemblies.GetNewSeries(a.VerboseName)
            For p As Integer = 0 To 9
              data(p) = a.Backbone.Force(p)
            Next
          End If
          s.SetPoints(a.Backbone.Deformations, data)

          If showAllSeries OrElse selectedBrace.Contains(a) Then
            ' The collection position i, not the selected position j, is passed, so each series
            ' keeps the same default style whichever rows are selected.
            Series.SetDefaultProperties(s, i, True, a.ColorScheme, False)
            s.LineStyle.Width = 4
            selectedSeries(j) = s
            j += 1
          Else
            s.MarkerStyle = Series.MarkerStyleEnum.None
            ' Unselected curves become thin, nearly transparent lines without markers, and their
            ' legend entries move inside the chart.
            s.LineStyle.Color = Color.FromArgb(25, 0, 0, 100)
            s.LineStyle.Width = 2
            s.LegendLocation = LegendLocationEnum.Internal
            otherSeries(k) = s
            k += 1
          End If
          i += 1
        Next

        ' otherSeries stays Nothing when all curves are shown. The faded series are added first
        ' and the selected series after them.
        If otherSeries IsNot Nothing Then
          .AddSeriesRange(otherSeries)
        End If
        .AddSeriesRange(selectedSeries)

      End If

      .SuppressRedraw = False
      If Not suppressRedraw Then .RedrawChart()
    End With

  End Sub

  ''' <summary>
  ''' Uses the same selected and faded scheme as the assembly chart, but plots each layer's Forces
  ''' unscaled, labelled with its ToString text.
  ''' </summary>
  Private Sub RefreshLayerChart(ByVal suppressRedraw As Boolean)

    With Me.chtLayers
      .SuppressRedraw = True

      .RemoveAllSeries()

      Dim s As Series
      Dim selectedLayers As ArrayList = dgvLayers.SelectedObjects
      Dim selectedSeries(), otherSeries() As Series
      Dim showAllSeries As Boolean

      If (selectedLayers.Count = Document.SheathingLayers.Count OrElse selectedLayers.Count = 0) Then
        ReDim selectedSeries(Document.SheathingLayers.Count - 1)
        showAllSeries = True
      Else
        ReDim selectedSeries(selectedLayers.Count - 1)
        ReDim otherSeries(Document.SheathingLayers.Count - selectedLayers.Count - 1)
        showAllSeries = False
      End If


      Dim i As Integer = 0, j As Integer = 0, k As Integer = 0

      For Each l As SheathingLayer In Document.SheathingLayers
        s = chtLayers.GetNewSeries(l.ToString)
        s.SetPoints(l.Backbone.Deformations, l.Backbone.Forces)

        If showAllSeries OrElse selectedLayers.Contains(l) Then
          Series.SetDefaultProperties(s, i, True, l.ColorScheme, False)
          s.LineStyle.Width = 4
          selectedSeries(j) = s
          j += 1
        Else
          s.MarkerStyle = Series.MarkerStyleEnum.None
          s.LineStyle.Color = Color.FromArgb(25, 0, 0, 100)
          s.LineStyle.Width = 2
          s.LegendLocation = LegendLocationEnum.Internal
          otherSeries(k) = s
          k += 1
        End If
        i = i + 1
      Next

      If otherSeries IsNot Nothing Then
        .AddSeriesRange(otherSeries)
      End If
      .AddSeriesRange(selectedSeries)

      .SuppressRedraw = False
      If Not suppressRedraw Then .RedrawChart()
    End With
  End Sub


  Protected Sub SetupDataView()

    ' Each grid is created with the document, placed 25 pixels below the top of its panel, sized
    ' to fill the rest, and anchored on all sides so it resizes with the panel.
    dgvLayers = New DataGridView(Document)

    With dgvLayers
      .Name = "dgvLayers"

      .Dock = DockStyle.None
      .SelectionMode = DataGridViewSelectionMode.FullRowSelect
      .Anchor = CType(AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right, AnchorStyles)
      .Top = 25
      .Width = pnlLayers.Width
      .Height = pnlLayers.Height - 25
      pnlLayers.Controls.Add(dgvLayers)
    End With


    dgvAssemblies = New DataGridView(Document)

    With dgvAssemblies
      .Name = "dgvAssemblies"
      .Anchor = CType(AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right, AnchorStyles)
      .Top = 25
      .Width = pnlAssemblies.Width
      .Height = pnlAssemblies.Height - 25
      pnlAssemblies.Controls.Add(dgvAssemblies)
    End With

    ' The second argument of each column is the bound property name. The list is reused for the
    ' layer grid after being cleared.
    Dim dataTypes As New List(Of DataGridViewColumn)

    dataTypes.Add(New ValidNameColumn("Name", "Name", "Enter name.", True, Nothing, Nothing), False)
    dataTypes.Add(New TextBoxColumn("Status", "Status", "", True, Nothing, Nothing), False)

    dataTypes.Add(New EnumComboBoxColumn("Assembly Type", "AssemblyType", SheathingAssembly.AssemblyTypes,
                                         SheathingAssembly.AssemblyTypeNames, "Select assembly type.", False), False)

    dataTypes.Add(New ValidDescriptionColumn("Description", "Description", "Enter description.", False,
                                             Nothing, Nothing), False)

    ' The Assembly column carries a button whose click opens the specification editor in
    ' bEditAssemblySpec_Click.
    dataTypes.Add(New TextBoxColumn("Assembly", "AssemblySpec", "Enter assembly specification.", False,
                                    My.Resources.Icon16_ButtonWith3Dots, AddressOf bEditAssemblySpec_Click), False)
    dataTypes.Add(New CheckBoxColumn("Has Wood Structural Panel", "HasStructuralPanel", "", True, Nothing, Nothing), False)
    dataTypes.Add(New TextBoxColumn("Sheathing Combination", "SheathingCombinationTypeName",
                                    "", True, Nothing, Nothing), False)

    ' The colour choices come straight from the values and names of HueEnum.
    dataTypes.Add(New EnumComboBoxColumn("Color Scheme", "ColorScheme", System.Enum.GetValues(GetType(HueEnum)),
                                         System.Enum.GetNames(GetType(HueEnum)), "Choose color scheme.", False), False)

    dgvAssemblies.AddColumnRange(dataTypes)

    With dgvAssemblies
      ' Auto-sizing is turned off for this column so that the fixed width of 300 takes effect.
      .Columns("Assembly Type").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
      .Columns("Assembly Type").Width = 300
    End With


    dataTypes.Clear()

    dataTypes.Add(New ValidNameColumn("Name", "Name", "", True, Nothing, Nothing), False)

    dataTypes.Add(New ValidDescriptionColumn("Description", "Description", "", True, Nothing, Nothing),
                  False)

    dataTypes.Add(New CheckBoxColumn("Wood Structural Panel ", "IsStructuralPanel", "", True, Nothing, Nothing), False)

    dgvLayers.AddColumnRange(dataTypes)


    'Bind the data sources
    dgvAssemblies.DataSource = Document.SheathingAssemblies
    ' Data sources are bound only after the columns exist, so each column binds to its named
    ' property.
    dgvLayers.DataSource = Document.SheathingLayers

    isDGVInit = True

  End Sub

  Friend Overrides Sub Paginate(ByVal e As PrintPageEventArgs)

    'Get the text brush for convenience
    Dim brush As SolidBrush = Document.textBrush
    Dim rect As RectangleF
    With e.MarginBounds
      ' The chart area is as wide as the margins and 0.7 times as high as it is wide; for example,
      ' 650 wide gives 455 high.
      rect = New RectangleF(.Left, .Top, e.MarginBounds.Width, e.MarginBounds.Width * 0.7)
    End With

    'Print the Sheathing Layers control
    'Print the title
    Dim titleArgs As New PrintTitleArgs(brush, DocumentForm.fontHeader1, "Sheathing Layers")

    'Print the table
    dgvLayers.Paginate(e, New DataGridView.PaginationArgs(Me, Nothing, titleArgs, 0))

    ' A page break after each table and each chart puts the layer table, layer chart, assembly
    ' table and assembly chart on separate pages in that order.
    e.AddPage()

    'Print the chart
    chtLayers.Paginate(e, rect, Me, Nothing)

    e.AddPage()

    'Print the Sheathing Assemblies control
    'Print the title
    titleArgs = New PrintTitleArgs(brush, DocumentForm.fontHeader1, "Sheathing Assemblies")

    'Print the table
    dgvAssemblies.Paginate(e, New DataGridView.PaginationArgs(Me, Nothing, titleArgs, 1))

    e.AddPage()

    'Print the chart
    chtAssemblies.Paginate(e, rect, Me, Nothing)

    e.AddPage()

  End Sub

  Public Sub SetupPrintContext(ByVal contextArgs As Object) _
  Implements Printing.IPrintContextProvider.SetupPrintContext

    ' Brings this control into view and clears both selections; an empty selection is the case the
    ' refresh methods treat as showing every curve at full weight.
    Document.ShowControl(ControlTypeEnum.SheathingAssemblies)

    dgvLayers.ClearSelection()
    dgvAssemblies.ClearSelection()

  End Sub


End Class
