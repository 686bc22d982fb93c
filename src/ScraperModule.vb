''' <summary>
''' Run state shared by the scraper and its caller, with the saved progress, the status texts and the log.
''' </summary>
Public Module ScraperModule
    Public isStopped As Boolean
    Public IsCompleteKeyword As Boolean
    Public _bolResShow As Boolean
    Public strProcessbutttontext As String = ""
    Public strProcessCounter As String = ""
    Public strNewStatus As String = ""
    Public _strProcesKeyword As String = ""
    Public _selectedCategory As String = ""
    Public _strOutPutpath As String = ""
    Public strSourcePath As String = ""
    Public arrTotalProcessedKeyword As New ArrayList()
    Public arrCompleteKeyword As New ArrayList()
    ' Category ids by _selectedIndex; index 0 is all categories.
    Public _arrUrlParamValue As New ArrayList()
    Public _selectedIndex As Integer
    Public _IntPageCounter As Integer
    Public _intRecordCount As Integer
    Public _intUrlCount As Integer
    Public CurrentRecordQueue As New Queue()
    ' The latest texts given to setStatus_processurl and setStatus_process, for the caller to show.
    Public strStatusProcessUrl As String = ""
    Public strStatusProcess As String = ""

    Private ReadOnly StatusFile As String = Path.Combine(AppContext.BaseDirectory, "status.txt")
    Private ReadOnly PageStatusFile As String = Path.Combine(AppContext.BaseDirectory, "status_page.txt")
    Private ReadOnly LogFile As String = Path.Combine(AppContext.BaseDirectory, "log.txt")

    Public Sub setStatus(ByVal value As String)
        File.WriteAllText(StatusFile, value)
    End Sub

    Public Function getStatus() As String
        Return ReadSaved(StatusFile)
    End Function

    Public Sub setStatus_page(ByVal value As String)
        File.WriteAllText(PageStatusFile, value)
    End Sub

    Public Function getStatus_page() As String
        Return ReadSaved(PageStatusFile)
    End Function

    ' The saved progress, or "" when nothing is saved.
    Private Function ReadSaved(ByVal savedFile As String) As String
        Return If(File.Exists(savedFile), File.ReadAllText(savedFile), "")
    End Function

    Public Sub setStatus_processurl(ByVal text As String)
        strStatusProcessUrl = text
    End Sub

    Public Sub setStatus_process(ByVal text As String)
        strStatusProcess = text
    End Sub

    Public Sub writeLog(ByVal text As String, ByVal append As Boolean)
        Dim line As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & text & Environment.NewLine
        If append Then
            File.AppendAllText(LogFile, line)
        Else
            File.WriteAllText(LogFile, line)
        End If
    End Sub

    ' The scraper builds the path with "\", which is taken as the folder separator on every OS.
    Public Sub WritePageSource(ByVal source As String, ByVal filePath As String)
        filePath = filePath.Replace("\", Path.DirectorySeparatorChar)
        Dim folder As String = Path.GetDirectoryName(filePath)
        If Not String.IsNullOrEmpty(folder) Then Directory.CreateDirectory(folder)
        File.WriteAllText(filePath, source)
    End Sub
End Module
