''' <summary>
''' A floating popup that holds a ListBoxButtons filling the whole popup. Enter or any mouse click
''' hides it with DialogResult OK, and Escape hides it with Cancel, so the caller reads DialogResult
''' after it closes. GetFittedBounds sizes the popup to its items and places it by alignment.
''' </summary>
Public Class FloatingButtonListBox
    Inherits FloatingControl

    ''' <summary>
    ''' Stays Nothing until Init runs.
    ''' </summary>
    Public ListBox As ListBoxButtons

    Public Sub New()
    End Sub

    Protected Overrides Sub Init()
        MyBase.Init()
        ListBox = New ListBoxButtons()
        ListBox.Dock = System.Windows.Forms.DockStyle.Fill
        ' Turning off integral height lets the list take the exact height computed in
        ' GetFittedBounds, instead of snapping to whole rows.
        ListBox.IntegralHeight = False
        ListBox.Location = New System.Drawing.Point(0, 0)
        ListBox.Name = "ListBox"
        ListBox.Size = New System.Drawing.Size(150, 262)
        ListBox.TabIndex = 0
        Me.Controls.Add(ListBox)

        AddHandler Me.ListBox.KeyDown, AddressOf ListBox_KeyDown
        AddHandler Me.ListBox.MouseClick, AddressOf ListBox_MouseClick

    End Sub


#Region "eventhandlers"
    Private Sub ListBox_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Hide()
        End If
        If e.KeyCode = Keys.Escape Then
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
            Me.Hide()
        End If
    End Sub

    ''' <summary>
    ''' Any click, even below the last item, is treated as OK.
    ''' </summary>
    Private Sub ListBox_MouseClick(sender As Object, e As MouseEventArgs)
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Hide()
    End Sub
#End Region

    ''' <summary>
    ''' For example, 3 items of height 15 with visibleCount 5 give a height of 45 + 10 = 55. With
    ''' Center, a width of 100 at X = 300 puts the left edge at 250. NoPrefix keeps "&amp;" from
    ''' being read as a mnemonic.
    ''' </summary>
    Public Function GetFittedBounds(location As Point, visibleCount As Integer, horizAlignment As HorizontalAlignmentEnum) As Rectangle
        Dim w As Integer
        Dim h As Integer
        Dim idx As Integer
        For idx = 0 To Math.Min(Me.ListBox.Items.Count, visibleCount) - 1
            h += Me.ListBox.ItemHeight
            w = Math.Max(w, Windows.Forms.TextRenderer.MeasureText(Me.ListBox.Items.Item(idx).ToString, Me.ListBox.Font, Nothing, TextFormatFlags.NoPrefix).Width)
        Next
        w += 25
        h += 10
        Dim bounds As Rectangle
        If horizAlignment = HorizontalAlignmentEnum.Center Then
            bounds = New Rectangle(CInt(location.X - w / 2), location.Y, w, h)
        ElseIf horizAlignment = HorizontalAlignmentEnum.Right Then
            bounds = New Rectangle(CInt(location.X - w), location.Y, w, h)
        Else
            bounds = New Rectangle(CInt(location.X), location.Y, w, h)
        End If
        Return bounds
    End Function

End Class
