' Moves, rotates and scales an image by matching points on the image to points on the drawing. The
' points list is the shared state: its count drives the prompts, undo, the preview lines and the
' final geometry. Entries 0–2 are image points, where entry 2 is Nothing if Enter kept the x/y
' ratio. Entries 3–5 are drawing points. From the third entry on, a clone of the image is redrawn
' live on each tracking-point validation. On success the clone is assigned back to the original
' inside one edit, and every ending resets the state.
Imports System.Drawing
Imports MainClassLibrary

Public Class tImageTransform : Inherits tTransactorConstrained
    Implements ItCommand
#Region "Implementation"
    Private da As Double                            'Transformation of angle for image
    Private dx As Double                            'Transformation scale factor for x-direction  
    Private dy As Double                            'Transformation scale factor for y-direction
    Private equalScales As Boolean                    'image scales maintained in x and y-directions if set to True
    ''' <summary>
    ''' True when this command picked the image itself, so EndTransaction deselects it again.
    ''' </summary>
    Private hasPostSelected As Boolean
    Private img As eImage                           'image to be transormed
    Private imgClone As eImage                      'image clone
    ''' <summary>
    ''' Indices 0–2 hold image points and 3–5 hold drawing points; index 2 may be Nothing.
    ''' </summary>
    Private points As New MainClassLibrary.List(Of Vector2d)         'drawing points to which image points will transform
    Private v0 As Vector2d                          'insertion point in image pcs of image being transfomred
    Private lCommands() As String = New String() {"ImageTransform", "imgt"}
    Private lEnabled As Boolean = True
    Public Event EnabledChanged As System.EventHandler Implements ItCommand.EnabledChanged

    Public Overrides ReadOnly Property AllowPreviousPoint() As Boolean
        Get
            ' Previous-point entry is withheld at exactly the two counts where Enter has a meaning
            ' of its own.
            If points.Count = 2 OrElse points.Count = 5 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property
    Protected Friend Overrides ReadOnly Property HandlesCharCommandInternal(ByVal cmd As Char) As Boolean
        Get
            If points.Count > 0 AndAlso cmd = "U"c Then Return True 'Allow unselect if at least one point has been selected
            Return False
        End Get
    End Property
    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        MyBase.BeginTransaction(e)
        ' A pre-selection is pruned to unlocked images; if nothing remains, the single-entity
        ' Selector runs.
        CadPanel.DeselectByFilterCurrentSelection(AddressOf FilterImages, False)
        If CadPanel.SelectedEntityCount = 0 Then
            hasPostSelected = True
            Suspend()
            With CadPanel.Selector
                .SelectionMode = tSelector.SelectionModeEnum.SingleEntity
                SetConsolePrompt("Select image: ")
                .EntityFilter = AddressOf FilterImages
                .BeginTransaction(New TransactionArgs(Me, AddressOf SelectImage_TransactionEnded, Nothing, False, True))
            End With
        Else
            hasPostSelected = False
            ' Nothing as the argument tells SelectImage_TransactionEnded not to resume, since
            ' Suspend was never called.
            SelectImage_TransactionEnded(Nothing)
        End If
    End Sub
    Protected Friend Overrides Sub DrawTemp(ByVal g As System.Drawing.Graphics)
        'Draw image with drawing frames drawn bold
        If imgClone IsNot Nothing Then eEntity.Draw(imgClone, New DrawArgs(imgClone.EntityList, g, _
                    CadPanel, CadPanel, _
                    DrawContextEnum.Highlight Or DrawContextEnum.SelectedTemp, _
                    CadPanel.DisplayAlternateColors, CadPanel.BackColor))
        'Draw transformation lines

        Dim pen As Pen = CadPanel.CursorCP.TrackingPen
        ' Preview lines: the first image segment (0–1), the image y reference (0–2) when a real
        ' third image point exists, and the drawing segment (3–4).
        Dim n As Integer = points.Count

        If n >= 2 Then g.DrawLine(pen, CadPanel.ToPCS(points.Item(0)), CadPanel.ToPCS(points.Item(1)))
        If n >= 3 AndAlso Not points.Item(2) Is Nothing Then g.DrawLine(pen, CadPanel.ToPCS(points.Item(0)), CadPanel.ToPCS(points.Item(2)))
        If n >= 5 Then g.DrawLine(pen, CadPanel.ToPCS(points.Item(3)), CadPanel.ToPCS(points.Item(4)))

        MyBase.DrawTemp(g)
    End Sub
    Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
        Select Case result
            Case TransactorResultEnum.Canceled
            Case TransactorResultEnum.Failed
            Case TransactorResultEnum.Successful
                CadPanel.CurrentEntityList.Open()
                ' The original image takes the clone's geometry inside one edit of the entity
                ' list; canceled or failed endings leave the original untouched.
                eEntity.AssignAndCloseIfValid(imgClone, img)
                CadPanel.CurrentEntityList.Close()
        End Select
        ' Reset on every result so the next run starts from an empty points list with unequal
        ' scales.
        imgClone = Nothing
        points.Clear()
        equalScales = False
        If hasPostSelected Then CadPanel.DeselectEntities(True)
        MyBase.EndTransaction(result, returnMessage)
    End Sub
    Private Function FilterImages(ByVal e As eEntity) As Boolean
        If e.IsLocked OrElse (Not GetType(eImage).IsAssignableFrom(e.GetType)) Then
            Return False
        Else
            Return True
        End If
    End Function
    Protected Friend Overrides Sub HandleControlCommand(ByVal e As ConsoleEventArgs)
        Select Case e.Control
            Case ConsoleControlEnum.Enter
                ' Enter sets equalScales at any count, but acts further only at two points
                ' (skipping the third image point) or at five (finishing).
                equalScales = True
                If points.Count = 2 Then
                    ' Nothing stands in the third image slot, so later counts still line up with
                    ' the fixed indices; dy is unused once scales are equal.
                    points.Add(Nothing, False)
                    dy = 1
                    imgClone = CType(img.Clone, eImage)
                    imgClone.Open()
                    AddHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
                    UpdatePrompt()
                ElseIf points.Count = 5 Then 'Flag that scale factors in x and y directions are equal
                    UpdateImage()
                    RemoveHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
                    Dim msg As String = ""
                    If imgClone.Close(msg) Then
                        EndTransaction(TransactorResultEnum.Successful, "")
                    Else
                        EndTransaction(TransactorResultEnum.Failed, msg)
                    End If
                End If
            Case ConsoleControlEnum.Escape
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")
        End Select
    End Sub
    Protected Friend Overrides Sub HandleCharCommandInternal(ByVal cmd As Char)
        If cmd <> "U"c Then Return
        Select Case points.Count
            ' Undo pops the last point and redraws the preview.
            Case 0 'Unable to go halfway back from current point if points.Count = 0
                Exit Select
            ' The clone and its live updates began with the third point, so both are dropped when
            ' that point is undone.
            Case 3
                imgClone = Nothing
                RemoveHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
            Case 4 'If image transformation previously completed then return to state before completion
                ' Entering the first drawing point moved BasePoint there; undoing it restores the
                ' first image point as the base.
                BasePoint = points(0).Clone
            Case 5
            Case 6
        End Select
        points.Pop()
        UpdateImage()
    End Sub
    Protected Friend Overrides Sub HandleEnteredData()
        Dim p As Vector2d = CadPanel.CursorCP.ReturnLocation
        ' Nothing entries are skipped in the duplicate check so that an Enter-filled slot does not
        ' fail the comparison.
        If points.Count > 0 AndAlso Not points.Last Is Nothing AndAlso points.Last = p Then
            AppendStatusMessage("Invalid point: same as previous point.")
            Return
        ElseIf points.Count + 1 = 3 AndAlso Math.Abs(VectorBase.Dot(img.Uy, p - points.Item(0))) = 0 Then
            AppendStatusMessage("Invalid point: y-component is zero.")
            Return
        End If
        points.Add(p, False)

        Select Case points.Count
            Case 1
                BasePoint = CadPanel.CursorCP.ReturnLocation
                TrackingPoint = CadPanel.CursorCP.ReturnLocation
                Dim v As Vector2d = points.Item(0) - img.Point0
                ' Image-space coordinates of the first point relative to Point0. For example,
                ' Scale 2, ScaleY_X 1.5 and offsets of 4 along Ux and 6 along Uy give (2, 2).
                v0 = New Vector2d(VectorBase.Dot(img.Ux, v) / img.Scale, VectorBase.Dot(img.Uy, v) / (img.Scale * img.ScaleY_X))
            Case 2 'Set first and second point on image, image is reset to old one
                ' The ratio of the image scale to the image segment length. For example, Scale 2
                ' and points 10 apart give dx 0.2, so a drawing segment 30 long later yields scale
                ' 6.
                dx = img.Scale / Vector2d.Distance(points.Item(1), points.Item(0))
                ' The angle of the image segment measured against the image's x axis; it is added
                ' to the drawing segment's direction to give the new image angle.
                da = Vector2d.Angle(points.Item(1) - points.Item(0), img.Ux)
            Case 3 'Set third point on image, image is reset to previous one
                ' For example, ScaleY_X 1.5, Scale 2 and a y offset of 6 give dy 0.5. The offset
                ' is never zero, because the check above rejects it.
                dy = img.ScaleY_X * img.Scale / Math.Abs(VectorBase.Dot(img.Uy, points.Item(2) - points.Item(0)))
                imgClone = CType(img.Clone, eImage)
                imgClone.Open()
                AddHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
            Case 4
                'Set base point for moving the image from the first point on the drawing
                BasePoint = CadPanel.CursorCP.ReturnLocation
            Case 5, 6
                ' A count of 6 always finishes; a count of 5 finishes only when Enter earlier
                ' chose equal scales.
                If points.Count = 6 OrElse equalScales Then 'Number 5 or 6 depending upon whether scales are uniform
                    UpdateImage()
                    RemoveHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
                    Dim msg As String = ""
                    If imgClone.Close(msg) Then
                        EndTransaction(TransactorResultEnum.Successful, "")
                    Else
                        EndTransaction(TransactorResultEnum.Failed, msg)
                    End If
                    Return
                End If
        End Select
        UpdatePrompt()
    End Sub
    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "ImageTransform")
        lStatusMessage = "Transform image: "
    End Sub
    Protected Overridable Sub SelectImage_TransactionEnded(ByVal e As TransactionArgs)
        ' Resume only after a real Selector run; the direct call from BeginTransaction passes
        ' Nothing.
        If e IsNot Nothing Then
            Me.Resume(False, False)
        End If
        If CadPanel.SelectedEntityCount = 0 Then
            EndTransaction(TransactorResultEnum.Failed, "failed; no image selected.")
        Else
            UpdatePrompt()
            ' The first selected entity becomes the image; the filter and single-entity mode admit
            ' only images.
            img = CadPanel.SelectedEntities(0)
        End If
    End Sub
    Private Sub TrackingPoint_Validated(ByVal sender As Object, ByVal e As System.EventArgs)
        'Update image with cursor position as the next working points
        UpdateImage()
    End Sub
    Private Sub UpdateImage()
        If imgClone Is Nothing Then Return
        Dim n As Integer = points.Count
        Dim a, x, y As Double
        Dim v1 As Vector2d
        ' Up to three points, the clone is only translated by the cursor's offset from the first
        ' image point. From four points, it is placed relative to the first drawing point.
        If n <= 3 Then
            v1 = TrackingPoint - points.Item(0)
        Else 'n =4,5  or 6
            v1 = points.Item(3) - points.Item(0)
        End If
        If n <= 3 Then
            a = img.Angle
            x = img.Scale
        ElseIf n = 4 Then
            a = Vector2d.Angle(TrackingPoint - points.Item(3)) + da
            x = Vector2d.Distance(TrackingPoint, points.Item(3)) * dx
            ' When the cursor sits on the first drawing point the distance is zero, so the
            ' original scale is kept.
            If x = 0 Then x = img.Scale
        Else
            a = Vector2d.Angle(points.Item(4) - points.Item(3)) + da
            x = Vector2d.Distance(points.Item(4), points.Item(3)) * dx
        End If
        If equalScales OrElse n <= 4 Then
            y = img.ScaleY_X
        Else
            ' The y ratio comes from the cursor's offset along the clone's y axis, scaled by dy
            ' and divided by the new x scale. Results up to 0.5 fall back to the original ratio.
            y = Math.Abs(VectorBase.Dot(imgClone.Uy, TrackingPoint - points.Item(3))) * dy / x
            If y <= 0.5 Then
                y = img.ScaleY_X
            End If
        End If
        If n = 3 Then
            Vector2d.Assign(img.Point0 + v1, imgClone.Point0)
        Else
            Dim v As Vector2d = v0.Clone
            v.Item(1) *= y 'There may be a better way to do this
            VectorBase.Scale(v, x)
            Vector2d.Rotate(v, a)
            ' Scaling v0 by the new scales and rotating it by the new angle, then subtracting it
            ' from the first drawing point, puts Point0 where the first image point lands exactly
            ' on that drawing point.
            Vector2d.Assign(points.Item(3) - v, imgClone.Point0)
        End If
        imgClone.Angle = a
        imgClone.Scale = x
        imgClone.ScaleY_X = y
    End Sub
    Private Sub UpdatePrompt()
        Select Case points.Count
            Case 0
                SetConsolePrompt("Select or enter first point on image: ")
            Case 1
                SetConsolePrompt("Select or enter second point on image: ")
            Case 2
                SetConsolePrompt("Select or enter third point on image or hit Enter to preserve ratio of image scaling in x and y directions: ")
            Case 3
                SetConsolePrompt("Select or enter first point on drawing: ")
            Case 4
                SetConsolePrompt("Select or enter second point on drawing: ")
            Case 5
                SetConsolePrompt("Select or enter third point on drawing or hit Enter to preserve ratio of image scaling in x and y directions: ")
            Case 6 'Ends transaction - shouldn't get here
        End Select
    End Sub
    Public ReadOnly Property Category() As Integer Implements ItCommand.Category
        Get
            Return 6
        End Get
    End Property
    Public ReadOnly Property Commands() As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property
    Public Property Enabled() As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(ByVal value As Boolean)
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property
    Public ReadOnly Property Icon() As System.Drawing.Bitmap Implements ItCommand.Icon
        Get
            ' Image points are entered first (counts 0–2), then drawing points (counts 3–5); count
            ' 6 ends the transaction before a prompt is needed.
            Return My.Resources.Icon16_TransformImage
        End Get
    End Property
    Public ReadOnly Property TipText() As String Implements ItCommand.TipText
        Get
            Return "Transform (move, scale and rotate) image. "
        End Get
    End Property
#End Region

End Class
