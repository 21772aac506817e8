' Holds the settings for showing an angle (a units type, a decimal precision and whether the unit
' is shown) and derives a numeric format string and a Units object from them. UpdateFormats
' recomputes both derived values. The constructor and OnChanged call it, so every property change
' and every Match leaves Format and Units in step before Changed is raised. GetFormattedString
' converts an incoming angle into the current units and renders it with or without the unit.
Imports MainClassLibrary

Public Class AngleFormat
    Implements IRaisesObjectChangedEvent

#Region "Units Enum"
    Public Enum UnitsTypeEnum As Integer
        Radians = 0
        Degrees = 1
    End Enum

#End Region

#Region "Private Data"
    ''' <summary>
    ''' Derived from lPrecision in UpdateFormats; no property sets it.
    ''' </summary>
    Private lFormat As String
    Private lPrecision As Integer
    Private lShowUnits As Boolean
    Private lUnits As Units
    Private lUnitsType As UnitsTypeEnum
#End Region

#Region "Autoproperties"
#End Region

#Region "Construction"
    Public Sub New(ByVal formatType As UnitsTypeEnum, ByVal precision As Integer, ByVal showUnits As Boolean)
        lUnitsType = formatType
        lPrecision = precision
        lShowUnits = showUnits
        UpdateFormats()
    End Sub

#End Region

#Region "Properties"
    Public ReadOnly Property Format() As String
        Get
            Return lFormat
        End Get
    End Property

    <NumericValidationAttributes(UseRangeEnum.Minimum, 0, 1, False, False, False)>
    Public Property Precision() As Integer
        Get
            Return lPrecision
        End Get
        Set
            ' An equal value returns before validation, so no event is raised. A negative value
            ' throws and leaves the old precision in place.
            If lPrecision = value Then Exit Property
            If value < 0 Then Throw New ArgumentException("Invalid precision value: " & value.ToString)
            lPrecision = value
            OnChanged(New ObjectChangedEventArgs(Me, "Precision"))
        End Set
    End Property

    Public Property ShowUnits() As Boolean
        Get
            Return lShowUnits
        End Get
        Set(value As Boolean)
            If lShowUnits = value Then Exit Property
            lShowUnits = value
            OnChanged(New ObjectChangedEventArgs(Me, "ShowUnits"))
        End Set
    End Property

    Public ReadOnly Property Units() As Units
        Get
            Return lUnits
        End Get
    End Property

    Public Property UnitsType() As UnitsTypeEnum
        Get
            Return lUnitsType
        End Get
        Set(value As UnitsTypeEnum)
            If lUnitsType = value Then Exit Property
            lUnitsType = value
            OnChanged(New ObjectChangedEventArgs(Me, "UnitsType"))
        End Set
    End Property

#End Region

#Region "Events"
    Public Event Changed As MainClassLibrary.ObjectChangedEventHandler _
        Implements MainClassLibrary.IRaisesObjectChangedEvent.Changed

    ''' <summary>
    ''' UpdateFormats runs before the event so that handlers reading Format or Units see values
    ''' matching the new settings.
    ''' </summary>
    Public Sub OnChanged(ByVal e As MainClassLibrary.ObjectChangedEventArgs)
        UpdateFormats()
        RaiseEvent Changed(Me, e)
    End Sub

#End Region

#Region "Methods"
    ''' <summary>
    ''' Builds a fresh instance from the three settings; handlers attached to Changed are not
    ''' carried over.
    ''' </summary>
    Public Function Clone() As AngleFormat
        Return New AngleFormat(lUnitsType, lPrecision, lShowUnits)
    End Function

    Public Function GetFormattedString(ByVal angle As Double, ByVal unitsIn As MainClassLibrary.Units) As String
        ' Rescales only when the constants differ, using the ratio of input to current constants:
        ' angle * in / out. With the input constant twice the current one, 1.5 becomes 3.
        If unitsIn.ConversionConstant <> lUnits.ConversionConstant Then _
            angle = angle * unitsIn.ConversionConstant / lUnits.ConversionConstant

        If lShowUnits Then
            Return MainClassLibrary.Units.GetFormattedString(angle, lUnits, lFormat)
        Else
            ' In this branch neither lFormat nor Precision is applied.
            Return MainClassLibrary.Math1.Format(angle)
        End If
    End Function

    ''' <summary>
    ''' Copies the fields directly rather than through the setters, so no per-property events fire.
    ''' Destination then recomputes its formats and raises a single Changed.
    ''' </summary>
    Public Shared Sub Match(ByVal source As AngleFormat, destination As AngleFormat)
        destination.lUnits = source.lUnits
        destination.lFormat = source.lFormat
        destination.lUnitsType = source.lUnitsType
        destination.lPrecision = source.lPrecision
        destination.lShowUnits = source.lShowUnits

        destination.OnChanged(New ObjectChangedEventArgs(destination))
    End Sub

    Private Sub UpdateFormats()
        Select Case lUnitsType
            Case UnitsTypeEnum.Degrees
                lUnits = MainClassLibrary.Units.GetUnits("°")
            Case UnitsTypeEnum.Radians
                lUnits = CadPanel.RadianUnits
        End Select

        ' Precision 0 gives "0"; precision 3 pads three zeros to give "0.000".
        If lPrecision = 0 Then
            lFormat = "0"
        Else
            lFormat = "0." & "".PadRight(lPrecision, "0"c)
        End If
    End Sub
#End Region

#Region "Functions"
#End Region

#Region "Subs"
#End Region
End Class
