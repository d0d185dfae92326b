Imports System.Collections.ObjectModel
Imports System.IO

''' <summary>The file selector of a project write: the files of the project folder and those chosen.</summary>
Public Class FileSelector
    ''' <summary>The write chain: the info page last, as its handler ends the chain.</summary>
    Private Shared ReadOnly WRITE_ORDER As QueueItem.ITEM_TYPE() = {QueueItem.ITEM_TYPE.SENS_WRITE, QueueItem.ITEM_TYPE.LOGO_WRITE,
        QueueItem.ITEM_TYPE.THERM_PROT_WRITE, QueueItem.ITEM_TYPE.INFO_TEXT_WRITE}

    Public Property Available As New ObservableCollection(Of FileClass)
    Public Property Selected As New ObservableCollection(Of FileClass)

    Public Sub New(projectFolder As String)
        For Each type In WRITE_ORDER
            Dim fileName = New ProjectItems().getFileName(projectFolder, type)
            If File.Exists(fileName) Then Available.Add(New FileClass With {.Name = Path.GetFileName(fileName), .Path = fileName, .ItemType = type})
        Next
    End Sub

    ''' <summary>Moves the files (not Nothing) to Selected, or back to Available.</summary>
    Public Sub move(files As FileClass(), toSelected As Boolean)
        For Each moved In files.Where(Function(f) f IsNot Nothing)
            If toSelected AndAlso Available.Remove(moved) Then Selected.Add(moved)
            If Not toSelected AndAlso Selected.Remove(moved) Then Available.Add(moved)
        Next
    End Sub

    ''' <summary>The write items of the selected files, in the order of the chain.</summary>
    Public Function getItemTypes() As QueueItem.ITEM_TYPE()
        Return WRITE_ORDER.Where(Function(t) Selected.Any(Function(f) f.ItemType = t)).ToArray()
    End Function
End Class
