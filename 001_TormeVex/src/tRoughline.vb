''' <summary>
''' Rough-line drawing command built on tPolylineSpecial. Its overrides supply a new eRoughLine as
''' the entity, the status text, the command names "Roughline" and "rf", the icon and the tip text;
''' everything else is inherited from tPolylineSpecial. The constructor passes "Roughline" to the
''' base constructor.
''' </summary>
Public Class tRoughline
    Inherits tPolylineSpecial

#Region "Protected Methods"

    Protected Overrides Function GetNewEntity(eLst As EntityList) As ePolylineSpecial
        Return New eRoughLine(eLst)
    End Function
    Protected Overrides Function GetStatusMessage() As String
        Return "Draw rough line: "
    End Function

#End Region

#Region "Object Construction/Destruction"

    Public Sub New(ByVal cp As CadPanel)

        MyBase.New(cp, "Roughline")

    End Sub

#End Region

#Region "ItCommand Implementation"

    Private lCommands() As String = {"Roughline", "rf"}

    Public Overrides ReadOnly Property Commands As String()
        Get
            Return lCommands
        End Get
    End Property
#End Region

#Region "ItTransactor Implementation"

    Public Overrides ReadOnly Property Icon As System.Drawing.Bitmap
        Get
            Return My.Resources.Icon_Roughline
        End Get
    End Property
    Public Overrides ReadOnly Property TipText As String
        Get
            Return "Draw rough line."
        End Get
    End Property

#End Region

End Class
