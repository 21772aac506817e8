''' <summary>
''' Returns Boolean, unlike IeLayerOverride, which returns LayerOverrideResultEnum.
''' </summary>
Public Interface IeLayerColorOverride
    ''' <summary>
    ''' Classes with Overridden pens should implement this method and should also check for openState and 
    ''' if e is open_ then it should not use an override.
    ''' </summary>
    Function ApplyLayerColorOverride(args As DrawArgs) As Boolean

End Interface
