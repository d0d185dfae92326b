Imports System.Reflection
Imports System.Windows.Media.Imaging
Imports Common

''' <summary>Project files (info page, logo, sensors, protections), the file selector, the clock.</summary>
Partial Public Class BaseViewModel
    ''' <summary>
    ''' Each command is built on its first read and then reused.
    ''' </summary>
    Private _projectRead, _projectWrite, _projectFile, _readClock, _setClock As DelegateCommand
    Private _deviceClock As Date?

    ''' <summary>The info page last, as its handler ends the chain.</summary>
    Public ReadOnly Property ProjectRead As DelegateCommand
        Get
            If _projectRead Is Nothing Then _projectRead = New DelegateCommand(Sub(p) startChain({QueueItem.ITEM_TYPE.SENS_READ, QueueItem.ITEM_TYPE.LOGO_READ, QueueItem.ITEM_TYPE.THERM_PROT_READ, QueueItem.ITEM_TYPE.INFO_TEXT_READ}))
            Return _projectRead
        End Get
    End Property

    Public ReadOnly Property ProjectWrite As DelegateCommand
        Get
            ' Writing sends nothing at once: it opens the file selector over the project folder,
            ' and onOKFileSelector starts the chain. Without a project folder it does nothing.
            If _projectWrite Is Nothing Then _projectWrite = New DelegateCommand(Sub(p) If _projectFolder IsNot Nothing Then FileSelectorList = New FileSelector(_projectFolder))
            Return _projectWrite
        End Get
    End Property

    ''' <summary>Parameter: the ITEM_TYPE name of a file's read or write.</summary>
    Public ReadOnly Property ProjectFile As DelegateCommand
        Get
            ' The name must match an ITEM_TYPE member exactly. An unknown name makes Enum.Parse
            ' throw.
            If _projectFile Is Nothing Then _projectFile = New DelegateCommand(Sub(p) startChain({CType([Enum].Parse(GetType(QueueItem.ITEM_TYPE), p), QueueItem.ITEM_TYPE)}))
            Return _projectFile
        End Get
    End Property

    Public ReadOnly Property ReadClock As DelegateCommand
        Get
            ' The clock commands pass False to sendToDevice, while every other command here passes
            ' True.
            If _readClock Is Nothing Then _readClock = New DelegateCommand(Sub(p) sendToDevice(New QueueItem(QueueItem.ITEM_TYPE.READ_CLOCK_DEVICE), False))
            Return _readClock
        End Get
    End Property

    Public ReadOnly Property SetClock As DelegateCommand
        Get
            ' The PC's current local time is sent, with NumAttemptsRetry set to 0.
            If _setClock Is Nothing Then _setClock = New DelegateCommand(Sub(p) sendToDevice(New QueueItem(QueueItem.ITEM_TYPE.SET_CLOCK_DEVICE) With {.DateFrom = Date.Now, .NumAttemptsRetry = 0}, False))
            Return _setClock
        End Get
    End Property

    ''' <summary>
    ''' DeviceClock stays Nothing until a clock value is assigned.
    ''' </summary>
    Public Property DeviceClock As Date?
        Get
            Return _deviceClock
        End Get
        Set(value As Date?)
            _deviceClock = value
            RaisePropertyChanged("DeviceClock")
        End Set
    End Property

    ''' <summary>A frozen image of the file, read at once so that the file is not locked.</summary>
    Private Function loadSourceImage(path As String) As System.Windows.Media.ImageSource
        Dim image As New BitmapImage()
        image.BeginInit()
        image.CacheOption = BitmapCacheOption.OnLoad
        ' IgnoreImageCache makes a file rewritten at the same path load its new content. Freeze
        ' lets the image be used from other threads.
        image.CreateOptions = BitmapCreateOptions.IgnoreImageCache
        image.UriSource = New Uri(path)
        image.EndInit()
        image.Freeze()
        Return image
    End Function

    ''' <summary>
    ''' Only the first type is queued. Its NextItem and the shared ProjectItems carry the rest of
    ''' the chain. An empty array fails at types(0), so callers must pass at least one type.
    ''' </summary>
    Private Sub startChain(types As QueueItem.ITEM_TYPE())
        _log.Info($"{Utility.whoIAm(MethodBase.GetCurrentMethod())} {String.Join(",", types)}")
        If _device Is Nothing Then Return
        Dim items As New ProjectItems(types)
        sendToDevice(New QueueItem(types(0)) With {.NextItem = items.getNextItem(types(0)), .ProjectItems = items,
                .FileName = items.getFileName(_projectFolder, types(0))}, True)
    End Sub

    Private Sub onAddFile()
        ' The flag gives the direction of the move: True adds to the selection, False removes from
        ' it.
        _fileSelectorList.move({_fileObjAvailableSelectedItem}, True)
    End Sub

    Private Sub onAddAllFiles()
        ' ToArray passes a copy, so the source list is not enumerated while move changes it.
        _fileSelectorList.move(_fileSelectorList.Available.ToArray(), True)
    End Sub

    Private Sub onRemoveFile()
        _fileSelectorList.move({_fileObjSelectedSelectedItem}, False)
    End Sub

    Private Sub onRemoveAllFiles()
        _fileSelectorList.move(_fileSelectorList.Selected.ToArray(), False)
    End Sub

    Private Sub onOKFileSelector()
        ' The types are taken before the selector is cleared. An empty selection just closes it
        ' without sending.
        Dim types = _fileSelectorList.getItemTypes()
        FileSelectorList = Nothing
        If types.Length > 0 Then startChain(types)
    End Sub

    Private Sub onCancelFileSelector()
        FileSelectorList = Nothing
    End Sub
End Class
