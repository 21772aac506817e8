' Panel that stacks a label above an expression text box and sizes itself around both. The
' constructor places the box 4 pixels below the label and computes the panel size. SizeChanged
' handlers on the two children repeat that calculation, and the label handler also moves the box.
' Back and fore colors set on the panel are copied to both children.
Option Strict On
Namespace MathExpressions
Public Class ExpressionEditorFixed
    Inherits Panel

    Private lLabel As TextRendererMultilineControl
    Private lTextBox As ExpressionTextBox

    Public Property LabelText As String
        Get
            Return lLabel.Text
        End Get
        Set(ByVal value As String)
            lLabel.Text = value
        End Set
    End Property

    Public ReadOnly Property TextBox As ExpressionTextBox
        Get
            Return lTextBox
        End Get
    End Property

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The handlers are detached before the base disposal so that the children stop resizing
        ' this panel once it is being torn down.
        RemoveHandler lLabel.SizeChanged, AddressOf Label_SizeChanged
        RemoveHandler lTextBox.SizeChanged, AddressOf TextBox_SizeChanged

        MyBase.Dispose(disposing)
    End Sub

    Private Sub Label_SizeChanged(sender As Object, e As EventArgs)
        ' Example: a label bottom of 13 and a box height of 20 give a panel height of 37, with the
        ' box at y 17. The width comes from Math1.Max over 50, the box width and the label width.
        Size = New Size(CInt(Math1.Max(50.0, lTextBox.Width, lLabel.Width)), lTextBox.Height + lLabel.Bottom + 4)
        lTextBox.Location = New Point(0, lLabel.Bottom + 4)
    End Sub

    Public Sub New()
        ' Lets the panel itself take focus as a unit.
        SetStyle(ControlStyles.Selectable, True)
        lLabel = New TextRendererMultilineControl()
        lTextBox = New ExpressionTextBoxSugForms()
        lLabel.Font = New Font("Microsoft Sans Serif", 8.25!)

        lLabel.Anchor = AnchorStyles.Left Or AnchorStyles.Top
        lLabel.AutoSize = True
        lLabel.Location = New Point()
        lLabel.Text = "Label"
        Controls.Add(lLabel)

        lTextBox.Name = "tb"
        lTextBox.Anchor = AnchorStyles.Left Or AnchorStyles.Top
        lTextBox.Location = New Point(0, lLabel.Bottom + 4)
        Controls.Add(lTextBox)
        Size = New Size(CInt(Math1.Max(50.0, lTextBox.Width, lLabel.Width)), lTextBox.Height + lLabel.Bottom + 4)

        AddHandler lLabel.SizeChanged, AddressOf Label_SizeChanged
        AddHandler lTextBox.SizeChanged, AddressOf TextBox_SizeChanged
    End Sub

    Protected Overrides Sub OnBackColorChanged(ByVal e As System.EventArgs)
        MyBase.OnBackColorChanged(e)
        lLabel.BackColor = BackColor
        lTextBox.BackColor = BackColor
    End Sub

    Protected Overrides Sub OnForeColorChanged(ByVal e As System.EventArgs)
        MyBase.OnForeColorChanged(e)
        lLabel.ForeColor = ForeColor
        lTextBox.ForeColor = ForeColor

    End Sub

    Private Sub TextBox_SizeChanged(sender As Object, e As EventArgs)
        ' Only the size is recomputed here, because the box position depends only on the label's
        ' bottom.
        Size = New Size(CInt(Math1.Max(50.0, lTextBox.Width, lLabel.Width)), lTextBox.Height + lLabel.Bottom + 4)
    End Sub
End Class
End Namespace
