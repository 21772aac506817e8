' Turns a GeneralValue into something that can be measured and drawn as part of an expression.
' OnValueChanged rebuilds the value atom, and the units atom for numbers, whenever the value
' changes. Measure uses those atoms to work out width, ascent and height, and Draw places them
' left to right with an implied-times gap between value and units. The isSizeUpdated flag is the
' shared size cache: value changes, render-mode changes, InvalidateSize and some property setters
' clear it, while Measure and SetSize set it. SetSize imposes a size from outside and marks it
' direct, which makes Draw right-justify numbers.
Imports System.Drawing

Namespace MathExpressions
    Public Class GeneralValueGraphical
        Inherits GeneralValue
        Implements IGraphical

#Region "Private class members"

        ''' <summary>
        ''' Implied multiplication operator atom; only its width is used, as the gap between the
        ''' value and its units, so both constructors create it before anything can measure or draw.
        ''' </summary>
        Private atomTimesImplied As AtomOperator
        ''' <summary>
        ''' Stays Nothing unless the value is a number whose units parsed; currency units are drawn
        ''' before the value and all other units after it.
        ''' </summary>
        Private unitsAtom As AtomUnits
        ''' <summary>
        ''' Atom that renders the value itself; OnValueChanged and SetError replace it, and the
        ''' parameterless constructor starts it as "No value" text.
        ''' </summary>
        Private atomValue As Atom
        Private lExponentLevel As Integer
        Private lHasError As Boolean
        ''' <summary>
        ''' Set by SetSize and cleared when Measure actually recomputes, so it records whether the
        ''' current size was imposed rather than measured.
        ''' </summary>
        Private lIsSizeSetDirect As Boolean
        ''' <summary>
        ''' Size cache flag: while it is true both Measure overloads return without recomputing (the
        ''' text overload also requires the same layout width).
        ''' </summary>
        Private isSizeUpdated As Boolean
        Private lParentExpression As IExpression
        Private lRenderArrayCompact As Boolean
        ''' <summary>
        ''' Both constructors overwrite this default with the parent expression's render mode.
        ''' </summary>
        Private lRenderTextMode As TextRenderer.RenderModeEnum = TextRenderer.RenderModeEnum.Default

#End Region

#Region "Protected class members"

        Protected lAscent As Single
        Protected lSize As System.Drawing.SizeF

#End Region

#Region "Class properties"

        Friend Property Ascent As Single Implements IGraphical.Ascent
            Get
                Return lAscent
            End Get
            Set(value As Single)
                lAscent = value
            End Set
        End Property

        Friend ReadOnly Property Descent As Single Implements IGraphical.Descent
            Get
                ' Derived rather than stored, so it stays consistent whenever Height or Ascent
                ' changes; for example, height 20 and ascent 14 give a descent of 6.
                Return Height - lAscent
            End Get
        End Property

        Friend Property ExponentLevel As Integer Implements IGraphical.ExponentLevel
            Get
                Return lExponentLevel
            End Get
            Set(value As Integer)
                lExponentLevel = value
            End Set
        End Property

        Public ReadOnly Property HasError As Boolean
            Get
                Return lHasError
            End Get
        End Property

        Friend Property Height As Single Implements IGraphical.Height
            Get
                Return lSize.Height
            End Get
            Set(value As Single)
                lSize.Height = value
            End Set
        End Property

        Public ReadOnly Property IsSizeSetDirect As Boolean
            Get
                Return lIsSizeSetDirect
            End Get
        End Property

        Friend ReadOnly Property ParentExpression As IExpression Implements IGraphical.ParentExpression
            Get
                Return lParentExpression
            End Get
        End Property

        Public Property RenderArrayCompact As Boolean
            Get
                Return lRenderArrayCompact
            End Get
            Set(value As Boolean)
                lRenderArrayCompact = value
                ' The cache is cleared only for array values, so other value types keep their
                ' measured size when this flag changes.
                If ValueType = ValueTypeEnum.Array Then isSizeUpdated = False
            End Set
        End Property

        Public Property RenderTextMode As TextRenderer.RenderModeEnum
            Get
                Return lRenderTextMode
            End Get
            Set(value As TextRenderer.RenderModeEnum)
                ' Returning early on an unchanged mode avoids invalidating a valid cached size.
                If lRenderTextMode = value Then Return
                lRenderTextMode = value
                If ValueType = ValueTypeEnum.Text Then
                    ' The cast relies on OnValueChanged having built an AtomText for text values.
                    CType(atomValue, AtomText).RenderMode = value
                    isSizeUpdated = False
                End If
            End Set
        End Property

        Friend Property Size As System.Drawing.SizeF Implements IGraphical.Size
            Get
                Return lSize
            End Get
            Set(value As System.Drawing.SizeF)
                lSize = value
            End Set
        End Property

        Friend Property Width As Single Implements IGraphical.Width
            Get
                Return lSize.Width
            End Get
            Set(value As Single)
                lSize.Width = value
            End Set
        End Property

#End Region

#Region "Public class methods (available to library clients)"

        ''' <summary>
        ''' Sets ignoreChange first, so any OnValueChanged raised during GeneralValue.Assign returns
        ''' early and does not rebuild the atoms that are copied next. The atoms are cloned against
        ''' the destination's parent expression, not the source's.
        ''' </summary>
        Public Shared Shadows Sub Assign(source As GeneralValueGraphical, destination As GeneralValueGraphical)
            destination.ignoreChange = True
            GeneralValue.Assign(source, destination)
            destination.lAscent = source.lAscent
            destination.atomTimesImplied = CType(source.atomTimesImplied.Clone(destination.ParentExpression), AtomOperator)
            If (source.unitsAtom IsNot Nothing) Then
                destination.unitsAtom = CType(source.unitsAtom.Clone(destination.ParentExpression), AtomUnits)
            End If
            destination.atomValue = source.atomValue.Clone(destination.ParentExpression)
            destination.lExponentLevel = source.lExponentLevel
            destination.lHasError = source.lHasError
            destination.lIsSizeSetDirect = source.lIsSizeSetDirect
            ' The cache flag is copied together with lSize and lAscent, so the destination can
            ' draw without re-measuring.
            destination.isSizeUpdated = source.isSizeUpdated
            destination.lRenderArrayCompact = source.lRenderArrayCompact
            destination.lRenderTextMode = source.lRenderTextMode
            destination.lSize = source.lSize
            destination.ignoreChange = False
        End Sub

        ''' <summary>
        ''' Does the same copy as Assign, but into a new instance bound to the given parent
        ''' expression, which may differ from this one's parent.
        ''' </summary>
        Public Shadows Function Clone(parentExpression As IExpression) As GeneralValueGraphical
            Dim copy As New GeneralValueGraphical(parentExpression)
            copy.ignoreChange = True
            GeneralValue.Assign(Me, copy)
            copy.lAscent = lAscent
            copy.atomTimesImplied = CType(atomTimesImplied.Clone(parentExpression), AtomOperator)
            If (unitsAtom IsNot Nothing) Then
                copy.unitsAtom = CType(unitsAtom.Clone(parentExpression), AtomUnits)
            End If
            copy.atomValue = atomValue.Clone(parentExpression)
            copy.lExponentLevel = lExponentLevel
            copy.lHasError = lHasError
            copy.lIsSizeSetDirect = lIsSizeSetDirect
            copy.isSizeUpdated = isSizeUpdated
            copy.lRenderArrayCompact = lRenderArrayCompact
            copy.lRenderTextMode = lRenderTextMode
            copy.lSize = lSize
            copy.ignoreChange = False
            Return copy
        End Function

        Public Sub Draw(g As System.Drawing.Graphics, anchor As System.Drawing.PointF, pen As System.Drawing.Pen) Implements IGraphical.Draw
            ' Draw graphic at the specified location.

            Dim current As PointF = anchor
            If g Is Nothing Then
                TryWriteDumpMsg("nullRef", "GeneralValueGraphical.Draw: g is null")
            ElseIf pen Is Nothing Then
                TryWriteDumpMsg("nullRef", "GeneralValueGraphical.Draw: pen is null")
            Else
                ' A directly set size on a number means the number is drawn right-justified within
                ' that size rather than laid out with units.
                If (lIsSizeSetDirect AndAlso Me.ValueType = ValueTypeEnum.Number) Then
                    ' In this case, caller will be previewing the number in the editor box.
                    AtomNumber.DrawRightJustified(CType(atomValue, AtomNumber), g, current, pen)
                Else
                    ' Currency units come first; for example, with a units width of 10 and a gap
                    ' of 3, the value is drawn at anchor.X + 13.
                    If (unitsAtom IsNot Nothing AndAlso unitsAtom.Units.CompoundType = Units.CompoundTypeEnum.Currency) Then
                        unitsAtom.Draw(g, current, pen)
                        current.X += (unitsAtom.Width + atomTimesImplied.Width)
                    End If
                    If (atomValue Is Nothing) Then
                        TryWriteDumpMsg("nullRef", "GeneralValueGraphical.Draw: Me.atomValue is null")
                    Else
                        atomValue.Draw(g, current, pen)
                        ' Non-currency units follow the value after the implied-times gap; current
                        ' is a copied PointF, so the caller's anchor is not moved.
                        If (unitsAtom IsNot Nothing AndAlso unitsAtom.Units.CompoundType <> Units.CompoundTypeEnum.Currency) Then
                            current.X += (atomValue.Width + atomTimesImplied.Width)
                            unitsAtom.Draw(g, current, pen)
                            current.X += unitsAtom.Width
                        End If
                    End If
                End If
            End If
        End Sub

        Public Sub InvalidateSize()
            ' Forces the next Measure call to recompute instead of returning the cached size.
            isSizeUpdated = False
            If Me.ValueType = ValueTypeEnum.Array Then
            End If
        End Sub

        ''' <summary>
        ''' Only text values use layoutWidth; every other type falls through to the cached
        ''' Measure(g). A text value whose cached atom width equals layoutWidth is not measured
        ''' again, for example after measuring at 200 with an atom width of 200.
        ''' </summary>
        Public Sub Measure(g As System.Drawing.Graphics, layoutWidth As Single)
            If (ValueType = ValueTypeEnum.Text) Then
                If (isSizeUpdated AndAlso layoutWidth = atomValue.Width) Then Return
                lIsSizeSetDirect = False
                CType(atomValue, AtomText).Measure(g, layoutWidth)
                Me.Width = atomValue.Width
                lAscent = atomValue.Ascent
                Me.Height = atomValue.Ascent + atomValue.Descent
                isSizeUpdated = True
            Else
                Me.Measure(g)
            End If
        End Sub

        ''' <summary>
        ''' Ascent and descent start from the baseline offsets of the Greek and default fonts at
        ''' level 0, so the line is never shorter than those fonts even for a small atom. With font
        ''' ascent 12 and descent 4, a value of width 30, ascent 10 and descent 3, a gap of 4, and
        ''' units of width 20 and ascent 13, the result is width 54, ascent 13 and height 17.
        ''' </summary>
        Public Sub Measure(g As System.Drawing.Graphics) Implements IGraphical.Measure
            ' Measure and set size and ascent of graphical object.
            Dim maxAscent As Single
            Dim maxDescent As Single
            Dim greekFont As Font
            Dim defaultFont As Font
            If isSizeUpdated Then Return
            lIsSizeSetDirect = False
            ' Requires a parent expression; both constructors store one before any measuring can
            ' happen.
            greekFont = lParentExpression.GetFont(0, FontContextEnum.Greek)
            defaultFont = lParentExpression.GetFont(0, FontContextEnum.Default)
            maxAscent = Math.Max(TextRenderer.GetBaselineOffset(greekFont, g, TextRenderer.OffsetReferenceEnum.Top), TextRenderer.GetBaselineOffset(defaultFont, g, TextRenderer.OffsetReferenceEnum.Top))
            maxDescent = Math.Max(TextRenderer.GetBaselineOffset(greekFont, g, TextRenderer.OffsetReferenceEnum.Bottom), TextRenderer.GetBaselineOffset(defaultFont, g, TextRenderer.OffsetReferenceEnum.Bottom))
            atomValue.Measure(g)
            maxAscent = Math.Max(atomValue.Ascent, maxAscent)
            maxDescent = Math.Max(atomValue.Descent, maxDescent)
            Me.Width = atomValue.Width
            atomTimesImplied.Measure(g)
            If (unitsAtom IsNot Nothing) Then
                ' If the graphical object includes units:
                unitsAtom.Measure(g)
                ' The gap is only added when there are units, so a bare value is exactly as wide
                ' as its atom.
                Me.Width += atomTimesImplied.Width + unitsAtom.Width
                maxAscent = Math.Max(unitsAtom.Ascent, maxAscent)
                maxDescent = Math.Max(unitsAtom.Descent, maxDescent)
            End If
            lAscent = maxAscent
            Me.Height = maxAscent + maxDescent
            isSizeUpdated = True
        End Sub

#End Region

#Region "Friend class methods (available only internal to library)"

        ''' <summary>
        ''' The parent and the operator atom are set up before GeneralValue.Assign, so anything
        ''' Assign triggers in OnValueChanged already has lParentExpression to build atoms with.
        ''' </summary>
        Friend Sub New(parentExpression As IExpression, value As GeneralValue)
            MyBase.New()
            lParentExpression = parentExpression
            lRenderTextMode = CType(parentExpression.RenderTextMode, TextRenderer.RenderModeEnum)
            ' Subscribing lets a render-mode change on the parent invalidate this object's cached
            ' size.
            AddHandler lParentExpression.RenderModeChanged, AddressOf ParentExpression_RenderModeChanged
            atomTimesImplied = New AtomOperator(parentExpression, OperatorTypeEnum.TimesImplied)
            GeneralValue.Assign(value, Me)
        End Sub

        Friend Sub New(parentExpression As IExpression)
            MyBase.New()
            lParentExpression = parentExpression
            lRenderTextMode = CType(parentExpression.RenderTextMode, TextRenderer.RenderModeEnum)
            AddHandler lParentExpression.RenderModeChanged, AddressOf ParentExpression_RenderModeChanged
            atomTimesImplied = New AtomOperator(parentExpression, OperatorTypeEnum.TimesImplied)
            ' Placeholder text so Measure and Draw have an atom before any value is assigned.
            atomValue = New AtomText(lParentExpression, "No value")
        End Sub

#End Region

#Region "Protected class methods (available to this class and descendent classes)"

        ''' <summary>
        ''' Each real change clears the error flag and the size cache, then rebuilds atomValue for
        ''' the current type; only numbers can keep a units atom. Calls made with ignoreChange set,
        ''' during Assign or Clone, skip all of this.
        ''' </summary>
        Protected Overrides Sub OnValueChanged(e As EventArgs)
            Dim graphic As GeneralValue
            If (ignoreChange) Then Return
            lHasError = False
            isSizeUpdated = False
            graphic = Me
            Select Case (graphic.ValueType)
                Case ValueTypeEnum.Array
                    atomValue = New AtomArray(lParentExpression, graphic)
                    unitsAtom = Nothing
                Case ValueTypeEnum.Boolean
                    atomValue = New AtomBoolean(lParentExpression, graphic.Boolean)
                    unitsAtom = Nothing
                Case ValueTypeEnum.Date
                    ' Dates are shown between # delimiters using dateFormat.
                    atomValue = New AtomDate(lParentExpression, "#" + lDate.ToString(dateFormat) + "#", lDate)
                    unitsAtom = Nothing
                Case ValueTypeEnum.Number
                    atomValue = AtomNumber.GetNumberAtom(lParentExpression, lNumber)
                    If (Me.Units Is Nothing) Then
                        unitsAtom = Nothing
                    ElseIf (Not AtomUnits.TryParse(lParentExpression, lUnits.ToString(), unitsAtom)) Then
                        atomValue = New AtomText(lParentExpression, "(couldn't parse units)") : unitsAtom = Nothing
                    End If
                Case ValueTypeEnum.Text
                    atomValue = New AtomText(lParentExpression, graphic.Text, lRenderTextMode)
                    unitsAtom = Nothing
                Case Else
                    atomValue = New AtomText(lParentExpression, "(?)") : unitsAtom = Nothing
            End Select
            ' The base handler runs last, after the atoms have been rebuilt.
            MyBase.OnValueChanged(e)
        End Sub

#End Region

#Region "Private class methods (can't be called outside this class)"

        Private Sub ParentExpression_RenderModeChanged(sender As Object, e As EventArgs)
            ' Only the cache is cleared; the atoms stay, and the next Measure picks up the new
            ' mode.
            isSizeUpdated = False
        End Sub

#End Region

#Region "Error, size and text methods"

        Public Sub SetError(msg As String)
            ' Clear runs first so that anything it triggers cannot overwrite the error text and
            ' flag set afterwards; lHasError stays true until the next handled value change.
            GeneralValue.Clear(Me)
            atomValue = New AtomText(lParentExpression, msg)
            unitsAtom = Nothing
            lHasError = True
        End Sub

        ''' <summary>
        ''' Imposes an externally computed size: it pushes the size down to number and text atoms
        ''' and marks the cache valid so Measure keeps the imposed values.
        ''' </summary>
        Friend Shared Sub SetSize(val As GeneralValueGraphical, ascent As Single, size As System.Drawing.SizeF)
            val.lIsSizeSetDirect = True
            val.lAscent = ascent
            val.lSize = size
            If val.ValueType = ValueTypeEnum.Number Then
                AtomNumber.SetSize(CType(val.atomValue, AtomNumber), ascent, size)
            ElseIf val.ValueType = ValueTypeEnum.Text Then
                AtomText.SetSize(CType(val.atomValue, AtomText), ascent, size)
            End If
            val.isSizeUpdated = True
        End Sub

        ''' <summary>
        ''' Arrays are written row by row, with commas between columns and semicolons between rows,
        ''' so a 2x2 array gives "[1,2;3,4]". Numbers use the parent expression's format for that
        ''' number and have their units appended after a space.
        ''' </summary>
        Public Overrides Function ToString() As String
            Select Case ValueType
                Case ValueTypeEnum.Array
                    Dim result As String = "["
                    Dim item As GeneralValue
                    ' The bounds are inclusive upper indices, hence To rather than To bound - 1.
                    For i As Integer = 0 To ArrayRowBound
                        For j As Integer = 0 To ArrayColumnBound
                            item = lArray(i, j)
                            If item.ValueType = ValueTypeEnum.Number Then
                                If item.Units Is Nothing Then
                                    result &= item.Number.ToString(lParentExpression.GetNumberFormat(item.Number))
                                Else
                                    result = result & item.Number.ToString(lParentExpression.GetNumberFormat(item.Number)) & " " & item.Units.ToString()
                                End If
                            Else
                                result &= item.ToString()
                            End If
                            If j <> ArrayColumnBound Then
                                result &= ","
                            End If
                        Next
                        If i <> ArrayRowBound Then
                            result &= ";"
                        End If
                    Next
                    Return result & "]"
                Case ValueTypeEnum.Boolean
                    Return lBoolean.ToString()
                Case ValueTypeEnum.Date
                    Return lDate.ToString(dateFormat)
                Case ValueTypeEnum.None
                    Return "No value"
                Case ValueTypeEnum.Number
                    If lUnits Is Nothing Then
                        Return lNumber.ToString(lParentExpression.GetNumberFormat(lNumber))
                    End If
                    Return lNumber.ToString(lParentExpression.GetNumberFormat(lNumber)) & " " & lUnits.ToString()
                Case ValueTypeEnum.Text
                    Return lText
                Case Else
                    Return ""
            End Select
        End Function

#End Region

    End Class

End Namespace
