' Models a sheathing assembly described by a '+'-separated spec of named layers, each with an
' optional "(n)" count, and turns it into a ten-point force/deformation backbone.
' UpdateStatusLocal parses the spec against the building's SheathingLayers dictionary into
' parallel layer and quantity lists, then ComposeBackbone sums the layer curves at the standard
' deformations. Custom backbone types skip parsing and keep a stored curve, which is saved through
' WriteSpecialData and read back through ReadSpecialData. SheathingLayer.ReadLayerDictionary must
' fill that dictionary and BackboneCurve.StandardDeformations from an embedded table before any
' assembly is composed. Setters raise OnChanged inside a building edit session.
Imports TormeVex
Imports MainClassLibrary

''' <summary>
''' A named assembly of sheathing layers with a backbone curve.
''' </summary>
Public Class SheathingAssembly : Inherits ComponentBase

    ''' <summary>
    ''' Flags; Original is none of them. BackboneChartControl also tests Retrofit as bit 1.
    ''' </summary>
    <Flags()>
    Public Enum AssemblyTypeEnum
        ''' <summary>
        ''' The values combine, so code tests a type with And against one bit. For example, Retrofit
        ''' Or CustomBackbone (3) passes both the Retrofit check in UpdateStatusLocal and the custom
        ''' checks in the setters and IO methods.
        ''' </summary>
        Original = 0
        Retrofit = 1
        CustomBackbone = 2
        AbsoluteForceBackbone = 4
        IsCeiling = 8
    End Enum

    ''' <summary>
    ''' Records which share of finish and structural layers ComposeBackbone used. NotApplicable
    ''' marks custom backbones, which are not composed from layers.
    ''' </summary>
    Public Enum SheathingCombinationEnum
        AllOfAll
        AllFinishHalfStructural
        HalfFinishAllStructural
        NotApplicable
    End Enum

    ''' <summary>
    ''' The building is stored first because OnChanged and UpdateStatusLocal both read Building.
    ''' </summary>
    Public Sub New(b As DocumentForm)
        lBuilding = b
        UpdateStatus()
    End Sub

