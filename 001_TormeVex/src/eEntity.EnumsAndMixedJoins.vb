' Declares the entity transform flags and a set of private Join overloads that merge an arc or
' line with a polyline or spline, and a polyline with a spline, into one point-list entity. Each
' overload first tests the four end-to-end pairings between the two entities. If none coincide
' within fuzz, it returns False and leaves retEntity and errMsg unassigned. Otherwise it gathers
' the first entity's points, the second entity's points and any vertices to be marked as arc
' points, then hands them to CreateJoinedEntity with a pair of flags picked by which ends matched.
' Each overload taking its arguments in the opposite order swaps them and delegates, so each
' pairing has a single implementation.
Imports System.Drawing.Drawing2D
Imports MainClassLibrary

'Entity
Partial Public MustInherit Class eEntity
	Implements IeEntity

#Region "Enums"

	''' <summary>
	''' Values are distinct powers of two so they combine with Or; for example Translate Or Rotate
	''' is 5, and a single bit is tested with And or HasFlag. None is 0 and so is never present as a
	''' bit.
	''' </summary>
	<Flags()>
	Public Enum TransformTypeEnum
		None = 0
		Translate = 1
		Scale = 2
		Rotate = 4
		Mirror = 8
		ByMatrix = 16
	End Enum

#End Region ' Enums

#Region "Private"

	''' <summary>
	''' With no explicit values, the members number 0 to 3 in declaration order, None being 0.
	''' </summary>
	Private Enum InterfaceEnum
		None
		Annotation
		Linear
		Shape
	End Enum

#End Region ' Private

#Region "Jointer"

	Partial Public Class JoinerClass

#Region "Arc"

#Region "Arc-Arc"

#End Region ' Arc-Arc

#Region "Arc-Polyline"

		''' <summary>
		''' Joins an arc to a polyline when an arc end meets a polyline end. The flags name the
		''' pairings: cB0 is start-start, cB1 end-end, cM0 arc start to polyline end, and cM1 arc
		''' end to polyline start, each compared by Vector2d.Eq with fuzz.
		''' </summary>
		Private Shared Function Join(ByVal e0 As eArc, ByVal e1 As ePolyline, ByVal fuzz As Double, ByRef retEntity As IePointList, ByRef errMsg As String) As Boolean
			Dim cB0 = Vector2d.Eq(e0.Point0, e1(0), fuzz)
			Dim cB1 = Vector2d.Eq(e0.Point1, e1.Points.Last, fuzz)
			Dim cM0 = Vector2d.Eq(e0.Point0, e1.Points.Last, fuzz)
			Dim cM1 = Vector2d.Eq(e0.Point1, e1(0), fuzz)
			' At least one pairing must hold; otherwise the caller gets False and neither out
			' parameter is assigned.
			If cB0 OrElse cB1 OrElse cM0 OrElse cM1 Then
			Else
				Return False
			End If

			Dim arcPoints = New List(Of Vector2d)
			Dim outPoints As New List(Of Vector2d)
			Dim isArcPt = New List(Of Vector2d)

			' The arc is carried as three points (start, grip, end), and its grip is also listed
			' in isArcPt alongside any polyline arc vertices.
			arcPoints.AddParamArray(e0.Point0, e0.Grip, e0.Point1)
			isArcPt.Add(e0.Grip)
			' Each polyline point is cloned, and the clone rather than pt is the entry recorded in
			' isArcPt, matching the entry added to outPoints.
			For Each pt In e1.Points
				Dim newPt = pt.Clone
				outPoints.Add(newPt)
				If e1.IsArcVertex(pt) Then
					isArcPt.Add(newPt)
				End If
			Next

			' Select Case True takes the first true condition, so matches at both ends are checked
			' before single matches. Example: arc (0,0)-(10,0) and a polyline from (10,0) to
			' (20,5) set only cM1, giving flags False, False. If that polyline also ended at
			' (0,0), cM1 and cM0 would both hold, and the second case would be taken with the same
			' flags.
			Select Case True
				Case cB0 AndAlso cB1
					' In this overload the polyline e1, not the arc, is the first argument to
					' CreateJoinedEntity.
					Return CreateJoinedEntity(e1, fuzz, arcPoints, False, outPoints, True, isArcPt, retEntity, errMsg)
				Case cM1 AndAlso cM0
					Return CreateJoinedEntity(e1, fuzz, arcPoints, False, outPoints, False, isArcPt, retEntity, errMsg)
				Case cB0
					Return CreateJoinedEntity(e1, fuzz, arcPoints, True, outPoints, False, isArcPt, retEntity, errMsg)
				Case cM0
					Return CreateJoinedEntity(e1, fuzz, arcPoints, True, outPoints, True, isArcPt, retEntity, errMsg)
				Case cM1
					Return CreateJoinedEntity(e1, fuzz, arcPoints, False, outPoints, False, isArcPt, retEntity, errMsg)
				Case cB1
					Return CreateJoinedEntity(e1, fuzz, arcPoints, False, outPoints, True, isArcPt, retEntity, errMsg)
				Case Else
					Throw New Exception("Case not accounted for...")
			End Select
		End Function
		''' <summary>
		''' Swaps the arguments and delegates to the arc-first overload.
		''' </summary>
		Private Shared Function Join(ByVal e0 As ePolyline, ByVal e1 As eArc, ByVal fuzz As Double, ByRef retEntity As IePointList, ByRef errMsg As String) As Boolean
			Return Join(e1, e0, fuzz, retEntity, errMsg)
		End Function

