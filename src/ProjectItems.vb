''' <summary>
''' The chain of a project read or write: the chosen item types in order, and the project file of each.
''' </summary>
Public Class ProjectItems
    Private ReadOnly _items As New List(Of QueueItem.ITEM_TYPE)

    Public Sub New(ParamArray items As QueueItem.ITEM_TYPE())
        _items.AddRange(items)
    End Sub

    ''' <summary>
    ''' The item that follows the given one in the chain, or UNKNOWN after the last.
    ''' </summary>
    Public Function getNextItem(type As QueueItem.ITEM_TYPE) As QueueItem.ITEM_TYPE
        Dim i As Integer = _items.IndexOf(type)
        If i < 0 OrElse i + 1 >= _items.Count Then Return QueueItem.ITEM_TYPE.UNKNOWN
        Return _items(i + 1)
    End Function

    ''' <summary>
    ''' The project file that an item of the chain reads or writes, in the project folder.
    ''' </summary>
    Public Function getFileName(projectFolder As String, type As QueueItem.ITEM_TYPE) As String
        Dim name As String
        Select Case type
            Case QueueItem.ITEM_TYPE.LOGO_READ, QueueItem.ITEM_TYPE.LOGO_WRITE
                name = "Logo.bmp"
            Case QueueItem.ITEM_TYPE.SENS_READ, QueueItem.ITEM_TYPE.SENS_WRITE
                name = "Sensors.sns"
            Case QueueItem.ITEM_TYPE.THERM_PROT_READ, QueueItem.ITEM_TYPE.THERM_PROT_WRITE
                name = "Protections.pro"
            Case QueueItem.ITEM_TYPE.INFO_TEXT_READ, QueueItem.ITEM_TYPE.INFO_TEXT_WRITE
                name = "Infopage.ipg"
            Case Else
                Return String.Empty
        End Select
        Return System.IO.Path.Combine(projectFolder, name)
    End Function
End Class
