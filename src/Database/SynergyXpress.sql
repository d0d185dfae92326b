-- SynergyXpress database: schema and sample data.
-- The program creates its SQLite file from this script when the file is missing (Model.createDatabase).
-- Texts that depend on the culture live in a *Descriptions table (or a Culture column) keyed by the
-- culture name (Cultures.Culture); en-US is the fallback culture.
-- Register formats (Formato): 0 = UINT16, 1 = INT16, 2 = UINT32, 3 = INT32 (ModbusProtocol.Constants.DATA_FORMAT).
-- A scale factor (Scala) divides the raw number read from the device.
-- Password levels (LivelloPsw): 0 = everyone, 1 = user password, 2 = advanced password.

-- Cultures and the program's texts
CREATE TABLE Cultures (
    Culture TEXT PRIMARY KEY,
    Descrizione TEXT NOT NULL
);

-- The text of a resource id (a number as text, e.g. '951') in a culture
CREATE TABLE Resources (
    IdResource TEXT NOT NULL,
    Culture TEXT NOT NULL REFERENCES Cultures(Culture),
    Testo TEXT NOT NULL,
    PRIMARY KEY (IdResource, Culture)
);

-- Channels and devices
-- Tipo: 0 = serial (Modbus RTU), 1 = TCP (Modbus TCP), 2 = USB HID adapter (RTU frames in HID reports)
-- Parity and StopBits hold the values of System.IO.Ports.Parity / StopBits.
CREATE TABLE Channels (
    IdCanale INTEGER PRIMARY KEY AUTOINCREMENT,
    Descrizione TEXT NOT NULL,
    Tipo INTEGER NOT NULL,
    PortName TEXT,
    BaudRate INTEGER NOT NULL DEFAULT 19200,
    Parity INTEGER NOT NULL DEFAULT 0,
    DataBits INTEGER NOT NULL DEFAULT 8,
    StopBits INTEGER NOT NULL DEFAULT 1,
    IpAddress TEXT,
    Port INTEGER NOT NULL DEFAULT 502,
    SlaveAddress INTEGER NOT NULL DEFAULT 1,
    TimeoutMs INTEGER NOT NULL DEFAULT 1000
);

-- A device model: CodiceNumerico is the code the device answers at RegisterMap.MODEL_CODE.
-- ParAuthValues: the answers of the write-authorisation register that allow a parameter write, comma-separated.
-- *TableLenCfg / *NameLenCfg: samples per sensor table and characters per sensor label.
CREATE TABLE Models (
    IdModello INTEGER PRIMARY KEY AUTOINCREMENT,
    CodiceModello TEXT NOT NULL,
    CodiceNumerico INTEGER NOT NULL UNIQUE,
    Descrizione TEXT NOT NULL,
    IsPswAvailable INTEGER NOT NULL DEFAULT 0,
    ParAuthValues TEXT NOT NULL DEFAULT '1',
    PressSensorTableLenCfg INTEGER NOT NULL DEFAULT 0,
    PressSensorNameLenCfg INTEGER NOT NULL DEFAULT 0,
    TempSensorTableLenCfg INTEGER NOT NULL DEFAULT 0,
    TempSensorNameLenCfg INTEGER NOT NULL DEFAULT 0,
    FuelSensorTableLenCfg INTEGER NOT NULL DEFAULT 0,
    FuelSensorNameLenCfg INTEGER NOT NULL DEFAULT 0,
    AuxSensorTableLenCfg INTEGER NOT NULL DEFAULT 0,
    AuxSensorNameLenCfg INTEGER NOT NULL DEFAULT 0,
    Aux2SensorTableLenCfg INTEGER NOT NULL DEFAULT 0,
    Aux2SensorNameLenCfg INTEGER NOT NULL DEFAULT 0
);

CREATE TABLE Devices (
    IdDispositivo INTEGER PRIMARY KEY AUTOINCREMENT,
    Descrizione TEXT NOT NULL,
    IdCanale INTEGER NOT NULL REFERENCES Channels(IdCanale),
    IdModello INTEGER NOT NULL DEFAULT 0
);

-- Enumerators: value lists of measures and parameters, and the named lists (Nome) such as
-- 'LogType', 'LogStartType', 'Stato'.
CREATE TABLE Enumerators (
    IdEnumeratore INTEGER PRIMARY KEY AUTOINCREMENT,
    Nome TEXT NOT NULL UNIQUE
);

