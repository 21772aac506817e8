''' <summary>
''' Dialog for editing backbone template values, returning OK or Cancel to its caller. A flag set
''' when the form is first shown stops the unit-label handler and the validators from acting before
''' then. Validation keeps yield drift, which is yield force over stiffness, below ultimate drift.
''' It also keeps yield force below ultimate force.
''' </summary>
Public Class BackboneTemplateForm

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private isLoaded As Boolean
    Protected Overrides Sub OnShown(ByVal e As System.EventArgs)
        isLoaded = True
        MyBase.OnShown(e)
    End Sub
    ''' <summary>
    ''' Checked means absolute units, so labels switch from per-foot (plf) to kips.
    ''' </summary>
    Private Sub chkbUnitStrength_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkbAbsolute.CheckedChanged
        If Not isLoaded Then Exit Sub
        If chkbAbsolute.Checked Then
            lblStiffnessUnits.Text = "kips/% Drift"
            lblUltimateForceUnits.Text = "kips"
            lblYieldForceUnits.Text = "kips"
        Else
            lblStiffnessUnits.Text = "plf/% Drift"
            lblUltimateForceUnits.Text = "plf"
            lblYieldForceUnits.Text = "plf"
        End If
    End Sub
   
    Private Sub tbDU_FY_Validating(sender As Object, e As MainClassLibrary.ValidatingEventArgs) _
        Handles tbDU.Validating, tbFY.Validating
        If Not isLoaded Then Exit Sub

        Dim k, du, fy, fu As Double

        k = tbK.Number
        fu = tbFU.Number
        du = Double.Parse(tbDU.Text)
        fy = Double.Parse(tbFY.Text)

        Dim dy As Double

        ' Yield drift from force and stiffness: fy 10 and k 5 give dy 2, so du must exceed 2.
        dy = fy / k

        If dy >= du Then
            e.Cancel = True
            e.Message = "Drift at ultimate strength must be greater than the yield strength/stiffness (" _
                & (fy / k).ToString("0.##") & "."
        End If

    End Sub

    Private Sub tbFU_Validating(sender As Object, e As MainClassLibrary.ValidatingEventArgs) _
            Handles tbFU.Validating
        If Not isLoaded Then Exit Sub

        Dim fu, fy As Double

        fu = Double.Parse(tbFU.Text)
        fy = tbFY.Number

        ' Equal values are rejected, so ultimate must be strictly greater.
        If fy >= fu Then
            e.Cancel = True
            e.Message = "Ultimate strength must be greater than the yield strength."
        End If

    End Sub

End Class
