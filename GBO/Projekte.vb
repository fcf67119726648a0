''' <summary>
''' Reads projects, units (TOPS) and web entries, inserts defect records (MAENGEL) and links
''' documents to defects (DOK_MNG), all through the Daten mapper. TOPS joins the unit's purchase
''' contract KVK and the addresses of both buyers into underscore fields that are only read. A
''' defect is inserted whole and is later linked to a business case by writing just its case number
''' and position.
''' </summary>
Public Class PROJEKT
    Public PJprojektnr As Long
    Public PJname, PJbereich, PJland2, PJpwaemail, PJuserMNG As String

    Public Function Read_PROJEKT(ByVal nProjektnr As Long) As PROJEKT
        Return Eins(Of PROJEKT)("SELECT * FROM PROJEKT WHERE PJprojektnr = $1", nProjektnr)
    End Function
End Class

' Einheit (Top) eines Projekts; _ADsube1, _ADsube2 und _KVKadnr2 kommen aus ihrem Kaufvertrag (KVK) und dessen Käufern.
Public Class TOPS
    Public TOPprojektnr As Long
    Public TOPeinheitennr, TOPgeschoss As String
    Public _ADsube1, _ADsube2 As String
    Public _KVKadnr2 As Long

    Public Function Read_TOPS(ByVal nProjektnr As Long, ByVal nEinheit As String, ByVal nMitKVK As String) As TOPS
        ' The LEFT JOINs still find a unit that has no contract; the joined fields then come back
        ' as "" and 0. If a unit has several KVK rows, the query returns several rows and Eins
        ' keeps the first.
        Return Eins(Of TOPS)("SELECT t.*, a1.ADsube AS _ADsube1, a2.ADsube AS _ADsube2, k.KVKadnr2 AS _KVKadnr2 FROM TOPS t " &
            "LEFT JOIN KVK k ON k.KVKprojektnr = t.TOPprojektnr AND k.KVKeinheitennr = t.TOPeinheitennr " &
            "LEFT JOIN ADRESSE a1 ON a1.ADadnr = k.KVKadnr1 LEFT JOIN ADRESSE a2 ON a2.ADadnr = k.KVKadnr2 " &
            "WHERE t.TOPprojektnr = $1 AND t.TOPeinheitennr = $2", nProjektnr, nEinheit)
    End Function
End Class

' Web-Eintrag eines Objekts (WWobjektnr) oder eines Projekts (WWart "P").
Public Class WWW
    Public WWobjektnr, WWart As String
    Public WWprojektnr As Long
    Public WWeinheitennr As String
    Public WWadnr As Long

    Public Function Read_WWW(ByVal nObjektnr As String) As WWW
        Return Eins(Of WWW)("SELECT * FROM WWW WHERE WWobjektnr = $1", nObjektnr)
    End Function

    ' nEinheit "*" = jede Einheit
    Public Function Read_WWW(ByVal nArt As String, ByVal nProjektnr As Long, ByVal nEinheit As String) As WWW
        ' "$3 = '*'" switches off the unit filter, and when several entries match, the lowest
        ' WWobjektnr wins. Example: Read_WWW("P", 12, "*") gives project 12's first web entry for
        ' any unit.
        Return Eins(Of WWW)("SELECT * FROM WWW WHERE WWart = $1 AND WWprojektnr = $2 AND ($3 = '*' OR WWeinheitennr = $3) ORDER BY WWobjektnr", nArt, nProjektnr, nEinheit)
    End Function
End Class

Public Class MAENGEL
    Public MNGid, MNGprojektnr As Long
    Public MNGeinheitennr, MNGarchiviert As String
    Public MNGgemeldet_am As Date
    Public MNGgemeldet_von, MNGgeschoss As String
    Public MNGadnr, MNGadnrEH, MNGadnrERL, MNGadnr2EH As Long
    Public MNGzustaendig, MNGzustbereich, MNGarbeiten As String
    Public MNGkdbrief, MNGgutachten, MNGschaden, MNGerledigt As Integer
    Public MNGmangelart, MNGraum, MNGbeschreibung As String
    Public MNGgfnummer As Long
    Public MNGgfnrpos As Integer

    Public Function Insert_MAENGEL(ByVal n As MAENGEL) As Boolean
        Return Einfügen(n)
    End Function

    Public Function Update_MAENGEL_GF(ByVal n As MAENGEL) As Boolean
        ' Writes only the case number and position for the row with this MNGid.
        Return Ändern(n, "MNGid", "MNGgfnummer", "MNGgfnrpos")
    End Function
End Class

Public Class DOK_MNG
    Public DMGmngid, DMGstoreid As Long

    Public Function Insert_DOK_MNG(ByVal n As DOK_MNG) As Boolean
        Return Einfügen(n)
    End Function
End Class
