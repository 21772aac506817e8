' Sets which geometric properties linear entities display. SelectionFilter admits only entities
' implementing IeLinear. OperateOnSelected offers every value of eLinearEntity.PropertyEnum as a
' keyword through a tGetKeyWord sub-transaction. GetProps_TransactionEnded applies the chosen
' value to each selected entity in one edit of the current entity list, or passes a cancel or
' failure on.
Imports System.Drawing
Imports MainClassLibrary

Public Class tGeomProps : Inherits tEditGeneric
#Region "Implementation"
    Private Shared lCommands() As String = New String() {"GeomProps", "gp"}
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
            Return My.Resources.Icon_Properties
        End Get
    End Property
    Public Overrides ReadOnly Property TipText() As String
        Get
            Return "Show geometrical properties."
        End Get
    End Property
    Public Overrides ReadOnly Property SelectionFilter() As EntityFilter
        Get
            Return New EntityFilter(AddressOf Filter)
        End Get
    End Property
    ''' <summary>
    ''' Tests the entity's own type rather than its EntityClass, because the entity itself is
    ''' treated as IeLinear later.
    ''' </summary>
    Private Function Filter(ByVal e As eEntity) As Boolean
        Return GetType(IeLinear).IsAssignableFrom(e.GetType)
    End Function
#End Region

    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "GeomProps", "Show geometrical properties: ")
    End Sub

    Protected Overrides Sub OperateOnSelected()
        Dim getProps As New tGetKeyWord(CadPanel)
        Dim keysArgs As New tGetKeyWord.KeyWordCollection
        ' Keywords come from the enum's names at run time, so a new enum member becomes a keyword
        ' with no other change.
        For Each e As eLinearEntity.PropertyEnum In [Enum].GetValues(GetType(eLinearEntity.PropertyEnum))
            keysArgs.Add(New tGetKeyWord.KeyWordArgs(e.ToString, e, Nothing))
        Next
        getProps.SetKeyWords(keysArgs)
        getProps.BeginTransaction(New TransactionArgs(Me, AddressOf GetProps_TransactionEnded, Nothing))
    End Sub

    Private Sub GetProps_TransactionEnded(ByVal a As TransactionArgs)
        Dim geomProps As eLinearEntity.PropertyEnum
        Dim ce As IeLinear
        ' Only these three results end this transaction; any other result leaves it open.
        Select Case a.Result
            Case TransactorResultEnum.Canceled
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")
            Case TransactorResultEnum.Failed
                EndTransaction(TransactorResultEnum.Failed, "failed: " & a.ReturnMessage)
            Case TransactorResultEnum.Successful
                ' Converted back to PropertyEnum, the type of the values registered as keyword
                ' arguments in OperateOnSelected.
                geomProps = CType(CType(a.Transactor, tGetKeyWord).ReturnValue, eLinearEntity.PropertyEnum)
                ' The list stays open across the loop while each entity is opened and closed
                ' around its own change, grouping all changes into one list edit.
                CadPanel.CurrentEntityList.Open()
                For Each e As eEntity In CadPanel.SelectedEntities
                    ce = e
                    ce.Open()
                    ce.DisplayProperties = geomProps
                    ce.Close()
                Next
                CadPanel.CurrentEntityList.Close()
                EndTransaction(TransactorResultEnum.Successful, "")
        End Select
    End Sub
End Class
