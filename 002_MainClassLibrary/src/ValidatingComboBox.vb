Imports System.ComponentModel

Public Class ValidatingComboBox
  Inherits ComboBox
  Protected lErrorProvider As ErrorProvider
  Protected lOldText As String

  Public Event NotValidated As EventHandler
  Public Event Validating As ValidatingEventHandler
  Public Delegate Sub KeyDownEventHandler(sender As Object, e As KeyEventArgs)
  Public Event KeyDown As KeyDownEventHandler

  Public Property ErrorProvider As ErrorProvider
    Get
      ErrorProvider = lErrorProvider
    End Get
    Friend Set(value As ErrorProvider)
      lErrorProvider = value
    End Set
  End Property

  ''' <summary>
  ''' Overloads hides the base Text, so validation runs only when Text is set through this type. A
  ''' plain ComboBox reference bypasses it.
  ''' </summary>
  Public Overloads Property Text As String
    Get
      Text = MyBase.Text
    End Get
    Set(value As String)
      ' Setting the same text does nothing.
      If value = MyBase.Text Then Exit Property
      MyBase.Text = value
      'The Text property can either be set by the PropertyGrid or by the CommondialogTextProperty.
      'When CommonDialogTextProperty.CheckForFalseChange is True, the error provider is cleared as
      'soon as the CommonDialogTextProperty is called (lOldText). This will fail if the Text property
      'is set by the PropertyGrid. Therefore, the check has been added here.
      If MyBase.Text = lOldText Then
        lErrorProvider.Clear()
        Exit Property
      End If

      If CausesValidation Then
        Dim ce As New CancelEventArgs
        OnValidating(ce)
        If ce.Cancel Then
          OnNotValidated(ce)
        Else
          OnValidated(ce)
        End If
      Else
        ' With CausesValidation off, any text is taken as the new accepted value.
        lOldText = CStr(MyBase.Text)
      End If
    End Set
  End Property

  Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
    Select Case keyData
      Case Keys.Enter : Return True 'Works without specifically adding this statement  
      Case Keys.Escape : Return True 'Doesn't work unless this statement is added
      Case Else : Return MyBase.IsInputKey(keyData)
    End Select
  End Function

  Public Sub New()
    lErrorProvider = New ErrorProvider
    lErrorProvider.SetIconAlignment(Me, ErrorIconAlignment.MiddleLeft)
  End Sub

  Protected Overrides Sub Dispose(disposing As Boolean)
    If disposing AndAlso lErrorProvider IsNot Nothing Then lErrorProvider.Dispose()
    MyBase.Dispose(disposing)
  End Sub

  Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
    Select Case e.KeyCode
      Case Keys.Enter   'Which has not yet been validated
        ' Suppressing the key press keeps Enter from producing a KeyPress.
        e.SuppressKeyPress = True
        If MyBase.Text = lOldText Then
          lErrorProvider.Clear()
          Exit Sub
        End If

        Dim ce As New CancelEventArgs
        OnValidating(ce)
        ' A rejected entry keeps its text and the error icon. It is not reverted as it is in the
        ' Text setter.
        If Not ce.Cancel Then OnValidated(e)

      Case Keys.Escape
        ' Escape restores the last accepted text and clears the error.
        MyBase.Text = lOldText
        lErrorProvider.SetError(Me, "")
        e.SuppressKeyPress = True
    End Select

    MyBase.OnKeyDown(e)
    RaiseEvent KeyDown(Me, e)
  End Sub

  Protected Overridable Sub OnNotValidated(e As EventArgs)
    ' The text is reverted before NotValidated is raised, so handlers already see the old text.
    MyBase.Text = lOldText
    RaiseEvent NotValidated(Me, e)
  End Sub

  Protected Overrides Sub OnParentChanged(e As EventArgs)
    MyBase.OnParentChanged(e)
  End Sub

  Protected Overrides Sub OnValidated(e As EventArgs)
    lErrorProvider.Clear()
    If MyBase.Text = lOldText Then Exit Sub
    ' lOldText is updated before the base raises Validated, so handlers see the new accepted
    ' value.
    lOldText = CStr(MyBase.Text)
    MyBase.OnValidated(e)
  End Sub

  Protected Overrides Sub OnValidating(e As CancelEventArgs)
    ' Unchanged text never raises Validating and is never cancelled.
    If MyBase.Text = lOldText Then Exit Sub
    Dim ve As New ValidatingEventArgs(lOldText, MyBase.Text)
    RaiseEvent Validating(Me, ve)
    e.Cancel = ve.Cancel

    If ve.Cancel Then
      If ve.Message = "" Then
        lErrorProvider.SetError(Me, "Invalid entry.")
      Else
        lErrorProvider.SetError(Me, ve.Message)
      End If
    End If
  End Sub

  Public Overridable Sub SetTextWithoutValidation(text As String)
    'This sub has been added for CommonDialogTextProperty to set the Text property after the dialog is closed
    MyBase.Text = text
    lOldText = text 'This is required to make CommonDialogTextProperty.CheckForFalseChange work
  End Sub

End Class
