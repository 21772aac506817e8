' Describes a pick-point selector: a world-coordinate centre and a pick radius, either given
' directly or refreshed from the panel cursor. Instances built from explicit values have no
' CadPanel, so SyncronizeWithCursor works only on those built from one.
Imports MainClassLibrary
Public Class sPickPoint
    Inherits sSelector

    Private lPointWCS As New Vector2d
    Private lRadiusWCS As Double
    Private lCadPanel As CadPanel

    Public ReadOnly Property PointWCS As Vector2d
        Get
            Return lPointWCS
        End Get

    End Property

    Public Property RadiusWCS As Double
        Get
            Return lRadiusWCS
        End Get
        Set(value As Double)
            If value <= 0 Then
                Throw New System.Exception("Radius must be greater than zero")
            End If
            lRadiusWCS = value
        End Set
    End Property


    Public Sub New(ByVal pointWCS As Vector2d, ByVal pickRadiusWCS As Double)
        MyBase.New(SelectorTypeEnum.Point)

        lPointWCS = pointWCS
        lRadiusWCS = pickRadiusWCS

    End Sub


    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(SelectorTypeEnum.Point)

        lCadPanel = cp

    End Sub

    Public Sub SyncronizeWithCursor()
        Vector2d.Assign(lCadPanel.CursorCP.LocationWCS, lPointWCS)
        ' The cursor's pick zone radius is in panel units; FromPCS turns it into a world-space
        ' length.
        lRadiusWCS = lCadPanel.FromPCS(lCadPanel.CursorCP.PickZoneRadius)
    End Sub

End Class
