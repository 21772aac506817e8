''' <summary>
''' Groups the five colors a shape is painted with: two fill-gradient ends, two border-pen gradient
''' ends and a flat outer edge color. GetLuminescenceShifted builds a new set by passing every color
''' through Color1.ShiftLuminescence with the same shift, and leaves the input set unchanged.
''' </summary>
Public Structure GraphicalStyleColorSet

    Public edgeColor As Color
    Public fillColor0 As Color
    Public fillColor1 As Color
    Public penColor0 As Color
    Public penColor1 As Color

    Public Sub New(fillColor0 As Color, fillColor1 As Color, penColor0 As Color, penColor1 As Color, edgeColor As Color)
        Me.fillColor0 = fillColor0
        Me.fillColor1 = fillColor1
        Me.penColor0 = penColor0
        Me.penColor1 = penColor1
        Me.edgeColor = edgeColor
    End Sub

    Public Shared Function GetLuminescenceShifted(s As GraphicalStyleColorSet, shift As Integer) As GraphicalStyleColorSet
        ' Arguments follow the constructor order (fill, fill, pen, pen, edge), not the order the
        ' fields are declared in.
        Return New GraphicalStyleColorSet(
                Color1.ShiftLuminescence(s.fillColor0, shift, -1),
                Color1.ShiftLuminescence(s.fillColor1, shift, -1),
                Color1.ShiftLuminescence(s.penColor0, shift, -1),
                Color1.ShiftLuminescence(s.penColor1, shift, -1),
                Color1.ShiftLuminescence(s.edgeColor, shift, -1))
    End Function

End Structure
