''' <summary>
''' Builds Count numbered texts, each prefix &amp; number &amp; suffix, the numbers running from
''' Start in steps of Step: prefix "A-", start 1, step 2 and suffix "'" give A-1', A-3', A-5' ...
''' </summary>
Public Class TextEnumeratorControl
    Inherits UserControl

    Private lCount As Integer
    Private lHasValidInputs As Boolean = True
    Private tbPrefix, tbStart, tbStep, tbSuffix As TextBox

    Public Event HasValidInputsChanged As EventHandler

    ''' <summary>
    ''' How many texts GetEnumeratedTexts returns.
    ''' </summary>
    Public Property Count As Integer
        Get
            Return lCount
        End Get
        Set(ByVal value As Integer)
            lCount = value
        End Set
    End Property

    ''' <summary>
    ''' True when Start and Step are whole numbers.
    ''' </summary>
    Public ReadOnly Property HasValidInputs As Boolean
        Get
            Return lHasValidInputs
        End Get
    End Property

    Public Sub New()
        tbPrefix = AddRow("Prefix", "tbPrefix", "", 0)
        tbStart = AddRow("Start", "tbStart", "1", 1)
        tbStep = AddRow("Step", "tbStep", "1", 2)
        tbSuffix = AddRow("Suffix", "tbSuffix", "", 3)
        Me.Size = New Size(341, 141)
    End Sub

    ''' <summary>
    ''' A labelled text box in the given row; the box's name keys its saved setting.
    ''' </summary>
    Private Function AddRow(ByVal labelText As String, ByVal name As String, ByVal text As String, ByVal row As Integer) As TextBox
        Dim lbl As New Label
        lbl.Text = labelText
        lbl.AutoSize = True
        lbl.Location = New Point(3, 11 + row * 30)
        Dim tb As New TextBox
        tb.Name = name
        tb.Text = text
        tb.Location = New Point(60, 8 + row * 30)
        tb.Width = 270
        tb.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
        AddHandler tb.TextChanged, AddressOf TextBox_TextChanged
        Me.Controls.Add(lbl)
        Me.Controls.Add(tb)
        Return tb
    End Function

    Public Function GetEnumeratedTexts() As String()
        Dim texts(lCount - 1) As String
        Dim start As Integer = Integer.Parse(tbStart.Text)
        Dim stp As Integer = Integer.Parse(tbStep.Text)
        For i As Integer = 0 To lCount - 1
            texts(i) = tbPrefix.Text & (start + i * stp).ToString() & tbSuffix.Text
        Next
        Return texts
    End Function

    ''' <summary>
    ''' Listeners learn the starting state when the control is first shown.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        RaiseEvent HasValidInputsChanged(Me, New EventArgs)
    End Sub

    Private Sub TextBox_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim i As Integer
        Dim isValid As Boolean = Integer.TryParse(tbStart.Text, i) AndAlso Integer.TryParse(tbStep.Text, i)
        If isValid = lHasValidInputs Then Return
        lHasValidInputs = isValid
        RaiseEvent HasValidInputsChanged(Me, New EventArgs)
    End Sub

End Class
