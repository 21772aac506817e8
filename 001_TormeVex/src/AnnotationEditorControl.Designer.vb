<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AnnotationEditorControl
    Inherits TormeVex.TransctionEditorBase

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.textBox = New MainClassLibrary.TextBoxWithSpellCheck()
        Me.SuspendLayout()
        '
        'tbText
        '
        Me.textBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.textBox.Location = New System.Drawing.Point(0, 0)
        Me.textBox.Multiline = True
        Me.textBox.AcceptsTab = True
        Me.textBox.PreProcessMessages = True
        Me.textBox.Name = "tbText"
        Me.textBox.LayoutMargin = 0
        Me.textBox.Size = New System.Drawing.Size(300, 70)
        Me.textBox.TabIndex = 0
        Me.textBox.RenderMode = MainClassLibrary.TextRenderer.RenderModeEnum.Default
        Me.textBox.AutoSetRenderingHint = False
        Me.textBox.Graphics_TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
        Me.textBox.Text = ""
        Me.Controls.Add(Me.textBox)
        '
        'AnnotationEditorControl
        '
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Name = "AnnotationEditorControl"
        Me.Size = New System.Drawing.Size(302, 70)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Public textBox As MainClassLibrary.TextBoxWithSpellCheck
End Class
