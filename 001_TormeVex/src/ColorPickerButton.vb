' Color picker in a property editor that is bound to a CadPanel and applies changes in real time.
' Each color change, component change or revert first lets the base editor update the property,
' then regenerates the panel and repaints every child control so the new color shows at once.
Imports MainClassLibrary.PropertyEditor

Public Class ColorPickerButton
    Inherits MainClassLibrary.PropertyEditor.ColorPickerButton

#Region "Private fields"
    Private cadPanel As CadPanel
#End Region

#Region "Properties"
    ''' <summary>
    ''' Reports to the base editor that color edits are applied while the user is still picking.
    ''' </summary>
    Protected Overrides ReadOnly Property SetChangesRealTime As Boolean
        Get
            Return True
        End Get
    End Property
#End Region

#Region "Constructor"
    Public Sub New(ByVal cp As CadPanel, ByVal parentEditor As MainClassLibrary.PropertyEditor.Container, ByVal labelText As String,
                   ByVal propertyName As String, Optional ByVal toolTipText As String = "", Optional ByVal [readOnly] As Boolean = False,
                   Optional ByVal disableAlpha As Boolean = False, Optional ByVal colorBarBackColor As Color = Nothing)
        MyBase.New(parentEditor, labelText, propertyName, toolTipText, [readOnly], disableAlpha, colorBarBackColor)
        ' Kept for RefreshAll, which needs a panel on every color change.
        Me.cadPanel = cp
    End Sub
#End Region

#Region "Overridables"
    Protected Overrides Sub RevertColorsWithoutChange()
        MyBase.RevertColorsWithoutChange()

        Me.RefreshAll()
    End Sub

    Protected Overrides Sub SetColors(ByVal c As System.Drawing.Color)
        MyBase.SetColors(c)

        Me.RefreshAll()
    End Sub

    Protected Overrides Sub SetColorComponents(ByVal e As MainClassLibrary.ColorComponentChangedArgs)
        MyBase.SetColorComponents(e)

        Me.RefreshAll()
    End Sub
#End Region

#Region "Private methods"
    Private Sub RefreshAll()
        ' Regen runs before the child refreshes so they repaint against the regenerated panel.
        Me.cadPanel.Regen()

        For Each c As System.Windows.Forms.Control In Me.cadPanel.Controls
            c.Refresh()
        Next
    End Sub
#End Region

End Class
