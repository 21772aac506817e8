' Models plane shell elements for a finite element calculation. An abstract base holds isotropic
' material data (E, Nu, thickness) and keeps the derived shear modulus and plane-stress material
' matrix current whenever E or Nu changes. Three- and four-node subclasses expose their corner
' points both by name and through the default indexer. The four-node element builds its stiffness
' by evaluating the bilinear shape-function derivatives, the Jacobian and the strain-displacement
' matrix at each point of a 2x2 Gauss rule, and summing thickness × detJ × BᵀEB.
Imports MainClassLibrary

Public Class ShellModel

  ''' <summary>
  ''' Base element holding isotropic material data and thickness. G and Emat are computed at
  ''' construction and recomputed through the E and Nu setters.
  ''' </summary>
  Public MustInherit Class Element

    Private lE As Double = 2.9000000000000000E+04
    <NumericValidationAttributes(UseRangeEnum.Minimum, 0, 1, True, False, False)>
    Public Property E As Double
      Get
        Return lE
      End Get
      Set(value As Double)
        If value <= 0 Then Throw New Exception("Value must be greater than zero.")
        lE = value
        Update()
      End Set
    End Property

    Private ReadOnly lEmat As New Matrix(2, 2)
    Public ReadOnly Property Emat As Matrix
      Get
        Return lEmat
      End Get
    End Property

    Private lG As Double
    Public ReadOnly Property G As Double
      Get
        Return lG
      End Get
    End Property

    Private lNu As Double = 2.5000000000000000E-01
    <NumericValidationAttributes(UseRangeEnum.Minimum, 0, 1, True, False, False)>
    Public Property Nu As Double
      Get
        Return lNu
      End Get
      Set(value As Double)
        If value <= 0 Then Throw New Exception("Value must be greater than zero.")
        lNu = value
        Update()
      End Set
    End Property

    ''' <summary>
    ''' Recomputes G = E/(2(1+ν)) and the plane-stress matrix k·[1 ν 0; ν 1 0; 0 0 (1-ν)/2] with k =
    ''' E/(1-ν²). For the defaults E = 29000 and ν = 0.25 this gives G = 11600, k = 29000/0.9375 ≈
    ''' 30933.3, D12 ≈ 7733.3 and D33 = 11600, equal to G.
    ''' </summary>
    Private Sub Update()
      'Shear modulus
      lG = lE / 2 / (1.0 + lNu)
      'Material matrix
      Dim k As Double = lE / (1 - lNu ^ 2)
      lEmat(0, 0) = k                 'D11
      lEmat(0, 1) = k * lNu           'D12
      lEmat(1, 0) = k * lNu           'D21
      lEmat(1, 1) = k                 'D22
      lEmat(2, 2) = k * (1 - lNu) / 2 'D33
    End Sub

    ''' <summary>
    ''' Field initializers have already run here, so Update derives G and Emat from the default E
    ''' and Nu before any setter is called.
    ''' </summary>
    Protected Sub New()
      Update()
    End Sub

    Private lThickness As Double = 1.0000000000000000E+00
    <NumericValidationAttributes(UseRangeEnum.Minimum, 0, 1, True, False, False)>
    Public Property Thickness As Double
      Get
        Return lThickness
      End Get
      Set(value As Double)
        If value <= 0 Then Throw New Exception("Value must be greater than zero.")
        ' Thickness is not an input to G or Emat, so no Update is needed here.
        lThickness = value
      End Set
    End Property

    Public MustOverride ReadOnly Property PointCount As Integer
    Default Public MustOverride ReadOnly Property Points(index As Integer) As Vector2d

  End Class

  Public Class Element3
    Inherits Element

    Private lP0 As New Vector2d
    Private lP1 As New Vector2d
    Private lP2 As New Vector2d

    Public ReadOnly Property P0 As Vector2d
      Get
        Return lP0
      End Get
    End Property

    Public ReadOnly Property P1 As Vector2d
      Get
        Return lP1
      End Get
    End Property

    Public ReadOnly Property P2 As Vector2d
      Get
        Return lP2
      End Get
    End Property

    Public Overrides ReadOnly Property PointCount As Integer
      Get
        Return 3
      End Get
    End Property

    Default Public Overrides ReadOnly Property Points(index As Integer) As Vector2d
      Get
        Select Case index
          Case 0
            Return lP0
          Case 1
            Return lP1
          Case 2
            Return lP2
          ' Indices outside 0 to 2 give Nothing rather than an exception, so loops should be
          ' bounded by PointCount.
          Case Else
            Return Nothing
        End Select
      End Get
    End Property

  End Class

  Public Class Element4
    Inherits Element

    Private lP0 As New Vector2d
    Private lP1 As New Vector2d
    Private lP2 As New Vector2d
    Private lP3 As New Vector2d

    Public ReadOnly Property P0 As Vector2d
      Get
        Return lP0
      End Get
    End Property

    Public ReadOnly Property P1 As Vector2d
      Get
        Return lP1
      End Get
    End Property

    Public ReadOnly Property P2 As Vector2d
      Get
        Return lP2
      End Get
    End Property

    Public ReadOnly Property P3 As Vector2d
      Get
        Return lP3
      End Get
    End Property

    Public Overrides ReadOnly Property PointCount As Integer
      Get
        Return 4
      End Get
    End Property

    Default Public Overrides ReadOnly Property Points(index As Integer) As Vector2d
      Get
        Select Case index
          Case 0
            Return lP0
          Case 1
            Return lP1
          Case 2
            Return lP2
          Case 3
            Return lP3
          Case Else
            Return Nothing
        End Select
      End Get
    End Property

    ''' <summary>
    ''' Work matrices reused on every CalcABDJ call. A maps local derivatives to strains, D holds
    ''' local shape derivatives per degree of freedom, B = A*D, and Km accumulates the stiffness.
    ''' </summary>
    Private A As New Matrix(2, 3)
    Private B As Matrix
    Private D As New Matrix(3, 7)

    Private detJ As Double
    Private Jinv As New Matrix(1, 1)
    Private J As New Matrix(1, 1)
    Private Km As New Matrix(7, 7)

    ''' <summary>
    ''' Evaluates the element at natural coordinates (z, h) = (ξ, η) and leaves detJ and B in fields
    ''' for CalcK. The derivatives are those of N = (1±ξ)(1±η)/4 with nodes ordered (-1,-1), (1,-1),
    ''' (1,1), (-1,1); for node 0, dN/dξ = (η-1)/4 and dN/dη = (ξ-1)/4.
    ''' </summary>
    Private Sub CalcABDJ(z As Double, h As Double)

      'Shape function derivatives
      Dim dNqxi() As Double = New Double(3) {h - 1.0, 1.0 - h, h + 1.0, -h - 1.0}
      Dim dNqeta() As Double = New Double(3) {z - 1.0, -z - 1.0, z + 1.0, 1.0 - z}

      'Coordinates
      Dim xq() As Double = New Double(3) {lP0(0), lP1(0), lP2(0), lP3(0)}
      Dim yq() As Double = New Double(3) {lP0(1), lP1(1), lP2(1), lP3(1)}

      Matrix.Clear(A)
      Matrix.Clear(B)
      Matrix.Clear(D)
      Matrix.Clear(J)
      Matrix.Clear(Jinv)

      'Create Jacobian
      For i As Integer = 0 To 3
        dNqxi(i) *= 1.0 / 4.0
        dNqeta(i) *= 1.0 / 4.0
      Next
      ' Rows of J hold d/dξ and d/dη, and columns hold x and y. For a unit square with P0..P3 =
      ' (0,0), (1,0), (1,1), (0,1) at ξ = η = 0, J(0,0) = J(1,1) = 0.5 and the off-diagonals are
      ' 0, so detJ = 0.25, a quarter of the area.
      For i As Integer = 0 To 3
        J(0, 0) += dNqxi(i) * xq(i)
      Next
      For i As Integer = 0 To 3
        J(0, 1) += dNqxi(i) * yq(i)
      Next
      For i As Integer = 0 To 3
        J(1, 0) += dNqeta(i) * xq(i)
      Next
      For i As Integer = 0 To 3
        J(1, 1) += dNqeta(i) * yq(i)
      Next

      'Determinate of Jacobian
      detJ = J(0, 0) * J(1, 1) - J(1, 0) * J(0, 1)

      'Inverse of Jacobian
      Jinv(0, 0) = +J(1, 1) / detJ
      Jinv(0, 1) = -J(0, 1) / detJ
      Jinv(1, 0) = -J(1, 0) / detJ
      Jinv(1, 1) = +J(0, 0) / detJ

      'Shape function derivatives wrt global
      D(0, 0) = dNqxi(0)
      D(0, 2) = dNqxi(1)
      D(0, 4) = dNqxi(2)
      D(0, 6) = dNqxi(3)
      D(1, 0) = dNqeta(0)
      D(1, 2) = dNqeta(1)
      D(1, 4) = dNqeta(2)
      D(1, 6) = dNqeta(3)
      D(2, 1) = dNqxi(0)
      D(2, 3) = dNqxi(1)
      D(2, 5) = dNqxi(2)
      D(2, 7) = dNqxi(3)
      D(3, 1) = dNqeta(0)
      D(3, 3) = dNqeta(1)
      D(3, 5) = dNqeta(2)
      D(3, 7) = dNqeta(3)
      ' Row 0 applies the first Jinv row to the u derivatives (∂u/∂x), row 1 applies the second
      ' Jinv row to the v derivatives (∂v/∂y), and row 2 combines both (∂u/∂y + ∂v/∂x). The rows
      ' of B are therefore εx, εy and γxy.
      A(0, 0) = Jinv(0, 0)
      A(0, 1) = Jinv(0, 1)
      A(2, 0) = Jinv(1, 0)
      A(2, 1) = Jinv(1, 1)
      A(1, 2) = A(2, 0)
      A(1, 3) = A(2, 1)
      A(2, 2) = A(0, 0)
      A(2, 3) = A(0, 1)
      B = A * D

    End Sub

    Private Sub CalcK()

      ' Uses a two-point Gauss rule per direction with points ±1/√3 and each weight 1, so the four
      ' products are summed with no factor beyond thickness and detJ.
      Dim q As Double = 1.0 / Math.Sqrt(3.0)
      Dim gxi() As Double = {q, -q}
      ' Km is cleared first because each sampling point is added with +=.
      Matrix.Clear(Km)
      For i As Integer = 0 To 1
        For j As Integer = 0 To 1
          CalcABDJ(gxi(i), gxi(j))
          Km += Thickness * detJ * Matrix.Transpose(B) * Emat * B
        Next j
      Next i

    End Sub

  End Class

End Class
