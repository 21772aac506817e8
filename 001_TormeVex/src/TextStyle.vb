' Holds a named text style made of a font family, height and style, owned by a
' TextStyleDictionary, and draws text with such styles. Most setters throw unless Open has been
' called first. Close recomputes IsValid and raises Closed, and the constructors, MatchTo and
' ScaleFont all wrap their changes in that Open/Close pair. Font names are resolved through the
' owner's FontFamilies lookup, falling back to Arial, and UpdateStyleForAvailability then adjusts
' the style. The shared DrawText overloads turn drawing coordinates into GDI+ transforms, turn
' text that would read upside down, and skip text or draw a placeholder box when it would be
' smaller than 5 pixels.
Imports MainClassLibrary.IO1
Imports MainClassLibrary.Units
Imports System.Math
Imports MainClassLibrary
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Drawing2D

Public Class TextStyle
    Implements IComparable, IComparable(Of TextStyle), IReference

#Region "Declarations and Properties"
    Private lCadPanel As CadPanel
    Private lFontFamily As FontFamily
    ''' <summary>
    ''' Stored in the panel's length units, which is what FontHeightInPoints converts from, despite
    ''' the pixel wording below.
    ''' </summary>
    Private lFontHeight As Single
    Private lFontName As String
    Private lFontStyle As FontStyle
    Private lIOIndex As Integer
    ''' <summary>
    ''' Set when the FontName lookup failed and Arial was used in its place. FontName still returns
    ''' the requested name.
    ''' </summary>
    Private lIsFontSubstituted As Boolean
    ''' <summary>
    ''' Checked by the FontFamily, FontHeight, FontHeightInPoints, FontStyle and Name setters, which
    ''' throw while this is False.
    ''' </summary>
    Private lIsOpen As Boolean
    ''' <summary>
    ''' Only recomputed by Close. MatchTo copies it, but the Close at the end of MatchTo recomputes
    ''' it again.
    ''' </summary>
    Private lIsValid As Boolean
    Private lName As String
    Private lOwner As IReferenceDictionary

    Public Event Closed As ObjectChangedEventHandler
    Public Event Changed As ObjectChangedEventHandler Implements IReference.Changed
    Public Event NameValidating As ValidatingEventHandler Implements IReference.NameValidating
    Public Event NameValidated As ValidatingEventHandler Implements IReference.NameValidated
    Public Event NameNotValidated As NameNotValidatedEventHandler

    ''' <summary>
    ''' Raised by the Name setter after a rejected name has been restored. A name is rejected when
    ''' it is empty after trimming or when a NameValidating handler cancels it.
    ''' </summary>
    Public Delegate Sub NameNotValidatedEventHandler(ByVal sender As Object, ByVal e As ValidatingEventArgs)

    Public Event Opened As EventHandler Implements IReference.Opened

    ReadOnly Property CadPanel As CadPanel
        Get
            Return lCadPanel
        End Get
    End Property

    Public Property FontFamily As FontFamily
        'This is used only for loading!  And for setting programmatically.
        'Otherwise, use the FontName or a GDI+ FontFamily that
        'was obtained from a registered font that has not been disposed.

        Get
            Return lFontFamily
        End Get
        Set(value As FontFamily)
            If Not lIsOpen Then Throw New Exception("TextStyle not open for changes.")
            ' The stored family is the dictionary's instance found by value.Name, not the object
            ' passed in. Unlike FontName, no Arial fallback applies here if the lookup fails.
            lFontFamily = CType(lOwner, TextStyleDictionary).FontFamilies(value.Name)
            lFontName = lFontFamily.Name
            lIsFontSubstituted = False
            ' The new family may lack the current style, so the style is re-checked.
            UpdateStyleForAvailability()
        End Set
    End Property

    Public Property FontName As String
        'Case-insensitive; use the ACAD/DWG case to avoid 
        'creating a duplicate in the FontDictionary in CadPanel.Fonts.

        Get
            Return lFontName
        End Get
        Set(value As String)
            Dim font_family As FontFamily

            ' Stored before the lookup, so a failed lookup still leaves the requested name in
            ' place. This setter does not check lIsOpen.
            lFontName = value
            Try
                font_family = CType(lOwner, TextStyleDictionary).FontFamilies(value) 'ignores case
                lFontFamily = font_family
                lIsFontSubstituted = False
            Catch ex As Exception
                ' Built directly, not through the dictionary. The family stays Arial until a later
                ' lookup succeeds.
                lFontFamily = New FontFamily("Arial")
                lIsFontSubstituted = True
            End Try
            UpdateStyleForAvailability()
        End Set
    End Property

    <UnitsProvider("CadPanel", CadPanel.UnitsEnum.Length)>
    Public Property FontHeight As Single
        'In pixels.

        'Internally-stored as pixels.
        'When read/written:
        '	In version 0, height was in terms of 0.001 x design points.
        '	In version 2 and higher, height is stored in terms of inches.

        Get
            Return lFontHeight
        End Get
        Set(value As Single)
            If Not lIsOpen Then Throw New Exception("TextStyle not open for changes.")
            ' Zero and negative heights are rejected, so Close can only find a nonpositive height
            ' if ScaleFont or MatchTo produced it.
            If value <= 0 Then Throw New ArgumentOutOfRangeException("Font height must be greater than zero.")
            lFontHeight = value
        End Set
    End Property

    Public Property FontHeightInPoints As Single
        'In points.

        'In graphics work, always use the FontHeight property.

        Get
            ' The height is converted to inches, then times 72 gives points, rounded to the
            ' nearest quarter point. Example with panel units in inches and height 0.1: 0.1*72 =
            ' 7.2, times 4 = 28.8, CInt gives 29, and 29/4 = 7.25 points.
            Return CInt(4D * Convert(lFontHeight, CadPanel.GetUnits(CadPanel.UnitsEnum.Length),
                GetUnits("in")) * 72) / 4 'to nearest 1/4 point
        End Get
        Set(value As Single)
            If Not lIsOpen Then Throw New Exception("TextStyle not open for changes.")
            If value <= 0 Then Throw New ArgumentOutOfRangeException("Font height must be greater than zero.")
            ' The inverse of the getter, without the quarter-point rounding. Setting 12 stores
            ' 12/72 = 0.1667 inch in panel units. Reading it back rounds, so the value can differ
            ' slightly from what was set.
            lFontHeight = Convert(value / 72, GetUnits("in"), CadPanel.GetUnits(CadPanel.UnitsEnum.Length))
        End Set
    End Property

    Public Property FontStyle As FontStyle
        Get
            Return lFontStyle
        End Get
        Set(value As FontStyle)
            If Not lIsOpen Then Throw New Exception("TextStyle not open for changes.")
            ' A style the current family lacks is ignored silently, not rejected, so the property
            ' keeps its previous value.
            If lFontFamily.IsStyleAvailable(value) Then
                lFontStyle = value
            End If
        End Set
    End Property

    Property IOIndex As Integer Implements IReference.IOIndex
        'Used by Reader and Writer to keep track of objects in collections.

        Get
            Return lIOIndex
        End Get
        Set(value As Integer)
            lIOIndex = value
        End Set
    End Property

    ReadOnly Property IsFontSubstituted As Boolean
        Get
            Return lIsFontSubstituted
        End Get
    End Property

    ReadOnly Property IsOpen As Boolean Implements IReference.IsOpen
        Get
            Return lIsOpen
        End Get
    End Property

    ReadOnly Property IsValid As Boolean Implements IReference.IsValid
        Get
            Return lIsValid
        End Get
    End Property

    ReadOnly Property Description As String
        'The "Description" of a style is its Name and FontDescription.  In most cases, the "Name" is useful.

        Get
            Return Name & " (" & FontName & ", " & FontHeight.ToString & ", " & FontStyle.ToString & ")"
        End Get
    End Property

    Public Property Name As String Implements IReference.Name
        'This is the ACAD/DWG case.  Case-insensitive but uniquely-immutable.
        'Must be nonzero-length.

        Get
            Return lName
        End Get
        Set(value As String)
            If Not lIsOpen Then Throw New Exception("TextStyle not open for changes.")
            ' lName takes the new value before NameValidating fires, so handlers see it through
            ' Name. An empty result skips NameValidating and is cancelled directly. On cancel, the
            ' old value is restored from the event arguments.
            value = value.Trim
            Dim e As New ValidatingEventArgs(lName, value)

            lName = value

            If lName <> "" Then OnNameValidating(e) Else e.Cancel = True

            If e.Cancel Then
                lName = CType(e.OldValue, String)
                OnNameNotValidated(e)
            Else
                OnNameValidated(e)
            End If
        End Set
    End Property

    ReadOnly Property Owner As IReferenceDictionary Implements IReference.Owner
        Get
            Return lOwner
        End Get
    End Property
