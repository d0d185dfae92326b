' Declares two Long-based enumerations nested in the partial BaseViewModel class, giving named
' values for a device-check status and a setup-to-default command identifier.
Option Explicit On

Imports System
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Globalization.CultureInfo
Imports System.Globalization.DateTimeFormatInfo
Imports System.Globalization.NumberFormatInfo
Imports System.Windows
Imports System.Windows.Controls
Imports Common
Imports Common.Test.continuita
Imports Common.Test.continuita.prova
Imports Common.Test.payload.configurazione
Imports Common.Xml
Imports ModbusProtocol
Imports ModbusProtocol.ModbusMessage
Imports ModbusProtocol.ModbusManager
Imports log4net
Imports Microsoft.Win32
Imports System.Runtime.Serialization.Formatters.Binary
Imports Common.binary
Imports Common.variables.request
Imports SynergyXpress.BaseViewModel
Imports System.Windows.Interop

Partial Public Class BaseViewModel
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' A field of this type defaults to zero, so it reads as CHECK_DEVICE_START until it is set.
    ''' </summary>
    Public Enum CHECK_DEVICE_STATUS As Long
        CHECK_DEVICE_START = 0
        CHECK_DEVICE_COMPLETE = 1
    End Enum

    Public Enum ID_COMANDO_SETUP_TO_DEFAULT As Long
        ''' <summary>
        ''' Converting this member to Long yields 329.
        ''' </summary>
        SETUP_DEFAULT_329 = 329
    End Enum
End Class
