' Runs the mesh command as two selections followed by one meshing step. BeginTransaction deselects
' preselected entities that FilterEntities rejects. If nothing is left, it suspends the command
' and starts the panel's selector; otherwise it goes straight to Selector_TransactionEnded. That
' handler stores the first picks in fillEnts and starts a second selection with isSelectingHoles
' set. When the second selection returns, the handler adds those picks to holeEnts and calls
' CreateMesh. CreateMesh turns the gathered entities into mesh input, asks for options, runs the
' mesher and adds the resulting elements to the current entity list. fillEnts, holeEnts and
' isSelectingHoles are shared by these calls and are reset in EndTransaction.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Windows.Forms.PaintEventArgs
Imports TormeVex.Meshing

Imports MainClassLibrary
Imports MainClassLibrary.Geometry2d
Imports MainClassLibrary.Geometry3d

Public Class tMesh

	Inherits tTransactor
	Implements ItCommand

	' implement icommand
	Public Event EnabledChanged As System.EventHandler Implements ItCommand.EnabledChanged

	''' <summary>
	''' True while the hole selection runs; it switches FilterEntities to hole rules, makes DrawTemp
	''' keep the fill picks highlighted and makes Selector_TransactionEnded go on to CreateMesh.
	''' </summary>
	Private isSelectingHoles As Boolean
	''' <summary>
	''' Meshable shapes, hatches and points from the first selection.
	''' </summary>
	Private fillEnts As New List(Of eEntity)
	''' <summary>
	''' Meshable shapes from the second selection; FilterEntities refuses anything already in
	''' fillEnts, so the two lists never share an entity.
	''' </summary>
	Private holeEnts As New List(Of eEntity)

	Private lCommands() As String = {"Explode", "x"}
	Private lEnabled As Boolean = True

	Public Overrides Sub BeginTransaction(e As TransactionArgs)
		MyBase.BeginTransaction(e)

		' A locked current layer fails the command before any selection starts.
		If CadPanel.CurrentLayer.IsLocked Then
			EndTransaction(TransactorResultEnum.Failed, "current layer is read-only.")
			Exit Sub
		End If

		' An off or frozen layer does not stop the command; it is passed to
		' Layer.ShowUnlockMakeCurrent instead.
		If CadPanel.CurrentLayer.IsOff OrElse CadPanel.CurrentLayer.IsFrozen Then
			Layer.ShowUnlockMakeCurrent(CadPanel.CurrentLayer, True, False, False)
		End If

		' isSelectingHoles is False here because EndTransaction clears it, so preselected entities
		' are judged by the fill rules.
		CadPanel.DeselectByFilterCurrentSelection(AddressOf FilterEntities, False)

		' When nothing usable was preselected, the selector runs and calls
		' Selector_TransactionEnded when it finishes; otherwise that handler is called with
		' Nothing, which skips its resume and cancel check.
		If CadPanel.SelectedEntityCount = 0 Then
			' initialize filter and prompt
			Me.Suspend()
			With CadPanel.Selector
				.EntityFilter = AddressOf FilterEntities
				lConsolePrompt = "Select fill entities or meshing points: "
				.BeginTransaction(New TransactionArgs(Me, AddressOf Selector_TransactionEnded, Nothing))
			End With
		Else
			Selector_TransactionEnded(Nothing)
		End If

	End Sub

	Private Sub CreateMesh()

		Dim newMesh As New TormeVex.Meshing.Mesh
		' Sorting by draw order before priorities are handed out makes each shape's priority
		' follow draw order rather than pick order.
		fillEnts.Sort(eEntity.DrawOrderComparer)
		If holeEnts.Count > 0 Then
			holeEnts.Sort(eEntity.DrawOrderComparer)
		End If

		' load shapes and set priorities so that data entities take precedence
		Dim priority As Integer
		' Priority starts at 0 and rises by one for each shape loaded, across plain shapes, hatch
		' fills, hatch holes and hole entities. For example, two fill polygons and one hole entity
		' get 0, 1 and 2.
		For Each e As eEntity In fillEnts
			Dim ecp As IeMeshableShape
			Dim hatch As eHatch
			If GetType(IeMeshableShape).IsAssignableFrom(e.GetType) Then
				ecp = DirectCast(e, IeMeshableShape)
				Dim meshingShape As New Mesh.ShapeCP(ecp, newMesh)
				meshingShape.Priority = priority
				newMesh.InputShapes.Add(meshingShape, False)
				priority += 1
			ElseIf GetType(eHatch).IsAssignableFrom(e.GetType) Then
				hatch = DirectCast(e, eHatch)
				For Each shape As IeShape In hatch.Fills
					If GetType(IeMeshableShape).IsAssignableFrom(shape.GetType) Then
						Dim meshingShape As New Mesh.ShapeCP(DirectCast(shape, IeMeshableShape), newMesh)
						meshingShape.Priority = priority
						newMesh.InputShapes.Add(meshingShape, False)
						priority += 1
					End If
				Next
				For Each shape As IeShape In hatch.Holes
					If GetType(IeMeshableShape).IsAssignableFrom(shape.GetType) Then
						Dim meshingShape As New Mesh.ShapeCP(DirectCast(shape, IeMeshableShape), newMesh)
						meshingShape.Priority = priority
						meshingShape.IsHole = True
						newMesh.InputShapes.Add(meshingShape, False)
						priority += 1
					End If
				Next
			Else
				' FilterEntities admits only meshable shapes, hatches and points, so anything else
				' reaching here is taken as an ePoint and becomes a mesh input point.
				newMesh.InputPoints.Add(DirectCast(e, ePoint).Location, False)
			End If
		Next
		For Each e As eEntity In holeEnts
			' The cast is unchecked because the hole-stage filter admits only IeMeshableShape.
			' Hole entities get priorities above every fill shape.
			Dim meshingShape As New Mesh.ShapeCP(CType(e, IeMeshableShape), newMesh)
			meshingShape.Priority = priority
			meshingShape.IsHole = True
			newMesh.InputShapes.Add(meshingShape, False)
			priority += 1
		Next

		' A selection of hatches with no meshable fills or holes can leave both inputs empty.
		If newMesh.InputShapes.Count = 0 AndAlso newMesh.InputPoints.Count = 0 Then
			EndTransaction(TransactorResultEnum.Failed, "failed; no shapes or points selected.")
			Exit Sub
		End If

		Dim extents As New BoundingBox
		' The extents cover only the fill entities; they size the default target and the
		' invalid-shape and invalid-element dialogs.
		BoundingBox.CalculateExtents(extents, False, fillEnts)
		Using mof As New MeshOptionsDialog
		' init default mesh control values
		With mof.MeshOptionsControl1
			.LengthUnits = CadPanel.LengthUnits
			' The default target size is capped at 5% of the extents' diagonal. For example, a 300
			' by 400 region has a diagonal of 500, so a default above 25 is lowered to 25.
			If .tbTargetSize.Number > extents.Diagonal * 0.05 Then
				.tbTargetSize.SetNumber(extents.Diagonal * 0.05)
			End If
		End With

		Dim result As DialogResult = mof.ShowDialog(CadPanel)
		If result = Windows.Forms.DialogResult.Cancel Then
			EndTransaction(TransactorResultEnum.Canceled, "canceled.")
			Exit Sub
		End If

		' assign mesh parameters from options dialog
		mof.MeshOptionsControl1.AssignTo(newMesh)
		newMesh.DialogOwner = CadPanel
		' find mesh
		Mesh.FindMesh(newMesh)
		' handle invalid mesh
		If newMesh.Status = Mesh.StatusEnum.Canceled Then
			' A canceled mesh is reported in one of three ways: with no message, with a dialog
			' listing the invalid shapes, or with the error message alone.
			If newMesh.ErrorMessage = "" Then
				EndTransaction(TransactorResultEnum.Canceled, "canceled (no error message available).")
				Exit Sub
			ElseIf Not newMesh.InvalidShapes Is Nothing Then
				Using meshInvalidShapesDialog As New MeshInvalidShapesDialog(CadPanel, newMesh.InvalidShapes, extents)
					meshInvalidShapesDialog.ShowDialog(CadPanel)
					' Deleting shapes in the dialog changes the drawing, so the result is
					' Successful even though the message reports the cancellation.
					If meshInvalidShapesDialog.ShapesDeleted Then
						EndTransaction(TransactorResultEnum.Successful, "canceled: " & newMesh.ErrorMessage)
					Else
						EndTransaction(TransactorResultEnum.Canceled, "canceled: " & newMesh.ErrorMessage)
					End If
				End Using
				Exit Sub
			Else
				EndTransaction(TransactorResultEnum.Canceled, "canceled; error message: " & newMesh.ErrorMessage)
				Exit Sub
			End If
		End If

		' create invalid element and mesh entities
		' creating these as entities makes it easier to delete them
		If newMesh.ElementCount > 0 Then
			' Connectivity files are written only if a folder is confirmed; dismissing the folder
			' dialog still lets the mesh entities be created.
			If mof.chkbCreateConn.Checked Then
				Dim fbd As New FolderBrowserDialog
				fbd.SelectedPath = My.Computer.FileSystem.SpecialDirectories.Desktop
				fbd.Description = "Select folder in which to save connectivity files:"
				Dim diaresult As DialogResult = fbd.ShowDialog(CadPanel)
				If diaresult = Windows.Forms.DialogResult.OK Then
					Mesh.WriteConnectivityFiles(newMesh, fbd.SelectedPath)
				End If
			End If

			Dim newEnts As New List(Of eEntity)
			Dim invalidElements As New List(Of Mesh.Element)
			Dim newCadShape As eShape = Nothing
			For Each element As Mesh.Element In newMesh.Elements
				' Elements that GetCadShape cannot turn into a CAD shape are collected for a
				' dialog instead of aborting, so the valid elements are still added.
				If Mesh.Element.GetCadShape(element, CadPanel.CurrentEntityList, newCadShape) Then
					newEnts.Add(newCadShape, False)
				Else
					invalidElements.Add(element, False)
				End If
			Next
			' create dialog for invalid elements, if any
			If invalidElements.Count > 0 Then
				Using meshInvalidElementsDialog As New MeshInvalidElementsDialog(CadPanel, invalidElements.ReadOnlyList, extents)
					meshInvalidElementsDialog.ShowDialog(CadPanel)
				End Using
			End If

			' add valid mesh entities 
			CadPanel.CurrentEntityList.Open()
			CadPanel.CurrentEntityList.AddRange(newEnts)
			If mof.chkbDelete.Checked Then
				' The fill and hole entities are copied to a separate list before RemoveRange, so
				' the removal does not run over the command's own collections.
				Dim ents0 As New List(Of eEntity)
				For Each ent As eEntity In fillEnts
					ents0.Add(ent, False)
				Next
				For Each ent As eEntity In holeEnts
					ents0.Add(ent, False)
				Next
				CadPanel.CurrentEntityList.RemoveRange(ents0)
			End If
			CadPanel.CurrentEntityList.Close()

			EndTransaction(TransactorResultEnum.Successful, "")
		Else
			EndTransaction(TransactorResultEnum.Failed, "meshing resulted in no elements.")
		End If
		End Using

	End Sub


	''' <summary>
	''' During hole selection the fill picks are already deselected, so they are drawn highlighted
	''' here to stay visible.
	''' </summary>
	Protected Friend Overrides Sub DrawTemp(g As Graphics)
		If isSelectingHoles Then
			' draw fill ents
			CadPanel.Highlight(g, fillEnts, DrawContextEnum.SelectedTemp)
		End If
		MyBase.DrawTemp(g)
	End Sub

	''' <summary>
	''' Clearing the lists and the flag here means every end of the command leaves the instance
	''' ready for a fresh run.
	''' </summary>
	Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
		fillEnts.Clear()
		holeEnts.Clear()
		isSelectingHoles = False
		MyBase.EndTransaction(result, returnMessage)
	End Sub

	''' <summary>
	''' In hole mode only meshable shapes that are not already fill picks pass; in fill mode
	''' meshable shapes, hatches and points pass.
	''' </summary>
	Private Function FilterEntities(ByVal e As eEntity) As Boolean
		If isSelectingHoles Then
			If Not GetType(IeMeshableShape).IsAssignableFrom(e.GetType) Then
				Return False
			End If
			If fillEnts.Contains(e) Then
				Return False
			End If
			Return True
		Else
			' point not IeMeshableShape, so check it here
			If Not GetType(IeMeshableShape).IsAssignableFrom(e.GetType) AndAlso _
				Not GetType(eHatch).IsAssignableFrom(e.GetType) AndAlso _
				Not GetType(ePoint).IsAssignableFrom(e.GetType) Then
				Return False
			End If
			Return True
		End If
	End Function


	''' <summary>constructor </summary>
	Public Sub New(cp As CadPanel)
		MyBase.New(cp, "Mesh")
		MyBase.lStatusMessage = "Create mesh: "
	End Sub

	Protected Overridable Sub Selector_TransactionEnded(ByVal e As TransactionArgs)

		' e is Nothing only when BeginTransaction calls this directly, in which case the command
		' was never suspended and there is nothing to resume.
		If Not e Is Nothing Then
			Me.Resume(False, False)
			If e.Result = TransactorResultEnum.Canceled Then
				EndTransaction(TransactorResultEnum.Canceled, "canceled.")
				Exit Sub
			End If
		End If

		If isSelectingHoles Then
			' Picking no holes is allowed; meshing then proceeds with the fill picks alone.
			If CadPanel.SelectedEntityCount > 0 Then
				holeEnts.AddRange(CadPanel.SelectedEntities)
				CadPanel.DeselectEntities(False)
			End If

			CreateMesh()

		Else

			' Reached from BeginTransaction after filtering, or after the first selection; an
			' empty selection fails either way.
			If CadPanel.SelectedEntityCount = 0 Then
				EndTransaction(TransactorResultEnum.Failed, "failed; no fill or point entities selected.")
				Exit Sub
			End If

			' accumulate selected ents
			fillEnts.AddRange(CadPanel.SelectedEntities)
			CadPanel.DeselectEntities(False)

			Me.Suspend()
			With CadPanel.Selector
				.EntityFilter = AddressOf FilterEntities
				lConsolePrompt = "Select hole entities: "
				' The flag is set before the selector starts so the filter used during the pick,
				' and this handler when it returns, both see hole mode.
				isSelectingHoles = True
				.BeginTransaction(New TransactionArgs(Me, AddressOf Selector_TransactionEnded, Nothing, True))
			End With

		End If

	End Sub

	' implement icommand
	Public ReadOnly Property Category() As Integer Implements ItCommand.Category
		Get
			Return 5 ' paint
		End Get
	End Property
	Public ReadOnly Property Commands() As String() Implements ItCommand.Commands
		Get
			Return {"Mesh"}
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
			Return My.Resources.Icon_Mesh
		End Get
	End Property
	Public ReadOnly Property TipText() As String Implements ItCommand.TipText
		Get
			Return "Create mesh from shapes."
		End Get
	End Property


End Class
