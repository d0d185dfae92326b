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
End Module
