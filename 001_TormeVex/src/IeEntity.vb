Imports MainClassLibrary
Imports MainClassLibrary.ApplicationFramework
Imports MainClassLibrary.Mathematics2D

''' <summary>
''' Represents the basic interface shared by all eEntities.
''' </summary>
Public Interface IeEntity
    Inherits IBoundingBox, IRaisesObjectChangedEvent

#Region "Events"

    ''' <summary>
    ''' Declared inside the interface, so callers refer to it as IeEntity.HandleChangedEventHandler.
    ''' </summary>
    Delegate Sub HandleChangedEventHandler(sender As Object, e As eEntity.HandleChangedEventArgs)

#End Region

#Region "Properties"
#End Region

#Region "Methods"

    ''' <summary>
    ''' Determines whether Me can close on its baseline.  Method needs to put something in the ValidationLog
    ''' if it returns false.
    ''' </summary>
    ''' <remarks>By convention, point entities with single points will not have any default handling since they have no drawn area.</remarks>
    Function Close(Optional ByRef msg As String = "") As Boolean

    ''' <summary>
    ''' Returns the concrete eEntity type rather than the interface.
    ''' </summary>
    Function Clone() As eEntity

    Sub Deselect()

    ''' <summary>
    ''' Pairs with Close. While IsOpen is true, eEntityComponent neither updates its status nor
    ''' raises Changed.
    ''' </summary>
    Sub Open()

    ''' <summary>
    ''' The Select method suppresses the cSelected cStyle as entities can have specialized selection styles.
    ''' </summary>
    ''' <remarks>The entity is functionally Selected, but it does not display a selection style.</remarks>
    Sub [Select](ShowGrips As Boolean, context As SelectionContext)

#End Region

End Interface
