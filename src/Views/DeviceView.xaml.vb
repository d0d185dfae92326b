Imports System.Windows.Controls

''' <summary>
''' The Device screen (ViewName "Device"). Only a device chosen in the list sets Device: the list
''' emptied when the screen goes or Devices is replaced writes nothing.
''' </summary>
Class DeviceView
    Private Sub onDeviceSelected(sender As Object, e As SelectionChangedEventArgs)
        Dim device = TryCast(DeviceList.SelectedItem, Device)
        If device IsNot Nothing Then CType(DataContext, BaseViewModel).Device = device
    End Sub
End Class