#Region " Private Fields "

    ''' <summary>
    ''' The setter stores this upper-cased. It holds "Custom" while the type carries the
    ''' CustomBackbone flag.
    ''' </summary>
    Private lAssemblySpec As String = ""

    Private lAssemblyType As AssemblyTypeEnum = AssemblyTypeEnum.Original

    ''' <summary>
    ''' Holds ten points indexed 0 to 9. The default indexer holds deformations and Force(i) holds
    ''' forces, as ComposeBackbone and the IO methods use them.
    ''' </summary>
    Private lBackbone As New BackboneCurve

    Private lBuilding As DocumentForm

    Private lColorScheme As MainClassLibrary.HueEnum

    ''' <summary>
    ''' Zero means not fixed length, which is what IsFixedLength tests.
    ''' </summary>
    Private lFixedLength As Double

    ''' <summary>
    ''' The peak of the backbone forces, refreshed by ComposeBackbone, or by UpdateStatusLocal for
    ''' custom backbones.
    ''' </summary>
    Private lFmax As Double

    Private lHasStructuralPanel As Boolean

    ''' <summary>
    ''' Parallel to lQuantities: entry i is the layer named by the i-th '+' piece of the spec.
    ''' ComposeBackbone walks both lists with the same counter.
    ''' </summary>
    Private lLayers As New MainClassLibrary.List(Of SheathingLayer)

    Private lQuantities() As Integer = New Integer() {}

    Private lSheathingCombination As SheathingCombinationEnum = SheathingCombinationEnum.AllOfAll

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' The assembly string, specifying which layers are used, and in what order. e.g. "2 Layers of 1/2" Gypsum Board + WSP"
    ''' May not be saved directly. If the assembly is a custom backbone type this will return "" and a set operation will return 
    ''' without doing anything. Setting the assembly string updates the backbone and recomputes other properties.
    ''' </summary>
    ''' <returns></returns>
    Public Property AssemblySpec As String
        Get
            Return lAssemblySpec
        End Get
        Set(value As String)
            ' The custom test comes first, so a spec given while the type is custom is dropped.
            ' Set the type first when changing both.
            If (lAssemblyType And AssemblyTypeEnum.CustomBackbone) <> 0 Then
                ' if the assembly type was set to CustomBackbone, then this property may not be set to anything.
                Return
            End If
            lAssemblySpec = value.ToUpper
            Me.OnChanged(New MainClassLibrary.ObjectChangedEventArgs(Me, "<?>"))
        End Set
    End Property

    ''' <summary>
    ''' Assembly types include, Original, Retrofit, CustomBackbone and AbsoluteForceBackbone
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Property AssemblyType() As AssemblyTypeEnum
        Get
            Return lAssemblyType
        End Get
        Set(value As AssemblyTypeEnum)
            ' An unchanged value returns early without raising OnChanged.
            If value = lAssemblyType Then
                Return
            End If
            If (value And AssemblyTypeEnum.CustomBackbone) <> 0 Then
                ' If set to custom backbone, any assembly string will be lost, and everything regarding the composition
                ' of the assembly will be lost once the setting of the object is complete.
                lAssemblySpec = "Custom"
            Else
                ' The old type is tested here, before the assignment below. Leaving a custom type
                ' therefore clears the "Custom" marker, and the blank-spec check in
                ' UpdateStatusLocal fails until a new spec is set.
                If (lAssemblyType And AssemblyTypeEnum.CustomBackbone) <> 0 Then
                    lAssemblySpec = ""
                End If
            End If
            lAssemblyType = value
            Me.OnChanged(New MainClassLibrary.ObjectChangedEventArgs(Me, "<?>"))
        End Set
    End Property

    ''' <summary>
    ''' Parallel to AssemblyTypes: the name at index k describes the flag combination at index k.
    ''' For example, index 4, "Retrofit with custom unit-force backbone (plf)", is Retrofit Or
    ''' CustomBackbone.
    ''' </summary>
    Public Shared ReadOnly Property AssemblyTypeNames As String()
        Get
            Return lAssemblyTypeNames
        End Get
    End Property

    Public Shared ReadOnly Property AssemblyTypes As AssemblyTypeEnum()
        Get
            Return lAssemblyTypes
        End Get
    End Property

    Public ReadOnly Property Backbone As BackboneCurve
        Get
            Return lBackbone
        End Get
    End Property

    Public Property ColorScheme As MainClassLibrary.HueEnum
        Get
            Return lColorScheme
        End Get
        Set(value As MainClassLibrary.HueEnum)
            lColorScheme = value
            Me.OnChanged(New ObjectChangedEventArgs(Me, "<?>"))
        End Set
    End Property

    ''' <summary>
    ''' If the assembly is part of an MDL file, the FixedLength is stored here, otherwise it is zero.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <Units("in")> Public Property FixedLength As Double
        Get
            Return lFixedLength
        End Get
        Set(value As Double)
            ' An unchanged value returns without raising OnChanged.
            If lFixedLength = value Then
                Return
            End If
            lFixedLength = value
            Me.OnChanged(New MainClassLibrary.ObjectChangedEventArgs(Me, "FixedLength"))
        End Set
    End Property

    ''' <summary>
    ''' The maximum force of the backbone. This isn't really 'Fmax', given the different types of backbones, 
    ''' but we'll change that eventually
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property Fmax As Double
        Get
            Return lFmax
        End Get
    End Property

    Public ReadOnly Property HasStructuralPanel As Boolean
        Get
            Return lHasStructuralPanel
        End Get
    End Property

    Public ReadOnly Property IsFixedLength As Boolean
        Get
            Return lFixedLength <> 0
        End Get
    End Property

    Public ReadOnly Property Layers As ReadOnlyList(Of SheathingLayer)
        Get
            Return lLayers.ReadOnlyList
        End Get
    End Property

    ''' <summary>
    ''' The editing document to which this sheathing assembly belongs.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property Building As DocumentForm
        Get
            Return lBuilding
        End Get
    End Property

    ''' <summary>
    ''' The quantities of each sheathing layer. This property matches LayerNames, etc. This property is read only.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property Quantities As Integer()
        Get
            ' Clone hands out a copy, so callers cannot change the quantities the backbone was
            ' composed from.
            Return lQuantities.Clone
        End Get
    End Property

    Public ReadOnly Property SheathingCombination As SheathingCombinationEnum
        Get
            Return lSheathingCombination
        End Get
    End Property

    Public ReadOnly Property SheathingCombinationTypeName As String
        Get
            ' Any value outside the four members throws.
            Select Case lSheathingCombination
                Case SheathingCombinationEnum.AllFinishHalfStructural
                    Return "100% finish, 50% structural"
                Case SheathingCombinationEnum.AllOfAll
                    Return "100% of all layers"
                Case SheathingCombinationEnum.HalfFinishAllStructural
                    Return "50% finish, 100% structural"
                Case SheathingCombinationEnum.NotApplicable
                    Return "Not Applicable"
                Case Else
                    Throw New Exception
            End Select
        End Get
    End Property

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Checks the spec against the dictionary of the assembly's own building.
    ''' </summary>
    Public Shared Function CheckIfAssemblySpecValid(spec As String, sha As SheathingAssembly, ByRef message As String) As Boolean
        Return CheckIfAssemblySpecValid(spec, sha.Building, message)
    End Function

    ''' <summary>
    ''' Parses the spec the same way UpdateStatusLocal does but only checks that every layer name
    ''' exists; quantities are parsed and discarded, and no object changes. For example, "(2) 1/2
    ''' GYPSUM BOARD + WSP" yields quantity 2 with name "1/2 GYPSUM BOARD", plus "WSP" with no
    ''' prefix, and both must be keys of proj.SheathingLayers. On success message becomes "OK";
    ''' otherwise it names the first bad piece.
    ''' </summary>
    Public Shared Function CheckIfAssemblySpecValid(spec As String, proj As DocumentForm, ByRef message As String) As Boolean

        ' Use the appropriate layers dictionary.
        Dim layers As SheathingLayerDictionary = proj.SheathingLayers

        ' Split it into strings containing the layer names.
        Dim ss() As String = spec.Split("+".ToCharArray)
        Dim lNumberOfLayers As Integer = ss.Length

        Dim p1 As Integer = 0   ' The index of the end paranthesis of the quantity of layers. 'e.g. "*(2)*1/2 Gypsum Board*WSP"
        Dim i As Integer ' loop counter
        Dim str As String  ' temporary string
        Dim q As Integer ' temporary quantity

        For i = 0 To ss.Length - 1
            ' Search for the quantity of this layer in the layer string. e.g. the 2 in:  "*(2)*1/2 Gypsum Board*WSP"
            str = ss(i).Trim
            ' Only pieces starting with "(" carry a count. The text between "(" and the first ")"
            ' must parse as an integer, and the trimmed rest is the layer name.
            If str Like "(*)*" Then
                p1 = str.IndexOf(")")
                If p1 = -1 Then
                    message = "Invalid component of assembly. string, '" + str + "'. Could not find end paranthesis ')' for layer quantity."
                    Return False
                End If
                If Not Integer.TryParse(str.Substring(1, p1 - 1), q) Then
                    message = "Invalid component of assembly. string: '" + str + "'. String in parantheses not numeric."
                    Return False
                End If
                str = str.Substring(p1 + 1).Trim
            End If
            If Not layers.ContainsKey(str) Then
                message = "Sheathing layer '" + str + "' not defined."
                Return False
            End If
        Next

        message = "OK"
        Return True
    End Function

    ''' <summary>
    ''' The copy shares the same Building and takes every field through MatchTo.
    ''' </summary>
    Public Function Clone() As SheathingAssembly
        Dim tmp As New SheathingAssembly(Me.Building)
        tmp.MatchTo(Me)
        Return tmp
    End Function

