''' <summary>
''' Callback delegate that takes transaction arguments, plus the three transactor result states.
''' </summary>
Public Delegate Sub TransactorCallBack(e As TransactionArgs)

Public Enum TransactorResultEnum
    Failed
    Successful
    Canceled
End Enum
