' Interactive drawing commands for special polyline entities. tCloud builds a cloud from two
' picks: the first creates a five-point pending entity, each tracking-point move recomputes the
' two side corners along an orientation frame, and the second pick closes the entity and adds it
' to the list. Holding Ctrl realigns that frame to the current diagonal and shows an angle
' preview. tBreakline and tPipe only supply the entity type, status text and console names to
' tPolylineSpecial, and tBreakline also hands each new polyline to the Trim command.
Option Explicit On
Option Infer Off

Imports System.Drawing
Imports MainClassLibrary

#Region " tCloud "

Public Class tCloud
  Inherits tTransactorConstrained
  Implements ItCommand
  Implements ItCreator

#Region " TormeVex Variables "
  ''' <summary>
  ''' Two-step state: FirstPoint waits for the base pick, and SecondPoint tracks the cursor until
  ''' the closing pick.
  ''' </summary>
  Protected Enum ModeEnum
    FirstPoint
    SecondPoint
  End Enum

#End Region

#Region " Private Class Variables "
  ''' <summary>
  ''' Orientation angle shown in the prompts; updated only while Ctrl is held during tracking.
  ''' </summary>
  Protected angleInDegrees As Double
  ''' <summary>
  ''' Orientation frame; it starts along X, and sideOrientation is kept at baseOrientation turned
  ''' 90° counterclockwise.
  ''' </summary>
  Protected baseOrientation As New Vector2d(1, 0)
  Protected sideOrientation As New Vector2d(0, 1)
  Protected mode As tCloud.ModeEnum

#End Region

#Region " tClassConstrained Members "

  Protected Friend Overrides ReadOnly Property HandlesCharCommandInternal(ByVal cmd As Char) As Boolean
    Get
      ' Only "U" during SecondPoint is claimed as a char command; every other character, or any
      ' character during FirstPoint, returns False.
      If mode <> ModeEnum.SecondPoint OrElse cmd <> "U"c Then
        Return False
      End If
      Return True
    End Get
  End Property

  ''' <summary>
  ''' Typed view of the base pending entity; assignments still go through MyBase.PendingEntity.
  ''' </summary>
  Protected Shadows ReadOnly Property PendingEntity() As eCloud
    Get
      Return CType(MyBase.PendingEntity, eCloud)
    End Get
  End Property

  Public Overrides ReadOnly Property SnapToPendingEntity As Boolean
    Get
      Return False
    End Get
  End Property     'If returns True then the end points of the pending entity will be considered during the last entity point substitution
#End Region

#Region " ItCommand Variables and Properties "

  Private lCommands As String()
#End Region

#Region " ItCreator Members "
  Public Overridable ReadOnly Property EntityClassesCreated() As eEntity.cEntity() Implements ItCreator.EntityClassesCreated
    Get
      Return New eEntity.cEntity() {CadPanel.GetEntityClass(GetType(eCloud.cCloud))}
    End Get
  End Property

#End Region

#Region " ItClass Members "

#Region "ItCommand Events "
  Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged
#End Region

  Public ReadOnly Property Commands As String() Implements ItCommand.Commands
    Get
      Return lCommands
    End Get
  End Property

  Public ReadOnly Property TipText() As String Implements ItCommand.TipText
    Get
      Return "Draw cloud."
    End Get
  End Property

  Public ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
    Get
      Return My.Resources.Icon_Cloud
    End Get
  End Property

  Public ReadOnly Property Category As Integer Implements ItCommand.Category
    Get
      Return 5
    End Get
  End Property

  Private lEnabled As Boolean = True
  Public Property Enabled As Boolean Implements ItCommand.Enabled
    Get
      Return lEnabled
    End Get
    Set(ByVal value As Boolean)
      lEnabled = value
      RaiseEvent EnabledChanged(Me, New EventArgs)
    End Set
  End Property

#End Region

#Region " ctors "

  Public Sub New(cp As CadPanel)
    MyBase.New(cp, "Cloud")
    lCommands = {"Cloud", "cl"}
    lStatusMessage = "Draw cloud: "
    SuppressTrackingLine = True
  End Sub

