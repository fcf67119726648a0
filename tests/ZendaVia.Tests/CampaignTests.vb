' EWS campaign inquiries, from the campaign inbox to leads, business cases and the document store.
Public Class CampaignTests

    Private Const Box As String = "anfragen@pelvetor.test"

    ''' <summary>
    ''' Campaign 1 is active because its date range brackets today, and its KPmail names the mailbox
    ''' Box; campaign 2's range lies in the past. Address 7 holds the same mail address as the first
    ''' inquiry but in other letter case, and user ANF has the campaign mailbox as its mail, which
    ''' kpruser later expects.
    ''' </summary>
    Private Const Seed As String = "
INSERT INTO CODE_POS (CTPcodename, CTPindex, CTPx1, CTPmemo1) VALUES ('*PAR', 'KMP', 'J', ''), ('PORTALE', '1', '', 'immowelt.de|*|030');
INSERT INTO KAMP (KPkid, KPbezeichnung, KPinout, KPdatvon, KPdatbis, KPmail) VALUES
 (1, 'Anfragen', 'I', CURRENT_DATE - 1, CURRENT_DATE + 1, 'anfragen@pelvetor.test|Anfragen|pw'), (2, 'Alt', 'I', '2020-01-01', '2020-12-31', 'alt@pelvetor.test|Alt|pw');
INSERT INTO ADRESSE (ADadnr, ADznf1, ADvnf2, ADemail) VALUES (7, 'Muster', 'Hans', 'hans@kunde.test');
INSERT INTO BENUTZER (USRbenutzer, USRemail, USRbereichStd) VALUES ('ANF', 'anfragen@pelvetor.test', '0');"

    ''' <summary>
    ''' Writes a mail with one attachment straight into the Inbox directory of Box, as an .eml file
    ''' that the Exchange stub reads as a mail item.
    ''' </summary>
    Private Sub Mail(name As String, von As String, betreff As String, anhang As String, typ As String, inhalt As Byte())
        Dim m As New MimeKit.MimeMessage
        m.From.Add(New MimeKit.MailboxAddress("", von))
        m.To.Add(New MimeKit.MailboxAddress("Anfragen", Box))
        m.Subject = betreff
        m.Date = New DateTimeOffset(2026, 1, 15, 10, 0, 0, TimeSpan.Zero)
        Dim b As New MimeKit.BodyBuilder With {.TextBody = "Siehe Anhang"}
        b.Attachments.Add(anhang, inhalt, MimeKit.ContentType.Parse(typ))
        m.Body = b.ToMessageBody()
        Directory.CreateDirectory(Path.Combine(Store, Box, "Inbox"))
        m.WriteTo(Path.Combine(Store, Box, "Inbox", name))
    End Sub

    ''' <summary>
    ''' Each string is placed 20 points below the one before, starting at y 750. That is far more
    ''' than the 2-point baseline tolerance the PDF text extraction uses to join words, so each
    ''' string comes back as its own line.
    ''' </summary>
    Private Function Formular(ParamArray zeilen As String()) As Byte()
        Dim d As New UglyToad.PdfPig.Writer.PdfDocumentBuilder
        Dim s = d.AddPage(UglyToad.PdfPig.Content.PageSize.A4)
        Dim f = d.AddStandard14Font(UglyToad.PdfPig.Fonts.Standard14Fonts.Standard14Font.Helvetica)
        For i = 0 To zeilen.Length - 1
            s.AddText(zeilen(i), 11, New UglyToad.PdfPig.Core.PdfPoint(50, 750 - 20 * i), f)
        Next
        Return d.Build()
    End Function

    <Fact>
    Public Sub InboxMailsBecomeLeadsAndFiledCases()
        Setup(Seed)
        Mail("1 immowelt.eml", "feedback@immowelt.de", "Anfrage Wohnung", "feedback.xml", "text/xml", Text.Encoding.UTF8.GetBytes(
            "<openimmo_feedback><objekt><interessent><vorname>Hans</vorname><nachname>Muster</nachname><email>Hans@Kunde.test</email>" &
            "<tel>0664 111</tel><anfrage>Bitte um Rückruf</anfrage></interessent></objekt></openimmo_feedback>"))
        Mail("2 wix.eml", "no-reply@wixforms.com", "Neue Anfrage Carat Residences", "form.pdf", "application/pdf", Formular(
            "First name*: Eva", "Last name*: Beispiel", "E-mail*: eva@neu.test", "Phone*: 0664 222", "Message (optional): Interesse an Top 3"))
        Dim log = Pass()
        Assert.Contains("2 neue Anfragen", log)
        Assert.DoesNotContain("FEHLER", log)

        Dim r = Rows("SELECT k.*, g.GFgfnummer, s.STfilename FROM KAMPR k JOIN GFALL g ON g.GFgfnummer = k.KPRgfnummer JOIN SYSTORE s ON s.STstoreid = g.GFAstoreid ORDER BY k.KPRid")
        Assert.Equal(2, r.Rows.Count)
        ' Joins the listed columns of result row i with "|"; the column names are given in lower
        ' case.
        Dim f = Function(i As Integer, c As String) String.Join("|", c.Split(","c).Select(Function(n) r.Rows(i)(n).ToString))
        ' The inquiry is matched to address 7 although its mail address differs in letter case, so
        ' the match ignores case; kprmailtel joins mail and phone with " | ".
        Assert.Equal("1|VK|Hans Muster|Hans@Kunde.test | 0664 111|7|immowelt.de|030|ANF|Bitte um Rückruf|Anfrage Wohnung",
                     f(0, "kprkid,kprart,kprname,kprmailtel,kpradnr,kprherkunft,kprbereich,kpruser,kprbemerkungen,kprtext"))
        ' The second sender's mail address matches no ADRESSE row, hence kpradnr 0.
        Assert.Equal("VK|Eva Beispiel|eva@neu.test | 0664 222|0|wixforms.com|020|Interesse an Top 3",
                     f(1, "kprart,kprname,kprmailtel,kpradnr,kprherkunft,kprbereich,kprbemerkungen"))
        For i = 0 To 1
            Dim datei = Docs & r.Rows(i)("stfilename").ToString
            Assert.EndsWith(".eml", datei)
            Assert.Contains(CStr(r.Rows(i)("kprtext")), File.ReadAllText(datei))
        Next
        Assert.Equal(2L, Value("SELECT count(*) FROM SYSTORE WHERE STfiletype = 'eml'"))
        Assert.Equal(2, Directory.GetFiles(Docs).Length)
        ' Only the case with a known address gets a GFALL_VTL row: the case of row 0, address 7,
        ' with the person's name as sort value.
        Dim v = Rows("SELECT GFVgfnummer, GFVadnr, GFVsort FROM GFALL_VTL")
        Assert.Equal(1, v.Rows.Count)
        Assert.Equal({r.Rows(0)("gfgfnummer"), 7L, "Hans Muster"}, v.Rows(0).ItemArray)

        ' Both processed mails leave the Inbox; the stub's Delete with MoveToDeletedItems moves
        ' their files into Deleted Items.
        Assert.Empty(Files(Box, "Inbox"))
        Assert.Equal(2, Files(Box, "Deleted Items").Length)
    End Sub

End Class
