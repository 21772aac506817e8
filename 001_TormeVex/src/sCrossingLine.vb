' Holds the two world-coordinate end points of a crossing-line selector and draws it on the panel.
' The CadPanel given at construction supplies both the world-to-panel conversion and the tracking
' pen.
Imports MainClassLibrary
Public Class sCrossingLine
    Inherits sSelector

    Private lCadPanel As CadPanel
    Private lPoint0 As New Vector2d
    Private lPoint1 As New Vector2d

    Public ReadOnly Property Point1 As Vector2d
        Get
            Return lPoint1
        End Get
    End Property

    Public ReadOnly Property Point0 As Vector2d
        Get
            Return lPoint0
        End Get
    End Property

    Public Sub Draw(ByVal g As Graphics)
        Dim trackingPen As Pen = lCadPanel.CursorCP.TrackingPen
        g.DrawLine(trackingPen, lCadPanel.ToPCS(lPoint0), lCadPanel.ToPCS(lPoint1))
    End Sub

    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(SelectorTypeEnum.Line)

        lCadPanel = cp

    End Sub

End Class
