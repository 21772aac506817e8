' Builds a ground level's load–deformation backbone curves and strength data for the building
' before and after retrofit. CalculateBackbones adds every shear wall's backbone onto shared
' deformation points for the four shear types and takes each curve's peak. From those peaks it
' finds centers of strength and their eccentricities against the level above. It then calls
' CalculateRetrofittedEccentricity and CalculateTorsionalBackbones, in that order, and each step
' reads results stored by the step before. All of them share the inherited lBackbones, lStrengths,
' lDeformations, lCentersOfStrength and lEccentricities, and the run also sets the
' Building.HasRetrofit flags.
Imports MainClassLibrary

Public Class GroundLevel
    Inherits LevelBase


    ''' <summary>
    ''' Shear strength added by the retrofit in one direction, as retrofitted peak minus original
    ''' peak. Any direction other than X returns the Y value, and both are zero until
    ''' CalculateBackbones has run.
    ''' </summary>
    <Units("kips")> Public ReadOnly Property DeltaV1(ByVal direction As BackboneTypeEnum) As Double
        Get
            Return If(direction = BackboneTypeEnum.X, lDeltaV1X, lDeltaV1Y)
        End Get
    End Property

    Dim lDeltaV1X As Double
    Dim lDeltaV1Y As Double

    ''' <summary>
    ''' X holds 10% of the level-above bounding box width and Y holds 10% of its height, both set in
    ''' CalculateRetrofittedEccentricity.
    ''' </summary>
    <Units("in")> Public ReadOnly Property EccentricityMax As Vector2d
        Get
            Return lEccentricityMax
        End Get
    End Property

    ''' <summary>
    ''' Eccentricity expected after the retrofit on each axis, computed in
    ''' CalculateRetrofittedEccentricity.
    ''' </summary>
    <Units("in")> Public ReadOnly Property EccentricityMin As Vector2d
        Get
            Return lEccentricityMin
        End Get
    End Property

#Region "Backbones"

    ''' <summary>
    ''' Both are reset to (0, 0) at the start of every CalculateBackbones, so a run that fails
    ''' before CalculateRetrofittedEccentricity leaves them at zero.
    ''' </summary>
    Dim lEccentricityMax As New Vector2d
    Dim lEccentricityMin As New Vector2d

    Protected Overrides Function CalculateBackbones(ByRef msg As String) As Boolean

        ' Math1.Max reports the index of the peak here, which is then used to read the deformation
        ' at that peak.
        Dim maxIndex As Integer

        ' The flags start false and become true only when a retrofit wall or a removed wall has
        ' more than 0.001 of its orientation along that axis.
        Building.HasRetrofit(BackboneTypeEnum.X) = False
        Building.HasRetrofit(BackboneTypeEnum.Y) = False

        lEccentricityMax.SetValues(0, 0)
        lEccentricityMin.SetValues(0, 0)

        Dim backbone As BackboneCurve
        Dim typ As BackboneTypeEnum
        Dim iwallForce As Double
        Dim AlongX, AlongY As Double
        Dim forces As Double()
        Dim deformations As Double()

        'Init
        Dim standardDeformations As Double() = BackboneCurve.StandardDeformations

        ' Each shear curve gets the same ten standard deformation points, so wall forces sampled
        ' at those points line up index by index.
        For Each typ In backboneShearTypes
            backbone = lBackbones(typ)

            For i As Integer = 0 To 9
                backbone(i) = standardDeformations(i)
            Next
        Next

        For Each shearwall As eShearwall In Shearwalls

            ' Absolute direction components split a wall's force between axes, so a wall with
            ' orientation (0.707, -0.707) adds 0.707 of its force to both X and Y.
            AlongX = Math.Abs(shearwall.Orientation(0))
            AlongY = Math.Abs(shearwall.Orientation(1))

            forces = shearwall.Backbone.Forces
            deformations = shearwall.Backbone.Deformations

            ' Retrofit walls feed only the Retrofitted curves, walls removed by the retrofit feed
            ' only the Original curves, and every other wall feeds all four.
            If CBool(shearwall.SheathingAssembly.AssemblyType And AssemblyTypeEnum.Retrofit) Then 'Is retrofitted
                If Math.Abs(AlongX) > 0.001 Then
                    Building.HasRetrofit(BackboneTypeEnum.X) = True
                End If

                If Math.Abs(AlongY) > 0.001 Then
                    Building.HasRetrofit(BackboneTypeEnum.Y) = True
                End If

                For ii As Integer = 0 To forces.Length - 1
                    ' The wall's own curve is interpolated at the shared deformation, so walls
                    ' whose curves have different point spacing still add point by point.
                    iwallForce = Math1.Linterp(standardDeformations(ii), deformations, forces)
                    For Each typ In backboneRetrofittedShearTypes
                        backbone = lBackbones(typ)

                        Dim countForForce As Double
                        ' A bit test on the type picks the X share for the X curves and the Y
                        ' share for the others.
                        If typ And BackboneTypeEnum.X Then
                            countForForce = AlongX
                        Else
                            countForForce = AlongY
                        End If

                        backbone.Force(ii) += iwallForce * countForForce
                    Next
                Next
            ElseIf shearwall.IsRemovedDuringRetrofit Then
                If Math.Abs(AlongX) > 0.001 Then
                    Building.HasRetrofit(BackboneTypeEnum.X) = True
                End If

                If Math.Abs(AlongY) > 0.001 Then
                    Building.HasRetrofit(BackboneTypeEnum.Y) = True
                End If

                For ii As Integer = 0 To forces.Length - 1
                    iwallForce = Math1.Linterp(standardDeformations(ii), deformations, forces)
                    For Each typ In backboneOriginalShearTypes
                        backbone = lBackbones(typ)

                        Dim countForForce As Double
                        If typ And BackboneTypeEnum.X Then
                            countForForce = AlongX
                        Else
                            countForForce = AlongY
                        End If

                        backbone.Force(ii) += iwallForce * countForForce
                    Next
                Next
            Else
                For ii As Integer = 0 To forces.Length - 1
                    iwallForce = Math1.Linterp(standardDeformations(ii), deformations, forces)
                    For Each typ In backboneShearTypes
                        backbone = lBackbones(typ)

                        Dim countForForce As Double
                        If typ And BackboneTypeEnum.X Then
                            countForForce = AlongX
                        Else
                            countForForce = AlongY
                        End If


                        backbone.Force(ii) += iwallForce * countForForce
                    Next
                Next
            End If

        Next

        For Each typ In backboneShearTypes
            backbone = lBackbones(typ)
            Me.lStrengths(typ) = Math1.Max(backbone.Forces, maxIndex)
            Me.lDeformations(typ) = backbone(maxIndex)

            ' A zero peak stops the run here, before the strengths are used as divisors for the
            ' centers of strength and by CalculateRetrofittedEccentricity.
            If lStrengths(typ) < 0.000001 Then
                msg = "No strength for " & typ.ToString
                Return False
            End If
        Next

        lDeltaV1X = lStrengths(BackboneTypeEnum.Retrofitted Or BackboneTypeEnum.X) - lStrengths(BackboneTypeEnum.Original Or BackboneTypeEnum.X)
        lDeltaV1Y = lStrengths(BackboneTypeEnum.Retrofitted Or BackboneTypeEnum.Y) - lStrengths(BackboneTypeEnum.Original Or BackboneTypeEnum.Y)

        Dim cx, cy, ex, ey As Double
        Dim forceRatio As Double

        For Each typ In cosTypes
            ex = lDeformations(typ + 4)
            ey = lDeformations(typ + 8)

            cx = 0.0
            cy = 0.0

            For Each sheararwall In Shearwalls
                ' The three branches decide which walls count. Existing walls count for Original.
                ' Existing walls that are not removed also count for Retrofitted. Retrofit walls
                ' count only for Retrofitted, and removed walls only for Original.
                If CBool(sheararwall.SheathingAssembly.AssemblyType And AssemblyTypeEnum.Retrofit) = False AndAlso typ = BackboneTypeEnum.Original Then
                    'Existing walls count for the original building
                ElseIf CBool(sheararwall.SheathingAssembly.AssemblyType And AssemblyTypeEnum.Retrofit) = False AndAlso sheararwall.IsRemovedDuringRetrofit = False Then
                    'Walls kept by the retrofit count for both
                ElseIf CBool(sheararwall.SheathingAssembly.AssemblyType And AssemblyTypeEnum.Retrofit) = False OrElse typ <> BackboneTypeEnum.Retrofitted Then
                    Continue For
                End If

                AlongX = Math.Abs(sheararwall.Orientation(0))
                AlongY = Math.Abs(sheararwall.Orientation(1))

                forces = sheararwall.Backbone.Forces
                deformations = sheararwall.Backbone.Deformations

                ' X-aligned wall forces weight the walls' y positions, and Y-aligned wall forces
                ' weight their x positions.
                forceRatio = Math1.Linterp(ex, deformations, forces) * AlongX
                cy += forceRatio * sheararwall.Midpoint(1)

                forceRatio = Math1.Linterp(ey, deformations, forces) * AlongY
                cx += forceRatio * sheararwall.Midpoint(0)
            Next

            ' Dividing by the peak strength gives a force-weighted mean position. Take X walls at
            ' y = 0 and y = 100 carrying 10 and 30 kips with a strength of 40: cy = 3000, so the
            ' center's y is 75.
            lCentersOfStrength(typ).SetValues(cx / lStrengths(typ + 8), cy / lStrengths(typ + 4))
        Next

        ' The flag is raised before Me.CenterOfStrength is read in the eccentricity loop below.
        Me.HasCenterOfStrength = True

        Dim lvlAbove As LevelBase = Me.LevelAbove
        ' This check also guards CalculateRetrofittedEccentricity, which reads this shape's
        ' bounding box.
        If lvlAbove.CadShape Is Nothing Then
            msg = "No shape defined for level above."
            Return False
        End If
        For Each typ In cosTypes
            ' Both the Original and the Retrofitted eccentricity are measured from the level
            ' above's Original center of strength.
            lEccentricities(typ).SetValues((lvlAbove.CenterOfStrength(BackboneTypeEnum.Original))(0) - Me.CenterOfStrength(typ)(0), (lvlAbove.CenterOfStrength(BackboneTypeEnum.Original))(1) - Me.CenterOfStrength(typ)(1))
            lEccentricitiesAbs(typ).SetValues(Math.Abs(Me.lEccentricities(typ)(0)), Math.Abs(Me.lEccentricities(typ)(1)))
        Next

        ' This call needs the strengths, DeltaV1 and the Original eccentricity computed above, so
        ' it must stay after them.
        CalculateRetrofittedEccentricity()

        ' The slots at typ + 64 and typ + 96 receive strength over building weight and strength
        ' over weight above. Both are skipped when the weight above is zero, even though the first
        ' ratio does not divide by it.
        If Me.WeightAbove <> 0 Then
            For Each typ In backboneShearTypes
                Me.lStrengths(typ + 64) = Me.lStrengths(typ) / Me.Building.Weight
                Me.lStrengths(typ + 64 + 32) = Me.lStrengths(typ) / Me.WeightAbove
            Next
        End If


        Return CalculateTorsionalBackbones(Me, msg)
    End Function

    ''' <summary>
    ''' Estimates the post-retrofit eccentricity on each axis from the original strength, the added
    ''' strength and the original eccentricity. The shift is capped by the distance from the
    ''' original center of strength to the edge of the level-above bounding box.
    ''' </summary>
    Private Sub CalculateRetrofittedEccentricity()
        Dim lvlAbove As LevelBase = Me.LevelAbove
        Dim bb As BoundingBox = lvlAbove.CadShape.BoundingBox

        Dim Force, eccShift, ecc, eccMax, pp, EccNew As Double
        Dim fby As Double
        fby = Me.GetStrength(BackboneTypeEnum.Original Or BackboneTypeEnum.Y)
        Force = Me.GetStrength(BackboneTypeEnum.Retrofitted Or BackboneTypeEnum.Y)
        pp = Me.DeltaV1(BackboneTypeEnum.Y)
        ecc = Me.lEccentricities(BackboneTypeEnum.Original)(0)
        ' The sign of the eccentricity picks the box edge that the cap measures to: the right edge
        ' when it is positive, otherwise the left edge.
        If ecc > 0 Then
            eccMax = bb.Right - Me.CenterOfStrength(BackboneTypeEnum.Original)(0)
        Else
            eccMax = bb.Left - Me.CenterOfStrength(BackboneTypeEnum.Original)(0)
        End If

        ' pp is DeltaV1; without added strength the eccentricity stays as it is (0 / 0 would give
        ' NaN, which the log cannot print). The cap takes eccMax with its own sign and
        ' magnitude, not the sign of the uncapped shift.
        eccShift = If(pp = 0, 0, fby * ecc / pp)
        If Math.Abs(eccShift) > Math.Abs(eccMax) Then
            eccShift = eccMax
        End If

        ' Because Force equals fby + pp, an uncapped shift makes EccNew exactly zero. Take fby =
        ' 100, pp = 50, Force = 150, ecc = 20: the shift is 40 and EccNew = 20 - (1/3)(60) = 0.
        ' With a cap of 30 instead, EccNew = 20 - (1/3)(50) ≈ 3.33. Force cannot be zero here,
        ' because CalculateBackbones has already rejected peaks below 0.000001.
        EccNew = ecc - (pp / Force) * (ecc + eccShift)
        Me.lEccentricityMin(0) = EccNew
        Me.lEccentricityMax(0) = bb.Width * 0.1


        ' The same steps for the other axis pair the X strengths with the y eccentricity and
        ' measure the cap to the top or bottom edge.
        fby = Me.GetStrength(BackboneTypeEnum.Original Or BackboneTypeEnum.X)
        Force = Me.GetStrength(BackboneTypeEnum.Retrofitted Or BackboneTypeEnum.X)
        pp = Me.DeltaV1(BackboneTypeEnum.X)
        ecc = Me.lEccentricities(BackboneTypeEnum.Original)(1)
        If ecc > 0 Then
            eccMax = bb.Top - Me.CenterOfStrength(BackboneTypeEnum.Original)(1)
        Else
            eccMax = bb.Bottom - Me.CenterOfStrength(BackboneTypeEnum.Original)(1)
        End If

        eccShift = If(pp = 0, 0, fby * ecc / pp)
        If Math.Abs(eccShift) > Math.Abs(eccMax) Then
            eccShift = eccMax
        End If

        EccNew = ecc - (pp / Force) * (ecc + eccShift)
        Me.lEccentricityMin(1) = EccNew
        Me.lEccentricityMax(1) = bb.Height * 0.1


    End Sub

    ''' <summary>
    ''' Builds the Original and Retrofitted torsional curves, with rotation from the building's list
    ''' on one side and resisting moment about the matching center of strength on the other. It
    ''' keeps the same wall filter as the centers of strength, so the center of strength must
    ''' already exist.
    ''' </summary>
    Private Shared Function CalculateTorsionalBackbones(lev As GroundLevel, ByRef msg As String) As Boolean

        Dim maxIndex As Integer

        ' A top-level ground level returns success without computing any torsional curve or
        ' strength.
        If lev.LevelType = LevelTypeEnum.Top Then
            Return True
        End If

        Dim backbone As BackboneCurve
        Dim typ As BackboneTypeEnum
        Dim rat As Double
        Dim Deformations, forces As Double()
        Dim HheightfromCG, LeverArmUnitVector As Vector2d
        Dim ForceFactor, rot As Double
        For Each typ In backboneTorsionTypes
            backbone = lev.lBackbones(typ)

            For i As Integer = 0 To 9
                backbone(i) = lev.Building.TorsionalBackboneRotations(i)
            Next


        Next


        For Each typ In backboneTorsionTypes
            backbone = lev.lBackbones(typ)
            For Each sheararwall In lev.Shearwalls
                If CBool(sheararwall.SheathingAssembly.AssemblyType And AssemblyTypeEnum.Retrofit) = False AndAlso CBool(typ And BackboneTypeEnum.Original) Then
                    'Existing walls count for the original building
                ElseIf CBool(sheararwall.SheathingAssembly.AssemblyType And AssemblyTypeEnum.Retrofit) = False AndAlso sheararwall.IsRemovedDuringRetrofit = False Then
                    'Walls kept by the retrofit count for both
                ElseIf CBool(sheararwall.SheathingAssembly.AssemblyType And AssemblyTypeEnum.Retrofit) = False OrElse CBool(typ And BackboneTypeEnum.Retrofitted) = False Then
                    Continue For
                End If

                ' Subtracting T from a torsion type gives the Original or Retrofitted key under
                ' which the center of strength was stored.
                HheightfromCG = sheararwall.Midpoint - lev.lCentersOfStrength(typ - BackboneTypeEnum.T)
                LeverArmUnitVector = Vector2d.UnitVector(HheightfromCG)
                ' The absolute cross product of the lever arm and the wall orientation is the
                ' wall's moment arm about the center of strength.
                rat = Math.Abs(Vector2d.GetCross(HheightfromCG, sheararwall.Orientation))
                ' Algebraically this equals rat × 100 / wall height, and it converts a level
                ' rotation into a deformation of this wall.
                ForceFactor = Math.Abs((-LeverArmUnitVector(1) * sheararwall.Orientation(0)) + (LeverArmUnitVector(0) * sheararwall.Orientation(1))) * 100 * VectorBase.Magnitude(HheightfromCG) / sheararwall.Height
                Deformations = sheararwall.Backbone.Deformations
                forces = sheararwall.Backbone.Forces

                For ii As Integer = 0 To 9
                    rot = backbone(ii) * ForceFactor

                    ' The wall force at that deformation times its moment arm adds the wall's
                    ' resisting moment at each rotation point.
                    backbone.Force(ii) += Math1.Linterp(rot, Deformations, forces, True) * rat
                Next
            Next

            lev.lStrengths(typ) = Math1.Max(lev.lBackbones(typ).Forces, maxIndex)

            ' Only the Original torsional peak is checked, and it fails below 1.0 rather than the
            ' shear threshold of 0.000001.
            If typ = (BackboneTypeEnum.Original Or BackboneTypeEnum.T) Then
                If lev.lStrengths(typ) < 1.0 Then
                    msg = "No torsional strength."
                    Return False
                End If
            End If
            ' The indexer was loaded with the rotations above, so this stores the rotation at the
            ' peak moment.
            lev.lDeformations(typ) = lev.lBackbones(typ)(maxIndex)
        Next

        Return True
    End Function

