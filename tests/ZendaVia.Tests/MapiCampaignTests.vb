' PelvetorSynchKampagnen.Verarbeite_Kampagnen, called as its caller does after GCON's Connect.
Public Class MapiCampaignTests

    ''' <summary>
    ''' Only campaign 1 is incoming and current, and only campaign 2 is outgoing today on the sync
    ''' mailbox. Campaign 3 ended yesterday, so its inbox mails must be ignored.
    ''' </summary>
    Private Const Seed As String = "
INSERT INTO CODE_POS (CTPcodename, CTPindex, CTPx1, CTPx2) VALUES ('*PAR', 'KMP', 'J', 'exchange.pelvetor.test');
INSERT INTO ADRESSE (ADadnr, ADadtype, ADsube, ADemail) VALUES
 (11, 'P', 'Muster Max', 'max@kunde.test'), (12, 'P', 'Berg Eva', 'eva@kunde.test'), (13, 'P', 'Tal Udo', 'udo@kunde.test');
INSERT INTO KAMP (KPkid, KPbezeichnung, KPinout, KPdatvon, KPdatbis, KPmail, KPprojektnr) VALUES
 (1, 'Anfragen Frühjahr', 'I', current_date - 1, current_date + 1, 'anfragen@pelvetor.test', 7),
 (2, 'Angebote', 'A', current_date, current_date, 'sync@pelvetor.test', 7),
 (3, 'Vorjahr', 'I', current_date - 400, current_date - 1, 'anfragen@pelvetor.test', 7);"

    ''' <summary>
    ''' The Message-ID is built from the subject's hash, so the test mails within one run get
    ''' different ids.
    ''' </summary>
    Private Shared Function Mail(from As String, [to] As String, subject As String) As String
        Return "From: " & from & vbCrLf & "To: " & [to] & vbCrLf & "Subject: " & subject & vbCrLf &
               "Date: Mon, 1 Jun 2026 10:00:00 +0200" & vbCrLf & "Message-ID: <" & subject.GetHashCode() & "@kunde.test>" & vbCrLf & vbCrLf & "Text zu " & subject & vbCrLf
    End Function

    ''' <summary>
    ''' Connects GCON exactly as the caller does, then processes the campaigns with Docs as the
    ''' document folder. The test calls it twice to check that a repeat adds nothing.
    ''' </summary>
    Private Shared Sub Verarbeite()
        GCON.syKonstanten.gSQLserver = "127.0.0.1"
        Call New GCON.dbConnection().Connect(DB, "S")
        Call New Global.ZendaVia.PelvetorSynchKampagnen().Verarbeite_Kampagnen(Docs, True, "sync@pelvetor.test", "exchange.pelvetor.test", False)
    End Sub

    <Fact>
    Public Sub InboxAndSentMailBecomeLeadsWithCasesOnceAndSentMailLinksAllRecipients()
        Setup(Seed)
        ' The inbox path is kept because processing writes headers back into this file. The second
        ' mail comes from a sender with no address row.
        Dim inbox = Put("anfragen@pelvetor.test", "Inbox", "m1.eml", Mail("Max Muster <max@kunde.test>", "anfragen@pelvetor.test", "Anfrage Wohnung"))
        Put("anfragen@pelvetor.test", "Inbox", "m2.eml", Mail("Fremd <fremd@irgendwo.test>", "anfragen@pelvetor.test", "Frage"))
        Put("sync@pelvetor.test", "Sent Items", "s1.eml", Mail("sync@pelvetor.test", "Eva Berg <eva@kunde.test>, Udo Tal <udo@kunde.test>", "Angebot"))
        Verarbeite()

        ' Sorting by campaign and then by mail address puts the unknown sender first, Max second
        ' and the sent mail, from campaign 2, last.
        Dim k = Rows("SELECT * FROM KAMPR JOIN GFALL ON GFgfnummer = KPRgfnummer JOIN SYSTORE ON STstoreid = GFAstoreid ORDER BY KPRkid, KPRmailtel")
        Assert.Equal(3, k.Rows.Count)
        Dim r = k.Rows(1)
        ' An incoming mail gives template number -2; a sent one gives -3. The filed file must
        ' exist with exactly the size recorded in the store row.
        Assert.Equal({1L, 11L, "Muster Max", "max@kunde.test", "Anfrage Wohnung", -2, "msg"},
                     {r!kprkid, r!kpradnr, r!kprname, r!kprmailtel, r!gfbezeichnung, r!gfgfvorlagenr, r!stfiletype})
        Assert.True(File.Exists(Docs & r!stfilename.ToString()))
        Assert.Equal(CLng(r!stfilesize), New FileInfo(Docs & r!stfilename.ToString()).Length)
        ' The only participant is the sender's address, with its name as sort value and the mark
        ' P.
        Assert.Equal("11 Muster Max P", Value("SELECT string_agg(concat_ws(' ', GFVadnr, GFVsort, GFVzuskennz), ',') FROM GFALL_VTL WHERE GFVgfnummer = " & r!gfgfnummer.ToString()))
        Assert.Contains("X-BillingInformation: Anfragen", File.ReadAllText(inbox))
        Assert.Contains("X-Read: true", File.ReadAllText(inbox))
        ' Unknown sender: a lead without address and a case without participant.
        r = k.Rows(0)
        Assert.Equal({"fremd@irgendwo.test", 0L, ""}, {r!kprmailtel, r!kpradnr, r!kprname})
        Assert.Equal(0L, Value("SELECT count(*) FROM GFALL_VTL WHERE GFVgfnummer = " & r!gfgfnummer.ToString()))
        ' Sent mail: the first recipient is the lead, each recipient joins the case once.
        r = k.Rows(2)
        Assert.Equal({2L, 12L, "1", -3}, {r!kprkid, r!kpradnr, r!kprstatus, r!gfgfvorlagenr})
        ' Each of the two recipients appears once, and the first one, 12, is also the lead's
        ' address.
        Assert.Equal("12,13", Value("SELECT string_agg(GFVadnr::text, ',' ORDER BY GFVadnr) FROM GFALL_VTL WHERE GFVgfnummer = " & r!gfgfnummer.ToString()))

        ' A second run over the same mails must create no new lead or case, so both counts stay at
        ' 3.
        Verarbeite()
        Assert.Equal(3L, Value("SELECT count(*) FROM KAMPR"))
        Assert.Equal(3L, Value("SELECT count(*) FROM GFALL"))
    End Sub

End Class
