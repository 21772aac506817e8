''' <summary>
''' A user control for picking one of nine alignments from a three-by-three grid of radio buttons,
''' which also tracks a "null" state where no button is checked. The Alignment setter and
''' SetNullAlignment change the buttons with ignoreChange set, so the CheckedChanged handler skips
''' those changes, and each raises AlignmentChanged itself. User clicks reach the handler, which
''' updates the stored alignment.
''' </summary>
Public Class AlignmentControl
#Region " Class RadioButton "
    Private Class RadioButton
        Inherits MainClassLibrary.RadioButton

        Public Sub New()
        End Sub

        Private lAlignment As Alignment

        Public Property Alignment() As Alignment
            Get
                Return lAlignment
            End Get
            Set(value As Alignment)
                lAlignment = value
            End Set
        End Property
    End Class
#End Region

    Private lAlignment As Alignment ' the current alignment value
    Private lAlignmentIsNull As Boolean
    Public ReadOnly Property AlignmentIsNull As Boolean
        Get
            Return lAlignmentIsNull
        End Get
    End Property

    Public Overloads Property Alignment() As Alignment
        Get
            Return lAlignment
        End Get
        Set(value As Alignment)
            lAlignment = value
            SyncControls()
        End Set
    End Property

    Private ignoreChange As Boolean
    Private radioButtons(0 To 8) As RadioButton

#Region " Constructor "
    Public Sub New()
        InitializeComponent()

        ' Array order is top row, centre row, bottom row, each left to right. Index i must match
        ' Combinations(i) and the 3*V+H lookup in SyncControls.
        Dim radioBtns As RadioButton() = New RadioButton() {rbTL, rbTC, rbTR, rbCL, rbCC, rbCR, _
                                                            rbBL, rbBC, rbBR}
        ' Checked before any handler is attached, so this raises no AlignmentChanged.
        radioBtns(0).Checked = True
        For i As Integer = 0 To 8
            Dim radioBtn As RadioButton = radioBtns(i)
            radioButtons(i) = radioBtn
            radioBtn.Alignment = MainClassLibrary.Alignment.Combinations(i) ' big assumption, must change if order changes
            AddHandler radioBtn.CheckedChanged, AddressOf RadioButton_CheckedChanged
        Next

    End Sub
#End Region

#Region " SyncControls "
    Private Sub SyncControls()
        ' Row-major lookup: V=1, H=2 gives index 5, which is rbCR.
        Dim rbChecked As RadioButton = radioButtons(3 * lAlignment.V + lAlignment.H)
        ignoreChange = True
        rbChecked.Checked = True
        ignoreChange = False
        lAlignmentIsNull = False
        ' Raised even when the value set equals the old one.
        OnAlignmentChanged(New EventArgs)
    End Sub
#End Region

#Region " AlignmentChanged "
    Public Event AlignmentChanged As EventHandler

    Protected Overridable Sub OnAlignmentChanged(e As EventArgs)
        RaiseEvent AlignmentChanged(Me, e)
    End Sub
#End Region

    Public Sub SetNullAlignment()
        lAlignmentIsNull = True
        ignoreChange = True
        For Each rb As RadioButton In radioButtons
            rb.Checked = False
        Next
        ignoreChange = False
        OnAlignmentChanged(New EventArgs)
    End Sub

#Region " EventHandlers "
    Private Sub RadioButton_CheckedChanged(sender As Object, e As EventArgs)
        If ignoreChange = False Then
            Dim rb As RadioButton = DirectCast(sender, RadioButton)
            If rb.Checked Then
                ' The null check makes a click after SetNullAlignment notify even when the stored
                ' value is unchanged.
                If lAlignment <> rb.Alignment OrElse lAlignmentIsNull Then
                    lAlignment = rb.Alignment
                    lAlignmentIsNull = False
                    OnAlignmentChanged(New EventArgs)
                End If
            End If
        End If
    End Sub
#End Region

End Class
