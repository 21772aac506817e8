Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports MainClassLibrary
Imports MainClassLibrary.IO1
Imports System.IO

Public Interface ILayer
    ReadOnly Property BackBrush() As SolidBrush
    ReadOnly Property BackBrushAlternate() As SolidBrush
    Property BackColor() As Color
    Property BackColorAlternate() As Color
    ReadOnly Property CadPanel() As CadPanel
    Property Color() As Color
    Property ColorAlternate() As Color
    Property CompoundType() As Layer.CompoundLineEnum
    Property DashCap() As DashCap
    Property DashScale() As Single
    Property DashStyle() As Layer.DashStyleEnum
    Property EndCaps() As LineCap
    Property IsFrozen() As Boolean
    Property IsOff() As Boolean
    ReadOnly Property LineCount() As Integer
    Property LineJoin() As LineJoin
    Property Width() As Single
    ReadOnly Property DashPatternArray() As Single()
    ReadOnly Property CompoundArray() As Single()
End Interface
Public Interface ILayerColorOverride
    ReadOnly Property CadPanelPropertyName() As String
    Function GetAffectedClasses() As IEnumerable(Of eEntity.cEntity)
    Function ApplyLayerColorOverride(ByVal e As eEntity, ByVal args As DrawArgs) As Boolean
End Interface
Public Interface INotifyContainedEntities
    Sub NotifyContainedEntitiesChanged()
End Interface

''' <summary>
''' Undo relies on three members here. Clone must give a snapshot that later edits to the original
''' leave unchanged. MatchTo copies state from source onto this instance while keeping its identity.
''' Open/Close bracket such changes.
''' </summary>
Public Interface IReference
    Inherits IRaisesObjectChangedEvent
    Event NameValidated As ValidatingEventHandler
    Event NameValidating As ValidatingEventHandler
    Event Opened As EventHandler
    Property IOIndex() As Integer
    ReadOnly Property IsOpen() As Boolean
    ReadOnly Property IsValid() As Boolean
    Property Name() As String
    ReadOnly Property Owner() As IReferenceDictionary
    Property OwnerSave() As Boolean
    Function Clone() As IReference
    Sub Close()
    ''' <summary>
    ''' The instance itself stays in its dictionary; only its state is replaced. That is why undo
    ''' can restore an item without removing and re-adding it.
    ''' </summary>
    Sub MatchTo(ByVal source As IReference)
    Sub Open()
    Sub ReadClassSpecific(ByVal sr As Rdr, _
                          ByVal fileVersion As Version, ByVal ioContext As IOContextEnum, _
                          ByVal cp As CadPanel, _
                          ByRef header As String, ByRef errLog As String)
    Sub WriteClassSpecific(ByVal sw As TextWriter, ByVal ioContext As IOContextEnum)

End Interface
''' <summary>
''' NotifyRemoving takes cancellable args, so removal can be vetoed before NotifyRemoved is sent.
''' </summary>
Public Interface IReferenceWithRemoveEvents
    Inherits IReference
    Event Removed As EventHandler
    Sub NotifyRemoved(ByVal e As EventArgs)
    Sub NotifyRemoving(ByVal e As CancelRemoveEventArgs)

End Interface
''' <summary>
''' Because this inherits IBindingList, bound views see changes to the dictionary. Undo and Redo
''' wrap all edits to one dictionary in Open/Close.
''' </summary>
Public Interface IReferenceDictionary
    Inherits IBindingList
    ReadOnly Property CadPanel() As CadPanel

    ReadOnly Property IgnoreValidation() As Boolean

    'returns everything except currentViewID, currentSheetID
    ReadOnly Property IOPropertyNames() As String()
    ''' <summary>
    ''' Undo and Redo pass items that were previously removed from this same dictionary, with their
    ''' identity unchanged.
    ''' </summary>
    Overloads Sub AddRange(ByVal items As IEnumerable)
    ''' <summary>
    ''' This is the default property, so dict(i) means ItemByIndex(i).
    ''' </summary>
    Default ReadOnly Property ItemByIndex(ByVal index As Integer) As IReference
    ReadOnly Property ItemByKey(ByVal key As String) As IReference
    ReadOnly Property IsOpen() As Boolean
    Event Closed As EventHandler
    Event Opened As EventHandler

    ''' <summary>
    ''' Closes the dictionary when it is opened, otherwise does nothing.
    ''' </summary>
    ''' <remarks></remarks>
    Sub Close()

    ''' <summary>
    ''' Creates a new item, not refrenced by the project, but where the Project property is set
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetNewItem() As IReference
    ''' <summary>
    ''' A False result carries the reason in msg.
    ''' </summary>
    Function NameIsValid(ByVal name As String, ByRef msg As String) As Boolean

    ''' <summary>
    ''' Opens the dictionary if it is not already open
    ''' </summary>
    ''' <remarks></remarks>
    Sub Open()
    Function RemoveByName(ByVal name As String) As Boolean
    Overloads Sub RemoveRange(ByVal items As IEnumerable)
    Function ToArray() As Object()
