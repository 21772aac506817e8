''' <summary>
''' Maps a Double range onto the integer positions of the Windows Forms track bar. Maximum − Minimum
''' is split into Divisions steps, and base positions run from 0 to Divisions. factor turns a value
''' into a position, and OnValueChanged turns a position back into a value. Each setter that changes
''' the mapping calls UpdateTrackbarExtrema, which rebuilds the base limits, clamps the stored value
''' and moves the thumb to match.
''' </summary>
Public Class TrackBar
    Inherits System.Windows.Forms.TrackBar

    Private lAllowedMaximum As Double
    Private lAllowedMinimum As Double
    Private lDivisions As Integer = 20
    Private lExclusiveMax As Boolean
    Private lExclusiveMin As Boolean
    ''' <summary>
    ''' Positions per unit of value, Divisions / range: 20 divisions over 0 to 10 give 2.
    ''' </summary>
    Private factor As Double
    Private lMaximum As Double = 10
    Private lMinimum As Double = 0
    Private lRange As Double
    Private lValue As Double

    Public ReadOnly Property AllowedMaximum() As Double
        Get
            Return lAllowedMaximum
        End Get
    End Property

    Public ReadOnly Property AllowedMinimum() As Double
        Get
            Return lAllowedMinimum
        End Get
    End Property

    Public Property ExclusiveMax() As Boolean
        Get
            Return lExclusiveMax
        End Get
        Set(ByVal value As Boolean)
            lExclusiveMax = value
            UpdateTrackbarExtrema()
        End Set
    End Property

    Public Property ExclusiveMin() As Boolean
        Get
            Return lExclusiveMin
        End Get
        Set(ByVal value As Boolean)
            lExclusiveMin = value
            UpdateTrackbarExtrema()
        End Set
    End Property

    <NumericValidationAttributes(UseRangeEnum.Minimum, 5, 1, False, False, False)>
    Public Property Divisions() As Int32
        Get
            Return lDivisions
        End Get
        Set(ByVal value As Int32)
            ' A value below 5 throws before anything is stored, so the old division count stays in
            ' force.
            If value < 5 Then Throw New Exception("Value must be greater than or equal to 5.")
            lDivisions = value
            UpdateTrackbarExtrema()
        End Set
    End Property

    Public Property Maximum() As Double
        Get
            Return lMaximum
        End Get
        Set(ByVal value As Double)
            lMaximum = value
            UpdateTrackbarExtrema()
        End Set
    End Property

    Public Property Minimum() As Double
        Get
            Return lMinimum
        End Get
        Set(ByVal value As Double)
            lMinimum = value
            UpdateTrackbarExtrema()
        End Set
    End Property

    Public ReadOnly Property Range() As Double
        Get
            Return lRange
        End Get
    End Property

    Public Property Value() As Double
        Get
            Return lValue
        End Get
        Set(ByVal value As Double)
            lValue = value
            ' When this moves the base position, OnValueChanged replaces lValue with the tick
            ' value. Over 0 to 10 with 20 divisions, 3.3 gives position CInt(6.6) = 7 and Value
            ' reads back 3.5. If the position was already 7, 3.3 is kept.
            MyBase.Value = CInt(Math1.Bounded((lValue - lMinimum) * factor, MyBase.Minimum, MyBase.Maximum))
        End Set
    End Property

    Public Sub New()
        UpdateTrackbarExtrema()
    End Sub

    Protected Overrides Sub OnValueChanged(e As System.EventArgs)
        ' Position 7 over 0 to 10 with 20 divisions gives 7 × 10 / 20 + 0 = 3.5.
        lValue = MyBase.Value * lRange / lDivisions + lMinimum
        MyBase.OnValueChanged(e)
    End Sub

    Public Sub SetParams(ByVal minValue As Double, ByVal maxValue As Double, ByVal exclusiveMin As Boolean, ByVal exclusiveMax As Boolean)
        ' All four fields are stored before a single recompute, so Value is clamped only against
        ' the final range. Setting Minimum to 20 before Maximum, when moving from 0..10 to 20..30,
        ' would first pass through a range of −10.
        lMaximum = maxValue
        lMinimum = minValue
        lExclusiveMax = exclusiveMax
        lExclusiveMin = exclusiveMin
        UpdateTrackbarExtrema()
    End Sub

    Private Sub UpdateTrackbarExtrema()
        lRange = lMaximum - lMinimum
        ' An empty or inverted range gets a one-step base range with the thumb at 0, and the
        ' allowed limits keep their previous values.
        If lRange <= 0 Then
            factor = 1
            MyBase.Minimum = 0
            MyBase.Maximum = 1
            MyBase.Value = MyBase.Minimum
            Exit Sub
        End If
        factor = lDivisions / lRange 'base division
        If lExclusiveMax Then
            ' Excluding the end drops its tick: over 0 to 10 with 20 divisions the top position is
            ' 19 and the allowed maximum is 9.5.
            lAllowedMaximum = lMaximum - lRange / lDivisions
            MyBase.Maximum = lDivisions - 1
        Else
            lAllowedMaximum = lMaximum
            MyBase.Maximum = lDivisions
        End If

        If lExclusiveMin Then
            ' Likewise the bottom position becomes 1 and the allowed minimum 0.5.
            lAllowedMinimum = lMinimum + lRange / lDivisions
            MyBase.Minimum = 1
        Else
            lAllowedMinimum = lMinimum
            MyBase.Minimum = 0
        End If

        ' The stored value is clamped here, then the base position is moved to match it.
        If lValue > lAllowedMaximum Then
            lValue = lAllowedMaximum
        ElseIf lValue < lAllowedMinimum Then
            lValue = lAllowedMinimum
        End If
        MyBase.Value = CInt(Math1.Bounded((lValue - lMinimum) * factor, MyBase.Minimum, MyBase.Maximum))

        ' With 20 divisions this gives 1 and 2. With 5, both are held at 1.
        Me.SmallChange = Math.Max(1, CInt(lDivisions / 20))
        Me.LargeChange = Math.Max(1, CInt(lDivisions / 10))
        Me.TickFrequency = Me.SmallChange
    End Sub

End Class
