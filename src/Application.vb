''' <summary>
''' The program's start.
''' </summary>
Class Application
    Public Shared Property InteractionLayer As InteractionLayer
End Class
