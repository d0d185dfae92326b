' Stand-in for the controller device that SynergyXpress configures and monitors over Modbus.
Module Program
    Sub Main(args As String())
    End Sub
End Module