#End Region

#Region " Transaction Members "
  ''' <summary>
  ''' A locked current layer fails the command at once; otherwise it waits for the first point.
  ''' </summary>
  Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)

    'Start transaction.
    MyBase.BeginTransaction(e)

    If CadPanel.CurrentLayer.IsLocked Then
      EndTransaction(TransactorResultEnum.Failed, "Current layer is read-only.")
    Else
      mode = ModeEnum.FirstPoint
      SetConsolePrompt("Select or enter first point: ")
    End If
  End Sub

  Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
    ' The handler is attached only after the first point, so it is removed only when a tracking
    ' point exists.
    If HasTrackingPoint Then RemoveHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
    NewEntity = PendingEntity  'Set NewEntity property before pending entity is released
    MyBase.PendingEntity = Nothing
    MyBase.EndTransaction(result, returnMessage)
  End Sub

  Protected Friend Overrides Sub DrawTemp(ByVal g As Graphics)
    ' While Ctrl is held after the first point, this draws an orientation preview: a line along
    ' ReferenceAngle as long as the diagonal, an arc from that angle to the cursor angle, and a
    ' dot a quarter of the way along the diagonal.
    If My.Computer.Keyboard.CtrlKeyDown AndAlso HasBasePoint Then
      Dim trackingPoint As Vector2d = CadPanel.CursorCP.ReturnLocation
      Dim diagLine As Vector2d = trackingPoint - BasePoint
      Dim diagLineLength As Double = VectorBase.Magnitude(diagLine)
      Dim legnth As Double
      If diagLineLength > 0.0 Then
        Dim rotationAngle As Double = CadPanel.CursorCP.ReturnAngle
        Dim rect As RectangleF
        Dim startAngle, sweepAngle As Single
        ' The arc radius is a quarter of the diagonal; for a diagonal of 40, the arc radius is 10
        ' and the dot sits 10 units from the base point.
        legnth = diagLineLength * 0.25
        CadPanel.ToPCS(BasePoint, legnth, ReferenceAngle, rotationAngle, rect, startAngle, sweepAngle)
        ' The preview is skipped when the sweep returned by ToPCS is 0.5 or less in magnitude.
        If Math.Abs(sweepAngle) > 0.5 Then
          Dim baseVector As New Vector2d(Math.Cos(ReferenceAngle), Math.Sin(ReferenceAngle))
          Dim p0 As PointF = CadPanel.ToPCS(BasePoint)
          Dim p As PointF = CadPanel.ToPCS(BasePoint + baseVector * diagLineLength)
          g.DrawLine(CadPanel.CursorCP.TrackingPen, p0, p)
          g.DrawArc(CadPanel.CursorCP.TrackingPen, rect, startAngle, sweepAngle)
          p0 = CadPanel.ToPCS(Vector2d.InterpolatedPoint(BasePoint, trackingPoint, 0.25))
          g.DrawEllipse(CadPanel.CursorCP.TrackingPen, p0.X - 2.0F, p0.Y - 2.0F, 4.0F, 4.0F)
        End If
      End If
    End If
    MyBase.DrawTemp(g)
  End Sub

  ''' <summary>
  ''' "U" returns to FirstPoint by dropping the pending entity, the base and tracking points and the
  ''' validation handler, so the next entry starts a new cloud.
  ''' </summary>
  Protected Friend Overrides Sub HandleCharCommandInternal(ByVal cmd As Char)
    'Handles special case for some undo
    Select Case cmd
      Case "U"c
        'Accept an undo char to go back one.
        mode = ModeEnum.FirstPoint
        RemoveHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
        MyBase.PendingEntity = Nothing
        BasePoint = Nothing
        TrackingPoint = Nothing
        SetConsolePrompt("Select or enter first point: ")
    End Select

  End Sub

  Protected Friend Overrides Sub HandleEnteredData()
    Dim reason As String
    Select Case mode
      Case ModeEnum.FirstPoint
        ' The pending cloud holds five points: 0 is the base, 2 is the tracking point, 1 and 3 are
        ' corners computed in TrackingPoint_Validated, and 4 copies the base.
        MyBase.PendingEntity = New eCloud(CadPanel.CurrentEntityList)
        PendingEntity.Open()
        PendingEntity.GripsVisible = True

        TrackingPoint = CadPanel.CursorCP.ReturnLocation 'Set TrackingPoint before adding the Base Point
        BasePoint = CType(TrackingPoint.Clone, Vector2d)   'save the first point
        PendingEntity.AddPointRange(New Vector2d() {BasePoint, New Vector2d, TrackingPoint, New Vector2d, New Vector2d})
        'this handles adjustments to the pending entity when the tracking point is validated

        TrackingPoint_Validated(TrackingPoint, New EventArgs)

        ' From now on each validated tracking-point move reshapes the pending cloud.
        AddHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated

        mode = ModeEnum.SecondPoint

        SetConsolePrompt("Select or enter next point or enter U to undo or hold Shift key to change orientation angle (" & Units.GetFormattedString(angleInDegrees, "°", "#0.##") & "): ")

      Case ModeEnum.SecondPoint
        reason = ""
        Me.Suspend()
        ' Close fills reason; an entity that is not valid afterwards ends the command as Failed
        ' without being added.
        PendingEntity.Close(reason)
        If PendingEntity.IsValid Then
          CadPanel.CurrentEntityList.Open()
          PendingEntity.GripsVisible = False
          CadPanel.CurrentEntityList.Add(PendingEntity)
          CadPanel.CurrentEntityList.Close()
          EndTransaction(TransactorResultEnum.Successful, "cloud added.")
        Else
          EndTransaction(TransactorResultEnum.Failed, "canceled.")
        End If
    End Select
  End Sub

#End Region

#Region " EventHadlers "
  ''' <summary>
  ''' Recomputes the corners by projecting the diagonal onto each orientation axis. For example,
  ''' with base (0,0), tracking (4,3) and axes (1,0) and (0,1), point 1 becomes (4,0) and point 3
  ''' becomes (0,3).
  ''' </summary>
  Protected Overridable Sub TrackingPoint_Validated(sender As Object, e As EventArgs)
    Dim diagVec As Vector2d = TrackingPoint - BasePoint

    ' With Ctrl held, the base axis becomes the diagonal's direction and the side axis is (-y, x);
    ' a diagonal of (3,4) gives axes (0.6,0.8) and (-0.8,0.6) and an angle of about 53.13°.
    If My.Computer.Keyboard.CtrlKeyDown Then
      Vector2d.Assign(Vector2d.UnitVector(diagVec), baseOrientation)
      sideOrientation.SetValues(-baseOrientation(1), baseOrientation(0))
      angleInDegrees = Vector2d.Angle(baseOrientation) * 180 / Math.PI
      SetConsolePrompt("Select or enter next point or enter U to undo or enter orientation angle (" & Units.GetFormattedString(angleInDegrees, "°", "#0.##") & "): ")
    End If

    Dim basePT As Vector2d = PendingEntity(0)
    Dim endPt1 As Vector2d = PendingEntity(1)
    Dim otherPT As Vector2d = PendingEntity(2)
    Dim endPt2 As Vector2d = PendingEntity(3)
    Dim tmpPt As Vector2d = PendingEntity(4)

    ' Flip is True when the tracking point lies up-right or down-left of the base, and False
    ' otherwise; (4,3) from (0,0) gives True.
    If otherPT(0) > basePT(0) Then
      If otherPT(1) > basePT(1) Then
        PendingEntity.Flip = True
      Else
        PendingEntity.Flip = False
      End If
    Else
      If otherPT(1) > basePT(1) Then
        PendingEntity.Flip = False
      Else
        PendingEntity.Flip = True
      End If
    End If

    ' Each corner is written with CausesValidation turned off and then restored.
    endPt1.CausesValidation = False
    Vector2d.Assign(BasePoint + VectorBase.Dot(diagVec, baseOrientation) * baseOrientation, endPt1)
    endPt1.CausesValidation = True
    endPt2.CausesValidation = False
    Vector2d.Assign(BasePoint + VectorBase.Dot(diagVec, sideOrientation) * sideOrientation, endPt2)
    endPt2.CausesValidation = True
    ' Point 4 is kept equal to the base so the outline returns to its start.
    Vector2d.Assign(basePT, tmpPt)
  End Sub

