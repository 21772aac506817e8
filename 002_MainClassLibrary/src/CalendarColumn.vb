''' <summary>
''' A grid column whose cells are CalendarCell instances, created through the base constructor that
''' takes the cell template. The named constructor binds the column to a data property, applies an
''' optional display format to the default cell style (an empty format leaves values unformatted),
''' and allows automatic sorting. The typed CellTemplate casts the base template, which holds
''' because both constructors install a CalendarCell.
''' </summary>
Public Class CalendarColumn
    Inherits DataGridViewColumn
#Region "Properties"
    Public Shadows Property CellTemplate As CalendarCell
        Get
            Return CType(MyBase.CellTemplate, CalendarCell)
        End Get
        Set(value As CalendarCell)
            MyBase.CellTemplate = value
        End Set
    End Property

    ''' <summary>
    ''' The <see cref="System.Windows.Forms.DataGridView"/> this column belongs to.
    ''' </summary>
    Public Shadows ReadOnly Property DataGridView As DataGridView
        Get
            Return MyBase.DataGridView
        End Get
    End Property
#End Region


#Region "Constructor"
    Public Sub New()
        MyBase.New(New CalendarCell)
    End Sub

    Public Sub New(ByVal name As String, ByVal propertyName As String,
                   Optional ByVal format As String = "",
                   Optional toolTipText As String = "",
                   Optional [readOnly] As Boolean = False)
        ' Passing the cell to the base constructor sets the template, as the parameterless
        ' constructor does too.
        MyBase.New(New CalendarCell)
        Me.Name = name
        Me.DataPropertyName = propertyName
        Me.DefaultCellStyle.Format = format
        Me.SortMode = DataGridViewColumnSortMode.Automatic
        Me.ToolTipText = toolTipText
        Me.ReadOnly = [readOnly]
    End Sub
#End Region

End Class