#Region " Unit Force Backbones "

    ''' <summary>
    ''' Deformations are reset from BackboneCurve.StandardDeformations, so at least ten must have
    ''' been loaded. Each force is the sum over layers of the force Math1.Linterp reads from the
    ''' layer's own curve at that deformation, times the layer's quantity.
    ''' </summary>
    Private Shared Sub ComposeBackbone(sha As SheathingAssembly)
        Dim first As Boolean = True
        Dim i, j As Integer
        Const iMax As Integer = 9

        ' First reset the backbone.
        For i = 0 To iMax
            sha.lBackbone(i) = BackboneCurve.StandardDeformations(i)
        Next

        ' With a structural panel present, two sums are built. jmax counts structural layers in
        ' full and others at half; jmin does the reverse. The curve with the higher peak wins, and
        ' a tie picks jmin. For example, two finish layers at 100 and one structural layer at 300
        ' give jmax 2×100×0.5+300 = 400 and jmin 2×100+300×0.5 = 350, so jmax and
        ' HalfFinishAllStructural are used.
        If sha.lHasStructuralPanel Then

            Dim j1 As Double = 1.0R
            Dim jmax(iMax), jmin(iMax) As Double
            j = 0
            first = True
            For Each c As SheathingLayer In sha.lLayers
                If c.IsStructuralPanel Then
                    j1 = 1.0
                Else
                    j1 = 0.5
                End If
                ' The first layer assigns and later layers add, so the sums start from that
                ' layer's values.
                If first Then
                    For i = 0 To iMax
                        jmax(i) = Math1.Linterp(sha.lBackbone(i), c.Backbone.Deformations, c.Backbone.Forces) * sha.lQuantities(j) * j1
                    Next
                    first = False
                Else
                    For i = 0 To iMax
                        jmax(i) += Math1.Linterp(sha.lBackbone(i), c.Backbone.Deformations, c.Backbone.Forces) * sha.lQuantities(j) * j1
                    Next
                End If
                ' j tracks the layer's position so it indexes the matching entry of lQuantities.
                j += 1
            Next
            Dim jmax_max As Double = Math1.Max(jmax)

            j = 0
            first = True
            For Each cl As SheathingLayer In sha.lLayers
                If cl.IsStructuralPanel Then
                    j1 = 0.5
                Else
                    j1 = 1.0
                End If
                If first Then
                    For i = 0 To iMax
                        jmin(i) = Math1.Linterp(sha.lBackbone(i), cl.Backbone.Deformations, cl.Backbone.Forces) * sha.lQuantities(j) * j1
                    Next
                    first = False
                Else
                    For i = 0 To iMax
                        jmin(i) += Math1.Linterp(sha.lBackbone(i), cl.Backbone.Deformations, cl.Backbone.Forces) * sha.lQuantities(j) * j1
                    Next
                End If
                j += 1
            Next
            Dim jmin_max As Double = Math1.Max(jmin)

            If jmax_max > jmin_max Then
                sha.lSheathingCombination = SheathingCombinationEnum.HalfFinishAllStructural
                For i = 0 To iMax
                    sha.lBackbone.Force(i) = jmax(i)
                Next
            Else
                sha.lSheathingCombination = SheathingCombinationEnum.AllFinishHalfStructural
                For i = 0 To iMax
                    sha.lBackbone.Force(i) = jmin(i)
                Next
            End If
        Else
            ' Without a structural panel every layer counts in full. Here first still holds its
            ' initial True.
            sha.lSheathingCombination = SheathingCombinationEnum.AllOfAll
            j = 0
            For Each c As SheathingLayer In sha.lLayers
                If first Then
                    For i = 0 To iMax
                        sha.lBackbone.Force(i) = Math1.Linterp(sha.lBackbone(i), c.Backbone.Deformations, c.Backbone.Forces) * sha.lQuantities(j)
                    Next
                    first = False
                Else
                    For i = 0 To iMax
                        sha.lBackbone.Force(i) += Math1.Linterp(sha.lBackbone(i), c.Backbone.Deformations, c.Backbone.Forces) * sha.lQuantities(j)
                    Next
                End If
                j += 1
            Next
        End If
        ' Fmax is the largest force of the chosen curve.
        sha.lFmax = Math1.Max(sha.lBackbone.Forces)
    End Sub

#End Region

    Public Sub GetMFDims(ByRef bf As Double, ByRef d As Double)
        ' One day we might actually draw Material Function Backbones of each field. Today is not that day, however.
        bf = Building.WallWidth
        d = 8.0
    End Sub

    ''' <summary>
    ''' Copies every field from source, including the base-class name and description. It raises a
    ''' single OnChanged tagged "&lt;MatchTo&gt;" rather than one per property.
    ''' </summary>
    Public Sub MatchTo(source As SheathingAssembly)
        lAssemblySpec = source.lAssemblySpec
        lAssemblyType = source.lAssemblyType
        lBackbone = source.lBackbone.Clone
        lColorScheme = source.lColorScheme
        lDescription = source.lDescription
        lFmax = source.lFmax
        lHasStructuralPanel = source.lHasStructuralPanel
        lLayers = source.lLayers.Clone
        lName = source.lName
        lFixedLength = source.lFixedLength
        lQuantities = source.lQuantities
        lSheathingCombination = source.lSheathingCombination
        Me.OnChanged(New ObjectChangedEventArgs(Me, "<MatchTo>"))
    End Sub

    ''' <summary>
    ''' Brackets the notification with BeginEdit and EndEdit when no edit session is open. If the
    ''' caller already has a session open, it is left for the caller to close.
    ''' </summary>
    Protected Overrides Sub OnChanged(e As ObjectChangedEventArgs)
        Dim open As Boolean = Building.IsOpenForEdit
        If Not open Then
            Building.BeginEdit()
        End If
        MyBase.OnChanged(e)
        If Not open Then
            Building.EndEdit("")
        End If
    End Sub

    Public Overrides Function ToString() As String
        Return Name
    End Function

    ''' <summary>
    ''' Recomputes status, validity and the layer-derived data. A blank spec fails first; custom
    ''' types keep their stored backbone; other types parse the spec and compose; the Retrofit test
    ''' runs last for both kinds. Parse failures return before ComposeBackbone, so lLayers and
    ''' lQuantities may hold only the pieces read before the bad one.
    ''' </summary>
    Protected Overrides Sub UpdateStatusLocal()

        ' Check for zero length assembly string.
        If AssemblySpec = "" Then
            Status = "Blank assembly string."
            lIsValid = False
            Return
        End If

        ' Custom backbones come from ReadSpecialData rather than from layers, so only Fmax is
        ' refreshed from them.
        If (lAssemblyType And AssemblyTypeEnum.CustomBackbone) <> 0 Then
            lSheathingCombination = SheathingCombinationEnum.NotApplicable
            lFmax = Math1.Max(lBackbone.Forces)
        Else

            ' Use the appropriate layers dictionary.
            Dim layers As SheathingLayerDictionary = Building.SheathingLayers

            ' Split it into strings containing the layer names.
            Dim ss() As String = AssemblySpec.Split("+".ToCharArray)
            ' ReDim sizes the quantities to the piece count with every entry at zero. Pieces
            ' without a prefix get 1 below.
            ReDim lQuantities(ss.Length - 1)
            lLayers.Clear()
            lHasStructuralPanel = False

            Dim p1 As Integer = 0   ' The index of the end paranthesis of the quantity of layers. 'e.g. "*(2)*1/2 Gypsum Board*WSP"
            Dim i As Integer ' loop counter
            Dim str As String  ' temporary string
            For i = 0 To ss.Length - 1
                ' Search for the quantity of this layer in the layer string. e.g. the 2 in:  "*(2)*1/2 Gypsum Board*WSP"
                str = ss(i).Trim
                If str Like "(*)*" Then
                    p1 = str.IndexOf(")")
                    If p1 = -1 Then
                        Status = "Invalid component of assembly string, '" + str + "'. Could not find end paranthesis ')' for layer quantity."
                        lIsValid = False
                        Return
                    End If
                    ' TryParse writes straight into lQuantities(i).
                    If Not Integer.TryParse(str.Substring(1, p1 - 1), lQuantities(i)) Then
                        Status = "Invalid component of assembly. string: '" + str + "'. String in parantheses not numeric."
                        lIsValid = False
                        Return
                    End If
                    str = str.Substring(p1 + 1).Trim
                Else
                    lQuantities(i) = 1
                End If
                If layers.ContainsKey(str) Then
                    lLayers.Add(layers(str), False)
                    ' lLayers(i) is the layer just added, since exactly one is added per piece.
                    ' This keeps it aligned with lQuantities(i).
                    If lLayers(i).IsStructuralPanel Then
                        lHasStructuralPanel = True
                    End If
                Else
                    Status = "Sheathing layer '" + str + "' not defined."
                    lIsValid = False
                    Return
                End If
            Next

            ComposeBackbone(Me)


        End If

        ' The force that Math1.Linterp reads at deformation 3.0 must be at least 80% of the peak.
        ' For example, a peak of 1000 with 850 at 3.0 gives 0.85 and passes, while 700 gives 0.7
        ' and fails. The test is written as Not (... >= 0.8), so a NaN ratio such as 0/0 also
        ' fails.
        If (lAssemblyType And AssemblyTypeEnum.Retrofit) <> 0 Then
            Dim f As Double = Math1.Max(lBackbone.Forces)
            Dim f3 As Double = Math1.Linterp(3.0, lBackbone.Deformations, lBackbone.Forces)
            If Not (f3 / f >= 0.8) Then
                Status = "Retrofit assemblies must have strength at 3% drift greater than or equal to 80% of peak strength."
                lIsValid = False
                Return
            End If
        End If

        Status = "OK"
        lIsValid = True
    End Sub

    ''' <summary>
    ''' Returns the description when there is one, otherwise the name followed by the spec.
    ''' </summary>
    Public Function VerboseName() As String
        If Description = "" Then
            Return Name + " " + AssemblySpec
        End If
        Return Description
    End Function

