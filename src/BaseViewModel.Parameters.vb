Imports System.Collections.ObjectModel
Imports System.Reflection
Imports Common

''' <summary>The parameters and commands screens and the user's password level.</summary>
Partial Public Class BaseViewModel
    ''' <summary>
    ''' Both writes start by queueing a PAR_AUTH_READ item rather than a write item. The
    ''' IsSingleMenuParameterSent flag is what sets this one apart from WriteAllParameters. Nothing
    ''' is queued while Parameters is Nothing, that is, before any menu has been read.
    ''' </summary>
    Public ReadOnly Property WriteParameters As New DelegateCommand(Sub(p) If Parameters IsNot Nothing Then sendToDevice(New QueueItem(QueueItem.ITEM_TYPE.PAR_AUTH_READ) With {.IsSingleMenuParameterSent = True}, True))
    Public ReadOnly Property WriteAllParameters As New DelegateCommand(Sub(p) sendToDevice(New QueueItem(QueueItem.ITEM_TYPE.PAR_AUTH_READ), True))
    ''' <summary>
    ''' The two exports queue the same read of all parameters, and only ActionType tells them apart:
    ''' plain text or the printable layout.
    ''' </summary>
    Public ReadOnly Property ExportParametersTxt As New DelegateCommand(Sub(p) sendToDevice(New QueueItem(QueueItem.ITEM_TYPE.PARAMETER_READ_ALL) With {.ActionType = QueueItem.ACTION_TYPE.DOWNLOAD_TXT}, True))
    Public ReadOnly Property ExportParametersPrintable As New DelegateCommand(Sub(p) sendToDevice(New QueueItem(QueueItem.ITEM_TYPE.PARAMETER_READ_ALL) With {.ActionType = QueueItem.ACTION_TYPE.DOWNLOAD_TXT_PRINTABLE}, True))
    ''' <summary>
    ''' Reset and Send share onSendCommand. True makes it look up the setup-default command itself,
    ''' and False uses CommandSelected.
    ''' </summary>
    Public ReadOnly Property ResetParametersToDefault As New DelegateCommand(Sub(p) onSendCommand(True))
    Public ReadOnly Property SendCommand As New DelegateCommand(Sub(p) onSendCommand(False))

    ''' <summary>
    ''' Clears the selection, the shown list and the cached menu reads, then loads the menu tree for
    ''' this device's IdDispositivo in the user's culture. Without a device nothing is reset.
    ''' </summary>
    Private Sub openParameters()
        If _device Is Nothing Then Return
        _menuSelected = Nothing
        Parameters = Nothing
        ParametersAll = New Hashtable()
        MenusParameters = Model.selectMenuParametro(_device.IdDispositivo, Me.User.Culture)
    End Sub

    ''' <summary>The menu chosen in the tree (not one that a read selects); its read replaces it in ParametersAll.</summary>
    Public Sub readMenuParameter(menu As MenuParameter)
        ' Choosing the menu that is already _menuSelected again sends nothing, so its cached read
        ' stays.
        If menu Is Nothing OrElse menu Is _menuSelected Then Return
        ' The menu's old entry is dropped before the new read is queued, so ParametersAll never
        ' holds a stale copy while the read is pending.
        ParametersAll.Remove(menu.IdMenuParameter)
        ' While the device has passwords that are not yet read from it, the passwords are fetched
        ' first with the same menu code. Otherwise the menu is read directly.
        sendToDevice(New QueueItem(If(_device.IsPswAvailable AndAlso Not _device.IsPswReadingFromDeviceComplete, QueueItem.ITEM_TYPE.READ_DEVICE_PASSWORDS, QueueItem.ITEM_TYPE.PARAMETER_READ)) With {.ParameterMenuCode = menu.IdMenuParameter}, True)
    End Sub

    ''' <summary>
    ''' Keeps only the message tags that are Parameter objects, and OfType skips all others. Level 0
    ''' is always editable, and any other level needs authentication; for example LivelloPsw 2 with
    ''' authenticated False gives IsEditable False.
    ''' </summary>
    Private Function getParameters(queueItem As QueueItem, authenticated As Boolean) As ObservableCollection(Of Parameter)
        Dim parameters As New ObservableCollection(Of Parameter)(queueItem.Messages.Select(Function(m) m.Tag).OfType(Of Parameter))
        For Each parameter In parameters
            parameter.IsEditable = parameter.LivelloPsw = 0 OrElse authenticated
        Next
        Return parameters
    End Function

    ''' <summary>The advanced password gives both levels: the writes check the user level for both.</summary>
    Private Sub onSetUserLevelPassword(password As Object)
        ' A Nothing password re-runs MenuUtilityUser instead of checking anything.
        If password Is Nothing Then
            MenuUtilityUser.Execute(Nothing)
        ElseIf _device IsNot Nothing Then
            ' Both flags are recomputed on every call, so a wrong password clears any earlier
            ' authentication. The advanced password also grants the user level, but a user match
            ' leaves advanced False.
            _device.IsPswAdvAuthenticated = String.Equals(password, _device.PswAdvValue)
            _device.IsPswUserAuthenticated = _device.IsPswAdvAuthenticated OrElse String.Equals(password, _device.PswUserValue)
            ' The flags live on the device object, so the whole "Device" property is announced for
            ' bindings to re-read them.
            RaisePropertyChanged("Device")
        End If
    End Sub

    ''' <summary>
    ''' The user-level screen first reads the passwords from the device, which
    ''' onSetUserLevelPassword later compares against.
    ''' </summary>
    Private Sub openUtilityUser()
        sendToDevice(New QueueItem(QueueItem.ITEM_TYPE.READ_DEVICE_PASSWORDS), True)
    End Sub

    Private Sub openCommands()
        If _device IsNot Nothing Then Commands = Model.selectComandi(_device.IdModello, Me.User.Culture)
    End Sub

    Private Sub onSendCommand(isReset As Boolean)
        Try
            ' A reset fetches SETUP_DEFAULT_329 from the model's command list. If that command is
            ' missing, command is Nothing and nothing is sent.
            Dim command = If(isReset, Model.selectComandi(_device.IdModello, Me.User.Culture).FirstOrDefault(Function(c) c.Codice = ID_COMANDO_SETUP_TO_DEFAULT.SETUP_DEFAULT_329), CommandSelected)
            ' The setup-default code always goes out as PARAMETER_RESET_TO_DEFAULT, even when it
            ' was picked as CommandSelected.
            If command IsNot Nothing Then sendToDevice(New QueueItem(If(command.Codice = ID_COMANDO_SETUP_TO_DEFAULT.SETUP_DEFAULT_329, QueueItem.ITEM_TYPE.PARAMETER_RESET_TO_DEFAULT, QueueItem.ITEM_TYPE.COMMAND_SEND)) With {.Command = command}, True)
        Catch ex As Exception
            ' Failures, such as a reset with no device, are only logged and not rethrown.
            _log.Error($"{Utility.whoIAm(MethodBase.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
        End Try
    End Sub

    Private Sub manageCommandSend(queueItem As QueueItem)
        Try
            _log.Info($"{Utility.whoIAm(MethodBase.GetCurrentMethod())}")
            ' Success is judged from the first message alone: the request and the answer must
            ' match.
            Dim isSent = queueItem.Messages(0).isRequestAndAnswerEqual
            Message = $"[{Date.Now.ToString}] {Application.InteractionLayer.getResource(If(isSent, "951", "952"))}"
            MessageStyle = Application.Current.Resources(If(isSent, "TextblockStyleSuccess", "TextblockStyleError"))
        Catch ex As Exception
            _log.Error($"{Utility.whoIAm(MethodBase.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
        Finally
            ' IsBusy is cleared in Finally, so a failed result check still releases the busy
            ' state.
            IsBusy = False
        End Try
    End Sub
End Class
