Imports System.IO

''' <summary>
''' The database the tests share: created once from src/Database/SynergyXpress.sql in a temp folder.
''' </summary>
Public Module TestDatabase
    Private ReadOnly _lock As New Object

    Public Sub ensure()
        SyncLock _lock
            If Model.DatabasePath IsNot Nothing Then Return
            Dim folder = Path.Combine(Path.GetTempPath(), "SynergyXpress.Tests." & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(folder)
            Dim dbPath = Path.Combine(folder, "SynergyXpress.db")
            Model.createDatabase(dbPath, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Database", "SynergyXpress.sql"))
            Model.DatabasePath = dbPath
        End SyncLock
    End Sub
End Module
