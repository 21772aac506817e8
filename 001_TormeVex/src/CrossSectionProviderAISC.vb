' Supplies steel cross-section geometry to the CAD panel from a table resource whose rows are
' keyed by a Name column. The constructor registers every table name. GetShapes looks a name up
' and parses its row once into a CrossSectionProperties record through ReadProperties, then caches
' that record. It builds outline entities: one filled outline for open profiles, or an outer fill
' plus an inner hole for hollow ones, and moves their bounding box to the origin. DrawSmall takes
' the same record and draws a stick figure placed by the section's alignment, location, mirroring
' and angle, and ShouldDrawSmall decides by view scale when that form is used.
Imports MainClassLibrary
Imports System.Globalization

Public Class CrossSectionProviderAISC
    Inherits CrossSectionProvider
    ''' <summary>
    ''' Hatch angle in radians: π/4, which is 45°.
    ''' </summary>
    Public Overrides ReadOnly Property HatchAngle As Double
        Get
            Return Math.PI / 4.0
        End Get
    End Property
    ''' <summary>
    ''' Sections from this provider use the steel hatch. Each outline entity built in GetShapes sets
    ''' its own pattern to None.
    ''' </summary>
    Public Overrides ReadOnly Property HatchPattern As HatchPatternEnum
        Get
            Return HatchPatternEnum.Steel
        End Get
    End Property
    Public Overrides ReadOnly Property Name As String
        Get
            Return "AISC"
        End Get
    End Property
    Public Overrides ReadOnly Property ProviderID As Integer
        Get
            Return 0
        End Get
    End Property
    ''' <summary>
    ''' Pairs with the DrawSmall override below; ShouldDrawSmall decides by scale when it applies.
    ''' </summary>
    Public Overrides ReadOnly Property SupportsDrawSmall As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Draws a simplified outline from lines or a circle, with no thicknesses or fillets. Each
    ''' branch builds points in a frame whose origin is the lower-left corner of the section's
    ''' bounding box, the same frame GetShapes leaves its entities in. It then shifts them by the
    ''' alignment offset and location, mirrors them, rotates them about cs.Location, converts them
    ''' to screen coordinates through TransformPCS and draws. A type that is not listed draws
    ''' nothing.
    ''' </summary>
    Public Overrides Sub DrawSmall(cs As eCrossSection, args As DrawArgs)
        ' The implicit conversion needs an object of this nested type, such as the one GetShapes
        ' returns through crossSectionProps; a Nothing value makes the first use of props throw.
        Dim props As CrossSectionProviderAISC.CrossSectionProperties = cs.CrossSectionProperties
        Dim pnts As New List(Of Vector2d)(New Vector2d() {})
        ' vec starts at (0,0), which is the Bottom/Left case: the local origin lands on the
        ' location. The alignment selects overwrite only the component they change.
        Dim vec As New Vector2d
        Dim sCenter As PointF
        Dim center As Vector2d
        Dim rad, OD As Single
        Select Case props.Type
            Case "W", "M", "HP", "S"
                pnts.Add(New Vector2d(0D, 0D))
                pnts.Add(New Vector2d(props.b_f, 0D))
                pnts.Add(New Vector2d(0D, props.d))
                pnts.Add(New Vector2d(props.b_f, props.d))
                pnts.Add(New Vector2d(props.b_f / 2D, 0D))
                pnts.Add(New Vector2d(props.b_f / 2D, props.d))
                ' Alignment moves the chosen reference point onto cs.Location. Example: b_f = 8, d
                ' = 12 with Center/Center gives vec = (-4, -6), so the middle of the section lands
                ' on the location; Top/Right gives (-8, -12), which puts the upper right corner
                ' there.
                Select Case cs.Alignment.V
                    Case VerticalAlignmentEnum.Bottom
                    Case VerticalAlignmentEnum.Center
                        vec(1) = -props.d / 2.0
                    Case VerticalAlignmentEnum.Top
                        vec(1) = -props.d
                End Select
                Select Case cs.Alignment.H
                    Case HorizontalAlignmentEnum.Left
                    Case HorizontalAlignmentEnum.Center
                        vec(0) = -props.b_f / 2.0
                    Case HorizontalAlignmentEnum.Right
                        vec(0) = -props.b_f
                End Select
                ' vec becomes the alignment offset plus the insertion point, so translating the
                ' list once both aligns and positions it.
                Vector2d.Translate(vec, cs.Location)
                Vector2d.Translate(pnts, vec)
                ' The mirror axis is the vertical line through cs.Location; the second point is 10
                ' units straight above it, and any positive offset gives the same line. Mirroring
                ' before rotating flips the section about its own vertical axis rather than about
                ' a vertical axis of the drawing.
                If cs.Transform.IsMirrored Then
                    Vector2d.Mirror(pnts, cs.Location, New Vector2d(cs.Location(0), cs.Location(1) + 10))
                End If
                ' Rotation is about the insertion point, so the aligned reference stays on
                ' cs.Location at every angle.
                Vector2d.Rotate(pnts, cs.Location, cs.Angle)
                args.Graphics.DrawLine(args.LinePen, args.TransformPCS.ToPCS(pnts(0)), args.TransformPCS.ToPCS(pnts(1)))
                args.Graphics.DrawLine(args.LinePen, args.TransformPCS.ToPCS(pnts(2)), args.TransformPCS.ToPCS(pnts(3)))
                args.Graphics.DrawLine(args.LinePen, args.TransformPCS.ToPCS(pnts(4)), args.TransformPCS.ToPCS(pnts(5)))
            Case "L"
                ' The two legs form one polyline: from the top of the vertical leg down to the
                ' heel, then along the horizontal leg of width B. DrawLines joins consecutive
                ' points, so this order makes the corner.
                pnts.Add(New Vector2d(0D, props.d))
                pnts.Add(New Vector2d(0D, 0D))
                pnts.Add(New Vector2d(props.B, 0D))
                Select Case cs.Alignment.V
                    Case VerticalAlignmentEnum.Bottom
                    Case VerticalAlignmentEnum.Center
                        vec(1) = -props.d / 2.0
                    Case VerticalAlignmentEnum.Top
                        vec(1) = -props.d
                End Select
                Select Case cs.Alignment.H
                    Case HorizontalAlignmentEnum.Left
                    Case HorizontalAlignmentEnum.Center
                        vec(0) = -props.B / 2.0
                    Case HorizontalAlignmentEnum.Right
                        vec(0) = -props.B
                End Select
                Vector2d.Translate(vec, cs.Location)
                Vector2d.Translate(pnts, vec)
                If cs.Transform.IsMirrored Then
                    Vector2d.Mirror(pnts, cs.Location, New Vector2d(cs.Location(0), cs.Location(1) + 10))
                End If
                Vector2d.Rotate(pnts, cs.Location, cs.Angle)
                args.Graphics.DrawLines(args.LinePen, args.TransformPCS.ToPCS(pnts.ToArray()))
            Case "WT", "MT", "ST"
                ' A T: 0-1 is the flange across the top at y = d, and 2-3 is the stem from its tip
                ' at y = 0 up to the middle of the flange.
                pnts.Add(New Vector2d(0D, props.d))
                pnts.Add(New Vector2d(props.b_f, props.d))
                pnts.Add(New Vector2d(props.b_f / 2D, 0D))
                pnts.Add(New Vector2d(props.b_f / 2D, props.d))
                Select Case cs.Alignment.V
                    Case VerticalAlignmentEnum.Bottom
                    Case VerticalAlignmentEnum.Center
                        vec(1) = -props.d / 2.0
                    Case VerticalAlignmentEnum.Top
                        vec(1) = -props.d
                End Select
                Select Case cs.Alignment.H
                    Case HorizontalAlignmentEnum.Left
                    Case HorizontalAlignmentEnum.Center
                        vec(0) = -props.b_f / 2.0
                    Case HorizontalAlignmentEnum.Right
                        vec(0) = -props.b_f
                End Select
                Vector2d.Translate(vec, cs.Location)
                Vector2d.Translate(pnts, vec)
                If cs.Transform.IsMirrored Then
                    Vector2d.Mirror(pnts, cs.Location, New Vector2d(cs.Location(0), cs.Location(1) + 10))
                End If
                Vector2d.Rotate(pnts, cs.Location, cs.Angle)
                args.Graphics.DrawLine(args.LinePen, args.TransformPCS.ToPCS(pnts(0)), args.TransformPCS.ToPCS(pnts(1)))
                args.Graphics.DrawLine(args.LinePen, args.TransformPCS.ToPCS(pnts(2)), args.TransformPCS.ToPCS(pnts(3)))
            Case "C", "MC"
                ' One polyline runs from the upper flange tip round the back of the web at x = 0
                ' to the lower flange tip, so the channel opens toward +x as in GetShapes.
                pnts.Add(New Vector2d(props.b_f, props.d))
                pnts.Add(New Vector2d(0D, props.d))
                pnts.Add(New Vector2d(0D, 0D))
                pnts.Add(New Vector2d(props.b_f, 0D))
                Select Case cs.Alignment.V
                    Case VerticalAlignmentEnum.Bottom
                    Case VerticalAlignmentEnum.Center
                        vec(1) = -props.d / 2.0
                    Case VerticalAlignmentEnum.Top
                        vec(1) = -props.d
                End Select
                Select Case cs.Alignment.H
                    Case HorizontalAlignmentEnum.Left
                    Case HorizontalAlignmentEnum.Center
                        vec(0) = -props.b_f / 2.0
                    Case HorizontalAlignmentEnum.Right
                        vec(0) = -props.b_f
                End Select
                Vector2d.Translate(vec, cs.Location)
                Vector2d.Translate(pnts, vec)
                If cs.Transform.IsMirrored Then
                    Vector2d.Mirror(pnts, cs.Location, New Vector2d(cs.Location(0), cs.Location(1) + 10))
                End If
                Vector2d.Rotate(pnts, cs.Location, cs.Angle)
                args.Graphics.DrawLines(args.LinePen, args.TransformPCS.ToPCS(pnts.ToArray()))
            Case "HSS", "PIPE"
                ' OD = 0 marks a rectangular HSS row, the same test GetShapes uses. Round HSS and
                ' every PIPE fall to the circle branch.
                If props.Type = "HSS" AndAlso props.OD = 0 Then
                    ' The first point is repeated last, so DrawLines closes a rectangle B wide and
                    ' Ht high.
                    pnts.Add(New Vector2d(0D, 0D))
                    pnts.Add(New Vector2d(props.B, 0D))
                    pnts.Add(New Vector2d(props.B, props.Ht))
                    pnts.Add(New Vector2d(0D, props.Ht))
                    pnts.Add(New Vector2d(0D, 0D))
                    Select Case cs.Alignment.V
                        Case VerticalAlignmentEnum.Bottom
                        Case VerticalAlignmentEnum.Center
                            vec(1) = -props.Ht / 2.0
                        Case VerticalAlignmentEnum.Top
                            vec(1) = -props.Ht
                    End Select
                    Select Case cs.Alignment.H
                        Case HorizontalAlignmentEnum.Left
                        Case HorizontalAlignmentEnum.Center
                            vec(0) = -props.B / 2.0
                        Case HorizontalAlignmentEnum.Right
                            vec(0) = -props.B
                    End Select
                    Vector2d.Translate(vec, cs.Location)
                    Vector2d.Translate(pnts, vec)
                    If cs.Transform.IsMirrored Then
                        Vector2d.Mirror(pnts, cs.Location, New Vector2d(cs.Location(0), cs.Location(1) + 10))
                    End If
                    Vector2d.Rotate(pnts, cs.Location, cs.Angle)
                    args.Graphics.DrawLines(args.LinePen, args.TransformPCS.ToPCS(pnts.ToArray()))
                Else
                    ' OD holds the radius here, half the outside diameter, as a Single.
                    OD = props.OD / 2
                    ' Cloned so that moving the centre leaves cs.Location unchanged.
                    center = cs.Location.Clone
                    ' The centre starts at the location rather than at a lower-left corner, so the
                    ' signs are the reverse of the polyline branches. Example: OD = 6.625 gives a
                    ' radius of 3.3125, and Left/Bottom puts the centre 3.3125 right of and above
                    ' the location, so the circle touches it from above and right.
                    Select Case cs.Alignment.V
                        Case VerticalAlignmentEnum.Bottom
                            center(1) += OD
                        Case VerticalAlignmentEnum.Center
                        Case VerticalAlignmentEnum.Top
                            center(1) -= OD
                    End Select
                    Select Case cs.Alignment.H
                        Case HorizontalAlignmentEnum.Left
                            center(0) += OD
                        Case HorizontalAlignmentEnum.Center
                        Case HorizontalAlignmentEnum.Right
                            center(0) -= OD
                    End Select
                    ' Only the centre is rotated about the location; this branch has no mirror
                    ' step.
                    Vector2d.Rotate(center, cs.Location, cs.Angle)
                    ' ToPCS on a scalar turns the radius length into screen units. DrawEllipse
                    ' then takes the top-left corner of the bounding rectangle and a width and
                    ' height of twice that radius.
                    rad = args.TransformPCS.ToPCS(OD)
                    sCenter = args.TransformPCS.ToPCS(center)
                    args.Graphics.DrawEllipse(args.LinePen, sCenter.X - rad, sCenter.Y - rad, 2 * rad, 2 * rad)
                End If
        End Select
    End Sub
    Public Class CrossSectionProperties
        ''' <summary>
        ''' Written only by the shared ReadProperties, which as a member of this class can set them
        ''' on a new instance.
        ''' </summary>
        Private lType, lName As String
        Private ld, lt_w, lb_f, lt_f, lk_1, lOD, lID, lt, lB, lHt, lt_des, lk_det As Double
        Public ReadOnly Property Type As String
            Get
                Return lType
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Return lName
            End Get
        End Property
        Public ReadOnly Property d As Double
            Get
                Return ld
            End Get
        End Property
        Public ReadOnly Property t_w As Double
            Get
                Return lt_w
            End Get
        End Property
        Public ReadOnly Property b_f As Double
            Get
                Return lb_f
            End Get
        End Property
        Public ReadOnly Property t_f As Double
            Get
                Return lt_f
            End Get
        End Property
        Public ReadOnly Property k_1 As Double
            Get
                Return lk_1
            End Get
        End Property
        Public ReadOnly Property OD As Double
            Get
                Return lOD
            End Get
        End Property
        Public ReadOnly Property ID As Double
            Get
                Return lID
            End Get
        End Property
        Public ReadOnly Property t As Double
            Get
                Return lt
            End Get
        End Property
        Public ReadOnly Property B As Double
            Get
                Return lB
            End Get
        End Property
        Public ReadOnly Property Ht As Double
            Get
                Return lHt
            End Get
        End Property
        Public ReadOnly Property t_des As Double
            Get
                Return lt_des
            End Get
        End Property
        Public ReadOnly Property k_det As Double
            Get
                Return lk_det
            End Get
        End Property
        ''' <summary>
        ''' Private, so instances come only from ReadProperties and outside code cannot make an
        ''' empty record.
        ''' </summary>
        Private Sub New()
        End Sub
        ''' <summary>
        ''' Returns False with errorMsg set when the name is missing; the message from GetRow is
        ''' replaced. Every numeric column is parsed for every shape, so an empty or non-numeric
        ''' cell in any column throws from Double.Parse instead of returning False. Parsing uses
        ''' the invariant culture.
        ''' </summary>
        Friend Shared Function ReadProperties(csp As CrossSectionProviderAISC, crossSectionName As String, ByRef retProps As CrossSectionProviderAISC.CrossSectionProperties, ByRef errorMsg As String) As Boolean
            Dim cvf As Double
            Dim row As IO1.TableResource.Row = Nothing
            If Not csp.tblRes.GetRow("Name", crossSectionName, row, errorMsg) Then
                errorMsg = "Shape '" & crossSectionName & "' not found."
                Return False
            End If
            ' Factor from inches to the panel's current length unit: 1.0 inch converted. Every
            ' numeric column is multiplied by it, so a factor of 25.4 turns d = 12 into 304.8.
            cvf = csp.CadPanel.Convert(1.0, "in", CadPanel.UnitsEnum.Length)

            ' retProps is assigned before any parsing. If a Double.Parse throws, the caller's
            ' variable already holds a partly filled record, but in GetShapes the exception skips
            ' cache.Add, so that record is not cached.
            retProps = New CrossSectionProviderAISC.CrossSectionProperties
            retProps.lType = row.Value("Type")
            retProps.lName = row.Value("Name")
            retProps.ld = Double.Parse(row.Value("d"), CultureInfo.InvariantCulture) * cvf
            retProps.lt_w = Double.Parse(row.Value("t_w"), CultureInfo.InvariantCulture) * cvf
            retProps.lb_f = Double.Parse(row.Value("b_f"), CultureInfo.InvariantCulture) * cvf
            retProps.lt_f = Double.Parse(row.Value("t_f"), CultureInfo.InvariantCulture) * cvf
            retProps.lk_1 = Double.Parse(row.Value("k_1"), CultureInfo.InvariantCulture) * cvf
            retProps.lOD = Double.Parse(row.Value("OD"), CultureInfo.InvariantCulture) * cvf
            retProps.lID = Double.Parse(row.Value("ID"), CultureInfo.InvariantCulture) * cvf
            retProps.lt = Double.Parse(row.Value("t"), CultureInfo.InvariantCulture) * cvf
            retProps.lB = Double.Parse(row.Value("B"), CultureInfo.InvariantCulture) * cvf
            retProps.lHt = Double.Parse(row.Value("Ht"), CultureInfo.InvariantCulture) * cvf
            retProps.lt_des = Double.Parse(row.Value("t_des"), CultureInfo.InvariantCulture) * cvf
            retProps.lk_det = Double.Parse(row.Value("k_det"), CultureInfo.InvariantCulture) * cvf
            Return True
        End Function
        ''' <summary>
        ''' The display text is the value of the Name column.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class
    ''' <summary>
    ''' Parsed records keyed by the exact name passed to GetShapes, using the default case-sensitive
    ''' comparer. Entries are never removed here, so each one keeps the lengths converted with the
    ''' unit factor that was in effect when it was first read.
    ''' </summary>
    Private cache As New Dictionary(Of String, CrossSectionProviderAISC.CrossSectionProperties)
    ''' <summary>
    ''' Field initialisers run before the constructor body, so the table is loaded when New walks
    ''' its Name column. ReadProperties also reads it through this field.
    ''' </summary>
    Private tblRes As New IO1.TableResource("ShapesAISC.txt")
    Public Sub New(cp As CadPanel)
        MyBase.New(cp)
        ' One Add per table row registers its Name in the inherited lCrossSectionNames, always
        ' with False.
        For Each csName As String In tblRes.EnumerateColumn("Name")
            lCrossSectionNames.Add(csName, False)
        Next
    End Sub
    ''' <summary>
    ''' Builds the entities for one named section in eLst. Open profiles return one closed outline
    ''' in fills and Nothing in holes; hollow profiles return an outer fill and an inner hole. The
    ''' record goes out through crossSectionProps and bb receives the extent. Returns False only
    ''' when the name is not in the table; fills, holes, bb and crossSectionProps are then untouched
    ''' and the error text is dropped.
    ''' </summary>
    Public Overrides Function GetShapes(crossSectionName As String, eLst As EntityList, ByRef fills() As IeMeshableShape, ByRef holes() As IeMeshableShape, ByRef bb As BoundingBox, ByRef crossSectionProps As Object) As Boolean
        Dim pnts, pnts2 As List(Of Vector2d)
        Dim fld As CrossSectionProviderAISC.CrossSectionProperties = Nothing
        Dim cs As eShape
        Dim errorMsg As String = ""
        ' A cache hit skips the table lookup and all parsing. A miss parses the row and stores the
        ' record, so each name is parsed successfully only once per instance.
        If cache.ContainsKey(crossSectionName) Then
            fld = cache(crossSectionName)
        Else
            If Not CrossSectionProviderAISC.CrossSectionProperties.ReadProperties(Me, crossSectionName, fld, errorMsg) Then
                Return False
            End If
            cache.Add(crossSectionName, fld)
        End If
        ' Set before any geometry is built, so every call for the same name hands out the same
        ' cached record.
        crossSectionProps = fld
        ' A Type outside the listed names builds nothing, and fills, holes and bb keep what the
        ' caller passed.
        Select Case fld.Type
            ' Profiles with a single solid outline. Each case fills pnts with the outline's
            ' vertices in order and pnts2 with the midpoints of its fillet arcs; each midpoint is
            ' the middle vertex of a three-point run.
            Case "W", "M", "HP", "WT", "MT", "C", "MC", "S", "ST", "L"
                pnts = New List(Of Vector2d)(New Vector2d() {})
                pnts2 = New List(Of Vector2d)(New Vector2d() {})
                Select Case fld.Type
                    Case "W", "M", "HP", "WT", "MT"
                        Dim k1 As Double
                        Dim pnt As New Vector2d
                        Dim pnt2 As New Vector2d
                        ' k_1 is measured from the web centreline, so subtracting half the web
                        ' leaves the fillet radius. Example: k_1 = 1.0 and t_w = 0.5 give k1 =
                        ' 0.75, so a fillet that starts at x = k_1 ends on the web face at x =
                        ' 0.25 = t_w/2.
                        k1 = fld.k_1 - fld.t_w / 2.0
                        'pnt2 ist position of the fillet center on the bottom flange
                        If fld.Type = "WT" OrElse fld.Type = "MT" Then
                            ' Tee: start at the right side of the stem tip (y = 0) and rise to
                            ' where the top fillet starts, at d - t_f - k1, so the flange ends up
                            ' at the top of the shape.
                            pnt.SetValues(fld.t_w / 2, 0.0)
                            pnts.Add(pnt.Clone)
                            pnt(1) += (fld.d - (fld.t_f + k1))
                        Else
                            pnt.SetValues(-fld.b_f / 2.0, -fld.d / 2.0)
                            pnts.Add(pnt.Clone)
                            pnt(0) += fld.b_f
                            pnts.Add(pnt.Clone)
                            pnt(1) += fld.t_f
                            pnts.Add(pnt.Clone)
                            pnt(0) -= (fld.b_f / 2.0 - fld.k_1)
                            pnts.Add(pnt.Clone)
                            ' Each fillet copies its start point to pnt2 and shifts it by k1
                            ' toward the centre. Two 45° rotations about that centre then sweep a
                            ' quarter circle: the first result is the arc midpoint recorded in
                            ' pnts2 and the second is the arc end.
                            Vector2d.Assign(pnt, pnt2)
                            pnt2(1) += k1
                            Vector2d.Rotate(pnt, pnt2, -Math.PI / 4.0)
                            pnts.Add(pnt.Clone)
                            pnts2.Add(pnts.Last)
                            Vector2d.Rotate(pnt, pnt2, -Math.PI / 4.0)
                            pnts.Add(pnt.Clone)
                            ' Straight web face between the two fillets, d - 2(t_f + k1) high,
                            ' ending where the top-right fillet begins.
                            pnt(1) += (fld.d - 2 * (fld.t_f + k1))
                        End If
                        pnts.Add(pnt.Clone)
                        Vector2d.Assign(pnt, pnt2)
                        pnt2(0) += k1
                        Vector2d.Rotate(pnt, pnt2, -Math.PI / 4.0)
                        pnts.Add(pnt.Clone)
                        pnts2.Add(pnts.Last)
                        Vector2d.Rotate(pnt, pnt2, -Math.PI / 4.0)
                        pnts.Add(pnt.Clone)
                        pnt(0) += (fld.b_f / 2.0 - fld.k_1)
                        pnts.Add(pnt.Clone)
                        pnt(1) += fld.t_f
                        pnts.Add(pnt.Clone)
                        pnt(0) -= fld.b_f
                        pnts.Add(pnt.Clone)
                        pnt(1) -= fld.t_f
                        pnts.Add(pnt.Clone)
                        pnt(0) += (fld.b_f / 2.0 - fld.k_1)
                        pnts.Add(pnt.Clone)
                        Vector2d.Assign(pnt, pnt2)
                        pnt2(1) -= k1
                        Vector2d.Rotate(pnt, pnt2, -Math.PI / 4.0)
                        pnts.Add(pnt.Clone)
                        pnts2.Add(pnts.Last)
                        Vector2d.Rotate(pnt, pnt2, -Math.PI / 4.0)
                        ' Tee: after the top-left fillet, drop down the left stem face to (-t_w/2,
                        ' 0). This last point and the first point together span the stem tip.
                        If fld.Type = "WT" OrElse fld.Type = "MT" Then
                            pnts.Add(pnt.Clone)
                            pnt(1) -= (fld.d - (fld.t_f + k1))
                            pnts.Add(pnt.Clone)
                            ' The stem tip sits on y = 0 and the top of the flange on y = d, so
                            ' the box starts at (-b_f/2, 0).
                            bb = New BoundingBox(New Vector2d(-fld.b_f / 2.0, 0.0), fld.b_f, fld.d)
                        Else
                            pnts.Add(pnt.Clone)
                            pnt(1) -= (fld.d - 2 * (fld.t_f + k1))
                            pnts.Add(pnt.Clone)
                            Vector2d.Assign(pnt, pnt2)
                            pnt2(0) -= k1
                            Vector2d.Rotate(pnt, pnt2, -Math.PI / 4.0)
                            pnts.Add(pnt.Clone)
                            pnts2.Add(pnts.Last)
                            Vector2d.Rotate(pnt, pnt2, -Math.PI / 4.0)
                            pnts.Add(pnt.Clone)
                            pnt(0) -= (fld.b_f / 2.0 - fld.k_1)
                            pnts.Add(pnt.Clone)
                            ' Centred box. The final translation moves its lower-left corner from
                            ' (-b_f/2, -d/2) to the origin.
                            bb = New BoundingBox(New Vector2d(-fld.b_f / 2.0, -fld.d / 2.0), fld.b_f, fld.d)
                        End If
                    Case "S", "ST"
                        Dim pnt As New Vector2d
                        Dim pnt2 As New Vector2d
                        Dim x1, x2, x3, x4, x5, y1, y2, y3, y4, y5, tw, toe, alpha, k, v, ar As Double
                        ' alpha is used directly as the flange slope angle in radians, with k and
                        ' v as its cosine and sine. Each fillet sweeps π/2 - alpha, so beta is
                        ' half the sweep: rotating an arc end by beta about the centre gives the
                        ' arc midpoint.
                        alpha = 1.0 / 6.0
                        Dim beta As Double = (Math.PI / 2.0 - alpha) / 2.0
                        k = Math.Cos(alpha)
                        v = Math.Sin(alpha)
                        ' tw, equal to t_w here, is the web fillet radius, and toe is the radius
                        ' of the fillet at the flange tip.
                        tw = fld.t_w
                        toe = fld.t_f / 3.0
                        ' Horizontal run of the sloped inner face between the two fillets: half
                        ' the outstand, less the horizontal part (radius)(1 - v) of each fillet.
                        ar = (fld.b_f - fld.t_w) / 2.0 - (tw + toe) * (1.0 - v)
                        ' Heights measured from the outer face of the lower flange: y5 where the
                        ' web fillet meets the web, y4 where it meets the slope, y3 = y4 lowered
                        ' by ar/6 across the slope, y2 where the toe fillet meets the flange tip,
                        ' and y1 on the outer face.
                        y5 = fld.k_det
                        y4 = y5 - k * tw
                        y3 = y4 - ar / 6.0
                        y2 = y3 - k * toe
                        y1 = 0.0
                        x1 = fld.b_f / 2.0
                        x2 = fld.b_f / 2.0
                        ' x4 = x3 - ar works out to t_w/2 + tw(1 - v), so (x4, y4) lies exactly
                        ' one radius tw from the web fillet centre (x5 + tw, y5).
                        x3 = fld.b_f / 2.0 - toe * (1.0 - v)
                        x4 = x3 - ar
                        x5 = fld.t_w / 2.0
                        ' ST starts at the right side of the stem tip and skips the bottom flange.
                        ' The reflection below then turns y5..y1 into top-flange heights measured
                        ' down from d.
                        If fld.Type = "ST" Then
                            pnt.SetValues(fld.t_w / 2, 0.0)
                        Else
                            pnt.SetValues(x1, y1)
                            pnts.Add(pnt.Clone)
                            pnt.SetValues(x2, y2)
                            pnts.Add(pnt.Clone)
                            ' The toe fillet centre lies one toe radius inside the flange tip at
                            ' height y2.
                            pnt2.SetValues(x2 - toe, y2)
                            Vector2d.Rotate(pnt, pnt2, beta)
                            pnts.Add(pnt.Clone)
                            pnts2.Add(pnts.Last)
                            pnt.SetValues(x3, y3)
                            pnts.Add(pnt.Clone)
                            pnt.SetValues(x4, y4)
                            pnts.Add(pnt.Clone)
                            ' The web fillet centre lies one radius tw out from the web face at
                            ' height y5. Rotating the end on the slope by -beta gives the
                            ' midpoint.
                            pnt2.SetValues(x5 + tw, y5)
                            Vector2d.Rotate(pnt, pnt2, -beta)
                            pnts.Add(pnt.Clone)
                            pnts2.Add(pnts.Last)
                            pnt.SetValues(x5, y5)
                        End If

                        ' Reflect the heights to the upper flange. The pnt added next is still the
                        ' lower web point for S, or the stem tip for ST, so the segment after it
                        ' runs up the web face.
                        y5 = fld.d - y5
                        y4 = fld.d - y4
                        y3 = fld.d - y3
                        y2 = fld.d - y2
                        y1 = fld.d - y1
                        pnts.Add(pnt.Clone)
                        pnt.SetValues(x5, y5)
                        pnts.Add(pnt.Clone)
                        pnt2.SetValues(x5 + tw, y5)
                        Vector2d.Rotate(pnt, pnt2, -beta)
                        pnts.Add(pnt.Clone)
                        pnts2.Add(pnts.Last)
                        pnt.SetValues(x4, y4)
                        pnts.Add(pnt.Clone)
                        pnt.SetValues(x3, y3)
                        pnts.Add(pnt.Clone)
                        pnt2.SetValues(x2 - toe, y2)
                        Vector2d.Rotate(pnt, pnt2, beta)
                        pnts.Add(pnt.Clone)
                        pnts2.Add(pnts.Last)
                        pnt.SetValues(x2, y2)
                        pnts.Add(pnt.Clone)
                        ' The top right corner (x1, d) is taken before the x values are negated,
                        ' so it keeps its positive x. The point after it is the top left corner.
                        pnt.SetValues(x1, y1)
                        x1 *= -1
                        x2 *= -1
                        x3 *= -1
                        x4 *= -1
                        x5 *= -1
                        pnts.Add(pnt.Clone)
                        pnt.SetValues(x1, y1)
                        pnts.Add(pnt.Clone)
                        pnt.SetValues(x2, y2)
                        pnts.Add(pnt.Clone)
                        pnt2.SetValues(x2 + toe, y2)
                        Vector2d.Rotate(pnt, pnt2, beta)
                        pnts.Add(pnt.Clone)
                        pnts2.Add(pnts.Last)
                        pnt.SetValues(x3, y3)
                        pnts.Add(pnt.Clone)
                        pnt.SetValues(x4, y4)
                        pnts.Add(pnt.Clone)
                        pnt2.SetValues(x5 - tw, y5)
                        Vector2d.Rotate(pnt, pnt2, -beta)
                        pnts.Add(pnt.Clone)
                        pnts2.Add(pnts.Last)
                        pnt.SetValues(x5, y5)
                        ' ST finishes down the left stem face at (-t_w/2, 0). S reflects the
                        ' heights back to the bottom flange and repeats the lower run on the left,
                        ' finishing at (-b_f/2, 0).
                        If fld.Type = "ST" Then
                            pnts.Add(pnt.Clone)
                            pnt.SetValues(-fld.t_w / 2, 0.0)
                            pnts.Add(pnt.Clone)
                        Else
                            y5 = fld.d - y5
                            y4 = fld.d - y4
                            y3 = fld.d - y3
                            y2 = fld.d - y2
                            y1 = fld.d - y1
                            pnts.Add(pnt.Clone)
                            pnt.SetValues(x5, y5)
                            pnts.Add(pnt.Clone)
                            pnt2.SetValues(x5 - tw, y5)
                            Vector2d.Rotate(pnt, pnt2, -beta)
                            pnts.Add(pnt.Clone)
                            pnts2.Add(pnts.Last)
                            pnt.SetValues(x4, y4)
                            pnts.Add(pnt.Clone)
                            pnt.SetValues(x3, y3)
                            pnts.Add(pnt.Clone)
                            pnt2.SetValues(x2 + toe, y2)
                            Vector2d.Rotate(pnt, pnt2, beta)
                            pnts.Add(pnt.Clone)
                            pnts2.Add(pnts.Last)
                            pnt.SetValues(x2, y2)
                            pnts.Add(pnt.Clone)
                            pnt.SetValues(x1, y1)
                            pnts.Add(pnt.Clone)

                        End If
                        ' Both S and ST are built from y = 0 up to d.
                        bb = New BoundingBox(New Vector2d(-fld.b_f / 2.0, 0), fld.b_f, fld.d)
                    ' Channel with sloped inner flange faces. The outer back of the web is at x =
                    ' 0, its inner face at x = t_w, and the flanges reach x = b_f.
                    Case "C", "MC"
                        Dim slope, alpha, beta, tw, toe, k, v, ar As Double
                        Dim x(6), y(5) As Double
                        Dim pnt As New Vector2d
                        Dim pnt2 As New Vector2d
                        ' MC uses a shallower slope, 1/12 instead of 1/6. Here alpha is the
                        ' matching angle from Atan, and beta is again half of each fillet's sweep.
                        slope = 1.0 / 6.0
                        If fld.Type = "MC" Then
                            slope = 1.0 / 12.0
                        End If
                        alpha = Math.Atan(slope)
                        beta = (Math.PI / 2.0 - alpha) / 2.0
                        k = Math.Cos(alpha)
                        v = Math.Sin(alpha)
                        ' The web fillet radius is estimated from the thicknesses. Example: t_w =
                        ' 0.4 and t_f = 0.5 give tw = 0.22 + 0.15 = 0.37 and toe ≈ 0.167.
                        tw = fld.t_w * 0.55 + fld.t_f * 0.3
                        toe = fld.t_f / 3.0
                        ' A channel has one flange per side of the web, so ar spans the whole
                        ' outstand b_f - t_w less both fillets. x(5) = x(4) - ar then reduces to
                        ' t_w + tw(1 - v), one radius from the web fillet centre (x(6) + tw,
                        ' y(5)).
                        ar = fld.b_f - fld.t_w - (tw + toe) * (1.0 - v)
                        y(5) = fld.k_det
                        y(4) = y(5) - k * tw
                        y(3) = y(4) - ar * slope
                        y(2) = y(3) - k * toe
                        y(1) = 0.0
                        x(2) = fld.b_f
                        x(3) = fld.b_f
                        x(4) = fld.b_f - toe * (1.0 - v)
                        x(5) = x(4) - ar
                        x(6) = fld.t_w
                        ' Starts at the lower back corner (0, 0), runs out to the lower flange tip
                        ' and back in along the slope. The sequence is the right half of an S
                        ' shape, with x measured from the back of the web.
                        pnt.SetValues(0.0, 0.0)
                        pnts.Add(pnt.Clone)
                        pnt.SetValues(x(2), y(1))
                        pnts.Add(pnt.Clone)
                        pnt.SetValues(x(3), y(2))
                        pnts.Add(pnt.Clone)
                        pnt2.SetValues(x(3) - toe, y(2))
                        Vector2d.Rotate(pnt, pnt2, beta)
                        pnts.Add(pnt.Clone)
                        pnts2.Add(pnts.Last)
                        pnt.SetValues(x(4), y(3))
                        pnts.Add(pnt.Clone)
                        pnt.SetValues(x(5), y(4))
                        pnts.Add(pnt.Clone)
                        pnt2.SetValues(x(6) + tw, y(5))
                        Vector2d.Rotate(pnt, pnt2, -beta)
                        pnts.Add(pnt.Clone)
                        pnts2.Add(pnts.Last)
                        pnt.SetValues(x(6), y(5))
                        ' Reflect the heights to the upper flange. The points that follow climb
                        ' the inner face of the web, run out to the upper tip at (b_f, d) and end
                        ' at (0, d).
                        y(5) = fld.d - y(5)
                        y(4) = fld.d - y(4)
                        y(3) = fld.d - y(3)
                        y(2) = fld.d - y(2)
                        y(1) = fld.d - y(1)

                        pnts.Add(pnt.Clone)
                        pnt.SetValues(x(6), y(5))
                        pnts.Add(pnt.Clone)
                        pnt2.SetValues(x(6) + tw, y(5))
                        Vector2d.Rotate(pnt, pnt2, -beta)
                        pnts.Add(pnt.Clone)
                        pnts2.Add(pnts.Last)
                        pnt.SetValues(x(5), y(4))
                        pnts.Add(pnt.Clone)
                        pnt.SetValues(x(4), y(3))
                        pnts.Add(pnt.Clone)
                        pnt2.SetValues(x(3) - toe, y(2))
                        Vector2d.Rotate(pnt, pnt2, beta)
                        pnts.Add(pnt.Clone)
                        pnts2.Add(pnts.Last)
                        pnt.SetValues(x(3), y(2))
                        pnts.Add(pnt.Clone)
                        pnt.SetValues(x(2), y(1))
                        pnts.Add(pnt.Clone)
                        pnt.SetValues(0.0, y(1))
                        pnts.Add(pnt.Clone)
                        ' Already built from the origin, so the final translation is skipped.
                        bb = New BoundingBox(New Vector2d(0.0, 0.0), fld.b_f, fld.d)
                    ' Angle with its heel at the origin: horizontal leg of width B along y = 0,
                    ' vertical leg of height d along x = 0, both fld.t thick. The toe fillets have
                    ' radius t = fld.t/2 and the root fillet has radius t2 = fld.t. Each fillet is
                    ' walked in two steps of 0.293 and 0.707 of its radius (1 - cos 45° and sin
                    ' 45°), so the middle vertex is the arc midpoint.
                    Case "L"
                        Dim pnt As New Vector2d
                        Dim t, t2 As Double
                        t = fld.t / 2.0
                        t2 = fld.t
                        pnts.Add(pnt.Clone)
                        pnt(0) += fld.B
                        pnts.Add(pnt.Clone)
                        pnt(1) += fld.t / 2
                        pnts.Add(pnt.Clone)
                        pnt(0) -= t * 0.293
                        pnt(1) += t * 0.707
                        pnts.Add(pnt.Clone)
                        pnts2.Add(pnts.Last)
                        pnt(0) -= t * 0.707
                        pnt(1) += t * 0.293
                        pnts.Add(pnt.Clone)
                        ' Inner face of the horizontal leg, from the end of the toe fillet at x =
                        ' B - t to the start of the root fillet at x = fld.t + t2. Example: B = 4
                        ' and fld.t = 0.5 give a run of 2.75, from x = 3.75 to x = 1.0.
                        pnt(0) -= (fld.B - t - fld.t - t2)
                        pnts.Add(pnt.Clone)
                        pnt(0) -= t2 * 0.707
                        pnt(1) += t2 * 0.293
                        pnts.Add(pnt.Clone)
                        pnts2.Add(pnts.Last)
                        pnt(0) -= t2 * 0.293
                        pnt(1) += t2 * 0.707
                        pnts.Add(pnt.Clone)
                        ' Inner face of the vertical leg, from y = fld.t + t2 up to y = d - t. The
                        ' upper toe fillet then ends at x = t, and the last step left by t reaches
                        ' the outer corner (0, d).
                        pnt(1) += (fld.d - fld.t - t2 - t)
                        pnts.Add(pnt.Clone)
                        pnt(0) -= t * 0.293
                        pnt(1) += t * 0.707
                        pnts.Add(pnt.Clone)
                        pnts2.Add(pnts.Last)
                        pnt(0) -= t * 0.707
                        pnt(1) += t * 0.293
                        pnts.Add(pnt.Clone)
                        pnt(0) -= fld.t / 2.0
                        pnts.Add(pnt.Clone)
                        bb = New BoundingBox(New Vector2d(0.0, 0.0), fld.B, fld.d)
                End Select
                ' One closed shape per open profile. Each point passed to SetArcSegment is one
                ' that AddPointRange has just added.
                cs = New eShape(eLst)
                cs.Open()
                cs.AddPointRange(pnts)
                For Each pnt As Vector2d In pnts2
                    cs.EntityClass.SetArcSegment(cs, pnt, "")
                Next
                cs.HatchPattern = HatchPatternEnum.None
                cs.Close("")
                fills = {cs}
                ' Open profiles have no holes; the translation step checks holes for Nothing.
                holes = Nothing
            Case "HSS", "PIPE"
                Dim d As Double
                ' Rectangular HSS: two rounded rectangles centred on the origin, each walked from
                ' its right edge through four corner arcs. Each corner midpoint sits 0.293 of the
                ' radius in from both sides. The inner rectangle is built first and becomes the
                ' hole.
                If fld.Type = "HSS" AndAlso fld.OD = 0 Then
                    Dim pnt As Vector2d
                    Dim cs2 As eShape
                    Dim t, offset, b As Double
                    pnts = New List(Of Vector2d)(New Vector2d() {})
                    pnts2 = New List(Of Vector2d)(New Vector2d() {})
                    pnt = New Vector2d
                    ' t_des serves as the wall. The hole's half-sizes are the outside halves less
                    ' one wall, and its corner radius is one wall.
                    offset = fld.t_des
                    t = fld.Ht / 2 - offset
                    b = fld.B / 2 - offset
                    d = offset
                    pnt.SetValues(b, t - d)
                    pnts.Add(pnt.Clone)
                    pnt.SetValues(b - 0.293 * d, t - 0.293 * d)
                    pnts.Add(pnt.Clone)
                    pnts2.Add(pnts.Last)
                    pnt.SetValues(b - d, t)
                    pnts.Add(pnt.Clone)
                    pnt.SetValues(-b + d, t)
                    pnts.Add(pnt.Clone)
                    pnt.SetValues(-b + 0.293 * d, t - 0.293 * d)
                    pnts.Add(pnt.Clone)
                    pnts2.Add(pnts.Last)
                    pnt.SetValues(-b, t - d)
                    pnts.Add(pnt.Clone)
                    pnt.SetValues(-b, -t + d)
                    pnts.Add(pnt.Clone)
                    pnt.SetValues(-b + 0.293 * d, -t + 0.293 * d)
                    pnts.Add(pnt.Clone)
                    pnts2.Add(pnts.Last)
                    pnt.SetValues(-b + d, -t)
                    pnts.Add(pnt.Clone)
                    pnt.SetValues(b - d, -t)
                    pnts.Add(pnt.Clone)
                    pnt.SetValues(b - 0.293 * d, -t + 0.293 * d)
                    pnts.Add(pnt.Clone)
                    pnts2.Add(pnts.Last)
                    pnt.SetValues(b, -t + d)
                    pnts.Add(pnt.Clone)
                    cs2 = New eShape(eLst)
                    cs2.Open()
                    cs2.AddPointRange(pnts)
                    For Each arcPnt As Vector2d In pnts2
                        cs2.EntityClass.SetArcSegment(cs2, arcPnt, "")
                    Next
                    cs2.HatchPattern = HatchPatternEnum.None
                    cs2.Close("")
                    holes = {cs2}
                    pnts.Clear()
                    pnts2.Clear()

                    ' Outer outline: full half-sizes with a corner radius of two walls, so inner
                    ' and outer corners share centres. Example: B = 4, Ht = 6 and t_des = 0.25
                    ' give a hole 1.75 by 2.75 with radius 0.25 and an outline 2 by 3 with radius
                    ' 0.5, both with corner centres at (1.5, 2.5).
                    t = fld.Ht / 2
                    b = fld.B / 2
                    d = 2 * offset
                    pnt.SetValues(b, t - d)
                    pnts.Add(pnt.Clone)
                    pnt.SetValues(b - 0.293 * d, t - 0.293 * d)
                    pnts.Add(pnt.Clone)
                    pnts2.Add(pnts.Last)
                    pnt.SetValues(b - d, t)
                    pnts.Add(pnt.Clone)
                    pnt.SetValues(-b + d, t)
                    pnts.Add(pnt.Clone)
                    pnt.SetValues(-b + 0.293 * d, t - 0.293 * d)
                    pnts.Add(pnt.Clone)
                    pnts2.Add(pnts.Last)
                    pnt.SetValues(-b, t - d)
                    pnts.Add(pnt.Clone)
                    pnt.SetValues(-b, -t + d)
                    pnts.Add(pnt.Clone)
                    pnt.SetValues(-b + 0.293 * d, -t + 0.293 * d)
                    pnts.Add(pnt.Clone)
                    pnts2.Add(pnts.Last)
                    pnt.SetValues(-b + d, -t)
                    pnts.Add(pnt.Clone)
                    pnt.SetValues(b - d, -t)
                    pnts.Add(pnt.Clone)
                    pnt.SetValues(b - 0.293 * d, -t + 0.293 * d)
                    pnts.Add(pnt.Clone)
                    pnts2.Add(pnts.Last)
                    pnt.SetValues(b, -t + d)
                    pnts.Add(pnt.Clone)
                    cs2 = New eShape(eLst)
                    cs2.Open()
                    cs2.AddPointRange(pnts)
                    For Each arcPnt As Vector2d In pnts2
                        cs2.EntityClass.SetArcSegment(cs2, arcPnt, "")
                    Next
                    cs2.HatchPattern = HatchPatternEnum.None
                    cs2.Close("")
                    fills = {cs2}
                    ' b and t now hold the outer half-sizes, so the box is the full B by Ht,
                    ' centred.
                    bb = New BoundingBox(New Vector2d(-b, -t), fld.B, fld.Ht)
                Else
                    ' Round HSS or PIPE: two circles given only a radius, the outer one as fill
                    ' and the inner one as hole. Round HSS derives the inside diameter from the
                    ' wall, so OD 6.625 and t_des 0.28 give 6.065; PIPE reads its ID column.
                    Dim ceFld, ceHul As eCircle
                    Dim OD, ID As Double
                    OD = fld.OD
                    If fld.Type = "HSS" Then
                        ID = OD - 2 * fld.t_des
                    ElseIf fld.Type = "PIPE" Then
                        ID = fld.ID
                    End If
                    ceFld = New eCircle(eLst)
                    ceFld.Open()
                    ceFld.Radius = OD / 2
                    ceFld.HatchPattern = HatchPatternEnum.None
                    ceFld.Close("")
                    fills = {ceFld}
                    ceHul = New eCircle(eLst)
                    ceHul.Open()
                    ceHul.Radius = ID / 2
                    ceHul.HatchPattern = HatchPatternEnum.None
                    ceHul.Close("")
                    holes = {ceHul}
                    ' Square box of side OD, centred on the origin.
                    bb = New BoundingBox(New Vector2d(-OD / 2, -OD / 2), OD, OD)
                End If
        End Select
        ' Moves every result so the lower-left corner of the bounding box sits on the origin, the
        ' frame DrawSmall draws in. Example: a W shape with b_f = 8 and d = 12 has its box at (-4,
        ' -6), so all fills and holes shift by (4, 6).
        If bb.Location(0) <> 0.0 OrElse bb.Location(1) <> 0.0 Then
            Dim ce As IeMeshableShape
            Dim vec As New Vector2d(-bb.Location(0), -bb.Location(1))
            For Each ce In fills
                ' Each entity is reopened around its Translate and closed again, the same
                ' Open/Close pairing used when it was built.
                ce.Open()
                ce.EntityClass.Translate(ce, vec)
                ce.Close("")
            Next
            ' holes is Nothing for the single-outline profiles.
            If holes IsNot Nothing Then
                For Each ce In holes
                    ce.Open()
                    ce.EntityClass.Translate(ce, vec)
                    ce.Close("")
                Next
            End If
            ' The box location is reset to match the moved entities; its size is unchanged.
            bb.Location.SetValues(0, 0)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Below a view scale of 1.0 the simplified DrawSmall form is requested; at 1.0 and above it is
    ''' not.
    ''' </summary>
    Public Overrides Function ShouldDrawSmall(viewScale As Double) As Boolean
        Return viewScale < 1.0
    End Function
End Class
