''' <summary>
''' Specifies the units to the compiler as text.
''' </summary>
''' <remarks>The text corresponds to the symbols 
''' for the units specified in the <see cref="Unit.CreateNew"/> method.</remarks>
<System.AttributeUsage(System.AttributeTargets.Method _
      Or System.AttributeTargets.Property)> _
Public Class UnitsAttribute
    Inherits System.Attribute

    ''' <summary>
    ''' Set once by the constructor and never changed afterwards; the attribute only exposes it.
    ''' </summary>
    Private lUnits As Units
    Public ReadOnly Property Units As Units
        Get
            Return lUnits
        End Get
    End Property

    Public Sub New(unitsString As String)
        ' The text is turned into Units once, here, through Units.GetUnits, and the property then
        ' returns that stored result.
        lUnits = Units.GetUnits(unitsString)
    End Sub
End Class

''' <summary>
''' Indicates that the associated property or method 
''' returns a value measured with units specified by a 
''' UnitsProviderAttribute attribute on another property 
''' or method of the same class.
''' </summary>
<System.AttributeUsage(System.AttributeTargets.Method _
    Or System.AttributeTargets.Property)> _
Public Class UnitsProviderAttribute
    Inherits System.Attribute

    Private lProviderPropertyName As String
    Private lUnitsDescriptor As Integer
    Public ReadOnly Property ProviderPropertyName As String
        Get
            Return lProviderPropertyName
        End Get
    End Property

    Public ReadOnly Property UnitsDescriptor As Integer
        Get
            Return lUnitsDescriptor
        End Get
    End Property

    Public Sub New(unitsDescriptor As Integer)
        ' Passes an empty provider property name, so only the descriptor carries information.
        Me.New("", unitsDescriptor)
    End Sub

    Public Sub New(providerPropertyName As String, unitsDescriptor As Integer)
        lProviderPropertyName = providerPropertyName
        lUnitsDescriptor = unitsDescriptor
    End Sub
End Class

''' <summary>
''' Declares numeric limits on a property. NumericValidationRules.GetValidationRulesFromAttribute
''' and SetValidationRulesFromAttribute copy each setting into a rules object, and the former throws
''' when a property has more than one of these attributes.
''' </summary>
Public Class NumericValidationAttributes
    Inherits System.Attribute

    Private lAllowBlank As Boolean = False
    Private lExclusiveMax As Boolean = False
    Private lExclusiveMin As Boolean = False
    ''' <summary>
    ''' The default limits 0 and 1 match the constructor's optional values, and they matter only
    ''' when UseRange selects a bound.
    ''' </summary>
    Private lMaximum As Double = 1
    Private lMinimum As Double = 0
    Private lUseRange As UseRangeEnum = UseRangeEnum.None

    Public ReadOnly Property AllowBlank As Boolean
        Get
            Return lAllowBlank
        End Get
    End Property

    Public ReadOnly Property ExclusiveMax As Boolean
        Get
            Return lExclusiveMax
        End Get
    End Property

    Public ReadOnly Property ExclusiveMin As Boolean
        Get
            Return lExclusiveMin
        End Get
    End Property

    Public ReadOnly Property Maximum As Double
        Get
            Return lMaximum
        End Get
    End Property

    Public ReadOnly Property Minimum As Double
        Get
            Return lMinimum
        End Get
    End Property

    Public ReadOnly Property UseRange As UseRangeEnum
        Get
            Return lUseRange
        End Get
    End Property

    ''' <summary>
    ''' Every argument is optional, so the attribute applied with no arguments gives no range,
    ''' limits 0 and 1, inclusive ends and blanks disallowed.
    ''' </summary>
    Public Sub New(Optional ByVal useRange As UseRangeEnum = UseRangeEnum.None, Optional ByVal minimum As Double = 0, Optional ByVal maximum As Double = 1, Optional ByVal exclusiveMin As Boolean = False, Optional ByVal exclusiveMax As Boolean = False, Optional ByVal allowBlank As Boolean = False)
        lUseRange = useRange
        lMinimum = minimum
        lMaximum = maximum
        lExclusiveMin = exclusiveMin
        lExclusiveMax = exclusiveMax
        lAllowBlank = allowBlank
        ' Only Both checks the order of the limits, and equal limits are rejected even when both
        ' ends are inclusive. For example, Both with minimum 5 and maximum 5 throws, while Minimum
        ' with the same numbers is accepted.
        If lUseRange = UseRangeEnum.Both Then
            If lMinimum >= lMaximum Then
                Throw New Exception("Maximum must be greater than Minimum")
            End If
        End If
    End Sub
End Class
