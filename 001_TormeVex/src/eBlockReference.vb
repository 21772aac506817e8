' Places a shared BlockDefinition into a drawing at a position, rotation, scale and mirroring held
' in a TransformProvider, and hands most geometry work (extents, selection, snapping, indexing,
' boundaries, drawing) to that definition, passing itself so the definition can apply the
' placement. The nested cBlockReference is the per-type behaviour object: each of its methods
' receives an entity, casts it to eBlockReference and works on its private fields. Editing the
' definition or the override flag requires the entity to be open, and the setter keeps event
' subscriptions on the current definition. When the definition closes or its spatial index changes
' while it is closed, the entity list is asked to invalidate this reference. The IeLinear members
' mostly return constants, with the insertion point standing in for the centroid.
Imports MainClassLibrary

Public Class eBlockReference
    Inherits eEntity
    Implements IeBlockReference
    Implements IeLayerColorOverride
    Implements IeLinear

    ''' <summary>
    ''' Assigned only through the BlockDefinition property, so the Closed and SpacialIndexUpdated
    ''' handlers always follow whichever definition is current.
    ''' </summary>
    Private lBlockDefinition As BlockDefinition
    ''' <summary>
    ''' When True, ApplyLayerColorOverride replaces pen and brush colours with those of this
    ''' reference's own layer, or of its layout override.
    ''' </summary>
    Private lOverrideChildLayers As Boolean
    ''' <summary>
    ''' Created once in the constructor and never replaced; Assign copies values into it rather than
    ''' swapping the instance.
    ''' </summary>
    Private lTransform As TransformProvider

    Public ReadOnly Property Transform As TransformProvider Implements IeBlockReference.Transform
        Get
            Return lTransform
        End Get
    End Property

    Public Property BlockDefinition() As BlockDefinition
        Get
            Return lBlockDefinition
        End Get
        Set(ByVal value As BlockDefinition)
            ' Throws unless the entity is open, so callers and Assign must open the destination
            ' first.
            If Not IsOpen Then Throw New Exception("Not open for editing.")
            ' Handlers are removed from the old definition before the swap, so it no longer
            ' invalidates this reference. Reassigning the same definition removes and re-adds
            ' them, leaving one subscription. Setting Nothing leaves none.
            If lBlockDefinition IsNot Nothing Then
                RemoveHandler lBlockDefinition.Closed, AddressOf Definition_Closed
                RemoveHandler lBlockDefinition.entityList.SpacialIndexUpdated, AddressOf DefinitionEntityList_SpacialIndexUpdated
            End If
            lBlockDefinition = value
            If lBlockDefinition IsNot Nothing Then
                AddHandler lBlockDefinition.Closed, AddressOf Definition_Closed
                AddHandler lBlockDefinition.entityList.SpacialIndexUpdated, AddressOf DefinitionEntityList_SpacialIndexUpdated
            End If
        End Set
    End Property

    Public Property OverrideChildLayers() As Boolean
        Get
            Return lOverrideChildLayers
        End Get
        Set(ByVal value As Boolean)
            ' Follows the same open-for-editing rule as BlockDefinition.
            If Not IsOpen Then Throw New Exception("Not open for editing.")
            lOverrideChildLayers = value
        End Set
    End Property

    ''' <summary>
    ''' Pens are created from Layer only if the caller has none yet. With OverrideChildLayers set,
    ''' the colours come from a layout layer override when the layout reports this layer as
    ''' Overridden in the current context; otherwise they come from the layer itself.
    ''' UseAlternateColors picks the alternate pair. EntityUIState adjusts the colours in every
    ''' case, and the result is always True.
    ''' </summary>
    Public Function ApplyLayerColorOverride(args As DrawArgs) As Boolean Implements IeLayerColorOverride.ApplyLayerColorOverride
        If args.LinePen Is Nothing Then SetPens(Layer, args)
        If lOverrideChildLayers Then
            If args.Layout IsNot Nothing AndAlso args.Layout.LayerOverrides.OverridesLayer(lLayer, args.Context) = LayerOverrideResultEnum.Overridden Then
                Dim layOver As LayerOverride
                layOver = args.Layout.LayerOverrides(lLayer)

                If args.UseAlternateColors Then
                    args.LinePen.Color = layOver.ColorAlternate
                    args.FillBrush.Color = layOver.BackColorAlternate
                Else
                    args.LinePen.Color = layOver.Color
                    args.FillBrush.Color = layOver.BackColor
                End If
            Else
                If args.UseAlternateColors Then
                    args.LinePen.Color = lLayer.ColorAlternate
                    args.FillBrush.Color = lLayer.BackColorAlternate
                Else
                    args.LinePen.Color = lLayer.Color
                    args.FillBrush.Color = lLayer.BackColor
                End If
            End If
        End If
        EntityUIState.AdjustColors(EntityUIState, args)
        Return True
    End Function

    ''' <summary>
    ''' A missing definition and an invalid one both fail. The second message includes the
    ''' definition's name, so it can only be built when the definition is set.
    ''' </summary>
    Protected Overrides Function CheckIfValid(Optional ByRef msg As String = "") As Boolean
        If lBlockDefinition Is Nothing Then
            msg = "Block definition not set."
            Return False
        ElseIf Not lBlockDefinition.IsValid Then
            msg = "Block definition '" & lBlockDefinition.Name & "' not valid."
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' A single grip with index 0 is placed at the transform's translation when the grips are
    ''' built.
    ''' </summary>
    Protected Overrides Sub CreateGrips()
        lGrips.Clear()
        lGrips.Add(New Grip(Me, 0, lTransform.TranslationVector))
        MyBase.OnGripsCreated(New EventArgs())
    End Sub

    ''' <summary>
    ''' Once the definition closes after editing, this reference is invalidated so it reflects the
    ''' definition's new contents.
    ''' </summary>
    Private Sub Definition_Closed(sender As Object, e As ObjectChangedEventArgs)
        EntityList.Invalidate(Me, True)
    End Sub

    ''' <summary>
    ''' Index updates that happen while the definition is still open are ignored. The Closed handler
    ''' covers that case when editing ends.
    ''' </summary>
    Private Sub DefinitionEntityList_SpacialIndexUpdated(sender As Object, e As EventArgs)
        If Not lBlockDefinition.IsOpen Then EntityList.Invalidate(Me, True)
    End Sub

    ''' <summary>
    ''' The entity class is found by the cBlockReference type. The transform must exist before
    ''' AddValidationHandlers attaches to it and before CreateGrips reads its translation.
    ''' </summary>
    Public Sub New(eLst As EntityList)
        MyBase.New(eLst, eLst.CadPanel.GetEntityClass(GetType(cBlockReference)))
        lTransform = New TransformProvider
        EntityClass.AddValidationHandlers(Me, lTransform)
        CreateGrips()
    End Sub

#Region "IeLinear"

    ''' <summary>
    ''' The IeLinear members report fixed values: area 1, zero for length, thickness and section
    ''' moduli, and no displayed items. Their setters discard what they are given.
    ''' </summary>
    Public ReadOnly Property Area As Double Implements IeLinear.Area
        Get
            Return 1
        End Get
    End Property

    Public Property AutoCalcProperties As Boolean Implements IeLinear.AutoCalcProperties
        Get
            Return True
        End Get
        Set(value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' Both centroids are the insertion point. CentroidPlastic gives the same value.
    ''' </summary>
    Public ReadOnly Property Centroid As Vector2d Implements IeLinear.Centroid
        Get
            Return Transform.TranslationVector
        End Get
    End Property

    Public ReadOnly Property CentroidPlastic As Vector2d Implements IeLinear.CentroidPlastic
        Get
            Return Transform.TranslationVector
        End Get
    End Property

    Public Property DisplayCentroid As Boolean Implements IeLinear.DisplayCentroid
        Get
            Return False
        End Get
        Set(value As Boolean)
        End Set
    End Property

    Public Property DisplayCentroidPlastic As Boolean Implements IeLinear.DisplayCentroidPlastic
        Get
            Return False
        End Get
        Set(value As Boolean)
        End Set
    End Property

    Public Property DisplayProperties As eLinearEntity.PropertyEnum Implements IeLinear.DisplayProperties
        Get
            Return eLinearEntity.PropertyEnum.None
        End Get
        Set(value As eLinearEntity.PropertyEnum)
        End Set
    End Property

    Public ReadOnly Property Ix As Double Implements IeLinear.Ix
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property Iy As Double Implements IeLinear.Iy
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property Iz As Double Implements IeLinear.Iz
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property Length As Double Implements IeLinear.Length
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property Sx As Double Implements IeLinear.Sx
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property Sy As Double Implements IeLinear.Sy
        Get
            Return 0
        End Get
    End Property

    Public Property Thickness As Double Implements IeLinear.Thickness
        Get
            Return 0
        End Get
        Set(value As Double)
        End Set
    End Property

    Public ReadOnly Property Zx As Double Implements IeLinear.Zx
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property Zy As Double Implements IeLinear.Zy
        Get
            Return 0
        End Get
    End Property

    Public Sub CalculateGeometricalProperties() Implements IeLinear.CalculateGeometricalProperties
    End Sub

    Public Sub CalculateSplitAreaProperties(axisIndex As Integer, axisOrdinate As Double, ByRef retAreas() As Double, ByRef retCentroids() As Double) Implements IeLinear.CalculateSplitAreaProperties
    End Sub

    ''' <summary>
    ''' Returns the axis and straight-line distances from the reference point to the insertion
    ''' point. For example, a translation of (3,4) and a reference of (0,0) give x=3, y=4 and r=5.
    ''' </summary>
    Public Sub FindMaxFiberDistance(referencePoint As Vector2d, ByRef x As Double, ByRef y As Double, ByRef r As Double) Implements IeLinear.FindMaxFiberDistance
        x = Math.Abs(lTransform.TranslationVector(0) - referencePoint(0))
        y = Math.Abs(lTransform.TranslationVector(1) - referencePoint(1))
        r = Math.Sqrt(x ^ 2 + y ^ 2)
    End Sub

