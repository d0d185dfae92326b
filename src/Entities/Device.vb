Imports System.ComponentModel

''' <summary>
''' A device of the database: its channel, its model and what the program learns of it on the link.
''' </summary>
Public Class Device
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Only the setters of NumeroSeriale, IsChannelOpen and IsDeviceRecognized raise this. The
    ''' other properties are auto-properties, so views bound to them are not told when they change.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ' Set on the link (connect, disconnect, manageModelRead): these notify the views.
    Private _numeroSeriale As Long = -1
    Private _isChannelOpen As Boolean
    Private _isDeviceRecognized As Boolean

    Public Property IdDispositivo As Long
    Public Property IdModello As Long
    Public Property IdCanale As Long
    Public Property Descrizione As String
    Public Property CodiceModello As String
    Public Property NumeroRevisione As Long = -1
    ''' <summary>
    ''' Like NumeroRevisione, this reads -1 until something sets it, because the backing field
    ''' starts at -1.
    ''' </summary>
    Public Property NumeroSeriale As Long
        Get
            Return _numeroSeriale
        End Get
        Set(value As Long)
            _numeroSeriale = value
            ' The name passed must match the property name exactly, or bound views ignore the
            ' event; renaming the property means changing this string too. It is raised on every
            ' set, even when the value is unchanged.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("NumeroSeriale"))
        End Set
    End Property
    Public Property IsChannelOpen As Boolean
        Get
            Return _isChannelOpen
        End Get
        Set(value As Boolean)
            _isChannelOpen = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsChannelOpen"))
        End Set
    End Property
    Public Property IsDeviceRecognized As Boolean
        Get
            Return _isDeviceRecognized
        End Get
        Set(value As Boolean)
            _isDeviceRecognized = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsDeviceRecognized"))
        End Set
    End Property
    Public Property IsResetDeviceModel As Boolean
    Public Property IsPswAvailable As Boolean
    Public Property IsPswUserAuthenticated As Boolean
    Public Property IsPswAdvAuthenticated As Boolean
    Public Property IsPswReadingFromDeviceComplete As Boolean
    Public Property PswEnValue As Integer
    Public Property PswUserValue As String
    Public Property PswAdvValue As String
    ''' <summary>
    ''' This starts as an empty list rather than Nothing, so callers can add to it at once.
    ''' </summary>
    Public Property ListParAuthValues As New List(Of String)
    ''' <summary>
    ''' The *TableLenCfg values size the sensor tables: Sensors.New passes them to newSensor, which
    ''' makes rows of that length. For example, 10 gives rows with indices 0 to 9 and NumSamples 9,
    ''' and 0 gives empty rows and NumSamples -1.
    ''' </summary>
    Public Property PressSensorTableLenCfg As Integer
    Public Property PressSensorNameLenCfg As Integer
    Public Property TempSensorTableLenCfg As Integer
    Public Property TempSensorNameLenCfg As Integer
    Public Property FuelSensorTableLenCfg As Integer
    Public Property FuelSensorNameLenCfg As Integer
    Public Property AuxSensorTableLenCfg As Integer
    Public Property AuxSensorNameLenCfg As Integer
    Public Property Aux2SensorTableLenCfg As Integer
    Public Property Aux2SensorNameLenCfg As Integer
End Class
