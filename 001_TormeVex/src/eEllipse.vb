' Models an ellipse as a center plus two perpendicular semi-axes. Each semi-axis has a grip at its
' end, and the shape keeps a polyline approximation (the fence points) that every geometric query
' below works on. Changing the center, a grip or a radius runs a handler that derives the other
' values from the one that changed. For example, moving a grip sets its radius and both
' orientation unit vectors, then re-places the other grip. Each of these paths ends by rebuilding
' the fence points unless linearization is suspended, so area, inertia, containment and split-area
' results describe the polygon rather than the exact curve. Internal grip writes first switch
' CausesValidation off so they do not re-enter the handlers.
Imports System.ComponentModel
Imports MainClassLibrary
Imports MainClassLibrary.IO1
Partial Public Class eEllipse
    Inherits eShapeEntity
    Implements IeAngle
    Implements IeMeshableShape

    ''' <summary>
    ''' A quarter turn. The second axis lies at angle + HALFPI, and SetFencePoints passes HALFPI /
    ''' 10 (9 degrees) to GetFencePoints.
    ''' </summary>
    Private Const HALFPI As Double = Math.PI / 2


    ''' <summary>
    ''' ReadOnly so the validation handlers attached in the constructor stay bound to one object;
    ''' its coordinates are changed in place with Vector2d.Assign.
    ''' </summary>
    Private ReadOnly lCenter As New Vector2d
    ''' <summary>
    ''' Semi-axis length along orientation0. It stays 0 until set, which CheckIfValid rejects.
    ''' </summary>
    Private lRadius0 As Double = 0
    Private lRadius1 As Double = 0

    ''' <summary>
    ''' After every handler runs, lGrip0 = lCenter + lRadius0 * orientation0 and lGrip1 = lCenter +
    ''' lRadius1 * orientation1.
    ''' </summary>
    Private ReadOnly lGrip0 As New Vector2d
    Private ReadOnly lGrip1 As New Vector2d
    ''' <summary>
    ''' Direction of orientation0 as returned by Vector2d.Angle. Rebuilt from orientation0 each time
    ''' that vector changes.
    ''' </summary>
    Private angle As Double
    ''' <summary>
    ''' Unit vector of the first axis, starting along +x. orientation1 is kept as this vector turned
    ''' a quarter turn counterclockwise: (-y, x).
    ''' </summary>
    Private ReadOnly orientation0 As New Vector2d(1, 0)


    Private ReadOnly orientation1 As New Vector2d(0, 1)


    ''' <summary>
    ''' The four axis-end points. They are created in the constructor, refreshed by SetFencePoints
    ''' and searched by quadrant snapping.
    ''' </summary>
    Private ReadOnly quadrants(3) As Vector2d


    ''' <summary>
    ''' Nothing until the first SetFencePoints. Each rebuild replaces the list with a new one
    ''' instead of editing it.
    ''' </summary>
    Private lFencePoints As List(Of Vector2d)
    ''' <summary>
    ''' While True, edits update radii, grips and orientations but leave the fence points stale
    ''' until the flag is cleared.
    ''' </summary>
    Private lSkipLinearization As Boolean
    <UnitsProvider("CadPanel", 2)>
    Public ReadOnly Property Center As Vector2d
        Get
            Return lCenter
        End Get
    End Property
    <UnitsProvider("CadPanel", 2)>
    Public Property Diameter0 As Double
        Get
            Return lRadius0 * 2
        End Get
        Set(value As Double)
            ' Routed through Radius0 so the open check, grip placement and relinearization all
            ' apply. A diameter of 10 gives a radius of 5.
            Radius0 = value / 2
        End Set
    End Property
    <UnitsProvider("CadPanel", 2)>
    Public Property Diameter1 As Double
        Get
            Return lRadius1 * 2
        End Get
        Set(value As Double)
            Radius1 = value / 2
        End Set
    End Property
    Public ReadOnly Property FencePointCount As Integer Implements IeMeshableShape.FencePointCount
        Get
            ' Reads lFencePoints, so the fence points must have been built at least once.
            Return lFencePoints.Count
        End Get
    End Property
    Public ReadOnly Property FencePoints As ReadOnlyList(Of Vector2d) Implements IeMeshableShape.FencePoints
        Get
            Return lFencePoints.ReadOnlyList
        End Get
    End Property


    <UnitsProvider("CadPanel", 2)>
    Public ReadOnly Property Grip0 As Vector2d
        Get
            Return lGrip0
        End Get
    End Property
    <UnitsProvider("CadPanel", 2)>
    Public ReadOnly Property Grip1 As Vector2d
        Get
            Return lGrip1
        End Get
    End Property
    Public ReadOnly Property PointsCounterClockwise As Boolean Implements IeMeshableShape.PointsCounterClockwise
        Get
            Return True
        End Get
    End Property
    <UnitsProvider("CadPanel", 2)>
    Public Property Radius0 As Double
        Get
            Return lRadius0

        End Get


        Set(ByVal value As Double)

            ' Radii can only be set between Open and Close calls.
            If Not IsOpen Then Throw New Exception("Not open for editing.")
            lRadius0 = value
            ' Validation is off so this assignment does not run Grip0_Validated, which would
            ' re-derive the radius and orientation from the grip.
            lGrip0.CausesValidation = False
            ' Example: center (0,0), orientation0 (1,0) and radius 3 put lGrip0 at (3,0).
            Vector2d.Assign(lCenter + lRadius0 * orientation0, lGrip0)
            lGrip0.CausesValidation = True
            If Not lSkipLinearization Then SetFencePoints(Me)


        End Set
    End Property
    <UnitsProvider("CadPanel", 2)>
    Public Property Radius1 As Double
        Get
            Return lRadius1

        End Get


        Set(ByVal value As Double)
            If Not IsOpen Then Throw New Exception("Not open for editing.")
            lRadius1 = value
            lGrip1.CausesValidation = False
            ' Example: orientation0 (1,0) makes orientation1 (0,1), so radius 2 puts lGrip1 at
            ' (0,2).
            Vector2d.Assign(lCenter + lRadius1 * orientation1, lGrip1)
            lGrip1.CausesValidation = True
            If Not lSkipLinearization Then SetFencePoints(Me)


        End Set
    End Property
    ''' <summary>
    ''' Clearing the flag rebuilds the fence points once. A batch of changes made while it is set
    ''' therefore costs a single relinearization.
    ''' </summary>
    Friend Property SkipLinearization As Boolean
        Get
            Return lSkipLinearization
        End Get
        Set(value As Boolean)
            lSkipLinearization = value
            If value = False Then
                SetFencePoints(Me)
            End If
        End Set
    End Property
    Protected Overrides Sub CalculateGeometricalPropertiesInternal()
        ' Hollow shapes pass lThickness to the overloads; solid shapes use the polygon alone. The
        ' plastic moduli follow the same split.
        If IsHollowShape Then
            Vector2d.CalculateGeometricalProperties(Me.lFencePoints, lThickness, Me.lCentroid, Me.lLength, Me.lArea, Me.lIx, Me.lIy, Me.lIz, Me.lSx, Me.lSy)
            Vector2d.CalculatePlasticSectionModuli(Me.lFencePoints, Me.lThickness, lCentroidPlastic, lZx, lZy)
        Else
            Vector2d.CalculateGeometricalProperties(Me.lFencePoints, Me.lCentroid, Me.lLength, Me.lArea, Me.lIx, Me.lIy, Me.lIz, Me.lSx, Me.lSy, False)
            Vector2d.CalculatePlasticSectionModuli(Me.lFencePoints, lCentroidPlastic, lZx, lZy)
        End If
    End Sub

    Protected Overrides Sub CalculateSplitAreaProperties(axisIndex As Integer, axisOrdinate As Double, ByRef retAreas() As Double, ByRef retCentroids() As Double)
        If Me.IsHollowShape Then
            Vector2d.CalculateSplitAreaProperties(Me.lFencePoints, lThickness, axisIndex, axisOrdinate, retAreas, retCentroids)
        Else
            Vector2d.CalculateSplitAreaProperties(Me.lFencePoints, axisIndex, axisOrdinate, retAreas, retCentroids)
        End If

    End Sub
    ''' <summary>
    ''' A center move keeps radii and orientations, so both grips shift by the same offset as the
    ''' center.
    ''' </summary>
    Private Sub Center_Validated(sender As Object, e As ValidatingEventArgs)
        lGrip0.CausesValidation = False
        Vector2d.Assign(lCenter + lRadius0 * orientation0, lGrip0)
        lGrip0.CausesValidation = True

        lGrip1.CausesValidation = False
        Vector2d.Assign(lCenter + lRadius1 * orientation1, lGrip1)
        lGrip1.CausesValidation = True
        If Not lSkipLinearization Then SetFencePoints(Me)

    End Sub


    Protected Overloads Overrides Function CheckIfValid(Optional ByRef msg As String = "") As Boolean

        ' Both radii must be strictly positive. A fresh ellipse, with both radii 0, stays invalid
        ' until both are set.
        If lRadius0 <= 0 OrElse lRadius1 <= 0 Then
            msg = "Radius must be greater than zero."
            Return False
        End If

        Return True
    End Function
    Public Overrides Function Contains(point As Vector2d, Optional includeOnEdge As Boolean = True, Optional fuzz As Double = 0.000000000001) As Boolean

        ' Tested against the fence polygon, so a point in the thin sliver between the curve and a
        ' chord can be reported outside.
        Return Vector2d.Contains(Me.lFencePoints, point, includeOnEdge, fuzz)
    End Function

    Public Overrides Function ContainsOnEdge(point As Vector2d, Optional fuzz As Double = 0.000000000001) As Boolean
        Return Vector2d.ContainsOnEdge(Me.lFencePoints, point, fuzz)
    End Function


    ''' <summary>
    ''' Grip 0 is the center and grips 1 and 2 are the axis ends. Each axis grip lists the center
    ''' and the other axis grip as constraining it, and lists the other axis grip as constrained by
    ''' it. The center lists both axis grips as constrained.
    ''' </summary>
    Protected Overrides Sub CreateGrips()
        lGrips.Clear()
        Dim g0 As New LinkedGrip(Me, 0, lCenter)

        lGrips.Add(g0)
        Dim g1 As New LinearGrip(Me, 1, lGrip0, Me)
        lGrips.Add(g1)
        g1.Appearance = GripAppearanceEnum.RightArrow

        Dim g2 As New LinearGrip(Me, 2, lGrip1, Me)
        lGrips.Add(g2)
        g2.Appearance = GripAppearanceEnum.RightArrow

        g1.ConstrainingGrips.Add(g0)
        g1.ConstrainingGrips.Add(g2)
        g1.ConstrainedGrips.Add(g2)

        g2.ConstrainingGrips.Add(g0)
        g2.ConstrainingGrips.Add(g1)
        g2.ConstrainedGrips.Add(g1)

        g0.ConstrainedGrips.Add(g1)
        g0.ConstrainedGrips.Add(g2)

        MyBase.OnGripsCreated(New EventArgs)
    End Sub

    Protected Overrides Sub FindMaxFiberDistance(referencePoint As Vector2d, ByRef x As Double, ByRef y As Double, ByRef r As Double)
        Vector2d.FindMaxFiberDistance(Me.lFencePoints, referencePoint, x, y, r)
    End Sub

    ''' <summary>
    ''' The grip at lGrip0 gets angle; any other grip gets angle + HALFPI, which matches
    ''' orientation1. With angle 0 the second grip reports a quarter turn.
    ''' </summary>
    Public Function GetAngle(g As LinearGrip) As Double Implements IeAngle.GetAngle
        If g.GrippedPoint Is Me.lGrip0 Then
            Return angle
        Else
            Return angle + HALFPI
        End If
    End Function

    ''' <summary>
    ''' Dragging grip 0 sets radius0 and the axis direction, then turns orientation1 with it while
    ''' radius1 is kept. Example: center (0,0), grip 0 moved to (0,4) gives radius0 4, orientation0
    ''' (0,1), orientation1 (-1,0), and grip 1 moves to (-radius1, 0).
    ''' </summary>
    Private Sub Grip0_Validated(sender As Object, e As ValidatingEventArgs)
        Dim v As Vector2d = lGrip0 - lCenter
        lRadius0 = VectorBase.Magnitude(v)
        Vector2d.Assign(Vector2d.UnitVector(v), Me.orientation0)
        Me.orientation1.SetValues(-Me.orientation0(1), Me.orientation0(0))
        angle = Vector2d.Angle(orientation0)

        lGrip1.CausesValidation = False
        Vector2d.Assign(lCenter + lRadius1 * orientation1, lGrip1)
        lGrip1.CausesValidation = True
        If Not lSkipLinearization Then SetFencePoints(Me)
    End Sub
    ''' <summary>
    ''' Rejects a grip placed on the center, where the offset vector has zero length and gives
    ''' neither a radius nor a direction for UnitVector.
    ''' </summary>
    Private Sub Grip0_Validating(sender As Object, e As ValidatingEventArgs)
        e.Cancel = Vector2d.Distance(lGrip0, lCenter) = 0
    End Sub
    Private Sub Grip1_Validated(sender As Object, e As ValidatingEventArgs)
        Dim v As Vector2d = lGrip1 - lCenter
        lRadius1 = VectorBase.Magnitude(v)
        Vector2d.Assign(Vector2d.UnitVector(v), Me.orientation1)
        ' Inverse of the quarter turn, so orientation1 stays orientation0 turned counterclockwise.
        ' Example: orientation1 (0,1) gives orientation0 (1,0).
        Me.orientation0.SetValues(Me.orientation1(1), -Me.orientation1(0))

        angle = Vector2d.Angle(orientation0)

        lGrip0.CausesValidation = False
        Vector2d.Assign(lCenter + lRadius0 * orientation0, lGrip0)
        lGrip0.CausesValidation = True
        If Not lSkipLinearization Then SetFencePoints(Me)
    End Sub
    Private Sub Grip1_Validating(sender As Object, e As ValidatingEventArgs)
        e.Cancel = Vector2d.Distance(lGrip1, lCenter) = 0
    End Sub
    ''' <summary>
    ''' Compares center, both radii and angle exactly. The cast expects e to be an eEllipse. A
    ''' mismatch reaches the end and returns the Boolean default, False.
    ''' </summary>
    Protected Overrides Function IsSameShapeAsInternal(e As IeShape) As Boolean
        Dim p As eEllipse = CType(e, eEllipse)

        If p.lCenter = lCenter AndAlso p.lRadius0 = lRadius0 AndAlso p.lRadius1 = lRadius1 AndAlso p.angle = angle Then
            Return True
        End If
    End Function
    ''' <summary>
    ''' Handlers are wired before CreateGrips. The quadrant vectors are created here because the
    ''' array declaration only sizes the array, and SetFencePoints assigns into the existing
    ''' elements.
    ''' </summary>
    Public Sub New(eLst As EntityList)
        MyBase.New(eLst, eLst.CadPanel.GetEntityClass(GetType(cEllipse)))

        EntityClass.AddValidationHandlers(Me, lCenter)
        EntityClass.AddValidationHandlers(Me, lGrip0)

        AddHandler lCenter.Validated, AddressOf Center_Validated
        AddHandler lGrip0.Validated, AddressOf Grip0_Validated
        AddHandler lGrip1.Validated, AddressOf Grip1_Validated

        AddHandler lGrip0.Validating, AddressOf Grip0_Validating
        AddHandler lGrip1.Validating, AddressOf Grip1_Validating


        CreateGrips()
        Dim i As Integer
        For i = 0 To quadrants.Length - 1
            quadrants(i) = New Vector2d
        Next

    End Sub

    ''' <summary>
    ''' Shared, and it reads only the instance's fields. quadrants are set in the order +axis0,
    ''' +axis1, -axis0, -axis1. GetFencePoints gets the center, both radii, angle and a full sweep
    ''' from 0 to 2π.
    ''' </summary>
    Private Shared Sub SetFencePoints(el As eEllipse)

        Vector2d.Assign(el.Center + el.lRadius0 * el.orientation0, el.quadrants(0))
        Vector2d.Assign(el.Center + el.lRadius1 * el.orientation1, el.quadrants(1))
        Vector2d.Assign(el.Center - el.lRadius0 * el.orientation0, el.quadrants(2))
        Vector2d.Assign(el.Center - el.lRadius1 * el.orientation1, el.quadrants(3))

        el.lFencePoints = Vector2d.GetFencePoints(el.Center, el.lRadius0, el.lRadius1, el.angle, 0, 2 * Math.PI, 3, HALFPI / 10, True, True)
    End Sub
End Class
