' Holds the text and placement settings for a label on one data point of a series, identified by
' the point's index. Index is fixed at construction, while text, alignment, angle and offset can
' be changed later. PointLabelCollection keys its labels by this index and copies these settings
' into a shared TextObject when drawing.
Namespace Charting
Public Class PointLabel
    Private lAlignment As Alignment
    Private lAngle As Double
    Private lIndex As Integer
    Private lOffset As PointF
    Private lText As String

    Public Property Alignment As Alignment
        Get
            Return lAlignment
        End Get
        Set(value As Alignment)
            lAlignment = value
        End Set
    End Property

    Public Property Angle As Double
        Get
            Return lAngle
        End Get
        Set(value As Double)
            lAngle = value
        End Set
    End Property

    ''' <summary>
    ''' There is no setter; to label another point, create a new PointLabel.
    ''' </summary>
    Public ReadOnly Property Index As Integer
        Get
            Return lIndex
        End Get
    End Property

    Public Property Offset As PointF
        Get
            Return lOffset
        End Get
        Set(value As PointF)
            lOffset = value
        End Set
    End Property

    Public Property Text As String
        Get
            Return lText
        End Get
        Set(value As String)
            lText = value
        End Set
    End Property

    ''' <summary>
    ''' The overloads cover combinations of alignment, angle and offset; any setting not passed
    ''' keeps its type's default, such as angle 0 and offset (0, 0).
    ''' </summary>
    Public Sub New(index As Integer, _
                   text As String)
        lIndex = index
        lText = text
    End Sub

    Public Sub New(index As Integer, _
                   text As String, _
                   alignment As Alignment)
        lIndex = index
        lAlignment = alignment
        lText = text
    End Sub

    ''' <summary>
    ''' This overload and the (index, text, alignment) one differ only in the type of the third
    ''' argument, so that type decides which one is called.
    ''' </summary>
    Public Sub New(index As Integer, _
                   text As String, _
                   angle As Double)
        lIndex = index
        lAngle = angle
        lText = text
    End Sub

    Public Sub New(index As Integer, _
                   text As String, _
                   angle As Double, _
                   offset As PointF)
        lIndex = index
        lAngle = angle
        lOffset = offset
        lText = text
    End Sub

    Public Sub New(index As Integer, _
                   text As String, _
                   Alignment As Alignment, _
                   offset As PointF)
        lIndex = index
        lAlignment = Alignment
        lOffset = offset
        lText = text
    End Sub


    Public Sub New(index As Integer, _
                   text As String, _
                   alignment As Alignment, _
                   angle As Double)
        lIndex = index
        lAlignment = alignment
        lAngle = angle
        lText = text
    End Sub

    Public Sub New(index As Integer, _
                   text As String, _
                   alignment As Alignment, _
                   angle As Double, _
                   offset As PointF)
        lIndex = index
        lAlignment = alignment
        lAngle = angle
        lOffset = offset
        lText = text
    End Sub


End Class
End Namespace
