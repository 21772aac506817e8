''' <summary>
''' Exposes stretching as the command "Stretch" or "s". It reuses the Move mode of tEdit but turns
''' grip editing on at the start of each run, so only selected grips are translated. Without a grip
''' selection, the selector opens in grips-and-entities mode.
''' </summary>
Public Class tStretch
    Inherits tEdit
    Implements ItCommand

    Private lCommands As String() = New String() {"Stretch", "s"}

    ''' <summary>
    ''' EndTransaction clears editSelectedGrips, so it is set again here, before the base method
    ''' checks for selected grips.
    ''' </summary>
    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        Me.editSelectedGrips = True
        MyBase.BeginTransaction(e)
    End Sub

    Public Sub New(ByVal cp As CadPanel)

        MyBase.New(cp, "Stretch", EditModeEnum.Move)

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
            Return My.Resources.Resources.Icon_Stretch
        End Get
    End Property

    Public ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Stretch Entities"
        End Get
    End Property

End Class
