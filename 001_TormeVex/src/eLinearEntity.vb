' Holds and computes section properties (area, length, centroid, second moments, elastic and
' plastic section moduli) for entities whose geometry comes from subclasses. The getters compute
' lazily: when propertiesUpdated is False they call CalculateGeometricalProperties, which runs the
' subclass's CalculateGeometricalPropertiesInternal and marks the cache fresh. OnClosed clears the
' cache after an edit, and recomputes at once only when AutoCalcProperties is set. The shared
' routines combine many IeLinear parts into one composite section with holes subtracted. They find
' the plastic centroid with a bracketed Newton search over the area split of each part. The
' drawing and text helpers read the cached values through the IeLinear interface.
Imports MainClassLibrary

Public MustInherit Class eLinearEntity
    Inherits eEntity
    Implements IeLinear

#Region " Constructors"
    ''' <summary>
    ''' Copies the cached area, second moments, length, thickness, centroid and display settings
    ''' from source to dest; Sx, Sy, Zx, Zy, the plastic centroid and propertiesUpdated are not
    ''' touched, so dest keeps its own values for those.
    ''' </summary>
    Public Shared Sub Assign(ByVal source As eLinearEntity, ByVal dest As eLinearEntity)
        Vector2d.Assign(source.lCentroid, dest.lCentroid)
        dest.lArea = source.lArea
        dest.lIx = source.lIx
        dest.lIy = source.lIy
        dest.lIz = source.lIz
        dest.lLength = source.lLength
        dest.lThickness = source.lThickness
        dest.lDisplayCentroid = source.lDisplayCentroid
        dest.lDisplayCentroidPlastic = source.lDisplayCentroidPlastic
        dest.lDisplayProperties = source.lDisplayProperties
    End Sub

    Public Sub New(ByVal eLst As EntityList, ByVal ci As eEntity.cEntity)
        MyBase.New(eLst, ci)
    End Sub

#End Region

#Region " Internal"
    ''' <summary>
    ''' Cached results of the last calculation; they are meaningful only while propertiesUpdated is
    ''' True and are zeroed by ClearGeometricalProperties.
    ''' </summary>
    Protected lArea As Double
    ''' <summary>
    ''' When True, OnClosed recomputes the properties right after clearing them instead of leaving
    ''' the work to the first getter.
    ''' </summary>
    Protected lAutoCalcProperties As Boolean = False
    Protected lCentroid As New Vector2d
    Protected lCentroidPlastic As New Vector2d
    Private lDisplayCentroid As Boolean
    Private lDisplayCentroidPlastic As Boolean
    Private lDisplayProperties As PropertyEnum
    Protected lIx As Double
    Protected lIy As Double
    Protected lIz As Double
    Protected lLength As Double
    ''' <summary>
    ''' Cache flag checked by the property getters below; it is set only after a calculation on a
    ''' valid entity and reset when the entity is closed.
    ''' </summary>
    Protected propertiesUpdated As Boolean
    Protected lSx As Double
    Protected lSy As Double
    Protected lThickness As Double
    Protected lZx As Double
    Protected lZy As Double

    Private Const padChars As Integer = 20

    ''' <summary>
    ''' The getters return whatever the protected fields hold after this runs, so an override must
    ''' set them; it is reached only through CalculateGeometricalProperties, which has already
    ''' checked IsValid.
    ''' </summary>
    Protected MustOverride Sub CalculateGeometricalPropertiesInternal()

    ''' <summary>
    ''' Per-entity contract used by the shared aggregator: write this entity's area on each side of
    ''' the line at axisOrdinate (axis 0 splits on x, axis 1 on y) into retAreas, and side centroid
    ''' values into retCentroids when that array is not Nothing; the aggregator passes Nothing when
    ''' it needs only areas.
    ''' </summary>
    Protected MustOverride Sub CalculateSplitAreaProperties(ByVal axisIndex As Integer, ByVal axisOrdinate As Double,
                                                            ByRef retAreas() As Double, ByRef retCentroids() As Double) _
        Implements IeLinear.CalculateSplitAreaProperties

    ''' <summary>
    ''' Reports this entity's largest distances from referencePoint through x, y and r; the shared
    ''' overload keeps the maximum of each over all fills.
    ''' </summary>
    Protected MustOverride Sub FindMaxFiberDistance(ByVal referencePoint As Vector2d, ByRef x As Double, ByRef y As Double,
                                                    ByRef r As Double) Implements IeLinear.FindMaxFiberDistance

    ''' <summary>
    ''' On an invalid entity this returns without setting propertiesUpdated, so each later getter
    ''' call tries again and returns whatever the fields already hold, which is zero after a clear.
    ''' </summary>
    Public Sub CalculateGeometricalProperties() Implements IeLinear.CalculateGeometricalProperties
        If Not IsValid Then Return
        CalculateGeometricalPropertiesInternal()

        propertiesUpdated = True
    End Sub

    ''' <summary>
    ''' Called from OnClosed so that edits made while open invalidate the cache; resetting
    ''' propertiesUpdated makes the next getter recompute.
    ''' </summary>
    Private Sub ClearGeometricalProperties()
        lArea = 0
        lCentroid.SetValues(0, 0)
        lCentroidPlastic.SetValues(0, 0)
        lIx = 0
        lIy = 0
        lIz = 0
        lSx = 0
        lSy = 0
        lZx = 0
        lZy = 0
        lLength = 0
        propertiesUpdated = False
    End Sub

    ''' <summary>
    ''' Draws the overlays for any IeLinear: a centroid marker, a plastic centroid marker, and a
    ''' block of property text anchored top-left at the centroid.
    ''' </summary>
    Public Shared Sub DrawDisplayedItems(ByVal e As IeLinear, ByVal args As DrawArgs)
        If e.DisplayCentroid Then
            ePoint.DrawPoint(e.Centroid, args, e.EntityList.AnnotationScale, 0.2)
        End If

        ' CalculatePlasticSectionModuli sets Zx or Zy to -1 when its search fails, and both are 0
        ' on a cleared cache, so the plastic marker is drawn only when both moduli were found.
        If e.DisplayCentroidPlastic AndAlso e.Zx > 0 AndAlso e.Zy > 0 Then
            ePoint.DrawPoint(e.CentroidPlastic, args, e.EntityList.AnnotationScale, 0.2)
        End If

        ' DisplayProperties is a flag set, so any nonzero combination counts as True here and None
        ' skips the text.
        If e.DisplayProperties Then
            ' The text is skipped when a unit length maps to 0.1 or less under the page transform,
            ' so the label is left off when the drawing is scaled that small.
            If args.TransformPCS.ToPCS(1) > 0.1 Then
                Dim r As New TextRenderer
                r.Text = GetPropertiesText(e)


                TextRenderer.Draw(r, args.Graphics,
                         args.TransformPCS.ToPCS(e.Centroid),
                         args.LinePen.Color,
                         e.CadPanel.TextStyleDictionary.GeometricalProperties.GetFont(args.TransformPCS, e.EntityList.AnnotationScale),
                         Alignment.TopLeft, True, False)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Combines fills minus holes into one section. Area, length and first moments are summed about
    ''' the origin, and each part's Ix and Iy are moved to the origin with the parallel axis term (I
    ''' + A·d²) before summing; holes subtract those terms. Dividing by the net area gives the
    ''' centroid, and subtracting A·ȳ² and A·x̄² moves the totals back to the composite centroid.
    ''' </summary>
    Public Shared Sub CalculateGeometricalProperties(ByVal fills As IEnumerable,
                                                     ByVal holes As IEnumerable,
                                                     ByRef retCentroid As Vector2d,
                                                     ByRef retLength As Double,
                                                     ByRef retArea As Double,
                                                     ByRef retIx As Double,
                                                     ByRef retIy As Double,
                                                     ByRef retIz As Double,
                                                     ByRef retSx As Double,
                                                     ByRef retSy As Double,
                                                     ByRef retPlasticCentroid As Vector2d,
                                                     ByRef retZx As Double,
                                                     ByRef retZy As Double)

        retCentroid.SetValues(0, 0)
        retLength = 0
        retArea = 0
        retIx = 0
        retIy = 0
        retIz = 0
        retSx = 0
        retSy = 0


        Dim pt As IeLinear
        Dim h As IeLinear

        For Each pt In fills
            retArea += pt.Area
            retLength += pt.Length

            retCentroid(0) += pt.Centroid(0) * pt.Area
            retCentroid(1) += pt.Centroid(1) * pt.Area

            ' Example: one fill with area 2, centroid (0, 3) and its own Ix of 1 adds 1 + 2·9 =
            ' 19; after the division ȳ = 3, and the shift below gives 19 − 2·9 = 1, the part's own
            ' Ix again.
            retIx += pt.Ix + pt.Area * (pt.Centroid(1) ^ 2)
            retIy += pt.Iy + pt.Area * (pt.Centroid(0) ^ 2)
        Next

        If holes IsNot Nothing Then
            For Each h In holes
                retArea -= h.Area
                ' Hole length is added to the total, not subtracted, while hole area and moments
                ' are removed.
                retLength += h.Length

                retCentroid(0) -= h.Centroid(0) * h.Area
                retCentroid(1) -= h.Centroid(1) * h.Area

                retIx -= h.Ix + h.Area * (h.Centroid(1) ^ 2)
                retIy -= h.Iy + h.Area * (h.Centroid(0) ^ 2)
            Next
        End If

        ' Zero net area (no fills, or holes cancelling the fills) leaves no centroid to divide by,
        ' so the centroid and second moments are reset to zero.
        If retArea <> 0 Then
            retCentroid(0) /= retArea
            retCentroid(1) /= retArea
            retIx -= retArea * (retCentroid(1) ^ 2)
            retIy -= retArea * (retCentroid(0) ^ 2)

            ' Polar moment about the centroid, by the perpendicular axis rule.
            retIz = retIx + retIy

        Else
            retCentroid.SetValues(0, 0)
            retIx = 0
            retIy = 0
            retIz = 0

        End If

        Dim dMaxy As Double
        Dim dMaxx As Double
        Dim dMaxr As Double
        ' Extreme fiber distances are measured from fills only, relative to the composite
        ' centroid; with no fills they stay 0.
        FindMaxFiberDistance(fills, retCentroid, dMaxx, dMaxy, dMaxr)

        ' Sx divides by the largest y distance and Sy by the largest x distance; a zero distance,
        ' as with no fills, makes these Double divisions give Infinity or NaN rather than throw.
        retSx = retIx / dMaxy
        retSy = retIy / dMaxx


        retZx = 0
        retZy = 0

        ' The elastic centroid seeds the plastic search; an axis whose search fails keeps this
        ' starting coordinate.
        Vector2d.Assign(retCentroid, retPlasticCentroid)

        CalculatePlasticSectionModuli(fills, holes, retPlasticCentroid, retZx, retZy)

    End Sub

    ''' <summary>
    ''' For each axis, finds the ordinate where the split areas on the two sides are equal, then
    ''' sums area times side centroid into the plastic modulus. Axis 0 moves a line across x within
    ''' the fills' left and right extents and yields Zy; axis 1 moves it across y within the bottom
    ''' and top extents and yields Zx. The search starts from retPlasticCentroid, so the caller must
    ''' set that first.
    ''' </summary>
    Public Shared Sub CalculatePlasticSectionModuli(ByVal fills As IEnumerable,
                                            ByVal holes As IEnumerable,
                                            ByRef retPlasticCentroid As Vector2d,
                                            ByRef retZx As Double,
                                            ByRef retZy As Double,
                                            Optional ByVal iterationLimit As Integer = 10,
                                            Optional ByVal tolerance As Double = 0.0001)

        ' tolerance serves twice: as the area-difference threshold for convergence and as the
        ' finite-difference step for the slope.
        Dim dX As Double = tolerance
        Dim areas(1) As Double
        Dim retP As Double
        Dim areasCentroids(1) As Double
        Dim limits As New BoundingBox

        BoundingBox.CalculateExtents(limits, False, fills)

        Dim axisIndex As Integer

        For axisIndex = 0 To 1
            Dim delta As Double
            Dim dPC As Double

            dPC = retPlasticCentroid(axisIndex)
            Dim lowerLimit As Double
            Dim upperLimit As Double

            If axisIndex = 0 Then
                lowerLimit = limits.Left
                upperLimit = limits.Right
            Else
                lowerLimit = limits.Bottom
                upperLimit = limits.Top
            End If


            Dim i As Integer = 0
            Dim done As Boolean = False
            ' Newton iteration on f(ordinate) = area on side 1 minus area on side 0; i counts only
            ' passes that have not converged, so at most iterationLimit slope evaluations are
            ' made.
            While Not done AndAlso i < iterationLimit
                CalculateSplitAreaProperties(fills, holes, axisIndex, dPC, areas, Nothing)
                delta = areas(1) - areas(0)

                done = (Math.Abs(delta) < tolerance)
                If Not done Then

                    CalculateSplitAreaProperties(fills, holes, axisIndex, dPC + dX, areas, Nothing)
                    Dim dfdx As Double
                    ' Forward-difference slope of f, which costs a second split at dPC + dX.
                    dfdx = (areas(1) - areas(0) - delta) / dX
                    ' A flat slope, as when the line lies outside the shape and moving it changes
                    ' neither side, gives no Newton step, so the trial jumps to the current upper
                    ' bound.
                    If dfdx = 0 Then
                        dPC = upperLimit
                    Else
                        Dim deltax As Double
                        deltax = -delta / dfdx

                        ' Each step also tightens the bracket: moving up makes the current
                        ' ordinate the new lower bound, and a step past the upper bound is
                        ' replaced by the midpoint. Example: delta 0.4 and slope −2 give a step of
                        ' 0.2; from dPC 1 with upperLimit 1.1 the trial would be 1.2, so dPC
                        ' becomes 1.05. A step of exactly 0 leaves dPC unchanged.
                        If deltax > 0 Then
                            lowerLimit = dPC
                            If dPC + deltax > upperLimit Then
                                dPC = 0.5 * (upperLimit + dPC)
                            Else
                                dPC = dPC + deltax

                            End If


                        ElseIf deltax < 0 Then

                            ' Mirror of the upward case: the current ordinate becomes the upper
                            ' bound, and an overshoot below lowerLimit is replaced by the midpoint
                            ' toward it.
                            upperLimit = dPC
                            If dPC + deltax < lowerLimit Then
                                dPC = 0.5 * (lowerLimit + dPC)
                            Else
                                dPC = dPC + deltax

                            End If
                        End If
                    End If
                    i += 1
                End If
            End While


            ' Once converged, the split is run again with side centroids requested, and the
            ' modulus is the area-weighted sum of the two side centroid values the parts return.
            If done Then
                CalculateSplitAreaProperties(fills, holes, axisIndex, dPC, areas, areasCentroids)
                retPlasticCentroid(axisIndex) = dPC

                retP = (areas(0) * areasCentroids(0) + areas(1) * areasCentroids(1))
                If axisIndex = 0 Then
                    retZy = retP
                Else
                    retZx = retP
                End If

            Else

                ' -1 marks a failed search, so DrawDisplayedItems skips the plastic marker; the
                ' coordinate for this axis keeps its seed value.
                If axisIndex = 0 Then
                    retZy = -1.0#
                Else
                    retZx = -1.0#
                End If

            End If

        Next

    End Sub
    ''' <summary>
    ''' Sums the two side areas over all fills and subtracts those of the holes; when retCentroids
    ''' is given, side centroids are accumulated weighted by area and divided by the net side area
    ''' at the end. The areas buffer is reused and overwritten by each part's call, and cent stays
    ''' Nothing when no centroids are wanted, so per-entity implementations must accept a Nothing
    ''' centroid array.
    ''' </summary>
    Public Shared Sub CalculateSplitAreaProperties(ByVal fills As IEnumerable,
                                                   ByVal holes As IEnumerable,
                                                   ByVal axisIndex As Integer,
                                                   ByVal axisOrdinate As Double,
                                                   ByRef retAreas() As Double,
                                                   ByRef retCentroids() As Double)
        Dim areas(1) As Double
        Dim j As Integer
        retAreas(0) = 0
        retAreas(1) = 0
        If retCentroids IsNot Nothing Then
            retCentroids(0) = 0
            retCentroids(1) = 0
        End If

        Dim cent() As Double = Nothing
        If retCentroids IsNot Nothing Then
            ReDim cent(1)
        End If

        Dim pt As IeLinear

        For Each pt In fills
            pt.CalculateSplitAreaProperties(axisIndex, axisOrdinate, areas, cent)

            For j = 0 To 1
                retAreas(j) += areas(j)
                If retCentroids IsNot Nothing Then
                    retCentroids(j) += cent(j) * areas(j)
                End If
            Next
        Next

        Dim h As IeLinear
        If holes IsNot Nothing Then
            For Each h In holes
                h.CalculateSplitAreaProperties(axisIndex, axisOrdinate, areas, cent)

                For j = 0 To 1
                    retAreas(j) -= areas(j)
                    If retCentroids IsNot Nothing Then
                        retCentroids(j) -= cent(j) * areas(j)
                    End If
                Next
            Next
        End If

        If retCentroids IsNot Nothing Then
            For j = 0 To 1
                ' A side with zero net area, as when the line lies beyond the shape, is left
                ' undivided to avoid dividing by zero.
                If retAreas(j) <> 0 Then
                    retCentroids(j) = retCentroids(j) / retAreas(j)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' The first fill writes straight into x, y and r, so no sentinel start value is needed, and
    ''' later fills only raise them. Each maximum is taken on its own, so x, y and r can come from
    ''' different parts. With no fills the outputs keep the caller's values.
    ''' </summary>
    Public Shared Sub FindMaxFiberDistance(ByVal fills As IEnumerable,
                                           ByVal referencePoint As Vector2d,
                                           ByRef x As Double,
                                           ByRef y As Double,
                                           ByRef r As Double)

        Dim dXfirst As Boolean = True
        Dim dXmax As Double
        Dim dYmax As Double
        Dim rmax As Double
        Dim pt As IeLinear
        For Each pt In fills
            If dXfirst Then
                pt.FindMaxFiberDistance(referencePoint, x, y, r)
                dXfirst = False
            Else
                pt.FindMaxFiberDistance(referencePoint, dXmax, dYmax, rmax)
                x = Math.Max(x, dXmax)
                y = Math.Max(y, dYmax)
                r = Math.Max(r, rmax)
            End If
        Next
    End Sub
#End Region

#Region " Public"

    ''' <summary>
    ''' Each member is a separate bit, so several can be combined; GetPropertiesText tests each bit
    ''' to choose which lines to write.
    ''' </summary>
    <Flags()>
    Public Enum PropertyEnum As Integer
        None = 0
        Area = 1
        Centroid = 2
        CentroidPlastic = 4
        Ix = 8
        Iy = 16
        Iz = 32
        Length = 64
        Sx = 128
        Sy = 256
        Zx = 512
        Zy = 1024
    End Enum

    ''' <summary>
    ''' Closing after an edit clears the cache before the base handling runs, and recomputes at once
    ''' only when AutoCalcProperties is set; otherwise the next getter does it.
    ''' </summary>
    Protected Overrides Sub OnClosed(ByVal e As MainClassLibrary.ObjectChangedEventArgs)

        ClearGeometricalProperties()

        If lAutoCalcProperties Then
            CalculateGeometricalProperties()
        End If

        MyBase.OnClosed(e)
    End Sub

    Protected Overrides Sub OnOpened(ByVal e As System.EventArgs)
        MyBase.OnOpened(e)
    End Sub

    ''' <summary>
    ''' Each geometric getter recomputes on demand when the cache is stale, and that single run
    ''' refills every cached value, not just the one read.
    ''' </summary>
    Public ReadOnly Property Area As Double Implements IeLinear.Area
        Get
            If Not propertiesUpdated Then
                CalculateGeometricalProperties()
            End If
            Return lArea
        End Get
    End Property

    Public Overridable Property AutoCalcProperties As Boolean Implements IeLinear.AutoCalcProperties
        Get
            Return lAutoCalcProperties
        End Get
        Set(ByVal value As Boolean)
            ' The setters in this class require the entity to be open for editing and throw
            ' otherwise; setting the same value returns early.
            If Not IsOpen Then Throw New Exception("Not open for editing.")
            If value = lAutoCalcProperties Then Return



            lAutoCalcProperties = value

        End Set
    End Property

    Public ReadOnly Property Centroid As Vector2d Implements IeLinear.Centroid
        Get
            If Not propertiesUpdated Then
                CalculateGeometricalProperties()
            End If
            Return lCentroid.Clone
        End Get
    End Property

    Public ReadOnly Property CentroidPlastic As Vector2d Implements IeLinear.CentroidPlastic
        Get
            If Not propertiesUpdated Then
                CalculateGeometricalProperties()
            End If
            Return lCentroidPlastic.Clone
        End Get
    End Property

    Public Property DisplayCentroid As Boolean Implements IeLinear.DisplayCentroid
        Get
            Return lDisplayCentroid
        End Get
        Set(ByVal value As Boolean)
            If Not IsOpen Then Throw New Exception("Not open for editing.")

            lDisplayCentroid = value

        End Set
    End Property

    Public Property DisplayCentroidPlastic As Boolean Implements IeLinear.DisplayCentroidPlastic
        Get
            Return lDisplayCentroidPlastic
        End Get
        Set(ByVal value As Boolean)
            If Not IsOpen Then Throw New Exception("Not open for editing.")

            lDisplayCentroidPlastic = value

        End Set
    End Property

    Public Property DisplayProperties As PropertyEnum Implements IeLinear.DisplayProperties
        Get
            Return lDisplayProperties
        End Get
        Set(ByVal value As PropertyEnum)
            If Not IsOpen Then Throw New Exception("Not open for editing.")
            lDisplayProperties = value
        End Set
    End Property

    Public ReadOnly Property Ix As Double Implements IeLinear.Ix
        Get
            If Not propertiesUpdated Then
                CalculateGeometricalProperties()
            End If
            Return lIx
        End Get
    End Property

    Public ReadOnly Property Iy As Double Implements IeLinear.Iy
        Get
            If Not propertiesUpdated Then
                CalculateGeometricalProperties()
            End If
            Return lIy
        End Get
    End Property

    Public ReadOnly Property Iz As Double Implements IeLinear.Iz
        Get
            If Not propertiesUpdated Then
                CalculateGeometricalProperties()
            End If
            Return lIz
        End Get
    End Property

    Public ReadOnly Property Length As Double Implements IeLinear.Length
        Get
            If Not propertiesUpdated Then
                CalculateGeometricalProperties()
            End If
            Return lLength
        End Get
    End Property

    ''' <summary>
    ''' Builds one line per set flag, in a fixed order that differs from the enum's bit order; every
    ''' line ends in a line feed except Zy, so text without Zy ends with a trailing line feed.
    ''' </summary>
    Public Shared Function GetPropertiesText(ByVal e As IeLinear) As String
        Dim s = ""
        Dim a = e.DisplayProperties
        ' And on the enum yields the bit value, which is treated as True when nonzero.
        If (a And PropertyEnum.Centroid) Then
            s &= "Centroid = " & e.CadPanel.LengthFormatTracking.GetFormattedString(e.Centroid, e.CadPanel.LengthUnits) & vbLf
        End If

        If (a And PropertyEnum.Length) Then
            s &= "Length = " & e.CadPanel.LengthFormatTracking.GetFormattedString(e.Length) & vbLf
        End If

        If (a And PropertyEnum.Area) Then
            s &= "Area = " & Units.GetFormattedString(e.Area, e.CadPanel.GetUnits(CadPanel.UnitsEnum.Area), e.CadPanel.GetUnits(CadPanel.UnitsEnum.AreaTracking), "auto") & vbLf
        End If

        If (a And PropertyEnum.Sx) Then
            s &= "Sx = " & Units.GetFormattedString(e.Sx, e.CadPanel.GetUnits(CadPanel.UnitsEnum.SectionModulus), e.CadPanel.GetUnits(CadPanel.UnitsEnum.SectionModulusTracking), "auto") & vbLf
        End If

        If (a And PropertyEnum.Sy) Then
            s &= "Sy = " & Units.GetFormattedString(e.Sy, e.CadPanel.GetUnits(CadPanel.UnitsEnum.SectionModulus), e.CadPanel.GetUnits(CadPanel.UnitsEnum.SectionModulusTracking), "auto") & vbLf
        End If

        If (a And PropertyEnum.Ix) Then
            s &= "Ix = " & Units.GetFormattedString(e.Ix, e.CadPanel.GetUnits(CadPanel.UnitsEnum.MomentOfInertia), e.CadPanel.GetUnits(CadPanel.UnitsEnum.MomentOfInertiaTracking), "auto") & vbLf
        End If

        If (a And PropertyEnum.Iy) Then
            s &= "Iy = " & Units.GetFormattedString(e.Iy, e.CadPanel.GetUnits(CadPanel.UnitsEnum.MomentOfInertia), e.CadPanel.GetUnits(CadPanel.UnitsEnum.MomentOfInertiaTracking), "auto") & vbLf
        End If

        If (a And PropertyEnum.Iz) Then
            s &= "Iz = " & Units.GetFormattedString(e.Iz, e.CadPanel.GetUnits(CadPanel.UnitsEnum.MomentOfInertia), e.CadPanel.GetUnits(CadPanel.UnitsEnum.MomentOfInertiaTracking), "auto") & vbLf
        End If

        If (a And PropertyEnum.CentroidPlastic) Then
            s &= "Plastic centroid = " & e.CadPanel.LengthFormatTracking.GetFormattedString(e.CentroidPlastic, e.CadPanel.LengthUnits) & vbLf
        End If


        If (a And PropertyEnum.Zx) Then
            s &= "Zx = " & Units.GetFormattedString(e.Zx, e.CadPanel.GetUnits(CadPanel.UnitsEnum.SectionModulus), e.CadPanel.GetUnits(CadPanel.UnitsEnum.SectionModulusTracking), "auto") & vbLf
        End If

        If (a And PropertyEnum.Zy) Then
            s &= "Zy = " & Units.GetFormattedString(e.Zy, e.CadPanel.GetUnits(CadPanel.UnitsEnum.SectionModulus), e.CadPanel.GetUnits(CadPanel.UnitsEnum.SectionModulusTracking), "auto")
        End If

        Return s

    End Function

    ''' <summary>
    ''' Produces one tab-separated data row, optionally preceded by a header row that ends in a line
    ''' feed; the Centroid Z column is always the literal 0. Numbers use the default ToString, so
    ''' they follow the current culture's decimal separator.
    ''' </summary>
    Public Shared Function GetPropertiesTextWeighFormat(ByVal e As IeLinear, ByVal withHeader As Boolean) As String

        Dim s As String = ""


        If withHeader Then
            s &= "Length" & vbTab
            s &= "Area" & vbTab
            s &= "Centroid X" & vbTab
            s &= "Centroid Y" & vbTab
            s &= "Centroid Z" & vbTab
            s &= "Ix" & vbTab
            s &= "Iy" & vbTab
            s &= "Iz" & vbLf
        End If
        s &= e.Length.ToString & vbTab
        s &= e.Area.ToString & vbTab

        s &= e.Centroid(0).ToString & vbTab
        s &= e.Centroid(1).ToString & vbTab
        s &= "0" & vbTab

        s &= e.Ix.ToString & vbTab
        s &= e.Iy.ToString & vbTab
        s &= e.Iz.ToString


        Return s
    End Function

    Public ReadOnly Property Sx As Double Implements IeLinear.Sx
        Get

            If Not propertiesUpdated Then
                CalculateGeometricalProperties()
            End If
            Return lSx
        End Get
    End Property

    Public ReadOnly Property Sy As Double Implements IeLinear.Sy
        Get
            If Not propertiesUpdated Then
                CalculateGeometricalProperties()
            End If
            Return lSy
        End Get
    End Property

    ''' <summary>
    ''' Stored and copied by Assign, but not read by any calculation in this class.
    ''' </summary>
    Public Overridable Property Thickness As Double Implements IeLinear.Thickness
        Get
            Return lThickness
        End Get
        Set(ByVal value As Double)
            If Not IsOpen Then Throw New Exception("Not open for editing.")
            lThickness = value

        End Set
    End Property

    Public ReadOnly Property Zx As Double Implements IeLinear.Zx
        Get
            If Not propertiesUpdated Then
                CalculateGeometricalProperties()
            End If
            Return lZx
        End Get
    End Property

    Public ReadOnly Property Zy As Double Implements IeLinear.Zy
        Get
            If Not propertiesUpdated Then
                CalculateGeometricalProperties()
            End If
            Return lZy
        End Get
    End Property

#End Region


End Class
