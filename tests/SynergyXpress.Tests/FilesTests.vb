Imports System.IO
Imports ClosedXML.Excel
Imports Xunit

''' <summary>
''' Writes the program's files and reads them back: log downloads and the sensor, protection and
''' info page files, plus the conversion of waveform samples.
''' </summary>
Public Class FilesTests

    ''' <summary>
    ''' Each call makes its own folder under the temp path, so fixed names such as log.txt do not
    ''' collide between calls.
    ''' </summary>
    Private Shared Function tempFile(name As String) As String
        Dim folder = Path.Combine(Path.GetTempPath(), "sx-files-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return Path.Combine(folder, name)
    End Function

    ' The log table as the readings build it: text columns, a dot of a measure's name as REPLACE_WITH_DOT.
    Private Shared Function logTable() As DataTable
        Dim table As New DataTable("DataLogTable")
        table.Columns.Add("Date")
        ' A column name without its dot, which the downloads must turn back into V.L1.
        table.Columns.Add("VREPLACE_WITH_DOTL1")
        table.Columns.Add("Freq")
        For i As Integer = 0 To 2
            ' Columns added without a type hold strings, so the dates and numbers go in as text.
            table.Rows.Add(New Date(2024, 1, 1 + i, 10, 30, 0), 230.5 + i, 50 + i)
        Next
        Return table
    End Function

    <Fact>
    Public Sub LogDownloadsReadBackEveryRow()
        Dim table = logTable()
        Dim txt = tempFile("log.txt")
        Downloader.downloadLogOfflineTxt(Nothing, table, txt)
        Dim lines = File.ReadAllLines(txt)
        ' One header line plus one line per row.
        Assert.Equal(4, lines.Length)
        Assert.Equal("Date" & vbTab & "V.L1" & vbTab & "Freq", lines(0))
        For i As Integer = 0 To 2
            ' Each data line is the row's own strings joined by tabs, with no reformatting.
            Assert.Equal(table.Rows(i).ItemArray.Select(Function(v) CStr(v)), lines(i + 1).Split(vbTab))
        Next

        Dim xlsx = tempFile("log.xlsx")
        Downloader.downloadLogOfflineXls(7, Nothing, table, xlsx, New Date(2024, 1, 1), New Date(2024, 1, 4))
        Using book As New XLWorkbook(xlsx)
            Dim sheet = book.Worksheet(1)
            ' A1 holds the first argument, 7, and C1 holds the end date; the headers are in row 2
            ' and the three rows in rows 3 to 5.
            Assert.Equal(7.0, sheet.Cell(1, 1).GetDouble())
            Assert.Equal(New Date(2024, 1, 4), sheet.Cell(1, 3).GetDateTime())
            Assert.Equal({"Date", "V.L1", "Freq"}, {1, 2, 3}.Select(Function(c) sheet.Cell(2, c).GetString()))
            Assert.Equal(5, sheet.LastRowUsed().RowNumber())
            For i As Integer = 0 To 2
                ' The text cells come back typed: dates as dates and measures as numbers.
                Assert.Equal(New Date(2024, 1, 1 + i, 10, 30, 0), sheet.Cell(i + 3, 1).GetDateTime())
                Assert.Equal(230.5 + i, sheet.Cell(i + 3, 2).GetDouble())
                Assert.Equal(50.0 + i, sheet.Cell(i + 3, 3).GetDouble())
            Next
        End Using

        ' The combined dialog of the built-in memory offers .xls: the workbook is written all the same.
        Dim xls = tempFile("log.xls")
        Downloader.downloadLogOfflineBuiltInMemXls(7, Nothing, table, xls)
        ' The file is read through a stream, so its content rather than its .xls name decides how
        ' it opens.
        Using stream = File.OpenRead(xls), book As New XLWorkbook(stream)
            Dim sheet = book.Worksheet(1)
            Assert.Equal(7.0, sheet.Cell(1, 1).GetDouble())
            ' Same layout as the xlsx: row 5 is the third data row, with Freq 50 + 2.
            Assert.Equal(52.0, sheet.Cell(5, 3).GetDouble())
        End Using
    End Sub

    <Fact>
    Public Sub SensorsSaveLoadAndDefaults()
        Dim device As New Device With {.PressSensorTableLenCfg = 4, .FuelSensorTableLenCfg = 3, .AuxSensorTableLenCfg = 3, .Aux2SensorTableLenCfg = 2}
        Dim file = tempFile("Sensors.sns")
        Dim sensors As New Sensors(device)
        sensors.load(file, "en-US")
        ' With no file yet, load gives defaults sized by the device's table lengths: here rows of
        ' 4 zeros, and empty Temp rows.
        Assert.Equal(3, sensors.Press.NumSamples)
        Assert.Equal(New Integer() {0, 0, 0, 0}, sensors.Press.Row4)
        Assert.Empty(sensors.Temp.Row1)
        Assert.Equal("", sensors.AUX2.RowLabel1)

        sensors.Press.Row2 = {1, 2, 300, 4660}
        sensors.Press.RowLabel3 = "bar 1"
        sensors.AUX2.Row4 = {7, 8}
        ' A label containing a semicolon must come back whole.
        sensors.AUX2.RowLabel4 = "aux;2"
        sensors.save(file)
        Dim loaded As New Sensors(device)
        loaded.load(file, "en-US")
        ' Every row and label of three tables survives a save and a load into a fresh Sensors.
        For Each pair In {(sensors.Press, loaded.Press), (sensors.Temp, loaded.Temp), (sensors.AUX2, loaded.AUX2)}
            Dim a = pair.Item1, b = pair.Item2
            Assert.Equal({a.Row1, a.Row2, a.Row3, a.Row4}, {b.Row1, b.Row2, b.Row3, b.Row4})
            Assert.Equal({a.RowLabel1, a.RowLabel2, a.RowLabel3, a.RowLabel4}, {b.RowLabel1, b.RowLabel2, b.RowLabel3, b.RowLabel4})
        Next
    End Sub

    <Fact>
    Public Sub ProtectionAndInfoPageRoundTrips()
        Dim protFile = tempFile("Protections.pro")
        Dim prot As New Protection()
        prot.load(protFile)
        ' With no protection file, each row is 32 zeros.
        Assert.Equal(New Integer(31) {}, prot.Row3)
        prot.Row1 = Enumerable.Range(100, 32).ToArray()
        prot.save(protFile)
        Dim loadedProt As New Protection()
        loadedProt.load(protFile)
        Assert.Equal(prot.Row1, loadedProt.Row1)
        Assert.Equal(New Integer(31) {}, loadedProt.Row4)

        Dim pageFile = tempFile("Infopage.ipg")
        Assert.Equal("", InfoPage.load(pageFile).Row8)
        ' Trailing spaces and a NUL character survive the round trip, and unset rows load as empty
        ' strings.
        Dim page As New InfoPage With {.Row1 = "SYNERGY CONTROLLER  ", .Row5 = "tel 0123" & Chr(0), .Row8 = "end"}
        page.save(pageFile)
        Dim p = InfoPage.load(pageFile)
        Assert.Equal({page.Row1, "", "", "", page.Row5, "", "", "end"}, {p.Row1, p.Row2, p.Row3, p.Row4, p.Row5, p.Row6, p.Row7, p.Row8})
    End Sub

    <Fact>
    Public Sub WaveFormSamplesAreSignedBytes()
        Dim points = New WaveForms(New Device).UpdateLineSeriesFromValues({0, 127, 128, 255})
        Assert.Equal({0.0, 1.0, 2.0, 3.0}, points.Select(Function(p) p.X))
        ' Each byte is read as a signed 8-bit sample, so 128 becomes -128 and 255 becomes -1, and
        ' X is the sample's index.
        Assert.Equal({0.0, 127.0, -128.0, -1.0}, points.Select(Function(p) p.Y))
    End Sub
End Class
