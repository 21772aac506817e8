' Keeps a list of parent entities paired index by index with opened clones, the children, so that
' edits can be previewed on the clones before they are written back. Mirror, Rotate, Scale and
' Translate hand each parent, or its selected grips, to the entity's class together with the
' matching child. DrawChildren and DrawGrips render the clones. Emancipate ends the session once:
' it either returns the closed clones as new entities or copies them onto the parents under one
' undo record. After that the edit methods throw until Clear resets the state.
Imports MainClassLibrary

''' <summary>
''' Used to create shadows for the entities of a parent EntityList and
''' to handle combined edits
''' </summary>
Public Class EntityShadows

  ''' <summary>
  ''' Chooses what Emancipate hands back: the clones themselves, or the parents after the clones
  ''' have been copied onto them.
  ''' </summary>
  Public Enum MatchTypeEnum
    Children = 1
    Parents = 2
  End Enum

#Region "  Fields: Object References"
  ''' <summary>
  ''' Extents of the parents, computed on first read and kept until Clear discards them.
  ''' </summary>
  Private lBoundingBoxParents As BoundingBox
  Private cadPanel As CadPanel
#End Region  ' Object References

#Region "  Fields: Other"
  ''' <summary>
  ''' Clones, each kept at the same index as its parent in lParents; every add and remove changes
  ''' both lists so that this pairing holds.
  ''' </summary>
  Private lChildren As New List(Of eEntity)
  ''' <summary>
  ''' Set by Emancipate; it blocks a second Emancipate and all transform methods until Clear.
  ''' </summary>
  Private lIsEmancipated As Boolean
  Private isSorted As Boolean
  Private lParents As New List(Of eEntity)
  ''' <summary>
  ''' Selected grips grouped by the entity that owns them; they are looked up by parent, and each
  ''' grip's Index is reused on the parent's clone.
  ''' </summary>
  Private lSelectedGrips As New Dictionary(Of eEntity, List(Of Grip))
#End Region ' Other

#Region "  Constructors"
  Sub New(cp As CadPanel)
    cadPanel = cp
  End Sub
#End Region  ' Constructors

#Region "  Properties"
  ''' <summary>
  ''' Computed from the parents on first read, then returned unchanged until Clear drops the cached
  ''' box.
  ''' </summary>
  Public ReadOnly Property BoundingBoxParents As BoundingBox
    Get
      If lBoundingBoxParents Is Nothing Then
        lBoundingBoxParents = New BoundingBox
        BoundingBox.CalculateExtents(lBoundingBoxParents, False, lParents)
      End If
      Return lBoundingBoxParents
    End Get
  End Property

  Public ReadOnly Property Children As ReadOnlyList(Of eEntity)
    Get
      Return lChildren.ReadOnlyList
    End Get
  End Property

  Public ReadOnly Property Count As Integer
    Get
      Return lParents.Count
    End Get
  End Property

  Public ReadOnly Property IsEmancipated As Boolean
    Get
      Return lIsEmancipated
    End Get
  End Property

  Public ReadOnly Property Parents As ReadOnlyList(Of eEntity)
    Get
      Return lParents.ReadOnlyList
    End Get
  End Property

#End Region ' Properties

