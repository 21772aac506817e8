''' <summary>
''' A <see cref="System.Windows.Forms.DataGridViewButtonColumn"/> that specifies an optional callback (which can also be manually changed)
''' and an optional default image (which can not be altered by <see cref="ButtonCell.Value"/> assignment).
''' Also includes a definition of the associated <see cref="ButtonCell"/> as <see cref="CellTemplate"/> that 
''' has a light gray background by default.
''' </summary>
Public Class ButtonColumn
    Inherits DataGridViewButtonColumn

#Region "Properties"

    ''' <summary>
    ''' Only stored here. This class never subscribes the callback to any grid event, so
    ''' whatever reads ButtonCallback decides when it runs.
    ''' </summary>
    Private lButtonCallback As DataGridViewCellEventHandler
    Private lDefaultButtonImage As Image

    ''' <summary>
    ''' Gets or sets a <see cref="DataGridViewCellEventHandler"/> for clicking the button
    ''' </summary>
    Public Property ButtonCallback As DataGridViewCellEventHandler
        Get
            Return lButtonCallback
        End Get
        Set(value As DataGridViewCellEventHandler)
            lButtonCallback = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets a default image for the button
    ''' </summary>
    Public Property DefaultButtonImage As Image
        Get
            Return lDefaultButtonImage
        End Get
        Set(value As Image)
            lDefaultButtonImage = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets a <see cref="ButtonCell"/> as the cell template
    ''' </summary>
    Public Shadows Property CellTemplate As ButtonCell
        Get
            ' The cast needs the base template to be a ButtonCell. Both constructors
            ' install one.
            Return CType(MyBase.CellTemplate, ButtonCell)
        End Get
        Set(value As ButtonCell)
            MyBase.CellTemplate = value
        End Set
    End Property

    ''' <summary>
    ''' Gets the <see cref="DataGridView"/> this column belongs to
    ''' </summary>
    Public Shadows ReadOnly Property DataGridView As DataGridView
        Get
            Return MyBase.DataGridView
        End Get
    End Property

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Default constructor
    ''' </summary>
    Public Sub New()
        Call MyBase.New
        Me.CellTemplate = New ButtonCell
        Me.CellTemplate.Style.BackColor = Color.LightGray
    End Sub

    ''' <summary>
    ''' Constructor for assigning a Name, default image and callback
    ''' </summary>
    ''' <param name="name">The column name</param>
    ''' <param name="buttonImage">A default image</param>
    ''' <param name="callback">A callback for each row</param>
    Public Sub New(ByVal name As String, Optional buttonImage As Drawing.Image = Nothing, Optional callback As DataGridViewCellEventHandler = Nothing, Optional toolTipText As String = "")
        Call MyBase.New()
        Me.Name = name
        Me.SortMode = DataGridViewColumnSortMode.NotSortable
        ' The template has to be assigned before its style is set. The grid clones the
        ' template for new rows, so the gray background set next carries over to every row
        ' added afterwards.
        Me.CellTemplate = New ButtonCell
        Me.CellTemplate.Style.BackColor = Color.LightGray
        ' Nothing is allowed for both the image and the callback, and both are stored as
        ' given.
        Me.DefaultButtonImage = buttonImage
        Me.ButtonCallback = callback
        Me.ToolTipText = toolTipText
    End Sub

#End Region

End Class