CREATE TABLE EnumeratorValues (
    IdEnumeratore INTEGER NOT NULL REFERENCES Enumerators(IdEnumeratore),
    Valore INTEGER NOT NULL,
    Culture TEXT NOT NULL REFERENCES Cultures(Culture),
    Descrizione TEXT NOT NULL,
    PRIMARY KEY (IdEnumeratore, Valore, Culture)
);

-- Measures of a model (read with functions 3/4 at Indirizzo, NumeroRegistri registers)
-- TipoIndicatore: E enumerator label, L/B/S/C label, N circular gauge, G half-circular gauge,
-- R horizontal bar, Z gauge with central zero, F capacitive/inductive gauge.
-- FondoScala: full scale of the indicator (NULL: from the unit).
CREATE TABLE Measures (
    IdMisura INTEGER PRIMARY KEY AUTOINCREMENT,
    IdModello INTEGER NOT NULL REFERENCES Models(IdModello),
    Indirizzo INTEGER NOT NULL,
    NumeroRegistri INTEGER NOT NULL DEFAULT 1,
    Formato INTEGER NOT NULL DEFAULT 0,
    Scala REAL NOT NULL DEFAULT 1,
    UM TEXT NOT NULL DEFAULT '',
    Precisione INTEGER NOT NULL DEFAULT 0,
    TipoIndicatore TEXT NOT NULL DEFAULT 'L',
    FondoScala INTEGER,
    IndicatoreDefault TEXT,
    IdEnumeratore INTEGER REFERENCES Enumerators(IdEnumeratore)
);

CREATE TABLE MeasureDescriptions (
    IdMisura INTEGER NOT NULL REFERENCES Measures(IdMisura),
    Culture TEXT NOT NULL REFERENCES Cultures(Culture),
    Descrizione TEXT NOT NULL,
    DescrizioneBreve TEXT NOT NULL,
    PRIMARY KEY (IdMisura, Culture)
);

-- Menus of the measure page. Ids below 1000 list their measures in MeasureMenuItems; ids of 1000
-- and above are pages of indicators (IdMenuPagina = IndicatorPages.IdPagina).
CREATE TABLE MeasureMenus (
    IdMenuMeasure INTEGER PRIMARY KEY,
    IdModello INTEGER NOT NULL REFERENCES Models(IdModello),
    IdMenuPagina INTEGER NOT NULL DEFAULT 0,
    Ordine INTEGER NOT NULL DEFAULT 0,
    LivelloPsw INTEGER NOT NULL DEFAULT 0
);

CREATE TABLE MeasureMenuDescriptions (
    IdMenuMeasure INTEGER NOT NULL REFERENCES MeasureMenus(IdMenuMeasure),
    Culture TEXT NOT NULL REFERENCES Cultures(Culture),
    Descrizione TEXT NOT NULL,
    PRIMARY KEY (IdMenuMeasure, Culture)
);

CREATE TABLE MeasureMenuItems (
    IdMenuMeasure INTEGER NOT NULL REFERENCES MeasureMenus(IdMenuMeasure),
    IdMisura INTEGER NOT NULL REFERENCES Measures(IdMisura),
    Ordine INTEGER NOT NULL DEFAULT 0,
    NuovaRiga INTEGER NOT NULL DEFAULT 0,
    PRIMARY KEY (IdMenuMeasure, IdMisura)
);

-- The measures of a page of indicators with their indicator type, order and new line
CREATE TABLE IndicatorPages (
    IdPagina INTEGER NOT NULL,
    IdMisura INTEGER NOT NULL REFERENCES Measures(IdMisura),
    TipoIndicatore TEXT NOT NULL DEFAULT 'L',
    Ordine INTEGER NOT NULL DEFAULT 0,
    NuovaRiga INTEGER NOT NULL DEFAULT 0,
    PRIMARY KEY (IdPagina, IdMisura)
);

-- Parameter menus (a tree: IdMenuPadre NULL at the top) and their parameters
CREATE TABLE ParameterMenus (
    IdMenuParametro INTEGER PRIMARY KEY,
    IdModello INTEGER NOT NULL REFERENCES Models(IdModello),
    IdMenuPadre INTEGER REFERENCES ParameterMenus(IdMenuParametro),
    Ordine INTEGER NOT NULL DEFAULT 0
);

