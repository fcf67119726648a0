' Start, schedule and stop of the service.
Public Class ServiceTests

    Private Const Seed As String = "
INSERT INTO ADRESSE (ADadnr, ADadtype, ADznf1, ADvnf2, ADemail, ADtitel, ADtitelB, ADland, ADaeda) VALUES
 (1, 'P', 'Alt', 'Anna', 'anna@kunde.test', '0', '0', 'A', '2020-01-01'),
 (2, 'P', 'Neu', 'Nina', 'nina@kunde.test', '0', '0', 'A', '2099-01-01');"

    <Fact>
    Public Sub PassRunsAndOnStopWritesLastRunThatTheNextStartReads()
        Setup(Seed)
        Dim first = Pass()
        Assert.Contains("ZendaVia wurde gestartet", first)
        Assert.Contains("Synchronisieren 2 Adressen", first)
        LastService.Halt()
        Assert.Contains("<LastRun>", File.ReadAllText(ExeDir & "/ZendaVia.LastRun"))
        Assert.Contains("ZendaVia wurde gestoppt", Log())
        Assert.Matches("(?s)ZendaVia wurde gestartet.*Synchronisieren 2 Adressen.*ZendaVia wurde gestoppt", File.ReadAllText(LogFile))
        ' The next start filters on the LastRun it reads: only the address changed after it is left.
        Assert.Contains("Synchronisieren 1 Adressen", Pass())
    End Sub

    <Fact>
    Public Sub PassRunsOnlyInsideTheTimeWindowAlsoOneOverMidnight()
        Setup(Seed)
        ' Outside a window that leaves out midnight, the single-pass start returns without a pass.
        Dim aussen = If(Now.Hour < 12, "18", "06")
        Dim start = Task.Run(Function() Pass("Zeit-Von=" & aussen & ":00", "Zeit-Bis=" & aussen & ":01"))
        Assert.True(start.Wait(30000), "OnStart hangs")
        Assert.Contains("ZendaVia wurde gestartet", start.Result)
        Assert.DoesNotContain("Synchronisieren", start.Result)
        ' Inside a window whose start lies after its end, the pass runs.
        start = Task.Run(Function() Pass(If(Now.Hour < 12, {"Zeit-Von=23:00", "Zeit-Bis=12:30"}, {"Zeit-Von=11:30", "Zeit-Bis=01:00"})))
        Assert.True(start.Wait(30000), "OnStart hangs")
        Assert.Contains("Synchronisieren 2 Adressen", start.Result)
    End Sub

    <Fact>
    Public Sub MissingRequiredElementIsLoggedAndNoPassRuns()
        Setup(Seed)
        Dim text = Pass("Exchange-Infotype=")
        Assert.Contains("Fehler in Konfigurationsdatei ZendaVia.ini", text)
        Assert.DoesNotContain("Synchronisieren", text)
    End Sub

End Class
