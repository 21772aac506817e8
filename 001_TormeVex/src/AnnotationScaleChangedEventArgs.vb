''' <summary>
''' Event data carrying an annotation scale before and after a change; both values are fixed by the
''' constructor (old first, then new) and exposed read-only.
''' </summary>
Public Class AnnotationScaleChangedEventArgs
    Inherits EventArgs

    Dim lNewScale As Double
    Dim lOldScale As Double

#Region "properties "
    Public ReadOnly Property NewScale As Double
        Get
            Return lNewScale
        End Get
    End Property

    Public ReadOnly Property OldScale As Double
        Get
            Return lOldScale
        End Get
    End Property

#End Region

#Region "Constructor"
    Public Sub New(ByVal oldScale As Double, ByVal newScale As Double)
        lOldScale = oldScale
        lNewScale = newScale
    End Sub

#End Region

End Class
