' Stand-in for the HidLibrary package (not served here): only the members that the program calls.
Public Class HidDevice
End Class
