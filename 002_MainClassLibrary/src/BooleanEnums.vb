''' <summary>
''' Indicates whether a given backbone is symmetric,
''' asymmetric, or comprised of only positive or negative numbers.</summary>
Public Enum BackboneSymmetryEnum
    ''' <summary>
    ''' the backbone is symmetric</summary>
    Symmetric
    ''' <summary>
    ''' the backbone is not symmetric.</summary>
    Asymmetric
    ''' <summary>
    ''' the backbone includes only negative numbers.</summary>
    NegativeOnly
    ''' <summary>
    ''' the backbone includes only positive numbers.</summary>
    PositiveOnly
End Enum

Public Enum HysteresisTypeEnum
    FullLoop ' the readily traced stable hysteresis loop
    CheckeredLoop ' the  but difficultly traced hysteresis loop
    FlagPole ' the hysteresis loop prior to the initial yield
End Enum

''' <summary>
''' Values are pinned explicitly, so they stay 0 to 4 even if members are reordered.
''' </summary>
Public Enum HystereticStateEnum
    E = 0
    Y = 1
    U = 2
    L = 3
    R = 4
End Enum

''' <summary>
''' Specifies the type of list filtering operation.  
''' </summary>
Public Enum FilterOptionEnum
    ''' <summary>
    ''' Specifies that a list should include only those 
    ''' objects for which all members satisfy the filter criteria.</summary>
    TrueForAll
    ''' <summary>
    ''' Specifies that a list should include only those 
    ''' objects for which at least one member satisfies the filter.
    ''' </summary>
    TrueForSome
    ''' <summary>
    ''' Specifies that a list should include only those 
    ''' objects for which no members satisfy the filter criteria.
    ''' </summary>
    TrueForNone
End Enum

''' <summary>
''' Tests one list member. The FilterOptionEnum mode decides whether all, some or none of the
''' results must be True.
''' </summary>
Public Delegate Function FilterListMember(ByVal obj As Object) As Boolean

''' <summary>
''' None = 0 is what an unassigned field or variable of this type holds.
''' </summary>
Public Enum DateIntervalEnum
    None = 0
    Years = 1
    Months = 2
    Days = 3
    Hours = 4
    Minutes = 5
    Seconds = 6
    Milliseconds = 7
End Enum

''' <summary>
''' Values are pinned explicitly, so reordering members does not change them.
''' </summary>
Public Enum HorizontalAlignmentEnum
    Left = 0
    Center = 1
    Right = 2
End Enum
