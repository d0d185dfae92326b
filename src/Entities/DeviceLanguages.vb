Imports System.Collections.ObjectModel

''' <summary>
''' The cultures of the database.
''' </summary>
Public Class DeviceLanguages
    Inherits ObservableCollection(Of DeviceLanguage)
End Class
