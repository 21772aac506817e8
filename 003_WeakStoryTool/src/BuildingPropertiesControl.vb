''' <summary>
''' Edits the document's building-level values through four text boxes. Each time the control
''' becomes visible, the boxes are filled from the document. When it is attached to a parent while
''' already visible, it also fills them, since Mono raises no VisibleChanged then. Each box writes
''' its value back to the document when it is validated. The expand button toggles between a
''' 30-pixel strip and the height captured when the control was parented. Before a save, focus
''' leaves any focused box so that its pending edit is validated first.
''' </summary>
Public Class BuildingPropertiesControl
    Inherits CadPanelSubControl

    Private lExpanded As Boolean = True
    ''' <summary>
    ''' Captured in OnParentChanged and restored by bExpand when the control is expanded again.
    ''' </summary>
    Private lExpandedHeight As Integer
    ''' <summary>
    ''' True only while OnVisibleChanged fills the boxes, so the description handler does not write
    ''' loaded values back.
    ''' </summary>
    Private ignoreChanges As Boolean


    Private Sub bCalcSms_Click(sender As System.Object, e As System.EventArgs) Handles bCalcSms.Click

        Using f As New SmsLookupForm
            f.StartPosition = FormStartPosition.Manual
            f.Location = PointToScreen(New Point(Right, Top))
            ' Only an OK result replaces the box text, formatted to three decimals; for example,
            ' 0.5 shows as "0.500".
            If (f.ShowDialog(ParentForm) = DialogResult.OK) Then
                tbSMS.Text = f.ReturnSms.ToString("0.000")
            End If
        End Using
    End Sub

    Private Sub bExpand_Click(sender As System.Object, e As System.EventArgs) Handles bExpand.Click
        ' Collapsing keeps a 30-pixel strip; expanding restores the saved height, which is zero if
        ' no document was present at parenting.
        If (lExpanded) Then
            Height = 30
            lExpanded = False
            bExpand.Image = My.Resources.Resources.Icon08_SortDescending
        Else
            Height = lExpandedHeight
            bExpand.Image = My.Resources.Resources.Icon08_SortAscending
            lExpanded = True
        End If
    End Sub

    Protected Overrides Sub Document_Saving(sender As Object, e As System.EventArgs)
        If Visible = True Then
            Dim controlArray() As Control = {tbDescription, tbSMS, tbStories, tbWallWidth}
            For Each c As Control In controlArray
                ' Moving focus away makes the focused box raise Validated, so its edit reaches the
                ' document before the base save runs.
                If c.Focused Then
                    GetNextControl(c, True).Focus()
                End If
            Next
        End If
        MyBase.Document_Saving(sender, e)
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Protected Overrides Sub OnParentChanged(e As System.EventArgs)
        MyBase.OnParentChanged(e)
        If (Document Is Nothing) Then Exit Sub
        ' Taken only once a document exists, so the height that bExpand restores is the full one.
        lExpandedHeight = Height
        Dim p As CadPanel = Parent
        ' Mono raises no VisibleChanged when a visible control is added to a visible parent, as on
        ' each return to the General view, so the boxes are filled here then.
        If Visible Then OnVisibleChanged(e)

    End Sub

    Protected Overrides Sub OnVisibleChanged(e As System.EventArgs)

        If Visible Then
            ' Setting box values may raise their handlers; the flag keeps the description handler
            ' from writing back during the fill.
            ignoreChanges = True
            tbDescription.Text = Document.Description
            tbSMS.SetNumberWithoutValidation(Document.ShortPeriodMCEAcceleration)
            tbStories.SetNumberWithoutValidation(Document.NumberOfStories)
            tbWallWidth.SetNumberWithoutValidation(Document.WallWidth)
            ignoreChanges = False
        End If

        MyBase.OnVisibleChanged(e)
    End Sub

    Private Sub tbDescription_Validated(sender As System.Object, e As System.EventArgs) Handles tbDescription.Validated
        ' Mono validates every box when the form closes; an unchanged text must not mark the file.
        If (ignoreChanges) OrElse Document.Description = tbDescription.Text Then Exit Sub
        Document.Description = tbDescription.Text
    End Sub

    Private Sub tbSMS_Validated(sender As System.Object, e As System.EventArgs) Handles tbSMS.Validated
        If (Document Is Nothing) Then Exit Sub
        Document.ShortPeriodMCEAcceleration = tbSMS.Number

    End Sub

    Private Sub tbStories_Validated(sender As System.Object, e As System.EventArgs) Handles tbStories.Validated
        If (Document Is Nothing) Then Exit Sub
        ' The box shows stories, but the document stores levels as one more; for example, 3
        ' stories are stored as 4 levels.
        Document.NumberOfLevels = tbStories.Number + 1
    End Sub

    Private Sub tbWallWidth_Validated(sender As System.Object, e As System.EventArgs) Handles tbWallWidth.Validated
        If (Document Is Nothing) Then Exit Sub
        Document.WallWidth = tbWallWidth.Number
    End Sub

End Class
