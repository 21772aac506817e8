' Merges arcs, lines, polylines and splines whose endpoints meet into a single point-list entity.
' The list-level Join keeps pairing entities until no pair will merge. The type-dispatching Join
' chooses a pairwise overload from the runtime types of both entities. Each pairwise overload
' works out which of the four endpoint pairings match, puts the points in order, and passes them
' to CreateJoinedEntity. CreateJoinedEntity joins the ordered lists and builds a closed
' eSplineShape when the ends meet, or an open eSpline otherwise. Results come back through ByRef
' arguments, and the Boolean return reports success.
Imports MainClassLibrary
Imports System.Drawing

Partial Public MustInherit Class eEntity
    Implements IeEntity

    Partial Public Class JoinerClass

        ''' <summary>
        ''' Creates the joined spline entity from the node lists
        ''' </summary>
        ''' <param name="seed"></param>
        ''' <param name="fuzz"></param>
        ''' <param name="lst0"></param>
        ''' <param name="reverseList0"></param>
        ''' <param name="lst1"></param>
        ''' <param name="reverseList1"></param>
        ''' <param name="newEnt"></param>
        ''' <param name="errMsg"></param>
        ''' <returns></returns>
        Private Shared Function CreateJoinedEntity(ByRef seed As eEntity, ByVal fuzz As Double, ByVal lst0 As List(Of SplineNode), ByVal reverseList0 As Boolean,
                                                   ByVal lst1 As List(Of SplineNode), ByVal reverseList1 As Boolean, ByRef newEnt As IePointList, ByRef errMsg As String) As Boolean
            Dim i, startIndex As Integer
            Dim lastNode As SplineNode
            Dim count As Integer
            Dim nodes As New List(Of SplineNode)
            count = lst0.Count
            Dim spline As eSpline
            Dim shape As eSplineShape
            ' lst0 is copied into nodes forwards, or back to front when reverseList0 is set. For
            ' example, nodes A, B, C reversed become C, B, A, so the end that meets lst1 is last.
            If reverseList0 Then
                For i = 0 To count - 1
                    nodes.Add(lst0(count - 1 - i))
                Next
            Else
                For i = 0 To count - 1
                    nodes.Add(lst0(i))
                Next
            End If
            ' lst1 is optional. When it is Nothing, the result is built from lst0 alone.
            If lst1 IsNot Nothing Then
                count = lst1.Count
                If reverseList1 Then
                    ' Reversed, lst1's last node comes first, so that node is compared with the
                    ' current tail. A match sets startIndex to 1 so the shared junction goes in
                    ' only once. For example, a tail at (5,0) and a 3-node lst1 ending at (5,0): i
                    ' runs 1 to 2 and adds lst1(1) and then lst1(0).
                    If Vector2d.Eq(nodes.Last.Point, lst1.Last.Point, fuzz) Then
                        startIndex = 1
                    Else
                        startIndex = 0
                    End If
                    For i = startIndex To count - 1
                        nodes.Add(lst1(count - 1 - i))
                    Next
                Else
                    ' Forward case: lst1's first node is compared with the tail, and it is skipped
                    ' when the two meet within fuzz.
                    If Vector2d.Eq(nodes.Last.Point, lst1(0).Point, fuzz) Then
                        startIndex = 1
                    Else
                        startIndex = 0
                    End If
                    For i = startIndex To count - 1
                        nodes.Add(lst1(i))
                    Next
                End If
            End If
            ' A node list whose first and last points meet is treated as closed. The repeated last
            ' node is popped so the closing point is not stored twice in the shape.
            If Vector2d.Eq(nodes(0).Point, nodes.Last.Point, fuzz) Then
                lastNode = nodes.Pop
                ' The shape takes seed's EntityList. The steps run as Open, AssignPartial with the
                ' seed, AddNodes, then Close.
                shape = New eSplineShape(seed.EntityList)
                shape.Open()
                eEntity.AssignPartial(seed, shape)
                shape.AddNodes(nodes)
                ' If Close reports failure, the popped node is put back below and control falls
                ' through to build an open eSpline from the full list.
                If shape.Close() Then
                    newEnt = shape
                    Return True
                End If
                nodes.Add(lastNode)
            End If
            ' This open-spline path also serves as the fallback for a failed closed shape. newEnt
            ' is set before Close, so it holds the spline even when Close returns False and fills
            ' errMsg.
            spline = New eSpline(seed.EntityList)
            spline.Open()
            eEntity.AssignPartial(seed, spline)
            spline.AddNodes(nodes)
            newEnt = spline
            Return spline.Close(errMsg)
        End Function
        ''' <summary>
        ''' Joins the entity list
        ''' </summary>
        ''' <param name="entities"></param>
        ''' <param name="fuzz"></param>
        ''' <param name="removeEntities"></param>
        ''' <param name="newEntities"></param>
        ''' <param name="errMsg"></param>
        ''' <returns></returns>
        Public Function Join(ByVal entities As IList(Of eEntity), ByVal fuzz As Double,
                             ByRef removeEntities As List(Of eEntity), ByRef newEntities As List(Of eEntity), ByRef errMsg As String) As Boolean
            ' Greedy pairwise merging: each entity at index i is tried against every later one.
            ' After a merge, the result is appended at the end and the search for i starts again,
            ' so chains such as A-B and B-C end up as one entity.
            Dim joined As Boolean = False
            removeEntities = New List(Of eEntity)
            newEntities = New List(Of eEntity)
            ' The loop works on a separate list, so pieces can be removed and replaced without
            ' touching the caller's entities list.
            newEntities.AddRange(entities)
            Dim newEntity As IePointList = Nothing
            Dim i As Integer
            Dim k As Integer
            ' The bound is Count - 1 because the entity at i needs at least one later partner.
            While i < newEntities.Count - 1

                Dim e0 As eEntity = newEntities(i)
                k = i + 1
                While k < newEntities.Count

                    Dim e1 As eEntity = newEntities(k)
                    If Join(e0, e1, fuzz, newEntity, errMsg) Then
                        joined = True
                        ' add to the remove collection prior to first seed set loose
                        If entities.Contains(e0) Then removeEntities.Add(e0)
                        ' Only members of the original input are reported for removal.
                        ' Intermediate results merged again within this call never were in the
                        ' caller's list.
                        If entities.Contains(e1) Then removeEntities.Add(e1)
                        ' Removing index i first moves every later item down by one, which is why
                        ' e1 is then at k - 1. For example, i=0 and k=2 in [A,B,C,D]: removing A
                        ' gives [B,C,D], and index 1 removes C, leaving [B,D] plus the new entity.
                        newEntities.RemoveAt(i)
                        newEntities.RemoveAt(k - 1)
                        newEntities.Add(CType(newEntity, eEntity))
                        ' The net count drops by one and i was below Count - 1, so index i is
                        ' still valid. It now holds a different entity, so its partner search
                        ' restarts at i + 1, and the appended result is reached later.
                        e0 = newEntities(i)
                        k = i + 1
                    Else
                        k += 1
                    End If

                End While

                i += 1
            End While
            ' The original inputs are taken out of the working list, so whatever remains are
            ' entities created by merging.
            newEntities.RemoveRange(entities)
            ' joined is True once any merge happened. When it is False, removeEntities is empty.
            Return joined

        End Function
        ''' <summary>
        ''' Joining entities
        ''' </summary>
        ''' <param name="e0"></param>
        ''' <param name="e1"></param>
        ''' <param name="fuzz"></param>
        ''' <param name="retEntity"></param>
        ''' <param name="errMsg"></param>
        ''' <returns></returns>
        Public Overridable Function Join(ByVal e0 As eEntity, ByVal e1 As eEntity, ByVal fuzz As Double, ByRef retEntity As IePointList, ByRef errMsg As String) As Boolean
            ' Dispatch uses IsAssignableFrom, so a subclass takes its base type's branch. Branches
            ' are tested in the order eArc, eLine, ePolyline, eSpline, and the first match wins.
            Dim t0 = e0.GetType
            Dim t1 = e1.GetType
            If GetType(eArc).IsAssignableFrom(t0) Then
                ' Each CType fixes a static type so overload resolution picks the matching
                ' pairwise Join.
                Dim e = CType(e0, eArc)
                If GetType(eArc).IsAssignableFrom(t1) Then
                    ' arc
                    Dim a1 = CType(e1, eArc)
                    Return Join(e, a1, fuzz, retEntity, errMsg)
                ElseIf GetType(eLine).IsAssignableFrom(t1) Then
                    ' line
                    Dim e1l = CType(e1, eLine)
                    Return Join(e, e1l, fuzz, retEntity, errMsg)
                ElseIf GetType(ePolyline).IsAssignableFrom(t1) Then
                    ' polyline
                    Dim e1p = CType(e1, ePolyline)
                    Return Join(e, e1p, fuzz, retEntity, errMsg)
                ElseIf GetType(eSpline).IsAssignableFrom(t1) Then
                    ' spline
                    Dim e1s = CType(e1, eSpline)
                    Return Join(e, e1s, fuzz, retEntity, errMsg)

                End If
            ElseIf GetType(eLine).IsAssignableFrom(t0) Then
                Dim e = CType(e0, eLine)
                If GetType(eArc).IsAssignableFrom(t1) Then
                    ' arc
                    Dim a1 = CType(e1, eArc)
                    Return Join(e, a1, fuzz, retEntity, errMsg)
                ElseIf GetType(eLine).IsAssignableFrom(t1) Then
                    ' line
                    Dim e1l = CType(e1, eLine)
                    Return Join(e, e1l, fuzz, retEntity, errMsg)
                ElseIf GetType(ePolyline).IsAssignableFrom(t1) Then
                    ' polyline
                    Dim e1p = CType(e1, ePolyline)
                    Return Join(e, e1p, fuzz, retEntity, errMsg)
                ElseIf GetType(eSpline).IsAssignableFrom(t1) Then
                    ' spline
                    Dim e1s = CType(e1, eSpline)
                    Return Join(e, e1s, fuzz, retEntity, errMsg)

                End If
            ElseIf GetType(ePolyline).IsAssignableFrom(t0) Then
                Dim e = CType(e0, ePolyline)
                If GetType(eArc).IsAssignableFrom(t1) Then
                    ' arc
                    Dim a1 = CType(e1, eArc)
                    Return Join(e, a1, fuzz, retEntity, errMsg)
                ElseIf GetType(eLine).IsAssignableFrom(t1) Then
                    ' line
                    Dim e1l = CType(e1, eLine)
                    Return Join(e, e1l, fuzz, retEntity, errMsg)
                ElseIf GetType(ePolyline).IsAssignableFrom(t1) Then
                    ' polyline
                    Dim e1p = CType(e1, ePolyline)
                    Return Join(e, e1p, fuzz, retEntity, errMsg)
                ElseIf GetType(eSpline).IsAssignableFrom(t1) Then
                    ' spline
                    Dim e1s = CType(e1, eSpline)
                    Return Join(e, e1s, fuzz, retEntity, errMsg)

                End If
            ElseIf GetType(eSpline).IsAssignableFrom(t0) Then
                Dim e = CType(e0, eSpline)
                If GetType(eArc).IsAssignableFrom(t1) Then
                    ' arc
                    Dim a1 = CType(e1, eArc)
                    Return Join(e, a1, fuzz, retEntity, errMsg)
                ElseIf GetType(eLine).IsAssignableFrom(t1) Then
                    ' line
                    Dim e1l = CType(e1, eLine)
                    Return Join(e, e1l, fuzz, retEntity, errMsg)
                ElseIf GetType(ePolyline).IsAssignableFrom(t1) Then
                    ' polyline
                    Dim e1p = CType(e1, ePolyline)
                    Return Join(e, e1p, fuzz, retEntity, errMsg)
                ElseIf GetType(eSpline).IsAssignableFrom(t1) Then
                    ' spline
                    Dim e1s = CType(e1, eSpline)
                    Return Join(e, e1s, fuzz, retEntity, errMsg)

                End If
            End If
            ' Any pairing not covered above gives False and leaves retEntity as it was.
            Return False
        End Function
        ''' <summary>
        ''' Joins two arcs
        ''' </summary>
        ''' <param name="e0"></param>
        ''' <param name="e1"></param>
        ''' <param name="retEntity"></param>
        ''' <param name="errMsg"></param>
        ''' <returns></returns>
        Private Shared Function Join(ByVal e0 As eArc, ByVal e1 As eArc, ByVal fuzz As Double, ByRef retEntity As IePointList, ByRef errMsg As String) As Boolean
            ' The flags record which endpoints meet: a is start-start, b is end-end, c is e0 start
            ' with e1 end, and d is e0 end with e1 start.
            Dim a, b, c, d As Boolean
            a = Vector2d.Eq(e0.Point0, e1.Point0, fuzz)
            b = Vector2d.Eq(e0.Point1, e1.Point1, fuzz)
            c = Vector2d.Eq(e0.Point0, e1.Point1, fuzz)
            d = Vector2d.Eq(e0.Point1, e1.Point0, fuzz)
            ' With no shared endpoint, nothing is built and False is returned.
            If Not a AndAlso Not b AndAlso Not c AndAlso Not d Then Return False
            Dim pointList As New List(Of Vector2d)
            Dim newVertices As New List(Of Vector2d)
            ' Select Case True takes the first true case. If both ends meet (a with b, or c with
            ' d), the result is a loop that starts and ends at e0.Point0 with each arc's Grip in
            ' between. For a single match, the shared point goes in the middle. For example, for
            ' a, e0 is walked backwards (Point1, Grip, Point0) and then on to e1's Grip and its
            ' far end, Point1.
            Select Case True
                Case a AndAlso b, d AndAlso c, c AndAlso d
                    pointList.AddParamArray({e0.Point0.Clone, e0.Grip.Clone, e0.Point1.Clone, e1.Grip.Clone, e0.Point0.Clone})
                Case a
                    pointList.AddParamArray({e0.Point1.Clone, e0.Grip.Clone, e0.Point0.Clone, e1.Grip.Clone, e1.Point1.Clone})
                Case c
                    pointList.AddParamArray({e0.Point1.Clone, e0.Grip.Clone, e0.Point0.Clone, e1.Grip.Clone, e1.Point0.Clone})
                Case d
                    pointList.AddParamArray({e0.Point0.Clone, e0.Grip.Clone, e0.Point1.Clone, e1.Grip.Clone, e1.Point1.Clone})
                Case b
                    pointList.AddParamArray({e0.Point0.Clone, e0.Grip.Clone, e0.Point1.Clone, e1.Grip.Clone, e1.Point0.Clone})
                Case Else
                    ' The early return guarantees at least one flag is true, and every single flag
                    ' has a case.
                    Throw New Exception("Case not accounted for...")
            End Select
            ' The two grip points sit at positions 1 and 3 of the ordered five-point list.
            newVertices.AddParamArray({pointList(1), pointList(3)})
            ' There is no second list, so the ordered points go in as lst0 alone, unreversed.
            Return CreateJoinedEntity(e0, fuzz, pointList, False, Nothing, False, newVertices, retEntity, errMsg)
        End Function
        ''' <summary>
        ''' Joins two lines
        ''' </summary>
        ''' <param name="e0"></param>
        ''' <param name="e1"></param>
        ''' <param name="retEntity"></param>
        ''' <param name="errMsg"></param>
        ''' <returns></returns>
        Private Shared Function Join(ByVal e0 As eLine, ByVal e1 As eLine, ByVal fuzz As Double, ByRef retEntity As IePointList, ByRef errMsg As String) As Boolean
            Dim a, b, c, d As Boolean
            ' Same endpoint flags as the arc join: a start-start, b end-end, c e0 start with e1
            ' end, d e0 end with e1 start.
            a = Vector2d.Eq(e0.Point0, e1.Point0, fuzz)
            b = Vector2d.Eq(e0.Point1, e1.Point1, fuzz)
            c = Vector2d.Eq(e0.Point0, e1.Point1, fuzz)
            d = Vector2d.Eq(e0.Point1, e1.Point0, fuzz)
            If Not a AndAlso Not b AndAlso Not c AndAlso Not d Then Return False
            Dim pointList As New List(Of Vector2d)
            Select Case True

                ' Two lines meeting at both ends collapse to Point0, Point1, Point0, a closed
                ' triangle-free loop. Otherwise, the three points run far end, shared point, other
                ' far end. For example, d gives e0.Point0, e0.Point1, e1.Point1.
                Case a AndAlso b, d AndAlso c, c AndAlso d
                    pointList.AddParamArray({e0.Point0.Clone, e0.Point1.Clone, e0.Point0.Clone})
                Case a
                    pointList.AddParamArray({e0.Point1.Clone, e0.Point0.Clone, e1.Point1.Clone})
                Case c
                    pointList.AddParamArray({e0.Point1.Clone, e0.Point0.Clone, e1.Point0.Clone})
                Case d
                    pointList.AddParamArray({e0.Point0.Clone, e0.Point1.Clone, e1.Point1.Clone})
                Case b
                    pointList.AddParamArray({e0.Point0.Clone, e0.Point1.Clone, e1.Point0.Clone})
                Case Else
                    Throw New Exception("Case not accounted for...")
            End Select
            ' Lines have no grip points, so Nothing is passed where the arc joins pass their grip
            ' list.
            Return CreateJoinedEntity(e0, fuzz, pointList, False, Nothing, False, Nothing, retEntity, errMsg)
        End Function
        ''' <summary>
        ''' Joins two polylines
        ''' </summary>
        ''' <param name="e0"></param>
        ''' <param name="e1"></param>
        ''' <param name="retEntity"></param>
        ''' <param name="errMsg"></param>
        ''' <returns></returns>
        Private Shared Function Join(ByVal e0 As ePolyline, ByVal e1 As ePolyline, ByVal fuzz As Double, ByRef retEntity As IePointList, ByRef errMsg As String) As Boolean
            Dim a, b, c, d As Boolean
            ' e0(0) is the first point and Points.Last the last, giving the same four pairings as
            ' the arc and line joins.
            a = Vector2d.Eq(e0(0), e1(0), fuzz)
            b = Vector2d.Eq(e0.Points.Last, e1.Points.Last, fuzz)
            c = Vector2d.Eq(e0(0), e1.Points.Last, fuzz)
            d = Vector2d.Eq(e0.Points.Last, e1(0), fuzz)
            If Not a AndAlso Not b AndAlso Not c AndAlso Not d Then Return False
            Dim p0 As New List(Of Vector2d)
            Dim p1 As New List(Of Vector2d)
            Dim newVertices As New List(Of Vector2d)
            Dim v As Vector2d, v1 As Vector2d
            ' Every vertex is cloned into p0 or p1. IsArcVertex is asked about the source vertex,
            ' and its clone is what goes into newVertices, so those entries match members of p0
            ' and p1.
            For Each v In e0.Points
                v1 = v.Clone
                p0.Add(v1)
                If e0.IsArcVertex(v) Then newVertices.Add(v1)
            Next
            For Each v In e1.Points
                v1 = v.Clone
                p1.Add(v1)
                If e1.IsArcVertex(v) Then newVertices.Add(v1)
            Next
            Dim seed As eEntity
            ' The seed is e0, unless only e1 is an ePolylineSpecial. In that case e1 is the seed,
            ' so a special polyline on either side is the one passed on.
            Dim isSpecial0 As Boolean = GetType(ePolylineSpecial).IsAssignableFrom(e0.GetType)
            Dim isSpecial1 As Boolean = GetType(ePolylineSpecial).IsAssignableFrom(e1.GetType)
            If (isSpecial0 AndAlso isSpecial1) OrElse Not isSpecial1 Then
                seed = e0
            Else
                seed = e1
            End If
            ' The flags choose reversals so the junction sits at the end of the first list and the
            ' start of the second: a reverses p0, c reverses both, d reverses neither, and b
            ' reverses p1. For example, with c, reversed p0 ends at e0's start and reversed p1
            ' begins at e1's end, which is where they meet. The two-ends cases give a list whose
            ' ends coincide, which CreateJoinedEntity closes.
            Select Case True
                Case a AndAlso b
                    Return CreateJoinedEntity(seed, fuzz, p0, False, p1, True, newVertices, retEntity, errMsg)
                Case d AndAlso c, c AndAlso d
                    Return CreateJoinedEntity(seed, fuzz, p0, False, p1, False, newVertices, retEntity, errMsg)
                Case a
                    Return CreateJoinedEntity(seed, fuzz, p0, True, p1, False, newVertices, retEntity, errMsg)
                Case c
                    Return CreateJoinedEntity(seed, fuzz, p0, True, p1, True, newVertices, retEntity, errMsg)
                Case d
                    Return CreateJoinedEntity(seed, fuzz, p0, False, p1, False, newVertices, retEntity, errMsg)
                Case b
                    Return CreateJoinedEntity(seed, fuzz, p0, False, p1, True, newVertices, retEntity, errMsg)
                Case Else
                    ' The early return guarantees at least one flag is true, and every single flag
                    ' has a case.
                    Throw New Exception("Case not accounted for...")
            End Select
        End Function
        ''' <summary>
        ''' Joins two splines
        ''' </summary>
        ''' <param name="e0"></param>
        ''' <param name="e1"></param>
        ''' <param name="retEntity"></param>
        ''' <param name="errMsg"></param>
        ''' <returns></returns>
        Private Shared Function Join(ByVal e0 As eSpline, ByVal e1 As eSpline, ByVal fuzz As Double, ByRef retEntity As IePointList, ByRef errMsg As String) As Boolean
            Dim a, b, c, d As Boolean
            ' Same four endpoint flags as the polyline join, read from each spline's Points.
            a = Vector2d.Eq(e0.Points(0), e1.Points(0), fuzz)
            b = Vector2d.Eq(e0.Points.Last, e1.Points.Last, fuzz)
            c = Vector2d.Eq(e0.Points(0), e1.Points.Last, fuzz)
            d = Vector2d.Eq(e0.Points.Last, e1.Points(0), fuzz)
            If Not a AndAlso Not b AndAlso Not c AndAlso Not d Then Return False
            Dim p0 As New List(Of SplineNode)
            Dim p1 As New List(Of SplineNode)
            Dim newVertices As New List(Of Vector2d)
            Dim n As SplineNode, n1 As SplineNode

            ' Each node is rebuilt as a new SplineNode from a clone of its point, with Nothing as
            ' the first argument. Vector2d.Assign is given each source tangent value and the new
            ' node's, and IsTangentCustom is copied, so custom tangents survive the join.
            For Each n In e0.lNodes.Values
                n1 = New SplineNode(Nothing, n.Point.Clone)
                p0.Add(n1)
                Vector2d.Assign(n.Tangent, n1.Tangent)
                Vector2d.Assign(n.TangentPoint, n1.TangentPoint)
                n1.IsTangentCustom = n.IsTangentCustom
            Next
            For Each n In e1.lNodes.Values
                n1 = New SplineNode(Nothing, n.Point.Clone)
                p1.Add(n1)
                Vector2d.Assign(n.Tangent, n1.Tangent)
                Vector2d.Assign(n.TangentPoint, n1.TangentPoint)
                n1.IsTangentCustom = n.IsTangentCustom
            Next
            ' Same reversal table as the polyline join, except e0 is always the seed here.
            Select Case True
                Case a AndAlso b
                    Return CreateJoinedEntity(e0, fuzz, p0, False, p1, True, retEntity, errMsg)
                Case d AndAlso c, c AndAlso d
                    Return CreateJoinedEntity(e0, fuzz, p0, False, p1, False, retEntity, errMsg)
                Case a
                    Return CreateJoinedEntity(e0, fuzz, p0, True, p1, False, retEntity, errMsg)
                Case c
                    Return CreateJoinedEntity(e0, fuzz, p0, True, p1, True, retEntity, errMsg)
                Case d
                    Return CreateJoinedEntity(e0, fuzz, p0, False, p1, False, retEntity, errMsg)
                Case b
                    Return CreateJoinedEntity(e0, fuzz, p0, False, p1, True, retEntity, errMsg)
                Case Else
                    ' The early return guarantees at least one flag is true, and every single flag
                    ' has a case.
                    Throw New Exception("Case not accounted for...")
            End Select
        End Function
        ''' <summary>
        ''' Joins arc to a line
        ''' </summary>
        ''' <param name="e0"></param>
        ''' <param name="e1"></param>
        ''' <param name="retEntity"></param>
        ''' <param name="errMsg"></param>
        ''' <returns></returns>
        Private Shared Function Join(ByVal e0 As eArc, ByVal e1 As eLine, ByVal fuzz As Double, ByRef retEntity As IePointList, ByRef errMsg As String) As Boolean
            Dim a, b, c, d As Boolean
            ' Same endpoint flags as the arc join: a start-start, b end-end, c e0 start with e1
            ' end, d e0 end with e1 start.
            a = Vector2d.Eq(e0.Point0, e1.Point0, fuzz)
            b = Vector2d.Eq(e0.Point1, e1.Point1, fuzz)
            c = Vector2d.Eq(e0.Point0, e1.Point1, fuzz)
            d = Vector2d.Eq(e0.Point1, e1.Point0, fuzz)
            If Not a AndAlso Not b AndAlso Not c AndAlso Not d Then Return False
            Dim pointList As New List(Of Vector2d)
            Dim newVertices As New List(Of Vector2d)
            Select Case True

                ' When both ends meet, the arc's points are followed by a return to Point0, and
                ' the line adds no point of its own. In the single-match cases, the arc is walked
                ' so the shared end comes last, then the line's far end is added. For example, b
                ' gives e0.Point0, Grip, Point1, e1.Point0.
                Case a AndAlso b, d AndAlso c, c AndAlso d
                    pointList.AddParamArray({e0.Point0.Clone, e0.Grip.Clone, e0.Point1.Clone, e0.Point0.Clone})
                Case a
                    pointList.AddParamArray({e0.Point1.Clone, e0.Grip.Clone, e0.Point0.Clone, e1.Point1.Clone})
                Case c
                    pointList.AddParamArray({e0.Point1.Clone, e0.Grip.Clone, e0.Point0.Clone, e1.Point0.Clone})
                Case d
                    pointList.AddParamArray({e0.Point0.Clone, e0.Grip.Clone, e0.Point1.Clone, e1.Point1.Clone})
                Case b
                    pointList.AddParamArray({e0.Point0.Clone, e0.Grip.Clone, e0.Point1.Clone, e1.Point0.Clone})
                Case Else
                    Throw New Exception("Case not accounted for...")
            End Select
            ' Only the arc contributes a grip, at position 1 of the ordered list.
            newVertices.AddParamArray({pointList(1)})

            Return CreateJoinedEntity(e0, fuzz, pointList, False, Nothing, False, newVertices, retEntity, errMsg)
        End Function
        ''' <summary>
        ''' Joins line to arc
        ''' </summary>
        ''' <param name="e0"></param>
        ''' <param name="e1"></param>
        ''' <param name="retEntity"></param>
        ''' <param name="errMsg"></param>
        ''' <returns></returns>
        Private Shared Function Join(ByVal e0 As eLine, ByVal e1 As eArc, ByVal fuzz As Double, ByRef retEntity As IePointList, ByRef errMsg As String) As Boolean
            ' The arguments are swapped so the arc-line overload does the work. The arc therefore
            ' becomes the seed whichever order the caller used.
            Return Join(e1, e0, fuzz, retEntity, errMsg)
        End Function

    End Class

End Class
