' Presents a group of linear entities as one object whose geometric properties are those of the
' whole group combined. Calculate fills the cached area, length, centroids, moments and moduli
' through eLinearEntity.CalculateGeometricalProperties. It also stores the entities and reduces
' their shared settings to one value each. The settable properties forward a new value to every
' stored entity, and Open and Close do the same for editing state. GetText and
' GetPropertiesTextWeighFormat format the cached results, so Calculate must run first; until then
' the numeric results are zero and the entity list is empty.
Imports MainClassLibrary

Public Class GeometricalPropertiesCombiner
  Implements IRaisesObjectChangedEvent

#Region "  Protected Fields"
  ''' <summary>
  ''' Results are written only by Calculate; they describe the entities as they were at that call
  ''' and are not refreshed when the entities change.
  ''' </summary>
  Protected lArea As Double
  Private lCadPanel As CadPanel ' Object Reference
  ''' <summary>
  ''' Combined settings hold the shared value when all entities agree, and otherwise False, None or
  ''' 0.
  ''' </summary>
  Protected lAutoCalcProperties As Boolean = False
  Protected lCentroid As New Vector2d
  Protected lCentroidPlastic As New Vector2d
  Private lDisplayCentroid As Boolean
  Private lDisplayCentroidPlastic As Boolean
  Private lDisplayProperties As eLinearEntity.PropertyEnum
  ''' <summary>
  ''' Entities from the last Calculate; the setters, Open, Close and GetText iterate this list,
  ''' casting each element to IeLinear.
  ''' </summary>
  Private lEntities As New List(Of eEntity)
  Protected lIx As Double
  Protected lIy As Double
  Protected lIz As Double
  Protected lLength As Double
  Protected lSx As Double
  Protected lSy As Double
  Private lThickness As Double
  Protected lZx As Double
  Protected lZy As Double
#End Region  ' Protected Fields

  Public Sub OnChanged(e As ObjectChangedEventArgs)
  End Sub

#Region "  Events"
  ''' <summary>Raised whenever the objects properties change.</summary>
  Public Event Changed As ObjectChangedEventHandler _
  Implements IRaisesObjectChangedEvent.Changed
#End Region ' Events

#Region "  Constructors"

  ''' <summary>
  ''' The panel supplies the units and formats that GetText uses.
  ''' </summary>
  Sub New(cp As CadPanel)
    lCadPanel = cp
  End Sub
#End Region  ' Constructors

