''' <summary>A project file: its name, its path and the item type that writes it.</summary>
Public Class FileClass
    Public Property Name As String
    Public Property Path As String
    Public Property ItemType As QueueItem.ITEM_TYPE
End Class
