Imports System.IO

''' <summary>The project files and the device clock. A write sends item.FileName as its read decodes it.</summary>
Partial Public Class ChannelClass
    Private Sub writeInfoText(item As QueueItem)
        Dim p = InfoPage.load(item.FileName)
        send(item, writeRegisters(RegisterMap.INFO_TEXT, toCharacters({p.Row1, p.Row2, p.Row3, p.Row4, p.Row5, p.Row6, p.Row7, p.Row8}, 20)))
    End Sub

    ''' <summary>Logo.bmp as manageLogoRead writes it: rows of 16 bytes bottom-up, 0 (black) a set bit.</summary>
    Private Sub writeLogo(item As QueueItem)
        Dim bmp = File.ReadAllBytes(item.FileName)
        Dim values(1279) As Integer
        For y As Integer = 0 To 79
            Dim row = BitConverter.ToInt32(bmp, 10) + (79 - y) * 16
            For x As Integer = 0 To 127
                If (bmp(row + x \ 8) >> (7 - x Mod 8) And 1) = 0 Then values((y \ 8) * 128 + x) += 1 << (y Mod 8)
            Next
        Next
        send(item, writeRegisters(RegisterMap.LOGO, values))
    End Sub

    ''' <summary>The 640 table values, then the labels (Tag = a String).</summary>
    Private Sub readSensors(item As QueueItem)
        Dim messages = readRegisters(RegisterMap.SENSOR_TABLES, 1280)
        Dim labels = readRegisters(RegisterMap.SENSOR_LABELS, nameLengths(Model.selectDispositivoByIdDispositivo(item.IdDispositivo)).Sum() * 4)
        labels.ForEach(Sub(m) m.Tag = "Labels")
        messages.AddRange(labels)
        send(item, messages)
    End Sub

    ''' <summary>A sensor: 4 rows of 32 values, 4 labels of NameLenCfg characters.</summary>
    Private Sub writeSensors(item As QueueItem)
        Dim device = Model.selectDispositivoByIdDispositivo(item.IdDispositivo)
        Dim loaded As New Sensors(device)
        loaded.load(item.FileName, Nothing)
        Dim values As New List(Of Integer)
        Dim labels As New List(Of Integer)
        Dim all = {loaded.Press, loaded.Temp, loaded.Fuel, loaded.AUX, loaded.AUX2}
        For i As Integer = 0 To 4
            With all(i)
                For Each row In { .Row1, .Row2, .Row3, .Row4}
                    values.AddRange(row.Concat(New Integer(31) {}).Take(32))
                Next
                labels.AddRange(toCharacters({ .RowLabel1, .RowLabel2, .RowLabel3, .RowLabel4}, nameLengths(device)(i)))
            End With
        Next
        Dim messages = writeRegisters(RegisterMap.SENSOR_TABLES, toRegisterPairs(values))
        messages.AddRange(writeRegisters(RegisterMap.SENSOR_LABELS, labels.ToArray()))
        send(item, messages)
    End Sub

    ''' <summary>The raw values that the read turns back: 40000 / value.</summary>
    Private Sub writeProtections(item As QueueItem)
        Dim prot As New Protection()
        prot.load(item.FileName)
        Dim values = prot.Row1.Concat(prot.Row2).Concat(prot.Row3).Concat(prot.Row4).Select(Function(v) If(v > 0, CInt(40000 / v), 0))
        send(item, writeRegisters(RegisterMap.THERMAL_PROTECTIONS, toRegisterPairs(values)))
    End Sub

    ''' <summary>Messages: the write of DateFrom (empty: the PC's time), the clock update, the read back.</summary>
    Private Sub setClock(item As QueueItem)
        If item.DateFrom Is Nothing Then item.DateFrom = Date.Now
        Dim d = item.DateFrom.Value
        Dim messages = writeRegisters(RegisterMap.CLOCK, {d.Year, d.Month, d.Day, d.Hour, d.Minute, d.Second})
        messages.AddRange(writeRegisters(RegisterMap.CLOCK_UPDATE, {1}))
        messages.AddRange(readRegisters(RegisterMap.CLOCK, 6))
        send(item, messages)
    End Sub

    Private Shared Function nameLengths(d As Device) As Integer()
        Return {d.PressSensorNameLenCfg, d.TempSensorNameLenCfg, d.FuelSensorNameLenCfg, d.AuxSensorNameLenCfg, d.Aux2SensorNameLenCfg}
    End Function

    ''' <summary>A register a character, each text cut or padded to length.</summary>
    Private Shared Function toCharacters(texts As String(), length As Integer) As Integer()
        Return texts.SelectMany(Function(t) (t & New String(" "c, length)).Take(length)).Select(Function(c) AscW(c) And &HFF).ToArray()
    End Function

    ''' <summary>Two registers a value: high byte, low byte.</summary>
    Private Shared Function toRegisterPairs(values As IEnumerable(Of Integer)) As Integer()
        Return values.SelectMany(Function(v) {v >> 8 And &HFF, v And &HFF}).ToArray()
    End Function
End Class