#End Region

End Class

#End Region
#Region " tBreakline "
Public Class tBreakline
  Inherits tPolylineSpecial

#Region " ItCommand Variables and Properties "

  Private lCommands As String()
#End Region

#Region " ItClass Members "

  Public ReadOnly Overrides Property Commands As String()

    Get
      Return lCommands
    End Get
  End Property

  Public ReadOnly Overrides Property Icon As Bitmap
    Get
      Return My.Resources.Icon_Breakline
    End Get
  End Property

  Public ReadOnly Overrides Property TipText As String
    Get
      Return "Draw breakline."
    End Get
  End Property

#End Region

  Protected Overrides Function GetNewEntity(eLst As EntityList) As ePolylineSpecial
    Return New eBreakLine(eLst)
  End Function

  Protected Overrides Function GetStatusMessage() As String
    Return "Draw breakline: "
  End Function
  ''' <summary>
  ''' Suspends, makes the new polyline the only selection, and starts Trim with it; the command ends
  ''' only in Trim's callback.
  ''' </summary>
  Protected Overrides Function OnNewPLCreated() As Boolean
    Dim tTrm As tTrim = CType(CadPanel.GetCommandTransactor("Trim"), tTrim)
    Me.Suspend()
    ' Existing selections are cleared only when there are any.
    If CadPanel.SelectedEntityCount > 0 Then CadPanel.DeselectEntities(True)
    CadPanel.SelectEntities(New eEntity() {PLine}, True, Nothing, True, Nothing)
    tTrm.BeginTransaction(New TransactionArgs(Me, AddressOf Trim_TransactionEnded, Nothing))
    Return True
  End Function

