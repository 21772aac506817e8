Imports System.Drawing
Imports System.IO
Imports MainClassLibrary

''' <summary>Base class for an image that may be an eBitmap or eMetafile.</summary>
Public MustInherit Class eImage
    Inherits eEntity
    Implements IeCompoundShape, IeSpaceable, IePointList, IeAngle
    '
    Dim lAngle As Double
    ''' <summary>
    ''' This is the closed outline of the layout box used by SnapToBoundary, set by UpdateLayoutBox
    ''' and Assign.
    ''' </summary>
    Dim boundaryPoints() As Vector2d
    Protected lDisplayInGrayscale As Boolean
    Protected errorMsg As String
    ''' <summary>Holds the <see cref="Image" /> after the image has been loaded from the file.</summary>
    ''' <remarks>This image may or may not be the same image that is displayed in the AutoCAD-like panel.</remarks>
    Protected lImage As Image
    ''' <summary>Determines if the image has been embedded into the .cad file and whether it should be embedded if it isn't already.</summary>
    Protected lIsEmbedded As Boolean
    ''' <summary>Holds the filename of the image loaded in <see cref="Image" /></summary>
    Protected lFileName As String = ""
    ''' <summary>Holds the filepath of the image to be loaded into Image.</summary>
    ''' <remarks>This filepath may or may not be the image that is displayed in the AutoCAD-like panel.  If the image is embedded, this will start with &lt;embedded&gt;.  Otherwise, this will contain the path to the image file on the file system.</remarks>
    Protected lFilePath As String = ""
    ''' <summary>
    ''' Written by the worker thread in ProcessImageAsync and by Assign.
    ''' </summary>
    Dim lFileState As FileStateEnum
    ''' <summary>Holds the path/folder of the image file loaded in <see cref="Image" /></summary>
    Protected lFolder As String = ""
    ''' <summary>Holds the bounds of the image as loaded from the file on the disk.</summary>
    ''' <remarks>This is not necessarilly the bounds of the image as displayed in the AutoCAD-like panel.</remarks>
    Dim lImageBounds As RectangleF
    Dim lImageDiagonal As Single
    Dim lIsMirrored As Boolean
    Dim lLayoutBox As New BoxRotated
    Dim lPoint0 As Vector2d
    Dim lPoint1 As Vector2d
    ''' <summary>
    ''' This is the height control point, which UpdateLayoutBox keeps at Point0 + Uy * height.
    ''' </summary>
    Dim lPointY_X As Vector2d
    ''' <summary>Holds a reference to an object containing arguments to be sent to the <see cref="Process" /> method of classes derived from <see cref="eEntity.cEntity">eEntity.cEntity</see>.</summary>
    Protected Friend processorArgs As New MainClassLibrary.ThreadState
    ''' <summary>
    ''' Held while the worker thread clears the image and while DrawClassSpecific draws it.
    ''' </summary>
    Dim imageLock As New Object
    Protected lResolvedFilePath As String

    Dim lScale As Double
    ''' <summary>
    ''' Height relative to width; 1.0 keeps the file's aspect ratio.
    ''' </summary>
    Dim lScaleY_X As Double = 1.0#
    Dim lSoftenEdges As Boolean
    ''' <summary>
    ''' These are the unit width and height axes, overwritten by UpdateLayoutBox from Point0 and
    ''' Point1.
    ''' </summary>
    Friend Ux As New Vector2d(0.0, 1.0)
    Friend Uy As New Vector2d(1.0, 0.0)
    Dim lVisibility As VisibilityEnum
    Dim lFills As New MainClassLibrary.List(Of IeShape)
    Dim lHoles As New MainClassLibrary.List(Of IeShape)

    ''' <summary>Returns the class of this <see cref="eEntity" /> of the <see cref="eEntity.cEntity">eEntity.cEntity</see> Type.</summary>
    Public Overloads ReadOnly Property EntityClass() As cImage
        Get
            ' Throws InvalidCastException unless the entity was created with a cImage class.
            Return DirectCast(MyBase.EntityClass, cImage)
        End Get
    End Property

    ''' <summary>Gets or sets the angle, in degrees, of the image.</summary>
    ''' <remarks>Image is rotated counterclockwise around the <see cref="Point0" /> which is the reference point for this image.</remarks>
    <Units("rad")> _
    Public Property Angle() As Double
        Get
            Return lAngle
        End Get
        Set(ByVal value As Double)
            If Not IsOpen Then Throw New Exception("Not open for editing.")
            ' The value is passed to Math.Cos and Math.Sin, so it is in radians. Point1 keeps its
            ' distance from Point0 along the new direction, and UpdateLayoutBox derives lAngle
            ' again from the two points. Example: Point0 (0,0), Point1 (10,0) and an angle of pi/2
            ' give Point1 (0,10).
            lAngle = value
            Dim mag As Double = Vector2d.Distance(lPoint1, lPoint0)
            Dim Ux As New Vector2d(Math.Cos(lAngle), Math.Sin(lAngle))
            ' Validation is off so the Point1 handlers do not run for this assignment;
            ' UpdateLayoutBox is called once below.
            lPoint1.CausesValidation = False
            Vector2d.Assign(Ux * mag + lPoint0, lPoint1)
            lPoint1.CausesValidation = True
            UpdateLayoutBox()
        End Set
    End Property

    ''' <summary>Returns or sets whether the background colors of the image file will be filled in with colors from that image instead of making those colors transparent.</summary>
    ''' <remarks>For .png, .tif, and .gif formats, this property greatly affects the display of the image because these file formats contain data that helps determine which parts of those images should be made transparent.</remarks>
    Public Property DisplayInGrayscale() As Boolean
        Get
            Return lDisplayInGrayscale
        End Get
        Set(ByVal Value As Boolean)
            If Not IsOpen Then Throw New Exception("Not open for editing.")
            lDisplayInGrayscale = Value
        End Set
    End Property

    ''' <summary>Gets the current <see cref="FileStateEnum" /> for this image.</summary>
    ''' <remarks>This property is set in the <see cref="UpdateLayoutBox" /> method.</remarks>
    Public Property FileState() As FileStateEnum
        Get
            Return lFileState
        End Get
        Friend Set(ByVal value As FileStateEnum)
            ' Written from the worker thread in ProcessImageAsync and by Assign.
            lFileState = value
        End Set
    End Property

    ''' <summary>Returns or sets the filename of the image that is loaded into <see cref="eImage.Image" />.</summary>
    ''' <remarks>If this property is set, and the image scale and display properties such as scale, angle, etc are left unchanged, the image will be loaded into Image, but until the <see cref="UpdateLayoutBox" /> sub is called, the image will not be updated in Image, and a message will be displayed that says that the image is pending placement.</remarks>
    Public Property FileName() As String
        Get
            FileName = lFileName
        End Get
        Set(ByVal Value As String)
            ' With an empty folder the path starts with a backslash.
            FilePath = lFolder & "\" & Value
        End Set
    End Property

    ''' <summary>Returns or sets the filepath of the image.</summary>
    ''' <remarks>If the image is embedded, this will start with &lt;embedded&gt;.  Otherwise, this will contain the path.</remarks>
    Public Property FilePath() As String
        Get
            Return lFilePath
        End Get
        Set(ByVal Value As String)
            If Not IsOpen Then Throw New Exception("Not open for editing.")


            ' The comparison is made before trimming, so a value that differs only by surrounding
            ' spaces goes on and is stored trimmed.
            If Value = lFilePath Then Return

            ' Any new path, including the embedded marker, clears the embedded flag.
            lIsEmbedded = False

            Value = Value.Trim
            lFilePath = Value

            ' The embedded marker keeps the previous folder and file name and starts no
            ' processing.
            If Value = "<embedded>" Then Return

            If lIsEmbedded Then lIsEmbedded = False

            ' For a relative path, the part before the first backslash is kept as written and the
            ' directory of the rest is appended. Example: .\img\a.png gives the folder .\img. A
            ' relative path with no backslash leaves the folder unchanged.
            If Value.StartsWith(".") Then
                Dim slashPos As Integer = Value.IndexOf("\")
                If slashPos > -1 Then
                    lFolder = Value.Substring(0, slashPos) & Path.GetDirectoryName(Value.Substring(slashPos))
                End If
            Else
                lFolder = Path.GetDirectoryName(Value)
            End If
            lFileName = Path.GetFileName(Value)

            ' Loading starts on a worker thread; in OutlineOnly the file is not read here.
            If Visibility <> VisibilityEnum.OutlineOnly Then EntityClass.ProcessImage(Me)
        End Set
    End Property

    ''' <summary>Returns or sets the folder/path of the image loaded in <see cref="Image" />.</summary>
    ''' <remarks>This will also change the file path.</remarks>
    Public Property Folder() As String
        Get
            Return lFolder
        End Get
        Set(ByVal Value As String)
            ' Trailing backslashes are trimmed first, so C:\pics\ and C:\pics give the same path.
            FilePath = Value.TrimEnd("\"c) & "\" & lFileName
        End Set
    End Property

    ''' <summary>Returns the image that is currently loaded into the image property.</summary>
    ''' <remarks>It should not be expected that the image returned by this property be the same image that is currently being displayed in the AutoCAD-like panel.</remarks>
    Public Property Image() As Image
        Get
            Return lImage
        End Get
        Friend Set(ByVal value As Image)
            lImage = value
        End Set
    End Property

    ''' <summary>Returns or sets the bounds of the image as loaded from the file system.</summary>
    ''' <remarks>This is not the bounds of the image to be displayed in the AutoCAD-like panel.</remarks>
    Public Property ImageBounds() As RectangleF
        Get
            Return lImageBounds
        End Get
        Friend Set(ByVal value As RectangleF)
            lImageBounds = value
            ' Example: 150 x 100 gives a diagonal of about 180.3. DrawClassSpecific divides by
            ' this value.
            lImageDiagonal = CSng(Math.Sqrt((value.Width ^ 2) + (value.Height ^ 2)))
        End Set
    End Property

    ''' <summary>Returns the diagonal of the image as loaded from the file system.</summary>
    ''' <remarks>This is not necessarilly the diagonal of the image as displayed in the AutoCAD-like panel.</remarks>
    Public ReadOnly Property ImageDiagonal() As Single
        Get
            Return lImageDiagonal
        End Get
    End Property

    ''' <summary>
    ''' This is the name given to the cImage class of this entity.
    ''' </summary>
    Public ReadOnly Property ImageType() As String
        Get
            Return EntityClass.Name
        End Get
    End Property

    ''' <summary>Returns whether the image has been embedded into the .cad file when written to a file.</summary>
    ''' <remarks>Images are not embedded to the .cad file if the <see cref="FilePath" /> has not been changed since the file was read from.</remarks>
    Public ReadOnly Property IsEmbedded() As Boolean
        Get
            Return lIsEmbedded
        End Get
    End Property

    ''' <summary>Gets whether the image is mirrored on the mirror line.</summary>
    ''' <remarks>Mirroring does not change the layout of the image.</remarks>
    Public Property IsMirrored() As Boolean
        Get
            'Returns True if the image is mirrored from its original insertion point.
            Return lIsMirrored
        End Get
        Set(ByVal Value As Boolean)
            If Not IsOpen Then Throw New Exception("Not open for editing.")
            lIsMirrored = Value
        End Set
    End Property

    ''' <summary>Gets or Sets the layer that the image is to be drawn on.</summary>
    ''' <remarks>If the Layer is set to a <see cref="Layer.PlotStyle" /> that is not <see cref="Layer.DictionaryItem(Of Layer).DefaultItem" /> for the <see cref="eEntity.CadPanel.LayerDictionary" /> and the layer is included in the <see cref="UserDefinedColor.Layers">UserDefinedColor.Layers</see> property of a <see cref="UserDefinedColor" />, then the line color and pattern of the <see cref="eEntity" /> may be changed based on the <see cref="UserDefinedColor" /></remarks>
    Public Overrides Property Layer() As Layer
        Get
            Return MyBase.Layer
        End Get
        Set(ByVal value As Layer)
            lLayer = value
            For Each shape As IeShape In lFills
                shape.Layer = Layer
            Next
            For Each shape As IeShape In lHoles
                shape.Layer = Layer
            Next
        End Set
    End Property

    ''' <summary>Gets a <see cref="BoxRotated" /> that is to be used in layout.</summary>
    ''' <remarks>If the image is <see cref="eEntity.Transform" />ed, the <see cref="LayoutBox" /> will be correctly transformed too.  This means that <see cref="LayoutBox.Location" />, <see cref="LayoutBox.Width" />, <see cref="LayoutBox.Height" />, and <see cref="Angle" /> may change so that this can happen.</remarks>
    Public ReadOnly Property LayoutBox() As BoxRotated
        Get
            Return lLayoutBox
        End Get
    End Property

    ''' <summary>Returns or sets the location of the image in PCS coordinates.</summary>
    <UnitsProvider("CadPanel", 2)> _
    Public ReadOnly Property Point0() As Vector2d
        Get
            Return lPoint0
        End Get
    End Property

    ''' <summary>Sets or returns the second point in PCS coordinates which, along with <see cref="Point0" /> represents the layout length and the scale of the drawn image.</summary>
    <UnitsProvider("CadPanel", 2)> _
    Public ReadOnly Property Point1() As Vector2d
        Get
            Return lPoint1
        End Get
    End Property

    <UnitsProvider("CadPanel", 2)> _
    Public ReadOnly Property PointControlY_X() As Vector2d
        Get
            Return lPointY_X
        End Get
    End Property

    ''' <summary>Returns or sets the resolved filepath of the image.</summary>
    ''' <remarks>Resolved filepath is the path of the image file where any relative path information is expanded to the fully relative path of the image.</remarks>
    Public Property ResolvedFilePath() As String
        Get
            Return lResolvedFilePath
        End Get
        Friend Set(ByVal value As String)
            lResolvedFilePath = value
        End Set
    End Property

    ''' <summary>Gets or sets the scale at which the image is to be drawn relative to its original size.</summary>
    ''' <remarks>Scale of less than 1.0 draws the image smaller while scale greater than 1.0 draws the image larger than its original size.</remarks>
    <NumericValidationAttributes(UseRangeEnum.Minimum, 0.0R, 1.0R, True, False, False)> _
    Public Property Scale() As Double
        Get
            Return lScale
        End Get
        Set(ByVal Value As Double)
            If Not IsOpen Then Throw New Exception("Not open for editing.")
            'Get the length of the constructed image (image width assuming the ScaleY_X is set to zero)
            lScale = Value
            ' otherScale is the current scale, layout length over image width. Point1 slides along
            ' the Point0-Point1 line by Value / otherScale. Example: width 150 and length 300 give
            ' otherScale 2; a Value of 1 uses factor 0.5 and leaves Point1 150 from Point0. This
            ' needs a nonzero length and image width, and UpdateLayoutBox then recomputes lScale
            ' from the new length.
            Dim otherScale As Double = Vector2d.Distance(lPoint1, lPoint0) / lImageBounds.Width
            lPoint1.CausesValidation = False
            Vector2d.Assign(Vector2d.InterpolatedPoint(lPoint0, lPoint1, (Value / otherScale)), lPoint1)
            lPoint1.CausesValidation = True
            UpdateLayoutBox()
        End Set

    End Property

    ''' <summary>Gets or sets the relative scale of the Y axis to the X axis.</summary>
    ''' <remarks>Only values from .5 through 2.0 are allowed.</remarks>
    <NumericValidationAttributes(UseRangeEnum.Both, 0.5R, 2.0R, True, False, False)> _
    Public Property ScaleY_X() As Double
        Get
            Return lScaleY_X
        End Get
        Set(ByVal Value As Double)
            If Not IsOpen Then Throw New Exception("Not open for editing.")
            lScaleY_X = Value
            UpdateLayoutBox()
        End Set

    End Property

    ''' <summary>Returns or Sets whether to apply anti-aliasing to the edges of the image.</summary>
    ''' <remarks>Applying anti-aliasing in this way softens the images edges like a blur effect making, it look more smooth.  This should be avoided in drafting of high contrast black and white bitmaps.  It is only useful for aesthetic images.  However, if SoftenEdges is True, this may improve display performance for high resolution images.</remarks>
    Public Property SoftenEdges() As Boolean
        Get
            Return lSoftenEdges
        End Get
        Set(ByVal Value As Boolean)
            If Not IsOpen Then Throw New Exception("Not open for editing.")
            lSoftenEdges = Value
        End Set
    End Property

    ''' <summary>Returns or sets the visibility state of the image.</summary>
    Public Property Visibility() As VisibilityEnum
        Get
            Return lVisibility
        End Get
        Set(ByVal Value As VisibilityEnum)
            If Not IsOpen Then Throw New Exception("Not open for editing.")
            If Value = lVisibility Then Exit Property
            lVisibility = Value
            ' Only a linked image is released here; an embedded image keeps its pixels. Leaving
            ' OutlineOnly reloads only when no image is held.
            If Value = VisibilityEnum.OutlineOnly Then
                If Not lIsEmbedded Then ClearImage()
            ElseIf lImage Is Nothing Then
                EntityClass.ProcessImage(Me)
            End If
        End Set
    End Property

    Protected Overrides Function CheckIfValid(Optional ByRef msg As String = "") As Boolean
        ' The comparison is exact, so only identical points fail. UpdateLayoutBox takes a unit
        ' vector of their difference, and the Scale setter divides by their distance.
        If VectorBase.Eq(lPoint0, lPoint1, 0.0) Then
            msg = "Control points must not coincide."
            Return False
        End If
        Return True
    End Function

    Protected Overridable Sub ClearImage()
        lFileState = FileStateEnum.Unknown
        If lImage IsNot Nothing Then
            lImage.Dispose()
            lImage = Nothing
        End If
        ' These are the same default bounds as the constructor's, so the layout and the diagonal
        ' stay finite while no image is loaded.
        ImageBounds = New RectangleF(0.0F, 0.0F, 150.0F, 100.0F)
        lResolvedFilePath = ""
    End Sub

    Protected Overrides Sub CreateGrips()
        lGrips.Clear()
        Dim i As Integer
        ' Grip indexes 0, 1 and 2 are always Point0, Point1 and the height point; shape grips
        ' follow from 3, fills before holes.
        Dim grip0 As New LinkedGrip(Me, i, lPoint0)
        i += 1
        Dim grip1 As New LinkedGrip(Me, i, lPoint1)
        i += 1
        Dim grip2 As New LinearGrip(Me, i, lPointY_X, Me)
        i += 1
        lGrips.Add(grip0)
        lGrips.Add(grip1)
        lGrips.Add(grip2)
        ' Moving either end grip also moves the height grip, which the two end grips constrain.
        grip0.ConstrainedGrips.Add(grip2)
        grip1.ConstrainedGrips.Add(grip2)
        grip2.ConstrainingGrips.Add(grip0)
        grip2.ConstrainingGrips.Add(grip1)

        lPoints.Clear()
        segmentShapeIndex.Clear()
        ' segmentShapeIndex maps the first global segment index of each point-list shape to that
        ' shape; a shape with n points adds n - 1 segments. Example: a 5-point fill and then a
        ' 4-point hole give keys 0 and 4, and the closing key 9 from lPoints.Count.
        ' GetClosestSegment numbers segments in the same order, and InsertPoint relies on both.
        Dim pointIndex As Integer
        For Each shape As IeShape In lFills
            For Each grip As Grip In shape.Grips
                grip.SetEntityAndIndex(Me, i)
                lGrips.Add(grip)
                i += 1
            Next
            ' Shapes that are not point lists still add grips but no segments.
            If GetType(IePointList).IsAssignableFrom(shape.GetType) Then
                Dim polyLineShape As IePointList = CType(shape, IePointList)
                segmentShapeIndex.Add(pointIndex, CType(shape, IePointList))
                pointIndex += polyLineShape.Points.Count - 1
                For Each pts As Vector2d In polyLineShape.Points
                    lPoints.Add(pts, False)
                Next
            End If
        Next
        For Each shape As IeShape In lHoles
            For Each grip As Grip In shape.Grips
                grip.SetEntityAndIndex(Me, i)
                lGrips.Add(grip)
                i += 1
            Next
            If GetType(IePointList).IsAssignableFrom(shape.GetType) Then
                Dim polyLineShape As IePointList = CType(shape, IePointList)
                segmentShapeIndex.Add(pointIndex, CType(shape, IePointList))
                pointIndex += polyLineShape.Points.Count - 1
                For Each pts As Vector2d In polyLineShape.Points
                    lPoints.Add(pts, False)
                Next
            End If
        Next
        ' The closing key maps to Nothing and bounds InsertPoint's search.
        segmentShapeIndex.Add(lPoints.Count, Nothing)
        OnGripsCreated(New EventArgs)
    End Sub

    Public Function GetAngle(ByVal g As LinearGrip) As Double Implements IeAngle.GetAngle
        ' The height grip slides perpendicular to the width axis, a quarter turn from Angle.
        Return lAngle + (Math.PI / 2.0)
    End Function

    Public Sub New(ByVal eLst As EntityList, ByVal ci As cEntity)
        MyBase.New(eLst, ci)
        ' Point1 starts one unit from Point0, so the control points do not coincide at creation.
        lPoint0 = New Vector2d(0.0, 0.0)
        lPoint1 = New Vector2d(1.0, 0.0)
        lPointY_X = New Vector2d(0.0, 1.0)
        ImageBounds = New RectangleF(0.0F, 0.0F, 150.0F, 100.0F)
        'Add the validation handlers to each vector here, we could also have done this in the derived classes,
        'but validation would only work for the derived classes where we set this up, or other classes that use cImage 
        'as a base would have to do this too.
        EntityClass.AddValidationHandlers(Me, lPoint0)
        EntityClass.AddValidationHandlers(Me, lPoint1)
        EntityClass.AddValidationHandlers(Me, lPointY_X)
        AddHandler Point0.Validated, AddressOf Point0_Validated
        AddHandler Point1.Validated, AddressOf Point1_Validated
        AddHandler lPointY_X.Validating, AddressOf pointControlY_X_Validating
        AddHandler lPointY_X.Validated, AddressOf pointControlY_X_Validated
        ' Grips are built here with no fills or holes yet; AddShapeRangeInternal rebuilds them.
        CreateGrips()
    End Sub

    Protected Overrides Sub OnHandleChanged(ByVal e As HandleChangedEventArgs)
        ' Processing starts only once the entity has a handle; ProcessImageAsync returns at once
        ' for handle 0.
        If Handle <> 0 Then EntityClass.ProcessImage(Me)
        MyBase.OnHandleChanged(e)
    End Sub

    Private Sub Point0_Validated(ByVal sender As Object, ByVal e As EventArgs)
        UpdateLayoutBox()
    End Sub
    Private Sub Point1_Validated(ByVal sender As Object, ByVal e As EventArgs)
        UpdateLayoutBox()
    End Sub
    Private Sub pointControlY_X_Validated(ByVal sender As Object, ByVal e As EventArgs)
        Dim imageSize As Drawing.SizeF = lImageBounds.Size
        Dim Uy_Length As Double = Vector2d.Distance(lPoint0, lPointY_X)
        ' This inverts the height formula in UpdateLayoutBox, height = H * L * s / W, giving s =
        ' height * W / (H * L); lLayoutBox.Width holds L. Example: a 150 x 100 image laid out 300
        ' long, with the height point dragged to 300, gives s = 300 * 150 / 100 / 300 = 1.5, and
        ' UpdateLayoutBox then puts the height back at 300.
        lScaleY_X = ((Uy_Length * imageSize.Width) / (imageSize.Height)) / lLayoutBox.Width
        UpdateLayoutBox()
    End Sub
    Private Sub pointControlY_X_Validating(ByVal sender As Object, ByVal e As ValidatingEventArgs)
        ' The drag is projected onto the height axis Uy, which UpdateLayoutBox keeps as a unit
        ' vector. A drag onto or behind Point0 gives a zero or negative length and is cancelled,
        ' so the height stays positive.
        Dim Uy As Vector2d = lPointY_X - lPoint0
        Dim mag As Double = VectorBase.Dot(Uy, Me.Uy)
        If mag <= 0 Then e.Cancel = True : Return
        ' Validation is off while the point is snapped onto the axis, so this handler is not
        ' re-entered by its own assignment.
        lPointY_X.CausesValidation = False
        Vector2d.Assign(lPoint0 + (Me.Uy * mag), lPointY_X)
        lPointY_X.CausesValidation = True
    End Sub

    Public Sub Reload()
        If lVisibility = VisibilityEnum.OutlineOnly Then Return
        EntityClass.ProcessImage(Me)
    End Sub

    ''' <summary>
    ''' Rebuilds every derived value from Point0, Point1, ImageBounds and ScaleY_X: the width axis
    ''' Ux, the perpendicular Uy, Angle, Scale, the height point and the layout box. Example: a 150
    ''' x 100 image with Point0 (0,0), Point1 (300,0) and ScaleY_X 1 gives length 300, Scale 2,
    ''' Angle 0 and height 100 * 300 * 1 / 150 = 200. With an image width of zero, Scale and the
    ''' height become infinite or NaN; CheckIfValid rejects coincident control points.
    ''' </summary>
    Protected Friend Overridable Sub UpdateLayoutBox()
        Dim imageSize As Drawing.SizeF = lImageBounds.Size
        Dim Ux As Vector2d = lPoint1 - lPoint0
        Dim lLength As Double = VectorBase.Magnitude(Ux)
        Dim lWidth As Double = ((imageSize.Height * lLength) * lScaleY_X) / imageSize.Width
        Vector2d.Assign(Vector2d.UnitVector(Ux), Me.Ux)
        lAngle = Vector2d.Angle(Me.Ux)
        lScale = lLength / imageSize.Width
        Vector2d.AssignRotate90(Me.Ux, Me.Uy, False)
        ' Validation is off while the height point is placed, so its Validating handler does not
        ' project or cancel this move and its Validated handler does not recompute ScaleY_X from a
        ' half-updated box.
        lPointY_X.CausesValidation = False
        Vector2d.Assign(lPoint0 + (Me.Uy * lWidth), lPointY_X)
        lPointY_X.CausesValidation = True
        Vector2d.Assign(lPoint0, lLayoutBox.Location)
        lLayoutBox.Width = lLength
        lLayoutBox.Height = lWidth
        lLayoutBox.Angle = lAngle
        ' SnapToBoundary walks these points as consecutive edge pairs; they are refreshed only
        ' here and in Assign.
        boundaryPoints = lLayoutBox.GetPoints(True)
    End Sub

    Public Overrides Property EntityUIState() As EntityUIState
        Get
            Return MyBase.EntityUIState
        End Get
        Set(ByVal Value As EntityUIState)
            MyBase.EntityUIState = Value
            For Each shape As IeShape In lFills
                shape.EntityUIState = EntityUIState
            Next
            For Each shape As IeShape In lHoles
                shape.EntityUIState = EntityUIState
            Next
        End Set
    End Property

    Public ReadOnly Property Fills As ReadOnlyList(Of IeShape) Implements IeCompoundShape.Fills
        Get
            Return lFills.ReadOnlyList
        End Get
    End Property

    Public ReadOnly Property Holes As ReadOnlyList(Of IeShape) Implements IeCompoundShape.Holes
        Get
            Return lHoles.ReadOnlyList
        End Get
    End Property

    ''' <summary>Adds an array of <see cref="IeShape">IeShape</see> objects to the <see cref="IeShape.IsHollowShape">hole</see> or fill region (as specified in the flag parameters) of the <see cref="eEntity.cEntity">eEntity.cEntity</see> class associated with this <see cref="eEntity" /> object.</summary>
    Public Sub AddFillRange(ByVal fills As IEnumerable) Implements IeCompoundShape.AddFillRange
        AddShapeRangeInternal(fills, False, True)
    End Sub

    ''' <summary>Adds an array of <see cref="IeShape">IeShape</see> objects to the <see cref="IeShape.IsHollowShape">hole</see> or fill region (as specified in the flag parameters) of the <see cref="eEntity.cEntity">eEntity.cEntity</see> class associated with this <see cref="eEntity" /> object.</summary>
    Public Sub AddHoleRange(ByVal holes As IEnumerable) Implements IeCompoundShape.AddHoleRange
        AddShapeRangeInternal(holes, True, True)
    End Sub

    ''' <summary>Adds an array of <see cref="IeShape">IeShape</see> objects to the <see cref="IeShape.IsHollowShape">hole</see> or fill region (as specified in the flag parameters) of the <see cref="eEntity.cEntity">eEntity.cEntity</see> class associated with this <see cref="eEntity" /> object.</summary>
    Private Sub AddShapeRangeInternal(ByVal shapes As IEnumerable, ByVal isHole As Boolean, ByVal createGrips As Boolean)
        If Not IsOpen Then Throw New Exception("Not open for editing.")
        For Each shape As IeShape In shapes
            ' A hatch is split: its fills go to this image's fills and its holes to its holes,
            ' whatever isHole says.
            If GetType(eHatch).IsAssignableFrom(shape.GetType) Then
                Dim hatch As eHatch = CType(shape, eHatch)
                Dim currentIsHole As Boolean = False
                ' The array is walked fills first, then holes, and currentIsHole flips after each.
                For Each regionBoundaries As ReadOnlyList(Of IeShape) In New ReadOnlyList(Of IeShape)() {hatch.Fills, hatch.Holes}
                    For Each regionBoundary As IeShape In regionBoundaries
                        'This assumes that region is already closed
                        Dim lShape As IeShape = CType(regionBoundary.Clone, IeShape)
                        If currentIsHole Then
                            lHoles.Add(lShape, False)
                        Else
                            lFills.Add(lShape, False)
                        End If
                        lShape.Open()
                        ' Every stored outline is made non-hollow with zero thickness and follows
                        ' this image's layer and UI state. Each shape must implement IeLinear, or
                        ' the cast throws InvalidCastException.
                        lShape.IsHollowShape = False
                        lShape.Layer = Layer
                        CType(lShape, IeLinear).Thickness = 0.0#
                        lShape.EntityUIState = EntityUIState
                        ' A shape that rebuilds its grips makes the image rebuild its combined
                        ' grip list.
                        AddHandler lShape.GripsCreated, AddressOf Shape_GripsCreated
                    Next
                    currentIsHole = Not currentIsHole
                Next
            Else
                'This assumes that shapes is already closed
                Dim lShape As IeShape = CType(shape.Clone, IeShape)
                If isHole Then
                    lHoles.Add(lShape, False)
                Else
                    lFills.Add(lShape, False)
                End If
                lShape.Open()
                lShape.IsHollowShape = False
                lShape.Layer = Layer
                CType(lShape, IeLinear).Thickness = 0.0#
                lShape.EntityUIState = EntityUIState
                AddHandler lShape.GripsCreated, AddressOf Shape_GripsCreated
            End If
        Next
        ' Assign passes False and builds the grips once, after both lists are replaced.
        If createGrips Then Me.CreateGrips()
    End Sub

    Protected Friend Overrides Sub OnClosing()
        MyBase.OnClosing()
        For Each shape As IeShape In lFills
            shape.Close()
        Next
        For Each shape As IeShape In lHoles
            shape.Close()
        Next
    End Sub

    Public Overrides Sub Open()
        MyBase.Open()
        For Each shape As IeShape In lFills
            shape.Open()
        Next
        For Each shape As IeShape In lHoles
            shape.Open()
        Next
    End Sub

    ''' <summary>Deletes an array of <see cref="IeShape">IeShape</see> objects from the <see cref="IeShape.IsHollowShape">hole</see> or fill region (as specified in the flag parameters) of the <see cref="eEntity.cEntity">eEntity.cEntity</see> class associated with this <see cref="eEntity" /> object.</summary>
    Public Sub RemoveFillRange(ByVal shapes As IEnumerable) Implements IeCompoundShape.RemoveFillRange
        RemoveShapeRangeInternal(shapes, False, True)
    End Sub

    ''' <summary>Deletes an array of <see cref="IeShape">IeShape</see> objects from the <see cref="IeShape.IsHollowShape">hole</see> or fill region (as specified in the flag parameters) of the <see cref="eEntity.cEntity">eEntity.cEntity</see> class associated with this <see cref="eEntity" /> object.</summary>
    Public Sub RemoveHoleRange(ByVal shapes As IEnumerable) Implements IeCompoundShape.RemoveHoleRange
        RemoveShapeRangeInternal(shapes, True, True)
    End Sub

    ''' <summary>
    ''' Pass the instances from Fills or Holes; the Add methods store clones, not the objects given
    ''' to them.
    ''' </summary>
    Private Sub RemoveShapeRangeInternal(ByVal shapes As IEnumerable, ByVal isHole As Boolean, ByVal createGrips As Boolean)
        If Not IsOpen Then Throw New Exception("Not open for editing.")
        For Each shape As IeShape In shapes
            RemoveHandler shape.GripsCreated, AddressOf Shape_GripsCreated
            If isHole Then
                lHoles.Remove(shape)
            Else
                lFills.Remove(shape)
            End If
            RefreshGrips(CType(shape, eEntity))
        Next
        If createGrips Then Me.CreateGrips()
    End Sub

    Private Sub Shape_GripsCreated(ByVal sender As Object, ByVal e As EventArgs)
        CreateGrips()
    End Sub

    Private lPoints As New MainClassLibrary.List(Of Vector2d)
    Public ReadOnly Property PointCount() As Integer Implements IePointList.PointCount
        Get
            Return lPoints.Count
        End Get
    End Property
    Public ReadOnly Property Points() As ReadOnlyList(Of Vector2d) Implements IePointList.Points
        Get
            Return lPoints.ReadOnlyList
        End Get
    End Property
    Dim segmentShapeIndex As New MainClassLibrary.Dictionary(Of Integer, IePointList)

    Public Function AddPoint(ByRef point As Vector2d) As Boolean Implements IePointList.AddPoint
        Throw New NotSupportedException
    End Function

    Public Function AddPointRange(ByVal points As IList(Of Vector2d)) As Boolean Implements IePointList.AddPointRange
        Throw New NotSupportedException
    End Function

    Public Sub ClearPoints() Implements IePointList.ClearPoints
        Throw New NotSupportedException
    End Sub

    ''' <summary>
    ''' Returns a global segment index counted across point-list fills and then holes, matching the
    ''' keys CreateGrips puts in segmentShapeIndex. Returns -1 when no shape has two points. On
    ''' equal distance the earlier segment wins.
    ''' </summary>
    Public Function GetClosestSegment(ByVal point As Vector2d) As Integer Implements IePointList.GetClosestSegment
        Dim d As Double, dPt0 As Double
        Dim dNearest As Vector2d
        Dim boolFirst As Boolean = True
        Dim segmentIndex As Integer = -1
        Dim shapeIndex As Integer
        For Each shape As IeShape In lFills
            If GetType(IePointList).IsAssignableFrom(shape.GetType) Then
                Dim polyLineShape As IePointList = CType(shape, IePointList)
                'Go through each point, calculate distance to segment, and record the closest one
                For i As Integer = 0 To polyLineShape.Points.Count - 2
                    dNearest = Vector2d.Nearest(point, polyLineShape.Points(i), polyLineShape.Points(i + 1), OnSegmentOptionEnum.IncludingEnds)
                    d = Vector2d.Distance(point, dNearest)
                    If boolFirst OrElse d < dPt0 Then
                        dPt0 = d
                        segmentIndex = shapeIndex
                        boolFirst = False
                    End If
                    shapeIndex += 1
                Next
            End If
        Next
        For Each shape As IeShape In lHoles
            If GetType(IePointList).IsAssignableFrom(shape.GetType) Then
                Dim polyLineShape As IePointList = CType(shape, IePointList)
                'Go through each point, calculate distance to segment, and record the closest one
                For i As Integer = 0 To polyLineShape.Points.Count - 2
                    dNearest = Vector2d.Nearest(point, polyLineShape.Points(i), polyLineShape.Points(i + 1), OnSegmentOptionEnum.IncludingEnds)
                    d = Vector2d.Distance(point, dNearest)
                    If boolFirst OrElse d < dPt0 Then
                        dPt0 = d
                        segmentIndex = shapeIndex
                        boolFirst = False
                    End If
                    shapeIndex += 1
                Next
            End If
        Next
        Return segmentIndex
    End Function

    Public Function InsertPoint(ByRef point As Vector2d, ByRef index As Integer) As Boolean Implements IePointList.InsertPoint
        ' -1 is what GetClosestSegment returns when there is no segment.
        If index = -1 Then Return False

        ' Finds the first key at or above index and inserts into the shape under the key before
        ' it, at index minus that key. Example with keys 0, 4 and 9: index 6 goes to the shape at
        ' key 4 as local index 2. An index past the last key returns False.
        Dim lastKey As Integer
        For Each key As Integer In segmentShapeIndex.Keys
            If index - 1 < key Then
                Return segmentShapeIndex(lastKey).InsertPoint(point, index - lastKey)
            End If
            lastKey = key
        Next
        Return False
    End Function

    ''' <summary>
    ''' Only the first shape holding the point is changed; fills are searched before holes.
    ''' </summary>
    Public Function RemovePoint(ByVal point As Vector2d) As Boolean Implements IePointList.RemovePoint
        Dim shape As IePointList
        For Each s As IeShape In lFills
            If GetType(IePointList).IsAssignableFrom(s.GetType) Then
                shape = CType(s, IePointList)
                If shape.Points.Contains(point) Then
                    Return shape.RemovePoint(point)
                End If
            End If
        Next
        For Each s As IeShape In lHoles
            If GetType(IePointList).IsAssignableFrom(s.GetType) Then
                shape = CType(s, IePointList)
                If shape.Points.Contains(point) Then
                    Return shape.RemovePoint(point)
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>Gets a <see cref="Boolean" /> indicating if the image is spaceable.</summary>
    Public ReadOnly Property IsSpaceable() As Boolean Implements IeSpaceable.IsSpaceable
        Get
            Return True
        End Get
    End Property

    ''' <summary>Gets the layout bounds of the image fitted into it's bounding box.</summary>
    Public ReadOnly Property LayoutBoxFitted() As BoxRotated Implements IeSpaceable.LayoutBoxFitted
        Get
            ' The box is axis-aligned with angle 0 and is taken from the bounding box, which
            ' follows the fills when there are any.
            Return New BoxRotated(lBoundingBox, 0.0)
        End Get
    End Property

    ''' <summary>Moves the location of the image by setting the new location.</summary>
    ''' <param name="newLocation">The new location.</param>
    Public Sub MoveLayoutBoxFitted(ByVal newLocation As Vector2d) Implements IeSpaceable.MoveLayoutBoxFitted
        ' Point1 moves by the same delta, so the length and angle are kept. The new location
        ' applies to Point0, not to a corner of the bounding box.
        Dim delta As Vector2d = newLocation - lPoint0
        Open()
        Vector2d.Assign(newLocation, lPoint0)
        Vector2d.Assign(lPoint1 + delta, lPoint1)
        Close()
    End Sub

    Public Property TextStyle() As TextStyle Implements IeTextStyle.TextStyle
        Get
            ' This is always the panel's default style; the setter ignores the value.
            Return Me.CadPanel.TextStyleDictionary.DefaultItem
        End Get
        Set(ByVal value As TextStyle)

        End Set
    End Property

    ''' <summary>True if an image at a path and the eBitmap have the same image format, false otherwise.</summary>
    ''' <param name="e"></param>
    ''' <param name="newImagePath"></param>
    ''' <returns></returns>
    Friend Shared Function FormatsCompatible(ByVal e As eImage, ByVal newImagePath As String) As Boolean
        Dim img As System.Drawing.Image
        Try
            ' The whole file is decoded just to learn its type; any failure to load counts as
            ' incompatible.
            img = System.Drawing.Image.FromFile(newImagePath)
        Catch ex As Exception
            Return False
        End Try
        Dim t0 As Type = e.GetType
        Dim t1 As Type = img.GetType
        ' The image is disposed before the comparison so the file is not kept open.
        img.Dispose()
        ' Types must match exactly: eMetafile needs a Metafile and eBitmap a Bitmap, and
        ' subclasses of either entity type return False.
        If t0 Is GetType(eMetafile) AndAlso t1 Is GetType(Imaging.Metafile) Then

        ElseIf t0 Is GetType(eBitmap) AndAlso t1 Is GetType(Bitmap) Then

        Else
            Return False
        End If
        Return True
    End Function

    ''' <summary>Creates a new image of an appropriate type based on the path extension and returns the resulting image.</summary>
    ''' <param name="eLst">The <see cref="EntityList" /> of the new <see cref="eEntity" />.</param>
    ''' <param name="path">The path or filename of the image to be loaded.</param>
    ''' <param name="retImage">The image that was created or changed.</param>
    Public Shared Sub GetImageEntity(ByVal eLst As EntityList, ByVal path As String, ByRef retImage As eImage, Optional ByRef ex As Exception = Nothing)
        ' The entity type is chosen by extension only; FormatsCompatible checks the content later.
        If IO1.ImageInfo.HasMetafileExtension(path) Then
            retImage = New eMetafile(eLst)
        Else
            retImage = New eBitmap(eLst)
        End If
        ' The entity is opened so the FilePath setter can run, and it is returned still open.
        retImage.Open()
        retImage.FilePath = path
    End Sub

    Public MustInherit Class cImage
        Inherits cEntity
        Implements IcAssignPartialHomogeneous

        ' #### Private Declarations ####
        Dim errorTextObject As New TextObject
        ''' <summary>
        ''' Shared by every image of this class and built once in the constructor.
        ''' </summary>
        Dim imageAttsForSelected As Drawing.Imaging.ImageAttributes
        Dim imageAttsGrayscale As Drawing.Imaging.ImageAttributes
        ''' <summary>Holds the angle in the PCS coordinate frame of the image to be drawn.</summary>
        Private lPCSAngle As Single
        ''' <summary>Holds the bounding box extents of the image in the PCS coordinate frame of the image to be drawn.</summary>
        Private lPCSBox As RectangleF
        ''' <summary>Holds the location, in PCS coordinates of the upper left corner of the image as drawn on the AutoCAD-like panel.</summary>
        Dim lPCSLocation As PointF
        ''' <summary>
        ''' This is the opacity for selected or open bitmaps, and also the threshold at which the
        ''' selected look is used.
        ''' </summary>
        Const OpacityForSelected As Single = 0.3F

        ''' <summary>Method to process the image when the image is placed or when the FilePath property is changed.  This method is used when the scale properties, rotation, file path, mirror state, etc change on the image.</summary>
        Protected Friend MustOverride Function ProcessImageInternal(ByVal img As eImage) As Boolean

        Protected Friend Overrides Sub Assign(ByVal source As eEntity, ByVal dest As eEntity)
            Dim i As Integer

            Dim imgTo As eImage = CType(dest, eImage)
            Dim imgFrom As eImage = CType(source, eImage)

            ' The points are copied with validation off, so their handlers do not rebuild the
            ' layout from a half-copied state; the box, axes and scales are copied directly
            ' instead.
            imgTo.lPoint0.CausesValidation = False
            Vector2d.Assign(imgFrom.lPoint0, imgTo.lPoint0)
            imgTo.lPoint0.CausesValidation = True

            imgTo.lPoint1.CausesValidation = False
            Vector2d.Assign(imgFrom.lPoint1, imgTo.lPoint1)
            imgTo.lPoint1.CausesValidation = True

            imgTo.lPointY_X.CausesValidation = False
            Vector2d.Assign(imgFrom.lPointY_X, imgTo.lPointY_X)
            imgTo.lPointY_X.CausesValidation = True

            Vector2d.Assign(imgFrom.Ux, imgTo.Ux)
            Vector2d.Assign(imgFrom.Uy, imgTo.Uy)

            Box.Assign(imgFrom.lLayoutBox, imgTo.lLayoutBox)
            imgTo.boundaryPoints = imgTo.lLayoutBox.GetPoints(True)
            imgTo.lIsEmbedded = imgFrom.lIsEmbedded
            imgTo.ImageBounds = New RectangleF(imgFrom.ImageBounds.Location, imgFrom.ImageBounds.Size)
            imgTo.lVisibility = imgFrom.lVisibility
            imgTo.lDisplayInGrayscale = imgFrom.lDisplayInGrayscale
            imgTo.lAngle = imgFrom.lAngle
            imgTo.lScale = imgFrom.lScale
            imgTo.lScaleY_X = imgFrom.lScaleY_X
            imgTo.lIsMirrored = imgFrom.lIsMirrored
            imgTo.lSoftenEdges = imgFrom.lSoftenEdges
            imgTo.lFolder = imgFrom.lFolder
            imgTo.lFileName = imgFrom.lFileName

            ' Waits until the source's worker thread leaves Loading, so its state and pixels are
            ' final. Any code that sets Loading must later replace it, or this loop never ends.
            While imgFrom.lFileState = FileStateEnum.Loading
                Threading.Thread.Sleep(0)
            End While

            ' Embedding works on eBitmap only; the casts in this branch throw InvalidCastException
            ' for an eMetafile.
            If imgFrom.lIsEmbedded Then
                If imgFrom.lFileState = FileStateEnum.Resolved Then
                    ' A source with no layout or no handle could not be found again by reference,
                    ' so its embedded pixels are copied now.
                    If imgFrom.Layout Is Nothing OrElse imgFrom.Handle = 0 Then
                        Dim ex2 As Exception = Nothing
                        If eBitmap.SetEmbeddedImage(CType(imgFrom, eBitmap), CType(imgTo, eBitmap), ex2) Then
                            imgTo.lFileState = imgFrom.lFileState
                            eBitmap.cBitmap.AssignTempImage(CType(imgFrom, eBitmap), CType(imgTo, eBitmap))
                        Else
                            eBitmap.SetEmbedError(CType(imgTo, eBitmap), ex2.Message)
                            Return
                        End If
                    Else
                        ' Otherwise only a reference of the form <embedFrom><ent>layout|handle is
                        ' stored, and ProcessImageAsync copies the pixels from that entity.
                        imgTo.lFilePath = "<embedFrom><ent>" & imgFrom.Layout.Name & "|" & imgFrom.Handle.ToString
                        imgTo.lFileState = imgFrom.lFileState
                        eBitmap.cBitmap.AssignTempImage(CType(imgFrom, eBitmap), CType(imgTo, eBitmap))
                    End If
                Else
                    If imgFrom.lFilePath.StartsWith("<embedFrom><ent>") Then
                        Dim parts() As String = _
                            imgFrom.lFilePath.Substring("<embedFrom><ent>".Length).Split("|"c)
                        Dim srcLayout As Layout = CadPanel.LayoutDictionary(parts(0))
                        Dim srcHandle As Long = Long.Parse(parts(1))
                        ' A reference that points back at the destination itself is not copied.
                        If srcLayout IsNot imgTo.Layout OrElse srcHandle <> imgTo.Handle Then
                            imgTo.lFilePath = imgFrom.lFilePath
                            imgTo.lFileState = imgFrom.lFileState
                            ' PendingEmbed makes DrawClassSpecific show the pending placement
                            ' message until processing resolves it.
                            imgTo.lFileState = FileStateEnum.PendingEmbed
                            eBitmap.cBitmap.AssignTempImage(CType(imgFrom, eBitmap), CType(imgTo, eBitmap))
                        End If
                    Else
                        imgTo.lFileState = imgFrom.lFileState
                        imgTo.lFilePath = imgFrom.lFilePath
                    End If
                End If
            Else
                imgTo.lFileState = imgFrom.lFileState
                imgTo.lFilePath = imgFrom.lFilePath

                If imgTo.lVisibility <> eImage.VisibilityEnum.OutlineOnly Then
                    Select Case imgTo.lFileState
                        Case FileStateEnum.Resolved
                            ' A resolved linked image is cloned, so the source and the copy can be
                            ' disposed separately.
                            If imgFrom.lImage IsNot Nothing Then _
                                imgTo.lImage = CType(imgFrom.lImage.Clone, Image)

                        ' A copy taken during or before loading reads the file itself.
                        Case FileStateEnum.Loading, FileStateEnum.Unknown
                            imgTo.EntityClass.ProcessImage(imgTo)

                    End Select
                End If
            End If

            ' With equal counts the shapes are assigned in place, keeping the instances and their
            ' handlers; otherwise the list is replaced with clones of the source's shapes.
            If imgTo.lFills.Count = imgFrom.lFills.Count Then
                For i = 0 To imgTo.lFills.Count - 1
                    imgTo.lFills(i).EntityClass.Assign(imgFrom.lFills(i), imgTo.lFills(i))
                Next i
            Else
                ' ToArray lets the list change while the removed shapes are enumerated.
                imgTo.RemoveShapeRangeInternal(imgTo.lFills.ToArray, False, False)
                imgTo.AddShapeRangeInternal(imgFrom.lFills, False, False)
            End If
            If imgTo.lHoles.Count = imgFrom.lHoles.Count Then
                For i = 0 To imgTo.lHoles.Count - 1
                    imgTo.lHoles(i).EntityClass.Assign(imgFrom.lHoles(i), imgTo.lHoles(i))
                Next i
            Else
                imgTo.RemoveShapeRangeInternal(imgTo.lHoles.ToArray, True, False)
                imgTo.AddShapeRangeInternal(imgFrom.lHoles, True, False)
            End If

            ' Grips are rebuilt once, after both lists are settled.
            imgTo.CreateGrips()
        End Sub

        Public Overridable Sub AssignPartialHomogeneous(ByVal source As eEntity, ByVal dest As eEntity) Implements IcAssignPartialHomogeneous.AssignPartialHomogeneous
            Dim objTo As eImage = CType(dest, eImage)
            Dim objFrom As eImage = CType(source, eImage)

            objTo.lDisplayInGrayscale = objFrom.lDisplayInGrayscale
            objTo.lSoftenEdges = objFrom.lSoftenEdges
            ' This goes through the Visibility property, so the destination must be open, and
            ' switching releases or reloads its image.
            objTo.Visibility = objFrom.lVisibility
        End Sub

        Protected Friend Overrides Sub CalculateBoundingBox(ByVal e As IeEntity)
            Dim img As eImage = CType(e, eImage)
            ' With fills, the bounds come from the fill outlines alone, since the picture is
            ' clipped to them.
            If img.lFills.Count = 0 Then
                MainClassLibrary.BoundingBox.CalculateExtents(img.BoundingBox, img.LayoutBox.GetPoints(False))
            Else
                MainClassLibrary.BoundingBox.CalculateExtents(img.BoundingBox, False, img.lFills)
            End If
        End Sub

        Public Overrides Sub DrawClassSpecific(ByVal e As IeEntity, ByVal args As DrawArgs)
            Dim ds As IcShape

            'img must be in the entity list or else there is an error

            Dim img As eImage = CType(e, eImage)
            Dim textFont As Font = Me.CadPanel.TextStyleDictionary.DefaultItem.GetFont(args.TransformPCS, e.EntityList.AnnotationScale)
            Dim lPCSDiagonal As Single = args.TransformPCS.ToPCS(img.lLayoutBox.Diagonal)
            ' This is the screen size of the layout diagonal over the image's own diagonal.
            ' Example: an image diagonal of 180 drawn across 90,000 screen units gives 500, the
            ' largest scale still drawn.
            Dim imageScale As Single = lPCSDiagonal / img.ImageDiagonal

            If imageScale > 500 Then 'If we zoom in too far on a small image, then it can really mess up our drawing (image will be very big and all colored like gray or something to indicate that the picture is too big or that an error has occured).
                args.Graphics.DrawString("Zoomed in too far on image.", textFont, args.LinePen.Brush, args.TransformPCS.ToPCS(img.lPoint0))
                Return
            ElseIf lPCSDiagonal < 4 Then
                Return
            End If


            Dim GraphicsPath As Drawing2D.GraphicsPath
            Dim GraphicsPathHoles As New Drawing2D.GraphicsPath
            Dim clippingPath As New Drawing2D.GraphicsPath
            Dim hRes As Single
            Dim scaledImageSize As SizeF

            Dim lMatrix As New Drawing2D.Matrix
            ' The saved state restores the clip and the transform before the outlines are drawn.
            Dim glPrev As Drawing2D.GraphicsState = args.Graphics.Save
            Dim isSeriesFirst As Boolean = True
            ' Without fills, the picture is clipped to its layout box.
            If img.lFills.Count = 0 Then
                clippingPath.AddPolygon(args.TransformPCS.ToPCS(img.LayoutBox.GetPoints(False)))
                clippingPath.CloseFigure()
                args.Graphics.SetClip(clippingPath, Drawing2D.CombineMode.Intersect)
            Else
                For Each shape As IeShape In img.lFills
                    GraphicsPath = New Drawing2D.GraphicsPath
                    ds = CType(shape.EntityClass, IcShape)
                    ds.AddToPath(shape, args.TransformPCS, GraphicsPath)
                    GraphicsPath.CloseFigure()
                    clippingPath.AddPath(GraphicsPath, False)
                    ' The first fill narrows the clip already on the graphics; each later fill is
                    ' added by union.
                    If isSeriesFirst Then
                        args.Graphics.SetClip(GraphicsPath, Drawing2D.CombineMode.Intersect)
                        isSeriesFirst = False
                    Else
                        args.Graphics.SetClip(GraphicsPath, Drawing2D.CombineMode.Union)
                    End If
                Next
            End If
            ' Holes are cut after all fills, so a hole removes picture even where fills overlap
            ' it.
            For Each shape As IeShape In img.lHoles
                GraphicsPath = New Drawing2D.GraphicsPath
                ds = CType(shape.EntityClass, IcShape)
                ds.AddToPath(shape, args.TransformPCS, GraphicsPath)
                GraphicsPath.CloseFigure()
                GraphicsPathHoles.AddPath(GraphicsPath, False)
                args.Graphics.SetClip(GraphicsPath, Drawing2D.CombineMode.Exclude)
            Next

            args.TransformPCS.ToPCS(img.lLayoutBox, lPCSBox, lPCSLocation, lPCSAngle)

            If img.IsMirrored Then
                ' The picture is drawn flipped within its own box: the layout location maps to the
                ' far end of the width edge, and that end maps back to the location. Check:
                ' location L, width W and angle a send L to (Lx + W cos a, Ly + W sin a), and L +
                ' (W, 0) before rotation lands on L.
                lMatrix.RotateAt(-lPCSAngle, lPCSLocation, Drawing2D.MatrixOrder.Prepend)
                lMatrix.Scale(-1, 1, Drawing2D.MatrixOrder.Append)
                Dim radAngle As Single = CSng(lPCSAngle * Math.PI / 180)
                lMatrix.Translate(CSng(2 * lPCSLocation.X + lPCSBox.Width * Math.Cos(radAngle)), CSng(lPCSBox.Width * Math.Sin(radAngle)), Drawing2D.MatrixOrder.Append)
            ElseIf GetType(BlockTransformProvider).IsAssignableFrom(args.TransformPCS.GetType) _
                AndAlso CType(args.TransformPCS, BlockTransformProvider).IsMirrored Then
                'If the outer parent is an image, the mirroring will be taken into account from that image's
                'eImage.SolidifiedImage.  However, if the outer parent is a block containing an eImage, the
                'location of the parent block must also be taken into account.  We could do this by getting the
                'invers transform matrix of the parent block, mirroring it, getting the inverse of the mirrored
                'block transformation matrix, and using that to draw the image.  However, I am taking a shortcut
                'requring less math at the risk of lessing performance.  I am exploiting the fact that, if the
                'outer parent is a block containing an image, the Translate procedure will always be called after the
                'Mirror Procedure.  Translation in this case just reverses the mirror operation (as it is done in 
                'mirror proc also).  If mirrored twice, an image will look not mirrored using this method.
                lMatrix.RotateAt(-lPCSAngle, lPCSLocation, Drawing2D.MatrixOrder.Prepend)
                lMatrix.Scale(1, -1, Drawing2D.MatrixOrder.Append)
                Dim radAngle As Single = CSng(lPCSAngle * Math.PI / 180)
                lMatrix.Translate(CSng(lPCSBox.Height * Math.Sin(radAngle)), CSng(2 * lPCSLocation.Y - lPCSBox.Height * Math.Cos(radAngle)), Drawing2D.MatrixOrder.Append)
            Else
                lMatrix.RotateAt(lPCSAngle, lPCSLocation, Drawing2D.MatrixOrder.Prepend)
            End If
            ' This replaces any transform on the graphics; Restore below puts the previous one
            ' back.
            args.Graphics.Transform = lMatrix

            ' The worker thread clears the image under the same lock, so it is not disposed while
            ' it is drawn.
            SyncLock img.imageLock
                ' The Error and Unknown messages are hidden in OutlineOnly; the other messages
                ' always show.
                Select Case img.FileState
                    Case FileStateEnum.Error
                        If img.lVisibility <> VisibilityEnum.OutlineOnly Then _
                            args.Graphics.DrawString("Image Error" & vbLf & "File path: " & img.FilePath & vbLf & _
                                                 "Error message: " & img.errorMsg, textFont, args.LinePen.Brush, lPCSBox)

                    Case FileStateEnum.Unknown
                        If img.lVisibility <> VisibilityEnum.OutlineOnly Then _
                            args.Graphics.DrawString("Image file state unknown: " & img.FilePath, textFont, args.LinePen.Brush, lPCSBox)


                    Case FileStateEnum.ErrorEmbeddingImage
                        args.Graphics.DrawString("An error occurred embedding the image.", textFont, args.LinePen.Brush, lPCSBox)

                    Case FileStateEnum.FileNotFound
                        args.Graphics.DrawString("Image file not found: " & img.FilePath, textFont, args.LinePen.Brush, lPCSBox)

                    Case FileStateEnum.Loading
                        args.Graphics.DrawString("Image loading...", textFont, args.LinePen.Brush, lPCSBox)

                    Case FileStateEnum.PendingEmbed
                        args.Graphics.DrawString("Pending image placement...", textFont, args.LinePen.Brush, lPCSBox)

                    Case FileStateEnum.IncompatibleFileFormat
                        args.Graphics.DrawString("Image file format incompatible: " & img.FilePath, textFont, args.LinePen.Brush, lPCSBox)

                    Case FileStateEnum.NoFilePath
                        args.Graphics.DrawString("Image file path blank.", textFont, args.LinePen.Brush, lPCSBox)

                    Case FileStateEnum.Resolved
                        If img.Visibility = eImage.VisibilityEnum.ImageAndOutline OrElse _
                                img.Visibility = eImage.VisibilityEnum.ImageOnly Then
                            If img.lSoftenEdges Then
                                args.Graphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                            Else
                                args.Graphics.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
                            End If
                            Try
                                If GetType(eBitmap).IsAssignableFrom(img.GetType) Then
                                    ' Printing always uses bicubic smoothing for bitmaps, whatever
                                    ' SoftenEdges says.
                                    If (args.Context And DrawContextEnum.Print) <> 0 Then _
                                        args.Graphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                                    Dim bmp As eBitmap = CType(img, eBitmap)
                                    Dim bmpImage As Bitmap
                                    ' Grayscale takes precedence over bitonal, and bitonal uses the
                                    ' alternate version when the draw asks for alternate colors.
                                    If img.lDisplayInGrayscale Then
                                        bmpImage = CType(bmp.ImageGrayscale, Bitmap)
                                    ElseIf bmp.Bitonal Then
                                        If args.UseAlternateColors Then
                                            bmpImage = CType(bmp.ImageBitonalAlt, Bitmap)
                                        Else
                                            bmpImage = CType(bmp.ImageBitonal, Bitmap)
                                        End If
                                    Else
                                        bmpImage = CType(bmp.Image, Bitmap)
                                    End If

                                    ' Selected or open bitmaps are drawn at 0.3 opacity, but only when
                                    ' that is fainter than their own opacity. Example: opacity 0.8
                                    ' draws at 0.3 while selected; opacity 0.2 falls through and draws
                                    ' at 0.2.
                                    If (args.Context And DrawContextEnum.Unselected) = 0 Then
                                        If e.IsSelected OrElse e.IsOpen Then
                                            If bmp.Opacity > OpacityForSelected Then
                                                scaledImageSize = img.ImageBounds.Size
                                                args.Graphics.DrawImage(bmpImage, Rectangle.Round(lPCSBox), _
                                                    0, 0, scaledImageSize.Width, scaledImageSize.Height, _
                                                    GraphicsUnit.Pixel, imageAttsForSelected)
                                                ' This skips the normal draw below.
                                                Exit Select
                                            End If
                                        End If
                                    End If
                                    If bmp.Opacity < 1.0 Then
                                        ' These attributes are built on each draw, since each bitmap
                                        ' carries its own opacity.
                                        Using imageAttsOpacity As New Drawing.Imaging.ImageAttributes
                                            Dim imgSize As SizeF
                                            IO1.ImageInfo.SetImageAttributesOpacity(imageAttsOpacity, CSng(bmp.Opacity))
                                            imgSize = img.ImageBounds.Size
                                            args.Graphics.DrawImage(bmpImage, Rectangle.Round(lPCSBox), _
                                                0, 0, imgSize.Width, imgSize.Height, GraphicsUnit.Pixel, imageAttsOpacity)
                                        End Using
                                    Else
                                        args.Graphics.DrawImage(bmpImage, lPCSBox, img.ImageBounds, GraphicsUnit.Pixel)
                                    End If
                                Else
                                    If img.lDisplayInGrayscale Then
                                        ' The size is divided by hRes and then multiplied back, so the
                                        ' source rectangle is the full pixel size. Example: 600 dpi
                                        ' gives hRes 2, and a 1000-pixel width goes to 500 and back to
                                        ' 1000.
                                        hRes = 1
                                        scaledImageSize = CType(img.Image.Size, SizeF)
                                        If img.Image.HorizontalResolution > 300 Then hRes = img.Image.HorizontalResolution / 300
                                        scaledImageSize.Width = scaledImageSize.Width / hRes
                                        scaledImageSize.Height = scaledImageSize.Height / hRes

                                        args.Graphics.DrawImage(img.Image, Rectangle.Round(lPCSBox), _
                                        0, 0, scaledImageSize.Width * hRes, scaledImageSize.Height * hRes, _
                                        GraphicsUnit.Pixel, imageAttsGrayscale)

                                    Else
                                        args.Graphics.DrawImage(img.Image, lPCSBox, img.ImageBounds, GraphicsUnit.Pixel)

                                    End If
                                End If
                            Catch ex As Exception
                                ' Drawing errors are shown to the user instead of leaving the paint
                                ' call.
                                ExceptionDialog.Show(ex, "An unexpected error occurred.", "Unexpected Error")
                            End Try
                        End If

                End Select
            End SyncLock

            Dim showStroke As Boolean
            Dim showFill As Boolean

            ' OutlineOnly and every unresolved state always stroke the outline, and fill it when
            ' drawn selected. A resolved image never fills, and strokes only when selected, when
            ' printing or when set to ImageAndOutline.
            If img.lVisibility = VisibilityEnum.OutlineOnly Then
                showFill = args.ShouldDrawSelected(e)
                showStroke = True
            ElseIf img.FileState = FileStateEnum.Resolved Then
                showFill = False
                showStroke = args.ShouldDrawSelected(e) OrElse CInt(args.Context And DrawContextEnum.Print) > 0 OrElse img.Visibility = VisibilityEnum.ImageAndOutline
            Else
                showFill = args.ShouldDrawSelected(e)
                showStroke = True
            End If

            ' The state is restored before the outlines, so they are neither clipped to the
            ' picture nor rotated; the paths are already in screen units.
            args.Graphics.Restore(glPrev)
            If showFill Then
                args.Graphics.FillPath(args.FillBrush, clippingPath)
            End If
            If showStroke Then
                ' clippingPath is the layout box when there are no fills, otherwise the combined
                ' fill outlines.
                args.Graphics.DrawPath(args.LinePen, GraphicsPathHoles)
                args.Graphics.DrawPath(args.LinePen, clippingPath)
            End If

        End Sub

        Protected Friend Overrides Function Indexes(ByVal e As IeEntity, ByVal b As IBox) As Boolean
            Dim img As eImage = CType(e, eImage)
            If Box.Contains(b, img.BoundingBox, True) Then
                Return True
            ElseIf Box.Contains(img.BoundingBox, b, True) Then
                Return True
            End If
            Return False
        End Function

        Private Sub IndexImage(ByVal img As eImage)
            img.UpdateLayoutBox()
            If img.Handle <> 0 Then img.EntityList.Invalidate(img)
            Me.CadPanel.Regen()
        End Sub

        Public Sub New(ByVal cp As CadPanel, ByVal name As String)
            MyBase.New(cp, name)
            imageAttsGrayscale = New Drawing.Imaging.ImageAttributes
            IO1.ImageInfo.SetImageAttributesGrayscale(imageAttsGrayscale, 1.0F)
            imageAttsForSelected = New Drawing.Imaging.ImageAttributes
            IO1.ImageInfo.SetImageAttributesOpacity(imageAttsForSelected, OpacityForSelected)
        End Sub

        ''' <summary>Begins processing of the image in a new thread.</summary>
        Friend Sub ProcessImage(ByVal img As eImage)
            ' Each call starts a new thread; ProcessImageAsync stops at once when
            ' processorArgs.CancelAndRestart returns False.
            Dim processorThread As New Threading.Thread(AddressOf ProcessImageAsync)
            processorThread.Start(img)
        End Sub

        ''' <summary>Normally called in a new thread to process the image and continue the lImageProcessor state.</summary>
        Friend Sub ProcessImageAsync(ByVal eImg As eImage)
            ' An entity without a handle is not processed; OnHandleChanged starts processing once
            ' it gets one.
            If eImg.Handle = 0 Then Return
            If eImg.processorArgs.CancelAndRestart() = False Then Return

            If eImg.lIsEmbedded Then
                ' After <embedFrom> comes either <ent>layout|handle, naming another eBitmap to
                ' copy, or a file path to load and embed.
                If eImg.FilePath.StartsWith("<embedFrom>") Then
                    eImg.lFileState = FileStateEnum.Loading
                    Dim filePathExcerpt As String = eImg.FilePath.Substring("<embedFrom>".Length)
                    Dim bitmap As eBitmap = CType(eImg, eBitmap)
                    Dim embedEx As Exception = Nothing
                    If filePathExcerpt.StartsWith("<ent>") Then
                        'Set Ent Entity
                        Dim parts() As String = _
                            filePathExcerpt.Substring("<ent>".Length).Split("|"c)
                        Dim srcEnt As eEntity = Nothing
                        ' A missing layout or a malformed handle is caught here and reported below
                        ' as a source that could not be found.
                        Try
                            Dim srcLayout As Layout = CadPanel.LayoutDictionary(parts(0))
                            Dim srcHandle As Long = Long.Parse(parts(1))
                            srcEnt = srcLayout.EntityList.GetEntityByHandle(srcHandle)
                        Catch
                        End Try
                        If srcEnt Is Nothing Then
                            eBitmap.SetEmbedError(CType(eImg, eBitmap), "The source entity (layout '" & parts(0) _
                                    & "', handle " & parts(1) & ") could not be found.")
                            Return
                        ElseIf GetType(eBitmap).IsAssignableFrom(srcEnt.GetType) = False Then
                            eBitmap.SetEmbedError(CType(eImg, eBitmap), "The source entity (layout '" & parts(0) _
                                & "', handle " & parts(1) & ") is not an eBitmap.")
                            Return
                        End If
                        If eBitmap.SetEmbeddedImage(CType(srcEnt, eBitmap), CType(eImg, eBitmap), _
                                embedEx) = False Then
                            eBitmap.SetEmbedError(CType(eImg, eBitmap), embedEx.Message)
                            Return
                        End If
                    Else
                        'Set Image Path
                        Dim img As Bitmap
                        Dim imgType As IO1.ImageInfo.ImageTypeEnum
                        Try
                            img = New Bitmap(filePathExcerpt)
                            imgType = IO1.ImageInfo.GetImageType(filePathExcerpt)
                        Catch ex As Exception
                            eBitmap.SetEmbedError(CType(eImg, eBitmap), ex.Message)
                            Return
                        End Try
                        If eBitmap.SetEmbeddedImage(CType(eImg, eBitmap), img, imgType, embedEx) = False Then
                            img.Dispose()
                            eBitmap.SetEmbedError(CType(eImg, eBitmap), embedEx.Message)
                            Return
                        End If
                        img.Dispose()
                    End If
                End If
            Else
                ' A linked image is released before loading, so a failed reload leaves no earlier
                ' picture behind.
                SyncLock eImg.imageLock
                    eImg.ClearImage()
                End SyncLock
                If eImg.FilePath = "" Then eImg.FileState = FileStateEnum.NoFilePath : Return
            End If

            If eImg.lIsEmbedded Then
                eImg.FileState = FileStateEnum.Loading
                ' When the embedded image fails to load, the embedded flag is dropped.
                If ProcessImageInternal(eImg) Then
                    eImg.FileState = FileStateEnum.Resolved
                Else
                    eImg.lIsEmbedded = False
                    eImg.FileState = FileStateEnum.Error
                End If
            Else
                'Image is not embedded
                Dim filePath As String = eImg.FilePath
                ' Paths starting with a dot are passed to the host through
                ' RaiseRequestToResolveRelativePath. If the host does not resolve one, the path is
                ' checked as written, relative to the process's current directory.
                If filePath.StartsWith(".") Then
                    Dim info As New IO1.RelativePathRequestEventArgs(eImg.FilePath)
                    CadPanel.RaiseRequestToResolveRelativePath(info)
                    If info.IsResolved Then filePath = info.ResolvedPath
                End If
                If File.Exists(filePath) Then
                    ' ResolvedFilePath is set as soon as the file exists, even if its format is
                    ' rejected below.
                    eImg.ResolvedFilePath = filePath
                    If FormatsCompatible(eImg, filePath) Then
                        eImg.FileState = FileStateEnum.Loading
                        If ProcessImageInternal(eImg) Then
                            eImg.FileState = FileStateEnum.Resolved
                        Else
                            eImg.FileState = FileStateEnum.Error
                        End If
                    Else
                        eImg.FileState = FileStateEnum.IncompatibleFileFormat 'File Format Error
                    End If
                Else
                    eImg.FileState = FileStateEnum.FileNotFound 'File Not Found
                End If
            End If

            ' IndexImage runs from the panel's invocation queue, not on this worker thread, to
            ' refresh the layout and redraw.
            eImg.processorArgs.FinishWorking()
            CadPanel.InvocationQueue.Enqueue(New IO1.GenericDelegate1(AddressOf IndexImage), eImg)

        End Sub


        ' #### Public Declarations ####
        Public Overrides Function Selects(ByVal e As IeEntity, ByVal point0 As Vector2d, ByVal point1 As Vector2d) As Boolean
            Dim eImg As eImage = CType(e, eImage)
            Dim lbox As BoxRotated = eImg.LayoutBox
            Dim bpoint0 As Vector2d = point0
            Dim bpoint1 As Vector2d = point1
            Dim enty As eEntity.cEntity
            Const tol As Double = 0.000001

            ' A pick line or segment that hits the layout box selects the image, with or without
            ' fills.
            If Box.Intersects(lbox, bpoint0, bpoint1, Nothing, tol, False) Then Return True

            For Each shapFill As IeShape In eImg.Fills
                enty = shapFill.EntityClass
                If enty.Selects(shapFill, point0, point1) Then Return True
            Next
            For Each shapHole As IeShape In eImg.Holes
                enty = shapHole.EntityClass
                If enty.Selects(shapHole, point0, point1) Then Return True
            Next
            Return False
        End Function

        Public Overrides Function Selects(ByVal e As IeEntity, ByVal point As Vector2d, ByVal radius As Double) As Boolean
            Dim eShp As eImage = CType(e, eImage)
            Dim enty As eEntity.cEntity
            If eShp.lFills.Count = 0 Then
                ' Without fills, only the box edge picks.
                If Box.OnSegment(eShp.lLayoutBox, point, radius) Then Return True
            End If
            For Each shapFill As IeShape In eShp.Fills
                enty = shapFill.EntityClass
                ' Fill and hole outlines pick only where the point is also inside the layout box.
                If enty.Selects(shapFill, point, radius) AndAlso Box.Contains(eShp.lLayoutBox, point, True) Then Return True
            Next
            For Each shapHole As IeShape In eShp.Holes
                enty = shapHole.EntityClass
                If enty.Selects(shapHole, point, radius) AndAlso Box.Contains(eShp.lLayoutBox, point, True) Then Return True
            Next
            Return False
        End Function

        Public Overrides Function Selects(ByVal e As IeEntity, ByVal b As IBox, ByVal crossing As Boolean) As Boolean
            Dim enty As eEntity.cEntity
            Dim eImg As eImage = CType(e, eImage)
            If crossing Then
                If eImg.lFills.Count = 0 Then
                    If Box.Contains(b, eImg.lLayoutBox, crossing) Then Return True
                ElseIf Box.Contains(b, eImg.lLayoutBox, False) Then
                    Return True
                End If

                For Each shapFill As IeShape In eImg.Fills
                    enty = shapFill.EntityClass
                    If enty.Selects(shapFill, b, crossing) Then Return True
                Next
                For Each shapHole As IeShape In eImg.Holes
                    enty = shapHole.EntityClass
                    ' A hole crossing counts only if the image is already selected or the
                    ' selection box lies within the layout box.
                    If enty.Selects(shapHole, b, crossing) Then
                        If eImg.IsSelected OrElse Box.Contains(eImg.lLayoutBox, b, True) Then Return True
                    End If
                Next
                Return False
            Else
                ' For window selection with no fills, the layout box decides; with fills, every
                ' fill outline must be selected by the box.
                If eImg.lFills.Count = 0 Then Return Box.Contains(b, eImg.lLayoutBox, False)
                For Each shapFill As IeShape In eImg.Fills
                    enty = shapFill.EntityClass
                    If enty.Selects(shapFill, b, False) = False Then Return False
                Next
                Return True
            End If
        End Function

        Public Overrides Function Snap(ByVal e As IeEntity, ByVal sc As SnapConstraint) As Boolean
            ' An open image offers no snaps.
            If e.IsOpen Then Return False
            ' A hit on the layout box edge returns at once, and the fill and hole outlines are not
            ' tried.
            If SnapToBoundary(e, sc) Then Return True

            Dim enty As cEntity
            Dim snapAtEndpoint As Boolean
            For Each shapFill As IeShape In CType(e, eImage).Fills
                enty = shapFill.EntityClass
                If enty.Snap(shapFill, sc) Then
                    snapAtEndpoint = True
                End If
            Next
            For Each shapHole As IeShape In CType(e, eImage).Holes
                enty = shapHole.EntityClass
                If enty.Snap(shapHole, sc) Then
                    snapAtEndpoint = True
                End If
            Next
            ' Any Insertion snap already in the list, from these shapes or from earlier entities,
            ' is removed; the index advances only when nothing is removed.
            If snapAtEndpoint Then
                Dim ss As SnapSet
                Dim i As Integer
                Do While i < sc.SnapSets.Count
                    ss = sc.SnapSets(i)
                    If ss.SnapFlag = SnapFlagsEnum.Insertion Then
                        sc.SnapSets.Remove(ss)
                    Else : i += 1
                    End If
                Loop
            End If

            ' Point0 is offered as the insertion point whenever the pick is near the image.
            If sc.FlagsList.Contains(SnapFlagsEnum.Insertion) AndAlso Selects(e, sc.PointToConstrain, sc.PickRadius) Then
                sc.SnapSets.Add(New SnapSet(sc, SnapFlagsEnum.Insertion, CType(e, eImage).Point0, e))
                snapAtEndpoint = True
            End If

            Return snapAtEndpoint

        End Function

        Private Function SnapToBoundary(ByVal e As IeEntity, ByVal sc As SnapConstraint) As Boolean
            Dim pt As Vector2d

            Dim i As Integer
            Dim onSegment As Boolean
            Dim pointOn As Vector2d = Nothing
            Dim arr() As Vector2d
            Dim poly() As Vector2d = Nothing
            Dim eImg As eImage = CType(e, eImage)
            arr = eImg.boundaryPoints
            ' Only the first box edge within the pick radius is used.
            For i = 0 To arr.Length - 2
                If Vector2d.OnSegment(sc.PointToConstrain, arr(i), arr(i + 1), pointOn, sc.PickRadius) Then
                    onSegment = True
                    Exit For
                End If
            Next
            If onSegment = False Then Return False

            If onSegment Then
                For Each snapFlag As SnapFlagsEnum In sc.FlagsList
                    pt = sc.PointToConstrain.Clone
                    Select Case snapFlag
                        Case SnapFlagsEnum.EndPoint
                            ' This is the nearer corner of that edge.
                            Vector2d.Assign(Vector2d.Closest(pt, arr(i), arr(i + 1)), pt)
                            sc.SnapSets.Add(New SnapSet(sc, snapFlag, pt, eImg))
                        Case SnapFlagsEnum.Insertion
                            Vector2d.Assign(eImg.lPoint0, pt)
                            sc.SnapSets.Add(New SnapSet(sc, snapFlag, pt, eImg))
                        Case SnapFlagsEnum.Midpoint
                            Vector2d.Assign(Vector2d.InterpolatedPoint(arr(i), arr(i + 1), 0.5), pt)
                            sc.SnapSets.Add(New SnapSet(sc, snapFlag, pt, eImg))
                        Case SnapFlagsEnum.Nearest
                            Vector2d.Assign(pointOn, pt)
                            sc.SnapSets.Add(New SnapSet(sc, snapFlag, pt, eImg))
                        Case SnapFlagsEnum.Perpendicular
                            ' This needs a base point, and it is skipped when the nearest point on
                            ' the edge equals the base point.
                            If sc.BasePoint IsNot Nothing Then
                                pt = Vector2d.Nearest(sc.BasePoint, arr(i), arr(i + 1), OnSegmentOptionEnum.Extend)
                                If VectorBase.Eq(pt, sc.BasePoint, 0.0) = False Then
                                    sc.SnapSets.Add(New SnapSet(sc, snapFlag, pt, eImg))
                                End If
                            End If
                        Case SnapFlagsEnum.Intersection
                            With sc.IntersectionArgs
                                ' The first edge picked is recorded as a line, and a later pick
                                ' intersects with what was recorded. Only single intersection
                                ' results are used.
                                If .SegmentType = IntersectionArgs.SegmentTypeEnum.None Then
                                    .SetLineArgs(sc, eImg, pointOn, arr(i), arr(i + 1), OnSegmentOptionEnum.Extend)
                                Else
                                    Select Case .SegmentType
                                        Case IntersectionArgs.SegmentTypeEnum.Arc
                                            If Vector2d.Intersection(arr(i), arr(i + 1), OnSegmentOptionEnum.Extend, .Point0, .Radius, .StartAngle, .SweepAngle, .OnSegmentOption, poly, 0.000001, 0.000001) _
                                                    = IntersectionResult.Point Then
                                                Vector2d.Assign(Vector2d.Closest(sc.PointToConstrain, poly), pt)
                                                sc.SnapSets.Add(New SnapSet(sc, snapFlag, pt, eImg))
                                            End If
                                        Case IntersectionArgs.SegmentTypeEnum.Circle
                                            If Vector2d.Intersection(arr(i), arr(i + 1), sc.IntersectionArgs.Point0, _
                                                                    sc.IntersectionArgs.Radius, OnSegmentOptionEnum.Extend, poly, 0.000001) _
                                                    = IntersectionResult.Point Then
                                                Vector2d.Assign(Vector2d.Closest(sc.PointToConstrain, poly), pt)
                                                sc.SnapSets.Add(New SnapSet(sc, snapFlag, pt, eImg))
                                            End If
                                        Case IntersectionArgs.SegmentTypeEnum.Line
                                            If Vector2d.Intersection(.Point0, .Point1, .OnSegmentOption, _
                                                        arr(i), arr(i + 1), OnSegmentOptionEnum.Extend, pt, 0.000001) _
                                                        = IntersectionResult.Point Then
                                                sc.SnapSets.Add(New SnapSet(sc, snapFlag, pt, eImg))
                                            End If
                                    End Select
                                End If
                            End With
                    End Select
                Next
                ' Returns True whenever an edge is hit, even if no snap was added.
                Return True
            End If
        End Function

        Protected Friend Overrides Sub GetClassSpecificDependecies(ByVal e As IeEntity, ByRef dependencyList As DependencyList)

        End Sub

        Protected Friend Overrides Function ReadClassSpecificData(ByVal e As IeEntity, ByVal tr As IO1.Rdr, ByVal fileVersion As System.Version, _
             ByVal ioContext As IOContextEnum, ByRef errLog As String) As Boolean

            Dim i As Integer, a As Integer
            Dim img As eImage = CType(e, eImage)

            ' The layout is FillCount = n, then n entities, then HoleCount = n and n entities,
            ' then the embedded image data when the path is the embedded marker.
            ' WriteClassSpecificData writes the same order.
            a = CInt(MainClassLibrary.Reflection.ParseAssignmentString(tr.ReadBlankLines))
            Dim lst As New MainClassLibrary.List(Of IeShape)
            If a > 0 Then
                Dim ln As String = tr.ReadBlankLines
                For i = 0 To a - 1
                    lst.Add(CType(eEntity.Read(tr, fileVersion, ioContext, ln, e.EntityList, errLog), IeShape), False)
                Next i
                img.AddFillRange(lst)
                ' The list is reused for the holes.
                lst.Clear()
            End If
            Dim ln2 As String = tr.ReadBlankLines
            a = CInt(MainClassLibrary.Reflection.ParseAssignmentString(ln2))
            If a > 0 Then
                ln2 = tr.ReadBlankLines
                For i = 0 To a - 1
                    lst.Add(CType(eEntity.Read(tr, fileVersion, ioContext, ln2, e.EntityList, errLog), IeShape), False)
                Next i
                img.AddHoleRange(lst)
            End If

            If img.lFilePath = "<embedded>" Then
                Dim bmp As Bitmap = Nothing
                If IO1.ImageInfo.ExtractImage(tr, bmp) Then
                    If eBitmap.SetEmbeddedImage(CType(img, eBitmap), bmp, IO1.ImageInfo.ImageTypeEnum.Unknown) Then
                        'Set Image
                        img.lFileState = FileStateEnum.Resolved
                        If img.Visibility <> eImage.VisibilityEnum.OutlineOnly Then
                            ' This runs on the reading thread rather than on a new one.
                            img.EntityClass.ProcessImageAsync(img)
                        End If
                    End If
                Else
                    ' A failed extraction fails the whole read.
                    errLog &= "Embedded image could not be extracted."
                    Return False
                End If
            End If

            Return True
        End Function
        Protected Friend Overrides Sub WriteClassSpecificData(ByVal e As IeEntity, ByVal tw As TextWriter, ByVal ioContext As IOContextEnum)

            Dim img As eImage = CType(e, eImage)
            ' The order must match what ReadClassSpecificData reads.
            tw.WriteLine("FillCount = " & img.Fills.Count.ToString)
            For Each shape As IeShape In img.Fills
                eEntity.Write(shape, tw, ioContext)
            Next
            tw.WriteLine("HoleCount = " & img.Holes.Count.ToString)
            For Each shape As IeShape In img.Holes
                eEntity.Write(shape, tw, ioContext)
            Next

            If img.lIsEmbedded Then
                Dim errMsg As String = ""
                ' An embedding failure is reported to the user, and the rest of the entity is
                ' still written.
                If eBitmap.WriteEmbeddedImage(CType(e, eBitmap), tw, errMsg) = False Then
                    LogForm.Show(CadPanel, "Error Embedding Image", "An error occurred while trying to embed the image for the following entity: " _
                        & e.ToString & ". " & vbLf & vbLf & "Error message: " & errMsg, System.Windows.Forms.MessageBoxIcon.Error)
                End If
            End If
        End Sub

        Protected Friend Overrides Sub PostTransform(ByVal transformType As eEntity.TransformTypeEnum, ByVal child As IeEntity, Optional ByVal selectedParentGrips As IList(Of Grip) = Nothing)
            Dim img As eImage = CType(child, eImage)
            ' Child shapes are transformed first.
            For Each shape As IeShape In img.lFills
                shape.EntityClass.PostTransform(transformType, shape, selectedParentGrips)
            Next
            For Each shape As IeShape In img.lHoles
                shape.EntityClass.PostTransform(transformType, shape, selectedParentGrips)
            Next

            ' Only a whole-entity transform, with no parent grips, takes this path.
            If selectedParentGrips Is Nothing Then

                Select Case transformType
                    Case eEntity.TransformTypeEnum.Scale
                    Case eEntity.TransformTypeEnum.Mirror
                    Case eEntity.TransformTypeEnum.ByMatrix
                    Case eEntity.TransformTypeEnum.Translate, eEntity.TransformTypeEnum.Rotate
                        For Each grp As Grip In child.Grips
                            grp.GrippedPoint.CausesValidation = False
                        Next
                        img.UpdateLayoutBox()
                        For Each grp As Grip In child.Grips
                            grp.GrippedPoint.CausesValidation = True
                        Next
                    Case Else
                        ' Any transform type not listed throws, so a new TransformTypeEnum member
                        ' needs a case here.
                        Throw New Exception
                End Select
            End If
        End Sub

        Protected Friend Overrides Sub PreTransform(ByVal transformType As eEntity.TransformTypeEnum, ByVal child As IeEntity, Optional ByVal selectedParentGrips As IList(Of Grip) = Nothing)
            ' The base class runs before the child shapes.
            MyBase.PreTransform(transformType, child, selectedParentGrips)
            Dim img As eImage = CType(child, eImage)
            For Each shape As IeShape In img.lFills
                shape.EntityClass.PreTransform(transformType, shape, selectedParentGrips)
            Next
            For Each shape As IeShape In img.lHoles
                shape.EntityClass.PreTransform(transformType, shape, selectedParentGrips)
            Next
        End Sub

        Public Overrides Sub Mirror(ByVal parent As IeEntity, ByVal child As IeEntity, ByVal point0 As Vector2d, ByVal point1 As Vector2d)
            Dim eImgTo As eImage = CType(child, eImage)
            Dim eImgFrom As eImage = CType(parent, eImage)

            eImgTo.lPoint0.CausesValidation = False
            eImgTo.lPoint1.CausesValidation = False
            eImgTo.lPointY_X.CausesValidation = False
            ' Point0 and Point1 swap ends so the width axis runs the same way as before the
            ' mirror. Example: mirroring about the y-axis, Point0 (0,0) and Point1 (10,0) become
            ' Point0 (-10,0) and Point1 (0,0), still pointing along +x.
            Vector2d.Assign(Vector2d.GetMirrored(eImgFrom.lPoint1, point0, point1), eImgTo.lPoint0)
            Vector2d.Assign(Vector2d.GetMirrored(eImgFrom.lPoint0, point0, point1), eImgTo.lPoint1)
            ' The height point is mirrored too, but UpdateLayoutBox puts it back on Uy at the
            ' current ScaleY_X.
            Vector2d.Assign(Vector2d.GetMirrored(eImgFrom.lPointY_X, point0, point1), eImgTo.lPointY_X)
            eImgTo.lPoint0.CausesValidation = True
            eImgTo.lPoint1.CausesValidation = True
            eImgTo.lPointY_X.CausesValidation = True

            ' The pixels are flipped at draw time through this flag.
            eImgTo.lIsMirrored = Not eImgFrom.lIsMirrored

            Dim eTo, eFrom As IeShape
            ' Parent and child must hold the same number of holes and fills.
            For i As Integer = 0 To eImgFrom.lHoles.Count - 1
                eFrom = eImgFrom.lHoles.Item(i)
                eTo = eImgTo.lHoles.Item(i)
                eTo.EntityClass.Mirror(eFrom, eTo, point0, point1)
            Next i
            For i As Integer = 0 To eImgFrom.lFills.Count - 1
                eFrom = eImgFrom.lFills.Item(i)
                eTo = eImgTo.lFills.Item(i)
                eTo.EntityClass.Mirror(eFrom, eTo, point0, point1)
            Next i
            eImgTo.UpdateLayoutBox()


        End Sub

        Public Overrides Sub Rotate(ByVal parent As IeEntity, ByVal child As IeEntity, ByVal centerPoint As Vector2d, ByVal angle As Double)
            Dim eTo As eImage = CType(child, eImage)
            Dim eFrom As eImage = CType(parent, eImage)

            ' Validation is off while all three points move, so no handler rebuilds the layout
            ' from a half-moved entity; UpdateLayoutBox runs once at the end.
            eTo.lPoint0.CausesValidation = False
            eTo.lPoint1.CausesValidation = False
            eTo.lPointY_X.CausesValidation = False
            Vector2d.Assign(Vector2d.GetRotated(eFrom.lPoint0, centerPoint, angle), eTo.lPoint0)
            Vector2d.Assign(Vector2d.GetRotated(eFrom.lPoint1, centerPoint, angle), eTo.lPoint1)
            Vector2d.Assign(Vector2d.GetRotated(eFrom.lPointY_X, centerPoint, angle), eTo.lPointY_X)
            eTo.lPoint0.CausesValidation = True
            eTo.lPoint1.CausesValidation = True
            eTo.lPointY_X.CausesValidation = True

            Dim etTo, etFrom As IeShape
            For i As Integer = 0 To eFrom.lHoles.Count - 1
                etFrom = eFrom.lHoles.Item(i)
                etTo = eTo.lHoles.Item(i)
                etTo.EntityClass.Rotate(etFrom, etTo, centerPoint, angle)
            Next i
            For i As Integer = 0 To eFrom.lFills.Count - 1
                etFrom = eFrom.lFills.Item(i)
                etTo = eTo.lFills.Item(i)
                etTo.EntityClass.Rotate(etFrom, etTo, centerPoint, angle)
            Next i
            eTo.UpdateLayoutBox()

        End Sub

        Public Overrides Sub Scale(ByVal parent As IeEntity, ByVal child As IeEntity, ByVal basePoint As Vector2d, ByVal scaleFactor As Double)
            Dim eTo As eImage = CType(child, eImage)
            Dim eFrom As eImage = CType(parent, eImage)
            ' Validation is off for the same reason as in Rotate.
            eTo.lPoint0.CausesValidation = False
            eTo.lPoint1.CausesValidation = False
            eTo.lPointY_X.CausesValidation = False
            Vector2d.Assign(Vector2d.GetScaled(eFrom.lPoint0, basePoint, scaleFactor), eTo.lPoint0)
            Vector2d.Assign(Vector2d.GetScaled(eFrom.lPoint1, basePoint, scaleFactor), eTo.lPoint1)
            Vector2d.Assign(Vector2d.GetScaled(eFrom.lPointY_X, basePoint, scaleFactor), eTo.lPointY_X)
            eTo.lPoint0.CausesValidation = True
            eTo.lPoint1.CausesValidation = True
            eTo.lPointY_X.CausesValidation = True

            Dim etTo, etFrom As IeShape
            For i As Integer = 0 To eFrom.lHoles.Count - 1
                etFrom = eFrom.lHoles.Item(i)
                etTo = eTo.lHoles.Item(i)
                etTo.EntityClass.Scale(etFrom, etTo, basePoint, scaleFactor)
            Next i
            For i As Integer = 0 To eFrom.lFills.Count - 1
                etFrom = eFrom.lFills.Item(i)
                etTo = eTo.lFills.Item(i)
                etTo.EntityClass.Scale(etFrom, etTo, basePoint, scaleFactor)
            Next i
            eTo.UpdateLayoutBox()

        End Sub


        Public Overrides Sub Translate(ByVal parent As IeEntity, ByVal child As IeEntity, ByVal v As Vector2d)
            Dim etTo, etFrom As IeShape

            Dim eTo As eImage = CType(child, eImage)
            Dim eFrom As eImage = CType(parent, eImage)
            ' Validation is off for the same reason as in Rotate.
            eTo.lPoint0.CausesValidation = False
            eTo.lPoint1.CausesValidation = False
            eTo.lPointY_X.CausesValidation = False
            Vector2d.Assign(eFrom.lPoint0 + v, eTo.lPoint0)
            Vector2d.Assign(eFrom.lPoint1 + v, eTo.lPoint1)
            Vector2d.Assign(eFrom.lPointY_X + v, eTo.lPointY_X)
            eTo.lPoint0.CausesValidation = True
            eTo.lPoint1.CausesValidation = True
            eTo.lPointY_X.CausesValidation = True

            For i As Integer = 0 To eFrom.lHoles.Count - 1
                etFrom = eFrom.lHoles.Item(i)
                etTo = eTo.lHoles.Item(i)
                etTo.EntityClass.Translate(etFrom, etTo, v)
            Next i
            For i As Integer = 0 To eFrom.lFills.Count - 1
                etFrom = eFrom.lFills.Item(i)
                etTo = eTo.lFills.Item(i)
                etTo.EntityClass.Translate(etFrom, etTo, v)
            Next i
            eTo.UpdateLayoutBox()

        End Sub

        Public Overrides Sub Translate(ByVal e As IeEntity, ByVal v As Vector2d)
            Dim shape As IeShape
            Dim eImg As eImage = CType(e, eImage)
            ' The entity is moved in place, with validation off as in Rotate.
            eImg.lPoint0.CausesValidation = False
            eImg.lPoint1.CausesValidation = False
            eImg.lPointY_X.CausesValidation = False
            Vector2d.Translate(eImg.lPoint0, v)
            Vector2d.Translate(eImg.lPoint1, v)
            Vector2d.Translate(eImg.lPointY_X, v)
            eImg.lPoint0.CausesValidation = True
            eImg.lPoint1.CausesValidation = True
            eImg.lPointY_X.CausesValidation = True
            For Each shape In eImg.lHoles
                shape.EntityClass.Translate(shape, v)
            Next
            For Each shape In eImg.lFills
                shape.EntityClass.Translate(shape, v)
            Next
            eImg.UpdateLayoutBox()
        End Sub

        Public Overrides Sub Transform(ByVal e As IeEntity, ByVal tp As TransformProvider, _
            ByVal inverse As Boolean, ByVal annoMetaScale As Double)

            Dim i As Integer
            Dim eImg As eImage = CType(e, eImage)
            eImg.lPoint0.CausesValidation = False
            eImg.lPoint1.CausesValidation = False
            eImg.lPointY_X.CausesValidation = False
            If inverse Then
                Vector2d.Transform(eImg.lPoint0, tp.MatrixInv)
                Vector2d.Transform(eImg.lPoint1, tp.MatrixInv)
                Vector2d.Transform(eImg.lPointY_X, tp.MatrixInv)
                ' A mirroring matrix reverses orientation, so Point0 and Point1 swap as in Mirror.
                ' The mirrored flag is toggled, as in Mirror.
                If tp.IsMirrored Then
                    eImg.lIsMirrored = Not eImg.lIsMirrored
                    Dim vTempPoint As Vector2d = eImg.lPoint0.Clone
                    Vector2d.Assign(eImg.lPoint1, eImg.lPoint0)
                    Vector2d.Assign(vTempPoint, eImg.lPoint1)
                End If
            Else
                Vector2d.Transform(eImg.lPoint0, tp.Matrix)
                Vector2d.Transform(eImg.lPoint1, tp.Matrix)
                Vector2d.Transform(eImg.lPointY_X, tp.Matrix)
                If tp.IsMirrored Then
                    eImg.lIsMirrored = Not eImg.lIsMirrored
                    Dim vTempPoint As Vector2d = eImg.lPoint0.Clone
                    Vector2d.Assign(eImg.lPoint1, eImg.lPoint0)
                    Vector2d.Assign(vTempPoint, eImg.lPoint1)
                End If
            End If
            eImg.lPoint0.CausesValidation = True
            eImg.lPoint1.CausesValidation = True
            eImg.lPointY_X.CausesValidation = True

            For i = 0 To eImg.lFills.Count - 1
                eImg.lFills.Item(i).EntityClass.Transform(eImg.lFills.Item(i), tp, inverse, annoMetaScale)
            Next
            For i = 0 To eImg.lHoles.Count - 1
                eImg.lHoles.Item(i).EntityClass.Transform(eImg.lHoles.Item(i), tp, inverse, annoMetaScale)
            Next
            eImg.UpdateLayoutBox()

        End Sub


    End Class

    ''' <summary>The states for the FileState property.</summary>
    Public Enum FileStateEnum
        Unknown
        NoFilePath
        FileNotFound
        IncompatibleFileFormat
        Resolved
        Loading
        ErrorEmbeddingImage
        PendingEmbed
        [Error]
    End Enum
    ''' <summary>Specifies the details of how the image is to be displayed.</summary>
    ''' <para name="ImageOnly">Only the content of the image file is displayed.</para>
    ''' <para name="ImageAndOutline">Both the image content and the <see cref="LayoutBox" /> are displayed.</para>
    ''' <para name="OutlineOnly">Only the <see cref="LayoutBox" /> is displayed.</para>
    Public Enum VisibilityEnum
        ImageOnly
        ImageAndOutline
        OutlineOnly
    End Enum
End Class
