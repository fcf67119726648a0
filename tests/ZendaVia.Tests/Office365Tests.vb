' The Office 365 path (MSAL token from the sign-in stand-in, then impersonated mailboxes).
Public Class Office365Tests

    ''' <summary>
    ''' Points the ini at the Office 365 EWS address and adds the given settings. That pass ends
    ''' asynchronously, so this waits for its end marker in the log instead of relying on what Pass
    ''' returns.
    ''' </summary>
    Private Function Run365(ParamArray settings As String()) As String
        Pass({"Exchange-Server=https://outlook.office365.com/EWS/Exchange.asmx"}.Concat(settings).ToArray())
        Return WaitForEnd()
    End Function

    ' An RFC 822 mail with a text part and attachments given as {content type, file name, body[, "base64"]}.
    Private Function Mail(von As String, an As String, betreff As String, ParamArray teile As String()()) As String
        ' Every part is separated by the boundary "b". A part with a fourth element only gets the
        ' base64 header, so its body must already be encoded.
        Return "From: " & von & vbCrLf & "To: " & an & vbCrLf & "Subject: " & betreff & vbCrLf & "Date: Tue, 15 Dec 2026 10:00:00 +0100" & vbCrLf &
            "MIME-Version: 1.0" & vbCrLf & "Content-Type: multipart/mixed; boundary=""b""" & vbCrLf & vbCrLf &
            "--b" & vbCrLf & "Content-Type: text/plain" & vbCrLf & vbCrLf & "Siehe Anhang" & vbCrLf &
            String.Concat(teile.Select(Function(t) "--b" & vbCrLf & "Content-Type: " & t(0) & vbCrLf & "Content-Disposition: attachment; filename=""" & t(1) & """" & vbCrLf &
                If(t.Length > 3, "Content-Transfer-Encoding: base64" & vbCrLf, "") & vbCrLf & t(2) & vbCrLf)) & "--b--" & vbCrLf
    End Function

    <Fact>
    Public Sub ContactSyncWorksInTheImpersonatedMailbox()
        ' The ADaeda of address 1 lies far in the future, so it counts as changed after any last
        ' run and is pushed.
        Setup("INSERT INTO ADRESSE (ADadnr, ADadtype, ADznf1, ADvnf2, ADemail, ADtitel, ADtitelB, ADland, ADaeda) VALUES (1, 'P', 'Muster', 'Hans', 'hans@kunde.test', '0', '0', 'A', '2099-01-01');")
        ' The impersonated mailbox's folder must exist in the store. The assertions then show the
        ' contact written there and nothing in the sync mailbox. The Address property 32847
        ' carries the address number that links contact and row.
        Directory.CreateDirectory(Store & "/office@pelvetor.test")
        Dim text = Run365("Exchange-Mailbox1=office@pelvetor.test|x|y")
        Assert.Contains("O chg - Hans Muster (1)", text)
        Assert.Empty(Files("sync@pelvetor.test", "Contacts"))
        Dim c = File.ReadAllText(Files("office@pelvetor.test", "Contacts").Single())
        Assert.Contains("<Surname>Muster</Surname>", c)
        Assert.Contains(">hans@kunde.test</Email>", c)
        Assert.Contains("<Property set=""Address"" id=""32847"">1</Property>", c)

        ' Both, in one pass: a row without a contact is pushed, a contact without a number becomes an address and gets
        ' its number, a contact changed after its row updates the row, the row marked deleted turns its contact Personal, and
        ' an item that is not a contact, listed first, is passed over.
        Exec(DB, "INSERT INTO ADRESSE (ADadnr, ADadtype, ADznf1, ADvnf2, ADemail, ADtitel, ADtitelB, ADland, ADaeda) VALUES
 (2, 'P', 'Klein', 'Karl', 'karl@kunde.test', '0', '0', 'A', '2099-01-01'), (3, 'P', 'Alt', 'Otto', 'otto@kunde.test', '0', '0', 'A', '2020-01-01');
UPDATE ADRESSE SET ADloek = '*' WHERE ADadnr = 1")
        ' Otto's contact carries number 3, whose row has an old ADaeda, so the contact is the
        ' newer side and its surname must replace the row's.
        Put("office@pelvetor.test", "Contacts", "Otto.contact", "<Contact><GivenName>Otto</GivenName><Surname>Altmann</Surname><DisplayName>Otto Altmann</DisplayName>" &
            "<Sensitivity>Normal</Sensitivity><Email key=""EmailAddress1"">otto@kunde.test</Email><Property set=""Address"" id=""32847"">3</Property></Contact>")
        ' The name starts with "Aaa", so this non-contact item is listed before the contacts and
        ' must be skipped without ending the pass.
        Put("office@pelvetor.test", "Contacts", "Aaa Notiz.eml", "From: office@pelvetor.test" & vbCrLf & "Subject: Notiz" & vbCrLf & vbCrLf & "Text" & vbCrLf)
        ' This contact has no Address property, so the pass must create an address, write its
        ' number back into this file and add the address to the group set as Group-1.
        Dim neu = Put("office@pelvetor.test", "Contacts", "Neu.contact", "<Contact><GivenName>Nina</GivenName><Surname>Neu</Surname><DisplayName>Nina Neu</DisplayName>" &
            "<Sensitivity>Normal</Sensitivity><Email key=""EmailAddress1"">nina@kunde.test</Email></Contact>")
        ' Direction-1=Both overrides the ini default "One", which pushed rows only.
        text = Run365("Exchange-Mailbox1=office@pelvetor.test|x|y", "Direction-1=Both")
        Dim adnr = Value("SELECT ADadnr FROM ADRESSE WHERE ADznf1 = 'Neu' AND ADvnf2 = 'Nina' AND ADemail = 'nina@kunde.test'")
        Assert.NotNull(adnr)
        ' In the log, "C" lines come from the contact side and show display name and name with the
        ' address number. "O" lines come from the database side.
        Assert.Contains("C add - Nina Neu | Nina Neu (" & adnr & ")", text)
        Assert.Contains("<Property set=""Address"" id=""32847"">" & adnr & "</Property>", File.ReadAllText(neu))
        Assert.Equal(1L, Value("SELECT count(*) FROM GRUPPE_MBR WHERE GRMgruppe = 'EXCHANGE' AND GRMadnr = " & adnr))
        Assert.Contains("O chg - Karl Klein (2)", text)
        ' Exactly one contact may hold number 2, so pushing a row does not duplicate it.
        Assert.Single(Files("office@pelvetor.test", "Contacts"), Function(f) File.ReadAllText(f).Contains("<Property set=""Address"" id=""32847"">2</Property>"))
        Assert.Contains("C chg - Otto Altmann | Otto Altmann (3)", text)
        Assert.Equal("Altmann", Value("SELECT ADznf1 FROM ADRESSE WHERE ADadnr = 3"))
        ' The row marked with ADloek '*' logs "(*)". Its contact is kept and set to Personal
        ' rather than deleted.
        Assert.Contains("O (*) - Hans Muster (1)", text)
        Assert.Contains("<Sensitivity>Personal</Sensitivity>", File.ReadAllText(Files("office@pelvetor.test", "Contacts").Single(Function(f) File.ReadAllText(f).Contains(">hans@kunde.test<"))))
    End Sub

    <Fact>
    Public Sub InquiryAndDefectMailsBecomeRecordsAndLeaveTheInbox()
        ' This random tag goes into the project name, so the confirmation from this run can be
        ' picked out of the shared SMTP log.
        Dim kennung = Guid.NewGuid().ToString("N").Substring(0, 8)
        ' PC4 holds host, port and a flag for SMTP. VORLAGEN_AT/MNG names the template built
        ' below, while VORLAGEN/MNG names a file that is never created. The confirmation checked
        ' below therefore has to come from mng.msg.
        Setup("
INSERT INTO CODE_POS (CTPcodename, CTPindex, CTPtext, CTPtxt1, CTPx1, CTPz1) VALUES ('*PAR', 'KMP', '', '', 'J', 0), ('*PAR', 'MNG', '', '', '', 2),
 ('*PAR', 'PC4', '', '', '127.0.0.1|2525|N', 0), ('RAUM', '2', 'Kueche', '', '', 0), ('VORLAGEN_AT', 'MNG', '', 'mng.msg', '', 0), ('VORLAGEN', 'MNG', '', 'fehlt.msg', '', 0);
INSERT INTO KAMP (KPkid, KPbezeichnung, KPinout, KPdatvon, KPdatbis, KPmail) VALUES
 (1, 'Anfragen', 'I', current_date - 1, current_date + 1, 'anfrage@pelvetor.test|x|y'), (2, 'Maengel', 'M', current_date - 1, current_date + 1, 'maengel@pelvetor.test|x|y');
INSERT INTO PROJEKT VALUES (100, 'Seeblick " & kennung & "', '010', 'AT', 'maengel@pelvetor.test', 'MB');
INSERT INTO TOPS VALUES (100, 'T1', 'EG');
INSERT INTO KVK VALUES (100, 'T1', 10, 11);
INSERT INTO ADRESSE (ADadnr, ADadtype, ADanrede, ADtitel, ADznf1, ADvnf2, ADsube, ADemail, ADaeda) VALUES (10, 'P', '2', '0', 'Eigen', 'Eva', 'Eigen Eva', 'eva@kunde.test', '2000-01-01'),
 (11, 'P', '1', '0', 'Eigen', 'Emil', 'Eigen Emil', '', '2000-01-01'), (20, 'P', '1', '0', 'Sucher', 'Sam', 'Sucher Sam', 'sam@kunde.test', '2000-01-01');")
        ' The subject check below shows &P becoming the project name and &T the unit. The
        ' salutation check shows &A becoming the greeting for the owner with ADanrede '2'.
        Using m As New MsgKit.Email(New MsgKit.Sender("maengel@pelvetor.test", "Pelvetor"), "Mangel &P &T")
            m.BodyHtml = "<html><body><p>&amp;A,</p><p>Ihre Meldung: &amp;B</p></body></html>"
            m.Save(Work & "/mng.msg")
        End Using
        ' Each mail also carries an attached mail, which has no content type.
        Dim weiter = {"message/rfc822", "weiter.eml", "From: eva@kunde.test" & vbCrLf & "Subject: Vorher" & vbCrLf & vbCrLf & "Text" & vbCrLf}
        ' The portal sender has no address row. The lead's name, mail, phone and question come
        ' from the attached feedback XML, and oobj_id "100-T1" names project and unit.
        Put("anfrage@pelvetor.test", "Inbox", "anfrage.eml", Mail("Portal <noreply@portal.test>", "anfrage@pelvetor.test", "Anfrage Seeblick T1", weiter,
            {"application/xml", "feedback.xml", "<openimmo_feedback><objekt><oobj_id>100-T1</oobj_id><interessent><vorname>Sam</vorname><nachname>Sucher</nachname>" &
             "<email>sam@kunde.test</email><tel>0664 1</tel><anfrage>Ist T1 frei?</anfrage></interessent></objekt></openimmo_feedback>"}))
        ' The XML names project, unit, reporting address 10, room code 2 and a contact person with
        ' no address yet. The image part is base64 encoded.
        Put("maengel@pelvetor.test", "Inbox", "mangel.eml", Mail("app@pelvetor.test", "maengel@pelvetor.test", "Mangel erfasst T1", weiter,
            {"application/xml", "mangel.xml", "<mangel><projektnummer>100</projektnummer><einheitennummer>T1</einheitennummer><adressnummer>10</adressnummer>" &
             "<email>eva@kunde.test</email><mangelart>2</mangelart><raum>2</raum><beschreibung>Riss in der Wand</beschreibung>" &
             "<kontakt><name>Helfer</name><vorname>Hugo</vorname><email>hugo@kunde.test</email></kontakt></mangel>"},
            {"image/jpeg", "foto.jpg", "/9j/4AAQ", "base64"}))
        ' No mailbox settings are added. The mailboxes and their credentials come from the KPmail
        ' column of the two campaigns.
        Dim text = Run365()

        ' Inquiry: lead, case with the filed .eml, participant for the known sender.
        Dim k = Rows("SELECT * FROM KAMPR").Rows.Cast(Of DataRow).Single()
        ' The area code comes from the project, and address 20 is found through the interested
        ' party's e-mail. The mail text joins e-mail and phone with " | ".
        Assert.Equal({"1", "VK", "100", "T1", "010", "20", "Sam Sucher", "sam@kunde.test | 0664 1", "Ist T1 frei?"},
                     {k!KPRkid, k!KPRart, k!KPRprojektnr, k!KPReinheitennr, k!KPRbereich, k!KPRadnr, k!KPRname, k!KPRmailtel, k!KPRbemerkungen}.Select(Function(o) o.ToString()))
        Dim eml = Value("SELECT STfilename FROM GFALL JOIN SYSTORE ON STstoreid = GFAstoreid WHERE GFgfnummer = " & k!KPRgfnummer & " AND GFprojektnr = 100")
        Assert.Contains("Subject: Anfrage Seeblick T1", File.ReadAllText(Docs & eml))
        Assert.Equal(20L, Value("SELECT GFVadnr FROM GFALL_VTL WHERE GFVgfnummer = " & k!KPRgfnummer))
        ' A processed mail is moved to Deleted Items, not removed.
        Assert.Empty(Files("anfrage@pelvetor.test", "Inbox"))
        Assert.Single(Files("anfrage@pelvetor.test", "Deleted Items"))

        ' Defect report: defect, new contact address, image, case with both buyers, confirmation over SMTP.
        Dim d = Rows("SELECT * FROM MAENGEL").Rows.Cast(Of DataRow).Single()
        ' The floor comes from TOPS and the reporter's name from address 10. Both owners come from
        ' KVK, and the person responsible comes from the project.
        Assert.Equal({"100", "T1", "EG", "Eigen Eva", "10", "11", "MB", "2", "2", "Riss in der Wand"},
                     {d!MNGprojektnr, d!MNGeinheitennr, d!MNGgeschoss, d!MNGgemeldet_von, d!MNGadnrEH, d!MNGadnr2EH, d!MNGzustaendig, d!MNGmangelart, d!MNGraum, d!MNGbeschreibung}.Select(Function(o) o.ToString()))
        ' The contact person becomes a new address with a number above the seeded 20, linked to
        ' the defect.
        Assert.Equal(d!MNGadnr, Value("SELECT ADadnr FROM ADRESSE WHERE ADznf1 = 'Helfer' AND ADvnf2 = 'Hugo' AND ADemail = 'hugo@kunde.test' AND ADadnr > 20"))
        ' The image is filed as a store row of type jpg linked to the defect. Its bytes must equal
        ' the decoded attachment.
        Dim bild = Value("SELECT STfilename FROM DOK_MNG JOIN SYSTORE ON STstoreid = DMGstoreid WHERE STfiletype = 'jpg' AND DMGmngid = " & d!MNGid)
        Assert.Equal(New Byte() {&HFF, &HD8, &HFF, &HE0, 0, &H10}, File.ReadAllBytes(Docs & bild))
        Dim gf = Rows("SELECT * FROM GFALL WHERE GFlink = 'MG' AND GFmangelId = " & d!MNGid).Rows.Cast(Of DataRow).Single()
        Assert.Equal(d!MNGgfnummer, gf!GFgfnummer)
        Assert.True(File.Exists(Docs & Value("SELECT STfilename FROM SYSTORE WHERE STfiletype = 'eml' AND STstoreid = " & gf!GFAstoreid)))
        ' The defect's case gets both owners from KVK as participants.
        Assert.Equal("10,11", Value("SELECT string_agg(GFVadnr::text, ',' ORDER BY GFVadnr) FROM GFALL_VTL WHERE GFVgfnummer = " & gf!GFgfnummer))
        ' The SMTP log grows across runs. Splitting it into messages and taking the last one with
        ' this run's tag selects the confirmation just sent, addressed to the owner and copied to
        ' the contact.
        Dim gesendet = File.ReadAllText("/tmp/zendavia-smtp.log").Split({"MESSAGE FOLLOWS"}, StringSplitOptions.None).Last(Function(s) s.Contains(kennung))
        Assert.Contains("Subject: Mangel Seeblick " & kennung & " T1", gesendet)
        Assert.Contains("To: eva@kunde.test", gesendet)
        Assert.Contains("Cc: hugo@kunde.test", gesendet)
        Assert.Contains("Sehr geehrte Frau Eigen", gesendet)
        Assert.Empty(Files("maengel@pelvetor.test", "Inbox"))
        Assert.Single(Files("maengel@pelvetor.test", "Deleted Items"))
        ' Any error line from the pass fails the test, even when every record was written.
        Assert.DoesNotContain("FEHLER", text)
    End Sub

End Class
