''' <summary>
''' The grid is created in code after InitializeComponent, so it never appears in the designer file.
''' </summary>
Public Class DataGridViewDialog
  Private lDataGridView As DataGridView

  Public ReadOnly Property DataGridView As DataGridView
    Get
      DataGridView = lDataGridView
    End Get
  End Property

  Public Sub New()
    ' This call is required by the designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.
    lDataGridView = New DataGridView()
    lDataGridView.Name = "DataGridView"
    ' Fill docking makes the grid take the whole client area and resize with the dialog.
    lDataGridView.Dock = DockStyle.Fill
    lDataGridView.MaintainSettingsFile = True
    Me.Controls.Add(lDataGridView)
  End Sub

  Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
    MyBase.OnFormClosing(e)
  End Sub

End Class
