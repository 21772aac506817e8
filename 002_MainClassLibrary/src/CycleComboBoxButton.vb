''' <summary>
''' A button that cycles the selection of its assigned ComboBox: a left mouse-down moves to the next
''' item, wrapping from the last to the first, and a right mouse-down moves back, wrapping from the
''' first item or no selection to the last. For 3 items at index 2, a left click selects 0. With no
''' items, both buttons set index -1. After each change it calls RaiseSelectionChangeCommitted on
''' the ComboBox, and the base OnMouseDown always runs.
''' </summary>
Public Class CycleComboBoxButton

    Inherits Button

#Region " Variables "

    Private lComboBox As ComboBox

#End Region

#Region " Properties "

    Public Property ComboBox As ComboBox
        Set(ByVal value As ComboBox)
            Me.lComboBox = value
        End Set
        Get
            Return Me.lComboBox
        End Get
    End Property

#End Region

#Region " Constructors "

    Public Sub New()
        Me.Name = "CycleComboBoxButton"
        Me.Size = New Size(24, 21)
        Me.Image = My.Resources.Icon16_Sync
        Me.Text = ""
    End Sub

#End Region

#Region " Event Handlers "

    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        If Me.ComboBox IsNot Nothing Then
            If (e.Button = Windows.Forms.MouseButtons.Left) Then
                If Me.ComboBox.SelectedIndex = Me.ComboBox.Items.Count - 1 Then
                    Me.ComboBox.SelectedIndex = If(Me.ComboBox.Items.Count = 0, -1, 0)
                Else
                    Me.ComboBox.SelectedIndex += 1
                End If

                Me.lComboBox.RaiseSelectionChangeCommitted(e)
            ElseIf (e.Button = Windows.Forms.MouseButtons.Right) Then
                If Me.ComboBox.SelectedIndex <= 0 Then
                    Me.ComboBox.SelectedIndex = Me.ComboBox.Items.Count - 1
                Else
                    Me.ComboBox.SelectedIndex -= 1
                End If

                Me.lComboBox.RaiseSelectionChangeCommitted(e)
            End If
        End If

        MyBase.OnMouseDown(e)
    End Sub

#End Region

End Class
