<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Lays out what a pass needs (database from GBO's schema, mailbox store, document folder, ZendaVia.ini beside the exe)
' and starts ZendaVia in its test mode, as Main does.
Public Module TestEnv
    Public ReadOnly ExeDir As String = Path.GetDirectoryName(New Uri(GetType(Global.ZendaVia.ZendaVia).Assembly.CodeBase).LocalPath)
    Private ReadOnly Kennung As String = "zv" & (ExeDir.GetHashCode() And &HFFFFFF)
    Public ReadOnly Work As String = Path.Combine(Path.GetTempPath(), Kennung)
    Public ReadOnly Store As String = Work & "/store"
    Public ReadOnly Docs As String = Work & "/docs/"
    Public ReadOnly Property LogFile As String
        Get
            Return ExeDir & "/Log/ZendaVia_" & Now.ToString("yyyyMMdd") & ".log"
        End Get
    End Property
    Public ReadOnly DB As String = Kennung

    Public Class Service
        Inherits Global.ZendaVia.ZendaVia
        Public Sub Halt()
            OnStop()
        End Sub
    End Class

    ' Fresh database (schema + seed), store, documents, temp folder, log and LastRun.
    Public Sub Setup(Optional seed As String = "")
        Directory.SetCurrentDirectory("/")
        If Directory.Exists(Work) Then Directory.Delete(Work, True)
        Directory.CreateDirectory(Docs)
        Directory.CreateDirectory(Store & "/sync@pelvetor.test")
        Environment.SetEnvironmentVariable("ZENDAVIA_MAILSTORE", Store)
        GCON.syKonstanten.gUserApplPath = Work & "/appl"
        GCON.syKonstanten.gTempPath = GCON.syKonstanten.gUserApplPath & "\temp"
        GCON.syFunktionen.CreateDirectory(GCON.syKonstanten.gTempPath)
        File.Delete(LogFile)
        File.Delete(ExeDir & "/ZendaVia.LastRun")
        Npgsql.NpgsqlConnection.ClearAllPools()
        Exec("postgres", "DROP DATABASE IF EXISTS " & DB & " WITH (FORCE)")
        Exec("postgres", "CREATE DATABASE " & DB)
        Exec(DB, File.ReadAllText(ExeDir & "/schema.sql") & seed)
    End Sub

    Private Function Open(name As String) As Npgsql.NpgsqlConnection
        Dim c As New Npgsql.NpgsqlConnection("Host=127.0.0.1;Database=" & name)
        c.Open()
        Return c
    End Function

    Public Sub Exec(name As String, sql As String)
        Using c = Open(name), cmd = c.CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Function Rows(sql As String) As DataTable
        Using c = Open(DB), a As New Npgsql.NpgsqlDataAdapter(sql, c)
            Dim t As New DataTable
            a.Fill(t)
            Return t
        End Using
    End Function

    Public Function Value(sql As String) As Object
        Dim t = Rows(sql)
        Return If(t.Rows.Count = 0, Nothing, t.Rows(0)(0))
    End Function

    ' ZendaVia.ini beside the exe: EWS path on database DB, one-way, every element set; "Element=value" overrides, "Element=" drops one.
    Public Sub WriteIni(ParamArray settings As String())
        Dim e As New Dictionary(Of String, String) From {
            {"Exchange-EWS", "4"}, {"Exchange-Server", "https://exchange.pelvetor.test/EWS/Exchange.asmx"},
            {"Exchange-Mailbox", "sync@pelvetor.test|Sync|geheim"}, {"Pelvetor-DB1", "127.0.0.1|" & DB},
            {"Exchange-Folder1", "Contacts"}, {"FilePath-1", Docs}, {"DokPath-1", Work}, {"Direction-1", "One"},
            {"Group-1", "EXCHANGE"}, {"Pelvetor-DB2", ""}, {"Exchange-Folder2", ""}, {"Pelvetor-DB3", ""}, {"Exchange-Folder3", ""},
            {"Exchange-Infotype", "ALL"}, {"Zeit-Von", "00:00"}, {"Zeit-Bis", "23:59"}, {"Intervall", "0"},
            {"Debug", "False"}, {"Limit", "False"}, {"Select", "ALL"}}
        For Each s In settings
            Dim kv = s.Split({"="c}, 2)
            If kv(1) = "" AndAlso Not kv(0).StartsWith("Pelvetor-DB") AndAlso Not kv(0).StartsWith("Exchange-Folder") Then e.Remove(kv(0)) Else e(kv(0)) = kv(1)
        Next
        File.WriteAllText(ExeDir & "/ZendaVia.ini", "<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf & "<Pelvetor>" &
            String.Concat(e.Select(Function(p) "<" & p.Key & ">" & Security.SecurityElement.Escape(p.Value) & "</" & p.Key & ">")) & "</Pelvetor>")
    End Sub

    ' One test-mode start (Intervall 0 runs one pass inside OnStart); returns what it logged. Logfill writes each line
    ' to the day's log file and to the console; this reads the console's copy, which holds this start's lines only.
    Public Function Pass(ParamArray settings As String()) As String
        WriteIni(settings)
        Output = New StringWriter
        Console.SetOut(TextWriter.Synchronized(Output))
        LastService = New Service
        LastService.StartCmdLine({"test"})
        Return Log()
    End Function
    Public LastService As Service
    Private Output As New StringWriter

    Public Function Log() As String
        Return Output.ToString()
    End Function

    ' The Office 365 pass is an Async Sub: wait for its end.
    Public Function WaitForEnd() As String
        Dim t = Now.AddSeconds(60)
        While Now < t AndAlso Not Log().Contains("Verarbeite_DB - ende")
            Threading.Thread.Sleep(200)
        End While
        Return Log()
    End Function

    ' A mail (RFC 822 text) or contact file in a mailbox folder of the store.
    Public Function Put(mailbox As String, folder As String, name As String, content As String) As String
        Dim d = Path.Combine(Store, mailbox, folder)
        Directory.CreateDirectory(d)
        File.WriteAllText(Path.Combine(d, name), content)
        Return Path.Combine(d, name)
    End Function

    Public Function Files(mailbox As String, folder As String) As String()
        Dim d = Path.Combine(Store, mailbox, folder)
        Return If(Directory.Exists(d), Directory.GetFiles(d), New String() {})
    End Function
End Module