End Interface

''' <summary>
''' An item that draws with its own fore and back colors, plus alternate versions of both.
''' </summary>
Public Interface IReferenceWithColors
    Inherits IReference
    Property BackColor() As Color
    Property BackColorAlternate() As Color
    Property ForeColor() As Color
    Property ForeColorAlternate() As Color
End Interface
''' <summary>
''' Combines the color override contract with a dictionary, for collections whose items affect
''' drawing colors.
''' </summary>
Public Interface IReferenceDictionaryWithColors
    Inherits ILayerColorOverride, IReferenceDictionary
    ReadOnly Property DrawItemHandler() As DrawItemHandler

End Interface
''' <summary>
''' FromPCS is the inverse of ToPCS. Pixel values are Single and world values are Double, so a round
''' trip through pixels loses precision.
''' </summary>
Public Interface ITransformPCS

    Overloads Function FromPCS(ByVal distance As Single) As Double
    Overloads Function FromPCS(ByVal x As Single, ByVal y As Single) As Vector2d
    Overloads Function FromPCS(ByVal rf As RectangleF) As IBox

    ''' <summary>
    ''' Transforms user coordinates into Pixel Coordinates
    ''' </summary>
    ''' <remarks></remarks>
    Overloads Function ToPCS(ByVal distance As Double) As Single
    Overloads Function ToPCS(ByVal point As Vector2d) As PointF
    Overloads Function ToPCS(ByVal x As Double, ByVal y As Double) As PointF
    ''' <summary>
    ''' The ByRef Double outputs avoid rounding the pixel result to Single.
    ''' </summary>
    Overloads Sub ToPCS(ByVal x As Double, ByVal y As Double, ByRef xPCS As Double, ByRef yPCS As Double)
    Overloads Function ToPCS(ByVal points() As Vector2d) As PointF()
    ''' <summary>
    ''' A rotated box cannot be expressed as a RectangleF alone, so center and angle are returned
    ''' alongside it.
    ''' </summary>
    Overloads Sub ToPCS(ByVal box As IBox, ByRef rect As RectangleF, ByRef center As PointF, ByRef angle As Single)
    ''' <summary>
    ''' Output is a bounding rectangle plus start and sweep angles, the same form Graphics.DrawArc
    ''' takes.
    ''' </summary>
    Overloads Sub ToPCS(ByVal center As Vector2d, ByVal radiusWCS As Double, _
                        ByVal startAngleWCS As Double, ByVal sweepAngleWCS As Double, _
                        ByRef rect As RectangleF, ByRef startAnglePCS As Single, _
                        ByRef sweepAnglePCS As Single)
End Interface


