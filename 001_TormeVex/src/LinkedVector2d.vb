' A Vector2d that also carries a settable reference to another Vector2d; the constructor stores
' that reference as given, and the base vector comes from its parameterless constructor.
Imports MainClassLibrary

''' <summary>
''' Poor mans attempt at pointers.
''' </summary>
Public Class LinkedVector2d : Inherits Vector2d

#Region "  Fields"
  Private lLinkedVector As Vector2d
#End Region  ' Fields

#Region "  Properties"
  Property LinkedVector As Vector2d
    Get
      Return lLinkedVector
    End Get
    Set(value As Vector2d)
      lLinkedVector = value
    End Set
  End Property

#End Region  ' Properties

#Region "  Constructors"
  Sub New(linkedVector As Vector2d)
    Me.lLinkedVector = linkedVector
  End Sub
#End Region  ' Constructors
End Class
