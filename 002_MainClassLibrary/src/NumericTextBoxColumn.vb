''' <summary>
''' Column containing <see cref="NumericTextBoxCell"/>s. 
''' </summary>
''' <remarks>
''' The numeric values can be manipulated with <see cref="Units"/>
''' and are validated.
''' </remarks>
Public Class NumericTextBoxColumn
    Inherits ValidatingColumn

#Region "Properties"
    ''' <summary>
    ''' Gets or sets the associated <see cref="NumericTextBoxCell"/> 
    ''' as <see cref="CellTemplate"/>.
    ''' </summary>
    Public Shadows Property CellTemplate As NumericTextBoxCell
        Get
            Return CType(MyBase.CellTemplate, NumericTextBoxCell)
        End Get
        Set(value As NumericTextBoxCell)
            MyBase.CellTemplate = value
        End Set
    End Property

    Private lDisplayUnits As Units
    ''' <summary>
    ''' Gets or sets the <see cref="Units"/> to display the properties.
    ''' </summary>
    ''' <remarks>When the <see cref="PropertyUnits"/> property is set, <see cref="DisplayUnits"/>
    ''' is set to <see cref="PropertyUnits"/> initially.</remarks>
    Public Property DisplayUnits As Units
        Get
            Return lDisplayUnits
        End Get
        Set(value As Units)
            lDisplayUnits = value
        End Set
    End Property

    ''' <summary>
    ''' One expression object serves the whole column; each validation overwrites its
    ''' InputString.
    ''' </summary>
    Private lMathExpresison As New MathExpressions.MathExpression
    ''' <summary>
    ''' A <see cref="MathExpressions.MathExpression"/> to parse the <see cref="System.Windows.Forms.DataGridView.EditingControl"/>s format for validation.
    ''' </summary>
    Public ReadOnly Property MathExpresison As MathExpressions.MathExpression
        Get
            Return lMathExpresison
        End Get
    End Property

    Private lNumericValidationRules As New NumericValidationRules
    ''' <summary>
    ''' Gets the specified <see cref="NumericValidationRules"/>,
    ''' that are used for validation, if the <see cref="DataPropertyName"/>
    ''' is the name of a <see cref="Double"/> property.
    ''' </summary>
    ''' <value>This property is read-only.</value>
    Public ReadOnly Property NumericValidationRules As NumericValidationRules
        Get
            Return lNumericValidationRules
        End Get
    End Property

    ''' <summary>
    ''' Set once the bound property's attributes have been read, so the reflection runs at most
    ''' once per column.
    ''' </summary>
    Private lAttributesRead As Boolean
    Private lPropertyUnits As Units
    ''' <summary>
    ''' Gets or sets the <see cref="Units"/> that the bound property in the bound
    ''' object's class uses, if the <see cref="DataPropertyName"/>
    ''' is the name of a <see cref="Double"/> property.
    ''' </summary>
    ''' <remarks><see cref="PropertyUnits"/> should not be set manually if it has been assigned 
    ''' using the <see cref="UnitsPropertyAttribute"/>.</remarks>
    Public Property PropertyUnits As Units
        Get
            Return lPropertyUnits
        End Get
        Set(value As Units)
            lPropertyUnits = value
        End Set
    End Property

#Region "Events"
    Public Event UnitsChanged As EventHandler
#End Region

#End Region

