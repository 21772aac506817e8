' Describes a change to an object by the object and the name of the changed property. It can wrap
' a nested object's args in InnerArgs so a change deep inside can be passed upward.
Imports System

Public Class ObjectChangedEventArgs
	Inherits EventArgs


	#Region "**** FIELDS ****"

	Private lChangedObject As Object
	Private lChangedPropertyName As String
	Private lInnerArgs As ObjectChangedEventArgs

	#End Region


	#Region "**** PROPERTIES ****"

	ReadOnly Property ChangedObject As Object
		Get
			Return lChangedObject
		End Get
	End Property

	ReadOnly Property ChangedPropertyName As String
		Get
			Return lChangedPropertyName
		End Get
	End Property

	ReadOnly Property InnerArgs As ObjectChangedEventArgs
		Get
			Return lInnerArgs
		End Get
	End Property

	#End Region


	#Region "**** METHODS ****"

	''' <summary>
	''' Without a property name, the name is set to "Reset" and there are no inner args.
	''' </summary>
	Public Sub New(changedObject As Object)
		Me.New(changedObject, "Reset", Nothing)
	End Sub

	Public Sub New(ByVal changedObject As Object, ByVal changedPropertyName As String)
		Me.New(changedObject, changedPropertyName, Nothing)
	End Sub

	Public Sub New(ByVal changedObject As Object, ByVal changedPropertyName As String, ByVal innerArgs As ObjectChangedEventArgs)
		lChangedObject = changedObject
		lChangedPropertyName = changedPropertyName
		lInnerArgs = innerArgs
	End Sub

	#End Region

End Class