#End Region

#Region "Shared Variables"
    ''' <summary>
    ''' Shared by every instance and every free-text DrawText call. Each call overwrites Text and
    ''' RenderMode before drawing.
    ''' </summary>
    Private Shared genericRenderer As New TextRenderer
#End Region

#Region "Public Methods"
    Function Clone() As IReference Implements IReference.Clone
        ' The constructor supplies Arial defaults and the owner. MatchTo then copies the font
        ' data, but not Name or IOIndex.
        Dim copy As New TextStyle(CType(lOwner, TextStyleDictionary))
        copy.MatchTo(Me)
        Return copy
    End Function

    Sub Close() Implements IReference.Close
        If Not lIsOpen Then Exit Sub

        With Me
            ' A style is valid when its name is non-empty, it has a family, and its height is
            ' positive. An unnamed style, such as one built with the one-argument constructor, is
            ' invalid after Close.
            .lIsValid = lName <> "" AndAlso lFontFamily IsNot Nothing AndAlso lFontHeight > 0
        End With

        lIsOpen = False
        OnClosed(New ObjectChangedEventArgs(Me))
    End Sub

    Function CompareTo(other As TextStyle) As Integer Implements IComparable(Of TextStyle).CompareTo
        ' Ordering uses the culture-sensitive String.CompareTo on the names.
        Return Name.CompareTo(other.Name) 'This uses the string's compare.
    End Function

    Function CompareTo1(obj As Object) As Integer Implements IComparable.CompareTo
        ' Objects that are not TextStyle compare as equal (0).
        If GetType(TextStyle).IsAssignableFrom(obj.GetType) Then
            Return Name.CompareTo(CType(obj, TextStyle).Name)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Draws the fitted layout box, filled with FillBrush and outlined with LinePen, in place of
    ''' text that would be too small to read.
    ''' </summary>
    Public Shared Sub DrawSmall(et As IeAnnotation, args As DrawArgs)
        Dim angle As Single
        Dim rect As RectangleF
        Dim bLoc As PointF

        With args
            Dim transform As New Drawing2D.Matrix

            bLoc = .TransformPCS.ToPCS(et.LayoutBoxFitted.GetTopLeft)
            rect = New RectangleF(bLoc, New SizeF(CSng(CType(et.LayoutBoxFitted, Box).Width), CSng(CType(et.LayoutBoxFitted, Box).Height)))

            Dim state As GraphicsState = .Graphics.Save

            transform.Reset()
            ' This overload is handed rect, bLoc and angle, and supplies the rectangle, the pivot
            ' and the rotation used below. The values set just above are replaced.
            .TransformPCS.ToPCS(et.LayoutBoxFitted, rect, bLoc, angle)
            transform.RotateAt(angle, bLoc, MatrixOrder.Prepend)
            .Graphics.Transform = transform

            .Graphics.FillRectangle(.FillBrush, rect.X, rect.Y, rect.Width, rect.Height)
            .Graphics.DrawRectangle(.LinePen, rect.X, rect.Y, rect.Width, rect.Height)

            ' Restores the saved state so the rotation does not affect later drawing on the same
            ' Graphics.
            .Graphics.Restore(state)
        End With
    End Sub

    Public Shared Sub DrawText(et As IeAnnotation, args As DrawArgs, alignment As Alignment)
        Dim alpha, angle As Single
        Dim rect As RectangleF
        Dim bLoc As PointF

        ' Selected items show only a one-pixel outline of their rotated box. A pen width of 0
        ' draws one pixel wide under any transform.
        If args.ShouldDrawSelected(et) Then
            With args
                Dim transform As New Drawing2D.Matrix
                Dim state As GraphicsState = .Graphics.Save

                transform.Reset()
                .TransformPCS.ToPCS(et.LayoutBoxFitted, rect, bLoc, angle)
                transform.RotateAt(angle, bLoc, MatrixOrder.Prepend)
                .Graphics.Transform = transform

                Using outlinePen As New Pen(.LinePen.Color, 0)
                    .Graphics.DrawRectangle(outlinePen,
                                            rect.X, rect.Y, rect.Width, rect.Height)
                End Using

                .Graphics.Restore(state)
            End With

            Exit Sub
        End If

        ' Below 5 pixels, a placeholder box is drawn instead of the text.
        If TextStyle.ShouldDrawSmall(et, args) Then
            TextStyle.DrawSmall(et, args)
            Exit Sub
        End If

        'Generally, if here, .FontHeight * .AnnoScale * et.MetaScale >= 5 pixels.

        With args
            Dim transform As New Drawing2D.Matrix
            ' The font size is the height times the annotation scale times MetaScale, still in
            ' drawing units. Scaling to pixels happens later through the matrix.
            Dim textFont As Font = CType(et, IeTextStyle).TextStyle.GetFont(et.EntityList.AnnotationScale * et.MetaScale)
            Dim z As Single

            ' The masked background is the fitted box shrunk on every side by 5% of the font size
            ' converted to pixels. For example, a font size of 20 gives an inset of ToPCS(1).
            If CType(et, IeMask).Mask Then
                Dim brush As SolidBrush = DrawArgs.GetMaskBrush(et.CadPanel, args)
                Dim state As GraphicsState = .Graphics.Save

                .TransformPCS.ToPCS(et.LayoutBoxFitted, rect, bLoc, alpha)
                transform.RotateAt(alpha, bLoc, MatrixOrder.Prepend)
                .Graphics.Transform = transform
                z = .TransformPCS.ToPCS(textFont.Size * 0.05)
                rect = RectangleF.Inflate(rect, -z, -z)
                .Graphics.FillRectangle(brush, rect)
                .Graphics.Restore(state)
                ' Clears the mask rotation so the scale, translate and rotate steps below start
                ' from identity.
                transform.Reset()
            End If

            Dim newState As GraphicsState = .Graphics.Save

            'The purpose of the next code segment is to draw the text upside down if it has been rotated towards 180 degrees.

            Dim scale As Double = .TransformPCS.ToPCS(1.0) 'pixels-per-drawing-unit; used to offset the box location
            Dim tr As PointF = .TransformPCS.ToPCS(et.LayoutBoxFitted.GetTopRight)
            Dim bl As PointF = .TransformPCS.ToPCS(CType(et.LayoutBoxFitted, Box).Location)
            Dim tl As PointF = .TransformPCS.ToPCS(et.LayoutBoxFitted.GetTopLeft)
            ' The 2D cross product of the top edge (tl to tr) with the left edge (tl to bl).
            ' Example: tl = (0,0), tr = (10,0), bl = (0,5) gives 10*5 - 0*0 = 50, so nothing
            ' changes. With tr = (-10,0) it gives -50, so tl and tr swap and Left/Right alignment
            ' is exchanged.
            Dim sign As Single = (tr.X - tl.X) * (bl.Y - tl.Y) - (tr.Y - tl.Y) * (bl.X - tl.X)

            If sign < 0 Then
                Dim point As PointF = tl
                tl = tr
                tr = point
                'If alignment is Center, this line does not need to be changed.
                If alignment.H = HorizontalAlignmentEnum.Left Then
                    alignment.H = HorizontalAlignmentEnum.Right
                ElseIf alignment.H = HorizontalAlignmentEnum.Right Then
                    alignment.H = HorizontalAlignmentEnum.Left
                End If
            End If

            ' The angle in degrees of the (possibly swapped) top edge, used as the rotation about
            ' tl.
            angle = CSng(Vector2d.Angle(tr.X - tl.X, tr.Y - tl.Y) * 180 / PI)
            rect = New RectangleF(tl, New SizeF(CSng(CType(et.LayoutBoxFitted, Box).Width), CSng(CType(et.LayoutBoxFitted, Box).Height)))
            ' Scaling by pixels per drawing unit, then translating by x*(1-s), keeps tl fixed
            ' while the drawing-unit size and font grow to pixels. Example: x = 100, s = 2 gives
            ' 100*2 + 100*(1-2) = 100.
            transform.Scale(CSng(scale), CSng(scale), MatrixOrder.Append)
            transform.Translate(CSng(rect.X * (1 - scale)), CSng(rect.Y * (1 - scale)), MatrixOrder.Append)
            transform.RotateAt(angle, tl, MatrixOrder.Append)
            .Graphics.Transform = transform

            TextRenderer.Draw(et.TextRenderer, .Graphics, rect, .LinePen.Color, textFont, alignment)

            .Graphics.Restore(newState)
        End With
    End Sub

    Public Shared Sub DrawText(e As IeEntity, text As String, textStyle As TextStyle,
                               point0 As Vector2d, point1 As Vector2d, args As DrawArgs, renderMode As TextRenderer.RenderModeEnum)
        ' Draws at the segment midpoint along the segment direction. This goes through the
        ' overload without an alignment, so the text is TopCenter.
        DrawText(e, text, textStyle, Vector2d.InterpolatedPoint(point0, point1, 0.5),
                 Vector2d.Angle(point1 - point0), args, renderMode)
    End Sub

    Public Shared Sub DrawText(e As IeEntity, text As String, textStyle As TextStyle, location As Vector2d,
                               angle As Double, args As DrawArgs, alignment As Alignment, renderMode As TextRenderer.RenderModeEnum)
        'Draws specified text rotated to the specified angle.

        Dim renderer As TextRenderer = genericRenderer
        Dim uplimit As Double

        ' Text under 5 pixels is skipped, with no placeholder.
        If args.TransformPCS.ToPCS(textStyle.FontHeight * e.EntityList.AnnotationScale) < 5 Then Exit Sub

        With args
            Dim state As GraphicsState = .Graphics.Save
            Dim transform As New Drawing2D.Matrix
            Dim loc As PointF = .TransformPCS.ToPCS(location)
            Dim angleF As Single

            ' Brings the angle into the range -PI to PI. Example: 7.0 rad becomes 7.0 - 6.283 =
            ' 0.717, and 4.0 becomes 4.0 - 6.283 = -2.283.
            uplimit = 2 * PI
            Do While angle > uplimit
                angle -= uplimit
            Loop
            Do While angle < -uplimit
                angle += uplimit
            Loop
            If angle > PI Then
                angle = angle - uplimit
            End If

            If angle < -PI Then
                angle = angle + uplimit
            End If

            renderer.Text = text
            renderer.RenderMode = renderMode

            ' Beyond about 108 degrees either way, the text is turned by PI and both alignments
            ' are mirrored, so it reads upright while staying anchored on the same side. Example:
            ' 2.5 becomes -0.642, Left becomes Right, and Bottom becomes Top.
            If angle > 1.8849555921538759 OrElse angle < -1.8849555921538759 Then '108 degrees
                If angle > 1.8849555921538759 Then angle -= PI Else angle += PI
                Select Case alignment.H
                    Case HorizontalAlignmentEnum.Left : alignment.H = HorizontalAlignmentEnum.Right
                    Case HorizontalAlignmentEnum.Right : alignment.H = HorizontalAlignmentEnum.Left
                End Select
                Select Case alignment.V
                    Case VerticalAlignmentEnum.Bottom : alignment.V = VerticalAlignmentEnum.Top
                    Case VerticalAlignmentEnum.Top : alignment.V = VerticalAlignmentEnum.Bottom
                End Select
            End If

            ' The sign is reversed because GDI+ rotates clockwise for positive degrees on its
            ' y-down surface.
            angleF = CSng(-180 * angle / PI)
            transform.RotateAt(angleF, loc)
            .Graphics.Transform = transform
            ' This GetFont overload returns a size already in pixels, so the matrix only rotates.
            TextRenderer.Draw(renderer, .Graphics, loc, .LinePen.Color, textStyle.GetFont(.TransformPCS, e.EntityList.AnnotationScale), alignment, False, False)
            .Graphics.Restore(state)
        End With
    End Sub

    Public Shared Sub DrawText(e As IeEntity, text As String, textStyle As TextStyle, location As Vector2d,
                               angle As Double, args As DrawArgs, renderMode As TextRenderer.RenderModeEnum)
        If args.TransformPCS.ToPCS(textStyle.FontHeight * e.EntityList.AnnotationScale) < 5 Then Exit Sub

        genericRenderer.Text = text
        genericRenderer.RenderMode = renderMode

        With args
            Dim state As GraphicsState = .Graphics.Save
            Dim transform As New Drawing2D.Matrix
            Dim loc As PointF = .TransformPCS.ToPCS(location)
            ' Horizontal alignment stays Center, so only the vertical side changes when the text
            ' is turned.
            Dim al As Alignment = Alignment.TopCenter
            Dim uplimit As Double = 2 * PI
            Dim angleF As Single

            Do While angle > uplimit
                angle -= uplimit
            Loop
            Do While angle < -uplimit
                angle += uplimit
            Loop
            If angle > PI Then angle -= uplimit
            If angle < -PI Then angle += uplimit
            ' The turn threshold here is about 99 degrees. Example: 3.0 becomes 3.0 - PI = -0.142,
            ' with BottomCenter alignment.
            If angle > 1.7278759594743864 Then '99 degrees
                angle -= PI
                al.V = VerticalAlignmentEnum.Bottom
            ElseIf angle < -1.7278759594743864 Then
                angle += PI
                al.V = VerticalAlignmentEnum.Bottom
            End If

            angleF = CSng(-180 * angle / PI)
            transform.RotateAt(angleF, loc)
            .Graphics.Transform = transform
            TextRenderer.Draw(genericRenderer, .Graphics, loc, .LinePen.Color, textStyle.GetFont(.TransformPCS, e.EntityList.AnnotationScale), al, False, False)
            .Graphics.Restore(state)
        End With
    End Sub

    Function GetFont(annoScale As Double) As Font
        ' The size stays in drawing units, labelled Pixel. The annotation DrawText scales it to
        ' pixels through its transform.
        Return FontManager.GetFont(lFontFamily, lFontHeight * annoScale, lFontStyle, GraphicsUnit.Pixel, 1, False)
    End Function

    Function GetFont(t As ITransformPCS, annoScale As Double) As Font
        ' Converts the scaled height to pixels with the given transform, for drawing without a
        ' scaling matrix.
        Return FontManager.GetFont(lFontFamily, t.ToPCS(lFontHeight * annoScale), lFontStyle, GraphicsUnit.Pixel, 1, False)
    End Function

    Sub MatchTo(source As IReference) Implements IReference.MatchTo
        ' The cast throws for any source that is not a TextStyle. Name, owner and IOIndex are not
        ' copied.
        With CType(source, TextStyle)
            Dim _isOpen As Boolean = lIsOpen
            ' When the style was closed, the matching Close afterwards raises Opened and Closed.
            ' It also recomputes IsValid from this style's own name and the copied font values.
            If Not _isOpen Then Open()
            lCadPanel = .lCadPanel
            lFontName = .lFontName
            lIsFontSubstituted = .lIsFontSubstituted
            lFontFamily = .lFontFamily
            lFontHeight = .lFontHeight
            lFontStyle = .lFontStyle
            lIsValid = .lIsValid
            lOwnerSave = .lOwnerSave
            If Not _isOpen Then Close()
        End With
    End Sub

    ''' <summary>
    ''' The owner must be set before FontName, whose lookup uses it. FontName must run before
    ''' FontStyle, whose availability check needs a family. No name is set, so IsValid is False
    ''' after Close.
    ''' </summary>
    Sub New(dict As TextStyleDictionary)
        'Used to create style during Reader processing (Reader.ReadTextStyle).
        'Will assign a unique name when assigned to the desired dictionary to ensure uniqueness.

        lCadPanel = dict.CadPanel
        lOwner = dict
        Open()
        FontName = "Arial"
        FontHeight = 0.1!
        FontStyle = FontStyle.Regular
        Close()
    End Sub

    ''' <summary>
    ''' The name is stored directly, skipping trimming and the validation events. A nonpositive
    ''' height makes the FontHeight setter throw out of the constructor.
    ''' </summary>
    Sub New(dict As TextStyleDictionary, name As String, Optional fontName As String = "Arial",
            Optional height As Single = 0.1!, Optional style As FontStyle = FontStyle.Regular)
        'Will assign a unique name when assigned to the desired dictionary to ensure uniqueness.

        lName = name
        lCadPanel = dict.CadPanel
        lOwner = dict
        Open()
        Me.FontName = fontName
        FontHeight = height
        FontStyle = style
        Close()
    End Sub
#End Region

#Region "Protected Methods"
    Protected Sub OnClosed(e As ObjectChangedEventArgs)
        RaiseEvent Closed(Me, e)
    End Sub

    Protected Sub OnChanged(e As ObjectChangedEventArgs)
        RaiseEvent Changed(Me, e)
    End Sub

    Protected Sub OnNameNotValidated(e As ValidatingEventArgs)
        RaiseEvent NameNotValidated(Me, e)
    End Sub

    Protected Sub OnNameValidated(e As ValidatingEventArgs)
        RaiseEvent NameValidated(Me, e)
    End Sub

    Protected Sub OnNameValidating(e As ValidatingEventArgs)
        RaiseEvent NameValidating(Me, e)
    End Sub

    Protected Sub OnOpened(e As EventArgs)
        RaiseEvent Opened(Me, e)
    End Sub
#End Region

#Region "Friend Methods"
    ''' <summary>
    ''' Does nothing if the style is already open, so Opened fires only on the closed-to-open
    ''' change.
    ''' </summary>
    Sub Open() Implements IReference.Open
        If lIsOpen Then Exit Sub
        lIsOpen = True
        OnOpened(New EventArgs())
    End Sub

    ''' <summary>
    ''' Writes the field directly, bypassing the FontHeight check. Example: a factor of 2 turns 0.1
    ''' into 0.2. A factor of zero or less gives a nonpositive height, which a following Close marks
    ''' invalid.
    ''' </summary>
    Friend Sub ScaleFont(factor As Double)
        Dim _isOpen As Boolean = lIsOpen

        If Not _isOpen Then Open()
        lFontHeight = CSng(lFontHeight * factor)
        If Not _isOpen Then Close()
    End Sub
