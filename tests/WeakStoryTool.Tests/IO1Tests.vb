Imports System.IO
Imports MainClassLibrary
Imports MainClassLibrary.SpellCheck

''' <summary>
''' The IO1 module (tagged text reading, embedded resources, resource tables), the currency rates
''' read by Units and the spell checker's dictionary.
''' </summary>
Public Class IO1Tests

    <Fact>
    Public Sub RdrReadsTaggedBlocks()
        Dim content As String = "header" & vbLf & "<<Begin List" & vbLf & "  " & vbLf & "Count = 2" & vbLf & vbLf & "Name = a" & vbLf & ">>End List:3" & vbLf
        Using sr As New IO1.Rdr(New MemoryStream(Text.Encoding.UTF8.GetBytes(content)))
            Assert.True(sr.ReadUntilTag("<<Begin List"))
            Assert.Equal("Count = 2", sr.ReadBlankLines)
            Dim line As String = Nothing
            Assert.True(sr.ReadUntilWildCardTag(">>End List:*", line))
            Assert.Equal(">>End List:3", line)
            ' Not found: the reader runs to the end of the stream.
            Assert.False(IO1.ReadUntilTag(sr, "<<Begin Other"))
            Assert.True(sr.EndOfStream)
            Assert.Null(sr.ReadBlankLines)
        End Using
    End Sub

    ''' <summary>
    ''' A record written by Reflection.WritePropertyValues reads back whole, strings holding the
    ''' delimiter and a line feed included, both by ReadPropertyValues and by SplitPropertyValues.
    ''' </summary>
    <Fact>
    Public Sub PropertyValuesHoldingDelimiterReadBack()
        Dim names() As String = {"FindWhat", "ReplaceWith", "MatchCase"}
        Dim sw As New StringWriter
        Reflection.WritePropertyValues(sw, New FindReplaceCriteria("2x4 | 2x6", "a" & vbLf & "b", True, False, False, False), names, "|"c)
        Dim c As New FindReplaceCriteria
        Using sr As New IO1.Rdr(New MemoryStream(Text.Encoding.UTF8.GetBytes(sw.ToString & sw.ToString)))
            Reflection.ReadPropertyValues(sr, c, names, "|"c)
            Assert.Equal({"2x4 | 2x6", "a" & vbLf & "b"}, {c.FindWhat, c.ReplaceWith})
            Assert.Equal({"2x4 | 2x6", "a" & vbLf & "b", "True"}, Reflection.SplitPropertyValues(sr, "|"c))
        End Using
    End Sub

    <Fact>
    Public Sub EmbeddedResourceFoundInAnotherAssembly()
        ' Called from this test assembly; the file is embedded in MainClassLibrary.
        Using s As Stream = IO1.GetEmbeddedResource("ShapesWood.txt")
            Assert.NotNull(s)
        End Using
        Assert.Null(IO1.GetEmbeddedResource("NoSuchResource.txt"))
    End Sub

    <Fact>
    Public Sub TableResourceRowLookup()
        Dim tbl As New IO1.TableResource("ShapesAISC.txt")
        Dim row As IO1.TableResource.Row = Nothing, errorMsg As String = ""
        Assert.True(tbl.GetRow("Name", "W12X26", row, errorMsg))
        Assert.Equal("W", row.Value("Type"))
        Assert.Equal(12.2, Double.Parse(row.Value("d")))
        Assert.Contains("W12X26", tbl.EnumerateColumn("Name"))
        Assert.Same(Units.GetUnits("in"), tbl.Units(2))
        Assert.Null(tbl.Units(0))

        Assert.False(tbl.GetRow("Name", "W99X1", row, errorMsg))
        Assert.NotEqual("", errorMsg)
    End Sub

    <Fact>
    Public Sub CurrencyRatesReadFromFile()
        Assert.Equal(1.0, Units.GetConversionConstant(Units.CurrencyUnitsEnum.Dollars))
        Assert.Equal(1.08, Units.GetConversionConstant(Units.CurrencyUnitsEnum.Euros))
        Assert.Equal(0.0, Units.GetConversionConstant(Units.CurrencyUnitsEnum.None))
    End Sub

    <Fact>
    Public Sub SpellCheckFlagsUnknownWord()
        ' Checks that other tests' text boxes started on their own threads end first; they hand
        ' their results to this thread, so messages are pumped. A run started while one of them
        ' is being canceled returns at once and leaves it working.
        Do While SpellChecker.ProcessState.IsWorking
            Windows.Forms.Application.DoEvents()
        Loop
        ' A blank text ends its run, so the next check does not wait for it forever.
        SpellChecker.RunSpellCheck(New SpellChecker.SpellCheckArgs(New SpellChecker.SpellCheckOptions, "  ", Nothing))
        Assert.False(SpellChecker.ProcessState.IsWorking)
        Dim args As New SpellChecker.SpellCheckArgs(New SpellChecker.SpellCheckOptions, "The quick brwnfox jumps, 42times.", Nothing)
        SpellChecker.RunSpellCheck(args)
        ' "The" passes as "the"; "42times" holds a digit and is not checked.
        Assert.Equal({"brwnfox"}, args.WordsMisspelled.Select(Function(w) w.Text0).ToArray)
        Assert.Equal(10, args.WordsMisspelled(0).CharRange.StartIndex)
    End Sub

    <Fact>
    Public Sub SpellCheckIgnoreFlagSetLaterTakesEffect()
        Dim options As New SpellChecker.SpellCheckOptions
        options.IgnoreWordsWithNumbers = False
        Assert.False(SpellChecker.SpellCheckOptions.IsIgnored(options, "abc2"))
    End Sub

End Class
