''' <summary>
''' Text column with an optional 20x20 cell button that has a callback.
''' </summary>
Public Class TextBoxColumn
    Inherits DataGridViewTextBoxColumn

#Region "Properties"
    Private lButtonCallback As DataGridViewCellEventHandler
    Public Property ButtonCallback As DataGridViewCellEventHandler
        Get
            Return lButtonCallback
        End Get
        Protected Set(value As DataGridViewCellEventHandler)
            lButtonCallback = value
        End Set
    End Property

    Private lButtonImage As Image
    Public ReadOnly Property ButtonImage As Image
        Get
            Return lButtonImage
        End Get
    End Property

    Public Shadows Property CellTemplate As TextBoxCell
        Get
            Return CType(MyBase.CellTemplate, TextBoxCell)
        End Get
        Set(value As TextBoxCell)
            MyBase.CellTemplate = value
        End Set
    End Property

    Public Shadows ReadOnly Property DataGridView As DataGridView
        Get
            Return MyBase.DataGridView
        End Get
    End Property

    Private lHasButton As Boolean
    Public ReadOnly Property HasButton As Boolean
        Get
            Return lHasButton
        End Get
    End Property
#End Region

#Region "Constructor"
    Public Sub New(name As String, propertyName As String, Optional toolTipText As String = "",
                   Optional [readOnly] As Boolean = False,
                   Optional buttonImage As Image = Nothing,
                   Optional callback As DataGridViewCellEventHandler = Nothing)
        Me.Name = name
        Me.DataPropertyName = propertyName
        Me.CellTemplate = New TextBoxCell
        Me.SortMode = DataGridViewColumnSortMode.Automatic
        Me.SetButton(callback, buttonImage)
        Me.ToolTipText = toolTipText
        Me.ReadOnly = [readOnly]
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Creates the button to display in a <see cref="DataGridViewCell">cell</see> of this <see cref="TextBoxColumn"/>.
    ''' </summary>
    ''' <param name="image">
    ''' An optional image which can be highlighted on a selected cell
    ''' and can not be removed by empty <see cref="DataGridViewCell.Value">cell value</see> assignment.
    ''' </param>
    ''' <remarks>The image's upper left corner is placed at 2,2 of the default button image size (20x20).</remarks>
    Public Sub SetButton(ByVal callback As DataGridViewCellEventHandler, Optional ByVal image As Image = Nothing)
        ' A Nothing callback removes the button, but keeps any image built by an earlier call.
        If callback Is Nothing Then
            lHasButton = False
            lButtonCallback = Nothing
        Else
            ' The blank button is drawn first and the caller's image on top at 2,2. For
            ' example, a 16x16 image covers pixels 2 to 17, leaving a 2-pixel border of button
            ' on each side.
            Dim oldImage As Image = lButtonImage
            lButtonImage = New Bitmap(20, 20)
            Using g As Graphics = Graphics.FromImage(lButtonImage)
                g.DrawImage(My.Resources.Icon20_BlankButton, 0, 0)
                If Not image Is Nothing Then g.DrawImage(image, 2, 2)
            End Using
            If Not oldImage Is Nothing Then oldImage.Dispose()
            lHasButton = True
            lButtonCallback = callback
        End If
    End Sub
#End Region

End Class
