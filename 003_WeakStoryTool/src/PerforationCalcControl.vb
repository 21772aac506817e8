' Lets the user build a list of wall openings and checks them against the size range of the
' selected shear walls. Init stores the level height and the smallest and largest wall height and
' length in feet. Each change to the openings list reruns Openings_ListChanged, which totals
' opening area and width, refreshes the summary and sets a status message. Apply passes the work
' to the shear wall properties control, and Close asks the levels control to dispose of this one.
' The checks compare against the extremes stored by Init, which start at zero until Init runs.
Imports MainClassLibrary

Public Class PerforationCalcControl
    ''' <summary>
    ''' These four fields hold values in feet, taken from wall inch values divided by 12 in Init.
    ''' </summary>
    Private hMn As Double   ' min wall height
    Private hMx As Double   ' max wall height
    Private lMn As Double   ' min wall length
    Private lMx As Double   ' max wall length

    Private aLev As LevelBase

    Friend levelsControl As LevelsControl

    ''' <summary>
    ''' Totals are rebuilt from zero on every list change and exposed through SumA and SumW.
    ''' </summary>
    Private lSumA As Double
    Private lSumW As Double

    ''' <summary>
    ''' This list is the DataSource of lbOpenings, so the list box shows each opening's ToString
    ''' text and follows every add or remove.
    ''' </summary>
    Private openings As New MainClassLibrary.BindingList(Of Opening)
    Friend shearwallPropertiesControl As ShearwallPropertiesControl

    Public ReadOnly Property SumA As Double
        Get
            Return lSumA
        End Get
    End Property

    Public ReadOnly Property SumW As Double
        Get
            Return lSumW
        End Get
    End Property

    Private Sub bApply_Click(sender As Object, e As System.EventArgs) Handles bApply.Click
        shearwallPropertiesControl.ApplyPerf()
    End Sub

    Private Sub bAdd_Click(sender As Object, e As System.EventArgs) Handles bAdd.Click
        openings.Add(New Opening(tbWidth.Number, tbHeight.Number))
    End Sub

    Private Sub bClearOpenings_Click(sender As Object, e As System.EventArgs) Handles bClearOpenings.Click
        openings.Clear()
    End Sub

    Private Sub bClose_Click(sender As Object, e As EventArgs) Handles bClose.Click
        levelsControl.DisposeControl(LevelsControl.ControlTypeEnum.perforationCalc)
    End Sub

    ' initialize local variables and display controls based on selection

    Public Sub Init(level As LevelBase, selectedWalls As MainClassLibrary.List(Of eShearwall))

        aLev = level

        tbLevelHeight.SetNumberWithoutValidation(MainClassLibrary.Units.Convert(level.StoryHeight, "in", tbLevelHeight.DefaultUnitsString))

        Me.gbSelectedWalls.Text = "Selected walls (" & selectedWalls.Count.ToString & ") total"
        ' With no selected walls the loop never runs, so the text boxes show zeros.
        hMn = 0 : hMx = 0 : lMn = 0 : lMx = 0

        ' The first wall seeds the minimums. Without this, Math.Min against the starting zero
        ' would keep zero. The maximums can start at zero as long as sizes are positive.
        Dim first As Boolean = True
        For Each w As eShearwall In selectedWalls
            If first Then
                ' Dividing by 12 turns inches into feet. For example, a 96 in height gives 8.0.
                hMn = w.Height / 12.0
                lMn = w.Length / 12.0
                first = False
            Else
                hMn = Math.Min(w.Height / 12.0, hMn)
                lMn = Math.Min(w.Length / 12.0, lMn)
            End If
            hMx = Math.Max(w.Height / 12.0, hMx)
            lMx = Math.Max(w.Length / 12.0, lMx)
        Next

        tbLongestWall.SetNumberWithoutValidation(lMx)
        tbShortestWall.SetNumberWithoutValidation(lMn)
        tbMinHeight.SetNumberWithoutValidation(hMn)
        tbMaxHeight.SetNumberWithoutValidation(hMx)
    End Sub
   
    Private Sub lbOpenings_KeyDown(sender As Object, e As KeyEventArgs) Handles lbOpenings.KeyDown
        If e.KeyCode = Keys.Delete OrElse e.KeyCode = Keys.Back Then
            ' Removes every selected opening at once; Backspace works the same as Delete.
            openings.RemoveRange(lbOpenings.SelectedItems)
        End If
    End Sub

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        lbOpenings.DrawMode = Windows.Forms.DrawMode.Normal
        lbOpenings.DataSource = openings
        ' Add, Clear and RemoveRange all come back through this handler, so the totals and status
        ' stay current.
        AddHandler openings.ListChanged1, AddressOf Openings_ListChanged
    End Sub

    Private Sub Openings_ListChanged(sender As Object, e As MainClassLibrary.ListChangedEventArgs)
        ' cMaxH starts at zero, so an empty list gives zero totals and the status "OK".
        lSumA = 0 : lSumW = 0 : Dim cMaxH As Double
        For Each opening As Opening In openings
            lSumA += opening.Area
            lSumW += opening.Width
            cMaxH = Math.Max(cMaxH, opening.Height)
        Next
        
        Me.lblOpening.Text = "Openings (" & openings.Count.ToString & ") total:"
        lblSummary.Text = "Total Area = " & MainClassLibrary.Units.GetFormattedString(lSumA, "ft2", "0.0") _
                          & vbLf & "Total Width = " & MainClassLibrary.Units.GetFormattedString(lSumW, "ft", "0'-0 0/0""")

        ' Check if openings meet the criterion.
        ' To do this, we'll find minimum wall height dimension and
        ' compare min wall area calculated with (H x Lw) to
        ' sum of individual opening areas calculated as (H x Li) AND 
        ' to sum of total opening areas per wall, calculated as (H x sum(Li))

        If lSumA + (lMn - lSumW) * hMn > lMn * hMn Then
            ' The test above reduces to lSumA > lSumW * hMn. For example, openings 3x4 and 2x7
            ' with hMn 6 give 26 against 30, so it passes. Only the first matching check sets the
            ' message.
            lblStatus.Text = "Warning, openings invalid for at least one selected wall: (sumA + sumL*H > Lw*H)."
        ElseIf cMaxH > hMn Then ' independent criterion
            lblStatus.Text = "Warning, openings invalid for at least one selected wall: (opening height > shortest wall height)."
        ElseIf lSumW > lMn Then
            lblStatus.Text = "Warning, openings invalid for at least one selected wall: (total opening width > shortest wall length)."
        Else
            lblStatus.Text = "OK"
        End If
    End Sub

    Private Class Opening
        Private lArea As Double
        Private lHeight As Double
        Private lWidth As Double
        ReadOnly Property Area As Double
            Get
                Return lArea
            End Get
        End Property
        ReadOnly Property Height As Double
            Get
                Return lHeight
            End Get
        End Property
        ReadOnly Property Width As Double
            Get
                Return lWidth
            End Get
        End Property

        Public Sub New(w As Double, h As Double)
            lWidth = w
            lHeight = h
            ' Area is computed once here. Width and height have no setters, so it cannot drift
            ' from them.
            lArea = w * h
        End Sub

        Public Overrides Function ToString() As String
            ' Width and height are shown as feet and inches, and the area in square feet to one
            ' decimal.
            Return MainClassLibrary.Units.GetFormattedString(lWidth, "ft", "0'-0 0/0""") & "W x " & _
                MainClassLibrary.Units.GetFormattedString(lHeight, "ft", "0'-0 0/0""") & _
                " (" & MainClassLibrary.Units.GetFormattedString(Area, "ft2", "0.0") & ")"
        End Function
    End Class


End Class
