''' <summary>
''' Transactor is the base class for all commands and editors. It is sometimes convenient for a 
''' subclass to intercept Transactions before they are processed. This might be handy to permit
''' an allowable response on a dialog box.
''' </summary>
Public Interface ItTransactor

#Region "Properties"
    ReadOnly Property CadPanel As CadPanel
    ReadOnly Property IsActive As Boolean
    ReadOnly Property IsPending As Boolean
    ReadOnly Property Name As String
    ''' <summary>
    ''' Read-only, so each transactor decides for itself whether undo marks are suppressed.
    ''' </summary>
    ReadOnly Property SuppressUndoMark As Boolean

#End Region

End Interface
