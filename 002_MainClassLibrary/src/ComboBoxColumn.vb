''' <summary>
''' Maps between the items of a bound IBindingList and their display text, keeping two dictionaries,
''' text to item and item to text, which the cells use through GetValue and GetFormattedValue.
''' Setting DataSource unhooks the old list's ListChanged1 event, hooks the new list and rebuilds
''' both dictionaries, and every later list change rebuilds them again from scratch. An item's text
''' is its ToString, so two items with equal text, or two equal items, make Dictionary.Add throw
''' during a rebuild. Unknown or Nothing input gives an empty string or Nothing, not an exception.
''' </summary>
Public Class ComboBoxColumn
    Inherits DataGridViewComboBoxColumn
    Private dictFV As New Dictionary(Of String, Object)
    Private dictVF As New Dictionary(Of Object, String)

#Region "Properties"
    Public Shadows Property CellTemplate As ComboBoxCell
        Get
            Return CType(MyBase.CellTemplate, ComboBoxCell)
        End Get
        Set(value As ComboBoxCell)
            MyBase.CellTemplate = value
        End Set
    End Property

    Public Shadows ReadOnly Property DataGridView As DataGridView
        Get
            Return MyBase.DataGridView
        End Get
    End Property

    Public Shadows Property DataSource As IBindingList
        Get
            Return MyBase.DataSource
        End Get
        Set(value As IBindingList)
            If MyBase.DataSource IsNot Nothing Then
                RemoveHandler DataSource.ListChanged1, AddressOf DataSource_ListChanged
            End If
            If value Is Nothing Then Exit Property

            MyBase.DataSource = value
            AddHandler DataSource.ListChanged1, AddressOf DataSource_ListChanged
            Call UpdateDictionaries()
        End Set
    End Property

#End Region

#Region "EventHandlers"
    Private Sub DataSource_ListChanged(sender As Object, e As ListChangedEventArgs)
        Call UpdateDictionaries()
    End Sub
#End Region

#Region "Methods"
    Friend Function GetFormattedValue(value As Object) As String
        If value Is Nothing OrElse Not dictVF.ContainsKey(value) Then
            Return ""
        Else
            Return dictVF(value)
        End If
    End Function

    Friend Function GetValue(formattedValue As String) As Object
        ' Empty text, or text not produced by an item's ToString, gives Nothing.
        If formattedValue Is Nothing OrElse Not dictFV.ContainsKey(formattedValue) Then
            Return Nothing
        Else
            Return dictFV(formattedValue)
        End If
    End Function
#End Region

#Region "Constructor"

    Public Sub New()
        Me.CellTemplate = New ComboBoxCell
    End Sub

    Public Sub New(ByVal name As String, ByVal propertyName As String,
                   Optional dataSource As IBindingList = Nothing,
                   Optional toolTipText As String = "",
                   Optional [readOnly] As Boolean = False)
        Me.Name = name
        Me.DataPropertyName = propertyName
        Me.CellTemplate = New ComboBoxCell
        Me.SortMode = DataGridViewColumnSortMode.Automatic
        Me.DataSource = dataSource
        Me.ToolTipText = toolTipText
        Me.ReadOnly = [readOnly]
    End Sub

#End Region

#Region "Private Methods"
    Private Sub UpdateDictionaries()
        dictFV.Clear()
        dictVF.Clear()
        For i As Integer = 0 To DataSource.Count - 1
            dictFV.Add(DataSource(i).ToString, DataSource(i))
            dictVF.Add(DataSource(i), DataSource(i).ToString)
        Next
    End Sub
#End Region

End Class
