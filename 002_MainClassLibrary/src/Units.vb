' Represents units of measure as atoms (one category of angle, currency, length, mass or time,
' with an exponent and an optional metric prefix) or as compounds built from other units, and uses
' them to convert, parse, simplify and format values. Each instance has a conversion constant that
' relates its values to a common base, so every conversion factor is a ratio of two constants. Two
' per-category signatures, summed exponents and multiplied constants, decide compatibility,
' compound type and equality. GetUnits caches units by their text in a shared pool, seeded on
' first use from GetUnitsList, so repeated calls with the same text return the same instance.
Imports System.Text.RegularExpressions

''' <summary>
''' Atoms come from the atom constructor and compounds from the component constructors; lIsAtom
''' tells them apart. A compound with at least one component gets AtomCategoryEnum.Compound and
''' lAtomType 0.
''' </summary>
Public Class Units
    Private lAtomCategory As AtomCategoryEnum
    ''' <summary>
    ''' Integer value of the member of the category's own enum (LengthUnitsEnum, TimeUnitsEnum and
    ''' so on); the feet and inch formatters compare it directly with LengthUnitsEnum.in and ft.
    ''' </summary>
    Private lAtomType As Integer
    Private lCompoundType As CompoundTypeEnum
    ''' <summary>
    ''' Starts as None. Atoms take it from GetUnitsConvention; compounds take it from the
    ''' constructor argument or from the first component whose convention is not None.
    ''' </summary>
    Private lConvention As ConventionEnum = ConventionEnum.None
    ''' <summary>
    ''' Direct sub-units of a compound, used to build its name; Nothing for atoms.
    ''' </summary>
    Private lComponents() As Units

    ''' <summary>
    ''' Unlike the exponent property, the conversion constant property takes into account the units prefix scalar.
    ''' </summary>
    Private lConversionConstant As Double = 1
    ''' <summary>
    ''' Per-category product of the component conversion constants, each already raised to its
    ''' exponent, with every category starting at 1. Equals compares it together with
    ''' lExponentSignature.
    ''' </summary>
    Private lConversionConstantSignature As New UnitsSignature(1)
    ''' <summary>
    ''' Exponent of the unit as a whole. For compounds, SetupCompoundUnits raises every component's
    ''' contribution to it, and ToString uses its sign to add a leading 1/.
    ''' </summary>
    Private lExponent As Double = 1
    ''' <summary>
    ''' Per-category sum of exponents, all 0 at first. Its IsEmpty flag marks a unitless value, and
    ''' its values select the CompoundType.
    ''' </summary>
    Private lExponentSignature As New UnitsSignature(0)
    ''' <summary>
    ''' Absolute value of lExponent with up to three decimals, or empty when that value is 1. It is
    ''' appended to nameBase to form nameExp.
    ''' </summary>
    Private expStr As String = ""
    Private lHasCustomName As Boolean
    ''' <summary>
    ''' When False, GetFormattedString appends the units text without a leading space. The parser
    ''' sets it to False for currency symbols, ° and the ' and " marks.
    ''' </summary>
    Private lInsertSpace As Boolean = True
    Private lIsAtom As Boolean
    ''' <summary>
    ''' nameBase is the unit text without its exponent digits. nameExp is nameBase followed by
    ''' expStr, and it is what ToString shows.
    ''' </summary>
    Protected nameBase As String = ""
    Protected nameExp As String = ""
    ''' <summary>
    ''' Metric prefix multiplier of an atom, or 1 when there is none. GetUnitsRaisedToPower reads it
    ''' to rebuild the atom with the same prefix.
    ''' </summary>
    Private prefixScalar As Double = 1

#Region "Permanent Factory Units"
    ''' <summary>
    ''' Maps each currency to its conversion constant; ReadCurrencyConversion fills it on the first
    ''' currency lookup.
    ''' </summary>
    Private Shared currencyConversions As Dictionary(Of CurrencyUnitsEnum, Double)
    ''' <summary>
    ''' Hold the pooled instances returned by DegreeUnits and RadianUnits. They stay Nothing until
    ''' those properties are first read.
    ''' </summary>
    Private Shared lDegreeUnits As Units
    Private Shared lRadianUnits As Units
    ''' <summary>
    ''' Units keyed by their text after SubstituteSpecialString, so "deg" and "°" share the key "°".
    ''' InitUnitsPool seeds it and both GetUnits overloads add to it.
    ''' </summary>
    Private Shared unitsPool As Dictionary(Of String, Units)
#End Region

    ''' <summary>
    ''' Leaves every field at its initializer: conversion constant 1, constant signature all 1,
    ''' exponent signature all 0. GetUnitsRaisedToPower fills in the rest by hand.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Creates a base amod class.
    ''' </summary>
    ''' <param name="atomCategory">The atomCategory of amod class.</param>
    ''' <param name="atomType">The type of amod class.</param>
    ''' <param name="exponent">The exponent that amod units are to be raised to (e.g and exponent of 2 would imply in^2</param>
    ''' <param name="prefixScalar">Scalar applied *after any SI conversion
    ''' </param>
    ''' <remarks></remarks>
    Private Sub New(ByVal atomCategory As AtomCategoryEnum, ByVal atomType As Integer,
                    Optional ByVal exponent As Double = 1, Optional ByVal prefixScalar As Double = 1)
        lExponent = exponent
        lAtomCategory = atomCategory
        lAtomType = atomType

        ' The prefix is applied before the exponent. For mm2, the prefix 0.001 times the m
        ' constant 1, squared, gives 1E-06, so Convert(v, mm2, m2) is v * 1E-06.
        lConversionConstant = (prefixScalar * GetConversionConstant(atomCategory, atomType)) ^ lExponent
        ' Only this atom's category is set; the other categories keep constant 1 and exponent 0.
        ' This lets compounds multiply and add the signatures category by category.
        lConversionConstantSignature(atomCategory) = lConversionConstant
        lExponentSignature(atomCategory) = lExponent
        lCompoundType = GetUnitsType(lExponentSignature)
        lIsAtom = True
        lHasCustomName = False
        ' Must come after the assignments above, because GetUnitsConvention reads lAtomCategory
        ' and lAtomType from this instance.
        lConvention = GetUnitsConvention(Me)
        Me.prefixScalar = prefixScalar

        If prefixScalar = 1 Then
            nameBase = GetAtomString(atomCategory, atomType)
        Else
            ' A prefix is allowed only for enum value 1 in each category (m, kg, rad, Dollars,
            ' day). Any other atom given a scalar other than 1 throws.
            If atomType <> 1 Then
                Throw New Exception("Scalar must be one (1) if the units are not SI")
            End If
            ' A scalar with no prefix letter, such as the 9.80665 used inside g, is shown as that
            ' number in parentheses before the atom text, formatted with Math1.NumberFormat.
            Dim prefix As String = ConvertScalarToPrefix(prefixScalar)
            If prefix = "" Then
                nameBase = "(" & prefixScalar.ToString(Math1.NumberFormat(prefixScalar)) & GetAtomString(atomCategory, atomType) & ")"
            Else
                nameBase = prefix & GetAtomString(atomCategory, atomType)
            End If

        End If

        ' An exponent of 1, -1 or 0 shows no digits. The sign is added by ToString rather than
        ' here, so s with exponent -2 gets nameExp s2 and ToString gives 1/s2.
        If Math.Abs(lExponent) = 1 OrElse lExponent = 0 Then
            expStr = ""
        Else
            expStr = Math.Abs(lExponent).ToString("0.###")
        End If
        nameExp = nameBase & expStr
    End Sub

    ''' <summary>
    ''' Creates a compound class.
    ''' </summary>
    ''' <param name="components">Any number of base or compound classes to be combined into another compound class..</param>
    ''' <remarks></remarks>
    Private Sub New(ByVal ParamArray components As Units())
        ' lExponent stays 1 here, so the compound is the plain product of its components.
        ' SetupCompoundUnits does nothing when the array is empty.
        lComponents = components
        SetupCompoundUnits(Me)
    End Sub

    ''' <summary>
    ''' Creates a final compound class.
    ''' </summary>
    ''' <param name="exponent">The exponent that the units are to be raised to (e.g and exponent of 2 would imply in^2</param>
    ''' <param name="name">The custom name of the units.</param>
    ''' <param name="components">Any number of base or compound classes to be combined into another compound class.</param>
    ''' <remarks></remarks>
    Private Sub New(ByVal exponent As Double, ByVal name As String, ByVal convention As ConventionEnum, ByVal ParamArray components As Units())
        ' SetupCompoundUnits applies this exponent on top of any exponents the components already
        ' carry. An empty name falls back to the generated a*b/c style name.
        lExponent = exponent
        lConvention = convention
        If name <> "" Then
            nameBase = name
            lHasCustomName = True
        End If
        lComponents = components
        SetupCompoundUnits(Me)
    End Sub

    Public ReadOnly Property AtomCategory As AtomCategoryEnum
        Get
            Return lAtomCategory
        End Get
    End Property

    Public ReadOnly Property AtomType As Integer
        Get
            Return lAtomType
        End Get
    End Property

    Public ReadOnly Property CompoundType As CompoundTypeEnum
        Get
            Return lCompoundType
        End Get
    End Property

    Public ReadOnly Property Convention As ConventionEnum
        Get
            Return lConvention
        End Get
    End Property

    Public ReadOnly Property ConversionConstant As Double
        Get

            Return lConversionConstant
        End Get
    End Property

    ''' <summary>
    ''' Two units are considered the same if they are the same name and exponent.  If multiple units
    ''' exists that would be considered the same (i.e. ms & msec,), then the largest unit would not 
    ''' be considered the same as the smallest units.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Operator =(ByVal a As Units, ByVal b As Units) As Boolean
        ' Reference identity is checked first, so two Nothing operands are equal, while a single
        ' Nothing operand never equals a unit.
        If a Is b Then Return True
        If a Is Nothing Then Return False
        If b Is Nothing Then Return False

        Return a.Equals(b)

    End Operator

    Public Shared Operator <>(ByVal a As Units, ByVal b As Units) As Boolean
        Return Not (a = b)
    End Operator

    ''' <summary>
    ''' Names play no part in equality. in*in and in2 are equal because both have length exponent 2
    ''' and length constant 0.0254 squared. A String argument is looked up in the pool exactly as
    ''' given, without SubstituteSpecialString; any other argument type returns False.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing Then Return False
        Dim b As Units

        Dim objType As Type = obj.GetType

        If objType Is GetType(Units) Then
            b = CType(obj, Units)
        ElseIf objType Is GetType(String) AndAlso unitsPool.ContainsKey(CStr(obj)) Then
            b = unitsPool(CStr(obj))
        Else
            Return False
        End If

        'The least performance intensive step should be done first
        If Not lExponentSignature.Equals(b.lExponentSignature) Then Return False
        ' Units with the same dimensions but a different scale, such as ft against in, fail here.
        If Not lConversionConstantSignature.Equals(b.lConversionConstantSignature) Then Return False
        Return True
    End Function

#Region "Permanent Factory"


    ''' <summary>
    ''' Lazily resolves to the pooled ° instance. Reference comparisons against it in the conversion
    ''' code therefore match units obtained from GetUnits("deg") or GetUnits("°").
    ''' </summary>
    Public Shared ReadOnly Property DegreeUnits As Units
        Get
            If lDegreeUnits Is Nothing Then lDegreeUnits = GetUnits("°")
            Return lDegreeUnits
        End Get
    End Property


    Public ReadOnly Property Exponent As Double
        Get

            Return lExponent
        End Get
    End Property

    ''' <summary>
    ''' Same pattern for rad. Its constant of 1 is the scale that bare numbers are assumed to have
    ''' when converted to or from degrees.
    ''' </summary>
    Public Shared ReadOnly Property RadianUnits As Units
        Get
            If lRadianUnits Is Nothing Then lRadianUnits = GetUnits("rad")
            Return lRadianUnits
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for an empty string or for text that does not parse. Failures are not
    ''' cached, so the same text is parsed again on every call.
    ''' </summary>
    Public Shared Function GetUnits(ByVal unitsString As String) As Units
        If unitsString = "" Then Return Nothing
        If unitsPool Is Nothing Then InitUnitsPool()
        ' Whole-string aliases such as dollars or yen are replaced by their symbols before the
        ' pool lookup, so the symbol becomes the key.
        SubstituteSpecialString(unitsString)

        Dim returnUnits As Units = Nothing

        If unitsPool.ContainsKey(unitsString) Then
            returnUnits = unitsPool(unitsString)
        Else
            If TryParseUnitsComponents(unitsString, returnUnits) Then
                unitsPool.Add(unitsString, returnUnits)
            End If
        End If

        Return returnUnits
    End Function

    ''' <summary>
    ''' Builds the units class based on a group of sub-units.
    ''' </summary>
    ''' <param name="components"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetUnits(ByVal ParamArray components As Units()) As Units
        If unitsPool Is Nothing Then InitUnitsPool()
        ' Builds the product only to compare signatures. If a pooled unit is equal, that instance
        ' is returned instead: GetUnits(in, in) returns the in2 unit seeded from the Area list.
        Dim testUnits As New Units(components) 'Use the private constructor.  We only need some of the properties of this class.
        Dim returnUnits As Units
        ' Scans the pooled units in turn and stops at the first equal one.
        For Each u As Units In unitsPool.Values
            If u = testUnits Then
                returnUnits = u
                GoTo MyExit
            End If
        Next
        ' Only when nothing matches is the new product pooled, under its generated name such as
        ' in*s.
        unitsPool.Add(testUnits.ToString, testUnits)
        Return testUnits
MyExit:
        Return returnUnits
    End Function

#End Region

    Public ReadOnly Property InsertSpace As Boolean
        Get

            Return lInsertSpace
        End Get
    End Property

    ''' <summary>
    ''' Both branches do the same thing: a negative lExponent adds a 1/ prefix before nameExp, which
    ''' itself holds only the absolute exponent.
    ''' </summary>
    Public Overrides Function ToString() As String
        If lIsAtom Then
            If lExponent < 0 Then
                Return "1/" & nameExp
            Else
                Return nameExp
            End If
        Else
            If lExponent < 0 Then
                Return "1/" & nameExp
            Else
                Return nameExp
            End If
        End If
    End Function


