' Places a named cross-section, taken from a CrossSectionProvider, into a drawing as a single
' entity and gives it a position, an angle, a mirror flag, a scale, an alignment and a hatch.
' UpdateShapes asks the provider for fill and hole shapes and clones them. TransformShapes then
' resets those clones from the provider's untransformed originals, shifts them for the alignment
' and applies lTransform. The shared shapesUpdated flag records whether that positioning is
' current. The nested cCrossSection class draws, selects, snaps and explodes by handing the work
' to the component shapes. Area and section moduli are computed lazily from the fills and holes,
' and edits need the entity to be open.
Imports System.Drawing.Drawing2D
Imports MainClassLibrary

''' <summary>
''' The entity keeps two copies of its geometry: the provider's shapes in section-local coordinates,
''' and cloned shapes moved into drawing coordinates. Most methods work on the moved copy.
''' </summary>
Public Class eCrossSection
    Inherits eEntity
    Implements IeLinear, IeShape

    Public Enum TerminationTypeEnum

        None

        Type1HeadBackground

        Type1HeadForeground

        Type2HeadBackground

        Type2HeadForeground

    End Enum

#Region "Class Cross Section"

    ''' <summary>
    ''' Holds the behaviour for every eCrossSection. Each method receives the entity as an argument
    ''' and casts it, so the class holds no per-entity geometry. The entity gets its instance from
    ''' CadPanel.GetEntityClass.
    ''' </summary>
    Public Class cCrossSection
        Inherits eEntity.cEntity
        Implements IcAssignPartialHomogeneous, IcExplode, IcShape

#Region " Methods - IcShape Implementation"

        ''' <summary>
        ''' Appends the outline of each fill and then each hole to the caller's path. If shapes are
        ''' stale, it calls UpdateShapes, which fetches the geometry from the provider again rather
        ''' than only repositioning it. Under the alternate fill mode, a hole figure lying inside a
        ''' fill shows as a gap.
        ''' </summary>
        Public Sub AddToPath(e As IeShape, t As ITransformPCS, path As System.Drawing.Drawing2D.GraphicsPath) Implements IcShape.AddToPath

            Dim d As eCrossSection = e
            If Not d.shapesUpdated Then
                UpdateShapes(d)
            End If

            Dim shape As IeShape
            Dim cl As IcShape

            ' Fills...
            For Each shape In d.fills

                cl = shape.EntityClass

                cl.AddToPath(shape, t, path)
                ' Closing the figure after each shape stops the next shape's outline from joining
                ' onto this one.
                path.CloseFigure()

            Next

            ' Holes...
            If Not d.holes Is Nothing Then
                For Each shape In d.holes

                    cl = shape.EntityClass

                    cl.AddToPath(shape, t, path)
                    path.CloseFigure()

                Next
            End If

        End Sub

#End Region

#Region " Methods - General"

        Public Overrides ReadOnly Property DrawOrderPriority() As DrawOrderPriorityEnum
            Get

                Return DrawOrderPriorityEnum.Point

            End Get
        End Property

        Public Overrides ReadOnly Property Editor() As EntityEditorClassSpecific
            Get
                ' A new editor object is built on every read of this property.
                Return New EntityEditorCrossSection(CadPanel)
            End Get
        End Property

        Public Overrides ReadOnly Property eType() As Type
            Get

                Return GetType(eCrossSection)

            End Get
        End Property

#End Region

#Region " Methods - IcAssignPartialHomogeneous Implementation"

        ''' <summary>
        ''' Copies all non-geometric propertyValues from <paramref name="source"/> to <paramref name="dest"/>.
        ''' </summary>
        Protected Friend Overrides Sub Assign(source As eEntity, dest As eEntity)

            ' Copies the transform and the auto-calc flag first, then the section identity and
            ' alignment. The geometry is rebuilt on the destination.
            Dim s As eCrossSection = source
            Dim d As eCrossSection = dest

            ' Transformation...
            TransformProvider.Assign(s.lTransform, d.lTransform)

            ' Morfological properties...
            d.lAutoCalcProperties = s.lAutoCalcProperties

            ' Validation on the destination transform is off while the shapes are rebuilt and is
            ' switched back on afterwards. transform_Validated, which handles
            ' lTransform.Validated, throws when the entity is not open and clears shapesUpdated.
            d.lTransform.CausesValidation = False
            AssignPartialHomogeneous(source, dest)
            d.lTransform.CausesValidation = True

        End Sub

        ''' <summary>
        ''' Writes the fields directly instead of going through the property setters. This skips
        ''' their IsOpen checks and the provider-ID lookup, so the destination ends up sharing the
        ''' same provider instance as the source.
        ''' </summary>
        Public Sub AssignPartialHomogeneous(source As eEntity, dest As eEntity) Implements IcAssignPartialHomogeneous.AssignPartialHomogeneous

            Dim s As eCrossSection = source
            Dim d As eCrossSection = dest

            ' CrossSection...
            d.lCrossSectionProviderID = s.lCrossSectionProviderID
            d.lCrossSectionProvider = s.lCrossSectionProvider
            d.lCrossSectionName = s.lCrossSectionName

            ' Aligment...
            d.lAlignment = s.lAlignment

            ' Transfer shapes...
            d.shapesUpdated = False
            ' Clearing shapesUpdated first is required. Otherwise the TransformShapes call at the
            ' end of UpdateShapes returns early and leaves the fresh clones unpositioned.
            UpdateShapes(d)

        End Sub

#End Region

#Region " Methods - IcEntity Implementation"

        ''' <summary>
        ''' Calculate the bounding box.
        ''' </summary>
        Protected Friend Overrides Sub CalculateBoundingBox(e As IeEntity)
            ' The extents come from the positioned shapes, holes included, so the box follows the
            ' current transform and alignment.
            Dim p As eCrossSection = e
            MainClassLibrary.BoundingBox.CalculateExtents(e.BoundingBox, False, p.shapes)
        End Sub

        Public Overrides Sub DrawClassSpecific(e As IeEntity, args As DrawArgs)

            Dim d As eCrossSection = e

            ' When the requested name is not in the provider, UpdateShapes keeps the previous
            ' shapes. The warning icon and text are drawn on top, and drawing then continues with
            ' those old shapes.
            If d.lCrossSectionMissing Then
                args.Graphics.DrawImage(My.Resources.Icon16_Exclamation, args.TransformPCS.ToPCS(d.Location))
                TextStyle.DrawText(d, "(shape '" & d.CrossSectionName & "' missing)", _
                                   CadPanel.TextStyleDictionary.GeometricalProperties, d.Location, 0.0#, args, MainClassLibrary.TextRenderer.RenderModeEnum.IgnoreSpecialChars)
            End If

            ' Small...

            If d.CrossSectionProvider.ShouldDrawSmall(args.TransformPCS.ToPCS(1.0#)) Then
                d.CrossSectionProvider.DrawSmall(e, args)
                Exit Sub
            End If

            ' Only repositions the shapes already held and does not query the provider again. With
            ' matchReqd True, each shape is first reset from its untransformed original so that
            ' transforms do not pile up.
            If Not d.shapesUpdated Then
                TransformShapes(d, True)
            End If

            Dim cl As IcShape
            ' Fills and holes go into separate paths. This lets the hatch be clipped by the holes
            ' while both outlines are still stroked.
            Dim pp As New System.Drawing.Drawing2D.GraphicsPath()
            Dim p As New System.Drawing.Drawing2D.GraphicsPath()

            ' Fills...
            Dim shape As IeShape
            For Each shape In d.fills

                cl = shape.EntityClass

                cl.AddToPath(shape, args.TransformPCS, p)
                p.CloseFigure()

            Next

            ' Holes...
            Dim hole As IeShape
            If Not d.holes Is Nothing Then
                For Each hole In d.holes

                    cl = hole.EntityClass

                    cl.AddToPath(hole, args.TransformPCS, pp)
                    pp.CloseFigure()

                Next
            End If

            ' Hatch...
            If HatchBrush.DrawInContext(d.lHatchPattern, args) Then
                ' The graphics state is saved and restored so that the hole-excluding clip applies
                ' only to the hatch fill and not to later drawing.
                Dim g As System.Drawing.Drawing2D.GraphicsState = args.Graphics.Save()
                ' Excluding the hole path from the clip region keeps the hatch out of the holes,
                ' whatever fill mode the fill path uses.
                args.Graphics.SetClip(pp, CombineMode.Exclude)
                HatchBrush.FillPath(e, args, p)
                args.Graphics.Restore(g)
            End If

            ' Lines...
            If (args.GraphicsContext And GraphicsContextEnum.Vector) > 0 Then

                ' Paint line...
                args.Graphics.DrawPath(args.LinePen, p)
                ' Outlines, handle text, tags, displayed items and the name are drawn only when
                ' the context has the Vector bit. A bitmap-only context gets the hatch alone.
                args.Graphics.DrawPath(args.LinePen, pp)

                ' Handles...
                If e.DisplayHandle Then
                    ' The handle label and the section name are placed at Location and turned by
                    ' the entity's Angle, so they follow the section's rotation.
                    TextStyle.DrawText(d, "h" & d.Handle.ToString(), CadPanel.TextStyleDictionary.GeometricalProperties, _
                                           d.Location, d.Angle, args, MainClassLibrary.TextRenderer.RenderModeEnum.IgnoreSpecialChars)
                End If

                ' Custom Tags...
                If e.CustomTag <> "" Then
                    TextStyle.DrawText(e, e.CustomTag, CadPanel.TextStyleDictionary.GeometricalProperties, _
                                           d.Location, d.Angle, args, MainClassLibrary.TextRenderer.RenderModeEnum.Default)
                End If

                ' Displayed items...
                eLinearEntity.DrawDisplayedItems(d, args)

                ' Name...
                If d.lDisplayName Then
                    TextStyle.DrawText(d, d.CrossSectionName, CadPanel.TextStyleDictionary.GeometricalProperties, _
                                       d.Location, d.Angle, args, MainClassLibrary.TextRenderer.RenderModeEnum.IgnoreSpecialChars)
                End If

            End If

        End Sub

        ''' <summary>
        ''' Returns the entity's own component shapes, not copies. Each one receives the section's
        ''' hatch pattern before it is added to the result list. The function returns True for any
        ''' input.
        ''' </summary>
        Public Function Explode(entity As eEntity, ByRef retEntities As MainClassLibrary.List(Of eEntity)) As Boolean Implements IcExplode.Explode

            Dim ol As eCrossSection = entity

            For Each l As IeMeshableShape In ol.shapes
                l.Open()
                l.HatchPattern = ol.HatchPattern
                l.Close()
                retEntities.Add(l, False)
            Next

            Return True

        End Function

        Public Overrides Function GetNew(eLst As EntityList) As eEntity

            Return (New eCrossSection(eLst))

        End Function

        Public Sub New(cp As CadPanel)

            MyBase.New(cp, "CrossSection")

        End Sub

        Public Overrides Function PrintInContext(e As eEntity, args As DrawArgs) As Boolean

            ' Vector output always prints. Bitmap output prints only when the hatch can be drawn
            ' in that context. Any other context throws.
            If (args.GraphicsContext And GraphicsContextEnum.Vector) > 0 Then

                Return True

            ElseIf (args.GraphicsContext And GraphicsContextEnum.Bitmap) > 0 Then

                Return HatchBrush.DrawInContext(CType(e, IeHatch).HatchPattern, args)

            Else

                Throw New Exception("DrawArgs.GraphicsContext '" & args.GraphicsContext.ToString & "' not expected.")

            End If

        End Function

        Public Overrides Function Selects(e As IeEntity, point0 As Vector2d, point1 As Vector2d) As Boolean

            Dim p As eCrossSection = e

            ' Selection succeeds as soon as any one component shape, fill or hole, reports a hit.
            For Each shape In p.shapes
                If shape.EntityClass.Selects(shape, point0, point1) Then
                    Return True
                End If
            Next

            Return False

        End Function

        Public Overrides Function Selects(e As IeEntity, point As Vector2d, radius As Double) As Boolean

            Dim p As eCrossSection = e

            For Each shape In p.shapes
                If shape.EntityClass.Selects(shape, point, radius) Then
                    Return True
                End If
            Next

            Return False

        End Function

        Public Overrides Function Selects(e As IeEntity, b As IBox, crossing As Boolean) As Boolean

            Dim p As eCrossSection = e
            Dim shape As IeMeshableShape

            ' Crossing selection needs any one shape to meet the box. Window selection needs every
            ' shape inside it, so an empty shapes array counts as selected.
            If crossing Then

                For Each shape In p.shapes
                    If shape.EntityClass.Selects(shape, b, crossing) Then
                        Return True
                    End If
                Next

                Return False

            Else

                For Each shape In p.shapes
                    If Not shape.EntityClass.Selects(shape, b, crossing) Then
                        Return False
                    End If
                Next

                Return True

            End If

        End Function

        ''' <summary>
        ''' Checks if 'Entity' can be snapped according to the provided SnapConstraint.
        ''' </summary>
        Public Overrides Function Snap(e As IeEntity, sc As SnapConstraint) As Boolean

            ' Open entities never offer snap points.
            If e.IsOpen Then
                Return False
            End If

            Dim p As eCrossSection = e

            Dim retVal As Boolean
            Dim shape As IeMeshableShape
            ' The loop does not stop at the first success, so every component shape can add its
            ' own snap sets to sc.
            For Each shape In p.shapes
                If shape.EntityClass.Snap(shape, sc) Then
                    retVal = True
                End If
            Next

            If retVal Then
                ' The insertion snap at Location is offered only when at least one component shape
                ' snapped and the constraint asks for insertion points.
                If sc.FlagsList.Contains(SnapFlagsEnum.Insertion) Then
                    sc.SnapSets.Add(New SnapSet(sc, SnapFlagsEnum.Insertion, p.Location, p))
                End If
            End If

            Return retVal

        End Function

#End Region

#Region " Methods - IcIO Implementation"

        ''' <summary>
        ''' These are the property names handed to the base IO through IOPropertyNames. Fills, holes
        ''' and shapes are not listed, so after loading they have to come back from
        ''' CrossSectionProviderID and CrossSectionName through the property setters.
        ''' </summary>
        Private lIOPropertyNames As String() = New String() _
        { _
            "Alignment", _
            "Location", _
            "Angle", _
            "IsMirrored", _
            "MetaScale", _
            "DisplayName", _
            "CrossSectionProviderID", _
            "CrossSectionName", _
            "AutoCalcProperties", _
            "DisplayProperties", _
            "HatchAngle", _
            "HatchPattern", _
            "HatchScale" _
        }

        Protected Friend Overrides ReadOnly Property IOPropertyNames() As String()
            Get
                Return lIOPropertyNames
            End Get
        End Property


        Protected Friend Overrides Sub GetClassSpecificDependecies(e As IeEntity, ByRef dependencyList As DependencyList)
        End Sub

        ''' <summary>
        ''' Nothing class-specific is read, and reading always reports success.
        ''' </summary>
        Protected Friend Overrides Function ReadClassSpecificData(e As IeEntity, tr As IO1.Rdr, fileVersion As Version, ioContext As IOContextEnum, ByRef errorLog As String) As Boolean
            Return True
        End Function

        Protected Friend Overrides Sub WriteClassSpecificData(e As IeEntity, tw As System.IO.TextWriter, ioContext As IOContextEnum)
        End Sub

#End Region

#Region " Methods - IcTransform Implementation"

        ''' <summary>
        ''' Sets the child's matrix to the parent's matrix mirrored about the line through point0
        ''' and point1. Rotate and the parent/child Translate follow the same pattern, so the child
        ''' ends up as a moved copy of the parent's placement.
        ''' </summary>
        Public Overrides Sub Mirror(parent As IeEntity, child As IeEntity, point0 As Vector2d, point1 As Vector2d)

            Dim d As eCrossSection = child
            Dim p As eCrossSection = parent
            d.lTransform.SetMatrix(Vector2d.GetMirrored(p.lTransform.Matrix, point0, point1))

        End Sub

        Public Overrides Sub Rotate(parent As IeEntity, child As IeEntity, centerPoint As Vector2d, angle As Double)

            Dim d As eCrossSection = child
            Dim p As eCrossSection = parent
            d.lTransform.SetMatrix(Vector2d.GetRotated(p.lTransform.Matrix, centerPoint, angle))

        End Sub

        Public Overrides Sub Transform(e As IeEntity, tp As TransformProvider, inverse As Boolean, annoMetaScale As Double)

            ' Transform..
            Dim d As eCrossSection = e

            Dim m As MainClassLibrary.Matrix
            ' The provider's matrix, or its inverse, multiplies on the left, so the change is
            ' applied after the entity's existing placement.
            If inverse Then
                m = tp.MatrixInv * d.lTransform.Matrix
            Else
                m = tp.Matrix * d.lTransform.Matrix
            End If

            ' Only the transform is replaced here. The component shapes are moved later, by
            ' TransformShapes, when shapesUpdated is false.
            d.lTransform.SetMatrix(m)

        End Sub

        Public Overrides Sub Translate(e As IeEntity, v As Vector2d)

            Dim d As eCrossSection = e
            d.lTransform.SetMatrix(Vector2d.GetTranslated(d.lTransform.Matrix, v))

        End Sub

        Public Overrides Sub Translate(parent As IeEntity, child As IeEntity, v As Vector2d)

            Dim d As eCrossSection = child
            Dim p As eCrossSection = parent
            d.lTransform.SetMatrix(Vector2d.GetTranslated(p.lTransform.Matrix, v))

        End Sub

#End Region

    End Class

#End Region

    ' Display parameters...

    Private lAlignment As Alignment
    ''' <summary>
    ''' Extents of the section in its local coordinates, as reported by the provider.
    ''' TransformShapes reads only the width and height for the alignment offsets.
    ''' </summary>
    Private crossSectionBoundingBox As BoundingBox
    Private lCrossSectionName As String
    ''' <summary>
    ''' An opaque object filled by the provider's GetShapes and passed through unchanged by
    ''' CrossSectionProperties.
    ''' </summary>
    Private lCrossSectionProperties As Object
    Private lCrossSectionProvider As CrossSectionProvider
    Private lCrossSectionProviderID As Integer
    ''' <summary>
    ''' Set by UpdateShapes when the provider lacks the current name. While it is set, the shapes
    ''' from the last successful request stay in use.
    ''' </summary>
    Private lCrossSectionMissing As Boolean
    Private lDisplayName As Boolean
    ''' <summary>
    ''' Clones of the provider's fills, moved in place into drawing coordinates. fills and holes are
    ''' kept apart for hatching and for the geometric property calculations.
    ''' </summary>
    Private fills As IeMeshableShape()
    Protected lHatchAngle As Double
    Protected lHatchPattern As HatchPatternEnum
    Protected lHatchScale As Double
    Private holes As IeMeshableShape()
    ''' <summary>
    ''' Fills followed by holes, in the same order and at the same indices as shapesUntransformed.
    ''' When there are no holes, this is the same array object as fills.
    ''' </summary>
    Private shapes As IeMeshableShape()
    ' Same as 'shapes', but transformations not applied...
    Private shapesUntransformed As IeMeshableShape()
    ''' <summary>
    ''' False whenever the positioned shapes may not match the transform, alignment or section.
    ''' Drawing, AddToPath, closing and property calculation all check it.
    ''' </summary>
    Private shapesUpdated As Boolean
    Private lTransform As TransformProvider

    ' Physical properties...

    Protected lArea As Double
    Protected lAutoCalcProperties As Boolean
    Protected lCentroid As Vector2d
    Protected lCentroidPlastic As Vector2d
    Private lDisplayCentroid As Boolean
    Private lDisplayCentroidPlastic As Boolean
    Private lDisplayProperties As eLinearEntity.PropertyEnum
    Protected lIx As Double
    Protected lIy As Double
    Protected lIz As Double
    ''' <summary>
    ''' False until CalculateGeometricalProperties runs. ClearGeometricalProperties sets it back to
    ''' false on every close, so the lazy getters recompute.
    ''' </summary>
    Private propertiesUpdated As Boolean
    Protected lSx As Double
    Protected lSy As Double
    Protected lZx As Double
    Protected lZy As Double

#Region " Properties"

    Public Property Alignment() As Alignment
        Get
            Return lAlignment
        End Get
        Set(value As Alignment)
            ' Changing the alignment only marks the shapes stale. The offset is applied later by
            ' TransformShapes, on close or on the next draw.
            If Not IsOpen Then
                Throw New Exception("Not open for changes. Call 'Open' method first.")
            End If
            lAlignment = value
            shapesUpdated = False
        End Set
    End Property

    <Units("rad")> _
    Public Property Angle() As Double
        Get
            Return lTransform.Angle
        End Get
        Set(value As Double)
            If Not IsOpen Then
                Throw New Exception("Not open for changes. Call 'Open' method first.")
            End If
            lTransform.Angle = value
        End Set
    End Property

    Public ReadOnly Property CrossSectionMissing() As Boolean
        Get
            Return lCrossSectionMissing
        End Get
    End Property

    ''' <summary>
    ''' Setting a different name reloads the shapes at once. Setting the same name does nothing. If
    ''' the new name is missing from the provider, only the missing flag changes and the old shapes
    ''' remain.
    ''' </summary>
    Public Property CrossSectionName() As String
        Get
            Return lCrossSectionName
        End Get
        Set(value As String)
            If Not IsOpen Then
                Throw New Exception("Not open for editing.")
            End If
            If lCrossSectionName = value Then
                Exit Property
            End If
            shapesUpdated = False
            lCrossSectionName = value
            UpdateShapes(Me)
        End Set
    End Property

    Public ReadOnly Property CrossSectionProperties() As Object
        Get
            Return lCrossSectionProperties
        End Get
    End Property

    ''' <summary>
    ''' Assigning a provider goes through CrossSectionProviderID. The object passed in is not
    ''' stored; the provider registered in CadPanel under its ID is used.
    ''' </summary>
    Public Property CrossSectionProvider() As CrossSectionProvider
        Get
            Return lCrossSectionProvider
        End Get
        Set(value As CrossSectionProvider)
            CrossSectionProviderID = value.ProviderID
        End Set
    End Property

    ''' <summary>
    ''' Looks up the provider by ID in CadPanel. If that provider lacks the current name, the
    ''' provider's default name is used instead. For example, a new entity with an empty name
    ''' switches to the default and loads that shape.
    ''' </summary>
    Public Property CrossSectionProviderID() As Integer
        Get
            Return lCrossSectionProviderID
        End Get
        Set(value As Integer)
            If Not IsOpen Then
                Throw New Exception("Not open for editing.")
            End If
            ' Assigning the current ID again returns before any lookup or reload.
            If lCrossSectionProviderID = value Then
                Exit Property
            End If
            lCrossSectionProviderID = value
            shapesUpdated = False
            lCrossSectionProvider = Me.CadPanel(value)
            If Not lCrossSectionProvider.HasCrossSection(lCrossSectionName) Then
                lCrossSectionName = lCrossSectionProvider.DefaultCrossSectionName
            End If
            UpdateShapes(Me)
        End Set
    End Property

    Public Property DisplayName() As Boolean
        Get
            Return lDisplayName
        End Get
        Set(value As Boolean)
            If Not IsOpen Then
                Throw New Exception("Not open for editing.")
            End If
            lDisplayName = value
        End Set
    End Property

    ''' <summary>
    ''' Example: 6.28 is accepted, while 6.3 and -7.0 are rejected, because their absolute value is
    ''' at least 2π (about 6.2832).
    ''' </summary>
    Public Property HatchAngle() As Double Implements IeHatch.HatchAngle
        Get
            Return lHatchAngle
        End Get
        Set(value As Double)
            If Math.Abs(value) >= 2 * Math.PI Then
                Throw New Exception("Value must greater than between -2*pi and 2*pi.")
            End If
            lHatchAngle = value
        End Set
    End Property

    ''' <summary>
    ''' UpdateShapes overwrites this value with the provider's pattern each time it reloads, so a
    ''' pattern set here lasts only until the next reload.
    ''' </summary>
    Public Property HatchPattern() As HatchPatternEnum
        Get
            Return lHatchPattern
        End Get
        Set(value As HatchPatternEnum)
            lHatchPattern = value
        End Set
    End Property

    Public Property HatchScale() As Double Implements IeHatch.HatchScale
        Get
            Return lHatchScale
        End Get
        Set(value As Double)
            ' Zero and negative scales are rejected. New entities start at 1.0.
            If value <= 0.0# Then
                Throw New Exception("Value must greater than zero.")
            End If
            lHatchScale = value
        End Set
    End Property

    Public Property IsMirrored() As Boolean
        Get
            Return lTransform.IsMirrored
        End Get
        Set(value As Boolean)
            If Not IsOpen Then
                Throw New Exception("Not open for changes. Call 'Open' method first.")
            End If
            lTransform.IsMirrored = value
        End Set
    End Property

    ''' <summary>
    ''' The insertion point is read from the transform's translation. It changes only through the
    ''' transform methods such as Translate, Mirror and Rotate.
    ''' </summary>
    <UnitsProvider("CadPanel", 2)> _
    Public ReadOnly Property Location() As Vector2d
        Get
            Return lTransform.TranslationVector
        End Get
    End Property

    Public Property MetaScale() As Double
        Get
            Return lTransform.Scale
        End Get
        Set(value As Double)
            If Not IsOpen Then
                Throw New Exception("Not open for changes. Call 'Open' method first.")
            End If
            lTransform.Scale = value
        End Set
    End Property

    ''' <summary>
    ''' Exposes the live TransformProvider itself, so changes made through it are changes to this
    ''' entity's placement.
    ''' </summary>
    Public ReadOnly Property Transform() As TransformProvider
        Get
            Return lTransform
        End Get
    End Property

#End Region

#Region " Methods - Members"

    ''' <summary>
    ''' Two sections match when they have the same name, the same provider instance and the same
    ''' location. Angle, mirror, scale and alignment are ignored. Passing an entity that is not an
    ''' eCrossSection makes the CType throw.
    ''' </summary>
    Public Function IsSameShapeAs(e As IeShape) As Boolean Implements IeShape.IsSameShapeAs

        Dim shape As eCrossSection = CType(e, eCrossSection)

        If shape.lCrossSectionName = lCrossSectionName AndAlso _
           shape.lCrossSectionProvider Is lCrossSectionProvider AndAlso _
           shape.Location = Location Then

            Return True
        Else
            Return False
        End If

    End Function

#End Region

    ''' <summary>
    ''' A new entity has no provider: the ID is -1 and the provider is Nothing. UpdateShapes
    ''' therefore exits early and CheckIfValid reports False until a provider is assigned.
    ''' </summary>
    Public Sub New(eLst As EntityList)
        MyBase.New(eLst, eLst.CadPanel.GetEntityClass(GetType(eCrossSection.cCrossSection)))

        ' Initialize fields...

        lAlignment = Alignment.BottomLeft
        ' BottomLeft is the alignment for which TransformShapes applies no offset.
        lCrossSectionName = ""
        lCrossSectionProviderID = -1
        lHatchScale = 1.0#
        lTransform = New TransformProvider()
        lAutoCalcProperties = False
        lCentroid = New Vector2d()
        lCentroidPlastic = New Vector2d()

        ' The grip is created from Location as it stands now, before any provider or shapes exist.
        CreateGrips()

        ' Add event handlers...

        AddHandler lTransform.Validated, AddressOf transform_Validated

    End Sub

    ' Private methods...

    Private Sub transform_Validated(sender As Object, e As EventArgs)
        ' Any validated change to lTransform while the entity is closed throws, so transform edits
        ' must happen between Open and Close.
        If Not IsOpen Then
            Throw New Exception("Not open for editing.")
        End If
        shapesUpdated = False
    End Sub

    ''' <summary>
    ''' Resets every computed section property to zero and marks them stale. The lazy getters then
    ''' recalculate on their next read.
    ''' </summary>
    Private Sub ClearGeometricalProperties()
        lArea = 0.0#
        lCentroid.SetValues(0.0#, 0.0#)
        lCentroidPlastic.SetValues(0.0#, 0.0#)
        lIx = 0.0#
        lIy = 0.0#
        lIz = 0.0#
        lSx = 0.0#
        lSy = 0.0#
        lZx = 0.0#
        lZy = 0.0#
        propertiesUpdated = False
    End Sub

#Region " Methods - IeEntity Implementation - 07_Grips"

    Protected Overrides Sub CreateGrips()

        ' The single grip, with index 0, sits at the insertion point.
        MyBase.lGrips.Clear()

        ' Insertion point grip...
        MyBase.lGrips.Add(New Grip(Me, 0, Location))

        ' Raise event...
        OnGripsCreated(New EventArgs())

    End Sub

#End Region

#Region " Methods - IeEntity Implementation - 09_EditData"

    ''' <summary>
    ''' Gets the location and shapes consistent with <paramref name="Location"/> and <paramref name="Alignment"/> properties.
    ''' </summary>
    Protected Friend Overrides Sub OnClosing()

        ' If properties have not been updated, force it...

        If Not shapesUpdated Then
            ' Shapes are positioned before the base closing logic runs, so the closed entity never
            ' holds stale geometry.
            TransformShapes(Me, True)
        End If

        MyBase.OnClosing()

    End Sub

    Protected Overrides Sub OnClosed(e As ObjectChangedEventArgs)

        ' Properties are cleared on every close. They are recomputed at once only when auto-calc
        ' is on; otherwise the first getter call recomputes them.
        ClearGeometricalProperties()

        If lAutoCalcProperties Then
            CalculateGeometricalProperties()
        End If

        MyBase.OnClosed(e)

    End Sub

#End Region

    ''' <summary>
    ''' Gives the caller clones of the positioned fills and holes, so changes to them do not touch
    ''' the entity. Fills take the entity's fmMaterial, fmPrestrain and fmDebondingRatio custom
    ''' properties. Holes get no material and are marked with fmIsHole. When the section has no
    ''' holes, the caller's holes argument is left as it was.
    ''' </summary>
    Public Shared Sub RequestShapes(cs As eCrossSection, ByRef fills As IeMeshableShape(), ByRef holes As IeMeshableShape())

        ' Fills...
        ReDim fills(cs.fills.Length - 1)
        Dim i As Integer = 0
        Dim nSh As IeMeshableShape
        For Each sh In cs.fills
            nSh = sh.Clone
            nSh.Open()
            nSh("fmMaterial") = cs.CustomProperty("fmMaterial")
            nSh("fmPrestrain") = cs.CustomProperty("fmPrestrain")
            nSh("fmDebondingRatio") = cs.CustomProperty("fmDebondingRatio")
            nSh.Close()
            fills(i) = nSh
            i += 1
        Next

        ' Holes...
        If Not cs.holes Is Nothing Then
            ReDim holes(cs.holes.Length - 1)
            i = 0
            For Each sh In cs.holes
                nSh = sh.Clone
                nSh.Open()
                nSh("fmMaterial") = Nothing
                nSh("fmIsHole") = True
                nSh.Close()
                holes(i) = nSh
                i += 1
            Next
        End If

    End Sub

#Region " Methods - Internal Updates"

    ''' <summary>
    ''' Brings the cloned shapes into drawing coordinates. It does nothing when no shapes exist or
    ''' when they are already current. Pass matchReqd True whenever the shapes may already carry an
    ''' earlier transform.
    ''' </summary>
    Private Shared Sub TransformShapes(cs As eCrossSection, matchReqd As Boolean)

        Dim shapeIndex As Integer

        ' Exit if not defined...

        If cs.shapes Is Nothing Then
            Exit Sub
        End If

        ' Exit if shapes are already for current location and alignment...

        If cs.shapesUpdated Then
            Exit Sub
        End If

        ' Iterate shapes...

        Dim sh As IeMeshableShape
        For Each sh In cs.shapes

            sh.Open()

            ' Obtain original geometry (without transformation, and referring to World CS origin but without 'Location')...
            If matchReqd Then
                ' This copies the original geometry at the same index back into the shape, so the
                ' transform below is applied to the original and not to an already moved shape. It
                ' depends on shapes and shapesUntransformed having the same order.
                sh.EntityClass.Assign(cs.shapesUntransformed(shapeIndex), sh)
            End If

            ' Adjust shape according to 'Alignment'...
            If cs.lAlignment <> Alignment.BottomLeft Then

                ' The offset moves the chosen reference point of the section to the local origin.
                ' Example: with a box 200 wide and 100 high, Center/Center gives (-100, -50) and
                ' Top/Right gives (-200, -100).
                Dim v As New Vector2d

                Select Case cs.lAlignment.H

                    Case HorizontalAlignmentEnum.Left
                        v(0) = 0.0#

                    Case HorizontalAlignmentEnum.Center
                        v(0) = -cs.crossSectionBoundingBox.Width / 2

                    Case HorizontalAlignmentEnum.Right
                        v(0) = -cs.crossSectionBoundingBox.Width

                End Select

                Select Case cs.lAlignment.V

                    Case VerticalAlignmentEnum.Top
                        v(1) = -cs.crossSectionBoundingBox.Height

                    Case VerticalAlignmentEnum.Center
                        v(1) = -cs.crossSectionBoundingBox.Height / 2

                    Case VerticalAlignmentEnum.Bottom
                        v(1) = 0.0#

                End Select

                ' The offset is applied before the transform, so it is in section-local axes and
                ' turns, mirrors and scales along with the section.
                sh.EntityClass.Translate(sh, v)
            End If

            ' Transform component shape geometry to pass from original location to reference...
            sh.EntityClass.Transform(sh, cs.lTransform, False, 1.0#)

            ' Transfer other parameters...
            sh.AutoCalcProperties = cs.lAutoCalcProperties

            sh.Close()

            shapeIndex += 1

        Next

        ' Only reached after every shape has been processed. An exception part way through leaves
        ' the flag false.
        cs.shapesUpdated = True

    End Sub

    ''' <summary>
    ''' Asks the provider for fresh geometry, clones it into fills and holes, keeps the provider's
    ''' arrays as the untransformed originals, and then positions the clones. Every caller in this
    ''' class clears shapesUpdated first; otherwise TransformShapes would return early and leave the
    ''' fresh clones in local coordinates.
    ''' </summary>
    Private Shared Sub UpdateShapes(cs As eCrossSection)

        ' Exit if CrossSectionProvider or CrossSectionName is not defined...

        If cs.lCrossSectionProvider Is Nothing Then
            Exit Sub
        End If

        ' An empty name means no section has been chosen yet, so the current shapes are left
        ' unchanged.
        If cs.lCrossSectionName = "" Then
            Exit Sub
        End If

        ' Check name...

        cs.lCrossSectionMissing = Not cs.lCrossSectionProvider.HasCrossSection(cs.lCrossSectionName)
        ' The missing flag is cleared again as soon as a later lookup finds the name.
        If cs.lCrossSectionMissing Then
            ' Don't change shapes...
            Exit Sub
        End If

        ' Request shape to provider...

        Dim fills As IeMeshableShape() = Nothing
        Dim holes As IeMeshableShape() = Nothing

        ' Besides the fill and hole arrays, GetShapes also fills the local bounding box used for
        ' alignment and the opaque properties object.
        cs.lCrossSectionProvider.GetShapes(cs.lCrossSectionName, cs.EntityList, _
                                     fills, holes, cs.crossSectionBoundingBox, _
                                     cs.lCrossSectionProperties)

        ' Hash properties...

        cs.lHatchAngle = cs.lHatchAngle
        cs.lHatchPattern = cs.lCrossSectionProvider.HatchPattern

        ' Clone fills...

        ReDim cs.fills(fills.Length - 1)
        Dim i As Integer = 0
        Dim shape As IeMeshableShape
        For Each shape In fills
            cs.fills(i) = shape.Clone
            i = i + 1
        Next

        ' Clone holes...

        If holes Is Nothing Then

            ' Without holes, shapes and fills are the same array and the provider's fills act
            ' directly as the originals. For example, with 3 fills both arrays have indices 0 to
            ' 2.
            cs.shapesUntransformed = fills
            cs.shapes = cs.fills
            cs.holes = Nothing

        Else

            ' Clone holes...

            ReDim cs.holes(holes.Length - 1)
            i = 0
            For Each shape In holes
                cs.holes(i) = shape.Clone
                i = i + 1
            Next

            ' Compile non transformed shapes...

            i = 0
            ' With holes, both combined arrays list fills first and then holes. For example, 2
            ' fills and 1 hole give indices 0 and 1 for fills and 2 for the hole, which keeps
            ' TransformShapes' index matching valid.
            ReDim cs.shapesUntransformed(fills.Length + holes.Length - 1)
            For Each shape In fills
                cs.shapesUntransformed(i) = shape
                i = i + 1
            Next
            For Each shape In holes
                cs.shapesUntransformed(i) = shape
                i = i + 1
            Next

            ' Compile transformed shapes...

            i = 0
            ReDim cs.shapes(cs.shapesUntransformed.Length - 1)
            For Each shape In cs.fills
                cs.shapes(i) = shape
                i = i + 1
            Next
            For Each shape In cs.holes
                cs.shapes(i) = shape
                i = i + 1
            Next

        End If

        ' Transform...

        TransformShapes(cs, False)

    End Sub

#End Region

#Region " Methods - IeEntity Implementation"

    ''' <summary>
    ''' Validity depends only on having a provider. An empty or missing section name still counts as
    ''' valid.
    ''' </summary>
    Protected Overrides Function CheckIfValid(Optional ByRef msg As String = "") As Boolean
        Return Not (lCrossSectionProvider Is Nothing)
    End Function

#End Region

#Region " Methods - IeLinear Implementation"

    ''' <summary>
    ''' This getter and the other section-property getters compute all properties together on first
    ''' use after a close, and then return the stored values.
    ''' </summary>
    Public ReadOnly Property Area() As Double Implements IeLinear.Area
        Get
            If Not propertiesUpdated Then
                CalculateGeometricalProperties()
            End If
            Return lArea
        End Get
    End Property

    Public Overridable Property AutoCalcProperties() As Boolean Implements IeLinear.AutoCalcProperties
        Get
            Return lAutoCalcProperties
        End Get
        Set(value As Boolean)
            If Not IsOpen Then
                Throw New Exception("Not open for editing.")
            End If
            ' Setting the current value again returns early, so the shapes are not reopened.
            If value = lAutoCalcProperties Then
                Exit Property
            End If
            lAutoCalcProperties = value
            Dim shape As IeMeshableShape
            ' shapes stays Nothing until a provider and a name have supplied geometry. Shapes that
            ' arrive later take the value in TransformShapes.
            If shapes Is Nothing Then Exit Property
            ' Every existing shape is updated at once. Shapes created later take the flag from
            ' TransformShapes.
            For Each shape In shapes
                shape.Open()
                shape.AutoCalcProperties = value
                shape.Close()
            Next
        End Set
    End Property

    Public ReadOnly Property Centroid() As Vector2d Implements IeLinear.Centroid
        Get
            If Not propertiesUpdated Then
                CalculateGeometricalProperties()
            End If
            ' A clone is returned so that callers cannot change the stored centroid.
            Return lCentroid.Clone()
        End Get
    End Property

    Public ReadOnly Property CentroidPlastic() As Vector2d Implements IeLinear.CentroidPlastic
        Get
            If Not propertiesUpdated Then
                CalculateGeometricalProperties()
            End If
            Return lCentroidPlastic.Clone()
        End Get
    End Property

    Public Property DisplayCentroid() As Boolean Implements IeLinear.DisplayCentroid
        Get
            Return lDisplayCentroid
        End Get
        Set(value As Boolean)
            If Not IsOpen Then
                Throw New Exception("Not open for editing.")
            End If
            lDisplayCentroid = value
        End Set
    End Property

    Public Property DisplayCentroidPlastic() As Boolean Implements IeLinear.DisplayCentroidPlastic
        Get
            Return lDisplayCentroidPlastic
        End Get
        Set(value As Boolean)
            If Not IsOpen Then
                Throw New Exception("Not open for editing.")
            End If
            lDisplayCentroidPlastic = value
        End Set
    End Property

    Public Property DisplayProperties() As eLinearEntity.PropertyEnum Implements IeLinear.DisplayProperties
        Get
            Return lDisplayProperties
        End Get
        Set(value As eLinearEntity.PropertyEnum)
            If Not IsOpen Then
                Throw New Exception("Not open for editing.")
            End If
            lDisplayProperties = value
        End Set
    End Property

    Public ReadOnly Property Ix() As Double Implements IeLinear.Ix
        Get
            If Not propertiesUpdated Then
                CalculateGeometricalProperties()
            End If
            Return lIx
        End Get
    End Property

    Public ReadOnly Property Iy() As Double Implements IeLinear.Iy
        Get
            If Not propertiesUpdated Then
                CalculateGeometricalProperties()
            End If
            Return lIy
        End Get
    End Property

    Public ReadOnly Property Iz() As Double Implements IeLinear.Iz
        Get
            If Not propertiesUpdated Then
                CalculateGeometricalProperties()
            End If
            Return lIz
        End Get
    End Property

    ''' <summary>
    ''' A cross-section has no length in this model, so the value is always 0. Thickness also reads
    ''' 0 and ignores assignments.
    ''' </summary>
    Public ReadOnly Property Length() As Double Implements IeLinear.Length
        Get
            Return 0.0#
        End Get
    End Property

    Public ReadOnly Property Sx() As Double Implements IeLinear.Sx
        Get
            If Not propertiesUpdated Then
                CalculateGeometricalProperties()
            End If
            Return lSx
        End Get
    End Property

    Public ReadOnly Property Sy() As Double Implements IeLinear.Sy
        Get
            If Not propertiesUpdated Then
                CalculateGeometricalProperties()
            End If
            Return lSy
        End Get
    End Property

    Public Overridable Property Thickness() As Double Implements IeLinear.Thickness
        Get
            Return 0.0#
        End Get
        Set(value As Double)
        End Set
    End Property

    Public ReadOnly Property Zx() As Double Implements IeLinear.Zx
        Get
            If Not propertiesUpdated Then
                CalculateGeometricalProperties()
            End If
            Return lZx
        End Get
    End Property

    Public ReadOnly Property Zy() As Double Implements IeLinear.Zy
        Get
            If Not propertiesUpdated Then
                CalculateGeometricalProperties()
            End If
            Return lZy
        End Get
    End Property

    ''' <summary>
    ''' Uses fills and holes as separate inputs to eLinearEntity's calculation, which writes its
    ''' results into the fields passed by reference.
    ''' </summary>
    Public Sub CalculateGeometricalProperties() Implements IeLinear.CalculateGeometricalProperties

        ' Stale shapes are fetched again from the provider here, not just repositioned as drawing
        ' does.
        If Not shapesUpdated Then
            UpdateShapes(Me)
        End If

        eLinearEntity.CalculateGeometricalProperties(fills, holes, lCentroid, 0.0#, lArea, lIx, lIy, lIz, lSx, lSy, lCentroidPlastic, lZx, lZy)

        propertiesUpdated = True

    End Sub

    ''' <summary>
    ''' Declared private, so callers can reach it only through the IeLinear interface. Both it and
    ''' FindMaxFiberDistance delegate to eLinearEntity. FindMaxFiberDistance passes only the fills.
    ''' </summary>
    Private Sub CalculateSplitAreaProperties(axisIndex As Integer, axisOrdinate As Double, ByRef retAreas As Double(), ByRef retCentroids As Double()) Implements IeLinear.CalculateSplitAreaProperties
        eLinearEntity.CalculateSplitAreaProperties(fills, holes, axisIndex, axisOrdinate, retAreas, retCentroids)
    End Sub

    Private Sub FindMaxFiberDistance(referencePoint As Vector2d, ByRef x As Double, ByRef y As Double, ByRef r As Double) Implements IeLinear.FindMaxFiberDistance
        eLinearEntity.FindMaxFiberDistance(fills, referencePoint, x, y, r)
    End Sub

#End Region

#Region " Methods - IeShape Implementation"

    ''' <summary>
    ''' Through IeHatch the pattern can be read but assignments are ignored. Only the public
    ''' HatchPattern property changes it.
    ''' </summary>
    Private Property IeHatch_HatchPattern() As HatchPatternEnum Implements IeHatch.HatchPattern
        Get
            Return lHatchPattern
        End Get
        Set(value As HatchPatternEnum)
        End Set
    End Property

    ''' <summary>
    ''' Always reports False, and the setter ignores the value assigned.
    ''' </summary>
    Public Property IsHollowShape() As Boolean Implements IeShape.IsHollowShape
        Get
            Return False
        End Get
        Set(value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' A point is inside only if some fill contains it and no hole does. With includeOnEdge True, a
    ''' point on a hole's edge counts as inside the hole and so returns False.
    ''' </summary>
    Public Function Contains(point As Vector2d, Optional includeOnEdge As Boolean = True, Optional fuzz As Double = 0.000000000001) As Boolean Implements IeShape.Contains

        Dim retVal As Boolean
        Dim shape As IeShape
        Dim hole As IeShape

        For Each shape In fills
            If shape.Contains(point, includeOnEdge, fuzz) Then
                retVal = True
                Exit For
            End If
        Next

        ' The hole check runs even when no fill contained the point. It can only turn a True
        ' result into False.
        If Not holes Is Nothing Then
            For Each hole In holes
                If hole.Contains(point, includeOnEdge, fuzz) Then
                    Return False
                End If
            Next
        End If

        Return retVal

    End Function

    Public Function ContainsOnEdge(point As Vector2d, Optional fuzz As Double = 0.000000000001) As Boolean Implements IeShape.ContainsOnEdge

        Dim retVal As Boolean
        Dim shape As IeShape

        ' Only fill outlines are tested, so a point on a hole's edge alone returns False.
        For Each shape In fills
            If shape.ContainsOnEdge(point, fuzz) Then
                retVal = True
                Exit For
            End If
        Next

        Return retVal

    End Function

#End Region

End Class
