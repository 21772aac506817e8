' Shows a modal prompt with a single response box, checks the reply against a set of validation
' flags, and exposes the reply text and, for numeric replies, the parsed value. A caller picks one
' of the ShowDialog overloads. That overload checks the flag combination, stores the limits, units
' and callback in fields, fills the box and then shows the form. While the dialog is open, the
' box's Validating handler reads those same fields to accept or reject the entry and, on success,
' stores the value that Number returns. Both Show overloads throw, so the form is only used
' through ShowDialog.
Imports System.ComponentModel
Imports MainClassLibrary.IO1

Public Class InputBox
    ''' <summary>
    ''' Units used to parse numeric replies. Only the overload that takes units sets it, and Nothing
    ''' means the text is parsed as a plain number.
    ''' </summary>
    Private defaultUnits As Units
    Private lMaxValue As Double
    Private lMinValue As Double
    ''' <summary>
    ''' Holds the last value that passed numeric validation. It is left unchanged when the flags
    ''' have no Numeric bit or when the entry is rejected.
    ''' </summary>
    Private lNumber As Double
    Private lValidation As ValidationEnum
    Private validationCallback As ValidatingEventHandler

    ''' <summary>
    ''' The composite members are sums of the base bits. For example, IntegerMinMax 15 = Numeric 1 +
    ''' Integer 2 + Max 4 + Min 8, and NumericMin 9 = 1 + 8. Integer, Max, Min and MinMax are hidden
    ''' from the editor, which steers callers to the named combinations.
    ''' </summary>
    <System.Flags()>
    Public Enum ValidationEnum
        None = 0
        Numeric = 1
        <EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> [Integer] = 2
        <EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> Max = 4
        <EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> Min = 8
        <EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> MinMax = 12
        IntegerMin = 11
        IntegerMax = 7
        IntegerMinMax = 15
        NumericMin = 9
        NumericMax = 5
        NumericMinMax = 13
        ''' <summary>
        ''' ShowDialog throws if ValidationCallback, FileName or DirectoryName is combined with any
        ''' other bit, so each of these must be used alone.
        ''' </summary>
        ValidationCallback = 16
        FileName = 32
        DirectoryName = 64
    End Enum

    Public ReadOnly Property Number() As Double
        Get
            Return lNumber
        End Get
    End Property

    Public ReadOnly Property Response() As String
        Get
            Return tbResponse.Text
        End Get
    End Property

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' Setting DialogResult before Close makes ShowDialog return OK; the Cancel handler does
        ' the same with Cancel.
        DialogResult = Windows.Forms.DialogResult.OK
        Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Close()
    End Sub

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Protected Overrides Sub OnClosing(ByVal e As CancelEventArgs)
        MyBase.OnClosing(e)
    End Sub

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        MyBase.OnShown(e)
        ' For FileName, this keeps the selection made in ShowDialog, which leaves out the
        ' extension, instead of widening it to the whole text.
        If lValidation <> ValidationEnum.FileName Then
            tbResponse.SelectAll()
        End If
        tbResponse.Focus()
    End Sub

    Public Overloads Function ShowDialog(ByVal owner As System.Windows.Forms.IWin32Window, ByVal promptText As String, _
                                         ByVal defaultResponse As String, ByVal captionText As String) As DialogResult
        Return ShowDialog(owner, promptText, defaultResponse, captionText, ValidationEnum.None, 0, 0, Nothing)
    End Function

    Public Overloads Function ShowDialog(ByVal owner As System.Windows.Forms.IWin32Window, ByVal promptText As String, _
                                         ByVal defaultResponse As String, ByVal captionText As String, _
                                         ByVal validation As ValidationEnum, Optional ByVal minValue As Double = 0, _
                                         Optional ByVal maxValue As Double = 0, Optional ByVal validationCallback As ValidatingEventHandler = Nothing) _
                                         As DialogResult
        lbPrompt.Text = promptText

        Text = captionText
        lValidation = validation
        ' The flag checks run before the limits, callback and text are stored. For example,
        ' FileName with Numeric (33) fails here, because 33 And 32 is nonzero but 33 is not 32.
        If (lValidation And ValidationEnum.FileName) > 0 AndAlso (lValidation <> ValidationEnum.FileName) Then
            Throw New Exception("Invalid flag: FileName flag is not to be combined with any other flag.")
        End If
        If (lValidation And ValidationEnum.DirectoryName) > 0 AndAlso (lValidation <> ValidationEnum.DirectoryName) Then
            Throw New Exception("Invalid flag: DirectoryName flag is not to be combined with any other flag.")
        End If
        If (lValidation And ValidationEnum.ValidationCallback) > 0 AndAlso (lValidation <> ValidationEnum.ValidationCallback) Then
            Throw New Exception("Invalid flag: ValidationCallback flag is not to be combined with any other flag.")
        End If
        ' Integer, Min and Max only have meaning for a parsed number, so each one needs the
        ' Numeric bit.
        If (lValidation And ValidationEnum.Integer) > 0 AndAlso (lValidation And ValidationEnum.Numeric) = 0 Then
            Throw New Exception("Invalid flag: Integer but not Numeric.")
        End If
        If (lValidation And ValidationEnum.Min) > 0 AndAlso (lValidation And ValidationEnum.Numeric) = 0 Then
            Throw New Exception("Invalid flag: Min but not Numeric.")
        End If
        If (lValidation And ValidationEnum.Max) > 0 AndAlso (lValidation And ValidationEnum.Numeric) = 0 Then
            Throw New Exception("Invalid flag: Max but not Numeric.")
        End If
        ' MinMax is 12, so this test holds only when both the Min and Max bits are set. Equal
        ' bounds are rejected too: min 5 with max 5 throws.
        If (lValidation And ValidationEnum.MinMax) = ValidationEnum.MinMax AndAlso maxValue <= minValue Then
            Throw New Exception("If MinMax flag set, MaxValue must be greater than MinValue.")
        End If

        lMaxValue = maxValue
        lMinValue = minValue
        Me.validationCallback = validationCallback
        tbResponse.CausesValidation = True
        tbResponse.Text = defaultResponse

        ' Like "*.*" matches any name that contains a dot. For report.txt, the length 10 minus the
        ' extension .txt length 4 gives a selection of 6 characters, which covers report.
        If validation = ValidationEnum.FileName AndAlso defaultResponse Like "*.*" Then
            ' Select everything but the extension from the default file name by default.
            Dim extension As String = System.IO.Path.GetExtension(defaultResponse)
            tbResponse.SelectionLength = defaultResponse.Length - extension.Length
        Else
            tbResponse.SelectAll()
        End If

        ' Blocks until OK or Cancel closes the form. Validating may run in the meantime, using the
        ' fields set above.
        Return MyBase.ShowDialog(owner)
    End Function

    Public Overloads Function ShowDialog(ByVal owner As System.Windows.Forms.IWin32Window, ByVal promptText As String, _
                                         ByVal defaultResponse As String, ByVal captionText As String, _
                                         ByVal validation As ValidationEnum, ByVal defaultUnits As Units, _
                                         Optional ByVal minValue As Double = 0, Optional ByVal maxValue As Double = 0, _
                                         Optional ByVal validationCallback As ValidatingEventHandler = Nothing) As DialogResult
        Me.defaultUnits = defaultUnits

        ' Units only make sense when a number is parsed or when the callback handles the text, so
        ' any other flag throws.
        If Not Me.defaultUnits Is Nothing AndAlso _
            ((validation And ValidationEnum.Numeric) = 0 AndAlso validation <> ValidationEnum.ValidationCallback) Then

            Throw New Exception("Invalid flag: if default units are specified, validation must be Numeric or ValidationCallback.")
        End If

        ' The units stay in the field, and the Validating handler reads them after the common
        ' overload shows the form.
        Return ShowDialog(owner, promptText, defaultResponse, captionText, validation, minValue, maxValue, validationCallback)
    End Function

    Public Overloads Sub Show()
        ' Validation is set up only in ShowDialog, so a modeless Show is refused.
        Throw New NotSupportedException("Sub Show is not supported. Use ShowDialog instead.")
    End Sub

    Public Overloads Sub Show(ByVal owner As System.Windows.Forms.IWin32Window)
        Throw New NotSupportedException("Sub Show is not supported. Use ShowDialog instead.")
    End Sub

    Private Sub tbResponse_Validating(ByVal sender As Object, ByVal e As ValidatingEventArgs) Handles tbResponse.Validating
        Dim number As Double
        Dim text As String

        ' Select Case matches exact values. FileName, DirectoryName and ValidationCallback
        ' therefore take their branches only when used alone, which ShowDialog enforces, and every
        ' numeric combination falls through to Case Else.
        Select Case lValidation

            Case ValidationEnum.FileName
                ' Setting Cancel keeps the entry from being accepted. e.Message is passed so the
                ' path check can supply the reason.
                e.Cancel = Not FileInfo.PathIsValid(e.NewValue, False, e.Message)
            Case ValidationEnum.DirectoryName
                e.Cancel = Not DirectoryInfo.PathIsValid(e.NewValue, False, e.Message)
            Case ValidationEnum.ValidationCallback
                ' The callback receives the same arguments and sets Cancel and Message itself.
                validationCallback.Invoke(sender, e)
            Case Else
                If (lValidation And ValidationEnum.Numeric) > 0 Then
                    ' The numeric branch parses the current box text rather than e.NewValue.
                    text = tbResponse.Text
                    If defaultUnits Is Nothing Then
                        If Not Double.TryParse(text, number) Then
                            e.Cancel = True
                            e.Message = "String must be numeric."
                            Return
                        End If
                    Else
                        ' With units, the text is parsed against defaultUnits through
                        ' Units.TryParse, and number receives the result.
                        If Not Units.TryParse(text, defaultUnits, defaultUnits, number) Then
                            e.Cancel = True
                            e.Message = "String must be numeric and have units compatible with '" & defaultUnits.ToString & "'."
                            Return
                        End If
                    End If

                    If (lValidation And ValidationEnum.Integer) > 0 Then
                        ' CInt rounds, so 2.5 becomes 2 and is rejected, while 3.0 passes. Values
                        ' outside the Int32 range are rejected before CInt is reached.
                        If number < Integer.MinValue OrElse number > Integer.MaxValue OrElse number <> CInt(number) Then
                            e.Cancel = True
                            e.Message = "String must be an integer."
                            Return
                        End If
                    End If

                    If (lValidation And ValidationEnum.MinMax) = ValidationEnum.MinMax Then
                        ' Both bounds are inclusive: with NumericMinMax, min 1 and max 10, the
                        ' value 10 passes and 10.5 is rejected.
                        If number > lMaxValue OrElse number < lMinValue Then
                            e.Cancel = True
                            e.Message = "String must be numeric between " & lMinValue.ToString & " and " & lMaxValue.ToString
                            Return
                        End If
                    ElseIf (lValidation And ValidationEnum.Min) > 0 Then
                        If number < lMinValue Then
                            e.Cancel = True
                            e.Message = "String must be numeric not less than " & lMinValue.ToString
                            Return
                        End If
                    ElseIf (lValidation And ValidationEnum.Max) > 0 Then
                        If number > lMaxValue Then
                            e.Cancel = True
                            e.Message = "String must be numeric not greater than " & lMaxValue.ToString
                            Return
                        End If
                    End If
                    ' This line is reached only after parsing and every requested check have
                    ' passed, so Number is never set to a rejected entry.
                    lNumber = number
                End If
        End Select
    End Sub


End Class
