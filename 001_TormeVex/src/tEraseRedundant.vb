' Removes duplicate or overlapping entities from the selection. SelectionFilter admits only
' entities whose EntityClass implements IcRedundant. OperateOnSelected then compares each pair of
' selected entities that have the same runtime type and asks the entity class whether one is
' redundant against the other. It collects the redundant ones in a list, removes them in one
' Open/RemoveRange/Close edit of the current entity list, and reports how many went.
Imports System.Drawing
Imports MainClassLibrary

Public Class tEraseRedundant : Inherits tEditGeneric
#Region "Implementation"
    ''' <summary>
    ''' Shared by all instances: the full command name and its short alias, both returned by
    ''' Commands.
    ''' </summary>
    Private Shared lCommands() As String = New String() {"EraseRedundant", "er"}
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
            Return My.Resources.Icon_EraseRedundant
        End Get
    End Property
    Public Overrides ReadOnly Property TipText() As String
        Get
            Return "Erase redundant (overlapping) entities."
        End Get
    End Property
    Public Overrides ReadOnly Property SelectionFilter() As EntityFilter
        Get
            Return New EntityFilter(AddressOf Filter)
        End Get
    End Property
    ''' <summary>
    ''' Only entities that pass this test reach OperateOnSelected, so the assignment of EntityClass
    ''' to an IcRedundant there holds for them.
    ''' </summary>
    Private Function Filter(ByVal e As eEntity) As Boolean
        Return GetType(IcRedundant).IsAssignableFrom(e.EntityClass.GetType)
    End Function
#End Region

    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "EraseRedundant", "Erase redundant (overlapping) entities: ")
    End Sub
    Protected Overrides Sub OperateOnSelected()
        Dim e1 As eEntity
        Dim e2 As eEntity
        Dim scaleFactor As Double
        Dim iEntity1 As Integer
        Dim iEntity2 As Integer

        Dim itc As IcRedundant
        Dim removeList As New System.Collections.Generic.List(Of eEntity)
        Dim entityList As ReadOnlyList(Of eEntity) = CadPanel.SelectedEntities
        ' The tolerance handed to IsRedundant follows the annotation scale; for example an
        ' annotation scale of 500 gives 0.5.
        scaleFactor = CadPanel.CurrentEntityList.AnnotationScale / 1000

        ' Visits each unordered pair once (j always above i), so n entities give n(n-1)/2
        ' comparisons. With zero or one entity the upper bound is below the start and nothing
        ' runs.
        For iEntity1 = 0 To entityList.Count - 2
            e1 = entityList(iEntity1)
            For iEntity2 = iEntity1 + 1 To entityList.Count - 1
                e2 = entityList(iEntity2)
                'Presume that if types are equal then items are co-linear
                If e1.GetType Is e2.GetType Then
                    itc = e1.EntityClass
                    ' The reverse test is tried only when e2 is not redundant against e1, so one
                    ' comparison queues at most one entity of the pair.
                    If itc.IsRedundant(e1, e2, scaleFactor) Then
                        ' An entity redundant against several others is queued once; queued
                        ' entities still take part in later comparisons.
                        If Not removeList.Contains(e2) Then removeList.Add(e2)
                    ElseIf itc.IsRedundant(e2, e1, scaleFactor) Then
                        If Not removeList.Contains(e1) Then removeList.Add(e1)
                    End If
                End If
            Next
        Next

        CadPanel.CurrentEntityList.Open()
        CadPanel.CurrentEntityList.RemoveRange(removeList)
        CadPanel.CurrentEntityList.Close()

        ' Counts distinct queued entities, since duplicates were never added; this picks the
        ' wording.
        If removeList.Count = 0 Then
            EndTransaction(TransactorResultEnum.Successful, "No entities removed.")
        ElseIf removeList.Count = 1 Then
            EndTransaction(TransactorResultEnum.Successful, "One entity removed.")
        Else
            EndTransaction(TransactorResultEnum.Successful, "(" & removeList.Count.ToString & ") entities removed.")
        End If

    End Sub
End Class
