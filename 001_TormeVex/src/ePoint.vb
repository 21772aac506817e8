' Models a point marker with a location, a display size limited to 0.1 to 3, and optional
' coordinate text. The on-screen radius comes from GetPointRadius, scaling size by the list's
' annotation scale. That same radius drives the bounding box, selection and snapping, so the
' pickable area matches the drawn symbol. The IeLinear members return fixed values and ignore
' writes, so a point can stand wherever a linear entity is expected. cPoint holds class-level
' behaviour, such as copying, redundancy by coincident location, and snapping only to the
' insertion point. Property setters throw unless the entity is open for editing.
Imports MainClassLibrary
Imports MainClassLibrary.VectorExtensions
Imports System.Math

Public Class ePoint
    Inherits eEntity
    Implements IeLinear

    ''' <summary>
    ''' When set, the formatted coordinates are drawn beside the marker.
    ''' </summary>
    Private lDisplayLocationText As Boolean
    Private lLocation As New Vector2d
    Private lRadius As Double
    ''' <summary>
    ''' A multiplier on the marker radius; 1 gives the base size.
    ''' </summary>
    Private lSize As Double = 1.0#

    Public Property DisplayLocationText As Boolean
        Get
            Return lDisplayLocationText
        End Get
        Set(value As Boolean)
            If Not IsOpen Then Throw New Exception("Not open for editing.")
            lDisplayLocationText = value
        End Set
    End Property

    <UnitsProvider("CadPanel", CadPanel.UnitsEnum.Length)>
    Public ReadOnly Property Location As Vector2d
        Get
            Return lLocation
        End Get
    End Property

    <NumericValidationAttributes(UseRangeEnum.Both, 0.1, 3, False, False, False)>
    Public Property Size As Double
        Get
            Return lSize
        End Get
        Set(value As Double)
            If Not IsOpen Then Throw New Exception("Not open for editing.")
            ' Both bounds are inclusive, matching the attribute above: 0.1 and 3 are accepted.
            If value > 3.0# OrElse value < 0.1 Then Throw New ArgumentOutOfRangeException("Size must be between 0.1 and 3.")
            lSize = value
        End Set
    End Property

    <UnitsProvider("CadPanel", CadPanel.UnitsEnum.Length)>
    Public Property X As Double
        Get
            Return lLocation(0)
        End Get
        Set(value As Double)
            If Not IsOpen Then Throw New Exception("Not open for editing.")
            ' Writes straight into the shared location vector, which Location also returns.
            lLocation(0) = value
        End Set
    End Property

    <UnitsProvider("CadPanel", CadPanel.UnitsEnum.Length)>
    Public Property Y As Double
        Get
            Return lLocation(1)
        End Get
        Set(value As Double)
            If Not IsOpen Then Throw New Exception("Not open for editing.")
            lLocation(1) = value
        End Set
    End Property

    Protected Overrides Function CheckIfValid(ByRef Optional msg As String = "") As Boolean
        Return True
    End Function

    Protected Overrides Sub CreateGrips()
        lGrips.Clear()
        lGrips.Add(New Grip(Me, 0, lLocation))
        OnGripsCreated(New EventArgs)
    End Sub

    ''' <summary>
    ''' Draws a diagonal cross spanning 1.4 times the radius each way. When the paper-space radius
    ''' exceeds 1, it also draws a filled and outlined circle. Example: pr = 4 gives a cross over an
    ''' 11.2-unit square and a circle of diameter 8. A cloned 0.5-wide pen is used, so the caller's
    ''' LinePen keeps its width; the clone is disposed at the end.
    ''' </summary>
    Public Shared Sub DrawPoint(ByVal location As Vector2d, ByVal args As DrawArgs, ByVal annoScale As Double,
                                Optional size As Double = 1.0#)
        Dim pip As PointF = args.TransformPCS.ToPCS(location)
        Dim pr As Double
        pr = args.TransformPCS.ToPCS(GetPointRadius(annoScale, size))
        Dim pnr As Pen = CType(args.LinePen.Clone, Pen)
        pnr.Width = 0.5
        Dim radius1 As RectangleF = New RectangleF(pip.X - 1.4 * pr, pip.Y - 1.4 * pr, 2.8 * pr, 2.8 * pr)
        Dim radius As RectangleF = New RectangleF(pip.X - pr, pip.Y - pr, 2 * pr, 2 * pr)
        If pr > 1 Then args.Graphics.FillEllipse(args.FillBrush, radius)
        args.Graphics.DrawLine(pnr, radius1.Left, radius1.Top, radius1.Right, radius1.Bottom)
        args.Graphics.DrawLine(pnr, radius1.Left, radius1.Bottom, radius1.Right, radius1.Top)
        If pr > 1 Then args.Graphics.DrawEllipse(pnr, radius)
        pnr.Dispose()

    End Sub

    ''' <summary>
    ''' For example, size 1 at annotation scale 100 gives a radius of 3.5 world units, and size 3 at
    ''' scale 1 gives 0.105.
    ''' </summary>
    Public Shared Function GetPointRadius(ByVal annoScale As Double, size As Double) As Double
        Return size * 0.035 * annoScale
    End Function

    Public Sub New(ByVal eLst As EntityList)
        MyBase.New(eLst, eLst.CadPanel.GetEntityClass(GetType(cPoint)))
        CreateGrips()
    End Sub

#Region "      IELinear Implementation"

    ''' <summary>
    ''' A point reports unit area and its location as both centroids. All section properties are
    ''' zero, and every setter in this region discards its value.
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

    Public ReadOnly Property Centroid As Vector2d Implements IeLinear.Centroid
        Get
            Return lLocation
        End Get
    End Property

    Public ReadOnly Property CentroidPlastic As Vector2d Implements IeLinear.CentroidPlastic
        Get
            Return lLocation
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

    Public Sub CalculateSplitAreaProperties(ByVal axisIndex As Integer, ByVal axisOrdinate As Double, ByRef retAreas() As Double,
                                            ByRef retCentroids() As Double) Implements IeLinear.CalculateSplitAreaProperties

    End Sub

    ''' <summary>
    ''' Gives the absolute axis offsets and the straight-line distance from the reference point.
    ''' Example: location (3, 4) and reference (0, 0) give x = 3, y = 4, r = 5.
    ''' </summary>
    Public Sub FindMaxFiberDistance(ByVal referencePoint As Vector2d, ByRef x As Double, ByRef y As Double, ByRef r As Double) Implements IeLinear.FindMaxFiberDistance

        x = Abs(Me.lLocation(0) - referencePoint(0))
        y = Abs(Me.lLocation(1) - referencePoint(1))
        r = Sqrt(Pow(x, 2) + Pow(y, 2))
    End Sub

#End Region


    Public Class cPoint
        Inherits eEntity.cEntity
        Implements IcAssignPartialHomogeneous
        Implements IcRedundant

        Public Overrides ReadOnly Property DrawOrderPriority As DrawOrderPriorityEnum
            Get
                Return DrawOrderPriorityEnum.Point
            End Get
        End Property

        Public Overrides ReadOnly Property Editor As EntityEditorClassSpecific
            Get
                Return New EntityEditorPoint(CadPanel)
            End Get
        End Property

        Public Overrides ReadOnly Property eType() As Type
            Get
                Return GetType(ePoint)
            End Get
        End Property

        ''' <summary>
        ''' Size and the text flag are copied first via AssignPartialHomogeneous. The location is
        ''' then copied with validation suppressed, so no validation handler runs midway through the
        ''' copy.
        ''' </summary>
        Protected Friend Overrides Sub Assign(ByVal source As eEntity, ByVal dest As eEntity)
            Dim src As ePoint = CType(source, ePoint)
            Dim dst As ePoint = CType(dest, ePoint)
            AssignPartialHomogeneous(source, dest)
            dst.lLocation.CausesValidation = False
            Vector2d.Assign(src.Location, dst.lLocation)
            dst.lLocation.CausesValidation = True
        End Sub

        ''' <summary>
        ''' Copies only appearance settings, never the location, so it can be applied between points
        ''' without moving them.
        ''' </summary>
        Public Sub AssignPartialHomogeneous(source As eEntity, dest As eEntity) Implements IcAssignPartialHomogeneous.AssignPartialHomogeneous
            Dim src As ePoint = CType(source, ePoint)
            Dim dst As ePoint = CType(dest, ePoint)
            dst.lDisplayLocationText = src.lDisplayLocationText
            dst.lSize = src.lSize
        End Sub

        Protected Friend Overrides Sub CalculateBoundingBox(ByVal e As IeEntity)
            Dim ent As ePoint = CType(e, ePoint)
            ' determine boundary relative to the location
            Dim p0 As Vector2d
            Dim p1 As Vector2d
            ' Uses the same radius as drawing, so the extents change with the annotation scale.
            ' Example: location (10, 10), size 1, scale 100 gives radius 3.5 and a box from (6.5,
            ' 6.5) to (13.5, 13.5).
            Dim pointRadius As Double = GetPointRadius(e.EntityList.AnnotationScale, ent.lSize)
            p0 = ent.Location.Clone
            p0(0) -= pointRadius
            p0(1) -= pointRadius

            p1 = ent.Location.Clone
            p1(0) += pointRadius
            p1(1) += pointRadius

            MainClassLibrary.BoundingBox.CalculateExtents(ent.BoundingBox, {p0, p1})
        End Sub

        Public Overrides Sub DrawClassSpecific(ByVal e As IeEntity, ByVal args As DrawArgs)
            Dim ent As ePoint = CType(e, ePoint)

            ' Optional handle and custom-tag labels are drawn at the location before the marker
            ' itself.
            If e.DisplayHandle Then

                TextStyle.DrawText(ent, "h" & ent.Handle.ToString, CadPanel.TextStyleDictionary.GeometricalProperties,
                                    ent.lLocation, 0, args, TextRenderer.RenderModeEnum.IgnoreSpecialChars)
            End If

            If e.CustomTag <> "" Then
                TextStyle.DrawText(e, e.CustomTag, CadPanel.TextStyleDictionary.GeometricalProperties, ent.lLocation,
                                    0, args, TextRenderer.RenderModeEnum.Default)
            End If

            ePoint.DrawPoint(ent.Location, args, e.EntityList.AnnotationScale, ent.Size)

            ' The coordinate text is last and optional. It is formatted with the panel's length
            ' formatting and aligned top-left at the point.
            If Not ent.lDisplayLocationText Then Exit Sub

            Dim tr As New TextRenderer
            tr.Text = ent.CadPanel.LengthFormatTracking.GetFormattedString(ent.lLocation)
            TextRenderer.Draw(tr, args.Graphics, args.TransformPCS.ToPCS(ent.Location), args.LinePen.Color,
                              e.CadPanel.TextStyleDictionary.GeometricalProperties.GetFont(args.TransformPCS,
                                                                                          e.EntityList.AnnotationScale),
                              Alignment.TopLeft, False, False)

        End Sub

        Public Overrides Function GetNew(ByVal eLst As EntityList) As eEntity
            Return New ePoint(eLst)
        End Function

        Public Function IsRedundant(ByVal baseEnt As eEntity, ByVal redundantEnt As eEntity, ByVal fuzz As Double) As Boolean _
            Implements IcRedundant.IsRedundant

            Dim ent As ePoint = CType(baseEnt, ePoint)
            Dim entr As ePoint = CType(redundantEnt, ePoint)

            ' Only location is compared, within fuzz; size and the text flag are ignored.
            Return Vector2d.Eq(ent.lLocation, entr.lLocation, fuzz)
        End Function

        Public Sub New(ByVal cp As CadPanel)
            MyBase.New(cp, "Point")
        End Sub

        Public Overrides Function Selects(ByVal e As IeEntity, ByVal point0 As Vector2d, ByVal point1 As Vector2d) As Boolean
            Dim ent As ePoint = CType(e, ePoint)

            Dim p0 As Vector2d = point0
            Dim p1 As Vector2d = point1
            Dim center As Vector2d = ent.Location
            Dim radius As Double = GetPointRadius(ent.EntityList.AnnotationScale, ent.lSize)
            Dim intersections() As Vector2d = Nothing

            ' Tests the segment against the circle of drawn radius, counting contact at the
            ' segment ends. The reported intersection count must equal 1.
            Return Vector2d.Intersection(p0, p1, center, radius, OnSegmentOptionEnum.IncludingEnds, intersections, 0.000001) = 1
        End Function

        Public Overrides Function Selects(ByVal e As IeEntity, ByVal point As Vector2d, ByVal radius As Double) As Boolean
            Dim ent As ePoint = CType(e, ePoint)

            ' Hit when the pick point is within radius of the centre, or otherwise within radius
            ' of the drawn circle's outline.
            If Vector2d.Distance(point, ent.Location) <= radius Then Return True

            Return Vector2d.OnCircle(point, ent.Location, GetPointRadius(e.EntityList.AnnotationScale, ent.lSize), Nothing, radius)
        End Function

        Public Overrides Function Selects(ByVal e As IeEntity, ByVal b As IBox, ByVal crossing As Boolean) As Boolean
            Dim ent As ePoint = CType(e, ePoint)
            ' First checks the location alone. If that fails, it tests the drawn circle against
            ' the box with the same crossing rule.
            If Box.Contains(b, crossing, {ent.Location}) Then Return True

            Return Box.Contains(b, ent.Location, GetPointRadius(e.EntityList.AnnotationScale, ent.lSize), crossing)

        End Function

        ''' <summary>
        ''' Refuses while open for editing. The cursor must be within PickRadius of the centre or of
        ''' the drawn circle. Only the Insertion flag yields a SnapSet, at the location itself, yet
        ''' True is returned on any hit.
        ''' </summary>
        Public Overrides Function Snap(ByVal e As IeEntity, ByVal sc As SnapConstraint) As Boolean
            If e.IsOpen Then Return False

            Dim pt As Vector2d
            Dim ent As ePoint = CType(e, ePoint)

            Dim pnts() As Vector2d = Nothing
            Dim closest As Vector2d = Nothing

            If Vector2d.Distance(sc.PointToConstrain, ent.Location) > sc.PickRadius Then
                If Not Vector2d.OnCircle(sc.PointToConstrain, ent.Location, GetPointRadius(e.EntityList.AnnotationScale, ent.lSize), closest, sc.PickRadius) Then Return False
            End If

            pt = sc.PointToConstrain.Clone

            If sc.FlagsList.Contains(SnapFlagsEnum.Insertion) Then
                Vector2d.Assign(ent.Location, pt)
                sc.SnapSets.Add(New SnapSet(sc, SnapFlagsEnum.Insertion, pt, ent))
            End If

            Return True

        End Function

        Protected Friend Overrides ReadOnly Property IOPropertyNames() As String()
            Get
                Return lIOPropertyNames
            End Get
        End Property
        ''' <summary>
        ''' These three properties are handled by the generic property IO; the class-specific read
        ''' and write add nothing.
        ''' </summary>
        Private lIOPropertyNames() As String = {NameOf(Location), NameOf(Size), NameOf(DisplayLocationText)}

        Protected Friend Overrides Sub GetClassSpecificDependecies(ByVal e As IeEntity, ByRef dependencyList As DependencyList)
        End Sub

        Protected Friend Overrides Function ReadClassSpecificData(ByVal e As IeEntity, ByVal tr As IO1.Rdr, ByVal fileVersion As Version,
                                                                ByVal ioContext As IOContextEnum, ByRef errorLog As String) As Boolean
            Return True
        End Function

        Protected Friend Overrides Sub WriteClassSpecificData(ByVal e As IeEntity, ByVal tw As IO.TextWriter,
                                                              ByVal ioContext As IOContextEnum)
        End Sub

    End Class
End Class
