Imports MainClassLibrary

''' <summary>
''' Holds the settings for displaying a length: a units type, a number style and a precision. From
''' these, UpdateFormats derives a Units object and a format string. Setters check their input, then
''' call OnChanged, which rebuilds the derived values before raising Changed.
''' </summary>
Public Class LengthFormat
    Implements IRaisesObjectChangedEvent
    Public Enum UnitsTypeEnum
        m
        mm
        [in]
        ''' <summary>
        ''' in_frac and ft_in take fractional precisions (denominators); the other members take a
        ''' count of decimal places.
        ''' </summary>
        in_frac
        ft
        ft_in
    End Enum
    Public Enum FormatTypeEnum
        Auto
        [Decimal]
        Scientific
    End Enum

    ''' <summary>
    ''' Starts True, so Decimal formats get thousands separators unless this is turned off.
    ''' </summary>
    Private lAllowComma As Boolean = True
    Private cadPanel As CadPanel
    Private lFormat As String
    Private lFormatType As LengthFormat.FormatTypeEnum
    Private lPrecision As Integer
    Private lShowUnits As Boolean
    Private lUnits As Units
    Private lUnitsType As UnitsTypeEnum
    ''' <summary>
    ''' Shared by all instances and filled by the first constructor call. ft_in and in_frac share
    ''' one list instance, and the four decimal units types share another.
    ''' </summary>
    Private Shared lValidPrecisions As Dictionary(Of LengthFormat.UnitsTypeEnum, List(Of Integer))

    Public Event Changed As ObjectChangedEventHandler Implements IRaisesObjectChangedEvent.Changed

    Public Property AllowComma As Boolean
        Get
            Return lAllowComma
        End Get
        Set(value As Boolean)
            ' Each setter returns early on an equal value, so Changed is raised only when
            ' something actually changes.
            If lAllowComma = value Then Return
            lAllowComma = value
            OnChanged(New ObjectChangedEventArgs(Me, NameOf(AllowComma)))
        End Set
    End Property
    ''' <summary>
    ''' UpdateFormats falls back to this when the current precision is not valid for the units type:
    ''' 2 for ft_in, 1 for the rest.
    ''' </summary>
    Public ReadOnly Property DefaultPrecision As Integer
        Get
            Select Case lUnitsType
                Case UnitsTypeEnum.ft_in
                    Return 2
                Case Else
                    Return 1
            End Select
        End Get
    End Property
    Public ReadOnly Property Format As String
        Get
            Return lFormat
        End Get
    End Property
    Public Property FormatType As FormatTypeEnum
        Get
            Return lFormatType
        End Get
        Set(value As FormatTypeEnum)
            If lFormatType = value Then Return
            lFormatType = value
            OnChanged(New ObjectChangedEventArgs(Me, NameOf(FormatType)))
        End Set
    End Property
    Public Property Precision As Integer
        Get
            Return lPrecision
        End Get
        Set(value As Integer)
            If lPrecision = value Then Return
            ' A value outside the current type's list is ignored with no event; for example, 3
            ' under in_frac (list 0, 2, 4, 8…) leaves the precision as it was.
            If Not lValidPrecisions(lUnitsType).Contains(value) Then Return
            lPrecision = value
            OnChanged(New ObjectChangedEventArgs(Me, NameOf(Precision)))
        End Set
    End Property
    Public Property ShowUnits As Boolean
        Get
            Return lShowUnits
        End Get
        Set(value As Boolean)
            If lShowUnits = value Then Return
            lShowUnits = value
            ' Feet-and-inches is only kept while units are shown, so hiding units changes the type
            ' to plain inches.
            If value = False AndAlso lUnitsType = UnitsTypeEnum.ft_in Then
                lUnitsType = UnitsTypeEnum.[in]
            End If
            OnChanged(New ObjectChangedEventArgs(Me, NameOf(ShowUnits)))
        End Set
    End Property
    Public ReadOnly Property Units As Units
        Get
            Return lUnits
        End Get
    End Property
    Public Property UnitsType As UnitsTypeEnum
        Get
            Return lUnitsType
        End Get
        Set(value As UnitsTypeEnum)
            If lUnitsType = value Then Return
            lUnitsType = value
            ' Choosing ft_in forces units on and the Decimal style, the same rule the constructor
            ' applies. The fields are written directly so that a single Changed event fires. If
            ' the old precision is invalid for the new type, UpdateFormats resets it; for example,
            ' going from in_frac with 16 to m gives 1.
            If value = UnitsTypeEnum.ft_in Then
                lShowUnits = True
                lFormatType = FormatTypeEnum.[Decimal]
            End If
            OnChanged(New ObjectChangedEventArgs(Me, NameOf(UnitsType)))
        End Set
    End Property
    ''' <summary>
    ''' The shared overload looks up any units type; the instance overload below uses the current
    ''' one.
    ''' </summary>
    Public Shared ReadOnly Property ValidPrecisions(unitsType As UnitsTypeEnum) As ReadOnlyList(Of Integer)
        Get
            Return LengthFormat.lValidPrecisions(unitsType).ReadOnlyList
        End Get
    End Property
    Public ReadOnly Property ValidPrecisions As ReadOnlyList(Of Integer)
        Get
            Return lValidPrecisions(lUnitsType).ReadOnlyList
        End Get
    End Property
    ''' <summary>
    ''' Values go through the constructor, so lUnits and lFormat are rebuilt. lAllowComma is not
    ''' passed and starts as True in the copy.
    ''' </summary>
    Public Function Clone() As LengthFormat
        Return New LengthFormat(cadPanel, Me.lUnitsType, Me.lFormatType, Me.lPrecision, Me.lShowUnits)
    End Function

    Public Function GetFormattedString(length As Double) As String
        'Check if length from cadPanel units need to be converted to lengthFormat units.
        If cadPanel.LengthUnits.ConversionConstant <> lUnits.ConversionConstant Then
            ' The length is scaled by the ratio of the panel's constant to this format's constant;
            ' with constants 1 and 1000, 2500 becomes 2.5.
            length *= cadPanel.LengthUnits.ConversionConstant / lUnits.ConversionConstant
        End If
        'Length parameter given is in the cadPanels units of length.
        'See if need to convert to this lengthFormat length units.
        If lShowUnits Then
            Return Units.GetFormattedString(length, lUnits, lFormat)
        ElseIf lFormatType = FormatTypeEnum.Auto Then
            Return Math1.Format(length)
        Else
            Return length.ToString(lFormat)
        End If
    End Function
    ''' <summary>
    ''' v is taken to be in the panel's units; when units are hidden, the work goes to the overload
    ''' that takes explicit source units.
    ''' </summary>
    Public Function GetFormattedString(v As VectorBase) As String
        'v is given in the cadPanels units.
        If lShowUnits Then
            Return Units.GetFormattedString(v, cadPanel.LengthUnits, lUnits, lFormat)
        Else
            ' Without units shown, the vector is converted into this format's units.
            Return GetFormattedString(v, cadPanel.LengthUnits)
        End If
    End Function
    Public Function GetFormattedString(v As VectorBase, inUnits As Units) As String
        If lShowUnits Then
            Return Units.GetFormattedString(v, inUnits, lUnits, lFormat)
        End If
        ' With equal constants no scaling is needed, so the whole vector is formatted at once.
        If inUnits.ConversionConstant = lUnits.ConversionConstant Then
            Return v.ToString(lFormat)
        End If
        Dim cc As Double = inUnits.ConversionConstant / lUnits.ConversionConstant
        ' Each element is scaled by cc and followed by ", ". The Substring drops the last
        ' separator, so two elements build "[a, b, " and return "[a, b]".
        Dim result As String = "["
        If lFormatType = FormatTypeEnum.Auto Then
            For i As Integer = 0 To v.RowBound
                result &= Math1.Format(cc * v(i)) & ", "
            Next
        Else
            For i As Integer = 0 To v.RowBound
                result &= (cc * v(i)).ToString(lFormat) & ", "
            Next
        End If
        Return result.Substring(0, result.Length - 2) & "]"
    End Function
    ''' <summary>
    ''' Copies the fields directly, including the derived lUnits and lFormat. OnChanged then
    ''' rebuilds them and raises one Changed with no property name. cadPanel and lAllowComma are
    ''' left unchanged.
    ''' </summary>
    Public Shared Sub Match(source As LengthFormat, destination As LengthFormat)
        'Note: Does not match addInUnits.
        'Match all but cadPanel.
        destination.lUnits = source.lUnits
        destination.lUnitsType = source.lUnitsType
        destination.lFormat = source.lFormat
        destination.lFormatType = source.lFormatType
        destination.lPrecision = source.lPrecision
        destination.lShowUnits = source.lShowUnits
        destination.OnChanged(New ObjectChangedEventArgs(destination))
    End Sub

    Public Sub New(cp As CadPanel, unitsType As UnitsTypeEnum, formatType As FormatTypeEnum,
                   precision As Integer, showUnits As Boolean)
        cadPanel = cp
        ' The shared precision table is built only on the first construction.
        If lValidPrecisions Is Nothing Then
            lValidPrecisions = New Dictionary(Of UnitsTypeEnum, List(Of Integer))
            Dim fraction As New List(Of Integer)({0, 2, 4, 8, 16, 32, 64})
            lValidPrecisions.Add(UnitsTypeEnum.ft_in, fraction)
            lValidPrecisions.Add(UnitsTypeEnum.in_frac, fraction)
            Dim number As New List(Of Integer)({0, 1, 2, 3, 4, 5, 6, 7, 8, 9, 10})
            lValidPrecisions.Add(UnitsTypeEnum.ft, number)
            lValidPrecisions.Add(UnitsTypeEnum.[in], number)
            lValidPrecisions.Add(UnitsTypeEnum.m, number)
            lValidPrecisions.Add(UnitsTypeEnum.mm, number)
        End If

        lUnitsType = unitsType
        lFormatType = formatType
        lPrecision = precision
        ' For ft_in, the showUnits and formatType arguments are overridden. No Changed event is
        ' raised during construction; precision is checked in UpdateFormats.
        If unitsType = UnitsTypeEnum.ft_in Then
            lShowUnits = True
            lFormatType = FormatTypeEnum.[Decimal]
        Else
            lShowUnits = showUnits
        End If
        UpdateFormats()
    End Sub

    Public Sub OnChanged(e As ObjectChangedEventArgs)
        UpdateFormats()
        RaiseEvent Changed(Me, e)
    End Sub

    Private Sub UpdateFormats()
        ' This uses the instance ValidPrecisions, keyed by the current units type.
        If Not ValidPrecisions.Contains(lPrecision) Then lPrecision = DefaultPrecision
        If lUnitsType = UnitsTypeEnum.ft_in Then
            lUnits = Units.GetUnits("in")
            ' For ft_in with precision 16, the format becomes 0'-0 0/16 followed by a double
            ' quote, with inch units.
            lFormat = "0'-0 0/" & lPrecision.ToString & Chr(34)
        ElseIf lUnitsType = UnitsTypeEnum.in_frac AndAlso lShowUnits Then
            lUnits = Units.GetUnits("in")
            lFormat = "0 0/" & lPrecision.ToString & Chr(34)
        Else
            ' in_frac without shown units becomes plain inches with a decimal or scientific
            ' format. The other types pass their enum name (m, mm, in, ft) to Units.GetUnits.
            lUnits = Units.GetUnits(If(lUnitsType = UnitsTypeEnum.in_frac, "in", lUnitsType.ToString))
            Select Case lFormatType
                Case FormatTypeEnum.Auto
                    lFormat = "auto"
                Case FormatTypeEnum.Scientific
                    ' With Scientific, precision 3 gives "0.000E00" and precision 0 gives "0E00".
                    If lPrecision = 0 Then
                        lFormat = "0"
                    Else
                        lFormat = "0." & "".PadRight(lPrecision, "0"c)
                    End If
                    lFormat &= "E00"
                Case FormatTypeEnum.[Decimal]
                    ' With Decimal, precision 2 gives "#,##0.00" when commas are allowed and
                    ' "###0.00" otherwise.
                    If lPrecision = 0 Then
                        If lAllowComma Then
                            lFormat = "#,##0"
                        Else
                            lFormat = "###0"
                        End If
                    Else
                        If lAllowComma Then
                            lFormat = "#,##0."
                        Else
                            lFormat = "###0."
                        End If
                        lFormat &= "".PadRight(lPrecision, "0"c)
                    End If
            End Select
        End If
    End Sub

End Class
