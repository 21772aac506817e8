' Writes debug output to numbered text files on the desktop, tmp0.txt by default. Each write
' method opens its own writer through GetWriter, writes, then closes it, so nothing stays open
' between calls. Each fileIndex selects a separate file. A shared stopwatch times sections of code
' for WriteElapsedMilliseconds. Two dump methods list every format held by the clipboard or by a
' drag-and-drop data object.
Imports System.Windows.Forms

Public Class TempWriter
    Private Shared stopwatch As New Stopwatch


#Region "Methods"

    ''' <summary>
    ''' Builds the path from the user's desktop folder, so index 3 gives tmp3.txt.
    ''' </summary>
    Public Shared Function GetFileName(index As Integer)
        Return My.Computer.FileSystem.SpecialDirectories.Desktop & "\tmp" & index.ToString() & ".txt"
    End Function

    ''' <summary>
    ''' Opening without append creates or truncates the file and leaves it empty.
    ''' </summary>
    Public Shared Sub Clear(Optional fileIndex As Integer = 0)
        Dim w As IO.StreamWriter = GetWriter(fileIndex, False)
        w.Close()
        w.Dispose()
    End Sub

    Public Shared Sub DumpClipboard()

        WriteLine(Date.Now.ToString("HH:mm:ss"))

        Dim Obj As IDataObject = Clipboard.GetDataObject

        For Each format As String In Obj.GetFormats()
            ' This format arrives as a stream whose first four bytes are read as an Int32 and
            ' shown as DragDropEffects names.
            If format = "Preferred DropEffect" Then
                Dim ms As IO.MemoryStream = Obj.GetData("Preferred DropEffect")
                Dim b(0 To 3) As Byte
                ms.Read(b, 0, 4)
                Dim value As DragDropEffects = BitConverter.ToInt32(b, 0)
                WriteLine(format & ":  " & value.ToString)

            Else
                Dim value As Object = Obj.GetData(format)
                If value Is Nothing Then
                    WriteLine(format & ":  " & "(Nothing)")
                ElseIf value.GetType Is GetType(String()) Then
                    WriteLine(format & ":  ")
                    For Each s As String In value
                        WriteLine(s)
                    Next
                    WriteLine("")
                Else
                    WriteLine(format & ":  " & value.ToString)
                End If
            End If
        Next

    End Sub


    Public Shared Sub DumpDataObject(dataObject As IDataObject)

        WriteLine(Date.Now.ToString("HH:mm:ss"))

        For Each format As String In dataObject.GetFormats()
            Dim value As Object = dataObject.GetData(format)
            If value Is Nothing Then
                WriteLine(format & ": GetData results in Null")
                WriteLine("")
            ElseIf value.GetType Is GetType(String()) Then
                WriteLine(format & ":  ")
                For Each s As String In value
                    WriteLine(s)
                Next
                WriteLine("")
            ElseIf value.GetType Is GetType(Global.System.IO.MemoryStream) Then
                Dim ms As Global.System.IO.MemoryStream = CType(value, Global.System.IO.MemoryStream)
                ' Rewinds the stream and reports only its length; its content is not read.
                ms.Position = 0
                WriteLine(format & ": MemoryStream(" & ms.Length.ToString & ")")
            Else
                WriteLine(format & ":  " & value.ToString)
            End If
        Next
        WriteLine("end of dragdrop args")
        WriteLine("")

    End Sub

    ''' <summary>
    ''' Retries the open with no delay while the file cannot be opened, for example when another
    ''' process holds it. The exception is rethrown on the eleventh failure, when count is 10.
    ''' </summary>
    Private Shared Function GetWriter(fileIndex As Integer, append As Boolean) As IO.StreamWriter
        Dim count As Integer
        Dim w As IO.StreamWriter = Nothing
        While w Is Nothing
            Try
                w = New IO.StreamWriter(CStr(GetFileName(fileIndex)), append)
            Catch ex As Exception
                If count = 10 Then Throw ex
            End Try
            count += 1
        End While
        Return w
    End Function

    Public Shared Sub StartStopwatch()
        stopwatch.Restart()
    End Sub

    ''' <summary>
    ''' Writes the milliseconds since the last start or reset, padded to six characters, for example
    ''' "   120  -  load". The file is opened before the stopwatch stops, so opening counts toward
    ''' this interval. With reset False, the readings are cumulative from StartStopwatch.
    ''' </summary>
    Public Shared Sub WriteElapsedMilliseconds(tag As String, Optional append As Boolean = True, Optional reset As Boolean = True,
                                               Optional fileIndex As Integer = 0)
        Dim w As IO.StreamWriter = GetWriter(fileIndex, append)
        stopwatch.Stop()
        w.WriteLine(stopwatch.ElapsedMilliseconds.ToString.PadLeft(6) & "  -  " & tag)
        w.Close()
        w.Dispose()
        If reset Then
            stopwatch.Reset()
        End If
        stopwatch.Start()
    End Sub

    Public Shared Sub Write(text As String, Optional append As Boolean = True, Optional fileIndex As Integer = 0)
        Dim w As IO.StreamWriter = GetWriter(fileIndex, append)
        w.Write(text)
        w.Close()
        w.Dispose()
    End Sub

    Public Shared Sub Write(texts As IEnumerable(Of String), Optional append As Boolean = True, Optional fileIndex As Integer = 0)
        Dim w As IO.StreamWriter = GetWriter(fileIndex, append)
        For Each text As String In texts
            w.WriteLine(text)
        Next
        w.Close()
        w.Dispose()
    End Sub

    Public Shared Sub WriteLine(text As String, Optional append As Boolean = True, Optional fileIndex As Integer = 0)
        Dim w As IO.StreamWriter = GetWriter(fileIndex, append)
        w.WriteLine(text)
        w.Close()
        w.Dispose()
    End Sub

    Public Shared Sub WriteProperty(obj As Object, propertyName As String, Optional append As Boolean = True, Optional fileIndex As Integer = 0)
        Dim text As String = propertyName & " = " & Reflection.GetFormattedValue(obj, propertyName, "", True, Nothing, False, "|"c)
        Dim w As IO.StreamWriter = GetWriter(fileIndex, append)
        w.WriteLine(text)
        w.Close()
        w.Dispose()
    End Sub

    ''' <summary>
    ''' Writes the caption, the current call stack and two empty lines that separate entries.
    ''' </summary>
    Public Shared Sub WriteStack(caption As String, Optional append As Boolean = True, Optional fileIndex As Integer = 0)
        Dim w As IO.StreamWriter = GetWriter(fileIndex, append)
        w.WriteLine(caption)
        w.Write(Environment.StackTrace)
        w.WriteLine("")
        w.WriteLine("")
        w.Close()
        w.Dispose()
    End Sub

#End Region

End Class
