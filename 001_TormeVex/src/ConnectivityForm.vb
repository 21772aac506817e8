''' <summary>
''' Declares a public class with no fields, methods or events of its own.
''' </summary>
Public Class ConnectivityForm

End Class
