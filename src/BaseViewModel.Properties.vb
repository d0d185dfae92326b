Imports System.Collections.ObjectModel
Imports System.ComponentModel

Partial Public Class BaseViewModel

    ''' <summary>
    ''' Bindings match on this literal name, so a misspelt name in a setter leaves the view stale
    ''' without any error.
    ''' </summary>
    Protected Sub RaisePropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Every setter here stores the value and always notifies, even when the same instance is set
    ''' again.
    ''' </summary>
    Public Property Parameters As ObservableCollection(Of Parameter)
        Get
            Return _parameters
        End Get
        Set(value As ObservableCollection(Of Parameter))
            _parameters = value
            RaisePropertyChanged("Parameters")
        End Set
    End Property

    ''' <summary>
    ''' Only replacing the table notifies. Removing or adding entries, as readMenuParameter does,
    ''' raises no change.
    ''' </summary>
    Public Property ParametersAll As Hashtable
        Get
            Return _parametersAll
        End Get
        Set(value As Hashtable)
            _parametersAll = value
            RaisePropertyChanged("ParametersAll")
        End Set
    End Property

    Public Property MeasuresOffline As ObservableCollection(Of MeasureOffline)
        Get
            Return _measuresOffline
        End Get
        Set(value As ObservableCollection(Of MeasureOffline))
            _measuresOffline = value
            RaisePropertyChanged("MeasuresOffline")
        End Set
    End Property

    Public Property ThermProtection As Protection
        Get
            Return _thermProtection
        End Get
        Set(value As Protection)
            _thermProtection = value
            RaisePropertyChanged("ThermProtection")
        End Set
    End Property

    Public Property TrendingMeasures As Dictionary(Of Integer, ModbusProtocol.Message)
        Get
            Return _trendingMeasures
        End Get
        Set(value As Dictionary(Of Integer, ModbusProtocol.Message))
            _trendingMeasures = value
            RaisePropertyChanged("TrendingMeasures")
        End Set
    End Property

    Public Property Waveforms As WaveForms
        Get
            Return _waveforms
        End Get
        Set(value As WaveForms)
            _waveforms = value
            RaisePropertyChanged("Waveforms")
        End Set
    End Property

    Public Property Sensors As Sensors
        Get
            Return _sensors
        End Get
        Set(value As Sensors)
            _sensors = value
            RaisePropertyChanged("Sensors")
        End Set
    End Property

    ''' <summary>
    ''' Culture from User feeds the menu and command lookups, but changing User does not reload
    ''' lists that are already open.
    ''' </summary>
    Public Property User As User
        Get
            Return _user
        End Get
        Set(value As User)
            _user = value
            RaisePropertyChanged("User")
        End Set
    End Property
End Class
