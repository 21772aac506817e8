' Shows a colour picker dialog that edits the colour components of one or more colour types of a
' parent ColorSetEditor. ShowDialog must be called rather than the base overload: it stores the
' start type and the editor, pre-checks the matching items, and loads the picker once before the
' form appears. Until then isLoaded stays False, so the change handlers ignore the events raised
' by that pre-checking. After loading, each change to the apply-to flags, the start-with choice or
' the components checkbox reverts the editor's colours and reloads the picker's components.
Imports MainClassLibrary


Public Class ColorSetPickerDialog


    ''' <summary>
    ''' The colour types the edit applies to. This is never empty: with nothing ticked it falls back
    ''' to the single startWith type.
    ''' </summary>
    Private lApplyToFlags() As ColorSet.ColorTypeEnum

    Friend ReadOnly Property ApplyToFlags() As ColorSet.ColorTypeEnum()
        Get
            Return lApplyToFlags
        End Get
    End Property

    Public ReadOnly Property ColorPickerControl() As MainClassLibrary.ColorPickerControl
        Get
            Return lColorPickerControl
        End Get
    End Property


    Private Sub bOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bOK.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub bCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub chkbComponents_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkbComponents.CheckedChanged
        ' Combining components across types makes a single start type meaningless, so the
        ' start-with controls are disabled while the box is checked.
        Dim b As Boolean = Not chkbComponents.Checked
        lblStsrtWith.Enabled = b
        rbStartWith.Enabled = b

        ' Before ShowDialog runs, parentColorSetEditor is not yet assigned, so SetComponents must
        ' not run.
        If Me.isLoaded Then
            Me.SetComponents()
        End If
    End Sub


    Private Sub flgsApplyTo_SelectedItemsChanged(ByVal sender As Object, ByVal e As EventArgs) Handles flgsApplyTo.SelectedItemsChanged
        If Not isLoaded Then Return

        Dim sis() As Object = flgsApplyTo.SelectedItems
        ' An empty selection falls back to startWith, so SetComponents always has at least one
        ' type to read.
        If sis.Length = 0 Then
            lApplyToFlags = New ColorSet.ColorTypeEnum() {Me.startWith}
        Else
            Dim l As New List(Of ColorSet.ColorTypeEnum)
            Dim cti As ColorSet.ColorTypeEnum
            For Each o As Object In sis
                cti = CType(o, ColorSet.ColorTypeEnum)
                l.Add(cti)
            Next
            lApplyToFlags = l.ToArray()
        End If

        ' Combining components needs two or more types. Unchecking here raises CheckedChanged,
        ' which also calls SetComponents if the box was checked.
        If sis.Length <= 1 Then
            chkbComponents.Checked = False
            chkbComponents.Enabled = False
        Else
            chkbComponents.Enabled = True
        End If

        Me.SetComponents()
    End Sub


    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        flgsApplyTo.SetItems(System.Enum.GetValues(GetType(ColorSet.ColorTypeEnum)))

        Me.rbStartWith.SetItems(System.Enum.GetValues(GetType(ColorSet.ColorTypeEnum)))

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Private Sub rbStartWith_SelectedItemChanged(ByVal sender As Object, ByVal e As EventArgs) Handles rbStartWith.SelectedItemChanged
        If Not isLoaded Then Return
        Me.SetComponents()
    End Sub

    ''' <summary>
    ''' Reverts the editor's colours first, so the picker starts from unedited values. With
    ''' components combined, it reads from every apply-to type; otherwise it reads only from the
    ''' start-with radio choice.
    ''' </summary>
    Private Sub SetComponents()

        parentColorSetEditor.RevertColorsWithoutChange(True)
        Dim d As Dictionary(Of ColorComponentEnum, Integer)
        If Me.chkbComponents.Checked Then
            Dim l As New List(Of ColorSet.ColorTypeEnum)
            For Each cti As ColorSet.ColorTypeEnum In lApplyToFlags
                l.Add(cti)
            Next

            d = parentColorSetEditor.GetComponents(l.ToArray)
        Else
            d = parentColorSetEditor.GetComponents(New ColorSet.ColorTypeEnum() {CType(Me.rbStartWith.SelectedItem, ColorSet.ColorTypeEnum)})
        End If

        lColorPickerControl.SetComponents(d, True)
    End Sub


    Private startWith As ColorSet.ColorTypeEnum
    Private isLoaded As Boolean
    Private parentColorSetEditor As ColorSetEditor

    Public Overloads Function ShowDialog(ByVal owner As System.Windows.Forms.IWin32Window, ByVal startWith As ColorSet.ColorTypeEnum, ByVal parentColorSetEditor As ColorSetEditor, ByVal barBackColor As Color) As System.Windows.Forms.DialogResult
        Me.startWith = startWith
        Me.parentColorSetEditor = parentColorSetEditor
        ' Seeds the apply-to list before any handler can read it. Setting Checked below raises
        ' change events, which the handlers skip because isLoaded is still False.
        lApplyToFlags = New ColorSet.ColorTypeEnum() {Me.startWith}
        CType(rbStartWith.Item(startWith), RadioButton).Checked = True
        CType(Me.flgsApplyTo.Item(startWith), CheckBox).Checked = True

        Me.SetComponents()
        ' Set only after the first load, so later user changes reload the picker.
        Me.isLoaded = True
        Return MyBase.ShowDialog(owner)
    End Function

End Class
