' A text box that checks its text as a sheathing assembly spec against the layer dictionary of the
' DocumentForm set in Project, and cancels validation when the check fails.
Imports MainClassLibrary
Imports System.ComponentModel

Public Class AssemblySpecTextBox : Inherits ValidatingTextBox

    Private lProject As DocumentForm

    Public Sub New()
        MyBase.New()
    End Sub

    Public Property Project As DocumentForm
        Get
            Return lProject
        End Get
        Set(value As DocumentForm)
            lProject = value
        End Set
    End Property

    Protected Overrides Sub OnValidating(e As System.ComponentModel.CancelEventArgs)
        Dim message As String = ""
        e.Cancel = Not SheathingAssembly.CheckIfAssemblySpecValid(Me.Text, Me.lProject, message)
        ' This also runs on success, because the check sets message to "OK".
        If message <> "" Then
            Me.SetError(message)
        End If
        If Not e.Cancel Then
            MyBase.OnValidating(e)
        End If
    End Sub

End Class
