Imports MainClassLibrary

''' <summary>
''' Base for providers of named cross sections for a CadPanel. Subclasses fill lCrossSectionNames.
''' </summary>
Public MustInherit Class CrossSectionProvider
  Private lCadPanel As CadPanel
  Protected lCrossSectionNames As New MainClassLibrary.List(Of String)

  MustOverride ReadOnly Property Name As String
  MustOverride ReadOnly Property ProviderID As Int32
  MustOverride ReadOnly Property HatchAngle As Double
  MustOverride ReadOnly Property HatchPattern As HatchPatternEnum

  MustOverride Function ShouldDrawSmall(ByVal viewScale As Double) As Boolean

  ''' <summary>
  ''' Result is True if the result can be drawn by this class. If the result is False
  ''' the accuracy may still be such that this provider wants to draw the small cross section. 
  ''' </summary>
  MustOverride ReadOnly Property SupportsDrawSmall As Boolean

  MustOverride Function GetShapes(ByVal crossSectionName As String, eLst As EntityList,
                               ByRef fills() As IeMeshableShape, ByRef holes() As IeMeshableShape,
                               ByRef bb As BoundingBox, ByRef crossSectionProperties As Object) As Boolean

  ''' <summary>
  ''' The CadPanel instance holding this class.
  ''' </summary>
  Public ReadOnly Property CadPanel As CadPanel
    Get
      Return lCadPanel
    End Get
  End Property

  ''' <summary>
  ''' Read-only view. Names are added only through lCrossSectionNames.
  ''' </summary>
  Public ReadOnly Property CrossSectionNames As ReadOnlyList(Of String)
    Get
      Return lCrossSectionNames.ReadOnlyList
    End Get
  End Property

  ''' <summary>
  ''' The first name added is the default. This throws while the list is empty.
  ''' </summary>
  Public ReadOnly Property DefaultCrossSectionName As String
    Get
      Return lCrossSectionNames.Item(0)
    End Get
  End Property

  ''' <summary>
  ''' Draws nothing unless overridden.
  ''' </summary>
  Public Overridable Sub DrawSmall(cs As eCrossSection, ByVal args As DrawArgs)
    'No-op
  End Sub

  Public Function HasCrossSection(ByVal crossSectionName As String) As Boolean
    Return lCrossSectionNames.Contains(crossSectionName)
  End Function

  Public Sub New(ByVal cp As CadPanel)
    lCadPanel = cp
  End Sub

  Public Overrides Function ToString() As String
    Return Me.Name
  End Function
End Class
