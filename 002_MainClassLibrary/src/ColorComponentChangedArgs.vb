''' <summary>
''' Carries a set of changed color components with their new values and summarizes which color
''' models they touch. The constructor keeps the dictionary as given and ORs ARGB into
''' ValidChangedComponentTypes for any red, green, blue or alpha entry with a value of zero or more.
''' It does the same with AHSL for hue, saturation or luminescence entries. Negative values count as
''' not valid for either model.
''' </summary>
Public Class ColorComponentChangedArgs
    Inherits EventArgs

    Private lChangedComponents As Dictionary(Of ColorComponentEnum, Int32)
    Private lValidChangedComponentTypes As ColorComponentTypeEnum

    Public ReadOnly Property ChangedComponents() As Dictionary(Of ColorComponentEnum, Int32)
        Get
            Return Me.lChangedComponents
        End Get
    End Property

    Public ReadOnly Property ValidChangedComponentTypes() As ColorComponentTypeEnum
        Get
            Return Me.lValidChangedComponentTypes
        End Get
    End Property

    Public Sub New(ByVal changedComponents As Dictionary(Of ColorComponentEnum, Int32))
        Me.lChangedComponents = changedComponents

        Me.lValidChangedComponentTypes = ColorComponentTypeEnum.None
        For Each component In changedComponents.Keys
            Select Case component
                Case ColorComponentEnum.Red, ColorComponentEnum.Green, ColorComponentEnum.Blue, ColorComponentEnum.Alpha
                    If changedComponents(component) >= 0 Then
                        lValidChangedComponentTypes = lValidChangedComponentTypes Or ColorComponentTypeEnum.ARGB
                    End If

                Case ColorComponentEnum.Hue, ColorComponentEnum.Saturation, ColorComponentEnum.Luminescence
                    If changedComponents(component) >= 0 Then
                        lValidChangedComponentTypes = lValidChangedComponentTypes Or ColorComponentTypeEnum.AHSL
                    End If
            End Select

            ' Once both flags are set no further key can change the result, so the scan stops
            ' early.
            If lValidChangedComponentTypes = (ColorComponentTypeEnum.AHSL Or ColorComponentTypeEnum.ARGB) Then
                Exit For
            End If
        Next
    End Sub
End Class
