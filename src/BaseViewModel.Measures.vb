Imports System.Collections.ObjectModel
Imports System.Reflection
Imports Common

''' <summary>
''' The measure page (Monitoring), the charts and the trend.
''' </summary>
Partial Public Class BaseViewModel
    Private _charts As List(Of Chart)
    Private _saveChart As DelegateCommand

    Public Property Charts As List(Of Chart)
        Get
            Return _charts
        End Get
        Set(value As List(Of Chart))
            _charts = value
            RaisePropertyChanged("Charts")
        End Set
    End Property

    Public ReadOnly Property SaveChart As DelegateCommand
        Get
            If _saveChart Is Nothing Then _saveChart = New DelegateCommand(Sub(p) onSaveChart())
            Return _saveChart
        End Get
    End Property

    Private Sub openMonitoring()
        Try
            _log.Info($"{Utility.whoIAm(MethodBase.GetCurrentMethod())}")
            If _device Is Nothing Then Return
            BrowserHeight = 560
            IsClickableMenuMeasures = True
            If Not _device.IsChannelOpen Then connect(ChannelClass.CX01_CONNECTION_SETTING.DEFAULT_CONNECTION, True)
            MenusMeasures = GetMenuMeasuresAllowedByCurrentPwdLevel()
        Catch ex As Exception
            _log.Error($"{Utility.whoIAm(MethodBase.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
        End Try
    End Sub

    ''' <summary>
    ''' The device's measure menus of level 0, and up to the level of the password authenticated.
    ''' </summary>
    Private Function GetMenuMeasuresAllowedByCurrentPwdLevel() As ObservableCollection(Of MenuMeasure)
        Dim level As Integer = If(_device.IsPswAdvAuthenticated, 2, If(_device.IsPswUserAuthenticated, 1, 0))
        Return New ObservableCollection(Of MenuMeasure)(Model.selectMenuMisure(_device.IdDispositivo, level, Application.InteractionLayer.Culture))
    End Function

    ''' <summary>
    ''' buildPage with the indicator type, order and new line of each measure's row of the page.
    ''' </summary>
    Private Function buildPageIndicators(messages As List(Of ModbusProtocol.Message), pageIndicators As List(Of PageIndicator)) As String
        For Each indicator In pageIndicators
            For Each msg In messages.Where(Function(m) m.MeasureId = indicator.IdMisura)
                msg.IndicatorType = indicator.IndicatorType
                msg.IndicatorOrder = indicator.IndicatorOrder
                msg.IndicatorNewLine = indicator.IndicatorNewLine
            Next
        Next
        Return buildPage(messages)
    End Function

    ''' <summary>
    ''' The full scale of an indicator by its unit, when its measure has none.
    ''' </summary>
    Private Function getMax(um As String) As Long
        Select Case um
            Case "V" : Return 500
            Case "A", "%" : Return 100
            Case "Hz" : Return 70
            Case "°C" : Return 150
            Case Else : Return 1000
        End Select
    End Function

    ''' <summary>
    ''' The low threshold of an indicator: a tenth of its full scale.
    ''' </summary>
    Private Function getMin(um As String, max As Long) As Long
        Return max \ 10
    End Function

    ''' <summary>
    ''' The device's charts, with a new one (of the device's measures, none chosen) chosen, or the chosen one.
    ''' </summary>
    Private Sub openChart(isNew As Boolean)
        Try
            _log.Info($"{Utility.whoIAm(MethodBase.GetCurrentMethod())}")
            If _device Is Nothing Then Return
            Dim deviceCharts As List(Of Chart) = Model.selectCharts(_device.IdDispositivo, Application.InteractionLayer.Culture)
            If isNew Then deviceCharts.Add(New Chart With {.IdDispositivo = _device.IdDispositivo, .Measures = Model.selectMisureDispositivo(_device.IdDispositivo, 0, Application.InteractionLayer.Culture)})
            Dim chosenId As Long = If(_chart Is Nothing, -1, _chart.IdChart)
            Charts = deviceCharts
            Chart = If(isNew, deviceCharts.Last(), If(deviceCharts.FirstOrDefault(Function(c) c.IdChart = chosenId), deviceCharts.FirstOrDefault()))
        Catch ex As Exception
            _log.Error($"{Utility.whoIAm(MethodBase.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
        End Try
    End Sub

    Private Sub onSaveChart()
        Try
            _log.Info($"{Utility.whoIAm(MethodBase.GetCurrentMethod())}")
            Model.saveChart(_chart)
            openChart(False)
            Message = $"[{Date.Now.ToString}] {Application.InteractionLayer.getResource("Chart.Saved")}"
            MessageStyle = Application.Current.Resources("TextblockStyleSuccess")
        Catch ex As Exception
            _log.Error($"{Utility.whoIAm(MethodBase.GetCurrentMethod())} {ex.Message}{vbCrLf}{ex.StackTrace}")
            Message = $"[{Date.Now.ToString}] {ex.Message}"
            MessageStyle = Application.Current.Resources("TextblockStyleError")
        End Try
    End Sub

    ''' <summary>
    ''' The trend of the chosen chart (none of the device chosen: its first): the refresh reads its measures.
    ''' </summary>
    Private Sub openTrend()
        _log.Info($"{Utility.whoIAm(MethodBase.GetCurrentMethod())}")
        TrendingMeasures = Nothing
        If _device IsNot Nothing AndAlso (_chart Is Nothing OrElse _chart.IdDispositivo <> _device.IdDispositivo) Then Chart = Model.selectCharts(_device.IdDispositivo, Application.InteractionLayer.Culture)?.FirstOrDefault()
        If _device IsNot Nothing AndAlso _chart IsNot Nothing AndAlso Not _device.IsChannelOpen Then connect(ChannelClass.CX01_CONNECTION_SETTING.DEFAULT_CONNECTION, True)
    End Sub
End Class
