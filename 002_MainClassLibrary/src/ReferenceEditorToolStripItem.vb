' A tool-strip label that can place a drop-down-list combo box immediately after itself on its
' owning strip. Setting ShowComboBox to a new value runs UpdateControls. That either creates the
' combo box on first show and inserts it, or removes and disposes it on hide. Owner must already
' be set when this happens.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Windows.Forms

''' <summary>
''' Allows placement of references to objects on a tool strip
''' </summary>
''' <remarks>Applications may inherit this class</remarks>
Public Class ReferenceEditorToolStripItem
    Inherits ToolStripLabel

    Private lComboBox As ToolStripComboBox
    Private lShowComboBox As Boolean

    Public ReadOnly Property ComboBox() As ToolStripComboBox
        Get
            Return lComboBox

        End Get

    End Property

    Public Property ShowComboBox() As Boolean
        Get
            Return lShowComboBox

        End Get
        Set(value As Boolean)
            ' Repeating the current value returns early, so the same combo box is never inserted
            ' twice.
            If value = lShowComboBox Then
                Exit Property
            End If
            lShowComboBox = value

            UpdateControls()

        End Set

    End Property

    Private lShowLabel As Boolean

    Public Sub New()
    End Sub

    Private Sub UpdateControls()
        If lShowComboBox Then
            If lComboBox Is Nothing Then
                lComboBox = New ToolStripComboBox
                lComboBox.Name = Me.Name & "_ComboBox"

                lComboBox.DropDownStyle = ComboBoxStyle.DropDownList

            End If
            Owner.Items.Insert(Owner.Items.IndexOf(Me) + 1, lComboBox)

        Else
            'If not shown, remove the controls from the toolstrip
            If lComboBox IsNot Nothing AndAlso Owner.Items.Contains(lComboBox) Then
                Owner.Items.Remove(lComboBox)

                ' The combo box is disposed and cleared, so ComboBox returns Nothing while hidden
                ' and the next show builds a new one.
                lComboBox.Dispose()
                lComboBox = Nothing

            End If

        End If

    End Sub


End Class
