' Holds the settings of a drawn line and keeps a GDI+ Pen built from them. The settings are color,
' width, dash style and scale, caps, join, and a compound (parallel lines) type. A property setter
' that gets a new value first refreshes any derived array, either the compound bands or the scaled
' dash pattern. It then calls OnChanged, which rebuilds the Pen and raises Changed, so after a
' change the Pen matches the fields. Match copies all settings between instances, and Clone uses
' it. The shared SetPenDashPattern applies a dash style to any other Pen so that dash lengths do
' not depend on that pen's width.
Imports System.Drawing
Imports System.Drawing.Drawing2D

Public Class LineStyle
    Implements IRaisesObjectChangedEvent

    ''' <summary>
    ''' UpdateCompoundLineArray turns each choice into 1, 3, 5 or 7 equal bands, alternating drawn
    ''' line and gap, across the pen width.
    ''' </summary>
    Public Enum CompoundLineEnum
        [Single]
        [Double]
        Triple
        Quadruple
    End Enum

    ''' <summary>
    ''' None leaves Pen as Nothing, Continuous draws solid, and each other value maps to a fixed
    ''' base pattern.
    ''' </summary>
    Public Enum DashStyleEnum
        None
        Continuous
        Dot
        ShortDash
        MediumDash
        LongDash
        DashDot
        DashDoubleDot
        LongDashDot
        LongDashShortDash
    End Enum

