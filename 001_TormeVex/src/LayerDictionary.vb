' Keeps the drawing's layers as a reference dictionary tied to one CadPanel and seeds it with six
' built-in layers, four of which are also exposed through read-only properties. It holds a factor
' that converts inches into the panel's length units. The factor is computed at construction and
' recomputed whenever the panel raises its units-or-format event. Removing a layer is refused
' while any entity in a layout or block definition depends on it. When the panel's current layer
' is removed or replaced, the current layer falls back to DefaultItem. Layers are read and written
' as table data using a fixed list of property names.
Imports MainClassLibrary

''' <summary>Collection of Layer objects.  Derived from ReferenceDictionary.</summary>

Public Class LayerDictionary
    Inherits ReferenceDictionary(Of Layer)

    Public Sub New(cp As CadPanel)
        MyBase.New(cp, "LayerDictionary")
        ' The factor is exposed through LineWidthUnitsScale. The handler added next keeps it in
        ' step with later changes to the panel's length units.
        lLineWidthUnitsScale = MainClassLibrary.Units.GetConversionConstant(MainClassLibrary.Units.GetUnits("in"), cp.LengthUnits)
        AddHandler cp.UnitsOrFormatChanged, AddressOf CadPanel_FormattingChanged
    End Sub
#Region "   Default Items"
    Protected Overrides Function GetDefaultItems() As Layer()
        ' Only these four built-ins are kept in fields; the two highlight layers are reachable
        ' only through the dictionary. Default gets width 0.001 and the highlights 0.01, while
        ' Annotations, ByBlock and Dimensions take the Layer constructor's defaults.
        lDefaultLayer = New Layer(Me, "Default Layer", Color.FromArgb(255, 188, 226, 240), 0.001)
        lAnnotationsLayer = New Layer(Me, "Annotations", Color.FromArgb(255, 174, 234, 174))
        lByBlockLayer = New Layer(Me, "ByBlock", Color.SkyBlue)
        lDimensionsLayer = New Layer(Me, "Dimensions", Color.FromArgb(255, 197, 120, 48))

        Dim lHighlightRed As New Layer(Me, "Highlight Red", Color.FromArgb(255, 210, 0, 0), 0.01, Layer.DashStyleEnum.ShortDash, Layer.CompoundLineEnum.Single)
        ' The alternate colors are assigned between Open and Close and copy the primary colors.
        ' The highlight therefore looks the same whether or not the panel displays alternate
        ' colors.
        lHighlightRed.Open()
        lHighlightRed.ColorAlternate = lHighlightRed.Color
        lHighlightRed.BackColorAlternate = lHighlightRed.BackColor
        lHighlightRed.Close()
        Dim lHighlightYellow As New Layer(Me, "Highlight Yellow", Color.FromArgb(255, 255, 238, 46), 0.01, Layer.DashStyleEnum.ShortDash, Layer.CompoundLineEnum.Single)
        lHighlightYellow.Open()
        lHighlightYellow.ColorAlternate = lHighlightYellow.Color
        lHighlightYellow.BackColorAlternate = lHighlightYellow.BackColor
        lHighlightYellow.Close()

        ' The defaults are handed to the base class in this order.
        Return {lDefaultLayer, lAnnotationsLayer, lByBlockLayer, lDimensionsLayer, lHighlightRed, lHighlightYellow}
    End Function
    Public ReadOnly Property AnnotationsLayer() As Layer
        Get
            Return lAnnotationsLayer
        End Get
    End Property
    Public ReadOnly Property ByBlockLayer() As Layer
        Get
            Return lByBlockLayer
        End Get
    End Property
    Public ReadOnly Property DefaultLayer() As Layer
        Get
            Return lDefaultLayer
        End Get
    End Property
    Public ReadOnly Property DimensionsLayer() As Layer
        Get
            Return lDimensionsLayer
        End Get
    End Property
    Private lAnnotationsLayer As Layer
    Private lByBlockLayer As Layer
    Private lDefaultLayer As Layer
    Private lDimensionsLayer As Layer
#End Region
#Region "   Properties"
    Public ReadOnly Property LineWidthUnitsScale() As Double
        Get
            Return lLineWidthUnitsScale
        End Get
    End Property
    Public Overrides Function GetNewItem() As IReference
        Return New Layer(Me)
    End Function
    Public Overrides ReadOnly Property IOPropertyNames() As String()
        Get
            Return lIOPropertyNames
        End Get
    End Property
    ''' <summary>
    ''' The same mode is returned for every file version, so fileVersion is not consulted.
    ''' </summary>
    Public Overrides Function GetIOMode(fileVersion As Version) As ReferenceDictionary(Of Layer).IOModeEnum
        Return IOModeEnum.TableData
    End Function
    ''' <summary>
    ''' Shared, so every LayerDictionary reports the same thirteen names for reading and writing
    ''' layer rows.
    ''' </summary>
    Private Shared lIOPropertyNames() As String = {"Name", "IsFrozen", "IsOff", "IsLocked", "IsNoPlot", "BackColor", "BackColorAlternate", "Color", "ColorAlternate", "CompoundType", "DashStyle", "DashScale", "Width"}
