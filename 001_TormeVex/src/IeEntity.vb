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

    Event Closed As ObjectChangedEventHandler
    Event GripsCreated As EventHandler
    Event HandleChanged As HandleChangedEventHandler
    Event Opened As EventHandler

#End Region

#Region "Properties"
    ReadOnly Property BigHandle As Int64
    ReadOnly Property CadPanel As CadPanel
    ReadOnly Property ClassName As String
    Default Property CustomProperty(propertyName As String) As Object
    Property CustomTag As String
    Property DisplayHandle As Boolean
    ReadOnly Property EntityClass As eEntity.cEntity
    ReadOnly Property EntityList As EntityList
    Property EntityUIState As EntityUIState
    ReadOnly Property Grips As ReadOnlyList(Of Grip)
    ReadOnly Property GripsSelectable As Boolean
    Property GripsVisible As Boolean
    ReadOnly Property Handle As Long
    ReadOnly Property IsHidden As Boolean
    ReadOnly Property IsLocked As Boolean
    ReadOnly Property IsOpen As Boolean
    ReadOnly Property IsSelected As Boolean
    ReadOnly Property IsValid As Boolean
    Property Layer As Layer
    ReadOnly Property LayerOverride As LayerOverride
    ReadOnly Property Layout As Layout
    Property OverrideLayer As Boolean
    ReadOnly Property ValidationMessage As String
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
