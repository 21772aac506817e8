' ==================================================================================
' ==================================================================================
' ==================================================================================
<Flags> _
Public Enum ApplicableContextEnum
    ''' <summary>
    ''' Zero carries no bits, so it marks the absence of every context.
    ''' </summary>
    None = 0
    ''' <summary>
    ''' All is its own bit, not the union of the other members.
    ''' </summary>
    All = 1
    TableExpression = 2
End Enum
