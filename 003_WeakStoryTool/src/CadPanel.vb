''' <summary>
''' A drawing panel bound to one DocumentForm, given in the constructor and exposed read-only. It
''' holds a view mode whose setter raises ViewModeChanged on every assignment, even when the value
''' is unchanged. Its options editor is created lazily and recreated after disposal, with
''' length-unit editing disabled. Init sets a white background and black foreground, and turns on
''' alternate colours for printing, image export and display.
''' </summary>
Public Class CadPanel
    Inherits TormeVex.CadPanel
    Event ViewModeChanged As EventHandler

    Private lDocument As DocumentForm

    Private lViewMode As ViewModeEnum = ViewModeEnum.None
    Public Overrides ReadOnly Property CadPanelOptionsEditor As TormeVex.CadPanelOptionsEditor
        Get
            ' Recreates the editor after it has been disposed, so a closed options window can be
            ' opened again.
            If (lCadPanelOptionsEditor Is Nothing OrElse lCadPanelOptionsEditor.IsDisposed) Then
                lCadPanelOptionsEditor = New TormeVex.CadPanelOptionsEditor(Me)
                lCadPanelOptionsEditor.propertyEditor.PropertyEditorControls("LengthUnits").Enabled = False
            End If
            Return lCadPanelOptionsEditor
        End Get
    End Property
    Public ReadOnly Property Document() As DocumentForm
        Get
            Return lDocument
        End Get

    End Property

    Public Property ViewMode() As ViewModeEnum
        Get
            Return lViewMode
        End Get
        Set(value As ViewModeEnum)
            lViewMode = value
            RaiseEvent ViewModeChanged(Me, New EventArgs)
        End Set
    End Property

    Protected Overrides Sub Init()

        MyBase.Init()
        BackColor = Color.White
        ForeColor = Color.Black
        PrintUsingAlternateColors = True
        ExportImageUsingAlternateColors = True
        DisplayAlternateColors = True
    End Sub
    Sub New(b As DocumentForm)
        lDocument = b
        ClipBitmap = False
        ClipMetafile = False
    End Sub

End Class
