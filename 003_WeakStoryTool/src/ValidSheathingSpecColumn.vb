' Text-box grid column that validates a sheathing assembly spec while a cell is edited, passing
' the pending text and the row's bound item to SheathingAssembly, which fills errMsg on failure.
Imports MainClassLibrary
Imports System.Windows.Forms
Imports System.ComponentModel

Public Class ValidSheathingSpecColumn
    Inherits ValidatingColumn

    Public Sub New( _
                optional ByVal name As String = "", optional ByVal propertyName As String = "", _
                optional ByVal toolTipText As String = "", optional ByVal [readOnly] As Boolean = False, _
                optional byval buttonImage As Image = Nothing, optional byval callback As DataGridViewCellEventHandler = Nothing)
        MyBase.New(name, propertyName, toolTipText, [readOnly], buttonImage, callback)
        CellTemplate = New TextBoxCell()
        SortMode = DataGridViewColumnSortMode.Automatic
        Me.Name = name
        DataPropertyName = propertyName
        SetButton(callback, buttonImage)
        Me.ToolTipText = toolTipText
        Me.ReadOnly = [readOnly]
    End Sub

    Overrides Function TextIsValid(ByVal c As TextBoxCell, ByRef errMsg As String) As Boolean
        ' Without a data source there is no row item to check against, so any text passes.
        If c.DataGridView.DataSource Is Nothing Then Return true
        ' EditedFormattedValue is the uncommitted text, and the row item comes from indexing the
        ' data source by the cell's row index.
        return SheathingAssembly.CheckIfAssemblySpecValid(c.EditedFormattedValue, c.DataGridView.DataSource(c.RowIndex), errMsg)
    End Function

End Class