#Region " Implementation Interfaces"
''' <summary>
''' Per-type behaviour. Every member receives the entity as a parameter, so entity state lives in
''' the entity and the behaviour lives here.
''' </summary>
Public Interface IcEntity

    ReadOnly Property CadPanel() As CadPanel
    ReadOnly Property Name() As String

    ''' <summary>
    '''       Determines how to draw a given entity.
    ''' </summary>
    ''' <param name="e"></param>
    ''' <param name="args">
    '''       Contains all relevant information relating to how the drawing
    '''       is performed.
    ''' </param>
    ''' <remarks></remarks>
    Sub DrawClassSpecific(ByVal e As IeEntity, ByVal args As DrawArgs)



    ''' <summary>
    '''         Creates a new instance of eEntity of a specific type 
    '''         within the specified entity list.
    ''' </summary>
    ''' <param name="eLst">Cannot be null.</param>
    ''' <returns>
    '''       A new eEntity whose host entity list is set to eLst.
    ''' </returns>
    ''' <remarks></remarks>
    Function GetNew(ByVal eLst As EntityList) As eEntity

    ''' <summary>
    '''         Determines whether the given entity might intersect 
    '''         with a specifed Box
    ''' </summary>
    ''' <param name="e"></param>
    ''' <param name="b">
    '''         The box to test against.
    ''' </param>
    ''' <returns>
    '''         True if the entity possibly intersects the specified box.
    '''         Returns false if it definitely does not intersect.
    ''' </returns>
    ''' <remarks></remarks>
    Function Indexes(ByVal e As IeEntity, ByVal b As IBox) As Boolean

    Function Snap(ByVal e As IeEntity, ByVal sc As SnapConstraint) As Boolean
    ''' <summary>
    '''         Determines whether the given entity is within a given radius of a given point.
    ''' </summary>
    ''' <param name="e"></param>
    ''' <param name="point">The point to test against.</param>
    ''' <param name="radius">The radius of a circle within which the entity must pass in order to be considered 'selected'.</param>
    ''' <returns>
    '''         True if the given point lies within the acceptable proximity
    '''         of the entity; false otherwise.
    ''' </returns>
    ''' <remarks></remarks>
    Function Selects(ByVal e As IeEntity, ByVal point As Vector2d, ByVal radius As Double) As Boolean

    ''' <summary>
    '''         Determines whether the given entity is within the specified box.
    ''' </summary>
    ''' <param name="e"></param>
    ''' <param name="b">The box to test against.</param>
    ''' <param name="crossing">
    '''         True if any point of the entity intersecting the box perimeter
    '''         is enough for selection.
    ''' </param>
    ''' <returns>
    '''         True if the given entity is within the given box; false 
    '''         otherwise.
    ''' </returns>
    ''' <remarks></remarks>
    Function Selects(ByVal e As IeEntity, ByVal b As IBox, ByVal crossing As Boolean) As Boolean

    Function Selects(ByVal e As IeEntity, ByVal point0 As Vector2d, ByVal point1 As Vector2d) As Boolean

    ''' <summary>
    ''' In the parent/child overloads, the parent's geometry is transformed and written into child.
    ''' The grip overloads apply the transform only to the grips that are passed.
    ''' </summary>
    Overloads Sub Mirror(ByVal parent As IeEntity, ByVal child As IeEntity, _
                         ByVal point0 As Vector2d, ByVal point1 As Vector2d)
    Overloads Sub Mirror(ByVal selectedParentGrips As IList(Of Grip), _
                         ByVal child As IeEntity, _
                         ByVal point0 As Vector2d, ByVal point1 As Vector2d)
    Overloads Sub Rotate(ByVal parent As IeEntity, ByVal child As IeEntity, _
                         ByVal centerPoint As Vector2d, _
                         ByVal angle As Double)
    Overloads Sub Rotate(ByVal selectedParentGrips As IList(Of Grip), _
                         ByVal child As IeEntity, ByVal centerPoint As Vector2d, _
                         ByVal angle As Double)
    Overloads Sub Scale(ByVal parent As IeEntity, ByVal child As IeEntity, _
                        ByVal basePoint As Vector2d, ByVal scaleFactor As Double)
    Overloads Sub Scale(ByVal selectedParentGrips As IList(Of Grip), ByVal child As IeEntity, _
                        ByVal basePoint As Vector2d, ByVal scaleFactor As Double)
    Overloads Sub Translate(ByVal selectedParentGrips As IList(Of Grip), ByVal child As IeEntity, ByVal v As Vector2d)

    ''' <summary>
    ''' This is the only transform overload that takes a single entity with no parent/child pair.
    ''' </summary>
    Overloads Sub Translate(ByVal e As IeEntity, ByVal v As Vector2d)
    Overloads Sub Translate(ByVal parent As IeEntity, ByVal child As IeEntity, ByVal v As Vector2d)
End Interface

Public Interface IcAddToPath
    Inherits IcEntity
    ''' <summary>
    ''' t converts the entity's world coordinates to pixel coordinates for the path.
    ''' </summary>
    Sub AddToPath(ByVal e As eEntity, ByVal gp As GraphicsPath, ByVal t As ITransformPCS)
