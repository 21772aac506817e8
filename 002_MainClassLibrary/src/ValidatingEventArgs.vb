' Event data for a pending value change: it carries the old and new values fixed at construction
' plus a settable message, and inherits Cancel so a handler can reject the change.
Imports System.ComponentModel

Public Class ValidatingEventArgs
    Inherits System.ComponentModel.CancelEventArgs
#Region "Fields"
    Protected lMessage As String
    Protected lNewValue As Object
    Protected lOldValue As Object
#End Region
#Region "Constructor"
    ''' <summary>
    ''' Runs the parameterless constructor first, then stores both values, which stay read-only
    ''' afterwards.
    ''' </summary>
    Public Sub New(ByVal oldValue As Object, ByVal newValue As Object)
        Me.New()
        lOldValue = oldValue
        lNewValue = newValue
    End Sub
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region "Properties"
    Public Property Message As String
        Get
            Return lMessage
        End Get
        Set(value As String)
            lMessage = value
        End Set
    End Property

    Public ReadOnly Property NewValue As Object
        Get
            Return lNewValue
        End Get
    End Property

    Public ReadOnly Property OldValue As Object
        Get
            Return lOldValue
        End Get
    End Property
#End Region

End Class
