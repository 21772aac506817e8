' Provides a base control whose Document property returns the framework document cast to
' DocumentForm, along with a Paginate hook that does nothing here and that derived controls can
' override for printing.
Imports MainClassLibrary

Public Class BaseControl : Inherits MainClassLibrary.ApplicationFramework.BaseControl
#Region " Ctor "
Protected isInit As Boolean

Public Sub New()
    MyBase.New()
End Sub
#End Region

#Region " Properties "
Public Shadows ReadOnly Property Document() As DocumentForm
    Get
        Return CType (MyBase.Document, DocumentForm)
    End Get
End Property
#End Region

#Region " Methods "
#Region " Printing, Paginate"
Private Sub InitializeComponent()
    Me.SuspendLayout()
    '
    'BaseControl
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.Name = "BaseControl"
    Me.ResumeLayout(False)

End Sub

Friend Overridable Sub Paginate(ByVal e As Printing.PrintPageEventArgs)
End Sub
#End Region
#End Region
End Class