End Interface

Public Interface IcArcData
    Inherits IcEntity
    ''' <summary>
    ''' Call this before SetArcSegment; msg returns the reason when it fails.
    ''' </summary>
    Function CanSetArcData(ByVal e As eEntity, ByVal point As Vector2d, Optional ByRef msg As String = "") As Boolean
    Function SetArcSegment(ByVal e As eEntity, ByVal point As Vector2d, Optional ByRef msg As String = "") As Boolean
End Interface

Public Interface IcAssignPartialHomogeneous
    Sub AssignPartialHomogeneous(ByVal source As eEntity, ByVal dest As eEntity)
End Interface

Public Interface IcBoundary
    Function GetAllBoundaries(ByVal e As eEntity, ByVal s As SelectionContext) As List(Of BoundarySegment)
End Interface

Public Interface IcExtend
    Inherits IcEntity

    ''' <summary>
    ''' Returns the extendable segments of the eEntity.
    ''' </summary>
    ''' <param name="e">The entity whose extendable segments are to be determined.</param>
    ''' <param name="segments"></param>
    ''' <remarks></remarks>
    Sub GetExtendableSegments(ByVal e As eEntity, ByVal segments As List(Of eEntity.ExtentableSegment))

End Interface
Public Interface IcBreak
    Inherits IcEntity
    ''' <summary>
    ''' Breaks the entity into non-selected and selected segments. 
    ''' </summary>
    ''' <param name="e">The entity to be broken.</param>
    ''' <param name="point">The point used as the basis for determining the segments to select.</param>
    ''' <param name="pickRadius">The radius used as the basis for determining the segments to select.</param>
    ''' <param name="retEntities">the segments that should be processed after break</param>
    ''' <returns>
    '''         True if the break process was successful; false 
    '''         otherwise.
    ''' </returns>
    ''' <remarks></remarks>
    Function Break(ByVal e As eEntity, ByVal point As Vector2d, _
                   ByVal pickRadius As Double, _
                   ByRef retEntities As List(Of eEntity)) As Boolean

End Interface
Public Interface IcCut
    Inherits IcEntity

    ''' <summary>
    ''' Breaks the entity into two segments, one of which is the non-selected segments 
    ''' to be left in the dwg and the selected segments, 
    ''' which may be replace the original parent entity 
    ''' that was cut, joined with other cut entities, truncated, extended, or removed from the dwg altogether. 
    ''' depending upon the flags used to process them. In some cases mulltple segments can be returned in 
    ''' retEntities.
    ''' </summary>
    ''' <param name="boundaries">The boundary segments against which the entity (possibly) needs to be cut.</param>
    ''' <param name="retEntities">The collection of possible entities (usually 1) which are created as a result of a cut.
    ''' and represent entities to keep or discard. This is also where the original entity is returned
    ''' if there has been no intersection, or if the cut entity can only be cut at it's endpoints.</param>
    ''' <returns>
    '''         True if the cut process was successful; false 
    '''         otherwise.
    ''' </returns>
    ''' <remarks>It is up to the calling function to check for end-point intersection and to check for double cut
    ''' (that is cutting a previously cut) segments.</remarks>
    Function Cut(ByVal e As eEntity, ByVal boundaries As List(Of BoundarySegment), _
                 ByRef retEntities As List(Of eEntity)) As Boolean

End Interface

Public Interface IcEditAnnotation
    Inherits IcEntity

    ReadOnly Property CanEditMultiple() As Boolean

    Function GetInternalAnnotationEditor(ByVal entities As ReadOnlyList(Of eEntity), ByVal t As tEditAnnotation) As tEditAnnotation.InternalAnnotationEditor

End Interface
Public Interface IcExplode
    Function Explode(ByVal entity As eEntity, ByRef retEntities As List(Of eEntity)) As Boolean


End Interface
Public Interface IcCleanShape
    ''' <summary>
    ''' Removes duplicate, redundant and invalid vectors from a shape
    ''' </summary>
    ''' <param name="entToClean">the entity to clean</param>
    ''' <param name="fuzz">fuzz factor in same units as dwg (world)</param>
    ''' <returns>True if successfull</returns>
    ''' <remarks></remarks>
    Function CleanShape(ByVal entToClean As eEntity, ByVal fuzz As Double) As Boolean


