' Holds text placed at an anchor point with an alignment, rotation angle, extra offset and style,
' and draws it onto a GDI+ Graphics through a TextRenderer that it disposes with itself. Setters
' that change the text's size or wrapping pass the value to the renderer and call
' InvalidateLayout. Draw, GetBounds and GetBoundsWithMargin lay the text out again only when this
' object's flag or the renderer's flag is cleared. Moving the anchor shifts the cached bounds
' instead of invalidating them, and angle and offset enter only the drawing transform. Font
' changes on the current TextStyle reach this object through its FontChanged event.
Imports System.Drawing.Drawing2D

Partial Public Class TextObject
	Implements IDisposable

	Private lAlignment As Alignment
	Private lAnchor As PointF
	Private lAngle As Double = 0
	Private bounds As RectangleF
	Private boundsWithMargin As RectangleF
	''' <summary>
	''' Set only by Layout and cleared by InvalidateLayout or EditText. IsLayoutUpdated also checks
	''' the renderer's own flag.
	''' </summary>
	Private lIsLayoutUpdated As Boolean
	Private lOffset As PointF
	Private renderer As TextRenderer
	Private lSuppressFillBackground As Boolean
	Private lTextStyle As TextStyle
	Private disposedValue As Boolean

#Region " Add margin in the x-direction "
	Public Property AddMarginX As Boolean
		Get
			Return renderer.AddMarginX
		End Get
		Set(value As Boolean)
			If (renderer.AddMarginX = value) Then
				Return
			End If
			renderer.AddMarginX = value
			InvalidateLayout(Me)
		End Set
	End Property
#End Region

#Region " Add margin in both the x- and y-directions "
	''' <summary>
	''' Unlike the single-axis setters, this has no equality check, so every assignment invalidates
	''' the layout.
	''' </summary>
	Public WriteOnly Property AddMarginXY As Boolean
		Set(value As Boolean)
			renderer.AddMarginX = value
			renderer.AddMarginY = value
			InvalidateLayout(Me)
		End Set
	End Property
#End Region

#Region " Add margin in the y-direction "
	Public Property AddMarginY As Boolean
		Get
			Return renderer.AddMarginY
		End Get
		Set(value As Boolean)
			If (renderer.AddMarginY = value) Then
				Return
			End If
			renderer.AddMarginY = value
			InvalidateLayout(Me)
		End Set
	End Property
#End Region

#Region " The alignment of the text "
	Public Property Alignment As Alignment
		Get
			Return lAlignment
		End Get
		Set(value As Alignment)
			If (value = lAlignment) Then
				Return
			End If
			lAlignment = value
			renderer.Alignment = value
			InvalidateLayout(Me)
		End Set
	End Property
#End Region

#Region " The Anchor "
	Public Property Anchor As PointF
		Get
			Return lAnchor
		End Get
		Set(value As PointF)
			If (value = lAnchor) Then
				Return
			End If
			' The text keeps its size when the anchor moves, so the cached bounds and the renderer
			' are shifted by the difference instead of being laid out again. For example, moving
			' from (10,20) to (15,18) shifts everything by (5,-2).
			Dim diff As New PointF(value.X - lAnchor.X, value.Y - lAnchor.Y)
			lAnchor = value
			bounds.X += diff.X
			bounds.Y += diff.Y
			boundsWithMargin.X += diff.X
			boundsWithMargin.Y += diff.Y
			TextRenderer.Translate(renderer, diff)
		End Set
	End Property
#End Region

#Region " The angle in degrees "
	Public Property Angle As Double
		Get
			Return lAngle
		End Get
		Set(value As Double)
			If (value = lAngle) Then
				Return
			End If
			lAngle = value
		End Set
	End Property
#End Region

#Region " IsLayoutUpdated "
	Public ReadOnly Property IsLayoutUpdated As Boolean
		Get
			' The layout counts as current only when both this object and its renderer consider it
			' current.
			If (Not renderer.IsLayoutUpdated OrElse Not lIsLayoutUpdated) Then
				Return False
			End If
			Return True
		End Get
	End Property
#End Region

