''' <summary>
''' Type of <see cref="DataGridViewComboBoxColumn"/> for <see cref="[Enum]"/>s 
''' </summary>
Public Class EnumComboBoxColumn
    Inherits DataGridViewComboBoxColumn
    ''' <summary>
    ''' Two-way lookup between enum values and display names, filled only by SetDataSource.
    ''' </summary>
    Private lDictFV As New Dictionary(Of String, Object)
    Private lDictVF As New Dictionary(Of Object, String)
    Private lValues As Object

#Region "Properties"
    ''' <summary>
    ''' Gets or sets the cell template for this column.
    ''' </summary>
    Public Shadows Property CellTemplate As EnumComboBoxCell
        Get
            Return CType(MyBase.CellTemplate, EnumComboBoxCell)
        End Get
        Set(value As EnumComboBoxCell)
            MyBase.CellTemplate = value
        End Set
    End Property

    ''' <summary>
    ''' Gets the <see cref="System.Windows.Forms.DataGridView"/> this column belongs to
    ''' </summary>
    Public Shadows ReadOnly Property DataGridView As DataGridView
        Get
            Return MyBase.DataGridView
        End Get
    End Property

    ''' <summary>
    ''' Gets the values of the associated <see cref="[Enum]"/>.
    ''' </summary>
    ''' <value>This property is read-only.</value>
    ''' <remarks>The array has to be set by the <see cref="SetDataSource"/> method.</remarks>
    Public Shadows ReadOnly Property DataSource As Object
        Get
            Return lValues
        End Get
    End Property

#End Region

#Region "Methods"
    Friend Function GetFormattedValue(value As Object) As String
        ' Nothing shows as empty text. A value not registered through SetDataSource throws
        ' KeyNotFoundException.
        If value Is Nothing Then
            Return ""
        Else
            Return lDictVF(value)
        End If
    End Function

    Friend Function GetValue(formattedValue As String) As Object
        ' Empty text maps back to Nothing, mirroring GetFormattedValue.
        If formattedValue = "" Then
            Return Nothing
        Else
            Return lDictFV(formattedValue)
        End If
    End Function
#End Region

#Region "Constructor"
    ''' <summary>
    ''' The empty constructor.
    ''' </summary>
    Public Sub New()
        Call MyBase.New
        Me.CellTemplate = New EnumComboBoxCell
    End Sub

    ''' <summary>
    ''' Constructor to set the <see cref="Name"/>, <see cref="DataPropertyName"/>,
    ''' <see cref="ToolTipText"/> and <see cref="ReadOnly"/> properties, as well as 
    ''' the <see cref="EnumComboBoxCell"/> as <see cref="CellTemplate"/> and the 
    ''' <see cref="[Enum]"/> type (through the <see cref="SetDataSource"/> method) and 
    ''' the <see cref="SortMode"/>.
    ''' </summary>
    ''' <param name="propertyName">The property of the bound object's class the bound value of 
    ''' <see cref="ComboBoxCell"/>s in this column should be assigned to.
    ''' </param>
    ''' <param name="enumValues">The values of the <see cref="[Enum]"/></param>
    ''' <param name="enumNames">The names of the <see cref="[Enum]"/></param>
    ''' <remarks><see cref="SetDataSource"/> must get the same Type as <paramref name="propertyName"/>.</remarks>
    Public Sub New(ByVal name As String, ByVal propertyName As String, _
                   Optional enumValues As Object = Nothing, _
                   Optional enumNames As String() = Nothing, _
                   Optional toolTipText As String = "", _
                   Optional [readOnly] As Boolean = False)
        Me.Name = name
        Me.DataPropertyName = propertyName
        Me.CellTemplate = New EnumComboBoxCell
        Me.SortMode = DataGridViewColumnSortMode.Automatic
        ' enumValues and enumNames are passed on only when at least one is supplied, because
        ' SetDataSource reads both lengths.
        If enumValues IsNot Nothing OrElse enumNames IsNot Nothing Then
            Call Me.SetDataSource(enumValues, enumNames)
        End If
        Me.ToolTipText = toolTipText
        Me.ReadOnly = [readOnly]
    End Sub

    ''' <summary>
    ''' Sets the elements (values and names) of the <see cref="EnumComboBoxColumn"/>.
    ''' </summary>
    ''' <param name="values">The values of the <see cref="[Enum]"/></param>
    ''' <param name="formattedValues">The names of the <see cref="[Enum]"/></param>
    Public Sub SetDataSource(values As Object, formattedValues As String())
        ' values is typed Object, so Length and the indexer are resolved late-bound at
        ' runtime; any array-like object works.
        If values.length <> formattedValues.Length Then
            Throw New Exception("Lengths of 'values' and 'formattedValues' must be equal.")
        End If
        ' The lookups are cleared before filling. A duplicate value or name makes Add throw
        ' and leaves them partly filled, while lValues and the base list keep their previous
        ' contents.
        lDictFV.Clear()
        lDictVF.Clear()
        For i As Integer = 0 To values.Length - 1
            lDictFV.Add(formattedValues(i), values(i))
            lDictVF.Add(values(i), formattedValues(i))
        Next
        lValues = values
        ' The base list holds the names, so the combo box displays and edits names rather than
        ' values.
        MyBase.DataSource = formattedValues
    End Sub


#End Region

End Class
