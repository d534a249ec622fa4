''' <summary>
''' Tests a CSV loader by writing CSV text to a fresh temporary folder, loading it through
''' CSVDataContext and reading fields late-bound from the returned records. One test also runs
''' Module1.Main against a test.csv in the current folder and checks its console output. Helpers
''' WriteCsv and Load feed every other test.
''' </summary>
Public Class CSVDataContextTests

    ''' <summary>
    ''' A header plus two data lines, each ending in a bare line feed; tests expect exactly two
    ''' records from it.
    ''' </summary>
    Private Const TwoRecords = "Year,Make,Model" & vbLf & "1997,Ford,E350" & vbLf & "2000,Mercury,Cougar" & vbLf

    ' Writes text to a test.csv in a new temporary folder and returns its path.
    Private Shared Function WriteCsv(text As String) As String
        ' A random folder name gives each call its own test.csv, so tests never overwrite one
        ' another's file.
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        Dim filePath = Path.Combine(folder, "test.csv")
        File.WriteAllText(filePath, text)
        Return filePath
    End Function

    Private Shared Function Load(text As String) As List(Of Object)
        ' Records are typed Object, so fields such as records(0).Model resolve by late binding at
        ' run time.
        Return New CSVDataContext(WriteCsv(text)).Records
    End Function

    <Fact>
    Public Sub MainListsEachRecordOfTestCsvInTheCurrentFolder()
        Dim folder = Path.GetDirectoryName(WriteCsv(TwoRecords))
        Dim oldFolder = Directory.GetCurrentDirectory()
        Dim oldOut = Console.Out
        Dim output As New StringWriter()
        ' Main reads test.csv from the current folder and prints to the console; Finally restores
        ' both even if Main throws.
        Try
            Directory.SetCurrentDirectory(folder)
            Console.SetOut(output)
            Module1.Main()
        Finally
            Console.SetOut(oldOut)
            Directory.SetCurrentDirectory(oldFolder)
        End Try
        Dim lines = output.ToString().Split(Environment.NewLine)
        ' Expected output: Year and Make per record, then a rule of 20 equals signs, then a count
        ' and timing line.
        Assert.Equal({"1997 Ford", "2000 Mercury", New String("="c, 20)}, lines.Take(3))
        Assert.StartsWith("2 records fetched in ", lines(3))
    End Sub

    <Fact>
    Public Sub LoadingGivesOneRecordPerDataLineWithFieldsByHeaderName()
        Dim records = Load(TwoRecords)
        Assert.Equal(2, records.Count)
        Assert.Equal("E350", CStr(records(0).Model))
        Assert.Equal("Mercury", CStr(records(1).Make))
        ' A blank or short line leaves the missing fields Nothing.
        Dim shortLines = Load("Year,Make,Model" & vbLf & vbLf & "1997,Ford" & vbLf)
        Assert.Null(shortLines(0).Make)
        Assert.Null(shortLines(1).Model)
    End Sub

    <Fact>
    Public Sub SetMemberReadsBackAndAnUnknownNameThrows()
        Dim r = Load("Year,Make" & vbLf & "1997,Ford" & vbLf)(0)
        r.Price = 3000
        Assert.Equal(3000, CInt(r.Price))
        ' Assigning an unknown member such as Price adds it, but reading one never set throws.
        Assert.Throws(Of KeyNotFoundException)(Function() r.Colour)
    End Sub

    <Fact>
    Public Sub MissingFileAndEmptyFileThrow()
        Assert.Throws(Of FileNotFoundException)(Function() New CSVDataContext(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())))
        Assert.Throws(Of FormatException)(Function() Load(""))
    End Sub

    <Fact>
    Public Sub HeaderDropsSpacesAndSplitsOnTabs()
        Dim r = Load("Model Year" & vbTab & "Make" & vbLf & "1997" & vbTab & "Ford" & vbLf)(0)
        Assert.Equal("1997", CStr(r.ModelYear))
        Assert.Equal("Ford", CStr(r.Make))
    End Sub

    <Fact>
    Public Sub QuotedFieldKeepsCommasAndHalvesDoubledQuotes()
        ' The file holds "Ford, Inc." quoted, and "E350 ""Super""" quoted, which loads as E350
        ' "Super".
        Dim r = Load("Year,Make,Model" & vbLf & "1997,""Ford, Inc."",""E350 """"Super""""""" & vbLf)(0)
        Assert.Equal("Ford, Inc.", CStr(r.Make))
        Assert.Equal("E350 ""Super""", CStr(r.Model))
    End Sub

    <Fact>
    Public Sub QuotedFieldRunningOntoTheNextLineIsJoined()
        ' The line break inside the quoted field is dropped, so "For" and "d" join to Ford and
        ' still count as one record.
        Dim records = Load("Year,Make,Model" & vbLf & "1997,""For" & vbLf & "d"",E350" & vbLf & "2000,Mercury,Cougar" & vbLf)
        Assert.Equal(2, records.Count)
        Assert.Equal("Ford", CStr(records(0).Make))
        Assert.Equal("Mercury", CStr(records(1).Make))
    End Sub

End Class