#Region " The layout width "
	Public Property LayoutWidth As Single
		Get
			Return renderer.LayoutWidth
		End Get
		Set(value As Single)
			If (value = renderer.LayoutWidth) Then
				Return
			End If
			renderer.LayoutWidth = value
			InvalidateLayout(Me)
		End Set
	End Property
#End Region

#Region " Line spacing factor "
	Public Property LineSpacingFactor As Single
		Get
			Return renderer.LineSpacingFactor
		End Get
		Set(value As Single)
			If (renderer.LineSpacingFactor = value) Then
				Return
			End If
			renderer.LineSpacingFactor = value
			InvalidateLayout(Me)
		End Set
	End Property
#End Region

#Region " An extra offset "
	''' <summary>
	''' Applied in Draw and DrawHighlight as a translation in the text's own rotated coordinates, so
	''' it does not change the bounds.
	''' </summary>
	Public Property Offset As PointF
		Get
			Return lOffset
		End Get
		Set(value As PointF)
			If (value = lOffset) Then
				Return
			End If
			lOffset = value
		End Set
	End Property
#End Region

#Region " The render mode "
	Public Property RenderMode As TextRenderer.RenderModeEnum
		Get
			Return renderer.RenderMode
		End Get
		Set(value As TextRenderer.RenderModeEnum)
			renderer.RenderMode = value
		End Set
	End Property
#End Region

#Region " Save layout "
	Public Property SaveLayout As Boolean
		Get
			Return renderer.SaveLayout
		End Get
		Set(value As Boolean)
			renderer.SaveLayout = value
		End Set
	End Property
#End Region

#Region " Suppress fill background "
	Public Property SuppressFillBackground As Boolean
		Get
			Return lSuppressFillBackground
		End Get
		Set(value As Boolean)
			lSuppressFillBackground = value
		End Set
	End Property
#End Region

#Region " The text "
	Public Property Text As String
		Get
			Return renderer.Text
		End Get
		Set(value As String)
			If (value = renderer.Text) Then
				Return
			End If
			renderer.Text = value
			InvalidateLayout(Me)
			OnTextChanged(New EventArgs)
		End Set
	End Property
#End Region

#Region " Text changed event "
	Public Event TextChanged As EventHandler

	Private Sub OnTextChanged(e As EventArgs)
		RaiseEvent TextChanged(Me, e)
	End Sub
#End Region

#Region " The style of the text "
	Public Property TextStyle As TextStyle
		Get
			Return lTextStyle
		End Get
		Set(value As TextStyle)
			' Unhooks the old style first, so a replaced style no longer invalidates this object.
			' Assigning Nothing skips the hookup.
			If (lTextStyle IsNot Nothing) Then
				RemoveHandler lTextStyle.FontChanged, AddressOf TextStyle_FontChanged
			End If
			lTextStyle = value
			If (lTextStyle IsNot Nothing) Then
				AddHandler lTextStyle.FontChanged, AddressOf TextStyle_FontChanged
			End If
			InvalidateLayout(Me)
		End Set
	End Property
#End Region

#Region " The x-coordinate of the Anchor "
	Public Property X As Single
		Get
			Return lAnchor.X
		End Get
		Set(value As Single)
			Anchor = New PointF(value, lAnchor.Y)
		End Set
	End Property
#End Region

#Region " The y-coordinate of the Anchor "
	Public Property Y As Single
		Get
			Return lAnchor.Y
		End Get
		Set(value As Single)
			Anchor = New PointF(lAnchor.X, value)
		End Set
	End Property
#End Region

