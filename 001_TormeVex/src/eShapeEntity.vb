' Adds the fill settings shared by closed shapes (hollow flag, hatch pattern, scale and angle) on
' top of the linear section properties, along with abstract point containment and shape comparison
' that each subclass supplies. The setters require the entity to be open and check their values.
' IsSameShapeAs screens by entity class before handing off to the subclass's comparison.
Imports MainClassLibrary

Public MustInherit Class eShapeEntity
    Inherits eLinearEntity
    Implements IeShape


#Region " Constructors"
    ''' <summary>
    ''' Copies the base section data first, then the hatch and hollow settings.
    ''' </summary>
    Public Shared Sub Assign(ByVal source As eShapeEntity, ByVal dest As eShapeEntity)
        eLinearEntity.Assign(source, dest)
        With source
            dest.lIsHollowShape = .lIsHollowShape
            dest.lHatchPattern = .lHatchPattern
            dest.lHatchScale = .lHatchScale
            dest.lHatchAngle = .lHatchAngle
        End With
    End Sub

    Public Sub New(ByVal eLst As EntityList, ByVal ci As eEntity.cEntity)
        MyBase.New(eLst, ci)
    End Sub

#End Region

#Region " Public"


    Public MustOverride Function Contains(ByVal point As MainClassLibrary.Vector2d, Optional ByVal includeOnEdge As Boolean = True, Optional ByVal Fuzz As Double = 0.000000000001) As Boolean Implements IeShape.Contains
    Public MustOverride Function ContainsOnEdge(ByVal point As Vector2d, Optional ByVal Fuzz As Double = 0.000000000001) As Boolean Implements IeShape.ContainsOnEdge

    ''' <summary>
    ''' EntityClass is compared by reference, so an entity of a different class is rejected before
    ''' IsSameShapeAsInternal runs.
    ''' </summary>
    Public Function IsSameShapeAs(ByVal e As IeShape) As Boolean Implements IeShape.IsSameShapeAs
        'Shape must have the same entity type
        If e.EntityClass IsNot EntityClass Then Return False

        Return IsSameShapeAsInternal(e)
    End Function

    ''' <summary>
    ''' Subclasses override this to True to allow the gradient patterns in HatchPattern.
    ''' </summary>
    Protected Overridable ReadOnly Property SupportsGradientFill As Boolean
        Get
            Return False
        End Get
    End Property

    Public Property HatchAngle As Double Implements IeShape.HatchAngle
        Get
            Return lHatchAngle
        End Get
        Set(ByVal value As Double)
            If Not IsOpen Then Throw New Exception("Not open for editing.")

            ' The bound is strict: exactly pi or -pi is rejected.
            If Math.Abs(value) >= Math.PI Then Throw New Exception("Value must be between -pi and pi.")

            lHatchAngle = value

        End Set
    End Property

    Public Overridable Property HatchPattern As HatchPatternEnum Implements IeShape.HatchPattern
        Get
            Return lHatchPattern
        End Get
        Set(ByVal value As HatchPatternEnum)
            If Not IsOpen Then Throw New Exception("Not open for editing.")

            ' A gradient pattern is ignored without an exception unless SupportsGradientFill is
            ' True; every other pattern is stored.
            If (value <> HatchPatternEnum.GradientLinear AndAlso value <> HatchPatternEnum.GradientRadial) OrElse SupportsGradientFill Then

                lHatchPattern = value

            End If

        End Set
    End Property

    Public Property HatchScale As Double Implements IeShape.HatchScale
        Get
            Return lHatchScale
        End Get
        Set(ByVal value As Double)
            If Not IsOpen Then Throw New Exception("Not open for editing.")

            ' Zero and negative scales are rejected; the field starts at 1.
            If value <= 0 Then Throw New Exception("Value must greater than zero.")

            lHatchScale = value

        End Set
    End Property

    Public Property IsHollowShape As Boolean Implements IeShape.IsHollowShape
        Get
            Return lIsHollowShape
        End Get
        Set(ByVal value As Boolean)
            If Not IsOpen Then Throw New Exception("Not open for editing.")

            lIsHollowShape = value

        End Set
    End Property

#End Region

#Region " Internal"
    Protected lHatchAngle As Double
    Protected lHatchPattern As HatchPatternEnum = HatchPatternEnum.None

    Protected lHatchScale As Double = 1
    Protected lIsHollowShape As Boolean

    ''' <summary>
    ''' Called only after IsSameShapeAs has confirmed that both entities share an EntityClass.
    ''' </summary>
    Protected MustOverride Function IsSameShapeAsInternal(ByVal e As IeShape) As Boolean
#End Region

End Class