#Region "Command Pattern Methods"

    ''' <summary>
    ''' A side is unitless when it is Nothing or its exponent signature is all zero, as for in/ft. A
    ''' unitless side converts to anything, so CanConvert(in, Nothing) is True. Otherwise the
    ''' exponent signatures must match, so in and ft pass while in and s do not.
    ''' </summary>
    Public Shared Function CanConvert(ByVal fromUnits As Units, ByVal toUnits As Units) As Boolean
        If fromUnits Is toUnits Then Return True
        If fromUnits IsNot Nothing AndAlso fromUnits.lExponentSignature.IsEmpty Then
            fromUnits = Nothing
        End If
        If toUnits IsNot Nothing AndAlso toUnits.lExponentSignature.IsEmpty Then
            toUnits = Nothing
        End If
        If fromUnits Is toUnits Then Return True
        If (fromUnits IsNot Nothing AndAlso toUnits Is Nothing) OrElse
                (fromUnits Is Nothing AndAlso toUnits IsNot Nothing) Then
            Return True
        End If
        Return fromUnits.lExponentSignature.Equals(toUnits.lExponentSignature)
    End Function

    ''' <summary>
    ''' Like CanConvert, except a unitless side matches only angle units. The match is against the
    ''' lDegreeUnits and lRadianUnits fields rather than the properties, so it succeeds only for
    ''' those exact instances, and only after DegreeUnits or RadianUnits has been read.
    ''' </summary>
    Public Shared Function CanConvertStrict(ByVal fromUnits As Units, ByVal toUnits As Units) As Boolean
        If fromUnits Is toUnits Then Return True

        If fromUnits IsNot Nothing AndAlso fromUnits.lExponentSignature.IsEmpty Then fromUnits = Nothing
        If toUnits IsNot Nothing AndAlso toUnits.lExponentSignature.IsEmpty Then toUnits = Nothing

        If fromUnits Is toUnits Then Return True
        If toUnits Is Nothing AndAlso fromUnits IsNot Nothing Then
            If fromUnits Is lRadianUnits OrElse fromUnits Is lDegreeUnits Then
                Return True
            Else
                Return False
            End If
        ElseIf fromUnits Is Nothing AndAlso toUnits IsNot Nothing Then
            If toUnits Is lRadianUnits OrElse toUnits Is lDegreeUnits Then
                Return True
            Else
                Return False
            End If
        Else


            Return fromUnits.lExponentSignature.Equals(toUnits.lExponentSignature)
        End If

    End Function

    ''' <summary>
    ''' Multiplies two units and simplifies the product. conversionFactor is what a value in u0*u1
    ''' is multiplied by to express it in returnUnits. For lbs and a 1/ft unit, the product lbs/ft
    ''' is not pooled, so the English default plf is returned with a factor of 1. If either side is
    ''' Nothing, the other side is returned with factor 1.
    ''' </summary>
    Public Shared Sub Combine(ByVal u0 As Units, ByVal u1 As Units, ByRef returnUnits As Units, ByRef conversionFactor As Double)
        If u0 Is Nothing Then
            returnUnits = u1
            conversionFactor = 1
            Exit Sub
        ElseIf u1 Is Nothing Then
            returnUnits = u0
            conversionFactor = 1
            Exit Sub
        End If

        Dim compoundUnits As Units = New Units(u0, u1)
        GetSimplifiedUnits(compoundUnits, returnUnits, conversionFactor)


    End Sub


    ''' <summary>
    ''' Scales the array in place. For incompatible units, GetConversionConstant throws before any
    ''' element changes.
    ''' </summary>
    Public Shared Sub Convert(ByVal values() As Double, ByVal fromUnits As Units, ByVal toUnits As Units)
        Dim conversionConstant As Double = GetConversionConstant(fromUnits, toUnits)
        For i As Integer = 0 To values.Length - 1
            values(i) *= conversionConstant
        Next
    End Sub

    ''' <summary>
    ''' Same in-place scaling for the vector elements 0 to RowBound.
    ''' </summary>
    Public Shared Sub Convert(ByVal v As VectorBase, ByVal fromUnits As Units, ByVal toUnits As Units)
        Dim conversionConstant As Double = GetConversionConstant(fromUnits, toUnits)
        For i As Integer = 0 To v.RowBound
            v(i) *= conversionConstant
        Next
    End Sub

    ''' <summary>
    ''' Resolves both strings through the pool. Text that fails to parse becomes Nothing and is then
    ''' treated as unitless by the conversion.
    ''' </summary>
    Public Shared Function Convert(ByVal value As Double, ByVal fromUnits As String, ByVal toUnits As String) As Double

        Dim fromUnitsObj As Units = GetUnits(fromUnits)
        Dim toUnitsObj As Units = GetUnits(toUnits)

        Return Convert(value, fromUnitsObj, toUnitsObj)

    End Function

    Public Shared Function Convert(ByVal value As Double, ByVal fromUnits As Units, ByVal toUnits As Units) As Double
        Return value * GetConversionConstant(fromUnits, toUnits)
    End Function

    ''' <summary>
    ''' Multiplies by the source constant to reach the base and divides by the target's: 180 deg
    ''' gives 180 * (pi/180) / 1 = pi rad. A None member maps to 0, so converting from None yields
    ''' 0, and converting to None divides by zero, which under Double rules gives Infinity or NaN
    ''' rather than an exception.
    ''' </summary>
    Public Shared Function Convert(ByVal value As Double, ByVal fromUnits As AngleUnitsEnum, ByVal toUnits As AngleUnitsEnum) As Double
        Dim fromConversion As Double = GetConversionConstant(fromUnits)
        Dim toConversion As Double = GetConversionConstant(toUnits)
        Return value * fromConversion / toConversion
    End Function

    ''' <summary>
    ''' Same ratio using the embedded currency table. None maps to 0 as above, and a currency
    ''' missing from the table makes the dictionary lookup throw.
    ''' </summary>
    Public Shared Function Convert(ByVal value As Double, ByVal fromUnits As CurrencyUnitsEnum, ByVal toUnits As CurrencyUnitsEnum) As Double
        Dim fromConversion As Double = GetConversionConstant(fromUnits)
        Dim toConversion As Double = GetConversionConstant(toUnits)
        Return value * fromConversion / toConversion
    End Function

    ''' <summary>
    ''' Example: 12 in to ft is 12 * 0.0254 / 0.3048 = 1.
    ''' </summary>
    Public Shared Function Convert(ByVal value As Double, ByVal fromUnits As LengthUnitsEnum, ByVal toUnits As LengthUnitsEnum) As Double
        Dim fromConversion As Double = GetConversionConstant(fromUnits)
        Dim toConversion As Double = GetConversionConstant(toUnits)
        Return value * fromConversion / toConversion
    End Function

    Public Shared Function Convert(ByVal value As Double, ByVal fromUnits As MassUnitsEnum, ByVal toUnits As MassUnitsEnum) As Double
        Dim fromConversion As Double = GetConversionConstant(fromUnits)
        Dim toConversion As Double = GetConversionConstant(toUnits)
        Return value * fromConversion / toConversion
    End Function

    ''' <summary>
    ''' Singular and plural time names share a constant, so 2 hrs to min is 2 * 3600 / 60 = 120.
    ''' </summary>
    Public Shared Function Convert(ByVal value As Double, ByVal fromUnits As TimeUnitsEnum, ByVal toUnits As TimeUnitsEnum) As Double
        Dim fromConversion As Double = GetConversionConstant(fromUnits)
        Dim toConversion As Double = GetConversionConstant(toUnits)
        Return value * fromConversion / toConversion
    End Function

#End Region

#Region "Get Conversion Constants"
    ''' <summary>
    ''' Returns the string but in the case of the currency type, it returns the
    ''' primary string such as $ instead of dollar.
    ''' </summary>
    ''' <param name="category">The atom category to get the string for.</param>
    ''' <param name="atomType">The type of atom.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetAtomString(ByVal category As AtomCategoryEnum, ByVal atomType As Integer) As String
        ' Angle and currency names are turned into symbols. Currency names are lower-cased first,
        ' so Dollars becomes dollars and then $. Length, mass and time return the enum member name
        ' as is, and Compound or None throws.
        Select Case category
            Case AtomCategoryEnum.Angle
                Dim returnStr As String = CType(atomType, AngleUnitsEnum).ToString
                SubstituteSpecialString(returnStr)
                Return returnStr

            Case AtomCategoryEnum.Currency
                Dim returnStr As String = CType(atomType, CurrencyUnitsEnum).ToString.ToLower
                SubstituteSpecialString(returnStr)
                Return returnStr
            Case AtomCategoryEnum.Length
                Return CType(atomType, LengthUnitsEnum).ToString
            Case AtomCategoryEnum.Mass
                Return CType(atomType, MassUnitsEnum).ToString
            Case AtomCategoryEnum.Time
                Return CType(atomType, TimeUnitsEnum).ToString
            Case Else
                Throw New Exception("Invalid category '" & category.ToString & "'.")
        End Select
    End Function

    ''' <summary>
    ''' The public form always checks compatibility and throws for incompatible units.
    ''' </summary>
    Public Shared Function GetConversionConstant(ByVal fromUnits As Units, ByVal toUnits As Units) As Double
        Return GetConversionConstant(fromUnits, toUnits, True)
    End Function

    ''' <summary>
    ''' Returns the factor that turns a value in fromUnits into toUnits, the ratio of their
    ''' conversion constants: in to ft gives 0.0254 / 0.3048, about 0.08333. TryConvert passes False
    ''' because it has already called CanConvert.
    ''' </summary>
    Private Shared Function GetConversionConstant(ByVal fromUnits As Units, ByVal toUnits As Units, ByVal checkIfCompatible As Boolean) As Double
        If fromUnits Is toUnits Then Return 1
        If checkIfCompatible AndAlso Not CanConvert(fromUnits, toUnits) Then
            Dim fromUnitsStr, toUnitsStr As String
            If fromUnits Is Nothing Then
                fromUnitsStr = "Nothing"
            Else
                fromUnitsStr = "'" & fromUnits.ToString & "'"
            End If
            If toUnits Is Nothing Then
                toUnitsStr = "Nothing"
            Else
                toUnitsStr = "'" & toUnits.ToString & "'"
            End If
            Throw New Exception("Incompatible units: from " & fromUnitsStr & " to " & toUnitsStr & ".")
        End If

        ' After the check, units with an all-zero exponent signature are treated as unitless,
        ' exactly as in CanConvert.
        If fromUnits IsNot Nothing AndAlso fromUnits.lExponentSignature.IsEmpty Then fromUnits = Nothing
        If toUnits IsNot Nothing AndAlso toUnits.lExponentSignature.IsEmpty Then toUnits = Nothing

        If fromUnits Is toUnits Then Return 1
        If fromUnits Is Nothing AndAlso toUnits IsNot Nothing Then
            ' A bare number converted to degrees is taken as radians, giving a factor of 1 /
            ' (pi/180), about 57.2958. Any other target takes the number unchanged with factor 1.
            If toUnits Is DegreeUnits Then
                Return RadianUnits.lConversionConstant / toUnits.lConversionConstant
            Else
                Return 1
            End If
        ElseIf toUnits Is Nothing AndAlso fromUnits IsNot Nothing Then
            ' Degrees converted to a bare number give radians, a factor of pi/180. Any other unit
            ' becomes unitless with factor 1, which drops its scale.
            If fromUnits Is DegreeUnits Then
                Return fromUnits.lConversionConstant / RadianUnits.lConversionConstant
            Else
                Return 1
            End If
        ElseIf toUnits Is Nothing AndAlso fromUnits Is Nothing Then
            Return 1
        Else
            Return fromUnits.lConversionConstant / toUnits.lConversionConstant
        End If

    End Function

    ''' <summary>
    ''' Gets the conversion constant from the atomType that would be supplied by the enumerated list.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetConversionConstant(ByVal category As AtomCategoryEnum, ByVal atomType As Integer) As Double
        ' Casts the stored integer back to the category's enum and dispatches; Compound and None
        ' throw.
        Select Case category
            Case AtomCategoryEnum.Angle
                Return GetConversionConstant(CType(atomType, AngleUnitsEnum))
            Case AtomCategoryEnum.Currency
                Return GetConversionConstant(CType(atomType, CurrencyUnitsEnum))
            Case AtomCategoryEnum.Length
                Return GetConversionConstant(CType(atomType, LengthUnitsEnum))
            Case AtomCategoryEnum.Mass
                Return GetConversionConstant(CType(atomType, MassUnitsEnum))
            Case AtomCategoryEnum.Time
                Return GetConversionConstant(CType(atomType, TimeUnitsEnum))
            Case Else
                Throw New Exception("Invalid category '" & category.ToString & "'.")
        End Select
    End Function

    ''' <summary>
    ''' Radians are the angle base. Unlisted members give 0.
    ''' </summary>
    Public Shared Function GetConversionConstant(ByVal atomType As AngleUnitsEnum) As Double

        Select Case atomType
            Case AngleUnitsEnum.deg
                Return Math.PI / 180

            Case AngleUnitsEnum.rad
                Return 1
            Case Else
                Return 0
        End Select

    End Function

    ''' <summary>
    ''' The currency table is loaded on the first call. None returns 0 before the lookup.
    ''' </summary>
    Public Shared Function GetConversionConstant(ByVal atomType As CurrencyUnitsEnum) As Double
        If currencyConversions Is Nothing Then ReadCurrencyConversion()
        If atomType = CurrencyUnitsEnum.None Then Return 0
        Return currencyConversions(atomType)
    End Function

    ''' <summary>
    ''' Metres are the length base, so these values are metres per unit. None and unlisted values
    ''' give 0.
    ''' </summary>
    Public Shared Function GetConversionConstant(ByVal atomType As LengthUnitsEnum) As Double

        Select Case atomType
            Case LengthUnitsEnum.m
                Return 1
            Case LengthUnitsEnum.[in]
                Return 0.0254
            Case LengthUnitsEnum.ft
                Return 0.3048
            Case LengthUnitsEnum.yd
                Return 0.9144
            Case LengthUnitsEnum.mi
                Return 1609.344
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' kg maps to 0.001, so every unit built on it carries that factor: N has constant 0.001 and kN
    ''' has 1. Only ratios matter, so Convert(1, kN, N) still gives 1 / 0.001 = 1000.
    ''' </summary>
    Public Shared Function GetConversionConstant(ByVal atomType As MassUnitsEnum) As Double

        Select Case atomType
            Case MassUnitsEnum.kg
                Return 1 / 1000
            Case Else
                Return 0
        End Select

    End Function

    ''' <summary>
    ''' Seconds are the base. The derived values are hr 3600, day 86400, wk 604800, wday 28800 (8
    ''' hours), wwk 144000 (40 hours) and yr 31622400 (366 days).
    ''' </summary>
    Public Shared Function GetConversionConstant(ByVal atomType As TimeUnitsEnum) As Double

        Select Case atomType
            Case TimeUnitsEnum.s, TimeUnitsEnum.sec
                Return 1
            Case TimeUnitsEnum.ms
                Return 1 / 1000
            Case TimeUnitsEnum.min
                Return 60
            Case TimeUnitsEnum.hr, TimeUnitsEnum.hrs
                Return 60 * 60
            Case TimeUnitsEnum.day, TimeUnitsEnum.days
                Return 24 * 60 * 60
            Case TimeUnitsEnum.wk, TimeUnitsEnum.wks
                Return 168 * 60 * 60
            Case TimeUnitsEnum.wday, TimeUnitsEnum.wdays
                Return 8 * 60 * 60
            Case TimeUnitsEnum.wwk, TimeUnitsEnum.wwks
                Return 40 * 60 * 60
            Case TimeUnitsEnum.yr, TimeUnitsEnum.yrs
                Return 366 * 24 * 60 * 60
            Case Else
                Return 0

        End Select

    End Function

#End Region

    ''' <summary>
    ''' Angle, currency and time defaults ignore the convention. Other compound types need SI or
    ''' English, and return Nothing for convention None or for types not listed, including None and
    ''' Other. The chosen string goes through GetUnits, so the pooled instance is returned. In SI,
    ''' Acceleration defaults to g, which parses as an acceleration, not a mass.
    ''' </summary>
    Public Shared Function GetDefaultUnits(ByVal compoundType As CompoundTypeEnum, ByVal convention As ConventionEnum) As Units
        Dim unitsString As String = ""
        Select Case compoundType
            Case CompoundTypeEnum.Angle
                unitsString = "rad"
            Case CompoundTypeEnum.Currency
                unitsString = "$"
            Case CompoundTypeEnum.Time
                unitsString = "s"
            Case Else
                If convention = ConventionEnum.StandardInternational Then
                    Select Case compoundType
                        Case CompoundTypeEnum.Acceleration
                            unitsString = "g"
                        Case CompoundTypeEnum.Area
                            unitsString = "m2"
                        Case CompoundTypeEnum.Density
                            unitsString = "kg/m3"
                        Case CompoundTypeEnum.Force
                            unitsString = "N"
                        Case CompoundTypeEnum.ForcePerLength
                            unitsString = "N/m"
                        Case CompoundTypeEnum.Length
                            unitsString = "m"
                        Case CompoundTypeEnum.Mass
                            unitsString = "kg"
                        Case CompoundTypeEnum.Moment
                            unitsString = "N*m"
                        Case CompoundTypeEnum.Pressure
                            unitsString = "kPa"
                        Case CompoundTypeEnum.Velocity
                            unitsString = "m/s"
                        Case CompoundTypeEnum.Volume
                            unitsString = "m3"
                        Case CompoundTypeEnum.WeightDensity
                            unitsString = "N/m3"
                        Case Else
                            Return Nothing
                    End Select
                ElseIf convention = ConventionEnum.English Then
                    Select Case compoundType
                        Case CompoundTypeEnum.Acceleration
                            unitsString = "in/s2"
                        Case CompoundTypeEnum.Area
                            unitsString = "in2"
                        Case CompoundTypeEnum.Density
                            unitsString = "lb*s2/in4"
                        Case CompoundTypeEnum.Force
                            unitsString = "lbs"
                        Case CompoundTypeEnum.ForcePerLength
                            unitsString = "plf"
                        Case CompoundTypeEnum.Length
                            unitsString = "in"
                        Case CompoundTypeEnum.Mass
                            unitsString = "lbs*s2/in"
                        Case CompoundTypeEnum.Moment
                            unitsString = "kip*in"
                        Case CompoundTypeEnum.Pressure
                            unitsString = "ksi"
                        Case CompoundTypeEnum.Velocity
                            unitsString = "in/s"
                        Case CompoundTypeEnum.Volume
                            unitsString = "in3"
                        Case CompoundTypeEnum.WeightDensity
                            unitsString = "pcf"
                        Case Else
                            Return Nothing

                    End Select
                Else
                    Return Nothing
                End If

        End Select
        Return GetUnits(unitsString)
    End Function

    ''' <summary>
    ''' Creates a formatted string of a value using current units.
    ''' </summary>
    ''' <param name="value">The decimal value to be format is decimal format.</param>
    ''' <param name="unitsString">Supports base units (eg m, cm, mm, in, ft, n,..)</param>
    ''' <param name="format">The decimal format or any of the formats listed below. Feet and Inch formats support
    ''' metric but not Standard-International.  The English-Inch-Feet-Fractions format can not
    ''' support units conversion.
    ''' '\'-0 0/*"     : 123.4567 ft-in = 1'-4 1/2"
    ''' 0 0/*"        : 123.4567 in-fsn = 1 4 1/2"
    ''' </param>
    ''' <returns>Returns the formatted string of a value without units.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetFormattedString(ByVal value As Double, ByVal unitsString As String, ByVal format As String) As String
        ' Uses the same units on both sides, so the value is formatted but never converted.
        Return GetFormattedString(value, GetUnits(unitsString), GetUnits(unitsString), format)
    End Function

    ''' <summary>
    ''' Gets a formatted string with the supplied units (but not converted).
    ''' </summary>
    ''' <param name="value">The decimal value to be formated in decimal format.</param>
    ''' <param name="units">The units to be converted to (don't convert any non)</param>
    ''' <param name="format">The decimal format or any of the formats listed below. Feet and Inch formats support
    ''' metric but not Standard-International.  The English-Inch-Feet-Fractions format can not
    ''' support units conversion.
    ''' '\'-0 0/*"     : 123.4567 ft-in = 1'-4 1/2"
    ''' 0 0/*"        : 123.4567 in-fsn = 1 4 1/2"
    ''' </param>
    ''' <returns>Returns the formatted string of a value with units.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetFormattedString(ByVal value As Double, ByVal units As Units, ByVal format As String) As String
        Return GetFormattedString(value, units, units, format)
    End Function

    ''' <summary>
    ''' Gets the formatted string with sensitivity to conversion (can not convert types).
    ''' </summary>
    ''' <param name="value">The decimal value to be formated in decimal format.</param>
    ''' <param name="fromUnits">The base units that will be converted from.</param>
    ''' <param name="toUnits">The units that will be converted to.</param>
    ''' <param name="format">The decimal format or any of the formats listed below. Feet and Inch formats support
    ''' metric but not Standard-International.  The English-Inch-Feet-Fractions format can not
    ''' support units conversion.
    ''' '\'-0 0/*"     : 123.4567 ft-in = 1'-4 1/2"
    ''' 0 0/*"        : 123.4567 in-fsn = 1 4 1/2"
    ''' </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetFormattedString(ByVal value As Double, ByVal fromUnits As Units, ByVal toUnits As Units, ByVal format As String) As String
        Return GetFormattedString(value, fromUnits, toUnits, format, False)

    End Function

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="value">The value that needs to be converted.</param>
    ''' <param name="fromUnitsString">The units currently have as saved in the database file (English or SI)</param>
    ''' <param name="toUnitsString">The units that is to be displayed (English or SI).  To convert to English, 
    ''' use a 2 letter unit string (mi, rd, yd, in).  To convert to SI-Standard, use a 1 letter unit 
    ''' string (m, cm, mm, N, hr).
    ''' </param>
    ''' <param name="format">The format of the string.  Compound formats end in a '*' with at a minimum the base format first.  ( '\'-0 0/*"  or '\'-0 0/8"  or "0 0/*" )</param>
    ''' <returns>Returns a formated string of the desired units.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetFormattedStringConv(ByVal value As Double, ByVal fromUnitsString As String, ByVal toUnitsString As String, ByVal format As String) As String
        ' Unlike the other string overload, the two unit strings are resolved separately, so the
        ' value is converted.
        Return GetFormattedString(value, GetUnits(fromUnitsString), GetUnits(toUnitsString), format, False)
    End Function

    ''' <summary>
    ''' Gets the formatted string without using any caret symbols (power units other than 1 are not supported).
    ''' </summary>
    ''' <param name="value">The decimal value to be formated in decimal format.</param>
    ''' <param name="fromUnits">The base units that will be converted from.</param>
    ''' <param name="toUnits">The units that will be converted to.</param>
    ''' <param name="format">The decimal format or any of the formats listed below. Feet and Inch formats support
    ''' metric but not Standard-International.  The English-Inch-Feet-Fractions format can not
    ''' support units conversion.
    ''' '\'-0 0/*"     : 123.4567 ft-in = 1'-4 1/2"
    ''' 0 0/*"        : 123.4567 in-fsn = 1 4 1/2"
    ''' </param>
    ''' <param name="suppressUnitsString">Suppresses the addition of the units string to the end of the returned string.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetFormattedString(ByVal value As Double, ByVal fromUnits As Units, ByVal toUnits As Units, ByVal format As String,
                                              ByVal suppressUnitsString As Boolean) As String
        ' With no source units only the number is formatted. "auto" asks Math1.NumberFormat for a
        ' format, and no units text is appended.
        If fromUnits Is Nothing Then
            If format = "auto" Then format = Math1.NumberFormat(value)
            Return value.ToString(format)
        End If
        ' Like treats the asterisk as a wildcard, so any denominator text between the slash and
        ' the closing quote matches, as in 0'-0 0/16". This branch runs only when the target is in
        ' or ft, or when there is no target and the source is in or ft, judged by lAtomType alone.
        If format Like "0'-0 0/*""" Then
            If toUnits Is Nothing AndAlso (fromUnits.lAtomType = LengthUnitsEnum.[in] OrElse fromUnits.lAtomType = LengthUnitsEnum.ft) OrElse
                    toUnits IsNot Nothing AndAlso (toUnits.lAtomType = LengthUnitsEnum.[in] OrElse toUnits.lAtomType = LengthUnitsEnum.ft) Then
                Dim returnStr As String = ""
                ' The sign is set aside and the magnitude is formatted, so -16.5 in becomes -1'-4
                ' 1/2". Zero has sign 0 and gets no minus.
                Dim signFactor As Integer = Math.Sign(value)
                value = Math.Abs(value)
                ' Scans back from the end for the slash. The denominator is the text between it
                ' and the final quote, and CInt throws when that text is not a number.
                Dim denomPosn As Integer = format.Length - 1
                Do While format(denomPosn) <> "/"
                    denomPosn -= 1
                Loop

                Dim denom As Integer = CInt(format.Substring(denomPosn + 1, format.Length - denomPosn - 2))
                ' The value is read as inches when fromUnits is in, and as feet otherwise; no
                ' other conversion happens in this branch.
                If fromUnits.lAtomType = LengthUnitsEnum.[in] Then
                    value /= 12
                End If
                Dim feet As Integer = CInt(Math.Floor(value))
                ' Worked example with denominator 16 and 16.5 in: 16.5 / 12 = 1.375 gives 1 foot;
                ' 0.375 * 12 = 4.5 gives 4 inches; the remaining 0.5 * 16 = 8 sixteenths reduces
                ' to 1/2; the output is 1'-4 1/2".
                value = (value - feet) * 12
                Dim inches As Integer = CInt(Math.Floor(value))
                Dim numer As Integer
                'calculates the remaining number of inches from the fractional part
                If denom = 0 Then
                    ' A zero denominator drops the fraction. CInt rounds the leftover to the
                    ' nearest whole inch, with halves going to the even result, so 0.5 adds
                    ' nothing and 0.6 adds one.
                    inches += CInt(value - inches)
                Else
                    ' Math.Round also rounds halves to even, so half of one sixteenth rounds down
                    ' to 0.
                    numer = CInt(Math.Round((value - inches) * denom))
                    ' A fraction that rounds up to a whole inch, such as 0.99 with 16 giving
                    ' 16/16, is carried into the inches.
                    If numer = denom Then
                        numer = 0
                        inches += 1
                    Else
                        ' Halves both terms while both are even, so 8/16 becomes 1/2. A zero
                        ' numerator also halves the denominator until it is odd, which has no
                        ' effect because a zero numerator prints no fraction.
                        Do While numer Mod 2 = 0 AndAlso denom Mod 2 = 0
                            numer = CInt(numer / 2)
                            denom = CInt(denom / 2)
                        Loop
                    End If
                End If
                If inches = 12 Then 'This serves to catch inches that round up.
                    feet += 1
                    inches = 0
                End If

                ' Feet are omitted when zero, and a bare fraction is shown only when feet and
                ' inches are both zero. So 0.5 in prints 1/2", while 12.5 in prints 1'-0 1/2".
                If feet <> 0 Then
                    returnStr &= feet.ToString & "'-"
                End If
                If numer = 0 Then
                    returnStr &= inches.ToString & """"
                ElseIf inches = 0 AndAlso feet = 0 Then
                    returnStr &= numer.ToString & "/" & denom.ToString & """"
                Else
                    returnStr &= inches.ToString & " " & numer.ToString & "/" & denom.ToString & """"
                End If
                If signFactor = -1 Then
                    returnStr = "-" & returnStr
                End If
                Return returnStr
            End If
        End If
        ' Inch-only fractional format, used only when the target is in, or when there is no target
        ' and the source is in. The value is treated as inches as given.
        If format Like "0 0/*""" Then
            If toUnits Is Nothing AndAlso fromUnits.lAtomType = LengthUnitsEnum.[in] OrElse
                    toUnits IsNot Nothing AndAlso toUnits.lAtomType = LengthUnitsEnum.[in] Then
                Dim returnStr As String = ""
                Dim signFactor As Integer = Math.Sign(value)
                value = Math.Abs(value)
                Dim denomPosn As Integer = format.Length - 1
                Do While format(denomPosn) <> "/"
                    denomPosn -= 1
                Loop

                Dim denom As Integer = CInt(format.Substring(denomPosn + 1, format.Length - denomPosn - 2))
                ' Example with 0 0/8": 4.5 gives 4 inches plus 0.5 * 8 = 4 eighths, reduced to
                ' 1/2, so 4 1/2". 0.25 gives 1/4" because zero whole inches are dropped.
                Dim inches As Integer = CInt(Math.Floor(value))
                Dim numer As Integer
                'calculates the remaining number of inches from the fractional part
                If denom = 0 Then
                    inches += CInt(value - inches)
                Else
                    numer = CInt(Math.Round((value - inches) * denom))
                    If numer = denom Then
                        numer = 0
                        inches += 1
                    Else
                        Do While numer Mod 2 = 0 AndAlso denom Mod 2 = 0
                            numer = CInt(numer / 2)
                            denom = CInt(denom / 2)
                        Loop
                    End If
                End If

                If numer = 0 Then
                    returnStr &= inches.ToString & """"
                ElseIf inches = 0 Then
                    returnStr &= numer.ToString & "/" & denom.ToString & """"
                Else
                    returnStr &= inches.ToString & " " & numer.ToString & "/" & denom.ToString & """"
                End If
                If signFactor = -1 Then
                    returnStr = "-" & returnStr
                End If
                Return returnStr
            End If
        End If

        ' Conversion is skipped when toUnits is Nothing or the very same instance; otherwise
        ' Convert throws for incompatible units.
        If toUnits IsNot Nothing AndAlso toUnits IsNot fromUnits Then
            value = Convert(value, fromUnits, toUnits)
        End If

        ' "auto" is resolved after conversion, so the format suits the converted magnitude.
        If format = "auto" Then format = Math1.NumberFormat(value)

        Dim returnStr1 As String = value.ToString(format)
        ' Without a target, the source units are displayed.
        If toUnits Is Nothing Then toUnits = fromUnits
        ' Currency symbols go before the number, so dollars with format 0.00 give $12.50, and the
        ' suppress flag has no effect for them. Other units follow the number, separated by a
        ' space unless InsertSpace is False, as in 45°.
        If toUnits.CompoundType = CompoundTypeEnum.Currency Then
            returnStr1 = toUnits.ToString & returnStr1
        Else
            If Not suppressUnitsString Then
                If toUnits.InsertSpace Then
                    returnStr1 &= " " & toUnits.ToString
                Else
                    returnStr1 &= toUnits.ToString
                End If
            End If
        End If
        Return returnStr1
    End Function

    ''' <summary>
    ''' The vector formats itself with the given units on both sides.
    ''' </summary>
    Public Shared Function GetFormattedString(ByVal value As VectorBase, ByVal units As Units, ByVal format As String) As String
        Return value.ToString(format, units, units)
    End Function

    Public Shared Function GetFormattedString(ByVal value As VectorBase, ByVal fromUnits As Units, ByVal toUnits As Units, ByVal format As String) As String
        Return value.ToString(format, fromUnits, toUnits)
    End Function

    Public Shared Function GetFormattedString(ByVal value As VectorBase, ByVal unitsString As String, ByVal format As String) As String
        Return GetFormattedString(value, GetUnits(unitsString), GetUnits(unitsString), format)
    End Function

    ''' <summary>
    ''' Inserts a caret before each digit and decimal point, one character at a time, so kg/m3
    ''' becomes kg/m^3 and (in/s)2 becomes (in/s)^2. A unit whose text is deg returns ° directly.
    ''' </summary>
    Public Shared Function GetUnitsStringWithCarets(ByVal u As Units) As String
        If u.ToString = "deg" Then Return "°"


        Dim subScriptable As String = ".0123456789"
        Dim returnStr As String = ""
        Dim c As Char
        Dim i As Integer
        Dim uStr As String = u.ToString
        For i = 0 To uStr.Length - 1
            c = uStr(i)
            If subScriptable.Contains(c) Then
                returnStr &= "^" & c
            Else
                returnStr &= c
            End If
        Next
        Return returnStr
    End Function

    ''' <summary>
    ''' Gets a new set of units will all unique components and simpler conversion constant.  The conversion constant
    ''' is then the constant that should be applied to the value of supplied units (u) to convert it to the simplified (returnUnits)
    ''' version.
    ''' </summary>
    ''' <param name="u">The units to be algorithmically simplified.</param>
    ''' <param name="returnUnits">The units that have been simplified.</param>
    ''' <param name="conversionFactor">The conversion factor from supplied units (u) to the simplified version (returnUnits).</param>
    ''' <remarks>If the supplied units are derived (i.e. currency per time), the units are where all units of the same atomType are combined 
    ''' at the minimum number of dimensional units.</remarks>
    Public Shared Sub GetSimplifiedUnits(ByVal u As Units, ByRef returnUnits As Units, ByRef conversionFactor As Double)
        ' An atom is already simple and is returned as is; Convert on the same instance then gives
        ' factor 1.
        If u.lIsAtom Then
            returnUnits = u
        ElseIf u.CompoundType = CompoundTypeEnum.Other Then
            Dim convention As ConventionEnum = u.lConvention
            Dim simpleUnitsList As New List(Of Units)
            Dim exponent As Double
            Dim newUnitComponent As Units = Nothing
            Dim newUnitsExponentSignature As New Dictionary(Of AtomCategoryEnum, Double)
            ' Exponents within 1E-12 of zero count as absent.
            For Each category As AtomCategoryEnum In UnitsSignature.Keys
                exponent = u.lExponentSignature(category)
                If Math.Abs(exponent) > 0.000000000001 Then
                    If Not newUnitsExponentSignature.ContainsKey(category) Then
                        newUnitsExponentSignature.Add(category, 0)
                    End If
                    newUnitsExponentSignature(category) += exponent
                End If
            Next

            'Force mass into the lbs unit
            If convention = ConventionEnum.English AndAlso newUnitsExponentSignature.ContainsKey(AtomCategoryEnum.Mass) Then
                ' In English units mass is expressed through lbs, which carries mass 1, length 1
                ' and time -2. The lbs power that matches the mass exponent is taken and its
                ' signature subtracted. So lbs/s (mass 1, length 1, time -3) leaves only time -1
                ' and becomes lbs with sec to the -1, named lbs/sec.
                Dim smass As Double = newUnitsExponentSignature(AtomCategoryEnum.Mass)
                Dim uMass As Units

                ' Powers other than 1 and -1 are built as strings such as lbs2 or 1/lbs2 and
                ' parsed through GetUnits.
                Select Case smass
                    Case 1
                        uMass = GetUnits("lbs")
                    Case -1
                        uMass = GetUnits("1/lbs")
                    Case Is > 0
                        uMass = GetUnits("lbs" & smass.ToString)
                    Case Else
                        uMass = GetUnits("1/lbs" & Math.Abs(smass).ToString)
                End Select
                For Each category As AtomCategoryEnum In UnitsSignature.Keys
                    exponent = uMass.lExponentSignature(category)
                    If Math.Abs(exponent) > 0.000000000001 Then
                        If Not newUnitsExponentSignature.ContainsKey(category) Then
                            newUnitsExponentSignature.Add(category, 0)
                        End If
                        newUnitsExponentSignature(category) -= exponent
                        ' Categories that reach exactly zero are removed, so the base-atom loop
                        ' below skips them.
                        If newUnitsExponentSignature(category) = 0 Then newUnitsExponentSignature.Remove(category)
                    End If
                Next
                simpleUnitsList.Add(uMass, False)
            End If

            ' The base atoms are rad, Dollars, in or m by convention, kg, and sec, each raised to
            ' the remaining exponent. English mass must already be gone after the lbs step;
            ' otherwise the Mass case throws.
            For Each category As AtomCategoryEnum In UnitsSignature.Keys
                If newUnitsExponentSignature.ContainsKey(category) Then
                    exponent = newUnitsExponentSignature(category)
                Else
                    exponent = 0
                End If
                If Math.Abs(exponent) > 0.000000000001 Then
                    Select Case category
                        Case AtomCategoryEnum.Angle
                            newUnitComponent = New Units(category, AngleUnitsEnum.rad, exponent)
                        Case AtomCategoryEnum.Currency
                            newUnitComponent = New Units(category, CurrencyUnitsEnum.Dollars, exponent)
                        Case AtomCategoryEnum.Length
                            If convention = ConventionEnum.English Then
                                newUnitComponent = New Units(category, LengthUnitsEnum.[in], exponent)
                            Else
                                newUnitComponent = New Units(category, LengthUnitsEnum.m, exponent)
                            End If

                        Case AtomCategoryEnum.Mass
                            If convention = ConventionEnum.English Then
                                Throw New Exception("Should be zero exponent.")
                            Else
                                newUnitComponent = New Units(category, MassUnitsEnum.kg, exponent)
                            End If

                        Case AtomCategoryEnum.Time
                            newUnitComponent = New Units(category, TimeUnitsEnum.sec, exponent)
                    End Select
                    simpleUnitsList.Add(newUnitComponent, False)
                End If
            Next
            ' No remaining atoms gives Nothing, one gives that atom, and several give their
            ' product.
            If simpleUnitsList.Count = 0 Then
                returnUnits = Nothing
            ElseIf simpleUnitsList.Count = 1 Then
                returnUnits = simpleUnitsList(0)
            Else
                returnUnits = New Units(simpleUnitsList.ToArray)
            End If
        Else
            ' A named compound type keeps the original units if its text is pooled, and otherwise
            ' switches to the convention's default. in/ft has type None, is not pooled and has no
            ' default, so it becomes Nothing.
            If unitsPool.ContainsKey(u.ToString) Then
                returnUnits = u
            Else
                returnUnits = GetDefaultUnits(u.CompoundType, u.lConvention)
            End If
        End If
        ' With no result units, the factor is the source constant itself. For in/ft that is 0.0254
        ' / 0.3048, about 0.0833, which turns the value into a plain number.
        If returnUnits Is Nothing Then
            conversionFactor = u.lConversionConstant
        Else
            conversionFactor = Convert(1, u, returnUnits)
        End If

    End Sub

    ''' <summary>
    ''' Atoms are rebuilt with their exponents multiplied and the same prefix, so in2 raised to 1.5
    ''' becomes in3. Compounds are copied field by field: each constant signature entry is raised to
    ''' the power and each exponent entry is multiplied by it.
    ''' </summary>
    Public Shared Function GetUnitsRaisedToPower(ByVal u As Units, ByVal exponent As Double) As Units
        If u.lIsAtom Then
            exponent *= u.lExponent
            Return New Units(u.lAtomCategory, u.lAtomType, exponent, u.prefixScalar)
        Else
            ' The components array is shared with the source rather than rebuilt, and lInsertSpace
            ' goes back to its default of True.
            Dim returnUnits As New Units
            returnUnits.lAtomCategory = u.lAtomCategory
            returnUnits.lAtomType = u.lAtomType

            For Each category As AtomCategoryEnum In UnitsSignature.Keys
                returnUnits.lConversionConstantSignature(category) = u.lConversionConstantSignature(category) ^ exponent

            Next

            For Each category As AtomCategoryEnum In UnitsSignature.Keys
                returnUnits.lExponentSignature(category) = u.lExponentSignature(category) * exponent
            Next


            returnUnits.lCompoundType = GetUnitsType(returnUnits.lExponentSignature)
            returnUnits.lExponent = exponent * u.lExponent
            returnUnits.lConvention = u.lConvention
            returnUnits.lComponents = u.lComponents
            ' The overall constant is raised too, so it stays equal to the product of the raised
            ' signature entries.
            returnUnits.lConversionConstant = u.lConversionConstant ^ exponent
            returnUnits.lHasCustomName = u.lHasCustomName

            If returnUnits.lHasCustomName Then
                'this isn't done dynamically with other units because the reverse build process gets too complex unless
                'units are parsed.
                returnUnits.nameBase = u.nameBase
            Else
                ' Without a custom name, the old name is put in parentheses unless the new
                ' exponent is 1. in/s squared gives (in/s)2, and in/s to the -1 gives nameBase
                ' (in/s) with no digits, which ToString shows as 1/(in/s). Trimming the
                ' parentheses first stops them from nesting on repeated calls.
                If returnUnits.lExponent = 1 Then
                    returnUnits.nameBase = u.nameBase
                Else
                    returnUnits.nameBase = "(" & u.nameBase.Trim("()".ToCharArray) & ")"
                End If
            End If

            If Math.Abs(returnUnits.lExponent) = 1 Then
                returnUnits.expStr = ""
            Else
                returnUnits.expStr = Math.Abs(returnUnits.lExponent).ToString("0.###")
            End If
            returnUnits.nameExp = returnUnits.nameBase & returnUnits.expStr
            Return returnUnits

        End If

    End Function

    ''' <summary>
    ''' Reads the UnitsAttribute declared on the property itself, without searching inherited
    ''' attributes. More than one throws, and none returns Nothing.
    ''' </summary>
    Public Shared Function GetUnitsFromAttribute(ByVal pi As System.Reflection.PropertyInfo) As Units
        Dim attributeList() As Object = pi.GetCustomAttributes(GetType(UnitsAttribute), False)
        If attributeList.Length > 1 Then Throw New Exception("Multiple units attributes set.")
        If attributeList.Length = 1 Then
            Return CType(attributeList(0).Units, Units)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Gets the units for a propertyInfo.
    ''' </summary>
    ''' <param name="obj">The object with property to get units for.</param>
    ''' <param name="pi">The PropertyInfo of the property to get the units for.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetUnitsFromAttribute(ByVal obj As Object, ByVal pi As System.Reflection.PropertyInfo) As Units
        'get the default units
        Dim u As Units = GetUnitsFromAttribute(pi)
        ' A fixed UnitsAttribute takes precedence. Only without one is a UnitsProviderAttribute
        ' consulted, again allowing at most one.
        If u IsNot Nothing Then Return u

        Dim attributeList() As Object = pi.GetCustomAttributes(GetType(UnitsProviderAttribute), False)
        If attributeList.Length > 1 Then Throw New Exception("Multiple units provider attributes set.")
        If attributeList.Length = 1 Then
            Dim unitsProvider As IUnitsProvider
            Dim myAttribute As UnitsProviderAttribute = CType(attributeList(0), UnitsProviderAttribute)
            ' With no provider property name, obj itself must implement IUnitsProvider, or the
            ' cast throws. With a name, the provider comes from Reflection.GetPropertyValue for
            ' that name; if it is Nothing, the result is Nothing.
            If myAttribute.ProviderPropertyName = "" Then
                unitsProvider = CType(obj, IUnitsProvider)
            Else
                unitsProvider = CType(Reflection.GetPropertyValue(obj, myAttribute.ProviderPropertyName, Nothing, Nothing, Nothing), IUnitsProvider)
            End If
            If unitsProvider Is Nothing Then
                Return Nothing
            Else
                Return unitsProvider.GetUnits(myAttribute.UnitsDescriptor)
            End If
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' Gets a list of units based on category.
    ''' </summary>
    ''' <param name="type"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetUnitsList(ByVal [type] As CompoundTypeEnum) As Units()
        ' Each string goes through GetUnits, so the array holds pooled instances in the listed
        ' order. Unlisted compound types return Nothing. Currency names such as euros become
        ' symbols before pooling.
        Dim unitsStrings() As String
        Select Case [type]
            Case CompoundTypeEnum.Acceleration
                unitsStrings = {"g", "in/s2", "ft/s2"}
            Case CompoundTypeEnum.Angle
                unitsStrings = {"rad", "°"}
            Case CompoundTypeEnum.Area
                unitsStrings = {"m2", "km2", "in2", "ft2", "yd2", "mi2"}
            Case CompoundTypeEnum.Currency
                unitsStrings = {"euros", "pesos", "pounds", "won", "yen", "yuan"}
            Case CompoundTypeEnum.Density
                unitsStrings = {"kg/m3", "lb*s2/in4"}
            Case CompoundTypeEnum.Force
                unitsStrings = {"N", "kN", "lbs", "kips"}
            Case CompoundTypeEnum.ForcePerLength
                unitsStrings = {"N/m", "kN/m", "plf", "pli", "klf", "kli"}
            Case CompoundTypeEnum.Length
                unitsStrings = {"mm", "cm", "m", "km", "in", "ft", "yd", "mi"}
            Case CompoundTypeEnum.Mass
                unitsStrings = {"mg", "kg", "lbs*s2/in"}
            Case CompoundTypeEnum.Moment
                unitsStrings = {"N*m", "kN*m", "lb*in", "lb*ft", "kip*in", "kip*ft"}
            Case CompoundTypeEnum.Pressure
                unitsStrings = {"Pa", "kPa", "MPa", "psi", "psf", "ksi", "ksf"}
            Case CompoundTypeEnum.Time
                unitsStrings = {"s", "min", "hrs", "days", "wks", "yrs", "wdays", "wwks"}
            Case CompoundTypeEnum.Velocity
                unitsStrings = {"m/s", "ft/s", "in/s", "mph", "kph"}
            Case CompoundTypeEnum.Volume
                unitsStrings = {"m3", "km3", "in3", "ft3", "yd3", "mi3"}
            Case CompoundTypeEnum.WeightDensity
                unitsStrings = {"N/m3", "kN/m3", "pci", "pcf", "kci", "kcf"}
            Case Else
                Return Nothing
        End Select

        Dim u(unitsStrings.Length - 1) As Units
        Dim i As Integer
        For i = 0 To unitsStrings.Length - 1
            u(i) = GetUnits(unitsStrings(i))
        Next
        Return u
    End Function

    Private Shared Sub InitUnitsPool()
        ' The pool must be assigned before the loop. GetUnitsList calls GetUnits, which would
        ' otherwise see a Nothing pool and call this method again without end. The loop only seeds
        ' the pool; the returned arrays are discarded.
        unitsPool = New Dictionary(Of String, Units)

        For Each category As CompoundTypeEnum In [Enum].GetValues(GetType(CompoundTypeEnum))
            If category <> CompoundTypeEnum.Other AndAlso
                    category <> CompoundTypeEnum.None Then GetUnitsList(category)
        Next
    End Sub

    ''' <summary>
    ''' Loads currency constants from the embedded resource CurrencyConversion.txt. The first line
    ''' is skipped. Every later line must read Name = value, where Name is a CurrencyUnitsEnum
    ''' member spelled exactly and value parses as a Double in the current culture. A blank line, an
    ''' unknown name, a bad number or a repeated currency throws.
    ''' </summary>
    Private Shared Sub ReadCurrencyConversion()
        currencyConversions = New Dictionary(Of CurrencyUnitsEnum, Double)
        Dim conversion As Double
        Dim stream As System.IO.Stream = IO1.GetEmbeddedResource("CurrencyConversion.txt")
        Dim mRdr As New IO1.Rdr(stream)
        mRdr.ReadLine()
        Dim myLine As String
        Dim lineComponents() As String
        Dim currency As CurrencyUnitsEnum
        Do While Not mRdr.EndOfStream
            myLine = mRdr.ReadLine()
            lineComponents = myLine.Split("="c)
            currency = CType([Enum].Parse(GetType(CurrencyUnitsEnum), lineComponents(0).Trim), CurrencyUnitsEnum)
            conversion = Double.Parse(lineComponents(1).Trim)
            currencyConversions.Add(currency, conversion)
        Loop
        stream.Close()
    End Sub

    ''' <summary>
    ''' Checks if a unitString that contains 1 or more special characters and substitues the easy word for the unicode string.
    ''' </summary>
    ''' <param name="unitsString"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SubstituteSpecialString(ByRef unitsString As String) As Boolean
        ' Only exact whole-string matches are replaced, so dollars becomes $ but dollars/hr is
        ' left as is. The return value reports whether a replacement happened.
        Select Case unitsString
            Case "deg" : unitsString = "°" : Return True
            Case "dollar", "dollars" : unitsString = "$" : Return True
            Case "euro", "euros" : unitsString = "€" : Return True
            Case "pound", "pounds" : unitsString = "£" : Return True
            Case "won" : unitsString = "₩" : Return True
            Case "yen" : unitsString = "¥" : Return True
            Case "yuan" : unitsString = "¥c" : Return True
            Case Else : Return False
        End Select

    End Function

    ''' <summary>
    ''' Returns False instead of throwing for incompatible units, and then leaves returnValue
    ''' untouched.
    ''' </summary>
    Public Shared Function TryConvert(ByVal value As Double, ByVal fromUnits As Units, ByVal toUnits As Units, ByRef returnValue As Double) As Boolean
        If CanConvert(fromUnits, toUnits) Then
            returnValue = value * GetConversionConstant(fromUnits, toUnits, False)
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Function TryConvert(ByVal value As VectorBase, ByVal fromUnits As Units, ByVal toUnits As Units, ByRef returnValue As VectorBase) As Boolean
        ' returnValue must already exist with the same RowBound as value; a mismatch throws even
        ' when the units are incompatible. Passing the same vector as both arguments scales it in
        ' place through VectorBase.Scale.
        If value.RowBound <> returnValue.RowBound Then Throw New Exception("value and returnValue arguments must have equal rowBound properties")
        If CanConvert(fromUnits, toUnits) Then
            Dim conversionFactor As Double = GetConversionConstant(fromUnits, toUnits, False)
            If value Is returnValue Then
                VectorBase.Scale(value, conversionFactor)
            Else
                For i As Integer = 0 To value.RowBound
                    returnValue(i) = value(i) * conversionFactor
                Next
            End If
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Strict form: a bare number converts only to or from the cached radian or degree units.
    ''' </summary>
    Public Shared Function TryConvertStrict(ByVal value As Double, ByVal fromUnits As Units, ByVal toUnits As Units, ByRef returnValue As Double) As Boolean
        If CanConvertStrict(fromUnits, toUnits) Then
            returnValue = value * GetConversionConstant(fromUnits, toUnits, False)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Tries to parse a string into a number and units.  If no units are supplied or found, the returnUnits is 
    ''' nothing (Thus the number represents a unitless value).
    ''' </summary>
    ''' <param name="inputString">The number with units from which to extract a value and units.</param>
    ''' <param name="retNumber">The return value.</param>
    ''' <param name="retUnits">The return units.</param>
    ''' <returns>etrue if successful, false if not.</returns>
    ''' <remarks>The InsertInto returnVector is not supported for all inputStrings.
    ''' Examples:
    ''' 
    ''' 1. String operators, i.e. * and /, are resolved but + and - are not.  
    '''   "1 *2/6" = 1/3
    '''"10in*2/6" = 10/3 in
    '''"10in*3*2/6" = 10 in
    '''
    '''
    ''' 2. Number must always be before units.
    ''' "in*10" and "10*in" not supported.
    '''
    '''
    ''' 3. Supported in/out units are:
    '''   a. Anything in the following code segment or not covered below in #4 as right of a slash.
    ''' Units.AtomCategoryEnum.Angle
    ''' Units.AtomCategoryEnum.Currency
    ''' Units.AtomCategoryEnum.Length
    ''' Units.AtomCategoryEnum.Mass
    ''' Units.AtomCategoryEnum.Time
    '''
    '''   b. GetUnits("in") (convention).  
    '''   c. "010.24 in3"
    '''   d. "in3/s" (note cannot do 1/s or /s)
    '''   e. in × in^2 (same as "in3")
    ''' 
    ''' 4. Can parse in following unique forms:
    '''   a."1plf" (this doesn't seem logical, but the unit is 1 lbs/ft and is assumed to be a single unit, not 2)
    ''' Units.MassUnitsEnum.kg
    ''' Units.TimeUnitsEnum.ms
    ''' Units.LengthUnitsEnum.cm, needs a prefix of 1 character or less
    '''   b. Metric formatted accepted: "m2/m" (and not "m2/m2") is succuessfully parsed but not decimals.. i.e. "'-0""", "0'-0""", or "0'" needs translation
    ''' 5. Can use 'ft or "in but not both in a string.  Can use 'ft or "ft without needed in/out (if 'ft or "ft is first notation used then "ft 
    ''' or 'ft notation would be lost during return string.  'ft or "ft is preferred.'.
    '''   a. Succuessfully parses: """1.5" or ""0.5/12," "2' *5 " &= " p4' " & "14 p16.5 """,
    '''   this last comporison = string.Join(" ", {"'1", 1.5/12 + 4, "p16.5 """})
    ''' </remarks>
    Public Shared Function TryParse(ByVal inputString As String, ByRef retNumber As Double, ByRef retUnits As Units) As Boolean
        inputString = inputString.Trim
        ' Feet-and-inch text is recognised by an apostrophe anywhere, or by a closing quote
        ' without an opening one, and the result is in inches: 5'-6 1/2" gives 66.5.
        If inputString Like "*'*" OrElse Not inputString.StartsWith("""") AndAlso inputString Like "*""" Then
            'This inputString is in Feet and Inches
            retUnits = GetUnits("in")
            If TryParseLengthString(inputString, retUnits, retNumber) Then Return True
            Return False
        End If


        Dim unitsStr As String = ""
        ' ParseString splits off the leading number. Empty input gives 0 with no units.
        If Not ParseString(inputString, retNumber, unitsStr) Then Return False
        If unitsStr = "" Then
            retUnits = Nothing
            Return True
        End If
        ' The units text is parsed directly, not through GetUnits, so the result is a new instance
        ' outside the pool. Aliases such as dollars are matched by the parser's own cases.
        If TryParseUnitsComponents(unitsStr, retUnits) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Parses the string and returns the number in the base units of the supplied units.
    ''' <example>"45 in/sec" =&gt; 45 (toUnits is nothing)
    '''         "45 meters" =&gt; 19.7227... (toUnits = ft)
    ''' </example>
    ''' Currently supports these units:
    ''' 1) Feet and Inch format. eg. 34' *2 6/8"+ 6
    ''' 2) ll Base units.  eg 12 lb2/hr
    ''' 3) Long names of the base units. eg. degree = °, dollar = $, mile = mi, hour = hr</summary>
    ''' <param name="inputString">The string to</param>
    ''' <param name="defaultUnits">The unit that would come into play if any unit name that is not part of the units system is used.
    '''     Providing nothing for defaultUnits causes an exception if no units are not recognized.</param>
    ''' <param name="toUnits">The units to put the number into.  If nothing is</param>
    ''' <param name="number">The number from the input string in the return units</param>
    ''' <returns>Returns true if successful and false if not.</returns>
    ''' <remarks></remarks>
    Public Shared Function TryParse(ByVal inputString As String, ByVal defaultUnits As Units, ByVal toUnits As Units, ByRef number As Double) As Boolean
        inputString = inputString.Trim
        ' Feet-and-inch text is converted straight to toUnits, or left in feet when toUnits is
        ' Nothing. Here a leading quote does not exclude that path.
        If inputString Like "*'*" OrElse inputString Like "*""" Then
            'This inputString is in Feet and Inches
            If TryParseLengthString(inputString, toUnits, number) Then Return True
            Return False
        End If


        Dim unitsStr As String = ""

        If Not ParseString(inputString, number, unitsStr) Then Return False
        ' A number without units is taken as defaultUnits and converted to toUnits. When either
        ' side is Nothing the factor is 1, unless the target is DegreeUnits.
        If unitsStr = "" Then
            'no units speficied.  This will either toUnits or defaultUnits units.
            number = Convert(number, defaultUnits, toUnits)
            Return True
        End If
        Dim retUnits As Units = Nothing
        If TryParseUnitsComponents(unitsStr, retUnits) Then
            ' With no target, the number stays in the parsed units and those units are discarded.
            ' Otherwise incompatible units return False and compatible ones are converted, so "2
            ' ft" into in gives 24.
            If toUnits Is Nothing Then Return True
            If CanConvert(retUnits, toUnits) Then
                number = Convert(number, retUnits, toUnits)
                Return True
            Else
                If toUnits IsNot Nothing Then
                    Return False
                End If
            End If
        Else
            Return False
        End If


    End Function


    Public Shared Function TryParse(ByVal inputString As String, ByVal defaultUnits As Units, ByVal toUnits As Units, ByVal returnVectorClassOnly As Boolean, ByRef returnVector As VectorBase) As Boolean
        ' Surrounding spaces and VectorBase.BracketTrimChars are trimmed, and the rest is split on
        ' commas with empty parts dropped. Fewer than two parts is not a vector.
        Dim stringArray() As String = inputString.Trim((" " & New String(VectorBase.BracketTrimChars)).ToCharArray()).Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
        If stringArray.Length < 2 Then Return False

        Dim values(stringArray.Length - 1) As Double
        Dim i As Integer
        ' If either units argument is Nothing, each part must be a plain number, so "1 in, 2 in"
        ' fails. Otherwise each part goes through the scalar TryParse with the same units.
        If defaultUnits Is Nothing OrElse toUnits Is Nothing Then
            For i = 0 To values.Length - 1
                If Not Double.TryParse(stringArray(i), values(i)) Then Return False
            Next
        Else
            For i = 0 To values.Length - 1
                If Not TryParse(stringArray(i), defaultUnits, toUnits, values(i)) Then Return False
            Next
        End If
        ' Two values give a Vector2d and three a Vector3d unless returnVectorClassOnly is set;
        ' four or more always give a Vector.
        If returnVectorClassOnly OrElse values.Length > 3 Then
            returnVector = New Vector(values)
        ElseIf values.Length = 2 Then
            returnVector = New Vector2d(values(0), values(1))
        Else
            returnVector = New Vector3d(values(0), values(1), values(2))
        End If
        Return True
    End Function

    Private Shared Function ConvertScalarToPrefix(ByVal scalar As Double) As String
        ' Uses exact Double equality, so only these exact scalars get a letter. Anything else
        ' returns empty, and the atom name shows the number instead. D stands for 10.
        Select Case scalar
            Case 0.000000001
                Return "n"
            Case 0.000001
                Return "u"
            Case 0.001
                Return "m"
            Case 0.01
                Return "c"
            Case 10
                Return "D"
            Case 1000
                Return "k"
            Case 1000000
                Return "M"
            Case 1000000000
                Return "G"
            Case 1000000000000
                Return "T"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Reverse of ConvertScalarToPrefix; an unknown prefix throws rather than returning 1.
    ''' </summary>
    Private Shared Function ConvertPrefixToScalar(ByVal prefix As String) As Double
        Select Case prefix
            Case "n"
                Return 0.000000001
            Case "u"
                Return 0.000001
            Case "m"
                Return 0.001
            Case "c"
                Return 0.01
            Case "D"
                Return 10
            Case "k"
                Return 1000
            Case "M"
                Return 1000000
            Case "G"
                Return 1000000000
            Case "T"
                Return 1000000000000
            Case Else
                Throw New Exception("Invalid prefix.")
        End Select
    End Function

    Private Shared Function GetUnitsType(ByVal eLst As UnitsSignature) As CompoundTypeEnum
        ' Compares the five exponents exactly against fixed patterns, in order. lbs*s2/in has mass
        ' 1, length 0 and time 0, so it is Mass; lb*s2/in4 has length -3, so it is Density. All
        ' zeros give None, and anything unmatched gives Other.
        If eLst(AtomCategoryEnum.Angle) = 0 AndAlso
                eLst(AtomCategoryEnum.Currency) = 0 AndAlso
                eLst(AtomCategoryEnum.Length) = 1 AndAlso
                eLst(AtomCategoryEnum.Mass) = 0 AndAlso
                eLst(AtomCategoryEnum.Time) = -2 Then Return CompoundTypeEnum.Acceleration

        If eLst(AtomCategoryEnum.Angle) = 1 AndAlso
                eLst(AtomCategoryEnum.Currency) = 0 AndAlso
                eLst(AtomCategoryEnum.Length) = 0 AndAlso
                eLst(AtomCategoryEnum.Mass) = 0 AndAlso
                eLst(AtomCategoryEnum.Time) = 0 Then Return CompoundTypeEnum.Angle

        If eLst(AtomCategoryEnum.Angle) = 0 AndAlso
                eLst(AtomCategoryEnum.Currency) = 0 AndAlso
                eLst(AtomCategoryEnum.Length) = 2 AndAlso
                eLst(AtomCategoryEnum.Mass) = 0 AndAlso
                eLst(AtomCategoryEnum.Time) = 0 Then Return CompoundTypeEnum.Area

        If eLst(AtomCategoryEnum.Angle) = 0 AndAlso
                eLst(AtomCategoryEnum.Currency) = 1 AndAlso
                eLst(AtomCategoryEnum.Length) = 0 AndAlso
                eLst(AtomCategoryEnum.Mass) = 0 AndAlso
                eLst(AtomCategoryEnum.Time) = 0 Then Return CompoundTypeEnum.Currency

        If eLst(AtomCategoryEnum.Angle) = 0 AndAlso
            eLst(AtomCategoryEnum.Currency) = 0 AndAlso
            eLst(AtomCategoryEnum.Length) = -3 AndAlso
            eLst(AtomCategoryEnum.Mass) = 1 AndAlso
            eLst(AtomCategoryEnum.Time) = 0 Then Return CompoundTypeEnum.Density


        If eLst(AtomCategoryEnum.Angle) = 0 AndAlso
                eLst(AtomCategoryEnum.Currency) = 0 AndAlso
                eLst(AtomCategoryEnum.Length) = 1 AndAlso
                eLst(AtomCategoryEnum.Mass) = 1 AndAlso
                eLst(AtomCategoryEnum.Time) = -2 Then Return CompoundTypeEnum.Force

        ' ForcePerLength is force divided by one length: length 0 with mass 1 and time -2, as in
        ' plf = lbs/ft.
        If eLst(AtomCategoryEnum.Angle) = 0 AndAlso
                eLst(AtomCategoryEnum.Currency) = 0 AndAlso
                eLst(AtomCategoryEnum.Length) = 0 AndAlso
                eLst(AtomCategoryEnum.Mass) = 1 AndAlso
                eLst(AtomCategoryEnum.Time) = -2 Then Return CompoundTypeEnum.ForcePerLength

        If eLst(AtomCategoryEnum.Angle) = 0 AndAlso
                eLst(AtomCategoryEnum.Currency) = 0 AndAlso
                eLst(AtomCategoryEnum.Length) = 1 AndAlso
                eLst(AtomCategoryEnum.Mass) = 0 AndAlso
                eLst(AtomCategoryEnum.Time) = 0 Then Return CompoundTypeEnum.Length

        If eLst(AtomCategoryEnum.Angle) = 0 AndAlso
                eLst(AtomCategoryEnum.Currency) = 0 AndAlso
                eLst(AtomCategoryEnum.Length) = 0 AndAlso
                eLst(AtomCategoryEnum.Mass) = 1 AndAlso
                eLst(AtomCategoryEnum.Time) = 0 Then Return CompoundTypeEnum.Mass

        If eLst(AtomCategoryEnum.Angle) = 0 AndAlso
                eLst(AtomCategoryEnum.Currency) = 0 AndAlso
                eLst(AtomCategoryEnum.Length) = 2 AndAlso
                eLst(AtomCategoryEnum.Mass) = 1 AndAlso
                eLst(AtomCategoryEnum.Time) = -2 Then Return CompoundTypeEnum.Moment

        If eLst(AtomCategoryEnum.Angle) = 0 AndAlso
            eLst(AtomCategoryEnum.Currency) = 0 AndAlso
            eLst(AtomCategoryEnum.Length) = -1 AndAlso
            eLst(AtomCategoryEnum.Mass) = 1 AndAlso
            eLst(AtomCategoryEnum.Time) = -2 Then Return CompoundTypeEnum.Pressure

        If eLst(AtomCategoryEnum.Angle) = 0 AndAlso
                eLst(AtomCategoryEnum.Currency) = 0 AndAlso
                eLst(AtomCategoryEnum.Length) = 0 AndAlso
                eLst(AtomCategoryEnum.Mass) = 0 AndAlso
                eLst(AtomCategoryEnum.Time) = 1 Then Return CompoundTypeEnum.Time

        If eLst(AtomCategoryEnum.Angle) = 0 AndAlso
                eLst(AtomCategoryEnum.Currency) = 0 AndAlso
                eLst(AtomCategoryEnum.Length) = 1 AndAlso
                eLst(AtomCategoryEnum.Mass) = 0 AndAlso
                eLst(AtomCategoryEnum.Time) = -1 Then Return CompoundTypeEnum.Velocity

        If eLst(AtomCategoryEnum.Angle) = 0 AndAlso
                eLst(AtomCategoryEnum.Currency) = 0 AndAlso
                eLst(AtomCategoryEnum.Length) = 3 AndAlso
                eLst(AtomCategoryEnum.Mass) = 0 AndAlso
                eLst(AtomCategoryEnum.Time) = 0 Then Return CompoundTypeEnum.Volume

        If eLst(AtomCategoryEnum.Angle) = 0 AndAlso
            eLst(AtomCategoryEnum.Currency) = 0 AndAlso
            eLst(AtomCategoryEnum.Length) = -2 AndAlso
            eLst(AtomCategoryEnum.Mass) = 1 AndAlso
            eLst(AtomCategoryEnum.Time) = -2 Then Return CompoundTypeEnum.WeightDensity

        If eLst(AtomCategoryEnum.Angle) = 0 AndAlso
            eLst(AtomCategoryEnum.Currency) = 0 AndAlso
            eLst(AtomCategoryEnum.Length) = 0 AndAlso
            eLst(AtomCategoryEnum.Mass) = 0 AndAlso
            eLst(AtomCategoryEnum.Time) = 0 Then Return CompoundTypeEnum.None

        Return CompoundTypeEnum.Other

    End Function

    ''' <summary>
    ''' Gets a list of the basic units of the supplied units.
    ''' </summary>
    ''' <param name="u"></param>
    ''' <param name="componentList"></param>
    ''' <remarks></remarks>
    Private Shared Sub GetComponentsRecursively(ByVal u As Units, ByRef componentList As List(Of Units))
        ' Flattens a compound tree into its atoms depth first, so in*in yields in twice.
        If u.lIsAtom Then
            componentList.Add(u, False) 'don't remove duplicates
        Else
            For Each compU As Units In u.lComponents
                GetComponentsRecursively(compU, componentList)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Length is English for in, ft, mi and yd and SI otherwise, and mass is SI. Angle, currency
    ''' and time carry no convention, which lets a compound take its convention from other
    ''' components.
    ''' </summary>
    Private Shared Function GetUnitsConvention(ByVal atomUnits As Units) As ConventionEnum
        'Should only be called from the second private constructor that sets atomType
        Select Case atomUnits.lAtomCategory
            Case AtomCategoryEnum.Angle
                Return ConventionEnum.None
            Case AtomCategoryEnum.Currency
                Return ConventionEnum.None
            Case AtomCategoryEnum.Length
                Select Case CType(atomUnits.lAtomType, LengthUnitsEnum)
                    Case LengthUnitsEnum.ft, LengthUnitsEnum.[in], LengthUnitsEnum.mi, LengthUnitsEnum.yd
                        Return ConventionEnum.English
                    Case Else
                        Return ConventionEnum.StandardInternational
                End Select
            Case AtomCategoryEnum.Mass
                Return ConventionEnum.StandardInternational
            Case AtomCategoryEnum.Time
                Return ConventionEnum.None
            Case Else
                Throw New Exception("Must be atomUnits")
        End Select

    End Function

    ''' <summary>
    ''' Copies the listed fields onto destination. The components array and exponent signature are
    ''' assigned by reference, so both units then share them. Destination's constant signature,
    ''' convention, prefixScalar, expStr and nameExp are left as they were.
    ''' </summary>
    Private Shared Sub Match(ByVal source As Units, ByVal destination As Units)
        destination.nameBase = source.nameBase
        destination.lComponents = source.lComponents
        destination.lConversionConstant = source.lConversionConstant
        destination.lExponent = source.lExponent
        destination.lHasCustomName = source.lHasCustomName
        destination.lInsertSpace = source.lInsertSpace
        destination.lIsAtom = source.lIsAtom
        destination.lExponentSignature = source.lExponentSignature
        destination.lAtomType = source.lAtomType
        destination.lCompoundType = source.lCompoundType
        destination.lAtomCategory = source.lAtomCategory

    End Sub

    ''' <summary>
    ''' Parses the string part.
    ''' </summary>
    ''' <param name="inputString">The input string (no return characters allowed) </param>
    ''' <param name="number">The parsed number</param>
    ''' <param name="unitsString">The string of all units to be further parsed down.  The numeric string does not include any greater negative/plus
    ''' signs, but one or more of the units may contain these characters.</param>
    ''' <returns></returns>
    ''' <remarks>inputString (such as "-2mm/2") contain a minus sign to be aligned with units or may contain a negative exponent.  For this 
    ''' reason, a negative is not intrinsically evaluated.  Returns true is successful, false if not.</remarks>
    Private Shared Function ParseString(ByVal inputString As String, ByRef number As Double, ByRef unitsString As String) As Boolean

        inputString = inputString.Trim
        ' Empty or blank input succeeds with number 0 and leaves unitsString as passed in.
        If inputString = "" Then
            number = 0
            Return True
        End If

        'determines beginning point of the string to parse.
        Dim startPosn As Integer = inputString.Length - 1
        Dim wasFound As Boolean
        ' Scanning from the right, the number ends where a numeric or operator character follows
        ' another one, or at the first character. A trailing / or * is skipped, so the operator
        ' stays with the units: 2*kg gives number 2 and units text *kg. The letter e is included
        ' so that 1.5e3 stays in the number.
        Dim numberCharArray As Char() = "+-./*1234567890e".ToCharArray

        Dim first As Boolean = True

        Do Until wasFound
            If startPosn > 0 Then
                If Array.IndexOf(numberCharArray, inputString(startPosn)) = -1 Then
                    'the character is not a number of operator type character
                    wasFound = False
                ElseIf Array.IndexOf(numberCharArray, inputString(startPosn - 1)) = -1 Then
                    'the pre-character is not a number of operator type character
                    wasFound = False
                ElseIf inputString(startPosn) <> "/"c AndAlso inputString(startPosn) <> "*"c Then
                    wasFound = True
                End If
            Else
                wasFound = True
            End If
            If Not wasFound Then startPosn -= 1
        Loop

        ' If the scan reached the start on a non-numeric character, the text has no leading number
        ' and parsing fails, as for in2.
        If startPosn = 0 AndAlso Array.IndexOf(numberCharArray, inputString(startPosn)) = -1 Then
            Return False
        End If


        ' Commas are removed, so 1,200 mm gives 1200. Spaces and dots are trimmed from both ends
        ' of the units text.
        Dim numerStr As String = inputString.Substring(0, startPosn + 1).Replace(",", "")
        unitsString = inputString.Substring(startPosn + 1).Trim(" .".ToCharArray) 'Get rid of spaces and decimals
        Dim stringArray() As String
        Dim value As Double
        Dim s As String

        ' A number with slashes is read as successive divisions, and one with asterisks as
        ' successive multiplications; the two are not mixed. 12/4 in gives 3 and 2*3 ft gives 6,
        ' while 1*2/6 fails because 1*2 is not a Double.
        If Array.IndexOf(numerStr.ToCharArray, "/"c) <> -1 Then
            'The first character is a number
            stringArray = numerStr.Split("/".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
            For Each s In stringArray
                If first Then
                    If Not Double.TryParse(s, number) Then Return False
                    first = False
                Else
                    If Not Double.TryParse(s, value) Then Return False
                    number /= value
                End If
            Next
        ElseIf Array.IndexOf(numerStr.ToCharArray, "*"c) <> -1 Then
            'The first character is a number
            stringArray = numerStr.Split("*".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
            For Each s In stringArray
                If first Then
                    If Not Double.TryParse(s, number) Then Return False
                    first = False
                Else
                    If Not Double.TryParse(s, value) Then Return False
                    number *= value
                End If
            Next
        Else
            If Not Double.TryParse(numerStr, number) Then Return False
        End If
        Return True
    End Function


    ''' <summary>
    ''' Fills a compound from its components. It multiplies their constants, adds their exponent
    ''' signatures and takes a convention, and, unless a custom name was given, builds a name with
    ''' positive-exponent components over negative ones.
    ''' </summary>
    Private Shared Sub SetupCompoundUnits(ByVal u As Units)
        ' With no components, the unit keeps its initial values, including an empty name.
        If u.lComponents.Length = 0 Then Exit Sub

        'Update base attributes
        Dim conversionConstant As Double = 1

        Dim posnCount, negnCount As Integer

        Dim posnString As String = ""
        Dim negnString As String = ""
        Dim unitsString As String

        For Each c As Units In u.lComponents
            ' A convention passed to the constructor is kept; otherwise the first component that
            ' has one decides.
            If u.lConvention = ConventionEnum.None AndAlso
                    c.lConvention <> ConventionEnum.None Then
                u.lConvention = c.lConvention
            End If
            conversionConstant *= c.lConversionConstant
            For Each category As AtomCategoryEnum In UnitsSignature.Keys
                u.lConversionConstantSignature(category) *= c.lConversionConstantSignature(category)
                u.lExponentSignature(category) += c.lExponentSignature(category)
            Next
            ' Each component is named by its nameExp, which carries no sign, so a negative
            ' component goes in the denominator: in with s to the -2 builds in/s2.
            If Not u.lHasCustomName Then
                unitsString = c.nameExp & "*"
                If c.lExponent >= 0 Then
                    posnString &= unitsString
                    posnCount += 1
                Else
                    negnString &= unitsString
                    negnCount += 1
                End If
            End If
        Next

        ' The compound's own exponent is applied after summing, so every component's contribution
        ' is raised to it.
        For Each category As AtomCategoryEnum In UnitsSignature.Keys
            u.lConversionConstantSignature(category) = u.lConversionConstantSignature(category) ^ u.lExponent
            u.lExponentSignature(category) *= u.lExponent
        Next
        u.lConversionConstant = conversionConstant ^ u.lExponent

        If u.lHasCustomName Then
            If Math.Abs(u.lExponent) = 1 Then
                u.expStr = ""
            Else
                u.expStr = Math.Abs(u.lExponent).ToString("0.###")
            End If
        Else

            'remove any extra "*"
            posnString = posnString.TrimEnd("*".ToCharArray)
            negnString = negnString.TrimEnd("*".ToCharArray)

            'build nameBase
            unitsString = posnString
            ' With no positive components the numerator is 1, as in 1/s. Two or more denominators
            ' are grouped, as in kg/(m*s).
            If posnCount = 0 Then unitsString = "1"
            If negnCount = 1 Then
                unitsString &= "/" & negnString
            ElseIf negnCount > 1 Then
                unitsString &= "/(" & negnString & ")"
            End If

            ' A compound exponent other than 1 or -1 puts the name in parentheses, so in/s squared
            ' is (in/s)2.
            If Math.Abs(u.lExponent) = 1 Then
                u.nameBase = unitsString
                u.expStr = ""
            Else
                u.nameBase = "(" & unitsString & ")"
                u.expStr = Math.Abs(u.lExponent).ToString("0.###")
            End If
        End If

        u.nameExp = u.nameBase & u.expStr
        ' Category Compound and atom type 0 mark the unit as non-atomic for the formatter and
        ' GetSimplifiedUnits.
        u.lAtomCategory = AtomCategoryEnum.Compound
        u.lCompoundType = GetUnitsType(u.lExponentSignature)
        u.lAtomType = 0
        u.lIsAtom = False

    End Sub

    ''' <summary>
    ''' The most efficient way to return an object and error reporting (if that were going to happen).  The most optimal method should be ByRef.
    ''' </summary>
    ''' <param name="unitsString">The units string to be parsed.  The string should not contain any extra "/"."/"</param>
    ''' <param name="returnUnits">The returnUnits are a part of the return argument (ByRef) such that the compile would minimize the return
    ''' operations.</param>
    ''' <returns></returns>
    ''' <remarks>The parsing is done by looping (slighty inefficient) but can handle multiple known unit component strings in conjunction with
    ''' "*" before, inbetween, or after full unit component strings.</remarks>
    Private Shared Function TryParseUnitsComponent(ByVal unitsString As String,
                                                   ByRef returnUnits As Units, Optional ByVal isDenominator As Boolean = False) As Boolean
        ' Parses one component such as km2, kN or ft3 into an atom or a named compound, negating
        ' its exponent when it sits in a denominator.
        Dim exponentPattern As String = "[^\.0123456789]*(?<e>[\.0123456789]+)"
        Dim prefixPattern As String = ""
        Dim exponent, prefixScalar As Double
        Dim exponentStr As String = ""
        Dim prefix As String = ""

        ' The first run of digits and dots becomes the exponent, and that many characters are cut
        ' from the end, so km2 becomes km with exponent 2. The digits are expected at the end.
        Dim regexMatch As Match = System.Text.RegularExpressions.Regex.Match(unitsString, exponentPattern)
        If regexMatch.Success Then
            exponentStr = regexMatch.Result("${e}")
            If Double.TryParse(regexMatch.Result("${e}"), exponent) Then
                unitsString = unitsString.Remove(unitsString.Length - exponentStr.Length)
            Else
                Return False
            End If
        Else
            exponent = 1
        End If
        ' Denominator components take negative exponents, so s2 after a slash becomes s to the -2.
        If isDenominator Then exponent *= -1

        ' A one-letter metric prefix is recognised only before m, N or Pa, and only when the pair
        ' is the whole text. So kN and mm match, while ms, min and mi fall through without a
        ' prefix, and a prefix pair followed by extra text fails.
        prefixPattern = "(?<p>(n|u|m|c|D|k|M|G|T))(?<a>(m|N|Pa))"
        regexMatch = System.Text.RegularExpressions.Regex.Match(unitsString, prefixPattern)
        If regexMatch.Success Then
            prefix = regexMatch.Result("${p}")
            exponentStr = regexMatch.Result("${a}")
            If unitsString <> prefix & exponentStr Then Return False
            prefixScalar = ConvertPrefixToScalar(prefix)
            unitsString = exponentStr

        Else
            prefixScalar = 1
        End If

        Select Case unitsString
            'exponent = 0 in the SI system, so only exponent and scalar peramenters are needed for base units.
            Case "°"
                ' ° and the currency symbols are set to print with no space after the number; deg
                ' keeps the default space.
                returnUnits = New Units(AtomCategoryEnum.Angle, AngleUnitsEnum.deg, exponent, prefixScalar)
                returnUnits.lInsertSpace = False
            Case "deg"
                returnUnits = New Units(AtomCategoryEnum.Angle, AngleUnitsEnum.deg, exponent, prefixScalar)
            Case "rad"
                returnUnits = New Units(AtomCategoryEnum.Angle, AngleUnitsEnum.rad, exponent, prefixScalar)
            Case "$", "dollar", "dollars"
                returnUnits = New Units(AtomCategoryEnum.Currency, CurrencyUnitsEnum.Dollars, exponent, prefixScalar)
                returnUnits.lInsertSpace = False

            Case "€", "euro", "euros"
                returnUnits = New Units(AtomCategoryEnum.Currency, CurrencyUnitsEnum.Euros, exponent, prefixScalar)
                returnUnits.lInsertSpace = False
            Case "peso", "pesos"
                returnUnits = New Units(AtomCategoryEnum.Currency, CurrencyUnitsEnum.Pesos, exponent, prefixScalar)
                returnUnits.lInsertSpace = False
            Case "£", "pound", "pounds"
                returnUnits = New Units(AtomCategoryEnum.Currency, CurrencyUnitsEnum.Pounds, exponent, prefixScalar)
                returnUnits.lInsertSpace = False
            Case "₩", "won"
                returnUnits = New Units(AtomCategoryEnum.Currency, CurrencyUnitsEnum.Won, exponent, prefixScalar)
                returnUnits.lInsertSpace = False
            Case "¥", "yen"
                returnUnits = New Units(AtomCategoryEnum.Currency, CurrencyUnitsEnum.Yen, exponent, prefixScalar)
                returnUnits.lInsertSpace = False
            Case "¥c", "yuan"
                returnUnits = New Units(AtomCategoryEnum.Currency, CurrencyUnitsEnum.Yuan, exponent, prefixScalar)
                returnUnits.lInsertSpace = False
            Case "m"
                returnUnits = New Units(AtomCategoryEnum.Length, LengthUnitsEnum.m, exponent, prefixScalar)
            Case "ft"
                returnUnits = New Units(AtomCategoryEnum.Length, LengthUnitsEnum.ft, exponent, prefixScalar)
            ' The ' and " marks become custom-named compounds wrapping ft or in, so they print as
            ' the mark itself.
            Case "'"
                returnUnits = New Units(exponent, unitsString, ConventionEnum.English, New Units(AtomCategoryEnum.Length, LengthUnitsEnum.ft,
                                                                                                exponent, prefixScalar))
                returnUnits.lInsertSpace = False
            Case "in"
                returnUnits = New Units(AtomCategoryEnum.Length, LengthUnitsEnum.[in], exponent, prefixScalar)
            Case """"
                returnUnits = New Units(exponent, unitsString, ConventionEnum.English, New Units(AtomCategoryEnum.Length, LengthUnitsEnum.[in],
                                                                                             exponent, prefixScalar))
                returnUnits.lInsertSpace = False
            Case "mi"
                returnUnits = New Units(AtomCategoryEnum.Length, LengthUnitsEnum.mi, exponent, prefixScalar)
            Case "yd"
                returnUnits = New Units(AtomCategoryEnum.Length, LengthUnitsEnum.yd, exponent, prefixScalar)

            Case "ng", "ug", "mg", "cg", "Dg", "kg", "Mg", "Gg", "Tg"
                ' Grams with any prefix become kg atoms whose scalar is the prefix divided by
                ' 1000, so kg has scalar 1 and mg has 1E-06. A plain g is the acceleration case
                ' below, not a mass. The first character is passed to ConvertPrefixToScalar as the
                ' prefix.
                returnUnits = New Units(AtomCategoryEnum.Mass, MassUnitsEnum.kg, exponent, ConvertPrefixToScalar(unitsString(0)) / 1000)
            Case "day"
                returnUnits = New Units(AtomCategoryEnum.Time, TimeUnitsEnum.day, exponent, prefixScalar)
            Case "days"
                returnUnits = New Units(AtomCategoryEnum.Time, TimeUnitsEnum.days, exponent, prefixScalar)
            Case "hr"
                returnUnits = New Units(AtomCategoryEnum.Time, TimeUnitsEnum.hr, exponent, prefixScalar)
            Case "hrs"
                returnUnits = New Units(AtomCategoryEnum.Time, TimeUnitsEnum.hrs, exponent, prefixScalar)
            Case "min"
                returnUnits = New Units(AtomCategoryEnum.Time, TimeUnitsEnum.min, exponent, prefixScalar)
            Case "s"
                returnUnits = New Units(AtomCategoryEnum.Time, TimeUnitsEnum.s, exponent, prefixScalar)
            Case "ms"
                returnUnits = New Units(AtomCategoryEnum.Time, TimeUnitsEnum.ms, exponent, prefixScalar)
            Case "sec"
                returnUnits = New Units(AtomCategoryEnum.Time, TimeUnitsEnum.sec, exponent, prefixScalar)
            Case "wday"
                returnUnits = New Units(AtomCategoryEnum.Time, TimeUnitsEnum.wday, exponent, prefixScalar)
            Case "wdays"
                returnUnits = New Units(AtomCategoryEnum.Time, TimeUnitsEnum.wdays, exponent, prefixScalar)
            Case "wwk"
                returnUnits = New Units(AtomCategoryEnum.Time, TimeUnitsEnum.wwk, exponent, prefixScalar)
            Case "wwks"
                returnUnits = New Units(AtomCategoryEnum.Time, TimeUnitsEnum.wwks, exponent, prefixScalar)
            Case "wk"
                returnUnits = New Units(AtomCategoryEnum.Time, TimeUnitsEnum.wk, exponent, prefixScalar)
            Case "wks"
                returnUnits = New Units(AtomCategoryEnum.Time, TimeUnitsEnum.wks, exponent, prefixScalar)
            Case "yr"
                returnUnits = New Units(AtomCategoryEnum.Time, TimeUnitsEnum.yr, exponent, prefixScalar)
            Case "yrs"
                returnUnits = New Units(AtomCategoryEnum.Time, TimeUnitsEnum.yrs, exponent, prefixScalar)


            ' One g is m scaled by 9.80665 over s squared, so its constant is 9.80665, against 1
            ' for m/s2.
            Case "g"
                returnUnits = New Units(exponent, unitsString, ConventionEnum.StandardInternational,
                                        New Units(AtomCategoryEnum.Length, LengthUnitsEnum.m, 1, 9.80665),
                                        New Units(AtomCategoryEnum.Time, TimeUnitsEnum.s, -2, 1))
            ' Forces are kg times m times s to the -2, with the mass atom scaled. For kip, the
            ' scalar 4448.2216152605 times the kg constant 0.001 gives 4.4482216152605. That is
            ' 1000 times the lbs constant below and about 4448.22 times the N constant of 0.001.
            Case "k", "kips", "kip"
                returnUnits = New Units(exponent, unitsString, ConventionEnum.English,
                                        New Units(AtomCategoryEnum.Mass, MassUnitsEnum.kg, 1, 4448.2216152605),
                                        New Units(AtomCategoryEnum.Length, LengthUnitsEnum.m, 1, 1),
                                        New Units(AtomCategoryEnum.Time, TimeUnitsEnum.s, -2, 1))

            ' Kip-based line, area and volume loads divide the kip compound by in or ft to the
            ' power 1, 2 or 3. ksi is kip times in to the -2, which gives 4.4482216152605 /
            ' 0.0254^2, about 6894.76, against 1 for kPa.
            Case "kli", "klf", "ksi", "ksf", "kci", "kcf"
                Dim u As Units = New Units(exponent, unitsString, ConventionEnum.English,
                             New Units(AtomCategoryEnum.Mass, MassUnitsEnum.kg, 1, 4448.2216152605),
                             New Units(AtomCategoryEnum.Length, LengthUnitsEnum.m, 1, 1),
                             New Units(AtomCategoryEnum.Time, TimeUnitsEnum.s, -2, 1))
                Select Case unitsString
                    Case "kli"
                        returnUnits = New Units(exponent, unitsString, ConventionEnum.English,
                                                u,
                                                New Units(AtomCategoryEnum.Length, LengthUnitsEnum.[in], -1, 1))

                    Case "klf"
                        returnUnits = New Units(exponent, unitsString, ConventionEnum.English,
                                                u,
                                                New Units(AtomCategoryEnum.Length, LengthUnitsEnum.ft, -1, 1))
                    Case "ksi"
                        returnUnits = New Units(exponent, unitsString, ConventionEnum.English,
                                                u,
                                                New Units(AtomCategoryEnum.Length, LengthUnitsEnum.[in], -2, 1))
                    Case "ksf"
                        returnUnits = New Units(exponent, unitsString, ConventionEnum.English,
                                                u,
                                                New Units(AtomCategoryEnum.Length, LengthUnitsEnum.ft, -2, 1))
                    Case "kci"
                        returnUnits = New Units(exponent, unitsString, ConventionEnum.English,
                                                u,
                                                New Units(AtomCategoryEnum.Length, LengthUnitsEnum.[in], -3, 1))
                    Case "kcf"
                        returnUnits = New Units(exponent, unitsString, ConventionEnum.English,
                                                u,
                                                New Units(AtomCategoryEnum.Length, LengthUnitsEnum.ft, -3, 1))
                End Select

            ' lb and lbs scale the mass atom by 4.4482216152605, giving a constant of about
            ' 0.0044482 against 0.001 for N, so Convert(1, lbs, N) is about 4.448.
            Case "lb", "lbs"
                returnUnits = New Units(exponent, unitsString, ConventionEnum.English,
                                        New Units(AtomCategoryEnum.Mass, MassUnitsEnum.kg, 1, 4.4482216152605),
                                        New Units(AtomCategoryEnum.Length, LengthUnitsEnum.m, 1, 1),
                                        New Units(AtomCategoryEnum.Time, TimeUnitsEnum.s, -2, 1))

            ' Same pattern as the kip loads, built on lbs.
            Case "pli", "plf", "psi", "psf", "pci", "pcf"
                Dim u As Units = New Units(exponent, unitsString, ConventionEnum.English,
                             New Units(AtomCategoryEnum.Mass, MassUnitsEnum.kg, 1, 4.4482216152605),
                             New Units(AtomCategoryEnum.Length, LengthUnitsEnum.m, 1, 1),
                             New Units(AtomCategoryEnum.Time, TimeUnitsEnum.s, -2, 1))
                Select Case unitsString
                    Case "pli"
                        returnUnits = New Units(exponent, unitsString, ConventionEnum.English,
                                                u,
                                                New Units(AtomCategoryEnum.Length, LengthUnitsEnum.[in], -1, 1))

                    Case "plf"
                        returnUnits = New Units(exponent, unitsString, ConventionEnum.English,
                                                u,
                                                New Units(AtomCategoryEnum.Length, LengthUnitsEnum.ft, -1, 1))
                    Case "psi"
                        returnUnits = New Units(exponent, unitsString, ConventionEnum.English,
                                                u,
                                                New Units(AtomCategoryEnum.Length, LengthUnitsEnum.[in], -2, 1))
                    Case "psf"
                        returnUnits = New Units(exponent, unitsString, ConventionEnum.English,
                                                u,
                                                New Units(AtomCategoryEnum.Length, LengthUnitsEnum.ft, -2, 1))
                    Case "pci"
                        returnUnits = New Units(exponent, unitsString, ConventionEnum.English,
                                                u,
                                                New Units(AtomCategoryEnum.Length, LengthUnitsEnum.[in], -3, 1))
                    Case "pcf"
                        returnUnits = New Units(exponent, unitsString, ConventionEnum.English,
                                                u,
                                                New Units(AtomCategoryEnum.Length, LengthUnitsEnum.ft, -3, 1))
                End Select

            ' The prefix scales only the mass atom, so kN has constant 1 and N has 0.001. The
            ' prefix is kept in the custom name.
            Case "N"
                returnUnits = New Units(exponent, prefix & unitsString, ConventionEnum.StandardInternational,
                                        New Units(AtomCategoryEnum.Mass, MassUnitsEnum.kg, 1, prefixScalar),
                                        New Units(AtomCategoryEnum.Length, LengthUnitsEnum.m, 1, 1),
                                        New Units(AtomCategoryEnum.Time, TimeUnitsEnum.s, -2, 1))
            ' Pa is an N compound, with the prefix on its mass atom, times m to the -2. So kPa has
            ' constant 1 and MPa has 1000.
            Case "Pa"
                Dim u As Units = New Units(exponent, "N", ConventionEnum.StandardInternational,
                                        New Units(AtomCategoryEnum.Mass, MassUnitsEnum.kg, 1, prefixScalar),
                                        New Units(AtomCategoryEnum.Length, LengthUnitsEnum.m, 1, 1),
                                        New Units(AtomCategoryEnum.Time, TimeUnitsEnum.s, -2, 1))

                returnUnits = New Units(exponent, prefix & unitsString, ConventionEnum.StandardInternational,
                                        u, New Units(AtomCategoryEnum.Length, LengthUnitsEnum.m, -2, 1))
            ' kph is m scaled by 1000 over hr, and mph is mi over hr, with constants 1000/3600 and
            ' 1609.344/3600.
            Case "kph"
                returnUnits = New Units(exponent, unitsString, ConventionEnum.StandardInternational,
                                        New Units(AtomCategoryEnum.Length, LengthUnitsEnum.m, 1, 1000),
                                        New Units(AtomCategoryEnum.Time, TimeUnitsEnum.hr, -1, 1))
            Case "mph"
                returnUnits = New Units(exponent, unitsString, ConventionEnum.English,
                                        New Units(AtomCategoryEnum.Length, LengthUnitsEnum.mi, 1, 1),
                                        New Units(AtomCategoryEnum.Time, TimeUnitsEnum.hr, -1, 1))

            Case Else
                'String can not be parsed into either the returnUnits or toUnits.  
                Return False
        End Select
        If returnUnits Is Nothing Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Splits the units text on slashes. One part is a numerator, 1/x is a pure denominator, a/b is
    ''' a numerator over a denominator, and more than one slash fails. Each side may be a*b*c, or a
    ''' parenthesized group whose trailing exponent applies to every member, so (in*s)2/ft becomes
    ''' in2, s2 and ft to the -1 in one compound.
    ''' </summary>
    Private Shared Function TryParseUnitsComponents(ByVal unitsString As String, ByRef returnUnits As Units) As Boolean
        Select Case unitsString
            Case Else
                Dim numeratorList() As String = unitsString.Split("/"c)
                Dim expStr As String = ""
                If numeratorList.Length = 1 Then
                    If Not TrySplit(numeratorList(0), numeratorList, expStr) Then Return False
                    If numeratorList.Length = 1 Then
                        ' A single component is returned as the atom or named compound itself,
                        ' without a wrapper.
                        Return TryParseUnitsComponent(numeratorList(0) & expStr, returnUnits)
                        'one component
                    Else
                        Dim componentList(numeratorList.Length - 1) As Units
                        Dim lenCnt As Integer
                        For Each s As String In numeratorList
                            If Not TryParseUnitsComponent(s & expStr, componentList(lenCnt)) Then Return False
                            lenCnt += 1
                        Next
                        ' Several components become one compound named from its parts, such as
                        ' in*s.
                        returnUnits = New Units(componentList)
                        'multiple numerator component
                    End If

                ElseIf numeratorList.Length = 2 AndAlso numeratorList(0) = "1" Then
                    ' A literal 1 numerator makes every component a denominator, so 1/s2 gives s
                    ' to the -2.
                    If Not TrySplit(numeratorList(1), numeratorList, expStr) Then Return False
                    If numeratorList.Length = 1 Then
                        Return TryParseUnitsComponent(numeratorList(0) & expStr, returnUnits, True)
                        'one component
                    Else
                        Dim componentList(numeratorList.Length - 1) As Units
                        Dim lenCnt As Integer
                        For Each s As String In numeratorList
                            If Not TryParseUnitsComponent(s & expStr, componentList(lenCnt), True) Then Return False
                            lenCnt += 1
                        Next
                        returnUnits = New Units(componentList)
                        'multiple Numerator component
                    End If

                ElseIf numeratorList.Length = 2 Then
                    Dim numerator1() As String = Nothing
                    Dim numerator2() As String = Nothing
                    Dim expStr2 As String = ""
                    If Not TrySplit(numeratorList(0), numerator1, expStr) Then Return False
                    If Not TrySplit(numeratorList(1), numerator2, expStr2) Then Return False
                    ' Numerator and denominator components go into one flat array; only the
                    ' denominator ones get negative exponents.
                    Dim componentList(numerator1.Length + numerator2.Length - 1) As Units
                    Dim lenCnt As Integer
                    For Each s As String In numerator1
                        If Not TryParseUnitsComponent(s & expStr, componentList(lenCnt)) Then Return False
                        lenCnt += 1
                    Next
                    For Each s As String In numerator2
                        If Not TryParseUnitsComponent(s & expStr2, componentList(lenCnt), True) Then Return False
                        lenCnt += 1
                    Next
                    returnUnits = New Units(componentList)
                    'numerator is complex and denominator ex = exponent
                    'of the denominator is equal tothe exponent of any part of the numerator
                Else
                    'invalid string
                    Return False


                End If
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Splits one side of a slash on asterisks. A leading parenthesis must be closed, and the text
    ''' after the closing one becomes expStr for every member, so (in*ft)2 gives in and ft with
    ''' expStr 2. Empty text fails.
    ''' </summary>
    Private Shared Function TrySplit(ByVal s As String, ByRef ta() As String, ByRef expStr As String) As Boolean
        Dim m As Match
        If s.Length = 0 Then Return False
        expStr = ""
        If s(0) = "("c Then
            Dim regExpr As Regex = New Regex("\((.*)\)(.*)")
            m = regExpr.Match(s)
            If m.Success Then
                expStr = m.Result("$2")
                ta = m.Result("$1").Split("*".ToCharArray)
            Else
                Return False
            End If
        Else
            ta = s.Split("*".ToCharArray)
        End If
        Return True

    End Function


    ''' <summary>
    ''' Reads feet before an apostrophe and inches after it, in whole, decimal or
    ''' whole-plus-fraction form, then converts the total in feet to toUnits. 5'-6 1/2" gives 5 +
    ''' 6.5 / 12 feet, which is 66.5 when toUnits is in; 6.5" alone gives 6.5 / 12 feet.
    ''' </summary>
    Private Shared Function TryParseLengthString(ByVal inputString As String, ByVal toUnits As Units, ByRef number As Double) As Boolean
        Dim ftIn As Double

        Dim ft As Double
        Dim inStr As String
        If inputString Like "*'*" Then
            Dim index = inputString.IndexOf("'"c)
            Dim ftStr As String = inputString.Substring(0, index)
            If Not Double.TryParse(ftStr, ftIn) Then Return False
            ' The feet text must be a plain number. The apostrophe, hyphens and quotes are then
            ' trimmed from the inch part.
            inStr = inputString.Substring(index).Trim("'-""".ToCharArray)
        Else
            ftIn = 0
            inStr = inputString.Trim(""""c)
        End If
        If Array.IndexOf(inStr.ToCharArray, "/"c) <> -1 Then
            'The first character is a number
            Dim stringArray() As String = inStr.Split("- ".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
            ' At most a whole part and one fraction are allowed, split on hyphens or spaces, and
            ' the fraction needs exactly one slash. number serves as scratch space for the
            ' numerator before it receives the result.
            If stringArray.Length > 2 Then Return False
            If stringArray.Length = 2 Then
                If Not Double.TryParse(stringArray(0), ft) Then Return False
                stringArray = stringArray(1).Split("/".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
            Else
                stringArray = stringArray(0).Split("/".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
            End If

            If stringArray.Length <> 2 Then Return False
            If Not Double.TryParse(stringArray(0), number) Then Return False
            Dim denom As Double
            If Not Double.TryParse(stringArray(1), denom) Then Return False
            ft += number / denom
        ElseIf inStr <> "" Then
            If Not Double.TryParse(inStr, ft) Then Return False
        End If

        ' A fresh ft atom is the source, so a Nothing toUnits leaves the result in feet, and a
        ' non-length target makes TryConvert return False.
        Return TryConvert(ftIn + ft / 12, New Units(AtomCategoryEnum.Length, LengthUnitsEnum.ft), toUnits, number)

    End Function

#Region "Enumerations"

    ''' <summary>
    ''' Member values are stored in lAtomType; rad is the angle base, with constant 1.
    ''' </summary>
    Public Enum AngleUnitsEnum
        None
        rad
        deg
    End Enum

    ''' <summary>
    ''' Compound marks units built from components. Signatures hold only the five categories in
    ''' UnitsSignature.Keys, so None and Compound are never keys.
    ''' </summary>
    Public Enum AtomCategoryEnum
        ''' <summary>
        ''' For compound units.. busy when multiple atom categories are represented.
        ''' </summary>
        ''' <remarks></remarks>
        Compound = -1
        None
        Angle
        Currency
        Length
        Mass
        Time
    End Enum

    ''' <summary>
    ''' CompoundType == None means exponents all = 0.  Other is used (by default) when non of the below compound types are satisified.
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum CompoundTypeEnum
        ''' <summary>
        ''' GetUnitsType derives this from exponents alone, so different units with equal dimensions
        ''' share a type.
        ''' </summary>
        Other = -1
        None
        Acceleration
        Angle
        Area
        Currency
        Density
        Length
        Force 'pound * ft/s2
        ForcePerLength
        Mass
        Moment
        Pressure 'lb/in2 Stress (lb/in2) Modulus (lb/in2)
        Time
        Velocity
        Volume
        WeightDensity
    End Enum

    ''' <summary>
    ''' English is given to in, ft, mi and yd atoms and to the English custom compounds; SI to m, kg
    ''' and the SI custom compounds.
    ''' </summary>
    Public Enum ConventionEnum
        None
        StandardInternational
        English 'or US conventional
    End Enum

    ''' <summary>
    ''' Member names must match the names in CurrencyConversion.txt exactly, for Enum.Parse.
    ''' </summary>
    Public Enum CurrencyUnitsEnum
        None
        Dollars
        Euros
        Pesos
        Pounds
        Won
        Yen
        Yuan
    End Enum

    Public Enum LengthUnitsEnum
        None
        m = 1
        ''' <summary>
        ''' Starting in at 20 makes in, ft, mi and yd 20 to 23. The inch and foot formatters compare
        ''' lAtomType with these values.
        ''' </summary>
        [in] = 20
        ft
        mi
        yd
    End Enum

    ''' <summary>
    ''' kg is the only member; other masses are prefixed kg atoms.
    ''' </summary>
    Public Enum MassUnitsEnum
        None
        kg = 1
    End Enum

    ''' <summary>
    ''' Singular and plural members are separate values that share a constant, and each prints its
    ''' own text.
    ''' </summary>
    Public Enum TimeUnitsEnum
        None
        day = 1
        days
        hr
        hrs
        min
        ms
        s
        sec
        wday
        wdays
        wk
        wks
        wwk
        wwks
        yr
        yrs
    End Enum

#End Region

    ''' <summary>
    ''' Holds one Double per atom category. It serves as a unit's exponent signature, starting at 0,
    ''' and as its conversion constant signature, starting at 1, and it caches whether every value
    ''' is 0.
    ''' </summary>
    Private Class UnitsSignature
        ''' <summary>
        ''' Fixed category order used by every loop over signatures, including the order of base
        ''' atoms in GetSimplifiedUnits.
        ''' </summary>
        Public Shared Keys As AtomCategoryEnum() = {AtomCategoryEnum.Angle, AtomCategoryEnum.Currency,
                                      AtomCategoryEnum.Length, AtomCategoryEnum.Mass, AtomCategoryEnum.Time}

        Private lExponents As New Dictionary(Of AtomCategoryEnum, Double)
        ''' <summary>
        ''' True exactly when all values are 0; a constant signature, which starts at 1, starts out
        ''' not empty.
        ''' </summary>
        Private lIsEmpty As Boolean

        Public Sub New(ByVal initialValue As Double)
            lIsEmpty = (initialValue = 0)
            For Each category As AtomCategoryEnum In Keys
                lExponents.Add(category, initialValue)
            Next
        End Sub

        ''' <summary>
        ''' Indexing with a category outside Keys, such as Compound, throws because that key was
        ''' never added.
        ''' </summary>
        Default Public Property Item(ByVal key As AtomCategoryEnum) As Double
            Get
                Return lExponents(key)
            End Get
            Set(ByVal value As Double)
                ' An unchanged value returns early. From empty, only a non-zero value clears the
                ' flag. From non-empty, only setting 0 can make it empty, and that needs a rescan
                ' of all values.
                If value = lExponents(key) Then
                    Exit Property
                Else
                    lExponents(key) = value
                End If
                Dim exponent As Double
                If lIsEmpty Then
                    lIsEmpty = (value = 0)
                ElseIf value = 0 Then
                    lIsEmpty = True
                    For Each exponent In lExponents.Values
                        If exponent <> 0 Then
                            lIsEmpty = False
                            Exit For
                        End If
                    Next
                End If
            End Set
        End Property

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return lIsEmpty
            End Get
        End Property

        ''' <summary>
        ''' obj must be a UnitsSignature. Values are compared with an absolute tolerance of 1E-12.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim obj2 As UnitsSignature = CType(obj, UnitsSignature)
            For Each category As AtomCategoryEnum In Keys
                If Math.Abs(obj2(category) - Item(category)) > 0.000000000001 Then _
                    Return False
            Next
            Return True
        End Function

        ''' <summary>
        ''' Produces one "category = value" line per key, each ended by a line feed.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim returnStr As String = ""
            For Each category As AtomCategoryEnum In Keys
                returnStr = returnStr & category.ToString & " = " & lExponents(category).ToString & Chr(10)
            Next
            Return returnStr
        End Function
    End Class
End Class
