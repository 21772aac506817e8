' A ButtonGrid that shows one row or one column of hue swatches, one cell every Gradation degrees.
' Each swatch takes its saturation and luminescence from an IBaseColorProvider. Init stores the
' provider, builds the grid and subscribes to BaseColorChanged, so the swatches rebuild when the
' base color changes. The selection maps both ways: the SelectedHue setter selects a cell, and
' OnSelectedIndexChanged turns the selected cell back into a hue. Gradation and OrientHorizontal
' only store their values, and the layout follows on the next UpdateGrid.
#Region " Imports "

Imports System.Drawing

#End Region ' Imports

Public Class HueGrid
    Inherits ButtonGrid

#Region " Fields "

    Private lBaseColorProvider As IBaseColorProvider
    Private cellCount As Integer
    Private lGradation As Integer = 30
    Private lOrientHorizontal As Boolean
    ''' <summary>
    ''' A value of -1 means no cell is selected.
    ''' </summary>
    Private lSelectedHue As Integer = -1

#End Region ' Fields

#Region " Properties "

    Public Property Gradation() As Integer
        Get
            Return lGradation
        End Get
        Set(ByVal value As Integer)
            lGradation = value
        End Set
    End Property

    Public Property OrientHorizontal() As Boolean
        Get
            Return lOrientHorizontal
        End Get
        Set(ByVal value As Boolean)
            lOrientHorizontal = value
        End Set
    End Property

    Public Shadows Property SelectedHue() As Integer
        Get
            Return lSelectedHue
        End Get
        Set(ByVal value As Integer)
            ' The division is floating point and the Integer conversion rounds half to even. With
            ' Gradation 30, 40 gives 1 (hue 30), 45 gives 2 (hue 60) and 75 gives 2 (hue 60).
            Dim rowOrColumnIndex As Integer = value / lGradation
            lSelectedHue = rowOrColumnIndex * lGradation
            ' A horizontal grid has a single row, so the hue picks the column. A vertical grid has
            ' a single column, so the hue picks the row.
            If lOrientHorizontal Then
                SetSelectedIndices(0, rowOrColumnIndex)
            Else
                SetSelectedIndices(rowOrColumnIndex, 0)
            End If

        End Set
    End Property

#End Region ' Properties

#Region " Event Handlers "

    Private Sub BaseColorProvider_BaseColorChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Update Grid.
        UpdateGrid()
    End Sub

#End Region ' Event Handlers

#Region " Overrides "

    Protected Overrides Sub DrawCell(ByVal rowIndex As Integer, ByVal columnIndex As Integer,
        ByVal g As Graphics, ByVal bounds As System.Drawing.Rectangle)
        ' Nothing is drawn until Init supplies a provider.
        If lBaseColorProvider Is Nothing Then Exit Sub
        ' we only store hue in the color.
        Dim componentIndex As Integer
        ' The hue is Gradation times the cell's position along the grid. For example, column 3
        ' with Gradation 30 gives hue 90.
        If lOrientHorizontal Then
            componentIndex = lGradation * columnIndex
        Else
            componentIndex = lGradation * rowIndex
        End If
        ' Alpha 255 makes the swatch opaque, and Using disposes the brush after each cell.
        Using localBrush As New SolidBrush(Color1.FromHSL(componentIndex,
                                                        lBaseColorProvider.Saturation,
                                                        lBaseColorProvider.Luminescence,
                                                        255))
            g.FillRectangle(localBrush, bounds)
        End Using
    End Sub

#End Region ' Overrides

#Region " Methods "

    Public Sub Init(ByVal baseColorProvider As IBaseColorProvider)
        lBaseColorProvider = baseColorProvider
        Me.UpdateGrid()
        AddHandler lBaseColorProvider.BaseColorChanged, AddressOf BaseColorProvider_BaseColorChanged
    End Sub

    Public Sub New()
        MyBase.New()
        ' The grid is built with the field defaults: vertical orientation and Gradation 30, which
        ' gives 12 rows.
        UpdateGrid()
    End Sub

    Protected Overrides Sub OnSelectedIndexChanged(ByVal e As System.EventArgs)
        ' A negative row or column index means no selection, so the hue goes back to -1.
        If Me.SelectedRowIndex >= 0 AndAlso Me.SelectedColumnIndex >= 0 Then
            If lOrientHorizontal Then
                lSelectedHue = lGradation * SelectedColumnIndex
            Else
                lSelectedHue = lGradation * SelectedRowIndex
            End If
        Else
            lSelectedHue = -1
        End If
        MyBase.OnSelectedIndexChanged(e)
    End Sub

    Protected Overloads Sub UpdateGrid()
        ' Gradation 30 gives 360 / 30 = 12 cells, hues 0 to 330. A Gradation of 0 makes the
        ' division infinite, and the Integer conversion throws.
        cellCount = 360 / lGradation
        ' All cells lie along one axis, and the other axis always has size 1.
        If lOrientHorizontal Then
            columnCount = cellCount
            rowCount = 1
        Else
            columnCount = 1
            rowCount = cellCount
        End If
        MyBase.UpdateGrid()
        Refresh()
    End Sub

#End Region ' Methods

End Class
