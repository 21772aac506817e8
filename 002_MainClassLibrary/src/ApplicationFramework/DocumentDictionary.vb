' Holds a main form's document forms under the list name "Documents". It accepts any name, gives
' blank ones generated names from "New Document001" onward, and refuses GetNew.
Namespace ApplicationFramework
    Public Class DocumentDictionary
        Inherits ComponentDictionary(Of DocumentForm, MainForm)
        Public Overrides Function GetNew() As IComponent
            Throw New NotSupportedException
        End Function
        Public Overrides Function NameIsValid(ByVal name As String, ByRef errMsg As String) As Boolean
            Return True
        End Function

        Public Sub New(ByVal f As MainForm)
            MyBase.New(f, "Documents")
            lNamePrefix = "New Document"
        End Sub
    End Class
End Namespace
