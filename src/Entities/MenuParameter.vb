Imports System.Collections.ObjectModel
Imports System.ComponentModel

''' <summary>
''' A node of the parameter menu tree.
''' </summary>
Public Class MenuParameter
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Only the IsSelected and IsMenuExpanded setters raise this, on every set, even when the value
    ''' is unchanged.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ' Set by manageParameterRead: these notify the tree.
    Private _isSelected As Boolean
    Private _isMenuExpanded As Boolean

    Public Property IdMenuParameter As Long
    Public Property Descrizione As String
    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            _isSelected = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsSelected"))
        End Set
    End Property
    Public Property IsMenuExpanded As Boolean
        Get
            Return _isMenuExpanded
        End Get
        Set(value As Boolean)
            _isMenuExpanded = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsMenuExpanded"))
        End Set
    End Property
    ''' <summary>
    ''' This starts empty, so a new node is a leaf until children are added; the collection itself
    ''' notifies the tree of those additions.
    ''' </summary>
    Public Property SubMenus As New ObservableCollection(Of MenuParameter)

    ''' <summary>
    ''' This value is computed each time and raises no PropertyChanged, so a view bound to it is not
    ''' told when SubMenus fills. It also reads True when SubMenus is set to Nothing.
    ''' </summary>
    Public ReadOnly Property NotHasSubMenus As Boolean
        Get
            Return SubMenus Is Nothing OrElse SubMenus.Count = 0
        End Get
    End Property
End Class