#End Region

#Region " Private Fields "

    ''' <summary>
    ''' Six display names, parallel to lAssemblyTypes. IsCeiling appears in neither list.
    ''' </summary>
    Private Shared lAssemblyTypeNames As String() = {"As-built using standard layers", _
                "As-built with custom unit-force backbone (plf)", _
                "As-built with custom backbone (lbs)", _
                "Retrofit using standard layers", _
                "Retrofit with custom unit-force backbone (plf)", _
                "Retrofit with custom backbone (lbs)"}

    Private Shared lAssemblyTypes As AssemblyTypeEnum() = {AssemblyTypeEnum.Original, _
                   AssemblyTypeEnum.CustomBackbone, _
                   AssemblyTypeEnum.CustomBackbone Or AssemblyTypeEnum.AbsoluteForceBackbone, _
               AssemblyTypeEnum.Retrofit, _
               AssemblyTypeEnum.Retrofit Or AssemblyTypeEnum.CustomBackbone, _
           AssemblyTypeEnum.Retrofit Or AssemblyTypeEnum.CustomBackbone Or AssemblyTypeEnum.AbsoluteForceBackbone}

    ''' <summary>
    ''' The custom backbone is not among these names; WriteSpecialData writes it separately.
    ''' </summary>
    Private Shared lIOPropertyNames As String() = New String() {"AssemblyType", "AssemblySpec", "ColorScheme", "FixedLength"}

