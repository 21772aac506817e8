''' <summary>
''' Maps between a block's own coordinates and pixel space by chaining the pixel-to-model mapping of
''' tPCS with the block-local mapping of tBCS. The constructor probes both chains with the points
''' (1,0), (0,1) and (0,0) to build two affine 2x3 matrices, plus an angle, a scale and a mirror
''' flag. Each FromPCS and ToPCS member then evaluates those cached values without calling either
''' provider again.
''' </summary>
Public Class BlockTransformProvider
    Implements ITransformPCS

    ''' <summary>
    ''' This is the angle in radians of the pixel x axis as seen in block coordinates. It rotates
    ''' boxes returned by FromPCS and offsets arc start angles.
    ''' </summary>
    Private aPCSToBCS As Double  'Used to determine font angle.
    Private lIsMirrored As Boolean
    ''' <summary>
    ''' Columns 0 and 1 hold the images of the unit x and y vectors, and column 2 holds the
    ''' translation, so row r of a point maps as m(r,2) + m(r,0)*x + m(r,1)*y.
    ''' </summary>
    Private mBCSToPCS(1, 2) As Double
    Private mPCSToBCS(1, 2) As Double
    Private sPCSToBCS As Double

#Region "ITransformPCS Members"
    Public ReadOnly Property IsMirrored As Boolean
        Get
            Return Me.lIsMirrored
        End Get
    End Property

    Public Sub New(ByVal tPCS As ITransformPCS, ByVal tBCS As TransformProvider)
        Call MyBase.New()
        ' The probe images are absolute points. Subtracting the origin's image below turns the
        ' first two columns into direction vectors, so the matrix reproduces the chain as long as
        ' both providers are affine.
        Dim RFbcs As MainClassLibrary.Vector2d = TransformProvider.ToLocal(tBCS, tPCS.FromPCS(1, 0))   'Unit vector along x-axis.
        Me.mPCSToBCS(0, 0) = RFbcs(0)
        Me.mPCSToBCS(1, 0) = RFbcs(1)
        RFbcs = TransformProvider.ToLocal(tBCS, tPCS.FromPCS(0, 1))   'Unit vector along y-axis.
        Me.mPCSToBCS(0, 1) = RFbcs(0)
        Me.mPCSToBCS(1, 1) = RFbcs(1)
        RFbcs = TransformProvider.ToLocal(tBCS, tPCS.FromPCS(0, 0))   'Insertion point.
        Me.mPCSToBCS(0, 0) = Me.mPCSToBCS(0, 0) - RFbcs(0)
        Me.mPCSToBCS(1, 0) = Me.mPCSToBCS(1, 0) - RFbcs(1)
        Me.mPCSToBCS(0, 1) = Me.mPCSToBCS(0, 1) - RFbcs(0)
        Me.mPCSToBCS(1, 1) = Me.mPCSToBCS(1, 1) - RFbcs(1)
        Me.mPCSToBCS(0, 2) = RFbcs(0)
        Me.mPCSToBCS(1, 2) = RFbcs(1)
        'Define the angle between xBCS and X.
        Me.aPCSToBCS = MainClassLibrary.Vector2d.Angle(New MainClassLibrary.Vector2d(Me.mPCSToBCS(0, 0), Me.mPCSToBCS(1, 0)))

        'Define the mirror status.
        Dim d As Double = Me.mPCSToBCS(0, 0) * Me.mPCSToBCS(1, 1)
        ' Pixel y grows downward, so an unmirrored rotation with uniform scale has opposite signs
        ' on the diagonal and d < 0, while d > 0 means mirrored. At a quarter turn the diagonal is
        ' zero and the off-diagonal product decides: it is positive when unmirrored and negative
        ' when mirrored.
        If d = 0 Then
            Me.lIsMirrored = Me.mPCSToBCS(0, 1) * Me.mPCSToBCS(1, 0) < 0
        Else
            Me.lIsMirrored = d > 0
        End If

        'Define the scale factor.
        Me.sPCSToBCS = TransformProvider.ToLocal(tBCS, tPCS.FromPCS(1))

        'Define the inverse transformation BCS to PCS.
        Dim xPCS As Double, yPCS As Double
        ' The same probing runs in the other direction. Block points go to the model with
        ' FromLocal and then into pixels with tPCS.ToPCS, with the origin's image subtracted from
        ' the unit-vector images.
        RFbcs = TransformProvider.FromLocal(tBCS, 1, 0)  'Unit vector along xBCS.
        tPCS.ToPCS(RFbcs(0), RFbcs(1), xPCS, yPCS)
        Me.mBCSToPCS(0, 0) = xPCS
        Me.mBCSToPCS(1, 0) = yPCS
        RFbcs = TransformProvider.FromLocal(tBCS, 0, 1)  'Unit vector along yBCS.
        tPCS.ToPCS(RFbcs(0), RFbcs(1), xPCS, yPCS)
        Me.mBCSToPCS(0, 1) = xPCS
        Me.mBCSToPCS(1, 1) = yPCS
        RFbcs = TransformProvider.FromLocal(tBCS, 0, 0)  'Insertion point.
        tPCS.ToPCS(RFbcs(0), RFbcs(1), xPCS, yPCS)
        Me.mBCSToPCS(0, 0) = Me.mBCSToPCS(0, 0) - xPCS
        Me.mBCSToPCS(1, 0) = Me.mBCSToPCS(1, 0) - yPCS
        Me.mBCSToPCS(0, 1) = Me.mBCSToPCS(0, 1) - xPCS
        Me.mBCSToPCS(1, 1) = Me.mBCSToPCS(1, 1) - yPCS
        Me.mBCSToPCS(0, 2) = xPCS
        Me.mBCSToPCS(1, 2) = yPCS
    End Sub

    'Returns the distance corresponding the given PCS distance.
    Public Overloads Function FromPCS(ByVal distance As Single) As Double Implements ITransformPCS.FromPCS
        ' This multiplies by the length one pixel unit has in block coordinates, and ToPCS divides
        ' by the same factor, so one uniform scale serves both directions.
        Return distance * Me.sPCSToBCS
    End Function

    'Returns the point in the model space corresponding the given point in PCS.
    Public Overloads Function FromPCS(ByVal x As Single, ByVal y As Single) As MainClassLibrary.Vector2d Implements ITransformPCS.FromPCS
        Return New MainClassLibrary.Vector2d(Me.mPCSToBCS(0, 2) + Me.mPCSToBCS(0, 0) * x + Me.mPCSToBCS(0, 1) * y, Me.mPCSToBCS(1, 2) + Me.mPCSToBCS(1, 0) * x + Me.mPCSToBCS(1, 1) * y)
    End Function

    'Returns the box in the model space corresponding the given rectangle in PCS.
    Public Overloads Function FromPCS(ByVal rf As System.Drawing.RectangleF) As MainClassLibrary.iBox Implements ITransformPCS.FromPCS
        ' The box is anchored at the rectangle's Bottom edge, which is the larger pixel y, and
        ' rotated by the pixel x axis's angle in block space.
        Return New MainClassLibrary.BoxRotated(Me.FromPCS(rf.Left, rf.Bottom), Me.FromPCS(rf.Width), Me.FromPCS(rf.Height), Me.aPCSToBCS)
    End Function

    'Returns the distance PCS corresponding the given distance.
    Public Overloads Function ToPCS(ByVal distance As Double) As Single Implements ITransformPCS.ToPCS
        Return CSng(distance / Me.sPCSToBCS)
    End Function

    'Returns the point in PCS corresponding the given point in the model space.
    Public Overloads Function ToPCS(ByVal x As Double, ByVal y As Double) As System.Drawing.PointF Implements ITransformPCS.ToPCS
        Dim xPCS As Double, yPCS As Double
        Call Me.ToPCS(x, y, xPCS, yPCS)
        Return New PointF(xPCS, yPCS)
    End Function

    'Returns the point in PCS corresponding the given point in the model space.
    Public Overloads Sub ToPCS(ByVal x As Double, ByVal y As Double, ByRef xPCS As Double, ByRef yPCS As Double) Implements ITransformPCS.ToPCS
        xPCS = Me.mBCSToPCS(0, 2) + Me.mBCSToPCS(0, 0) * x + Me.mBCSToPCS(0, 1) * y
        yPCS = Me.mBCSToPCS(1, 2) + Me.mBCSToPCS(1, 0) * x + Me.mBCSToPCS(1, 1) * y
    End Sub

    Public Overloads Function ToPCS(ByVal pointsBCS() As MainClassLibrary.Vector2d) As System.Drawing.PointF() Implements ITransformPCS.ToPCS
        Dim pPCS(pointsBCS.Length - 1) As PointF
        For i As Integer = 0 To pointsBCS.Length - 1
            pPCS(i) = Me.ToPCS(pointsBCS(i))
        Next i
        Return pPCS
    End Function

    Public Overloads Function ToPCS(ByVal pBCS As MainClassLibrary.Vector2d) As System.Drawing.PointF Implements ITransformPCS.ToPCS
        Return New PointF(CSng(Me.mBCSToPCS(0, 2) + Me.mBCSToPCS(0, 0) * pBCS(0) + Me.mBCSToPCS(0, 1) * pBCS(1)), _
                           CSng(Me.mBCSToPCS(1, 2) + Me.mBCSToPCS(1, 0) * pBCS(0) + Me.mBCSToPCS(1, 1) * pBCS(1)))
    End Function

    Public Overloads Sub ToPCS(ByVal box As MainClassLibrary.iBox, ByRef rect As System.Drawing.RectangleF, ByRef center As System.Drawing.PointF, ByRef angle As Single) Implements ITransformPCS.ToPCS
        Dim upperRight As PointF = Me.ToPCS(box.GetTopRight)
        center = Me.ToPCS(box.GetTopLeft)
        angle = CSng(MainClassLibrary.Vector2d.Angle(upperRight.X - center.X, upperRight.Y - center.Y) * 180 / Math.PI)
        rect.X = center.X
        rect.Y = center.Y
        rect.Width = Me.ToPCS(box.Width)
        rect.Height = Me.ToPCS(box.Height)
        ' When mirrored, the rectangle is moved up by its height so that it ends at the mapped
        ' top-left corner instead of starting there.
        If Me.lIsMirrored Then rect.Y = rect.Y - rect.Height
    End Sub

    Public Overloads Sub ToPCS(ByVal centerB As MainClassLibrary.Vector2d, ByVal radiusB As Double, ByVal startAngleB As Double, ByVal sweepAngleB As Double, ByRef rect As System.Drawing.RectangleF, ByRef startAnglePCS As Single, ByRef sweepAnglePCS As Single) Implements ITransformPCS.ToPCS
        Dim radiusPCS As Double = Me.ToPCS(radiusB)
        Dim centerPCS As PointF = Me.ToPCS(centerB)
        rect.X = CSng(centerPCS.X - radiusPCS)
        rect.Y = CSng(centerPCS.Y - radiusPCS)
        rect.Width = CSng(2 * radiusPCS)
        rect.Height = rect.Width
        ' The start angle becomes degrees measured from the pixel x axis in the opposite
        ' direction. With aPCSToBCS = 0, a start of pi/2 gives -90 and a sweep of pi gives -180,
        ' and a mirror reverses both signs.
        startAnglePCS = CSng(180 / Math.PI * (Me.aPCSToBCS - startAngleB))
        sweepAnglePCS = -CSng(180 / Math.PI * sweepAngleB)
        If Me.lIsMirrored Then
            startAnglePCS = -startAnglePCS
            sweepAnglePCS = -sweepAnglePCS
        End If
    End Sub

#End Region

End Class
