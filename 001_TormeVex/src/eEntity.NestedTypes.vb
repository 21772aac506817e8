' Holds the helper types of eEntity. Entity transforms pair each selected parent grip with the
' child grip it drives, then run PreTransform, the matching Grip operation and PostTransform in
' that order. Validation wiring subscribes and unsubscribes an entity's Item_Validated handler on
' IValidation items, and small carrier types hold bounding boxes, draw-order sorting, tagged trim
' points, extendable segments and change-event data. The corner joiner gets a fillet segment from
' each picked entity through its class's IcFillet implementation, finds their intersection, uses
' DetermineReadInReverse to set which way each segment is read, and builds a new eShape or
' ePolyline from stub, corner and arc-grip points.
Option Explicit On
Option Strict On
Option Infer Off

Imports MainClassLibrary
Imports MainClassLibrary.VectorExtensions
Imports System.Drawing.Drawing2D
Partial Public MustInherit Class eEntity

#Region "Entity.Class"

#Region "Nested types"

  Partial Public MustInherit Class cEntity

    ''' <summary>
    ''' Get a list of parent/child grip pairs that can be used to transform 
    ''' a given entity and its children.
    ''' </summary>
    ''' <param name="selectedParentGrips">Parent grips that have been selected for a transform.</param>
    ''' <param name="child">Child entity.</param>
    ''' <returns>List (of KeyValuePair(Of Grip, Grip)).</returns>

    Public Shared Function GetGripPairs(ByVal selectedParentGrips As IList(Of Grip),
                                ByVal child As IeEntity) As List(Of KeyValuePair(Of Grip, Grip))

      Dim parentGrip As Grip
      Dim retList As New List(Of KeyValuePair(Of Grip, Grip))

      ' Pairs each selected parent grip with the child's grip at the same Index, so the child must
      ' have a grip at every selected index or the lookup throws; an empty selection gives an
      ' empty list.
      For Each parentGrip In selectedParentGrips
        retList.Add(New KeyValuePair(Of Grip, Grip)(parentGrip, child.Grips(parentGrip.Index)))
      Next

      Return retList
    End Function

    ''' <summary>
    ''' Get a list of parent/child grip pairs that are not constrained with one 
    ''' another in any way.
    ''' </summary>
    ''' <param name="parent">Parent entity.</param>
    ''' <param name="child">Child entity.</param>
    ''' <returns>List (of KeyValuePair(Of Grip, Grip)).</returns>

    Public Shared Function GetUnconstrainedGripPairs(ByVal parent As IeEntity,
                                             ByVal child As IeEntity) As List(Of KeyValuePair(Of Grip, Grip))

      ' Grips are matched by list position i, not by Grip.Index, so parent and child are expected
      ' to list their grips in the same order, with the child having at least as many; the
      ' empty-array argument just starts an empty list.
      Dim retList As New List(Of KeyValuePair(Of Grip, Grip))(New KeyValuePair(Of Grip, Grip)() {})
      Dim g As Grip
      Dim i As Integer

      With parent
        For i = 0 To .Grips.Count - 1
          g = .Grips(i)
          ' A grip qualifies when it is not linked, or when it is a LinkedGrip with no
          ' constraining grips; OrElse stops the cast from running on unlinked grips.
          If Not g.IsLinked OrElse DirectCast(g, LinkedGrip).ConstrainingGrips.Count = 0 Then
            retList.Add(New KeyValuePair(Of Grip, Grip)(g, child.Grips(i)))
          End If
        Next
      End With

      Return retList
    End Function

    ''' <summary>
    ''' Applies the same unconstrained test as GetUnconstrainedGripPairs to the child's own grips
    ''' and returns them unpaired, in grip order.
    ''' </summary>
    Public Shared Function GetUnconstrainedGrips(ByVal child As IeEntity) As List(Of Grip)

      Dim retList As New List(Of Grip)()
      Dim i As Integer

      With child
        For i = 0 To .Grips.Count - 1
          Dim childGrip As Grip
          childGrip = .Grips(i)
          If Not childGrip.IsLinked OrElse DirectCast(DirectCast(childGrip, Object), LinkedGrip).ConstrainingGrips.Count = 0 Then
            retList.Add(childGrip)
          End If
        Next
      End With

      Return retList
    End Function

    Public Overridable Sub Mirror(ByVal selectedParentGrips As IList(Of Grip),
                        ByVal child As IeEntity,
                        ByVal point0 As Vector2d,
                        ByVal point1 As Vector2d) Implements IcEntity.Mirror

      ' The transform is bracketed: PreTransform runs before the grips move and PostTransform
      ' after, each given the transform type, child and selection; Rotate, Scale and Translate
      ' keep the same order.
      PreTransform(TransformTypeEnum.Mirror, child, selectedParentGrips)
      Grip.Mirror(GetGripPairs(selectedParentGrips, child), point0, point1)
      PostTransform(TransformTypeEnum.Mirror, child, selectedParentGrips)
    End Sub

    Public Overridable Sub Rotate(ByVal selectedParentGrips As IList(Of Grip),
                        ByVal child As IeEntity,
                        ByVal centerPoint As Vector2d,
                        ByVal angle As Double) Implements IcEntity.Rotate

      PreTransform(TransformTypeEnum.Rotate, child, selectedParentGrips)
      Grip.Rotate(GetGripPairs(selectedParentGrips, child), centerPoint, angle, True)
      PostTransform(TransformTypeEnum.Rotate, child, selectedParentGrips)
    End Sub

    Public Overridable Sub Scale(ByVal selectedParentGrips As IList(Of Grip),
                           ByVal child As IeEntity,
                           ByVal basePoint As Vector2d,
                           ByVal scaleFactor As Double) Implements IcEntity.Scale

      PreTransform(TransformTypeEnum.Scale, child, selectedParentGrips)
      Grip.Scale(GetGripPairs(selectedParentGrips, child), basePoint, scaleFactor)
      PostTransform(TransformTypeEnum.Scale, child, selectedParentGrips)
    End Sub

    Public Overridable Sub Translate(ByVal selectedParentGrips As IList(Of Grip),
                           ByVal child As IeEntity,
                           ByVal v As Vector2d) Implements IcEntity.Translate

      PreTransform(TransformTypeEnum.Translate, child, selectedParentGrips)
      Grip.Translate(GetGripPairs(selectedParentGrips, child), v)
      PostTransform(TransformTypeEnum.Translate, child, selectedParentGrips)
    End Sub

    Public Overridable Sub AddValidationHandlers(ByVal e As eEntity, ByVal item As IValidation)

      ' Calling this twice for the same entity and item subscribes twice, and each subscription
      ' then needs its own RemoveValidationHandlers call.
      AddHandler item.Validated, AddressOf e.Item_Validated
    End Sub

    Public Overridable Sub AddValidationHandlers(ByVal e As eEntity, ByVal items As IEnumerable)

      ' The typed loop variable casts each element, so every element must implement IValidation or
      ' an InvalidCastException is thrown.
      For Each item As IValidation In items
        AddValidationHandlers(e, item)
      Next
    End Sub

    Public Overridable Sub RemoveValidationHandlers(ByVal e As eEntity,
                                                    ByVal item As IValidation)
      ' RemoveHandler matches on target and method, so the eEntity passed here must be the same
      ' instance that was given to AddValidationHandlers.
      RemoveHandler item.Validated, AddressOf e.Item_Validated
    End Sub

    Public Overridable Sub RemoveValidationHandlers(ByVal e As eEntity, ByVal items As IEnumerable)

      For Each item As IValidation In items
        RemoveValidationHandlers(e, item)
      Next
    End Sub

  End Class