#End Region

#Region " IO Methods "

    Protected Overrides ReadOnly Property IOPropertyNames As String()
        Get
            Return lIOPropertyNames
        End Get
    End Property

    ''' <summary>
    ''' Reads the block WriteSpecialData writes for custom types: a "name = count" line, a header
    ''' line, then count "drift,force" lines. AssemblyType must already be restored, because the
    ''' same flag test decides whether the block is present. A count other than 10 warns the user:
    ''' 12 reads points 0-9 and skips 2 lines, while 8 reads points 0-7 and leaves points 8 and 9
    ''' unread.
    ''' </summary>
    Public Overrides Sub ReadSpecialData(sr As MainClassLibrary.IO1.Rdr)
        If (AssemblyType And AssemblyTypeEnum.CustomBackbone) <> 0 Then
            Dim s1() As String = sr.ReadLine.Split("="c)
            Dim fcount As Integer = Integer.Parse(s1(1).Trim)
            If fcount > 10 Then
                MessageBox.Show("Please review the assembly '" + Me.VerboseName + "'" + vbLf + vbLf + _
                                "The number of backbone forces saved (" + fcount.ToString + ") is greater than what is allowed." + vbLf + _
                                "Extra force entries have been truncated.", "Error Reading Assembly", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
            If fcount < 10 Then
                MessageBox.Show("Please review the assembly '" + Me.VerboseName + "'" + vbLf + vbLf + _
                                "The number of backbone forces saved (" + fcount.ToString + ") is less than expected." + vbLf + _
                                "Extra force entries are set to zero by default.", "Error Reading Assembly", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
            Dim extra As Integer = Math.Max(0, fcount - 10)
            fcount = Math.Min(10, fcount)
            ' Skips the "Drift, Force" header.
            sr.ReadLine()
            For i As Integer = 0 To fcount - 1
                s1 = sr.ReadLine.Split(",")
                Me.lBackbone(i) = Double.Parse(s1(0), System.Globalization.CultureInfo.InvariantCulture)
                Me.lBackbone.Force(i) = Double.Parse(s1(1), System.Globalization.CultureInfo.InvariantCulture)
            Next
            For i As Integer = 1 To extra
                sr.ReadLine()
            Next
        End If
        ' Base data follows the backbone block in both reading and writing, so the two orders must
        ' stay the same.
        MyBase.ReadSpecialData(sr)
    End Sub

    Public Overrides Sub WriteSpecialData(sw As System.IO.StreamWriter)
        If (AssemblyType And AssemblyTypeEnum.CustomBackbone) <> 0 Then
            Dim str As String = ""
            ' Always writes exactly ten points, matching the fixed backbone size that is read
            ' back.
            sw.WriteLine("BackboneForces Count = " + 10.ToString)
            sw.WriteLine("Drift, Force")
            For i As Integer = 0 To 9
                ' Numbers are written and later parsed with the invariant culture's format, and
                ' "," separates drift from force.
                sw.WriteLine(Me.lBackbone(i).ToString(System.Globalization.CultureInfo.InvariantCulture) + "," + Me.lBackbone.Force(i).ToString(System.Globalization.CultureInfo.InvariantCulture))
            Next
        End If
        MyBase.WriteSpecialData(sw)
    End Sub

#End Region

End Class

''' <summary>
''' A sheathing layer.
''' </summary>
Public Class SheathingLayer : Inherits ComponentBase

    ''' <summary>
    ''' Created empty; ReadLayerDictionary fills in the name, description, structural flag and
    ''' curve.
    ''' </summary>
    Public Sub New()
    End Sub

