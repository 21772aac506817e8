''' <summary>
''' Represents the <see cref="TextStyle"/>s defined in a <see cref="Drawing"/>.
''' </summary>
Public Class TextStyleDictionary
    Inherits ReferenceDictionary(Of TextStyle)

    ''' <summary>
    ''' Set only by GetDefaultItems and left as Nothing until it runs; DefaultTextStyle returns
    ''' whichever instance that call created last.
    ''' </summary>
    Private lDefaultTextStyle As TextStyle
    Private lDimensionsTextStyle As TextStyle
    ''' <summary>
    ''' Filled on the first call to GetDefaultItems and reused afterwards, so FontFamilies returns
    ''' Nothing before that call.
    ''' </summary>
    Private lFontFamilies As MainClassLibrary.Dictionary(Of String, FontFamily)
    Private lGeometricalProperties As TextStyle

    ''' <summary>
    ''' Returns the <see cref="TextStyle"/> whose name is 'Default Text Style' as a convenience.
    ''' </summary>
    Public ReadOnly Property DefaultTextStyle As TextStyle
        Get
            Return lDefaultTextStyle
        End Get
    End Property

    ''' <summary>
    ''' Returns the <see cref="TextStyle"/> whose name is 'Dimensions' as a convenience.
    ''' </summary>
    Public ReadOnly Property DimensionsTextStyle As TextStyle
        Get
            Return lDimensionsTextStyle
        End Get
    End Property

    Public ReadOnly Property FontFamilies As MainClassLibrary.Dictionary(Of String, FontFamily)
        Get
            Return lFontFamilies
        End Get
    End Property

    Public ReadOnly Property GeometricalProperties As TextStyle
        Get
            Return lGeometricalProperties
        End Get
    End Property

    ''' <summary>
    ''' Searches every layout's entity list and then every block definition, and stops at the first
    ''' entity whose class reports that it depends on the style. It then writes a message naming the
    ''' style, the layout or block and the entity, and returns False. When no entity depends on the
    ''' style it returns True and leaves msg untouched.
    ''' </summary>
    Protected Overrides Function CanRemoveInternal(ByVal item As TextStyle, Optional ByRef msg As String = "") As Boolean
        For Each lLayout In CadPanel.LayoutDictionary
            For Each lEntity In lLayout.EntityList
                If lEntity.EntityClass.DependentOnTextStyle(lEntity, item) Then
                    msg = "There is at least one entity referring to text style '" & item.Name & "' in layout '" & lLayout.Name & "' so it cannot be removed: " & lEntity.ToString
                    Return False
                End If
            Next
        Next
        For Each lBlockDefinition In CadPanel.BlockDictionary
            For Each lEntity In lBlockDefinition
                If lEntity.EntityClass.DependentOnTextStyle(lEntity, item) Then
                    msg = "There is at least one entity referring to text style '" & item.Name & "' in block definition '" & lBlockDefinition.Name & "' so it cannot be removed: " & lEntity.ToString
                    Return False
                End If
            Next
        Next
        Return True
    End Function

    ''' <summary>
    ''' Each call builds four new standard styles. Three of them are kept in fields so the
    ''' convenience properties point at the latest instances, while the Title style is returned but
    ''' not stored.
    ''' </summary>
    Protected Overrides Function GetDefaultItems() As TextStyle()
        ' The installed font families are read only once and cached by name. Later calls reuse
        ' that map. Under Mono one name can come more than once; the last one is kept.
        If lFontFamilies Is Nothing Then
            lFontFamilies = New MainClassLibrary.Dictionary(Of String, FontFamily)
            For Each lFontFamily In FontFamily.Families
                lFontFamilies(lFontFamily.Name) = lFontFamily
            Next
        End If
        ' The first three styles share this face and differ only in height; the Title style uses a
        ' separate face.
        Dim lFontName As String = "TM Whitney Book"
        lDefaultTextStyle = New TextStyle(Me, "Default Text Style", lFontName, 0.1527778F, FontStyle.Regular)
        lDimensionsTextStyle = New TextStyle(Me, "Dimensions", lFontName, 0.13889F, FontStyle.Regular)
        lGeometricalProperties = New TextStyle(Me, "Geometrical Properties", lFontName, 0.1111F, FontStyle.Regular)
        Return {lDefaultTextStyle, lDimensionsTextStyle, lGeometricalProperties, New TextStyle(Me, "Title", "TM Whitney Semibold", 0.19444F, FontStyle.Regular)}
    End Function

    ''' <summary>
    ''' Creates a style that knows only its owning dictionary; all its other values come from the
    ''' TextStyle constructor.
    ''' </summary>
    Public Overrides Function GetNewItem() As IReference
        Return New TextStyle(Me)
    End Function

    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "TextStyleDictionary")
    End Sub

    ''' <summary>
    ''' The base handler runs first. If the panel's current style has just left the dictionary, the
    ''' current style falls back to DefaultItem so the panel keeps a style the dictionary still
    ''' holds.
    ''' </summary>
    Protected Overrides Sub OnListChanged(ByVal e As MainClassLibrary.ListChangedEventArgs)
        MyBase.OnListChanged(e)
        Select Case e.ListChangedType
            Case MainClassLibrary.ListChangedType.RemoveItems
                ' A removal can carry several items at once, so the whole removed set is checked.
                If e.ItemsAddedOrRemoved.Contains(CadPanel.CurrentTextStyle) Then
                    CadPanel.CurrentTextStyle = DefaultItem
                End If
            Case MainClassLibrary.ListChangedType.ReplaceItem
                If e.OldReplacedItem Is CadPanel.CurrentTextStyle Then CadPanel.CurrentTextStyle = DefaultItem
        End Select
    End Sub

    ''' <summary>
    ''' Opens the dictionary only if it was closed, scales each style, and then closes it again only
    ''' in that case, so a caller that already opened it keeps it open.
    ''' </summary>
    Friend Sub ScaleFonts(ByVal factor As Double)
        Dim lWasOpen As Boolean = IsOpen
        If Not lWasOpen Then Open()
        For Each lTextStyle As TextStyle In Me
            lTextStyle.ScaleFont(factor)
        Next
        If Not lWasOpen Then Close()
    End Sub


    ''' <summary>
    ''' Text styles are always stored as table data, whatever file version is passed.
    ''' </summary>
    Public Overrides Function GetIOMode(ByVal fileVersion As Version) As IOModeEnum
        Return IOModeEnum.TableData
    End Function

    ''' <summary>
    ''' Lists the TextStyle properties written and read as the table's columns, in this order.
    ''' </summary>
    Private Shared lIOPropertyNames() As String = {"Name", "FontName", "FontHeight", "FontStyle"}
    Public Overrides ReadOnly Property IOPropertyNames As String()
        Get
            Return lIOPropertyNames
        End Get
    End Property

End Class

''' <summary>
''' Owner-draw handlers for a list whose row index is a position in the panel's text style
''' dictionary; each row previews the style name in its own face.
''' </summary>
Public Class TextStyleDrawItemHandler
    Friend cadPanel As CadPanel
    Friend stringFormat As StringFormat
    Public Sub DrawItem(sender As Object, e As System.Windows.Forms.DrawItemEventArgs)
        Dim lFontFamily As FontFamily
        ' A selected row gets a background shifted from the control's back colour, while other
        ' rows use the normal background.
        If (e.State And DrawItemState.Selected) <> 0 Then
            Dim backBrush As System.Drawing.SolidBrush = New System.Drawing.SolidBrush(MainClassLibrary.Color1.ShiftLuminescence(e.BackColor, 20, -1))
            e.Graphics.FillRectangle(backBrush, e.Bounds)
        Else
            e.DrawBackground()
        End If
        If (e.State And DrawItemState.Focus) <> 0 Then
            e.DrawFocusRectangle()
        End If
        ' The background and focus rectangle are drawn before these checks, so rows with no index
        ' or an index past the dictionary's end are still cleared.
        If e.Index = -1 Then Exit Sub
        If e.Index >= cadPanel.TextStyleDictionary.Count Then Exit Sub
        Dim lTextStyle As TextStyle = cadPanel.TextStyleDictionary.Item(e.Index)
        lFontFamily = lTextStyle.FontFamily
        ' A fixed size of 12 shows each style's face and font style without its real height;
        ' MeasureItem uses the same font, so row heights match what is drawn.
        Using lFont As Font = New Font(lFontFamily, 12, lTextStyle.FontStyle)
            e.Graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
            e.Graphics.DrawString(lTextStyle.Name, lFont, New System.Drawing.SolidBrush(e.ForeColor), e.Bounds, stringFormat)
            ' The check icon at the row's top-left corner marks the panel's current text style.
            If lTextStyle Is lTextStyle.CadPanel.CurrentTextStyle Then
                e.Graphics.DrawImage(My.Resources.Icon8_Check, e.Bounds.Location)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Each row is 10 narrower than the control's display area and 10 taller than the measured
    ''' height of the preview font; rows that fail the index checks keep the default size.
    ''' </summary>
    Public Sub MeasureItem(sender As Object, e As MeasureItemEventArgs)
        Dim lControl As Control = sender
        If e.Index = -1 Then Exit Sub
        If e.Index >= cadPanel.TextStyleDictionary.Count Then Exit Sub
        Dim lTextStyle As TextStyle = cadPanel.TextStyleDictionary.Item(e.Index)
        Dim lFontFamily As FontFamily = lTextStyle.FontFamily
        Using lFont As Font = New Font(lFontFamily, 12, lTextStyle.FontStyle)
            e.ItemWidth = lControl.DisplayRectangle.Width - 10
            e.ItemHeight = CInt(MainClassLibrary.TextRenderer.GetMeasuredHeight(lFont) + 10)
        End Using
    End Sub
    ''' <summary>
    ''' Names stay on one line, left-aligned and vertically centred in the row, and are cut with an
    ''' ellipsis when too long.
    ''' </summary>
    Public Sub New(cp As CadPanel)
        cadPanel = cp
        stringFormat = New StringFormat
        stringFormat.FormatFlags = StringFormatFlags.NoWrap
        stringFormat.Alignment = StringAlignment.Near
        stringFormat.LineAlignment = StringAlignment.Center
        stringFormat.Trimming = StringTrimming.EllipsisCharacter
    End Sub
End Class

''' <summary>
''' Wraps mouse event data with a Cancel flag that starts as False and that a handler can set.
''' </summary>
Public Class BeforeMouseEventArgs

    Private lCancel As Boolean
    Private lMouseEventArgs As MouseEventArgs

    Public Property Cancel As Boolean
        Get
            Return lCancel
        End Get
        Set(value As Boolean)
            lCancel = value
        End Set
    End Property

    Public ReadOnly Property MouseEventArgs As MouseEventArgs
        Get
            Return lMouseEventArgs
        End Get
    End Property

    Public Sub New(ByVal e As MouseEventArgs)
        lMouseEventArgs = e
    End Sub
End Class
