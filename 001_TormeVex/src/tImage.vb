' Implements the command that inserts one or more image files as entities. BeginTransaction checks
' the current layer and opens a multi-select file dialog, starting in the resolved document folder
' or else the Desktop. It loads every chosen file into a pending image list. The first entered
' point anchors the images and attaches a handler to the tracking point. While the cursor moves,
' that handler lays the images out edge to edge in a row or a column. The second entered point
' closes each image, drops any that fail and adds the rest to the entity list. "U" returns to the
' first-point step.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Imports MainClassLibrary
Imports MainClassLibrary.IO1

Public Class tImage
    Inherits tTransactorConstrained 'base class
    Implements ItCommand
    Implements ItCreator

    Private Enum ModeEnum
        FirstPoint
        SecondPoint
    End Enum

    ''' <summary>
    ''' Selects which entered point HandleEnteredData expects. EndTransaction and "U" reset it to
    ''' FirstPoint.
    ''' </summary>
    Private mode As tImage.ModeEnum = ModeEnum.FirstPoint
    ''' <summary>
    ''' Images loaded from the selected files, in dialog order. The first one also serves as
    ''' PendingEntity and anchors the layout.
    ''' </summary>
    Private pendingEntities As New List(Of eEntity)
    ''' <summary>
    ''' One dialog per instance, so its settings and last selection persist between runs of the
    ''' command.
    ''' </summary>
    Private openFileDialog As New OpenFileDialog

#Region "Constructors"
    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "Image")
        Me.lCommands = {"Image", "img"}
        Me.lStatusMessage = "Insert image: "
    End Sub
#End Region

