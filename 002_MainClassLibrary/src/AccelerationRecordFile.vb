' Loads a ground acceleration history from a free-format text file, a PEER-style text file or a
' binary layout. The result is one object that holds the ground response record in g, its peak
' absolute acceleration, the time of that peak, and header details. ReadFileArgs carries the path,
' units, suggested header line count and time step in, and carries ReadSuccessful and Message back
' out. Shared methods then work on a loaded object. They compute and cache SDOF response records
' and response spectra keyed by damping ratio and scale factor, find clip times from a threshold
' relative to PGA, add two records, and write a scaled, resampled record back to text.
' GroundResponse must be set by a successful read before those methods are used.
Imports System.IO
Imports IO1

''' <summary>
''' Instances are filled by the shared Read methods or GetSumOfRecords, which set the private fields
''' directly; the public properties have no setters.
''' </summary>
Public Class AccelerationRecordFile
    Implements IDisposable, IComparable


#Region " Private Members "

    Private lPath As String = ""
    ''' <summary>
    ''' Acceleration history in g built at the end of a read; it stays Nothing until then, and every
    ''' shared analysis method dereferences it.
    ''' </summary>
    Private lGroundResponse As ResponseRecord
    ''' <summary>
    ''' Set True only on the success paths of the readers.
    ''' </summary>
    Private lHasReadData As Boolean
    ''' <summary>
    ''' Every line ReadFromFile treats as header, each followed by a line feed; ReadFromFile also
    ''' searches it for a known time step.
    ''' </summary>
    Private lHeaderText As String
    Private lName As String = ""
    ''' <summary>
    ''' Largest absolute acceleration in g; the text readers compute it from the samples, the binary
    ''' reader takes it from the file header.
    ''' </summary>
    Private lPGA As Double
    ''' <summary>
    ''' Cache of computed SDOF records, searched by exact damping, scale and period before a new one
    ''' is computed.
    ''' </summary>
    Private lResponseRecords As New List(Of SDOFResponseRecord)
    ''' <summary>
    ''' Cache of spectra; GetResponseSpectrum keeps one per damping and scale pair, replacing it
    ''' when the periods array changes.
    ''' </summary>
    Private lResponseSpectra As New List(Of ResponseSpectrum)
    ''' <summary>
    ''' Header line count: ReadFromFile starts from SuggestedSkipLines and stores the count it
    ''' found, while the PEER reader fixes it at 4.
    ''' </summary>
    Private lSkipLines As Integer
    ''' <summary>
    ''' Time in seconds of the PGA sample; ReadFromFile times the first sample at one time step, the
    ''' PEER reader at zero.
    ''' </summary>
    Private lTpga As Double

#End Region

#Region " Public Properties "

    Public ReadOnly Property GroundResponse() As ResponseRecord
        Get
            Return lGroundResponse
        End Get
    End Property

    Public ReadOnly Property HasReadData As Boolean
        Get
            Return lHasReadData
        End Get
    End Property

    Public ReadOnly Property HeaderText() As String
        Get
            Return lHeaderText
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return lName
        End Get
    End Property

    Public ReadOnly Property Path As String
        Get
            Return lPath
        End Get
    End Property

    <UnitsAttribute("g")> Public ReadOnly Property PGA() As Double
        Get
            Return lPGA
        End Get
    End Property

    ''' <summary>
    ''' Read-only views, so callers change the caches only through the shared Get and Delete
    ''' methods.
    ''' </summary>
    Public ReadOnly Property ResponseRecords As ReadOnlyList(Of SDOFResponseRecord)
        Get
            Return lResponseRecords.ReadOnlyList
        End Get
    End Property

    Public ReadOnly Property ResponseSpectra As ReadOnlyList(Of ResponseSpectrum)
        Get
            Return lResponseSpectra.ReadOnlyList
        End Get
    End Property

    Public ReadOnly Property SkipLines() As Integer
        Get
            Return Me.lSkipLines
        End Get
    End Property

    <UnitsAttribute("sec")> Public ReadOnly Property Tpga() As Double
        Get
            Return lTpga
        End Get
    End Property

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Drops cached spectra so the next GetResponseSpectrum call recomputes; SDOF records are kept.
    ''' </summary>
    Public Sub ClearSpectra()
        lResponseSpectra.Clear()
    End Sub

    ''' <summary>
    ''' Orders by Name with String.CompareTo; obj must be an AccelerationRecordFile or the CType
    ''' throws, and a Nothing obj fails when its Name is read.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim ar = CType(obj, AccelerationRecordFile)
        Return lName.CompareTo(ar.Name)
    End Function

    Overrides Function ToString() As String
        Return Name
    End Function

#End Region

#Region " Protected Methods "

    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' disposedValue makes second and later calls skip the disposing branch.
        If Not disposedValue Then
            If disposing Then
                Finalize()
            End If
        End If
        disposedValue = True
    End Sub

    Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Dim disposedValue As Boolean = False        ' To detect redundant calls

#End Region

#Region " Shared Methods "

    ''' <summary>
    ''' Removes this exact instance and returns False if it is not in the cache.
    ''' </summary>
    Public Shared Function DeleteResponseRecord(ByVal ar As AccelerationRecordFile, ByVal rs As SDOFResponseRecord) As Boolean
        Return ar.lResponseRecords.Remove(rs)
    End Function

    Public Shared Function DeleteResponseRecord(ByVal ar As AccelerationRecordFile, ByVal dampingRatio As Double, ByVal scaleFactor As Double, ByVal period As Double) As Boolean
        ' When no stored record matches, GetSDOFResponseRecord first computes and adds one, which
        ' this call then removes.
        Dim rs As SDOFResponseRecord = GetSDOFResponseRecord(ar, dampingRatio, scaleFactor, period, Nothing)
        Return DeleteResponseRecord(ar, rs)
    End Function

    Public Shared Function DeleteResponseSpectrum(ByVal ar As AccelerationRecordFile, ByVal rs As ResponseSpectrum) As Boolean
        Return ar.lResponseSpectra.Remove(rs)
    End Function

    ''' <summary>
    ''' Removes the first spectrum matching both values exactly and returns at once, so the list is
    ''' not enumerated after it changes.
    ''' </summary>
    Public Shared Function DeleteResponseSpectrum(ByVal ar As AccelerationRecordFile, ByVal dampingRatio As Double, ByVal scaleFactor As Double) As Boolean
        For Each rs As ResponseSpectrum In ar.lResponseSpectra
            If rs.DampingRatio = dampingRatio AndAlso rs.ScaleFactor = scaleFactor Then
                Return DeleteResponseSpectrum(ar, rs)
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Finds start and end times that trim the quiet lead-in and tail of the ground record, quiet
    ''' meaning below accelerationRatio times PGA; both results come back ByRef.
    ''' </summary>
    Public Shared Sub GetClip(ByVal ar As AccelerationRecordFile, ByVal accelerationRatio As Double, ByRef StartTime As Double, ByRef EndTime As Double, Optional ByVal clipStart As Boolean = True, Optional ByVal clipEnd As Boolean = True)
        Dim rr As ResponseRecord = ar.lGroundResponse
        Dim i As Integer = 0
        ' StartPos stays 0 and StartTime 0 when clipStart is False or no crossing is found, so the
        ' end scan may then run back to index 1.
        Dim StartPos As Integer
        StartTime = 0

        If clipStart Then
            ' Scans forward while the absolute acceleration stays below accelerationRatio * PGA,
            ' keeping the last zero crossing before it; a ratio of 0.05 with a PGA of 0.4 g gives
            ' a 0.02 g threshold. The TimeSteps - 2 bound keeps rr(i + 1) in range.
            Do While Math.Abs(rr(i)) < accelerationRatio * ar.PGA And i < rr.TimeSteps - 2
                'Find time
                If rr(i) * rr(i + 1) < 0 Then
                    StartPos = i
                    StartTime = rr.Times(i)
                End If

                i += 1
            Loop
        End If

        ' EndTime defaults to the last sample time, kept when clipEnd is False or no crossing lies
        ' in the quiet tail.
        i = rr.TimeSteps - 1
        EndTime = rr.Times(i)
        If clipEnd Then
            ' Scans backward while below the threshold; each crossing overwrites EndTime, so the
            ' one nearest the strong motion wins. i > StartPos keeps i - 1 in range and keeps the
            ' end from passing the start.
            Do While Math.Abs(rr(i)) < accelerationRatio * ar.PGA And i > StartPos
                'Find time
                If rr(i) * rr(i - 1) < 0 Then
                    EndTime = rr.Times(i)
                End If

                i -= 1
            Loop
        End If
    End Sub

    ''' <summary>
    ''' Returns the cached record whose damping, scale factor and period equal the arguments
    ''' exactly; otherwise computes one from GroundResponse, caches it and returns it. pm is only
    ''' passed on to the calculation.
    ''' </summary>
    Public Shared Function GetSDOFResponseRecord(ByVal ar As AccelerationRecordFile, ByVal dampingRatio As Double, ByVal scaleFactor As Double, ByVal period As Double, Optional pm As IStatusMonitor = Nothing) As SDOFResponseRecord
        For Each rs In ar.lResponseRecords
            If rs.DampingRatio = dampingRatio AndAlso rs.ScaleFactor = scaleFactor AndAlso rs.Period = period Then
                Return rs
            End If
        Next

        'Nothing available, create new response record
        Dim r As SDOFResponseRecord = SDOFResponseRecord.CalculateSDOFResponseRecord(ar.GroundResponse, dampingRatio, scaleFactor, period, pm)
        ar.lResponseRecords.Add(r)
        Return r
    End Function

    ''' <summary>
    ''' Keyed by damping and scale only; a cached spectrum is reused only when its Periods is the
    ''' same array instance as periods, so an equal array in a new instance forces a recompute.
    ''' </summary>
    Public Shared Function GetResponseSpectrum(ByVal ar As AccelerationRecordFile, ByVal dampingRatio As Double, ByVal scaleFactor As Double, periods() As Double, Optional pm As IStatusMonitor = Nothing) As ResponseSpectrum
        Dim s As ResponseSpectrum
        For Each s In ar.lResponseSpectra
            If s.DampingRatio = dampingRatio AndAlso s.ScaleFactor = scaleFactor Then
                If s.Periods IsNot periods Then
                    'Previous spectrum obtained with different periods
                    ar.lResponseSpectra.Remove(s)
                    s = ResponseSpectrum.CalculateResponseSpectrum(ar.GroundResponse, dampingRatio, scaleFactor, periods, pm)
                    ar.lResponseSpectra.Add(s)
                End If
                ' Returning right after the Remove and Add keeps the For Each from advancing over
                ' the changed list.
                Return s
            End If
        Next

        'Nothing available, create new spectrum
        s = ResponseSpectrum.CalculateResponseSpectrum(ar.GroundResponse, dampingRatio, scaleFactor, periods, pm)
        ar.lResponseSpectra.Add(s)
        Return s
    End Function

    ''' <summary>
    ''' Adds two ground records sample by sample; the sum is as long as the shorter, e.g. 4000 and
    ''' 3000 samples give 3000.
    ''' </summary>
    Public Shared Function GetSumOfRecords(ByVal ar0 As AccelerationRecordFile, ByVal ar1 As AccelerationRecordFile) As AccelerationRecordFile
        Dim rr0 As ResponseRecord = ar0.GroundResponse
        Dim rr1 As ResponseRecord = ar1.GroundResponse

        ' Exact Double comparison, so steps that differ only in the last digits are rejected.
        If rr0.TimeStep <> rr1.TimeStep Then
            Throw New Exception("Time steps must be equal.")
        End If

        Dim m As Integer = Math.Min(rr0.TimeSteps, rr1.TimeSteps)
        Dim y(m - 1) As Double
        Dim i As Integer
        For i = 0 To m - 1
            y(i) = rr0(i) + rr1(i)
        Next

        ' Only GroundResponse is set on the result; its own Name, Path and PGA keep their initial
        ' values while the record carries the joined name.
        Dim ArSum As New AccelerationRecordFile
        ArSum.lGroundResponse = ResponseRecord.GetNewResponseRecord(ar0.lName & " + " & ar1.lName, rr0.TimeStep, y, Nothing)
        Return ArSum
    End Function

    ''' <summary>
    ''' Reads free-format text: leading header lines, then numbers separated by spaces or commas,
    ''' taken in order as samples one time step apart and converted to g. Failure shows a message
    ''' box, clears rfa.ReadSuccessful and returns Nothing.
    ''' </summary>
    Public Shared Function ReadFromFile(rfa As ReadFileArgs) As AccelerationRecordFile
        Dim ar As New AccelerationRecordFile
        Dim headerline As Integer
        Dim Accel As Double
        Dim AccelList As New List(Of Double)
        Dim acceleration As Double
        Dim ConvFactor As Double
        Dim doneWithHeaderText As Boolean = False
        Dim done As Boolean = False
        Dim ReadValid As Boolean
        Dim FileLength As Long
        Dim lineNumber As Long
        Dim pm As StatusStrip = rfa.ProgressMonitor
        Dim str As String = ""
        Dim strLine() As String = Nothing
        Dim testLine() As String
        Dim timeStep As Double
        Dim time As Double
        ' Time steps searched for in the header, in this order; 0.0125 is tried before 0.01
        ' because the text of 0.01 also appears inside 0.0125.
        Dim skipLineChoices() As Double = {0.0025, 0.004, 0.005, 0.0125, 0.01, 0.02}

        'Confirm File Exists
        If Not IO.File.Exists(rfa.Path) Then
            MsgBox("File not found:" & vbLf & rfa.Path, MsgBoxStyle.OkOnly)
            rfa.ReadSuccessful = False
            Return Nothing
        End If

        'Set creator field
        ar.lName = IO.Path.GetFileName(rfa.Path)
        ar.lPath = rfa.Path
        ar.lSkipLines = rfa.SuggestedSkipLines
        timeStep = rfa.SuggestedTimeStep

        'Set conversion factor for accelerations in file
        ConvFactor = Units.Convert(1, rfa.AccelerationUnitsInFile, Units.GetUnits("g"))

        'Use rdr, a simple binary reader.
        Dim rdr As New IO1.Rdr(rfa.Path)
        rdr.Position = 0
        If pm IsNot Nothing Then pm.StartProgress("Reading File: " & rfa.Path, rdr.Length, "", Nothing)
        lineNumber = 0

        'Cycle through file looking for header text
        ar.lHeaderText = ""
        ' Ends at the first non-blank line past the suggested skip count whose tokens all parse as
        ' numbers; that line's tokens stay in strLine for the data loop.
        Do Until rdr.EndOfStream OrElse doneWithHeaderText
            'Read a line
            str = rdr.ReadLine
            lineNumber += 1

            'Determine if str is in header or not
            If headerline < ar.lSkipLines OrElse str.Replace(" ", "") = "" Then
                'Header text, add to ar headerText
                ar.lHeaderText = ar.lHeaderText & str & vbLf
                headerline += 1
            Else
                'Test to see if line is acceleration
                doneWithHeaderText = True
                strLine = str.Trim.Split(" ,".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                ' Any token that fails to parse makes the whole line header and resumes the
                ' search.
                For Each s As String In strLine
                    If Not Double.TryParse(s, acceleration) Then
                        'acceleration is not valid
                        ar.lHeaderText = ar.lHeaderText & str & vbLf
                        headerline += 1
                        doneWithHeaderText = False
                        Exit For
                    End If
                Next
            End If

            'Advance progress bar
            If pm IsNot Nothing Then pm.SetProgress(rdr.Position)

        Loop 'Header text

        'Check time stamp variable additional lines
        For Each t As Double In skipLineChoices
            ' Like with * wildcards tests whether the header contains the candidate's text,
            ' formatted by the current culture. A header stating 0.01 while timeStep is 0.005
            ' prompts the user, and the first Yes ends the search.
            If ar.lHeaderText Like "*" & t.ToString & "*" AndAlso timeStep <> t Then
                Dim dr As DialogResult
                dr = MessageBox.Show("Current time step may be wrong, do you want to change it?" & vbLf & vbLf &
                                     "Current Time Step = " & timeStep.ToString & vbLf &
                                     "Suggested Time Step = " & t.ToString & vbLf & vbLf & "Header Text: " & vbLf &
                                     ar.lHeaderText, "Time Step", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                If dr = Windows.Forms.DialogResult.Yes Then
                    timeStep = t
                    Exit For
                End If
            End If
        Next

        'Store the number of header lines
        ar.lSkipLines = headerline

        'Seek to the beginning of the data
        time = timeStep
        ' time starts at timeStep, so the first pass reuses the tokens already split from the
        ' first data line; after it time exceeds timeStep and each pass reads a new line. E.g.
        ' step 0.005 and five values on that line leave time at 0.03.
        Try
            Do While Not rdr.EndOfStream
                If time > timeStep Then
                    str = rdr.ReadLine
                    strLine = str.Trim.Split(" ,".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                    lineNumber += 1
                Else
                    'keep reading data until line is at or past the first time at which data exists
                End If

                'Convert strLine to end numbers
                For Each s As String In strLine
                    ' A parse failure throws to the Catch below. Only the first value over 10 g is
                    ' noted, because VB treats a Nothing Message as equal to an empty string and
                    ' any later warning finds it set.
                    Accel = Double.Parse(s) * ConvFactor
                    If Accel > 10 AndAlso rfa.Message = "" Then
                        rfa.Message = "Very large accelerations recorded; verify with file." & vbLf &
                            "File: " & rfa.Path & vbLf &
                            "Line number: " & lineNumber.ToString & vbLf &
                            "Text: " & str & vbLf &
                            "Acceleration: " & Accel.ToString & "g"
                    End If
                    AccelList.Add(Accel)
                    ' Strict less-than means the first sample reaching the peak sets Tpga.
                    If ar.lPGA < Math.Abs(Accel) Then
                        ar.lPGA = Math.Abs(Accel)
                        ar.lTpga = time
                    End If
                    time += timeStep
                Next s

                'advance progress bar
                If pm IsNot Nothing Then pm.SetProgress(rdr.Position)

            Loop
        Catch ex As Exception
            ' Finally closes the reader before the GoTo reaches EndofSub, which ends progress and
            ' returns Nothing.
            MsgBox("Reached a line with nonconforming data. Check the number of lines to skip." & vbLf &
                   "File: " & rfa.Path & vbLf &
                   "Line number: " & lineNumber.ToString & vbLf &
                   "Text: " & str,
                   MsgBoxStyle.Critical, Nothing)
            rfa.ReadSuccessful = False
            GoTo EndofSub
        Finally
            rdr.Close()
        End Try

        'close progress
        If pm IsNot Nothing Then pm.EndProgress()


        ' lineNumber counts header and data lines, so this holds when at least one line was read
        ' after the header; otherwise GroundResponse stays Nothing while the flags below are still
        ' set.
        If ar.lSkipLines < lineNumber Then
            'All lines have been successfully read
            ar.lGroundResponse = ResponseRecord.GetNewResponseRecord(ar.lName, timeStep, AccelList.ToArray, Nothing)
        End If

        'Finish up
        ar.lHasReadData = True
        rfa.ReadSuccessful = True
        Return ar

' Reached only from the Catch above.
EndofSub:
        If pm IsNot Nothing Then pm.EndProgress()
        Return Nothing

    End Function

    ''' <summary>
    ''' Reads a binary record: a 40-character name, two Int16 values of which the second is the
    ''' sample count, five Singles of which the first two are PGA and Tpga, then Single pairs of
    ''' time and acceleration. Errors go into rfa.Message rather than a dialog.
    ''' </summary>
    Public Shared Function ReadFromPerformBinaryFile(ByVal rfa As ReadFileArgs) As AccelerationRecordFile
        Dim s As String = ""
        Dim pm As StatusStrip = rfa.ProgressMonitor

        'Confirm file exists
        If Not IO.File.Exists(rfa.Path) Then
            rfa.Message = "File not found:" & vbLf & rfa.Path
            rfa.ReadSuccessful = False
            Return Nothing
        End If

        'Read data
        Dim rdr As System.IO.BinaryReader = Nothing
        Try
            rdr = New System.IO.BinaryReader(New System.IO.FileStream(rfa.Path, IO.FileMode.Open, IO.FileAccess.Read))
            Dim ar As New AccelerationRecordFile
            Dim AccelList As New List(Of Double)

            If pm IsNot Nothing Then pm.StartProgress("Reading header from '" & rfa.Path & "'", 1, "", Nothing)
            ar.lPath = rfa.Path
            ' ReadChars takes 40 characters and Trim strips the padding around the name.
            ar.lName = Convert.ToString(New String(rdr.ReadChars(40))).Trim

            Dim unused As Int16 = rdr.ReadInt16
            ' Widened from Int16, so the count is at most 32767.
            Dim numAcceleration As Integer = rdr.ReadInt16

            ' Taken as stored, not recomputed from the samples, and AccelerationUnitsInFile is not
            ' applied to them or to the samples.
            ar.lPGA = rdr.ReadSingle()
            ar.lTpga = rdr.ReadSingle()
            Dim deltaT As Single = rdr.ReadSingle()

            Dim unused2, unused3 As Single
            unused2 = rdr.ReadSingle()
            unused3 = rdr.ReadSingle()

            ' Read EQ start time
            Dim time1 As Single = rdr.ReadSingle
            ' Each sample is a time then an acceleration; only the acceleration is kept, and the
            ' first two times give the step.
            AccelList.Add(rdr.ReadSingle)

            ' Read EQ end time
            Dim time2 As Single = rdr.ReadSingle
            AccelList.Add(rdr.ReadSingle)

            ' The record's step is the gap between the first two sample times, e.g. 0.00 and 0.01
            ' give 0.01.
            Dim eqTimeDiff As Single = time2 - time1

            If pm IsNot Nothing Then pm.StartProgress("Reading accelerations from '" & rfa.Path & "'", numAcceleration, "", Nothing)
            ' Indices 0 and 1 were read above; the loop stops early at end of stream, so a short
            ' file yields fewer samples than the count.
            For i As Int32 = 2 To numAcceleration - 1
                If rdr.BaseStream.Position >= rdr.BaseStream.Length Then Exit For
                ' Discards the time value of the pair.
                rdr.ReadSingle()
                AccelList.Add(rdr.ReadSingle)
                If pm IsNot Nothing Then pm.Increase(1)
            Next

            rdr.Close()

            ar.lGroundResponse = ResponseRecord.GetNewResponseRecord(ar.lName & " Ground", eqTimeDiff, AccelList.ToArray, Nothing)

            If pm IsNot Nothing Then pm.EndProgress()

            'Set values
            ar.lHasReadData = True
            rfa.ReadSuccessful = True
            Return ar

        Catch ex As Exception
            ' Any read error lands here, including reaching end of stream inside the fixed header;
            ' the reader is closed and the cause is copied into rfa.Message.
            If rdr IsNot Nothing Then rdr.Close()
            rfa.ReadSuccessful = False
            rfa.Message = "Error reading file '" & rfa.Path & "': " & vbLf & vbLf & ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads a PEER-style file: three skipped lines, a fourth whose first two space-separated
    ''' tokens are the point count and the time step, then values separated by spaces or commas,
    ''' converted to g. Time starts at 0, so Tpga is one step earlier than ReadFromFile gives for
    ''' the same sample.
    ''' </summary>
    Public Shared Function ReadFromPEERFile(rfa As ReadFileArgs) As AccelerationRecordFile
        Dim ar As New AccelerationRecordFile
        Dim acceleration As Double
        Dim AccelList As New List(Of Double)
        Dim ConvFactorAcceleration As Double
        Dim lineNumber As Long
        Dim pm As StatusStrip = rfa.ProgressMonitor
        Dim str As String = ""
        Dim strLine() As String = Nothing
        Dim timeStep As Double
        Dim time As Double
        Dim TimeList As New List(Of Double)
        Dim line As Integer

        'Confirm file exists
        If Not IO.File.Exists(rfa.Path) Then
            MsgBox("File not found:" & vbLf & rfa.Path, MsgBoxStyle.OkOnly)
            rfa.ReadSuccessful = False
            Return Nothing
        End If

        'Use rdr, a simple binary reader.
        Dim rdr As New IO1.Rdr(rfa.Path)
        Try
            Dim path As String = IO.Path.GetDirectoryName(rfa.Path)
            Dim parentPath As String = IO.Path.GetDirectoryName(path)

            ' For a file at ...\X\Y.AT2 the name becomes "NGAX\Y.AT2"; the file must sit in a
            ' subfolder, since parentPath is that folder's parent.
            ar.lName = "NGA" & path.Substring(parentPath.Length + 1) & "\" & IO.Path.GetFileName(rfa.Path) 'peerdatabase subfolder/file name of original earthquake ground motion

            'Set creator field
            ar.lPath = rfa.Path
            ar.lSkipLines = 4

            'Skip the first three header lines
            line = 1
            Do While line <= 3
                rdr.ReadLine()
                line = line + 1
            Loop

            'line 4
            str = rdr.ReadLine

            'Number of points and time step
            strLine = str.Split(" ".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
            ' CInt and CDbl throw on a non-numeric fourth line; there is no Catch, so the
            ' exception reaches the caller after Finally closes the reader.
            Dim SPoints As Integer = CInt(strLine(0))
            timeStep = CDbl(strLine(1))
            ConvFactorAcceleration = Units.Convert(1, rfa.AccelerationUnitsInFile, Units.GetUnits("g"))

            time = 0.0
            Do Until rdr.EndOfStream

                'read a line
                str = rdr.ReadLine
                strLine = str.Trim.Split(" ,".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                lineNumber += 1

                'Convert strLine to end numbers
                For Each s As String In strLine
                    ' There is no Catch here, so a malformed value throws out of this method before
                    ' ReadSuccessful is set.
                    acceleration = Double.Parse(s) * ConvFactorAcceleration

                    AccelList.Add(acceleration)
                    TimeList.Add(time)
                    If ar.lPGA < Math.Abs(acceleration) Then
                        ar.lPGA = Math.Abs(acceleration)
                        ar.lTpga = time
                    End If
                    time += timeStep
                Next s

                ' advance progress bar
                If pm IsNot Nothing Then pm.SetProgress(rdr.Position)
            Loop

            'close progress
            If pm IsNot Nothing Then pm.EndProgress()

            'All lines have been successfully read
            ar.lGroundResponse = ResponseRecord.GetNewResponseRecord(ar.lName & " Ground", timeStep, AccelList.ToArray, Nothing)


            ar.lHasReadData = True
            rfa.ReadSuccessful = True
            Return ar
        Finally
            ' Closes the reader on both the normal return and an exception.
            rdr.Close()
        End Try

    End Function

    ''' <summary>
    ''' Writes the ground record times ScaleFactor to a text file: five header lines and a blank
    ''' line, then values in g, five per line. Defaults of -1 mean the whole record at its own step,
    ''' and a timeStep below the record's is raised to it.
    ''' </summary>
    Public Shared Function WriteFile(ByVal ar As AccelerationRecordFile, ByVal ScaleFactor As Double, ByVal path As String, Optional ByVal startTime As Double = -1, Optional ByVal endTime As Double = -1, Optional ByVal timeStep As Double = -1, Optional pm As StatusStrip = Nothing) As Boolean

        'Confirm File Write
        If IO.File.Exists(path) Then
            ' Answering No leaves the existing file untouched and returns False.
            If MessageBox.Show("File already exists. Replace it?" & vbLf & "File Path: " & path, "Replace Existing File", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.No Then
                Return False
            End If
        End If

        'Declare variables
        Dim rr As ResponseRecord = ar.lGroundResponse
        Dim c As Integer
        Dim c0 As Integer 'initial counter
        Dim c1 As Integer  'ending conter
        Dim dT As Double
        Dim lineCount As Integer
        Dim strAll As New List(Of String)
        Dim strWriteLine As String
        Dim sw As IO.StreamWriter = Nothing
        Dim TotalTime As Double
        Dim WroteSuccessfully As Boolean
        Dim sampParam As Integer

        ' dT is never below the record's step, so sampParam below is at least 1 and the write loop
        ' advances.
        dT = Math.Max(timeStep, rr.TimeStep)
        strAll = New List(Of String)

        'Determine starting counter 
        If startTime = -1 Then
            c0 = 0
        Else
            ' CInt rounds to the nearest index, e.g. a start of 1.2 s at a 0.005 s step gives 240.
            c0 = CInt(startTime / ar.lGroundResponse.TimeStep)
        End If

        'Determine ending counter
        If endTime = -1 Then
            c1 = rr.TimeSteps
        Else
            ' Clamped to TimeSteps so the loop index stays below the record length.
            c1 = CInt(Math.Min(endTime / rr.TimeStep, rr.TimeSteps))
        End If

        'counter safety
        lineCount = CInt(Math.Floor(((c1 - c0) * rr.TimeStep) / dT))
        TotalTime = lineCount * dT
        ' Every sampParam-th sample is written, e.g. a dT of 0.02 over a 0.005 step gives 4.
        sampParam = CInt(dT / rr.TimeStep)

        If c0 < c1 Then

            'Create the lines for the vbd file
            strAll.Add("*****************  " & ar.Name & "  *****************")
            strAll.Add("PGA = " & (ar.PGA * ScaleFactor).ToString("0.00") & "g")
            strAll.Add("Acclerations in units of g")
            strAll.Add("Time Step = " & (dT.ToString("0.00##") & vbTab & "No. of Time Steps = " & lineCount.ToString & vbTab & "Duration = " & TotalTime.ToString("0.000")))
            ' The five lines here plus the blank line written after them make the six stated.
            strAll.Add("No. of Header Lines = 6")

            Try
                'Create File
                sw = New IO.StreamWriter(path)
                For Each s As String In strAll
                    sw.WriteLine(s)
                Next
                sw.WriteLine()

                If pm IsNot Nothing Then pm.StartProgress("Writing file: " & path, c1 - c0, "", Nothing)

                'Add Lines for file
                c = 1
                strWriteLine = ""
                ' c counts the slot being filled on the current output line, 1 to 5.
                For i As Integer = c0 To c1 - 1 Step sampParam
                    strWriteLine &= " " & (rr(i) * ScaleFactor).ToString("+0.00000E+00;-0.00000E+00")

                    If c = 5 Then
                        'write line
                        sw.WriteLine(strWriteLine)
                        strWriteLine = ""
                        c = 1
                        If pm IsNot Nothing Then pm.Increase(5)
                    Else
                        c = c + 1
                    End If
                Next
                ' c never exceeds 5 here, so the last line is always written, as an empty line
                ' when the value count is a multiple of five.
                If c <= 5 Then sw.WriteLine(strWriteLine)
                sw.Close()

                'Close out progress bar
                If pm IsNot Nothing Then pm.EndProgress()
                WroteSuccessfully = True
            Catch ex As Exception
                ' The writer is closed in a nested Try so a failure there does not replace the
                ' original error shown in the message box.
                If sw IsNot Nothing Then
                    Try
                        sw.Close()
                    Catch
                    End Try
                End If
                MsgBox("Could not write file." & vbLf & "Path: " & path & vbLf & "Exception Message: " & ex.Message, MsgBoxStyle.Exclamation, "Could Not Write File")
                WroteSuccessfully = False
            End Try
        Else
            MsgBox("Invalid time range or start time is bigger than duration. File not written." & vbLf & vbLf & "File: " & path & vbLf & "Start Time: " & startTime.ToString & vbLf & "End Time: " & endTime.ToString, MsgBoxStyle.Information, "Invalid Time Range")
            Return False
        End If


        Return WroteSuccessfully
    End Function

#End Region

    ''' <summary>
    ''' Carries read options into the shared readers and the outcome back through ReadSuccessful and
    ''' Message.
    ''' </summary>
    Public Class ReadFileArgs

#Region " Private Fields "
        ''' <summary>
        ''' Default: file values are already in g, so the conversion factor is 1.
        ''' </summary>
        Private lAccelerationUnitsInFile As Units = Units.GetUnits("g")
        Private lMessage As String
        Private lPath As String = ""
        Private lProgressMonitor As StatusStrip
        Private lReadSuccessful As Boolean
        ''' <summary>
        ''' Leading lines ReadFromFile takes as header before it tests lines for numbers.
        ''' </summary>
        Private lSuggestedSkipLines As Integer = 0
        ''' <summary>
        ''' Step in seconds used by ReadFromFile unless its header holds another candidate and the
        ''' user accepts it.
        ''' </summary>
        Private lSuggestedTimeStep As Double = 0.005
        Private lSuppressErrorMessages As Boolean
#End Region

#Region " Public Properties "

        Public Property AccelerationUnitsInFile As Units
            Get
                Return lAccelerationUnitsInFile
            End Get
            Set(value As Units)
                lAccelerationUnitsInFile = value
            End Set
        End Property

        ''' <summary>
        ''' Set by the binary reader on errors, and by ReadFromFile for the first value over 10 g,
        ''' which it writes only while Message is still empty.
        ''' </summary>
        Public Property Message As String
            Get
                Return lMessage
            End Get
            Set(value As String)
                lMessage = value
            End Set
        End Property

        Public Property Path As String
            Get
                Return lPath
            End Get
            Set(value As String)
                lPath = value
            End Set
        End Property

        ''' <summary>
        ''' Optional; each reader checks for Nothing before reporting progress.
        ''' </summary>
        Public Property ProgressMonitor As StatusStrip
            Get
                Return lProgressMonitor
            End Get
            Set(value As StatusStrip)
                lProgressMonitor = value
            End Set
        End Property

        ''' <summary>
        ''' Set by the readers: False when a missing file or caught error stops the read, True on
        ''' success.
        ''' </summary>
        Public Property ReadSuccessful As Boolean
            Get
                Return lReadSuccessful
            End Get
            Set(value As Boolean)
                lReadSuccessful = value
            End Set
        End Property

        Public Property SuggestedSkipLines As Integer
            Get
                Return lSuggestedSkipLines
            End Get
            Set(value As Integer)
                lSuggestedSkipLines = value
            End Set
        End Property

        Public Property SuggestedTimeStep As Double
            Get
                Return lSuggestedTimeStep
            End Get
            Set(value As Double)
                lSuggestedTimeStep = value
            End Set
        End Property

        Public Property SuppressErrorMessages As Boolean
            Get
                Return lSuppressErrorMessages
            End Get
            Set(value As Boolean)
                lSuppressErrorMessages = value
            End Set
        End Property

#End Region

    End Class


End Class
