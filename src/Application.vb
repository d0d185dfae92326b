Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Windows

''' <summary>
''' The program's start: the log, the database (created from Database\SynergyXpress.sql when it is
''' missing), the interaction layer and the main window on the Home screen.
''' </summary>
Class Application
    Private Shared ReadOnly _log As log4net.ILog = log4net.LogManager.GetLogger(GetType(Application))

    Public Shared Property InteractionLayer As InteractionLayer

    Protected Overrides Sub OnStartup(e As StartupEventArgs)
        MyBase.OnStartup(e)
        Dim appBase = AppDomain.CurrentDomain.BaseDirectory
        log4net.Config.XmlConfigurator.Configure(New FileInfo(Path.Combine(appBase, "log4net.config")))
        _log.Info($"{Common.Utility.whoIAm(MethodBase.GetCurrentMethod())}")

        Model.DatabasePath = Path.Combine(appBase, "SynergyXpress.db")
        If Not File.Exists(Model.DatabasePath) Then
            Model.createDatabase(Model.DatabasePath, Path.Combine(appBase, "Database", "SynergyXpress.sql"))
        End If
        InteractionLayer = New InteractionLayer(CultureInfo.CurrentUICulture.Name)

        Dim viewModel As New BaseViewModel()
        viewModel.MenuHome.Execute(Nothing)
        Dim window As New MainWindow With {.DataContext = viewModel}
        window.Show()
    End Sub
End Class
