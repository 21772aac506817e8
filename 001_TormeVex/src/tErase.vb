''' <summary>
''' Edit command that removes the selected unlocked entities, chosen through the generic edit base
''' with the panel's FilterEntityUnlocked filter. OperateOnSelected removes them all from the
''' current entity list inside one Open/Close bracket and ends the transaction successfully. The
''' message carries the count returned by RemoveRange, not the number selected.
''' </summary>
Public Class tErase

    Inherits tEditGeneric

    '**************************************************************************
    '*                    Class Variables                                     *
    '**************************************************************************

    '**************************************************************************
    '*                    Class Methods                                       *
    '**************************************************************************

    Public Sub New(ByVal cp As CadPanel)

        MyBase.New(cp, "Erase", "Erase entities: ")

    End Sub

    Protected Overrides Sub OperateOnSelected()

        Dim numEnts As Integer

        CadPanel.CurrentEntityList.Open()

        ' The count comes from RemoveRange itself, so it reflects what was actually removed.
        numEnts = CadPanel.CurrentEntityList.RemoveRange(CadPanel.SelectedEntities)

        CadPanel.CurrentEntityList.Close()

        Dim ret As String = "(" & numEnts.ToString & ")"

        ' Only a count of exactly one takes the singular word; zero and larger counts take the
        ' plural.
        If numEnts = 1 Then
            ret += " entity"
        Else
            ret += " enitites"
        End If

        ret += " erased."

        ' This always ends as successful, even when the count is zero.
        EndTransaction(TransactorResultEnum.Successful, ret)

    End Sub

    '**************************************************************************
    '*                    Interface Implementations                           *
    '**************************************************************************

    '*******************************
    'Implements ItCommand
    '*******************************

    Private lCommands() As String = {"Erase", "e"}
    Public Overrides ReadOnly Property Commands() As String()
        Get
            Return lCommands
        End Get
    End Property

    Public Overrides ReadOnly Property Category() As Integer
        Get
            Return 6
        End Get
    End Property

    Public Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Icon_Erase
        End Get
    End Property

    Public Overrides ReadOnly Property TipText() As String
        Get
            Return "Erase entities."
        End Get
    End Property

    Public Overrides ReadOnly Property SelectionFilter() As EntityFilter
        Get
            Return AddressOf CadPanel.FilterEntityUnlocked
        End Get
    End Property

End Class
