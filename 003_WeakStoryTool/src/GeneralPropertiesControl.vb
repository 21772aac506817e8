' Shows the document's shared CAD panel as a reference-geometry view with a building-properties
' overlay, and lays out the general model data for printing. Attaching the control to a parent
' configures the shared panel, sizes it to pnlRefGeometry, zooms it, and places a new
' BuildingPropertiesControl on it. Detaching it reverses that setup. The isInit flag makes sure
' teardown only runs after setup. Paginate writes the header text first and then passes the
' panel's current layout to pagination.
Imports MainClassLibrary
Imports System.ComponentModel
Imports System.IO
Imports TormeVex
Imports TormeVex.Layout
Imports MainClassLibrary.Printing

Public Class GeneralPropertiesControl
    Inherits BaseControl
    Implements IPrintContextProvider

    ''' <summary>
    ''' Set to a new instance on each attach and disposed on detach, so it is Nothing while the
    ''' control has no parent.
    ''' </summary>
    Private buildingPropertiesControl As BuildingPropertiesControl

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Protected Overrides Sub OnParentChanged(ByVal e As System.EventArgs)
        MyBase.OnParentChanged(e)

        ' Teardown only runs when isInit shows setup happened, so a repeated detach never touches
        ' the disposed child.
        If Me.Parent Is Nothing Then
            If isInit = True Then
                ' The CAD panel belongs to the document and is only removed here; only the
                ' properties overlay is disposed.
                pnlRefGeometry.Controls.Remove(Document.CadPanel)
                Document.CadPanel.Controls.Remove(buildingPropertiesControl)
                buildingPropertiesControl.Dispose()
                buildingPropertiesControl = Nothing
                isInit = False
            End If
        Else
            Dim panel As CadPanel = Document.CadPanel
            Document.ActiveLevel = Nothing
            panel.ViewMode = ViewModeEnum.None

            ' Level and shearwall commands are turned off and block commands on while this view is
            ' shown.
            panel.GetCommandTransactor("Level").Enabled = False
            panel.GetCommandTransactor("Shearwall").Enabled = False
            panel.GetCommandTransactor("DefineBlock").Enabled = True
            panel.GetCommandTransactor("InsertBlock").Enabled = True

            ' Size is set to fill pnlRefGeometry before ZoomExtents, so the extents fit the new
            ' area.
            panel.Open()
            panel.Top = 0
            panel.Width = pnlRefGeometry.Width
            panel.Height = pnlRefGeometry.Height
            panel.ZoomExtents(False)
            panel.Close()
            pnlRefGeometry.Controls.Add(panel)

            buildingPropertiesControl = New BuildingPropertiesControl
            With buildingPropertiesControl
                .Name = "BuildingPropertiesControl"
                .Cursor = Cursors.Arrow
                .Anchor = AnchorStyles.Top Or AnchorStyles.Left
                .Location = New Point()
            End With

            panel.Controls.Add(buildingPropertiesControl)
            isInit = True
        End If
    End Sub

    Friend Overrides Sub Paginate(ByVal e As MainClassLibrary.Printing.PrintPageEventArgs)
        Dim textBrush As SolidBrush = Document.textBrush

        e.PendingPage.AddText("Weak Story Tool - Building Model", DocumentForm.fontHeader0, textBrush, 1)
        e.PendingPage.AddText("Model Name: ", DocumentForm.fontHeader1, textBrush)
        e.PendingPage.AddText(Path.GetFileName(Document.Name), DocumentForm.fontHeader2, textBrush, 3)
        e.PendingPage.AddText("Description:", DocumentForm.fontHeader2, textBrush, 1)
        e.PendingPage.AddText(Document.Description, DocumentForm.fontNormal, textBrush, 3)
        e.PendingPage.AddText("Number of Stories = " & Document.NumberOfStories.ToString() & vbLf, DocumentForm.fontNormal, textBrush)
        e.PendingPage.AddText("Number of Levels = " & Document.NumberOfLevels.ToString() & vbLf, DocumentForm.fontNormal, textBrush)
        ' With the "0.000" format, a value of 1.5 prints as "1.500g".
        e.PendingPage.AddText("Short period spectral acceleration demand, Sd = " & Document.ShortPeriodMCEAcceleration.ToString("0.000") & "g" & vbLf, DocumentForm.fontNormal, textBrush)

        ' The reference geometry follows the text, under the title "Reference Geometry".
        Document.CadPanel.CurrentLayout.Paginate(e, New TormeVex.Layout.PaginationArgs(Me, Nothing, New PrintTitleArgs(textBrush, DocumentForm.fontHeader1, "Reference Geometry")))
    End Sub

    Public Sub SetupPrintContext(ByVal contextArgs As Object) Implements IPrintContextProvider.SetupPrintContext
        ' Before printing, the document is asked to show this control as the displayed view.
        Document.ShowControl(ControlTypeEnum.GeneralProperties)
    End Sub

#Region " Windows Form Designer generated code "


#End Region

End Class
