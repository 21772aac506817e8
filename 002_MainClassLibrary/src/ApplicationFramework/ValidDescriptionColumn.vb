' Grid column whose text cells reject a description containing a pipe character, giving the reason
' through errMsg, while text over 200 characters throws instead of failing validation. The
' constructor hands every setting to ValidatingColumn, then installs a TextBoxCell template and
' automatic sorting.
Option Strict On
Option Explicit On 

Imports System.Windows.Forms

Namespace ApplicationFramework
Public Class ValidDescriptionColumn
    Inherits ValidatingColumn

    Public Sub New(Optional name As String = "", _
                   Optional propertyName As String = "", _
                   Optional toolTipText As String = "", _
                   Optional [readOnly] As Boolean = False, _
                   Optional buttonImage As Image = Nothing, _
                   Optional callback As DataGridViewCellEventHandler = Nothing)
        MyBase.New(name, propertyName, toolTipText, [readOnly], buttonImage, callback)

        CellTemplate = New TextBoxCell
        SortMode = DataGridViewColumnSortMode.Automatic
    End Sub

    Public Overrides Function TextIsValid(ByVal c As TextBoxCell, _
        ByRef errMsg As String) As Boolean

        ' EditedFormattedValue holds the pending edit, not the committed Value.
        Dim s As String = CType(c.EditedFormattedValue, String)
        If s.Contains("|") Then
            errMsg = "Description cannot contain '|' character."
            Return False

        ElseIf s.Length > 200 Then
            ' Length 201 reaches this throw, while exactly 200 passes.
            Throw New Exception("Description must be less than (" + _
                                                  (200).ToString + _
                                                  ") characters.")
        End If

        Return True
    End Function

End Class
End Namespace
