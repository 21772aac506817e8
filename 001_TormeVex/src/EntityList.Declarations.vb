Imports MainClassLibrary

Partial Public Class EntityList
    Implements IEnumerable(Of eEntity)
    'implements IEnumerable to allow enumeration of the entities list.
    'the protection of entities, through selective, individual, readonly exposure is
    'done internally; the ReadOnlyList method gives readonly access to the entities.

    'Events:
    Public Event AnnotationScaleChanged(sender As Object, e As AnnotationScaleChangedEventArgs)
    ''' <summary>
    ''' Opened and Closed bracket edits. The spatial index stops its worker on Opened and
    ''' indexes on Closed.
    ''' </summary>
    Public Event Opened As EventHandler
    Public Event Closed As EventHandler
    Public Event Closing As EventHandler
    Public Event DrawOrderChanged As DrawOrderEventHandler
    ''' <summary>
    ''' Raised before a change; setting Cancel on the args stops the add or remove.
    ''' </summary>
    Public Event ListChanging As ListChangedEventHandler
    Public Event ListChanged As ListChangedEventHandler
    'This event is raised when the spacial index has finished updating.
    Public Event SpacialIndexUpdated As EventHandler

    'Nested Enumerations:

    Public Enum DrawOrderTypeEnum
        Front = 1
        Back = 2
        AboveEntity = 4     'Draw order with regard to entity e2 puts e1 above e2.
        BehindEntity = 3    'Draw order with regard to entity e2 puts e1 behind e2.
        ByEntityType = 5    'e1 above e2 if e1 compares higher by entity class, otherwise behind e2.
    End Enum

    'Fields:
    Private Const fileTag As Int32 = 100
    ''' <summary>
    ''' Must stay above zero. It is used for extents padding and caps bin size at ten times its
    ''' value.
    ''' </summary>
    Private lAnnotationScale As Double = 100
    Private lCadPanel As CadPanel
    ''' <summary>
    ''' Last draw-order number handed out. Every reorder renumbers the list 1 to Count in list
    ''' order.
    ''' </summary>
    Protected currentDrawOrderIndex As Int32 = 1
    ''' <summary>
    ''' Handle 0 marks an entity with no list, so numbering starts at 1.
    ''' </summary>
    Private currentHandle As Int64 = 1
    Protected entitiesByHandle As New Dictionary(Of Int64, eEntity)
    Private lExtents As New BoundingBox
    Private extentsValid As Boolean
    Friend ignoreChanges As Boolean
    Private lIsOpen As Boolean
    ''' <summary>
    ''' True only during Read, so handles stored in the file are kept.
    ''' </summary>
    Protected isReading As Boolean
    Protected list As New List(Of eEntity)({})
    ''' <summary>
    ''' Taken around changes to list; the spatial index takes it while copying the list.
    ''' </summary>
    Protected lockingObject As New Object
    Private lName As String
    Friend spacialIndex As SpacialIndexClass

    Public Sub New(cp As CadPanel)
        lCadPanel = cp
        ' Set before the index is created, because the index lays out its grid from Extents in
        ' its constructor.
        lExtents.SetValues(-50, -50, 100, 100)
        spacialIndex = New SpacialIndexClass(cp, Me)
    End Sub

    'Properties:

    <NumericValidationAttributes(CType(2, UseRangeEnum), 0, 1, True, False, False)>
    Public Overridable Property AnnotationScale() As Double
        Get
            Return lAnnotationScale
        End Get
        Set(value As Double)
            If value <= 0 Then
                Throw New ArgumentOutOfRangeException("Annotation scale must be greater than zero.")
            End If
            If value = lAnnotationScale Then Exit Property
            ' Built before the assignment so it carries the old value as well as the new one.
            Dim e As New AnnotationScaleChangedEventArgs(lAnnotationScale, value)
            lAnnotationScale = value
            OnAnnotationScaleChanged(e)
        End Set
    End Property

    Public ReadOnly Property CadPanel() As CadPanel
        Get
            Return lCadPanel
        End Get
    End Property

    Public ReadOnly Property Count() As Int32
        Get
            Return list.Count
        End Get
    End Property

    Public ReadOnly Property Extents() As BoundingBox
        Get
            Return lExtents
        End Get
    End Property

    Public ReadOnly Property IsOpen() As Boolean
        Get
            Return lIsOpen
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Int32) As eEntity
        Get
            Return list(index)
        End Get
    End Property

    Public Property Name() As String
        Get
            Return lName
        End Get
        Set(ByVal value As String)
            lName = value
        End Set
    End Property

    Public ReadOnly Property RaiseStatusEvents() As Boolean
        Get
            Return False
        End Get
    End Property

End Class 'EntityList
