' Dialog for choosing snap flags, where each flag is a checkbox in the flow panel whose Tag holds
' that flag. The constructor indexes the boxes by flag. SetFlags ticks the boxes from a combined
' value, and on closing the ticked flags are OR-ed into ReturnFlags. OK and Escape set
' DialogResult before closing, so callers tell accept from cancel by DialogResult.
Imports System.ComponentModel
Imports System.Windows.Forms

Public Class SnapFlagsForm
    Private lReturnFlags As SnapFlagsEnum

    Public ReadOnly Property ReturnFlags() As SnapFlagsEnum
        Get
            Return lReturnFlags
        End Get
    End Property

    Friend ReadOnly Property CheckBoxes() As Dictionary(Of SnapFlagsEnum, CheckBox)
        Get
            Return lCheckBoxes
        End Get
    End Property
    Private lCheckBoxes As Dictionary(Of SnapFlagsEnum, CheckBox)

    Private Sub bClear_Click(sender As Object, e As EventArgs) Handles bClear.Click
        For Each chkbox As CheckBox In lCheckBoxes.Values
            chkbox.Checked = False
        Next
    End Sub

    Private Sub bOK_Click(sender As Object, e As EventArgs) Handles bOK.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub bSelect_Click(sender As Object, e As EventArgs) Handles bSelect.Click
        For Each chkbox As CheckBox In lCheckBoxes.Values
            chkbox.Checked = True
        Next
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        lCheckBoxes = New Dictionary(Of SnapFlagsEnum, CheckBox)
        Dim chkbx As CheckBox
        Dim flag As SnapFlagsEnum

        ' Every control in the panel must be a CheckBox tagged with a flag; any other control
        ' fails the conversion, and two boxes with the same flag make Add throw.
        For Each ctr As Control In FlowLayoutPanel1.Controls
            chkbx = ctr
            flag = CType(chkbx.Tag, SnapFlagsEnum)
            lCheckBoxes.Add(flag, chkbx)
        Next
    End Sub

    ''' <summary>
    ''' Runs for OK, Escape and the window's close button alike, so ReturnFlags reflects the boxes
    ''' even on cancel.
    ''' </summary>
    Protected Overrides Sub OnClosing(e As CancelEventArgs)
        lReturnFlags = SnapFlagsEnum.None
        Dim flag As SnapFlagsEnum
        For Each chkbox As CheckBox In CheckBoxes.Values
            flag = CType(chkbox.Tag, SnapFlagsEnum)
            If chkbox.Checked Then lReturnFlags = lReturnFlags Or flag
        Next
        MyBase.OnClosing(e)
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' Escape is handled here and the function then returns its default False; other keys go to
        ' the base form.
        If keyData = Keys.Escape Then
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
            Me.Close()
        Else
            Return MyBase.ProcessCmdKey(msg, keyData)
        End If
    End Function

    Public Sub SetFlags(flags As SnapFlagsEnum)
        Dim flag As SnapFlagsEnum
        For Each chkbox As CheckBox In CheckBoxes.Values
            flag = CType(chkbox.Tag, SnapFlagsEnum)
            ' For example, if flags has bits 1 and 4 set, a box tagged 4 gives 4 > 0 and is
            ' ticked, while one tagged 2 gives 0 and is cleared; a box tagged None is never
            ' ticked.
            chkbox.Checked = (flag And flags) > 0
        Next
    End Sub
End Class
