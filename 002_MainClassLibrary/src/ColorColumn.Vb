''' <summary>
''' Type of <see cref="ButtonColumn"/> for color cells.
''' </summary>
Partial Public Class ColorColumn
    Inherits ButtonColumn

    Private colorBarBackColor As Color = Control.DefaultBackColor
    Private disableAlpha As Boolean

#Region "Properties"
    Public Shadows Property CellTemplate As ColorCell
        Get
            Return CType(MyBase.CellTemplate, ColorCell)
        End Get
        Set(value As ColorCell)
            MyBase.CellTemplate = value
        End Set
    End Property

    Public Shadows ReadOnly Property DataGridView As DataGridView
        Get
            Return MyBase.DataGridView
        End Get
    End Property
#End Region

#Region "Constructor"

    ''' <summary>
    ''' Empty constructor
    ''' </summary>
    Public Sub New()
        Me.CellTemplate = New ColorCell
    End Sub

    ''' <summary>
    ''' Constructor for <see cref="Name"/>, <see cref="DataPropertyName"/>,
    ''' <see cref="ToolTipText"/> and <see cref="ReadOnly"/>
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal propertyName As String,
                   Optional toolTipText As String = "",
                   Optional [readOnly] As Boolean = False,
                   Optional disableAlpha As Boolean = False,
                   Optional colorBarBackColor As Color = Nothing)
        MyBase.New()
        Me.Name = name
        Me.DataPropertyName = propertyName
        Me.CellTemplate = New ColorCell
        Me.SortMode = DataGridViewColumnSortMode.Automatic
        Me.ToolTipText = toolTipText
        Me.ReadOnly = [readOnly]
        If Not Me.ReadOnly Then
            Me.ButtonCallback = AddressOf Button_Clicked
        End If
        If colorBarBackColor <> Nothing Then
            Me.colorBarBackColor = colorBarBackColor
        End If
        Me.disableAlpha = disableAlpha
    End Sub

#End Region

End Class
