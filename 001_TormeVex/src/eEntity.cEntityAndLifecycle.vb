' Defines the per-class side of a drawing entity (cEntity, one shared object per entity kind) and
' the per-instance state of each entity (eEntity), including visibility, selection, layer and the
' open/close editing cycle. Geometry transforms go through cEntity, which brackets grip operations
' with PreTransform and PostTransform hooks. Edits follow a fixed order: Open, change properties,
' then Close, which validates, checks the size limit, and raises Closed and then Changed. cEntity
' also writes and reads the entity class header, a tagged text block that numbers each class by
' IOIndex and lists its property and custom property names, so entity data can later refer to
' classes by that index.
Imports MainClassLibrary

Partial Public MustInherit Class eEntity
    Implements IeEntity

    Partial Public MustInherit Class cEntity
        Implements IcEntity
        ''' <summary>
        ''' Set once by the constructor; the panel supplies the current layer, command transactors
        ''' and the width used by the size check in Close.
        ''' </summary>
        Private lCadPanel As CadPanel
        ''' <summary>
        ''' Total number of custom property names across all sets of this class, recomputed each
        ''' time WriteEntityClassHeader runs.
        ''' </summary>
        Private lCustomPropertySetCountTotal As Integer
        Private lCustomPropertySets As New CustomPropertySetCollection()
        ''' <summary>
        ''' Protected so subclasses can assign their own transactor before the first
        ''' DoubleClickTransactor read; otherwise it is looked up lazily.
        ''' </summary>
        Protected lDoubleClickTransactor As ItEditorByDoubleClick
        ''' <summary>
        ''' Position of this class in the written or read class header; Write and Read both number
        ''' classes from 0 in header order.
        ''' </summary>
        Private lIOIndex As Integer
        Private lLayerOverride As ILayerColorOverride
        Private lName As String

        MustOverride Sub DrawClassSpecific(ByVal entity As IeEntity, ByVal args As DrawArgs) _
            Implements IcEntity.DrawClassSpecific
        MustOverride Function GetNew(ByVal eLst As EntityList) As eEntity Implements IcEntity.GetNew

        MustOverride ReadOnly Property DrawOrderPriority As DrawOrderPriorityEnum
        MustOverride ReadOnly Property eType As Type
        'NEW
        'if there are other classes having entities as children they 
        'need to overide this method to do something
        Protected Friend Overridable Sub PostTransform(ByVal transformType As TransformTypeEnum, ByVal child As IeEntity,
                                                       Optional ByVal selectedParentGrips As IList(Of Grip) = Nothing)
            ' The grip-validation toggle only applies when no parent grips were selected; every
            ' built-in transform in this class passes none, so they always take this branch.
            If selectedParentGrips Is Nothing Then
                Select Case transformType
                    ' These transforms change grips in ways that are not suspended here, so
                    ' validation stays as it is.
                    Case TransformTypeEnum.Scale, TransformTypeEnum.Mirror, TransformTypeEnum.ByMatrix
                        'do nothing
                    Case TransformTypeEnum.Translate, TransformTypeEnum.Rotate
                        ' Turns validation back on for the child's grip points after PreTransform
                        ' turned it off, so later single-grip edits are checked again.
                        For Each g As Grip In child.Grips
                            g.GrippedPoint.CausesValidation = True
                        Next
                    Case Else
                        ' Any enum value not listed above is rejected rather than silently
                        ' ignored.
                        Throw New Exception
                End Select
            End If
        End Sub
        Protected Friend Overridable Sub PreTransform(ByVal transformType As TransformTypeEnum, ByVal child As IeEntity,
                                                      Optional ByVal selectedParentGrips As IList(Of Grip) = Nothing)
            If selectedParentGrips Is Nothing Then
                Select Case transformType
                    Case TransformTypeEnum.Scale, TransformTypeEnum.Mirror, TransformTypeEnum.ByMatrix
                        'do nothing
                    Case TransformTypeEnum.Translate, TransformTypeEnum.Rotate
                        ' Suspends validation on each grip point while all grips move together, so
                        ' a point is not checked against neighbours that have not moved yet.
                        For Each g As Grip In child.Grips
                            g.GrippedPoint.CausesValidation = False
                        Next
                    Case Else
                        Throw New Exception
                End Select
            End If
        End Sub
        Public Overridable Sub Mirror(ByVal parent As IeEntity, ByVal child As IeEntity,
                                      ByVal point0 As Vector2d, ByVal point1 As Vector2d) Implements IcEntity.Mirror
            PreTransform(TransformTypeEnum.Mirror, child)
            ' Each parent grip is paired with the child grip at the same index, and the pair is
            ' mirrored across the line point0–point1.
            Grip.Mirror(GetGripPairs(parent, child), point0, point1)
            PostTransform(TransformTypeEnum.Mirror, child)
        End Sub
        Public Overridable Sub Rotate(ByVal parent As IeEntity, ByVal child As IeEntity, ByVal centerPoint As Vector2d,
                                      ByVal angle As Double) Implements IcEntity.Rotate
            PreTransform(TransformTypeEnum.Rotate, child)
            Grip.Rotate(GetGripPairs(parent, child), centerPoint, angle, True)
            PostTransform(TransformTypeEnum.Rotate, child)
        End Sub
        Public Overridable Sub Scale(ByVal parent As IeEntity, ByVal child As IeEntity, ByVal basePoint As Vector2d,
                                     ByVal scaleFactor As Double) Implements IcEntity.Scale
            PreTransform(TransformTypeEnum.Scale, child)
            Grip.Scale(GetGripPairs(parent, child), basePoint, scaleFactor)
            PostTransform(TransformTypeEnum.Scale, child)
        End Sub
        Public Overridable Sub Translate(ByVal parent As IeEntity, ByVal child As IeEntity, ByVal v As Vector2d) _
            Implements IcEntity.Translate
            PreTransform(TransformTypeEnum.Translate, child)
            Grip.Translate(GetGripPairs(parent, child), v)
            PostTransform(TransformTypeEnum.Translate, child)
        End Sub
        ''' <summary>
        ''' Single-entity overload: moves the entity's own grips directly without pairing them with
        ''' a parent.
        ''' </summary>
        Public Overridable Sub Translate(ByVal e As IeEntity, ByVal v As Vector2d) Implements IcEntity.Translate
            PreTransform(TransformTypeEnum.Translate, e)
            Grip.Translate(e.Grips, v)
            PostTransform(TransformTypeEnum.Translate, e)
        End Sub
        Public Overridable Sub Transform _
            (ByVal e As IeEntity, ByVal tp As TransformProvider, ByVal inverse As Boolean,
             ByVal annoMetaScale As Double)
            ' The inverse flag picks MatrixInv instead of Matrix; only grips returned by
            ' GetUnconstrainedGrips are moved.
            PreTransform(TransformTypeEnum.ByMatrix, e)
            If inverse Then
                Grip.Transform(GetUnconstrainedGrips(e), tp.MatrixInv)
            Else
                Grip.Transform(GetUnconstrainedGrips(e), tp.Matrix)
            End If
            PostTransform(TransformTypeEnum.ByMatrix, e)
        End Sub
        'NEW
        'turned to public in order to be used in eCustomPropertySet class 
        'function is also in cLine
        Public Shared Function GetGripPairs(ByVal parent As IeEntity, ByVal child As IeEntity) As _
            List(Of KeyValuePair(Of Grip, Grip))
            ' Pairs grips by index: parent grip i maps to child grip i. The child needs at least
            ' as many grips as the parent; extra child grips get no pair.
            Dim l As New List(Of KeyValuePair(Of Grip, Grip))
            For i As Integer = 0 To parent.Grips.Count - 1
                Dim g As Grip = parent.Grips(i)
                l.Add(New KeyValuePair(Of Grip, Grip)(g, child.Grips(i)))
            Next
            Return l
        End Function
        Public Sub ReplaceText(ByVal args As FindTextArgsCollection.FindTextArgs)
            ' Custom property sets are only searched when the class allows them and has at least
            ' one; the class-specific ReplaceTextInternal runs in every case afterwards.
            If Me.AllowCustomProperties AndAlso Me.CustomPropertySets.Count > 0 Then
                Dim tFind As Type = GetType(CustomPropertySet.IFindReplace)
                For Each cps As CustomPropertySet In Me.CustomPropertySets
                    For Each pName As String In cps.PropertyNames
                        ' A set that implements IFindReplace is asked once, on its first property
                        ' name, and Exit For stops further calls for that set. A set with no
                        ' property names is never asked.
                        If tFind.IsAssignableFrom(cps.GetType) Then
                            DirectCast(cps, CustomPropertySet.IFindReplace).ReplaceText(args)
                            Exit For
                        End If
                    Next
                Next
            End If
            ReplaceTextInternal(args)
        End Sub

        Public Function RequestMatches(ByVal e As IeEntity, ByVal c As FindTextArgsCollection) As Boolean
            ' Class-specific matching runs first; custom property sets can only turn a False
            ' result into True, never the reverse.
            Dim returnValue As Boolean = RequestMatchesInternal(e, c)
            If AllowCustomProperties AndAlso CustomPropertySets.Count > 0 Then
                Dim tFind As Type = GetType(CustomPropertySet.IFindReplace)
                For Each cps As CustomPropertySet In CustomPropertySets
                    For Each pName As String In cps.PropertyNames
                        ' Unlike ReplaceText, this check runs once for every property name in the
                        ' set, so an IFindReplace set is asked as many times as it has names.
                        If tFind.IsAssignableFrom(cps.GetType) AndAlso DirectCast(cps, CustomPropertySet.IFindReplace).RequestMatches(e, c) Then
                            returnValue = True
                        End If
                    Next
                Next
            End If
            Return returnValue
        End Function

        ''' <summary>
        ''' Default does nothing; subclasses with searchable text override this and
        ''' RequestMatchesInternal.
        ''' </summary>
        Protected Overridable Sub ReplaceTextInternal(ByVal args As FindTextArgsCollection.FindTextArgs)
        End Sub
        Protected Overridable Function RequestMatchesInternal _
            (ByVal e As IeEntity, ByVal c As FindTextArgsCollection) As Boolean
            Return False
        End Function

        Public Overridable ReadOnly Property AllowAddToBlock As Boolean
            Get
                Return True
            End Get
        End Property
        Public Overridable ReadOnly Property AllowCustomProperties As Boolean
            Get
                Return True
            End Get
        End Property
        Public ReadOnly Property CadPanel As CadPanel Implements IcEntity.CadPanel
            Get
                Return lCadPanel
            End Get
        End Property

        Public ReadOnly Property CustomPropertySets As CustomPropertySetCollection
            Get
                Return lCustomPropertySets
            End Get
        End Property

        Friend Shared Sub ReadEntityClassHeader(ByVal cp As CadPanel, ByVal sr As IO1.Rdr)
            ' The registries are built only on the first header read for this panel; a later
            ' header is skipped up to its closing tag and the first registry stays in use.
            If cp.entityClassHeader_Props Is Nothing Then
                cp.entityClassRegistryByIOIndex = New List(Of cEntity)
                cp.entityClassHeader_Props = New Dictionary(Of cEntity, String())
                cp.entityClassHeader_CustomProps = New Dictionary(Of cEntity, String())
            Else
                sr.ReadUntilTag(">>" & CInt(IO1.TAG.EntityClassHeader).ToString)
                Exit Sub
            End If
            Dim propertyDelimiter As Char = "|"c
            Dim propLine As String = Nothing
            sr.ReadUntilTag("<<" & CInt(IO1.TAG.EntityClassHeader).ToString)
            ' The first line after the opening tag is an assignment such as "Count = 3"; its
            ' right-hand side gives the number of class blocks to read.
            Dim count As Integer = Integer.Parse(Reflection.ParseAssignmentString(sr.ReadBlankLines))
            For i As Integer = 0 To count - 1
                sr.ReadUntilWildCardTag("<<" & CInt(IO1.TAG.EntityClassHeader).ToString & ":*", propLine)
                ' The class tag line has the form "<<tag:ClassName", so the text after the first
                ' colon is the class name.
                Dim arrTxt() As String = propLine.Split(":".ToCharArray)
                Dim className As String = arrTxt(1).Trim
                Dim ec As cEntity = cp.GetEntityClass(className)
                ' An unknown class name stops the whole read, because later entity data refers to
                ' classes by this index.
                If ec Is Nothing Then Throw New Exception("Class name '" & className & "' not defined.")
                ' The class's IOIndex becomes its position in the header, and registry entry i
                ' holds the class with IOIndex i.
                ec.IOIndex = i
                cp.entityClassRegistryByIOIndex.Add(ec)
                'Properties
                propLine = sr.ReadBlankLines
                ' The line is compared whole, so it must match exactly what WriteEntityClassHeader
                ' writes for a class with no property names.
                If propLine <> "Properties = Nothing" Then
                    ' For example "Properties = Width|Height" is stored as {"Width", "Height"} for
                    ' this class.
                    cp.entityClassHeader_Props.Add(ec, Reflection.ParseAssignmentString(propLine).Split(propertyDelimiter))
                End If
                'Custom Properties
                propLine = sr.ReadBlankLines
                If propLine <> "CustomProperties = Nothing" Then
                    cp.entityClassHeader_CustomProps.Add(ec,
                                                         Reflection.ParseAssignmentString(propLine).Split(propertyDelimiter))
                End If
                ' Skips to this class's closing tag, which carries the index written by
                ' WriteEntityClassHeader.
                sr.ReadUntilWildCardTag(">>" & CInt(IO1.TAG.EntityClassHeader).ToString & ":*", propLine)
            Next
            sr.ReadUntilTag(">>" & CInt(IO1.TAG.EntityClassHeader).ToString)
        End Sub

        Friend Shared Sub WriteEntityClassHeader(ByVal classes As ICollection(Of cEntity), ByVal tw As IO.TextWriter)
            tw.WriteLine("<<" & CInt(IO1.TAG.EntityClassHeader).ToString)
            ' The count line is read back by ReadEntityClassHeader to know how many class blocks
            ' follow.
            tw.WriteLine("Count = " & classes.Count.ToString)
            Dim propertyDelimiter As Char = "|"c
            Dim count As Integer
            Dim k As Integer
            Dim ioIndexCounter As Integer
            Dim written As Integer
            For Each ec As cEntity In classes
                Dim propNames() As String = ec.IOPropertyNames
                ' IOIndex follows the order of the collection, starting at 0, matching the index
                ' the reader assigns to the same class.
                ec.IOIndex = ioIndexCounter
                ioIndexCounter += 1
                tw.WriteLine("<<" & CInt(IO1.TAG.EntityClassHeader).ToString & ":" & ec.Name)
                'Properties
                If propNames Is Nothing OrElse propNames.Length = 0 Then
                    tw.WriteLine("Properties = Nothing")
                Else
                    count = propNames.Length
                    tw.Write("Properties = ")
                    k = 0
                    ' Names are joined with "|" and the line ends with a bare line feed after the
                    ' last name. For names {"A", "B"} the output is "Properties = A|B".
                    Do While k < propNames.Length
                        tw.Write(propNames(k))
                        k += 1
                        If k = count Then
                            tw.Write(vbLf)
                        Else
                            tw.Write(propertyDelimiter)
                        End If
                    Loop
                End If
                'Custom Properties
                count = 0
                ' The count is summed across all custom property sets first, so the delimiter
                ' logic below knows which name is the last overall.
                For Each cps As CustomPropertySet In ec.CustomPropertySets
                    count += cps.PropertyNameCount
                Next
                ec.CustomPropertySetCountTotal = count
                If count = 0 Then
                    tw.WriteLine("CustomProperties = Nothing")
                Else
                    tw.Write("CustomProperties = ")
                    written = 0
                    For Each cps As CustomPropertySet In ec.CustomPropertySets
                        k = 0
                        Dim names As ReadOnlyList(Of String) = cps.PropertyNames
                        Do While k < names.Count
                            tw.Write(names(k))
                            written += 1
                            ' The written counter spans all sets, so names from different sets
                            ' share one line. Sets ["X"] and ["Y","Z"] give "CustomProperties =
                            ' X|Y|Z".
                            If written = count Then
                                tw.Write(vbLf)
                            Else
                                tw.Write(propertyDelimiter)
                            End If
                            k += 1
                        Loop
                    Next
                End If
                ' The closing tag for each class carries its IOIndex, which lets the reader skip
                ' to the end of the block.
                tw.WriteLine(">>" & CInt(IO1.TAG.EntityClassHeader).ToString & ":" & ec.IOIndex.ToString)
            Next
            tw.WriteLine(">>" & CInt(IO1.TAG.EntityClassHeader).ToString)
        End Sub

        Protected Friend Overridable Function GetUndoArgs(ByVal e As eEntity) As UndoEntityChangeArgs
            ' By default an undo record keeps a clone of the entity.
            Return New UndoEntityChangeArgsWithClone(e)
        End Function

        ''' <summary>
        ''' Copies the class-specific data of source onto dest; eEntity.Assign has already copied
        ''' the common data.
        ''' </summary>
        Protected Friend MustOverride Sub Assign(ByVal source As eEntity, ByVal dest As eEntity)
        Protected Friend MustOverride Sub CalculateBoundingBox(ByVal e As IeEntity)
        Protected Friend MustOverride Sub GetClassSpecificDependecies(ByVal e As IeEntity, ByRef dependencyList As DependencyList)
        Protected Friend MustOverride Function ReadClassSpecificData(ByVal e As IeEntity, ByVal tr As IO1.Rdr,
                                                                     ByVal fileVersion As Version, ByVal ioContext As IOContextEnum,
                                                                     ByRef errorLog As String) As Boolean
        Protected Friend MustOverride Sub WriteClassSpecificData(ByVal e As IeEntity, ByVal tw As IO.TextWriter, ByVal ioContext As IOContextEnum)

        ''' <summary>
        ''' The property names written and read with each entity of the class; Nothing writes none.
        ''' </summary>
        Protected Friend Overridable ReadOnly Property IOPropertyNames As String()
            Get
                ' Nothing here means the header writes "Properties = Nothing" for the class.
                Return Nothing
            End Get
        End Property

        Protected Shared Function CheckGraphicsContext(ByVal context As GraphicsContextEnum, ByVal flag As GraphicsContextEnum) As Boolean
            ' True when the two flag sets share at least one bit; for example, a context combining
            ' Vector with other flags matches a Vector flag.
            Return (context And flag) <> 0
        End Function

        MustOverride Function Snap(ByVal e As IeEntity, ByVal sc As SnapConstraint) As Boolean Implements IcEntity.Snap
        MustOverride Function Selects(ByVal e As IeEntity, ByVal point As Vector2d, ByVal radius As Double) As _
            Boolean Implements IcEntity.Selects
        MustOverride Function Selects(ByVal e As IeEntity, ByVal b As IBox, ByVal crossing As Boolean) As Boolean _
            Implements IcEntity.Selects
        MustOverride Function Selects(ByVal e As IeEntity, ByVal point0 As Vector2d, ByVal point1 As Vector2d) As _
            Boolean Implements IcEntity.Selects

        Protected Friend Overridable Function Indexes(ByVal e As IeEntity, ByVal b As IBox) As Boolean _
            Implements IcEntity.Indexes
            ' Spatial indexing uses box selection in crossing mode, so an entity is indexed in any
            ' box it touches, not only in boxes that fully contain it.
            Return Selects(e, b, True)
        End Function

        Public Overridable Function PrintInContext(ByVal e As eEntity, ByVal args As DrawArgs) As Boolean
            ' This is true only when the Vector flag is set in the graphics context.
            Return (args.GraphicsContext And GraphicsContextEnum.Vector) > 0
        End Function

        Public Overridable Function DependentOnCustomProperty _
            (ByVal e As IeEntity, ByVal propertyName As String, ByVal item As Object) As Boolean
            ' Only the first set that lists the name is checked. The result is a reference
            ' comparison between the entity's current value and item, so an equal but separate
            ' object gives False.
            If CustomPropertySets.Count = 0 Then Return False
            Dim returnValue As Boolean
            For Each cps As CustomPropertySet In CustomPropertySets
                If cps.PropertyNames.Contains(propertyName) Then
                    returnValue = e(propertyName) Is item
                    Exit For
                End If
            Next
            Return returnValue
        End Function
        Public Overridable Function DependentOnLayer(ByVal e As IeEntity, ByVal layer As Layer) As Boolean
            Return e.Layer Is layer
        End Function
        Public Overridable Function DependentOnTextStyle(ByVal e As IeEntity, ByVal textStyle As TextStyle) As Boolean
            ' Only entities that implement IeTextStyle can depend on a text style; for all others
            ' the result is False.
            Return GetType(IeTextStyle).IsAssignableFrom(e.GetType) AndAlso
                   DirectCast(e, IeTextStyle).TextStyle Is textStyle
        End Function
        Public Overridable Function DependentOnBlock(ByVal e As IeEntity, ByVal bd As BlockDefinition) As Boolean
            ' Only block references depend on a block definition, and only when they point to that
            ' same instance.
            Return GetType(eBlockReference).IsAssignableFrom(e.GetType) AndAlso DirectCast(e, eBlockReference).BlockDefinition Is bd
        End Function

        Public Overridable ReadOnly Property Editor As EntityEditorClassSpecific
            Get
                ' Each read builds a new editor bound to the panel; nothing is cached.
                Return New EntityEditorClassSpecific(CadPanel)
            End Get
        End Property
        Public Property CustomPropertySetCountTotal As Integer
            Get
                Return lCustomPropertySetCountTotal
            End Get
            Private Set(value As Integer)
                lCustomPropertySetCountTotal = value
            End Set
        End Property

        Public Overridable ReadOnly Property DoubleClickTransactor As ItEditorByDoubleClick
            Get
                ' Looked up once from the panel's "ModifyProperties" command and cached; a command
                ' that does not implement ItEditorByDoubleClick makes the cast throw.
                If lDoubleClickTransactor Is Nothing _
                    Then lDoubleClickTransactor = DirectCast(CadPanel.GetCommandTransactor("ModifyProperties"), ItEditorByDoubleClick)
                Return lDoubleClickTransactor
            End Get
        End Property

        Friend Property IOIndex As Integer
            Get
                Return lIOIndex
            End Get
            Set(value As Integer)
                lIOIndex = value
            End Set
        End Property

        Public Overridable ReadOnly Property LayerForNewItem As Layer
            Get
                ' New entities take the panel's current layer unless a subclass overrides this;
                ' the eEntity constructor reads it.
                Return CadPanel.CurrentLayer
            End Get
        End Property

        Public Property LayerOverride As ILayerColorOverride
            Get
                Return lLayerOverride
            End Get
            Set(value As ILayerColorOverride)
                ' Assigning the same reference does nothing.
                If lLayerOverride Is value Then Exit Property
                lLayerOverride = value
            End Set
        End Property

        Public ReadOnly Property Name As String Implements IcEntity.Name
            Get
                Return lName
            End Get
        End Property

        Public Overridable ReadOnly Property NamePlural As String
            Get
                ' Appends "s" to the class name, so "Line" becomes "Lines"; subclasses override
                ' this for irregular plurals.
                Return lName & "s"
            End Get
        End Property

        Public Sub New(ByVal cp As CadPanel, ByVal className As String)
            lName = className
            lCadPanel = cp
        End Sub

    End Class

    ''' <summary>
    ''' Field initializers run before the rest of the constructor body, so this takes the shared
    ''' counter's value from before this constructor increments it.
    ''' </summary>
    Private lBigHandle As Long = sharedHandle
    Protected lBoundingBox As New EntityBoundingBox(Me)
    Private lForceValidation As Boolean = False

    Public ReadOnly Property Handle As Long Implements IeEntity.Handle
        Get
            Return lHandle
        End Get
    End Property

    Public Overridable Property IsHidden As Boolean Implements IeEntity.IsHidden
        Get
            ' Hidden if any one source hides it: the layer is off or frozen, the entity's own flag
            ' is set, the UI state hides entities, or the current layout's override suppresses
            ' drawing of this layer.
            Return Layer.IsOff OrElse
                   Layer.IsFrozen OrElse
                   lIsHidden OrElse
                   EntityUIState.HideEntities OrElse
                   CadPanel.CurrentLayout.LayerOverrides.OverridesLayer _
                       (lLayer, DrawContextEnum.Normal) = LayerOverrideResultEnum.SuppressDraw
        End Get
        Set(value As Boolean)
            lIsHidden = value
        End Set
    End Property
    'NEW
    ''' <summary>
    ''' Returns true if is hidden by Frozen, Off or IsHidden properties of the layer or by EntityUIState.
    ''' Also returns true if custom layer override layer == SuppressDraw
    ''' </summary>
    Public ReadOnly Property IsHidden(ByVal lo As Layout) As Boolean
        Get
            ' Same rules as IsHidden, but the layer override comes from the given layout; passing
            ' Nothing skips the override check.
            Return Layer.IsOff OrElse
                   Layer.IsFrozen OrElse
                   lIsHidden OrElse
                   EntityUIState.HideEntities OrElse
                   (lo IsNot Nothing AndAlso lo.LayerOverrides.OverridesLayer _
                       (lLayer, DrawContextEnum.Normal) = LayerOverrideResultEnum.SuppressDraw)
        End Get
    End Property

    Public Overridable Property IsOpen As Boolean Implements IeEntity.IsOpen
        Get
            Return lIsOpen
        End Get
        Protected Set(value As Boolean)
            lIsOpen = value
        End Set
    End Property

    Public Overridable ReadOnly Property IsLocked As Boolean Implements IeEntity.IsLocked
        Get
            ' A hidden entity always counts as locked, as does one on a locked layer or when the
            ' UI state does not allow geometry edits.
            Return IsHidden OrElse lLayer.IsLocked OrElse Not EntityUIState.AllowEditGeometry
        End Get
    End Property

    Public Overridable ReadOnly Property IsSelectable As Boolean
        Get
            ' The layer-override suppression is checked again here, so it still applies if a
            ' subclass overrides IsHidden without it.
            Return Not IsHidden AndAlso
                   EntityUIState.AllowSelection AndAlso
                   Not CadPanel.CurrentLayout.LayerOverrides.OverridesLayer _
                       (lLayer, DrawContextEnum.Normal) = LayerOverrideResultEnum.SuppressDraw
        End Get
    End Property
    Public ReadOnly Property IsSelected As Boolean Implements IeEntity.IsSelected
        Get
            Return lIsSelected
        End Get
    End Property

    Public ReadOnly Property IsValid As Boolean Implements IeEntity.IsValid
        Get
            Return lIsValid
        End Get
    End Property
    Public Overridable Property Layer As Layer Implements IeEntity.Layer
        Get
            Return lLayer
        End Get
        Set(value As Layer)
            ' Setting the current layer returns before the open check, so it works even on a
            ' closed entity.
            If value Is lLayer Then
                Exit Property
            End If
            If Not IsOpen Then Throw New Exception("Not open for editing.")
            ' The layer must be registered in the panel's dictionary under its name, not merely
            ' have the same name.
            If Not CadPanel.LayerDictionary.ContainsKey(value.Name) Then Throw New Exception("Layer not in dictionary.")
            lLayer = value
            ' If the new layer makes the entity unselectable, it is dropped from the selection
            ' without raising selection events.
            If lIsSelected AndAlso Not IsSelectable Then CadPanel.DeselectEntityWithoutEvent(Me)
        End Set
    End Property
    Public ReadOnly Property LayerOverride As LayerOverride Implements IeEntity.LayerOverride
        Get
            ' Created lazily from the current layer on first read, even when OverrideLayer is
            ' False.
            If lLayerOverride Is Nothing Then lLayerOverride = New LayerOverride(lLayer)
            Return lLayerOverride
        End Get
    End Property
    Public ReadOnly Property Layout As Layout Implements IeEntity.Layout
        Get
            Return lLayout
        End Get
    End Property
    Public Property OverrideLayer As Boolean Implements IeEntity.OverrideLayer
        Get
            Return lOverrideLayer
        End Get
        Set(value As Boolean)
            If Not IsOpen Then Throw New Exception("Not open for editing.")
            If value = lOverrideLayer Then Exit Property
            lOverrideLayer = value
            ' Turning the override on always starts from a fresh copy of the current layer, and
            ' turning it off discards the override, so earlier override settings are lost.
            If lOverrideLayer Then
                lLayerOverride = New LayerOverride(lLayer)
            Else
                lLayerOverride = Nothing
            End If
        End Set
    End Property
    Public ReadOnly Property SelectionContext As SelectionContext
        Get
            Return lSelectionContext
        End Get
    End Property
    Public ReadOnly Property ValidationMessage As String Implements IeEntity.ValidationMessage
        Get
            Return lValidationMessage
        End Get
    End Property

    Public Overridable Function Clone() As eEntity Implements IeEntity.Clone
        Return Clone(Me, Me.EntityList)
    End Function
    Public Shared Function Clone(ByVal e As eEntity, ByVal eLst As EntityList) As eEntity
        ' The class factory creates a blank entity in the target list; isCloning makes any Close
        ' call during Assign return False, so Assign cannot trigger validation or events halfway
        ' through copying.
        Dim returnValue As eEntity = e.EntityClass.GetNew(eLst)
        returnValue.isCloning = True
        eEntity.Assign(e, returnValue)
        returnValue.isCloning = False
        returnValue.OnClosing()
        ' Validity, bounding box and validation message are copied from the source rather than
        ' recomputed, and the clone is marked closed without running Close.
        returnValue.lIsValid = e.lIsValid
        returnValue.BoundingBox.SetValues(e.BoundingBox)
        returnValue.lIsOpen = False
        returnValue.lValidationMessage = e.lValidationMessage
        ' The Closed event args point at the source entity, and no Changed event is raised for the
        ' clone.
        returnValue.OnClosed(New ObjectChangedEventArgs(e))
        Return returnValue
    End Function
    Public Function Close(Optional ByRef msg As String = "") As Boolean Implements IeEntity.Close
        ' Calls made while cloning are ignored; OnClosing runs even when the entity is already
        ' closed, before the open check.
        If isCloning Then Return False
        OnClosing()
        If Not lIsOpen Then Return False 'no need for close event
        lIsValid = CheckIfValid(msg)
        'NEW
        If lIsValid Then
            EntityClass.CalculateBoundingBox(Me)
            ' Size limit: the diagonal divided by the annotation scale must not exceed 100 times
            ' the panel width. With width 800 the limit is 80000, so a diagonal of 90000 at scale
            ' 1 fails.
            If lBoundingBox.Diagonal / lEntityList.AnnotationScale > 10.0 * lCadPanel.Width * 10.0 Then
                ' A failed size check leaves the entity open and sets this message instead of the
                ' one returned by CheckIfValid.
                lValidationMessage = lEntityClass.Name & " entity too big."
                lIsValid = False
                Return False
            End If
        End If
        If lIsValid Then
            ' Only a valid close clears the open flag and message; Closed is raised before
            ' Changed.
            lIsOpen = False
            lValidationMessage = ""
            Dim args = New ObjectChangedEventArgs(Me)
            OnClosed(args)
            OnChanged(args) 'AssociativeArrays depend on this event for this
            Return True
        Else
            ' On failure the entity stays open with the validation message, so the caller can
            ' correct it and call Close again.
            lValidationMessage = msg
        End If
        Return False
    End Function

    Private Sub CustomPropertyObject_Changed(ByVal sender As Object, ByVal e As EventArgs)
        ' While the entity is open, the pending Close will validate the change anyway, so nothing
        ' is done here.
        If lIsOpen Then Exit Sub
        Dim listWasOpen As Boolean = True
        ' Entities with handle 0 skip the list handling. The owning list is opened only if it was
        ' closed, and closed again at the end, so its state is restored.
        If Handle <> 0 Then
            listWasOpen = lEntityList Is Nothing OrElse lEntityList.IsOpen
            If Not listWasOpen Then lEntityList.Open()
        End If
        ' The Open/Close round trip revalidates the entity and raises Closed and Changed, so
        ' dependants see the changed custom property object.
        Open()
        Close()

        If Not listWasOpen Then lEntityList.Close()
    End Sub
    Private Sub CustomPropertyObject_Removed(ByVal sender As Object, ByVal e As EventArgs)
        Dim p As String = customProperties.GetPropName(sender)
        ' The handler is removed before anything else, so a second Removed event from the same
        ' object is not handled again.
        RemoveHandler DirectCast(sender, IReferenceWithRemoveEvents).Removed, AddressOf CustomPropertyObject_Removed
        If p Is Nothing Then Throw New Exception("Null custom property name.")
        Dim listWasOpen As Boolean = True
        If Handle <> 0 Then
            listWasOpen = lEntityList Is Nothing OrElse lEntityList.IsOpen
            If Not listWasOpen Then lEntityList.Open()
        End If
        Dim wasOpen = IsOpen
        If Not wasOpen Then Open()
        ' The removed object is replaced by the class default for that property. The entity is
        ' opened only when needed and closed again afterwards.
        CustomProperty(p) = Me.EntityClass.CustomPropertySets.GetDefaultValue(p)
        If Not wasOpen Then Close()
        If Not listWasOpen Then lEntityList.Close()
    End Sub

    Protected Friend Overridable Sub Deselect() Implements IeEntity.Deselect
        GripsVisible = False
        lIsSelected = False
        lSelectionContext = Nothing
    End Sub

    Protected Overridable Sub Item_Validated(sender As Object, e As ValidatingEventArgs)
        ' Edits to items that are validated must happen between Open and Close; a validation on a
        ' closed entity throws.
        If Not lIsOpen Then Throw New Exception("Not open for editing.")
    End Sub

    Protected Sub New(ByVal eLst As EntityList, ByVal ci As cEntity)
        ' The shared handle counter wraps from Long.MaxValue back to 1, so it never reaches 0 or
        ' goes negative.
        If sharedHandle = Long.MaxValue Then
            sharedHandle = 1
        Else
            sharedHandle += 1
        End If
        ' The layout is set only when the list's exact type is LayoutEntityList; for any other
        ' list, Layout stays Nothing.
        If eLst.GetType Is GetType(Layout.LayoutEntityList) Then lLayout = DirectCast(eLst, Layout.LayoutEntityList).Layout
        Dim cp As CadPanel = eLst.CadPanel
        lEntityList = eLst
        lCadPanel = cp
        lEntityClass = ci
        ' The custom property collection is created only when the class allows custom properties
        ' and defines at least one set.
        If ci.AllowCustomProperties AndAlso ci.CustomPropertySets.Count > 0 _
            Then customProperties = New CustomPropertyCollection(Me)
        lGrips = New GripList(cp)
        ' The class must already be assigned, because LayerForNewItem is read through EntityClass.
        lLayer = EntityClass.LayerForNewItem
        lEntityUIState = cp.CurrentEntityUIState
    End Sub

    Protected Overridable Sub OnChanged(ByVal e As ObjectChangedEventArgs)
        RaiseEvent Changed(Me, e)
    End Sub

    Protected Overridable Sub OnClosed(ByVal e As ObjectChangedEventArgs)
        RaiseEvent Closed(Me, e)
    End Sub

    Protected Friend Overridable Sub OnClosing()
    End Sub

    Protected Overridable Sub OnGripsCreated(ByVal e As EventArgs)
        RaiseEvent GripsCreated(Me, New EventArgs())
    End Sub

    Protected Overridable Sub OnEntityListChanged(ByVal e As EntityListChangedEventArgs)
    End Sub

    Protected Overridable Sub OnHandleChanged(ByVal e As HandleChangedEventArgs)
        RaiseEvent HandleChanged(Me, e)
    End Sub

    Protected Overridable Sub OnOpened(ByVal e As EventArgs)
        RaiseEvent Opened(Me, e)
    End Sub

    Public Overridable Sub Open() Implements IeEntity.Open
        ' Opening is idempotent: Opened is raised only when going from closed to open.
        If lIsOpen Then Exit Sub
        lIsOpen = True
        OnOpened(New EventArgs())
    End Sub

    Protected Friend Overridable Sub [Select](ByVal showGrips As Boolean, ByVal context As SelectionContext) _
        Implements IeEntity.Select
        ' Grips are only turned on here; passing showGrips False does not hide grips that are
        ' already visible.
        If showGrips AndAlso Not lGripsVisible Then GripsVisible = True
        lSelectionContext = context
        lIsSelected = True
    End Sub

    Public Overrides Function ToString() As String
        ' Produces text such as "Line (h12, bh11)", giving the class name followed by both handle
        ' fields.
        Return EntityClass.Name & " (h" & lHandle.ToString & ", bh" & lBigHandle.ToString & ")"
    End Function

End Class
