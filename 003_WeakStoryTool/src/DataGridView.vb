''' <summary>
''' A grid tied to a DocumentForm that keeps its settings in a file and copies cells without
''' headers, with units in each cell and vectors unseparated.
''' </summary>
Public Class DataGridView
    Inherits MainClassLibrary.DataGridView

    Private lBuilding As DocumentForm

    Sub New(b As DocumentForm)
        lBuilding = b
        MaintainSettingsFile = True
        ClipboardCopyMode = Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        CopyUnitsMode = MainClassLibrary.DataGridView.CopyUnitsModeEnum.InCell
        CopyVectorsSeparated = False
    End Sub

End Class
