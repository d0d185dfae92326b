Imports System.Windows.Controls

''' <summary>
''' The Channel screen (ViewName "Channel"). Only a channel chosen in the list sets Channel: the
''' list emptied when the screen goes or Channels is replaced writes nothing.
''' </summary>
Class ChannelView
    Private Sub onChannelSelected(sender As Object, e As SelectionChangedEventArgs)
        Dim channel = TryCast(ChannelList.SelectedItem, Channel)
        If channel IsNot Nothing Then CType(DataContext, BaseViewModel).Channel = channel
    End Sub
End Class