CREATE TABLE ParameterMenuDescriptions (
    IdMenuParametro INTEGER NOT NULL REFERENCES ParameterMenus(IdMenuParametro),
    Culture TEXT NOT NULL REFERENCES Cultures(Culture),
    Descrizione TEXT NOT NULL,
    PRIMARY KEY (IdMenuParametro, Culture)
);

-- Tipo: NUM number, ENUM enumerator (IdEnumeratore), STR text, IP address, CKB check box, COS cos phi
CREATE TABLE Parameters (
    IdParametro INTEGER PRIMARY KEY AUTOINCREMENT,
    IdMenuParametro INTEGER NOT NULL REFERENCES ParameterMenus(IdMenuParametro),
    Indirizzo INTEGER NOT NULL,
    NumeroRegistri INTEGER NOT NULL DEFAULT 1,
    Formato INTEGER NOT NULL DEFAULT 0,
    Scala REAL NOT NULL DEFAULT 1,
    UM TEXT NOT NULL DEFAULT '',
    Precisione INTEGER NOT NULL DEFAULT 0,
    Tipo TEXT NOT NULL DEFAULT 'NUM',
    ValoreMin REAL,
    ValoreMax REAL,
    IdEnumeratore INTEGER REFERENCES Enumerators(IdEnumeratore),
    Ordine INTEGER NOT NULL DEFAULT 0,
    LivelloPsw INTEGER NOT NULL DEFAULT 0
);

CREATE TABLE ParameterDescriptions (
    IdParametro INTEGER NOT NULL REFERENCES Parameters(IdParametro),
    Culture TEXT NOT NULL REFERENCES Cultures(Culture),
    Descrizione TEXT NOT NULL,
    PRIMARY KEY (IdParametro, Culture)
);

-- Measures of the offline log: IdElenco is the list id the device reports for a log slot.
-- IndiceMisura orders the columns (1 = the timestamp); Lunghezza is the register count.
CREATE TABLE OfflineMeasures (
    IdMisuraOffline INTEGER PRIMARY KEY AUTOINCREMENT,
    IdModello INTEGER NOT NULL REFERENCES Models(IdModello),
    IdElenco INTEGER NOT NULL,
    IdMisura INTEGER,
    IndiceMisura INTEGER NOT NULL,
    Lunghezza INTEGER NOT NULL DEFAULT 2,
    Formato INTEGER NOT NULL DEFAULT 2,
    Mask TEXT NOT NULL DEFAULT '',
    Scala REAL NOT NULL DEFAULT 1,
    Precisione INTEGER,
    IdEnumeratore INTEGER REFERENCES Enumerators(IdEnumeratore),
    UNIQUE (IdModello, IdElenco)
);

CREATE TABLE OfflineMeasureDescriptions (
    IdMisuraOffline INTEGER NOT NULL REFERENCES OfflineMeasures(IdMisuraOffline),
    Culture TEXT NOT NULL REFERENCES Cultures(Culture),
    Descrizione TEXT NOT NULL,
    PRIMARY KEY (IdMisuraOffline, Culture)
);

-- Commands of a model: Codice is the value written to the command register
CREATE TABLE Commands (
    IdComando INTEGER PRIMARY KEY AUTOINCREMENT,
    IdModello INTEGER NOT NULL REFERENCES Models(IdModello),
    Codice INTEGER NOT NULL,
    RebootRequest INTEGER NOT NULL DEFAULT 0,
    Ordine INTEGER NOT NULL DEFAULT 0
);

CREATE TABLE CommandDescriptions (
    IdComando INTEGER NOT NULL REFERENCES Commands(IdComando),
    Culture TEXT NOT NULL REFERENCES Cultures(Culture),
    Descrizione TEXT NOT NULL,
    PRIMARY KEY (IdComando, Culture)
);

-- Charts (trends) of a device and the measures they plot
CREATE TABLE Charts (
    IdChart INTEGER PRIMARY KEY AUTOINCREMENT,
    IdDispositivo INTEGER NOT NULL REFERENCES Devices(IdDispositivo),
    Descrizione TEXT NOT NULL
);

