<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TrackBarWithTextBox
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.TrackBar = New MainClassLibrary.TrackBar()
        Me.TextBox = New MainClassLibrary.NumericTextBox()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        CType(Me.TrackBar, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TrackBar
        '
        Me.TrackBar.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TrackBar.ExclusiveMax = False
        Me.TrackBar.ExclusiveMin = False
        Me.TrackBar.LargeChange = 20
        Me.TrackBar.Location = New System.Drawing.Point(0, 0)
        Me.TrackBar.Maximum = 10.0R
        Me.TrackBar.Minimum = 0R
        Me.TrackBar.Name = "TrackBar"
        Me.TrackBar.Size = New System.Drawing.Size(91, 45)
        Me.TrackBar.SmallChange = 10
        Me.TrackBar.TabIndex = 0
        Me.TrackBar.TickFrequency = 10
        Me.TrackBar.Value = 0R
        '
        'TextBox
        '
        Me.TextBox.AllowBlank = True
        Me.TextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBox.BackColor = System.Drawing.Color.White
        Me.TextBox.ExclusiveMax = False
        Me.TextBox.ExclusiveMin = False
        Me.TextBox.Format = ""
        Me.TextBox.Location = New System.Drawing.Point(5, 5)
        Me.TextBox.Maximum = 1.0R
        Me.TextBox.Minimum = 0R
        Me.TextBox.Name = "TextBox"
        Me.TextBox.Size = New System.Drawing.Size(77, 20)
        Me.TextBox.TabIndex = 1
        Me.TextBox.UseRange = MainClassLibrary.UseRangeEnum.Both
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.SplitContainer1.IsSplitterFixed = True
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.TrackBar)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.TextBox)
        Me.SplitContainer1.Size = New System.Drawing.Size(180, 45)
        Me.SplitContainer1.SplitterDistance = 88
        Me.SplitContainer1.TabIndex = 2
        '
        'TrackBarWithTextBox
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.SplitContainer1)
        Me.MinimumSize = New System.Drawing.Size(100, 45)
        Me.Name = "TrackBarWithTextBox"
        Me.Size = New System.Drawing.Size(180, 45)
        CType(Me.TrackBar, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.Panel2.PerformLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents TrackBar As TrackBar
    Private WithEvents TextBox As NumericTextBox
    Private WithEvents SplitContainer1 As SplitContainer


End Class
