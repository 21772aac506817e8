' Holds one named set of display and editing flags for the entities of a CadPanel: whether they
' may change layer, have their geometry edited, be selected or be hidden, plus a transparency
' percentage. The flag setters and the name setter work only between Open and Close, and each
' change is announced through Changed or the name validation events. MatchTo copies fields
' directly and skips both the open check and the events. AdjustColors applies the transparency to
' a DrawArgs pen and brush at draw time. The constructor fixes the owner as the panel's
' EntityUIStateDictionary, and reading or writing a single instance on its own is not supported.
Imports System.ComponentModel
Imports System.Drawing

Imports MainClassLibrary

Public Class EntityUIState
    Implements IReference

    Private lAllowChangeLayer As Boolean = True

    Private lAllowEditGeometry As Boolean = True

    Private lAllowSelection As Boolean = True

    Private lCadPanel As CadPanel

    Private lIOIndex As Integer

    Private lIsOpen As Boolean

    Private lHideEntities As Boolean

    Private lName As String

    Private lOwner As IReferenceDictionary

    Private lTransparency As Integer = 0

    Public Event Closed As ObjectChangedEventHandler

    Public Event Changed As ObjectChangedEventHandler Implements IReference.Changed

    Public Event NameValidated As ValidatingEventHandler Implements IReference.NameValidated

    Public Event NameValidating As ValidatingEventHandler Implements IReference.NameValidating

    Public Event Opened As EventHandler Implements IReference.Opened

    Public Property AllowChangeLayer As Boolean
        Get
            Return lAllowChangeLayer
        End Get
        Set(value As Boolean)
            ' Every flag setter follows the same order: reject the change unless the state is
            ' open, store the value, then raise Changed with the property name, so listeners
            ' always read the new value.
            If Not lIsOpen Then Throw New Exception("EntityUIState not open for changes.")
            lAllowChangeLayer = value
            OnChanged(New ObjectChangedEventArgs(Me, "AllowChangeLayer"))
        End Set
    End Property

    Public Property AllowEditGeometry As Boolean
        Get
            Return lAllowEditGeometry
        End Get
        Set(value As Boolean)
            If Not lIsOpen Then Throw New Exception("EntityUIState not open for changes.")
            lAllowEditGeometry = value
            OnChanged(New ObjectChangedEventArgs(Me, "AllowEditGeometry"))
        End Set
    End Property

    Public Property AllowSelection As Boolean
        Get
            Return lAllowSelection
        End Get
        Set(value As Boolean)
            If Not lIsOpen Then Throw New Exception("EntityUIState not open for changes.")
            lAllowSelection = value
            OnChanged(New ObjectChangedEventArgs(Me, "AllowSelection"))
        End Set
    End Property

    Public ReadOnly Property CadPanel As CadPanel
        Get
            Return lCadPanel
        End Get
    End Property

    Public Property HideEntities As Boolean
        Get
            Return lHideEntities
        End Get
        Set(value As Boolean)
            If Not lIsOpen Then Throw New Exception("EntityUIState not open for changes.")
            lHideEntities = value
            OnChanged(New ObjectChangedEventArgs(Me, "HideEntities"))
        End Set
    End Property

    Property IOIndex As Integer Implements IReference.IOIndex
        Get
            Return lIOIndex
        End Get
        Set(value As Integer)
            lIOIndex = value
        End Set
    End Property

    ReadOnly Property IsOpen As Boolean Implements IReference.IsOpen
        Get
            Return lIsOpen
        End Get
    End Property

    ReadOnly Property IsValid As Boolean Implements IReference.IsValid
        Get
            Return True
        End Get
    End Property

    Public Property Name As String Implements IReference.Name
        Get
            Return lName
        End Get
        Set(value As String)
            If Not lIsOpen Then Throw New Exception("Not open for changes; call 'Open' method first.")
            ' The new name is stored before NameValidating fires, so handlers already see it
            ' applied. If any handler sets Cancel, the name is put back from the args' OldValue
            ' and NameValidated is not raised.
            Dim args As New ValidatingEventArgs(lName, value)
            lName = value
            OnNameValidating(args)
            If args.Cancel Then
                lName = args.OldValue
            Else
                OnNameValidated(args)
            End If
        End Set
    End Property

    ReadOnly Property Owner As IReferenceDictionary Implements IReference.Owner
        Get
            Return lOwner
        End Get
    End Property

    <NumericValidationAttributes(UseRangeEnum.Both, 0, 100)>
    Public Property Transparency As Integer
        Get
            Return lTransparency
        End Get
        Set(value As Integer)
            lTransparency = value
        End Set
    End Property

    Public Shared Sub AdjustColors(ui As EntityUIState, args As DrawArgs)
        ' Each alpha is scaled by (1 - T/100) in place on the pen and brush. With T = 70, an alpha
        ' of 200 becomes 200 * 0.3 = 60, and T = 100 gives 0. T = 0 returns at once and leaves
        ' both colors untouched.
        If ui.lTransparency = 0 Then Exit Sub

        ' line adjustment
        Dim col = args.LinePen.Color
        args.LinePen.Color = Color.FromArgb(col.A * (1 - ui.Transparency / 100.0F), col)

        ' fill adjustment
        col = args.FillBrush.Color
        args.FillBrush.Color = Color.FromArgb(col.A * (1 - ui.Transparency / 100.0F), col)
    End Sub

    Public Function Clone() As IReference Implements IReference.Clone
        ' The copy gets the same panel and name through the constructor, then MatchTo copies the
        ' flags and transparency. It starts closed whatever the state of this instance.
        Dim rv As New EntityUIState(CadPanel, lName)
        rv.MatchTo(Me)
        Return rv
    End Function

    Public Sub Close() Implements IReference.Close
        ' Open and Close can be called repeatedly; each raises its event only when the open state
        ' actually flips.
        If Not lIsOpen Then Exit Sub
        lIsOpen = False
        Dim e As New ObjectChangedEventArgs(Me)
        OnClosed(e)
    End Sub

    Public Sub MatchTo(source As IReference) Implements IReference.MatchTo
        ' CType throws if source is not an EntityUIState. Fields are written directly, so no Open
        ' is needed and no Changed event fires. Name, owner, IOIndex and open state stay as they
        ' were.
        Dim ui = CType(source, EntityUIState)
        lAllowChangeLayer = ui.lAllowChangeLayer
        lAllowEditGeometry = ui.lAllowEditGeometry
        lAllowSelection = ui.lAllowSelection
        lCadPanel = ui.lCadPanel
        lHideEntities = ui.lHideEntities
        lTransparency = ui.lTransparency
    End Sub

    Sub New(cp As CadPanel, name As String)
        lName = name
        lCadPanel = cp
        ' cp must not be Nothing, because its dictionary is read here to become the Owner.
        lOwner = cp.EntityUIStateDictionary
    End Sub

    Protected Sub OnChanged(e As ObjectChangedEventArgs)
        RaiseEvent Changed(Me, e)
    End Sub

    Protected Sub OnClosed(e As ObjectChangedEventArgs)
        RaiseEvent Closed(Me, e)
    End Sub

    Protected Sub OnNameValidated(e As ValidatingEventArgs)
        RaiseEvent NameValidated(Me, e)
    End Sub

    Protected Sub OnNameValidating(e As ValidatingEventArgs)
        RaiseEvent NameValidating(Me, e)
    End Sub

    Protected Sub OnOpened(e As EventArgs)
        RaiseEvent Opened(Me, e)
    End Sub

    Public Sub Open() Implements IReference.Open
        If lIsOpen Then Exit Sub
        lIsOpen = True
        OnOpened(New EventArgs())
    End Sub

    Public Overrides Function ToString() As String
        ' Returns the name, which is what list controls show for an item by default.
        Return Name
    End Function

    Property OwnerSave As Boolean Implements IReference.OwnerSave
        Get
            ' Always reports False, and assigning a value throws NotSupportedException.
            Return False
        End Get
        Set(value As Boolean)
            Throw New NotSupportedException
        End Set
    End Property

    Public Sub ReadClassSpecific(sr As MainClassLibrary.IO1.Rdr, fileVersion As Version, ioContext As IOContextEnum, cp As CadPanel, ByRef header As String, ByRef errLog As String) Implements IReference.ReadClassSpecific
        ' Reading or writing one state on its own is not supported, and both calls throw.
        Throw New NotSupportedException
    End Sub

    Public Sub WriteClassSpecific(sw As IO.TextWriter, ioContext As IOContextEnum) Implements IReference.WriteClassSpecific
        Throw New NotSupportedException
    End Sub

End Class