CREATE TABLE ChartMeasures (
    IdChart INTEGER NOT NULL REFERENCES Charts(IdChart),
    IdMisura INTEGER NOT NULL REFERENCES Measures(IdMisura),
    Ordine INTEGER NOT NULL DEFAULT 0,
    PRIMARY KEY (IdChart, IdMisura)
);

-- Texts of the device's event codes and alarm bits
CREATE TABLE EventTexts (
    IdModello INTEGER NOT NULL REFERENCES Models(IdModello),
    Codice INTEGER NOT NULL,
    Culture TEXT NOT NULL REFERENCES Cultures(Culture),
    Descrizione TEXT NOT NULL,
    PRIMARY KEY (IdModello, Codice, Culture)
);

CREATE TABLE AlarmTexts (
    IdModello INTEGER NOT NULL REFERENCES Models(IdModello),
    Bit INTEGER NOT NULL,
    Culture TEXT NOT NULL REFERENCES Cultures(Culture),
    Descrizione TEXT NOT NULL,
    PRIMARY KEY (IdModello, Bit, Culture)
);

-- Sample data ---------------------------------------------------------------------------------

INSERT INTO Cultures (Culture, Descrizione) VALUES ('en-US', 'English'), ('it-IT', 'Italiano');

INSERT INTO Resources (IdResource, Culture, Testo) VALUES
    ('243', 'en-US', 'Date and time'),
    ('243', 'it-IT', 'Data e ora'),
    ('951', 'en-US', 'Setting written'),
    ('951', 'it-IT', 'Impostazione scritta'),
    ('952', 'en-US', 'Setting not written'),
    ('952', 'it-IT', 'Impostazione non scritta'),
    ('973', 'en-US', 'Memory full in'),
    ('973', 'it-IT', 'Memoria piena tra'),
    ('992', 'en-US', 'Password check failed: log in again before writing'),
    ('992', 'it-IT', 'Verifica password non riuscita: ripetere l''accesso prima di scrivere'),
    ('1089', 'en-US', 'hours'),
    ('1089', 'it-IT', 'ore'),
    ('1090', 'en-US', 'minutes'),
    ('1090', 'it-IT', 'minuti'),
    ('1091', 'en-US', 'seconds'),
    ('1091', 'it-IT', 'secondi'),
    ('20043', 'en-US', 'Parameters reset to their default values'),
    ('20043', 'it-IT', 'Parametri riportati ai valori predefiniti'),
    ('20044', 'en-US', 'Reset to default values failed'),
    ('20044', 'it-IT', 'Ripristino dei valori predefiniti non riuscito'),
    ('20092', 'en-US', 'Log records out of time order were not loaded; the last record loaded is of {0}'),
    ('20092', 'it-IT', 'Record del log fuori ordine temporale non caricati; l''ultimo record caricato è del {0}'),
    ('20109', 'en-US', 'The device does not allow writing parameters now'),
    ('20109', 'it-IT', 'Il dispositivo non consente ora la scrittura dei parametri'),
    ('Connected', 'en-US', 'Connected'),
    ('Connected', 'it-IT', 'Connesso'),
    ('Disconnected', 'en-US', 'Disconnected'),
    ('Disconnected', 'it-IT', 'Disconnesso');

INSERT INTO Channels (IdCanale, Descrizione, Tipo, PortName, IpAddress, Port, SlaveAddress, TimeoutMs)
    VALUES (1, 'Device stand-in (TCP)', 1, NULL, '127.0.0.1', 5020, 1, 1000);

INSERT INTO Models (IdModello, CodiceModello, CodiceNumerico, Descrizione, IsPswAvailable, ParAuthValues,
    PressSensorTableLenCfg, PressSensorNameLenCfg, TempSensorTableLenCfg, TempSensorNameLenCfg,
    FuelSensorTableLenCfg, FuelSensorNameLenCfg, AuxSensorTableLenCfg, AuxSensorNameLenCfg,
    Aux2SensorTableLenCfg, Aux2SensorNameLenCfg)
    VALUES (1, 'SX100', 1001, 'SX100 controller', 1, '1', 32, 8, 32, 8, 32, 8, 32, 8, 32, 8);

INSERT INTO Devices (IdDispositivo, Descrizione, IdCanale, IdModello) VALUES (1, 'SX100 stand-in', 1, 1);

INSERT INTO Enumerators (IdEnumeratore, Nome) VALUES (1, 'LogType'), (2, 'LogStartType'), (3, 'Stato');

