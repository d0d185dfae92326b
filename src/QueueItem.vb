Imports System.Collections.ObjectModel

''' <summary>
''' A request to the device and, once answered, its answer: the type of job, what it needs to build
''' its Modbus messages, and the messages with their answers.
''' </summary>
Public Class QueueItem
    Public Enum ITEM_TYPE
        UNKNOWN = 0
        MODEL_READ
        READ_STATUS
        KEEP_ALIVE
        PAGE_LOAD_MENU
        TREND_LOAD_MEASURES
        PARAMETER_READ
        PARAMETER_READ_ALL
        PAR_AUTH_READ
        PARAMETER_WRITE
        PARAMETER_WRITE_ALL
        PARAMETER_WRITE_CHECK_PASSWORDS
        PARAMETER_WRITE_ALL_CHECK_PASSWORDS
        PARAMETER_RESET_TO_DEFAULT
        READ_DEVICE_PASSWORDS
        READ_DEVICE_PASSWORDS_FLASHLOADER
        READ_DEVICE_PASSWORDS_PROJECT
        COMMAND_SEND
        INFO_TEXT_READ
        INFO_TEXT_WRITE
        LOGO_READ
        LOGO_WRITE
        SENS_READ
        SENS_WRITE
        THERM_PROT_READ
        THERM_PROT_WRITE
        READ_CLOCK_DEVICE
        SET_CLOCK_DEVICE
        LOG_OFFLINE_READ_CONFIGURATION
        LOG_OFFLINE_SET_CLOCK
        LOG_OFFLINE_SET_TYPE
        LOG_OFFLINE_SET_START_TYPE
        LOG_OFFLINE_SET_DAYLIGHT_SAVING_TIME
        LOG_OFFLINE_SET_SYNC_WITH_CLOCK
        LOG_OFFLINE_WRITE_CONFIGURATION
        LOG_OFFLINE_SETTING_READING
        LOG_OFFLINE_READING
        LOG_OFFLINE_READING_BUILT_IN_MEMORY
        LOG_OFFLINE_READ_WAVEFORM_BASE_ADDRESS
        LOG_OFFLINE_READ_HEADER_DATE_WAVEFORM
        LOG_OFFLINE_READ_WAVEFORM
        EVENT_READ
        ALARM_READ
    End Enum

    Public Enum ACTION_TYPE
        NONE = 0
        DUMMY
        DOWNLOAD_TXT
        DOWNLOAD_XLS
        DOWNLOAD_TXT_XLS
        DOWNLOAD_TXT_PRINTABLE
        PAGE_REFRESH
    End Enum

    Public Sub New(type As ITEM_TYPE)
        _type = type
    End Sub

    Private ReadOnly _type As ITEM_TYPE
    Public ReadOnly Property Type As ITEM_TYPE
        Get
            Return _type
        End Get
    End Property

    Public Property NextItem As ITEM_TYPE
    Public Property ProjectItems As ProjectItems
    Public Property FileName As String
    ''' <summary>For the sensor lengths; the worker sets the current device when 0.</summary>
    Public Property IdDispositivo As Long
    Public Property Messages As New List(Of ModbusProtocol.Message)
    Public Property ActionType As ACTION_TYPE
    Public Property NumMeasures As Integer
    Public Property Index1 As Long
    Public Property Index2 As Long
    Public Property DateFrom As Date?
    Public Property DateTo As Date?
    Public Property TaskPercentage As Integer
    Public Property Measure As Object
    Public Property MeasuresOffline As ObservableCollection(Of MeasureOffline)
    Public Property IdMenuMeasure As Long
    Public Property IdPageIndicators As Long
    ''' <summary>The chart whose measures TREND_LOAD_MEASURES reads.</summary>
    Public Property Chart As Chart
    ''' <summary>The user's culture (set by the worker): the texts of the measures read.</summary>
    Public Property Culture As String
    Public Property ParameterMenuCode As Long = -1
    Public Property Parameters As ObservableCollection(Of Parameter)
    Public Property ParametersAll As Hashtable
    Public Property IsCommandFromMonitoring As Boolean
    Public Property IsSingleMenuParameterSent As Boolean
    Public Property Command As Command
    Public Property ReadStatus As Byte?
    Public Property NumAttemptsRetry As Integer?
    Public Property ComplexMeasure As ComplexMeasure
    Public Property BaseWaveFormAddress As Integer
    Public Property NumWaveFormToRead As Integer
    ''' <summary>The model whose parameters the builders read (set by the worker).</summary>
    Public Property IdModello As Long
End Class