#End Region

#Region "Public Shared Methods"
    Shared Function ShouldDrawSmall(et As IeTextStyle, args As DrawArgs) As Boolean
        ' The 5-pixel threshold uses the style height times the annotation scale.
        Return args.TransformPCS.ToPCS(et.TextStyle.FontHeight * et.EntityList.AnnotationScale) < 5
    End Function

    Shared Function ShouldDrawSmall(et As IeAnnotation, args As DrawArgs) As Boolean
        ' The annotation variant also multiplies by MetaScale, matching the font size used in the
        ' annotation DrawText.
        Return args.TransformPCS.ToPCS(CType(et, IeTextStyle).TextStyle.FontHeight * et.EntityList.AnnotationScale * et.MetaScale) < 5
    End Function
#End Region

#Region "Private Methods"
    Public Overrides Function ToString() As String
        ' Returns the raw name, which is Nothing for a style that was never named.
        Return lName
    End Function

    Private Sub UpdateStyleForAvailability()
        'Used by properties above.

        Dim gfs As FontStyle

        ' Enum.GetValues returns FontStyle members in ascending value order: Regular, Bold,
        ' Italic, Underline, Strikeout. The first one the family supports is taken. If none is
        ' supported, the current style is kept.
        If Not lFontFamily.IsStyleAvailable(lFontStyle) Then
            For Each gfs In [Enum].GetValues(GetType(FontStyle))
                If lFontFamily.IsStyleAvailable(gfs) Then
                    lFontStyle = gfs
                    Exit Sub
                End If
            Next
        End If
    End Sub
#End Region

#Region "New"
    ''' <summary>
    ''' A stored flag only. MatchTo copies it, and nothing here reads it otherwise.
    ''' </summary>
    Property OwnerSave As Boolean Implements IReference.OwnerSave
        Get
            Return lOwnerSave
        End Get
        Set(value As Boolean)
            lOwnerSave = value
        End Set
    End Property

    Private lOwnerSave As Boolean

    Sub ReadClassSpecific(sr As Rdr, fileVersion As Version, ioContext As IOContextEnum, cp As CadPanel,
                          ByRef header As String, ByRef errLog As String) Implements IReference.ReadClassSpecific
    End Sub

    Sub WriteClassSpecific(sw As TextWriter, ioContext As IOContextEnum) Implements IReference.WriteClassSpecific
    End Sub

    Friend Shared Sub WriteTableHeader(tw As TextWriter)
    End Sub

#End Region

End Class
