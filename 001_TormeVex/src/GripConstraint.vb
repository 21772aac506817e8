' Looks up a grip on the CadPanel within the cursor's snap zone radius around a point and keeps
' it. Grip and HasGrip report the last ApplyConstraint result until Clear or the next call
' replaces it.
Imports MainClassLibrary

Friend Class GripConstraint
   Private lCadPanel As CadPanel
   Private lGrip As Grip
   Private lHasGrip As Boolean
   '
   Public ReadOnly Property Grip() As Grip
      Get
         Return lGrip
      End Get
   End Property

   Public ReadOnly Property HasGrip() As Boolean
      Get
         Return lHasGrip
      End Get
   End Property
   '
   Public Function ApplyConstraint(ByVal pointToConstrain As Vector2d) As Boolean
      '
      'Implementation does not leverage CurrentEntityList, as with SnapConstraint.
      '   because of the possibility of a grip entity belonging to a block-reference construct.
      Dim gp As Grip = lCadPanel.GetGripAt(pointToConstrain, lCadPanel.CursorCP.SnapZoneRadiusWCS)
      ' A grip counts only when its entity's IsOpen is False. Any miss resets both fields, so
      ' HasGrip never outlives a failed lookup.
      If gp IsNot Nothing AndAlso gp.Entity.IsOpen = False Then
         lGrip = gp
         Vector2d.Assign(lGrip.GrippedPoint, pointToConstrain)
         lHasGrip = True
         Return True
      End If
      lGrip = Nothing
      lHasGrip = False
      Return False
   End Function

   Public Sub Clear()
      lGrip = Nothing
      lHasGrip = False
   End Sub

   Public Sub New(ByVal cp As CadPanel)
      lCadPanel = cp
   End Sub
End Class
