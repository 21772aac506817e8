Partial Public Class TimeTextBox
    Inherits ValidatingTextBox


    Public Sub New()
    End Sub

    Private lAllowBlank As Boolean
    Private lTime As DateTime
    Private lFormat As String = "HH:mm:ss"
    Private lMinimum, lMaximum As Date
    Private lUseRange As UseRangeEnum = UseRangeEnum.None

    <ComponentModel.Description("Determines whether blank is allowed."),
           ComponentModel.Category("Custom")>
    Public Property AllowBlank() As Boolean
        Get
            Return lAllowBlank
        End Get
        Set(ByVal value As Boolean)
            lAllowBlank = value
        End Set
    End Property

    <ComponentModel.Description("Determines format in which the time is displayed."),
     ComponentModel.Category("Custom")>
    Public Property Format() As String
        Get
            Return lFormat
        End Get
        Set(value As String)
            lFormat = value
        End Set
    End Property

    <ComponentModel.Description("Maximum value allowed."),
     ComponentModel.Category("Custom"),
     ComponentModel.Bindable(True)>
    Public Property Maximum() As Date
        Get
            Return lMaximum
        End Get
        Set(value As Date)
            lMaximum = value
            ' A time above the new maximum is pulled down to it without validation events. The
            ' text is rewritten and becomes the revert point.
            If Time > value Then SetTimeWithoutValidation(value)
        End Set
    End Property

    <ComponentModel.Description("Minimum value allowed."),
     ComponentModel.Category("Custom"),
     ComponentModel.Bindable(True)>
    Public Property Minimum() As Date
        Get
            Return lMinimum
        End Get
        Set(value As Date)
            lMinimum = value
            ' A time below the new minimum is raised to it in the same way.
            If lTime < value Then SetTimeWithoutValidation(value)
        End Set
    End Property

    Public ReadOnly Property Time() As Date
        Get
            Return lTime
        End Get
    End Property


    <ComponentModel.Description("Determines whether maximum and minimum range will be used."),
     ComponentModel.Category("Custom")>
    Public Property UseRange() As UseRangeEnum
        Get
            Return lUseRange
        End Get
        Set(ByVal value As UseRangeEnum)
            lUseRange = value
        End Set
    End Property

    Protected Overrides Sub OnNotValidated(ByVal e As System.EventArgs)
        MyBase.OnNotValidated(e)
        ' The base call has already restored the old text, so the time is re-read from it to match
        ' the display. If the restored text cannot be read as a time, the time falls back to its default.
        DateTime.TryParse(Text, lTime)
    End Sub

    ''' <summary>
    ''' Parses the string and sets the variables according to rules. Will throw exceptions.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub OnValidated(ByVal e As System.EventArgs)
        MyBase.ClearError()
        ' Unchanged text is neither re-parsed nor reformatted.
        If Text = lOldText Then Exit Sub
        TryParse(Text, lTime)
        ' Writing Text goes back through the base setter, which validates the reformatted string
        ' again when it differs.
        Text = Time.ToString(lFormat)
        MyBase.OnValidated(e)
    End Sub

    ''' <summary>
    ''' Checks the string but does not actually parse it. Sets errors.
    ''' </summary>
    ''' <remarks></remarks>
    ''' 
    Protected Overrides Sub OnValidating(ByVal e As System.ComponentModel.CancelEventArgs)
        If Text = lOldText Then
            Exit Sub
        End If

        Dim msg As String = ""

        ' A failed parse cancels validation, and the caller then reverts the text through
        ' OnNotValidated.
        If Not TryParse(Text, lTime) Then
            msg = "Invalid: could not interpret entry as a time."
            e.Cancel = True
        End If


        If msg <> "" Then Me.SetError(msg)
        ' Validating subscribers are reached only when the entry parsed, so they never see text
        ' that is not a time.
        If Not e.Cancel Then MyBase.OnValidating(e)
    End Sub

    ''' <summary>
    ''' Sets the time without validating the input.
    ''' </summary>
    ''' <param name="t"></param>
    ''' <remarks></remarks>
    Public Sub SetTimeWithoutValidation(ByVal t As DateTime)
        lTime = t
        ' Text and revert point are set together, so this time becomes what Escape returns to.
        Me.SetTextWithoutValidation(Time.ToString(lFormat))
    End Sub

End Class
