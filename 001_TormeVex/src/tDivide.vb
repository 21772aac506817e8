' Edit command that splits each selected two-point entity into a user-given number of equal
' pieces. The generic edit base handles selection and calls OperateOnSelected, which suspends and
' runs a number prompt. The prompt's callback shortens each original to the first piece and adds
' clones for the remaining pieces in one Open/Close of the entity list. The new pieces are
' selected afterwards only when the selection was made by this command.
Imports MainClassLibrary

Public Class tDivide

    Inherits tEditGeneric

    '**************************************************************************
    '*                    Class Variables                                     *
    '**************************************************************************

    Private getSegments As tGetNumber

    '**************************************************************************
    '*                    Class Methods                                       *
    '**************************************************************************

    Public Sub New(ByVal cp As CadPanel)

        MyBase.New(cp, "Divide", "Divide lines: ")

        getSegments = New tGetNumber(cp)
        ' Only a lower bound is enforced, and it includes the bound itself, so 2 is the smallest
        ' accepted count.
        getSegments.ValidationRules.UseRange = UseRangeEnum.Minimum
        getSegments.ValidationRules.Minimum = 2
        getSegments.ValidationRules.ExclusiveMin = False
        getSegments.DefaultValue = 2
        getSegments.ConsolePrompt = "Enter number of segments: "

    End Sub

    Protected Overrides Sub OperateOnSelected()

        Suspend()
        getSegments.BeginTransaction(New TransactionArgs(Me, _
                                     New TransactorCallBack(AddressOf GetSegments_TransactionEnded), Nothing))

    End Sub

    Private Sub GetSegments_TransactionEnded(ByVal a As TransactionArgs)

        [Resume](False, False)
        ' Any result other than success ends the command with that same result.
        If a.Result <> TransactorResultEnum.Successful Then
            EndTransaction(a.Result, "canceled.")
            Exit Sub
        End If

        Dim newEnts As New List(Of eEntity)
        Dim numSegments As Integer = CInt(getSegments.ReturnValue)
        ' For example, 4 segments gives 0.25; every piece is a multiple of this fraction along the
        ' original vector.
        Dim segmentFraction As Double = 1.0 / numSegments
        Dim ent, newEnt As IeTwoPoint
        Dim tVector, nPoint, lPoint As Vector2d
        Dim i As Integer

        CadPanel.CurrentEntityList.Open()

        For Each ent In CadPanel.SelectedEntities

            nPoint = ent.Point0
            ' The end point is cloned because ent.Point1 is overwritten just below, while the
            ' start point is never changed on the original.
            lPoint = ent.Point1.Clone
            tVector = lPoint - nPoint

            ent.Open()
            ' The original becomes the first piece: for (0,0)-(10,0) split into 4, it now ends at
            ' (2.5,0).
            Vector2d.Assign(nPoint + segmentFraction * tVector, ent.Point1)
            ent.Close("")

            For i = 1 To numSegments - 1

                ' Each clone is made from the already shortened original and then gets both of its
                ' end points reassigned.
                newEnt = CType(ent.Clone, IeTwoPoint)
                newEnt.Open()
                Vector2d.Assign(nPoint + i * segmentFraction * tVector, newEnt.Point0)

                ' The last piece ends at the saved end point rather than at a computed one, so the
                ' full length is kept exactly. In the example, i=3 gives (7.5,0)-(10,0).
                If i = numSegments - 1 Then
                    Vector2d.Assign(lPoint, newEnt.Point1)
                Else
                    Vector2d.Assign(nPoint + (i + 1) * segmentFraction * tVector, newEnt.Point1)
                End If

                newEnt.Close("")

                newEnts.Add(newEnt, False)

            Next

        Next

        ' New pieces join the list inside the same bracket in which the originals were changed.
        CadPanel.CurrentEntityList.AddRange(newEnts)
        CadPanel.CurrentEntityList.Close()

        'if there was no existing selection before starting then this existing selection occurred
        'by starting the divide transactor.  in this case, select the new entities just added
        If Not HasPostSelected Then
            CadPanel.SelectEntities(newEnts, True, Nothing, False, Nothing)
        End If

        EndTransaction(TransactorResultEnum.Successful, "successful")

    End Sub

    Private Function FilterEntities(ByVal e As eEntity) As Boolean

        ' Unlike the corner-join filter, this one tests the entity's own type against IeTwoPoint,
        ' not its EntityClass.
        Return Not e.IsLocked AndAlso GetType(IeTwoPoint).IsAssignableFrom(e.GetType)

    End Function

    '**************************************************************************
    '*                    Interface Implementations                           *
    '**************************************************************************

    '*******************************
    'Interface ItCommand
    '*******************************

    Private lCommands() As String = {"Divide", "div"}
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
            Return My.Resources.Icon_Cut
        End Get
    End Property

    Public Overrides ReadOnly Property TipText() As String
        Get
            Return "Divide lines into specified number of segments."
        End Get
    End Property

    Public Overrides ReadOnly Property SelectionFilter() As EntityFilter
        Get
            Return AddressOf FilterEntities
        End Get
    End Property

End Class
