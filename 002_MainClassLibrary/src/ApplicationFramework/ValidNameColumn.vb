' Grid column that leaves name validation to the grid's data source, cast to IComponentDictionary.
' Unchanged text is accepted at once, and a grid with no data source accepts every edit.
Option Strict Off
Option Explicit On 

Imports System.Windows.Forms

Namespace ApplicationFramework
Public Class ValidNameColumn
    Inherits ValidatingColumn

    Public Sub New(Optional name As String = "", _
                   Optional propertyName As String = "", _
                   Optional toolTipText As String = "", _
                   Optional [readOnly] As Boolean = False, _
                   Optional buttonImage As Image = Nothing, _
                   Optional callback As DataGridViewCellEventHandler = Nothing)

        MyBase.New(name, propertyName, toolTipText, [readOnly], buttonImage, callback)
        CellTemplate = New TextBoxCell()

        SortMode = DataGridViewColumnSortMode.Automatic

    End Sub

    Public Overrides Function TextIsValid(ByVal c As TextBoxCell, _
            ByRef errMsg As String) As Boolean

        ' Option Strict Off makes this a late-bound comparison of two Object values. Returning
        ' early lets an unedited name pass without consulting the dictionary.
        If c.EditedFormattedValue = c.Value Then
            Return True
        End If

        Dim dict As IComponentDictionary = _
                      CType(DataGridView.DataSource, IComponentDictionary)

        If dict Is Nothing Then
            Return True
        End If

        Return dict.NameIsValid(CType(c.EditedFormattedValue, String), errMsg)
    End Function
End Class
End Namespace
