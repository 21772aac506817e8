''' <summary>
''' Entity class contract for requesting spell checks and replacing the checked text.
''' </summary>
Public Interface IcSpellCheck
    Inherits IcEntity
    Sub ReplaceText(args As SpellCheckArgs)

    Function RequestSpellCheck(e As IeEntity, ByRef retArgs As SpellCheckArgs()) As Boolean
End Interface
