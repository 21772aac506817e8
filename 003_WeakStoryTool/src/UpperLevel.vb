' Builds this level's combined X and Y force-deformation backbones by adding up every shearwall's
' backbone, with each wall weighted by the absolute components of its orientation. The summed
' curves share the deformation points of the first sheathing layer's backbone. From them the code
' takes each direction's peak strength and the deformation at that peak. It then finds the center
' of strength, the eccentricities against the level above and the strength-to-weight ratios. The
' shared arrays tell the base class which backbone keys belong to each group.
Option Explicit On
Imports System.Windows.Forms
Imports MainClassLibrary

Public Class UpperLevel
    Inherits LevelBase

    ''' <summary>
    ''' One summed curve per direction, and the X flag also picks which orientation component
    ''' weights a wall.
    ''' </summary>
    Private Shared backboneAllTypes As BackboneTypeEnum() = { _
        BackboneTypeEnum.X _
        Or BackboneTypeEnum.Original, _
        BackboneTypeEnum.Y _
        Or BackboneTypeEnum.Original}

    ''' <summary>
    ''' This single key reaches the X and Y entries when a direction flag is Or-ed onto it.
    ''' </summary>
    Private Shared cosTypes As BackboneTypeEnum() = { _
        BackboneTypeEnum.Original}

    ''' <summary>
    ''' The Ratio keys in this array are filled only when WeightAbove is nonzero.
    ''' </summary>
    Private Shared strengthTypes As BackboneTypeEnum() = { _
        BackboneTypeEnum.X _
        Or BackboneTypeEnum.Original, _
        BackboneTypeEnum.Y _
        Or BackboneTypeEnum.Original, _
        BackboneTypeEnum.X _
        Or BackboneTypeEnum.Original _
        Or BackboneTypeEnum.Ratio, _
        BackboneTypeEnum.Y _
        Or BackboneTypeEnum.Original _
        Or BackboneTypeEnum.Ratio, _
        BackboneTypeEnum.X _
        Or BackboneTypeEnum.Original _
        Or BackboneTypeEnum.Carrying _
        Or BackboneTypeEnum.Ratio, _
        BackboneTypeEnum.Y _
        Or BackboneTypeEnum.Original _
        Or BackboneTypeEnum.Carrying _
        Or BackboneTypeEnum.Ratio}


    ''' <summary>
    ''' Add the Shearwall backbone forces to this level's backbones.
    ''' </summary>
    ''' <remarks>This is called by the shearwall's CalculateBackbones() method
    ''' when the shearwall's backbones are being calculated.</remarks>
    Protected Overrides Function CalculateBackbones(ByRef msg As String) As Boolean
        ' For TOP level, use values already calculated.      
        If Me.LevelType = LevelTypeEnum.Top Then Return True

        Dim bb As BackboneCurve
        Dim bbt As BackboneTypeEnum
        Dim ys() As Double

        Dim yx As Double = 0.0
        Dim xy As Double = 0.0

        Dim xd, yd As Double
        Dim yt As Double
        Dim p As Integer
        Dim maxIndex As Integer

        Dim xa() As Double

        ' All summed curves are sampled at these deformations, so walls with different deformation
        ' points can be added index by index.
        Dim xo() As Double = Me.Building.SheathingLayers(0).Backbone.Deformations

        Dim vx As Double, vy As Double
        Dim i As Integer
        For Each bbt In UpperLevel.backboneAllTypes
            bb = lBackbones.Item(bbt)
            ' The default indexer is treated as the deformation at a point (it is read back the
            ' same way when the peak is found), so this seeds each curve's first ten deformations.
            For i = 0 To 10 - 1
                bb(i) = xo(i)
            Next
        Next

        '-----------------------------------
        'Step 1) add shearwall backbones
        '-----------------------------------
        For Each shw As eShearwall In Me.Shearwalls

            ' The absolute components split a wall between directions: an orientation of (0.6,
            ' -0.8) adds 0.6 of its force to X and 0.8 to Y.
            vx = System.Math.Abs(shw.Orientation(0))
            vy = System.Math.Abs(shw.Orientation(1))

            ys = shw.Backbone.Forces
            xa = shw.Backbone.Deformations

            For p = 0 To ys.Length - 1
                ' The wall's force is interpolated at the common deformation xo(p) rather than at
                ' the wall's own points.
                yt = Math1.Linterp(xo(p), xa, ys)
                For Each bbt In UpperLevel.backboneAllTypes
                    bb = lBackbones.Item(bbt)
                    If (bbt And (BackboneTypeEnum.X)) Then
                        xd = vx
                    Else
                        xd = vy
                    End If
                    bb.Force(p) += yt * xd
                Next
            Next

        Next

        '-----------------------------------------------------------------
        'Step 2) Find shearwall backbone capacities
        '-----------------------------------------------------------------
        For Each bbt In UpperLevel.backboneAllTypes
            bb = lBackbones.Item(bbt)
            ' maxIndex is passed to Math1.Max and then used to read the deformation at the peak
            ' force.
            Me.lStrengths(bbt) = Math1.Max(bb.Forces, maxIndex)
            Me.lDeformations(bbt) = bb(maxIndex)

            ' A near-zero peak fails the calculation here, before the center of strength divides
            ' by this strength.
            If Me.lStrengths(bbt) < 0.000001 Then
                msg = "No strength for " & bbt.ToString
                Return False
            End If
        Next

        '-------------------------------------------------------
        'Step 3) Find center of strength for each shearwall type
        '-------------------------------------------------------
        Dim d2 As Double, d1 As Double
        ' Each wall's force is re-read at the level's peak deformation and multiplied by its
        ' midpoint. For example, X walls of 10 at y=0 and y=4 give (0+40)/20 = 2 as the y
        ' coordinate.
        For Each bbt In UpperLevel.cosTypes
            d1 = Me.lDeformations(bbt Or BackboneTypeEnum.X)
            d2 = Me.lDeformations(bbt Or BackboneTypeEnum.Y)

            For Each shw As eShearwall In Me.Shearwalls
                vx = System.Math.Abs(shw.Orientation(0))
                vy = System.Math.Abs(shw.Orientation(1))

                ys = shw.Backbone.Forces
                xa = shw.Backbone.Deformations

                yt = Math1.Linterp(d1, xa, ys)
                yd = yt * vx * shw.Midpoint(1)
                xy += yd

                yt = Math1.Linterp(d2, xa, ys)
                xd = yt * vy * shw.Midpoint(0)
                yx += xd
            Next

            With Me.lCentersOfStrength(bbt)
                ' x comes from the Y-direction moments over the Y strength, and y comes from the
                ' X-direction moments over the X strength.
                .SetValues(yx / Me.lStrengths(bbt Or BackboneTypeEnum.Original Or BackboneTypeEnum.Y) _
                   , xy / Me.lStrengths(bbt Or BackboneTypeEnum.Original Or BackboneTypeEnum.X))
            End With
        Next

        'Step 4
        Me.HasCenterOfStrength = True

        'Step 5 - calculate eccentricities
        Dim lvUp As LevelBase = Me.LevelAbove
        ' Without the shape above, the method fails even though the center of strength is already
        ' stored and flagged.
        If lvUp.CadShape Is Nothing Then
            msg = "No shape defined for level above."
            Return False
        End If
        For Each bbt In UpperLevel.cosTypes
            ' shearwall eccentricity

            If lvUp.LevelType = LevelTypeEnum.Top Then
                ' When the level above is the top, eccentricity is measured from the centroid of
                ' its shape. Otherwise it is measured from that level's center of strength.
                Me.lEccentricities(bbt).SetValues( _
                    lvUp.CadShape.Centroid(0) - Me.lCentersOfStrength(bbt)(0) _
                  , lvUp.CadShape.Centroid(1) - Me.lCentersOfStrength(bbt)(1))
            Else
                Me.lEccentricities(bbt).SetValues( _
                    lvUp.CenterOfStrength(bbt)(0) - Me.CenterOfStrength(bbt)(0) _
                  , lvUp.CenterOfStrength(bbt)(1) - Me.CenterOfStrength(bbt)(1))
            End If

            ' The magnitudes are kept separately from the signed offsets.
            Me.lEccentricitiesAbs(bbt).SetValues(Math.Abs(Me.lEccentricities(bbt)(0)) _
                            , Math.Abs(Me.lEccentricities(bbt)(1)))
        Next

        'Calculate levels strength to weight ratio.
        If Me.WeightAbove <> 0.0 Then
            For Each bbt In UpperLevel.backboneAllTypes
                ' Ratio alone divides by the whole building weight, while Ratio with Carrying
                ' divides by the weight above this level.
                Me.lStrengths(bbt Or BackboneTypeEnum.Ratio) = Me.lStrengths(bbt) / Me.Building.Weight
                Me.lStrengths(bbt Or BackboneTypeEnum.Ratio Or BackboneTypeEnum.Carrying) = Me.lStrengths(bbt) / Me.WeightAbove
            Next
        End If

        Return True

    End Function


    ''' <summary>
    ''' Clone the level
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>This is used in the creation of window template configurations.</remarks>
    Public Overrides Function Clone() As LevelBase
        ' Only a new level on the same building is made, and this code copies no calculated
        ' values.
        Dim lv As LevelBase = New UpperLevel(Me.Building)
        Return lv
    End Function

    ''' <summary>
    ''' deformationTypes shares the backboneAllTypes array, and any other group throws.
    ''' </summary>
    Protected Overrides Function GetBackboneTypes(ByVal group As BackboneGroupEnum) As BackboneTypeEnum()
        Select Case group
            Case LevelBase.BackboneGroupEnum.backboneAllTypes
                Return UpperLevel.backboneAllTypes
            Case LevelBase.BackboneGroupEnum.cosTypes
                Return UpperLevel.cosTypes
            Case LevelBase.BackboneGroupEnum.deformationTypes
                Return UpperLevel.backboneAllTypes
            Case LevelBase.BackboneGroupEnum.strengthTypes
                Return UpperLevel.strengthTypes
            Case Else
                Throw New Exception
        End Select
    End Function

    Public Sub New(ByVal bldg As DocumentForm)
        MyBase.New(bldg)
    End Sub


End Class
