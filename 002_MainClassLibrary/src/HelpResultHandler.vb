''' <summary>
''' Delegate for callbacks that receive one HelpTopic and return nothing.
''' </summary>
Public Delegate Sub HelpResultHandler(ByVal topic As HelpTopic)
