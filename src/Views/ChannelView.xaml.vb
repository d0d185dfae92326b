''' <summary>
''' The Channel screen (ViewName "Channel").
''' </summary>
Class ChannelView
End Class
