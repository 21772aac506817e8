' Owner-draw handlers paint list and combo box rows for layers, layer overrides, compound line
' types and dash styles. The constructor computes one fixed horizontal layout: a panel-color
' swatch with the layer's line sample inside, then visibility, frozen and lock icon columns, then
' the name. Each draw call only rewrites the vertical position and height of these shared
' rectangles and points from e.Bounds before painting, so no per-row state survives between calls.
' Layer rows accept either Layer items or layer names looked up in the panel's LayerDictionary.
' The two enum pickers reuse one LineStyle to draw their sample line.
Imports MainClassLibrary

Public Class LayerDrawItemHandler
#Region "   Item Locations"

    Friend cadPanel As CadPanel

    ''' <summary>
    ''' The fields are Friend and are mutated on every draw; a draw overwrites any value set from
    ''' outside.
    ''' </summary>
    Friend fillBoundsCP As Rectangle
    Friend fillBounds As Rectangle
    Friend frozenIconLocation As Point
    Friend lockIconLocation As Point
    Friend visibilityIconLocation As Point
    Friend stringFormat As StringFormat
    Friend textBounds As Rectangle
    Friend frozenLeft As Int32
    Friend frozenRight As Int32
    Friend visibilityLeft As Int32
    Friend visibilityRight As Int32
    Friend lockLeft As Int32
    Friend lockRight As Int32
    Friend halfPad As Int32
    Friend iconSize As Int32
    Friend pad As Int32

    Friend lineLength As Int32
    Private sampleLineStyle As LineStyle
#End Region

    ''' <summary>
    ''' Lays out a row from the left: the panel-color swatch, then the visibility, frozen and lock
    ''' icons, then the name. Compact rows (combo boxes) leave out the visibility and frozen icons.
    ''' </summary>
    Public Sub New(ByVal cp As CadPanel, ByVal compact As Boolean)
        ' With pad 4, halfPad 2, iconSize 16 and lineLength 40, the columns fall as follows.
        ' fillBoundsCP spans x 0–44 and fillBounds 2–42. Visibility spans 46–62, frozen 62–78 and
        ' lock 78–94, so text starts at 98. In compact mode the visibility and frozen columns
        ' collapse to zero width at 46, lock spans 46–62 and text starts at 66.
        cadPanel = cp
        pad = 4
        halfPad = 2
        iconSize = 16
        lineLength = 40
        ' Y and Height stay zero here; every draw handler sets them from the row bounds.
        fillBoundsCP = New Rectangle(0, 0, lineLength + pad, 0)
        fillBounds = New Rectangle(halfPad, 0, lineLength, 0)
        visibilityLeft = fillBoundsCP.Right + halfPad
        visibilityRight = visibilityLeft
        If Not compact Then visibilityRight += iconSize
        frozenLeft = visibilityRight
        frozenRight = frozenLeft
        If Not compact Then frozenRight += iconSize
        lockLeft = frozenRight
        lockRight = lockLeft + iconSize
        visibilityIconLocation = New Point(visibilityLeft, 0)
        frozenIconLocation = New Point(frozenLeft, 0)
        lockIconLocation = New Point(lockLeft, 0)
        ' NoWrap with ellipsis trimming keeps a long name on one line, cut off with an ellipsis at
        ' textBounds. Center line alignment centers the text vertically in the row.
        stringFormat = New StringFormat
        stringFormat.FormatFlags = StringFormatFlags.NoWrap
        stringFormat.LineAlignment = StringAlignment.Center
        stringFormat.Trimming = StringTrimming.EllipsisCharacter
        sampleLineStyle = New LineStyle
    End Sub
