Imports System.Reflection

''' <summary>
''' Speicfies a class for validating numbers.
''' </summary>
''' <remarks></remarks>
Public Class NumericValidationRules

    Private lAllowBlank As Boolean = True
    Private lExclusiveMax As Boolean
    Private lExclusiveMin As Boolean
    Private lIsIntegralValue As Boolean
    Private lMaximum As Double = 1
    Private lMinimum As Double = 0
    Private lNumber As Double
    Private lUseRange As UseRangeEnum = UseRangeEnum.None

    ''' <summary>
    ''' Gets/Sets a value specifying whether blanks are 
    ''' allowed.  Default is True. If True, NumericRangeEnum must be ValueRangeEnum.None
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AllowBlank As Boolean
        Get
            Return lAllowBlank
        End Get
        Set(value As Boolean)
            lAllowBlank = value
        End Set
    End Property

    ''' <summary>
    ''' Gets/sets a value specifying whether the equality is included (False) or 
    ''' excluded (True). Default is False.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ExclusiveMax As Boolean
        Get
            Return lExclusiveMax
        End Get
        Set(value As Boolean)
            lExclusiveMax = value
        End Set
    End Property

    ''' <summary>
    ''' Gets/sets a value specifying whether the equality is included (False) or 
    ''' excluded (True). Default is False.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ExclusiveMin As Boolean
        Get
            Return lExclusiveMin
        End Get
        Set(value As Boolean)
            lExclusiveMin = value
        End Set
    End Property

    Public Property IsIntegralValue As Boolean
        Get
            Return lIsIntegralValue
        End Get
        Set(value As Boolean)
            ' Rounding happens only on the False to True change. Math.Round rounds halves to
            ' even, so 2.5 becomes 2 and 3.5 becomes 4.
            If value = lIsIntegralValue Then Exit Property
            lIsIntegralValue = value
            If lIsIntegralValue Then lNumber = Math.Round(lNumber)
        End Set
    End Property

    ''' <summary>
    ''' Gets/sets a value specifying the upper limit to the range of 
    ''' valid numbers.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Maximum As Double
        Get
            Return lMaximum
        End Get
        Set(value As Double)
            If lUseRange = UseRangeEnum.Both Then
                ' Under Both, a maximum below the minimum throws, and so does one equal to it
                ' when either bound is exclusive. Equal inclusive bounds are accepted, which
                ' admits a single value.
                If value < lMinimum OrElse value = lMinimum AndAlso (lExclusiveMin Or lExclusiveMax) Then Throw New Exception("Invalid: Maximum must be greater than Minimum")
            End If
            lMaximum = value
        End Set
    End Property

    ''' <summary>
    ''' Gets/sets a value specifying the lower limit to the range of 
    ''' valid numbers.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Minimum As Double
        Get
            Return lMinimum
        End Get
        Set(value As Double)
            If lUseRange = UseRangeEnum.Both Then
                ' Same rule as Maximum, seen from the lower bound.
                If value > lMaximum OrElse value = lMaximum AndAlso (lExclusiveMin Or lExclusiveMax) Then Throw New Exception("Invalid: Maximum must be greater than Minimum")
            End If
            lMinimum = value
        End Set
    End Property

    ''' <summary>
    ''' Gets a value equal to the last valid number returned by the 
    ''' ValidText method.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Number As Double
        Get
            Return lNumber
        End Get
        Friend Set(value As Double)
            lNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Gets/sets a value specifying the type of range used to 
    ''' define the set of valid numbers.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property UseRange As UseRangeEnum
        Get
            Return lUseRange
        End Get
        Set(value As UseRangeEnum)
            ' Changing the mode overwrites the bounds it no longer uses with 0. A switch to
            ' None and back to Both therefore yields the range 0 to 1. Both with Minimum 5 and
            ' Maximum 5 raises Maximum to 6.
            lUseRange = value
            Select Case value
                Case UseRangeEnum.Both
                    If lMinimum >= lMaximum Then lMaximum = lMinimum + 1
                Case UseRangeEnum.Maximum
                    lMinimum = 0
                Case UseRangeEnum.Minimum
                    lMaximum = 0
                Case UseRangeEnum.None
                    lMaximum = 0
                    lMinimum = 0
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Produces a message such as "Invalid Entry:text must be numeric, greater than or equal to
    ''' &lt;min&gt; and less than &lt;max&gt;. Blanks are not allowed." Here &lt;min&gt; and
    ''' &lt;max&gt; are formatted with units when units is not Nothing.
    ''' </summary>
    Private Sub GetErrorMessage(ByRef errMsg As String, units As Units)

        ' This subroutine sets errMsg equal to a string indicating the possible error.

        Dim maxstr As String
        Dim minstr As String
        If units Is Nothing Then
            minstr = Math1.Format(lMinimum)
            maxstr = Math1.Format(lMaximum)
        Else
            minstr = Units.GetFormattedString(lMinimum, units, "")
            maxstr = Units.GetFormattedString(lMaximum, units, "")
        End If

        errMsg = "Invalid Entry:"
        errMsg &= "text must be numeric"
        'Get the range message if applicable

        If lUseRange = UseRangeEnum.Minimum OrElse lUseRange = UseRangeEnum.Both Then
            If lExclusiveMin Then
                errMsg &= ", greater than " & minstr
            Else
                errMsg &= ", greater than or equal to " & minstr
            End If
        End If

        ' Under Both, " and " joins the two clauses. A lone maximum clause needs its own
        ' leading ", ", which a lone minimum clause already has.
        If lUseRange = UseRangeEnum.Both Then
            errMsg &= " and "
        ElseIf lUseRange = UseRangeEnum.Maximum Then
            errMsg &= ", "
        End If

        If lUseRange = UseRangeEnum.Maximum OrElse lUseRange = UseRangeEnum.Both Then
            If lExclusiveMax Then
                errMsg &= "less than " & maxstr
            Else
                errMsg &= "less than or equal to " & maxstr
            End If
        End If
        errMsg &= ". "

        ' This is appended whenever blanks are disallowed, even if the entry was not blank.
        If Not lAllowBlank Then
            errMsg &= "Blanks are not allowed."
        End If

    End Sub


    ''' <summary>
    ''' Returns a new NumericValidationRules object 
    ''' as defined by a NumericValidationAttributes attribute on the property 
    ''' propertyName of obj, or returns Nothing if there is none.
    ''' </summary>
    ''' <param name="obj">a class instance containing the property with the specified name.</param>
    ''' <param name="propertyName">the name of the property of obj for which the ValidationRules object is being requested.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetValidationRulesFromAttribute(ByVal obj As Object, ByVal propertyName As String) As NumericValidationRules
        Dim pi As PropertyInfo = Reflection.GetPropertyInfo(obj, propertyName, Nothing, Nothing, Nothing, Nothing)
        ' With inherit False, an attribute on an overridden base property is not seen.
        Dim ca() = pi.GetCustomAttributes(GetType(NumericValidationAttributes), False)
        If ca.Length > 1 Then Throw New Exception("Multiple numeric range attributes set.")
        Dim valRules As New NumericValidationRules
        If ca.Length = 1 Then
            Dim attrib As NumericValidationAttributes = ca(0)
            ' Bounds are copied before UseRange because the Minimum and Maximum setters check
            ' only under Both. Setting Both first would throw for, say, Minimum 10 against the
            ' default Maximum 1.
            valRules.Minimum = attrib.Minimum
            valRules.Maximum = attrib.Maximum
            valRules.ExclusiveMin = attrib.ExclusiveMin
            valRules.ExclusiveMax = attrib.ExclusiveMax
            valRules.AllowBlank = attrib.AllowBlank
            valRules.UseRange = attrib.UseRange
            Return valRules
        End If
        ' Nothing means the property has no attribute. The rules object allocated above is
        ' discarded.
        Return Nothing
    End Function

    ''' <summary>
    ''' validationRules must not be Nothing, because its members are set in place. With no
    ''' attribute it returns False and validationRules is left unchanged.
    ''' </summary>
    Public Shared Function SetValidationRulesFromAttribute(ByRef validationRules As NumericValidationRules, pi As PropertyInfo) As Boolean

        ' This function gets NumericValidationRules from the attribute  on the property pi, if any, 
        ' and sets validationRules from those attributes.  It returns True if there is a ValidationAtribute on the property pi.



        Dim ca() = pi.GetCustomAttributes(GetType(NumericValidationAttributes), False)
        If ca.Length = 1 Then
            Dim attrib As NumericValidationAttributes = ca(0)
            ' UseRange is cleared first so these setters do not check against the old
            ' bounds. UseRange is copied last.
            validationRules.UseRange = UseRangeEnum.None
            validationRules.Minimum = attrib.Minimum
            validationRules.Maximum = attrib.Maximum
            validationRules.ExclusiveMin = attrib.ExclusiveMin
            validationRules.ExclusiveMax = attrib.ExclusiveMax
            validationRules.AllowBlank = attrib.AllowBlank
            validationRules.UseRange = attrib.UseRange
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns True if the text is a valid number, else 
    ''' returns False and sets errMsg to reflect the appropriate error.
    ''' </summary>
    ''' <param name="number">the number to be validated.</param>
    ''' <param name="assignNumberProperty">a value indicating whether the method should set Number = Number if True.
    ''' </param>
    ''' <param name="units">the units used if errMsg must be set</param>
    ''' <param name="errMsg">if the method returns False, errMsg is set 
    ''' equal to an appropriate error message.  The method does not modify 
    ''' errMsg if it returns True.</param>
    ''' <returns></returns>
    ''' <remarks>If assignNumberProperty = True, the Number property of the 
    ''' TextRange is set equal to the number represented by the text if the method 
    ''' returns True.  Number is not changed if the method returns False or if 
    ''' assignNumberProperty = False.</remarks>
    Public Function ValidateNumber(ByVal number As Double, assignNumberProperty As Boolean, ByVal units As Units, ByRef errMsg As String) As Boolean

        Dim valid As Boolean
        ' With no range, NaN and infinity are accepted, and the integer check skips them.
        If lUseRange = UseRangeEnum.None Then
            If lIsIntegralValue AndAlso Not Math1.IsInfiniteOrNaN(number) AndAlso number <> Math.Round(number) Then
                errMsg = "Integer value expected."
                Return False
            End If
            valid = True
        Else
            ' With a range, NaN and infinity are rejected before any bound comparison.
            If Math1.IsInfiniteOrNaN(number) Then
                errMsg = "Infinite or NaN values not allowed."
                Return False
            End If
            If lIsIntegralValue AndAlso number <> Math.Round(number) Then
                errMsg = "Integer value expected."
                Return False
            End If
            ' Slots 0 and 2 say whether the maximum and minimum apply, and slots 1 and 3
            ' whether they are met. A bound counts only when it applies. With Minimum mode and
            ' an exclusive minimum of 0, the value 0 fails and 0.001 passes.
            Dim validators(3) As Boolean
            validators(0) = (lUseRange = UseRangeEnum.Maximum OrElse lUseRange = UseRangeEnum.Both)
            validators(1) = (lExclusiveMax And number < lMaximum) OrElse (Not lExclusiveMax And number <= lMaximum)
            validators(2) = (lUseRange = UseRangeEnum.Minimum OrElse lUseRange = UseRangeEnum.Both)
            validators(3) = (lExclusiveMin And number > lMinimum) OrElse (Not lExclusiveMin And number >= lMinimum)

            If (Not validators(0) OrElse validators(1)) AndAlso (Not validators(2) OrElse validators(3)) Then
                valid = True
            Else
                valid = False
            End If
        End If

        If valid Then
            ' Number changes only on success and only when assignNumberProperty is True.
            If assignNumberProperty Then lNumber = number
            Return True
        Else
            GetErrorMessage(errMsg, units)
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns True if the text is a valid number, else 
    ''' returns False and sets errMsg to reflect the appropriate error.
    ''' </summary>
    ''' <param name="txt">the text to be validated.</param>
    ''' <param name="assignNumberProperty">a value indicating whether the method should set Number = Number if True.
    ''' </param>
    ''' <param name="units">the units used if errMsg must be set</param>
    ''' <param name="errMsg">if the method returns False, errMsg is set 
    ''' equal to an appropriate error message.  The method does not modify 
    ''' errMsg if it returns True.</param>
    ''' <returns></returns>
    ''' <remarks>If returnNumber=True, the Number property of the 
    ''' TextRange is set equal to the number represented by the text if the method 
    ''' returns True.  Number is not changed if the method returns False or if 
    ''' setNumberProperty = False.</remarks>
    Public Function ValidateText(ByVal txt As String, ByVal assignNumberProperty As Boolean, ByVal units As Units, ByRef errMsg As String) As Boolean
        ' This function returns True if the object should publish the Change Event.
        ' This function returns False if the object raises an error or should 
        ' simply reset the text to the original value.

        Dim valid As Boolean
        Dim number As Double
        ' A blank passes before any range check and, when assignNumberProperty is True, sets
        ' Number to 0 even if 0 lies outside the range. VB treats Nothing as
        ' equal to "", so Nothing takes this path too.
        If txt = "" AndAlso lAllowBlank Then
            If assignNumberProperty Then lNumber = 0
            Return True
        End If

        ' Parsing uses the current culture and allows thousands separators, so "1,000" is read
        ' as 1000 in cultures that use a comma for thousands. A blank that is not allowed
        ' fails here.
        If Double.TryParse(txt, number) Then
            valid = True
        Else
            valid = False
        End If
        If valid Then
            Return ValidateNumber(number, assignNumberProperty, units, errMsg)
        Else
            ' A parse failure gets the full range message, not one specific to the parse.
            GetErrorMessage(errMsg, units)
            Return False
        End If

    End Function

End Class
