''' <summary>
''' Base for selector objects, recording a selector type that is fixed at construction and read-only
''' afterwards.
''' </summary>
Public MustInherit Class sSelector

    Private lSelectorType As SelectorTypeEnum

    Public ReadOnly Property SelectorType As SelectorTypeEnum
        Get
            Return lSelectorType
        End Get
    End Property

    Public Sub New(ByVal type As SelectorTypeEnum)
        lSelectorType = type
    End Sub

End Class
