' Runs object snapping for a CAD panel cursor. For a cursor point it offers the pending entity and
' nearby visible entities to their entity classes, which receive this object and read
' PointToConstrain, BasePoint, PickRadius and IntersectionArgs while SnapSets accumulate in a
' shared list. Flags select the live snap kinds, DefaultFlags is what they revert to, and Active
' switches everything. An intersection mode keeps one segment across calls. Stacking block
' references moves the query into and out of local coordinates, and one marker bitmap per snap
' kind is drawn at snapped points.
Imports System.Windows.Forms
Imports System.Drawing
Imports MainClassLibrary

Public Class SnapConstraint
   Friend Event ActiveStateChanged As EventHandler
   Private lActive As Boolean
   ''' <summary>
   ''' These are the eight user-selectable kinds. ExtendedIntersection is not among them, though it
   ''' has its own marker.
   ''' </summary>
   Private lAllFlags() As SnapFlagsEnum = New SnapFlagsEnum() {SnapFlagsEnum.Center, SnapFlagsEnum.Quadrant, _
                        SnapFlagsEnum.EndPoint, SnapFlagsEnum.Insertion, _
                        SnapFlagsEnum.Intersection, SnapFlagsEnum.Midpoint, _
                        SnapFlagsEnum.Nearest, SnapFlagsEnum.Perpendicular}
   Private cadPanel As CadPanel
   Private lCursor As CadPanelCursor
   Private lDefaultFlags As SnapFlagsEnum
   Private lFlags As SnapFlagsEnum
   ''' <summary>
   ''' One entry per named SnapFlagsEnum member matching lFlags, rebuilt by SetFlags.
   ''' ApplyConstraint returns False at once when it is empty.
   ''' </summary>
   Private lFlagsList As List(Of SnapFlagsEnum) = New List(Of SnapFlagsEnum)
   Private lHasSnapSets As Boolean
   Private lImageBasePoint As PointF
   Private lImages As New Dictionary(Of SnapFlagsEnum, Bitmap)
   Private lImageSize As Single = 19 '(in screen coordinates)
   Private lIntersectionArgs As New IntersectionArgs
   Private lIntersectionMode As Boolean
   Private lPen As New Pen(Color.DarkGoldenrod, 2)
   Private lPointToConstrain As Vector2d
   Private lSnapSets As New SnapSetList(Me)
   '
   Public Property Active() As Boolean
      Get
         Return lActive
      End Get

      Set
         ' Only a real change acts. Turning off clears snap sets and intersection data and reverts
         ' to DefaultFlags, and ActiveStateChanged fires once per change.
         If lActive = Value Then Return
         lActive = Value
         If lActive = False Then Me.ClearAll()
         RaiseEvent ActiveStateChanged(Me, New EventArgs)
      End Set
   End Property

   Friend ReadOnly Property AllFlags() As SnapFlagsEnum()
      Get
         Return lAllFlags
      End Get
   End Property

   Public ReadOnly Property CurrentSnapSet() As SnapSet
      Get
         ' Returns Nothing when the last pass found no snap sets, so callers need not check
         ' HasSnapSets first.
         If lHasSnapSets = True Then
            Return lSnapSets.CurrentSnapSet
         Else : Return Nothing
         End If
      End Get
   End Property

   Public ReadOnly Property Cursor() As CadPanelCursor
      Get
         Return lCursor
      End Get
   End Property

   Public Property DefaultFlags() As SnapFlagsEnum
      Get
         Return lDefaultFlags
      End Get

      Set
         ' A new default also becomes the current flag set and notifies the panel of a global
         ' setting change. An unchanged value returns early, so SetFlags(flags, True) with the
         ' current default raises no notification.
         If Value = lDefaultFlags Then Return
         lDefaultFlags = Value
         SetFlags(Value, False)
         cadPanel.OnGlobalSettingChanged(New ObjectChangedEventArgs(cadPanel, "CursorCP.SnapConstraint.DefaultFlags"))
      End Set
   End Property

   Public ReadOnly Property Flags() As SnapFlagsEnum
      Get
         Return lFlags
      End Get
   End Property

   Public ReadOnly Property FlagsList() As ReadOnlyList(Of SnapFlagsEnum)
      Get
         Return lFlagsList.ReadOnlyList
      End Get
   End Property

   Public ReadOnly Property IntersectionArgs() As IntersectionArgs
      Get
         Return lIntersectionArgs
      End Get
   End Property

   Public ReadOnly Property IntersectionMode() As Boolean
      Get
         Return lIntersectionMode
      End Get
   End Property

   Public ReadOnly Property IntersectionSnapSet() As SnapSet
      Get
         Return lIntersectionArgs.SnapSet
      End Get
   End Property

   Public ReadOnly Property HasSnapSets() As Boolean
      Get
         Return lHasSnapSets
      End Get
   End Property

   Default Friend ReadOnly Property Images(ByVal flg As SnapFlagsEnum) As Bitmap
      Get
         ' Unlike DrawImage, this returns Nothing for a kind that has no bitmap.
         If lImages.ContainsKey(flg) Then Return lImages.Item(flg)
         Return Nothing
      End Get
   End Property

   Public Property ImageSize() As Single
      Get
         Return lImageSize
      End Get

      Set
         lImageSize = Value
         Me.DrawImages()
      End Set
   End Property

   Public ReadOnly Property SnapSets() As SnapSetList
      Get
         Return lSnapSets
      End Get
   End Property

   Public Function ApplyConstraint(ByVal pointToConstrain As Vector2d,
                                   ByVal basePoint As Vector2d) As Boolean
      '
      'Begin by erasing any prior snap sets.
      '   
      If lActive = False Then Return False
      If lFlagsList.Count = 0 Then Return False
      '
      Me.ClearSnaps()
      ' Outside intersection mode, the segment stored by the previous call is dropped. Inside it,
      ' the segment survives so entity classes can intersect against it.
      If lIntersectionMode = False Then
         Me.ClearEIData()
      End If
      ' Candidates are gathered with the pick zone radius, while the snap tests below get the snap
      ' zone radius through PickRadius.
      Dim nearbyEntities As ReadOnlyList(Of eEntity) = cadPanel.CurrentEntityList.spacialIndex.GetNearbyEntities(pointToConstrain, cadPanel.CursorCP.PickZoneRadiusWCS, True)
      ' An empty neighbourhood ends the call only when there is no pending entity to snap to.
      ' Otherwise the pending entity alone can still produce snaps.
      If lCursor.PendingEntity Is Nothing OrElse lCursor.Transactor.SnapToPendingEntity = False Then
         If nearbyEntities.Count = 0 Then Return False
      End If
      '
      'Disallow 'Perpendicular' if, applicable.
      Dim disallowPerpendicular As Boolean
      ' With the tracking line suppressed and no base point mode, Perpendicular leaves the list
      ' for this pass only. It is re-added before the final return.
      If lCursor.Transactor.SuppressTrackingLine AndAlso lFlagsList.Contains(SnapFlagsEnum.Perpendicular) AndAlso
         lCursor.BasePointMode = CadPanelCursor.BasePointModeEnum.None Then
         lFlagsList.Remove(SnapFlagsEnum.Perpendicular)
         disallowPerpendicular = True
      End If
      '
      'Compute the nearest or intersection snap.
      lPointToConstrain = pointToConstrain
      lBasePoint = basePoint
      lPickRadius = cadPanel.CursorCP.SnapZoneRadiusWCS
      If lIntersectionMode = False Then lIntersectionArgs.Clear()
      '
      'Test PendingEntity, if pending entity and snap-to-pendingEntity.
      If lCursor.Transactor.SnapToPendingEntity = True AndAlso
                                  lCursor.PendingEntity IsNot Nothing Then
         Dim en As eEntity = lCursor.PendingEntity
         en.EntityClass.Snap(en, Me)
      End If
      If nearbyEntities IsNot Nothing Then
         For i As Integer = 0 To nearbyEntities.Count - 1
            Dim en As eEntity = nearbyEntities(i)
            ' Hidden entities never snap. Entities on locked layers snap only when the cursor's
            ' SnapIfLocked is set.
            If en.IsHidden = True Then Continue For
            If en.Layer.IsLocked = True AndAlso lCursor.SnapIfLocked = False Then Continue For
            en.EntityClass.Snap(en, Me)
         Next
      End If
      '
      If lSnapSets.Count > 0 Then
         ' HasSnapSets becomes True only here, after at least one set was added. ClearSnaps reset
         ' it at the top, so the return value reflects this call alone.
         Vector2d.Assign(lSnapSets.GetFirstSnapSet.SnappedPoint, pointToConstrain)
         lHasSnapSets = True
      End If
      If disallowPerpendicular Then lFlagsList.Add(SnapFlagsEnum.Perpendicular)
      Return lHasSnapSets
   End Function

   Public Function BeginEIMode() As Boolean
      ' Intersection mode can start only when IntersectionArgs already holds a segment. Otherwise
      ' nothing changes and False is returned.
      If lIntersectionArgs.SegmentType = IntersectionArgs.SegmentTypeEnum.None Then Return False
      lIntersectionMode = True
      Return True
   End Function

   Public Sub ClearAll()
      Me.ClearEIData()
      Me.ClearSnaps()
      Me.RevertToDefault()
   End Sub

   Public Sub ClearEIData()
      lIntersectionMode = False
      lIntersectionArgs.Clear()
   End Sub

   Public Sub ClearSnaps()
      lHasSnapSets = False
      lSnapSets.Clear()
   End Sub

   Public Sub DrawImage(ByVal g As Graphics, ByVal ss As SnapSet)
      Dim pt As PointF
      ' The snapped point is mapped to panel coordinates and shifted by half the image size on
      ' both axes, centering the marker. With size 19 the corner sits 9.5 pixels left and up.
      ' ss.SnapFlag must have a bitmap from DrawImages, or the dictionary lookup throws.
      Dim pt1 As PointF = cadPanel.ToPCS(ss.SnappedPoint)
      pt.X = pt1.X + lImageBasePoint.X
      pt.Y = pt1.Y + lImageBasePoint.Y
      g.DrawImage(lImages.Item(ss.SnapFlag), pt)
   End Sub

   Private Sub DrawImages()
      ' Each marker fills a square bitmap of side ImageSize, with its shape inset to 80% of the
      ' half size. With 19, halfSize is 9.5 and halfBoxSize is 7.6, so shapes span 1.9 to 17.1.
      Dim halfSize As Single = lImageSize / 2
      Dim halfBoxSize As Single = halfSize * 0.8
      Dim thisImage As Bitmap
      Dim yellowPen As Pen
      Dim panelGraphics As Graphics = cadPanel.CreateGraphics
      '
      lImages.Clear()
      '
      thisImage = New Bitmap(2 * halfSize, 2 * halfSize, panelGraphics)
      Using g As Graphics = Graphics.FromImage(thisImage)
         g.DrawEllipse(lPen, halfSize - halfBoxSize, halfSize - halfBoxSize, 2 * halfBoxSize, 2 * halfBoxSize)
      End Using
      lImages.Add(SnapFlagsEnum.Center, thisImage)
      '
      thisImage = New Bitmap(2 * halfSize, 2 * halfSize, panelGraphics)
      Using g As Graphics = Graphics.FromImage(thisImage)
         g.DrawEllipse(lPen, halfSize - halfBoxSize, halfSize - halfBoxSize, 2 * halfBoxSize, 2 * halfBoxSize)
         g.DrawLine(lPen, halfSize - halfBoxSize, halfSize, halfSize + halfBoxSize, halfSize)
         g.DrawLine(lPen, halfSize, halfSize - halfBoxSize, halfSize, halfSize + halfBoxSize)
      End Using
      lImages.Add(SnapFlagsEnum.Quadrant, thisImage)
      '
      thisImage = New Bitmap(2 * halfSize, 2 * halfSize, panelGraphics)
      Using g As Graphics = Graphics.FromImage(thisImage)
         g.DrawRectangle(lPen, halfSize - halfBoxSize, halfSize - halfBoxSize, 2 * halfBoxSize, 2 * halfBoxSize)
      End Using
      lImages.Add(SnapFlagsEnum.EndPoint, thisImage)
      '
      thisImage = New Bitmap(2 * halfSize, 2 * halfSize, panelGraphics)
      Using g As Graphics = Graphics.FromImage(thisImage)
         g.DrawRectangle(lPen, halfSize - halfBoxSize, halfSize - halfBoxSize, halfBoxSize, halfBoxSize)
         g.DrawRectangle(lPen, halfSize, halfSize, halfBoxSize, halfBoxSize)
      End Using
      lImages.Add(SnapFlagsEnum.Insertion, thisImage)
      '
      thisImage = New Bitmap(2 * halfSize, 2 * halfSize, panelGraphics)
      Using g As Graphics = Graphics.FromImage(thisImage)
         g.DrawLine(lPen, halfSize - halfBoxSize, halfSize - halfBoxSize, halfSize + halfBoxSize, halfSize + halfBoxSize)
         g.DrawLine(lPen, halfSize - halfBoxSize, halfSize + halfBoxSize, halfSize + halfBoxSize, halfSize - halfBoxSize)
      End Using
      lImages.Add(SnapFlagsEnum.Intersection, thisImage)
      '
      thisImage = New Bitmap(2 * halfSize, 2 * halfSize, panelGraphics)
      ' ExtendedIntersection repeats the Intersection cross with a cloned pen in another colour,
      ' leaving the shared lPen unchanged.
      yellowPen = lPen.Clone
      yellowPen.Color = Color.Red
      Using g As Graphics = Graphics.FromImage(thisImage)
         g.DrawLine(yellowPen, halfSize - halfBoxSize, halfSize - halfBoxSize, halfSize + halfBoxSize, halfSize + halfBoxSize)
         g.DrawLine(yellowPen, halfSize - halfBoxSize, halfSize + halfBoxSize, halfSize + halfBoxSize, halfSize - halfBoxSize)
      End Using
      lImages.Add(SnapFlagsEnum.ExtendedIntersection, thisImage)
      '
      thisImage = New Bitmap(2 * halfSize, 2 * halfSize, panelGraphics)
      Using g As Graphics = Graphics.FromImage(thisImage)
         g.DrawLine(lPen, halfSize - halfBoxSize, halfSize + halfBoxSize, halfSize + halfBoxSize, halfSize + halfBoxSize)
         g.DrawLine(lPen, halfSize + halfBoxSize, halfSize + halfBoxSize, halfSize, halfSize - halfBoxSize)
         g.DrawLine(lPen, halfSize, halfSize - halfBoxSize, halfSize - halfBoxSize, halfSize + halfBoxSize)
      End Using
      lImages.Add(SnapFlagsEnum.Midpoint, thisImage)
      '
      thisImage = New Bitmap(2 * halfSize, 2 * halfSize, panelGraphics)
      Using g As Graphics = Graphics.FromImage(thisImage)
         g.DrawLine(lPen, halfSize - halfBoxSize, halfSize - halfBoxSize, halfSize, halfSize)
         g.DrawLine(lPen, halfSize, halfSize, halfSize + halfBoxSize, halfSize - halfBoxSize)
         g.DrawLine(lPen, halfSize - halfBoxSize, halfSize + halfBoxSize, halfSize, halfSize)
         g.DrawLine(lPen, halfSize, halfSize, halfSize + halfBoxSize, halfSize + halfBoxSize)
         g.DrawLine(lPen, halfSize - halfBoxSize, halfSize - halfBoxSize, 2 * halfSize, halfSize - halfBoxSize)
         g.DrawLine(lPen, halfSize - halfBoxSize, halfSize + halfBoxSize, 2 * halfSize, halfSize + halfBoxSize)
      End Using
      lImages.Add(SnapFlagsEnum.Nearest, thisImage)
      '
      thisImage = New Bitmap(2 * halfSize, 2 * halfSize, panelGraphics)
      Using g As Graphics = Graphics.FromImage(thisImage)
         g.DrawLine(lPen, halfSize - halfBoxSize, halfSize - halfBoxSize, halfSize - halfBoxSize, halfSize + halfBoxSize)
         g.DrawLine(lPen, halfSize - halfBoxSize, halfSize + halfBoxSize, halfSize + halfBoxSize, halfSize + halfBoxSize)
         g.DrawRectangle(lPen, halfSize - halfBoxSize, halfSize, halfBoxSize, halfBoxSize)
      End Using
      lImages.Add(SnapFlagsEnum.Perpendicular, thisImage)
      panelGraphics.Dispose()
      '
      lImageBasePoint.X = -halfSize
      lImageBasePoint.Y = -halfSize
   End Sub

   Public Sub EndEIMode(ByVal pointToConstrain As Vector2d,
                        ByVal basePoint As Vector2d)
      ' Outside intersection mode this does nothing. Inside it, one last snap pass still sees the
      ' stored segment before the data is cleared.
      If lIntersectionMode = False Then Return
      Me.ApplyConstraint(pointToConstrain, basePoint)
      Me.ClearEIData()
   End Sub

   Public Function MoveNextSnapSet() As SnapSet
      If lHasSnapSets = True Then Return Me.SnapSets.GetNextSnapSet
      Return Nothing
   End Function

   Public Sub New(ByVal cp As CadPanel, ByVal cc As CadPanelCursor)
      cadPanel = cp
      lCursor = cc
      ' Markers are drawn before flags are set. SetFlags with True routes All through
      ' DefaultFlags, which can raise the panel notification during construction.
      Me.DrawImages()
      Me.SetFlags(SnapFlagsEnum.All, True)
   End Sub

   Public Sub RevertToDefault()
      Me.SetFlags(lDefaultFlags, True)
   End Sub

   Public Sub SetFlags(ByVal flags As SnapFlagsEnum,
                       ByVal setDefault As Boolean)
      Dim snapFlag As SnapFlagsEnum
      '
      lFlags = flags
      lFlagsList.Clear()
      ' Every named member sharing a bit with flags is listed, combined members included. For
      ' example, flags = Center Or EndPoint lists Center, EndPoint and any combined member
      ' containing either bit.
      For Each snapFlag In [Enum].GetValues(GetType(SnapFlagsEnum))
         If (snapFlag And flags) = 0 Then Continue For
         lFlagsList.Add(snapFlag)
      Next snapFlag
      ' setDefault goes through DefaultFlags, which repeats this rebuild with False and notifies
      ' the panel.
      If setDefault = True Then Me.DefaultFlags = flags
   End Sub

   Friend Sub ToggleActive()
      If Active = True Then
         Active = False
      Else : Active = True
      End If
   End Sub
   '
   Private lBasePoint As Vector2d
   ''' <summary>
   ''' Holds the block references entered during a snap pass, innermost last. Stack and Pop calls
   ''' must pair up so the query state returns to outer coordinates.
   ''' </summary>
   Private lBlockReferences As New List(Of IeBlockReference)
   Private lPickRadius As Double
   '
   Public ReadOnly Property BasePoint() As Vector2d
      Get
         Return lBasePoint
      End Get
   End Property

   Friend ReadOnly Property BlockReferences() As List(Of IeBlockReference)
      Get
         Return lBlockReferences
      End Get
   End Property

   Public ReadOnly Property PointToConstrain() As Vector2d
      Get
         Return lPointToConstrain
      End Get
   End Property

   Public ReadOnly Property PickRadius() As Double
      Get
         Return lPickRadius
      End Get
   End Property

   Friend Function PopBlockReference() As IeBlockReference
      ' Maps the query state back out of the block's local space, undoing StackBlockReference.
      Dim br As IeBlockReference = lBlockReferences.Pop
      Me.Transform(br.Transform, True)
      Return br
   End Function

   Friend Sub StackBlockReference(ByVal br As IeBlockReference)
      lBlockReferences.Add(br)
      ' Once the reference is recorded, the query moves into its local space, so entities inside
      ' the block are tested in local coordinates.
      Me.Transform(br.Transform, False)
   End Sub

   Private Sub Transform(ByVal t As TransformProvider, ByVal invert As Boolean)
      ' The base point may be Nothing and is guarded. PickRadius is converted too, so distance
      ' tests keep their meaning under scaling.
      lIntersectionArgs.Transform(t, invert)
      If invert = True Then
         If lBasePoint IsNot Nothing Then lBasePoint = TransformProvider.FromLocal(t, lBasePoint)
         lPointToConstrain = TransformProvider.FromLocal(t, lPointToConstrain)
         lPickRadius = TransformProvider.FromLocal(t, lPickRadius)
      Else
         If lBasePoint IsNot Nothing Then lBasePoint = TransformProvider.ToLocal(t, lBasePoint)
         lPointToConstrain = TransformProvider.ToLocal(t, lPointToConstrain)
         lPickRadius = TransformProvider.ToLocal(t, lPickRadius)
      End If
   End Sub

End Class
