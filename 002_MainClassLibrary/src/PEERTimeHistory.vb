' Loads ground-motion records from a tab-separated flat file plus three row-aligned
' response-spectrum files, and scales whole sets of records against a target spectrum. Each record
' keeps its metadata and its SRSS, maximum-direction and H1 spectra. ReadPEERDatabase must run
' first: it sets the shared period table that ReadFromFlatFile sizes each spectrum with and that
' RSPeriods copies out. ScaleToSpectrum then picks one spectrum per record by ScaleToEnum, hands
' the list to ResponseSpectrum.ScaleToSpectrum, and writes each returned factor and error back
' into the matching record. CreateMaxDirSpec is a standalone utility that computes spectra from
' individual record files and writes three header lines followed by one padded row per record, the
' shape ReadPEERDatabase reads a spectrum file in.
Imports System.Windows.Forms
Imports System.IO

Public Class PEERTimeHistory
    ''' <summary>
    ''' Chooses which stored spectrum ScaleToSpectrum compares against the target; each value
    ''' selects one of the three spectrum fields filled by ReadFromFlatFile.
    ''' </summary>
    Public Enum ScaleToEnum
        SRSS = 0
        Max = 1
        H1 = 2
    End Enum

#Region "Fields"
    Private lClstD As Double
    Private lEpiD As Double
    Private lEarthquakeName As String
    ''' <summary>
    ''' ErrorIntegral and OptimalFactor stay at 0 and 1 until ScaleToSpectrum overwrites them for
    ''' this record.
    ''' </summary>
    Private lErrorIntegral As Double = 0
    Private lGMC1 As String = ""
    Private lGMC2 As String = ""
    Private lGMC3 As String = ""
    Private lH1FileName As String = "'"
    Private lH2FileName As String = ""
    Private lIndex As Integer = 0
    Private lMagnitude As Double = 0
    Private lName As String = ""
    Private lOptimalFactor As Double = 1
    ''' <summary>
    ''' PostScaleFactor is the only member callers can change after loading; nothing in this class
    ''' reads it.
    ''' </summary>
    Private lPostScaleFactor As Double = 1
    Private lResponseSpectrumH1 As ResponseSpectrum
    Private lResponseSpectrumMax As ResponseSpectrum
    Private lResponseSpectrumSRSS As ResponseSpectrum
    ''' <summary>
    ''' Shared by every record and assigned by ReadPEERDatabase, so it is Nothing until the first
    ''' database load.
    ''' </summary>
    Private Shared lRSPeriods As Double()
    Private lSiteClass As String = ""
    Private lStationName As String
    Private lVFileName As String = ""
    Private lYear As Integer
#End Region

#Region "Properties"
    <UnitsAttribute("km")>
    Public ReadOnly Property ClstD() As Double
        Get
            Return Me.lClstD
        End Get
    End Property
    <UnitsAttribute("km")>
    Public ReadOnly Property EpiD() As Double
        Get
            Return Me.lEpiD
        End Get
    End Property
    Public ReadOnly Property EarthquakeName() As String
        Get
            Return Me.lEarthquakeName
        End Get
    End Property
    Public ReadOnly Property ErrorIntegral() As Double
        Get
            Return Me.lErrorIntegral
        End Get
    End Property
    Public ReadOnly Property GMC1() As String
        Get
            Return Me.lGMC1
        End Get
    End Property
    Public ReadOnly Property GMC2() As String
        Get
            Return Me.lGMC2
        End Get
    End Property
    Public ReadOnly Property GMC3() As String
        Get
            Return Me.lGMC3
        End Get
    End Property

    Public ReadOnly Property H1FileName() As String
        Get
            Return Me.lH1FileName
        End Get
    End Property

    Public ReadOnly Property H2FileName() As String
        Get
            Return Me.lH2FileName
        End Get
    End Property
    Public ReadOnly Property Index() As Integer
        Get
            Return Me.lIndex
        End Get
    End Property
    Public ReadOnly Property Magnitude() As Double
        Get
            Return Me.lMagnitude
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get
            Return Me.lName
        End Get
    End Property
    Public ReadOnly Property OptimalFactor() As Double
        Get
            Return Me.lOptimalFactor
        End Get
    End Property
    Public Property PostScaleFactor() As Double
        Get
            Return Me.lPostScaleFactor
        End Get
        Set(value As Double)
            Me.lPostScaleFactor = value
        End Set
    End Property
    Public ReadOnly Property ResponseSpectrumH1() As ResponseSpectrum
        Get
            Return Me.lResponseSpectrumH1
        End Get
    End Property
    Public ReadOnly Property ResponseSpectrumMax() As ResponseSpectrum
        Get
            Return Me.lResponseSpectrumMax
        End Get
    End Property
    Public ReadOnly Property ResponseSpectrumSRSS() As ResponseSpectrum
        Get
            Return Me.lResponseSpectrumSRSS
        End Get
    End Property
    ''' <summary>
    ''' Returns a copy so callers cannot alter the shared table; before ReadPEERDatabase has run the
    ''' field is Nothing and the Clone call throws.
    ''' </summary>
    Public Shared ReadOnly Property RSPeriods() As Double()
        Get
            Return DirectCast(lRSPeriods.Clone, Double())
        End Get
    End Property
    Public ReadOnly Property SiteClass() As String
        Get
            Return Me.lSiteClass
        End Get
    End Property
    Public ReadOnly Property StationName() As String
        Get
            Return Me.lStationName
        End Get
    End Property
    Public ReadOnly Property Year() As Integer
        Get
            Return Me.lYear
        End Get
    End Property
    Public ReadOnly Property VFileName() As String
        Get
            Return Me.lVFileName
        End Get
    End Property