INSERT INTO EnumeratorValues (IdEnumeratore, Valore, Culture, Descrizione) VALUES
    (1, 0, 'en-US', 'Stop when full'),
    (1, 0, 'it-IT', 'Arresto a memoria piena'),
    (1, 1, 'en-US', 'Circular'),
    (1, 1, 'it-IT', 'Circolare'),
    (2, 0, 'en-US', 'Manual'),
    (2, 0, 'it-IT', 'Manuale'),
    (2, 1, 'en-US', 'At power on'),
    (2, 1, 'it-IT', 'All''accensione'),
    (3, 0, 'en-US', 'Disabled'),
    (3, 0, 'it-IT', 'Disabilitato'),
    (3, 1, 'en-US', 'Enabled'),
    (3, 1, 'it-IT', 'Abilitato');

-- A small parameter menu tree of the model
INSERT INTO ParameterMenus (IdMenuParametro, IdModello, IdMenuPadre, Ordine) VALUES
    (1, 1, NULL, 1),
    (2, 1, 1, 1),
    (3, 1, 1, 2);

INSERT INTO ParameterMenuDescriptions (IdMenuParametro, Culture, Descrizione) VALUES
    (1, 'en-US', 'Settings'),
    (1, 'it-IT', 'Impostazioni'),
    (2, 'en-US', 'Plant'),
    (2, 'it-IT', 'Impianto'),
    (3, 'en-US', 'Communication'),
    (3, 'it-IT', 'Comunicazione');

-- One measure of the model, a page of indicators showing it and the offline log's first two slots
INSERT INTO Measures (IdMisura, IdModello, Indirizzo, NumeroRegistri, Formato, Scala, UM, Precisione, TipoIndicatore, FondoScala)
    VALUES (1, 1, 100, 1, 0, 10, 'V', 1, 'N', 500);

INSERT INTO MeasureDescriptions (IdMisura, Culture, Descrizione, DescrizioneBreve) VALUES
    (1, 'en-US', 'Voltage L1-N', 'V L1'),
    (1, 'it-IT', 'Tensione L1-N', 'V L1');

INSERT INTO MeasureMenus (IdMenuMeasure, IdModello, IdMenuPagina, Ordine, LivelloPsw) VALUES (1000, 1, 1000, 1, 0);

INSERT INTO MeasureMenuDescriptions (IdMenuMeasure, Culture, Descrizione) VALUES
    (1000, 'en-US', 'Overview'),
    (1000, 'it-IT', 'Panoramica');

INSERT INTO IndicatorPages (IdPagina, IdMisura, TipoIndicatore, Ordine, NuovaRiga) VALUES (1000, 1, 'G', 1, 0);

INSERT INTO OfflineMeasures (IdMisuraOffline, IdModello, IdElenco, IdMisura, IndiceMisura, Lunghezza, Formato, Scala, Precisione)
    VALUES (1, 1, 1, NULL, 1, 2, 2, 1, NULL),
           (2, 1, 2, 1, 2, 2, 0, 10, 1);

INSERT INTO OfflineMeasureDescriptions (IdMisuraOffline, Culture, Descrizione) VALUES
    (1, 'en-US', 'Date and time'),
    (1, 'it-IT', 'Data e ora'),
    (2, 'en-US', 'Voltage L1-N'),
    (2, 'it-IT', 'Tensione L1-N');

-- Events: texts of model 1's event codes and alarm bits
INSERT INTO EventTexts (IdModello, Codice, Culture, Descrizione) VALUES
    (1, 1, 'en-US', 'Power on'),
    (1, 1, 'it-IT', 'Accensione'),
    (1, 2, 'en-US', 'Power off'),
    (1, 2, 'it-IT', 'Spegnimento'),
    (1, 3, 'en-US', 'Parameters changed'),
    (1, 3, 'it-IT', 'Parametri modificati'),
    (1, 4, 'en-US', 'Alarm raised'),
    (1, 4, 'it-IT', 'Allarme attivato'),
    (1, 5, 'en-US', 'Alarm reset'),
    (1, 5, 'it-IT', 'Allarme ripristinato'),
    (1, 6, 'en-US', 'Clock set'),
    (1, 6, 'it-IT', 'Orologio impostato');

