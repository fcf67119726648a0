''' <summary>
''' Entity classes whose public fields mirror the columns of the table with the same name; their
''' methods hand SQL to the generic mapper in Daten (Eins, Liste, Einfügen, Ändern). The ...Liste
''' classes load rows once with a WHERE clause from the caller and then give them out by a 1-based
''' index. Inserts and full updates stamp the creation and change date and user with Now and
''' gWinUser before writing. Adresse_aufbereitet reads an address and looks up its title text in
''' CODE_POS to build a letter salutation.
''' </summary>
Public Class ADRESSE
    Public ADadnr As Long
    Public ADadtype, ADanrede, ADtitel, ADtitelB, ADznf1, ADvnf2, ADsube, ADstrasse, ADstrobjekt, ADland, ADplz, ADort, ADzuskennz As String
    Public ADnomail As Integer
    Public ADledname, ADberuf, ADtelp, ADfaxp, ADtelf, ADfaxf, ADsipnr, ADmobil1, ADmobil2 As String
    Public ADgebdatum As Date
    Public ADfamstand, ADstaatsb, ADemail, ADinternet As String
    Public ADfadnr As Long
    Public ADbemerkung, ADfoto, ADbankblz, ADbank, ADbankbic, ADbankkonto, ADbankiban, ADfinummer, ADuid, ADquelle, ADfunktion, ADsprache, ADloek As String
    Public ADeruser As String
    Public ADerda As Date
    Public ADaeuser As String
    Public ADaeda As Date
    ''' <summary>
    ''' Daten skips fields whose names start with "_" when writing, so these are filled by reads
    ''' through Abfrage but never written back.
    ''' </summary>
    Public _ADsube, _ADstrasse, _ADplz, _ADort, _ADland, _ADmobil2 As String

    ' Die _AD...-Felder kommen von der Firmenadresse ADfadnr; die Abfrage heißt ADRESSE, damit Bedingungen mit ADRESSE.x gelten.
    Friend Const Abfrage As String = "SELECT * FROM (SELECT a.*, f.ADsube AS _ADsube, f.ADstrasse AS _ADstrasse, f.ADplz AS _ADplz, f.ADort AS _ADort, " &
        "f.ADland AS _ADland, f.ADmobil2 AS _ADmobil2 FROM ADRESSE a LEFT JOIN ADRESSE f ON f.ADadnr = a.ADfadnr) ADRESSE "

    Public Shared Function Read_ADRESSE(ByVal nAdnr As Long, ByVal nSperren As Boolean) As ADRESSE
        ' Eins gives Nothing when no address has this number.
        Return Eins(Of ADRESSE)(Abfrage & "WHERE ADadnr = $1", nAdnr)
    End Function

    Public Shared Function GetF_ADadnr(ByVal nEmail As String, ByVal nName As String) As Long
        ' Email is compared without case and empty emails never match. "ADsube = $2 DESC" puts
        ' true first, so a row whose ADsube equals nName wins, then the lowest ADadnr. Example:
        ' numbers 3 and 7 share an email and only 7 has ADsube equal to nName, so 7 is returned. A
        ' Nothing name becomes "", which favours addresses with an empty ADsube, and 0 means none
        ' was found.
        Return If(Wert("SELECT ADadnr FROM ADRESSE WHERE lower(ADemail) = lower($1) AND ADemail <> '' AND ADloek <> '*' ORDER BY ADsube = $2 DESC, ADadnr LIMIT 1", nEmail, If(nName, "")), 0)
    End Function

    Public Shared Function GetF_ADsube(ByVal nAdnr As Long, ByVal nSperren As Boolean) As String
        Return If(Wert("SELECT ADsube FROM ADRESSE WHERE ADadnr = $1", nAdnr), "")
    End Function

    Public Function Insert_ADRESSE(ByVal n As ADRESSE) As Boolean
        ' Date.MinValue counts as unset and SQLBefehl would send it as NULL, so unset stamps get
        ' Now while dates the caller set are kept.
        If n.ADerda = Date.MinValue Then n.ADerda = Now
        If n.ADaeda = Date.MinValue Then n.ADaeda = Now
        If n.ADeruser = "" Then n.ADeruser = gWinUser
        Return Einfügen(n)
    End Function

    Public Function Update_ADRESSE(ByVal n As ADRESSE) As Boolean
        ' Ändern with only the key writes every other non-underscore field, so n must be a
        ' complete record, for example from Read_ADRESSE; fields left empty overwrite their
        ' columns.
        n.ADaeda = Now
        n.ADaeuser = gWinUser
        Return Ändern(n, "ADadnr")
    End Function

    Public Function Update_ADRESSE_aeda(ByVal n As ADRESSE) As Boolean
        ' Writes only ADaeda, taking the value already in n rather than stamping Now.
        Return Ändern(n, "ADadnr", "ADaeda")
    End Function
End Class

