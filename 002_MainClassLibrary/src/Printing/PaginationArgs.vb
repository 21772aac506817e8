' Pairs a print context provider with an untyped argument object so both travel together; either
' one can be replaced after construction through its property.
Namespace Printing
 Public Class PaginationArgs
  Public Property ContextArgs As Object
   Get
    Return lContextArgs
   End Get
   Set(value As Object)
    lContextArgs = value
   End Set
  End Property
  Dim lContextArgs As Object
  Public Property ContextProvider As IPrintContextProvider
   Get
    Return lContextProvider
   End Get
   Set(value As IPrintContextProvider)
    lContextProvider = value
   End Set
  End Property
  Dim lContextProvider As IPrintContextProvider
  ''' <summary>
  ''' Stores both values as given, without checking them, so either property may return Nothing if
  ''' the caller passed Nothing.
  ''' </summary>
  Public Sub New(
   contextProvider As IPrintContextProvider, contextArgs As Object
  )
   lContextProvider = contextProvider
   lContextArgs = contextArgs
  End Sub
 End Class
End Namespace
