' Asks for a base point and copies to the clipboard one tab-separated line per selected entity:
' area, X and Y offsets from the base point, and entity class name. The selection filter admits
' only linear entities and rebar sections. OperateOnSelected suspends the command and starts the
' point picker built in the constructor. The picker's callback resumes the command, then either
' ends it as canceled or failed, or builds and copies the table.
Option Explicit On

Imports MainClassLibrary

Public Class tCentroidArea
    Inherits tEditGeneric

    Private tGP As tGetPoint

    Public Sub New(ByVal cp As CadPanel)

        MyBase.New(cp, "CentroidArea", "Put in clipboard Area, Centroid, and Entity Type of selected entities: ")

        Me.tGP = New tGetPoint(cp)
        Me.tGP.StatusMessage = "Pick base point: "

    End Sub

    Public Overrides ReadOnly Property SelectionFilter() As EntityFilter
        Get
            Return New EntityFilter(AddressOf FilterEnts)
        End Get
    End Property

    ''' <summary>
    ''' Keeps an entity when its runtime type implements IeLinear or derives from eRebarSect and
    ''' rejects every other entity.
    ''' </summary>
    Private Function FilterEnts(ByVal e As eEntity) As Object

        If GetType(IeLinear).IsAssignableFrom(e.GetType) OrElse GetType(eRebarSect).IsAssignableFrom(e.GetType) Then
            Return True
        End If
        Return False

    End Function

    Private Sub GetPointTransactionEnded(ByVal e As TransactionArgs)

        ' Resume runs before any branch, so the suspension started in OperateOnSelected is undone
        ' on cancel, failure and success alike.
        [Resume](False, False)
        Select Case e.Result

            Case TransactorResultEnum.Canceled
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")

            Case TransactorResultEnum.Failed
                EndTransaction(TransactorResultEnum.Failed, "failed.")

            Case TransactorResultEnum.Successful

                Dim v, b As Vector2d
                Dim il As IeLinear
                Dim rs As eRebarSect
                Dim s As String

                b = tGP.ReturnValue
                s = ""

                ' Any entity that fails the IeLinear test is read as eRebarSect. This relies on
                ' the selection filter having admitted only these two kinds.
                For Each ent As eEntity In Me.cadpanel.SelectedEntities

                    If GetType(IeLinear).IsAssignableFrom(ent.GetType) Then
                        il = ent
                        ' Example: a centroid at (12, 5) with base point (10, 2) gives offsets 2
                        ' and 3 in the second and third columns.
                        v = il.Centroid - b
                        s &= il.Area.ToString & vbTab & v(0).ToString & vbTab & v(1).ToString & vbTab & il.EntityClass.Name & vbLf
                    Else
                        rs = ent
                        v = rs.Location - b
                        ' For rebar sections, the bar area and the section location are written in
                        ' the area and centroid columns.
                        s &= rs.BarArea.ToString & vbTab & v(0).ToString & vbTab & v(1).ToString & vbTab & rs.EntityClass.Name & vbLf
                    End If

                Next
                My.Computer.Clipboard.SetText(s)

                EndTransaction(TransactorResultEnum.Successful, "")

        End Select

    End Sub

    Protected Overrides Sub OperateOnSelected()

        ' Suspend comes before the picker starts so that GetPointTransactionEnded, which calls
        ' Resume first, finds the command suspended.
        Suspend()
        Me.tGP.BeginTransaction(New TransactionArgs(Me, AddressOf GetPointTransactionEnded, Nothing))

    End Sub

#Region "ICadCommand Implementation"

    Private lCommands() As String = {"CentroidArea"}
    Private lEnabled As Boolean = True

    Public Overrides ReadOnly Property Category() As Integer
        Get
            Return 3
        End Get
    End Property

    Public Overrides ReadOnly Property Commands() As String()
        Get
            Return lCommands
        End Get
    End Property

    Public Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Icon_Mesh
        End Get
    End Property

    Public Overrides ReadOnly Property TipText() As String
        Get
            Return "Put in clipboard Area, Centroid, and Entity Type of selected entities."
        End Get
    End Property

#End Region

End Class
