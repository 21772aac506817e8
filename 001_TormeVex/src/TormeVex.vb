Imports System.Drawing.Drawing2D
Imports System.IO

Imports MainClassLibrary
Imports MainClassLibrary.ApplicationFramework
Imports MainClassLibrary.Mathematics2D
Imports MainClassLibrary.IO1

Public Enum SelectorTypeEnum As Integer
    ''' <summary>
    ''' Numbering starts at 2, so Point is 3 and Box is 4.
    ''' </summary>
    Line = 2
    Point
    Box
End Enum

Public Enum SelectionContextTypeEnum As Integer
    None = 0
    WindowBox
    WindowCrossing
    PickPoint
    CrossingLine
End Enum

''' <summary>
''' Only the positive members are single bits that can be combined. The negative members are
''' distinct values to compare by equality. All is 255, which is the sum of Center through Quadrant
''' (1+2+...+128), so it does not include ExtendedIntersection (256).
''' </summary>
<Flags>
Public Enum SnapFlagsEnum As Integer
    BasePoint = -1
    DoubleBasePoint = -2
    FactoredDistance = -3
    HalfDistance = -4
    SetRoundingDistance = -5
    SetSnaps = -6
    SetAngleInterval = -7
    SetAngleInterval15 = -8
    SetAngleInterval30 = -9
    SetAngleInterval45 = -10
    SetAngleInterval90 = -11
    None = 0
    All = 255
    Center = 1
    EndPoint = 2
    Insertion = 4
    Intersection = 8
    Midpoint = 16
    Nearest = 32
    Perpendicular = 64
    Quadrant = 128
    ExtendedIntersection = 256
End Enum

Public Delegate Sub LayoutChangedEventHandler(sender As Object, e As EntityListChangedEventArgs)

Friend Delegate Sub MeshDialogDelegate(ss As MeshingDebugDialog, args As Object)

Public Enum UndoTypeEnum As Integer
    ''' <summary>
    ''' There is no zero member, so a default UndoTypeEnum matches none of these.
    ''' </summary>
    ItemModified = 1
    ItemsAdded
    ItemsRemoved
End Enum

''' <summary>
''' An eLayoutComponent is an eLayoutEntity that has Electronic cTable input generally stemming from a
''' non-graphical drawing source such as a schematic reference etc.
''' </summary>
Partial Public MustInherit Class eEntityComponent
    Inherits eEntity
    Implements IComponent

#Region "Shared Methods and Properties"

#End Region


#Region "Events"

    ''' <summary>
    ''' Raised when a component is deleted or supposed to be deleted.
    ''' </summary>
    Public Event Deleted As EventHandler Implements IComponent.Deleted

    ''' <summary>
    ''' Raised when a component is being validated. Check event parameters for current value
    ''' and attempted validation value.
    ''' </summary>
    Public Event NameValidated As ValidatingEventHandler Implements IComponent.NameValidated

    ''' <summary>
    ''' Raised when a component is being validated. Check event parameters for current value
    ''' and attempted validation value.
    ''' </summary>
    Public Event NameValidating As ValidatingEventHandler Implements IComponent.NameValidating

#End Region

#Region "Variables"
    Private lDescription As String
    Private lIsValidComponent As Boolean
    Private lName As String
    Private lStatus As String
    Private lUpdateStatusOnChange As Boolean
    Private lValidationLog As String
#End Region


#Region "Public Interface"