#End Region
#Region "   Methods"
    ''' <summary>
    ''' Checks each layout's entity list first and then each block definition, stopping at the first
    ''' entity whose entity class reports a dependence on the layer. msg then names the layer, the
    ''' layout or block, and that entity. True comes back only after every entity has been checked.
    ''' </summary>
    Protected Overrides Function CanRemoveInternal(item As Layer, Optional ByRef msg As String = "") As Boolean
        For Each lLayout As Layout In Me.CadPanel.LayoutDictionary
            For Each lEntity As eEntity In lLayout.EntityList
                If lEntity.EntityClass.DependentOnLayer(lEntity, item) Then
                    msg = "There is at least one entity on layer '" & item.Name & "' in layout '" & lLayout.Name & "' so it cannot be removed: " & lEntity.ToString()
                    Return False
                End If
            Next lEntity
        Next lLayout

        For Each lBlock As BlockDefinition In Me.CadPanel.BlockDictionary
            For Each lEntity As eEntity In lBlock
                If lEntity.EntityClass.DependentOnLayer(lEntity, item) Then
                    msg = "There is at least one entity on layer '" & item.Name & "' in block definition '" & lBlock.Name & "' so it cannot be removed: " & lEntity.ToString()
                    Return False
                End If
            Next lEntity
        Next lBlock

        Return True

    End Function
    ''' <summary>
    ''' Matches by layer name rather than by Layer reference, scanning only the panel's current
    ''' entity list. layerNames is enumerated once per entity, so it must be re-enumerable.
    ''' </summary>
    Public Function GetEntitiesOnLayers(layerNames As IEnumerable) As MainClassLibrary.List(Of eEntity)
        Dim lEntities As New MainClassLibrary.List(Of eEntity)()
        For Each lEntity As eEntity In Me.CadPanel.CurrentEntityList
            For Each lName As String In layerNames
                If lEntity.Layer.Name = lName Then
                    lEntities.Add(lEntity, False)
                End If
            Next lName
        Next lEntity
        Return lEntities
    End Function
    Protected Overrides Sub Init()
        MyBase.Init()
    End Sub
    Protected Overridable Sub CadPanel_FormattingChanged(sender As Object, e As System.EventArgs)
        lLineWidthUnitsScale = MainClassLibrary.Units.GetConversionConstant(MainClassLibrary.Units.GetUnits("in"), Me.CadPanel.LengthUnits)
    End Sub
    ''' <summary>
    ''' The base handling runs first. Afterwards, if CadPanel.CurrentLayer left the dictionary
    ''' through removal or replacement, it is reset to DefaultItem so it never points at a layer the
    ''' dictionary no longer holds.
    ''' </summary>
    Protected Overrides Sub OnListChanged(e As MainClassLibrary.ListChangedEventArgs)
        MyBase.OnListChanged(e)
        Select Case e.ListChangedType
            Case ListChangedType.RemoveItems
                If e.ItemsAddedOrRemoved.Contains(Me.CadPanel.CurrentLayer) Then Me.CadPanel.CurrentLayer = DefaultItem
            Case ListChangedType.ReplaceItem
                If e.OldReplacedItem Is Me.CadPanel.CurrentLayer Then Me.CadPanel.CurrentLayer = DefaultItem
        End Select
    End Sub
#End Region
#Region "   Variables"
    Private lLineWidthUnitsScale As Double
#End Region

End Class