#End Region ' IeLinear

#Region "cBlockReference"

    ''' <summary>
    ''' Type-level behaviour shared by all block references. Every member that casts its entity
    ''' argument with DirectCast fails on an entity of another type.
    ''' </summary>
    Public Class cBlockReference
        Inherits eEntity.cEntity
        Implements IcAssignPartialHomogeneous
        Implements IcBoundary
        Implements IcExplode
        Implements IcNestedLayer
        Implements IcRedundant

        Public Overrides ReadOnly Property DrawOrderPriority As DrawOrderPriorityEnum
            Get
                Return DrawOrderPriorityEnum.Block
            End Get
        End Property

        Public Overrides ReadOnly Property Editor As EntityEditorClassSpecific
            Get
                Return New EntityEditorBlockReference(CadPanel)
            End Get
        End Property

        Public Overrides ReadOnly Property DoubleClickTransactor As ItEditorByDoubleClick
            Get
                ' The transactor is looked up by name on first use and cached for later calls.
                If lDoubleClickTransactor Is Nothing Then lDoubleClickTransactor = CadPanel.GetCommandTransactor("BlockDefinitionEdit")
                Return lDoubleClickTransactor
            End Get
        End Property

        Public Overrides ReadOnly Property eType() As System.Type
            Get
                Return GetType(eBlockReference)
            End Get
        End Property

        ''' <summary>
        ''' The definition is copied through the property setter, which hooks the events on dest and
        ''' throws unless dest is open. The flag is copied directly, and the transform values go
        ''' into dest's existing provider.
        ''' </summary>
        Protected Friend Overrides Sub Assign(source As eEntity, dest As eEntity)
            Dim eDest As eBlockReference = DirectCast(dest, eBlockReference)
            Dim eSource As eBlockReference = DirectCast(source, eBlockReference)

            eDest.BlockDefinition = eSource.lBlockDefinition
            eDest.lOverrideChildLayers = eSource.lOverrideChildLayers
            TransformProvider.Assign(eSource.lTransform, eDest.lTransform)
        End Sub

        ''' <summary>
        ''' Only the override flag is copied. The definition and transform of dest are left as they
        ''' are.
        ''' </summary>
        Public Sub AssignPartialHomogeneous(source As eEntity, dest As eEntity) Implements IcAssignPartialHomogeneous.AssignPartialHomogeneous
            Dim eDest As eBlockReference = DirectCast(dest, eBlockReference)
            Dim eSource As eBlockReference = DirectCast(source, eBlockReference)

            eDest.lOverrideChildLayers = eSource.lOverrideChildLayers
        End Sub

        Protected Friend Overrides Sub CalculateBoundingBox(e As IeEntity)
            Dim eBR As eBlockReference = DirectCast(e, eBlockReference)
            ' Extents come from the definition, computed in world coordinates for this reference's
            ' placement. There is no guard for a missing definition.
            Dim bx As BoundingBox = eBR.BlockDefinition.GetExtentsWCS(eBR)
            Box.Assign(bx, eBR.BoundingBox)
        End Sub

        Public Overrides Function DependentOnBlock(e As IeEntity, bd As BlockDefinition) As Boolean
            Dim eBR As eBlockReference = DirectCast(e, eBlockReference)

            ' The base check runs first. The loop then asks each contained entity's own class, so
            ' nested block references recurse into their definitions. The first match returns
            ' True.
            If MyBase.DependentOnBlock(e, bd) Then Return True

            For Each lEnt As eEntity In eBR.BlockDefinition
                If lEnt.EntityClass.DependentOnBlock(lEnt, bd) Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Same recursion as DependentOnBlock, applied to layers.
        ''' </summary>
        Public Overrides Function DependentOnLayer(e As IeEntity, layer As Layer) As Boolean
            Dim eBR As eBlockReference = DirectCast(e, eBlockReference)

            If MyBase.DependentOnLayer(e, layer) Then Return True

            For Each lEnt As eEntity In eBR.BlockDefinition
                If lEnt.EntityClass.DependentOnLayer(lEnt, layer) Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Same recursion, applied to text styles.
        ''' </summary>
        Public Overrides Function DependentOnTextStyle(e As IeEntity, textStyle As TextStyle) As Boolean
            Dim eBR As eBlockReference = DirectCast(e, eBlockReference)

            If MyBase.DependentOnTextStyle(e, textStyle) Then Return True

            For Each lEnt As eEntity In eBR.BlockDefinition
                If lEnt.EntityClass.DependentOnTextStyle(lEnt, textStyle) Then Return True
            Next
            Return False
        End Function

        Public Overrides Sub DrawClassSpecific(e As IeEntity, args As DrawArgs)
            Dim eBR As eBlockReference = DirectCast(e, eBlockReference)
            If eBR.BlockDefinition IsNot Nothing Then
                ' While the definition is open for editing, references to it draw nothing, not
                ' even their labels.
                If Not eBR.BlockDefinition.IsOpen Then
                    eBR.BlockDefinition.Draw(DirectCast(e, eBlockReference), args)

                    ' Handle and tag labels and linear display items are drawn only in the vector
                    ' context.
                    If args.GraphicsContext And GraphicsContextEnum.Vector Then
                        ' The handle label is drawn as "h" followed by the handle, at the
                        ' insertion point, with special characters ignored.
                        If e.DisplayHandle Then _
                            TextStyle.DrawText(eBR, "h" & eBR.Handle.ToString,
                                               CadPanel.TextStyleDictionary.GeometricalProperties,
                                               eBR.lTransform.TranslationVector,
                                               0, args,
                                               MainClassLibrary.TextRenderer.RenderModeEnum.IgnoreSpecialChars)

                        If e.CustomTag <> "" Then _
                            TextStyle.DrawText(e, e.CustomTag, CadPanel.TextStyleDictionary.GeometricalProperties,
                                               eBR.lTransform.TranslationVector, 0, args,
                                               MainClassLibrary.TextRenderer.RenderModeEnum.Default)

                        ' Linear display items are drawn as well. With DisplayProperties fixed at
                        ' None, that call receives nothing enabled from this entity.
                        eLinearEntity.DrawDisplayedItems(DirectCast(e, IeLinear), args)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Builds loose copies of the definition's visible entities in the current entity list,
        ''' placed as this reference places them. Hidden entities are skipped. retEntities must
        ''' already exist, the reference itself is not removed here, and the result is always True.
        ''' </summary>
        Public Function Explode(entity As eEntity, ByRef retEntities As MainClassLibrary.List(Of eEntity)) As Boolean Implements IcExplode.Explode
            Dim e As eBlockReference = DirectCast(entity, eBlockReference)
            Dim blckDef As BlockDefinition = e.BlockDefinition
            Dim transProv As TransformProvider = e.Transform
            Dim byBlockLayer As Layer = CadPanel.LayerDictionary.ByBlockLayer
            ' True only when the ByBlock layer is frozen or off. Only then do clones on that layer
            ' move to the reference's layer, otherwise they stay on ByBlock.
            Dim entLayerByLayer As Boolean = If(byBlockLayer.IsFrozen OrElse byBlockLayer.IsOff, True, False)
            Dim newEnt As eEntity

            For Each blE As eEntity In blckDef
                If blckDef.EntityVisible(blE) Then
                    ' Each clone is opened before its layer and geometry change and closed after,
                    ' matching the open-for-editing rule on entity properties.
                    newEnt = eEntity.Clone(blE, CadPanel.CurrentEntityList)
                    newEnt.EntityUIState = CadPanel.CurrentEntityUIState
                    newEnt.Open()
                    If newEnt.Layer Is byBlockLayer Then
                        If entLayerByLayer Then newEnt.Layer = e.Layer
                    End If
                    ' The source entity's class transforms the clone, which has the same type. The
                    ' last argument is the ratio of annotation scales, so a definition at 2
                    ' exploded into a list at 1 passes 2.
                    blE.EntityClass.Transform(newEnt, transProv, False, blckDef.AnnotationScale / newEnt.EntityList.AnnotationScale)
                    newEnt.Close("")
                    retEntities.Add(newEnt, False)
                End If
            Next
            Return True
        End Function

        Public Function GetAllBoundaries(e As eEntity, sc As SelectionContext) As MainClassLibrary.List(Of BoundarySegment) Implements IcBoundary.GetAllBoundaries
            Dim eBR As eBlockReference = DirectCast(e, eBlockReference)

            ' Without a selection context or a definition, an empty list is returned instead of
            ' delegating.
            If sc Is Nothing OrElse eBR.BlockDefinition Is Nothing Then
                Return New MainClassLibrary.List(Of BoundarySegment)
            Else
                Return eBR.lBlockDefinition.GetAllBoundaries(eBR, sc)
            End If
        End Function

        Public Function GetNestedEntLayer(e As eEntity, sc As SelectionContext, ByRef retLayer As Layer) As Boolean Implements IcNestedLayer.GetNestedEntLayer
            Dim eBR As eBlockReference = DirectCast(e, eBlockReference)
            ' Delegates with no guard for a missing definition.
            Return eBR.lBlockDefinition.GetNestedEntLayer(eBR, sc, retLayer)
        End Function

        ''' <summary>
        ''' Factory used to create new instances of this type for an entity list.
        ''' </summary>
        Public Overrides Function GetNew(eLst As EntityList) As eEntity
            Return New eBlockReference(eLst)
        End Function

        Protected Friend Overrides Function Indexes(e As IeEntity, b As IBox) As Boolean
            Dim eBr As eBlockReference = DirectCast(e, eBlockReference)
            ' Spatial-index membership is decided by the definition for this placement.
            Return eBr.BlockDefinition.Indexes(eBr, b)
        End Function

        Public Function IsRedundant(baseEnt As eEntity, redundantEnt As eEntity, fuzz As Double) As Boolean Implements IcRedundant.IsRedundant
            Dim eB As eBlockReference = DirectCast(baseEnt, eBlockReference)
            Dim eR As eBlockReference = DirectCast(redundantEnt, eBlockReference)

            ' References are equal only when they share the same definition instance and their
            ' transforms match within fuzz. The override flag is not compared.
            If eB.lBlockDefinition IsNot eR.lBlockDefinition Then Return False
            If Not TransformProvider.Eq(eB.lTransform, eR.lTransform, fuzz) Then Return False
            Return True
        End Function

        Public Sub New(cp As CadPanel)
            MyBase.New(cp, "BlockReference")
        End Sub

        Public Overrides Function PrintInContext(e As eEntity, args As DrawArgs) As Boolean
            ' Block references print in every context.
            Return True
        End Function

        Public Overrides Function Selects(e As IeEntity, point0 As Vector2d, point1 As Vector2d) As Boolean
            Dim eBr As eBlockReference = DirectCast(e, eBlockReference)
            ' The three Selects overloads and Snap all delegate to the definition with this
            ' reference, so its contents decide the hits. The selects overloads pass Nothing as
            ' their last argument.
            Return eBr.BlockDefinition.Selects(eBr, point0, point1, Nothing)
        End Function

        Public Overrides Function Selects(e As IeEntity, point As Vector2d, radius As Double) As Boolean
            Dim eBr As eBlockReference = DirectCast(e, eBlockReference)
            Return eBr.BlockDefinition.Selects(eBr, point, radius, Nothing)
        End Function

        Public Overrides Function Selects(e As IeEntity, b As IBox, crossing As Boolean) As Boolean
            Dim eBr As eBlockReference = DirectCast(e, eBlockReference)
            Return eBr.BlockDefinition.Selects(eBr, b, crossing, Nothing)
        End Function

        Public Overrides Function Snap(e As IeEntity, sc As SnapConstraint) As Boolean
            Dim eBr As eBlockReference = DirectCast(e, eBlockReference)
            Return eBr.BlockDefinition.Snap(eBr, sc)
        End Function

#Region "IO"

        ''' <summary>
        ''' Reading and writing walk these names, reaching into the transform by dotted path.
        ''' Because the class-specific read and write below do nothing, a new persisted field has to
        ''' be listed here.
        ''' </summary>
        Private lIOPropertyNames() As String = {"BlockDefinition", "Transform.TranslationVector", "Transform.Angle",
                                                "Transform.Scale", "Transform.IsMirrored", "OverrideChildLayers"}
        Protected Friend Overrides ReadOnly Property IOPropertyNames As String()
            Get
                Return lIOPropertyNames
            End Get
        End Property

        Protected Friend Overrides Sub GetClassSpecificDependecies(e As IeEntity, ByRef dependencyList As DependencyList)
            Dim eBR As eBlockReference = DirectCast(e, eBlockReference)
            ' The definition is recorded with its ToString value at level 2. Then the dependencies
            ' of each contained entity are gathered, so nested definitions are included too.
            dependencyList.AddDependency(2, eBR.BlockDefinition.ToString)
            For Each lEnt As eEntity In eBR.lBlockDefinition
                GetDependecies(lEnt, dependencyList)
            Next
        End Sub

        Protected Friend Overrides Function ReadClassSpecificData(e As IeEntity, tr As IO1.Rdr, fileVersion As Version, ioContext As IOContextEnum, ByRef errorLog As String) As Boolean
            ' Everything handled by property iteration over IOPropertyNames.
            Return True
        End Function

        Protected Friend Overrides Sub WriteClassSpecificData(e As IeEntity, tw As System.IO.TextWriter, ioContext As IOContextEnum)
            ' Everything handled by property iteration over IOPropertyNames.
        End Sub
