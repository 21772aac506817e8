''' <summary>
''' Exports the two endpoints of each selected Line entity to a text file, one row per line.
''' BeginTransaction first drops every non-Line entity from the current selection. If nothing
''' remains, it suspends itself and runs the panel's selector with the same filter, and
''' Selector_TransactionEnded resumes and continues. Both paths end in Export, which asks for a
''' file, writes it and ends the transaction. lHasPostSelected records that the selection was made
''' inside this command, so EndTransaction clears it again.
''' </summary>
Public Class tExportLines
    Inherits tTransactor

    Private lHasPostSelected As Boolean

    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        MyBase.BeginTransaction(e)
        ' The filter keeps only entities whose class name is "Line", which is what lets Export
        ' cast each selected entity to eLine.
        CadPanel.DeselectByFilterCurrentSelection(New EntityFilter(AddressOf FilterEntities), False)
        If CadPanel.SelectedEntityCount = 0 Then
            Suspend()
            With (CadPanel.Selector)
                .EntityFilter = New EntityFilter(AddressOf FilterEntities)
                .BeginTransaction(New TransactionArgs(Me, AddressOf Selector_TransactionEnded, Nothing))
            End With
        Else
            lHasPostSelected = False
            Export()
        End If
    End Sub
    Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
        If lHasPostSelected Then
            CadPanel.DeselectEntities(False)
        End If
        MyBase.EndTransaction(result, returnMessage)
    End Sub
    Private Sub Export()
        Dim entCount As Integer
        Dim sfd As New System.Windows.Forms.SaveFileDialog
        sfd.Filter = "Text Files, *.txt|*.txt"
        sfd.Title = "Export line end-points:"
        sfd.FileName = My.Settings.ExportPath
        ' Cancelling the dialog ends the transaction as Failed and writes nothing. The chosen path
        ' is saved to settings only when the dialog is not cancelled.
        If sfd.ShowDialog(CadPanel) = Windows.Forms.DialogResult.Cancel Then
            EndTransaction(TransactorResultEnum.Failed, "failed; no entities selected.")
            Exit Sub
        End If
        My.Settings.ExportPath = sfd.FileName
        Dim sw As New System.IO.StreamWriter(My.Settings.ExportPath)
        For Each e As eLine In CadPanel.SelectedEntities

            ' Each row is Point0 then Point1 joined by ", ". Each point is formatted with the
            ' signed exponent pattern, and any brace or parenthesis characters are trimmed from
            ' its ends.
            sw.WriteLine(e.Point0.ToString("+0.0000000000e+00;-0.0000000000e+00").Trim("{}()".ToCharArray) & ", " &
            e.Point1.ToString("+0.0000000000e+00;-0.0000000000e+00").Trim("{}()".ToCharArray))
            entCount += 1
        Next
        sw.Close()
        Dim msg As String = "(" & entCount.ToString & ")"
        If entCount = 1 Then
            msg &= " entity"
        Else
            msg &= " lines"
        End If
        msg &= " exported."
        EndTransaction(TransactorResultEnum.Successful, msg)
    End Sub
    Private Function FilterEntities(ByVal e As eEntity) As Boolean
        Return e.EntityClass.Name = "Line"
    End Function
    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "Export Lines")
        lStatusMessage = "Export lines to text file: "
    End Sub
    Protected Overridable Sub Selector_TransactionEnded(ByVal e As TransactionArgs)
        Dim s As tSelector = CType(e.Transactor, tSelector)
        Me.Resume(False, False)
        ' A zero count here means the selector ended with nothing that passed the Line filter.
        If CadPanel.SelectedEntityCount = 0 Then
            EndTransaction(TransactorResultEnum.Failed, "failed; no entities selected.")
        Else
            lHasPostSelected = True
            Export()
        End If
    End Sub

End Class