Public Class ADRESSEListe
    Private l As New List(Of ADRESSE)

    Public Sub Load_ADRESSE_Liste(ByVal nArt As String, ByVal nWhere As String, Optional ByVal nDatum As Date = Nothing)
        ' nWhere is appended to the query unchanged, so it must be empty or start with WHERE or
        ' ORDER BY; each call replaces the previous list.
        l = Liste(Of ADRESSE)(ADRESSE.Abfrage & nWhere)
    End Sub

    Public Function Count_ADRESSE() As Long
        Return l.Count
    End Function

    Public Function Get_ADRESSE(ByVal i As Long) As ADRESSE
        ' The index is 1-based: 1 gives the first row, and 0 or anything above Count throws
        ' ArgumentOutOfRangeException.
        Return l(i - 1)
    End Function
End Class

Public Class AD_CI
    Public ACIadnr As Long
    Public ACIart, ACIkontakt As String

    Public Function Read_AD_CI(ByVal nAdnr As Long, ByVal nArt As String) As AD_CI
        Return Eins(Of AD_CI)("SELECT * FROM AD_CI WHERE ACIadnr = $1 AND ACIart = $2", nAdnr, nArt)
    End Function

    Public Function Insert_AD_CI(ByVal n As AD_CI) As Boolean
        Return Einfügen(n)
    End Function

    Public Function Update_AD_CI(ByVal n As AD_CI) As Boolean
        ' The key list must have no spaces, because Ändern splits it at commas and looks up each
        ' field by its exact name.
        Return Ändern(n, "ACIadnr,ACIart")
    End Function

    Public Function Delete_AD_CI(ByVal n As AD_CI) As Boolean
        ' True only when a row was actually deleted.
        Return Ausführen("DELETE FROM AD_CI WHERE ACIadnr = $1 AND ACIart = $2", n.ACIadnr, n.ACIart)
    End Function
End Class

Public Class AD_CIListe
    Private l As New List(Of AD_CI)

    Public Sub Load_AD_CI_Liste(ByVal nArt As String, ByVal nWhere As String)
        l = Liste(Of AD_CI)("SELECT * FROM AD_CI " & nWhere)
    End Sub

    Public Function Count_AD_CI() As Long
        Return l.Count
    End Function

    Public Function Get_AD_CI(ByVal i As Long) As AD_CI
        Return l(i - 1)
    End Function
End Class

Public Class GRUPPE_MBR
    Public GRMhgruppe As String
    Public GRMprojektnr As Long
    Public GRMgruppe As String
    Public GRMadnr As Long
    Public GRMzusendekez As String

    Public Function Read_GRUPPE_MBR(ByVal nHgruppe As String, ByVal nProjektnr As Long, ByVal nGruppe As String, ByVal nAdnr As Long) As GRUPPE_MBR
        Return Eins(Of GRUPPE_MBR)("SELECT * FROM GRUPPE_MBR WHERE GRMhgruppe = $1 AND GRMprojektnr = $2 AND GRMgruppe = $3 AND GRMadnr = $4", nHgruppe, nProjektnr, nGruppe, nAdnr)
    End Function

    Public Function Insert_GRUPPE_MBR(ByVal n As GRUPPE_MBR) As Boolean
        Return Einfügen(n)
    End Function
End Class

Public Class BENUTZER
    Public USRbenutzer, USRemail, USRbereichStd, USRloek As String

    Public Shared Function GetF_USRbenutzer(ByVal nEmail As String) As String
        ' Matches the email without case and returns the alphabetically first user name, or ""
        ' when none matches.
        Return If(Wert("SELECT USRbenutzer FROM BENUTZER WHERE lower(USRemail) = lower($1) AND USRemail <> '' AND USRloek <> '*' ORDER BY USRbenutzer LIMIT 1", nEmail), "")
    End Function

    Public Function Read_BENUTZER(ByVal nBenutzer As String, ByVal nSperren As Boolean) As BENUTZER
        Return Eins(Of BENUTZER)("SELECT * FROM BENUTZER WHERE USRbenutzer = $1", nBenutzer)
    End Function
End Class

' Briefanrede einer Adresse aus ADanrede und ADtitel.
Public Class Adresse_aufbereitet
    ''' <summary>
    ''' Kept when the address is missing or ADanrede is anything other than 1, 2 or 4.
    ''' </summary>
    Public aaAnrede As String = "Sehr geehrte Damen und Herren"

    Public Sub New(ByVal nAdnr As Long, ByVal nArt As String, ByVal nMitFirma As Boolean, ByVal nBrief As Boolean)
        Dim a = ADRESSE.Read_ADRESSE(nAdnr, False)
        If a Is Nothing Then Return
        ' A title of "0" means no title. Trim removes the leading space when the title text is
        ' empty, so "Huber" stays "Huber", and a title text "Dr." gives "Dr. Huber".
        Dim n = Trim(If(a.ADtitel = "0", "", LadeCodebezeichnung("TITEL", a.ADtitel, "A")) & " " & a.ADznf1)
        Select Case a.ADanrede
            Case "1" : aaAnrede = "Sehr geehrter Herr " & n
            Case "2" : aaAnrede = "Sehr geehrte Frau " & n
            ' The family salutation uses the name without the title.
            Case "4" : aaAnrede = "Sehr geehrte Familie " & a.ADznf1
        End Select
    End Sub
End Class