End Interface
Public Interface IcCloseShape
    Function CloseShape(ByVal entToClose As eEntity, ByRef returnShape As IeShape, ByRef errorMsg As String) As Boolean

End Interface
Public Interface IcNestedLayer
    ''' <summary>
    ''' Returns the layer that applies to a nested entity in the given selection context.
    '''</summary> 
    Function GetNestedEntLayer(ByVal e As eEntity, ByVal sc As SelectionContext, ByRef retLayer As Layer) As Boolean

End Interface
Public Interface IcFillet
    Inherits IcEntity

    ReadOnly Property CanFilletWithItself() As Boolean
    ReadOnly Property CanFilletWithOthers() As Boolean

    ''' <summary>
    ''' Returns the segment number of the corner with this fillet entity
    ''' </summary>
    ''' <param name="e"></param>
    ''' <param name="atPoint">the corner to test, this is usually the grippoint of a corner</param>
    ''' <param name="fuzz">the distance from the atPoint that iswithin the corner radius of atPoint.</param>
    ''' <param name="segment"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetFilletSegment(ByVal e As eEntity, ByVal atPoint As Vector2d, _
                              ByVal fuzz As Double, ByRef segment As eEntity.CornerJoinerClass.Segment) As Boolean

    ''' <summary>
    ''' Returns the grip points of a corner stub which represent the intermediate tangent point / straight section (stub) 
    ''' which occurs between this fillet and the intersection, and between this fillet and the parent entity's endpoint
    ''' </summary>
    ''' <param name="segment"></param>
    ''' <param name="indexLimit"></param>
    ''' <param name="points"></param>
    ''' <param name="arcGrips">the centregrip of the arc may need to be 
    ''' added to the selection set in order to move the stub.</param>
    ''' <remarks>Used in grip movement</remarks>
    Sub GetFilletStub(ByVal segment As eEntity.CornerJoinerClass.Segment, _
                          ByVal indexLimit As Integer, _
                          ByRef points As List(Of Vector2d), ByRef arcGrips As List(Of Vector2d))
End Interface

Public Interface IcNotifyReplaceText
    Inherits IcEntity
    Sub NotifyReplacedText(ByVal e As eEntity)
    Sub NotifyReplacingText(ByVal e As eEntity)
End Interface

Public Interface IcOffset
    Inherits IcEntity
    Function GetOffsetClone(ByVal e As eEntity, ByVal point As Vector2d, ByVal distance As Double) As eEntity
End Interface

#End Region

#Region " Delegates"
Public Delegate Sub AnnotationScaleChangedEventHandler( _
                                           ByVal sender As Object, _
                                           ByVal e As AnnotationScaleChangedEventArgs)
Public Delegate Sub BeforeMouseEventHandler( _
                                           ByVal sender As Object, _
                                           ByVal e As BeforeMouseEventArgs)
Public Delegate Sub CancelRemoveEventHandler( _
                                           ByVal sender As Object, _
                                           ByVal e As CancelRemoveEventArgs)
Public Delegate Sub ConsoleEventHandler( _
                                       ByVal sender As Object, _
                                       ByVal e As ConsoleEventArgs)
Public Delegate Sub CurrentTransactorChangedEventHandler( _
                                       ByVal sender As Object, _
                                       ByVal e As TransactionArgs)
Public Delegate Sub DictionaryClosedEventHandler( _
                                       ByVal sender As Object, _
                                       ByVal e As CadPanel.DictionaryClosedEventArgs)
Public Delegate Sub DrawOrderEventHandler( _
                                       ByVal sender As Object, _
                                       ByVal e As DrawOrderEventArgs)
Public Delegate Sub DrawTempEventHandler( _
                                       ByVal sender As Object, _
                                       ByVal e As EventArgs, ByVal g As Graphics)
Public Delegate Function EntityFilter(ByVal e As eEntity) As Boolean
Public Delegate Function FilterReference(ByVal refObject As IReference) As Boolean
''' <summary>
''' Friend, so this callback type is usable only within this assembly.
''' </summary>
Friend Delegate Sub FlagsSetCallback()

Public Delegate Function GripFilter(ByVal g As Grip) As Boolean
#End Region