#Region " Public Properties "

    Public ReadOnly Property Backbone As BackboneCurve
        Get
            Return lBackbone
        End Get
    End Property

    Public Property ColorScheme As HueEnum
        Get
            Return lColorScheme
        End Get
        Set(value As HueEnum)
            lColorScheme = value
            OnChanged(New ObjectChangedEventArgs(Me, "ColorScheme"))
        End Set
    End Property

    ''' <summary>
    ''' Set only by ReadLayerDictionary, from the description text.
    ''' </summary>
    Public ReadOnly Property IsStructuralPanel As Boolean
        Get
            Return lIsStructuralPanel
        End Get
    End Property

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Fills b.SheathingLayers and the shared BackboneCurve.StandardDeformations from the embedded
    ''' SheathingLayers.txt. The file holds a Count line for layers, a second Count line for
    ''' backbone points, and a layer ID table of tab-separated name and description rows. A backbone
    ''' table follows, whose rows are a drift and then one force per layer in ID-table order.
    ''' </summary>
    Public Shared Sub ReadLayerDictionary(b As DocumentForm)
        Dim stream As System.IO.Stream = IO1.GetEmbeddedResource("SheathingLayers.txt")
        Dim sr As New System.IO.StreamReader(stream)

        Dim layers As SheathingLayerDictionary = b.SheathingLayers

        Dim s1 As String = sr.ReadLine
        Do Until s1 Like "*Count*"
            s1 = sr.ReadLine
        Loop
        Dim s2() As String = s1.Split("="c)
        Dim layercount As Integer = Integer.Parse(s2(1))

        ' The search starts from a fresh line, so the layer Count line is not matched again.
        s1 = sr.ReadLine
        Do Until s1 Like "*Count*"
            s1 = sr.ReadLine
        Loop
        s2 = s1.Split("="c)
        Dim forcecount As Integer = Integer.Parse(s2(1))

        Do Until s1 Like "<<Begin Layer ID Table*"
            s1 = sr.ReadLine
        Loop

        ' Skips the table header line.
        s1 = sr.ReadLine
        For i As Integer = 0 To layercount - 1
            s1 = sr.ReadLine
            s2 = s1.Split(vbTab)
            Dim cl As New SheathingLayer
            ' Colours cycle through 12 hues by table position, so the 13th layer (i = 12) gets hue
            ' 0 again.
            cl.ColorScheme = CType(CType(i Mod 12, Integer), HueEnum)
            cl.Name = s2(0)
            cl.Description = s2(1)
            ' A layer counts as structural when its description contains "STRUCTURAL PANEL" in any
            ' letter case.
            cl.lIsStructuralPanel = cl.Description.ToUpper Like "*STRUCTURAL PANEL*"
            layers.Add(cl)
        Next

        Do Until s1 Like "<<Begin Layer Backbone Curve Table*"
            s1 = sr.ReadLine
        Loop

        s1 = sr.ReadLine
        Dim d() As Double = Nothing
        ' A new array of forcecount drifts replaces the shared standard deformations that
        ' ComposeBackbone reads.
        ReDim d(forcecount - 1)
        BackboneCurve.StandardDeformations = d
        For i1 As Integer = 0 To forcecount - 1
            s1 = sr.ReadLine
            s2 = s1.Split(vbTab)
            Dim drift As Double = Double.Parse(s2(0), Globalization.CultureInfo.InvariantCulture)
            BackboneCurve.StandardDeformations(i1) = drift
            ' Column i + 1 goes to layers(i), so the dictionary must index layers in the order
            ' they were added above.
            For i As Integer = 0 To layercount - 1
                Dim cl As SheathingLayer = layers(i)
                cl.Backbone(i1) = drift
                cl.Backbone.Force(i1) = Double.Parse(s2(i + 1), Globalization.CultureInfo.InvariantCulture)
            Next
        Next

        sr.Close()
    End Sub

    Public Overrides Function ToString() As String
        Return Name + " (" + Description + ")"
    End Function

    ''' <summary>
    ''' Layers always report themselves as valid.
    ''' </summary>
    Protected Overrides Sub UpdateStatusLocal()
        Status = "OK"
        lIsValid = True
    End Sub

#End Region

#Region " Private Fields "

    Private lBackbone As New BackboneCurve

    Private lColorScheme As HueEnum

    Private lIsCustom As Boolean

    Private lIsStructuralPanel As Boolean

#End Region

#Region " IO Methods "

    Protected Overrides ReadOnly Property IOPropertyNames As String()
        Get
            ' Nothing means no properties are listed for IO.
            Return Nothing
        End Get
    End Property

#End Region

End Class
