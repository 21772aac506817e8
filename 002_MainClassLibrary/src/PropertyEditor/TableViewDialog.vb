' Shows a list of items in a grid, built from the columns and IBindingList passed to
' SetDataSource, and signals the owning property editor container when editing starts and ends.
' PropertyEditor and SetDataSource must both be set before the form is shown, because OnShown
' raises ItemsChanging and reads the data source count. Editing a cell enables Apply. Both Apply
' and closing raise ItemsChanged, so closing after edits also applies them, as the Close caption
' then says.
Namespace PropertyEditor
Public Class TableViewDialog


    Private lDataGridView As MainClassLibrary.DataGridView
    ''' <summary>
    ''' Set by SetDataSource; when True, OnShown tints the last row light blue.
    ''' </summary>
    Private highlightLastRow As Boolean

    Private lPropertyEditor As PropertyEditor.Container

    Public ReadOnly Property DataGridView() As MainClassLibrary.DataGridView
        Get
            Return lDataGridView
        End Get
    End Property


    Public Property PropertyEditor() As PropertyEditor.Container
        Get
            Return lPropertyEditor
        End Get
        Set(ByVal value As PropertyEditor.Container)
            lPropertyEditor = value
        End Set
    End Property


    Private Sub bApply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bApply.Click
        ' ItemsChanging is raised again right after ItemsChanged, which returns the editor to the
        ' state OnShown set up, because the dialog stays open.
        lPropertyEditor.RaiseItemsChangedEvent(New ItemsChangingEventArgs(Nothing))
        lPropertyEditor.RaiseItemsChangingEvent(New ItemsChangingEventArgs(Nothing))
        lDataGridView.Refresh() ' Otherwise the newly calculated losses are not shown in the table editor
        ' No edits are pending after applying, so the buttons return to the state the constructor
        ' sets.
        bApply.Enabled = False
        bClose.Text = "Close"
    End Sub

    Private Sub bClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bClose.Click
        Me.Close()
    End Sub

    Private Sub dataGridView_CellValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Wired in SetDataSource, so any cell edit marks changes as pending.
        bApply.Enabled = True
        bClose.Text = "Apply and Close"
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        lDataGridView = New MainClassLibrary.DataGridView
        lDataGridView.Name = "DataGridView"
        lDataGridView.Dock = System.Windows.Forms.DockStyle.Fill
        lDataGridView.MaintainSettingsFile = True
        lDataGridView.AutoResizeColumns(DataGridViewAutoSizeColumnsMode.AllCellsExceptHeader)
        pnlDataView.Controls.Add(lDataGridView)

        bApply.Enabled = False
        bClose.Text = "Close"

    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As System.Windows.Forms.FormClosingEventArgs)
        ' Closing raises ItemsChanged whether or not Apply was used, and then unbinds the list
        ' from the grid.
        lPropertyEditor.RaiseItemsChangedEvent(New ItemsChangingEventArgs(Nothing))
        lDataGridView.DataSource = Nothing

        MyBase.OnFormClosing(e)
    End Sub


    Protected Overrides Sub OnShown(ByVal e As System.EventArgs)

        ' the dialog should be shown as modeless, but set the flag to modal. In this way, formChanging/itemsChanging events can be disabled.
        lPropertyEditor.RaiseItemsChangingEvent(New ItemsChangingEventArgs(Nothing))

        If lDataGridView.DataSource.Count > 0 AndAlso highlightLastRow Then
            ' highlight the last row
            lDataGridView.Rows(lDataGridView.DataSource.Count - 1).DefaultCellStyle.BackColor = Color.LightBlue
        End If

        MyBase.OnShown(e)
    End Sub

    Protected Overrides Sub OnFormClosed(ByVal e As System.Windows.Forms.FormClosedEventArgs)

        MyBase.OnFormClosed(e)
    End Sub


    Public Sub SetDataSource(ByVal cs As List(Of System.Windows.Forms.DataGridViewColumn), ByVal bl As System.ComponentModel.IBindingList, highlightLastRow As Boolean)
        ' Columns are added before the list is bound, so the grid binds into these columns.
        lDataGridView.AddColumnRange(cs)
        lDataGridView.DataSource = bl
        Me.highlightLastRow = highlightLastRow

        AddHandler DataGridView.CellValueChanged, AddressOf dataGridView_CellValueChanged
    End Sub
End Class
End Namespace