#Region "  Methods"
  ''' <summary>
  ''' Groups grips by owning entity, and adds each entity seen for the first time as a parent
  ''' through AddEntities, which gives it a clone. Example: grips g1 and g2 on A and g3 on B create
  ''' keys A and B, and A and B are each added once.
  ''' </summary>
  Public Sub AddGrips(value As IEnumerable(Of Grip))
    If value Is Nothing Then Exit Sub
    Dim key As eEntity
    Dim newEnts As New List(Of eEntity)({})
    For Each g As Grip In value
      key = g.Entity
      If Not lSelectedGrips.ContainsKey(key) Then
        lSelectedGrips.Add(key, New List(Of Grip)({}))
        newEnts.Add(key, False)
      End If
      lSelectedGrips(g.Entity).Add(g, False)
    Next
    AddEntities(newEnts)
  End Sub

  ''' <summary>
  ''' Each entity that is not yet a parent is cloned, the clone is opened, and both are appended at
  ''' the same position. Entities already present are skipped, so repeated calls never create a
  ''' second clone. Every element must be an eEntity, or the loop's cast fails.
  ''' </summary>
  Public Sub AddEntities(parentEntities As IEnumerable)
    Dim childEnt As eEntity
    For Each parentEnt As eEntity In parentEntities
      If Not lParents.Contains(parentEnt) Then
        childEnt = parentEnt.Clone
        childEnt.Open()
        lParents.Add(parentEnt, False)
        lChildren.Add(childEnt, False)
      End If
    Next
  End Sub

  ''' <summary>
  ''' Returns the object to its empty, editable state, including after Emancipate.
  ''' </summary>
  Public Sub Clear()
    lChildren.Clear()
    lParents.Clear()
    If lBoundingBoxParents IsNot Nothing Then
      lBoundingBoxParents = Nothing
    End If
    lSelectedGrips.Clear()
    lIsEmancipated = False
  End Sub

  Public Sub DrawChildren(g As Graphics, cp As CadPanel)
    ' Sorts the parents by draw order, passing the children along, then draws the clones with the
    ' panel's current entity list, colors and view limit.
    If Not isSorted Then lParents.SortStacked(eEntity.DrawOrderComparer, lChildren)
    Dim drawArgs As New DrawArgs(cadPanel.CurrentEntityList, g, cp, cp, DrawContextEnum.Normal,
                                 cadPanel.DisplayAlternateColors, cadPanel.BackColor) With {.ViewLimit = cp.CurrentViewLimit}
    eEntity.Draw(lChildren, drawArgs)
  End Sub

  Friend Sub DrawGrips(g As Graphics, t As ITransformPCS)
    ' The child enumerator advances once per parent so that both stay at the same index; for each
    ' selected grip of a parent, the grip with the same Index on the clone is drawn as a tracking
    ' grip.
    Dim shadowEnumerator As IEnumerator(Of eEntity) = lChildren.GetEnumerator
    Dim shadowEnt As eEntity
    Dim g1 As Grip
    For Each parentEnt As eEntity In lParents
      shadowEnumerator.MoveNext()
      If lSelectedGrips.ContainsKey(parentEnt) Then
        For Each g2 As Grip In lSelectedGrips(parentEnt)
          shadowEnt = shadowEnumerator.Current
          g1 = shadowEnt.Grips(g2.Index)
          Grip.DrawTracking(g1, g, t)
        Next
      End If
    Next
  End Sub

  Public Function Emancipate(matchType As MatchTypeEnum) As List(Of eEntity)
    ' Emancipation is one-way: a second call throws until Clear resets the flag.
    If lIsEmancipated Then Throw New Exception("Already emancipated.")
    lIsEmancipated = True
    isSorted = False
    Dim childEnt0 As eEntity
    Dim shadowEnumerator As IEnumerator(Of eEntity)
    Dim shadowEnt As eEntity
    Select Case matchType
      Case MatchTypeEnum.Children '---------------------------------------------
        ' With no children, the empty child list itself is returned, before lParents.Item(0) would
        ' be read.
        If lChildren.Count = 0 Then Return lChildren
        ' The clones are closed before they are handed out as finished entities.
        For Each childEnt0 In lChildren
          childEnt0.Close()
        Next
        ' The copy is passed to SortStacked only when the first parent has an EntityList;
        ' otherwise it keeps insertion order.
        Dim shadowSorted As List(Of eEntity) = lChildren.Clone()
        Dim eList1 As EntityList = lParents.Item(0).EntityList
        If eList1 IsNot Nothing Then
          lParents.SortStacked(eEntity.DrawOrderComparer, shadowSorted)
        End If
        Return shadowSorted
      Case MatchTypeEnum.Parents   '--------------------------------------------
        shadowEnumerator = lChildren.GetEnumerator
        ' We want to record parents in the undo stack.
        Dim suppressUndo As Boolean = cadPanel.SuppressUndo
        If Not suppressUndo Then
          cadPanel.UndoStack.CurrentUndoSet.AddModified(lParents)
          cadPanel.SuppressUndo = True
        End If
        ' All parents are opened first; then each one receives its clone, in the same order as
        ' lChildren.
        For Each parentEnt As eEntity In lParents
          parentEnt.Open()
        Next
        For Each parentEnt As eEntity In lParents
          shadowEnumerator.MoveNext()
          shadowEnt = shadowEnumerator.Current
          ' When AssignAndCloseIfValid reports failure, the parent is closed here, so it is not
          ' left open after a failed assignment.
          If Not eEntity.AssignAndCloseIfValid(shadowEnt, parentEnt) Then
            parentEnt.Close()
          End If
        Next
        If Not suppressUndo Then cadPanel.SuppressUndo = False
        Return lParents
    End Select
    ' Reached only for a matchType value other than Children or Parents.
    Return Nothing
  End Function

  Public Sub ResetChildren()
    ' Walks parents and children in step and assigns each parent onto its clone, which discards
    ' the edits made to the shadows; the argument order matches the clone-onto-parent call in
    ' Emancipate.
    Dim childEnumerator As IEnumerator(Of eEntity) = lChildren.GetEnumerator
    Dim childEnt As eEntity
    For Each parentEnt As eEntity In lParents
      childEnumerator.MoveNext()
      childEnt = childEnumerator.Current
      eEntity.Assign(parentEnt, childEnt)
    Next
  End Sub

  Public Sub Remove(parent As eEntity)
    ' Unknown parents are ignored. The index is read before removal so that the clone at the same
    ' position is removed too.
    If Not lParents.Contains(parent) Then Exit Sub
    Dim indx As Integer = lParents.IndexOf(parent)
    lParents.Remove(parent)
    lChildren.RemoveAt(indx)
  End Sub

  Public Sub RemoveAt(index As Integer)
    ' Both lists are cut at the same positions to keep each parent paired with its clone.
    lParents.RemoveAt(index)
    lChildren.RemoveAt(index)
  End Sub

  Public Sub RemoveRange(index As Integer, count As Integer)
    lParents.RemoveRange(index, count)
    lChildren.RemoveRange(index, count)
  End Sub

  Public Sub Mirror(point0 As Vector2d, point1 As Vector2d,
                    onlySelectedGrips As Boolean)
    ' With onlySelectedGrips, only parents that own selected grips are passed to their entity
    ' class, together with those grips, and the other clones stay untouched; otherwise the whole
    ' parent and its clone are passed. Example: with parents A and B and grips only on B, only B's
    ' grips are mirrored onto B's clone.
    If lIsEmancipated Then Throw New Exception("Already emancipated.")
    Dim childEnum As IEnumerator(Of eEntity) = lChildren.GetEnumerator
    For Each parentEnt As eEntity In lParents
      childEnum.MoveNext()
      If onlySelectedGrips Then
        If lSelectedGrips.ContainsKey(parentEnt) Then
          parentEnt.EntityClass.Mirror(lSelectedGrips(parentEnt), childEnum.Current,
                                       point0, point1)
        End If
      Else
        parentEnt.EntityClass.Mirror(parentEnt, childEnum.Current, point0, point1)
      End If
    Next
  End Sub

  Public Sub Rotate(centerPoint As Vector2d, angle As Double,
                    onlySelectedGrips As Boolean)
    ' Uses the same parent-child stepping and grip filtering as Mirror, passing the center point
    ' and the angle.
    If lIsEmancipated Then Throw New Exception("Already emancipated.")
    Dim childEnum As IEnumerator(Of eEntity) = lChildren.GetEnumerator
    For Each parentEnt As eEntity In lParents
      childEnum.MoveNext()
      If onlySelectedGrips Then
        If lSelectedGrips.ContainsKey(parentEnt) Then
          parentEnt.EntityClass.Rotate(lSelectedGrips(parentEnt), childEnum.Current,
                                       centerPoint, angle)
        End If
      Else
        parentEnt.EntityClass.Rotate(parentEnt, childEnum.Current, centerPoint, angle)
      End If
    Next
  End Sub

  Public Sub Scale(basePoint As Vector2d, factor As Double,
                   onlySelectedGrips As Boolean)
    ' Uses the same parent-child stepping and grip filtering as Mirror, passing the base point and
    ' the factor.
    If lIsEmancipated Then Throw New Exception("Already emancipated.")
    Dim childEnum As IEnumerator(Of eEntity) = lChildren.GetEnumerator
    For Each parentEnt As eEntity In lParents
      childEnum.MoveNext()
      If onlySelectedGrips Then
        If lSelectedGrips.ContainsKey(parentEnt) Then
          parentEnt.EntityClass.Scale(lSelectedGrips(parentEnt), childEnum.Current,
                                      basePoint, factor)
        End If
      Else
        parentEnt.EntityClass.Scale(parentEnt, childEnum.Current, basePoint, factor)
      End If
    Next
  End Sub

  Public Sub Translate(v As Vector2d, onlySelectedGrips As Boolean)
    ' Uses the same parent-child stepping and grip filtering as Mirror, passing the offset vector.
    If lIsEmancipated Then Throw New Exception("Already emancipated.")
    Dim childEnum As IEnumerator(Of eEntity) = lChildren.GetEnumerator
    For Each parentEnt As eEntity In lParents
      childEnum.MoveNext()
      If onlySelectedGrips Then
        If lSelectedGrips.ContainsKey(parentEnt) Then
          parentEnt.EntityClass.Translate(lSelectedGrips(parentEnt), childEnum.Current, v)
        End If
      Else
        parentEnt.EntityClass.Translate(parentEnt, childEnum.Current, v)
      End If
    Next
  End Sub
#End Region  ' Methods

End Class
