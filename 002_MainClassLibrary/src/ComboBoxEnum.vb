Imports System
Imports System.ComponentModel
Imports System.Windows.Forms

''' <summary>
''' Maintains a list of enumerated values with matching UI text values so that they can be displayed and selected within the combobox.
''' </summary>
Public Class ComboBoxEnum
    Inherits ComboBox

#Region "Variables"
    ''' <summary>
    ''' An array of enumerated Enum values.
    ''' </summary>
    Private lEnumValues As Object()

    ''' <summary>
    ''' The type of enum values to display.
    ''' </summary>
    Private enumType As Type

    ''' <summary>
    ''' A dictionary used to look up Enum values by name.
    ''' </summary>
    Private dictNameEnumVal As New Dictionary(Of String, Object)

    ''' <summary>
    ''' A dictionary used to look up names by Enum values.
    ''' </summary>
    Private dictEnumValName As New Dictionary(Of Object, String)

    ''' <summary>
    ''' Names of the possible values as they would appear in the UI.
    ''' </summary>
    ''' <remarks>The index positions of each element in the array should be the same as those for the Enum values.</remarks>
    Private lNames As String()
#End Region

#Region "Properties, etc."
    Friend ReadOnly Property EnumValues As Object()
        Get
            Return lEnumValues
        End Get
    End Property

    Friend ReadOnly Property Names As String()
        Get
            Return lNames
        End Get
    End Property

    ''' <summary>
    ''' Gets the enum value related to the specified name.
    ''' </summary>
    Public Function GetEnumValue(ByVal name As String) As Object
        Return dictNameEnumVal.Item(name)
    End Function

    ''' <summary>
    ''' Gets the enum value at the specified index position.
    ''' </summary>
    Public Function GetEnumValue(ByVal index As Integer) As Object
        Return lEnumValues(index)
    End Function

    ''' <summary>
    ''' Gets the UI name for the specified enum value.
    ''' </summary>
    Public Function GetEnumUIName(ByVal value As Object) As String
        Return dictEnumValName.Item(value)
    End Function

    ''' <summary>
    ''' Gets the UI name listed at the specified index position. The name returned will be the same as the name at the same index position in the EnumValues array.
    ''' </summary>
    Public Function GetName(ByVal index As Integer) As Object
        Return lNames(index)
    End Function
#End Region

    ''' <summary>
    ''' DropDownList means Text can only be one of the listed names. Setting Text is how
    ''' SelectedEnumValue selects an item.
    ''' </summary>
    Public Sub New()
        Me.DropDownStyle = ComboBoxStyle.DropDownList
    End Sub

    ''' <summary>
    ''' Gets the enumerated value for the currently selected item.
    ''' </summary>
    <Browsable(False)>
    Public Property SelectedEnumValue As Object
        Get
            ' The lookup goes by SelectedIndex, so Items must stay in the same order as
            ' lEnumValues.
            If (Me.SelectedItem Is Nothing) Then
                Return Nothing
            Else
                Return GetEnumValue(Me.SelectedIndex)
            End If
        End Get
        Set(value As Object)
            ' Nothing leaves the current selection unchanged.
            If (Nothing Is value) Then Exit Property

            Dim value_type As Type = value.GetType

            ' A value of the enum type that has no name gives empty Text. A String is parsed as a
            ' member name, not a UI name. Other types go through ToString, so the integer 2
            ' selects the member whose value is 2. Unknown names or values throw from Enum.Parse
            ' or the dictionary lookup.
            If (value_type Is Me.enumType) Then
                If dictEnumValName.ContainsKey(value) Then
                    Me.Text = GetEnumUIName(value)
                Else
                    Me.Text = Nothing
                End If
            ElseIf (value_type Is GetType(String)) Then
                ' Value is the name of the Enum, not the Enum index.
                Me.Text = GetEnumUIName(System.Enum.Parse(Me.enumType, value))
            Else
                Me.Text = GetEnumUIName(System.Enum.Parse(Me.enumType, value.ToString()))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set each name within the combo box list to the same name 
    ''' </summary>
    ''' <param name="enumType"></param>
    ''' <remarks>The lEnumValues array and names parameter are populated of equal number.</remarks>
    Public Sub SetUINames(ByVal enumType As Type)
        ' The UI names are the member names. GetNames and GetValues both list members in value
        ' order, so their indices line up.
        Dim tempNames As New List(Of String)(System.Enum.GetNames(enumType))
        Dim tempValues As New List(Of Object)(New Object() {})

        Dim enumValues As Array = System.Enum.GetValues(enumType)
        For Each val As Object In enumValues
            tempValues.Add(val, False)
        Next

        SetUINames(tempValues.ToArray, tempNames.ToArray)
    End Sub


    ''' <summary>
    ''' Set each name within the combo box list to be similar to the names of an enumerated type, sorted by name.
    ''' </summary>
    ''' <param name="enumType"></param>
    ''' <remarks>The lEnumValues array and names parameter are populated of equal number.</remarks>
    Public Sub SetUINamesSortedByName(ByVal enumType As Type)
        Dim tempNames As New List(Of String)(System.Enum.GetNames(enumType))
        Dim tempValues As New List(Of Object)(New Object() {})

        Dim enumValues As Array = System.Enum.GetValues(enumType)
        For Each val As Object In enumValues
            tempValues.Add(val, False)
        Next

        ' The names are sorted; GetEnumValue(index) only matches GetName(index) while tempValues
        ' stays paired with tempNames through this sort.
        Dim comparer As New AlphaNumericComparer(ListSortDirection.Ascending, False)
        comparer.SetTexts(tempNames)
        tempNames.SortStacked(comparer, tempValues)

        SetUINames(tempValues.ToArray, tempNames.ToArray)
    End Sub

    ''' <summary>
    ''' Set each name within the combo box list to match the string in the names array whose element's index matches that of the enum value array.
    ''' </summary>
    ''' <param name="enumValues">Array of enumerated values.</param>
    ''' <param name="names">Names of the possible values as they would appear in the UI. The index positions of each element in the array should be the
    ''' same as those for the Enum values.</param>
    ''' <remarks>The lEnumValues array and names parameter are populated of equal number.</remarks>
    Public Sub SetUINames(ByVal enumValues As Object, ByVal names As String())
        ' A Nothing names array makes each value's ToString the name. A length mismatch throws
        ' before any state is cleared, so the previous list remains.
        If (Not (names Is Nothing) AndAlso enumValues.length <> names.Length) Then
            Throw New Exception("Length of 'enumValues' and 'names' must be equal.")
        End If

        ' enumType comes from the first element. An empty array empties the list and leaves
        ' enumType as it was.
        ReDim lEnumValues(enumValues.length - 1)
        ReDim lNames(enumValues.length - 1)
        dictNameEnumVal.Clear()
        dictEnumValName.Clear()
        Me.Items.Clear()

        Dim name As String
        For index As Integer = 0 To enumValues.Length - 1
            If (index = 0) Then
                Me.enumType = enumValues(index).GetType
            End If

            If (names Is Nothing) Then
                name = enumValues(index).ToString
            Else
                name = names(index)
            End If

            ' Add throws on a duplicate name or a duplicate value, which happens when two enum
            ' members share a value. Entries added before the duplicate remain.
            dictNameEnumVal.Add(name, enumValues(index))
            dictEnumValName.Add(enumValues(index), name)
            lNames(index) = name
            lEnumValues(index) = enumValues(index)              'Used to retreive enum values at a later date..
            Me.Items.Add(name)                                  'This will eventually be the word listed within the combo box's dropdown list...
        Next
    End Sub
End Class
