' Divides selected two-point entities into equal pieces, with the piece count derived from a
' target length and a rounding option. Two nested prompts run in sequence: a distance, then a
' keyword option, and the second starts only after the first succeeds. Each line's count is the
' floor, ceiling or rounded value of its length divided by the target. Lines whose count is 1 or
' less are left unchanged, and the rest are split as in tDivide.
Imports MainClassLibrary

Public Class tDivideL

    Inherits tEditGeneric

    ''' <summary>
    ''' The member names become the keywords offered by getLengthOption through
    ''' SetKeyWords(GetType(...)).
    ''' </summary>
    Private Enum LengthOptionEnum As Integer
        Closest
        AtLeast
        AtMost
    End Enum

    '**************************************************************************
    '*                    Class Variables                                     *
    '**************************************************************************

    Private getLength As tGetDistance
    Private getLengthOption As tGetKeyWord

    '**************************************************************************
    '*                    Class Methods                                       *
    '**************************************************************************

    Public Sub New(ByVal cp As CadPanel)

        MyBase.New(cp, "DivideL", "Divide lines: ")

        getLength = New tGetDistance(cp)
        ' The prompts say the distance can be typed in or given by picking two points.
        getLength.DefaultValue = 1.0
        getLength.FirstPrompt = "Enter target length of segment or first point: "
        getLength.NextPrompt = "Enter target length of segment or second point: "

        getLengthOption = New tGetKeyWord(cp)
        ' ReturnValue is later cast back to LengthOptionEnum.
        getLengthOption.SetKeyWords(GetType(LengthOptionEnum))
        getLengthOption.ConsolePrompt = "Select option for target length: "

    End Sub

    Protected Overrides Sub OperateOnSelected()

        ' Suspends here; each of the two callbacks calls Resume before acting.
        Suspend()
        getLength.BeginTransaction(New TransactionArgs(Me, _
                                   New TransactorCallBack(AddressOf GetLength_TransactionEnded), Nothing))

    End Sub

    Private Sub GetLength_TransactionEnded(ByVal a As TransactionArgs)

        [Resume](False, False)

        Select Case a.Result

            Case TransactorResultEnum.Canceled
                EndTransaction(TransactorResultEnum.Canceled, "canceled")

            Case TransactorResultEnum.Failed
                EndTransaction(TransactorResultEnum.Failed, "canceled")

            Case TransactorResultEnum.Successful
                ' Suspends again, because the Resume above made this command active, and the
                ' option prompt then runs nested.
                Suspend()
                getLengthOption.BeginTransaction(New TransactionArgs(Me, _
                                                 New TransactorCallBack(AddressOf GetLengthOption_TransactionEnded), Nothing))

        End Select

    End Sub

    Private Sub GetLengthOption_TransactionEnded(ByVal a As TransactionArgs)

        [Resume](False, False)

        Select Case a.Result

            Case TransactorResultEnum.Canceled
                EndTransaction(TransactorResultEnum.Canceled, "canceled")

            Case TransactorResultEnum.Failed
                EndTransaction(TransactorResultEnum.Failed, "canceled")

            Case TransactorResultEnum.Successful

                Dim newEnts As New List(Of eEntity)
                Dim numSegments As Integer
                Dim targetLength, lineLength As Double
                Dim lengthOption As LengthOptionEnum
                Dim segmentFraction As Double
                Dim ent, newEnt As IeTwoPoint
                Dim tVector, nPoint, lPoint As Vector2d
                Dim i As Integer

                targetLength = getLength.ReturnValue
                lengthOption = CType(getLengthOption.ReturnValue, LengthOptionEnum)

                ' Rejected before any edit, because dividing by zero would give an infinite ratio
                ' that cannot convert to a segment count.
                If targetLength = 0 Then
                    EndTransaction(TransactorResultEnum.Failed, "target length cannot be zero")
                    Exit Sub
                End If

                CadPanel.CurrentEntityList.Open()

                For Each ent In CadPanel.SelectedEntities

                    nPoint = ent.Point0
                    lPoint = ent.Point1.Clone
                    tVector = lPoint - nPoint
                    lineLength = Vector2d.Magnitude(tVector)

                    Select Case lengthOption
                        Case LengthOptionEnum.AtLeast
                            numSegments = CInt(Math.Floor(lineLength / targetLength))
                        Case LengthOptionEnum.AtMost
                            numSegments = CInt(Math.Ceiling(lineLength / targetLength))
                        Case LengthOptionEnum.Closest
                            numSegments = CInt(Math.Round(lineLength / targetLength, 0))
                    End Select

                    If numSegments > 1 Then

                        segmentFraction = 1.0 / numSegments

                        ent.Open()
                        ' The original becomes the first piece, using the end point cloned before
                        ' this change.
                        Vector2d.Assign(nPoint + segmentFraction * tVector, ent.Point1)
                        ent.Close("")

                        For i = 1 To numSegments - 1

                            newEnt = CType(ent.Clone, IeTwoPoint)
                            newEnt.Open()
                            Vector2d.Assign(nPoint + i * segmentFraction * tVector, newEnt.Point0)

                            ' The last piece takes the saved end point exactly, avoiding
                            ' floating-point drift at the far end.
                            If i = numSegments - 1 Then
                                Vector2d.Assign(lPoint, newEnt.Point1)
                            Else
                                Vector2d.Assign(nPoint + (i + 1) * segmentFraction * tVector, newEnt.Point1)
                            End If

                            newEnt.Close("")

                            newEnts.Add(newEnt, False)

                        Next

                    End If

                Next

                ' Pieces from every divided line are added together; lines that were skipped add
                ' nothing.
                CadPanel.CurrentEntityList.AddRange(newEnts)
                CadPanel.CurrentEntityList.Close()

                'if there was no existing selection before starting then this existing selection occurred
                'by starting the divide transactor.  in this case, select the new entities just added
                If Not HasPostSelected Then
                    ' When no line was divided, newEnts is empty and this selects nothing.
                    CadPanel.SelectEntities(newEnts, True, Nothing, False, Nothing)
                End If

                EndTransaction(TransactorResultEnum.Successful, "successful")

        End Select

    End Sub

    Private Function FilterEntities(ByVal e As eEntity) As Boolean

        ' Tests the entity's own type against IeTwoPoint, which allows the For Each in the
        ' callback to treat selected entities as IeTwoPoint.
        Return Not e.IsLocked AndAlso GetType(IeTwoPoint).IsAssignableFrom(e.GetType)

    End Function

    '**************************************************************************
    '*                    Interface Implementations                           *
    '**************************************************************************

    '*******************************
    'Interface ItCommand
    '*******************************

    Private lCommands() As String = {"DivideL", "divL"}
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
            Return "Divide lines into segements relative to the specified length."
        End Get
    End Property

    Public Overrides ReadOnly Property SelectionFilter() As EntityFilter
        Get
            Return AddressOf FilterEntities
        End Get
    End Property

End Class
