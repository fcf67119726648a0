' The rules GCON and GBO rest on, through their public calls on the test database.
Public Class LibraryTests

    ''' <summary>
    ''' Setup drops and rebuilds the database from the schema plus this seed. Connect then gets the
    ''' bare database name and mode "S", so gSQLserver has to be assigned before it.
    ''' </summary>
    Private Sub Verbinden(seed As String)
        Setup(seed)
        GCON.syKonstanten.gSQLserver = "127.0.0.1"
        Call New GCON.dbConnection().Connect(DB, "S")
    End Sub

    ''' <summary>
    ''' Appends ORDER BY ADadnr to the given filter and joins the numbers of the loaded rows with
    ''' commas, reading the list from index 1 to Count_ADRESSE. Each date test therefore compares
    ''' one ordered string: rows 1 and 4 matching gives "1,4".
    ''' </summary>
    Private Function Adnr(where As String) As String
        Dim l As New GBO.ADRESSEListe
        l.Load_ADRESSE_Liste("", where & " ORDER BY ADadnr", #1/1/1900#)
        Return String.Join(",", Enumerable.Range(1, l.Count_ADRESSE).Select(Function(i) l.Get_ADRESSE(i).ADadnr))
    End Function

    <Fact>
    Public Sub BothDateLiteralFormsSelectTheRightRows()
        ' The four rows straddle both readings of a date literal. Row 2 has an empty e-mail, so
        ' every filter on ADemail drops it. Rows 1 and 2 share a day and differ only by time. If
        ' the day-first string below were read month first, row 1 would fall before the bound and
        ' the result would be "4" alone.
        Verbinden("INSERT INTO ADRESSE (ADadnr, ADemail, ADaeda) VALUES (4, 'd@x.test', '2020-04-20'), (3, 'c@x.test', '2020-02-01'),
 (2, '', '2020-03-10 09:00'), (1, 'a@x.test', '2020-03-10 08:00');")
        ' SQL Server form, day first: 4 March (read month first it would be 3 April).
        Assert.Equal("1,4", Adnr("WHERE ADRESSE.ADemail <> '' AND ADRESSE.ADaeda > '04.03.2020 00:00:00'"))
        ' Reconnects with a full connection string and mode "A" instead of a bare name and "S".
        ' The # literals below are only asserted under this mode.
        Call New GCON.dbConnection().Connect("Host=127.0.0.1;Database=" & DB, "A")
        Assert.Equal("A", GCON.syKonstanten.gDBsql)
        ' Access form, month first, time of day counts.
        Assert.Equal("2,4", Adnr("WHERE ADRESSE.ADaeda > #03/10/2020 08:30:00#"))
        ' This is the same bound as the SQL Server check above, written month first. Both forms
        ' must select the same rows, "1,4".
        Assert.Equal("1,4", Adnr("WHERE ADRESSE.ADemail <> '' AND ADRESSE.ADaeda > #03/04/2020 00:00:00#"))
    End Sub

    <Fact>
    Public Sub FileNamesHoldNoBadCharactersAndCheckDBNullGivesDefaults()
        ' The folder must exist before the name is written as a real file at the end.
        Directory.CreateDirectory(Docs)
        ' The title packs in every character the explicit list forbids, plus a tab, so any one
        ' that survives cleaning fails the check.
        Dim titel = "Re: Top 3/4 \ ""Carat"" <neu> | 100%? *" & vbTab & "Ende."
        Dim name = GCON.syFunktionen.CreateFileName(12, 345, 678, "GF", titel)
        ' Changing only the third number changes the name, so two records with the same title
        ' never share a file.
        Assert.NotEqual(name, GCON.syFunktionen.CreateFileName(12, 345, 679, "GF", titel))
        For Each n In {name, GCON.syFunktionen.CleanFileName(titel)}
            ' The explicit list is added because Path.GetInvalidFileNameChars depends on the
            ' platform. "Carat" must survive, so cleaning removes characters, not the words around
            ' them.
            Assert.True(n.IndexOfAny("\/:*?""<>|".ToCharArray.Concat(Path.GetInvalidFileNameChars).ToArray) < 0, n)
            Assert.Contains("Carat", n)
        Next
        File.WriteAllText(Docs & name & ".eml", "x")
        Assert.Contains(Docs & name & ".eml", Directory.GetFiles(Docs))

        ' DBNull and Nothing both map to the type's default: "" for otString and StrType,
        ' Date.MinValue for DateType. A real value comes back unchanged.
        Assert.Equal("", GCON.syFunktionen.CheckDBNull(DBNull.Value, GCON.syFunktionen.enumObjectType.otString))
        Assert.Equal("", GCON.syFunktionen.CheckDBNull(Nothing, GCON.syFunktionen.enumObjectType.StrType))
        Assert.Equal("x", GCON.syFunktionen.CheckDBNull("x", GCON.syFunktionen.enumObjectType.StrType))
        Assert.Equal(Date.MinValue, GCON.syFunktionen.CheckDBNull(DBNull.Value, GCON.syFunktionen.enumObjectType.DateType))
        Assert.Equal(Date.MinValue, GCON.syFunktionen.CheckDBNull(Nothing, GCON.syFunktionen.enumObjectType.DateType))
    End Sub

    <Fact>
    Public Sub AddressesNumbersCodesAndAClosedConnection()
        Verbinden("INSERT INTO ADRESSE (ADadnr, ADadtype, ADsube, ADstrasse, ADplz, ADort, ADland, ADmobil2, ADfadnr, ADemail) VALUES
 (10, 'F', 'Firma AG', 'Weg 1', '8000', 'Zürich', 'CH', '079 1', 0, ''), (11, 'P', 'Muster Hans', 'Gasse 2', '1010', 'Wien', 'A', '', 10, 'hans@x.test');
INSERT INTO CODE_POS (CTPcodename, CTPindex, CTPtext, CTPmemo2, CTPx1, CTPz1) VALUES ('TITEL', '1', 'Dr.', '', '', 0),
 ('BEREICH', '020', 'Verkauf', 'VK1', '', 0), ('*PAR', 'KMP', '', '', 'J', 3);")
        ' Person 11 belongs to firm 10 through ADfadnr. The underscore fields carry the firm's
        ' data, while ADstrasse keeps the person's own street, so a swap between the two shows up.
        Dim a = GBO.ADRESSE.Read_ADRESSE(11, False)
        Assert.Equal({"Firma AG", "Weg 1", "8000", "Zürich", "CH", "079 1", "Gasse 2"}, {a._ADsube, a._ADstrasse, a._ADplz, a._ADort, a._ADland, a._ADmobil2, a.ADstrasse})
        Assert.Null(GBO.ADRESSE.Read_ADRESSE(99, False))
        ' The lookup goes by e-mail. A match gives the address number, no match gives 0 rather
        ' than Nothing.
        Assert.Equal(11L, GBO.ADRESSE.GetF_ADadnr("hans@x.test", ""))
        Assert.Equal(0L, GBO.ADRESSE.GetF_ADadnr("niemand@x.test", ""))

        ' New numbers: never twice, always above the highest row, also one written past GBO.
        For Each k In {"AD", "KPR", "GF", "ST", "MNG"}
            ' Two calls in a row for one key must rise strictly, so a number is never handed out
            ' twice.
            Dim n1 = GBO.A_BO.GetNewRecordID(k), n2 = GBO.A_BO.GetNewRecordID(k)
            Assert.True(n1 > 0 AndAlso n2 > n1, k)
        Next
        Dim n = GBO.A_BO.GetNewRecordID("AD")
        Assert.True(n > 11)
        ' The row is written by SQL outside GBO. The next number must still land above it: with n
        ' = 14 the row is 19, so the next must be at least 20.
        Exec(DB, "INSERT INTO ADRESSE (ADadnr) VALUES (" & (n + 5) & ")")
        Assert.True(GBO.A_BO.GetNewRecordID("AD") > n + 5)

        ' This fills gDTcodepos, which the Select and the lookups below read, so it must run
        ' first. An index with no row ("7") gives "" instead of an error.
        GBO.A_BO.InitCodetabelle("")
        Assert.Equal("1", GCON.syKonstanten.gDTcodepos.Select("CodeName = 'TITEL' and CodeText = 'Dr.'")(0)("CodeIndex"))
        Assert.Equal("Dr.", GBO.A_BO.LadeCodebezeichnung("TITEL", "1", "A"))
        Assert.Equal("", GBO.A_BO.LadeCodebezeichnung("TITEL", "7", "A"))
        Assert.Equal("VK1", GBO.A_BO.LadeCodeMemo2("BEREICH", "020"))

        ' The service closes gCnn and then still reads the campaign parameter.
        GCON.syKonstanten.gCnn.Close()
        ' gCnn is already closed here. The parameter values come from the CTPx1 and CTPz1 columns
        ' of the *PAR/KMP row, so reading them must not depend on gCnn being open.
        Dim p As New GBO.Parameter
        p.Code_lesen("*PAR", "KMP")
        Assert.Equal("J", p.x1)
        Assert.Equal(3L, p.z1)
    End Sub

    <Fact>
    Public Sub CasesUnitsAndFailedInserts()
        ' Case 5 has store row 50 and two participants. Case 6 has one of each. Unit A1 of project
        ' 12 has both buyers in KVK, while A2 has none.
        Verbinden("INSERT INTO GFALL (GFgfnummer, GFAstoreid) VALUES (5, 50), (6, 60);
INSERT INTO SYSTORE (STstoreid) VALUES (50), (60);
INSERT INTO GFALL_VTL (GFVgfnummer, GFVadnr) VALUES (5, 1), (5, 2), (6, 1);
INSERT INTO ADRESSE (ADadnr, ADsube) VALUES (20, 'Käufer Eins'), (21, 'Käuferin Zwei');
INSERT INTO TOPS VALUES (12, 'A1', 'EG'), (12, 'A2', '1.OG');
INSERT INTO KVK VALUES (12, 'A1', 20, 21);")
        GBO.A_BO.Geschäftsfall_löschen(5, 0)
        ' Deleting case 5 must also remove both of its participant rows and its store row. The
        ' second count shows case 6 untouched: one row in each table, 3 in all.
        Assert.Equal(0L, Value("SELECT (SELECT count(*) FROM GFALL WHERE GFgfnummer = 5) + (SELECT count(*) FROM GFALL_VTL WHERE GFVgfnummer = 5) + (SELECT count(*) FROM SYSTORE WHERE STstoreid = 50)"))
        Assert.Equal(3L, Value("SELECT (SELECT count(*) FROM GFALL) + (SELECT count(*) FROM GFALL_VTL) + (SELECT count(*) FROM SYSTORE)"))

        ' The unit is read together with its KVK row, and the buyer names come from addresses 20
        ' and 21.
        Dim t = New GBO.TOPS().Read_TOPS(12, "A1", "")
        Assert.Equal({"EG", "Käufer Eins", "Käuferin Zwei"}, {t.TOPgeschoss, t._ADsube1, t._ADsube2})
        Assert.Equal(21L, t._KVKadnr2)
        t = New GBO.TOPS().Read_TOPS(12, "A2", "")
        Assert.Equal("1.OG", t.TOPgeschoss)
        ' A2 has no KVK row, so the second buyer number stays 0. An unknown unit gives Nothing.
        Assert.Equal(0L, t._KVKadnr2)
        Assert.Null(New GBO.TOPS().Read_TOPS(12, "B9", ""))

        ' Unset text fields are stored as '' (NOT NULL columns); a second row with the same number fails.
        Dim k As New GBO.KAMPR With {.KPRid = 1, .KPRkid = 1, .KPRdatum = Now}
        ' The insert reports failure as False rather than throwing. The count finds the fields
        ' left unset stored as '' and 0.
        Assert.True(k.Insert_KAMPR(k))
        Assert.False(k.Insert_KAMPR(k))
        Assert.Equal(1L, Value("SELECT count(*) FROM KAMPR WHERE KPRuser = '' AND KPRgfnummer = 0"))
    End Sub

End Class