#End Region ' Arc-Polyline

#Region "Arc-Spline"

		''' <summary>
		''' Same pairing logic as the arc-polyline join. However, the ends are tested on the
		''' spline's Points while the joined output uses its FencePoints, and the arc e0 is passed
		''' to CreateJoinedEntity.
		''' </summary>
		Private Shared Function Join(ByVal e0 As eArc, ByVal e1 As eSpline, ByVal fuzz As Double, ByRef retEntity As IePointList, ByRef errMsg As String) As Boolean
			Dim cB0 = Vector2d.Eq(e0.Point0, e1.Points(0), fuzz)
			Dim cB1 = Vector2d.Eq(e0.Point1, e1.Points.Last, fuzz)
			Dim cM0 = Vector2d.Eq(e0.Point0, e1.Points.Last, fuzz)
			Dim cM1 = Vector2d.Eq(e0.Point1, e1.Points(0), fuzz)
			If cB0 OrElse cB1 OrElse cM0 OrElse cM1 Then
			Else
				Return False
			End If

			Dim arcPoints = New List(Of Vector2d)
			Dim outPoints As New List(Of Vector2d)
			Dim isArcPt = New List(Of Vector2d)

			arcPoints.AddParamArray(e0.Point0, e0.Grip, e0.Point1)
			isArcPt.Add(e0.Grip)
			' Only the arc grip is marked in isArcPt; no spline point is added to it.
			For Each pt In e1.FencePoints
				Dim newPt = pt.Clone
				outPoints.Add(newPt)
			Next

			Select Case True
				Case cB0 AndAlso cB1
					Return CreateJoinedEntity(e0, fuzz, arcPoints, False, outPoints, True, isArcPt, retEntity, errMsg)
				Case cM1 AndAlso cM0
					Return CreateJoinedEntity(e0, fuzz, arcPoints, False, outPoints, False, isArcPt, retEntity, errMsg)
				Case cB0
					Return CreateJoinedEntity(e0, fuzz, arcPoints, True, outPoints, False, isArcPt, retEntity, errMsg)
				Case cM0
					Return CreateJoinedEntity(e0, fuzz, arcPoints, True, outPoints, True, isArcPt, retEntity, errMsg)
				Case cM1
					Return CreateJoinedEntity(e0, fuzz, arcPoints, False, outPoints, False, isArcPt, retEntity, errMsg)
				Case cB1
					Return CreateJoinedEntity(e0, fuzz, arcPoints, False, outPoints, True, isArcPt, retEntity, errMsg)
				Case Else
					Throw New Exception("Case not accounted for...")
			End Select
		End Function
		''' <summary>
		''' Swaps the arguments and delegates to the arc-first overload.
		''' </summary>
		Private Shared Function Join(ByVal e0 As eSpline, ByVal e1 As eArc, ByVal fuzz As Double, ByRef retEntity As IePointList, ByRef errMsg As String) As Boolean
			Return Join(e1, e0, fuzz, retEntity, errMsg)
		End Function

#End Region ' Arc-Spline

#End Region ' Arc

#Region "Line"

#Region "Line-Line"

#End Region ' Line-Line

