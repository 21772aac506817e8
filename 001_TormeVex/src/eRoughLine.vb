Imports MainClassLibrary

''' <summary>
''' Strokes its base polyline with offsets read in order from a fixed table and alternating sides,
''' so the same base line always yields the same rough shape.
''' </summary>
Public Class eRoughLine : Inherits ePolylineSpecial

  ''' <summary>
  ''' Amplitude is specified as a percentage of the AnnotationScale.
  ''' </summary>
  Private lAmplitude As Double = 0.25

  ''' <summary>
  ''' Must equal lAmplitude × lMetaScale. The setters and the constructor recompute it, and
  ''' Transform scales it together with lMetaScale.
  ''' </summary>
  Private amplitudeMS As Double
  Private lMetaScale As Double = 1
  ''' <summary>
  ''' Entries lie between 0 and 1 and scale the offset. They are read cyclically across all segments
  ''' of one update.
  ''' </summary>
  Private Shared roughArray As Double() = _
    {0.7, 0.84, 0.19, 0.46, 0.89, 0.3, 0.53, 0.19, 0.46, 0.31, 0.07, 0.6, 0.15, 0.77, 0.02, 0.53, 0.39, 0.62, 0.88, 0.65, 1, _
     0.75, 0.46, 0.45, 0.58, 0.41, 0.78, 0.36, 0.88, 0.02, 0.66, 0.49, 0.18, 0.09, 0.11, 0.69, 0.36, 0.32, 1, _
     0.53, 0.07, 0.32, 0.56, 0.43, 0.67, 0.23, 0.63, 0.69, 0.85, 0.29, 0.61, 0.84, 0.69, 0.33, 0.8, 0.95, 0.37, 0.74, 0.88, _
     0.48, 0.53, 0.17, 0.31, 0.44, 0.65, 0.58, 0.41, 0.06, 0.66, 0.33, 0.16, 0.07, 0.62, 0.35, 0.59, 0.67, 0.19, 0.03, 0.78, _
     0.35, 0.78, 0.08, 0.51, 0.59, 0.42, 0.82, 0.8, 0.86, 0.29, 0.16, 0.32, 0.62, 0.44, 0.52, 0, 0.9, 0.01, 0.12, 0.79, 0.09}

  ''' <summary>
  ''' Amplitude is the radial offset the eRoughLine should extend.
  ''' Its units are relative to the units of the eRoughLine. 
  ''' The Amplitude is specified as a percentage of the AnnotationScale.
  ''' </summary>
  ''' <remarks>
  ''' An image of how the amplitude variable affects the eRoughLine
  ''' (40 * amplitude = R)
  '''        /\       P0       /\        
  '''       /  \      ///     /  \    
  '''      /    \    / ///   /    \ 
  '''   ..~      \.. /   / \./      ~...
  '''      P1      \/R            P2      
  ''' </remarks>
  <UnitsProvider("CadPanel", 2), NumericValidationAttributes(UseRangeEnum.Minimum, 0, 1, True, False, False)> _
  Public Property Amplitude() As Double
    Get
      Return lAmplitude
    End Get
    Set(ByVal value As Double)
      If Not IsOpen Then Throw New System.Exception("Not Open for editing; use 'Open' method first.")
      lAmplitude = value : amplitudeMS = lAmplitude * lMetaScale
      Call UpdateConstrainedPolyline()
    End Set
  End Property

  ''' <summary>
  ''' MetaScale supports entities which contain other entities.
  ''' MetaScale is the relative units between an object and another coordinate system,
  ''' and is only used when compensating for object modifications that result 
  ''' from drafting.
  ''' </summary>
  ''' <remarks>
  ''' Because the BaseLine is defined by a temporary cPolyline, it is not meta data that
  ''' defines the original intended design: a RoughLine (which is, I suppose itself meta 
  ''' data). All entities need to span multiple scale ratios, and therefore they all
  ''' have a MetaScale property.
  ''' </remarks>
  Public Property MetaScale() As Double
    Get
      Return lMetaScale
    End Get
    Set(ByVal value As Double)
      If Not IsOpen Then Throw New System.Exception("Not open for changes. Call 'Open' method first.")
      lMetaScale = value : amplitudeMS = lAmplitude * lMetaScale
      Call UpdateConstrainedPolyline()
    End Set
  End Property

  ''' <summary>
  ''' See eText(ByVal eLst As EntityList) for more coments.
  ''' </summary>
  ''' <param name="eLst">
  ''' The EntityList that has THE global Cadpanel EntityClasses array that this 
  ''' eLine (and all the other entity instances) uses for its cLine = EntityClass.
  ''' 
  ''' The Amplitude variable is capped to double max table value (1), and the table 
  ''' entries will not exceed 1 (even though the Amplitude property does).
  ''' </param>
  Public Sub New(ByVal eLst As EntityList)
    MyBase.New(eLst, eLst.CadPanel.GetEntityClass(GetType(cRoughLine)))
    ' Overrides the field's 0.25; for example, AnnotationScale 2 gives an amplitude of 0.2.
    lAmplitude = eLst.AnnotationScale * 0.1
    amplitudeMS = lAmplitude * lMetaScale
  End Sub

  Public Shadows ReadOnly Property EntityClass() As cRoughLine
    Get
      Return CType(MyBase.EntityClass, cRoughLine)
    End Get
  End Property

  ''' <summary>
  ''' Create the new polyline to stroke, and modify if for the arcs.
  ''' </summary>
  ''' <param name="ps">The BaseLine.Points being read-only.</param>
  ''' <param name="points">This list is a new, blank, properly instantiated list.</param>
  ''' <param name="arcGrips">The second argument is a list of grips defined by arc segments.
  '''  In this case, since the function does not add a grip (point adding option,) 
  ''' arcGrips is ignored.</param>
  Protected Overrides Sub UpdateConstrainedPolylineInternal(ByRef ps As MainClassLibrary.ReadOnlyList(Of MainClassLibrary.Vector2d), ByRef points As MainClassLibrary.List(Of MainClassLibrary.Vector2d), ByRef arcGrips As MainClassLibrary.List(Of MainClassLibrary.Vector2d))
    ' cnt is not reset per segment, so the table continues from where the previous segment
    ' stopped.
    Dim r As Double, tbe As Integer, cnt As Integer = 0
    Dim angStp As Double, ang As Double, sa As Double
    Dim p0, p1 As Vector2d, pScale As Double, offs As Double, prj As Vector2d
    Dim psgm As Vector2d, psgmSq As Vector2d, a As ArcData
    Dim lngth As Double
    For i As Integer = 0 To ps.Count - 2
      p0 = ps(i) : p1 = ps(i + 1)
      ' The arc data is stored at the grip vertex p1 and spans p0 through p1 to the next vertex.
      ' Its vertices replace both segments, so i is advanced past the segment starting at p1.
      If IsArcVertex(p1) AndAlso Not GetArcData(p1).IsLine Then
        'Make 100 new vertices for each length of amplitudeMS along the radius of the ArcData.
        a = GetArcData(p1)
        lngth = 2 * a.Radius * Math.Abs(a.SweepAngle)
        ' The step count is at most 100. For example, radius 10, sweep π/2 and amplitudeMS 0.25
        ' give 31.4 / 3 / 0.25 ≈ 42 steps. A zero amplitudeMS divides to infinity, and Min then
        ' yields 100.
        tbe = CInt(Math.Min(100, lngth / 3 / amplitudeMS))
        angStp = a.SweepAngle / tbe
        ang = 0 : sa = a.StartAngle
        points.Add(p0.Clone, False) 'The first point.
        pScale = 1.0
        prj = New Vector2d
        ' With 0 or 1 steps this loop adds nothing, and only the first point is emitted.
        For j As Integer = 1 To tbe - 1
          ang += angStp : sa += angStp
          r = roughArray(cnt)
          cnt = cnt + 1 : If cnt >= roughArray.Length Then cnt = 0
          offs = pScale * r * amplitudeMS
          ' The offset is radial at the vertex's own angle, and pScale flips its sign each step so
          ' the vertices zigzag across the arc.
          prj.SetValues(Math.Cos(sa) * offs, Math.Sin(sa) * offs)
          points.Add(Vector2d.GetRotated(p0, a.Center, ang) + prj, False)
          pScale = pScale * -1
        Next
        i += 1
      Else
        'Make 100 new vertices for each length of amplitudeMS.
        psgm = p1 - p0 : lngth = VectorBase.Magnitude(psgm)
        ' A zero-length segment adds no points, not even its start.
        If lngth > 0 Then
          Vector2d.ConvertToUnitVector(psgm)
          prj = Vector2d.GetRotated90(psgm, False)
          VectorBase.Scale(prj, amplitudeMS)
          tbe = CInt(Math.Min(100, (lngth / 3 / amplitudeMS)))
          ' psgm becomes one step. For example, length 12 with amplitudeMS 0.25 gives 16 steps of
          ' 0.75 and 15 offset vertices.
          psgm = psgm * (lngth / tbe) : psgmSq = psgm.Clone
          points.Add(p0.Clone, False) 'The first point.
          For j As Integer = 1 To tbe - 1
            r = roughArray(cnt)
            cnt = cnt + 1 : If cnt >= roughArray.Length Then cnt = 0
            points.Add(p0 + psgmSq + prj * r, False)
            VectorBase.Add(psgmSq, psgm)
            VectorBase.Scale(prj, -1)
          Next
        End If
      End If
    Next
    ' Each segment adds only its start point, so the final vertex is added once here.
    points.Add(ps.Last.Clone, False)
  End Sub

  Public Class cRoughLine : Inherits cPolylineSpecial
    Implements IcAssignPartialHomogeneous

    ''' <summary>
    ''' Also adds the MetaScale property to the cPolylineSpecific list.
    ''' </summary>
    Private Shared lIOPropertyNames As String() = New String() {"Amplitude", "MetaScale"}

    Public Overrides ReadOnly Property Editor As EntityEditorClassSpecific
      Get
        Return New EntityEditorRoughline(Me.CadPanel)
      End Get
    End Property

    Public Overrides ReadOnly Property eType() As System.Type
      Get
        Return GetType(eRoughLine)
      End Get
    End Property

    Protected Friend Overrides ReadOnly Property IOPropertyNames() As String()
      Get
        Return lIOPropertyNames
      End Get
    End Property

    Protected Friend Overrides Sub Assign(source As eEntity, dest As eEntity)
      Me.AssignPartialHomogeneous(source, dest)
      Dim src = CType(source, eRoughLine)
      ' MetaScale and amplitudeMS are copied only by Assign; AssignPartialHomogeneous copies the
      ' amplitude and scales it by the destination's own MetaScale.
      With CType(dest, eRoughLine)
        .lMetaScale = src.lMetaScale : .amplitudeMS = src.amplitudeMS
      End With
      MyBase.Assign(source, dest)
    End Sub

    Public Sub AssignPartialHomogeneous(ByVal source As eEntity, ByVal dest As eEntity) Implements IcAssignPartialHomogeneous.AssignPartialHomogeneous
      Dim src = CType(source, eRoughLine)
      With CType(dest, eRoughLine)
        .lAmplitude = src.lAmplitude : .amplitudeMS = .lAmplitude * .lMetaScale
      End With
    End Sub

    Public Overrides Function GetNew(ByVal eLst As EntityList) As eEntity
      Return New eRoughLine(eLst)
    End Function

    Public Sub New(cp As CadPanel)
      MyBase.New(cp, "RoughLine")
    End Sub

    ''' <summary>
    ''' The ScaleRatio argument is used as the basis for the following mathematical derivation:
    ''' The AmplitudeMS becomes less at ratios &lt; 1 and more at ratios &gt; 1.
    ''' </summary>
    Public Overrides Sub Transform(ByVal e As IeEntity, ByVal tp As TransformProvider, ByVal inverse As Boolean, ByVal annoMetaScale As Double)
      Dim er = CType(e, eRoughLine)
      ' Scaling both values keeps amplitudeMS equal to lAmplitude × lMetaScale. For example, scale
      ' 2 turns metascale 1 into 2 and amplitudeMS 0.25 into 0.5, and the inverse divides them
      ' back. No Open check is made here.
      If inverse Then
        er.lMetaScale = er.lMetaScale / tp.Scale
        er.amplitudeMS /= tp.Scale
      Else
        er.lMetaScale = er.lMetaScale * tp.Scale
        er.amplitudeMS *= tp.Scale
      End If
      MyBase.Transform(e, tp, inverse, annoMetaScale)
    End Sub

  End Class

End Class
