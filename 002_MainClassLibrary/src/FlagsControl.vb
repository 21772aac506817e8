''' <summary>
''' Shows one checkbox per nonzero flag value, plus an "all" checkbox, and keeps lSelectedFlags as
''' the bitwise OR of the tags of the checked boxes. SetFlags creates the checkboxes and must run
''' before values mean anything. The SelectedFlags setter pushes a value onto the boxes, and each
''' user toggle updates the value and raises SelectedFlagsChanged. SetIntersection shows the common
''' and differing flags of several values as checked, unchecked or indeterminate. Until no box is
''' indeterminate, toggles raise SingleFlagChanged instead of changing the value. ignoreChange stops
''' the handlers from reacting to check states that the code sets itself.
''' </summary>
Public Class FlagsControl

    ''' <summary>
    ''' The dictionary is keyed by flag value, so an enum with two names for one value makes Add
    ''' throw in AddCheckBox.
    ''' </summary>
    Private checkBoxes As New Dictionary(Of Object, Checkbox)
    Private ignoreChange As Boolean
    ''' <summary>
    ''' This is true from SetIntersection until every box leaves the indeterminate state or
    ''' SelectedFlags is assigned.
    ''' </summary>
    Private hasIndeterminateFlags As Boolean

    Public Class SingleFlagChangedEventArgs
        Inherits EventArgs

        Private lFlag As Object
        Private lIsSet As Boolean

        Public ReadOnly Property Flag As Object
            Get
                Return lFlag
            End Get
        End Property

        Public ReadOnly Property IsSet As Boolean
            Get
                Return lIsSet
            End Get
        End Property

        Public Sub New(ByVal flag As Object, ByVal isSet As Boolean)
            lFlag = flag
            lIsSet = isSet
        End Sub

    End Class

    Public Event SingleFlagChanged(ByVal sender As Object, ByVal e As SingleFlagChangedEventArgs)
    Public Event SelectedFlagsChanged As EventHandler

    Public Sub New()
        InitializeComponent()
    End Sub

    Private lSelectedFlags As Object
    Public Property SelectedFlags As Object
        Get
            Return lSelectedFlags
        End Get
        Set(value As Object)
            lSelectedFlags = value

            ignoreChange = True
            For Each chkb As Checkbox In checkBoxes.Values
                ' Late-bound And: a nonzero result converts to True. For example, with the value
                ' 6, tag 4 gives 4 (checked) and tag 1 gives 0 (unchecked).
                chkb.Checked = lSelectedFlags And chkb.Tag
            Next
            ignoreChange = False

            UpdateCheckAll()
            hasIndeterminateFlags = False
            RaiseEvent SelectedFlagsChanged(Me, New EventArgs)
        End Set
    End Property

    Private Sub AddCheckBox(enumValue As Object, name As String)
        Dim chkb As New Checkbox
        ' The control name drops spaces, while the visible text keeps them.
        chkb.Name = name.Replace(" ", "")
        chkb.Tag = enumValue
        chkb.Text = name
        checkBoxes.Add(enumValue, chkb)

        checkBoxContainer.Controls.Add(chkb)
        AddHandler chkb.CheckedChanged, AddressOf chkb_CheckedChanged
    End Sub

    ''' <summary>
    ''' ignoreChange stays set while the loops run, so the per-box handler does not fire once per
    ''' box. Checking "all" with tags 1, 2 and 4 gives 7.
    ''' </summary>
    Private Sub chkbAll_CheckedChanged(sender As Object, e As EventArgs) Handles chkbAll.CheckedChanged
        If ignoreChange Then Return
        ignoreChange = True

        If chkbAll.Checked Then
            lSelectedFlags = 0
            For Each chkb As Checkbox In checkBoxes.Values
                chkb.Checked = chkbAll.Checked
                lSelectedFlags = lSelectedFlags Or chkb.Tag
            Next
        Else
            For Each chkb As Checkbox In checkBoxes.Values
                chkb.Checked = chkbAll.Checked
            Next
            lSelectedFlags = 0
        End If

        ignoreChange = False
        RaiseEvent SelectedFlagsChanged(Me, New EventArgs)
    End Sub

    Private Sub chkb_CheckedChanged(sender As Object, e As EventArgs)
        If ignoreChange Then Return

        Dim checkbox As Checkbox = CType(sender, Checkbox)

        If hasIndeterminateFlags Then
            Dim hasIndeterminate As Boolean = False
            For Each chkb As Checkbox In checkBoxes.Values
                If chkb.CheckState = CheckState.Indeterminate Then
                    hasIndeterminate = True
                    Exit For
                End If
            Next
            UpdateCheckAll()
            ' While any box is still mixed, the combined value is not meaningful, so only the box
            ' the user changed is reported, and only if it is not itself indeterminate.
            If hasIndeterminate Then
                If checkbox.CheckState <> CheckState.Indeterminate Then
                    RaiseEvent SingleFlagChanged(Me, New SingleFlagChangedEventArgs(checkbox.Tag, checkbox.Checked))
                End If
            Else
                ' Once nothing is indeterminate, the value is rebuilt from scratch. For example,
                ' checked tags 1 and 4 give 5.
                hasIndeterminateFlags = False
                Dim result As Object = 0 'no indeterminate states
                For Each chkb As Checkbox In checkBoxes.Values
                    If chkb.Checked Then
                        result = chkb.Tag Or result
                    End If
                Next
                lSelectedFlags = result
                RaiseEvent SelectedFlagsChanged(Me, New EventArgs)
            End If
        Else 'no indeterminate states before
            UpdateCheckAll()
            If checkbox.Checked Then
                ' For example, a value of 2 with tag 4 checked becomes 6.
                lSelectedFlags = lSelectedFlags Or checkbox.Tag
            Else
                ' And Not clears the tag's bits, whichever of them were set.
                ' Example: 6 And Not 4 = 2.
                lSelectedFlags = lSelectedFlags And Not checkbox.Tag
            End If
            RaiseEvent SelectedFlagsChanged(Me, New EventArgs)
        End If
    End Sub

    Public Sub SetIntersection(ByVal flags() As Object)

        'Flags ausser diesen abschalten
        ignoreChange = True
        ' The first value sets each box to checked or unchecked, and any later value that
        ' disagrees turns the box indeterminate. For example, tag 2 with flags {3, 1} gives
        ' Checked from 3 And 2 = 2, then Indeterminate from 1 And 2 = 0. An empty array leaves the
        ' boxes as they are.
        For Each chkb As Checkbox In checkBoxes.Values
            Dim val As Object = chkb.Tag
            Dim setFirst As Boolean = True
            For Each fl In flags
                If setFirst Then
                    If (val And fl) = 0 Then 'flag is not set
                        chkb.CheckState = CheckState.Unchecked
                    Else
                        chkb.CheckState = CheckState.Checked
                    End If
                    setFirst = False
                Else
                    If (val And fl) = 0 Then 'flag is not set
                        If chkb.CheckState = CheckState.Checked Then
                            chkb.CheckState = CheckState.Indeterminate
                        End If
                    Else
                        If chkb.CheckState = CheckState.Unchecked Then
                            chkb.CheckState = CheckState.Indeterminate
                        End If
                    End If
                End If
            Next
        Next
        ' The value is reset to 0 even when all values agree, because a mixed selection has no
        ' single combined value.
        lSelectedFlags = 0
        ignoreChange = False
        hasIndeterminateFlags = True
        UpdateCheckAll()
        RaiseEvent SelectedFlagsChanged(Me, New EventArgs)
    End Sub

    Public Sub SetFlags(ByVal enumType As Type)
        Dim names() As String = [Enum].GetNames(enumType)
        Dim values As Object = [Enum].GetValues(enumType)
        For n As Integer = 0 To (values.Length - 1)
            ' Zero has no bits, so a box for it could never show as set.
            If values(n) <> 0 Then 'Special case always ocurring in values...
                ' Checkboxes are appended without clearing, so calling this twice with the same
                ' enum repeats keys and throws.
                AddCheckBox(values(n), names(n))
            End If
        Next

        'adjust height
        Dim neededHeight As Integer = chkbAll.Height + 8
        For Each chkb As Checkbox In checkBoxes.Values
            neededHeight += chkb.Height + 8
        Next
        ' The height is the needed height, capped at the larger of 156 and the current height. For
        ' example, needing 300 at a current height of 100 gives 156, and needing 120 gives 120.
        Dim minHeight As Integer = 13 * 12
        Dim lheight As Integer = Me.Height
        Me.Height = Math.Min(neededHeight, Math.Max(minHeight, lheight))
    End Sub

    Public Sub SetFlags(ByVal enumValues As Object, ByVal names() As String)
        ' names is optional, and when given it must pair one to one with enumValues.
        If names IsNot Nothing AndAlso enumValues.length <> names.Length Then Throw New Exception("Length of 'enumValues' and 'names' must be equal.")
        For n As Integer = 0 To (enumValues.Length - 1)
            If enumValues(n) <> 0 Then 'special case always occurring in values...
                Dim strName As String
                If names Is Nothing Then
                    ' Without names, the value's own ToString is used, which for an enum member is
                    ' its name.
                    strName = enumValues(n).ToString()
                Else
                    strName = names(n)
                End If
                AddCheckBox(enumValues(n), strName)
            End If
        Next
        ' For example, 3 boxes give 5 × 17 + 35 = 120, 5 boxes give 154, and 6 or more boxes are
        ' capped at 156.
        Me.Height = Math.Min((checkBoxes.Count + 2) * 17 + 35, 156)
    End Sub


    Private Sub UpdateCheckAll()
        ' 0 means no box seen yet, 1 means all checked so far, 2 means all unchecked so far, and 3
        ' means mixed. With no boxes it stays 0 and the "all" box is left unchanged.
        Dim StoreCheckState As Byte

        For Each chkb As Checkbox In checkBoxes.Values
            If StoreCheckState = 0 Then
                If chkb.Checked = True Then
                    StoreCheckState = 1
                Else
                    StoreCheckState = 2
                End If
            ElseIf chkb.Checked AndAlso StoreCheckState = 2 OrElse Not chkb.Checked AndAlso StoreCheckState = 1 Then
                StoreCheckState = 3
            End If
        Next

        ' Without this guard, setting the "all" box would run chkbAll_CheckedChanged and overwrite
        ' every box.
        ignoreChange = True
        Select Case StoreCheckState
            Case 1
                chkbAll.CheckState = Windows.Forms.CheckState.Checked
            Case 2
                chkbAll.CheckState = Windows.Forms.CheckState.Unchecked
            Case 3
                chkbAll.CheckState = Windows.Forms.CheckState.Indeterminate
        End Select
        ignoreChange = False
    End Sub

End Class
