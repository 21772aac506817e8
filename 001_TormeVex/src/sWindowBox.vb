' Window selector whose rectangle is defined by two corner points and stored in an internal
' BoxRotated that the IBox members read through. The box is rebuilt by SetValues at construction
' and whenever either corner vector raises Validated, so a caller changes the box by editing a
' corner; setting Width, Height, X or Y throws. Crossing is not stored but computed from the
' direction between the corners.
Imports MainClassLibrary
Public Class sWindowBox
    Inherits sSelector
    Implements IBox


    ''' <summary>
    ''' Owned by this instance and exposed to the assembly through Box. Several getters DirectCast
    ''' it to MainClassLibrary.Box, so those getters work only while BoxRotated derives from that
    ''' class.
    ''' </summary>
    Protected lBox As New BoxRotated

    ''' <summary>
    ''' Held as given by the caller, not copied, so the handlers attached in the constructors see
    ''' edits made through any other reference to these vectors.
    ''' </summary>
    Private lCornerPoint0 As Vector2d
    Private lCornerPoint1 As Vector2d

    Public Event Changed As ObjectChangedEventHandler Implements IBox.Changed


    ' all the rest of the properties and methods of IBox are implemented here
    ' after this paragraph, all are forwards to lBox:

#Region "IBox"

    Public Property Angle As Double Implements IBox.Angle
        Get
            Return lBox.Angle
        End Get
        Set(value As Double)
            lBox.Angle = value
        End Set
    End Property

    Public ReadOnly Property Bottom As Double Implements IBox.Bottom
        Get
            Return lBox.Bottom
        End Get
    End Property

    Public Overloads ReadOnly Property Diagonal As Double Implements IBox.Diagonal
        Get
            Return DirectCast(lBox, MainClassLibrary.Box).Diagonal
        End Get
    End Property

    Public Overloads Property Height As Double Implements IBox.Height
        Get
            Return DirectCast(lBox, MainClassLibrary.Box).Height
        End Get
        Set(value As Double)
            ' Height, Width, X and Y all refuse assignment so that the box cannot drift away from
            ' the corner points it is rebuilt from.
            Throw New System.Exception("Not allowed for sWindowBox; set corner points instead")
        End Set
    End Property

    Public ReadOnly Property Left As Double Implements IBox.Left
        Get
            Return lBox.Left
        End Get
    End Property

    Public ReadOnly Property Location As Vector2d Implements IBox.Location
        Get
            ' Returns a clone, so callers can't move the box by editing the returned point.
            Return DirectCast(lBox, MainClassLibrary.Box).Location.Clone
        End Get
    End Property

    Public ReadOnly Property Right As Double Implements IBox.Right
        Get
            Return lBox.Right
        End Get
    End Property

    Public ReadOnly Property Top As Double Implements IBox.Top
        Get
            Return lBox.Top
        End Get
    End Property

    Public Overloads Property Width As Double Implements IBox.Width
        Get
            Return DirectCast(lBox, MainClassLibrary.Box).Width
        End Get
        Set(value As Double)
            Throw New System.Exception("Not allowed for sWindowBox; set corner points instead")
        End Set
    End Property

    Public Overloads Property X As Double Implements IBox.X
        Get
            Return DirectCast(lBox, MainClassLibrary.Box).X
        End Get
        Set(value As Double)
            Throw New System.Exception("Not allowed for sWindowBox; set corner points instead")
        End Set
    End Property

    Public Overloads Property Y As Double Implements IBox.Y
        Get
            Return DirectCast(lBox, MainClassLibrary.Box).Y
        End Get
        Set(value As Double)
            Throw New System.Exception("Not allowed for sWindowBox; set corner points instead")
        End Set
    End Property

    Public Function GetBottomLeft() As Vector2d Implements IBox.GetBottomLeft
        Return DirectCast(lBox, MainClassLibrary.Box).GetBottomLeft
    End Function

    Public Function GetBottomRight() As Vector2d Implements IBox.GetBottomRight
        Return lBox.GetBottomRight
    End Function

    Public Function GetPoints(closed As Boolean) As Vector2d() Implements IBox.GetPoints
        Return lBox.GetPoints(closed)
    End Function

    Public Function GetTopLeft() As Vector2d Implements IBox.GetTopLeft
        Return lBox.GetTopLeft
    End Function

    Public Function GetTopRight() As Vector2d Implements IBox.GetTopRight
        Return lBox.GetTopRight
    End Function

    Public Sub OnChanged(e As ObjectChangedEventArgs)

    End Sub

    Public Function TransformToGlobal(localPoint As Vector2d) As Vector2d Implements IBox.TransformToGlobal
        Return lBox.TransformToGlobal(localPoint)
    End Function

    Public Function TransformToLocal(point As Vector2d) As Vector2d Implements IBox.TransformToLocal
        Return lBox.TransformToLocal(point)
    End Function

#End Region

    Friend ReadOnly Property Box As BoxRotated
        Get
            Return lBox
        End Get
    End Property

    Protected Friend Overridable ReadOnly Property Crossing As Boolean
        Get
            Dim delta As Vector2d
            Dim otherPi2 As Vector2d

            ' Example: if OrientationVector were (1, 0), corners (10, 0) then (2, 5) give delta
            ' (-8, 5) and a dot product of -8, so Crossing is True; the same corners in reverse
            ' order give +8 and False.
            delta = lCornerPoint1 - lCornerPoint0

            otherPi2 = DirectCast(lBox, MainClassLibrary.Box).OrientationVector

            Return (VectorBase.Dot(delta, otherPi2) < 0)

        End Get
    End Property

    Public ReadOnly Property CornerPoint0 As Vector2d
        Get
            Return lCornerPoint0
        End Get
    End Property

    Public ReadOnly Property CornerPoint1 As Vector2d
        Get
            Return lCornerPoint1
        End Get
    End Property

    Public Function Clone() As IBox Implements IBox.Clone
        ' The copy goes through the IBox constructor, taking this box's Location and top-right
        ' corner, so it gets its own BoxRotated and its own Validated handlers.
        Return New sWindowBox(DirectCast(lBox, IBox))
    End Function

    Private Sub CornerPoint_Validated(sender As Object, e As ValidatingEventArgs)
        ' Both corners are passed on every call, so a change to either one rebuilds the whole box.
        lBox.SetValues(lCornerPoint0, lCornerPoint1)
    End Sub

    Public Sub New(ByVal corner0 As Vector2d, ByVal corner1 As Vector2d)
        MyBase.New(SelectorTypeEnum.Box)

        lCornerPoint0 = corner0
        lCornerPoint1 = corner1

        AddHandler lCornerPoint0.Validated, AddressOf CornerPoint_Validated
        AddHandler lCornerPoint1.Validated, AddressOf CornerPoint_Validated

        lBox.SetValues(lCornerPoint0, lCornerPoint1)

    End Sub

    Public Sub New(ByVal b As IBox)
        MyBase.New(SelectorTypeEnum.Box)

        ' The box's Location and top-right corner become the two corners; the order of these two
        ' points decides the drag direction and so the Crossing result of the new instance.
        lCornerPoint0 = b.Location
        lCornerPoint1 = b.GetTopRight

        AddHandler lCornerPoint0.Validated, AddressOf CornerPoint_Validated
        AddHandler lCornerPoint1.Validated, AddressOf CornerPoint_Validated

        lBox.SetValues(lCornerPoint0, lCornerPoint1)

    End Sub

End Class