#End Region

#Region "Subroutines"
    ''' <summary>
    ''' Builds the list of spectra in the same order as files, so the i-th factor and error produced
    ''' by ResponseSpectrum.ScaleToSpectrum belong to files(i). scaleTarget, minPeriod and maxPeriod
    ''' are passed through unchanged, and pm is optional because every progress call is guarded.
    ''' </summary>
    Public Shared Sub ScaleToSpectrum(ByVal targetSpectrum As ResponseSpectrum, ByVal scaleTarget As Double, ByVal scaleTo As ScaleToEnum, ByVal files As IList(Of PEERTimeHistory), ByVal minPeriod As Double, ByVal maxPeriod As Double, Optional ByVal pm As IStatusMonitor = Nothing)
        Dim _optimalFactors() As Double = Nothing
        Dim _trueError() As Double = Nothing

        Dim _i As Integer
        Dim _spectra As New List(Of ResponseSpectrum)
        Dim _timeHistory As PEERTimeHistory

        'Step 1: Select response spectra
        If Not pm Is Nothing Then pm.StartProgress("Getting Response Spectra...", CDbl(files.Count), "", Nothing)
        For Each _timeHistory In files
            ' A scaleTo value outside the three cases adds nothing, which leaves the list shorter
            ' than files.
            Select Case scaleTo
                Case ScaleToEnum.H1
                    _spectra.Add(_timeHistory.lResponseSpectrumH1, False)
                Case ScaleToEnum.Max
                    _spectra.Add(_timeHistory.lResponseSpectrumMax, False)
                Case ScaleToEnum.SRSS
                    _spectra.Add(_timeHistory.lResponseSpectrumSRSS, False)
            End Select
            If Not pm Is Nothing Then pm.Increase(1)
        Next
        If Not pm Is Nothing Then pm.EndProgress()

        'Step 2: Calculate optimum scale factors
        ResponseSpectrum.ScaleToSpectrum(_optimalFactors, _trueError, targetSpectrum, scaleTarget, _spectra, minPeriod, maxPeriod, pm)

        'Step 3: Assign scale factors
        If Not pm Is Nothing Then pm.StartProgress("Assigning Scale Factors...", CDbl(files.Count), "", Nothing)
        ' Both result arrays are indexed by position in files, so they must hold at least
        ' files.Count entries after the call above; results go straight into each record's private
        ' fields.
        For _i = 0 To files.Count - 1
            files(_i).lOptimalFactor = _optimalFactors(_i)
            files(_i).lErrorIntegral = _trueError(_i)
            If Not pm Is Nothing Then pm.Increase(1)
        Next
        If Not pm Is Nothing Then pm.EndProgress()
    End Sub

    ''' <summary>
    ''' Builds one record from a tab-separated flat-file row and the three space-separated spectrum
    ''' rows at the same position in their files. Columns are read by fixed index, so a row with
    ''' fewer than 111 fields throws IndexOutOfRangeException, and text in a numeric column throws
    ''' from CDbl or CInt.
    ''' </summary>
    Private Shared Function ReadFromFlatFile(ByVal flatFileLine As String, ByVal responseSpectrumLineSRSS As String, ByVal responseSpectrumLineMax As String, ByVal responseSpectrumLineH1 As String) As PEERTimeHistory
        Dim _rec As New PEERTimeHistory
        ' Sized from the shared period table, so that table must be set before this runs; the same
        ' buffer is refilled for each of the three spectra.
        Dim _accelerations(0 To lRSPeriods.Length - 1) As Double
        Dim _strs() As String
        Dim _i As Integer
        Dim _j As Integer
        Dim _k As Integer

        _strs = flatFileLine.Split(ControlChars.Tab)

        _rec.lEpiD = CDbl(_strs(47))
        ' An empty column 52 makes ClstD copy EpiD, e.g. EpiD 12.5 with column 52 blank gives
        ' ClstD 12.5.
        If _strs(52) = "" Then
            _rec.lClstD = _rec.lEpiD
        Else
            _rec.lClstD = CDbl(_strs(52))
        End If
        _rec.lEarthquakeName = _strs(2)
        _rec.lGMC1 = _strs(72)
        _rec.lGMC2 = _strs(73)
        _rec.lGMC3 = _strs(74)
        _rec.lH1FileName = _strs(108)
        _rec.lH2FileName = _strs(109)
        _rec.lIndex = CInt(_strs(0))
        _rec.lMagnitude = CDbl(_strs(9))
        ' This name is returned by ToString and prefixes each spectrum's name; the index is
        ' zero-padded to four digits, so index 23 gives NGA 0023 and the SRSS spectrum NGA
        ' 0023_SRSS, while index 12345 keeps all five digits.
        _rec.lName = "NGA " & _rec.lIndex.ToString.PadLeft(4, "0"c)
        _rec.lSiteClass = _strs(78)
        _rec.lStationName = _strs(6)
        _rec.lVFileName = _strs(110)
        _rec.lYear = CInt(_strs(3))

        _rec.lResponseSpectrumSRSS = New ResponseSpectrum(0.05, 1, lRSPeriods, _rec.lName & "_SRSS")
        ' RemoveEmptyEntries lets runs of spaces separate values. Only the first lRSPeriods.Length
        ' tokens are used: extra tokens are ignored and too few throw. Double.Parse follows the
        ' current culture's decimal separator.
        _strs = responseSpectrumLineSRSS.Split(" ".ToCharArray, System.StringSplitOptions.RemoveEmptyEntries)
        For _i = 0 To _accelerations.Length - 1
            _accelerations(_i) = CDbl(Double.Parse(_strs(_i)))
        Next
        _rec.lResponseSpectrumSRSS.SetAccelerations(_accelerations)

        _rec.lResponseSpectrumMax = New ResponseSpectrum(0.05, 1, lRSPeriods, _rec.lName & "_MaxDir")
        _strs = responseSpectrumLineMax.Split(" ".ToCharArray, System.StringSplitOptions.RemoveEmptyEntries)
        For _j = 0 To _accelerations.Length - 1
            _accelerations(_j) = CDbl(Double.Parse(_strs(_j)))
        Next
        _rec.lResponseSpectrumMax.SetAccelerations(_accelerations)

        _rec.lResponseSpectrumH1 = New ResponseSpectrum(0.05, 1, lRSPeriods, _rec.lName & "_H1")
        _strs = responseSpectrumLineH1.Split(" ".ToCharArray, System.StringSplitOptions.RemoveEmptyEntries)
        For _k = 0 To _accelerations.Length - 1
            _accelerations(_k) = CDbl(Double.Parse(_strs(_k)))
        Next
        _rec.lResponseSpectrumH1.SetAccelerations(_accelerations)

        Return _rec
    End Function

    ''' <summary>
    ''' Returns False with msg set when any of the four files is missing, before anything is opened
    ''' or records is touched; otherwise it refills records in file order and returns True. Parse
    ''' errors propagate as exceptions after the readers are closed, and pm is used without a
    ''' Nothing check, so it must be supplied.
    ''' </summary>
    Public Shared Function ReadPEERDatabase(ByVal PEERFlatFilePath As String, ByVal PEERSpectraSRSSFilePath As String, ByVal PEERSpectraMaxFilePath As String, ByVal PEERSpectraH1FilePath As String, ByVal records As List(Of PEERTimeHistory), ByVal pm As IStatusMonitor, ByRef msg As String) As Boolean
        If Not File.Exists(PEERFlatFilePath) Then
            msg = "File does not exist: '" & PEERFlatFilePath & "'"
            Return False
        ElseIf Not File.Exists(PEERSpectraSRSSFilePath) Then
            msg = "File does not exist: '" & PEERSpectraSRSSFilePath & "'"
            Return False
        ElseIf Not File.Exists(PEERSpectraMaxFilePath) Then
            msg = "File does not exist: '" & PEERSpectraMaxFilePath & "'"
            Return False
        ElseIf Not File.Exists(PEERSpectraH1FilePath) Then
            msg = "File does not exist: '" & PEERSpectraH1FilePath & "'"
            Return False
        End If

        Dim _flatFileReader As New IO1.Rdr(PEERFlatFilePath)
        Dim _spectraSRSSReader As IO1.Rdr = New IO1.Rdr(PEERSpectraSRSSFilePath)
        Dim _spectraMaxReader As IO1.Rdr = New IO1.Rdr(PEERSpectraMaxFilePath)
        Dim _spectraH1Reader As IO1.Rdr = New IO1.Rdr(PEERSpectraH1FilePath)
        Try
            ' The first flat-file line is split on '=' and its second part gives the row count,
            ' e.g. Count = 42 yields 42; it only sets the progress maximum, since reading runs
            ' until the flat file ends.
            Dim _count As Integer = CInt(_flatFileReader.ReadLine.Split("=".ToCharArray)(1))
            Dim _i As Integer

            'skip the first three lines, which contain header info
            For _i = 1 To 2
                ' These two lines plus the count line make three flat-file header lines, matching
                ' the three skipped in each spectrum file, so all four readers start on the same
                ' record.
                _flatFileReader.ReadLine()
            Next
            For _i = 1 To 3
                _spectraSRSSReader.ReadLine()
            Next
            For _i = 1 To 3
                _spectraMaxReader.ReadLine()
            Next
            For _i = 1 To 3
                _spectraH1Reader.ReadLine()
            Next

            ' Cleared only after the files are open and headers read, so a header failure leaves
            ' the caller's list untouched.
            records.Clear()
            pm.StartProgress("Reading PEER Database...", CDbl(_count), "", Nothing)
            ' Period table shared by every record's spectra; each spectrum row must carry at least
            ' this many values, in this order.
            lRSPeriods = New Double() {0.01, 0.02, 0.022, 0.025, 0.029, 0.03, 0.032, 0.035, 0.036, 0.04, 0.042, 0.044, 0.045, 0.046, 0.048, 0.05, 0.055, 0.06, 0.065, 0.067, 0.07, 0.075, 0.08, 0.085, 0.09, 0.095, 0.1, 0.11, 0.12, 0.13, 0.133, 0.14, 0.15, 0.16, 0.17, 0.18, 0.19, 0.2, 0.22, 0.24, 0.25, 0.26, 0.28, 0.29, 0.3, 0.32, 0.34, 0.35, 0.36, 0.38, 0.4, 0.42, 0.44, 0.45, 0.46, 0.48, 0.5, 0.55, 0.6, 0.65, 0.667, 0.7, 0.75, 0.8, 0.85, 0.9, 0.95, 1.0, 1.1, 1.2, 1.3, 1.4, 1.5, 1.6, 1.7, 1.8, 1.9, 2.0, 2.2, 2.4, 2.5, 2.6, 2.8, 3.0, 3.2, 3.4, 3.5, 3.6, 3.8, 4.0, 4.2, 4.4, 4.6, 4.8, 5.0, 5.5, 6.0, 6.5, 7.0, 7.5, 8.0, 8.5, 9.0, 9.5, 10.0}

            Do While Not _flatFileReader.EndOfStream
                ' One line is taken from each of the four files per pass, so row n of the flat
                ' file is paired with row n of every spectrum file.
                records.Add(PEERTimeHistory.ReadFromFlatFile(_flatFileReader.ReadLine, _spectraSRSSReader.ReadLine, _spectraMaxReader.ReadLine, _spectraH1Reader.ReadLine), False)
                pm.Increase(1)
            Loop

        Finally
            ' Runs whether or not parsing failed; EndProgress below is reached only when the loop
            ' finishes without an exception.
            _spectraSRSSReader.Close()
            _spectraMaxReader.Close()
            _spectraH1Reader.Close()
            _flatFileReader.Close()
        End Try
        pm.EndProgress()
        Return True
    End Function

    ''' <summary>
    ''' Returns the name built in ReadFromFlatFile, or an empty string for a record not built there.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.lName
    End Function

    ''' <summary>
    ''' Reads a period list and a tab-separated list of record files, computes a response spectrum
    ''' for each record at those periods, and writes all of them as one spectrum table. Input and
    ''' output paths are fixed in the code, and ss must not be Nothing.
    ''' </summary>
    Public Shared Sub CreateMaxDirSpec(ByVal ss As IStatusMonitor)
        Dim _r As AccelerationRecordFile
        Dim _sr As New StreamReader("G:\Resources\01-General\Seismic Design\PEER Time Histories\Spectral Periods.txt")
        Dim _strs() As String
        Dim _strsT As List(Of Double)
        Dim _T() As Double
        Dim _Tcount As Integer
        Dim _sw As StreamWriter

        Dim _lineT As String
        Dim _lineRS As String

        'load the time vector
        _sr.ReadLine()
        _strsT = New List(Of Double)
        ' After one skipped header line, each non-blank line holds one period; blank lines are
        ' dropped so they do not shift the columns.
        While Not _sr.EndOfStream
            _lineT = _sr.ReadLine.Trim
            If _lineT <> "" Then _strsT.Add(Double.Parse(_lineT), False)
        End While
        _sr.Close()
        _T = _strsT.ToArray
        'save the direction 1 spectra
        _sw = New StreamWriter("G:\Resources\01-General\Seismic Design\PEER Time Histories\NGA H1 Acceleration Spectra.txt")
        Try
            ' Three header lines: a fixed count line, a row of column indices and a row of
            ' periods, each cell right-aligned to 14 characters; e.g. period 0.1 appears as 0.100
            ' in the third line.
            _sw.WriteLine("Total Number = 3310")
            _lineT = ""
            _lineRS = ""
            For _Tcount = 0 To _strsT.Count - 1
                _lineT &= _Tcount.ToString.PadLeft(14)
                _lineRS &= _strsT(_Tcount).ToString("0.000").PadLeft(14)
            Next
            _sw.WriteLine(_lineT)
            _sw.WriteLine(_lineRS)

            _sr = New StreamReader("G:\Resources\01-General\Seismic Design\PEER Time Histories\thFiles.txt")

            Dim rf As New AccelerationRecordFile.ReadFileArgs
            Dim _n As Integer
            ' Started without a maximum; SetProgress below only refreshes the message with the
            ' running line count _n, which also counts blank lines.
            ss.StartProgress("Working...", "", Nothing)

            While Not _sr.EndOfStream
                ss.SetProgress(0, "Working..." & _n.ToString)
                _lineT = _sr.ReadLine
                If _lineT <> "" Then
                    _strs = _lineT.Split(ControlChars.Tab)

                    ' Column 1 of each tab-separated line is the record path; one ReadFileArgs
                    ' object is reused for every record.
                    rf.Path = _strs(1)
                    _r = AccelerationRecordFile.ReadFromPEERFile(rf)
                    ' Computed at the periods read above, so each output row has one value per
                    ' period in the same order as the header row.
                    Dim _rs As ResponseSpectrum = AccelerationRecordFile.GetResponseSpectrum(_r, 0.05, 1, _T, Nothing)

                    _lineT = ""
                    For _Tcount = 0 To _strsT.Count - 1
                        ' Positive and zero values take the first format section with an explicit
                        ' sign, e.g. 0.012345 is written as +1.23450E-02, right-aligned to 14
                        ' characters.
                        _lineT &= _rs(_Tcount).ToString("+0.00000E+00;0.00000E+00").PadLeft(14)
                    Next
                    _sw.WriteLine(_lineT)
                End If
                _n += 1
            End While
            ss.EndProgress()
        Finally
            _sr.Close()
            _sw.Close()
        End Try
    End Sub
#End Region

End Class
