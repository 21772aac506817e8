''' <summary>
''' Holds one drawing operation's callback, its arguments, its owner and the outcome. Only code in
''' the same assembly can change the callback, transactor, result or message, and args, owner and
''' flags are fixed once the object is built.
''' </summary>
Public Class TransactionArgs

  Private lArgs As Object
  Private lCallback As TransactorCallBack
  Private lCallOwnerDrawTemp As Boolean
  Private lCallOwnerHandleCommand As Boolean
  Private lOwner As tTransactor
  Private lReturnMessage As String
  Private lResult As TransactorResultEnum
  Private lTransactor As tTransactor

  Public ReadOnly Property Args As Object
    Get
      Return Me.lArgs
    End Get
  End Property

  Public Property Callback As TransactorCallBack
    Get
      Return Me.lCallback
    End Get
    Friend Set(ByVal value As TransactorCallBack)
      Me.lCallback = value
    End Set
  End Property

  Public ReadOnly Property CallOwnerDrawTemp As Boolean
    Get
      Return Me.lCallOwnerDrawTemp
    End Get
  End Property

  Public ReadOnly Property CallOwnerHandleCommand As Boolean
    Get
      Return Me.lCallOwnerHandleCommand
    End Get
  End Property

  Public ReadOnly Property Owner As tTransactor
    Get
      Return Me.lOwner
    End Get
  End Property

  Public Property [Result] As TransactorResultEnum
    Get
      Return Me.lResult
    End Get
    Friend Set(value As TransactorResultEnum)
      Me.lResult = value
    End Set
  End Property

  Public Property [ReturnMessage] As String
    Get
      Return Me.lReturnMessage
    End Get
    Friend Set(value As String)
      Me.lReturnMessage = value
    End Set
  End Property

  Public Property Transactor As tTransactor
    Get
      Return Me.lTransactor
    End Get
    Friend Set(value As tTransactor)
      Me.lTransactor = value
    End Set
  End Property

  ''' <summary>
  ''' The callback, args and owner are left Nothing here, and both owner flags stay False.
  ''' </summary>
  Public Sub New()
  End Sub

  ''' <summary>
  ''' No owner is set, so the two owner flags stay False.
  ''' </summary>
  Public Sub New(ByVal callback As TransactorCallBack, ByVal args As Object)
    Me.lCallback = callback
    Me.lArgs = args
  End Sub

  Public Sub New(ByVal owner As tTransactor,
                 ByVal callback As TransactorCallBack,
                 ByVal args As Object)
    Me.lOwner = owner
    Me.lCallback = callback
    Me.lArgs = args
  End Sub

  ''' <summary>
  ''' The owner-handles-command flag stays False with this overload.
  ''' </summary>
  Public Sub New(ByVal owner As tTransactor,
                 ByVal callback As TransactorCallBack,
                 ByVal args As Object,
                 ByVal callOwnerDrawTemp As Boolean)
    Me.lOwner = owner
    Me.lCallback = callback
    Me.lArgs = args
    Me.lCallOwnerDrawTemp = callOwnerDrawTemp
  End Sub

  Public Sub New(ByVal owner As tTransactor,
                 ByVal callback As TransactorCallBack,
                 ByVal args As Object,
                 ByVal callOwnerDrawTemp As Boolean,
                 ByVal callOwnerHandleCommand As Boolean)
    Me.lOwner = owner
    Me.lCallback = callback
    Me.lArgs = args
    Me.lCallOwnerDrawTemp = callOwnerDrawTemp
    Me.lCallOwnerHandleCommand = callOwnerHandleCommand
  End Sub

End Class
