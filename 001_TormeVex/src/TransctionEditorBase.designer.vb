<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TransctionEditorBase
  Inherits System.Windows.Forms.UserControl

  'UserControl overrides dispose to clean up the component list.
  <System.Diagnostics.DebuggerNonUserCode()> _
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    Try
      If Me.IsShowing Then
        Me.Hide()
      End If
      If disposing AndAlso components IsNot Nothing Then
        components.Dispose()
      End If
    Finally
      MyBase.Dispose(disposing)
    End Try
  End Sub

  'Required by the Windows Form Designer
  Private components As System.ComponentModel.IContainer

  Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip

  'NOTE: The following procedure is required by the Windows Form Designer
  'It can be modified using the Windows Form Designer.  
  'Do not modify it using the code editor.
  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Me.components = New System.ComponentModel.Container()
    Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
    Me.SuspendLayout()
    '
    'EditorBaseControl
    '
    Me.Name = "EditorBaseControl"
    Me.Size = New System.Drawing.Size(423, 171)
    Me.ResumeLayout(False)

  End Sub

End Class
