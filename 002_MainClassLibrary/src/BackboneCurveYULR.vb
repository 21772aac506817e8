''' <summary>
''' Models a piecewise-linear force–deformation curve with a negative side (suffix 0, stored as
''' positive magnitudes) and a positive side (suffix 1), each defined by FY, FU, CR and the
''' deformations DU, DL, DR, DX, plus one elastic slope Ke shared by both sides. Every setter and
''' Assign ends in OnChanged, which reruns CheckIfValid to recompute the cached DY, FR, KH and KL
''' and sets IsValid, then raises Changed. The shared evaluators GetForceAt, GetForceAndStiffnessAt,
''' GetStiffnessAt and GetBackbone read only those cached values and throw unless IsValid is True.
''' BackboneSymmetry decides which side accepts edits, mirrors edits in Symmetric mode, and zeroes
''' the unused side in the one-sided modes.
''' </summary>
Public Class BackboneCurveYULR
	Implements IRaisesObjectChangedEvent
	Implements IUnitsProvider

	''' <summary>
	''' Cached result of the last CheckIfValid. It starts False and only OnChanged refreshes it, so
	''' after New it stays False until a setter or Assign runs, and every evaluator throws until
	''' then.
	''' </summary>
	Protected lIsValid As Boolean
	Protected lKe As Double
	Protected lName As String
	''' <summary>
	''' Holds "OK" or the first broken rule only, because CheckIfValid returns at its first failure.
	''' </summary>
	Protected lValidationLog As String
	''' <summary>
	''' Unit sets for deformation, force and stiffness values; Assign reads them on both curves to
	''' build conversion factors.
	''' </summary>
	Protected lUnitsDeformation As Units
	Protected lUnitsForce As Units
	Protected lUnitsStiffness As Units

	''' <summary>
	''' Codes accepted by GetUnits; any other code yields Nothing.
	''' </summary>
	Public Const UnitsType_Deformation As Integer = 0
	Public Const UnitsType_Force As Integer = 1
	Public Const UnitsType_Stiffness As Integer = 2

	Public Event Changed As ObjectChangedEventHandler Implements IRaisesObjectChangedEvent.Changed

	Public ReadOnly Property IsValid As Boolean
		Get
			Return Me.lIsValid
		End Get
	End Property

	<NumericValidationAttributes(UseRangeEnum.Minimum, 0, 1, True, False, False)>
	Public Property Ke As Double
		Get
			Return Me.lKe
		End Get
		Set(value As Double)
			' Zero is rejected because CheckIfValid divides FY0 and FY1 by Ke. Ke is shared by
			' both sides and is never mirrored or zeroed by BackboneSymmetry.
			If value <= 0 Then Throw New Exception("Value must be greater than zero.")
			Me.lKe = value
			Me.OnChanged(New ObjectChangedEventArgs(Me, "Ke"))
		End Set
	End Property

	Public Overridable Property Name As String
		Get
			Return Me.lName
		End Get
		Set(value As String)
			Me.lName = value
			Me.OnChanged(New ObjectChangedEventArgs(Me, "Name"))
		End Set
	End Property

	Public ReadOnly Property UnitsDeformation As Units
		Get
			Return Me.lUnitsDeformation
		End Get
	End Property

	Public ReadOnly Property UnitsForce As Units
		Get
			Return Me.lUnitsForce
		End Get
	End Property

	Public ReadOnly Property StiffnessUnits As Units
		Get
			Return Me.lUnitsStiffness
		End Get
	End Property

	Public ReadOnly Property ValidationLog As String
		Get
			Return Me.lValidationLog
		End Get
	End Property

	''' <summary>
	''' Copies symmetry and all fourteen side inputs into dest, converted into dest's units.
	''' Deformations scale by the factor for one source deformation unit, forces likewise, CR ratios
	''' have no units and are copied unchanged, and Ke is converted directly. Name and the unit sets
	''' are not copied. For example, if the deformation factor were 1000, DL0 = 0.02 would become
	''' 20.
	''' </summary>
	Public Shared Sub Assign(ByVal [source] As BackboneCurveYULR, ByVal dest As BackboneCurveYULR)
		' Written to the field rather than through the property, so no side is mirrored or zeroed;
		' the copied inputs already fit source's mode.
		dest.lBackboneSymmetry = [source].lBackboneSymmetry

		Dim uDispMult As Double = Units.Convert(1, [source].lUnitsDeformation, dest.lUnitsDeformation)
		Dim uForceMult As Double = Units.Convert(1, [source].lUnitsForce, dest.lUnitsForce)

		dest.lCR0 = [source].lCR0
		dest.lDL0 = [source].lDL0 * uDispMult
		dest.lDR0 = [source].lDR0 * uDispMult
		dest.lDU0 = [source].lDU0 * uDispMult
		dest.lDX0 = [source].lDX0 * uDispMult
		dest.lFY0 = [source].lFY0 * uForceMult
		dest.lFU0 = [source].lFU0 * uForceMult

		dest.lCR1 = [source].lCR1
		dest.lDL1 = [source].lDL1 * uDispMult
		dest.lDR1 = [source].lDR1 * uDispMult
		dest.lDU1 = [source].lDU1 * uDispMult
		dest.lDX1 = [source].lDX1 * uDispMult
		dest.lFY1 = [source].lFY1 * uForceMult
		dest.lFU1 = [source].lFU1 * uForceMult

		dest.lKe = Units.Convert([source].lKe, [source].lUnitsStiffness, dest.lUnitsStiffness)

		' Raised once at the end, so dest's derived values and IsValid are recomputed from the
		' complete copied set instead of from a half-copied state.
		dest.OnChanged(New ObjectChangedEventArgs(dest))
	End Sub

	''' <summary>
	''' Checks, for each enabled side, 0 &lt; DY &lt; DU &lt; DL &lt; DR &lt; DX, 0 &lt; FY &lt; FU,
	''' 0 &lt; CR &lt; 1 and KH &lt; Ke, computing derived values along the way. It returns at the
	''' first failure, so FR, KH and KL of a side checked later or skipped keep their previous
	''' values. Defaults: DY = 0.2 / 100 = 0.002, FR = 0.25 * 0.1 = 0.025, KH = 0.05 / 0.013 ≈ 3.85,
	''' KL = -0.225 / 0.005 = -45.
	''' </summary>
	Protected Overridable Function CheckIfValid() As Boolean
		If Me.Ke <= 0 Then
			Me.lDY0 = 0
			Me.lDY1 = 0
			Me.lValidationLog = "Ke must be greater than zero."
			Return False
		Else
			' DY has to be set before the side checks, which compare DU against it and use it as
			' the start of the KH segment.
			Me.lDY0 = Me.FY0 / Me.Ke
			Me.lDY1 = Me.FY1 / Me.Ke
		End If

		' The negative side is checked in Symmetric, Asymmetric and NegativeOnly modes; in
		' PositiveOnly its inputs are zero and would break every rule.
		If Me.BackboneSymmetry <> BackboneSymmetryEnum.PositiveOnly Then
			' Negative backbone:
			If Me.DU0 <= Me.DY0 OrElse Me.DU0 >= Me.DL0 Then
				Me.lValidationLog = "DU0 must be greater than DY0 (" & Me.lDY0.ToString("0.00e00") & ") and less than DL0."
				Return False
			End If
			If Me.DL0 <= Me.DU0 OrElse Me.DL0 >= Me.DR0 Then
				Me.lValidationLog = "DL0 must be greater than DU0 and less than DR0."
				Return False
			End If
			If Me.DX0 <= Me.DR0 Then
				Me.lValidationLog = "DX0 must be greater than DR0."
				Return False
			End If
			If Me.FY0 <= 0 OrElse Me.FY0 >= Me.FU0 Then
				Me.lValidationLog = "FY0 must be greater than zero and less than FU0."
				Return False
			End If
			If Me.CR0 <= 0 OrElse Me.CR0 >= 1 Then
				Me.lValidationLog = "CR0 must be greater than zero and less than one."
				Return False
			End If
			' KL is the slope from (DL, FU) to (DR, FR); with CR < 1, FR < FU, so KL is negative.
			' KH is the slope from (DY, FY) up to (DU, FU).
			Me.lFR0 = Me.lFU0 * Me.lCR0
			Me.lKH0 = (Me.lFU0 - Me.lFY0) / (Me.lDU0 - Me.lDY0)
			Me.lKL0 = (Me.lFR0 - Me.lFU0) / (Me.lDR0 - Me.lDL0)
			' Only an upper bound is needed, because KH is already positive once FU > FY and DU >
			' DY have passed.
			If Me.lKH0 >= Me.lKe Then
				Me.lValidationLog = "Post-yield stiffness (KH0) must be less than elastic stiffness."
				Return False
			End If
		End If

		' The positive side is skipped only in NegativeOnly mode, where its inputs have been
		' zeroed.
		If Me.BackboneSymmetry <> BackboneSymmetryEnum.NegativeOnly Then
			' Positive backbone:
			If Me.DU1 <= Me.DY1 OrElse Me.DU1 >= Me.DL1 Then
				Me.lValidationLog = "DU1 must be greater than DY1 (" & Me.lDY1.ToString("0.00e00") & ") and less than DL1."
				Return False
			End If
			If Me.DL1 <= Me.DU1 OrElse Me.DL1 >= Me.DR1 Then
				Me.lValidationLog = "DL1 must be greater than DU1 and less than DR1."
				Return False
			End If
			If Me.DX1 <= Me.DR1 Then
				Me.lValidationLog = "DX1 must be greater than DR1."
				Return False
			End If
			If Me.FY1 <= 0 OrElse Me.FY1 >= Me.FU1 Then
				Me.lValidationLog = "FY1 must be greater than zero and less than FU1."
				Return False
			End If
			If Me.CR1 <= 0 OrElse Me.CR1 >= 1 Then
				Me.lValidationLog = "CR1 must be greater than zero and less than one."
				Return False
			End If
			Me.lFR1 = Me.lFU1 * Me.lCR1
			Me.lKH1 = (Me.lFU1 - Me.lFY1) / (Me.lDU1 - Me.lDY1)
			Me.lKL1 = (Me.lFR1 - Me.lFU1) / (Me.lDR1 - Me.lDL1)
			If Me.lKH1 >= Me.lKe Then
				Me.lValidationLog = "Post-yield stiffness (KH1) must be less than elastic stiffness."
				Return False
			End If
		End If

		Me.lValidationLog = "OK"
		Return True
	End Function

	''' <summary>
	''' Fills parallel arrays with the curve's corner points, ordered from most negative to most
	''' positive deformation, with negative-side values negated. Both-sided modes give ten points
	''' and no origin point, since the elastic line from -DY0 to DY1 passes through zero. One-sided
	''' modes give six points including the origin. Points past DX, where the evaluators return zero
	''' force, are left out. Each plateau appears as two points of equal force, e.g. (-DX0, -FR0)
	''' then (-DR0, -FR0).
	''' </summary>
	Public Shared Sub GetBackbone(ByVal bb As BackboneCurveYULR, ByRef [deformations] As Double(), ByRef [forces] As Double())
		' The points come from cached derived values, which only mean something after CheckIfValid
		' has passed.
		If Not bb.IsValid Then Throw New Exception("Must validate first.")

		Dim idx As Integer
		Select Case bb.lBackboneSymmetry
			Case BackboneSymmetryEnum.Symmetric, BackboneSymmetryEnum.Asymmetric
				deformations = New Double(9) {}
				forces = New Double(9) {}

				idx = 0
				' step 1: negative backbone
				deformations(idx) = -bb.lDX0
				idx += 1
				deformations(idx) = -bb.lDR0
				idx += 1
				deformations(idx) = -bb.lDL0
				idx += 1
				deformations(idx) = -bb.lDU0
				idx += 1
				deformations(idx) = -bb.lDY0
				idx += 1
				' step 7: positive backbone
				deformations(idx) = bb.lDY1
				idx += 1
				deformations(idx) = bb.lDU1
				idx += 1
				deformations(idx) = bb.lDL1
				idx += 1
				deformations(idx) = bb.lDR1
				idx += 1
				deformations(idx) = bb.lDX1
				idx += 1

				idx = 0
				' step 1: negative backbone
				forces(idx) = -bb.lFR0
				idx += 1
				forces(idx) = -bb.lFR0
				idx += 1
				forces(idx) = -bb.lFU0
				idx += 1
				forces(idx) = -bb.lFU0
				idx += 1
				forces(idx) = -bb.lFY0
				idx += 1
				' step 7: positive backbone
				forces(idx) = bb.lFY1
				idx += 1
				forces(idx) = bb.lFU1
				idx += 1
				forces(idx) = bb.lFU1
				idx += 1
				forces(idx) = bb.lFR1
				idx += 1
				forces(idx) = bb.lFR1
				idx += 1

			Case BackboneSymmetryEnum.NegativeOnly
				deformations = New Double(5) {}
				forces = New Double(5) {}

				idx = 0
				' step 1: negative backbone
				deformations(idx) = -bb.lDX0
				idx += 1
				deformations(idx) = -bb.lDR0
				idx += 1
				deformations(idx) = -bb.lDL0
				idx += 1
				deformations(idx) = -bb.lDU0
				idx += 1
				deformations(idx) = -bb.lDY0
				idx += 1
				' The curve ends at the origin, where the elastic line from -DY0 reaches zero; the
				' zeroed positive inputs are left out.
				deformations(idx) = 0
				idx += 1

				idx = 0
				' step 1: negative backbone
				forces(idx) = -bb.lFR0
				idx += 1
				forces(idx) = -bb.lFR0
				idx += 1
				forces(idx) = -bb.lFU0
				idx += 1
				forces(idx) = -bb.lFU0
				idx += 1
				forces(idx) = -bb.lFY0
				idx += 1
				forces(idx) = 0
				idx += 1

			Case BackboneSymmetryEnum.PositiveOnly
				deformations = New Double(5) {}
				forces = New Double(5) {}

				idx = 0
				' step 1: origin
				deformations(idx) = 0
				idx += 1
				' step 7: positive backbone
				deformations(idx) = bb.lDY1
				idx += 1
				deformations(idx) = bb.lDU1
				idx += 1
				deformations(idx) = bb.lDL1
				idx += 1
				deformations(idx) = bb.lDR1
				idx += 1
				deformations(idx) = bb.lDX1
				idx += 1

				idx = 0
				' step 1: origin
				forces(idx) = 0
				idx += 1
				' step 7: positive backbone
				forces(idx) = bb.lFY1
				idx += 1
				forces(idx) = bb.lFU1
				idx += 1
				forces(idx) = bb.lFU1
				idx += 1
				forces(idx) = bb.lFR1
				idx += 1
				forces(idx) = bb.lFR1
				idx += 1
		End Select
	End Sub

	''' <summary>
	''' Tests thresholds from most negative upward and returns the force of the first segment that
	''' holds the deformation. Strict &lt; puts a point lying exactly on a threshold into the
	''' segment to its right. Force is continuous at every threshold except ±DX, where it drops to
	''' zero. With defaults, 0.01 gives 0.2 + 0.008 * 3.85 ≈ 0.231, and 0.0225 gives 0.25 + 0.0025 *
	''' (-45) = 0.1375.
	''' </summary>
	Public Shared Function GetForceAt(ByVal bb As BackboneCurveYULR, ByVal deformation As Double) As Double
		If Not bb.IsValid Then Throw New Exception("Must validate first.")

		Dim rTest As Double = deformation

		' step 1: negative backbone
		' step 2: zero force
		If (rTest < -bb.lDX0) Then
			Return 0
		End If
		' step 3: negative backbone
		If (rTest < -bb.lDR0) Then
			Return -bb.lFR0
		End If
		' step 4: negative backbone
		If (rTest < -bb.lDL0) Then
			' Starts at -FU0 at -DL0 and follows KL0. Since the offset is negative and KL0 is
			' negative, the force moves toward -FR0 and reaches it at -DR0.
			Return -bb.lFU0 + (deformation - -bb.lDL0) * bb.lKL0
		End If
		' step 5: negative backbone
		If (rTest < -bb.lDU0) Then
			Return -bb.lFU0
		End If
		' step 6: negative backbone
		If (rTest < -bb.lDY0) Then
			Return -bb.lFY0 + (deformation - -bb.lDY0) * bb.lKH0
		End If
		' step 7: positive backbone
		If (rTest < bb.lDY1) Then
			' The elastic segment runs from -DY0 to DY1 through the origin, so one slope, Ke,
			' serves both signs.
			Return deformation * bb.lKe
		End If
		If (rTest < bb.lDU1) Then
			Return bb.lFY1 + (deformation - bb.lDY1) * bb.lKH1
		End If
		If (rTest < bb.lDL1) Then
			Return bb.lFU1
		End If
		If (rTest < bb.lDR1) Then
			Return bb.lFU1 + (deformation - bb.lDL1) * bb.lKL1
		End If
		If (rTest < bb.lDX1) Then
			Return bb.lFR1
		End If

		' step 8: zero force
		Return 0
	End Function

	''' <summary>
	''' Uses the same segments as GetForceAt but returns force and slope together. It uses &lt;=, so
	''' a point exactly on a threshold belongs to the segment to its left; its force therefore
	''' differs from GetForceAt only at ±DX, where the curve jumps. Plateaus and the region beyond
	''' DX report zero stiffness.
	''' </summary>
	Public Shared Sub GetForceAndStiffnessAt(ByVal bb As BackboneCurveYULR, ByVal deformation As Double, ByRef retForce As Double, ByRef retStiffness As Double)
		If Not bb.IsValid Then Throw New Exception("Must validate first.")

		Dim rTest As Double = deformation

		' step 1: negative backbone
		' step 2: zero force and stiffness
		If (rTest <= -bb.lDX0) Then
			retForce = 0
			retStiffness = 0
		ElseIf (rTest <= -bb.lDR0) Then
			' step 3: constant negative force
			retForce = -bb.lFR0
			retStiffness = 0
		ElseIf (rTest <= -bb.lDL0) Then
			' step 4: linear negative force
			retForce = -bb.lFU0 + (deformation - -bb.lDL0) * bb.lKL0
			retStiffness = bb.lKL0
		ElseIf (rTest <= -bb.lDU0) Then
			' step 5: constant negative force
			retForce = -bb.lFU0
			retStiffness = 0
		ElseIf (rTest <= -bb.lDY0) Then
			' step 6: linear negative force
			retForce = -bb.lFY0 + (deformation - -bb.lDY0) * bb.lKH0
			retStiffness = bb.lKH0
		ElseIf (rTest <= bb.lDY1) Then
			' step 7: linear positive force
			retForce = deformation * bb.lKe
			retStiffness = bb.lKe
		ElseIf (rTest <= bb.lDU1) Then
			' step 7: linear positive force
			retForce = bb.lFY1 + (deformation - bb.lDY1) * bb.lKH1
			retStiffness = bb.lKH1
		ElseIf (rTest <= bb.lDL1) Then
			' step 7: constant positive force
			retForce = bb.lFU1
			retStiffness = 0
		ElseIf (rTest <= bb.lDR1) Then
			' step 9: linear positive force
			retForce = bb.lFU1 + (deformation - bb.lDL1) * bb.lKL1
			retStiffness = bb.lKL1
		ElseIf (rTest <= bb.lDX1) Then
			' step 9: constant positive force
			retForce = bb.lFR1
			retStiffness = 0
		Else
			' step 10: zero force and stiffness
			retForce = 0
			retStiffness = 0
		End If
	End Sub

	''' <summary>
	''' Returns the slope of the segment holding the deformation, using &lt; like GetForceAt. No
	''' test at ±DX is needed, because the residual plateau and the region beyond it both have zero
	''' slope.
	''' </summary>
	Public Shared Function GetStiffnessAt(ByVal bb As BackboneCurveYULR, ByVal deformation As Double) As Double
		If Not bb.IsValid Then Throw New Exception("Must validate first.")

		Dim rTest As Double = deformation

		' step 1: negative backbone
		' step 2: zero force and stiffness
		If (rTest < -bb.lDR0) Then
			Return 0
		End If
		If (rTest < -bb.lDL0) Then
			Return bb.lKL0
		End If
		If (rTest < -bb.lDU0) Then
			Return 0
		End If
		If (rTest < -bb.lDY0) Then
			Return bb.lKH0
		End If
		If (rTest < bb.lDY1) Then
			Return bb.lKe
		End If
		If (rTest < bb.lDU1) Then
			Return bb.lKH1
		End If
		If (rTest < bb.lDL1) Then
			Return 0
		End If
		If (rTest < bb.lDR1) Then
			Return bb.lKL1
		End If

		Return 0
	End Function

	''' <summary>
	''' Maps the UnitsType_ codes to the stored unit sets; callers passing other codes get Nothing
	''' and must handle it.
	''' </summary>
	Public Function GetUnits(ByVal unitsType As Integer) As Units Implements IUnitsProvider.GetUnits
		Select Case unitsType
			Case UnitsType_Deformation
				Return Me.lUnitsDeformation
			Case UnitsType_Force
				Return Me.lUnitsForce
			Case UnitsType_Stiffness
				Return Me.lUnitsStiffness
			Case Else
				Return Nothing
		End Select
	End Function

	''' <summary>
	''' Both sides get the same values here, as the symmetric default requires; Ke = 0.2 / 0.002 = 100 puts the yield
	''' deformation at 0.002.
	''' </summary>
	Protected Overridable Sub InitializeDefaultValues()
		Me.lCR0 = 0.1
		Me.lDL0 = 0.02
		Me.lDR0 = 0.025
		Me.lDX0 = 0.05
		Me.lDU0 = 0.015
		Me.lFU0 = 0.25
		Me.lFY0 = 0.2
		Me.lCR1 = Me.lCR0
		Me.lDL1 = Me.lDL0
		Me.lDR1 = Me.lDR0
		Me.lDX1 = Me.lDX0
		Me.lDU1 = Me.lDU0
		Me.lFU1 = Me.lFU0
		Me.lFY1 = Me.lFY0
		Me.lKe = Me.FY0 / 0.002
	End Sub

	''' <summary>
	''' The field is set directly so the symmetry setter's copy and zeroing logic does not run on
	''' empty inputs. No OnChanged follows, so IsValid stays False and derived values stay zero
	''' until the first change.
	''' </summary>
	Public Sub New()
		Me.lBackboneSymmetry = BackboneSymmetryEnum.Symmetric
		Me.InitializeDefaultValues()
	End Sub

	''' <summary>
	''' Every setter and Assign ends here. Validation runs before the event, so handlers see current
	''' IsValid, ValidationLog and derived values.
	''' </summary>
	Protected Overridable Sub OnChanged(ByVal e As ObjectChangedEventArgs)
		Me.lIsValid = Me.CheckIfValid()
		RaiseEvent Changed(Me, e)
	End Sub

#Region " Calculated values "

	''' <summary>
	''' Derived values are written only by CheckIfValid: DY = FY / Ke, FR = FU * CR, and KH and KL
	''' are the two sloped-segment stiffnesses. None has a setter.
	''' </summary>
	Private lDY1 As Double

	Public ReadOnly Property DY1() As Double
		Get
			Return Me.lDY1
		End Get
	End Property

	Private lFR0 As Double
	Private lKH0 As Double
	Private lKL0 As Double
	Private lDY0 As Double

	Public ReadOnly Property FR0() As Double
		Get
			Return Me.lFR0
		End Get
	End Property

	Public ReadOnly Property KH0() As Double
		Get
			Return Me.lKH0
		End Get
	End Property

	Public ReadOnly Property KL0() As Double
		Get
			Return Me.lKL0
		End Get
	End Property

	Public ReadOnly Property DY0() As Double
		Get
			Return Me.lDY0
		End Get
	End Property

	Private lFR1 As Double
	Private lKH1 As Double
	Private lKL1 As Double
	Public ReadOnly Property FR1() As Double
		Get
			Return Me.lFR1
		End Get
	End Property

	Public ReadOnly Property KH1() As Double
		Get
			Return Me.lKH1
		End Get
	End Property

	Public ReadOnly Property KL1() As Double
		Get
			Return Me.lKL1
		End Get
	End Property

#End Region

#Region " YULR parameters "

	''' <summary>
	''' Suffix 0 fields hold the negative side as positive magnitudes, which the evaluators negate;
	''' suffix 1 fields hold the positive side.
	''' </summary>
	Protected lBackboneSymmetry As BackboneSymmetryEnum
	Protected lCR0 As Double
	Protected lDL0 As Double
	Protected lDR0 As Double
	Protected lDU0 As Double
	Protected lDX0 As Double
	Protected lFY0 As Double
	Protected lFU0 As Double

	Protected lCR1 As Double
	Protected lDL1 As Double
	Protected lDR1 As Double
	Protected lDU1 As Double
	Protected lDX1 As Double
	Protected lFY1 As Double
	Protected lFU1 As Double

	Public Property BackboneSymmetry As BackboneSymmetryEnum
		Get
			Return Me.lBackboneSymmetry
		End Get
		Set(val As BackboneSymmetryEnum)
			' Returning early when the mode is unchanged skips both the copying and the Changed
			' event.
			If Me.lBackboneSymmetry = val Then Return

			Dim oldSymmetry As BackboneSymmetryEnum = Me.lBackboneSymmetry
			Me.lBackboneSymmetry = val

			' Entering a mode first fills any side that was zeroed or must match, then zeroes the
			' side that becomes unused. For example, going from PositiveOnly to NegativeOnly
			' copies the positive inputs to the negative side, then zeroes the positive side.
			Select Case Me.lBackboneSymmetry
				Case BackboneSymmetryEnum.Asymmetric
					' From Symmetric no copy is needed, because both sides already match; from a
					' one-sided mode, the zeroed side is filled from the side in use.
					If oldSymmetry = BackboneSymmetryEnum.NegativeOnly Then
						Me.lCR1 = Me.lCR0
						Me.lDU1 = Me.lDU0
						Me.lDL1 = Me.lDL0
						Me.lDR1 = Me.lDR0
						Me.lDX1 = Me.lDX0
						Me.lFY1 = Me.lFY0
						Me.lFU1 = Me.lFU0
					ElseIf oldSymmetry = BackboneSymmetryEnum.PositiveOnly Then
						Me.lCR0 = Me.lCR1
						Me.lDU0 = Me.lDU1
						Me.lDL0 = Me.lDL1
						Me.lDR0 = Me.lDR1
						Me.lDX0 = Me.lDX1
						Me.lFY0 = Me.lFY1
						Me.lFU0 = Me.lFU1
					End If

				Case BackboneSymmetryEnum.NegativeOnly
					If oldSymmetry = BackboneSymmetryEnum.PositiveOnly Then
						' copy (+) params to (-)
						Me.lCR0 = Me.lCR1
						Me.lDU0 = Me.lDU1
						Me.lDL0 = Me.lDL1
						Me.lDR0 = Me.lDR1
						Me.lDX0 = Me.lDX1
						Me.lFY0 = Me.lFY1
						Me.lFU0 = Me.lFU1
					End If
					' null (+) params
					Me.lCR1 = 0
					Me.lDU1 = 0
					Me.lDL1 = 0
					Me.lDR1 = 0
					Me.lDX1 = 0
					Me.lFY1 = 0
					Me.lFU1 = 0

				Case BackboneSymmetryEnum.PositiveOnly
					If oldSymmetry = BackboneSymmetryEnum.NegativeOnly Then
						' copy (-) params to (+)
						Me.lCR1 = Me.lCR0
						Me.lDU1 = Me.lDU0
						Me.lDL1 = Me.lDL0
						Me.lDR1 = Me.lDR0
						Me.lDX1 = Me.lDX0
						Me.lFY1 = Me.lFY0
						Me.lFU1 = Me.lFU0
					End If
					' null (-) params
					Me.lCR0 = 0
					Me.lDU0 = 0
					Me.lDL0 = 0
					Me.lDR0 = 0
					Me.lDX0 = 0
					Me.lFY0 = 0
					Me.lFU0 = 0

				Case BackboneSymmetryEnum.Symmetric
					' From Asymmetric the negative side wins and overwrites the positive inputs.
					If oldSymmetry = BackboneSymmetryEnum.Asymmetric OrElse _
						 oldSymmetry = BackboneSymmetryEnum.NegativeOnly Then
						' copy (-) params to (+)
						Me.lCR1 = Me.lCR0
						Me.lDU1 = Me.lDU0
						Me.lDL1 = Me.lDL0
						Me.lDR1 = Me.lDR0
						Me.lDX1 = Me.lDX0
						Me.lFY1 = Me.lFY0
						Me.lFU1 = Me.lFU0
					ElseIf oldSymmetry = BackboneSymmetryEnum.PositiveOnly Then
						' copy (+) params to (-)
						Me.lCR0 = Me.lCR1
						Me.lDU0 = Me.lDU1
						Me.lDL0 = Me.lDL1
						Me.lDR0 = Me.lDR1
						Me.lDX0 = Me.lDX1
						Me.lFY0 = Me.lFY1
						Me.lFU0 = Me.lFU1
					End If
			End Select
			Me.OnChanged(New ObjectChangedEventArgs(Me, "BackboneSymmetry"))
		End Set
	End Property

	<NumericValidationAttributes(UseRangeEnum.Both, 0, 1, False, False, False)>
	Public Property CR0() As Double
		Get
			Return Me.lCR0
		End Get
		Set(val As Double)
			' Edits to the disabled side are ignored without error. In Symmetric mode the value is
			' mirrored to the other side so both stay equal.
			If Me.lBackboneSymmetry = BackboneSymmetryEnum.PositiveOnly Then Return
			' The setter accepts 0 and 1, but CheckIfValid needs CR strictly between them, so such
			' a value is stored and IsValid turns False.
			If val < 0 OrElse val > 1 Then Throw New Exception("Value must be between zero and one.")
			Me.lCR0 = val
			If Me.lBackboneSymmetry = BackboneSymmetryEnum.Symmetric Then
				Me.lCR1 = val
			End If
			Me.OnChanged(New ObjectChangedEventArgs(Me, "CR0"))
		End Set
	End Property

	<NumericValidationAttributes(UseRangeEnum.Minimum, 0, 1, True, False, False)>
	Public Property DL0() As Double
		Get
			Return Me.lDL0
		End Get
		Set(val As Double)
			If Me.lBackboneSymmetry = BackboneSymmetryEnum.PositiveOnly Then Return
			' Only positivity is enforced here. Ordering against DU, DR and DX is left to
			' CheckIfValid, so an out-of-order value is stored and reported through ValidationLog.
			If val <= 0 Then Throw New Exception("Value must be greater than zero.")
			Me.lDL0 = val
			If Me.lBackboneSymmetry = BackboneSymmetryEnum.Symmetric Then
				Me.lDL1 = val
			End If
			Me.OnChanged(New ObjectChangedEventArgs(Me, "DL0"))
		End Set
	End Property

	<NumericValidationAttributes(UseRangeEnum.Minimum, 0, 1, True, False, False)>
	Public Property DR0() As Double
		Get
			Return Me.lDR0
		End Get
		Set(val As Double)
			If Me.lBackboneSymmetry = BackboneSymmetryEnum.PositiveOnly Then Return
			If val <= 0 Then Throw New Exception("Value must be greater than zero.")
			Me.lDR0 = val
			If Me.lBackboneSymmetry = BackboneSymmetryEnum.Symmetric Then
				Me.lDR1 = val
			End If
			Me.OnChanged(New ObjectChangedEventArgs(Me, "DR0"))
		End Set
	End Property

	<NumericValidationAttributes(UseRangeEnum.Minimum, 0, 1, True, False, False)>
	Public Property DX0() As Double
		Get
			Return Me.lDX0
		End Get
		Set(val As Double)
			If Me.lBackboneSymmetry = BackboneSymmetryEnum.PositiveOnly Then Return
			If val <= 0 Then Throw New Exception("Value must be greater than zero")
			Me.lDX0 = val
			If Me.lBackboneSymmetry = BackboneSymmetryEnum.Symmetric Then
				Me.lDX1 = val
			End If
			Me.lDX0 = val
			Me.OnChanged(New ObjectChangedEventArgs(Me, "DX0"))
		End Set
	End Property

	<NumericValidationAttributes(UseRangeEnum.Minimum, 0, 1, True, False, False)>
	Public Property DU0() As Double
		Get
			Return Me.lDU0
		End Get
		Set(val As Double)
			If Me.lBackboneSymmetry = BackboneSymmetryEnum.PositiveOnly Then Return
			If val <= 0 Then Throw New Exception("Value must be greater than zero.")
			Me.lDU0 = val
			If Me.lBackboneSymmetry = BackboneSymmetryEnum.Symmetric Then
				Me.lDU1 = val
			End If
			Me.OnChanged(New ObjectChangedEventArgs(Me, "DU0"))
		End Set
	End Property

	<NumericValidationAttributes(UseRangeEnum.Minimum, 0, 1, True, False, False)>
	Public Property FY0() As Double
		Get
			Return Me.lFY0
		End Get
		Set(val As Double)
			If Me.lBackboneSymmetry = BackboneSymmetryEnum.PositiveOnly Then Return
			If val <= 0 Then Throw New Exception("Value must be greater than zero.")
			Me.lFY0 = val
			If Me.lBackboneSymmetry = BackboneSymmetryEnum.Symmetric Then
				Me.lFY1 = val
			End If
			Me.OnChanged(New ObjectChangedEventArgs(Me, "FY0"))
		End Set
	End Property

	<NumericValidationAttributes(UseRangeEnum.Minimum, 0, 1, True, False, False)>
	Public Property FU0() As Double
		Get
			Return Me.lFU0
		End Get
		Set(val As Double)
			If Me.lBackboneSymmetry = BackboneSymmetryEnum.PositiveOnly Then Return
			If val <= 0 Then Throw New Exception("Value must be greater than zero.")
			Me.lFU0 = val
			If Me.lBackboneSymmetry = BackboneSymmetryEnum.Symmetric Then
				Me.lFU1 = val
			End If
			Me.OnChanged(New ObjectChangedEventArgs(Me, "FU0"))
		End Set
	End Property

	<NumericValidationAttributes(UseRangeEnum.Both, 0, 1, False, False, False)>
	Public Property CR1() As Double
		Get
			Return Me.lCR1
		End Get
		Set(val As Double)
			' Mirrors the negative-side setters: ignored in NegativeOnly, and copied to CR0 in
			' Symmetric.
			If Me.lBackboneSymmetry = BackboneSymmetryEnum.NegativeOnly Then Return
			If val < 0 OrElse val > 1 Then Throw New Exception("Value must be between zero and one.")
			Me.lCR1 = val
			If Me.lBackboneSymmetry = BackboneSymmetryEnum.Symmetric Then
				Me.lCR0 = val
			End If
			Me.OnChanged(New ObjectChangedEventArgs(Me, "CR1"))
		End Set
	End Property

	<NumericValidationAttributes(UseRangeEnum.Minimum, 0, 1, True, False, False)>
	Public Property DL1() As Double
		Get
			Return Me.lDL1
		End Get
		Set(val As Double)
			If Me.lBackboneSymmetry = BackboneSymmetryEnum.NegativeOnly Then Return
			If val <= 0 Then Throw New Exception("Value must be greater than zero.")
			Me.lDL1 = val
			If Me.lBackboneSymmetry = BackboneSymmetryEnum.Symmetric Then
				Me.lDL0 = val
			End If
			Me.OnChanged(New ObjectChangedEventArgs(Me, "DL1"))
		End Set
	End Property

	<NumericValidationAttributes(UseRangeEnum.Minimum, 0, 1, True, False, False)>
	Public Property DR1() As Double
		Get
			Return Me.lDR1
		End Get
		Set(val As Double)
			If Me.lBackboneSymmetry = BackboneSymmetryEnum.NegativeOnly Then Return
			If val <= 0 Then Throw New Exception("Value must be greater than zero.")
			Me.lDR1 = val
			If Me.lBackboneSymmetry = BackboneSymmetryEnum.Symmetric Then
				Me.lDR0 = val
			End If
			Me.OnChanged(New ObjectChangedEventArgs(Me, "DR1"))
		End Set
	End Property

	<NumericValidationAttributes(UseRangeEnum.Minimum, 0, 1, True, False, False)>
	Public Property DU1() As Double
		Get
			Return Me.lDU1
		End Get
		Set(val As Double)
			If Me.lBackboneSymmetry = BackboneSymmetryEnum.NegativeOnly Then Return
			If val <= 0 Then Throw New Exception("Value must be greater than zero.")
			Me.lDU1 = val
			If Me.lBackboneSymmetry = BackboneSymmetryEnum.Symmetric Then
				Me.lDU0 = val
			End If
			Me.OnChanged(New ObjectChangedEventArgs(Me, "DU1"))
		End Set
	End Property

	<NumericValidationAttributes(UseRangeEnum.Minimum, 0, 1, True, False, False)>
	Public Property DX1() As Double
		Get
			Return Me.lDX1
		End Get
		Set(val As Double)
			If Me.lBackboneSymmetry = BackboneSymmetryEnum.NegativeOnly Then Return
			If val <= 0 Then Throw New Exception("Value must be greater than zero")
			Me.lDX1 = val
			If Me.lBackboneSymmetry = BackboneSymmetryEnum.Symmetric Then
				Me.lDX0 = val
			End If
			Me.lDX1 = val
			Me.OnChanged(New ObjectChangedEventArgs(Me, "DX1"))
		End Set
	End Property

	<NumericValidationAttributes(UseRangeEnum.Minimum, 0, 1, True, False, False)>
	Public Property FY1() As Double
		Get
			Return Me.lFY1
		End Get
		Set(val As Double)
			If Me.lBackboneSymmetry = BackboneSymmetryEnum.NegativeOnly Then Return
			If val <= 0 Then Throw New Exception("Value must be greater than zero.")
			Me.lFY1 = val
			If Me.lBackboneSymmetry = BackboneSymmetryEnum.Symmetric Then
				Me.lFY0 = val
			End If
			Me.OnChanged(New ObjectChangedEventArgs(Me, "FY1"))
		End Set
	End Property

	<NumericValidationAttributes(UseRangeEnum.Minimum, 0, 1, True, False, False)>
	Public Property FU1() As Double
		Get
			Return Me.lFU1
		End Get
		Set(val As Double)
			If Me.lBackboneSymmetry = BackboneSymmetryEnum.NegativeOnly Then Return
			If val <= 0 Then Throw New Exception("Value must be greater than zero.")
			Me.lFU1 = val
			If Me.lBackboneSymmetry = BackboneSymmetryEnum.Symmetric Then
				Me.lFU0 = val
			End If
			Me.OnChanged(New ObjectChangedEventArgs(Me, "FU1"))
		End Set
	End Property

	''' <summary>
	''' Names of the editable properties: symmetry, Ke and the fourteen side inputs. Derived values
	''' are not listed.
	''' </summary>
	Protected Shared ioPropertyNames As String() = {"BackboneSymmetry", "Ke", _
			"CR0", "DL0", "DR0", "DU0", "DX0", "FY0", "FU0", _
			"CR1", "DL1", "DR1", "DU1", "DX1", "FY1", "FU1"}

#End Region

End Class