#Region " ctors "
  Public Sub New(cp As CadPanel)
    MyBase.New(cp, "Breakline")
    ' Three console aliases start the breakline command.
    lCommands = {"Breakline", "cu", "brl"}
  End Sub

#End Region

  ''' <summary>
  ''' Ends as Successful whatever result Trim returned.
  ''' </summary>
  Private Sub Trim_TransactionEnded(args As TransactionArgs)
    EndTransaction(TransactorResultEnum.Successful, "breakline added.")
  End Sub

End Class
#End Region
#Region " tPipe "
Public Class tPipe
  Inherits tPolylineSpecial

#Region " ItCommand Variables and Properties "

  Private lCommands As String()
#End Region

#Region " ItClass Members "

  Public ReadOnly Overrides Property Commands As String()

    Get
      Return lCommands
    End Get
  End Property

  Public ReadOnly Overrides Property Icon As Bitmap
    Get
      Return My.Resources.Icon_Pipe
    End Get
  End Property

  Public ReadOnly Overrides Property TipText As String
    Get
      Return "Draw pipe."
    End Get
  End Property
#End Region

  ''' <summary>
  ''' Supplies an ePipe as the entity that the base polyline command builds; all other drawing
  ''' behaviour comes from tPolylineSpecial.
  ''' </summary>
  Protected Overrides Function GetNewEntity(eLst As EntityList) As ePolylineSpecial
    Return New ePipe(eLst)
  End Function

  Protected Overrides Function GetStatusMessage() As String
    Return "Draw pipee: "
  End Function

#Region " ctors "
  Public Sub New(cp As CadPanel)
    MyBase.New(cp, "Pipe")
    lCommands = {"Pipe", "pi"}
  End Sub

#End Region

End Class
#End Region
