Imports System.Collections.ObjectModel
Imports System.Windows.Resources
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports OxyPlot
Imports System.Xml
Imports System.Web
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports Common

Partial Public Class BaseViewModel
    Implements INotifyPropertyChanged


#Region "variables"

#End Region

#Region "Methods"

#Region "Manage Operations Result"

    ''' <summary>
    ''' handle parameter read operation result
    ''' </summary>
    ''' <param name="queueItem"></param>
    ''' <remarks></remarks>
    Private Sub manageParameterRead(ByVal queueItem As QueueItem)
        Dim isParameterFound = False
        Try
            _log.Info(String.Format("{0}", Utility.whoIAm(MethodBase.GetCurrentMethod())))
            ' When the operation is cancelled, nothing is selected or stored, but Finally still
            ' clears IsBusy.
            If (_isOperationCancelledByUser) Then
                'always check because the work is done into dispatcher thread
            Else

                'search for the menuparameter of the parameter just readed
                'set the isSelected e IsExpanded property to set dinamically the treeview 
                For Each menuParent In MenusParameters

                    ' Every parent visited before the match is deselected. Parents after it are
                    ' never reached, and submenus of parents not scanned keep their previous
                    ' state.
                    menuParent.IsSelected = False
                    If menuParent.IdMenuParameter = queueItem.ParameterMenuCode Then
                        menuParent.IsSelected = True
                        _menuSelected = menuParent
                        isParameterFound = True
                        ' A top-level match leaves the outer loop here, before the expand step
                        ' below, so only parents reached through a submenu are expanded.
                        Exit For
                    Else
                        If menuParent.NotHasSubMenus = False Then
                            For Each submenu In menuParent.SubMenus
                                submenu.IsSelected = False
                                If submenu.IdMenuParameter = queueItem.ParameterMenuCode Then
                                    submenu.IsSelected = True
                                    _menuSelected = submenu
                                    isParameterFound = True
                                    ' This Exit For leaves only the submenu loop. The flag check
                                    ' below then expands the parent and leaves the outer loop.
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                    If isParameterFound Then
                        menuParent.IsMenuExpanded = True
                        Exit For
                    End If
                Next

                'This is the ViewModel for manage a single parameter
                'So take the first one and add it the list of all readed parameters
                Parameters = getParameters(queueItem, _device.IsPswAdvAuthenticated Or _device.IsPswUserAuthenticated Or _user.IsAuthenticated())

                If Parameters IsNot Nothing AndAlso Parameters.Count > 0 Then
                    ' The key is the selected menu code. If no menu matched, _menuSelected still
                    ' holds the previous selection. Hashtable.Add throws on a key already present,
                    ' and that ends in the Catch.
                    ParametersAll.Add(_menuSelected.IdMenuParameter, Parameters)
                End If


            End If
        Catch ex As Exception
            _log.Error(String.Format("{0} {1}{2}{3}", Utility.whoIAm(MethodBase.GetCurrentMethod), ex.Message, vbCrLf, ex.StackTrace))
        Finally
            IsBusy = False
        End Try
    End Sub

    ''' <summary>
    ''' handle parameter read all operation result
    ''' </summary>
    ''' <param name="queueItem"></param>
    ''' <remarks></remarks>
    Private Sub manageParameterReadAll(ByVal queueItem As QueueItem)
        Dim _lastParameterMenuCodeFound = String.Empty
        Try
            _log.Info(String.Format("{0}", Utility.whoIAm(MethodBase.GetCurrentMethod())))
            'called by singled click to get parameters of a batch (used also by default get parameters at the start of Parameters view when Parameters choosen in Menu Panel)
            'Return all parameters of the last batch selected
            Dim parameters = getParameters(queueItem, _device.IsPswAdvAuthenticated Or _device.IsPswUserAuthenticated Or _user.IsAuthenticated())


            'A parameter to call getAllParametersOfLastMenuParameterSelected is to save the list 
            'of all the parameter readed in this view because clicking on the buttons are called 
            '#1 queueItem.ActionType = QueueItem.ACTION_TYPE.DOWNLOAD_TXT 
            '#2 save a XML file named  "<Model>_<BatchId>_XML" with the Id of the Batch attribute (maybe is better put as metadata)
            _parametersAllFromDevice = parameters.ToList()


            'if is an action for saving file dialog
            If queueItem.ActionType = QueueItem.ACTION_TYPE.DOWNLOAD_TXT OrElse queueItem.ActionType = QueueItem.ACTION_TYPE.DOWNLOAD_TXT_PRINTABLE Then
                'start  the dialog
                'txt files (*.txt)|*.txt
                Dim saveFileDialogTxtOutputFile As New Microsoft.Win32.SaveFileDialog()
                With saveFileDialogTxtOutputFile
                    ' The dialog starts in the folder chosen last time. The folder is stored only
                    ' when the dialog is confirmed, before the file is written.
                    .InitialDirectory = UserDefaultSaveFolder
                    ' The name is the timestamp and the model code, then the revision and the
                    ' serial each only when not -1, then "Printable" for the printable action. For
                    ' example, revision 3 and serial 1234 with the printable action give
                    ' "<yyyyMMddHHmmss>_<model>_3_1234_settingPrintable.txt".
                    .FileName = String.Format("{0}_{1}{2}{3}_setting{4}.txt", String.Format("{0:yyyyMMddHHmmss}", DateTime.Now), _device.CodiceModello, If(_device.NumeroRevisione <> -1, String.Format("_{0}", _device.NumeroRevisione), ""), If(_device.NumeroSeriale <> -1, String.Format("_{0}", _device.NumeroSeriale), ""), If(queueItem.ActionType = QueueItem.ACTION_TYPE.DOWNLOAD_TXT_PRINTABLE, "Printable", ""))
                    .DefaultExt = ".txt"
                    .Filter = "Text documents (*.txt)|*.txt"
                End With


                ' Show save file dialog box
                If saveFileDialogTxtOutputFile.ShowDialog() Then
                    'save last folder
                    UserDefaultSaveFolder = System.IO.Path.GetDirectoryName(saveFileDialogTxtOutputFile.FileName)
                    'Save document
                    If queueItem.ActionType = QueueItem.ACTION_TYPE.DOWNLOAD_TXT Then
                        'call the function for converting the listof parameters in a text file 
                        Downloader.downloadParametersTxt(parameters, _device.CodiceModello, _device.IdModello, saveFileDialogTxtOutputFile.FileName)
                    ElseIf queueItem.ActionType = QueueItem.ACTION_TYPE.DOWNLOAD_TXT_PRINTABLE Then
                        'call the function for converting the listof parameters in a text file 
                        Downloader.downloadParametersTxtPrintable(parameters, _device.CodiceModello, _device.IdModello, _device.IdDispositivo, Me.User.Culture, saveFileDialogTxtOutputFile.FileName)

                        ' Get the UI dispatcher to make the changes
                        ' on the UI thread
                        Dim dispatcher As System.Windows.Threading.Dispatcher = System.Windows.Application.Current.Dispatcher

                        ' Check whether you need to access the UI thread
                        If dispatcher.CheckAccess() Then
                            ' The print step reads the text back from the saved file, so it must
                            ' follow the save above.
                            manageParameterReadAllPrintDocumentDialog(saveFileDialogTxtOutputFile.FileName)
                        Else
                            'Make changes to the UI control on the UI thread
                            dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.ApplicationIdle,
                                                   New Action(Sub()

                                                                  ' Off the UI thread the print dialog is queued at
                                                                  ' ApplicationIdle priority, so it opens after
                                                                  ' pending UI work and after this method has
                                                                  ' returned.
                                                                  manageParameterReadAllPrintDocumentDialog(saveFileDialogTxtOutputFile.FileName)

                                                              End Sub))
                        End If

                    End If

                End If
            End If


        Catch ex As Exception
            ' A Nothing parameter list throws at ToList and lands here, so no file dialog is
            ' shown.
            _log.Error(String.Format("{0} {1}{2}{3}", Utility.whoIAm(MethodBase.GetCurrentMethod), ex.Message, vbCrLf, ex.StackTrace))
        Finally
            IsBusy = False
        End Try
    End Sub
    ''' <summary>
    ''' This prints the saved text file as one paragraph. Read and print errors are only logged.
    ''' </summary>
    Private Sub manageParameterReadAllPrintDocumentDialog(fname As String)

        'Printing with plain Text
        Dim paragraph = New Documents.Paragraph()
        Try

            paragraph.Inlines.Add(File.ReadAllText(fname))

            Dim document = New Documents.FlowDocument(paragraph)
            document.Name = "SettingDoc"
            ' A fixed-width font keeps the column alignment of the text file on paper.
            document.FontFamily = New System.Windows.Media.FontFamily("Lucida Console")
            document.FontSize = 11

            Dim dlg = New System.Windows.Controls.PrintDialog()
            dlg.PageRangeSelection = PageRangeSelection.AllPages
            dlg.UserPageRangeEnabled = True

            ' Show print dialog and if succeeded, print the document
            If dlg.ShowDialog() = True Then
                ' The page size is taken after the dialog so that it matches the printer and paper
                ' chosen there.
                document.PageWidth = dlg.PrintableAreaWidth
                document.PageHeight = dlg.PrintableAreaHeight
                document.PagePadding = New Thickness(25)
                document.ColumnGap = 0
                ' This gives one column filling the page width less the padding; otherwise a
                ' FlowDocument may split the text into several columns. For example, a printable
                ' width of 816 gives 816 - 0 - 25 - 25 = 766.
                document.ColumnWidth = document.PageWidth - document.ColumnGap - document.PagePadding.Left - document.PagePadding.Right

                Dim idpSource As System.Windows.Documents.IDocumentPaginatorSource = document
                dlg.PrintDocument(idpSource.DocumentPaginator, "Parameters' setting")

            End If
        Catch ex As Exception
            _log.Error(String.Format("{0} {1}{2}{3}", Utility.whoIAm(MethodBase.GetCurrentMethod), ex.Message, vbCrLf, ex.StackTrace))
        End Try



    End Sub


    ''' <summary>
    ''' handle parameter reset to default setting 
    ''' </summary>
    ''' <param name="requestQueueItem"></param>
    ''' <remarks></remarks>
    Private Sub manageParameterResetToDefault(ByVal requestQueueItem As QueueItem)
        Try
            _log.Info(String.Format("{0}", Utility.whoIAm(MethodBase.GetCurrentMethod())))
            ' This reconnects only when a reboot was requested and the channel has closed.
            If requestQueueItem.Command.RebootRequest AndAlso _device IsNot Nothing AndAlso Not _device.IsChannelOpen Then
                connect(ChannelClass.CX01_CONNECTION_SETTING.DEFAULT_CONNECTION, True)
            End If
            'call the function get all parameters and then clear the datagrig
            ParametersAll = New Hashtable()
            ' Cached values and menus are rebuilt so that values from before the reset are not
            ' shown.
            MenusParameters = Model.selectMenuParametro(_device.IdDispositivo, Me.User.Culture)


            ' Success is judged on the first message only: its answer must equal its request.
            If requestQueueItem.Messages(0).isRequestAndAnswerEqual() Then
                MessageBox.Show(Application.InteractionLayer.getResource("20043"), Application.InteractionLayer.ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Asterisk)

            Else
                MessageBox.Show(Application.InteractionLayer.getResource("20044"), Application.InteractionLayer.ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        Catch ex As Exception
            _log.Error(String.Format("{0} {1}{2}{3}", Utility.whoIAm(MethodBase.GetCurrentMethod), ex.Message, vbCrLf, ex.StackTrace))
        Finally
            IsBusy = False
        End Try
    End Sub

    ''' <summary>
    ''' handle parameter write operation result
    ''' </summary>
    ''' <param name="requestQueueItem"></param>
    ''' <remarks></remarks>
    Private Sub manageParameterWrite(ByVal requestQueueItem As QueueItem)
        Dim readRequestQueueItem As QueueItem = Nothing
        Try

            ' IsBusy is reset here on failure or when no reread is queued. Otherwise it stays set
            ' while the queued request runs.
            _log.Info(String.Format("{0}", Utility.whoIAm(MethodBase.GetCurrentMethod())))

            ' check if the write request is from the monitoring AndAlso com from user ( requestQueueItem.IsCommandFromUser)
            ' The check is made inviewModelMonitoring.manageDeviceEvent  using db; 
            If requestQueueItem.IsCommandFromMonitoring = False Then
                'call the function getall parameters and then clear the datagrid
                ParametersAll = New Hashtable()
                ' Values from before the write are dropped and the menus reloaded, so stale values
                ' are not shown before the reread.
                MenusParameters = Model.selectMenuParametro(_device.IdDispositivo, Me.User.Culture)

                'call parameter option read
                If requestQueueItem.ParameterMenuCode <> -1 Then

                    ' The written menu is read again. A menu code of -1 means no reread.
                    readRequestQueueItem = New QueueItem(QueueItem.ITEM_TYPE.PARAMETER_READ)
                    readRequestQueueItem.ParameterMenuCode = requestQueueItem.ParameterMenuCode
                    _requestQueue.enqueue(readRequestQueueItem)
                Else
                    IsBusy = False
                End If
            Else
                'Wait 3 sec to assure the writing effect before to read other values
                Thread.Sleep(3000)

                'in case of write from monitoring nothing has to be changed inside SynergyXpress 
                readRequestQueueItem = New QueueItem(QueueItem.ITEM_TYPE.KEEP_ALIVE)
                _requestQueue.enqueue(readRequestQueueItem)
                'Change the ViewModel to the Monitoring Page
                'replace the call for the change view because in this way if the user select to move to another view he will be alerted
                MenusMeasures = GetMenuMeasuresAllowedByCurrentPwdLevel()
                ' Index 0 needs at least one element. Otherwise the exception lands in the Catch,
                ' which clears IsBusy.
                MenuMeasuresSelected = _menusMeasures(0)
                HtmlString = String.Empty
            End If

        Catch ex As Exception
            IsBusy = False
            _log.Error(String.Format("{0} {1}{2}{3}", Utility.whoIAm(MethodBase.GetCurrentMethod), ex.Message, vbCrLf, ex.StackTrace))
        End Try
    End Sub
    ''' <summary>
    ''' handle parameter write all operation result
    ''' </summary>
    ''' <param name="requestQueueItem"></param>
    ''' <remarks></remarks>
    Private Sub manageParameterWriteAll(ByVal requestQueueItem As QueueItem)
        Try
            _log.Info(String.Format("{0}", Utility.whoIAm(MethodBase.GetCurrentMethod())))
            ' Both caches are emptied, so the parameters must be read from the device again before
            ' they are shown.
            ParametersAll = New Hashtable()
            Parameters = Nothing

        Catch ex As Exception
            _log.Error(String.Format("{0} {1}{2}{3}", Utility.whoIAm(MethodBase.GetCurrentMethod), ex.Message, vbCrLf, ex.StackTrace))
        Finally
            IsBusy = False
        End Try
    End Sub

    ''' <summary>
    ''' handle parameter write CHECK PASSWORDS operation result
    ''' </summary>
    ''' <param name="requestQueueItem"></param>
    ''' <remarks></remarks>
    Private Sub manageParameterWriteCheckPasswords(ByVal requestQueueItem As QueueItem)
        Dim queueItem As QueueItem = Nothing
        Dim passwordUser As String = ""
        Dim passwordAdv As String = ""
        Dim message As ModbusProtocol.Message = Nothing
        Dim value As String = String.Empty
        Try
            'Get the passwords to create a new request queueItem
            If requestQueueItem IsNot Nothing AndAlso requestQueueItem.Messages IsNot Nothing Then
                'code message
                Dim codeMessage = requestQueueItem.Messages(IIf(requestQueueItem.Messages.Count = 3, 0, 1)).AnswerP.Data

                message = Nothing
                ' The answer layout depends on the message count. With exactly 3 messages, the
                ' code, user and advanced passwords are at indexes 0, 1 and 2. With any other
                ' count they are taken from 1, 2 and 3, so fewer than 4 messages throws here and
                ' ends in the Catch without queuing the write.
                message = requestQueueItem.Messages(IIf(requestQueueItem.Messages.Count = 3, 1, 2))
                'convert the value to ushort 
                value = message.AnswerP.Data
                If Not message.Tag Is Nothing Then
                    Dim parValue = CType(message.Tag, Parameter)
                    If parValue.ValoreMax IsNot Nothing Then
                        ' The answer is left-padded with zeros to the digit count of the
                        ' parameter's maximum, so it compares equal to the device value stored the
                        ' same way. For example, maximum 9999 and answer "42" give "0042". Longer
                        ' answers are not cut. Without a Tag or a maximum, the password stays
                        ' empty.
                        passwordUser = value.PadLeft(parValue.ValoreMax.ToString().Length, "0")
                    End If
                End If
                message = Nothing
                message = requestQueueItem.Messages(IIf(requestQueueItem.Messages.Count = 3, 2, 3))
                'convert the value to ushort 
                value = message.AnswerP.Data
                If Not message.Tag Is Nothing Then
                    Dim parValue = CType(message.Tag, Parameter)
                    If parValue.ValoreMax IsNot Nothing Then
                        passwordAdv = value.PadLeft(parValue.ValoreMax.ToString().Length, "0")
                    End If
                End If
            End If

            _log.Info(String.Format("{0}", Utility.whoIAm(MethodBase.GetCurrentMethod())))
            'the check is if if passwords are not available 
            If (_device.IsPswAvailable And (Not _device.IsPswUserAuthenticated Or (_device.isPswAdvAuthenticated AndAlso _device.PswAdvValue <> passwordAdv))) Or (_device.IsPswAvailable And (Not _device.IsPswUserAuthenticated Or (_device.IsPswUserAuthenticated AndAlso _device.PswUserValue <> passwordUser))) Then
                ' This is reached only when passwords are available and one of three things holds:
                ' the user level is not authenticated, the advanced level is authenticated with a
                ' different advanced password, or the user password read back differs. Plain
                ' And/Or evaluate every operand. When IsPswAvailable is False the write always
                ' goes ahead.
                MessageBox.Show(Application.InteractionLayer.getResource("992"), Application.InteractionLayer.ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                'device have to set the passwords not needed becouse it's send the message pcl 999 or a a timeout 
                _device.isPswAdvAuthenticated = False
                _device.IsPswUserAuthenticated = False
                'has to stop the read, because can't send XWD
                IsBusy = False
                ' Returning here queues nothing, so IsBusy must be cleared by hand. On the normal
                ' path it stays set while the queued write runs.
                Return
            End If

            ' The monitoring flag and menu code are copied so that manageParameterWrite takes the
            ' same branch and rereads the same menu.
            queueItem = New QueueItem(QueueItem.ITEM_TYPE.PARAMETER_WRITE)
            queueItem.Parameters = requestQueueItem.Parameters
            'parameter option read
            queueItem.ParameterMenuCode = requestQueueItem.ParameterMenuCode
            queueItem.IsCommandFromMonitoring = requestQueueItem.IsCommandFromMonitoring
            _requestQueue.enqueue(queueItem)
        Catch ex As Exception
            IsBusy = False
            _log.Error(String.Format("{0} {1}{2}{3}", Utility.whoIAm(MethodBase.GetCurrentMethod), ex.Message, vbCrLf, ex.StackTrace))
        End Try
    End Sub


    ''' <summary>
    ''' handle parameter write CHECK PASSWORDS operation result
    ''' </summary>
    ''' <param name="requestQueueItem"></param>
    ''' <remarks></remarks>
    Private Sub manageParameterWriteAllCheckPasswords(ByVal requestQueueItem As QueueItem)
        Dim queueItem As QueueItem = Nothing
        Dim passwordUser As String = ""
        Dim passwordAdv As String = ""
        Dim message As ModbusProtocol.Message = Nothing
        Dim value As String = String.Empty
        Try
            'Get the passwords to create a new request queueItem
            If requestQueueItem IsNot Nothing AndAlso requestQueueItem.Messages IsNot Nothing Then
                'code message
                Dim codeMessage = requestQueueItem.Messages(IIf(requestQueueItem.Messages.Count = 3, 0, 1)).AnswerP.Data

                message = Nothing
                ' This uses the same index layout as manageParameterWriteCheckPasswords: 0 to 2
                ' for three messages, otherwise 1 to 3.
                message = requestQueueItem.Messages(IIf(requestQueueItem.Messages.Count = 3, 1, 2))
                'convert the value to ushort 
                value = message.AnswerP.Data
                If Not message.Tag Is Nothing Then
                    Dim parValue = CType(message.Tag, Parameter)
                    If parValue.ValoreMax IsNot Nothing Then
                        passwordUser = value.PadLeft(parValue.ValoreMax.ToString().Length, "0")
                    End If
                End If
                message = Nothing
                message = requestQueueItem.Messages(IIf(requestQueueItem.Messages.Count = 3, 2, 3))
                'convert the value to ushort 
                value = message.AnswerP.Data
                If Not message.Tag Is Nothing Then
                    Dim parValue = CType(message.Tag, Parameter)
                    If parValue.ValoreMax IsNot Nothing Then
                        passwordAdv = value.PadLeft(parValue.ValoreMax.ToString().Length, "0")
                    End If
                End If
            End If

            _log.Info(String.Format("{0}", Utility.whoIAm(MethodBase.GetCurrentMethod())))
            'the check is if if passwords are not available 
            If (_device.IsPswAvailable And (Not _device.IsPswUserAuthenticated Or (_device.isPswAdvAuthenticated AndAlso _device.PswAdvValue <> passwordAdv))) Or (_device.IsPswAvailable And (Not _device.IsPswUserAuthenticated Or (_device.IsPswUserAuthenticated AndAlso _device.PswUserValue <> passwordUser))) Then
                ' The rejection rule is the same as in manageParameterWriteCheckPasswords, and no
                ' write-all request is queued.
                MessageBox.Show(Application.InteractionLayer.getResource("992"), Application.InteractionLayer.ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                'device have to set the passwords not needed becouse it's send the message pcl 999 or a a timeout 
                _device.isPswAdvAuthenticated = False
                _device.IsPswUserAuthenticated = False
                'has to stop the read, because can't send XWD
                IsBusy = False
                Return
            End If
            'create the parameter write requestqueueItem and enque
            queueItem = New QueueItem(QueueItem.ITEM_TYPE.PARAMETER_WRITE_ALL)
            ' The whole table of menus is passed on, not the single-menu Parameters list.
            queueItem.ParametersAll = requestQueueItem.ParametersAll
            _requestQueue.enqueue(queueItem)

        Catch ex As Exception
            IsBusy = False

            _log.Error(String.Format("{0} {1}{2}{3}", Utility.whoIAm(MethodBase.GetCurrentMethod), ex.Message, vbCrLf, ex.StackTrace))
        End Try
    End Sub


    ''' <summary>
    ''' handle read password operation result
    ''' don't check if the operation is cancelled because the action's result stop also the watchDog 
    ''' </summary>
    ''' <param name="requestQueueItem"></param>
    ''' <remarks></remarks>
    Private Sub manageReadDevicePasswords(ByVal requestQueueItem As QueueItem)
        Dim readRequestQueueItem As QueueItem = Nothing
        Dim message As ModbusProtocol.Message = Nothing
        Dim value As String = String.Empty
        Try
            _log.Info(String.Format("{0}", Utility.whoIAm(MethodBase.GetCurrentMethod())))
            'Get the passwords to create a new request queueItem
            If requestQueueItem IsNot Nothing AndAlso requestQueueItem.Messages IsNot Nothing Then
                'code message
                _device.PswEnValue = requestQueueItem.Messages(IIf(requestQueueItem.Messages.Count = 3, 0, 1)).AnswerP.Data
                message = Nothing
                ' The index layout and zero padding match the check methods, so PswUserValue and
                ' PswAdvValue stored here compare equal to the values read there.
                message = requestQueueItem.Messages(IIf(requestQueueItem.Messages.Count = 3, 1, 2))
                'convert the value to ushort 
                value = message.AnswerP.Data
                If Not message.Tag Is Nothing Then
                    Dim parValue = CType(message.Tag, Parameter)
                    If parValue.ValoreMax IsNot Nothing Then
                        _device.PswUserValue = value.PadLeft(parValue.ValoreMax.ToString().Length, "0")
                    End If
                End If
                message = Nothing
                message = requestQueueItem.Messages(IIf(requestQueueItem.Messages.Count = 3, 2, 3))
                'convert the value to ushort 
                value = message.AnswerP.Data
                If Not message.Tag Is Nothing Then
                    Dim parValue = CType(message.Tag, Parameter)
                    If parValue.ValoreMax IsNot Nothing Then
                        _device.PswAdvValue = value.PadLeft(parValue.ValoreMax.ToString().Length, "0")
                    End If
                End If
            End If

            'inside readParameters is called manageBatchCompleted with check if the IsPswXXXNeeded are read the second pending request
            _device.IsPswReadingFromDeviceComplete = True
            'not read the password,because the second password for ADV access in the Init File of Device is the code for write ;
            'after the read of PARAMETER_READ will remain only the 2 shade of menu ADV and USER so it can enable the second one based on password's value 


            readRequestQueueItem = New QueueItem(QueueItem.ITEM_TYPE.KEEP_ALIVE)

            'reset the parameters read and to read the parameters of the batch you have to  call 
            readRequestQueueItem.ParameterMenuCode = requestQueueItem.ParameterMenuCode
            ' Unlike the Flashloader and Project variants, this handler queues a follow-up
            ' request. IsPswReadingFromDeviceComplete is set above even when no messages came
            ' back.
            _requestQueue.enqueue(readRequestQueueItem)
        Catch ex As Exception
            _log.Error(String.Format("{0} {1}{2}{3}", Utility.whoIAm(MethodBase.GetCurrentMethod), ex.Message, vbCrLf, ex.StackTrace))
        Finally
            IsBusy = False

        End Try
    End Sub

    ''' <summary>
    ''' handle read password operation result
    ''' don't check if the operation is cancelled because the action's result stop also the watchDog 
    ''' </summary>
    ''' <param name="requestQueueItem"></param>
    ''' <remarks></remarks>
    Private Sub manageReadDevicePasswordsFlashloader(ByVal requestQueueItem As QueueItem)
        Dim message As ModbusProtocol.Message = Nothing
        Dim value As String = String.Empty
        Try
            ' This stores the same values as manageReadDevicePasswords but sets no completion flag
            ' and queues nothing.
            _log.Info(String.Format("{0}", Utility.whoIAm(MethodBase.GetCurrentMethod())))
            'Get the passwords to create a new request queueItem
            If requestQueueItem IsNot Nothing AndAlso requestQueueItem.Messages IsNot Nothing Then
                'code message
                _device.PswEnValue = requestQueueItem.Messages(IIf(requestQueueItem.Messages.Count = 3, 0, 1)).AnswerP.Data
                message = Nothing
                message = requestQueueItem.Messages(IIf(requestQueueItem.Messages.Count = 3, 1, 2))
                'convert the value to ushort 
                value = message.AnswerP.Data
                If Not message.Tag Is Nothing Then
                    Dim parValue = CType(message.Tag, Parameter)
                    If parValue.ValoreMax IsNot Nothing Then
                        _device.PswUserValue = value.PadLeft(parValue.ValoreMax.ToString().Length, "0")
                    End If
                End If
                message = Nothing
                message = requestQueueItem.Messages(IIf(requestQueueItem.Messages.Count = 3, 2, 3))
                'convert the value to ushort 
                value = message.AnswerP.Data
                If Not message.Tag Is Nothing Then
                    Dim parValue = CType(message.Tag, Parameter)
                    If parValue.ValoreMax IsNot Nothing Then
                        _device.PswAdvValue = value.PadLeft(parValue.ValoreMax.ToString().Length, "0")
                    End If
                End If
            End If

            'not read the password,because the second password for ADV access in the Init File of Device is the code for write ;
            'after the read of PARAMETER_READ will remain only the 2 shade of menu ADV and USER so it can enable the second one based on password's value 
        Catch ex As Exception
            _log.Error(String.Format("{0} {1}{2}{3}", Utility.whoIAm(MethodBase.GetCurrentMethod), ex.Message, vbCrLf, ex.StackTrace))
        Finally
            IsBusy = False

        End Try
    End Sub


    ''' <summary>
    ''' handle read password operation result
    ''' don't check if the operation is cancelled because the action's result stop also the watchDog 
    ''' </summary>
    ''' <param name="requestQueueItem"></param>
    ''' <remarks></remarks>
    Private Sub manageReadDevicePasswordsProject(ByVal requestQueueItem As QueueItem)
        Dim message As ModbusProtocol.Message = Nothing
        Dim value As String = String.Empty
        Try
            ' This stores the same values as manageReadDevicePasswords but sets no completion flag
            ' and queues nothing.
            _log.Info(String.Format("{0}", Utility.whoIAm(MethodBase.GetCurrentMethod())))
            'Get the passwords to create a new request queueItem
            If requestQueueItem IsNot Nothing AndAlso requestQueueItem.Messages IsNot Nothing Then
                'code message
                _device.PswEnValue = requestQueueItem.Messages(IIf(requestQueueItem.Messages.Count = 3, 0, 1)).AnswerP.Data
                message = Nothing
                message = requestQueueItem.Messages(IIf(requestQueueItem.Messages.Count = 3, 1, 2))
                'convert the value to ushort 
                value = message.AnswerP.Data
                If Not message.Tag Is Nothing Then
                    Dim parValue = CType(message.Tag, Parameter)
                    If parValue.ValoreMax IsNot Nothing Then
                        _device.PswUserValue = value.PadLeft(parValue.ValoreMax.ToString().Length, "0")
                    End If
                End If
                message = Nothing
                message = requestQueueItem.Messages(IIf(requestQueueItem.Messages.Count = 3, 2, 3))
                'convert the value to ushort 
                value = message.AnswerP.Data
                If Not message.Tag Is Nothing Then
                    Dim parValue = CType(message.Tag, Parameter)
                    If parValue.ValoreMax IsNot Nothing Then
                        _device.PswAdvValue = value.PadLeft(parValue.ValoreMax.ToString().Length, "0")
                    End If
                End If
            End If

            'not read the password,because the second password for ADV access in the Init File of Device is the code for write ;
            'after the read of PARAMETER_READ will remain only the 2 shade of menu ADV and USER so it can enable the second one based on password's value 
        Catch ex As Exception
            _log.Error(String.Format("{0} {1}{2}{3}", Utility.whoIAm(MethodBase.GetCurrentMethod), ex.Message, vbCrLf, ex.StackTrace))
        Finally
            IsBusy = False

        End Try
    End Sub


    ''' <summary>
    ''' handle read status operation result
    ''' </summary>
    ''' <param name="queueItem"></param>
    ''' <remarks></remarks>
    Private Sub manageReadStatus(ByVal queueItem As QueueItem)
        Try
            ' Unlike the other handlers, this one never changes IsBusy.
            _log.Info(String.Format("{0}", Utility.whoIAm(MethodBase.GetCurrentMethod())))
            If queueItem IsNot Nothing Then
                _readStatus = queueItem.ReadStatus
                If Me.ViewName = "Monitoring" Then
                    ' In the Monitoring view, the measure menu is locked once a status arrives.
                    IsClickableMenuMeasures = False

                End If
                ' Both names are raised so that bindings on either refresh after _readStatus
                ' changes.
                RaisePropertyChanged("ReadStatus")
                RaisePropertyChanged("ReadStatusImage")

            End If

        Catch ex As Exception
            _log.Error(String.Format("{0} {1}{2}{3}", Utility.whoIAm(MethodBase.GetCurrentMethod), ex.Message, vbCrLf, ex.StackTrace))
        End Try
    End Sub


#End Region

#End Region
End Class
