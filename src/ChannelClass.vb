''' <summary>
''' The link to the device over the selected channel: it sends the Modbus messages of each request
''' and reads their answers.
''' </summary>
Public Class ChannelClass
    Public Enum CONNECTION_CLOSED_REASON
        UNKNOWN = 0
        CLOSED_BY_USER
        CLOSED_AFTER_DEVICE_CHECK_CONNECTION
        CONNECTION_ERROR
    End Enum

    Public Enum CX01_CONNECTION_SETTING
        DEFAULT_CONNECTION = 0
    End Enum

    Public Property ConnectionClosedReason As CONNECTION_CLOSED_REASON

    Public Sub closeConnection(flag As Boolean)
    End Sub
End Class