#Region "Properties"

    Public Overridable Property Description As String Implements IComponent.Description
        Get
            Return lDescription
        End Get
        Set(value As String)
            ' Nothing is accepted. Up to 200 characters are allowed, and 201 throws. Changed is
            ' raised even when the value is the same.
            If value IsNot Nothing AndAlso value.Contains("|") Then Throw New Exception("Description cannot contain the pipe '|' character.")
            If value IsNot Nothing AndAlso value.Length > 200 Then Throw New Exception("Description must be less than (" & (200).ToString & ") characters.")
            lDescription = value
            OnChanged(New ObjectChangedEventArgs(Me, "Description"))
        End Set
    End Property

    ''' <summary>
    ''' Nothing means no table columns; components written as a table override this.
    ''' </summary>
    Public Overridable ReadOnly Property IOPropertyNames As String() Implements IComponent.IOPropertyNames
        Get
            Return Nothing
        End Get
    End Property

    Public Overrides Property IsOpen As Boolean
        Get
            Return MyBase.IsOpen
        End Get
        Protected Set(value As Boolean)
            MyBase.IsOpen = value
        End Set
    End Property

    Protected Property IsValidComponent As Boolean Implements IComponent.IsValid

        Get
            Return lIsValidComponent
        End Get

        Set(value As Boolean)
            ' Returning early keeps an unchanged value from raising Changed.
            If lIsValidComponent = value Then Exit Property

            lIsValidComponent = value
            ' This calls the base directly. Calling the override would reset lIsValidComponent to
            ' False right after it was set.
            MyBase.OnChanged(New ObjectChangedEventArgs(Me, "IsValidComponent"))
        End Set

    End Property

    Public Overridable Property Name As String Implements IComponent.Name

        Get

            Return lName
        End Get

        Set(value As String)
            ' A Nothing value throws on Trim. "  A " is validated and stored as "A".
            value = value.Trim
            Dim tArgs As New ValidatingEventArgs(lName, value)
            ' The new name is stored before NameValidating is raised, so handlers reading Name see
            ' the proposed value. The old value is in the args.
            lName = value
            OnNameValidating(tArgs)
            If tArgs.Cancel Then
                ' On cancel, the previous name is restored and no Changed or NameValidated event
                ' is raised.
                lName = CStr(tArgs.OldValue)
            Else
                OnNameValidated(tArgs)
                OnChanged(New ObjectChangedEventArgs(Me, "Name"))
            End If
        End Set

    End Property
    Public Property Status As String Implements IComponent.Status
        Get
            Return lStatus
        End Get
        Protected Set(value As String)
            lStatus = value
        End Set
    End Property

    ''' <summary>
    ''' When true, status of component is checked automatically with each change made.  This could result in a performance issue for pasted in components
    ''' so might want to set false so componant can be pasted in before updating status.
    ''' </summary>
    Public Property UpdateStatusOnChange As Boolean Implements IComponent.UpdateStatusOnChange
        Get
            Return lUpdateStatusOnChange
        End Get
        Protected Set(value As Boolean)
            lUpdateStatusOnChange = value
        End Set
    End Property

    Public Property ValidationLog As String Implements IComponent.ValidationLog
        Get
            Return lValidationLog
        End Get
        Set(value As String)
            lValidationLog = value
        End Set
    End Property

#End Region

#Region "Methods"
    Public Overloads Function Close(Optional ByRef status As String = "") As Boolean Implements IComponent.Close
        Return MyBase.Close(status)
    End Function

    Public Function CompareTo(obj As Object) As Integer Implements IComponent.CompareTo
        ' Compares names, because ToString returns Name. A Nothing obj throws.
        Return ToString.CompareTo(obj.ToString)
    End Function

    ''' <summary>
    ''' The sender must convert to IBindingList or CType throws. Only ItemChanged forwards the
    ''' item's change args. Other change types pass just the list name, and unlisted types are
    ''' ignored.
    ''' </summary>
    Protected Sub Dictionary_Changed(sender As Object, e As ListChangedEventArgs) Implements IComponent.Dictionary_Changed

        ' Note that the Changed events are raised for both eEntity and eEntityList seperately
        ' eEntity dictionary items cause eEntity events to be raised, and eEntityList dictionary
        ' items cause eEntityList events to be raised as well as eEntity events.
        Dim dict As IBindingList = CType(sender, IBindingList)
        Select Case e.ListChangedType
            Case ListChangedType.AddItems,
                 ListChangedType.RemoveItems,
                 ListChangedType.ItemMoved,
                 ListChangedType.Reset
                OnChanged(New ObjectChangedEventArgs(Me, dict.Name))
            Case ListChangedType.ItemChanged
                OnChanged(New ObjectChangedEventArgs(Me, dict.Name, e.ItemChangedArgs))

        End Select

    End Sub

#End Region

#End Region

    Public Sub New(eLst As EntityList, ci As cEntity)
        MyBase.New(eLst, ci)
        ' Name and Description start empty rather than Nothing, so ToString and CompareTo work on
        ' a new component.
        lName = ""
        lDescription = ""
    End Sub

    Friend Sub NotifyDeleted() Implements IComponent.NotifyDeleted
        OnDeleted(New EventArgs)
    End Sub

    Protected Overridable Sub OnDeleted(e As EventArgs)
        RaiseEvent Deleted(Me, e)
    End Sub

    Protected Overrides Sub OnChanged(e As ObjectChangedEventArgs)
        ' Validity is given a false to kick back into action.
        lIsValidComponent = False
        ' While open, status is not updated and no Changed event reaches listeners.
        If IsOpen Then Exit Sub

        ' Status is updated before the base raises Changed, so listeners see the refreshed status.
        If lUpdateStatusOnChange Then UpdateStatus()
        MyBase.OnChanged(e)

    End Sub

    Protected Overridable Sub OnNameValidating(e As ValidatingEventArgs)
        RaiseEvent NameValidating(Me, e)
    End Sub

    Protected Overridable Sub OnNameValidated(e As ValidatingEventArgs)
        RaiseEvent NameValidated(Me, e)
    End Sub

    Public Overrides Sub Open() Implements IComponent.Open
        MyBase.Open()
    End Sub

#Region "'           Overrides"
    ''' <summary>
    ''' The format argument is ignored.
    ''' </summary>
    Public Overloads Function ToString(format As String) As String
        Return Name
    End Function
    Public Overrides Function ToString() As String
        Return Name
    End Function

#End Region

    ''' <summary>
    ''' Checks the component and sets Status, ValidationLog and IsValid.
    ''' </summary>
    Protected MustOverride Sub UpdateStatusLocal()

    Public Sub UpdateStatus() Implements IComponent.UpdateStatus
        ' The log is cleared first so that it only holds messages from this pass.
        lValidationLog = ""
        UpdateStatusLocal()

    End Sub

#Region "'           ReadWrite"

    Public Overridable Sub ReadSpecialData(sr As Rdr) Implements IComponent.ReadSpecialData
    End Sub

    Public Overridable Sub SetCustomTableProperty(propertyName As String, propertyValue As String) Implements IComponent.SetCustomTableProperty

    End Sub

    Public Overridable Sub WriteSpecialData(sw As StreamWriter) Implements IComponent.WriteSpecialData


    End Sub

#End Region

End Class