INSERT INTO AlarmTexts (IdModello, Bit, Culture, Descrizione) VALUES
    (1, 0, 'en-US', 'Overvoltage'),
    (1, 0, 'it-IT', 'Sovratensione'),
    (1, 1, 'en-US', 'Undervoltage'),
    (1, 1, 'it-IT', 'Sottotensione'),
    (1, 2, 'en-US', 'Overcurrent'),
    (1, 2, 'it-IT', 'Sovracorrente'),
    (1, 3, 'en-US', 'Overtemperature'),
    (1, 3, 'it-IT', 'Sovratemperatura'),
    (1, 16, 'en-US', 'Low fuel level'),
    (1, 16, 'it-IT', 'Livello carburante basso'),
    (1, 17, 'en-US', 'Low oil pressure'),
    (1, 17, 'it-IT', 'Bassa pressione olio'),
    (1, 31, 'en-US', 'Emergency stop'),
    (1, 31, 'it-IT', 'Arresto di emergenza');

-- Measures: the model's measures (registers 100-106), two measure menus (the second from the user
-- password level), the page of indicators 1000 showing them all, a chart of the device.
-- Power factor (UINT32): bit 31 the sign, bit 30 0 = inductive, bits 0-29 the value x 1000.
INSERT INTO Enumerators (IdEnumeratore, Nome) VALUES (10, 'RunState');
INSERT INTO EnumeratorValues (IdEnumeratore, Valore, Culture, Descrizione) VALUES
    (10, 0, 'en-US', 'Stopped'), (10, 0, 'it-IT', 'Fermo'), (10, 1, 'en-US', 'Running'), (10, 1, 'it-IT', 'In marcia');
INSERT INTO Measures (IdMisura, IdModello, Indirizzo, NumeroRegistri, Formato, Scala, UM, Precisione, TipoIndicatore, FondoScala, IdEnumeratore) VALUES
    (100, 1, 101, 1, 0, 10, 'V', 1, 'G', 500, NULL),
    (101, 1, 102, 1, 0, 10, 'A', 1, 'R', NULL, NULL),
    (102, 1, 103, 1, 0, 100, 'Hz', 2, 'L', NULL, NULL),
    (103, 1, 104, 2, 2, 1000, '', 2, 'F', NULL, NULL),
    (104, 1, 106, 1, 0, 1, '', 0, 'E', NULL, 10);
INSERT INTO MeasureDescriptions (IdMisura, Culture, Descrizione, DescrizioneBreve) VALUES
    (100, 'en-US', 'Voltage L2-N', 'V L2'), (100, 'it-IT', 'Tensione L2-N', 'V L2'),
    (101, 'en-US', 'Current L1', 'I L1'), (101, 'it-IT', 'Corrente L1', 'I L1'),
    (102, 'en-US', 'Frequency', 'Freq'), (102, 'it-IT', 'Frequenza', 'Freq'),
    (103, 'en-US', 'Power factor', 'PF'), (103, 'it-IT', 'Fattore di potenza', 'FP'),
    (104, 'en-US', 'Run state', 'State'), (104, 'it-IT', 'Stato di marcia', 'Stato');
INSERT INTO MeasureMenus (IdMenuMeasure, IdModello, IdMenuPagina, Ordine, LivelloPsw) VALUES (1, 1, 0, 2, 0), (2, 1, 0, 3, 1);
INSERT INTO MeasureMenuDescriptions (IdMenuMeasure, Culture, Descrizione) VALUES
    (1, 'en-US', 'Voltages'), (1, 'it-IT', 'Tensioni'), (2, 'en-US', 'Power'), (2, 'it-IT', 'Potenza');
INSERT INTO MeasureMenuItems (IdMenuMeasure, IdMisura, Ordine, NuovaRiga) VALUES
    (1, 1, 1, 0), (1, 100, 2, 0), (2, 101, 1, 0), (2, 103, 2, 0), (2, 102, 3, 1), (2, 104, 4, 0);
INSERT INTO IndicatorPages (IdPagina, IdMisura, TipoIndicatore, Ordine, NuovaRiga) VALUES
    (1000, 100, 'G', 2, 0), (1000, 101, 'N', 3, 1), (1000, 103, 'F', 4, 0), (1000, 102, 'L', 5, 1), (1000, 104, 'E', 6, 0);
