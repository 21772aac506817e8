' Draws a small text label beside the cursor naming the active snap. The label text per flag comes
' from Tips, which starts empty and must be filled by the caller, since Draw throws for a flag
' with no entry, including the default None. The label sits Offset pixels right of and below the
' given point, and that offset is recomputed on every cursor change of the panel.
Imports System.Drawing
Imports MainClassLibrary

Public Class SnapTip
    Dim lCadPanel As CadPanel
    Public Property Offset As Integer
        Get
            Return lOffset
        End Get
        Set(value As Integer)
            lOffset = value
        End Set
    End Property
    Dim lTextObject As TextObject
    Public ReadOnly Property TextStyle As MainClassLibrary.TextStyle
        Get
            Return lTextStyle
        End Get
    End Property
    Public ReadOnly Property Tips As Dictionary(Of SnapFlagsEnum, String)
        Get
            Return lTips
        End Get
    End Property

    Private lTextStyle As MainClassLibrary.TextStyle
    Private lTips As Dictionary(Of SnapFlagsEnum, String)
    Private lOffset As Integer

    Private Sub CadPanelCursor_Changed(sender As Object, e As System.EventArgs)
        ' For example, a snap zone radius of 5 gives an offset of 8, keeping the label just clear
        ' of the zone.
        lOffset = lCadPanel.CursorCP.SnapZoneRadius + 3
    End Sub

    Public Sub Draw(ByVal g As System.Drawing.Graphics, ByVal point As PointF, Optional ByVal snapFlag As SnapFlagsEnum = SnapFlagsEnum.None)
        ' The Single sums are narrowed to Integer by rounding; point (10.6, 20.2) with offset 8
        ' gives (19, 28).
        Dim pt As New System.Drawing.Point(point.X + lOffset, point.Y + lOffset)

        lTextObject.Text = lTips(snapFlag)

        lTextObject.Anchor = pt

        lTextObject.Draw(g)
    End Sub

    Public Sub New(ByVal cp As CadPanel)
        lTips = New Dictionary(Of SnapFlagsEnum, String)
        lCadPanel = cp
        ' Until the first CursorChanged event or an explicit set, Offset is 0 and the label
        ' touches the point.
        AddHandler cp.CursorChanged, AddressOf CadPanelCursor_Changed
        lTextStyle = New MainClassLibrary.TextStyle("Arial", 9)
        lTextObject = New TextObject(lTextStyle)
        lTextObject.TextStyle.BackColor = Color1.ShiftLuminescence(Color.White, 0, 100)
        lTextObject.TextStyle.ForeColor = Color.YellowGreen
    End Sub
End Class