#End Region 'Backbones


#Region "Sub types and Overrides"
    ''' <summary>
    ''' Returns a new GroundLevel on the same building. None of this instance's computed curves,
    ''' strengths or eccentricities are carried over.
    ''' </summary>
    Public Overrides Function Clone() As LevelBase
        Dim lev As New GroundLevel(Me.Building)
        Return lev
    End Function

    ''' <summary>
    ''' Returns the shared arrays without copying them. Any group not listed raises a plain
    ''' Exception.
    ''' </summary>
    Protected Overrides Function GetBackboneTypes(ByVal group As BackboneGroupEnum) As BackboneTypeEnum()
        Select Case group
            Case BackboneGroupEnum.backboneAllTypes
                Return backboneAllTypes
            Case BackboneGroupEnum.cosTypes
                Return cosTypes
            Case BackboneGroupEnum.deformationTypes
                Return deformationTypes
            Case BackboneGroupEnum.strengthTypes
                Return strengthTypes
            Case Else
                Throw New Exception
        End Select
    End Function

#End Region

#Region "BackboneTypes"
    ''' <summary>
    ''' Six curve types: X, Y and torsion, each for the Original and the Retrofitted building.
    ''' deformationTypes below holds the same six entries.
    ''' </summary>
    Private Shared backboneAllTypes As BackboneTypeEnum() = New BackboneTypeEnum() _
        {BackboneTypeEnum.Original Or BackboneTypeEnum.X, BackboneTypeEnum.Original Or BackboneTypeEnum.Y, BackboneTypeEnum.Original Or BackboneTypeEnum.T,
        BackboneTypeEnum.Retrofitted Or BackboneTypeEnum.X, BackboneTypeEnum.Retrofitted Or BackboneTypeEnum.Y, BackboneTypeEnum.Retrofitted Or BackboneTypeEnum.T}


    Private Shared backboneOriginalShearTypes As BackboneTypeEnum() = New BackboneTypeEnum() _
{BackboneTypeEnum.Original Or BackboneTypeEnum.X, BackboneTypeEnum.Original Or BackboneTypeEnum.Y}

    Private Shared backboneRetrofittedShearTypes As BackboneTypeEnum() = New BackboneTypeEnum() _
        {BackboneTypeEnum.Retrofitted Or BackboneTypeEnum.X, BackboneTypeEnum.Retrofitted Or BackboneTypeEnum.Y}


    ''' <summary>
    ''' The four shear curves that every existing wall not removed by the retrofit feeds.
    ''' </summary>
    Private Shared backboneShearTypes As BackboneTypeEnum() = New BackboneTypeEnum() _
        {BackboneTypeEnum.Original Or BackboneTypeEnum.X, BackboneTypeEnum.Original Or BackboneTypeEnum.Y,
        BackboneTypeEnum.Retrofitted Or BackboneTypeEnum.X, BackboneTypeEnum.Retrofitted Or BackboneTypeEnum.Y}


    Private Shared backboneTorsionTypes As BackboneTypeEnum() = New BackboneTypeEnum() _
        {BackboneTypeEnum.Original Or BackboneTypeEnum.T, BackboneTypeEnum.Retrofitted Or BackboneTypeEnum.T}

    ''' <summary>
    ''' The keys for the centers of strength and eccentricities, combined with offsets or flags
    ''' elsewhere to reach the X, Y and torsion entries.
    ''' </summary>
    Private Shared cosTypes As BackboneTypeEnum() = New BackboneTypeEnum() _
        {BackboneTypeEnum.Original, BackboneTypeEnum.Retrofitted}

    Private Shared deformationTypes As BackboneTypeEnum() = New BackboneTypeEnum() _
       {BackboneTypeEnum.Original Or BackboneTypeEnum.X, BackboneTypeEnum.Original Or BackboneTypeEnum.Y, BackboneTypeEnum.Original Or BackboneTypeEnum.T,
        BackboneTypeEnum.Retrofitted Or BackboneTypeEnum.X, BackboneTypeEnum.Retrofitted Or BackboneTypeEnum.Y, BackboneTypeEnum.Retrofitted Or BackboneTypeEnum.T}

    ''' <summary>
    ''' Besides the six peak strengths, this group lists the Ratio and Carrying Ratio variants of
    ''' the four shear types, which are filled only when the weight above is nonzero.
    ''' </summary>
    Private Shared strengthTypes As BackboneTypeEnum() =
    {BackboneTypeEnum.Original Or BackboneTypeEnum.X, BackboneTypeEnum.Original Or BackboneTypeEnum.Y, BackboneTypeEnum.Original Or BackboneTypeEnum.T,
        BackboneTypeEnum.Retrofitted Or BackboneTypeEnum.X, BackboneTypeEnum.Retrofitted Or BackboneTypeEnum.Y, BackboneTypeEnum.Retrofitted Or BackboneTypeEnum.T,
        BackboneTypeEnum.Original Or BackboneTypeEnum.X Or BackboneTypeEnum.Ratio, BackboneTypeEnum.Original Or BackboneTypeEnum.Y Or BackboneTypeEnum.Ratio,
        BackboneTypeEnum.Retrofitted Or BackboneTypeEnum.X Or BackboneTypeEnum.Ratio, BackboneTypeEnum.Retrofitted Or BackboneTypeEnum.Y Or BackboneTypeEnum.Ratio,
        BackboneTypeEnum.Original Or BackboneTypeEnum.X Or BackboneTypeEnum.Carrying Or BackboneTypeEnum.Ratio, BackboneTypeEnum.Original Or BackboneTypeEnum.Y Or BackboneTypeEnum.Carrying Or BackboneTypeEnum.Ratio,
        BackboneTypeEnum.Retrofitted Or BackboneTypeEnum.X Or BackboneTypeEnum.Carrying Or BackboneTypeEnum.Ratio, BackboneTypeEnum.Retrofitted Or BackboneTypeEnum.Y Or BackboneTypeEnum.Carrying Or BackboneTypeEnum.Ratio}

#End Region

    Public Sub New(ByVal bldg As DocumentForm)
        MyBase.New(bldg)
    End Sub

End Class
