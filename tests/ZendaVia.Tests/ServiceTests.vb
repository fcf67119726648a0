' Job 1: start, schedule and stop of the service.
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
    Public Sub NoPassOutsideTheTimeWindow()
        Setup(Seed)
        Dim text = Pass("Zeit-Von=00:00", "Zeit-Bis=00:00")
        Assert.Contains("ZendaVia wurde gestartet", text)
        Assert.DoesNotContain("Synchronisieren", text)
    End Sub

    <Fact>
    Public Sub MissingRequiredElementIsLoggedAndNoPassRuns()
        Setup(Seed)
        Dim text = Pass("Exchange-Infotype=")
        Assert.Contains("Fehler in Konfigurationsdatei ZendaVia.ini", text)
        Assert.DoesNotContain("Synchronisieren", text)
    End Sub

End Class
