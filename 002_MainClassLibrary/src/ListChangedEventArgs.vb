' Carries one list change as a kind plus only the data that kind needs. Instances come only from
' the shared GetNew factories because the constructor is private. Each factory fills its own
' fields and leaves the rest at default, for example ChangedItemIndex stays 0 on Reset args.
' Cancel and Message are the only members callers can set afterwards.
Imports System
Imports System.Collections
Imports System.Collections.Generic

Imports System.ComponentModel

Public Class ListChangedEventArgs
	Inherits EventArgs


	#Region "**** FIELDS ****"

	Private lCancel As Boolean = False
	Private lChangedItem As Object
	Private lChangedItemIndex As Integer
	Private lItemsAddedOrRemoved As IList
	Private lItemChangedArgs As ObjectChangedEventArgs
	Private lListChangedType As ListChangedType
	Private lMessage As String
	Private lNewReplacingItem As Object
	Private lOldReplacedItem As Object

	#End Region


	#Region "**** PROPERTIES ****"

	Property Cancel As Boolean
		Get
			Return lCancel
		End Get
		Set(value As Boolean)
			lCancel = value
		End Set
	End Property

	ReadOnly Property ChangedItem As Object
		Get
			Return lChangedItem
		End Get
	End Property

	ReadOnly Property ChangedItemIndex As Integer
		Get
			Return lChangedItemIndex
		End Get
	End Property

	ReadOnly Property ItemsAddedOrRemoved As IList
		Get
			Return lItemsAddedOrRemoved
		End Get
	End Property

	ReadOnly Property ItemChangedArgs As ObjectChangedEventArgs
		Get
			Return lItemChangedArgs
		End Get
	End Property

	ReadOnly Property ListChangedType As Global.MainClassLibrary.ListChangedType
		Get
			Return lListChangedType
		End Get
	End Property

	Property Message As String
		Get
			Return lMessage
		End Get
		Set(value As String)
			lMessage = value
		End Set
	End Property

	ReadOnly Property NewReplacingItem As Object
		Get
			Return lNewReplacingItem
		End Get
	End Property

	ReadOnly Property OldReplacedItem As Object
		Get
			Return lOldReplacedItem
		End Get
	End Property

	#End Region


	#Region "**** METHODS ****"

	Shared Function GetNewAddItemArgs(ByVal affectedItems As IList) As ListChangedEventArgs
		GetNewAddItemArgs = New ListChangedEventArgs(Global.MainClassLibrary.ListChangedType.AddItems)
		GetNewAddItemArgs.lItemsAddedOrRemoved = affectedItems
	End Function

	''' <summary>
	''' The index is the one given by the caller. ConsolidatedList passes a consolidated index here,
	''' in place of the sublist's local one.
	''' </summary>
	Shared Function GetNewItemChangedArgs(ByVal item As Object, ByVal itemIndex As Integer, ByVal itemChangedArgs As ObjectChangedEventArgs) As ListChangedEventArgs
		GetNewItemChangedArgs = New ListChangedEventArgs(Global.MainClassLibrary.ListChangedType.ItemChanged)
		GetNewItemChangedArgs.lChangedItem = item
		GetNewItemChangedArgs.lChangedItemIndex = itemIndex
		GetNewItemChangedArgs.lItemChangedArgs = itemChangedArgs
	End Function

	Shared Function GetNewItemMovedArgs(ByVal item As Object, ByVal newIndex As Integer) As ListChangedEventArgs
		GetNewItemMovedArgs = New ListChangedEventArgs(Global.MainClassLibrary.ListChangedType.ItemMoved)
		GetNewItemMovedArgs.lChangedItem = item
		GetNewItemMovedArgs.lChangedItemIndex = newIndex
	End Function

	Shared Function GetNewRemoveItemArgs(ByVal affectedItems As IList) As ListChangedEventArgs
		GetNewRemoveItemArgs = New ListChangedEventArgs(Global.MainClassLibrary.ListChangedType.RemoveItems)
		GetNewRemoveItemArgs.lItemsAddedOrRemoved = affectedItems
	End Function

	''' <summary>
	''' Holds no index, so a receiver has to find the new item's position itself, as
	''' ConsolidatedList does with IndexOf.
	''' </summary>
	Shared Function GetNewReplaceItemArgs(ByVal oldItem As Object, ByVal newItem As Object) As ListChangedEventArgs
		GetNewReplaceItemArgs = New ListChangedEventArgs(Global.MainClassLibrary.ListChangedType.ReplaceItem)
		GetNewReplaceItemArgs.lNewReplacingItem = newItem
		GetNewReplaceItemArgs.lOldReplacedItem = oldItem
	End Function

	Shared Function GetNewResetArgs() As ListChangedEventArgs
		GetNewResetArgs = New ListChangedEventArgs(Global.MainClassLibrary.ListChangedType.Reset)
	End Function

	Private Sub New(ChangedType As ListChangedType)
		lListChangedType = ChangedType
	End Sub

	#End Region

End Class
