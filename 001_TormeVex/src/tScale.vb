''' <summary>
''' Exposes the Scale edit as the command "Scale" or "sc": a tEdit in Scale mode that scales with
''' the first point as the base, by the cursor distance divided by the reference scale, which R can
''' change. Only command metadata, icon and tooltip are added here.
''' </summary>
Public Class tScale
    Inherits tEdit
    Implements ItCommand

    Private lCommands As String() = New String() {"Scale", "sc"}
    Public Sub New(ByVal cp As CadPanel)

        MyBase.New(cp, "Scale", EditModeEnum.Scale)

    End Sub

    Private lEnabled As Boolean = True
    Public Event EnabledChanged(ByVal sender As Object, ByVal e As EventArgs) Implements ItCommand.EnabledChanged

    Public ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return 6
        End Get
    End Property

    Public ReadOnly Property Commands As String() Implements ItCommand.Commands
        Get
            Return Me.lCommands
        End Get
    End Property

    Public Property Enabled As Boolean Implements ItCommand.Enabled
        Get
            Return Me.lEnabled
        End Get
        Set(ByVal value As Boolean)
            Me.lEnabled = value
            ' The event is raised on every assignment, even when the value does not change.
            RaiseEvent EnabledChanged(Me, New System.EventArgs)
        End Set
    End Property

    Public ReadOnly Property Icon As System.Drawing.Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Resources.Icon_Scale
        End Get
    End Property

    Public ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Scale Entities"
        End Get
    End Property
End Class
