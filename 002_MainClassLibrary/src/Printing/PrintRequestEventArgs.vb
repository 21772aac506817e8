' Event arguments that carry a pagination delegate and the object it paginates; both are fixed by
' the constructor and are read-only afterwards.
Namespace Printing

    Public Class PrintRequestEventArgs
        Inherits EventArgs

        Private lPaginationDelegate As PrintPageEventHandler
        Private lPaginationObject As Object

        Public ReadOnly Property PaginationDelegate As PrintPageEventHandler
            Get
                Return lPaginationDelegate
            End Get
        End Property

        Public ReadOnly Property PaginationObject As Object
            Get
                Return lPaginationObject
            End Get
        End Property

        Public Sub New(paginationDelegate As PrintPageEventHandler, paginationObject As Object)
            Me.lPaginationDelegate = paginationDelegate
            Me.lPaginationObject = paginationObject
        End Sub

    End Class

End Namespace
