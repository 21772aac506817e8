''' <summary>
''' Exposes a mirror that makes copies, as the command "MirrorCopy" or "mic". It is a tEdit in
''' Mirror mode that switches copy mode on at the start of each run. As a result, every valid point
''' adds mirrored copies and the command stays open until Enter or Escape.
''' </summary>
Public Class tMirrorCopy
    Inherits tEdit
    Implements ItCommand

    Private lCommands As String() = New String() {"MirrorCopy", "mic"}

    ''' <summary>
    ''' EndTransaction clears multiple, so it must be set again here, before the base method builds
    ''' the first prompts.
    ''' </summary>
    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        Me.multiple = True
        MyBase.BeginTransaction(e)
    End Sub

    Public Sub New(ByVal cp As CadPanel)

        MyBase.New(cp, "MirrorCopy", EditModeEnum.Mirror)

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
            RaiseEvent EnabledChanged(Me, New System.EventArgs)
        End Set
    End Property

    Public ReadOnly Property Icon As System.Drawing.Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Resources.Icon_MirrorCopy
        End Get
    End Property

    Public ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Mirror copied entities."
        End Get
    End Property

End Class
