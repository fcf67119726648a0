''' <summary>
''' Maps campaigns (KAMP) and campaign entries (KAMPR) field for field onto their tables through the
''' Daten mapper. KAMPListe loads campaigns with a WHERE clause from the caller and gives them out
''' by a 1-based index. KAMPR rows are inserted whole, and their ids can come from
''' GetNewRecordID("KPR").
''' </summary>
Public Class KAMP
    Public KPkid As Long
    Public KPbezeichnung, KPinout As String
    Public KPdatvon, KPdatbis As Date
    Public KPmail As String
    Public KPprojektnr As Long
    Public KPappid, KPclient, KPtenant As String
End Class

Public Class KAMPListe
    Private l As New List(Of KAMP)

    Public Sub Load_KAMP_Liste(ByVal nArt As String, ByVal nWhere As String)
        l = Liste(Of KAMP)("SELECT * FROM KAMP " & nWhere)
    End Sub

    Public Function Count_KAMP() As Long
        Return l.Count
    End Function

    Public Function Get_KAMP(ByVal i As Long) As KAMP
        Return l(i - 1)
    End Function
End Class

Public Class KAMPR
    Public KPRid, KPRkid As Long
    Public KPRtyp, KPRart, KPRtext As String
    Public KPRdatum As Date
    Public KPRmailbody As String
    Public KPRprojektnr As Long
    Public KPReinheitennr, KPRbereich, KPRherkunft, KPRuser, KPRxml As String
    Public KPRadnr As Long
    Public KPRmailtel, KPRname, KPRbemerkungen As String
    Public KPRgfnummer As Long
    Public KPRstatus As String
    Public KPRaeda As Date
    Public KPRaeuser As String

    Public Function Insert_KAMPR(ByVal n As KAMPR) As Boolean
        Return Einfügen(n)
    End Function

    Public Function Update_KAMPR_GF(ByVal n As KAMPR) As Boolean
        ' Writes only the link to the business case, the status and the change stamp. Unlike
        ' Update_ADRESSE, it does not set KPRaeda or KPRaeuser itself, so the caller must fill
        ' them.
        Return Ändern(n, "KPRid", "KPRgfnummer", "KPRstatus", "KPRaeda", "KPRaeuser")
    End Function
End Class
