Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Drawing
Imports MainClassLibrary
Imports MainClassLibrary.TextRenderer


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class HoverHelpControl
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
        Me.tb = New MainClassLibrary.TextRendererMultilineControl()
        Me.SuspendLayout()
        '
        'tb
        '
        Me.tb.Anchor = CType((((AnchorStyles.Top Or AnchorStyles.Bottom) _
            Or AnchorStyles.Left) _
            Or AnchorStyles.Right), AnchorStyles)
        Me.tb.AutoSetRenderingHint = True
        Me.tb.AutoSizeWidth = 0.0!
        Me.tb.ButtonImage = Nothing
        Me.tb.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.tb.Graphics_TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
        Me.tb.HorizontalAlignment = MainClassLibrary.HorizontalAlignmentEnum.Left
        Me.tb.LayoutMargin = 2
        Me.tb.LineSpacingFactor = 0.0!
        Me.tb.Location = New System.Drawing.Point(0, 17)
        Me.tb.MinimumSize = New System.Drawing.Size(20, 15)
        Me.tb.Multiline = True
        Me.tb.Name = "tb"
        Me.tb.RenderMode = MainClassLibrary.TextRenderer.RenderModeEnum.Default
        Me.tb.SelectionLength = 0
        Me.tb.SelectionStart = 0
        Me.tb.Size = New System.Drawing.Size(335, 158)
        Me.tb.TabIndex = 0
        Me.tb.Text = "TextRendererMultilineControl1"
        '
        'HoverHelpControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImage = My.Resources.Resources.Icon16_Information
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.Controls.Add(Me.tb)
        Me.Name = "HoverHelpControl"
        Me.Size = New System.Drawing.Size(335, 175)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents tb As MainClassLibrary.TextRendererMultilineControl

End Class
