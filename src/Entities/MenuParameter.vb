Imports System.Collections.ObjectModel

''' <summary>
''' A node of the parameter menu tree.
''' </summary>
Public Class MenuParameter
    Public Property IdMenuParameter As Long
    Public Property Descrizione As String
    Public Property IsSelected As Boolean
    Public Property IsMenuExpanded As Boolean
    Public Property SubMenus As New ObservableCollection(Of MenuParameter)

    Public ReadOnly Property NotHasSubMenus As Boolean
        Get
            Return SubMenus Is Nothing OrElse SubMenus.Count = 0
        End Get
    End Property
End Class