INSERT INTO Charts (IdChart, IdDispositivo, Descrizione) VALUES (1, 1, 'Voltage and current');
INSERT INTO ChartMeasures (IdChart, IdMisura, Ordine) VALUES (1, 1, 1), (1, 101, 2);
INSERT INTO Resources (IdResource, Culture, Testo) VALUES ('Chart.Saved', 'en-US', 'Chart saved'), ('Chart.Saved', 'it-IT', 'Grafico salvato');

-- Offline log: the measures the stand-in logs (list ids 3-5), the sampling intervals (s)
INSERT INTO OfflineMeasures (IdMisuraOffline, IdModello, IdElenco, IdMisura, IndiceMisura, Lunghezza, Formato, Scala, Precisione)
    VALUES (30, 1, 3, NULL, 3, 2, 2, 100, 2), (31, 1, 4, NULL, 4, 2, 3, 10, 1), (32, 1, 5, NULL, 5, 2, 2, 100, 2);

INSERT INTO OfflineMeasureDescriptions (IdMisuraOffline, Culture, Descrizione) VALUES
    (30, 'en-US', 'Current L1'), (30, 'it-IT', 'Corrente L1'), (31, 'en-US', 'Active power'), (31, 'it-IT', 'Potenza attiva'),
    (32, 'en-US', 'Frequency'), (32, 'it-IT', 'Frequenza');

INSERT INTO Enumerators (IdEnumeratore, Nome) VALUES (30, 'SamplingInterval');

INSERT INTO EnumeratorValues (IdEnumeratore, Valore, Culture, Descrizione) VALUES
    (30, 10, 'en-US', '10 s'), (30, 60, 'en-US', '1 min'), (30, 300, 'en-US', '5 min'), (30, 900, 'en-US', '15 min'), (30, 3600, 'en-US', '1 h');

-- Parameters: of menus 2 and 3 (Tipo PSW: a password), commands
INSERT INTO Enumerators (IdEnumeratore, Nome) VALUES (20, 'NominalFrequency');
INSERT INTO EnumeratorValues (IdEnumeratore, Valore, Culture, Descrizione) VALUES (20, 0, 'en-US', '50 Hz'), (20, 1, 'en-US', '60 Hz');

INSERT INTO Parameters (IdParametro, IdMenuParametro, Indirizzo, NumeroRegistri, Formato, Scala, UM, Precisione, Tipo, ValoreMin, ValoreMax, IdEnumeratore, Ordine, LivelloPsw) VALUES
    (20, 2, 1000, 1, 0, 10, 'V', 1, 'NUM', 100, 500, NULL, 1, 1),
    (21, 2, 1001, 1, 1, 10, 'V', 1, 'NUM', -50, 50, NULL, 2, 1),
    (22, 2, 1002, 2, 2, 1, 'kWh', 0, 'NUM', 0, 999999, NULL, 3, 1),
    (23, 2, 1004, 1, 0, 1, '', 0, 'ENUM', 0, 1, 20, 4, 1),
    (24, 3, 1010, 1, 0, 1, '', 0, 'NUM', 1, 247, NULL, 1, 0),
    (25, 3, 1900, 1, 0, 1, '', 0, 'ENUM', 0, 1, 3, 2, 2),
    (26, 3, 1901, 1, 0, 1, '', 0, 'PSW', 0, 9999, NULL, 3, 2),
    (27, 3, 1902, 1, 0, 1, '', 0, 'PSW', 0, 9999, NULL, 4, 2);
INSERT INTO ParameterDescriptions (IdParametro, Culture, Descrizione) VALUES (20, 'en-US', 'Nominal voltage'), (21, 'en-US', 'Voltage offset'),
    (22, 'en-US', 'Energy counter preset'), (23, 'en-US', 'Nominal frequency'), (24, 'en-US', 'Modbus address'),
    (25, 'en-US', 'Passwords enabled'), (26, 'en-US', 'User password'), (27, 'en-US', 'Advanced password');

INSERT INTO Commands (IdComando, IdModello, Codice, RebootRequest, Ordine) VALUES (20, 1, 329, 1, 1), (21, 1, 100, 0, 2);
INSERT INTO CommandDescriptions (IdComando, Culture, Descrizione) VALUES (20, 'en-US', 'Setup to default'), (21, 'en-US', 'Reset energy counters');
