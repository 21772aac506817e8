Imports System.Runtime.CompilerServices

''' <summary>
''' Color helpers callable as members of a Color (c.GetLuminescence()) or unqualified. Each one hands
''' over to the shared function of the same name in Color1.
''' </summary>
Public Module ColorExtensions

    <Extension()>
    Public Sub GetHSL(ByVal c As Color, ByRef hue As Integer, ByRef saturation As Integer, ByRef luminescence As Integer)
        Color1.GetHSL(c, hue, saturation, luminescence)
    End Sub

    Public Function FromHSL(ByVal hue As Integer, ByVal saturation As Integer, ByVal luminescence As Integer, Optional ByVal alpha As Byte = 255) As Color
        Return Color1.FromHSL(hue, saturation, luminescence, alpha)
    End Function

    <Extension()>
    Public Function GetLuminescence(ByVal c As Color) As Integer
        Return Color1.GetLuminescence(c)
    End Function

    <Extension()>
    Public Function ShiftLuminescence(ByVal c As Color, Optional ByVal shift As Integer = 10, Optional ByVal alpha As Integer = -1) As Color
        Return Color1.ShiftLuminescence(c, shift, alpha)
    End Function

End Module
