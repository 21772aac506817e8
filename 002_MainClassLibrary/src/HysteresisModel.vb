''' <summary>
''' Models a force–deformation history against a backbone curve that is supplied at construction and
''' kept for the object's lifetime. The model tracks the current deformation D, force F and
''' stiffness K, the recorded deformation and force histories, and two state markers.
''' ResetHysteresis first checks the backbone, then returns every piece of this state to the elastic
''' starting point. Setting EDF or HysteresisType raises Changed with that property's name.
''' IndexPair is a row/column pair that sorts by Index0 first, then by Index1.
''' </summary>
Public Class HysteresisModel
  Implements IRaisesObjectChangedEvent

  '* Events *'

  Public Event Changed As ObjectChangedEventHandler Implements IRaisesObjectChangedEvent.Changed

  '* Properties *'


  Protected lBackbone As BackboneCurveYULR
  ''' <summary>
  ''' Read-only because the backbone is set only by the constructor; every backbone value that
  ''' ResetHysteresis and UpdateCurrentBackbone read comes from this object.
  ''' </summary>
  Public ReadOnly Property Backbone As BackboneCurveYULR
    Get
      Return Me.lBackbone
    End Get
  End Property


  Private lD As Double
  <UnitsProvider("Backbone", 0)>
  Public Property D As Double
    Get
      Return Me.lD
    End Get
    Set(value As Double)
      ' Unlike EDF and HysteresisType, assigning D raises no Changed event.
      Me.lD = value
    End Set
  End Property


  ''' <summary>
  ''' Filled only by this class and emptied by ResetHysteresis; callers see it only through the
  ''' read-only wrapper.
  ''' </summary>
  Private lDs As New List(Of Double)({})
  <UnitsProvider("Backbone", 0)>
  Public ReadOnly Property Ds As ReadOnlyList(Of Double)
    Get
      Return Me.lDs.ReadOnlyList
    End Get
  End Property


  Private lF As Double
  <UnitsProvider("Backbone", 1)>
  Public ReadOnly Property F As Double
    Get
      Return Me.lF
    End Get
  End Property


  Private lFs As New List(Of Double)({})
  <UnitsProvider("Backbone", 1)>
  Public ReadOnly Property Fs As ReadOnlyList(Of Double)
    Get
      Return Me.lFs.ReadOnlyList
    End Get
  End Property


  Private lK As Double
  <UnitsProvider("Backbone", 2)>
  Public ReadOnly Property K As Double
    Get
      Return Me.lK
    End Get
  End Property


  Protected lEDF As Double
  <NumericValidationAttributes(UseRangeEnum.Both, 0, 1, False, False, False)>
  Public Property EDF As Double
    Get
      Return lEDF
    End Get
    Set(value As Double)
      ' The check happens before assignment, so a rejected value leaves lEDF unchanged and raises
      ' no event.
      If value < 0 Then
        Throw New Exception("Value must be greater than or equal to zero.")
      End If

      Me.lEDF = value

      ' The event is raised after storing, so handlers reading EDF see the new value.
      Me.OnChanged(New ObjectChangedEventArgs(Me, "EDF"))
    End Set
  End Property


  Protected lHysteresisType As HysteresisTypeEnum = HysteresisTypeEnum.FullLoop
  Public Overridable Property HysteresisType As HysteresisTypeEnum
    Get
      Return lHysteresisType
    End Get
    Set(value As HysteresisTypeEnum)
      lHysteresisType = value
      OnChanged(New ObjectChangedEventArgs(Me, "HysteresisType"))
    End Set
  End Property


  ''' <summary>
  ''' E is both the initial state and the state that ResetHysteresis restores.
  ''' </summary>
  Private lState0 As HystereticStateEnum = HystereticStateEnum.E
  ''' <summary>
  ''' Any code in the assembly can read this, but only this class and its subclasses can set it.
  ''' </summary>
  Protected Friend Property State0 As HystereticStateEnum
    Get
      Return Me.lState0
    End Get
    Protected Set(value As HystereticStateEnum)
      Me.lState0 = value
    End Set
  End Property


  Private lState1 As HystereticStateEnum = HystereticStateEnum.E
  Protected Friend Property State1 As HystereticStateEnum
    Get
      Return Me.lState1
    End Get
    Protected Set(value As HystereticStateEnum)
      Me.lState1 = value
    End Set
  End Property


