''' <summary>
''' The library's push button. It behaves as the Windows Forms button, so designers and editors can
''' use one type throughout.
''' </summary>
Public Class Button
    Inherits System.Windows.Forms.Button
End Class
