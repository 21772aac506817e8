''' <summary>
''' A modal font picker whose family list, size box and style control each call SyncFont when their
''' value is committed, and SyncFont rebuilds the selected font from all three. Setting SelectedFont
''' works the other way, pushing the font's family, point size and style into those controls. The
''' isLoaded flag keeps SyncFont idle during construction. OK and Cancel set the matching
''' DialogResult and close the form.
''' </summary>
Public Class FontDialog
    Private isLoaded As Boolean
    Private lShowColor As Boolean
    Private lSelectedFont As Font

    Public Property Color As Color
        Get
            Return bColor.SelectedColor
        End Get
        Set(value As Color)
            bColor.SelectedColor = value
        End Set
    End Property
    Public Property SelectedFont As Font
        Get
            Return lSelectedFont
        End Get
        Set(value As Font)
            If value Is lSelectedFont Then ' do nothing if the same value
                Return
            End If
            lSelectedFont = value
            ' The family list is expected to hold FontFamily objects, because SyncFont casts the
            ' selected item back to FontFamily.
            cobFontFamily.SelectedItem = value.FontFamily
            tbSize.SetNumberWithoutValidation(value.SizeInPoints)
            FontStyleControl1.SelectedFontStyle = value.Style
        End Set
    End Property

    Public Property ShowColor As Boolean
        Get
            Return lShowColor
        End Get
        Set(value As Boolean)
            lShowColor = value
            bColor.Visible = lShowColor
        End Set
    End Property
    Private Sub Cancel_Button_Click(sender As System.Object, e As System.EventArgs) Handles Cancel_Button.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Close()
    End Sub

    Private Sub cobFontFamily_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles cobFontFamily.SelectionChangeCommitted
        SyncFont()
    End Sub

    Private Sub FontStyleControl1_FontStyleChanged(sender As Object, e As EventArgs) Handles FontStyleControl1.FontStyleChanged
        SyncFont()
    End Sub

    Public Sub New()
        InitializeComponent()
        SelectedFont = FontManager.GetFont("Arial", 10, FontStyle.Regular, GraphicsUnit.Point, 1, False)
        ' Applies the default of False, so the colour control stays hidden until ShowColor is set.
        bColor.Visible = lShowColor
        ' This is set only after the initial font has been pushed into the controls, so SyncFont
        ' ignores any events raised during setup.
        isLoaded = True
    End Sub

    Private Sub OK_Button_Click(sender As System.Object, e As System.EventArgs) Handles OK_Button.Click
        DialogResult = Windows.Forms.DialogResult.OK
        Close()
    End Sub

    Private Sub SyncFont()
        If Not isLoaded Then Return
        ' Converts points to pixels at 96 per inch, so 12 pt gives 96 / 72 * 12 = 16 px.
        Dim lSize As Single = CSng(96 / 72 * CSng(tbSize.Number))
        ' Writes the field directly rather than through the property, so the controls are not
        ' filled again from the new font.
        lSelectedFont = FontManager.GetFont(CType(cobFontFamily.SelectedItem, FontFamily), lSize, FontStyleControl1.SelectedFontStyle, GraphicsUnit.Pixel, 1, False)
    End Sub

    Private Sub tbSize_Validated(sender As Object, e As EventArgs) Handles tbSize.Validated
        SyncFont()
    End Sub
End Class
