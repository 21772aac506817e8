''' <summary>
''' Strictly a <see cref="NumericTextBoxColumn"/> with constraints to direct the values
''' into the <see cref="VectorColumn"/>s <see cref="CellTemplate"/> cells.
''' </summary>
Public Class VectorColumn
    Inherits NumericTextBoxColumn

#Region "Properties"
    ''' <summary>
    ''' Assignments are ignored, including the Me.ReadOnly assignment made inside the base
    ''' constructor. SetReadOnly is the only way to change the value.
    ''' </summary>
    Public Overrides Property [ReadOnly] As Boolean
        Get
            Return MyBase.ReadOnly
        End Get
        Set(value As Boolean)
            'do nothing
        End Set
    End Property

    Public Shadows Property CellTemplate As VectorCell
        Get
            Return CType(MyBase.CellTemplate, VectorCell)
        End Get
        Set(value As VectorCell)
            MyBase.CellTemplate = value
        End Set
    End Property

    ''' <summary>
    ''' Default of 1 row for the vectors in this column.
    ''' </summary>
    Private lVectorRowBound As Integer = 1
    ''' <summary>
    ''' Gets or sets the maximum applicable number of rows for the values in this <see cref="VectorColumn"/>s cells'
    ''' <see cref="VectorBase"/>s.
    ''' </summary>
    ''' <remarks>Default is 1.</remarks>
    Public Property VectorRowBound As Integer
        Get
            Return lVectorRowBound
        End Get
        Set(value As Integer)
            lVectorRowBound = value
        End Set
    End Property
#End Region

#Region "Constructor"
    Public Sub New(ByVal name As String, ByVal propertyName As String,
                   Optional format As String = "",
                   Optional toolTipText As String = "",
                   Optional [readOnly] As Boolean = False,
                   Optional buttonImage As Drawing.Image = Nothing,
                   Optional callback As DataGridViewCellEventHandler = Nothing)
        MyBase.New(name, propertyName, format, toolTipText, [readOnly], buttonImage, callback)
        ' Writes through MyBase, because the overridden setter above would discard the value.
        Call SetReadOnly([readOnly]) 'to ignore potential inheritance when setting Column.ReadOnly = True afterwards
        ' Replaces the NumericTextBoxCell template installed by the base constructor.
        Me.CellTemplate = New VectorCell
    End Sub
#End Region

#Region "Methods"
    Public Sub SetReadOnly(value As Boolean)
        MyBase.ReadOnly = value
    End Sub

#End Region

#Region "SubsOverrides"
    Public Overrides Function TextIsValid(c As TextBoxCell, ByRef errMsg As String) As Boolean
        ' This replaces the numeric checks entirely: there is no "=" expression handling and
        ' no NumericValidationRules. Only the vector text, the row bound and the display units
        ' are checked.
        If VectorBase.IsValidString(c.EditedFormattedValue, lVectorRowBound, DisplayUnits) Then
            Return True
        Else
            errMsg = "Could not parse '" + c.EditedFormattedValue + "' to a vector."
            Return False
        End If
    End Function
#End Region

End Class
