' Serves as the shared base for drawable entities and holds static helpers that copy, draw,
' select, filter and load them. Assign does a deep copy through the nearest entity class that
' source and destination share. AssignPartial copies only common interface properties. Draw checks
' visibility, no-plot layers and layer overrides, sets up pens, then passes the work to the entity
' class's DrawClassSpecific, disposing the pens on every exit after they are created. The joiners,
' draw-order comparer and handle counter are shared by every instance. The assign helpers open a
' closed destination and close it again, so changes are committed only at that close.
Imports System.Drawing.Drawing2D

Imports MainClassLibrary
Imports MainClassLibrary.IO1

Partial Public MustInherit Class eEntity
    Implements IeEntity

    ''' <summary>
    ''' Holds the panel whose GetEntityClass gives Assign the entity class for a shared ancestor
    ''' type when source and destination types differ.
    ''' </summary>
    Private lCadPanel As CadPanel
    Private customProperties As CustomPropertyCollection
    Private lCustomTag As String
    Private lDisplayHandle As Boolean
    ''' <summary>
    ''' Friend so that list and sorting code outside this class can read and set the entity's draw
    ''' position.
    ''' </summary>
    Friend lDrawOrderIndex As Integer
    ''' <summary>
    ''' The entity class object that Assign uses when the source's runtime type is assignable from
    ''' the destination's type.
    ''' </summary>
    Private lEntityClass As eEntity.cEntity
    ''' <summary>
    ''' Set only together with lHandle and lLayout in SetEntityList, so the three stay consistent.
    ''' </summary>
    Private lEntityList As EntityList
    Private lEntityUIState As EntityUIState
    Protected lGrips As GripList
    Private lGripsVisible As Boolean
    Private lHandle As Long
    Private isCloning As Boolean
    Friend isBeingRemoved As Boolean
    ''' <summary>
    ''' Changed only by the shared Hide and Show methods. Neither one triggers a redraw.
    ''' </summary>
    Private lIsHidden As Boolean
    Private lIsOpen As Boolean
    ''' <summary>
    ''' Read by AssignAndCloseIfValid, which refuses to copy from a source that is not valid after
    ''' closing.
    ''' </summary>
    Private lIsValid As Boolean
    Private lIsSelected As Boolean
    Protected lLayer As Layer
    ''' <summary>
    ''' Copied with MatchTo in Assign only when the destination ends up overriding its layer.
    ''' </summary>
    Private lLayerOverride As LayerOverride
    ''' <summary>
    ''' Not Nothing only while the entity sits in a list whose exact runtime type is
    ''' Layout.LayoutEntityList.
    ''' </summary>
    Private lLayout As Layout
    Private lOverrideLayer As Boolean
    Private lSelectionContext As SelectionContext
    Friend tagSpacialIndex As Integer
    ''' <summary>
    ''' Cleared by AssignAndCloseIfValid when it marks the destination valid without running its own
    ''' validation.
    ''' </summary>
    Private lValidationMessage As String

    ''' <summary>
    ''' Shared by every eEntity instance, unlike the per-entity lHandle.
    ''' </summary>
    Private Shared sharedHandle As Long

    ''' <summary>
    ''' Derived classes report whether the entity is valid and can give the reason back through msg
    ''' by reference.
    ''' </summary>
    Protected MustOverride Function CheckIfValid(Optional ByRef msg As String = "") As Boolean
    ''' <summary>
    ''' Derived classes rebuild lGrips here. RefreshGrips is the shared entry point that calls it.
    ''' </summary>
    Protected MustOverride Sub CreateGrips()

    '------------------------------ Shared eEntity Members ----------------------------------

    '------------- Joiner -----------------------
#Region " Joiner "

    ''' <summary>
    ''' These joiner instances are shared by all entities. Replacing one through its property
    ''' affects every later use.
    ''' </summary>
    Private Shared lCornerJoiner As New CornerJoinerClass
    Private Shared lJoiner As New JoinerClass

    Public Shared Property CornerJoiner() As CornerJoinerClass

        Get
            Return lCornerJoiner
        End Get
        Set(ByVal value As CornerJoinerClass)
            lCornerJoiner = value
        End Set
    End Property

    Public Shared Property Joiner() As JoinerClass

        Get
            Return lJoiner
        End Get
        Set(ByVal value As JoinerClass)
            lJoiner = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' One comparer instance shared by all callers that sort entities by draw order.
    ''' </summary>
    Public Shared DrawOrderComparer As New DrawOrderComparerClass

    Private Shared annoType As Type = GetType(IeAnnotation)

    '---------------------------------------Assign Commands ----------------------------------------


    ' Performs a deep entity assing. It copies the source entity into the destination entity. If 
    ' the destination is open before the method call, it will remain open after the method call, 
    ' and you need to call Close to commit the changes. If the destination entity is closed before 
    ' the method call, it will be closed after the method call, the invalid property of the 
    ' destination will be properly updated and the Changed and Closed events of the destination
    ' will be triggered.
    Public Shared Sub Assign(ByVal source As eEntity, ByVal dest As eEntity)
        Dim sourceClass As eEntity.cEntity
        Dim destClass As eEntity.cEntity
        Dim derived As Boolean
        Dim isOpen As Boolean

        ' Remembers whether the caller already had the destination open. Only a destination opened
        ' here is closed at the end, so a caller's pending edit is never committed early.
        If dest.IsOpen Then
            isOpen = True
        Else
            dest.Open()
        End If

        ' Layer, UI state and display handle are copied straight from the fields, so no property
        ' setter logic on the destination runs for them.
        dest.lLayer = source.lLayer
        dest.lEntityUIState = source.lEntityUIState
        dest.lDisplayHandle = source.lDisplayHandle
        ' OverrideLayer is assigned before the check below so that the check reads the value just
        ' copied. The override details are copied only when overriding is now on.
        dest.OverrideLayer = source.OverrideLayer
        If dest.OverrideLayer Then
            dest.lLayerOverride.MatchTo(source.lLayerOverride)
        End If

        ' Finds the closest type that both entities share. If the source's own type is assignable
        ' from the destination's type, the source's entity class is used. Otherwise the loop walks
        ' up the source's base types, stopping before eEntity. Example: source B derives from A,
        ' destination C derives from A. B is not assignable from C, so the walk reaches A, which
        ' is. The class for A then comes from the panel.
        Dim classType As Type = source.GetType
        Dim destType As Type = dest.GetType
        sourceClass = Nothing
        destClass = dest.EntityClass

        If classType.IsAssignableFrom(destType) Then
            derived = True
            sourceClass = source.lEntityClass
        Else
            classType = classType.BaseType
            ' If the source's direct base is eEntity, the loop ends at once with derived still
            ' False. Only the common fields above are then copied.
            Do Until classType Is GetType(eEntity)
                derived = classType.IsAssignableFrom(destType)
                If derived Then Exit Do
                classType = classType.BaseType
            Loop
            If derived Then
                sourceClass = source.lCadPanel.GetEntityClass(classType)
            End If
        End If

        If derived Then
            ' Custom properties go over only when the destination class allows them, and only
            ' names that the source class's sets mark as assignable. They are copied before the
            ' class-specific Assign, so that Assign can overwrite them.
            If destClass.AllowCustomProperties Then

                If sourceClass.CustomPropertySets.Count > 0 Then

                    For Each cSPset As CustomPropertySet In sourceClass.CustomPropertySets
                        For Each propName As String In cSPset.PropertyNames
                            If cSPset.IsAssignable(propName) Then
                                dest.CustomProperty(propName) = source.CustomProperty(propName)
                            End If
                        Next
                    Next
                End If
            End If

            ' The class-specific copy runs through the shared ancestor's class, so only members
            ' known at that level are copied.
            sourceClass.Assign(source, dest)
        End If

        ' Closing only when this method opened the destination keeps the open/close state the same
        ' as it was on entry.
        If Not isOpen Then
            dest.Close()
        End If
    End Sub

    ' Performs a partial entity assing. It copies only the interface properties of the source
    ' entity into the destination entity. If the destination is open before the method call, it
    ' will remain open after the method call, and you need to call Close to commit the changes. 
    ' If the destination entity is closed before the method call, it will be closed after the 
    ' method call, the invalid property of the destination will be properly updated and the 
    ' Changed and Closed events of the destination will be triggered.
    Public Shared Sub AssignPartial(ByVal source As IeEntity, ByVal dest As IeEntity)
        Dim sourceClass As eEntity.cEntity
        Dim destClass As cEntity
        Dim icom As IcAssignPartialHomogeneous
        Dim srcTyp As Type
        Dim destTyp As Type
        Dim intrTyp As InterfaceEnum

        Dim isOpen As Boolean
        If dest.IsOpen Then
            isOpen = True
        Else
            dest.Open()
        End If

        ' Unlike Assign, this copies through interface properties, so any setter logic on the
        ' destination runs.
        dest.Layer = source.Layer
        dest.EntityUIState = source.EntityUIState
        dest.OverrideLayer = source.OverrideLayer
        If dest.OverrideLayer Then
            dest.LayerOverride.MatchTo(source.LayerOverride)
        End If

        sourceClass = source.EntityClass
        destClass = dest.EntityClass
        ' A homogeneous copy needs both entities to share the very same entity class object and
        ' that class to implement IcAssignPartialHomogeneous. Otherwise this step is skipped and
        ' only the generic copies below apply.
        If sourceClass Is destClass Then
            If GetType(IcAssignPartialHomogeneous).IsAssignableFrom(sourceClass.GetType) Then
                icom = sourceClass
                icom.AssignPartialHomogeneous(source, dest)
            End If
        End If

        ' Unlike Assign, any source property name that also exists in the destination class's sets
        ' is copied, through the default indexer. The IsAssignable flag is not checked here.
        If destClass.AllowCustomProperties Then
            If sourceClass.CustomPropertySets.Count > 0 Then
                For Each cSPset As CustomPropertySet In sourceClass.CustomPropertySets
                    For Each propName As String In cSPset.PropertyNames
                        If destClass.CustomPropertySets.HasProperty(propName) Then
                            dest(propName) = source(propName)
                        End If
                    Next
                Next
            End If
        End If

        srcTyp = source.GetType
        destTyp = dest.GetType
        intrTyp = InterfaceEnum.None

        ' The first interface that both sides implement wins, in the order Annotation, Shape,
        ' Linear. Example: if both are shapes and also linear, only Thickness and HatchPattern are
        ' copied through the Shape branch.
        If GetType(IeAnnotation).IsAssignableFrom(srcTyp) AndAlso GetType(IeAnnotation).IsAssignableFrom(destTyp) Then
            intrTyp = InterfaceEnum.Annotation
        ElseIf GetType(IeShape).IsAssignableFrom(srcTyp) AndAlso GetType(IeShape).IsAssignableFrom(destTyp) Then
            intrTyp = InterfaceEnum.Shape
        ElseIf GetType(IeLinear).IsAssignableFrom(srcTyp) AndAlso GetType(IeLinear).IsAssignableFrom(destTyp) Then
            intrTyp = InterfaceEnum.Linear
        End If

        If intrTyp <> InterfaceEnum.None Then
            AssignPartialInterfaces(source, dest, intrTyp)
        End If

        If Not isOpen Then dest.Close()
    End Sub

    ' Assigns specific interface properties. It is used by the public AssignPartial method for
    ' interfaces that don't have an IcAssignPartialHomogeneous implementation.
    Private Shared Sub AssignPartialInterfaces(ByVal source As IeEntity, ByVal dest As IeEntity,
                                           ByVal interfaceType As InterfaceEnum)
        Dim ann1 As IeAnnotation
        Dim ann2 As IeAnnotation
        Dim line As IeLinear
        Dim line2 As IeLinear
        Dim shape As IeShape
        Dim shape2 As IeShape

        ' When called from AssignPartial, the destination is already open, so this open/close pair
        ' does nothing there.
        Dim isOpen As Boolean = dest.IsOpen
        If Not isOpen Then
            dest.Open()
        End If

        Select Case interfaceType
            Case InterfaceEnum.Annotation
                ' The caller has already checked that both sides implement the interface, so these
                ' implicit conversions from IeEntity succeed.
                ann1 = dest
                ann2 = source
                ann1.TextStyle = ann2.TextStyle
                ann1.Mask = ann2.Mask
            Case InterfaceEnum.Shape
                shape = dest
                shape2 = source
                ' The Shape branch copies thickness and hatch. The Linear branch below copies only
                ' thickness.
                shape.Thickness = shape2.Thickness
                shape.HatchPattern = shape2.HatchPattern
            Case InterfaceEnum.Linear
                line = dest
                line2 = source
                line.Thickness = line2.Thickness
        End Select

        If Not isOpen Then dest.Close()
    End Sub

    ''' <summary>
    ''' Copies a valid source into the destination and finishes the destination as closed and valid.
    ''' It returns False, leaving the destination untouched, when the source fails to close or is
    ''' not valid.
    ''' </summary>
    Friend Shared Function AssignAndCloseIfValid(ByVal source As eEntity, ByVal dest As eEntity) As Boolean
        Dim msg As String = ""
        Dim args As ObjectChangedEventArgs

        If source.lIsOpen Then
            ' Closing the source first runs its validation, so lIsValid below reflects the
            ' source's current state.
            If Not source.Close(msg) Then
                Return False
            End If
        End If
        If Not source.lIsValid Then Return False

        If Not dest.IsOpen Then dest.Open()
        ' The bounding box is copied directly, so the destination does not have to recompute it.
        Box.Assign(source.lBoundingBox, dest.lBoundingBox)
        ' The destination is open at this point, so Assign leaves it open and nothing is committed
        ' yet.
        Assign(source, dest)

        ' The closing sequence is done by hand instead of calling Close. The destination is marked
        ' valid because the source was, without calling its CheckIfValid. Closed is raised before
        ' Changed, and both use the same args.
        dest.OnClosing()
        dest.lIsValid = True
        dest.lValidationMessage = ""
        dest.lIsOpen = False
        args = New ObjectChangedEventArgs(dest)
        dest.OnClosed(args)
        dest.OnChanged(args)
        Return True
    End Function

    Public Shared Sub Draw(ByVal entities As IEnumerable,
                           ByVal args As DrawArgs)

        ' Each item is converted to IeEntity. When the panel's regen monitor reports a cancel, the
        ' loop stops and the remaining entities are not drawn.
        For Each e As IeEntity In entities
            Draw(e, args)
            If e.CadPanel.RegenMonitor.IsMonitoring Then
                If e.CadPanel.RegenMonitor.CheckIfCanceled() Then Exit Sub
            End If
        Next
    End Sub

    'this can be called as a public sub from each entity class DrawClassSpecific to draw
    'referenced entities
    Public Shared Sub Draw(ByVal e As IeEntity,
                           ByVal args As DrawArgs)
        ' The entity is its own layer provider and uses its own UI state. The protected overload
        ' lets a caller pass a different provider whose visibility and layer govern the drawing.
        Draw(e, args, e, e.EntityUIState)
    End Sub

    Protected Friend Shared Sub Draw(ByVal e As IeEntity,
                                     ByVal args As DrawArgs,
                                     ByVal layerProvider As eEntity,
                                     ByVal uiState As EntityUIState)
        Dim overridden As Boolean

        ' Hidden state comes from the provider. In print or metafile output, a no-plot layer on
        ' either the provider or the entity itself suppresses drawing.
        If layerProvider.IsHidden(args.Layout) Then Exit Sub
        If (args.Context And (DrawContextEnum.Print Or
                              DrawContextEnum.Metafile)) > 0 Then
            If layerProvider.Layer.IsNoPlot Then
                Exit Sub
            ElseIf e.Layer.IsNoPlot Then
                Exit Sub
            End If
        End If

        ' A layer override carried in args takes precedence. The layout's overrides are consulted
        ' only when args has none. SuppressDraw returns before any pens are created, so nothing
        ' needs disposing.
        If args.LayerOverride IsNot Nothing Then
            Select Case args.LayerOverride.ApplyLayerOverride(layerProvider, args)
                Case LayerOverrideResultEnum.NotOverridden
                    overridden = False
                Case LayerOverrideResultEnum.Overridden
                    overridden = True
                Case LayerOverrideResultEnum.SuppressDraw
                    Exit Sub
            End Select
        Else
            If args.Layout IsNot Nothing Then
                Select Case args.Layout.LayerOverrides.ApplyLayerOverride(layerProvider, args)
                    Case LayerOverrideResultEnum.NotOverridden
                        overridden = False
                    Case LayerOverrideResultEnum.Overridden
                        overridden = True
                    Case LayerOverrideResultEnum.SuppressDraw
                        Exit Sub
                End Select
            End If
        End If

        ' When an override applied, SetPens is not called here, so the pens already set in args
        ' are kept.
        If Not overridden Then
            SetPens(layerProvider, args, uiState)
        End If

        ' Saved so it can be restored on every exit below, because the metafile path may change
        ' it.
        Dim currentGraphicsContext As GraphicsContextEnum = args.GraphicsContext
        If ((args.Context And DrawContextEnum.Metafile) > 0) Then
            ' In metafile output, a translucent line pen (alpha not 255) is drawn only when the
            ' graphics context includes Bitmap. The context is then forced to Vector Or Bitmap for
            ' this entity. An opaque pen instead lets the entity class refuse through
            ' PrintInContext.
            If args.LinePen.Color.A <> 255 Then
                If (args.GraphicsContext And GraphicsContextEnum.Bitmap) = 0 Then
                    ' Every early exit after the pens were set up disposes them, matching the
                    ' disposal at the normal end.
                    args.FillBrush.Dispose()
                    args.LinePen.Dispose()
                    Exit Sub
                End If

                args.GraphicsContext = (GraphicsContextEnum.Vector Or GraphicsContextEnum.Bitmap)
            ElseIf Not e.EntityClass.PrintInContext(e, args) Then
                args.FillBrush.Dispose()
                args.LinePen.Dispose()
                Exit Sub
            End If

            e.EntityClass.DrawClassSpecific(e, args)
        Else
            ' On screen, a closed entity whose bounding-box diagonal maps to less than 2 ToPCS
            ' units is drawn as a one-unit horizontal stub at its box location. Example: a
            ' diagonal that maps to 1.5 gives a stub. A zero diagonal skips this path and gets the
            ' full draw.
            If Not e.IsOpen Then
                If CType(e.BoundingBox, Box).Diagonal > 0.0# Then
                    If args.TransformPCS.ToPCS(CType(e.BoundingBox, Box).Diagonal) < 2 Then
                        Dim loc As PointF = args.TransformPCS.ToPCS(CType(e.BoundingBox, Box).Location)
                        Dim loc2 As New PointF(loc.X + 1, loc.Y)
                        args.Graphics.DrawLine(args.LinePen, loc, loc2)
                        args.FillBrush.Dispose()
                        args.LinePen.Dispose()
                        args.GraphicsContext = currentGraphicsContext
                        Exit Sub
                    End If
                End If
            End If

            e.EntityClass.DrawClassSpecific(e, args)
        End If
        ' Pens are disposed after each entity's draw, so each Draw call creates its own through
        ' SetPens or the override.
        args.FillBrush.Dispose()
        args.LinePen.Dispose()
        args.GraphicsContext = currentGraphicsContext
    End Sub

    Protected Friend Shared Sub DrawGrips(ByVal e As IeEntity,
                                          ByVal args As DrawArgs)
        ' Grips are not drawn for hidden entities or into metafiles, even when they are marked
        ' visible.
        If e.GripsVisible Then
            If e.IsHidden Then Exit Sub
            If (args.Context And DrawContextEnum.Metafile) > 0 Then Exit Sub

            For Each g As Grip In e.Grips
                Grip.Draw(g, args.Graphics, args.TransformPCS)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds the tolerance from the list's annotation scale, so it grows with that scale.
    ''' </summary>
    Public Shared Function GetEPS(ByVal e As eEntity) As Double
        Return GetEPS(e.EntityList.AnnotationScale)
    End Function

    Public Shared Function GetEPS(ByVal annoScale As Double) As Double
        ' Example: scale 1 gives 0.0001, and scale 50 gives 0.005.
        Return annoScale / 10000.0
    End Function

    Friend Shared Sub Hide(ByVal e As eEntity)
        e.lIsHidden = True
    End Sub

    Friend Shared Sub RefreshGrips(ByVal e As eEntity)
        e.CreateGrips()
    End Sub

    ''' <summary>
    ''' Picks the entity class's Selects overload by selector type, converting s to the matching
    ''' selector subtype. The box selector also passes its crossing flag, and the point selector
    ''' passes its WCS radius. Any other selector type reaches the end and returns False, the
    ''' function's default value.
    ''' </summary>
    Public Shared Function Selects(ByVal e As IeEntity, ByVal s As sSelector) As Boolean
        Dim cEnt As eEntity.cEntity = e.EntityClass

        Select Case s.SelectorType
            Case SelectorTypeEnum.Box
                Dim sb As sWindowBox = s
                Return cEnt.Selects(e, sb, sb.Crossing)
            Case SelectorTypeEnum.Line
                Dim cl As sCrossingLine = s
                Return cEnt.Selects(e, cl.Point0, cl.Point1)
            Case SelectorTypeEnum.Point
                Dim sp As sPickPoint = s
                Return cEnt.Selects(e, sp.PointWCS, sp.RadiusWCS)
        End Select
    End Function

    Friend Shared Sub SetEntityList(ByVal e As eEntity,
                                    ByVal eLst As EntityList,
                                    ByVal newHandle As Long)
        ' Returns early only when both the handle and the list are unchanged. Changing either one
        ' updates all three fields and raises the event.
        If e.lHandle = newHandle AndAlso e.EntityList Is eLst Then Exit Sub

        ' The event args capture the old list and handle before they are overwritten, so handlers
        ' can map the old handle to the new one.
        Dim hArgs As New eEntity.HandleChangedEventArgs(e.lEntityList, e.lHandle)
        e.lHandle = newHandle
        e.lEntityList = eLst
        ' The type check is on the exact type, so only a list whose runtime type is
        ' LayoutEntityList supplies a layout.
        If eLst Is Nothing OrElse eLst.GetType IsNot GetType(Layout.LayoutEntityList) Then
            e.lLayout = Nothing
        Else
            e.lLayout = CType(eLst, Layout.LayoutEntityList).Layout
        End If
        ' Raised after every field is updated, so handlers see the new list, handle and layout.
        e.OnHandleChanged(hArgs)
    End Sub

    Public Shared Sub SetPens(ByVal la As ILayer, ByVal args As DrawArgs)
        Dim pen As Drawing.Pen
        Dim brush As Drawing.Brush
        Dim lpen As Layer.PenTypeEnum
        Dim context As DrawContextEnum = args.Context

        pen = Nothing
        brush = Nothing

        ' For highlight contexts, removing the Highlight bit leaves the flag that picks the pen
        ' type. Example: Highlight Or Selected leaves Selected, so the Selected pen is used. If
        ' the remaining bits match no case, lpen keeps its default value.
        If (context And DrawContextEnum.Highlight) > 0 Then
            Select Case (context Xor DrawContextEnum.Highlight)
                Case DrawContextEnum.Selected
                    lpen = Layer.PenTypeEnum.Selected
                Case DrawContextEnum.SelectedPreview
                    lpen = Layer.PenTypeEnum.SelectedPreview
                Case DrawContextEnum.SelectedTemp
                    lpen = Layer.PenTypeEnum.SelectedTemp
                Case DrawContextEnum.Snap
                    lpen = Layer.PenTypeEnum.Snap
            End Select
            ' Pen and brush always come from the same pen type, so line and fill colors stay
            ' paired.
            pen = Layer.GetPen(la, lpen, args)
            brush = Layer.GetBrush(la, lpen, args)
        Else
            pen = Layer.GetPen(la, Layer.PenTypeEnum.Default, args)
            brush = Layer.GetBrush(la, Layer.PenTypeEnum.Default, args)
        End If

        args.LinePen = pen
        args.FillBrush = brush
    End Sub

    Private Shared Sub SetPens(ByVal e As eEntity, ByVal args As DrawArgs, ByVal uiState As EntityUIState)
        Dim overridden As Boolean
        Dim context As DrawContextEnum = args.Context

        ' Outside highlighting, base pens come from the entity's layer override or from its layer.
        ' Three color overrides are then tried in order: the one in args, the entity class's, and
        ' then the entity's own override colors. Once one applies, the later ones are skipped.
        If (context And DrawContextEnum.Highlight) = 0 Then
            If e.OverrideLayer Then
                SetPens(e.LayerOverride, args)
            Else
                SetPens(e.Layer, args)
            End If

            If Not overridden Then
                If args.LayerColorOverride IsNot Nothing AndAlso
                    args.LayerColorOverride.ApplyLayerColorOverride(args) Then
                    overridden = True
                End If
            End If

            If Not overridden Then
                If e.EntityClass.LayerOverride IsNot Nothing AndAlso
                    e.EntityClass.LayerOverride.ApplyLayerColorOverride(e, args) Then
                    overridden = True
                End If
            End If

            If e.OverrideLayer AndAlso Not overridden Then
                ' Alternate colors replace both line and fill colors when args requests them.
                If args.UseAlternateColors Then
                    args.LinePen.Color = e.LayerOverride.ColorAlternate
                    args.FillBrush.Color = e.LayerOverride.BackColorAlternate
                Else
                    args.LinePen.Color = e.LayerOverride.Color
                    args.FillBrush.Color = e.LayerOverride.BackColor
                End If
            End If
        Else
            ' Highlighted drawing always uses the plain layer pens, even when the entity overrides
            ' its layer.
            SetPens(e.Layer, args)
        End If

        ' UI-state color adjustment runs only when no color override applied. On the highlight
        ' path, it always runs.
        If Not overridden Then
            EntityUIState.AdjustColors(uiState, args)
        End If
    End Sub

    Friend Shared Sub Show(ByVal e As eEntity)
        e.lIsHidden = False
    End Sub

