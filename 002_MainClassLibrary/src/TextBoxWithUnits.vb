''' <summary>
''' A numeric text box whose stored number is in its default units, while the typed text may name
''' units of its own. Validation parses the text with Units.TryParse against the default units,
''' checks the value with the validation rules and reports unit errors based on the default units'
''' compound type. After validation, text given without units is reformatted with the default units.
''' Changing DefaultUnits converts the stored number to the new units, and
''' SetNumberWithoutValidation can show a number in other display units.
''' </summary>
Public Class TextBoxWithUnits
    Inherits NumericTextBox

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Both setters below update these two fields together, keeping the object and its string form
    ''' in step.
    ''' </summary>
    Dim lDefaultUnits As Units = Nothing
    Dim lDefaultUnitsString As String = ""

    <System.ComponentModel.Browsable(False)>
    Public Property DefaultUnits() As Units
        Get
            Return lDefaultUnits
        End Get
        Set(ByVal value As Units)
            Dim nuNumber As Double
            ' Converts only when there were previous units and the number is nonzero. If the
            ' conversion fails, the number is kept while the units still change.
            If lDefaultUnits IsNot Nothing AndAlso Me.Number <> 0 Then
                If Units.TryConvert(Me.Number, lDefaultUnits, value, nuNumber) Then
                    MyBase.SetNumberWithoutValidation(nuNumber)
                End If
            End If
            lDefaultUnits = value
            If value Is Nothing Then
                lDefaultUnitsString = ""
            Else
                lDefaultUnitsString = value.ToString
            End If
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    Public Property DefaultUnitsString As String
        Get
            Return lDefaultUnitsString
        End Get
        Set(value As String)
            lDefaultUnitsString = value
            ' Unlike the DefaultUnits setter, this only looks up the units and leaves the stored
            ' number unconverted.
            lDefaultUnits = Units.GetUnits(lDefaultUnitsString)
        End Set
    End Property

    Protected Overrides Function GetClipboardText() As String
        Dim val As Double
        ' When the text parses, the clipboard gets the bare numeric value instead of the displayed
        ' text.
        If Units.TryParse(Me.Text, lDefaultUnits, lDefaultUnits, val) Then
            Return val.ToString
        End If
        Return MyBase.GetClipboardText
    End Function

    Public Overrides Function GetFormattedText(number As Double) As String
        Dim fmt As String = ""
        If Me.Format <> "" Then fmt = Me.Format
        Return Units.GetFormattedString(number, lDefaultUnits, fmt)
    End Function

    Protected Overrides Sub OnNotValidated(e As EventArgs)
        MyBase.OnNotValidated(e)
        ' Even after failed validation, tries to parse the text into the rules' number; the result
        ' is ignored.
        Units.TryParse(Me.Text, lDefaultUnits, lDefaultUnits, validationRules.Number)
    End Sub

    Protected Overrides Sub OnParentChanged(e As System.EventArgs)
        MyBase.OnParentChanged(e)
    End Sub

    Protected Overrides Sub OnValidated(e As EventArgs)
        'update units string

        MyBase.OnValidated(e)

        ' A blank text that is allowed stays blank instead of being reformatted.
        If Me.AllowBlank AndAlso Me.Text = "" Then
            Exit Sub
        End If
        Dim destUnits As Units = Nothing
        Dim val As Double = 0
        Units.TryParse(Me.Text, val, destUnits)
        ' destUnits stays Nothing when the text names no units of its own, so only then is the
        ' text rewritten with the default units; explicit units are left as typed.
        If destUnits Is Nothing Then
            MyBase.SetTextWithoutValidation(Me.GetFormattedText(Me.Number))
        End If
    End Sub

    Protected Overrides Sub OnValidating(e As System.ComponentModel.CancelEventArgs)
        Dim destUnits As Units = Nothing
        Dim val As Double
        Dim errMsg As String = ""

        ' Unchanged text skips validation entirely, and an allowed blank text clears the number
        ' instead of being parsed.
        If Me.Text = lOldText Then Exit Sub
        If Me.AllowBlank AndAlso Me.Text = "" Then
            Me.SetTextToNull()
            Exit Sub
        End If
        If Units.TryParse(Me.Text, lDefaultUnits, lDefaultUnits, val) Then

            If Not validationRules.ValidateNumber(val, True, lDefaultUnits, errMsg) Then
                e.Cancel = True
            End If

            ' The Validating event is raised only when the value passed the rules, but any error
            ' message is shown either way.
            If Not e.Cancel Then Me.RaiseValidatingEvent(e)
            If errMsg <> "" Then Me.SetError(errMsg)

        Else
            e.Cancel = True
            If lDefaultUnits Is Nothing Then
                Me.SetError("Invalid number or units string.")
                Exit Sub
            End If
            ' The rest of this branch needs lDefaultUnits to be set.
            Dim compoundType As Units.CompoundTypeEnum = lDefaultUnits.CompoundType
            If compoundType = Units.CompoundTypeEnum.None _
            OrElse compoundType = Units.CompoundTypeEnum.Other Then

                Me.SetError("Invalid units string: must be compatible with '" & lDefaultUnits.ToString & "' units.")
            Else
                Me.SetError("Invalid units string: must be '" & compoundType.ToString & "' units.")
            End If

        End If

    End Sub

    Public Overloads Sub SetNumberWithoutValidation(numberInDefaultUnits As Double, displayUnits As Units)
        ' The stored number stays in default units while the text shows it converted to
        ' displayUnits, so text and stored number can differ in units.
        Me.validationRules.Number = numberInDefaultUnits

        Dim fmt As String = ""
        If Not Me.Format = "" Then fmt = Me.Format

        Dim convNum As Double = Units.Convert(numberInDefaultUnits, lDefaultUnits, displayUnits)
        MyBase.SetTextWithoutValidation(Units.GetFormattedString(convNum, displayUnits, fmt))
    End Sub
End Class