#Region "Methods"
    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        MyBase.BeginTransaction(e)

        If Me.CadPanel.CurrentLayer.IsLocked = True Then
            Me.EndTransaction(TransactorResultEnum.Failed, "Entities on current layer are read-only.")
            Exit Sub
        ElseIf Me.CadPanel.CurrentLayer.IsOff = True OrElse Me.CadPanel.CurrentLayer.IsFrozen = True Then
            Layer.ShowUnlockMakeCurrent(Me.CadPanel.CurrentLayer, True, False, False)
        End If

        ' Asks the panel to resolve ".\" to a real folder. The Desktop is used only when nobody
        ' resolves it.
        Dim r As New RelativePathRequestEventArgs(".\")
        Me.CadPanel.RaiseRequestToResolveRelativePath(r)
        Dim defaultOpenPath As String = My.Computer.FileSystem.SpecialDirectories.Desktop
        If r.IsResolved = True Then
            defaultOpenPath = r.ResolvedPath
        End If

        With Me.openFileDialog
            .InitialDirectory = defaultOpenPath
            .Multiselect = True
            .Title = "Select image:"
            .Filter = "All Image Files (*.bmp, *.gif, *.jpg, *.png, *.tif,*.tiff, *wmf, *.emf)|*.bmp;*.gif;*.jpg;*.jpeg;*.png;*.tif;*.tiff;*wmf;*.emf" _
                & "|Bitmap Files (*.bmp)|*.bmp" _
                & "|Graphics Interchange Format Files (*.gif)|*.gif" _
                & "|Jpeg Files (*.jpg, *.jpeg)|*.jpg;*.jpeg" _
                & "|Portable Network Graphics Files (*.png)|*.png" _
                & "|Tagged Image Format Files (*.tif, *.tiff)|*.tif;*.tiff" _
                & "|Metafiles (*.wmf, *.emf)|*.wmf;*.emf"
        End With

        If Me.openFileDialog.ShowDialog(Me.CadPanel) <> System.Windows.Forms.DialogResult.OK Then
            Me.EndTransaction(TransactorResultEnum.Canceled, "canceled.")
            Exit Sub
        End If

        Me.lStatusMessage = "Insert Image: Loading image..."
        Me.ResetStatus() 'reset status bar

        Dim exToReturn As Exception = Nothing
        Dim msg As String = ""
        ' Each file is loaded into PendingEntity, which is then appended to the list with grips
        ' shown. exToReturn keeps the exception reported by the load, for the failure message
        ' below.
        For Each fn As String In Me.openFileDialog.FileNames
            eImage.GetImageEntity(Me.CadPanel.CurrentEntityList, fn, Me.PendingEntity, exToReturn)
            Me.pendingEntities.Add(Me.PendingEntity, False)
            Me.PendingEntity.GripsVisible = True
        Next

        ' No loaded images ends the command. The message wording depends on whether one file or
        ' several were chosen.
        If Me.pendingEntities.Count = 0 Then
            If Me.openFileDialog.FileNames.Length = 1 Then
                Me.EndTransaction(TransactorResultEnum.Failed, "image could not be loaded: " & exToReturn.Message)
            Else
                Me.EndTransaction(TransactorResultEnum.Failed, "none of the images could be loaded: " & exToReturn.Message)
            End If
            Exit Sub
        End If

        ' Points PendingEntity back at the first image, because the loop above left it on the last
        ' one.
        Me.PendingEntity = DirectCast(Me.pendingEntities.Item(0), eImage)
        If Me.pendingEntities.Count = 1 Then
            Me.lStatusMessage = "Insert image:"
        Else
            Me.lStatusMessage = "Insert images:"
        End If
        Me.ResetStatus() 'reset status bar

        Me.SetConsolePrompt("Select or enter first point: ")
    End Sub

    Protected Friend Overrides Sub DrawTemp(ByVal g As Graphics)
        ' The owner's temporary graphics are drawn first when requested. Pending images appear
        ' only after the first point has created a tracking point.
        If Me.Owner IsNot Nothing AndAlso Me.CallOwnerDrawTemp = True Then
            Me.Owner.DrawTemp(g)
        End If
        If Me.PendingEntity IsNot Nothing AndAlso Me.HasTrackingPoint = True Then
            eEntity.Draw(Me.pendingEntities, New DrawArgs(Me.CadPanel.CurrentEntityList, g, Me.CadPanel, Me.CadPanel, DrawContextEnum.Normal, Me.CadPanel.DisplayAlternateColors, Me.CadPanel.BackColor))
        End If
    End Sub

    Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
        ' The Validated handler is detached before the tracking point is dropped, so no layout
        ' runs after the command ends.
        If Me.HasTrackingPoint = True Then
            RemoveHandler Me.TrackingPoint.Validated, AddressOf Me.TrackingPoint_Validated
        End If
        Me.pendingEntities.Clear()
        Me.mode = tImage.ModeEnum.FirstPoint
        MyBase.EndTransaction(result, returnMessage)
    End Sub

    Protected Friend Overrides Sub HandleCharCommandInternal(ByVal cmd As Char)
        ' Undo returns to the first-point step and detaches the layout handler. The loaded images
        ' stay pending and can be placed again.
        If cmd = "U"c Then
            Me.mode = tImage.ModeEnum.FirstPoint
            If Me.HasTrackingPoint = True Then
                RemoveHandler Me.TrackingPoint.Validated, AddressOf Me.TrackingPoint_Validated
            End If
            Me.BasePoint = Nothing
            Me.TrackingPoint = Nothing
            Me.SetConsolePrompt("Select or enter first point: ")
        End If
    End Sub

    Protected Friend Overrides Sub HandleEnteredData()
        Select Case Me.mode
            Case tImage.ModeEnum.FirstPoint
                Me.PendingEntity.GripsVisible = True
                ' Both corners of the first image start at the picked point, giving zero size
                ' until the tracking point moves.
                Vector2d.Assign(Me.CadPanel.CursorCP.ReturnLocation, Me.PendingEntity.Point0)
                Vector2d.Assign(Me.CadPanel.CursorCP.ReturnLocation, Me.PendingEntity.Point1)
                Me.BasePoint = Me.CadPanel.CursorCP.ReturnLocation
                Me.TrackingPoint = Me.CadPanel.CursorCP.ReturnLocation
                ' From here every validated tracking-point change re-lays all pending images.
                AddHandler Me.TrackingPoint.Validated, AddressOf Me.TrackingPoint_Validated
                Me.mode = tImage.ModeEnum.SecondPoint
                Me.SetConsolePrompt("Select or enter next point or enter U to undo: ")
            Case tImage.ModeEnum.SecondPoint
                Dim pendingEntity As eImage
                Dim msg As String = ""
                ' Closes each image. The index advances only on success; on failure RemoveAt
                ' shifts the next image into the same index, so every image is checked once.
                Me.Suspend()
                Dim a As Integer = 0
                Do While a < Me.pendingEntities.Count
                    pendingEntity = DirectCast(Me.pendingEntities.Item(a), eImage)
                    pendingEntity.GripsVisible = False
                    If pendingEntity.Close(msg) = True Then
                        a = a + 1
                    Else
                        Me.pendingEntities.RemoveAt(a)
                    End If
                Loop
                ' The command succeeds if at least one image closed; the surviving images are
                ' added in one open/close block.
                If Me.pendingEntities.Count > 0 Then
                    Me.CadPanel.CurrentEntityList.Open()
                    Me.CadPanel.CurrentEntityList.AddRange(Me.pendingEntities)
                    Me.CadPanel.CurrentEntityList.Close()
                    Me.EndTransaction(TransactorResultEnum.Successful, "succeeded.")
                Else
                    Me.EndTransaction(TransactorResultEnum.Failed, "failed.")
                End If
        End Select
    End Sub

    Private Sub TrackingPoint_Validated(ByVal sender As Object, ByVal e As EventArgs)
        Dim pendingEntity As eImage
        ' The offset between tracking and base points chooses the layout. When the X offset
        ' exceeds the Y offset, image a runs from Point0.x + a*dx to Point0.x + (a+1)*dx at the
        ' first image's Y. For example, base (0,0), tracking (10,3) and three images give spans
        ' 0–10, 10–20 and 20–30 along X.
        Dim offsetDistance As Vector2d = Me.TrackingPoint - Me.BasePoint
        Dim basePoint0 As Vector2d = Me.PendingEntity.Point0

        Dim offsetX As Double
        If offsetDistance(0) > offsetDistance(1) Then
            offsetX = offsetDistance(0)
            For a As Integer = 0 To Me.pendingEntities.Count - 1
                pendingEntity = DirectCast(Me.pendingEntities.Item(a), eImage)
                Vector2d.Assign(New Vector2d(basePoint0(0) + (a * offsetDistance(0)), basePoint0(1)), pendingEntity.Point0)
                Vector2d.Assign(New Vector2d(basePoint0(0) + (a * offsetDistance(0)) + offsetX, basePoint0(1)), pendingEntity.Point1)
            Next
        Else
            ' Otherwise images are stacked along Y with step dy, and dy is also used as each
            ' image's X extent. The comparison is signed, so tracking (-10,2) lands here: image a
            ' runs from (0, 2a) to (2, 2a).
            offsetX = offsetDistance(1)
            For a As Integer = 0 To Me.pendingEntities.Count - 1
                pendingEntity = DirectCast(Me.pendingEntities.Item(a), eImage)
                Vector2d.Assign(New Vector2d(basePoint0(0), basePoint0(1) + (a * offsetDistance(1))), pendingEntity.Point0)
                Vector2d.Assign(New Vector2d(basePoint0(0) + offsetX, basePoint0(1) + (a * offsetDistance(1))), pendingEntity.Point1)
            Next
        End If
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' Typed view of the base pending entity. It throws if the base holds something other than an
    ''' eImage.
    ''' </summary>
    Public Shadows Property PendingEntity As eImage
        Get
            Return DirectCast(MyBase.PendingEntity, eImage)
        End Get
        Set(ByVal value As eImage)
            MyBase.PendingEntity = value
        End Set
    End Property

    Protected Friend Overrides ReadOnly Property HandlesCharCommandInternal(ByVal cmd As Char) As Boolean
        Get
            ' "U" is claimed only after the first point, when there is a placement to undo.
            If Me.mode = tImage.ModeEnum.SecondPoint AndAlso cmd = "U"c Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
#End Region

#Region "ItCommand"
    Private lCommands() As String
    Private lEnabled As Boolean = True

    Public ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return 5
        End Get
    End Property

    Public ReadOnly Property Commands As String() Implements ItCommand.Commands
        Get
            Return Me.lCommands
        End Get
    End Property

    Public Property Enabled As Boolean Implements ItCommand.Enabled
        Get
            Return Me.lEnabled
        End Get
        Set(value As Boolean)
            Me.lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property
    Public Event EnabledChanged(ByVal sender As Object, ByVal e As EventArgs) Implements ItCommand.EnabledChanged

    Public ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Resources.Icon_Image
        End Get
    End Property

    Public ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Insert Image"
        End Get
    End Property
#End Region

#Region "ItCreator"
    ''' <summary>
    ''' Reports the bitmap and metafile entity classes as those this command may create.
    ''' </summary>
    Public ReadOnly Property EntityClassesCreated() As eEntity.cEntity() Implements ItCreator.EntityClassesCreated
        Get
            Return New eEntity.cEntity() { _
            Me.CadPanel.GetEntityClass(GetType(eBitmap.cBitmap)), _
            Me.CadPanel.GetEntityClass(GetType(eMetafile.cMetafile)) _
            }
        End Get
    End Property

#End Region

End Class
