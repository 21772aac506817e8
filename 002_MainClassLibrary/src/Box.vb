Option Explicit On

''' <summary>
''' Provides basic methods for construction and modification of arbitrary boxes.
''' </summary>
Public MustInherit Class Box

	Implements IBox
	''' <summary>
	''' lDiagonal is only recomputed by the Width/Height setters, SetDimensionsInternal and the
	''' TryParse overloads. Direct writes to these fields from a subclass leave it stale.
	''' </summary>
	Protected lHeight As Double
	Protected lLocation As Vector2d
	Protected lWidth As Double
	Event Changed As ObjectChangedEventHandler Implements IBox.Changed
	Public MustOverride ReadOnly Property Bottom As Double Implements IBox.Bottom
	Public MustOverride ReadOnly Property Left As Double Implements IBox.Left
	Public MustOverride ReadOnly Property Right As Double Implements IBox.Right
	Public MustOverride ReadOnly Property Top As Double Implements IBox.Top
	Public MustOverride Function Clone1() As IBox Implements IBox.Clone
	Public MustOverride Function GetBottomRight() As Vector2d Implements IBox.GetBottomRight
	Public MustOverride Function GetPoints(closed As Boolean) As Vector2d() Implements IBox.GetPoints
	Public MustOverride Function GetTopLeft() As Vector2d Implements IBox.GetTopLeft
	Public MustOverride Function GetTopRight() As Vector2d Implements IBox.GetTopRight
	Public MustOverride Function TransformToGlobal(localPoint As Vector2d) As Vector2d Implements IBox.TransformToGlobal
	Public MustOverride Function TransformToLocal(point As Vector2d) As Vector2d Implements IBox.TransformToLocal
	''' <summary>
	''' Gets or sets the angle between the x-axis of the global coordinate system and the width-edge of the box. 
	''' </summary>    
	Public Overridable Property Angle As Double Implements IBox.Angle
		Get
			Return lAngle
		End Get
		Set(value As Double)
			lAngle = value
			' Math.Cos and Math.Sin take radians, so Angle is in radians. lAngle and
			' lOrientationVector must change together. Assign and the TryParse overloads also set
			' both.
			lOrientationVector.SetValues(Math.Cos(Angle), Math.Sin(Angle))
			OnChanged(New ObjectChangedEventArgs(Me, "Angle"))
		End Set
	End Property


	''' <summary>
	''' Returns the diagonal of the bounding rectangle (the distance from the bottom left (0,0) corner to the top right corner).
	''' </summary>
	Public ReadOnly Property Diagonal() As Double Implements IBox.Diagonal
		Get
			Return lDiagonal
		End Get
	End Property


	''' <summary>
	''' Gets or sets the height of the rectangle defining the box. Raises an error if the value is negative.
	''' </summary>
	Public Property Height() As Double Implements IBox.Height
		Get
			Return lHeight
		End Get
		Set(ByVal value As Double)
			If value >= 0 Then
				lHeight = value
			Else
				Throw New Exception("Height must be greater than or equal to zero.")
			End If
			' For example, width 3 and height 4 give a diagonal of 5. A negative value throws
			' before this line, leaving the fields unchanged and raising no event.
			lDiagonal = Math.Sqrt(lWidth ^ 2 + lHeight ^ 2)
			OnChanged(New ObjectChangedEventArgs(Me, "Height"))
		End Set
	End Property
    ''' <summary>
    ''' This returns the box's own vector, not a copy. Editing its components moves the box and
    ''' reaches OnChanged only through the Validated handler.
    ''' </summary>
    Public ReadOnly Property Location() As Vector2d Implements IBox.Location
		Get
			Return lLocation
		End Get
    End Property

    Public ReadOnly Property OrientationVector() As Vector2d
		Get
			Return lOrientationVector
		End Get
	End Property


	''' <summary>
	''' Determines whether changes to the box raise the changed event.
	''' </summary>
    Public Property SuppressChangeEvent() As Boolean
		Get
			Return lSuppressChangeEvent
		End Get
		Set(ByVal value As Boolean)
			lSuppressChangeEvent = value
		End Set
	End Property

	''' <summary>
	''' Gets or sets the width of the rectangle defining the box. Raises an error if the value is negative.
	''' </summary>   
	Public Property Width() As Double Implements IBox.Width
		Get
			Return lWidth
		End Get
		Set(ByVal value As Double)
			If value >= 0 Then
				lWidth = value
			Else
				Throw New Exception("Width must be greater than or equal to zero.")
			End If
			' Same rule as Height: the diagonal is recomputed from both sides after a valid
			' assignment.
			lDiagonal = Math.Sqrt(lWidth ^ 2 + lHeight ^ 2)
			OnChanged(New ObjectChangedEventArgs(Me, "Width"))
		End Set
	End Property

	''' <summary>
	''' Gets the x-coordinate of the bottom left corner of the box.
	''' </summary>
	Public Property X() As Double Implements IBox.X
		Get
			Return lLocation(0)
		End Get
		Set(value As Double)
			' No event is raised here. Any notification comes through the location's Validated
			' event, handled by Location_Validated.
			Location(0) = value
		End Set
	End Property


	''' <summary>
	''' Gets the y-coordinate of the bottom left corner of the box.
	''' </summary>
	Public Property Y() As Double Implements IBox.Y
		Get
			Return lLocation(1)
		End Get
		Set(value As Double)
			Location(1) = value
		End Set
	End Property

	''' <summary>
	''' Returns a new Vector2d containing the local coordinates of the bottom-left corner of the box.
	''' </summary>
	Public Function GetBottomLeft() As Vector2d Implements IBox.GetBottomLeft
		Return lLocation.Clone
	End Function
	''' <summary>
	''' Forwards validation of the location vector as a "Location" change, so direct edits to
	''' Location are reported.
	''' </summary>
	Private Sub Location_Validated(sender As Object, e As System.EventArgs)
		OnChanged(New ObjectChangedEventArgs(Me, "Location"))
	End Sub
    ''' <summary>
    ''' Sets all properties to default values and sets orientation vector components to 1 and 0 (alignment parallel to positive x-axis).
    ''' </summary>
	Public Sub New()
		lOrientationVector = New Vector2d(1, 0)
		lLocation = New Vector2d
		' Every constructor must attach this handler to the vector it stores in lLocation.
		AddHandler lLocation.Validated, AddressOf Location_Validated
	End Sub
    ''' <summary>
    ''' Sets values to the given parameters and sets orientation vector components to 1 and 0 (alignment parallel to positive x-axis).
    ''' </summary>
	Public Sub New(x As Double, y As Double, width As Double, height As Double)
		lOrientationVector = New Vector2d(1, 0)
		lLocation = New Vector2d(x, y)
		AddHandler lLocation.Validated, AddressOf Location_Validated
		' SetDimensionsInternal raises no event during construction, and a negative width or
		' height throws from the constructor.
		SetDimensionsInternal(width, height)
	End Sub
    ''' <summary>
    ''' Sets values to the given parameters and sets orientation vector components to 1 and 0 (alignment parallel to positive x-axis).
    ''' </summary>
	Public Sub New(location As Vector2d, width As Double, height As Double)
		lOrientationVector = New Vector2d(1, 0)
        ' The handler is attached to the cloned instance the box holds, not to the vector the
        ' caller passed.
        lLocation = location.Clone
		AddHandler lLocation.Validated, AddressOf Location_Validated
		SetDimensionsInternal(width, height)
	End Sub

	''' <summary>
	''' Detaches every handler of the Changed event.
	''' </summary>
	Public Sub ClearChangeHandlers()
		ChangedEvent = Nothing
	End Sub

	''' <summary>
	''' Raises the changed event if SuppressChangeEvent = False, and passes the given arguments.
	''' </summary>
	Protected Overridable Sub OnChanged(e As ObjectChangedEventArgs)
		' Changes made while suppressed are not queued or reported later.
		If Not lSuppressChangeEvent Then
			RaiseEvent Changed(Me, e)
		End If
	End Sub

	''' <summary>
	''' Sets the Width and Height properties and raises the changed event if SuppressChangeEvent = False.
	''' </summary>
	Public Overloads Sub SetDimensions(width As Double, height As Double)
		SetDimensionsInternal(width, height)
		' Changed is raised even when the dimensions were unchanged and SetDimensionsInternal
		' exited early. No property name is passed.
		OnChanged(New ObjectChangedEventArgs(Me))
	End Sub
	''' <summary>
	''' Sets the Width and Height properties without raising the changed event.
	''' </summary>
	Private Overloads Sub SetDimensionsInternal(width As Double, height As Double)
		' Nothing changes and lDiagonal stays valid, including a new box given width = height = 0,
		' whose fields already hold 0.
		If lWidth = width AndAlso lHeight = height Then
			Exit Sub
		End If

		' Height is stored before width is checked. A negative width therefore throws with the new
		' height already stored and lDiagonal not yet updated.
		If height >= 0 Then
			lHeight = height
		Else
			Throw New Exception("Height must be greater than or equal to zero.")
		End If

		If width >= 0 Then
			lWidth = width
		Else
			Throw New Exception("Width must be greater than or equal to zero.")
		End If

		lDiagonal = Math.Sqrt(lWidth ^ 2 + lHeight ^ 2)
	End Sub

	''' <summary>
	''' Sets the properties of the box to the values from another box.
	''' </summary>
    Public Overridable Overloads Sub SetValues(b As BoxAligned)
		' Copies location and dimensions only; the angle of this box is kept.
		SetValues(b.Location, b.Width, b.Height)
	End Sub
	''' <summary>
	''' Sets the location and dimensions of the box to the values from the parameters.
	''' </summary>
	Public Overloads Sub SetValues(location As Vector2d, width As Double, height As Double)
		' This compares through Vector2d's = operator. An unchanged box raises no event.
		If lLocation = location AndAlso lWidth = width AndAlso lHeight = height Then
			Exit Sub
		End If

		' Validation is switched off while the vector is copied. This keeps Location_Validated
		' from raising a separate "Location" change in addition to the single Changed raised
		' below.
		lLocation.CausesValidation = False
		Vector2d.Assign(location, lLocation)
		lLocation.CausesValidation = True
		SetDimensionsInternal(width, height)
		OnChanged(New ObjectChangedEventArgs(Me))
	End Sub
	''' <summary>
	''' Sets the location and dimensions of the box to the values from the parameters.
	''' </summary>
	Public Overloads Sub SetValues(x As Double, y As Double, width As Double, height As Double)
		If lLocation(0) = x AndAlso lLocation(1) = y AndAlso lWidth = width AndAlso lHeight = height Then
			Exit Sub
		End If

		lLocation.CausesValidation = False
		lLocation.SetValues(x, y)
		lLocation.CausesValidation = True
		SetDimensionsInternal(width, height)
		OnChanged(New ObjectChangedEventArgs(Me))
	End Sub
	''' <summary>
	''' Defines the values from two points representing the first and third corner of the box (bottom left = (0,0)).
	''' </summary>
	Public Overloads Sub SetValues(corner0 As Vector2d, corner1 As Vector2d)
		' The corners may be given in any order and are taken as global coordinates; the angle is
		' not changed. For example, (5, 1) and (2, 4) give x = 2, y = 1, w = 3, h = 3.
		Dim x As Double
		Dim y As Double
		Dim minX As Double = Math.Min(corner0(0), corner1(0))
		Dim maxX As Double = Math.Max(corner0(0), corner1(0))
		Dim minY As Double = Math.Min(corner0(1), corner1(1))
		Dim maxY As Double = Math.Max(corner0(1), corner1(1))

		x = minX
		y = minY
		Dim w As Double = maxX - minX
		Dim h As Double = maxY - minY


		SetValues(x, y, w, h)
	End Sub

	''' <summary>
	''' Returns a string representation of the box in the form BL = (x, y); W = width; H = height; A = angle, where each value is formatted according to the given format string.
	''' </summary>
	''' <param name="format">The string used to format each value.</param>
	Overloads Function ToString(format As String) As String
		Return "BL = " & lLocation.ToString(format) & "; W = " & lWidth.ToString(format) & "; H = " & lHeight.ToString(format) & "; A = " & Angle.ToString(format)
	End Function
    ''' <summary>
    ''' Returns a string representation of the box in the form BL = (x, y); W = width; H = height; A = angle, using a default format.
    ''' </summary>
	Overloads Overrides Function ToString() As String
		' Scientific format with an explicit sign on mantissa and exponent; for example, 12.5
		' gives "+1.25000e+01".
		Dim format = "+0.00000e+00;-0.00000e+00"
		Return "BL = " & lLocation.ToString(format) & "; W = " & lWidth.ToString(format) & "; H = " & lHeight.ToString(format) & "; A = " & Angle.ToString(format)
	End Function
	''' <summary>
	''' Returns a string of the form Left, Right, Bottom, Top, Angle
	''' </summary>
	Function ToStringLRBTA() As String
		Dim format = "+0.00000e+00;-0.00000e+00"
		Return "LRBTA = " & Left.ToString(format) & ", " & Right.ToString(format) & ", " & Bottom.ToString(format) &
		", " & Top.ToString(format) & ", " & Angle.ToString(format)
	End Function
	''' <summary>
	''' Sets the properties of one box to the values of another box.
	''' </summary>
	Public Overloads Shared Sub Assign(source As IBox, destination As Box)
		' The angle fields are written directly so the Angle setter raises no event. If location
		' and dimensions already match, SetValues exits early, and the angle change is not
		' reported at all.
		destination.lAngle = source.Angle
		destination.lOrientationVector.SetValues(Math.Cos(destination.lAngle), Math.Sin(destination.lAngle))
		destination.SetValues(source.Location, source.Width, source.Height)
	End Sub
	''' <summary>
	''' Checks whether a given point is inside the given box.
	''' </summary>
	''' <param name="bx">The box in question.</param>
	''' <param name="point">The point to check.</param>
	''' <param name="includeOnEdge">If true, a point on the edge is considered to be in the interior of the box.</param>
	Public Overloads Shared Function Contains(bx As IBox, point As Vector2d, includeOnEdge As Boolean) As Boolean
		' In local coordinates the box spans 0 to Width in x and 0 to Height in y.
		Dim p As Vector2d = bx.TransformToLocal(point)
		If includeOnEdge Then
			' The edge case widens the box by point.EPS. The strict case uses no tolerance, so
			' points on an edge are outside.
			If -point.EPS <= p(0) AndAlso p(0) - bx.Width <= point.EPS AndAlso -point.EPS <= p(1) AndAlso p(1) - bx.Height <= point.EPS Then
				Return True
			Else
				Return False
			End If
		Else
			If 0 < p(0) AndAlso p(0) - bx.Width < 0 AndAlso 0 < p(1) AndAlso p(1) - bx.Height < 0 Then
				Return True
			Else
				Return False
			End If
		End If
	End Function
	''' <summary>
	''' Checks whether one box is inside another box.
	''' </summary>
	''' <param name="bx0">The box to check for inclusion in bx1.</param>
	''' <param name="bx1">The box to check for inclusion of bx0.</param>
	''' <param name="includeIntersection">If true, the function returns True if the boxes overlap, not just if one is entirely within the other.</param>
	Public Overloads Shared Function Contains(bx0 As IBox, bx1 As IBox, includeIntersection As Boolean) As Boolean
		' The closed outline of bx1 is tested against bx0. Without includeIntersection, every
		' corner of bx1 must lie strictly inside bx0.
		Return Contains(bx0, bx1.GetPoints(True), includeIntersection)
	End Function
	''' <summary>
	''' Checks whether all elements of an IList are inside the given box.
	''' </summary>
	''' <param name="bx">The box in question.</param>
	''' <param name="points">The list of points in question.</param>
	''' <param name="includeIntersection">If true, the function returns True if the points are on or overlapping the box, not just if all points are entirely within the box.</param>
	Public Overloads Shared Function Contains(bx As IBox, points As IList(Of Vector2d), includeIntersection As Boolean) As Boolean
		' Points are treated as an open polyline; the last point is not joined to the first. An
		' empty list gives False here and True in the strict branch.
		If includeIntersection Then
			For Each p As Vector2d In points
				If Contains(bx, p, True) Then
					Return True
				End If
			Next
			If Intersects(bx, points, Nothing, 0.000001, True) Then
				Return True
			Else
				Return False
			End If
		Else
			For Each p As Vector2d In points
				If Not Contains(bx, p, False) Then
					Return False
				End If
			Next
			Return True
		End If
	End Function
	''' <summary>
	''' Checks whether all of the points are inside the given box.
	''' </summary>
	''' <param name="bx">The box in question.</param>
	''' <param name="points">The array of points in question.</param>
	''' <param name="includeIntersection">If true, the function returns True if the points are on or overlapping the box, not just if all points are entirely within the box.</param>
	Public Overloads Shared Function Contains(bx As IBox, includeIntersection As Boolean, ParamArray points As Vector2d()) As Boolean
		If includeIntersection Then
			For Each p As Vector2d In points
				If Contains(bx, p, True) Then
					Return True
				End If
			Next
			If Intersects(bx, points, Nothing, 0.000001, True) Then
				Return True
			Else
				Return False
			End If
		Else
			For Each p As Vector2d In points
				If Not Contains(bx, p, False) Then
					Return False
				End If
			Next
			Return True
		End If
	End Function
	''' <summary>
	''' Checks whether the given circle is inside or overlapping the box.
	''' </summary>
	''' <param name="bx">The box in question.</param>
	''' <param name="center">The center point of the circle.</param>
	''' <param name="radius">The radius of the circle.</param>
	''' <param name="includeIntersection">If true, the function returns true if any portion of the circle overlaps the box, otherwise the function returns true only if the entire circle is within the interior of the box.</param>
	Public Overloads Shared Function Contains(bx As IBox, center As Vector2d, radius As Double, includeIntersection As Boolean) As Boolean
		Dim bxPoints() As Vector2d
		bxPoints = bx.GetPoints(True)
		If includeIntersection Then
			' A fully contained circle returns before the edge test. Otherwise only a crossing of
			' the box outline counts.
			If Contains(bx, center, radius, False) Then
				Return True
			End If
			If Intersects(bx, center, radius, Nothing, 0.000001, True) Then
				Return True
			End If
			Return False
		Else
			' The center must be strictly inside, and the radius may not exceed the distance to
			' any edge line. For a 10 by 4 box centered at local (5, 2), radius 2 is contained and
			' 2.1 is not.
			If Contains(bx, center, False) Then
				Dim i As Integer
				Dim p0, p1 As Vector2d
				For i = 0 To bxPoints.Length - 2
					p0 = bxPoints(i)
					p1 = bxPoints(i + 1)
					If radius > Vector2d.Distance(center, p0, p1, OnSegmentOptionEnum.Extend) Then
						Return False
					End If
				Next
				Return True
			Else
				Return False
			End If
		End If
	End Function	
	''' <summary>
	''' Checks whether the given circular arc is inside or overlapping the box.
	''' </summary>
	''' <param name="bx">The box in question.</param>
	''' <param name="center">The center point of the circle.</param>
	''' <param name="radius">The radius of the circle.</param>
	''' <param name="startAngle">The angle of rotation in radians from the positive x-axis at which the arc begins.</param>
	''' <param name="sweepAngle">The angle of rotation in radians subtended by the arc.</param>
	''' <param name="includeIntersection">If true, the function returns true if any portion of the circle overlaps the box, otherwise the function returns true only if the entire circle is within the interior of the box.</param>
	Public Overloads Shared Function Contains(bx As IBox, center As Vector2d, radius As Double, startAngle As Double, sweepAngle As Double, includeIntersection As Boolean) As Boolean
		If includeIntersection Then
			If Contains(bx, center, radius, startAngle, sweepAngle, False) Then
				Return True
			End If
			If Intersects(bx, center, radius, startAngle, sweepAngle, Nothing, 0.000001, True) Then
				Return True
			End If
			Return False
		Else
			Dim circleSegmentPoints As New List(Of Vector2d)
			' Only the two arc endpoints and the points from Vector2d.GetQuadrants are tested
			' against the box.
			circleSegmentPoints.Add(New Vector2d(center(0) + radius * Math.Cos(startAngle), center(1) + radius * Math.Sin(startAngle)))
			circleSegmentPoints.Add(New Vector2d(center(0) + radius * Math.Cos(startAngle + sweepAngle), center(1) + radius * Math.Sin(startAngle + sweepAngle)))
			circleSegmentPoints.AddRange(Vector2d.GetQuadrants(center, radius, startAngle, sweepAngle))
			For Each p As Vector2d In circleSegmentPoints
				If Not Contains(bx, p, False) Then
					Return False
				End If
			Next
			Return True
		End If
	End Function

	''' <summary>
	''' Gets the closest point on/in the box to the given point (if the point is in the box, the returned value is the given point).
	''' </summary>
	''' <param name="bx">The box.</param>
	''' <param name="point">The point outside the box.</param>
	Public Overloads Shared Function GetClosestPointInside(bx As IBox, point As Vector2d) As Vector2d
		Dim lp As Vector2d = bx.TransformToLocal(point)
		' Regions are classified in local coordinates with point.EPS as tolerance. Outside points
		' map to a corner or to the perpendicular foot on an edge.
		If lp(0) < -point.EPS Then
			' Target point is left of box
			If lp(1) < -point.EPS Then
				' Target point is below the bottom-left corner
				Return bx.GetBottomLeft
			ElseIf point.EPS < lp(1) - bx.Height Then
				' Target point is above the top-left corner
				Return bx.GetTopLeft
			Else
				' Target point is left of the left edge
				Return bx.TransformToGlobal(New Vector2d(bx.Left, lp(1)))
			End If
		ElseIf point.EPS < lp(0) - bx.Width Then
			' Target point is right of box
			If lp(1) < -point.EPS Then
				' Target point is below the bottom-right corner
				Return bx.GetBottomRight
			ElseIf point.EPS < lp(1) - bx.Height Then
				' Target point is above the top-right corner
				Return bx.GetTopRight
			Else
				' Target point is right of the right edge
				Return bx.TransformToGlobal(New Vector2d(bx.Right, lp(1)))
			End If
		Else
			' Target point is within the x-bounds of the box
			If lp(1) < -point.EPS Then
				' Target point is below the bottom edge
				Return bx.TransformToGlobal(New Vector2d(lp(0), bx.Bottom))
			ElseIf point.EPS < lp(1) - bx.Height Then
				' Target point is above the top edge
				Return bx.TransformToGlobal(New Vector2d(lp(0), bx.Top))
			Else
				' Target point is inside box
				Return point.Clone
			End If
		End If
	End Function
	''' <summary>
	''' Returns a GraphicsPath object representing the box.
	''' </summary>
	''' <param name="bx">The box to use.</param>
	Public Shared Function GraphicsPath(bx As IBox) As System.Drawing.Drawing2D.GraphicsPath
		Dim gp As New System.Drawing.Drawing2D.GraphicsPath
		Dim bxPoints() As Vector2d = bx.GetPoints(True)
		Dim i As Integer
		' GetPoints(True) repeats the first point at the end, so Length - 1 segments cover all
		' four edges.
		For i = 0 To bxPoints.Length - 2
			gp.AddLine(Vector2d.ConvertTo(bxPoints(i)), Vector2d.ConvertTo(bxPoints(i + 1)))
		Next
		Return gp
	End Function

	''' <summary>
	''' Expands Width and Height values by 2 * offset, and translates the bottom left corner by -offset in the local x and y orientation.
	''' </summary>
	''' <param name="b">The box to modify.</param>
	''' <param name="offset">The amount of expansion of the box.</param>
	Public Shared Sub Inflate(b As Box, offset As Double)
		' The offset is applied along the local axes. For example, a 10 by 4 box with offset 1
		' becomes 12 by 6, moved by (-1, -1) locally. An offset below -Width/2 or -Height/2 makes
		' SetValues throw after the location has been copied.
		Dim p As New Vector2d(-offset, -offset)
		Dim deltaLoc = b.TransformToGlobal(p)
		b.SetValues(deltaLoc, b.Width + 2 * offset, b.Height + 2 * offset)
	End Sub
	''' <summary>
	''' Checks whether a given box has an intersection with another given box, i.e. whether a point lies on the edge of both boxes, and adds the points of intersection (if any) to a given list of points if not null.
	''' </summary>
	''' <param name="bx0">One of the boxes to check for intersection.</param>
	''' <param name="bx1">The other box to check for intersection.</param>
	''' <param name="returnPoints">Optional argument containing a list of points that will be populated with the points of intersection, if not passed, the function returns no values through the argument.</param>
	''' <param name="fuzz">Optional argument specifying the tolerance. Default = 1E-6.</param>
	''' <param name="singleIntersection">If true, the algorithm stops iteration when an intersection is found and an arbitrary point of intersection is returned. This saves time when checking for mutual exclusion of the boxes.</param>
	Public Overloads Shared Function Intersects(bx0 As IBox, bx1 As IBox, Optional ByRef returnPoints As List(Of Vector2d) = Nothing, Optional fuzz As Double = 0.000001, Optional singleIntersection As Boolean = False) As Boolean
		' Only edge crossings count. A box lying entirely inside the other, with no shared edge
		' point, gives False.
		Return Intersects(bx0, bx1.GetPoints(True), returnPoints, fuzz, singleIntersection)
	End Function
    ''' <summary>
    ''' Checks whether a given box has an intersection with a list of vectors, i.e. whether a point lies on the edge of both the box and IList, and adds the points of intersection (if any) to a given list of points if not null.
    ''' </summary>
    ''' <param name="bx">The box to check for intersection.</param>
    ''' <param name="points">The list of points to check for intersection</param>
    ''' <param name="returnPoints">Optional argument containing a list of points that will be populated with the points of intersection, if not passed, the function returns no values through the argument.</param>
    ''' <param name="fuzz">Optional argument specifying the tolerance. Default = 1E-6.</param>
    ''' <param name="singleIntersection">If true, the algorithm stops iteration when an intersection is found and an arbitrary point of intersection is returned. This saves time when checking for mutual exclusion of objects.</param>
    Public Overloads Shared Function Intersects(bx As IBox, points As IList(Of Vector2d), Optional ByRef returnPoints As List(Of Vector2d) = Nothing, Optional fuzz As Double = 0.000001, Optional singleIntersection As Boolean = False) As Boolean
		Dim anyIntersection As Boolean = False
		Dim start, final As Vector2d
		Dim i As Integer
		' Consecutive pairs only, so fewer than two points give False.
		For i = 0 To points.Count - 2
			start = points(i)
			final = points(i + 1)
			If Intersects(bx, start, final, returnPoints, fuzz, singleIntersection) Then
				anyIntersection = True
				If singleIntersection Then
					Exit For
				End If
			End If
		Next
		Return anyIntersection
	End Function
	''' <summary>
    ''' Checks whether a given box has an intersection with the edges of the polygon defined by a given list of vectors, i.e. whether a point lies on the edge of both the box and the polygon, and adds the points of intersection (if any) to a given list of points if not null.
	''' </summary>
	''' <param name="bx">The box to check for intersection.</param>
	''' <param name="points">The list of points to check for intersection</param>
    ''' <param name="returnPoints">Optional argument containing a list of points that will be populated with the points of intersection, if not passed, the function returns no values through the argument.</param>
	''' <param name="fuzz">Optional argument specifying the tolerance. Default = 1E-6.</param>
    ''' <param name="singleIntersection">If true, the algorithm stops iteration when an intersection is found and an arbitrary point of intersection is returned. This saves time when checking for mutual exclusion of objects.</param>
	Public Overloads Shared Function Intersects(bx As IBox, points As Vector2d(), Optional ByRef returnPoints As List(Of Vector2d) = Nothing, Optional fuzz As Double = 0.000001, Optional singleIntersection As Boolean = False) As Boolean
		Dim anyIntersection As Boolean = False
		Dim start, final As Vector2d
		Dim i As Integer
		For i = 0 To points.Length - 2
			start = points(i)
			final = points(i + 1)
			If Intersects(bx, start, final, returnPoints, fuzz, singleIntersection) Then
				anyIntersection = True
				If singleIntersection Then
					Exit For
				End If
			End If
		Next
		Return anyIntersection
	End Function
    ''' <summary>
	''' Checks whether a given box has an intersection with a given line segment, i.e. whether a point lies on the edge of both the box and the line segment, and adds the points of intersection (if any) to a given list of points if not null.
    ''' </summary>
    ''' <param name="bx">The box to check for intersection.</param>
    ''' <param name="startPoint">The first point of the line segment to check for intersection.</param>
    ''' <param name="endPoint">The last point of the line segment to check for intersection.</param>
    ''' <param name="returnPoints">Optional argument containing a list of points that will be populated with the points of intersection, if not passed, the function returns no values through the argument.</param>
    ''' <param name="fuzz">Optional argument specifying the tolerance. Default = 1E-6.</param>
    ''' <param name="singleIntersection">If true, the algorithm stops iteration when an intersection is found and an arbitrary point of intersection is returned. This saves time when checking for mutual exclusion of objects.</param>
	Public Overloads Shared Function Intersects(bx As IBox, startPoint As Vector2d, endPoint As Vector2d, Optional ByRef returnPoints As List(Of Vector2d) = Nothing, Optional fuzz As Double = 0.000001, Optional singleIntersection As Boolean = False) As Boolean
		Dim sp As Vector2d = bx.TransformToLocal(startPoint)
		Dim ep As Vector2d = bx.TransformToLocal(endPoint)
		Dim p As New Vector2d
		Dim anyIntersection As Boolean = False
		Dim fuzzSquare As Double = fuzz ^ 2
		' Horizontal-segment branch, tested in local coordinates. sp(1) * (sp(1) - Height) is zero
		' or negative only when the segment's y lies between 0 and Height. For example, y = 2 and
		' Height = 4 give -4. The product is compared with fuzz, not with a distance.
		If Math.Abs(ep(1) - sp(1)) < startPoint.EPS Then
			If sp(1) * (sp(1) - bx.Height) <= fuzz Then
				' A non-positive product means the endpoints lie on opposite sides of x = 0, or
				' one lies on it. So the segment crosses the left edge at (0, y). A segment lying
				' along the bottom or top edge is reported only where it crosses the left or right
				' edge.
				If sp(0) * ep(0) <= fuzzSquare Then
					p.SetValues(0, sp(1))
					If returnPoints IsNot Nothing Then
						returnPoints.Add(bx.TransformToGlobal(p))
					End If
					anyIntersection = True
					If singleIntersection Then
						Return anyIntersection
					End If
				End If
				If (sp(0) - bx.Width) * (ep(0) - bx.Width) <= fuzzSquare Then
					p.SetValues(bx.Width, sp(1))
					If returnPoints IsNot Nothing Then
						returnPoints.Add(bx.TransformToGlobal(p))
					End If
					anyIntersection = True
					If singleIntersection Then
						Return anyIntersection
					End If
				End If
			End If
		ElseIf Math.Abs(ep(0) - sp(0)) < startPoint.EPS Then
			' Vertical-segment branch, the mirror of the horizontal one. Here both product tests
			' compare with fuzz rather than fuzzSquare.
			If sp(0) * (sp(0) - bx.Width) <= fuzz Then
				If sp(1) * ep(1) <= fuzz Then
					p.SetValues(sp(0), 0)
					If returnPoints IsNot Nothing Then
						returnPoints.Add(bx.TransformToGlobal(p))
					End If
					anyIntersection = True
					If singleIntersection Then
						Return anyIntersection
					End If
				End If
				If (sp(1) - bx.Height) * (ep(1) - bx.Height) <= fuzz Then
					p.SetValues(sp(0), bx.Height)
					If returnPoints IsNot Nothing Then
						returnPoints.Add(bx.TransformToGlobal(p))
					End If
					anyIntersection = True
					If singleIntersection Then
						Return anyIntersection
					End If
				End If
			End If
		Else
			' Line is neither parallel to nor orthogonal to the x-axis
			Dim i As Integer
			' The two branches above ensure the slope is neither near zero nor infinite. For
			' example, (-1, 1) to (3, 3) gives a = 0.5, and case 2 yields (0, 1.5).
			Dim a As Double = (ep(1) - sp(1)) / (ep(0) - sp(0))
			' Cases 0 to 3 intersect the segment's line with the bottom (y = 0), top (y = Height),
			' left (x = 0) and right (x = Width) edge lines.
			For i = 0 To 3
				Select Case i
					Case 0
						p(0) = sp(0) - sp(1) / a
						p(1) = 0
					Case 1
						p(0) = sp(0) + (bx.Height - sp(1)) / a
						p(1) = bx.Height
					Case 2
						p(0) = 0
						p(1) = sp(1) - sp(0) * a
					Case Else
						p(0) = bx.Width
						p(1) = sp(1) + (bx.Width - sp(0)) * a
				End Select
				' A line through a corner meets two edge lines at that corner, so the same point
				' can be added twice.
				If -fuzz <= p(0) AndAlso p(0) <= bx.Width + fuzz AndAlso -fuzz <= p(1) AndAlso p(1) <= bx.Height + fuzz Then
					' Intersection is within the edge limits of the box
					If (ep(0) - p(0)) * (sp(0) - p(0)) <= fuzz AndAlso (ep(1) - p(1)) * (sp(1) - p(1)) <= fuzz Then
						' Intersection is within the edge limits of the line, and an actual intersection point has been found
						If returnPoints IsNot Nothing Then
							returnPoints.Add(bx.TransformToGlobal(p))
						End If
						anyIntersection = True
						If singleIntersection Then
							Exit For
						End If
					End If
				End If
			Next
		End If
		Return anyIntersection
	End Function
	''' <summary>
	''' Checks whether a given box is intersected by a given circle, i.e. whether a point lies on the edge of both the box and the circle, and adds the points of intersection (if any) to a given list of points if not null.
	''' </summary>
	''' <param name="bx">The box to check for intersection.</param>
	''' <param name="center">The center point of the circle.</param>
	''' <param name="radius">The radius of the circle.</param>
	''' <param name="returnPoints">Optional argument containing a list of points that will be populated with the points of intersection, if not passed, the function returns no values through the argument.</param>
	''' <param name="fuzz">Optional argument specifying the tolerance. Default = 1E-6.</param>
	''' <param name="singleIntersection">If true, the algorithm stops iteration when an intersection is found and an arbitrary point of intersection is returned. This saves time when checking for mutual exclusion of objects.</param>
	Public Overloads Shared Function Intersects(bx As IBox, center As Vector2d, radius As Double, Optional ByRef returnPoints As List(Of Vector2d) = Nothing, Optional fuzz As Double = 0.000001, Optional singleIntersection As Boolean = False) As Boolean
		Dim bxPoints() As Vector2d = bx.GetPoints(True)
		Dim pointList() As Vector2d = Nothing
		Dim anyIntersection As Boolean = False
		Dim start, final As Vector2d
		Dim i As Integer
		For i = 0 To bxPoints.Length - 2
			start = bxPoints(i)
			final = bxPoints(i + 1)
			' With singleIntersection, every point found on the first crossing edge is still
			' added, which may be two.
			If Vector2d.Intersection(start, final, center, radius, OnSegmentOptionEnum.IncludingEnds, pointList, fuzz) = IntersectionResult.Point Then
				If returnPoints IsNot Nothing Then
					returnPoints.AddRange(pointList)
				End If
				anyIntersection = True
				If singleIntersection Then
					Exit For
				End If
			End If
		Next
		Return anyIntersection
	End Function
    ''' <summary>
    ''' Checks whether a given box is intersected by a given arc of a circle, i.e. whether a point lies on the edge of both the box and the arc, and adds the points of intersection (if any) to a given list of points if not null.
    ''' </summary>
    ''' <param name="bx">The box to check for intersection.</param>
    ''' <param name="center">The center point of the circle.</param>
    ''' <param name="radius">The radius of the circle.</param>
    ''' <param name="startAngle">The angle of rotation in radians from the positive x-axis at which the arc begins.</param>
    ''' <param name="sweepAngle">The angle of rotation in radians subtended by the arc.</param>
    ''' <param name="returnPoints">Optional argument containing a list of points that will be populated with the points of intersection, if not passed, the function returns no values through the argument.</param>
    ''' <param name="fuzz">Optional argument specifying the tolerance. Default = 1E-6.</param>
    ''' <param name="singleIntersection">If true, the algorithm stops iteration when an intersection is found and an arbitrary point of intersection is returned. This saves time when checking for mutual exclusion of objects.</param>
    Public Overloads Shared Function Intersects(bx As IBox, center As Vector2d, radius As Double, startAngle As Double, sweepAngle As Double, Optional ByRef returnPoints As List(Of Vector2d) = Nothing, Optional fuzz As Double = 0.000001, Optional singleIntersection As Boolean = False) As Boolean
        Dim bxPoints() As Vector2d = bx.GetPoints(True)
        Dim pointList() As Vector2d = Nothing
        Dim anyIntersection As Boolean = False
        Dim start, final As Vector2d
        Dim i As Integer
        For i = 0 To bxPoints.Length - 2
            start = bxPoints(i)
            final = bxPoints(i + 1)
            If Vector2d.Intersection(start, final, OnSegmentOptionEnum.IncludingEnds, center, radius, startAngle, sweepAngle, OnSegmentOptionEnum.IncludingEnds, pointList, fuzz, 0.000001) = IntersectionResult.Point Then
                If returnPoints IsNot Nothing Then
                    returnPoints.AddRange(pointList)
                End If
                anyIntersection = True
                If singleIntersection Then
                    Exit For
                End If
            End If
        Next
        Return anyIntersection
    End Function
	''' <summary>
	''' Checks whether a given point lies on the edge of a given box.
	''' </summary>
	''' <param name="bx">The box to check for inclusion.</param>
	''' <param name="point">The point to check.</param>
	''' <param name="fuzz">The tolerance.</param>
	Public Shared Function OnSegment(bx As IBox, point As Vector2d, fuzz As Double) As Boolean
		Dim p As Vector2d = bx.TransformToLocal(point)
		Dim x As Double = p(0)
		Dim y As Double = p(1)
		If Math.Abs(x) <= fuzz AndAlso -fuzz <= y AndAlso y <= bx.Height + fuzz Then
			Return True
		ElseIf Math.Abs(x - bx.Width) <= fuzz AndAlso 0 <= y AndAlso y <= bx.Height Then
			Return True
		ElseIf Math.Abs(y) <= fuzz AndAlso -fuzz <= x AndAlso x <= bx.Width + fuzz Then
			Return True
		ElseIf Math.Abs(y - bx.Height) <= fuzz AndAlso -fuzz <= x AndAlso x <= bx.Width + fuzz Then
			Return True
		Else
			Return False
		End If
	End Function
	''' <summary>
	''' Expects "name = value" parts separated by ';': location, width, height and an optional
	''' angle. ToString output fits this form. Double.Parse uses the current culture. Fewer than
	''' three parts or a bad number throws.
	''' </summary>
	Public Overloads Shared Function Parse(source As String) As Box
		' Check if object is null
		If source = "Nothing" Then
			Return Nothing
		End If
		' Split inputstring components
		Dim result As Box
		Dim components() As String = source.Split(CChar(";"))
		Dim location As Vector2d = Vector2d.Parse(Reflection.ParseAssignmentString(components(0)))
		Dim width As Double = Double.Parse(Reflection.ParseAssignmentString(components(1)))
		Dim height As Double = Double.Parse(Reflection.ParseAssignmentString(components(2)))
		Dim angle As Double = 0
		' Create object of specified type
		If components.Length = 4 Then
			' Source is a rotated box
			angle = Double.Parse(Reflection.ParseAssignmentString(components(3)))
		End If
		' A zero angle always yields a BoxAligned, even when an angle part is present.
		If angle = 0 Then
			result = New BoxAligned(location, width, height)
		Else
			result = New BoxRotated(location, width, height, angle)
		End If
		Return result
	End Function
	''' <summary>
	''' The location is rotated about center before the angle is added. The Angle setter then raises
	''' Changed.
	''' </summary>
	Public Overloads Shared Sub Rotate(b As BoxRotated, center As Vector2d, angle As Double)
		Vector2d.Rotate(b.Location, center, angle)
		b.Angle += angle
	End Sub
	''' <summary>
	''' Returns False instead of throwing for the checked cases. Null input is reported as True with
	''' retBox = Nothing.
	''' </summary>
	Public Overloads Shared Function TryParse(source As String, ByRef retBox As Box, ByRef errorMsg As String) As Boolean
		If source = "" Then
			errorMsg = "Input string is blank."
			Return False
		End If
		' Check if object is null
		If source = "Nothing" Then
			retBox = Nothing
			Return True
		End If
		' Verify correct assignment format
		If Not source.Contains(";") OrElse Not source.Contains("=") Then
			errorMsg = "Invalid format for Box input string: " & source
			Return False
		End If
		' Split source components
        Dim components() As String = Source.Split(CChar(";"))
        Dim location As Vector2d = Nothing
		If Not Vector2d.TryParse(Reflection.ParseAssignmentString(components(0)), location, errorMsg) Then
			errorMsg = "Invalid format for Box input string; location substring invalid: " & source
			Return False
		ElseIf location Is Nothing Then
			Return False
		End If
		Dim width As Double
		Dim height As Double
		If components.Length < 3 OrElse Not Double.TryParse(Reflection.ParseAssignmentString(components(1)), width) Then
			errorMsg = "Invalid format for Box input string; height or width substring invalid: " & source
			Return False
		ElseIf Not Double.TryParse(Reflection.ParseAssignmentString(components(2)), height) Then
			errorMsg = "Invalid format for Box input string; height or width substring invalid: " & source
			Return False
		End If
		Dim angle As Double
		If components.Length = 4 Then
			' Source is a rotated box
			If Not Double.TryParse(Reflection.ParseAssignmentString(components(3)), angle) Then
				errorMsg = "Invalid format for Box input string; angle substring invalid: " & source
				Return False
			End If
		Else
			angle = 0
		End If
		If angle = 0 Then
			retBox = New BoxAligned(location, width, height)
		Else
			retBox = New BoxRotated(location, width, height, angle)
		End If
		Return True
	End Function
	''' <summary>
	''' Writes into the existing retBox, which must not be Nothing; its type is kept whatever the
	''' angle. Fields are set directly, so there is no negative-size check and no Changed event.
	''' </summary>
	Public Overloads Shared Function TryParseTo(source As String, ByRef retBox As Box, ByRef errorMsg As String) As Boolean
		If source = "" Then
			errorMsg = "Input string is blank."
			Return False
		End If
		' Check if object is null
		If source = "Nothing" Then
			retBox = Nothing
			Return True
		End If
		' Verify correct assignment format
		If Not source.Contains(";") OrElse Not source.Contains("=") Then
			errorMsg = "Invalid format for Box input string: " & source
			Return False
		End If
		' Split source components
        Dim components() As String = Source.Split(CChar(";"))
        Dim location As Vector2d = Nothing
		If Not Vector2d.TryParse(Reflection.ParseAssignmentString(components(0)), location, errorMsg) Then
			errorMsg = "Invalid format for Box input string; location substring invalid: " & source
			Return False
		ElseIf location Is Nothing Then
			Return False
		End If
		Dim width As Double
		Dim height As Double
		If components.Length < 3 OrElse Not Double.TryParse(Reflection.ParseAssignmentString(components(1)), width) Then
			errorMsg = "Invalid format for Box input string; height or width substring invalid: " & source
			Return False
		ElseIf Not Double.TryParse(Reflection.ParseAssignmentString(components(2)), height) Then
			errorMsg = "Invalid format for Box input string; height or width substring invalid: " & source
			Return False
		End If
		Dim angle As Double
		If components.Length = 4 Then
			' Source is a rotated box
			If Not Double.TryParse(Reflection.ParseAssignmentString(components(3)), angle) Then
				errorMsg = "Invalid format for Box input string; angle substring invalid: " & source
				Return False
			End If
		Else
			angle = 0
		End If
		' Assign values to object
		Vector2d.Assign(location, retBox.Location)
		retBox.lWidth = width
		retBox.lHeight = height
		retBox.lAngle = angle
		retBox.lDiagonal = Math.Sqrt(width ^ 2 + height ^ 2)
		retBox.lOrientationVector.SetValues(Math.Cos(angle), Math.Sin(angle))
		Return True
	End Function
	''' <summary>
	''' The result type comes from retType rather than the angle. An angle is stored even in a
	''' BoxAligned. Fields bypass the setters, so there is no negative-size check and no event.
	''' </summary>
	Public Overloads Shared Function TryParse(source As String, retType As System.Type, ByRef retBox As Box, ByRef errorMsg As String) As Boolean
		If source = "" Then
			errorMsg = "Input string is blank."
			Return False
		ElseIf retType Is Nothing Then
			errorMsg = "Argument retType is null."
			Return False
		End If
		' Check if object is null
		If source = "Nothing" Then
			retBox = Nothing
			Return True
		End If
		' Verify correct assignment format
		If Not source.Contains(";") OrElse Not source.Contains("=") Then
			errorMsg = "Invalid format for Box input string: " & source
			Return False
		End If
		' Split source components
        Dim components() As String = Source.Split(CChar(";"))
        Dim location As Vector2d = Nothing
		If Not Vector2d.TryParse(Reflection.ParseAssignmentString(components(0)), location, errorMsg) Then
			errorMsg = "Invalid format for Box input string; location substring invalid: " & source
			Return False
		ElseIf location Is Nothing Then
			Return False
		End If
		Dim width As Double
		Dim height As Double
		If components.Length < 3 OrElse Not Double.TryParse(Reflection.ParseAssignmentString(components(1)), width) Then
			errorMsg = "Invalid format for Box input string; height or width substring invalid: " & source
			Return False
		ElseIf Not Double.TryParse(Reflection.ParseAssignmentString(components(2)), height) Then
			errorMsg = "Invalid format for Box input string; height or width substring invalid: " & source
			Return False
		End If
		Dim angle As Double
		If components.Length = 4 Then
			' Source is a rotated box
			If Not Double.TryParse(Reflection.ParseAssignmentString(components(3)), angle) Then
				errorMsg = "Invalid format for Box input string; angle substring invalid: " & source
				Return False
			End If
		Else
			angle = 0
		End If
		' Create object of specified type
		If retType Is GetType(BoxAligned) Then
			retBox = New BoxAligned
		ElseIf retType Is GetType(BoxRotated) Then
			retBox = New BoxRotated
		ElseIf retType Is GetType(BoundingBox) Then
			retBox = New BoundingBox
		Else
			errorMsg = "Invalid type specified: " + retType.ToString
			Return False
		End If
		' Assign values to object
		Vector2d.Assign(location, retBox.Location)
		retBox.lWidth = width
		retBox.lHeight = height
		retBox.lAngle = angle
		retBox.lDiagonal = Math.Sqrt(width ^ 2 + height ^ 2)
		retBox.lOrientationVector.SetValues(Math.Cos(angle), Math.Sin(angle))
		Return True
	End Function
	''' <summary>
	''' Returns a boxed Boolean and compares doubles exactly. A Nothing operand throws a
	''' NullReferenceException.
	''' </summary>
	Public Shared Operator =(b0 As Box, b1 As Box) As Object
		If b0.Location = b1.Location AndAlso b0.Width = b1.Width AndAlso b0.Height = b1.Height AndAlso b0.Angle = b1.Angle Then
			Return True
		Else
			Return False
		End If
	End Operator
	Public Shared Operator <>(b0 As Box, b1 As Box) As Object
		Return Not (b0 = b1)
	End Operator

	Private lAngle As Double
	Private lDiagonal As Double
	Private lOrientationVector As Vector2d
	Private lSuppressChangeEvent As Boolean
End Class
