''' <summary>
''' Shows an in-place text editor over a CAD panel for one annotation entity. Show puts the control
''' on the panel and copies the annotation's text, alignment, render mode and a readable color pair
''' into the inner textBox. It then positions the control and subscribes to console messages,
''' view-limit changes, text changes and, for variable-width annotations, textBox mouse events. Hide
''' removes those same handlers and clears the annotation's editing flag. All sizing and placement
''' goes through UpdateFloatingPosition, which switches to the autosize variant whenever
''' textBox.AutoSize is set, as Show always does. suppressUpdateFloatingPosition blocks nested
''' repositioning while a resize is running.
''' </summary>
Public Class AnnotationEditorControl
    Inherits TransctionEditorBase
    ''' <summary>
    ''' Raised from a textBox mouse-down when the cursor was last found near a stretchable edge,
    ''' passing the mouse arguments on.
    ''' </summary>
    Public Event InitStretch As EventHandler
    Protected annotationEntity As IeAnnotation
    Protected floatingMode As Boolean
    ''' <summary>
    ''' Set by SetIsNearStretchingEdge and read by TextBox_MouseDown to decide whether a click
    ''' starts a stretch.
    ''' </summary>
    Private isNearStretchingEdge As Boolean
    ''' <summary>
    ''' The autosize path raises smaller fonts to this size and scales the text width by the same
    ''' ratio.
    ''' </summary>
    Public Const minFontSize As Single = 16
    ''' <summary>
    ''' Last box size computed by the non-autosize path, so the control is only resized when that
    ''' size changes.
    ''' </summary>
    Protected prevSize As SizeF
    Private suppressUpdateFloatingPosition As Boolean
    ''' <summary>
    ''' Gap between the control and its textBox as laid out by the designer, added back whenever the
    ''' textBox is resized.
    ''' </summary>
    Protected tbBaseMargin As Size
    ''' <summary>
    ''' Fraction of the font size added as extra vertical padding in the non-autosize path.
    ''' </summary>
    Protected Const tbTextMargin As Single = 0.3

    ''' <summary>
    ''' Event arguments holding one string, given at construction and exposed read-only through
    ''' NewText.
    ''' </summary>
    Public Class InputTextChangedArgs
        Inherits EventArgs

        Public ReadOnly Property NewText As String
            Get
                Return lNewText
            End Get
        End Property

        Private lNewText As String

        Public Sub New(ByVal text As String)
            lNewText = text
        End Sub

    End Class

    Public Property SupressSpellCheck As Boolean
        Get
            Return textBox.SuppressSpellCheck
        End Get

        Set(value As Boolean)
            textBox.SuppressSpellCheck = value
        End Set
    End Property

    Public ReadOnly Property TextBoxText As String
        Get
            Return textBox.Text
        End Get
    End Property

    ''' <summary>
    ''' Lets the textBox pre-process each panel console message, so keystrokes reach the editor;
    ''' Handled reports whether it consumed the message.
    ''' </summary>
    Private Sub CadPanelConsole_ProcessingMessage(ByVal sender As Object, ByVal e As ConsoleMessageEventArgs)
        e.Handled = textBox.PreProcessMessage(e.Message)
        e.IgnoreNextChar = Not IsHandleCreated
    End Sub

    ''' <summary>
    ''' Passes viewLimitChanged as True so even left-aligned text is moved to follow the new view.
    ''' </summary>
    Private Sub CadPanel_ViewLimitChanged(sender As Object, e As MainClassLibrary.ObjectChangedEventArgs)
        UpdateFloatingPosition(False, True)
    End Sub

    Public Overrides Sub Hide()
        RemoveHandler cadPanel.Console.ProcessingMessage, AddressOf CadPanelConsole_ProcessingMessage
        RemoveHandler cadPanel.CurrentLayout.ViewLimit.Changed, AddressOf CadPanel_ViewLimitChanged
        RemoveHandler textBox.TextChanged, AddressOf TextBox_TextChanged
        ' Mouse handlers are removed under the same IsWidthVariable test Show used to add them, so
        ' this must run before annotationEntity is cleared below.
        If annotationEntity IsNot Nothing AndAlso annotationEntity.IsWidthVariable Then
            RemoveHandler textBox.MouseDown, AddressOf TextBox_MouseDown
            RemoveHandler textBox.MouseMove, AddressOf TextBox_MouseMove
        End If
        If annotationEntity IsNot Nothing Then
            annotationEntity.IsEditing = False
            annotationEntity = Nothing
        End If

        MyBase.Hide()
    End Sub

    Public Sub New()
        InitializeComponent()
        ' Measured after InitializeComponent so the designer sizes of both controls are in place.
        tbBaseMargin.Width = Width - textBox.Width
        tbBaseMargin.Height = Height - textBox.Height
    End Sub

    Protected Overrides Sub OnMouseMove(e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseMove(e)
        SetIsNearStretchingEdge(e.Location)
    End Sub

    Private Sub SetIsNearStretchingEdge(ByVal cursorLocation As Point)
        ' Requires annotationEntity to be set. With right alignment the left edge is checked
        ' first; the right edge is checked for every alignment. Example: textBox.Right 200 and
        ' cursor X 195 gives a distance of 5, under 10, so the cursor becomes SizeWE.
        If Not annotationEntity.IsWidthVariable Then Exit Sub
        If annotationEntity.HorizontalAlignment = MainClassLibrary.HorizontalAlignmentEnum.Right AndAlso Math.Abs(cursorLocation.X - textBox.Left) < 10 Then
            textBox.Cursor = Cursors.SizeWE
            isNearStretchingEdge = True
        ElseIf Math.Abs(cursorLocation.X - textBox.Right) < 10 Then
            textBox.Cursor = Cursors.SizeWE
            isNearStretchingEdge = True
        Else
            ' The cursor is reset to IBeam only when leaving the edge zone, not on every move.
            If isNearStretchingEdge Then
                textBox.Cursor = Cursors.IBeam
                isNearStretchingEdge = False
            End If
        End If
    End Sub

    Public Overridable Overloads Sub Show(ByVal cp As CadPanel, ByVal owner As ItEditor, _
        ByVal annotationEntity As IeAnnotation, ByVal floating As Boolean, ByVal mouseDblClickArgs As MouseEventArgs)
        ' Redraw stays suspended until all properties and the position are set, so the
        ' half-configured control is not painted.
        MainClassLibrary.ControlExtensions.SuspendRedraw(Me)
        Me.cadPanel = cp
        Me.ownerTransactor = owner
        cadPanel.Controls.Add(Me)
        Me.annotationEntity = annotationEntity
        annotationEntity.IsEditing = True
        textBox.AutoSize = True
        ' Text is assigned before the TextChanged handler is attached below, so this assignment
        ' does not trigger a reposition.
        textBox.Text = annotationEntity.Text
        textBox.HorizontalAlignment = annotationEntity.HorizontalAlignment
        ' In plain-text mode special characters are ignored, and the autosize path then forces
        ' Courier New.
        If cadPanel.RenderTextPlainUI Then
            textBox.RenderMode = MainClassLibrary.TextRenderer.RenderModeEnum.IgnoreSpecialChars
        Else
            textBox.RenderMode = Me.annotationEntity.TextRenderer.RenderMode
        End If
        Dim textColor As Color
        If cadPanel.DisplayAlternateColors Then
            textColor = annotationEntity.Layer.ColorAlternate
        Else
            textColor = annotationEntity.Layer.Color
        End If
        Dim textLuminescence, backColorLuminescence As Single
        backColorLuminescence = MainClassLibrary.Color1.GetLuminescence(cadPanel.BackColor)
        textLuminescence = MainClassLibrary.Color1.GetLuminescence(textColor)
        ' When text and panel background are too close in luminescence, the background becomes the
        ' text color with inverted luminescence. Example: 50 against 60 differs by 10, under 20,
        ' so it is inverted.
        If Math.Abs(textLuminescence - backColorLuminescence) < 20 Then
            textBox.BackColor = MainClassLibrary.Color1.InvertLuminescence(textColor)
        Else
            textBox.BackColor = cadPanel.BackColor
        End If
        textBox.ForeColor = textColor
        BackColor = textBox.BackColor
        ForeColor = textBox.ForeColor
        Me.floatingMode = floating
        ' A docked editor is anchored to the bottom, so it stays above the status area when the
        ' panel resizes.
        If floatingMode Then
            Anchor = AnchorStyles.Top Or AnchorStyles.Left
        Else
            Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        End If
        UpdateFloatingPosition(True, True)

        AddHandler cadPanel.Console.ProcessingMessage, AddressOf Me.CadPanelConsole_ProcessingMessage
        AddHandler cadPanel.CurrentLayout.ViewLimit.Changed, AddressOf CadPanel_ViewLimitChanged
        AddHandler textBox.TextChanged, AddressOf TextBox_TextChanged
        If Me.annotationEntity.IsWidthVariable Then
            AddHandler textBox.MouseDown, AddressOf TextBox_MouseDown
            AddHandler textBox.MouseMove, AddressOf TextBox_MouseMove
        End If
        MainClassLibrary.ControlExtensions.ResumeRedraw(Me, False)
        ' Without double-click arguments all text is selected; otherwise the click point is
        ' converted and the caret goes to the character under it.
        If mouseDblClickArgs Is Nothing Then
            textBox.SelectAll()
        Else
            textBox.CursorIndex = textBox.GetCharIndexAtPoint(cadPanel.PointToScreen(textBox.PointToClient(New Point(mouseDblClickArgs.X, mouseDblClickArgs.Y))), True, False)
        End If
        textBox.Focus()
    End Sub

    Protected Sub TextBox_MouseDown(sender As Object, e As MouseEventArgs)
        ' Runs the control's own mouse-down handling before possibly starting a stretch.
        MyBase.OnMouseDown(e)
        If isNearStretchingEdge Then
            RaiseEvent InitStretch(Me, e)
        End If
    End Sub

    Protected Sub TextBox_MouseMove(sender As Object, e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        SetIsNearStretchingEdge(e.Location)
    End Sub

    Protected Overridable Sub TextBox_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' viewLimitChanged is False, so a left-aligned editor keeps its place while typing and
        ' only its size updates.
        UpdateFloatingPosition(True, False)
    End Sub

    Public Overridable Sub UpdateFloatingPosition(ByVal textChanged As Boolean, ByVal viewLimitChanged As Boolean)
        If textBox.AutoSize Then
            UpdateFloatingPositionAutoSize(textChanged, viewLimitChanged)
            Exit Sub
        End If

        If suppressUpdateFloatingPosition Then
            Exit Sub
        End If

        MainClassLibrary.ControlExtensions.SuspendRedraw(Me)
        suppressUpdateFloatingPosition = True

        Dim layoutBox As MainClassLibrary.BoxRotated = annotationEntity.LayoutBox

        ' Fonts under 10 points are replaced by a 10-point font, and the width scales by the same
        ' ratio. Example: 5 points gives a factor of 2, doubling the layout width.
        Dim textFont As Font = annotationEntity.TextStyle.GetFont(cadPanel, annotationEntity.EntityList.AnnotationScale * annotationEntity.MetaScale)
        Dim fontSize As Single = 1
        If textFont.SizeInPoints < 10 Then
            fontSize = 10 / (textFont.SizeInPoints)
            textFont = MainClassLibrary.FontManager.GetFont(textFont.Name, 10, textFont.Style, GraphicsUnit.Point, 1, False)
        End If
        Dim textWidth As Single = cadPanel.ToPCS(layoutBox.Width) * fontSize
        Dim newText As String = textBox.Text
        ' Empty text is measured as "M" to keep one line of height; a trailing space makes a final
        ' empty line after a line feed count.
        If newText = "" Then newText = "M"
        If newText.Contains(vbLf) Then newText += " "
        Dim measuredHeight As Single = MainClassLibrary.TextRenderer.GetMeasuredHeight(textFont)
        Dim tbSize As SizeF = cadPanel.Graphics.MeasureString(newText, textFont, textWidth)
        ' A nonzero layout width fixes the box width; zero keeps the width MeasureString returned.
        If textWidth <> 0 Then tbSize.Width = textWidth
        tbSize.Height += 0.5 * measuredHeight + tbTextMargin * textFont.Size

        ' The layout box corner at X, Y + Height is used as the top-left point in panel
        ' coordinates.
        Dim tlw As PointF = cadPanel.ToPCS(layoutBox.X, layoutBox.Y + layoutBox.Height)
        Dim layoutPosition As PointF = tlw

        Dim tbRect As New RectangleF(tlw, tbSize)
        Dim layoutTop As Single = layoutPosition.Y
        Dim textChadedSizeChanged As Boolean = tbRect.Size <> prevSize
        prevSize = tbRect.Size
        ' Resizes only when the size changed and at least one side exceeds 20, skipping tiny
        ' boxes.
        If textChadedSizeChanged AndAlso (tbRect.Width > 20 OrElse tbRect.Height > 20) Then

            If Not MainClassLibrary.FontManager.FontsEqual(textFont, textBox.Font) Then textBox.Font = textFont
            Dim newTbSize2 As New Size
            newTbSize2.Width = Math.Ceiling(tbRect.Width + tbBaseMargin.Width)
            Dim newSize As New Size
            newSize.Width = newTbSize2.Width + 2
            ' The textBox height adds the text margin a second time on top of the padding already
            ' in tbSize.
            newTbSize2.Height = tbSize.Height + tbTextMargin * textFont.Size
            newSize.Height = newTbSize2.Height + tbBaseMargin.Height
            Size = newSize
            textBox.Size = newTbSize2
        End If
        ' Position is recomputed only on a view change or for non-left alignment, where growing
        ' text shifts the anchor point.
        If viewLimitChanged OrElse textBox.HorizontalAlignment <> MainClassLibrary.HorizontalAlignmentEnum.Left Then
            If floatingMode Then
                Left = tbRect.Left - textBox.Location.X
                ' the following line keeps the text at the same location when the view limit changes
                Me.Top = layoutTop
            Else
                Left = cadPanel.ClientRectangle.Left
                Me.Top = cadPanel.LabelStatus.Anchor.Y - Me.Height
            End If
        End If
        suppressUpdateFloatingPosition = False
        MainClassLibrary.ControlExtensions.ResumeRedraw(Me, False)
    End Sub

    Public Sub UpdateFloatingPositionAutoSize(ByVal textChanged As Boolean, ByVal viewLimitChanged As Boolean)
        ' because this method can be called by a view limit change event
        ' it is possible that is called when the editing controls are already Hidden

        If Parent Is Nothing Then Exit Sub

        If suppressUpdateFloatingPosition Then
            Exit Sub
        End If

        suppressUpdateFloatingPosition = True

        ' Redraw is suspended only for view changes; typing updates are drawn directly.
        If viewLimitChanged Then MainClassLibrary.ControlExtensions.SuspendRedraw(Me)
        Dim textFont As Font = annotationEntity.TextStyle.GetFont(cadPanel, annotationEntity.EntityList.AnnotationScale)

        Dim fontName As String = textFont.Name
        ' Plain mode always edits in Courier New.
        If textBox.RenderMode = MainClassLibrary.TextRenderer.RenderModeEnum.IgnoreSpecialChars Then fontName = "Courier New"
        Dim fontSize As Single = textFont.Size
        Dim scaleFactor = 1.0F
        ' Example: a font size of 8 becomes 16 with scaleFactor 2, so the text width below is
        ' doubled to match.
        If fontSize < minFontSize Then
            fontSize = minFontSize
            scaleFactor = minFontSize / (textFont.Size)
        End If
        textFont = MainClassLibrary.FontManager.GetFont(fontName, fontSize, textFont.Style, GraphicsUnit.Pixel, 1, False)

        Dim textWidth As Single = cadPanel.ToPCS(annotationEntity.TextWidth) * scaleFactor

        ' The textBox sizes itself from this width, and the control then takes on the textBox
        ' size.
        textBox.AutoSizeWidth = textWidth

        ' The font is replaced only when size or name differ, avoiding needless font assignments.
        If fontSize <> textBox.Font.Size OrElse fontName <> textBox.Font.Name Then textBox.Font = textFont

        Me.Size = textBox.Size

        If viewLimitChanged OrElse textBox.HorizontalAlignment <> MainClassLibrary.HorizontalAlignmentEnum.Left Then
            If floatingMode Then
                Dim topLeft As PointF
                ' Each alignment anchors to its own layout-box point. Example for Center: center X
                ' 300, width 100, textBox X 0 and margin 2 give Left = 300 - 0 - 2 - 50 = 248.
                Select Case textBox.HorizontalAlignment
                    Case MainClassLibrary.HorizontalAlignmentEnum.Left
                        topLeft = cadPanel.ToPCS(annotationEntity.LayoutBox.GetTopLeft)
                        Left = topLeft.X - textBox.Location.X - textBox.LayoutMargin
                        Top = topLeft.Y - textBox.Location.Y - textBox.LayoutMargin
                    Case MainClassLibrary.HorizontalAlignmentEnum.Center
                        topLeft = cadPanel.ToPCS(annotationEntity.LayoutBox.GetCenter)
                        Left = topLeft.X - textBox.Location.X - textBox.LayoutMargin - Width / 2
                        Top = topLeft.Y - textBox.Location.Y - textBox.LayoutMargin - Height / 2
                    Case MainClassLibrary.HorizontalAlignmentEnum.Right
                        topLeft = cadPanel.ToPCS(annotationEntity.LayoutBox.GetTopRight)
                        Left = topLeft.X - textBox.Location.X - textBox.LayoutMargin - Width
                        Top = topLeft.Y - textBox.Location.Y - textBox.LayoutMargin
                End Select
           Else
                Dim topLeft As PointF = cadPanel.ToPCS(annotationEntity.LayoutBox.GetTopLeft)
                ' A docked editor sits at the panel's left edge, its bottom on the status label
                ' anchor.
                Left = cadPanel.ClientRectangle.Left
                Me.Top = cadPanel.LabelStatus.Anchor.Y - Height
            End If
        End If
        If viewLimitChanged Then MainClassLibrary.ControlExtensions.ResumeRedraw(Me, False)
        ' Cleared at the end so the next text or view change can reposition again.
        suppressUpdateFloatingPosition = False
    End Sub
End Class
