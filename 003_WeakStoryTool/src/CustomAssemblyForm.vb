' Lets the user edit a sheathing assembly's backbone curve (drift against force) on the object
' returned by Clone, with a grid and a chart bound to that clone. ShowDialog must run first: it
' stores the owner and assembly, opens the clone, wraps its Deformations and Forces arrays for the
' grid, and draws and validates the curve. Each grid edit raises the wrapper's change event, which
' redraws the chart and revalidates; OK is enabled only while validation passes. OK copies the
' clone into the original through MatchTo between Open and Close, while Cancel only drops the
' clone.
Imports MainClassLibrary
Imports MainClassLibrary.Charting

Public Class CustomAssemblyForm

    Private lAssembly As SheathingAssembly
    ''' <summary>
    ''' Working copy edited by every control; it is Nothing before ShowDialog and after OK or
    ''' Cancel, which is why the change handlers test it.
    ''' </summary>
    Private lAssemblyClone As SheathingAssembly
    Private lBuilding As DocumentForm
    Private dataView As MainClassLibrary.DataGridView

    Private arrayWrapper As ArrayPropertyWrapper

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Chart1.AxisX.Title.Text = "Drift, %"
        Chart1.AxisY.Title.Text = "Unit Forces, plf"
        Chart1.BackColor = Color.White

    End Sub

    ''' <summary>
    ''' Rebuilds the chart as a single series from the clone's backbone. Redraw is held off while
    ''' the old series are removed and the new one is added; the argument only decides whether to
    ''' repaint at the end.
    ''' </summary>
    Private Sub RefreshChart(ByVal suppressRedraw As Boolean)

        Dim c As ChartPanel
        Dim s As Series

        c = Chart1

        c.SuppressRedraw = True

        c.RemoveAllSeries()

        s = Chart1.GetNewSeries(lAssemblyClone.VerboseName)

        With s
            .SetPoints(lAssemblyClone.Backbone.Deformations, lAssemblyClone.Backbone.Forces)
            Series.SetDefaultProperties(s, 0, True, lAssemblyClone.ColorScheme, False)
            .LineStyle.Width = 4.0!
            Chart1.AddSeries(s)
        End With

        c.SuppressRedraw = False

        If suppressRedraw = False Then c.RedrawChart()

    End Sub

    ''' <summary>
    ''' Order matters: dataView must exist before the checkboxes are set, because setting Checked
    ''' raises handlers that use dataView and the clone.
    ''' </summary>
    Public Overloads Function ShowDialog(ByVal owner As IWin32Window, ByVal a As SheathingAssembly) As DialogResult

        lBuilding = CType(owner, DocumentForm)
        lAssembly = a
        lAssemblyClone = a.Clone
        lAssemblyClone.Open()
        bOK.Enabled = False

        Me.Text = "Define custom backbone curve for assembly: " & a.VerboseName

        arrayWrapper = New ArrayPropertyWrapper(lAssemblyClone.Backbone, "Deformations", "Forces")
        AddHandler arrayWrapper.PropertyValueChanged, AddressOf ArrayWrapper_ValueChanged

        dataView = New DataGridView(lBuilding)

        With dataView
            .Dock = DockStyle.Fill
            .Name = "DataView"

            Dim cols As New List(Of System.Windows.Forms.DataGridViewColumn) From {
                New NumericTextBoxColumn("Drifts, %", "PropertyValue(Deformations)", "0.00", "", False),
                New NumericTextBoxColumn("Forces, plf", "PropertyValue(Forces)", "#,##0.0", "Enter forces.", False)
            }
            Dim cc As NumericTextBoxColumn

            ' cols(1) is the forces column: it rejects negative and blank entries, while drifts
            ' are left unconstrained here and are checked in ValidateBackbone.
            cc = CType(cols(1), NumericTextBoxColumn)
            cc.NumericValidationRules.Minimum = 0.0
            cc.NumericValidationRules.AllowBlank = False

            .AddColumnRange(cols)
            .DataSource = arrayWrapper.BindableList

        End With

        dgvPanel.Controls.Add(dataView)

        chkbAbsolute.Checked = ((a.AssemblyType And AssemblyTypeEnum.AbsoluteForceBackbone) <> 0)
        chkbFixedLength.Checked = a.IsFixedLength
        ' Checking chkbFixedLength above makes its handler write 120 into the box and the clone,
        ' so both are overwritten here with the assembly's own length.
        tbFixedLength.SetNumberWithoutValidation(a.FixedLength)
        lAssemblyClone.FixedLength = a.FixedLength

        RefreshChart(False)
        ValidateBackbone()

        Return MyBase.ShowDialog(owner)

    End Function

    Private Sub bOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bOK.Click

        ' Detach before the clone is released so later wrapper events cannot call back into a
        ' closed form.
        RemoveHandler arrayWrapper.PropertyValueChanged, AddressOf ArrayWrapper_ValueChanged

        ' The clone is closed, then the original is opened only for the copy through MatchTo and
        ' closed again.
        lAssemblyClone.Close()
        lAssembly.Open()
        lAssembly.MatchTo(lAssemblyClone)
        lAssembly.Close()

        lAssemblyClone = Nothing
        arrayWrapper = Nothing

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub

    Private Sub bCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bCancel.Click

        lAssemblyClone = Nothing
        arrayWrapper = Nothing

        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()

    End Sub

    Private Sub bTemplate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bTemplate.Click
        Dim f As New BackboneTemplateForm, b As BackboneCurve

        b = lAssemblyClone.Backbone

        Dim dft() As Double = lBuilding.SheathingLayers(0).Backbone.Deformations
        Dim fy, fu, k, du As Double
        ' Prefills the template from the current curve, e.g. a peak force of 1200 gives fu = 1200,
        ' fy = 1000 and k = 1000; values that are zero or less leave their box as it is.
        fu = Math1.Max(b.Forces)
        du = Math1.Max(b.Deformations)
        fy = fu / 1.2
        k = fy

        If k > 0 Then f.tbK.Text = k.ToString("#,##0.00")
        If fu > 0 Then f.tbFU.Text = fu.ToString("#,##0.00")
        If fy > 0 Then f.tbFY.Text = fy.ToString("#,##0.00")

        If f.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            chkbAbsolute.Checked = f.chkbAbsolute.Checked
            ' The template is built from the four entered numbers and matched onto the clone's
            ' backbone, then the grid, chart and validation are refreshed explicitly.
            BackboneCurve.Match(BackboneCurve.CreateFromTemplate(f.tbK.Number, f.tbFY.Number, f.tbDU.Number, f.tbFU.Number), lAssemblyClone.Backbone)
            dataView.Refresh()
            RefreshChart(False)
            ValidateBackbone()
        End If

    End Sub

    Private Sub chkbFixedLength_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkbFixedLength.CheckedChanged

        tbFixedLength.Enabled = chkbFixedLength.Checked

        ' The handler also fires from the designer and during ShowDialog, so it returns while
        ' there is no clone.
        If lAssemblyClone Is Nothing = True Then Exit Sub

        If chkbFixedLength.Checked = True Then
            ' Checking always resets the length to 120; unchecking stores 0, which this form uses
            ' to mean no fixed length.
            tbFixedLength.SetNumberWithoutValidation(120.0)
            lAssemblyClone.FixedLength = tbFixedLength.Number
        Else
            lAssemblyClone.FixedLength = 0.0
        End If

    End Sub

    Private Sub chkbUnitStrength_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkbAbsolute.CheckedChanged

        ' The handler can fire before ShowDialog has set up the form, so it returns while there is
        ' no owner.
        If lBuilding Is Nothing = True Then Exit Sub

        If chkbAbsolute.Checked Then
            dataView.Columns(1).HeaderText = "Forces, kips"
            Chart1.AxisY.Title.Text = "Forces, kips"
        Else
            dataView.Columns(1).HeaderText = "Unit Forces, plf"
            Chart1.AxisY.Title.Text = "Unit Forces, plf"
        End If

        If chkbAbsolute.Checked = True Then
            ' The flag is added or subtracted only after testing its bit, so it is never added
            ' twice or subtracted when absent.
            If (lAssemblyClone.AssemblyType And AssemblyTypeEnum.AbsoluteForceBackbone) = 0 Then
                lAssemblyClone.AssemblyType += AssemblyTypeEnum.AbsoluteForceBackbone
            End If
        Else
            If (lAssemblyClone.AssemblyType And AssemblyTypeEnum.AbsoluteForceBackbone) Then
                lAssemblyClone.AssemblyType -= AssemblyTypeEnum.AbsoluteForceBackbone
            End If
        End If

        RefreshChart(False)

    End Sub

    Private Sub ArrayWrapper_ValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        Me.RefreshChart(False)
        ValidateBackbone()
    End Sub

    ''' <summary>
    ''' The typed length reaches the clone only after the box validates, and only while the
    ''' fixed-length option is checked.
    ''' </summary>
    Private Sub tbFixedLength_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbFixedLength.Validated

        If lAssemblyClone Is Nothing = True Then Exit Sub

        If chkbFixedLength.Checked = True Then
            lAssemblyClone.FixedLength = tbFixedLength.Number
        Else
            lAssemblyClone.FixedLength = 0.0
        End If

    End Sub

    ''' <summary>
    ''' Stops at the first failing rule: a negative first drift, a drift that does not strictly rise
    ''' (0, 0.5, 0.5 fails at i = 2), or any negative force. Each failure posts an error and
    ''' disables OK. Zero passes both sign checks.
    ''' </summary>
    Private Sub ValidateBackbone()

        Dim b As BackboneCurve = lAssemblyClone.Backbone
        Dim d1, d2 As Double

        d1 = b.Deformation(0)

        If d1 < 0 Then
            StatusProvider1.PostMessage("Deformations must be greater than zero.", 0, StatusMessageTypeEnum.Error)
            bOK.Enabled = False
            Exit Sub
        End If

        For i As Integer = 1 To BackboneCurve.PointCount - 1
            d2 = b.Deformation(i)
            If d2 <= d1 Then
                StatusProvider1.PostMessage("Each deformation must be greater than the previous one.", 0, StatusMessageTypeEnum.Error)
                bOK.Enabled = False
                Exit Sub
            End If
            d1 = d2
        Next

        For i As Integer = 0 To BackboneCurve.PointCount - 1
            If b.Force(i) < 0 Then
                StatusProvider1.PostMessage("Each force must be greater than zero.", 0, StatusMessageTypeEnum.Error)
                bOK.Enabled = False
                Exit Sub
            End If
        Next

        StatusProvider1.PostMessage("Backbone valid.", 0, StatusMessageTypeEnum.Information)
        bOK.Enabled = True

    End Sub

End Class
