Imports MainClassLibrary
Imports MainClassLibrary.TypeInterfacer

''' <summary>Represents a prefix text transactor.</summary>
Public Class tPrefix
    Inherits tEditGeneric

    Public Sub New(cp As CadPanel)
        MyBase.New(cp, "Prefix", "Add prefix to annotations: ")
    End Sub

    ''' <summary>
    ''' When the dialog returns OK, the current entity list is opened, the response is prepended to
    ''' every selected entity's text, and the list is closed before the transaction ends as
    ''' Successful. Any other dialog result ends it as Canceled with no edits.
    ''' </summary>
    Protected Overrides Sub OperateOnSelected()

        Using d As New InputBoxMultiline()

            ' The prompt starts empty. An empty response still opens and closes every entity but
            ' leaves the text unchanged.
            If d.ShowDialog(CadPanel, "Enter prefix: ", "", "Prefix") = DialogResult.OK Then
                ' The list is opened once before the loop and closed once after it, so all the
                ' text edits fall between this pair of calls.
                CadPanel.CurrentEntityList.Open()

                For Each e As eEntity In CadPanel.SelectedEntities
                    ' DirectCast throws InvalidCastException for any selected entity that does not
                    ' implement IeText.
                    Dim a As IeText = DirectCast(e, IeText)
                    ' Each entity is opened before its text is changed and closed right after.
                    a.Open()
                    ' The prefix is prepended as entered; for example, prefix "A-" on text "12"
                    ' gives "A-12".
                    a.Text = d.Response & a.Text
                    a.Close("")
                Next

                CadPanel.CurrentEntityList.Close()
                EndTransaction(TransactorResultEnum.Successful, "")
            Else
                EndTransaction(TransactorResultEnum.Canceled, "")
            End If

        End Using

    End Sub

#Region "Type Specific"

    Public Overrides ReadOnly Property Category As Integer
        Get
            Return 1
        End Get
    End Property

    Public Overrides ReadOnly Property Commands As String()
        Get
            Return lCommands
        End Get
    End Property

    ''' <summary>
    ''' Commands returns this shared array itself, not a copy, so a change made through any instance
    ''' is seen by all instances.
    ''' </summary>
    Private Shared lCommands As String() = {"Prefix", "pref"}

    Public Overrides ReadOnly Property Icon As Bitmap
        Get
            Return My.Resources.Icon_Prefix
        End Get
    End Property

    Public Overrides ReadOnly Property TipText As String
        Get
            Return "Adds prefix to selected annotations."
        End Get
    End Property

    Public Overrides ReadOnly Property SelectionFilter As EntityFilter
        Get
            ' Each read builds a new filter around the CadPanel.FilterIeText delegate.
            Return New EntityFilter(AddressOf CadPanel.FilterIeText)
        End Get
    End Property

#End Region   'Type Specific

End Class