#Region " Methods "
  '* Methods *'

  Protected Function GetBackboneText() As String
    Dim output As String = ""

    Return output
  End Function

  Public Sub New(ByVal b As BackboneCurveYULR)
    ' The reference is stored without a validity check; IsValid is first tested in
    ' ResetHysteresis.
    Me.lBackbone = b
  End Sub

  Protected Overridable Sub OnChanged(e As ObjectChangedEventArgs)
    RaiseEvent Changed(Me, e)
  End Sub

  Public Sub StaticPush(ByVal inputDeformations As IEnumerable(Of Double),
                        ByVal returnDeformations As List(Of Double),
                        ByVal returnForces As List(Of Double),
                        ByVal indexMarkers As List(Of Integer))

  End Sub

  Public Sub ResetHysteresis()
    ' Validity is tested before any field changes, so a throw leaves the previous hysteretic state
    ' intact.
    If Not lBackbone.IsValid Then
      Throw New Exception("Backbone curve invalid.")
    End If

    Me.lState0 = HystereticStateEnum.E
    Me.lState1 = HystereticStateEnum.E

    Me.lD = 0
    Me.lDs.Clear()
    Me.lDs0 = Nothing
    Me.lDs1 = Nothing

    Me.lF = 0
    Me.lFs.Clear()
    Me.lFs0 = Nothing
    Me.lFs1 = Nothing

    ' After a reset the tangent stiffness restarts at the backbone's elastic stiffness Ke, while D
    ' and F restart at zero.
    Me.lK = Me.lBackbone.Ke

    Me.lKs0 = Nothing
    Me.lKs1 = Nothing
  End Sub

  Private Sub UpdateCurrentBackbone()
    ' The current point goes first, and Ks gets one entry for each later point, so Ks is always
    ' one entry shorter than Ds. For example, the symmetric E branch gives five Ds entries and
    ' four Ks entries.
    Dim Ds As New List(Of Double)({}), Fs As New List(Of Double)({}), Ks As New List(Of Double)({})
    '* Add current (D, F) coordinate *'
    Ds.Add(Me.lD, False)
    Fs.Add(Me.lF, False)

    '* Add remaining points on backbone *'
    Select Case lState0
      Case HystereticStateEnum.E
        ' With a positive-only backbone, only the origin is appended, with slope Ke, and only when
        ' D > 0; otherwise the lists keep just the current point.
        If Me.lBackbone.BackboneSymmetry = BackboneSymmetryEnum.PositiveOnly Then
          If Not (Me.lD > 0) Then Exit Select
          Ds.Add(0, False)
          Fs.Add(0, False)
          Ks.Add(Me.lBackbone.Ke, False)
        Else
          Ds.Add(Me.lBackbone.DY0, False)
          Fs.Add(Me.lBackbone.FY0, False)
          Ks.Add(Me.lBackbone.Ke, False)
          Ds.Add(Me.lBackbone.DU0, False)
          Fs.Add(Me.lBackbone.FU0, False)
          Ks.Add(Me.lBackbone.KH0, False)
          ' DL0 is paired with FU0 and zero stiffness, so the force stays flat at FU0 between DU0
          ' and DL0.
          Ds.Add(Me.lBackbone.DL0, False)
          Fs.Add(Me.lBackbone.FU0, False)
          Ks.Add(0.0, False)
          Ds.Add(Me.lBackbone.DR0, False)
          Fs.Add(Me.lBackbone.FR0, False)
          Ks.Add(Me.lBackbone.KL0, False)
        End If

      Case HystereticStateEnum.Y
        If Me.lBackbone.BackboneSymmetry = BackboneSymmetryEnum.PositiveOnly Then
          If Not (Me.lD > 0) Then Exit Select
          Ds.Add(0, False)
          Fs.Add(0, False)
          Ks.Add(Me.lBackbone.Ke, False)
        Else
          Ds.Add(Me.lBackbone.DY0, False)
          Fs.Add(Me.lBackbone.FY0, False)
          Ks.Add(Me.lBackbone.Ke, False)
          ' In the Y state with D > 0, the origin is inserted between DY0 and DU0. The list then
          ' reads D, DY0, 0, DU0, DL0, DR0.
          If Me.lD > 0 Then
            Ds.Add(0, False)
            Fs.Add(0, False)
            Ks.Add(Me.lBackbone.Ke, False)
          End If
          Ds.Add(Me.lBackbone.DU0, False)
          Fs.Add(Me.lBackbone.FU0, False)
          Ks.Add(Me.lBackbone.KH0, False)
          Ds.Add(Me.lBackbone.DL0, False)
          Fs.Add(Me.lBackbone.FU0, False)
          Ks.Add(0.0, False)
          Ds.Add(Me.lBackbone.DR0, False)
          Fs.Add(Me.lBackbone.FR0, False)
          Ks.Add(Me.lBackbone.KL0, False)
        End If

      Case HystereticStateEnum.U

      Case HystereticStateEnum.L

      Case HystereticStateEnum.R

    End Select

  End Sub

  ''' <summary>
  ''' These segment arrays are cleared to Nothing by ResetHysteresis.
  ''' </summary>
  Private lDs0(), lDs1(), lFs0(), lFs1(), lKs0(), lKs1() As Double

#End Region 'Methods

End Class

#Region "IndexPair"

Public Structure IndexPair
  Implements System.IComparable(Of IndexPair)

  Public Index0 As Integer
  Public Index1 As Integer

  Public Function CompareTo(ByVal other As IndexPair) As Integer Implements IComparable(Of IndexPair).CompareTo
    ' Ordering is by Index0, with Index1 breaking ties. For example, comparing {1, 5} with {1, 2}
    ' gives 5 − 2 = 3, so {1, 5} sorts after {1, 2}.
    If Me.Index0 = other.Index0 Then
      Return (Me.Index1 - other.Index1)
    Else
      Return (Me.Index0 - other.Index0)
    End If
  End Function

  ''' <summary>
  ''' Row maps to Index0 and column maps to Index1.
  ''' </summary>
  Public Sub New(ByVal row As Integer, ByVal column As Integer)
    Me.Index0 = row
    Me.Index1 = column
  End Sub

  Public Overrides Function ToString() As String
    ' For example, Index0 = 1 and Index1 = 5 produce "{1, 5}".
    Return "{" & Index0.ToString & ", " & Index1.ToString & "}"
  End Function

End Structure

#End Region 'IndexPair
