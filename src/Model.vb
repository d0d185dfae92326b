Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports Microsoft.Data.Sqlite

''' <summary>
''' Reads and writes the program's SQLite database (schema and sample data: Database\SynergyXpress.sql).
''' Texts of a culture fall back to DEFAULT_CULTURE when the culture has none.
''' </summary>
Partial Public Class Model
    ''' <summary>
    ''' withCulture binds this value as $defaultCulture, which every culture fallback query compares
    ''' against.
    ''' </summary>
    Public Const DEFAULT_CULTURE As String = "en-US"

    Private Shared ReadOnly _log As log4net.ILog = log4net.LogManager.GetLogger(GetType(Model))

    ''' <summary>
    ''' The database file.
    ''' </summary>
    Public Shared Property DatabasePath As String

    ''' <summary>
    ''' Each call opens a new connection on DatabasePath, so DatabasePath must be set first. Callers
    ''' dispose the connection through Using.
    ''' </summary>
    Private Shared Function openConnection() As SqliteConnection
        Dim connection As New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = DatabasePath}.ToString())
        connection.Open()
        Return connection
    End Function

    ''' <summary>
    ''' A Nothing value is bound as DBNull, so SQL receives NULL. For example, ("$id", 5, "$name",
    ''' Nothing) binds $id = 5 and $name = NULL. The array needs an even length, because a trailing
    ''' name without a value indexes past its end. createDatabase passes no pairs at all.
    ''' </summary>
    Private Shared Function createCommand(connection As SqliteConnection, sql As String, ParamArray parameters As Object()) As SqliteCommand
        ' parameters: name, value, name, value...
        Dim command = connection.CreateCommand()
        command.CommandText = sql
        For i As Integer = 0 To parameters.Length - 1 Step 2
            command.Parameters.AddWithValue(CStr(parameters(i)), If(parameters(i + 1), DBNull.Value))
        Next
        Return command
    End Function

    ''' <summary>
    ''' selectValue and selectList pass along their own caller, so the logged name is the public
    ''' method that ran the query, not the helper.
    ''' </summary>
    Private Shared Sub logError(ex As Exception, <CallerMemberName> Optional caller As String = Nothing)
        _log.Error($"Model.{caller} {ex.Message}{vbCrLf}{ex.StackTrace}")
    End Sub

    ''' <summary>
    ''' The first column of the first row of the select, or Nothing; on error logs it as the caller's and returns Nothing.
    ''' </summary>
    Private Shared Function selectValue(sql As String, parameters As Object(), <CallerMemberName> Optional caller As String = Nothing) As Object
        ' Returns Nothing both when no row matches and on any error, so callers cannot tell the
        ' two apart. Each call uses its own connection.
        Try
            Using connection = openConnection(), command = createCommand(connection, sql, parameters)
                Return command.ExecuteScalar()
            End Using
        Catch ex As Exception
            logError(ex, caller)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds every row of the select, as read makes it, to items and returns them; on error logs it as the caller's and returns Nothing.
    ''' </summary>
    Private Shared Function selectList(Of T, C As ICollection(Of T))(items As C, sql As String, read As Func(Of SqliteDataReader, T), parameters As Object(), <CallerMemberName> Optional caller As String = Nothing) As C
        ' If an error occurs partway through, the rows already added to items are dropped and
        ' Nothing is returned. Callers therefore use ?. or check for Nothing. The reader, command
        ' and connection are disposed in reverse order of creation.
        Try
            Using connection = openConnection(), command = createCommand(connection, sql, parameters), reader = command.ExecuteReader()
                While reader.Read()
                    items.Add(read(reader))
                End While
            End Using
            Return items
        Catch ex As Exception
            logError(ex, caller)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The parameters with $culture and $defaultCulture added.
    ''' </summary>
    Private Shared Function withCulture(culture As String, ParamArray parameters As Object()) As Object()
        ' The pairs are appended after the caller's own pairs. Order does not matter because
        ' parameters bind by name.
        Return parameters.Concat({"$culture", culture, "$defaultCulture", DEFAULT_CULTURE}).ToArray()
    End Function

    ''' <summary>
    ''' The text of a culture-dependent column: in the culture, else in DEFAULT_CULTURE.
    ''' </summary>
    Private Shared Function textOf(table As String, keyColumn As String, keyValue As String, Optional column As String = "Descrizione") As String
        ' Builds SQL text, not a parameter: table, keyColumn, keyValue and column are spliced in
        ' as-is, so they must be fixed names. The command must bind $culture and $defaultCulture,
        ' which is why callers use withCulture. The culture row wins per key; otherwise the
        ' DEFAULT_CULTURE row is used; if neither exists, the result is NULL.
        Return $"COALESCE((SELECT {column} FROM {table} WHERE {keyColumn} = {keyValue} AND Culture = $culture), (SELECT {column} FROM {table} WHERE {keyColumn} = {keyValue} AND Culture = $defaultCulture))"
    End Function

    ''' <summary>
    ''' Returns Nothing for a NULL column; otherwise converts the value with CLng.
    ''' </summary>
    Private Shared Function nullableLong(value As Object) As Long?
        If IsDBNull(value) Then Return Nothing
        Return CLng(value)
    End Function

    ''' <summary>
    ''' Creates the database file dbPath by running the script sqlPath.
    ''' </summary>
    Public Shared Sub createDatabase(dbPath As String, sqlPath As String)
        ' This method uses dbPath rather than DatabasePath and has no catch, so its errors reach
        ' the caller.
        _log.Info($"{Common.Utility.whoIAm(MethodBase.GetCurrentMethod())} {dbPath}")
        Dim script = File.ReadAllText(sqlPath)
        Using connection As New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = dbPath}.ToString())
            connection.Open()
            Using transaction = connection.BeginTransaction()
                ' The whole script runs as a single command, which executes its statements one
                ' after another.
                Using command = createCommand(connection, script)
                    command.Transaction = transaction
                    command.ExecuteNonQuery()
                End Using
                ' If any statement fails, Commit is never reached. Disposing the transaction then
                ' rolls back everything the script had done.
                transaction.Commit()
            End Using
        End Using
    End Sub

    Public Shared Function selectResource(id As String, culture As String) As String
        ' ORDER BY Culture = $culture DESC puts the exact culture's row first, because the
        ' comparison is 1 for it and 0 for the default. With both "it-IT" and "en-US" rows
        ' present, "it-IT" wins; with only "en-US", that row is returned.
        Return CStr(selectValue("SELECT Testo FROM Resources WHERE IdResource = $id AND Culture IN ($culture, $defaultCulture) ORDER BY Culture = $culture DESC LIMIT 1",
                                withCulture(culture, "$id", id)))
    End Function

    ''' <summary>
    ''' The description of a value of an enumerator, Nothing when the enumerator has no such value.
    ''' </summary>
    Public Shared Function selectEnumeratorDescription(idEnumerator As Long, value As Double, culture As String) As String
        ' Uses the same culture-first ordering as selectResource. Returns Nothing when neither
        ' culture has a row for this value.
        Return CStr(selectValue("SELECT Descrizione FROM EnumeratorValues WHERE IdEnumeratore = $id AND Valore = $value AND Culture IN ($culture, $defaultCulture) ORDER BY Culture = $culture DESC LIMIT 1",
                                withCulture(culture, "$id", idEnumerator, "$value", value)))
    End Function

    ''' <summary>
    ''' The description of a value of a named list ("LogType", "LogStartType", "Stato").
    ''' </summary>
    Public Shared Function selectElencoDescrizione(culture As String, listName As String, value As Long) As String
        ' The enumerator is found by its Nome rather than its id. The culture row is preferred
        ' over DEFAULT_CULTURE in the same way as selectResource.
        Return CStr(selectValue("SELECT v.Descrizione FROM EnumeratorValues v JOIN Enumerators e ON e.IdEnumeratore = v.IdEnumeratore WHERE e.Nome = $name AND v.Valore = $value AND v.Culture IN ($culture, $defaultCulture) ORDER BY v.Culture = $culture DESC LIMIT 1",
                                withCulture(culture, "$name", listName, "$value", value)))
    End Function

    ''' <summary>
    ''' The offline-log measure of the device's model for the list id the device reports. A factor
    ''' above 0 is the divisor the device logs that slot with; otherwise the table's Scala is used.
    ''' </summary>
    Public Shared Function selectMisuraOffline(idDispositivo As Long, idElenco As Long, fattore As Short, culture As String) As MeasureOffline
        ' Only the first matching row is used. The result is Nothing when no row matches or on
        ' error. Scala comes from fattore when it is above 0: fattore 10 gives Scala 10, while 0
        ' or a negative value uses the table's Scala. A NULL IdMisura becomes 0.
        Return selectList(New List(Of MeasureOffline), $"SELECT o.*, {textOf("OfflineMeasureDescriptions", "IdMisuraOffline", "o.IdMisuraOffline")} AS Testo FROM OfflineMeasures o JOIN Devices d ON d.IdModello = o.IdModello WHERE d.IdDispositivo = $idDispositivo AND o.IdElenco = $idElenco",
            Function(r) New MeasureOffline With {
                .IdDispositivo = idDispositivo,
                .IdMisura = If(nullableLong(r("IdMisura")), 0L),
                .IdMisuraEnumeratore = nullableLong(r("IdEnumeratore")),
                .IndiceMisura = CInt(r("IndiceMisura")),
                .Lunghezza = CInt(r("Lunghezza")),
                .Formato = CType(CInt(r("Formato")), ModbusProtocol.Constants.DATA_FORMAT),
                .Mask = CStr(r("Mask")),
                .Scala = If(fattore > 0, fattore, CDbl(r("Scala"))),
                .Precisione = If(IsDBNull(r("Precisione")), Nothing, r("Precisione").ToString()),
                .Descrizione = If(IsDBNull(r("Testo")), String.Empty, CStr(r("Testo")))},
            withCulture(culture, "$idDispositivo", idDispositivo, "$idElenco", idElenco))?.FirstOrDefault()
    End Function

    ''' <summary>
    ''' The LEFT JOIN returns a device even when its IdModello matches no model row. In that case
    ''' every m. column is NULL, which readDevice checks through CodiceModello.
    ''' </summary>
    Private Const SELECT_DEVICE As String = "SELECT d.IdDispositivo, d.Descrizione, d.IdCanale, d.IdModello, m.CodiceModello, m.IsPswAvailable, m.ParAuthValues, " &
        "m.PressSensorTableLenCfg, m.PressSensorNameLenCfg, m.TempSensorTableLenCfg, m.TempSensorNameLenCfg, m.FuelSensorTableLenCfg, m.FuelSensorNameLenCfg, " &
        "m.AuxSensorTableLenCfg, m.AuxSensorNameLenCfg, m.Aux2SensorTableLenCfg, m.Aux2SensorNameLenCfg " &
        "FROM Devices d LEFT JOIN Models m ON m.IdModello = d.IdModello"

    ''' <summary>
    ''' Reads columns by name, so it works only with rows shaped by SELECT_DEVICE.
    ''' </summary>
    Private Shared Function readDevice(reader As SqliteDataReader) As Device
        Dim device As New Device With {
            .IdDispositivo = CLng(reader("IdDispositivo")),
            .Descrizione = CStr(reader("Descrizione")),
            .IdCanale = CLng(reader("IdCanale")),
            .IdModello = CLng(reader("IdModello"))}
        ' A device whose model is not known yet has no model row.
        If Not IsDBNull(reader("CodiceModello")) Then
            device.CodiceModello = CStr(reader("CodiceModello"))
            device.IsPswAvailable = CLng(reader("IsPswAvailable")) <> 0
            ' ParAuthValues is a comma-separated list, and each item is trimmed. For example, "1,
            ' 2,3" becomes "1", "2", "3".
            device.ListParAuthValues = CStr(reader("ParAuthValues")).Split(","c).Select(Function(v) v.Trim()).ToList()
            device.PressSensorTableLenCfg = CInt(reader("PressSensorTableLenCfg"))
            device.PressSensorNameLenCfg = CInt(reader("PressSensorNameLenCfg"))
            device.TempSensorTableLenCfg = CInt(reader("TempSensorTableLenCfg"))
            device.TempSensorNameLenCfg = CInt(reader("TempSensorNameLenCfg"))
            device.FuelSensorTableLenCfg = CInt(reader("FuelSensorTableLenCfg"))
            device.FuelSensorNameLenCfg = CInt(reader("FuelSensorNameLenCfg"))
            device.AuxSensorTableLenCfg = CInt(reader("AuxSensorTableLenCfg"))
            device.AuxSensorNameLenCfg = CInt(reader("AuxSensorNameLenCfg"))
            device.Aux2SensorTableLenCfg = CInt(reader("Aux2SensorTableLenCfg"))
            device.Aux2SensorNameLenCfg = CInt(reader("Aux2SensorNameLenCfg"))
        End If
        Return device
    End Function

    Public Shared Function selectDispositivoByIdDispositivo(idDispositivo As Long) As Device
        ' Returns Nothing when no device has this id or when the query fails.
        Return selectList(New List(Of Device), $"{SELECT_DEVICE} WHERE d.IdDispositivo = $id", AddressOf readDevice, {"$id", idDispositivo})?.FirstOrDefault()
    End Function

    Public Shared Function selectDispositivi() As ObservableCollection(Of Device)
        Return selectList(New ObservableCollection(Of Device), $"{SELECT_DEVICE} ORDER BY d.Descrizione", AddressOf readDevice, {})
    End Function

    ''' <summary>
    ''' Inserts the device when its IdDispositivo is 0 (and sets the new id), else updates it.
    ''' </summary>
    Public Shared Sub saveDispositivo(device As Device)
        ' Follows the same pattern as saveChart: a 0 id inserts and reads back last_insert_rowid,
        ' and errors are logged and rethrown.
        Try
            Using connection = openConnection()
                If device.IdDispositivo = 0 Then
                    Using command = createCommand(connection, "INSERT INTO Devices (Descrizione, IdCanale, IdModello) VALUES ($descrizione, $idCanale, $idModello); SELECT last_insert_rowid();",
                                                  "$descrizione", device.Descrizione, "$idCanale", device.IdCanale, "$idModello", device.IdModello)
                        device.IdDispositivo = CLng(command.ExecuteScalar())
                    End Using
                Else
                    Using command = createCommand(connection, "UPDATE Devices SET Descrizione = $descrizione, IdCanale = $idCanale, IdModello = $idModello WHERE IdDispositivo = $id",
                                                  "$descrizione", device.Descrizione, "$idCanale", device.IdCanale, "$idModello", device.IdModello, "$id", device.IdDispositivo)
                        command.ExecuteNonQuery()
                    End Using
                End If
            End Using
        Catch ex As Exception
            logError(ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' The indicators of a page (menus with id 1000 and above) for the device's model, in their order.
    ''' </summary>
    Public Shared Function selectPaginaIndicatori(idDispositivo As Long, idPageIndicators As Long) As List(Of PageIndicator)
        Return selectList(New List(Of PageIndicator), "SELECT p.IdMisura, p.TipoIndicatore, p.Ordine, p.NuovaRiga FROM IndicatorPages p JOIN Measures ms ON ms.IdMisura = p.IdMisura JOIN Devices d ON d.IdModello = ms.IdModello WHERE d.IdDispositivo = $idDispositivo AND p.IdPagina = $idPagina ORDER BY p.Ordine",
            Function(r) New PageIndicator With {.IdMisura = CLng(r("IdMisura")), .IndicatorType = CStr(r("TipoIndicatore")), .IndicatorOrder = CInt(r("Ordine")), .IndicatorNewLine = CLng(r("NuovaRiga")) <> 0},
            {"$idDispositivo", idDispositivo, "$idPagina", idPageIndicators})
    End Function

    ''' <summary>
    ''' The tree of parameter menus of the device's model: the top menus, each with its SubMenus.
    ''' </summary>
    Public Shared Function selectMenuParametro(idDispositivo As Long, culture As String) As ObservableCollection(Of MenuParameter)
        Try
            ' Reads the menus as a flat list, each paired with its parent id (Nothing for a top
            ' menu). The tree is linked below.
            Dim menus = selectList(New List(Of Tuple(Of MenuParameter, Long?)), $"SELECT m.IdMenuParametro, m.IdMenuPadre, {textOf("ParameterMenuDescriptions", "IdMenuParametro", "m.IdMenuParametro")} AS Testo FROM ParameterMenus m JOIN Devices d ON d.IdModello = m.IdModello WHERE d.IdDispositivo = $idDispositivo ORDER BY m.Ordine, m.IdMenuParametro",
                Function(r) Tuple.Create(New MenuParameter With {.IdMenuParameter = CLng(r("IdMenuParametro")), .Descrizione = If(IsDBNull(r("Testo")), String.Empty, CStr(r("Testo")))}, nullableLong(r("IdMenuPadre"))),
                withCulture(culture, "$idDispositivo", idDispositivo))
            ' selectList has already logged the query error at this point.
            If menus Is Nothing Then Return Nothing
            Dim tree As New ObservableCollection(Of MenuParameter)
            For Each menu In menus
                If menu.Item2 Is Nothing Then
                    tree.Add(menu.Item1)
                Else
                    ' The parent is looked up in the whole flat list, so a child listed before its
                    ' parent still attaches, and nesting works at any depth. A parent id missing
                    ' from the model's menus makes First throw; the catch below logs it and
                    ' returns Nothing.
                    menus.First(Function(m) m.Item1.IdMenuParameter = menu.Item2.Value).Item1.SubMenus.Add(menu.Item1)
                End If
            Next
            Return tree
        Catch ex As Exception
            logError(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The id of the model whose numeric code the device answered with, or Nothing when no model has it.
    ''' </summary>
    Public Shared Function selectIdModelloByCodice(codiceNumerico As Long) As Long?
        ' selectValue gives Nothing both when no model has the code and when the query fails.
        Dim id = selectValue("SELECT IdModello FROM Models WHERE CodiceNumerico = $codice", {"$codice", codiceNumerico})
        If id Is Nothing Then Return Nothing
        Return CLng(id)
    End Function

    ''' <summary>
    ''' The enums are stored as integers and cast back. PortName and IpAddress may be NULL; either
    ''' becomes Nothing.
    ''' </summary>
    Private Shared Function readChannel(reader As SqliteDataReader) As Channel
        Return New Channel With {
            .IdCanale = CLng(reader("IdCanale")),
            .Descrizione = CStr(reader("Descrizione")),
            .Tipo = CType(CInt(reader("Tipo")), Channel.CHANNEL_TYPE),
            .PortName = If(IsDBNull(reader("PortName")), Nothing, CStr(reader("PortName"))),
            .BaudRate = CInt(reader("BaudRate")),
            .Parity = CType(CInt(reader("Parity")), System.IO.Ports.Parity),
            .DataBits = CInt(reader("DataBits")),
            .StopBits = CType(CInt(reader("StopBits")), System.IO.Ports.StopBits),
            .IpAddress = If(IsDBNull(reader("IpAddress")), Nothing, CStr(reader("IpAddress"))),
            .Port = CInt(reader("Port")),
            .SlaveAddress = CByte(reader("SlaveAddress")),
            .TimeoutMs = CInt(reader("TimeoutMs"))}
    End Function

    Public Shared Function selectCanaleByIdCanale(idCanale As Long) As Channel
        ' Returns the single channel with this id, or Nothing when none exists or the query fails.
        Return selectList(New List(Of Channel), "SELECT * FROM Channels WHERE IdCanale = $id", AddressOf readChannel, {"$id", idCanale})?.FirstOrDefault()
    End Function

    Public Shared Function selectCanali() As ObservableCollection(Of Channel)
        Return selectList(New ObservableCollection(Of Channel), "SELECT * FROM Channels ORDER BY Descrizione", AddressOf readChannel, {})
    End Function

    ''' <summary>
    ''' Inserts the channel when its IdCanale is 0 (and sets the new id), else updates it.
    ''' </summary>
    Public Shared Sub saveCanale(channel As Channel)
        Try
            ' The same pairs serve both statements. $id is referenced only by the UPDATE, and
            ' SlaveAddress is bound as an Integer.
            Dim values As Object() = {"$descrizione", channel.Descrizione, "$tipo", CInt(channel.Tipo), "$portName", channel.PortName, "$baudRate", channel.BaudRate,
                "$parity", CInt(channel.Parity), "$dataBits", channel.DataBits, "$stopBits", CInt(channel.StopBits), "$ipAddress", channel.IpAddress,
                "$port", channel.Port, "$slaveAddress", CInt(channel.SlaveAddress), "$timeoutMs", channel.TimeoutMs, "$id", channel.IdCanale}
            ' A 0 IdCanale inserts and reads the new id back from the same command; otherwise the
            ' row is updated.
            Using connection = openConnection()
                If channel.IdCanale = 0 Then
                    Using command = createCommand(connection, "INSERT INTO Channels (Descrizione, Tipo, PortName, BaudRate, Parity, DataBits, StopBits, IpAddress, Port, SlaveAddress, TimeoutMs) " &
                                                  "VALUES ($descrizione, $tipo, $portName, $baudRate, $parity, $dataBits, $stopBits, $ipAddress, $port, $slaveAddress, $timeoutMs); SELECT last_insert_rowid();", values)
                        channel.IdCanale = CLng(command.ExecuteScalar())
                    End Using
                Else
                    Using command = createCommand(connection, "UPDATE Channels SET Descrizione = $descrizione, Tipo = $tipo, PortName = $portName, BaudRate = $baudRate, Parity = $parity, DataBits = $dataBits, " &
                                                  "StopBits = $stopBits, IpAddress = $ipAddress, Port = $port, SlaveAddress = $slaveAddress, TimeoutMs = $timeoutMs WHERE IdCanale = $id", values)
                        command.ExecuteNonQuery()
                    End Using
                End If
            End Using
        Catch ex As Exception
            ' The error is logged and then rethrown, so the caller can report that the channel was
            ' not saved.
            logError(ex)
            Throw
        End Try
    End Sub
End Class
