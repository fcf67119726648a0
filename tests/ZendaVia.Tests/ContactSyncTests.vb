' EWS contact sync between ADRESSE rows and the contacts of the mailbox's folder Contacts.
Public Class ContactSyncTests

    Private Const Box As String = "sync@pelvetor.test"

    ''' <summary>
    ''' Quoted SQL timestamp with second precision. The tests set ADaeda an hour or more ahead so
    ''' that a row counts as changed after its contact file was written.
    ''' </summary>
    Private Shared Function Stamp(d As Date) As String
        Return "'" & d.ToString("yyyy-MM-dd HH:mm:ss") & "'"
    End Function

    ' A contact file's entries of one kind (Email, Phone, Address, Property): attribute values and text, "|"-joined.
    Private Shared Function Werte(c As XElement, art As String) As String
        ' For <Phone key="HomePhone">01 111</Phone> this gives HomePhone|01 111. Attributes come
        ' in file order, then the text; empty values are dropped, and entries are joined with ";".
        Return String.Join(";", c.Elements(art).Select(Function(e) String.Join("|", e.Attributes.Select(Function(a) a.Value).Concat({e.Value}).Where(Function(s) s <> ""))))
    End Function

    Private Shared Function Felder(r As DataRow, ParamArray namen As String()) As String
        Return String.Join("|", namen.Select(Function(n) r(n).ToString))
    End Function

    <Fact>
    Public Sub RowBecomesContactALaterChangeUpdatesItAndDeletionRemovesIt()
        ' Row 100 is the company that row 5 points to through ADfadnr, and it supplies CompanyName
        ' and the Business address. Its land CH resolves to Schweiz through LAND, while row 5's
        ' land A has no LAND code, so the Home address carries no country.
        Setup("
INSERT INTO CODE_POS (CTPcodename, CTPindex, CTPtext) VALUES ('TITEL', '1', 'Dr.'), ('TITELB', '2', 'MBA'), ('LAND', 'CH', 'Schweiz');
INSERT INTO ADRESSE (ADadnr, ADadtype, ADsube, ADstrasse, ADplz, ADort, ADland, ADaeda) VALUES (100, 'F', 'Muster AG', 'Bahnhofstr. 1', '8000', 'Zürich', 'CH', '1999-01-01');
INSERT INTO ADRESSE (ADadnr, ADadtype, ADznf1, ADvnf2, ADtitel, ADtitelB, ADfadnr, ADemail, ADstrasse, ADplz, ADort, ADland, ADtelp, ADtelf, ADmobil2, ADaeda)
 VALUES (5, 'P', 'Muster', 'Hans', '1', '2', 100, 'hans@muster.test', 'Gasse 2', '1010', 'Wien', 'A', '01 111', '01 222', '0664 333', '2020-01-01');
INSERT INTO AD_CI VALUES (5, '003', 'hans@privat.test'), (5, '001', '01 444');")
        Assert.Contains("Synchronisieren 1 Adressen", Pass())
        Dim datei = Assert.Single(Files(Box, "Contacts"))
        Dim c = XElement.Load(datei)
        Assert.Equal("Hans|Muster|Dr. Hans Muster|Muster AG|Normal", String.Join("|", {c.<GivenName>.Value, c.<Surname>.Value, c.<DisplayName>.Value, c.<CompanyName>.Value, c.<Sensitivity>.Value}))
        ' AD_CI kind 003 gives EmailAddress2 and kind 001 gives OtherTelephone; each mail entry's
        ' name is the contact's display name followed by its address in brackets.
        Assert.Equal("EmailAddress1|Dr. Hans Muster (hans@muster.test)|hans@muster.test;EmailAddress2|Dr. Hans Muster (hans@privat.test)|hans@privat.test", Werte(c, "Email"))
        Assert.Equal("Home|Gasse 2|1010|Wien;Business|Bahnhofstr. 1|8000|Zürich|Schweiz", Werte(c, "Address"))
        Assert.Equal("HomePhone|01 111;BusinessPhone|01 222;MobilePhone|0664 333;OtherTelephone|01 444", Werte(c, "Phone"))
        ' The Address-set property 32847 holds the row number 5, and tags 14917 and 14853 hold the
        ' TITEL and TITELB texts.
        Assert.Equal("Address|32847|5;14917|Dr.;14853|MBA", Werte(c, "Property"))

        ' A row changed after its contact updates that contact; the title removed drops it from the name.
        Exec(DB, "UPDATE ADRESSE SET ADznf1 = 'Meier', ADtitel = '0', ADtelp = '01 999', ADaeda = " & Stamp(Now.AddHours(1)) & " WHERE ADadnr = 5;
UPDATE AD_CI SET ACIkontakt = 'hans@neu.test' WHERE ACIart = '003'")
        Pass()
        ' The same file is rewritten in place although DisplayName changed, because the stub's
        ' Update writes to the file chosen when the contact was first saved.
        Assert.Equal(datei, Assert.Single(Files(Box, "Contacts")))
        c = XElement.Load(datei)
        Assert.Equal("Meier|Hans Meier", c.<Surname>.Value & "|" & c.<DisplayName>.Value)
        Assert.Equal("EmailAddress1|Hans Meier (hans@muster.test)|hans@muster.test;EmailAddress2|Hans Meier (hans@neu.test)|hans@neu.test", Werte(c, "Email"))
        Assert.Contains("HomePhone|01 999;", Werte(c, "Phone"))
        ' With ADtitel 0 there is no TITEL code, so the tag 14917 entry is gone while 14853 stays.
        Assert.Equal("Address|32847|5;14853|MBA", Werte(c, "Property"))

        ' A row marked deleted moves its contact to Deleted Items.
        Exec(DB, "UPDATE ADRESSE SET ADloek = '*', ADaeda = " & Stamp(Now.AddHours(2)) & " WHERE ADadnr = 5")
        Assert.Contains("O del - Hans Meier (5)", Pass())
        Assert.Empty(Files(Box, "Contacts"))
        ' The contact is moved as it is, still carrying the surname from the second pass.
        Assert.Equal("Meier", XElement.Load(Assert.Single(Files(Box, "Deleted Items"))).<Surname>.Value)
    End Sub

    <Fact>
    Public Sub BothModeNewContactBecomesRowItsChangeUpdatesTheRowAndDeletionMakesItPersonal()
        Setup("INSERT INTO CODE_POS (CTPcodename, CTPindex, CTPtext) VALUES ('TITEL', '1', 'Dr.'), ('TITEL', '2', 'Mag.');
INSERT INTO ADRESSE (ADadnr, ADadtype, ADznf1, ADvnf2, ADemail, ADtitel, ADtitelB, ADland, ADaeda) VALUES (7, 'P', 'Klein', 'Karl', 'karl@kunde.test', '0', '0', 'A', '2020-01-01');")
        ' This contact drives the conversions checked below. HomePhone (0316) 123/45 becomes 0316
        ' 12345, PostalCode CH-8001 splits into land CH and zip 8001, and tag 14917 with its Dr.
        ' gives anrede 1 and title 1. CompanyName lands at the start of adbemerkung.
        Dim datei = Put(Box, "Contacts", "Berger.contact", "<Contact><GivenName>Max</GivenName><Surname>Berger</Surname><DisplayName>Max Berger</DisplayName>" &
            "<CompanyName>Berger GmbH</CompanyName><Email key=""EmailAddress1"">max@berger.test</Email><Email key=""EmailAddress2"">max@privat.test</Email>" &
            "<Phone key=""HomePhone"">(0316) 123/45</Phone><Phone key=""OtherTelephone"">0316 777</Phone>" &
            "<Address key=""Home"" Street=""Seeweg 3"" PostalCode=""CH-8001"" City=""Zürich"" /><Property tag=""14917"">Herr Dr.</Property></Contact>")
        ' An item that is not a contact, listed first, is passed over.
        Put(Box, "Contacts", "Aaa Notiz.eml", "From: sync@pelvetor.test" & vbCrLf & "Subject: Notiz" & vbCrLf & vbCrLf & "Text" & vbCrLf)
        Dim text = Pass("Direction-1=Both")
        Assert.Contains("C add - Max Berger | Max Berger (", text)
        ' The row without a contact is pushed in Both mode too, and its contact carries its number.
        Assert.Contains("O chg - Karl Klein (7)", text)
        ' The contact created for row 7 is the only other .contact file, found by excluding datei.
        Assert.Contains("Address|32847|7", Werte(XElement.Load(Files(Box, "Contacts").Single(Function(f) f <> datei AndAlso f.EndsWith(".contact"))), "Property"))
        Dim r = Assert.Single(Rows("SELECT * FROM ADRESSE WHERE ADadnr <> 7").Rows.Cast(Of DataRow))
        Dim adnr = r("adadnr").ToString
        Assert.Equal("P|1|1|Berger|Max|Berger Max, Dr.|Seeweg 3|CH|8001|Zürich|0316 12345|max@berger.test",
                     Felder(r, "adadtype", "adanrede", "adtitel", "adznf1", "advnf2", "adsube", "adstrasse", "adland", "adplz", "adort", "adtelp", "ademail"))
        Assert.StartsWith("Berger GmbH" & vbCrLf, r("adbemerkung").ToString)
        ' OtherTelephone becomes AD_CI kind 001 and EmailAddress2 kind 003, the reverse of the
        ' mapping seen in the first test.
        Assert.Equal("001|0316 777;003|max@privat.test", String.Join(";", Rows("SELECT ACIart, ACIkontakt FROM AD_CI WHERE ACIadnr = " & adnr & " ORDER BY ACIart").Rows.Cast(Of DataRow).Select(Function(x) Felder(x, "aciart", "acikontakt"))))
        Assert.Equal(1L, Value("SELECT count(*) FROM GRUPPE_MBR WHERE GRMhgruppe = '0' AND GRMprojektnr = 0 AND GRMgruppe = 'EXCHANGE' AND GRMzusendekez = 'P' AND GRMadnr = " & adnr))
        ' The number is written back into the same contact file, and the row takes its change time.
        Dim c = XElement.Load(datei)
        Assert.Equal(adnr, c.Elements("Property").Single(Function(e) e.@set = "Address" AndAlso e.@id = "32847").Value)
        ' The row's change time equals the file's write time to the second; the "s" format drops
        ' fractions.
        Assert.Equal(File.GetLastWriteTime(datei).ToString("s"), CDate(r("adaeda")).ToString("s"))

        ' The contact changed after its row: the row and its AD_CI entries follow (003 changed, 001 gone).
        c.<Surname>.Value = "Berger-Huber"
        c.Elements("Phone").First(Function(e) e.@key = "HomePhone").Value = "0316 999"
        c.Elements("Phone").First(Function(e) e.@key = "OtherTelephone").Remove()
        c.Elements("Email").First(Function(e) e.@key = "EmailAddress2").Value = "max@neu.test"
        c.Save(datei)
        ' Setting the write time five minutes ahead makes the contact newer than the row's ADaeda,
        ' so this pass takes the contact's side; in the stub LastModifiedTime is this write time.
        File.SetLastWriteTime(datei, Now.AddMinutes(5))
        Assert.Contains("C chg - Max Berger | Max Berger-Huber (" & adnr & ")", Pass("Direction-1=Both"))
        r = Assert.Single(Rows("SELECT * FROM ADRESSE WHERE ADadnr <> 7").Rows.Cast(Of DataRow))
        Assert.Equal("Berger-Huber|0316 999", Felder(r, "adznf1", "adtelp"))
        Assert.Equal(File.GetLastWriteTime(datei).ToString("s"), CDate(r("adaeda")).ToString("s"))
        ' Only 003 is left, because removing OtherTelephone from the contact deleted the 001
        ' entry.
        Assert.Equal("003|max@neu.test", String.Join(";", Rows("SELECT ACIart, ACIkontakt FROM AD_CI WHERE ACIadnr = " & adnr).Rows.Cast(Of DataRow).Select(Function(x) Felder(x, "aciart", "acikontakt"))))

        ' A row marked deleted turns its contact Personal, so it is no longer taken back.
        Exec(DB, "UPDATE ADRESSE SET ADloek = '*', ADaeda = " & Stamp(Now.AddHours(1)))
        ' The update before this carries no WHERE, so row 7 is marked as well; each affected
        ' contact is logged with the prefix O (*).
        Assert.Contains("O (*) - ", Pass("Direction-1=Both"))
        Assert.Equal("Personal", XElement.Load(datei).<Sensitivity>.Value)
    End Sub

End Class