#Region "Line-Polyline"

		''' <summary>
		''' Line endpoints are cloned into arcPoints, and no line point goes into isArcPt, so only
		''' polyline arc vertices are marked. Example: line (0,0)-(5,0) with a polyline from (5,5)
		''' to (0,0) sets only cM0, selecting flags True, True.
		''' </summary>
		Private Shared Function Join(ByVal e0 As eLine, ByVal e1 As ePolyline, ByVal fuzz As Double, ByRef retEntity As IePointList, ByRef errMsg As String) As Boolean
			Dim cB0 = Vector2d.Eq(e0.Point0, e1(0), fuzz)
			Dim cB1 = Vector2d.Eq(e0.Point1, e1.Points.Last, fuzz)
			Dim cM0 = Vector2d.Eq(e0.Point0, e1.Points.Last, fuzz)
			Dim cM1 = Vector2d.Eq(e0.Point1, e1(0), fuzz)
			If cB0 OrElse cB1 OrElse cM0 OrElse cM1 Then
			Else
				Return False
			End If

			Dim arcPoints = New List(Of Vector2d)
			Dim outPoints As New List(Of Vector2d)
			Dim isArcPt = New List(Of Vector2d)

			arcPoints.AddParamArray(e0.Point0.Clone, e0.Point1.Clone)
			For Each pt In e1.Points
				Dim newPt = pt.Clone
				outPoints.Add(newPt)
				If e1.IsArcVertex(pt) Then
					isArcPt.Add(newPt)
				End If
			Next

			Select Case True
				Case cB0 AndAlso cB1
					Return CreateJoinedEntity(e1, fuzz, arcPoints, False, outPoints, True, isArcPt, retEntity, errMsg)
				Case cM1 AndAlso cM0
					Return CreateJoinedEntity(e1, fuzz, arcPoints, False, outPoints, False, isArcPt, retEntity, errMsg)
				Case cB0
					Return CreateJoinedEntity(e1, fuzz, arcPoints, True, outPoints, False, isArcPt, retEntity, errMsg)
				Case cM0
					Return CreateJoinedEntity(e1, fuzz, arcPoints, True, outPoints, True, isArcPt, retEntity, errMsg)
				Case cM1
					Return CreateJoinedEntity(e1, fuzz, arcPoints, False, outPoints, False, isArcPt, retEntity, errMsg)
				Case cB1
					Return CreateJoinedEntity(e1, fuzz, arcPoints, False, outPoints, True, isArcPt, retEntity, errMsg)
				Case Else
					Throw New Exception("Case not accounted for...")
			End Select
		End Function
		''' <summary>
		''' Swaps the arguments and delegates to the line-first overload.
		''' </summary>
		Private Shared Function Join(ByVal e0 As ePolyline, ByVal e1 As eLine, ByVal fuzz As Double, ByRef retEntity As IePointList, ByRef errMsg As String) As Boolean
			Return Join(e1, e0, fuzz, retEntity, errMsg)
		End Function

#End Region ' Line-Polyline

#Region "Line-Spline"

		''' <summary>
		''' Unlike the other overloads, neither list is filled through Clone, and Nothing is passed
		''' in place of the arc-point list. The ends are tested on spline Points, while the output
		''' takes its FencePoints.
		''' </summary>
		Private Shared Function Join(ByVal e0 As eLine, ByVal e1 As eSpline, ByVal fuzz As Double, ByRef retEntity As IePointList, ByRef errMsg As String) As Boolean
			Dim cB0 = Vector2d.Eq(e0.Point0, e1.Points(0), fuzz)
			Dim cB1 = Vector2d.Eq(e0.Point1, e1.Points.Last, fuzz)
			Dim cM0 = Vector2d.Eq(e0.Point0, e1.Points.Last, fuzz)
			Dim cM1 = Vector2d.Eq(e0.Point1, e1.Points(0), fuzz)
			If cB0 OrElse cB1 OrElse cM0 OrElse cM1 Then
			Else
				Return False
			End If

			Dim arcPoints = New List(Of Vector2d)
			Dim outPoints As New List(Of Vector2d)

			arcPoints.AddParamArray(e0.Point0, e0.Point1)
			outPoints.AddRange(e1.FencePoints)

			Select Case True
				Case cB0 AndAlso cB1
					Return CreateJoinedEntity(e0, fuzz, arcPoints, False, outPoints, True, Nothing, retEntity, errMsg)
				Case cM1 AndAlso cM0
					Return CreateJoinedEntity(e0, fuzz, arcPoints, False, outPoints, False, Nothing, retEntity, errMsg)
				Case cB0
					Return CreateJoinedEntity(e0, fuzz, arcPoints, True, outPoints, False, Nothing, retEntity, errMsg)
				Case cM0
					Return CreateJoinedEntity(e0, fuzz, arcPoints, True, outPoints, True, Nothing, retEntity, errMsg)
				Case cM1
					Return CreateJoinedEntity(e0, fuzz, arcPoints, False, outPoints, False, Nothing, retEntity, errMsg)
				Case cB1
					Return CreateJoinedEntity(e0, fuzz, arcPoints, False, outPoints, True, Nothing, retEntity, errMsg)
				Case Else
					Throw New Exception("Case not accounted for...")
			End Select
		End Function
		''' <summary>
		''' Swaps the arguments and delegates to the line-first overload.
		''' </summary>
		Private Shared Function Join(ByVal e0 As eSpline, ByVal e1 As eLine, ByVal fuzz As Double, ByRef retEntity As IePointList, ByRef errMsg As String) As Boolean
			Return Join(e1, e0, fuzz, retEntity, errMsg)
		End Function

