''' <summary>
''' Holds process-wide state: the server name, the open connection and its mode, the user, the
''' paths, and the code-table cache, whose three columns the module constructor creates before
''' InitCodetabelle fills them.
''' </summary>
Public Module syKonstanten

    Public gSQLserver As String = ""
    Public gCnn As NpgsqlConnection
    Public gDBsql As String = ""
    Public gWinUser As String = ""
    Public gFilePath As String = ""
    Public gUserApplPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ZendaVia")
    Public gTempPath As String = gUserApplPath & "\temp"
    Public gDTcodepos As New DataTable

    Sub New()
        gDTcodepos.Columns.Add("CodeName")
        gDTcodepos.Columns.Add("CodeIndex")
        gDTcodepos.Columns.Add("CodeText")
    End Sub

End Module
