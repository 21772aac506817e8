' Transactor that returns one picked point as ReturnValue and reports the cursor position while it
' runs. BeginTransaction seeds TrackingPoint from the cursor and subscribes to its Validated
' event, which raises PointChanged with TrackingPoint as the sender. EndTransaction unsubscribes
' before handing off to the base class.
Imports MainClassLibrary

Public Class tGetPoint
    Inherits tTransactorConstrained

    Public Event PointChanged(ByVal sender As Object, ByVal e As EventArgs)

    Private lReturnValue As Vector2d

    Public ReadOnly Property ReturnValue As Vector2d
        Get
            Return lReturnValue
        End Get
    End Property

    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        MyBase.BeginTransaction(e)
        SetConsolePrompt()
        TrackingPoint = CadPanel.CursorCP.LocationWCS
        AddHandler CType(TrackingPoint, Vector2d).Validated, AddressOf TrackingPoint_Validated
        ' PointChanged is raised once at the start, so listeners see the starting position before
        ' any cursor update.
        OnPointChanged(New EventArgs)
    End Sub
    Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
        RemoveHandler CType(TrackingPoint, Vector2d).Validated, AddressOf TrackingPoint_Validated
        MyBase.EndTransaction(result, returnMessage)
    End Sub
    Protected Friend Overrides Sub HandleEnteredData()
        ' The result is read from the cursor's ReturnLocation, not from TrackingPoint.
        lReturnValue = CadPanel.CursorCP.ReturnLocation
        EndTransaction(TransactorResultEnum.Successful, "")
    End Sub
    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "GetPoint")
        lConsolePrompt = "Enter point: "
    End Sub
    Protected Sub OnPointChanged(ByVal e As EventArgs)
        RaiseEvent PointChanged(TrackingPoint, e)
    End Sub
    Private Sub TrackingPoint_Validated(ByVal sender As Object, ByVal e As MainClassLibrary.ValidatingEventArgs)
        OnPointChanged(New EventArgs)
    End Sub

End Class