#End Region

#End Region

#Region "Entity"

#Region "Nested types"

  ''' <summary>
  ''' Bounding box that also keeps the entity it was built for, so code holding only the box can get
  ''' back to that entity.
  ''' </summary>
  Public Class EntityBoundingBox
    Inherits BoundingBox

    Private lEntity As eEntity

    Public ReadOnly Property Entity As eEntity
      Get
        Return lEntity
      End Get
    End Property

    Public Sub New(ByVal e As eEntity)

      MyBase.New()
      lEntity = e
    End Sub
  End Class

  ''' <summary>
  ''' Implements IComparer to provide a method for sorting Entities in 
  ''' List(Of eEntity) using the DrawOrder property.
  ''' </summary>

  Public Class DrawOrderComparerClass
    Implements IComparer(Of eEntity)

    ''' <summary>
    ''' Friend constructor: only code in this assembly can create the comparer.
    ''' </summary>
    Friend Sub New()
    End Sub

    Public Function Compare(ByVal x As eEntity, ByVal y As eEntity) As Integer _
    Implements IComparer(Of eEntity).Compare

      ' Sorts in ascending DrawOrderIndex order. For example, indices 5 and 2 give a positive
      ' result, so the entity with 2 comes first; a Nothing entity throws on property access.
      Return CInt(x.DrawOrderIndex.CompareTo(y.DrawOrderIndex))
    End Function
  End Class

  ''' <summary>
  ''' Point used during trimming, tagged with whether it came from a boundary or from the selection;
  ''' because it is a Vector2d it can be stored in the same List(Of Vector2d) as plain points.
  ''' </summary>
  Protected Class TrimControlPoint
    Inherits Vector2d

    ''' <summary>
    ''' Numbering starts at 1, so 0 is not a named code; the private constructor always sets one of
    ''' the two values.
    ''' </summary>
    Public Enum CodeEnum
      Boundary = 1
      Selection
    End Enum

    Private lCode As CodeEnum

    Public ReadOnly Property Code As CodeEnum
      Get
        Return lCode
      End Get
    End Property

    ''' <summary>
    ''' list is typed as List(Of Vector2d), so tagged and untagged points can share a single list.
    ''' </summary>
    Public Shared Sub AddNewToList(ByVal point As Vector2d,
                                   ByVal code As CodeEnum,
                                   ByRef list As List(Of Vector2d))
      list.Add(New TrimControlPoint(point, code))
    End Sub

    Public Shared Sub AddNewToList(ByVal points As IEnumerable(Of Vector2d),
                                   ByVal code As CodeEnum,
                                   ByRef list As List(Of Vector2d))
      For Each point As Vector2d In points
        list.Add(New TrimControlPoint(point, code))
      Next
    End Sub

    ''' <summary>
    ''' Private, so instances come only from AddNewToList; the coordinates are set from point
    ''' through Vector2d.Assign, and Code cannot change afterwards.
    ''' </summary>
    Private Sub New(ByVal point As Vector2d, ByVal code As CodeEnum)
      Vector2d.Assign(point, Me)
      lCode = code
    End Sub

  End Class

  ''' <summary>
  ''' A line or arc piece of an entity, with its end points and a rule for how it may be extended;
  ''' the private constructor forces creation through NewArcSegment or NewLineSegment.
  ''' </summary>
  Public Class ExtentableSegment

    Private lArcData As ArcData
    Private lEntity As eEntity

    Public Enum ExtendAllowedEnum
      OneWay = 0
      BothWays
      OneWayBySelector
    End Enum

    Private lExtendAllowed As ExtendAllowedEnum

    ''' <summary>
    ''' Both fields start as new vectors, but the factories replace them with the caller's objects
    ''' and Clear sets them to Nothing.
    ''' </summary>
    Private lFromPoint As New Vector2d()

    Private lToPoint As New Vector2d()

    Public Enum TypeEnum
      None
      Line
      Arc
    End Enum

    Private lSegmentType As TypeEnum

    Public ReadOnly Property ArcData As ArcData
      Get
        Return lArcData
      End Get
    End Property

    Public Property Entity As eEntity
      Get
        Return lEntity
      End Get
      Set(value As eEntity)
        lEntity = value
      End Set
    End Property

    Public ReadOnly Property ExtendAllowed() As ExtendAllowedEnum
      Get
        Return lExtendAllowed
      End Get
    End Property

    Public ReadOnly Property FromPoint() As Vector2d
      Get
        Return lFromPoint
      End Get
    End Property

    Public ReadOnly Property ToPoint() As Vector2d
      Get
        Return lToPoint
      End Get
    End Property

    Public ReadOnly Property SegmentType() As TypeEnum
      Get
        Return lSegmentType
      End Get
    End Property

    ''' <summary>
    ''' After Clear, FromPoint, ToPoint and ArcData are Nothing, so callers must check SegmentType
    ''' before using them; Entity and ExtendAllowed keep their values.
    ''' </summary>
    Public Overridable Sub Clear()

      lSegmentType = TypeEnum.None
      lFromPoint = Nothing
      lToPoint = Nothing
      lArcData = Nothing
    End Sub

    Public Shared Function NewArcSegment(ByVal entity As eEntity,
                                         ByVal point0 As Vector2d,
                                         ByVal grip As Vector2d,
                                         ByVal point1 As Vector2d,
                                         ByVal extendAllowed As ExtendAllowedEnum) As ExtentableSegment

      ' The arc passes through point0, grip and point1 via ArcData.SetPoints. Vector2d is a class,
      ' so FromPoint and ToPoint refer to the caller's own point0 and point1 objects, and later
      ' changes to those objects show through here.
      Dim a As New ExtentableSegment
      With a
        .lEntity = entity
        .lSegmentType = TypeEnum.Arc
        .lArcData = New ArcData()
        .lArcData.SetPoints(point0, grip, point1)
        .lFromPoint = point0
        .lToPoint = point1
        .lExtendAllowed = extendAllowed
      End With

      Return a
    End Function

    Public Shared Function NewLineSegment(ByVal entity As eEntity,
                                          ByVal fromPoint As Vector2d,
                                          ByVal toPoint As Vector2d,
                                          ByVal extendAllowed As ExtendAllowedEnum) As ExtentableSegment

      ' Line segments leave ArcData as Nothing; only arc segments fill it.
      Dim a As New ExtentableSegment
      With a
        .lEntity = entity
        .lSegmentType = TypeEnum.Line
        .lFromPoint = fromPoint
        .lToPoint = toPoint
        .lExtendAllowed = extendAllowed
      End With

      Return a
    End Function

    Private Sub New()
    End Sub

  End Class

  ''' <summary>
  ''' Event data carrying an old and a new EntityList, read back through OldList and NewList.
  ''' </summary>
  Public Class EntityListChangedEventArgs
    Inherits EventArgs

    Private lNewSpace As EntityList
    Private lOldSpace As EntityList

    Public ReadOnly Property OldList() As EntityList
      Get
        Return lOldSpace
      End Get
    End Property

    Public ReadOnly Property NewList() As EntityList
      Get
        Return lNewSpace
      End Get
    End Property

    Public Sub New(ByVal oldList As EntityList, ByVal newList As EntityList)

      MyBase.New()
      lOldSpace = oldList
      lNewSpace = newList
    End Sub

  End Class

  ''' <summary>
  ''' Event data giving handlers the handle and entity list that were held before the change.
  ''' </summary>
  Public Class HandleChangedEventArgs
    Inherits EventArgs

    Private lOldHandle As Long
    Private lOldEntityList As EntityList

    Public ReadOnly Property OldEntityList As EntityList
      Get
        Return lOldEntityList
      End Get
    End Property

    Public ReadOnly Property OldHandle As Long
      Get
        Return lOldHandle
      End Get
    End Property

    Public Sub New(ByVal oldEntityList As EntityList, ByVal oldHandle As Long)

      MyBase.New()

      lOldEntityList = oldEntityList
      lOldHandle = oldHandle
    End Sub
  End Class

  Partial Public Class CornerJoinerClass

    Public Sub New()
    End Sub


    ' e1   s0  |  s1  e0
    '          | 
    '     ----
    '     |
    '     |

    Private Function ClosesEntity(ByVal s0 As Segment, ByVal s1 As Segment) As Boolean

      ' The result closes only when both segments belong to the same entity. If s0 is read forward
      ' and s1 in reverse, it closes when s0's index is higher; otherwise it closes when s0's
      ' index is lower. E.g. s0 index 3 forward with s1 index 1 reversed gives True; indices 1 and
      ' 3, both forward, also give True; s0 index 1 forward with s1 index 3 reversed gives False.
      If Not s0.Entity Is s1.Entity Then
        Return False
      End If

      If Not s0.ReadInReverse AndAlso s1.ReadInReverse Then
        If s0.SegmentIndex > s1.SegmentIndex Then
          Return True
        Else
          Return False
        End If
      Else
        If s0.SegmentIndex < s1.SegmentIndex Then
          Return True
        Else
          Return False
        End If
      End If
    End Function

    ''' <summary>
    ''' Each entity's class must implement IcFillet and return a segment at its selection point
    ''' within selectionRadius. The pair is then checked against the class's self/other rules and
    ''' handed to the segment overload, which builds retEntity. On any failure, msg explains why and
    ''' False is returned.
    ''' </summary>
    Public Overridable Function CornerJoin(ByVal e0 As eEntity,
                                           ByVal selectionPoint0 As Vector2d,
                                           ByVal e1 As eEntity,
                                           ByVal selectionPoint1 As Vector2d,
                                           ByVal selectionRadius As Double,
                                           ByVal softeningDistance As Double,
                                           ByVal cornerType As CornerTypeEnum,
                                           ByRef retEntity As eEntity,
                                           ByRef msg As String) As Boolean


      ' Upper bound 1 means two elements, one segment per picked entity, filled ByRef by
      ' GetFilletSegment.
      Dim segments(1) As Segment
      Dim segmentType As Type

      ' """"""""""""""""""""""""""""""""""""""""""""""""""
      ' first we get fillet segements at the selection points

      Dim entities() As eEntity = {e0, e1}
      Dim selectionPoints() As Vector2d = {selectionPoint0, selectionPoint1}

      Dim ecfi As IcFillet ' class (implementing) interface variable
      Dim e As eEntity
      Dim i As Integer

      For i = 0 To 1
        e = entities(i)
        segmentType = e.EntityClass.GetType
        ' IsAssignableFrom checks the runtime type of the entity class, so the CType below cannot
        ' fail.
        If GetType(IcFillet).IsAssignableFrom(segmentType) Then
          ecfi = CType(e.EntityClass, IcFillet)
        Else
          msg = "fillet method not defined for type '" & segmentType.ToString & "'"
          Return False
        End If
        If Not ecfi.GetFilletSegment(e, selectionPoints(i), selectionRadius, segments(i)) Then
          msg = "entity (type " & segmentType.ToString & ") " &
                "not selected at point " & CStr(selectionPoints(i).ToString("auto"))
          Return False
        End If
      Next

      ' """"""""""""""""""""""""""""""""""""""""""""""""""
      ' then confirm that the segments are candidates for a fillet
      e = segments(0).Entity
      ' The CanFilletWithItself and CanFilletWithOthers rules below are read from the first
      ' segment's entity class only.
      ecfi = CType(e.EntityClass, IcFillet)
      segmentType = e.EntityClass.GetType

      If segments(0).Entity Is segments(1).Entity Then
        If Not ecfi.CanFilletWithItself Then
          msg = "cannot fillet entity (type " & segmentType.ToString & ") " &
                "with iteself."
          Return False
        End If
        ' make sure the segements are not the same one
        If segments(0).SegmentIndex = segments(1).SegmentIndex Then
          msg = "cannot fillet a segment with iteself."
          Return False
        End If
      Else
        If Not ecfi.CanFilletWithOthers Then
          msg = "cannot fillet entity (type " & segmentType.ToString & ") " &
                "with anything but iteself."
          Return False
        End If
      End If

      Return CornerJoin(segments(0), segments(1),
                        softeningDistance, cornerType, retEntity, msg)
    End Function

    ''' <summary>
    ''' Trims or extends two distinct lines so they meet where their infinite extensions cross,
    ''' keeping each line's part on the selected side. Both lines are cloned first so that a failed
    ''' validation can restore them.
    ''' </summary>
    Public Overridable Function CornerJoin(ByVal e0 As eLine,
                                           ByVal selectionPoint0 As Vector2d,
                                           ByVal e1 As eLine,
                                           ByVal selectionPoint1 As Vector2d,
                                           ByVal selectionRadius As Double,
                                           ByRef msg As String) As Boolean

      Dim c As eLine.cLine = CType(e0.EntityClass, eLine.cLine)

      If e0 Is e1 Then
        msg = "cannot fillet a line with iteself."
        Return False
      End If

      Dim s0 As BoundarySegment
      Dim s1 As BoundarySegment
      ' OnSegmentOptionEnum.Extend lets Intersect find a meeting point beyond either line's ends;
      ' without it, lines that fall short of each other could not be extended.
      s0 = BoundarySegment.NewLineSegment(e0, e0.Point0, e0.Point1, OnSegmentOptionEnum.Extend)
      s1 = BoundarySegment.NewLineSegment(e1, e1.Point0, e1.Point1, OnSegmentOptionEnum.Extend)

      Dim ips As Vector2d()
      ips = Nothing

      Dim e0Clone As eLine
      Dim e1Clone As eLine
      Dim ip As Vector2d

      e0Clone = CType(e0.Clone, eLine)
      e1Clone = CType(e1.Clone, eLine)

      If BoundarySegment.Intersect(s0, s1, ips) Then

        ' one point intersection

        e0.lEntityList.Open()
        ip = ips(0)

        e0.Open()
        ' If the selection lies on the stretch from Point1 to ip, within the pick radius widened
        ' by half the line's thickness, Point0 moves to ip; otherwise Point1 does. E.g. line
        ' (0,0)-(10,0), ip (4,0), pick (8,0): the pick lies between (10,0) and (4,0), so the line
        ' becomes (4,0)-(10,0). With ip (15,0) and pick (5,0) the test fails, and the line becomes
        ' (0,0)-(15,0).
        If Vector2d.OnSegment(selectionPoint0, e0.Point1, ip, selectionRadius + e0.Thickness / 2) Then
          Vector2d.Assign(ip, e0.Point0)
        Else
          Vector2d.Assign(ip, e0.Point1)
        End If
        e1.Open()
        If Vector2d.OnSegment(selectionPoint1, e1.Point1, ip, selectionRadius + e1.Thickness / 2) Then
          Vector2d.Assign(ip, e1.Point0)
        Else
          Vector2d.Assign(ip, e1.Point1)
        End If

        Dim ok As Boolean = True

        ' If e0 fails validation, both lines are restored from their clones. If e0 passes but e1
        ' fails, msg takes e1's validation message and only e1 is restored. Both lines are closed
        ' only when both pass.
        If Not e0.CheckIfValid(msg) Then
          ok = False
          eEntity.AssignAndCloseIfValid(e0Clone, e0)
        End If
        If ok Then
          If e1.CheckIfValid(msg) Then
            e0.Close(msg)
            e1.Close(msg)
          Else
            ok = False
            msg = e1.lValidationMessage
            AssignAndCloseIfValid(e1Clone, e1)
          End If
        Else
          AssignAndCloseIfValid(e1Clone, e1)
        End If

        Return ok

      Else
        msg = "no intersection."
        Return False
      End If
    End Function

    ''' <summary>
    ''' Finds the corner point, orients both segments toward it, then collects points and arc grips
    ''' into a closed eShape or an open ePolyline that takes properties from s0's entity via
    ''' AssignPartial. retEntity is set before Close, so it holds the new shape even when Close
    ''' reports failure.
    ''' </summary>
    Protected Overridable Function CornerJoin(ByVal s0 As Segment,
                                              ByVal s1 As Segment,
                                              ByVal softeningDistance As Double,
                                              ByVal cornerType As CornerTypeEnum,
                                              ByRef retEntity As eEntity,
                                              ByRef msg As String) As Boolean

      Dim intersections() As Vector2d = Nothing

      ' Any result other than a single intersection kind of Point ends the join here.
      If Segment.GetIntersections(s0, s1, intersections) <> IntersectionResult.Point Then
        msg = "No intersection between segments."
        Return False
      End If

      Dim ip As Vector2d
      Dim shortestDistance As Double
      Dim shortestIntersectdex As Integer
      Dim intersectionIndex As Integer

      If intersections.Length = 1 Then
        ip = intersections(0)
      Else
        ' With several intersections, the one with the smallest summed distance to the two
        ' segments' PointOnSegment is used. E.g. sums 3+4=7 and 1+2=3 pick the second; on a tie
        ' the earlier index is kept, since only a strictly smaller sum replaces it.
        For intersectionIndex = 0 To intersections.Length - 1
          Dim lengthSum As Double =
            Vector2d.Distance(intersections(intersectionIndex), s0.PointOnSegment) +
            Vector2d.Distance(intersections(intersectionIndex), s1.PointOnSegment)
          If intersectionIndex = 0 OrElse lengthSum < shortestDistance Then
            shortestDistance = lengthSum
            shortestIntersectdex = intersectionIndex
          End If
        Next
        ip = intersections(shortestIntersectdex)
      End If


      ' set ReadInReverse in both segments

      DetermineReadInReverse(s0, s1, ip)

      ' Two segments of one entity must be read in opposite directions; equal flags refuse the
      ' join.
      If s0.Entity Is s1.Entity Then
        If s0.ReadInReverse = s1.ReadInReverse Then
          msg = "Fillet not possible."
          Return False
        End If
      End If


      Dim points As New List(Of Vector2d)(New Vector2d() {})
      Dim arcPoints As New List(Of Vector2d)(New Vector2d() {})

      Dim dummyPoints As New List(Of Vector2d)(New Vector2d() {})
      Dim dummyArcPoints As New List(Of Vector2d)(New Vector2d() {})

      ' Closed result: s0's stub is taken up to s1's index, with its points in dummyPoints. The
      ' outline then starts with the corner points from GetSoftPoints, followed by s1's arc grip
      ' if any, the stub points, and s0's arc grip if any.
      If ClosesEntity(s0, s1) Then

        ' CLOSED SHAPE

        ' get the first point (point0) and arc grip
        ' this is the first line if s1 is an arc

        Dim ecfi0 As IcFillet = CType(s0.Entity.EntityClass, IcFillet)
        ecfi0.GetFilletStub(s0, s1.SegmentIndex, dummyPoints, arcPoints)
        If Not GetSoftPoints(s0, s1, softeningDistance, cornerType, ip, points, arcPoints, msg) Then
          Return False
        End If

        ' get the last points and arc grip
        If s1.SegmentType = Segment.TypeEnum.Arc Then GetArcGrip(s1.ArcData, ip, points, arcPoints)
        points.AddRange(dummyPoints)

        ' get the arc grip if s0 is an arc

        If s0.SegmentType = Segment.TypeEnum.Arc Then GetArcGrip(s0.ArcData, ip, points, arcPoints)

        ' create the shape and add the arc segements, if any

        Dim shape As New eShape(s0.Entity.EntityList)

        shape.Open()

        ' AssignPartial copies from s0's entity into the new shape before the points are added;
        ' every collected arc grip point is then passed to SetArcSegment, and Close decides the
        ' result.
        eEntity.AssignPartial(s0.Entity, shape)
        shape.AddPointRange(points)
        For Each p As Vector2d In arcPoints
          shape.EntityClass.SetArcSegment(shape, p, msg)
        Next

        retEntity = shape

        Return shape.Close(msg)

      Else

        ' OPEN SHAPE

        ' get all segments from start segment up to, but not including s1
        ' this is all lines except for the last one and arc grips as well

        Dim ecfi0 As IcFillet = CType(s0.Entity.EntityClass, IcFillet)
        ' Open result: s0's stub goes into dummyPoints and s1's stub into dummyArcPoints, and both
        ' add to arcPoints. The polyline is laid out as s0's stub, s0's arc grip, the corner
        ' points, s1's arc grip, and s1's stub in reverse.
        ecfi0.GetFilletStub(s0, -1, dummyPoints, arcPoints)

        ' do all the segments from end segment up back to s0 (with s1 first)
        Dim ecfi1 As IcFillet = CType(s1.Entity.EntityClass, IcFillet)
        ecfi1.GetFilletStub(s1, -1, dummyArcPoints, arcPoints)

        ' get the first point (point0) and arc grip
        ' this is the first line if s1 is an arc

        points.AddRange(dummyPoints)

        If s0.SegmentType = Segment.TypeEnum.Arc Then GetArcGrip(s0.ArcData, ip, points, arcPoints)

        If Not GetSoftPoints(s0, s1, softeningDistance, cornerType, ip, points, arcPoints, msg) Then
          Return False
        End If

        ' get the last points and arc grip
        If s1.SegmentType = Segment.TypeEnum.Arc Then GetArcGrip(s1.ArcData, ip, points, arcPoints)

        ' now go back to s0 and reverse the points

        For i As Integer = dummyArcPoints.Count - 1 To 0 Step -1
          points.Add(dummyArcPoints(i))
        Next

        ' create the shape and add the arc segements, if any
        Dim shape As New ePolyline(s0.Entity.EntityList)

        shape.Open()

        eEntity.AssignPartial(s0.Entity, shape)
        shape.AddPointRange(points)
        For Each p As Vector2d In arcPoints
          shape.EntityClass.SetArcSegment(shape, p, msg)
        Next

        retEntity = shape
        Return shape.Close(msg)

      End If
    End Function

    ''' <summary>
    ''' Sets ReadInReverse on each segment by comparing the corner ip with the segment's
    ''' PointOnSegment; when PointOnSegment is Nothing, ip is used in its place.
    ''' </summary>
    Private Sub DetermineReadInReverse(ByVal s0 As Segment, ByVal s1 As Segment, ByVal ip As Vector2d)

      Dim s As Segment
      Dim lineIntersect As Vector2d
      Dim fromPointAngle As Double
      Dim toPointAngle As Double

      For Each s In {s0, s1}

        If s.PointOnSegment Is Nothing Then
          lineIntersect = ip
        Else
          lineIntersect = s.PointOnSegment
        End If

        If s.SegmentType = Segment.TypeEnum.Line Then

          ' Line case with no separate point, or with ip off the finite line: reverse when ToPoint
          ' is farther from ip than FromPoint (the Angle variables hold distances here). E.g. From
          ' (0,0), To (10,0), ip (12,0): 2 is not greater than 12, so forward; with ip (-2,0), 12
          ' > 2, so reversed.
          If ip Is lineIntersect OrElse
              Not Vector2d.OnSegment(ip, s.FromPoint, s.ToPoint) Then
            fromPointAngle = Vector2d.Distance(s.FromPoint, ip)
            toPointAngle = Vector2d.Distance(s.ToPoint, ip)
            s.ReadInReverse = toPointAngle > fromPointAngle
          Else
            ' ip lies on the line and a separate point exists: reverse when that point is farther
            ' from FromPoint than ip is. E.g. From (0,0), To (10,0), ip (4,0), point (8,0): 8 > 4,
            ' so reversed.
            fromPointAngle = Vector2d.Distance(s.FromPoint, lineIntersect)
            toPointAngle = Vector2d.Distance(s.FromPoint, ip)
            s.ReadInReverse = fromPointAngle > toPointAngle
          End If
        Else

          With s.ArcData

            ' Arc case with a separate point and ip on the arc: compare the absolute angles from
            ' Point0 and from Point1 to ip about the centre, and reverse when ip is angularly
            ' nearer Point0.
            If ip IsNot lineIntersect AndAlso
                Vector2d.OnArc(ip, .Center, .Radius, .StartAngle,
                               .SweepAngle, False) Then

              ' ip is on the arc - use intersection point (ip0) 
              Dim v0 As Vector2d = .Point0 - .Center
              Dim v As Vector2d
              v = ip - .Center
              fromPointAngle = Math.Abs(Vector2d.Angle(v0, v))
              v0 = .Point1 - .Center
              toPointAngle = Math.Abs(Vector2d.Angle(v0, v))
              s.ReadInReverse = fromPointAngle < toPointAngle

            Else

              ' Otherwise, measure directed angles in the sweep's direction from Point0 to the
              ' separate point and from Point0 to ip; the comparison that decides reversal flips
              ' with the sign of SweepAngle.
              Dim v0 As Vector2d = .Point0 - .Center
              Dim v As Vector2d = lineIntersect - .Center
              fromPointAngle =
                Vector2d.Angle(v0, v, .SweepAngle > 0)
              v = ip - .Center
              toPointAngle =
                Vector2d.Angle(v0, v, .SweepAngle > 0)
              If .SweepAngle > 0 Then
                s.ReadInReverse = fromPointAngle > toPointAngle
              Else
                s.ReadInReverse = fromPointAngle < toPointAngle
              End If
            End If

            ' The arc itself is reversed by swapping its end points in ArcData, so later reads of
            ' Point0 and Point1, including those in GetArcGrip, see the reversed arc.
            If s.ReadInReverse Then .SetPoints(.Point1, .Grip, .Point0)

          End With

        End If

      Next

    End Sub

    ''' <summary>
    ''' Puts a grip on the arc a tenth of the way, by angle, from Point0 toward the intersection,
    ''' measured in the sweep's direction. E.g. an angle of 1.0 to the intersection gives Point0
    ''' rotated by 0.1 about the centre. The same object is added to both lists.
    ''' </summary>
    Private Sub GetArcGrip(ByVal segmentArcData As ArcData,
                           ByVal intersectionPoint As Vector2d,
                           ByRef points As List(Of Vector2d),
                           ByRef arcGrips As List(Of Vector2d))

      Dim angle As Double
      Dim v0 As Vector2d = segmentArcData.Point0 - segmentArcData.Center
      Dim v As Vector2d = intersectionPoint - segmentArcData.Center
      angle = Vector2d.Angle(v0, v, segmentArcData.SweepAngle > 0)
      v = Vector2d.GetRotated(segmentArcData.Point0, segmentArcData.Center, angle / 10)

      points.Add(v)
      arcGrips.Add(v)
    End Sub

    ''' <summary>
    ''' Fillets every joint of a chain of consecutive segments, taking each joint at s0.ToPoint, and
    ''' appends the resulting points and arc grips. inputSegments needs at least one element; with
    ''' exactly one, only its arc grip, if any, is added.
    ''' </summary>
    Public Sub GetFilletedSegments(ByVal inputSegments As List(Of Segment),
                                    ByVal filletRadius As Double,
                                    ByRef points As List(Of Vector2d),
                                    ByRef arcGrips As List(Of Vector2d))

      Dim i As Integer
      Dim ip As Vector2d
      Dim msg As String = ""

      Dim s0 As Segment = inputSegments(0)
      ip = s0.ToPoint

      ' The first segment's arc grip is added here, which is why the loop skips it at i = 0.
      If s0.SegmentType = Segment.TypeEnum.Arc Then
        GetArcGrip(s0.ArcData, ip, points, arcGrips)
      End If

      For i = 0 To inputSegments.Count - 2
        s0 = inputSegments(i)
        Dim s1 As Segment = inputSegments(i + 1)
        ip = s0.ToPoint

        ' Each inner segment is oriented twice, once as s1 and again as s0 on the next pass;
        ' DetermineReadInReverse may swap an arc's end points each time.
        DetermineReadInReverse(s0, s1, ip)

        If i > 0 AndAlso s0.SegmentType = Segment.TypeEnum.Arc Then
          GetArcGrip(s0.ArcData, ip, points, arcGrips)
        End If

        ' When a joint cannot be filleted, the sharp corner is kept as a clone of ip, and the
        ' failure message is discarded.
        If Not GetSoftPoints(s0, s1, filletRadius, CornerTypeEnum.Fillet,
                            ip, points, arcGrips, msg) Then
          points.Add(ip.Clone)
        End If

        ' An inner arc's grip is added on the next pass as s0, so only the last segment's is added here.
        If s1.SegmentType = Segment.TypeEnum.Arc AndAlso i = inputSegments.Count - 2 Then GetArcGrip(s1.ArcData, ip, points, arcGrips)
      Next

    End Sub

  End Class

#End Region

#End Region

End Class
