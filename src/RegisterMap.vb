''' <summary>
''' The device's register map: the addresses that ChannelClass reads and writes. The device
''' stand-in's data file (stubs/DeviceStandIn/device.txt) follows it. Every register answers both
''' read functions (3 and 4).
''' Blocks: 0-99 identification and status; 100-999 measures (addresses in the database);
''' 1000-1999 parameters (addresses in the database), passwords, write authorisation, commands;
''' 2000-6999 project files and clock; 7000-9999 offline log and waveforms; 10000-10999 events and alarms.
''' </summary>
Public Module RegisterMap
    ''' <summary>Model code of the device (Models.CodiceNumerico in the database).</summary>
    Public Const MODEL_CODE As Integer = 0
    ''' <summary>Serial number, 2 registers (UINT32).</summary>
    Public Const SERIAL_NUMBER As Integer = 1
    ''' <summary>Status: 1 = running, 0 = stopped or in alarm.</summary>
    Public Const STATUS As Integer = 10
    ''' <summary>Passwords enabled (1), user and advanced passwords: parameters too.</summary>
    Public Const PSW_ENABLE As Integer = 1900
    Public Const PSW_USER As Integer = 1901
    Public Const PSW_ADVANCED As Integer = 1902
    ''' <summary>Write authorisation (Models.ParAuthValues).</summary>
    Public Const PAR_AUTH As Integer = 1950
    ''' <summary>The command (Codice) to run.</summary>
    Public Const COMMAND As Integer = 1990
    ''' <summary>Count of the event records held.</summary>
    Public Const EVENT_COUNT As Integer = 10000
    ''' <summary>The event records, EVENT_RECORD_LENGTH registers each: the code, then the time in seconds since 1990 (UINT32).</summary>
    Public Const EVENT_RECORDS As Integer = 10001
    Public Const EVENT_RECORD_LENGTH As Integer = 3
    ''' <summary>Alarm bits, ALARM_REGISTERS registers: bit n is bit n Mod 16 of register n \ 16 (set = active).</summary>
    Public Const ALARM_BITS As Integer = 10500
    Public Const ALARM_REGISTERS As Integer = 2

    ' Offline log: list ids (OfflineMeasures.IdElenco, 0 = empty), divisors (0: Scala), type, start
    ' type, daylight saving, clock sync, interval h, m, s, store (1: store and restart), clock.
    Public Const LOG_LIST_IDS As Integer = 7000
    Public Const LOG_FACTORS As Integer = 7010
    Public Const LOG_SLOTS As Integer = 10
    Public Const LOG_TYPE As Integer = 7020
    Public Const LOG_START_TYPE As Integer = 7021
    Public Const LOG_DAYLIGHT_SAVING_TIME As Integer = 7022
    Public Const LOG_SYNC_WITH_CLOCK As Integer = 7023
    Public Const LOG_SAMPLING_INTERVAL As Integer = 7024
    Public Const LOG_CLOCK As Integer = 7028
    ' Records (a ring): count, registers per record, logging (1), oldest, newest, the record the
    ' built-in memory loads before it is read, address of record 0. A record: time, measures
    ' (2 registers each).
    Public Const LOG_RECORD_COUNT As Integer = 7030
    Public Const LOG_RECORD_INDEX As Integer = 7035
    ' Waveforms: address of the first, count, WAVEFORM_SLOTS slots. Each: header (date; 1990 or
    ' earlier: an empty slot), L1, L2, L3: a byte per register.
    Public Const WAVEFORM_BASE_ADDRESS As Integer = 9000
    Public Const WAVEFORM_COUNT As Integer = 9001
    Public Const WAVEFORM_SLOTS As Integer = 4
    Public Const WAVEFORM_HEADER_LENGTH As Integer = 4
    Public Const WAVEFORM_POINTS As Integer = 16
    Public Const WAVEFORM_LENGTH As Integer = WAVEFORM_HEADER_LENGTH + 3 * WAVEFORM_POINTS

    ''' <summary>Project files (see ChannelClass.Project and device.txt).</summary>
    Public Const INFO_TEXT As Integer = 2000
    Public Const LOGO As Integer = 2200
    Public Const SENSOR_TABLES As Integer = 3500
    Public Const SENSOR_LABELS As Integer = 4800
    Public Const THERMAL_PROTECTIONS As Integer = 5000
    ''' <summary>Clock: year, month, day, hour, minute, second; CLOCK_UPDATE = 1: the device takes that time.</summary>
    Public Const CLOCK As Integer = 5300
    Public Const CLOCK_UPDATE As Integer = 5306
End Module
