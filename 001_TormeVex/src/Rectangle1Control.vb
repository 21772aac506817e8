''' <summary>
''' Panel with a fixed-size alignment picker and a rotate button.
''' </summary>
Public Class Rectangle1Control
    Inherits TormeVex.TransctionEditorBase
    Public Overrides ReadOnly Property ConsolePreProcessKeyMessages As Boolean
        Get
            Return True
        End Get
    End Property
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
End Class