#Region " Draw a text "
	Public Sub Draw(g As Graphics)
		' Bounds must be current because the background fill uses boundsWithMargin.
		If (Not IsLayoutUpdated) Then
			Layout(Me, g)
		End If

		Dim j As Single
		Dim k As Alignment
		Dim rect As RectangleF
		Dim gs As GraphicsState = g.Save
		rect = boundsWithMargin

		Dim points As PointF()
		Dim matrix As Drawing2D.Matrix = g.Transform
		Dim anchorTranformed As PointF = lAnchor
		' The anchor is mapped through the current transform so the rotation below turns around
		' its device-space position.
		points = {lAnchor}
		matrix.TransformPoints(points)

		j = UprightAngle(CSng(lAngle))
		k = Alignment
		' UprightAngle turned the text by 180 degrees less than Angle, which mirrors it about the
		' anchor. Swapping Left/Right and Top/Bottom puts the text back on the side of the anchor
		' it occupies at the full angle. Center stays as it is.
		If j <> CSng(lAngle) Then
			Select Case k.H
				Case HorizontalAlignmentEnum.Center
				Case HorizontalAlignmentEnum.Left
					k.H = HorizontalAlignmentEnum.Right
				Case HorizontalAlignmentEnum.Right
					k.H = HorizontalAlignmentEnum.Left
			End Select
			Select Case k.V
				Case VerticalAlignmentEnum.Bottom
					k.V = VerticalAlignmentEnum.Top
				Case VerticalAlignmentEnum.Center
				Case VerticalAlignmentEnum.Top
					k.V = VerticalAlignmentEnum.Bottom
			End Select
		End If

		' The angle is negated so that a positive angle turns counterclockwise on screen.
		' Appending applies the rotation after the existing transform, which is why the
		' device-space anchor is used as the centre.
		matrix.RotateAt(-j, points(0), MatrixOrder.Append)
		' With the default prepend order the offset is applied before the rotation, so it moves
		' along the rotated text axes.
		matrix.Translate(lOffset.X, lOffset.Y)
		g.Transform = matrix

		' The background rectangle comes from Layout, which uses the unflipped Alignment. Only the
		' text passed to the renderer uses the flipped alignment k.
		If (Not lSuppressFillBackground) Then
			g.FillRectangle(TextStyle.BackBrush, rect)
		End If
		' The untransformed anchor is passed because the graphics transform already holds the
		' original transform plus the rotation and offset.
		TextRenderer.Draw(renderer, g, anchorTranformed, lTextStyle.ForeColor, lTextStyle.Font, k, AddMarginX, AddMarginY)
		g.Restore(gs)
	End Sub

	''' <summary>
	''' Builds the same rotation and offset transform as Draw so the highlight lines up with the
	''' drawn characters. It does not call Layout and does not flip the alignment.
	''' </summary>
	Public Shared Sub DrawHighlight(t As TextObject, g As Graphics, brush As Brush, chars As CharacterRange)
		Dim anchor As PointF
		Dim rect As RectangleF
		Dim gs As GraphicsState = g.Save

		rect = t.boundsWithMargin

		Dim points As PointF()
		Dim matrix As Drawing2D.Matrix = g.Transform
		anchor = t.lAnchor
		points = {t.lAnchor}
		matrix.TransformPoints(points)
		matrix.RotateAt(-UprightAngle(CSng(t.lAngle)), points(0), MatrixOrder.Append)
		matrix.Translate(t.lOffset.X, t.lOffset.Y)
		g.Transform = matrix

		TextRenderer.DrawHighlight(t.renderer, g, brush, chars)

		g.Restore(gs)
	End Sub

	''' <summary>The angle Draw turns the text by: one between 108 and 252 degrees, either sign, turns by 180.</summary>
	Private Shared Function UprightAngle(angle As Single) As Single
		If (108.0F < angle AndAlso angle < 252.0F) OrElse (-252.0F < angle AndAlso angle < -108.0F) Then
			If (angle > 108.0F) Then
				Return angle - 180.0F
			Else
				Return angle + 180.0F
			End If
		End If
		Return angle
	End Function
#End Region

#Region " Layout "
	''' <summary>
	''' Lays out the renderer with the style's font and places the text by the alignment around
	''' the anchor, as TextRenderer.Draw places it at a point: left-aligned text starts a margin
	''' right of the anchor, centered text is centered on it, right-aligned text ends a margin
	''' left of it (likewise vertically). Angle and Offset apply only when drawing.
	''' </summary>
	Public Shared Sub Layout(t As TextObject, g As Graphics)
		Dim r As TextRenderer = t.renderer
		Dim size As SizeF = TextRenderer.Layout(r, g, t.lTextStyle.Font, r.LayoutWidth, t.lAlignment, r.AddMarginX, r.AddMarginY)
		' HalfPad is both the gap between the anchor and left/top or right/bottom aligned text,
		' and the amount the bounds grow on each side.
		Dim pad As PointF = r.HalfPad
		Dim p As PointF = t.lAnchor
		Select Case t.lAlignment.H
			' For example, with Left/Top alignment, anchor (10,20), pad (2,3) and size 50x12, p
			' becomes (12,23). With Center alignment the x-coordinate would instead be 10 - 25 =
			' -15.
			Case HorizontalAlignmentEnum.Left : p.X += pad.X
			Case HorizontalAlignmentEnum.Center : p.X -= size.Width / 2
			Case HorizontalAlignmentEnum.Right : p.X -= size.Width + pad.X
		End Select
		Select Case t.lAlignment.V
			Case VerticalAlignmentEnum.Top : p.Y += pad.Y
			Case VerticalAlignmentEnum.Center : p.Y -= size.Height / 2
			Case VerticalAlignmentEnum.Bottom : p.Y -= size.Height + pad.Y
		End Select
		t.bounds = New RectangleF(p, size)
		' Continuing the example, the bounds (12,23,50,12) grow to (10,20,54,18), so the margin
		' box starts exactly at the anchor.
		t.boundsWithMargin = RectangleF.Inflate(t.bounds, pad.X, pad.Y)
		t.lIsLayoutUpdated = True
	End Sub
#End Region

#Region " Edit the text"

	''' <summary>
	''' The renderer applies the edit itself, so only this object's flag is cleared. That alone is
	''' enough to make the next Draw or GetBounds lay out again.
	''' </summary>
	Public Shared Sub EditText(t As TextObject, args As TextChangeEventArgs)
		TextRenderer.EditText(t.renderer, args)
		t.lIsLayoutUpdated = False
		t.OnTextChanged(New EventArgs)
	End Sub
#End Region

#Region " Get text bounds "
	Public Function GetBounds(g As Graphics) As RectangleF
		If (Not IsLayoutUpdated) Then
			Layout(Me, g)
		End If
		Return bounds
	End Function
#End Region

#Region " Get margin bounds "
	Public Function GetBoundsWithMargin(g As Graphics) As RectangleF
		If (Not IsLayoutUpdated) Then
			Layout(Me, g)
		End If
		Return boundsWithMargin
	End Function
#End Region

#Region " Invalidate "
	Public Shared Sub InvalidateLayout(t As TextObject)
		' Returning when the layout is already invalid means the renderer is invalidated only when
		' the layout changes from valid to invalid.
		If (Not t.lIsLayoutUpdated) Then
			Return
		End If
		t.lIsLayoutUpdated = False
		TextRenderer.InvalidateLayout(t.renderer)
	End Sub
#End Region

#Region " Constructors "
	Public Sub New()
		Me.New("", New TextStyle("Arial", 10.6667F, FontStyle.Regular))
	End Sub

	Public Sub New(ts As TextStyle)
		Me.New("", ts)
	End Sub

	Public Sub New(text As String)
		Me.New(text, New TextStyle("Arial", 10.6667F, FontStyle.Regular))
	End Sub

	Public Sub New(renderer As TextRenderer, ts As TextStyle)
		Me.renderer = renderer
		Me.renderer.Text = Text
		Me.TextStyle = ts
	End Sub

	Public Sub New(text As String, ts As TextStyle)
		renderer = New TextRenderer
		renderer.Text = text
		Me.TextStyle = ts
	End Sub
#End Region

#Region " Text style font changed "
	Private Sub TextStyle_FontChanged(sender As Object, e As EventArgs)
		InvalidateLayout(Me)
	End Sub
#End Region

#Region " To string "
	Public Overrides Function ToString() As String
		Return "TextObject """ & renderer.ToString & """"
	End Function
#End Region

#Region " IDisposable Support "
	''' <summary>
	''' Disposes the renderer and the current style, including ones passed to a constructor, so a
	''' style shared with other objects is disposed for them as well.
	''' </summary>
	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then
				renderer.Dispose()
				lTextStyle.Dispose()
			End If
		End If
		Me.disposedValue = True
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
#End Region

End Class