#Region "Private class-level fields"
    Private lColor As Color
    Private lCompoundType As CompoundLineEnum = CompoundLineEnum.[Single]
    ''' <summary>
    ''' Band edges as fractions of the pen width, in GDI+ CompoundArray form; Nothing for a single
    ''' line.
    ''' </summary>
    Private lCompoundArray() As System.Single
    Private lDashCap As DashCap = DashCap.Round
    ''' <summary>
    ''' Dash and gap lengths already multiplied by lDashScale; Nothing for None.
    ''' </summary>
    Private lDashPatternArray() As Single
    ''' <summary>
    ''' Sum of lDashPatternArray, in pattern units that GDI+ further multiplies by the pen width.
    ''' </summary>
    Private lDashPatternLength As System.Single
    Protected lDashScale As Single = 1
    Private lDashStyle As DashStyleEnum = DashStyleEnum.Continuous
    Private lEndCaps As LineCap = LineCap.Flat
    ''' <summary>
    ''' Count of equal bands (lines plus gaps) across the pen; CreatePen multiplies lWidth by it so
    ''' each drawn line is still lWidth wide.
    ''' </summary>
    Protected lineCount As Integer = 1
    Private lLineJoin As LineJoin = LineJoin.Round
    ''' <summary>
    ''' Belongs to this instance; CreatePen disposes it and builds a new one on every change.
    ''' </summary>
    Private lPen As Pen
    Protected lWidth As Single = 0.5

#End Region

#Region "Events"
    Public Event Changed As ObjectChangedEventHandler Implements IRaisesObjectChangedEvent.Changed
#End Region

#Region "Public properties and methods"
    Public Property Color As Color
        Get
            Return lColor
        End Get
        Set(value As Color)
            ' Assigning the current value returns without rebuilding the pen or raising Changed;
            ' every setter has this guard.
            If value = lColor Then Exit Property
            lColor = value
            OnChanged(New ObjectChangedEventArgs(Me, "Color"))
        End Set
    End Property

    Public Property CompoundType As CompoundLineEnum
        Get
            Return lCompoundType
        End Get
        Set(value As CompoundLineEnum)
            If value = lCompoundType Then Exit Property
            lCompoundType = value
            ' Recomputed before OnChanged so that CreatePen reads the new lineCount and band
            ' array.
            UpdateCompoundLineArray(Me)
            OnChanged(New ObjectChangedEventArgs(Me, "CompoundType"))
        End Set
    End Property

    Public Property DashCap As DashCap
        Get
            Return lDashCap
        End Get
        Set(value As DashCap)
            If value = lDashCap Then Exit Property
            lDashCap = value
            OnChanged(New ObjectChangedEventArgs(Me, "DashCap"))
        End Set
    End Property

    ReadOnly Property DashPatternLength As Single
        Get
            DashPatternLength = lDashPatternLength
        End Get
    End Property

    <NumericValidationAttributes(UseRangeEnum.Minimum, 0, 1, True, False, False)>
    Public Property DashScale As Single
        Get
            Return lDashScale
        End Get
        Set(value As Single)
            ' This check comes before the equality guard, so zero or a negative value always
            ' throws.
            If value <= 0 Then
                Throw New System.Exception("Value must be greater than zero.")
            End If
            If value = lDashScale Then Exit Property
            lDashScale = value
            ' The stored pattern carries the scale, so it is rebuilt before CreatePen copies it
            ' into the pen.
            UpdateDashPatternArray(Me)
            OnChanged(New ObjectChangedEventArgs(Me, "DashScale"))
        End Set
    End Property

    Public Property DashStyle As DashStyleEnum
        Get
            Return lDashStyle
        End Get
        Set(value As DashStyleEnum)
            If value = lDashStyle Then Exit Property
            lDashStyle = value
            UpdateDashPatternArray(Me)
            OnChanged(New ObjectChangedEventArgs(Me, "DashStyle"))
        End Set
    End Property

    Public Property EndCaps As LineCap
        Get
            Return lEndCaps
        End Get
        Set(value As LineCap)
            If value = lEndCaps Then Exit Property
            lEndCaps = value
            OnChanged(New ObjectChangedEventArgs(Me, "EndCaps"))
        End Set
    End Property

    Public Property LineJoin As LineJoin
        Get
            Return lLineJoin
        End Get
        Set(value As LineJoin)
            If value = lLineJoin Then Exit Property
            lLineJoin = value
            OnChanged(New ObjectChangedEventArgs(Me, "LineJoin"))
        End Set
    End Property

    ReadOnly Property Pen As Drawing.Pen
        Get
            ' CreatePen disposes this Pen at the next change, so a reference kept across a change
            ' points to a disposed object.
            Return lPen
        End Get
    End Property

    <NumericValidationAttributes(UseRangeEnum.Minimum, 0, 1, True, False, False)>
    Public Property Width As Single
        Get
            Return lWidth
        End Get
        Set(value As Single)
            If value = lWidth Then Exit Property
            lWidth = value
            ' The pen is rebuilt with width lineCount * value; for example, 0.5 with Double gives
            ' a 1.5 pen.
            OnChanged(New ObjectChangedEventArgs(Me, "Width"))
        End Set
    End Property

    Public Function Clone() As LineStyle
        ' The new instance builds a default pen, and the Reset notification raised by Match
        ' rebuilds it from the copied settings.
        Clone = New LineStyle
        Match(Me, Clone)
    End Function

    Public Shared Sub Match(source As LineStyle, destination As LineStyle)
        destination.lColor = source.lColor
        destination.lCompoundType = source.lCompoundType
        destination.lDashCap = source.lDashCap
        destination.lDashScale = source.lDashScale
        destination.lDashPatternLength = source.lDashPatternLength
        destination.lDashStyle = source.lDashStyle
        destination.lEndCaps = source.lEndCaps
        destination.lineCount = source.lineCount
        destination.lLineJoin = source.lLineJoin
        destination.lWidth = source.lWidth
        ' Arrays are cloned rather than shared, so one instance never alters the other's arrays;
        ' Single keeps no compound array.
        If destination.lCompoundType = CompoundLineEnum.Single Then
            destination.lCompoundArray = Nothing
        Else
            destination.lCompoundArray = CType(source.lCompoundArray.Clone, Single())
        End If
        If destination.lDashStyle = DashStyleEnum.Continuous OrElse destination.lDashStyle = DashStyleEnum.None Then
            destination.lDashPatternArray = Nothing
        Else
            destination.lDashPatternArray = CType(source.lDashPatternArray.Clone, Single())
        End If
        ' The fields were written directly, bypassing the setters, so this one Reset notification
        ' is what rebuilds the destination's Pen and informs listeners.
        destination.OnChanged(New ObjectChangedEventArgs(destination, "Reset"))
    End Sub

#Region "Friend and private methods"
    Private Shared Sub CreatePen(ls As LineStyle)
        If ls.lPen IsNot Nothing Then
            ls.lPen.Dispose()
        End If

        ' None means no line is drawn, so the Pen property returns Nothing for this style.
        If ls.lDashStyle = DashStyleEnum.None Then
            ls.lPen = Nothing
            Exit Sub
        End If

        Dim pn As New Pen(Brushes.Black)
        pn.StartCap = ls.lEndCaps
        pn.EndCap = ls.lEndCaps
        pn.LineJoin = ls.lLineJoin
        pn.DashCap = ls.lDashCap
        pn.Color = ls.lColor
        ' For width 0.5 with Double, lineCount is 3 and the pen is 1.5 wide; bands 0–0.333 and
        ' 0.667–1 each draw 0.5 wide, with a 0.5 gap between them.
        pn.Width = ls.lineCount * ls.lWidth

        If ls.lDashStyle = DashStyleEnum.Continuous Then
            pn.DashStyle = System.Drawing.Drawing2D.DashStyle.Solid
        Else
            pn.DashPattern = ls.lDashPatternArray
            pn.DashStyle = System.Drawing.Drawing2D.DashStyle.Custom
        End If

        ' CompoundArray is assigned only for multi-line types, where lCompoundArray holds the band
        ' edges.
        If ls.lineCount > 1 Then
            pn.CompoundArray = ls.lCompoundArray
        End If

        ls.lPen = pn
    End Sub

    ''' <summary>
    ''' The pen is rebuilt before the event is raised, so handlers already see the updated Pen.
    ''' </summary>
    Protected Overridable Sub OnChanged(e As ObjectChangedEventArgs)
        CreatePen(Me)
        RaiseEvent Changed(Me, e)
    End Sub

    ''' <summary>
    ''' Acts on a caller's Pen, not on this instance; scalePattern scales the base pattern in
    ''' drawing units instead of multiples of pen width.
    ''' </summary>
    Public Shared Sub SetPenDashPattern(pn As Pen, dashStyle As DashStyleEnum, scalePattern As Single)
        If dashStyle = DashStyleEnum.Continuous Then
            pn.DashStyle = System.Drawing.Drawing2D.DashStyle.Solid
            Exit Sub
        End If

        ' DashPattern size is dependent on the line's width
        ' because the scalar "scalePattern" must be modified
        ' to obtain the correct dash pattern size.
        Dim myDashPatternArray() As Single
        Dim myScalar As Single
        ' GDI+ multiplies DashPattern by pen width, so dividing by the width cancels that. For
        ' example, width 2, scale 1 and ShortDash {4,2} give {2,1}, drawn as 4 and 2 units. Below
        ' width 1 the scale is used directly.
        If pn.Width < 1 Then
            myScalar = scalePattern
        Else
            myScalar = scalePattern / pn.Width
        End If
        Dim i As Integer
        Select Case dashStyle
            ' All dash pattern sizes are defined from a
            ' constant value of 1.
            Case DashStyleEnum.Dot
                myDashPatternArray = {1, 1}
            Case DashStyleEnum.DashDot
                myDashPatternArray = {4, 2, 1, 2}
            Case DashStyleEnum.DashDoubleDot
                myDashPatternArray = {4, 2, 1, 2, 1, 2}
            Case DashStyleEnum.ShortDash
                myDashPatternArray = {4, 2}
            Case DashStyleEnum.MediumDash
                myDashPatternArray = {8, 4}
            Case DashStyleEnum.LongDash
                myDashPatternArray = {16, 8}
            Case DashStyleEnum.LongDashDot
                myDashPatternArray = {8, 2, 1, 2}
            Case DashStyleEnum.LongDashShortDash
                myDashPatternArray = {16, 4, 8, 4}
            ' None is not tested earlier in this method, so it falls here and gets a single-entry
            ' pattern.
            Case Else
                myDashPatternArray = {1}
        End Select

        For i = 0 To myDashPatternArray.Length - 1
            myDashPatternArray(i) *= myScalar
        Next i

        pn.DashPattern = myDashPatternArray
        pn.DashStyle = System.Drawing.Drawing2D.DashStyle.Custom
    End Sub

    Private Shared Sub UpdateCompoundLineArray(ls As LineStyle)
        Dim myCompoundArray() As Single = Nothing
        Select Case ls.lCompoundType
            Case CompoundLineEnum.Double
                ' Edges pair into bands: 0–0.33333 and 0.66667–1 are drawn, and the middle third
                ' is the gap.
                myCompoundArray = {0, 0.33333, 0.66667, 1}
                ls.lineCount = 3
            Case CompoundLineEnum.Triple
                ' Three drawn bands separated by two gaps, each one fifth of the pen width.
                myCompoundArray = {0, 0.2, 0.4, 0.6, 0.8, 1}
                ls.lineCount = 5
            Case CompoundLineEnum.Quadruple
                myCompoundArray = {0, 0.143, 0.286, 0.429, 0.571, 0.714, 0.857, 1}
                ls.lineCount = 7
            Case Else
                ' Single line
                ls.lineCount = 1
                myCompoundArray = Nothing
        End Select

        ls.lCompoundArray = myCompoundArray
    End Sub

    Private Shared Sub UpdateDashPatternArray(ls As LineStyle)
        ' None clears the pattern and its length. Continuous returns without touching the pattern,
        ' because CreatePen draws it solid and does not read the array.
        If ls.lDashStyle = DashStyleEnum.None Then
            ls.lDashPatternLength = 0
            ls.lDashPatternArray = Nothing
            Exit Sub
        ElseIf ls.lDashStyle = DashStyleEnum.Continuous Then
            Exit Sub
        End If

        Dim myDashPatternArray() As Single
        Dim i As Integer
        Select Case ls.lDashStyle
            ' All dash pattern sizes are defined from a
            ' constant value of 1.
            Case DashStyleEnum.Dot
                myDashPatternArray = {1, 1}
            Case DashStyleEnum.DashDot
                myDashPatternArray = {4, 2, 1, 2}
            Case DashStyleEnum.DashDoubleDot
                myDashPatternArray = {4, 2, 1, 2, 1, 2}
            Case DashStyleEnum.ShortDash
                myDashPatternArray = {4, 2}
            Case DashStyleEnum.MediumDash
                myDashPatternArray = {8, 4}
            Case DashStyleEnum.LongDash
                myDashPatternArray = {16, 8}
            Case DashStyleEnum.LongDashDot
                myDashPatternArray = {8, 2, 1, 2}
            Case DashStyleEnum.LongDashShortDash
                myDashPatternArray = {16, 4, 8, 4}
            ' Never reached for defined values, since None and Continuous exit above and every
            ' other style is listed.
            Case Else
                myDashPatternArray = {1}
        End Select

        ' Each base length is scaled and summed; for example, DashDot with lDashScale 2 gives
        ' {8,4,2,4} and a length of 18.
        ls.lDashPatternLength = 0
        For i = 0 To myDashPatternArray.Length - 1
            myDashPatternArray(i) *= ls.lDashScale
            ls.lDashPatternLength += myDashPatternArray(i)
        Next i

        ls.lDashPatternArray = myDashPatternArray
    End Sub
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Create a blank instance of a LineStyle.
    ''' </summary>
    Public Sub New()
        ' Builds the pen from the field defaults: continuous, single line, width 0.5, round joins
        ' and flat caps.
        CreatePen(Me)
    End Sub

    ''' <summary>
    ''' Create an instance of a LineStyle.
    ''' </summary>
    ''' <param name="color">The desired line color.</param>
    ''' <param name="width">The width of the line.</param>
    ''' <param name="dashStyle">Optional. The dash style. The default style is a continuous line.</param>
    ''' <param name="compoundType">Optional. The compound line style. The default is a single line.</param>
    Public Sub New(color As Color, width As Single, Optional dashStyle As DashStyleEnum = DashStyleEnum.Continuous,
                   Optional compoundType As CompoundLineEnum = CompoundLineEnum.[Single])
        lColor = color
        lWidth = width
        lWidth = width
        lDashStyle = dashStyle
        ' Arrays are built only for the styles that need them, because the defaults already suit
        ' Continuous and Single.
        If dashStyle <> DashStyleEnum.Continuous Then UpdateDashPatternArray(Me)

        lCompoundType = compoundType
        If compoundType <> CompoundLineEnum.[Single] Then UpdateCompoundLineArray(Me)

        ' The pen is built last, after both arrays exist, since CreatePen reads them; no Changed
        ' event is raised here.
        CreatePen(Me)
    End Sub

#End Region

#End Region

End Class