#Region "EventHandlers"
    ''' <summary>
    ''' On the first rows added, reads units and validation rules from the attributes of the
    ''' bound property, then stops listening.
    ''' </summary>
    Friend Sub DataGridView_RowsAdded(sender As Object, e As DataGridViewRowsAddedEventArgs)
        If Me.DataGridView Is Nothing Then Return
        If Not lAttributesRead Then
            ' An unbound column has no property to inspect and is marked as done.
            If Me.DataPropertyName = "" Then
                lAttributesRead = True
                Exit Sub
            End If
            ' The grid's DataSource is indexed late-bound, so it must be list-like. The object
            ' in the first added row stands in for every row.
            Dim Obj = Me.DataGridView.DataSource(e.RowIndex)
            Dim propInfo As System.Reflection.PropertyInfo = Reflection.GetPropertyInfo(Obj, Me.DataPropertyName)
            Dim u As Units = Units.GetUnitsFromAttribute(propInfo)
            ' Units from an attribute override those passed to the constructor. Without the
            ' attribute, the constructor's units stay.
            If Not u Is Nothing Then
                lPropertyUnits = u
            End If
            ' Display units only default to the property units when none were given.
            If lDisplayUnits Is Nothing Then lDisplayUnits = lPropertyUnits
            MainClassLibrary.NumericValidationRules.SetValidationRulesFromAttribute(lNumericValidationRules, propInfo)
            lAttributesRead = True
            ' Removed after the first read, so later row additions skip the reflection.
            RemoveHandler Me.DataGridView.RowsAdded, AddressOf DataGridView_RowsAdded
            RaiseEvent UnitsChanged(Me, New EventArgs)
        End If
    End Sub

    Private lRowsAddedGrid As System.Windows.Forms.DataGridView
    Protected Overrides Sub OnDataGridViewChanged()
        If lRowsAddedGrid IsNot Nothing Then
            RemoveHandler lRowsAddedGrid.RowsAdded, AddressOf DataGridView_RowsAdded
            lRowsAddedGrid = Nothing
        End If
        If Me.DataGridView IsNot Nothing AndAlso Not lAttributesRead Then
            ' The handler is added when the column joins a grid before the attributes are read;
            ' it removes itself after the first read.
            AddHandler Me.DataGridView.RowsAdded, AddressOf DataGridView_RowsAdded
            lRowsAddedGrid = Me.DataGridView
        End If
        MyBase.OnDataGridViewChanged()
    End Sub
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Constructor to set the <see cref="Name"/>, <see cref="DataPropertyName"/>,
    ''' <see cref="ToolTipText"/> and <see cref="ReadOnly"/> properties, the
    ''' <see cref="NumericTextBoxCell"/> as <see cref="CellTemplate"/> and the
    ''' <see cref="SortMode"/>.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal propertyName As String,
                   Optional format As String = "",
                   Optional toolTipText As String = "",
                   Optional [readOnly] As Boolean = False,
                   Optional buttonImage As Drawing.Image = Nothing,
                   Optional callback As DataGridViewCellEventHandler = Nothing,
                   Optional propertyUnits As Units = Nothing,
                   Optional displayUnits As Units = Nothing)
        MyBase.New(name, propertyName, toolTipText, [readOnly], buttonImage, callback)
        Me.CellTemplate = New NumericTextBoxCell
        Me.SortMode = DataGridViewColumnSortMode.Automatic
        Me.DefaultCellStyle.Format = format
        lPropertyUnits = propertyUnits
        lDisplayUnits = displayUnits
        ' If only one of the two units is given, the other copies it. If neither is given,
        ' both stay Nothing and plain numeric validation is used.
        If lPropertyUnits IsNot Nothing AndAlso lDisplayUnits Is Nothing Then
            lDisplayUnits = lPropertyUnits
        ElseIf lPropertyUnits Is Nothing AndAlso lDisplayUnits IsNot Nothing Then
            lPropertyUnits = lDisplayUnits
        End If
    End Sub
#End Region

#Region "SubsOverrides"
    Public Overrides Function TextIsValid(c As TextBoxCell, ByRef errMsg As String) As Boolean
        Dim txt As String = c.EditedFormattedValue
        ' A leading "=" marks an expression: "=2*3" evaluates "2*3". Only whether it evaluates
        ' is checked; NumericValidationRules are not applied to the result.
        If txt.StartsWith("=") Then
            ' txt is a math expression
            Dim mathExpression = Me.MathExpresison
            mathExpression.InputString = txt.Substring(1)
            If Not mathExpression.Evaluate Then
                errMsg = "Could not evaluate expression '" + c.EditedFormattedValue + "'."
                Return False
            End If
            Return True
        Else
            ' Without display units the text is checked as a plain number.
            If DisplayUnits Is Nothing Then
                Return Me.NumericValidationRules.ValidateText(c.EditedFormattedValue, True, Nothing, errMsg)
            Else
                Dim d As Double
                ' The text is read in display units, as the cell parses it, and the number is
                ' range-checked in property units, the units of the bound property's rules.
                If Units.TryParse(c.EditedFormattedValue, lDisplayUnits, lPropertyUnits, d) Then
                    Return Me.NumericValidationRules.ValidateNumber(d, True, lPropertyUnits, errMsg)
                Else
                    errMsg = "Could not parse '" + c.EditedFormattedValue + "' into a number."
                    Return False
                End If
            End If
        End If
    End Function
#End Region

End Class
