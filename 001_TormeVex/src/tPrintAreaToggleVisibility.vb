''' <summary>
''' Flips the current layout's ShowPrintArea and ends at once, reporting the new state in its
''' message. The flip happens between Open and Close of the layout dictionary and the layout, and no
''' undo mark is made for it.
''' </summary>
Public Class tPrintAreaToggleVisibility

  Inherits tTransactor
  Implements ItCommand

  Private lCommands As String() = {"PrintAreaToggleVisibility", "prt"}
  Private lEnabled As Boolean = True

  ''' <summary>
  ''' True keeps this toggle from adding an undo mark.
  ''' </summary>
  Public Overrides ReadOnly Property SuppressUndoMark() As Boolean
    Get
      Return True
    End Get
  End Property

  Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
    MyBase.BeginTransaction(e)

    With Me.CadPanel.CurrentLayout
      Me.CadPanel.LayoutDictionary.Open()
      .Open()
      .ShowPrintArea = Not .ShowPrintArea
      .Close()
      Me.CadPanel.LayoutDictionary.Close()

      Dim s As String = "hidden"
      ' The value is read after Close, so the message reports the new state: a print area that was
      ' shown before the flip gives "hidden".
      If .ShowPrintArea Then s = "visible"
      EndTransaction(TransactorResultEnum.Successful, "The print area is now " & s & ".")
    End With
  End Sub

  Public Sub New(ByVal cp As CadPanel)
    ' The transactor name differs from the first command alias, "PrintAreaToggleVisibility".
    MyBase.New(cp, "TogglePrintAreaVisibility")
  End Sub

#Region " ItCommand: "

  Public Event EnabledChanged(sender As Object, e As System.EventArgs) Implements ItCommand.EnabledChanged

  Public ReadOnly Property Category() As Integer Implements ItCommand.Category
    Get
      Return CadPanel.CommandCategoryEnum.Printing
    End Get
  End Property

  Public ReadOnly Property Commands() As String() Implements ItCommand.Commands
    Get
      Return Me.lCommands
    End Get
  End Property

  ''' <summary>
  ''' Setting Enabled always raises EnabledChanged, even when the value does not change.
  ''' </summary>
  Public Property Enabled() As Boolean Implements ItCommand.Enabled
    Get
      Return Me.lEnabled
    End Get
    Set(ByVal value As Boolean)
      Me.lEnabled = value
      RaiseEvent EnabledChanged(Me, New EventArgs)
    End Set
  End Property

  Public ReadOnly Property Icon() As System.Drawing.Bitmap Implements ItCommand.Icon
    Get
      Return My.Resources.Icon_PrintAreaToggle
    End Get
  End Property

  Public ReadOnly Property TipText() As String Implements ItCommand.TipText
    Get
      Return "Toggles the visibiliy of the print area."
    End Get
  End Property

#End Region

End Class