#End Region ' Line-Spline

#End Region ' Line

#Region "Polyline"

#Region "Polyline-Polyline"

#End Region ' Polyline-Polyline

#Region "Polyline-Spline"

		''' <summary>
		''' The polyline supplies arcPoints, with its arc vertices cloned into isArcPt, while the
		''' spline's FencePoints are appended to outPoints without Clone. Polyline ends are read
		''' through its indexer and Points.Last.
		''' </summary>
		Private Shared Function Join(ByVal e0 As ePolyline, ByVal e1 As eSpline, ByVal fuzz As Double, ByRef retEntity As IePointList, ByRef errMsg As String) As Boolean
			Dim cB0 = Vector2d.Eq(e0(0), e1.Points(0), fuzz)
			Dim cB1 = Vector2d.Eq(e0.Points.Last, e1.Points.Last, fuzz)
			Dim cM0 = Vector2d.Eq(e0(0), e1.Points.Last, fuzz)
			Dim cM1 = Vector2d.Eq(e0.Points.Last, e1.Points(0), fuzz)
			If cB0 OrElse cB1 OrElse cM0 OrElse cM1 Then
			Else
				Return False
			End If

			Dim arcPoints = New List(Of Vector2d)
			Dim outPoints As New List(Of Vector2d)
			Dim isArcPt = New List(Of Vector2d)

			For Each pt In e0.Points
				Dim newPt = pt.Clone
				arcPoints.Add(newPt)
				If e0.IsArcVertex(pt) Then
					isArcPt.Add(newPt)
				End If
			Next
			outPoints.AddRange(e1.FencePoints)

			' The flag pairs per case match the other overloads, with the polyline e0 in the
			' position the arc or line held there.
			Select Case True
				Case cB0 AndAlso cB1
					Return CreateJoinedEntity(e0, fuzz, arcPoints, False, outPoints, True, isArcPt, retEntity, errMsg)
				Case cM1 AndAlso cM0
					Return CreateJoinedEntity(e0, fuzz, arcPoints, False, outPoints, False, isArcPt, retEntity, errMsg)
				Case cB0
					Return CreateJoinedEntity(e0, fuzz, arcPoints, True, outPoints, False, isArcPt, retEntity, errMsg)
				Case cM0
					Return CreateJoinedEntity(e0, fuzz, arcPoints, True, outPoints, True, isArcPt, retEntity, errMsg)
				Case cM1
					Return CreateJoinedEntity(e0, fuzz, arcPoints, False, outPoints, False, isArcPt, retEntity, errMsg)
				Case cB1
					Return CreateJoinedEntity(e0, fuzz, arcPoints, False, outPoints, True, isArcPt, retEntity, errMsg)
				Case Else
					Throw New Exception("Case not accounted for...")
			End Select
		End Function
		''' <summary>
		''' Swaps the arguments and delegates to the polyline-first overload.
		''' </summary>
		Private Shared Function Join(ByVal e0 As eSpline, ByVal e1 As ePolyline, ByVal fuzz As Double, ByRef retEntity As IePointList, ByRef errMsg As String) As Boolean
			Return Join(e1, e0, fuzz, retEntity, errMsg)
		End Function
#End Region ' Polyline-Spline

#End Region ' Polyline


#Region "Spline"

#Region "Spline-Spline"

#End Region ' Spline-Spline

#End Region ' Spline

	End Class

#End Region ' JoinerClass

End Class
