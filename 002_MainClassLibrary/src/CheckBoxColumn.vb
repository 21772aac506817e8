''' <summary>
''' Column containing <see cref="CheckBoxCell"/>s.
''' </summary>
''' <remarks>Can be used together with <see cref="EnumSelectionDialog"/>.</remarks>
Public Class CheckBoxColumn
    Inherits DataGridViewCheckBoxColumn

#Region "Properties"
    Public Shadows Property CellTemplate As CheckBoxCell
        Get
            ' The cast requires a CheckBoxCell template; the named constructor installs one.
            Return CType(MyBase.CellTemplate, CheckBoxCell)
        End Get
        Set(value As CheckBoxCell)
            MyBase.CellTemplate = value
        End Set
    End Property

    Private lFalseImage As Image
    ''' <summary>
    ''' The image displayed when <see cref="CheckBoxCell.Value"/> is <c>False</c>.
    ''' Can be <c>Nothing</c> to specify no image.
    ''' </summary>
    ''' <remarks>Must be 16x16 pixels.</remarks>
    Public Property FalseImage As Image
        Get
            Return lFalseImage
        End Get
        Set(value As Image)
            ' Clearing either image turns HasCustomImages off. It only turns back on once both
            ' images are set again.
            If value Is Nothing Then
                lHasCustomImages = False
            Else
                ' The size is checked before assignment, so a rejected image leaves the
                ' previous one in place.
                If value.Width <> 16 OrElse value.Height <> 16 Then
                    Throw New Exception("Image must be 16x16")
                End If
                ' Whichever image is set second raises the flag, so the order of assignment
                ' does not matter.
                If lTrueImage IsNot Nothing Then
                    lHasCustomImages = True
                End If
            End If
            lFalseImage = value
        End Set
    End Property

    Private lHasCustomImages As Boolean
    ''' <summary>
    ''' Denotes if <see cref="FalseImage"/> and <see cref="TrueImage"/> are properly set.
    ''' </summary>
    Public ReadOnly Property HasCustomImages As Boolean
        Get
            Return lHasCustomImages
        End Get
    End Property

    Public Shadows ReadOnly Property DataGridView As DataGridView
        Get
            Return MyBase.DataGridView
        End Get
    End Property

    Private lTrueImage As Image
    ''' <summary>
    ''' The image displayed when <see cref="CheckBoxCell.Value"/> is <c>True</c>.
    ''' Can be <c>Nothing</c> to specify no image.
    ''' </summary>
    ''' <remarks>Must be 16x16 pixels.</remarks>
    Public Property TrueImage As Image
        Get
            Return lTrueImage
        End Get
        Set(value As Image)
            If value Is Nothing Then
                lHasCustomImages = False
            Else
                If value.Width <> 16 OrElse value.Height <> 16 Then
                    Throw New Exception("Image must be 16x16")
                End If
                If lFalseImage IsNot Nothing Then
                    lHasCustomImages = True
                End If
            End If
            lTrueImage = value
        End Set
    End Property

#End Region

#Region "Constructor"
    ''' <summary>
    ''' The empty constructor.
    ''' </summary>
    Public Sub New()
        Call MyBase.New
        Me.CellTemplate = New CheckBoxCell
    End Sub

    ''' <summary>
    ''' Constructor to set the <see cref="Name"/>, <see cref="DataPropertyName"/>,
    ''' <see cref="ToolTipText"/>, <see cref="ReadOnly"/>, <see cref="TrueImage"/>
    ''' and <see cref="FalseImage"/> properties and the <see cref="SortMode"/>.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal propertyName As String, _
                   Optional toolTipText As String = "", _
                   Optional [readOnly] As Boolean = False, _
                   Optional trueImage As Image = Nothing, _
                   Optional falseImage As Image = Nothing)
        Me.Name = name
        Me.DataPropertyName = propertyName
        Me.CellTemplate = New CheckBoxCell
        Me.SortMode = DataGridViewColumnSortMode.Automatic
        Me.ToolTipText = toolTipText
        Me.ReadOnly = [readOnly]
        ' With both images given, the FalseImage setter on the next line raises the flag. With
        ' the Nothing defaults it stays False.
        Me.TrueImage = trueImage
        Me.FalseImage = falseImage
    End Sub
#End Region

End Class