#Region "  Properties"
  ''' <summary>Gets the total area of all of the linear entities.</summary>
  <UnitsProvider("CadPanel", CadPanel.UnitsEnum.Area)> Public ReadOnly Property Area() As Double
    Get
      Return lArea
    End Get
  End Property

  Public ReadOnly Property CadPanel As CadPanel
    Get
      Return lCadPanel
    End Get
  End Property

  ''' <summary>
  ''' The setter only forwards the value to each entity; lAutoCalcProperties itself changes at the
  ''' next Calculate, so the getter reports the old value until then.
  ''' </summary>
  Public Overridable Property AutoCalcProperties As Boolean
    Get
      Return lAutoCalcProperties
    End Get
    Set(value As Boolean)
      For Each ln As IeLinear In lEntities
        ln.AutoCalcProperties = value
      Next
    End Set
  End Property

  ''' <summary>Gets the geometric center of a body.</summary>
  <UnitsProvider("CadPanel", CadPanel.UnitsEnum.Length)>
  Public ReadOnly Property Centroid() As Vector2d
    Get
      ' A clone is returned so that callers can't alter the cached centroid.
      Return lCentroid.Clone()
    End Get
  End Property

  <UnitsProvider("CadPanel", CadPanel.UnitsEnum.Length)>
  Public ReadOnly Property CentroidPlastic() As Vector2d
    Get
      Return lCentroidPlastic.Clone()
    End Get
  End Property

  ''' <summary>
  ''' As with AutoCalcProperties, the setter forwards to the entities, and the cached flag follows
  ''' at the next Calculate.
  ''' </summary>
  Public Property DisplayCentroid() As Boolean
    Get
      Return lDisplayCentroid
    End Get
    Set(value As Boolean)
      For Each ln As IeLinear In lEntities
        ln.DisplayCentroid = value
      Next
    End Set
  End Property

  Public Property DisplayCentroidPlastic() As Boolean
    Get
      Return lDisplayCentroidPlastic
    End Get
    Set(value As Boolean)
      For Each ln As IeLinear In lEntities
        ln.DisplayCentroidPlastic = value
      Next
    End Set
  End Property

  Public Property DisplayProperties() As eLinearEntity.PropertyEnum
    Get
      Return lDisplayProperties
    End Get
    Set(value As eLinearEntity.PropertyEnum)
      For Each ln As IeLinear In lEntities
        ln.DisplayProperties = value
      Next
    End Set
  End Property

  ''' <summary>
  ''' The stored list is returned as is, typed only as IEnumerable.
  ''' </summary>
  Public ReadOnly Property Entities() As IEnumerable
    Get
      Return lEntities
    End Get
  End Property

  Public ReadOnly Property EntityCount() As Integer
    Get
      Return lEntities.Count
    End Get
  End Property

  <UnitsProvider("CadPanel", CadPanel.UnitsEnum.MomentOfInertia)> Public ReadOnly Property Ix() As Double
    Get
      Return lIx
    End Get
  End Property

  <UnitsProvider("CadPanel", CadPanel.UnitsEnum.MomentOfInertia)> Public ReadOnly Property Iy() As Double
    Get
      Return lIy
    End Get
  End Property

  <UnitsProvider("CadPanel", CadPanel.UnitsEnum.MomentOfInertia)> Public ReadOnly Property Iz() As Double
    Get
      Return lIz
    End Get
  End Property

  <UnitsProvider("CadPanel", CadPanel.UnitsEnum.Length)> Public ReadOnly Property Length() As Double
    Get
      Return lLength
    End Get
  End Property

  <UnitsProvider("CadPanel", CadPanel.UnitsEnum.SectionModulus)> Public ReadOnly Property Sx() As Double
    Get
      Return lSx
    End Get
  End Property

  <UnitsProvider("CadPanel", CadPanel.UnitsEnum.SectionModulus)> Public ReadOnly Property Sy() As Double
    Get
      Return lSy
    End Get
  End Property

  ''' <summary>
  ''' The setter forwards to each entity, and lThickness follows at the next Calculate, where mixed
  ''' thicknesses read as 0.
  ''' </summary>
  <UnitsProvider("CadPanel", CadPanel.UnitsEnum.Length)>
  <NumericValidationAttributes(CType(2, UseRangeEnum), 0, 1, False, False, False)>
  Public Overridable Property Thickness As Double
    Get
      Return lThickness
    End Get
    Set(value As Double)
      For Each ln As IeLinear In lEntities
        ln.Thickness = value
      Next
    End Set
  End Property

  <UnitsProvider("CadPanel", CadPanel.UnitsEnum.SectionModulus)> Public ReadOnly Property Zx() As Double
    Get
      Return lZx
    End Get
  End Property

  <UnitsProvider("CadPanel", CadPanel.UnitsEnum.SectionModulus)> Public ReadOnly Property Zy() As Double
    Get
      Return lZy
    End Get
  End Property
#End Region ' Properties

#Region "  Methods"
  ' Computes all geometrical properties.
  Public Sub Calculate(entities As IEnumerable)
    ' Called with the argument and the cached result fields, which the read-only properties then
    ' report.
    eLinearEntity.CalculateGeometricalProperties(entities, Nothing,
                     lCentroid, lLength, lArea, lIx, lIy, lIz, lSx, lSy,
                     lCentroidPlastic, lZx, lZy)

    ' The argument is copied before lEntities is cleared, so passing the Entities list itself back
    ' in still works; the DirectCast throws if the argument isn't an IEnumerable(Of eEntity).
    Dim newEntities As New List(Of eEntity)(DirectCast(entities, IEnumerable(Of eEntity)))
    lEntities.Clear()
    lEntities.AddRange(newEntities)
    Dim isFirstEntity As Boolean = True
    ' The first entity sets each value, and any later disagreement sets it to False, None or 0 for
    ' good. Example: thicknesses 2, 2, 3 give 2, then 2, then 0; a later 0 would then match, and
    ' the value stays 0. With no entities, the settings keep their previous values.
    For Each item As IeLinear In entities
      If isFirstEntity Then
        lAutoCalcProperties = item.AutoCalcProperties
        lDisplayCentroid = item.DisplayCentroid
        lDisplayCentroidPlastic = item.DisplayCentroidPlastic
        lDisplayProperties = item.DisplayProperties
        lThickness = item.Thickness
        isFirstEntity = False
      Else
        If lAutoCalcProperties <> item.AutoCalcProperties Then
          lAutoCalcProperties = False
        End If
        If lDisplayCentroid <> item.DisplayCentroid Then
          lDisplayCentroid = False
        End If
        If lDisplayCentroidPlastic <> item.DisplayCentroidPlastic Then
          lDisplayCentroidPlastic = False
        End If
        If lDisplayProperties <> item.DisplayProperties Then
          lDisplayProperties = eLinearEntity.PropertyEnum.None
        End If
        If lThickness <> item.Thickness Then lThickness = 0
      End If
    Next
  End Sub

  ''' <summary>
  ''' Forwards Close to every stored entity; it pairs with Open.
  ''' </summary>
  Public Sub Close()
    For Each ln As IeLinear In lEntities
      ln.Close()
    Next
  End Sub

  ''' <summary>Composes some text to display the properties of the linear entity.</summary>
  ''' <returns>A text string containing properties and values.</returns>
  Public Function GetText() As String
    If lEntities Is Nothing Then Return ""
    ' The display flags are ORed over all entities, so a property shows if any entity asks for it,
    ' unlike the combined DisplayProperties from Calculate, which drops to None on disagreement.
    ' Example: Centroid and Length on one entity and Area on another print three lines.
    Dim prop As eLinearEntity.PropertyEnum
    For Each ln As IeLinear In lEntities
      prop = prop Or ln.DisplayProperties
    Next
    Dim text As String = ""
    If (prop And eLinearEntity.PropertyEnum.Centroid) <> 0 Then text += "Centroid = " _
       + CadPanel.LengthFormatTracking.GetFormattedString(lCentroid,
                           lCadPanel.LengthUnits) + vbLf
    If (prop And eLinearEntity.PropertyEnum.Length) <> 0 Then text += "Length = " +
       CadPanel.LengthFormatTracking.GetFormattedString(lLength) + vbLf
    ' Area, moduli and moments go through Units.GetFormattedString with the panel's base and
    ' tracking units and the "auto" option; the centroids and length use the tracking length
    ' format.
    If (prop And eLinearEntity.PropertyEnum.Area) <> 0 Then text += "Area = " +
       Units.GetFormattedString(lArea, CadPanel.GetUnits(CadPanel.UnitsEnum.Area),
                                      CadPanel.GetUnits(CadPanel.UnitsEnum.AreaTracking), "auto") + vbLf
    If (prop And eLinearEntity.PropertyEnum.Sx) <> 0 Then text += "Sx = " +
       Units.GetFormattedString(lSx, CadPanel.GetUnits(CadPanel.UnitsEnum.SectionModulus),
                       CadPanel.GetUnits(CadPanel.UnitsEnum.SectionModulusTracking), "auto") + vbLf
    If (prop And eLinearEntity.PropertyEnum.Sy) <> 0 Then text += "Sy = " +
       Units.GetFormattedString(lSy, CadPanel.GetUnits(CadPanel.UnitsEnum.SectionModulus),
                       CadPanel.GetUnits(CadPanel.UnitsEnum.SectionModulusTracking), "auto") + vbLf
    If (prop And eLinearEntity.PropertyEnum.Ix) <> 0 Then text += "Ix = " +
       Units.GetFormattedString(lIx, CadPanel.GetUnits(CadPanel.UnitsEnum.MomentOfInertia),
                         CadPanel.GetUnits(CadPanel.UnitsEnum.MomentOfInertiaTracking), "auto") + vbLf
    If (prop And eLinearEntity.PropertyEnum.Iy) <> 0 Then text += "Iy = " +
       Units.GetFormattedString(lIy, CadPanel.GetUnits(CadPanel.UnitsEnum.MomentOfInertia),
                            CadPanel.GetUnits(CadPanel.UnitsEnum.MomentOfInertiaTracking), "auto") + vbLf
    If (prop And eLinearEntity.PropertyEnum.Iz) <> 0 Then text += "Iz = " +
       Units.GetFormattedString(lIz, CadPanel.GetUnits(CadPanel.UnitsEnum.MomentOfInertia),
                            CadPanel.GetUnits(CadPanel.UnitsEnum.MomentOfInertiaTracking), "auto") + vbLf
    If (prop And eLinearEntity.PropertyEnum.CentroidPlastic) <> 0 Then
      text += "Plastic centroid = " + CadPanel.LengthFormatTracking.GetFormattedString(lCentroidPlastic,
                                                                                       lCadPanel.LengthUnits) + vbLf
    End If
    If (prop And eLinearEntity.PropertyEnum.Zx) <> 0 Then text += "Zx = " +
       Units.GetFormattedString(lZx, CadPanel.GetUnits(CadPanel.UnitsEnum.SectionModulus),
                                  CadPanel.GetUnits(CadPanel.UnitsEnum.SectionModulusTracking), "auto") + vbLf
    ' Only this last line omits the trailing line feed.
    If (prop And eLinearEntity.PropertyEnum.Zy) <> 0 Then text += "Zy = " +
       Units.GetFormattedString(lZy, CadPanel.GetUnits(CadPanel.UnitsEnum.SectionModulus),
                                  CadPanel.GetUnits(CadPanel.UnitsEnum.SectionModulusTracking), "auto")
    Return text
  End Function

  ''' <summary>
  ''' Builds tab-separated text: an optional header row ending in a line feed, then one row of eight
  ''' values with no terminator. The numbers use ToString with the current culture, and the Z column
  ''' is always 0.
  ''' </summary>
  Function GetPropertiesTextWeighFormat(withHeader As Boolean) As String
    Dim text As String = "", formatLines As Integer = 10

    If withHeader Then
      text += "Length" + vbTab
      text += "Area" + vbTab
      text += "Centroid X" + vbTab
      text += "Centroid Y" + vbTab
      text += "Centroid Z" + vbTab
      text += "Ix" + vbTab
      text += "Iy" + vbTab
      text += "Iz" + vbLf
    End If
    text += Length.ToString + vbTab
    text += Area.ToString + vbTab
    ' Components 0 and 1 of the cached centroid fill the X and Y columns.
    text += Centroid(0).ToString + vbTab
    text += Centroid(1).ToString + vbTab
    text += "0" + vbTab ' Z at this time unused.
    text += Ix.ToString + vbTab
    text += Iy.ToString + vbTab
    text += Iz.ToString

    Return text
  End Function

  ''' <summary>
  ''' Forwards Open to every stored entity; it pairs with Close.
  ''' </summary>
  Public Sub Open()
    For Each ln As IeLinear In lEntities
      ln.Open()
    Next

  End Sub
#End Region ' Methods

End Class