#Region "   Draw the Items"
    Public Sub DrawLayerItem(sender As Object, e As System.Windows.Forms.DrawItemEventArgs)
        ' State is a flag set; the And result is nonzero only when the Selected bit is present,
        ' and nonzero converts to True.
        If e.State And DrawItemState.Selected Then
            ' Fill with a lighter selection color. A Mono list box passes its own back color, not
            ' the highlight, in e.BackColor of a selected row.
            Using br As New SolidBrush(Color1.ShiftLuminescence(SystemColors.Highlight, 20, -1))
                e.Graphics.FillRectangle(br, e.Bounds)
            End Using
        Else
            e.DrawBackground()
        End If
        If e.State And DrawItemState.Focus Then e.DrawFocusRectangle()

        ' The background and focus are painted before this check, so a row with no item (index -1)
        ' still gets cleared.
        If e.Index = -1 Then Return

        Dim lLayer As Layer

        Dim lData As Object
        ' Only ListBox and ComboBox (or subclasses) are supported; any other sender throws.
        If GetType(ListBox).IsAssignableFrom(sender.GetType()) Then
            Dim lBox As ListBox = DirectCast(sender, ListBox)
            lData = lBox.Items(e.Index)
        ElseIf GetType(ComboBox).IsAssignableFrom(sender.GetType()) Then
            Dim lCombo As ComboBox = DirectCast(sender, ComboBox)
            lData = lCombo.Items(e.Index)
        Else
            Throw New Exception("Layer DrawItemHandler not defined for control of type '" & sender.GetType.Name & "'.")
        End If

        If GetType(Layer).IsAssignableFrom(lData.GetType) Then
            lLayer = DirectCast(lData, Layer)
        ElseIf GetType(String).IsAssignableFrom(lData.GetType) Then
            Dim lLayerName As String = lData
            ' A name no longer in the dictionary leaves the row with just its background.
            If Not cadPanel.LayerDictionary.ContainsKey(lLayerName) Then Return
            lLayer = cadPanel.LayerDictionary(lLayerName)
        Else
            Throw New Exception("Layer DrawItemHandler could not inteperet item '" & lData.ToString & "' as layer.")
        End If

        ' Draw Visible, Frozen and Locked Icons
        visibilityIconLocation.Y = e.Bounds.Top + 2
        frozenIconLocation.Y = e.Bounds.Top + 2
        lockIconLocation.Y = e.Bounds.Top + 2

        ' Set CadPanel Color Fill Rectangle
        fillBoundsCP.Y = e.Bounds.Y + 1
        ' The panel-color swatch is inset 1 pixel top and bottom, and the line sample inside it 4
        ' pixels. In a 20-pixel row the sample is therefore 12 pixels tall.
        fillBoundsCP.Height = e.Bounds.Height - 2
        ' Set Icon Fill Rectangle
        fillBounds.Y = e.Bounds.Y + 4
        fillBounds.Height = e.Bounds.Height - 8

        ' Set Text Bounds
        textBounds.X = lockRight + pad
        textBounds.Y = e.Bounds.Top
        ' The width does not depend on compact mode. For example, a 200-pixel row gives 200 − 4 −
        ' 32 − 40 = 124.
        textBounds.Width = e.Bounds.Width - pad - 2 * iconSize - lineLength
        textBounds.Height = e.Bounds.Height

        Dim lPen As Pen = Nothing
        Dim lBrush As Brush = Nothing
        ' Pen and brush are returned by reference, built from the layer according to whether the
        ' panel displays alternate colors.
        Layer.GetPenSparse(lLayer, cadPanel.DisplayAlternateColors, lPen, lBrush)

        ' The outer swatch uses the panel's back color, so the layer's color is previewed against
        ' the drawing canvas.
        Using br As New SolidBrush(cadPanel.BackColor)
            e.Graphics.FillRectangle(br, fillBoundsCP)
        End Using
        e.Graphics.FillRectangle(lBrush, fillBounds)
        e.Graphics.DrawRectangle(lPen, fillBounds)

        ' The current layer is found by reference comparison and marked with a small check drawn
        ' at the sample's top-left corner.
        If lLayer Is lLayer.CadPanel.CurrentLayer Then
            e.Graphics.DrawImage(My.Resources.Icon8_Check, fillBounds.Location)
        End If

        If lLayer.IsOff Then
            e.Graphics.DrawImage(My.Resources.Icon16_LightOff, visibilityIconLocation)
        Else
            e.Graphics.DrawImage(My.Resources.Icon16_LightOn, visibilityIconLocation)
        End If
        If lLayer.IsFrozen Then
            e.Graphics.DrawImage(My.Resources.Icon16_Snowflake, frozenIconLocation)
        Else
            e.Graphics.DrawImage(My.Resources.Icon16_Sun, frozenIconLocation)
        End If
        If lLayer.IsLocked Then
            e.Graphics.DrawImage(My.Resources.Icon16_Lock, lockIconLocation)
        Else
            e.Graphics.DrawImage(My.Resources.Icon16_Unlock, lockIconLocation)
        End If

        ' The hint is set on the shared Graphics just before the name is drawn.
        e.Graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
        Using br As New SolidBrush(e.ForeColor)
            e.Graphics.DrawString(lLayer.Name, e.Font, br, textBounds, stringFormat)
        End Using
    End Sub
    ' Called by the Layer Override ListBoxBinding to draw its items.  Handles all filtering and such.
    Public Sub DrawLayerOverrideItem(sender As Object, e As System.Windows.Forms.DrawItemEventArgs)
        If e.State And DrawItemState.Selected Then
            ' Fill with a lighter selection color. A Mono list box passes its own back color, not
            ' the highlight, in e.BackColor of a selected row.
            Using br As New SolidBrush(Color1.ShiftLuminescence(SystemColors.Highlight, 20, -1))
                e.Graphics.FillRectangle(br, e.Bounds)
            End Using
        Else
            e.DrawBackground()
        End If
        If e.State And DrawItemState.Focus Then e.DrawFocusRectangle()

        If e.Index = -1 Then Return

        Dim lLayerOverride As LayerOverrideUI

        ' Rows here come from a ListBoxBinding whose items may be filtered. FilteredIndex maps the
        ' visible row index to an index into DataSource; a negative result, or no DataSource at
        ' all, leaves the row blank.
        If GetType(MainClassLibrary.ListBoxBinding).IsAssignableFrom(sender.GetType()) Then
            Dim lBox As MainClassLibrary.ListBoxBinding = DirectCast(sender, MainClassLibrary.ListBoxBinding)
            If lBox.DataSource Is Nothing Then Return
            Dim lIndex As Int32 = lBox.FilteredIndex(e.Index)
            If lIndex < 0 Then Return
            lLayerOverride = DirectCast(DirectCast(lBox.DataSource, IList)(lIndex), LayerOverrideUI)
        Else
            Throw New Exception("LayerOverride DrawItemHandler not defined for control of type '" & sender.GetType.Name & "'.")
        End If

        ' Draw Visible, Frozen and Locked Icons
        visibilityIconLocation.Y = e.Bounds.Top + 2
        frozenIconLocation.Y = e.Bounds.Top + 2
        lockIconLocation.Y = e.Bounds.Top + 2

        ' Set CadPanel Color Fill Rectangle
        fillBoundsCP.Y = e.Bounds.Y + 1
        fillBoundsCP.Height = e.Bounds.Height - 2
        ' Set Icon Fill Rectangle
        fillBounds.Y = e.Bounds.Y + 4
        fillBounds.Height = e.Bounds.Height - 8

        ' Set Text Bounds
        textBounds.X = lockRight + pad
        textBounds.Y = e.Bounds.Top
        textBounds.Width = e.Bounds.Width - pad - 2 * iconSize - lineLength
        textBounds.Height = e.Bounds.Height

        Dim lPen As Pen = Nothing
        Dim lBrush As Brush = Nothing
        ' GetPenSparse and the IsOff/IsFrozen checks below take the override itself, so the sample
        ' reflects the override's values.
        Layer.GetPenSparse(lLayerOverride, cadPanel.DisplayAlternateColors, lPen, lBrush)

        Using br As New SolidBrush(cadPanel.BackColor)
            e.Graphics.FillRectangle(br, fillBoundsCP)
        End Using
        e.Graphics.FillRectangle(lBrush, fillBounds)
        e.Graphics.DrawRectangle(lPen, fillBounds)

        ' Compared by reference with the panel's current layer; the check mark appears only when
        ' that reference is the override object itself.
        If lLayerOverride Is lLayerOverride.CadPanel.CurrentLayer Then
            e.Graphics.DrawImage(My.Resources.Icon8_Check, fillBounds.Location)
        End If

        ' No lock icon is drawn for overrides; the lock column is left free for the pencil below.
        If lLayerOverride.IsOff Then
            e.Graphics.DrawImage(My.Resources.Icon16_LightOff, visibilityIconLocation)
        Else
            e.Graphics.DrawImage(My.Resources.Icon16_LightOn, visibilityIconLocation)
        End If
        If lLayerOverride.IsFrozen Then
            e.Graphics.DrawImage(My.Resources.Icon16_Snowflake, frozenIconLocation)
        Else
            e.Graphics.DrawImage(My.Resources.Icon16_Sun, frozenIconLocation)
        End If


        e.Graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
        Using br As New SolidBrush(e.ForeColor)
            ' The text is the name of the layer the override belongs to.
            e.Graphics.DrawString(lLayerOverride.Layer.Name, e.Font, br, textBounds, stringFormat)
        End Using

        ' A FromLayer row gets a wash of the row's back color at alpha 150 over nearly the whole
        ' row, which fades it. An Edited row gets a pencil in the lock column, and a NotEdited row
        ' is left as drawn.
        Select Case lLayerOverride.State
            Case LayerOverrideUI.StateEnum.FromLayer
                Dim lRect As New Rectangle(e.Bounds.Left, e.Bounds.Top + 1, e.Bounds.Width - 2, e.Bounds.Height - 2)
                Using sb As New SolidBrush(Color.FromArgb(150, e.BackColor))
                    e.Graphics.FillRectangle(sb, lRect)
                End Using
            Case LayerOverrideUI.StateEnum.NotEdited
            Case LayerOverrideUI.StateEnum.Edited
                e.Graphics.DrawImage(My.Resources.Icon16_Pencil, lockIconLocation)
        End Select
    End Sub

    ' Draws a simple layer item for many combo and list boxes
    Public Sub DrawLayerItemCompact(sender As Object, e As System.Windows.Forms.DrawItemEventArgs)
        If e.State And DrawItemState.Selected Then
            ' Fill with a lighter selection color. A Mono list box passes its own back color, not
            ' the highlight, in e.BackColor of a selected row.
            Using br As New SolidBrush(Color1.ShiftLuminescence(SystemColors.Highlight, 20, -1))
                e.Graphics.FillRectangle(br, e.Bounds)
            End Using
        Else
            e.DrawBackground()
        End If
        If e.State And DrawItemState.Focus Then e.DrawFocusRectangle()

        If e.Index = -1 Then Return

        Dim lLayer As Layer

        Dim lData As Object
        If GetType(ListBox).IsAssignableFrom(sender.GetType()) Then
            Dim lBox As ListBox = DirectCast(sender, ListBox)
            ' Unlike DrawLayerItem, an index past the item count returns quietly instead of
            ' reading Items.
            If e.Index >= lBox.Items.Count Then Return
            lData = lBox.Items(e.Index)
        ElseIf GetType(ComboBox).IsAssignableFrom(sender.GetType()) Then
            Dim lCombo As ComboBox = DirectCast(sender, ComboBox)
            If e.Index >= lCombo.Items.Count Then Return
            lData = lCombo.Items(e.Index)
        Else
            Throw New Exception("Layer DrawItemHandler not defined for control of type '" & sender.GetType.Name & "'.")
        End If

        If GetType(Layer).IsAssignableFrom(lData.GetType) Then
            lLayer = DirectCast(lData, Layer)
        ElseIf GetType(String).IsAssignableFrom(lData.GetType) Then
            Dim lLayerName As String = lData
            If Not cadPanel.LayerDictionary.ContainsKey(lLayerName) Then Return
            lLayer = cadPanel.LayerDictionary(lLayerName)
        Else
            Throw New Exception("Layer DrawItemHandler could not inteperet item '" & lData.ToString & "' as layer.")
        End If

        ' Set CadPanel Color Fill Rectangle
        fillBoundsCP.Y = e.Bounds.Y
        fillBoundsCP.Height = e.Bounds.Height
        ' Set Icon Fill Rectangle
        fillBounds.Y = e.Bounds.Y + 4
        fillBounds.Height = e.Bounds.Height - 8

        ' Set Lock Location
        lockIconLocation.Y = e.Bounds.Top + 2

        ' Set Text Bounds
        textBounds.X = lockRight + pad
        textBounds.Y = e.Bounds.Top
        textBounds.Width = e.Bounds.Width - pad - 2 * iconSize - lineLength
        textBounds.Height = e.Bounds.Height

        Dim lPen As Pen = Nothing
        Dim lBrush As Brush = Nothing
        Layer.GetPenSparse(lLayer, cadPanel.DisplayAlternateColors, lPen, lBrush)

        Using br As New SolidBrush(cadPanel.BackColor)
            e.Graphics.FillRectangle(br, fillBoundsCP)
        End Using
        e.Graphics.FillRectangle(lBrush, fillBounds)
        e.Graphics.DrawRectangle(lPen, fillBounds)

        If lLayer Is lLayer.CadPanel.CurrentLayer Then
            e.Graphics.DrawImage(My.Resources.Icon8_Check, fillBounds.Location)
        End If

        If lLayer.IsLocked Then
            e.Graphics.DrawImage(My.Resources.Icon16_Lock, lockIconLocation)
        Else
            e.Graphics.DrawImage(My.Resources.Icon16_Unlock, lockIconLocation)
        End If

        e.Graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
        Using br As New SolidBrush(e.ForeColor)
            e.Graphics.DrawString(lLayer.Name, e.Font, br, textBounds, stringFormat)
        End Using
    End Sub

    Public Sub DrawCompoundTypeItem(sender As Object, e As System.Windows.Forms.DrawItemEventArgs)
        ' The selection color here is derived from e.BackColor rather than SystemColors.Highlight.
        If e.State And DrawItemState.Selected Then
            ' Fill with selection color
            Using br As New SolidBrush(Color1.ShiftLuminescence(e.BackColor, 20, -1))
                e.Graphics.FillRectangle(br, e.Bounds)
            End Using
        Else
            e.DrawBackground()
        End If
        If e.State And DrawItemState.Focus Then e.DrawFocusRectangle()

        If e.Index = -1 Then Return

        ' sender is converted implicitly to ComboBoxEnum, whose GetEnumValue maps the row index to
        ' its enum value.
        Dim lComboBox As MainClassLibrary.ComboBoxEnum = sender
        Dim lCompoundType As Layer.CompoundLineEnum = lComboBox.GetEnumValue(e.Index)
        ' The shared sampleLineStyle is reconfigured on every row. Width 1 and a continuous dash
        ' leave only the compound type visible in the sample.
        sampleLineStyle.Color = e.ForeColor
        sampleLineStyle.DashStyle = LineStyle.DashStyleEnum.Continuous
        sampleLineStyle.Width = 1
        sampleLineStyle.CompoundType = lCompoundType

        ' The midpoint is computed in Double and converted to Int32 with round-half-to-even. For
        ' example, Top 20 and Bottom 35 give 27.5, which becomes 28; 26.5 would become 26.
        Dim lPointLeft As Point = New Point(halfPad, (e.Bounds.Top + e.Bounds.Bottom) / 2)
        Dim lPointRight As Point = New Point(halfPad + lineLength, lPointLeft.Y)

        ' The text starts at x 46, just right of the 40-pixel sample line drawn from x 2 to 42.
        ' Its width is the row width minus 48.
        textBounds.X = fillBoundsCP.Right + halfPad
        textBounds.Y = e.Bounds.Top
        textBounds.Width = e.Bounds.Width - 2 * pad - lineLength
        textBounds.Height = e.Bounds.Height

        ' The sample line is drawn from the style's Pen.
        e.Graphics.DrawLine(sampleLineStyle.Pen, lPointLeft, lPointRight)
        e.Graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
        Using br As New SolidBrush(e.ForeColor)
            e.Graphics.DrawString(lCompoundType.ToString, e.Font, br, textBounds, stringFormat)
        End Using
    End Sub

    Public Sub DrawDashStyleItem(sender As Object, e As System.Windows.Forms.DrawItemEventArgs)
        If e.State And DrawItemState.Selected Then
            ' Fill with selection color
            Using br As New SolidBrush(Color1.ShiftLuminescence(e.BackColor, 20, -1))
                e.Graphics.FillRectangle(br, e.Bounds)
            End Using
        Else
            e.DrawBackground()
        End If
        If e.State And DrawItemState.Focus Then e.DrawFocusRectangle()

        If e.Index = -1 Then Return

        ' The same pattern as DrawCompoundTypeItem, with the row's enum value taken as a dash
        ' style instead.
        Dim lDashStyleCombo As MainClassLibrary.ComboBoxEnum = sender
        Dim lDashStyle As Layer.DashStyleEnum = lDashStyleCombo.GetEnumValue(e.Index)
        ' The compound type is fixed to Single, so only the dash pattern varies between rows.
        sampleLineStyle.Width = 1
        sampleLineStyle.Color = e.ForeColor
        sampleLineStyle.DashStyle = lDashStyle
        sampleLineStyle.CompoundType = Layer.CompoundLineEnum.Single

        Dim lPointLeft As Point = New Point(halfPad, (e.Bounds.Top + e.Bounds.Bottom) / 2)
        Dim lPointRight As Point = New Point(halfPad + lineLength, lPointLeft.Y)

        textBounds.X = fillBoundsCP.Right + halfPad
        textBounds.Y = e.Bounds.Top
        textBounds.Width = e.Bounds.Width - 2 * pad - lineLength
        textBounds.Height = e.Bounds.Height

        e.Graphics.DrawLine(sampleLineStyle.Pen, lPointLeft, lPointRight)
        e.Graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
        Using br As New SolidBrush(e.ForeColor)
            ' The label is the enum member's name as returned by ToString.
            e.Graphics.DrawString(lDashStyle.ToString, e.Font, br, textBounds, stringFormat)
        End Using
    End Sub
#End Region

End Class
