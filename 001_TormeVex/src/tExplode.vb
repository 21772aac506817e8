' Breaks selected entities into their component entities. BeginTransaction first drops locked and
' non-explodable entities from the current selection. If nothing is left, it suspends itself and
' runs the panel's Selector with the same filter, carrying on in Selector_TransactionEnded.
' Otherwise it explodes at once. Explode asks each entity's IcExplode class to append its pieces
' to one shared list, then in a single edit removes the originals that reported success and adds
' all pieces.
Imports System.Drawing
Imports MainClassLibrary

Public Class tExplode : Inherits tTransactor
    Implements ItCommand
#Region "Implementation"
    Private lCommands() As String = New String() {"Explode", "x"}
    Private lEnabled As Boolean = True
    Public Event EnabledChanged As System.EventHandler Implements ItCommand.EnabledChanged

    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        MyBase.BeginTransaction(e)
        ' Pruning first means a selection holding only unsuitable entities falls through to
        ' interactive selection instead of exploding nothing.
        CadPanel.DeselectByFilterCurrentSelection(AddressOf FilterEntities, False)
        If CadPanel.SelectedEntityCount = 0 Then
            Suspend()
            With CadPanel.Selector
                .EntityFilter = AddressOf FilterEntities
                .BeginTransaction(New TransactionArgs(Me, AddressOf Selector_TransactionEnded, Nothing))
            End With
        Else
            Explode()
        End If
    End Sub
    ''' <summary>
    ''' Rejects locked entities and those whose EntityClass lacks IcExplode; Explode relies on this
    ''' when it assigns EntityClass to an IcExplode.
    ''' </summary>
    Private Function FilterEntities(ByVal e As eEntity) As Boolean
        If e.IsLocked OrElse (Not GetType(IcExplode).IsAssignableFrom(e.EntityClass.GetType)) Then
            Return False
        Else
            Return True
        End If
    End Function
    Private Sub Explode()
        Dim ice As IcExplode
        ' Pieces from every entity accumulate here and are added only after the originals are
        ' removed.
        Dim remove As New MainClassLibrary.List(Of eEntity)
        Dim entityList As New MainClassLibrary.List(Of eEntity)

        For Each e As eEntity In CadPanel.SelectedEntities
            ice = e.EntityClass
            ' Only entities whose Explode returns True are removed. Anything appended to
            ' entityList is added whatever the return value.
            If ice.Explode(e, entityList) Then
                remove.Add(e, False)
            End If
        Next

        CadPanel.CurrentEntityList.Open()
        CadPanel.CurrentEntityList.RemoveRange(remove)
        CadPanel.CurrentEntityList.AddRange(entityList)
        CadPanel.CurrentEntityList.Close()

        EndTransaction(TransactorResultEnum.Successful, "successful")
    End Sub
    Public ReadOnly Property Category() As Integer Implements ItCommand.Category
        Get
            Return 6
        End Get
    End Property
    Public ReadOnly Property Commands() As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property
    ''' <summary>
    ''' The setter raises EnabledChanged on every assignment, even when the value does not change.
    ''' </summary>
    Public Property Enabled() As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(ByVal value As Boolean)
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property
    Public ReadOnly Property Icon() As System.Drawing.Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_Explode
        End Get
    End Property
    Public ReadOnly Property TipText() As String Implements ItCommand.TipText
        Get
            Return "Explode entities"
        End Get
    End Property
#End Region

    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "Explode")
        lStatusMessage = "Explode entities: "
    End Sub

    Protected Overridable Sub Selector_TransactionEnded(ByVal e As TransactionArgs)
        ' Resumes the command paused by Suspend before the Selector ran. An empty selection at
        ' that point fails the command.
        Me.Resume(False, False)
        If CadPanel.SelectedEntityCount = 0 Then
            EndTransaction(TransactorResultEnum.Failed, "failed; no entities selected.")
        Else
            Explode()
        End If
    End Sub

End Class