#Region " Filters "

    ''' <summary>
    ''' Keeps the input order. An empty input gives an empty list.
    ''' </summary>
    Public Shared Function FilteredList(ByVal entities As IEnumerable(Of eEntity),
                                        ByVal match As Predicate(Of eEntity)) As MainClassLibrary.List(Of eEntity)
        Dim filteredEnties As New MainClassLibrary.List(Of eEntity)()

        For Each e As eEntity In entities
            If match.Invoke(e) Then filteredEnties.Add(e)
        Next
        Return filteredEnties
    End Function

    ''' <summary>
    ''' Class names are compared with the = operator against each entity class's Name.
    ''' </summary>
    Public Shared Function FilterClassPassed(ByVal entities As IEnumerable(Of eEntity),
                            ByVal filterOption As FilterOptionEnum,
                            ByVal ParamArray classNames As String()) As Boolean

        Select Case filterOption
            Case FilterOptionEnum.TrueForAll
                Dim matchesAll As Boolean
                ' TrueForAll requires every entity's class name to appear in classNames. With no
                ' entities, TrueForAll and TrueForNone return True and TrueForSome returns False; an
                ' unlisted option returns False.
                For Each e As eEntity In entities
                    matchesAll = False
                    For Each className As String In classNames
                        If e.EntityClass.Name = className Then
                            matchesAll = True
                            Exit For
                        End If
                    Next
                    If Not matchesAll Then Return False
                Next
                Return True
            Case FilterOptionEnum.TrueForNone
                For Each e As eEntity In entities
                    For Each className As String In classNames
                        If e.EntityClass.Name = className Then Return False
                    Next
                Next
                Return True
            Case FilterOptionEnum.TrueForSome
                For Each e As eEntity In entities
                    For Each className As String In classNames
                        If e.EntityClass.Name = className Then Return True
                    Next
                Next
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Tests the entity class object, not the entity itself, against the interface. With no
    ''' entities, TrueForAll and TrueForNone return True, TrueForSome returns False, and an unlisted
    ''' option returns False.
    ''' </summary>
    Public Shared Function FilterPassed(ByVal entities As IEnumerable(Of eEntity),
                ByVal filterOption As FilterOptionEnum,
                ByVal [interface] As Type) As Boolean

        Select Case filterOption
            Case FilterOptionEnum.TrueForAll
                For Each e As eEntity In entities
                    Dim matchesAll As Boolean
                    matchesAll = False
                    If [interface].IsAssignableFrom(e.EntityClass.GetType) Then
                        matchesAll = True
                    End If
                    If Not matchesAll Then Return False
                Next
                Return True
            Case FilterOptionEnum.TrueForNone
                For Each e As eEntity In entities
                    If [interface].IsAssignableFrom(e.EntityClass.GetType) Then Return False
                Next
                Return True
            Case FilterOptionEnum.TrueForSome
                For Each e As eEntity In entities
                    If [interface].IsAssignableFrom(e.EntityClass.GetType) Then Return True
                Next
                Return False
        End Select
    End Function

    ''' <summary>
    ''' An entity is added once for each matching name. Example: passing "Line" twice puts each
    ''' matching entity in the result twice.
    ''' </summary>
    Public Shared Function FilteredClassList(ByVal entities As IEnumerable(Of eEntity),
                                              ByVal ParamArray classNames As String()) _
                                              As MainClassLibrary.List(Of eEntity)
        Dim filteredEnties As New MainClassLibrary.List(Of eEntity)()

        For Each e As eEntity In entities
            For Each className As String In classNames
                If e.EntityClass.Name = className Then filteredEnties.Add(e)
            Next
        Next
        Return filteredEnties
    End Function

    Public Shared Function FilteredClassList(ByVal entities As IEnumerable(Of eEntity),
                                              ByVal [interface] As Type) _
                                              As MainClassLibrary.List(Of eEntity)
        Dim filteredEnties As New MainClassLibrary.List(Of eEntity)()

        ' Matches on the entity class's type. Order follows the input.
        For Each e As eEntity In entities
            If [interface].IsAssignableFrom(e.EntityClass.GetType) Then filteredEnties.Add(e)
        Next
        Return filteredEnties
    End Function

    ''' <summary>
    ''' Returns the first match in enumeration order, or Nothing if there is none.
    ''' </summary>
    Public Shared Function FilterClassFirst(ByVal entities As IEnumerable(Of eEntity),
                                          ByVal className As String) As eEntity
        For Each e As eEntity In entities
            If e.EntityClass.Name = className Then Return e
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Same as above, but it matches when the entity class implements the given interface type.
    ''' </summary>
    Public Shared Function FilterClassFirst(ByVal entities As IEnumerable(Of eEntity),
                                            ByVal [interface] As Type) As eEntity
        For Each e As eEntity In entities
            If [interface].IsAssignableFrom(e.EntityClass.GetType) Then Return e
        Next
        Return Nothing
    End Function

    Public Shared Function SupportsOffsetFilter(e As eEntity) As Boolean
        ' An entity supports offset only when it is not locked and its entity class implements
        ' IcOffset.
        If e.IsLocked OrElse Not GetType(IcOffset).IsAssignableFrom(e.EntityClass.GetType) Then Return False
        Return True
    End Function

#End Region

    Public Shared Sub GetDependecies(ByVal e As eEntity, ByRef dependencyList As DependencyList)
        ' The layer name is registered first, under 0. The class-specific dependencies come next,
        ' followed by those from each custom property set.
        dependencyList.AddDependency(0, e.Layer.Name)

        e.EntityClass.GetClassSpecificDependecies(e, dependencyList)

        If e.EntityClass.CustomPropertySets.Count > 0 Then
            For Each cPSet As CustomPropertySet In e.EntityClass.CustomPropertySets
                cPSet.GetClassSpecificDependecies(e, dependencyList)
            Next
        End If
    End Sub

    Public Shared Function Read(ByVal sr As IO1.Rdr,
                                ByVal fileVersion As Version,
                                ByVal ioContext As IOContextEnum,
                                ByRef header As String,
                                ByVal eLst As EntityList,
                                ByRef errLog As String) As eEntity

        Select Case fileVersion
            Case < New Version(1, 0, 1, 0)
                Select Case fileVersion.Revision
                    Case < 20
                        Return Read_1_0_0_19(sr, fileVersion, ioContext, header, eLst, errLog)
                    Case < 23
                        Return Read_1_0_0_20(sr, fileVersion, ioContext, header, eLst, errLog)
                    Case Else
                        Return Read_1_0_0_23(sr, fileVersion, ioContext, header, eLst, errLog)
                End Select
            Case Else
                Return Read_1_0_0_23(sr, fileVersion, ioContext, header, eLst, errLog)
        End Select
    End Function

End Class
