' A user control that edits a set of four colors (fore, back, alternate fore, alternate back)
' through four color buttons. It keeps its own ColorSet in step with those buttons and raises
' SelectedColorSetChanged after each change. Init must run after construction, because it stores
' the CadPanel that UpdateColorBarBackColors reads and subscribes to that panel's
' DisplayColorsChanged event. The property setters push values into the buttons while ignoreChange
' is set, so the buttons' own change events neither write back into the set nor raise a second
' notification.
Imports MainClassLibrary

Public Class ColorSetControl
    Private cadPanel As CadPanel
    ''' <summary>
    ''' Filled by the constructor in the order Fore, Back, ForeAlt, BackAlt; the bound of 3 gives
    ''' four slots.
    ''' </summary>
    Friend colorButtons(3) As ColorSetEditor.Button
    ''' <summary>
    ''' True only while a setter is copying values into the buttons, so bColor_SelectedColorChanged
    ''' treats those updates as echoes rather than user edits.
    ''' </summary>
    Private ignoreChange As Boolean

    Private lSelectedColorIsNull As Boolean
    Private lSelectedColorSet As ColorSet

    Public Event SelectedColorSetChanged As EventHandler
    Public Property SelectedColorIsNull As Boolean
        Get
            Return lSelectedColorIsNull
        End Get
        Set(ByVal value As Boolean)
            ' Returns early when the value is unchanged, so repeating a value raises no event.
            If value = lSelectedColorIsNull Then Return
            lSelectedColorIsNull = value
            ' Becoming null replaces the stored set with a fresh ColorSet, so later button edits
            ' start from a new set. Turning null off keeps the existing set.
            If lSelectedColorIsNull Then lSelectedColorSet = New ColorSet

            ignoreChange = True
            bFore.SelectedColorIsNull = value
            bForeAlt.SelectedColorIsNull = value
            bBack.SelectedColorIsNull = value
            bBackAlt.SelectedColorIsNull = value
            ignoreChange = False

            OnSelectedColorSetChanged(New EventArgs())
        End Set
    End Property

    Public Property SelectedColorSet As ColorSet
        Get
            Return lSelectedColorSet
        End Get
        Set(ByVal value As ColorSet)
            lSelectedColorSet = value
            ignoreChange = True
            ' value must not be Nothing, because each of its four components is read here.
            bFore.SelectedColor = value.ForeColor
            bBack.SelectedColor = value.BackColor
            bForeAlt.SelectedColor = value.ForeColorAlternate
            bBackAlt.SelectedColor = value.BackColorAlternate
            ignoreChange = False
            OnSelectedColorSetChanged(New EventArgs())
        End Set
    End Property

    Private Sub bColor_SelectedColorChanged(sender As Object, e As EventArgs)
        ' Skips changes that a setter pushed in.
        If ignoreChange Then Return
        ' Clears the field directly, bypassing the SelectedColorIsNull setter, so the buttons'
        ' null flags are not touched and no fresh set is created.
        lSelectedColorIsNull = False
        Dim B As ColorSetEditor.Button = sender
        ' Each button's colorType picks which one of the four components this shared handler
        ' overwrites.
        lSelectedColorSet(B.colorType) = B.SelectedColor
        OnSelectedColorSetChanged(New EventArgs())
    End Sub
    Private Sub CadPanel_DisplayColorsChanged(sender As Object, e As EventArgs)
        UpdateColorBarBackColors()
    End Sub

    Private Sub cobAutoColor_SelectionChangeCommitted(sender As Object, e As EventArgs) _
         Handles cobAutoColor.SelectionChangeCommitted
    End Sub

    Friend Sub Init(parentColorSetEditor As ColorSetEditor, cp As CadPanel,
                    disableAlpha As Boolean, disableMultiEdit As Boolean)
        cadPanel = cp

        bFore.DisableAlpha = disableAlpha
        bForeAlt.DisableAlpha = disableAlpha
        bBack.DisableAlpha = disableAlpha
        bBackAlt.DisableAlpha = disableAlpha

        bFore.parentColorSetControl = Me
        bForeAlt.parentColorSetControl = Me
        bBack.parentColorSetControl = Me
        bBackAlt.parentColorSetControl = Me

        bFore.parentColorSetEditor = parentColorSetEditor
        bForeAlt.parentColorSetEditor = parentColorSetEditor
        bBack.parentColorSetEditor = parentColorSetEditor
        bBackAlt.parentColorSetEditor = parentColorSetEditor

        ' When multi-edit is disabled, the auto-color combos and labels are hidden and the control
        ' shrinks to a height of 40.
        cobAutoColor.Visible = Not disableMultiEdit
        cobAutoMultiple.Visible = Not disableMultiEdit
        lblEnumerate.Visible = Not disableMultiEdit
        lblSingle.Visible = Not disableMultiEdit
        If (disableMultiEdit) Then Height = 40

        UpdateColorBarBackColors()
        ' Keeps the color bar backgrounds in step whenever the panel's display colors change.
        AddHandler cadPanel.DisplayColorsChanged, AddressOf Me.CadPanel_DisplayColorsChanged
    End Sub
    Public Sub New()
        InitializeComponent()
        cobAutoColor.SetUINames(GetType(Layer.ColorMacroEnum))
        cobAutoColor.SelectedEnumValue = Layer.ColorMacroEnum.Auto
        cobAutoMultiple.SetUINames(New ColorComponentEnum() {ColorComponentEnum.Hue,
                                                             ColorComponentEnum.Luminescence,
                                                             ColorComponentEnum.Saturation},
                                   New String() {"Hue", "Luminescence", "Saturation"})
        cobAutoMultiple.SelectedEnumValue = ColorComponentEnum.Hue

        ' These tags drive the indexer write in bColor_SelectedColorChanged.
        bFore.colorType = ColorSet.ColorTypeEnum.Fore
        bForeAlt.colorType = ColorSet.ColorTypeEnum.ForeAlt
        bBack.colorType = ColorSet.ColorTypeEnum.Back
        bBackAlt.colorType = ColorSet.ColorTypeEnum.BackAlt

        colorButtons(0) = bFore
        colorButtons(1) = bBack
        colorButtons(2) = bForeAlt
        colorButtons(3) = bBackAlt

        ' All four buttons share one handler, which tells them apart by sender.
        AddHandler bFore.SelectedColorChanged, AddressOf bColor_SelectedColorChanged
        AddHandler bForeAlt.SelectedColorChanged, AddressOf bColor_SelectedColorChanged
        AddHandler bBack.SelectedColorChanged, AddressOf bColor_SelectedColorChanged
        AddHandler bBackAlt.SelectedColorChanged, AddressOf bColor_SelectedColorChanged
    End Sub

    Private Sub OnSelectedColorSetChanged(e As EventArgs)

        RaiseEvent SelectedColorSetChanged(Me, e)
    End Sub

    Public Sub UpdateColorBarBackColors()
        ' Fore and back bars are drawn over the panel's normal background, and the alternate bars
        ' over its alternate background. Needs cadPanel, so it can only run after Init.
        bFore.ColorBarBackColor = cadPanel.DisplayColors.BackColor
        bBack.ColorBarBackColor = cadPanel.DisplayColors.BackColor
        bForeAlt.ColorBarBackColor = cadPanel.DisplayColors.BackColorAlternate
        bBackAlt.ColorBarBackColor = cadPanel.DisplayColors.BackColorAlternate
    End Sub
End Class
