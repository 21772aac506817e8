''' <summary>
''' Pairs a track bar and a number text box inside a split container, keeps both showing the same
''' value, and raises one ValueChanged when either control changes it. The ignoreChange flag is
''' shared by all members. While one control is being updated from the other, the flag makes the
''' echo handler exit instead of writing the value back. Range setters update the text box under the
''' guard. They then set the track bar unguarded, so any ValueChanged it raises still reaches the
''' text box and listeners. Afterwards the text box format is recomputed from the track bar's Range.
''' </summary>
Public Class TrackBarWithTextBox
  Private ignoreChange As Boolean
  Public Event ValueChanged As EventHandler

  Public ReadOnly Property AllowedMaximum As Double
    Get
      AllowedMaximum = TrackBar.AllowedMaximum
    End Get
  End Property

  Public ReadOnly Property AllowedMinimum As Double
    Get
      AllowedMinimum = TrackBar.AllowedMinimum
    End Get
  End Property

  Public Property ExclusiveMax As Boolean
    Get
      ExclusiveMax = TrackBar.ExclusiveMax
    End Get
    Set(value As Boolean)
      ' Order matters: the text box changes under the guard and the track bar changes last,
      ' without it.
      ignoreChange = True
      TextBox.ExclusiveMax = value
      ignoreChange = False
      TrackBar.ExclusiveMax = value
    End Set
  End Property

  Public Property ExclusiveMin As Boolean
    Get
      ExclusiveMin = TrackBar.ExclusiveMin
    End Get
    Set(value As Boolean)
      ' As in ExclusiveMax, the text box is guarded and the track bar is set last, without the
      ' guard.
      ignoreChange = True
      TextBox.ExclusiveMin = value
      ignoreChange = False
      TrackBar.ExclusiveMin = value
    End Set
  End Property

  Public Property Maximum As Double
    Get
      Maximum = TrackBar.Maximum
    End Get
    Set(newValue As Double)
      ignoreChange = True
      TextBox.Maximum = newValue
      ignoreChange = False
      TrackBar.Maximum = newValue
      ' The format comes from the track bar's Range after it has accepted the new limit, not from
      ' newValue alone.
      TextBox.Format = Math1.NumberFormat(TrackBar.Range)
    End Set
  End Property

  Public Property Minimum As Double
    Get
      Minimum = TrackBar.Minimum
    End Get
    Set(newValue As Double)
      ignoreChange = True
      TextBox.Minimum = newValue
      ignoreChange = False
      TrackBar.Minimum = newValue
      TextBox.Format = Math1.NumberFormat(TrackBar.Range)
    End Set
  End Property

  Public Property SplitterOrientation As Orientation
    Get
      SplitterOrientation = SplitContainer1.Orientation
    End Get
    Set(newValue As Orientation)
      If newValue = SplitContainer1.Orientation Then Exit Property
      SplitContainer1.Orientation = newValue

      If newValue = Orientation.Horizontal Then
        ' Horizontal orientation stacks the panels, so the splitter distance is measured in
        ' height. For example, a height of 60 and a text box height of 20 give a distance of 25.
        SplitContainer1.SplitterDistance = SplitContainer1.Height - TextBox.Height - 15
      Else
        SplitContainer1.SplitterDistance = SplitContainer1.Width - 100
      End If
    End Set
  End Property

  Public Property TextBoxWidth As Integer
    Get
      TextBoxWidth = TextBox.Width
    End Get
    Set(newValue As Integer)
      If newValue = TextBox.Width Then Exit Property
      Dim widthDiff As Integer = newValue - TextBox.Width
      ' For example, widening the text box from 80 to 100 with a splitter distance of 200 moves
      ' the splitter to 180. A change that would leave 20 pixels or less on either side is
      ' ignored.
      Dim newDist As Integer = SplitContainer1.SplitterDistance - widthDiff
      If newDist > 20 AndAlso newDist + 20 < SplitContainer1.Width Then
        SplitContainer1.SplitterDistance = newDist
      End If
    End Set
  End Property

  Public Property Value As Double
    Get
      Value = TrackBar.Value
    End Get
    Set(newValue As Double)
      ' The text box is filled first. The unguarded track bar assignment can then raise
      ' ValueChanged through TrackBar_ValueChanged.
      TextBox.SetNumberWithoutValidation(newValue)
      TrackBar.Value = newValue
    End Set
  End Property

  Public Sub New()
    InitializeComponent()
    TextBox.UseRange = UseRangeEnum.Both
    TextBox.AllowBlank = False
    TextBox.SetNumberWithoutValidation(TrackBar.Value)
    AddHandler TrackBar.ValueChanged, AddressOf Me.TrackBar_ValueChanged
    AddHandler TextBox.Validated, AddressOf Me.TextBox_Validated
  End Sub

  Protected Overridable Sub OnValueChanged(e As EventArgs)
    RaiseEvent ValueChanged(Me, e)
  End Sub

  Public Sub SetParams(minValue As Double, maxValue As Double, exclusiveMin As Boolean, exclusiveMax As Boolean)
    ' The whole range update runs under the guard, and ValueChanged is raised once, explicitly, at
    ' the end.
    ignoreChange = True
    TrackBar.SetParams(minValue, maxValue, exclusiveMin, exclusiveMax)
    TextBox.Maximum = maxValue
    TextBox.Minimum = minValue
    TextBox.ExclusiveMin = exclusiveMin
    TextBox.ExclusiveMax = exclusiveMax
    ignoreChange = False
    TextBox.Format = Math1.NumberFormat(TrackBar.Range)
    TextBox.SetNumberWithoutValidation(TrackBar.Value)
    OnValueChanged(New System.EventArgs)
  End Sub

  Private Sub TextBox_Validated(sender As Object, e As System.EventArgs)
    If ignoreChange Then Exit Sub
    ignoreChange = True
    ' The guard stops the track bar's resulting event from echoing back, so ValueChanged is raised
    ' once, below.
    TrackBar.Value = TextBox.Number
    ignoreChange = False
    OnValueChanged(e)
  End Sub

  Private Sub TrackBar_ValueChanged(sender As Object, e As System.EventArgs)
    If ignoreChange Then Exit Sub

    ignoreChange = True
    TextBox.SetNumberWithoutValidation(TrackBar.Value)
    ignoreChange = False
    OnValueChanged(e)
  End Sub

End Class
