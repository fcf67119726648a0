''' <summary>
''' Wraps database work that needs no entity object: it fills the code-table cache gDTcodepos, reads
''' single code texts, hands out new record numbers and deletes a business case with its
''' distribution rows and document. Most statements pass their values as $n parameters through
''' SQLBefehl, Wert and Ausführen from the data layer.
''' </summary>
Public Module A_BO

    ''' <summary>
    ''' Maps a number kind to "TABLE.keycolumn", which GetNewRecordID splits at the dot; any kind
    ''' not listed here throws KeyNotFoundException.
    ''' </summary>
    Private ReadOnly Nummern As New Dictionary(Of String, String) From {
        {"AD", "ADRESSE.ADadnr"}, {"KPR", "KAMPR.KPRid"}, {"GF", "GFALL.GFgfnummer"}, {"ST", "SYSTORE.STstoreid"}, {"MNG", "MAENGEL.MNGid"}}

    ' nCode "" lädt alle Codes, sonst nur diesen.
    Public Sub InitCodetabelle(ByVal nCode As String)
        ' "$1 = ''" lets one statement serve both cases, rows marked '*' in CTPloek are left out,
        ' and the aliases match the three columns the syKonstanten constructor adds to gDTcodepos.
        Using c = SQLBefehl("SELECT CTPcodename AS ""CodeName"", CTPindex AS ""CodeIndex"", CTPtext AS ""CodeText"" FROM CODE_POS WHERE CTPloek <> '*' AND ($1 = '' OR CTPcodename = $1)", nCode), r = c.ExecuteReader
            ' DataTable.Load appends when the table has no primary key, so without Clear a reload
            ' would duplicate rows.
            gDTcodepos.Clear()
            gDTcodepos.Load(r)
        End Using
    End Sub

    Public Function LadeCodebezeichnung(ByVal nCode As String, ByVal nIndex As String, ByVal nArt As String) As String
        ' Wert gives Nothing for no row or a NULL text, so an unknown code gives "".
        Return If(Wert("SELECT CTPtext FROM CODE_POS WHERE CTPcodename = $1 AND CTPindex = $2", nCode, nIndex), "")
    End Function

    Public Function LadeCodeMemo2(ByVal nCode As String, ByVal nIndex As String) As String
        Return If(Wert("SELECT CTPmemo2 FROM CODE_POS WHERE CTPcodename = $1 AND CTPindex = $2", nCode, nIndex), "")
    End Function

    ' Nächste Nummer der Sequenz seq_<Art>, mindestens eins über der höchsten vergebenen.
    Public Function GetNewRecordID(ByVal nArt As String) As Long
        Dim t = Nummern(nArt).Split("."c)
        ' nextval always advances the sequence, and setval returns the value it sets. Example for
        ' "AD": nextval gives 5 and MAX(ADadnr) is 9, so the sequence is set to 10 and 10 is
        ' returned.
        Return Wert("SELECT setval('seq_" & nArt & "', GREATEST(nextval('seq_" & nArt & "'), (SELECT COALESCE(MAX(" & t(1) & "), 0) + 1 FROM " & t(0) & ")))")
    End Function

    Public Sub Geschäftsfall_löschen(ByVal nGFnummer As Long, ByVal nPos As Long)
        ' PostgreSQL runs the three DELETEs of these data-modifying CTEs as one statement; the
        ' SYSTORE rows removed are those whose ids the GFALL delete returned.
        Ausführen("WITH g AS (DELETE FROM GFALL WHERE GFgfnummer = $1 RETURNING GFAstoreid), v AS (DELETE FROM GFALL_VTL WHERE GFVgfnummer = $1) " &
                  "DELETE FROM SYSTORE WHERE STstoreid IN (SELECT GFAstoreid FROM g)", nGFnummer)
    End Sub

End Module
