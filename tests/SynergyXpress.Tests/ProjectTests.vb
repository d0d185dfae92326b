Imports System.IO
Imports Xunit
Imports T = SynergyXpress.QueueItem.ITEM_TYPE

' Project files and clock: ChannelClass against the device stand-in (device.txt).
Public Class ProjectTests
    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "sx-" & Guid.NewGuid().ToString("N"))).FullName

    Private Function items(ParamArray types As T()) As QueueItem()
        Return types.Select(Function(t) New QueueItem(t) With {.IdDispositivo = 1, .FileName = New ProjectItems().getFileName(folder, t)}).ToArray()
    End Function

    ' The low bytes of the answers, untagged or tagged with a String (sensor labels).
    Private Shared Function low(item As QueueItem, Optional tagged As Boolean = False) As Integer()
        ' Keeps the messages whose Tag being a String matches tagged, flattens their answer
        ' buffers and takes the odd-indexed bytes, which are the second byte of each pair; a
        ' buffer {0,65,0,66} gives {65,66}.
        Return item.Messages.Where(Function(m) (TypeOf m.Tag Is String) = tagged).SelectMany(Function(m) m.AnswerP.Buffer).Where(Function(b, i) i Mod 2 = 1).Select(Function(b) CInt(b)).ToArray()
    End Function

    Private Shared Function text(item As QueueItem, Optional tagged As Boolean = False) As String
        ' Each low byte becomes one character through ChrW, so low bytes 65,66 read as "AB".
        Return New String(low(item, tagged).Select(Function(b) ChrW(b)).ToArray())
    End Function

    ' A value in 2 registers, as the handlers decode it.
    Private Shared Function values(item As QueueItem) As Integer()
        Dim b = low(item)
        ' Pairs consecutive low bytes, high byte first: low bytes {18,52} give 18*256+52 = 4660. A
        ' trailing odd byte is dropped by the integer division.
        Return Enumerable.Range(0, b.Length \ 2).Select(Function(i) b(2 * i) * 256 + b(2 * i + 1)).ToArray()
    End Function

    <Fact>
    Public Sub WrittenFilesReadBackTheSame()
        Dim w = items(T.SENS_WRITE, T.LOGO_WRITE, T.THERM_PROT_WRITE, T.INFO_TEXT_WRITE)
        TestDatabase.ensure()
        Dim sensors As New Sensors(Model.selectDispositivoByIdDispositivo(1))
        ' The sum check below expects this to be the only nonzero value in the table that is read
        ' back, at index 128+64+31 = 223.
        sensors.Temp.Row3(31) = 4660
        sensors.AUX2.RowLabel4 = "LITRES"
        sensors.save(w(0).FileName)
        ' Pixel data at 62, rows of 16 bytes bottom-up, 0 = black: pixels (0,0) and (5,9) black.
        Dim bmp = Enumerable.Repeat(CByte(255), 62 + 16 * 80).ToArray()
        ' Offset 10 of a BMP header holds the pixel-data offset, written here as the four
        ' little-endian bytes of 62.
        BitConverter.GetBytes(62).CopyTo(bmp, 10)
        ' Rows are stored bottom-up, so row 79 is the top row; &H7F clears the highest bit, which
        ' blackens pixel 0.
        bmp(62 + 79 * 16) = &H7F
        ' Row 70 from the bottom is row 9 from the top; &HFB clears bit 2, which is pixel 5 when
        ' counting from the highest bit.
        bmp(62 + 70 * 16) = &HFB
        File.WriteAllBytes(w(1).FileName, bmp)
        Dim prot As New Protection With {.Row2 = Enumerable.Range(10, 32).ToArray()}
        prot.save(w(2).FileName)
        Dim page As New InfoPage With {.Row1 = "NEW PAGE", .Row8 = "last row of the page"}
        page.save(w(3).FileName)

        ' Runs the four writes and then the four reads in one session, then skips the write items
        ' so that r(0) to r(3) are the reads, in the same order as w.
        Dim r = TestDevice.run(w.Concat(items(T.SENS_READ, T.LOGO_READ, T.THERM_PROT_READ, T.INFO_TEXT_READ)).ToArray()).Skip(4).ToArray()

        Assert.All(w.SelectMany(Function(i) i.Messages), Sub(m) Assert.True(m.isRequestAndAnswerEqual()))
        ' Low-byte counts of the sensors (untagged and tagged), logo, protection and info page
        ' answers.
        Assert.Equal({1280, 160, 1280, 256, 160}, {low(r(0)).Length, low(r(0), True).Length, low(r(1)).Length, low(r(2)).Length, low(r(3)).Length})
        Assert.Equal({4660, 4660}, {values(r(0))(128 + 64 + 31), values(r(0)).Sum()})
        ' The 160 tagged low bytes are blank except for the last label, which is padded with
        ' spaces to 8 characters.
        Assert.Equal(New String(" "c, 152) & "LITRES  ", text(r(0), True))
        ' Only the two black pixels read back as nonzero, at positions 0 and 133, and each
        ' contributes 1 to the sum of 3.
        Assert.Equal({1, 2, 3}, {low(r(1))(0), low(r(1))(128 + 5), low(r(1)).Sum()})
        ' The logo's registers in order, in answers of one length.
        Assert.Equal(Enumerable.Range(0, 16).Select(Function(k) {RegisterMap.LOGO + k * 80, 160}), r(1).Messages.Select(Function(m) {m.Address, m.AnswerP.Buffer.Length}))
        ' Each value v read back is turned into CInt(40000 / v), with 0 kept as 0; the results
        ' must give rows 1 to 4 in order.
        Assert.Equal(prot.Row1.Concat(prot.Row2).Concat(prot.Row3).Concat(prot.Row4), values(r(2)).Select(Function(v) If(v > 0, CInt(40000 / v), 0)))
        ' The unset rows 2 to 7 come back as spaces, so Row1 padded to 140 characters is followed
        ' directly by Row8.
        Assert.Equal("NEW PAGE".PadRight(140) & page.Row8, text(r(3)))
    End Sub

    <Fact>
    Public Sub ClockSetThenReadGivesTheTimeSent()
        Dim sent As New Date(2025, 3, 4, 5, 6, 7)
        ' The last item carries no DateFrom, so its result is compared with the DateFrom it ends
        ' up holding.
        Dim r = TestDevice.run(New QueueItem(T.SET_CLOCK_DEVICE) With {.DateFrom = sent}, New QueueItem(T.READ_CLOCK_DEVICE), New QueueItem(T.SET_CLOCK_DEVICE))
        Assert.True(r(0).Messages(0).isRequestAndAnswerEqual())
        Dim clock = Function(m As ModbusProtocol.Message) ModbusProtocol.Utility.convertToDate(0, m.AnswerP.Buffer, 12)
        Assert.Equal({sent, sent}, {clock(r(0).Messages(2)), clock(r(1).Messages(0))})
        ' Without a time, the PC's time is sent.
        Dim now = r(2).DateFrom.Value
        ' Subtracting the part of the time that is less than a second keeps whole seconds only,
        ' because the device clock answer holds no fraction.
        Assert.Equal(now.AddTicks(-now.Ticks Mod TimeSpan.TicksPerSecond), clock(r(2).Messages(2)))
    End Sub

    <Fact>
    Public Sub ChosenFilesChainInOrderWithTheirFileNames()
        For Each name In {"Infopage.ipg", "Sensors.sns", "Logo.bmp"}
            File.WriteAllText(Path.Combine(folder, name), "")
        Next
        Dim selector As New FileSelector(folder)
        ' Available lists the files in a fixed order of kind, not in the order they were created.
        Assert.Equal({"Sensors.sns", "Logo.bmp", "Infopage.ipg"}, selector.Available.Select(Function(f) f.Name))
        ' Selecting them in reverse gives Selected = Infopage, Logo, Sensors; the next line then
        ' removes Selected(1), the logo.
        selector.move(selector.Available.Reverse().ToArray(), True)
        selector.move({selector.Selected(1)}, False)

        Dim types = selector.getItemTypes()
        Dim chain As New ProjectItems(types)
        Assert.Equal(New T() {T.SENS_WRITE, T.INFO_TEXT_WRITE}, types)
        ' Each type chains to the one after it, and the last type chains to UNKNOWN.
        Assert.Equal(New T() {T.INFO_TEXT_WRITE, T.UNKNOWN}, types.Select(Function(t) chain.getNextItem(t)).ToArray())
        ' The file names come back as the chosen paths in reverse selection order, which matches
        ' the order of types.
        Assert.Equal(selector.Selected.Reverse().Select(Function(f) f.Path), types.Select(Function(t) chain.getFileName(folder, t)))
    End Sub
End Class
