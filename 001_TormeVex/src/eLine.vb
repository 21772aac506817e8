' Holds a line entity's state: two endpoint vectors with validation handlers and grips, the angle
' and direction vectors derived from them, and an optional five-point outline used when the line
' is drawn as a rectangle. UpdateVectors and UpdateBoundaryPoints refresh the derived values. They
' run when the entity closes and when DrawAsRectangle is set, so endpoint changes belong between
' Open and Close. Section properties treat the line as a two-point path of the given thickness.
Imports MainClassLibrary
Imports MainClassLibrary.TormeVex
Imports MainClassLibrary.IO1
Imports MainClassLibrary.Numerical
Imports System.Windows.Forms
Imports System.Drawing
Imports MainClassLibrary.TextRenderer

Partial Public Class eLine
    Inherits eLinearEntity
    Implements IeTwoPoint

#Region "New / Dispose"

    ''' <summary>
    ''' Each endpoint vector gets validation handlers, and grips 0 and 1 are created for those two
    ''' vectors.
    ''' </summary>
    Public Sub New(ByVal eLst As EntityList)
        MyBase.New(eLst, eLst.CadPanel.GetEntityClass(GetType(eLine.cLine)))
        lPoint0 = New Vector2d
        lPoint1 = New Vector2d
        ' add change handlers for vectors
        EntityClass.AddValidationHandlers(Me, lPoint0)
        EntityClass.AddValidationHandlers(Me, lPoint1)
        ' create grips
        CreateGrips()
    End Sub

    ''' <summary>
    ''' Vectors are recomputed before the outline because the outline is built from lT.
    ''' </summary>
    Protected Friend Overrides Sub OnClosing()
        UpdateVectors(Me)
        UpdateBoundaryPoints(Me)
        MyBase.OnClosing()
    End Sub

#End Region

#Region "Private vars and props"

    Private lPoint0 As Vector2d
    Private lPoint1 As Vector2d
    Private lAngle As Double
    Private lT As Vector2d                          ' unit vector normal to U
    Private lU As Vector2d                          ' unit vector from lPoint0 to lPoint1
    Private lV As Vector2d                          ' vector from lPoint0 to lPoint1
    Private lDisplayVectorComponents As Boolean
    ''' <summary>
    ''' Nothing unless DrawAsRectangle is set and thickness exceeds 0.001; otherwise a closed
    ''' five-point rectangle whose last point equals its first.
    ''' </summary>
    Private boundaryPoints As Vector2d()
    Private lDrawAsRectangle As Boolean
    Private lIndicateEnds As Boolean
#End Region

#Region "Overridden function & subs"

    Protected Overrides Sub CalculateGeometricalPropertiesInternal()
        Dim pts = New List(Of Vector2d)(New Vector2d() {Point0, lPoint1})
        Vector2d.CalculateGeometricalProperties(pts, lThickness,
                                                lCentroid, lLength, lArea,
                                                lIx, lIy, lIz, lSx, lSy)
        Vector2d.CalculatePlasticSectionModuli(pts, lThickness,
                                               lCentroidPlastic, lZx, lZy)
    End Sub

    Protected Overrides Sub CalculateSplitAreaProperties(ByVal axisIndex As Integer, ByVal axisOrdinate As Double,
                                                         ByRef retAreas As Double(), ByRef retCentroids As Double())
        Vector2d.CalculateSplitAreaProperties(New List(Of Vector2d)(New Vector2d() {Point0, lPoint1}),
                                              lThickness, axisIndex, axisOrdinate, retAreas, retCentroids)
    End Sub

    Protected Overrides Function CheckIfValid(Optional ByRef msg As String = "") As Boolean
        ' A line whose endpoints are equal is rejected, with a message giving its position.
        If Vector2d.Eq(Point0, Point1) Then
            msg = "Zero length line at " & CadPanel.LengthFormatTracking.GetFormattedString(lPoint0) & "."
            Return False
        End If
        Return True
    End Function

    Protected Overrides Sub CreateGrips()

        ' Grips are rebuilt from scratch, with indexes 0 and 1 matching Point0 and Point1.
        lGrips.Clear()
        lGrips.Add(New Grip(Me, 0, lPoint0))
        lGrips.Add(New Grip(Me, 1, lPoint1))
        OnGripsCreated(New System.EventArgs)

    End Sub

    Protected Overrides Sub FindMaxFiberDistance(referencePoint As Vector2d, ByRef x As Double, ByRef y As Double, ByRef r As Double)
        Dim pts = New List(Of Vector2d)(New Vector2d() {Point0, lPoint1})
        Vector2d.FindMaxFiberDistance(pts, referencePoint, x, y, r)
    End Sub


    Private Shared Sub UpdateBoundaryPoints(ln As eLine)
        ' Offsets both ends by half the thickness along lT on each side and repeats the first
        ' corner to close the ring. Example: (0,0)-(10,0) with thickness 2 gives Point0+lT,
        ' Point1+lT, Point1-lT, Point0-lT and then the first corner again, where lT is a unit
        ' normal. A thickness of 0.001 or less clears the outline.
        If ln.lDrawAsRectangle AndAlso (ln.lThickness > 0.001) Then
            Dim tHalf = ln.lThickness / 2.0
            Dim pnts As Vector2d() = New Vector2d(4) {}
            Dim i = 0
            pnts(i) = ln.Point0 + ln.lT * tHalf : i += 1
            pnts(i) = ln.Point1 + ln.lT * tHalf : i += 1
            pnts(i) = ln.Point1 - ln.lT * tHalf : i += 1
            pnts(i) = ln.Point0 - ln.lT * tHalf : i += 1
            pnts(i) = pnts(0)
            ln.boundaryPoints = pnts
        Else
            ln.boundaryPoints = Nothing
        End If
    End Sub

    Private Shared Sub UpdateVectors(ln As eLine)
        ' lV is set before lU and lT because each is derived from the one before it.
        ln.lAngle = Vector2d.Angle(ln.Point1 - ln.Point0)
        ln.lV = ln.lPoint1 - ln.lPoint0
        ln.lU = Vector2d.UnitVector(ln.lV)
        ln.lT = Vector2d.GetRotated90(ln.lU, False)
    End Sub

#End Region

#Region "Public Props"

    Public Property DisplayVectorComponents As Boolean
        Get
            Return lDisplayVectorComponents
        End Get
        Set(ByVal value As Boolean)
            lDisplayVectorComponents = value
        End Set
    End Property

    <Units("rad")> ReadOnly Property Angle() As Double
        Get
            Return lAngle
        End Get
    End Property

    Public Property DrawAsRectangle As Boolean
        Get
            Return lDrawAsRectangle
        End Get
        Set(value As Boolean)
            ' Requires the entity to be open; the setter rebuilds the vectors and outline at once.
            If Not IsOpen Then Throw New System.Exception("Not open for changes.")
            lDrawAsRectangle = value
            UpdateVectors(Me)
            UpdateBoundaryPoints(Me)
        End Set
    End Property

    Public Property IndicateEnds As Boolean
        Get
            Return lIndicateEnds
        End Get
        Set(value As Boolean)
            ' Requires the entity to be open.
            If Not IsOpen Then Throw New System.Exception("Not open for changes.")
            lIndicateEnds = value
            UpdateBoundaryPoints(Me)
        End Set
    End Property

    ReadOnly Property Point0 As Vector2d Implements IeTwoPoint.Point0
        Get
            Return lPoint0
        End Get
    End Property

    ReadOnly Property Point1 As Vector2d Implements IeTwoPoint.Point1
        Get
            Return lPoint1
        End Get
    End Property

    Public ReadOnly Property T As Vector2d
        Get
            Return lT
        End Get
    End Property
    Public ReadOnly Property U As Vector2d
        Get
            Return lU
        End Get
    End Property
    <UnitsProvider("CadPanel", 2)> ReadOnly Property V As Vector2d
        Get
            Return lV
        End Get
    End Property

#End Region


End Class
