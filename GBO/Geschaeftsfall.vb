' Ein Geschäftsfall mit seinem ersten Eintrag (GFA...-Felder), der auf das Dokument GFAstoreid zeigt.
Public Class GFALL
    Public GFgfnummer As Long
    Public GFbezeichnung As String
    Public GFprojektnr As Long
    Public GFeinheitennr As String
    Public GFmangelId As Long
    Public GFlink, GFbemerkung As String
    Public GFdatum As Date
    Public GFgfvorlagenr As Integer
    Public GFvbez, GFsortierung, GFkategorie, GFklasse, GFfiletype, GFAart, GFAvorlage As String
    Public GFAjournal As Integer
    ''' <summary>
    ''' Geschäftsfall_löschen deletes the SYSTORE row whose id is stored here.
    ''' </summary>
    Public GFAstoreid As Long

    ''' <summary>
    ''' Every field is written, including GFgfnummer, so the caller must set the number first, for
    ''' example from GetNewRecordID("GF").
    ''' </summary>
    Public Function Insert_GFALL(ByVal n As GFALL) As Boolean
        Return Einfügen(n)
    End Function
End Class

Public Class GFALL_VTL
    Public GFVgfnummer, GFVadnr As Long
    Public GFVsort, GFVzuskennz As String
    Public GFVkopie As Integer

    Public Function Insert_GFALL_VTL_nocheck(ByVal n As GFALL_VTL) As Boolean
        Return Einfügen(n)
    End Function
End Class

Public Class SYSTORE
    Public STstoreid As Long
    Public SThnr As Integer
    Public STtitel As String
    Public STdatum As Date
    Public STfileorig, STfilename As String
    Public STfilesize As Long
    Public STfiletype, STklasse As String
    Public STprev, STnext As Long
    Public STrevision As Integer

    ''' <summary>
    ''' STstoreid must be set beforehand, for example from GetNewRecordID("ST"); an unset STdatum is
    ''' stored as NULL.
    ''' </summary>
    Public Function Insert_SYSTORE(ByVal n As SYSTORE) As Boolean
        Return Einfügen(n)
    End Function
End Class
