''' <summary>
''' Applies layer overrides to a sub-entity during drawing and reports whether it was overridden,
''' suppressed or left unchanged.
''' </summary>
Public Interface IeLayerOverride

    ReadOnly Property LayerOverrides As LayerOverrideList

    Function ApplyLayerOverride(subEnt As eEntity, args As DrawArgs) As LayerOverrideResultEnum

End Interface

Public Enum LayerOverrideResultEnum
    NotOverridden
    SuppressDraw
    Overridden
End Enum