#End Region ' IO

#Region "Transformations"

        Public Overrides Sub Mirror(parent As IeEntity, child As IeEntity, point0 As Vector2d, point1 As Vector2d)
            Dim eChild As eBlockReference = DirectCast(child, eBlockReference)
            Dim eParent As eBlockReference = DirectCast(parent, eBlockReference)
            ' Mirror, Rotate and Scale build the new matrix from the parent's transform and write
            ' it into the child, replacing whatever transform the child had.
            eChild.Transform.SetMatrix(Vector2d.GetMirrored(eParent.Transform.Matrix, point0, point1))
        End Sub

        Public Overrides Sub Rotate(parent As IeEntity, child As IeEntity, centerPoint As Vector2d, angle As Double)
            Dim eChild As eBlockReference = DirectCast(child, eBlockReference)
            Dim eParent As eBlockReference = DirectCast(parent, eBlockReference)
            eChild.Transform.SetMatrix(Vector2d.GetRotated(eParent.Transform.Matrix, centerPoint, angle))
        End Sub

        Public Overrides Sub Scale(parent As IeEntity, child As IeEntity, basePoint As Vector2d, factor As Double)
            Dim eChild As eBlockReference = DirectCast(child, eBlockReference)
            Dim eParent As eBlockReference = DirectCast(parent, eBlockReference)
            eChild.Transform.SetMatrix(Vector2d.GetScaled(eParent.Transform.Matrix, basePoint, factor))
        End Sub

        Public Overrides Sub Transform(e As IeEntity, tp As TransformProvider, inverse As Boolean, annoMetaScale As Double)
            Dim eBR As eBlockReference = DirectCast(e, eBlockReference)

            Dim m As Matrix
            If inverse Then
                ' tp's matrix, or its inverse, is multiplied on the left of the current matrix.
                ' The result replaces the stored transform, so repeated calls accumulate.
                m = tp.MatrixInv * eBR.lTransform.Matrix
            Else
                m = tp.Matrix * eBR.lTransform.Matrix
            End If
            eBR.Transform.SetMatrix(m)
        End Sub

        Public Overrides Sub Translate(e As IeEntity, v As Vector2d)
            Dim child As eBlockReference = DirectCast(e, eBlockReference)
            ' Translates in place, starting from the entity's own matrix.
            child.Transform.SetMatrix(Vector2d.GetTranslated(child.Transform.Matrix, v))
        End Sub

        Public Overrides Sub Translate(parent As IeEntity, child As IeEntity, v As Vector2d)
            Dim eChild As eBlockReference = DirectCast(child, eBlockReference)
            Dim eParent As eBlockReference = DirectCast(parent, eBlockReference)
            ' Starts from the parent's matrix, so the child ends up at the parent's placement
            ' shifted by v.
            eChild.Transform.SetMatrix(Vector2d.GetTranslated(eParent.Transform.Matrix, v))
        End Sub

#End Region ' Transformations

    End Class

#End Region ' cBlockReference

End Class
