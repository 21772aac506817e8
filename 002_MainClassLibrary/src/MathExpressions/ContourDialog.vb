' Dialog for editing one contour expression per color of a table's contour gradient. Setting Table
' syncs the gradient control, and SyncEditors then grows or shrinks the list of editors to match
' the control's color count. The gradient control's ColorCountChanged event runs the same sync
' again. Setting BaseColumn fills the editors from the column's expression strings, and the
' default indexer reads the edited text back after OK or Cancel closes the dialog.
Option Strict On
Namespace MathExpressions
Public Class ContourDialog

    ''' <summary>
    ''' Editors in display order: index i holds the expression for gradient color i, and SyncEditors
    ''' keeps this list in step with the panel's controls.
    ''' </summary>
    Private expressionEditors As New List(Of ExpressionEditorFixed)
    Private lTable As Table
    Private lBaseColumn As Table.Column


    Public Property BaseColumn As Table.Column
        Set(ByVal value As Table.Column)
            lBaseColumn = value
            If value Is Nothing Then
                Exit Property
            End If
            Dim i As Integer

            ' Expects Table to be assigned first, so that an editor already exists for each
            ' gradient entry. A Nothing column only clears the stored value and leaves the editor
            ' text unchanged.
            For i = 0 To lTable.ContourGradient.Count - 1
                Dim tb As ExpressionEditorFixed = expressionEditors(i)
                tb.TextBox.Text = value.ContourExpressionString(i)
            Next

        End Set
        Get
            Return lBaseColumn
        End Get
    End Property


    Default Public ReadOnly Property ExpressionStrings(ByVal index As Integer) As String
        Get
            Return expressionEditors(index).TextBox.Text
        End Get
    End Property

    Public Property Table As Table
        Get
            Return lTable
        End Get
        Set(ByVal value As Table)
            lTable = value
            If Not lTable Is Nothing Then
                ' The gradient control is synced first because SyncEditors takes its target count
                ' from the control's ColorCount.
                ContourGradientControl.SyncWith(lTable.ContourGradient)
                SyncEditors()
            End If
        End Set
    End Property

    Private Sub bCancel_Click(sender As Object, e As EventArgs) Handles bCancel.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Close()
    End Sub

    Private Sub bOK_Click(sender As Object, e As EventArgs) Handles bOK.Click
        DialogResult = Windows.Forms.DialogResult.OK
        Close()
    End Sub

    Private Sub ContourGradientControl_ColorCountChanged(sender As Object, e As EventArgs)
        SyncEditors()
    End Sub

    ''' <summary>
    ''' The ColorCountChanged handler is attached after InitializeComponent, so adding or removing
    ''' gradient colors adds or removes editors.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.

        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.


        AddHandler ContourGradientControl.ColorCountChanged, AddressOf ContourGradientControl_ColorCountChanged


    End Sub


    Private Sub SyncEditors()
        Dim newCount As Integer
        Dim i As Integer

        newCount = ContourGradientControl.ColorCount

        ' Example: with 3 editors and a count of 5, two editors labelled "pole 4" and "pole 5"
        ' with tab indexes 4 and 5 are added; with a count of 1, two editors are popped.
        If expressionEditors.Count > newCount Then
            While expressionEditors.Count > newCount
                Dim control As ExpressionEditorFixed = expressionEditors.Pop()
                ' The editor's expression is detached from the table before the control is removed
                ' from the panel and disposed.
                MathExpression.SetExpressionSystem(control.TextBox.MathExpression, Nothing, ExpressionSystemMemberTypeEnum.None)
                FlowLayoutPanel1.Controls.Remove(control)
                control.Dispose()
            End While
        ElseIf expressionEditors.Count < newCount Then
            While expressionEditors.Count < newCount
                i = expressionEditors.Count + 1
                Dim tb As New ExpressionEditorFixed()
                tb.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
                tb.LabelText = "pole " + i.ToString
                tb.Name = "tb" + i.ToString
                tb.Size = New Size(60, 70)
                expressionEditors.Add(tb, False)
                tb.TabIndex = i
                FlowLayoutPanel1.Controls.Add(tb)
                tb.TextBox.MathExpression = New Table.tblMathExpression(lTable)
                ' Each new editor gets its own expression, bound to the current table as a
                ' read-only member.
                Call MathExpression.SetExpressionSystem(tb.TextBox.MathExpression, lTable, ExpressionSystemMemberTypeEnum.ReadOnly)
            End While
        End If
    End Sub

End Class
End Namespace
