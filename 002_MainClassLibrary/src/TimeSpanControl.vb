''' <summary>
''' Edits a duration through three numeric boxes for hours, minutes and seconds. Assigning TimeSpan
''' writes its parts into the boxes without validating them and raises no event. Validating any box
''' rebuilds the span from all three, rewrites the boxes in normalized form and raises
''' TimeSpanChanged.
''' </summary>
Public Class TimeSpanControl

    Private lTimeSpan As TimeSpan

    Public Sub New()
        InitializeComponent()
        AddHandler tbHours.Validated, AddressOf tb_Validated
        AddHandler tbMinutes.Validated, AddressOf tb_Validated
        AddHandler tbSeconds.Validated, AddressOf tb_Validated
    End Sub


    Public Event TimeSpanChanged As EventHandler

    Public Property TimeSpan() As TimeSpan
        Get
            Return lTimeSpan
        End Get
        Set(ByVal value As TimeSpan)
            lTimeSpan = value
            SetFormattedText()
        End Set
    End Property


    Private Sub SetFormattedText()
        ' Hours is only the 0 to 23 part, so a span of 1 day 2 hours shows 2 here.
        tbHours.SetNumberWithoutValidation(lTimeSpan.Hours)
        tbMinutes.SetNumberWithoutValidation(lTimeSpan.Minutes)
        tbSeconds.SetNumberWithoutValidation(lTimeSpan.Seconds)
    End Sub

    ''' <summary>
    ''' A blank box counts as 0, and minutes or seconds past 59 carry over: 0, 75, 0 shows 01:15:00.
    ''' </summary>
    Private Sub tb_Validated(ByVal sender As Object, ByVal e As EventArgs)
        lTimeSpan = New TimeSpan(CInt(tbHours.Number), CInt(tbMinutes.Number), CInt(tbSeconds.Number))
        SetFormattedText()
        RaiseEvent TimeSpanChanged(Me, New EventArgs)
    End Sub

    Private Sub tbMinutes_TextChanged(sender As System.Object, e As System.EventArgs)

    End Sub
End Class
