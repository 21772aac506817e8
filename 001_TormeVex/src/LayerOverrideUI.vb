''' <summary>
''' Adds an editing State to LayerOverride. Overrides built from a Layer start as FromLayer, and
''' copies of an existing override start as NotEdited. Setting State raises no Changed event.
''' </summary>
Public Class LayerOverrideUI
Inherits LayerOverride
	Public Enum StateEnum
		FromLayer
		NotEdited
		Edited
	End Enum
	Private lState As StateEnum = StateEnum.FromLayer
#Region "Public Properties"
	Public Property State As StateEnum
		Get
			Return lState
		End Get
		Set(value As StateEnum)
			lState = value
		End Set
	End Property
#End Region '  Public Properties
#Region "Public Methods"
	Public Sub New( la As Layer)
		MyBase.New(la)
	End Sub
	Public Sub New(lor As LayerOverride)
		MyBase.New(lor)
		lState = StateEnum.NotEdited
	End Sub
#End Region '  Public Methods
End Class
