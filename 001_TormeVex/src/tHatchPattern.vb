' Assigns one hatch pattern to every selected shape. CheckIfAllowed refuses when the current layer
' is locked. SelectionFilter admits unlocked IeShape entities. OperateOnSelected suspends this
' command and runs a tGetKeyWord, built once in the constructor, that takes either a pattern
' keyword or one picked entity implementing IeHatch. GetHatchPtrn_TransactionEnded resumes, reads
' the pattern from the keyword or from the picked entity, writes it to each selected entity in one
' edit, and reports the count.
Imports System.Drawing
Imports MainClassLibrary

Public Class tHatchPattern : Inherits tEditGeneric
#Region "Implementation"
    Private lCommands() As String = New String() {"HatchPattern", "hp"}
    ''' <summary>
    ''' Created once per command instance and reused on each run; its keywords are reset in
    ''' OperateOnSelected every time.
    ''' </summary>
    Private getHatchPtrn As tGetKeyWord

    Public Overrides ReadOnly Property Category() As Integer
        Get
            Return 6
        End Get
    End Property
    Public Overrides ReadOnly Property Commands() As String()
        Get
            Return lCommands
        End Get
    End Property
    Public Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Icon_Hatch
        End Get
    End Property
    Public Overrides ReadOnly Property SelectionFilter() As EntityFilter
        Get
            Return New EntityFilter(AddressOf FilterEnts)
        End Get
    End Property
    Public Overrides ReadOnly Property TipText() As String
        Get
            Return "Assign hatch pattern to entities."
        End Get
    End Property
    Protected Overrides Function CheckIfAllowed(ByRef msg As String) As Boolean
        ' Only a locked current layer blocks the command.
        If CadPanel.CurrentLayer.IsLocked Then
            msg = "Current layer is read-only."
            Return False
        End If
        ' An off or frozen layer just triggers ShowUnlockMakeCurrent; the function returns True
        ' either way.
        If CadPanel.CurrentLayer.IsOff OrElse CadPanel.CurrentLayer.IsFrozen Then
            Layer.ShowUnlockMakeCurrent(CadPanel.CurrentLayer, True, False, False)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Rejects locked entities and non-shapes, so each selected entity can be handled as IeShape
    ''' when the pattern is applied.
    ''' </summary>
    Private Function FilterEnts(ByVal e As IeEntity) As Boolean
        If e.IsLocked OrElse (Not GetType(IeShape).IsAssignableFrom(e.GetType)) Then
            Return False
        Else
            Return True
        End If
    End Function
    Friend Shared Function FilterHatchSource(ByVal e As IeEntity) As Boolean
        ' Only entities that carry a hatch pattern can be picked as the pattern source.
        Return GetType(IeHatch).IsAssignableFrom(e.GetType)
    End Function
#End Region

    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "HatchPattern", "Assign hatch pattern to entities: ")
        getHatchPtrn = New tGetKeyWord(cp)
        getHatchPtrn.ConsolePrompt = "Select hatch pattern or pick entity with hatch pattern: "
        ' These settings let the keyword prompt also accept a single picked entity, limited by
        ' FilterHatchSource to entities carrying a hatch.
        getHatchPtrn.ProcessSelection = True
        getHatchPtrn.SelectSingle = True
        getHatchPtrn.SelectionFilter = AddressOf FilterHatchSource
    End Sub
    Private Sub GetHatchPtrn_TransactionEnded(ByVal a As TransactionArgs)
        ' Resumes the command that OperateOnSelected suspended, before any result is handled.
        Me.Resume(False, False)

        Dim hatchPattern As HatchPatternEnum
        Dim typ As System.Type
        Dim msg As String
        Dim entityList As System.Collections.Generic.List(Of eEntity)
        Dim ce As IeShape
        Select Case a.Result
            Case TransactorResultEnum.Canceled
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")
            Case TransactorResultEnum.Failed
                EndTransaction(TransactorResultEnum.Failed, "failed; no pattern selected.")
            Case TransactorResultEnum.Successful
                ' The runtime type of ReturnValue tells the source apart: a HatchPatternEnum means
                ' a typed keyword, and a List of eEntity means a picked entity.
                typ = getHatchPtrn.ReturnValue.GetType
                If typ Is GetType(HatchPatternEnum) Then
                    hatchPattern = getHatchPtrn.ReturnValue
                ElseIf GetType(System.Collections.Generic.List(Of eEntity)).IsAssignableFrom(typ) Then
                    entityList = getHatchPtrn.ReturnValue
                    ' Item(0) is read because SelectSingle limits the pick to one entity;
                    ' FilterHatchSource makes the cast to IeHatch hold.
                    hatchPattern = CType(entityList.Item(0), IeHatch).HatchPattern
                Else
                    ' Any other return type fails the command without touching the selection.
                    EndTransaction(TransactorResultEnum.Failed, "no hatch pattern selected.")
                    Return
                End If
                CadPanel.CurrentEntityList.Open()
                For Each e As eEntity In CadPanel.SelectedEntities
                    ce = e
                    ce.Open()
                    ce.HatchPattern = hatchPattern
                    ce.Close()
                Next
                CadPanel.CurrentEntityList.Close()

                ' Counts the selected entities, all of which received the pattern; for example 3
                ' gives "(3)" followed by the plural wording.
                Dim count As Integer = CadPanel.SelectedEntityCount
                msg = "(" & count.ToString & ")"
                If count = 1 Then
                    msg &= " entity"
                Else
                    msg &= " enitites"
                End If
                msg &= " hatched."
                EndTransaction(TransactorResultEnum.Successful, msg)
        End Select
    End Sub
    Protected Overrides Sub OperateOnSelected()
        ' Paused while the keyword prompt runs; GetHatchPtrn_TransactionEnded resumes it.
        Suspend()
        getHatchPtrn.SetKeyWords(tGetKeyWord.GetHatchKeyWordArgs(CadPanel))
        getHatchPtrn.BeginTransaction(New TransactionArgs(Me, AddressOf GetHatchPtrn_TransactionEnded, Nothing))
    End Sub
End Class
