' Turns one Exchange Web Services contact into a new ADRESSE record and returns that record's new
' id. Most properties are read into local strings one by one, and a failed read becomes "". The
' strings are then reshaped to local conventions: salutation and title codes, country codes,
' postal-code prefixes, phone punctuation and notes. Finally they are copied into an ADRESSE
' object, with several extra values passed to Synch_AD_CI under the same id, before the insert.
' Reading and writing each sit in their own outer Try, and each logs the error and returns "" on
' failure.
Imports GCON.syKonstanten
Imports GCON.syFunktionen
Imports GBO
Imports Microsoft.Exchange.WebServices.Data


Partial Public Class ZendaVia
    Inherits System.ServiceProcess.ServiceBase


    ''' <summary>
    ''' Returns the new ADadnr, or "" when reading or writing fails. A caller can use "" to tell
    ''' that no address was stored.
    ''' </summary>
    Private Function Synch_ADRESSE_EWS(ByVal nContact As Contact) As String

        Dim nextline As String
        Dim ADanrede As String
        Dim lastModified As DateTime
        Dim ADtitel As String
        Dim ADtitelBText As String
        Dim ADznf1 As String
        Dim ADstrasse As String
        Dim ADland As String
        Dim ADort As String
        Dim ADplz As String
        Dim ADstrasse2 As String
        Dim ADland2 As String
        Dim ADort2 As String
        Dim ADplz2 As String
        Dim ADtelp As String
        Dim ADtelf As String
        Dim ADmobil1 As String
        Dim ADmobil2 As String
        Dim ADfaxp As String
        Dim ADfaxf As String
        Dim ADemail As String
        Dim ADinternet As String
        Dim ADbemerkung As String
        Dim ADhaupt As String
        Dim ADfirmentel As String
        Dim ADandere As String
        Dim ADautotel As String

        Dim ADcititel As String
        Dim ADnachname As String
        Dim ADvorname As String
        Dim adressename2 As String
        Dim ADmittelname As String
        Dim ADemail2 As String
        Dim ADemail3 As String

        Dim ADanredeText As String


        ' These three extended properties are read by numeric MAPI tag as strings. They feed the
        ' salutation text, the fallback title text and the notes.
        Dim pdAnrede = New ExtendedPropertyDefinition(14917, MapiPropertyType.String)
        Dim pdTitelB = New ExtendedPropertyDefinition(14853, MapiPropertyType.String)
        Dim pdBemerkung = New ExtendedPropertyDefinition(4096, MapiPropertyType.String)
        Console.WriteLine("Contact:" & nContact.DisplayName)
        Try
            ' Surname and given name have no Try of their own. An exception here jumps to the
            ' outer Catch, so nothing is written and "" is returned.
            ADnachname = CheckDBNull(nContact.Surname, enumObjectType.StrType)
            ADvorname = CheckDBNull(nContact.GivenName, enumObjectType.StrType)
            Try
                ADmittelname = CheckDBNull(nContact.MiddleName, enumObjectType.StrType)
            Catch
                ADmittelname = ""
            End Try
            Try
                ' The Boolean result of TryGetProperty is not checked. If the property is absent,
                ' the variable may hold Nothing, which VB's Len and = "" comparisons treat as
                ' empty.
                nContact.TryGetProperty(Of String)(pdAnrede, ADanredeText)
            Catch
                ADanredeText = ""
            End Try
            Try

                nContact.TryGetProperty(Of String)(pdTitelB, ADtitelBText)

            Catch
                ADtitelBText = ""
            End Try
            Try
                nContact.TryGetProperty(Of String)(pdBemerkung, ADbemerkung)

            Catch
                ADbemerkung = ""
            End Try
            Try
                ' Each keyed lookup has its own Try, so an entry the contact lacks becomes ""
                ' instead of stopping the whole read.
                ADemail = CheckDBNull(nContact.EmailAddresses(EmailAddressKey.EmailAddress1).Address, enumObjectType.StrType)
            Catch
                ADemail = ""
            End Try
            Try
                ADemail2 = CheckDBNull(nContact.EmailAddresses(EmailAddressKey.EmailAddress2).Address, enumObjectType.StrType)
            Catch
                ADemail2 = ""
            End Try
            Try
                ADemail3 = CheckDBNull(nContact.EmailAddresses(EmailAddressKey.EmailAddress3).Address, enumObjectType.StrType)
            Catch
                ADemail3 = ""
            End Try



            Try
                ' Home address fields go into the plain variables. The business address goes into
                ' the "2" variables, which serve as a fallback or are added to the notes later.
                ADstrasse = CheckDBNull(nContact.PhysicalAddresses(PhysicalAddressKey.Home).Street, enumObjectType.StrType)
            Catch
                ADstrasse = ""
            End Try
            Try
                ADland = CheckDBNull(nContact.PhysicalAddresses(PhysicalAddressKey.Home).CountryOrRegion, enumObjectType.StrType)
            Catch
                ADland = ""
            End Try
            Try
                ADplz = CheckDBNull(nContact.PhysicalAddresses(PhysicalAddressKey.Home).PostalCode, enumObjectType.StrType)
            Catch
                ADplz = ""
            End Try
            Try
                ADort = CheckDBNull(nContact.PhysicalAddresses(PhysicalAddressKey.Home).City, enumObjectType.StrType)
            Catch
                ADort = ""
            End Try

            Try
                ' The company name is held in ADznf1 until it is known whether it becomes the
                ' surname.
                ADznf1 = CheckDBNull(nContact.CompanyName, enumObjectType.StrType)
            Catch
                ADznf1 = ""
            End Try

            Try
                ADstrasse2 = CheckDBNull(nContact.PhysicalAddresses(PhysicalAddressKey.Business).Street, enumObjectType.StrType)
            Catch
                ADstrasse2 = ""
            End Try
            Try
                ADland2 = CheckDBNull(nContact.PhysicalAddresses(PhysicalAddressKey.Business).CountryOrRegion, enumObjectType.StrType)
            Catch
                ADland2 = ""
            End Try
            Try
                ADplz2 = CheckDBNull(nContact.PhysicalAddresses(PhysicalAddressKey.Business).PostalCode, enumObjectType.StrType)
            Catch
                ADplz2 = ""
            End Try
            Try
                ADort2 = CheckDBNull(nContact.PhysicalAddresses(PhysicalAddressKey.Business).City, enumObjectType.StrType)
            Catch
                ADort2 = ""
            End Try

            Try
                ' HomePhone2 is stored as the first mobile number and MobilePhone as the second.
                ADmobil1 = CheckDBNull(nContact.PhoneNumbers(PhoneNumberKey.HomePhone2), enumObjectType.StrType)
            Catch
                ADmobil1 = ""
            End Try
            Try
                ADmobil2 = CheckDBNull(nContact.PhoneNumbers(PhoneNumberKey.MobilePhone), enumObjectType.StrType)
            Catch
                ADmobil2 = ""
            End Try

            Try
                ADtelp = CheckDBNull(nContact.PhoneNumbers(PhoneNumberKey.HomePhone), enumObjectType.StrType)
            Catch
                ADtelp = ""
            End Try

            Try
                ADfaxp = CheckDBNull(nContact.PhoneNumbers(PhoneNumberKey.HomeFax), enumObjectType.StrType)
            Catch
                ADfaxp = ""
            End Try

            Try
                ADtelf = CheckDBNull(nContact.PhoneNumbers(PhoneNumberKey.BusinessPhone), enumObjectType.StrType)
            Catch
                ADtelf = ""
            End Try

            Try
                ADfirmentel = CheckDBNull(nContact.PhoneNumbers(PhoneNumberKey.CompanyMainPhone), enumObjectType.StrType)
            Catch
                ADfirmentel = ""
            End Try

            Try
                ADfaxf = CheckDBNull(nContact.PhoneNumbers(PhoneNumberKey.BusinessFax), enumObjectType.StrType)
            Catch
                ADfaxf = ""
            End Try

            Try
                ADinternet = CheckDBNull(nContact.BusinessHomePage, enumObjectType.StrType)
            Catch
                ADinternet = ""
            End Try

            Try
                ADandere = CheckDBNull(nContact.PhoneNumbers(PhoneNumberKey.OtherTelephone), enumObjectType.StrType)
            Catch
                ADandere = ""
            End Try

            Try
                ADautotel = CheckDBNull(nContact.PhoneNumbers(PhoneNumberKey.CarPhone), enumObjectType.StrType)
            Catch
                ADautotel = ""
            End Try

            Try
                ' The primary phone has no field of its own. It is added to the notes further
                ' down.
                ADhaupt = CheckDBNull(nContact.PhoneNumbers(PhoneNumberKey.PrimaryPhone), enumObjectType.StrType)
            Catch
                ADhaupt = ""
            End Try

            ' This timestamp later becomes the record's ADerda, so the record carries the
            ' contact's modification time rather than the import time.
            lastModified = CheckDBNull(nContact.LastModifiedTime, enumObjectType.DateType)

            ' Drops the last character of non-empty notes ("abc!" becomes "abc"). It then removes
            ' the LF CR LF CR sequence and turns double quotes into single quotes.
            If Not (Len(ADbemerkung) < 1) Then ADbemerkung = ADbemerkung.Substring(0, Len(ADbemerkung) - 1)
            ADbemerkung = Replace(ADbemerkung, vbLf & vbCr & vbLf & vbCr, "")
            ADbemerkung = Replace(ADbemerkung, """", "'")
            If ADhaupt <> "" Then
                ADbemerkung = ADbemerkung & vbCrLf & "Haupt:" & ADhaupt
            End If
            ' For a contact with only a company, the company becomes the surname. ADznf1 is then
            ' cleared so the company is not also written into the notes header below.
            If ADnachname = "" And ADznf1 <> "" Then
                ADnachname = ADznf1
                ADznf1 = ""
            End If
            ' The "?" placeholders make sure neither name is empty from here on.
            If ADnachname = "" Then ADnachname = "?"
            If ADvorname = "" Then ADvorname = "?"

            ' With all four home fields empty, the business address replaces them. Otherwise a
            ' company contact gets the business address put in front of its notes, as company,
            ' street, "country plz city", then "----". ADnachname is never "" at this point, so
            ' only the company test decides.
            If ADstrasse = "" And ADland = "" And ADplz = "" And ADort = "" Then
                ADstrasse = ADstrasse2
                ADland = ADland2
                ADplz = ADplz2
                ADort = ADort2
            Else
                If ADnachname <> "" And ADznf1 <> "" Then
                    ADbemerkung = ADznf1 & vbCrLf & ADstrasse2 & vbCrLf & ADland2 & " " & ADplz2 & " " & ADort2 & vbCrLf & "----" & vbCrLf & ADbemerkung

                End If
            End If
            ' One pass of replacing double spaces only halves longer runs. "Herrn Dr." becomes
            ' "Herr Dr." and so matches a case below.
            If Len(ADanredeText) > 0 Then
                ADanredeText = ADanredeText.Replace("  ", " ")
                ADanredeText = ADanredeText.Replace("Herrn", "Herr")
            End If
            If Len(ADplz) > 0 Then
                ' Replace removes the prefix wherever it occurs and sets the country: "A-1010"
                ' gives postal code "1010" and country "A", and "CH 8000" gives "8000" and "CH".
                If ADplz.StartsWith("A-") Or ADplz.StartsWith("A ") Then
                    ADplz = ADplz.Replace("A-", "").Replace("A ", "")
                    ADland = "A"
                End If
                If ADplz.StartsWith("CH-") Or ADplz.StartsWith("CH ") Then
                    ADplz = ADplz.Replace("CH-", "").Replace("CH ", "")
                    ADland = "CH"
                End If
                If ADplz.StartsWith("D-") Or ADplz.StartsWith("D ") Then
                    ADplz = ADplz.Replace("D-", "").Replace("D ", "")
                    ADland = "D"
                End If
                ' A postal code over 10 characters with no city is split at spaces: "1010 Wien
                ' Zentrum" gives postal code "1010" and city "Wien", and later words are lost.
                ' With no space, the postal code is kept whole.
                If ADplz.Length > 10 Then
                    If ADort = "" And ADplz.Contains(" ") Then
                        ADort = ADplz.Split(New Char() {" "c}).GetValue(1)
                        ADplz = ADplz.Split(New Char() {" "c}).GetValue(0)
                    End If


                End If
            End If

            ' Strips parentheses and slashes from these numbers, so "(01) 234/567" becomes "01
            ' 234567". Spaces and other characters stay as they are.
            If Len(ADtelp) > 0 Then ADtelp = ADtelp.Replace("(", "").Replace(")", "").Replace("/", "")
            If Len(ADfaxp) > 0 Then ADfaxp = ADfaxp.Replace("(", "").Replace(")", "").Replace("/", "")
            If Len(ADmobil1) > 0 Then ADmobil1 = ADmobil1.Replace("(", "").Replace(")", "").Replace("/", "")
            If Len(ADtelf) > 0 Then ADtelf = ADtelf.Replace("(", "").Replace(")", "").Replace("/", "")
            If Len(ADfirmentel) > 0 Then ADfirmentel = ADfirmentel.Replace("(", "").Replace(")", "").Replace("/", "")
            If Len(ADfaxf) > 0 Then ADfaxf = ADfaxf.Replace("(", "").Replace(")", "").Replace("/", "")
            If Len(ADautotel) > 0 Then ADautotel = ADautotel.Replace("(", "").Replace(")", "").Replace("/", "")
            If Len(ADandere) > 0 Then ADandere = ADandere.Replace("(", "").Replace(")", "").Replace("/", "")





            ' Matching is exact and case-sensitive. Herr forms, "Mr." and "Doktor" give "1". Frau
            ' forms give "2", "Firma" gives "3", and family or couple forms give "4". Anything
            ' else, including an empty salutation, gives "5". Combined forms also set ADcititel,
            ' and every Dipl.-Ing. spelling becomes "DI".
            Select Case ADanredeText

                Case "Herrn"
                    ADanrede = "1"
                Case "Mr."
                    ADanrede = "1"

                Case "Herr"
                    ADanrede = "1"

                Case "Frau"
                    ADanrede = "2"


                Case "Firma"
                    ADanrede = "3"

                Case "Familie"
                    ADanrede = "4"

                Case "Herr und Frau"
                    ADanrede = "4"

                Case "Frau und Herr"
                    ADanrede = "4"

                Case "Herr Dr."
                    ADanrede = "1"
                    ADcititel = "Dr."

                Case "Herr Mag."
                    ADanrede = "1"
                    ADcititel = "Mag."
                Case "Herr Ing."
                    ADanrede = "1"
                    ADcititel = "Ing."


                Case "Herr DI"
                    ADanrede = "1"
                    ADcititel = "DI"

                Case "Herr Dipl.-Ing."
                    ADanrede = "1"
                    ADcititel = "DI"

                Case "Herr Dipl-Ing"
                    ADanrede = "1"
                    ADcititel = "DI"


                Case "Frau Dr."
                    ADanrede = "2"
                    ADcititel = "Dr."

                Case "Frau Mag."
                    ADanrede = "2"
                    ADcititel = "Mag."

                Case "Doktor"
                    ADanrede = "1"
                    ADcititel = "Dr."
                Case Else
                    ADanrede = "5"

            End Select

            ' A title taken from the salutation wins over the value read into ADtitelBText. An
            ' unassigned ADcititel compares equal to "" in VB, so the fallback also applies then.
            If ADcititel = "" Then ADcititel = ADtitelBText
            If Len(ADcititel) > 0 Then
                ' The trimmed title text is turned into a code through the "TITEL" lookup. "0"
                ' stands for no title and stops the title suffix from being added to ADsube below.
                ADtitel = get_Code("TITEL", Trim(ADcititel))
            Else
                ADtitel = "0"
            End If

            ' Upper-casing lets the name checks ignore case. "DEUTSCHLAND" becomes "DE" only when
            ' the postal code is longer than 4 characters. Otherwise it stays unmapped, and the
            ' length rule further down turns it into "A". Any other name longer than 3 characters,
            ' such as "POLEN", also ends up as "A", as does an empty country.
            If Len(ADland) > 0 Then ADland = ADland.ToUpper
            If ADland = "DEUTSCHLAND" And Len(ADplz) > 4 Then ADland = "DE"
            If ADland = "GERMANY" Then ADland = "DE"
            If ADland = "SCHWEIZ" Then ADland = "CH"
            If ADland = "USA" Then ADland = "US"
            If ADland = "UNGARN" Then ADland = "HU"
            If ADland = "SPANIEN" Then ADland = "ES"
            If ADland = "BELGIEN" Then ADland = "BE"
            If ADland = "GREAT BRITAIN" Then ADland = "GB"
            If ADland = "ENGLAND" Then ADland = "GB"
            If ADland = "FRANCE" Then ADland = "FR"
            If ADland = "NIEDERLANDE" Then ADland = "NL"
            If ADland = "NORWEGEN" Then ADland = "NO"
            If ADland = "ÖSTERREICH" Then ADland = "A"
            If ADland = "ITALIEN" Then ADland = "IT"
            If ADland = "BELGIEN" Then ADland = "BE"
            If ADland = "SCHWEDEN" Then ADland = "SE"
            If ADland = "LICHTENSTEIN" Then ADland = "FL"
            If ADland = "LIECHTENSTEIN" Then ADland = "FL"
            If ADland = "LUXEMBURG" Then ADland = "LU"
            If Len(ADland) > 3 Then ADland = "A"
            If ADland = "" Then ADland = "A"
        Catch ex As Exception
            ' Any failure while reading or normalising ends the method here without creating a
            ' record.
            Logfill(" Fehler beim Auslesen der Kontaktdaten - " & ex.ToString)
            Return ""
        End Try

        Try

            Dim T As New ADRESSE
            ' The id is reserved before the insert because it is also the key passed to
            ' Synch_AD_CI below.
            T.ADadnr = A_BO.GetNewRecordID("AD")
            ' Only salutation code "3" marks the address as type "F". Every other code gives "P".
            If ADanrede = "3" Then
                T.ADadtype = "F"
            Else
                T.ADadtype = "P"
            End If
            T.ADanrede = ADanrede
            T.ADtitel = ADtitel
            T.ADtitelB = "0"
            ' A surname over 50 characters is split at the first space found from position 25 on
            ' (InStr is 1-based). Example: with a space at position 30, ADznf1 gets the 29
            ' characters before it, and the text after the space goes into nextline. ADsube takes
            ' the first 50 characters of the unsplit name.
            If Len(ADnachname) > 50 Then
                If InStr(25, ADnachname, " ") > 1 Then
                    adressename2 = ADnachname.Substring(0, InStr(25, ADnachname, " ") - 1)
                    nextline = ADnachname.Substring(InStr(25, ADnachname, " "))
                    T.ADznf1 = Trim(adressename2)
                Else
                    T.ADznf1 = Trim(ADnachname)
                End If
                If ADvorname = "" Then
                    T.ADvnf2 = Trim(nextline)
                Else
                    T.ADvnf2 = Trim(Trim(ADvorname) & " " & Trim(ADmittelname))
                End If
                T.ADsube = ADnachname.Substring(0, 50)

            Else
                ' Here ADsube is surname then given name, for example "Smith John". The middle
                ' name goes only into ADvnf2.
                T.ADznf1 = Trim(ADnachname)
                T.ADvnf2 = Trim(Trim(ADvorname) & " " & Trim(ADmittelname))
                T.ADsube = Trim(Trim(ADnachname) & " " & Trim(ADvorname))
            End If
            ' The description that LadeCodebezeichnung returns for the title code is added after a
            ' comma. The 50-character cut on the next line can shorten it.
            If T.ADtitel <> "0" Then T.ADsube = T.ADsube & ", " & A_BO.LadeCodebezeichnung("TITEL", T.ADtitel, "A")

            If Len(T.ADsube) > 50 Then T.ADsube = T.ADsube.Substring(0, 50)
            If Len(T.ADznf1) > 50 Then T.ADznf1 = T.ADznf1.Substring(0, 50)
            If Len(T.ADvnf2) > 50 Then T.ADvnf2 = T.ADvnf2.Substring(0, 50)

            ' A street over 50 characters carries on into ADstrobjekt. A 70-character street gives
            ' 50 characters in ADstrasse and 20 in ADstrobjekt.
            If Len(ADstrasse) > 50 Then
                T.ADstrasse = ADstrasse.Substring(0, 50)
                T.ADstrobjekt = ADstrasse.Substring(50)
            Else
                T.ADstrasse = ADstrasse
                T.ADstrobjekt = Nothing
            End If
            T.ADland = ADland
            T.ADplz = ADplz
            T.ADort = ADort
            ' These fields get fixed values instead of contact data. "0" is used for the code
            ' fields and Nothing for the free fields.
            T.ADzuskennz = "P"
            T.ADnomail = 0
            T.ADledname = Nothing
            T.ADberuf = Nothing
            T.ADtelp = ADtelp
            T.ADfaxp = ADfaxp
            T.ADtelf = ADtelf
            T.ADfaxf = ADfaxf
            T.ADsipnr = Nothing

            T.ADmobil1 = ADmobil1
            T.ADmobil2 = ADmobil2
            T.ADgebdatum = Nothing
            T.ADfamstand = "0"
            T.ADstaatsb = "0"
            T.ADemail = ADemail
            T.ADinternet = ADinternet
            T.ADfadnr = Nothing
            T.ADbemerkung = ADbemerkung

            T.ADfoto = Nothing
            T.ADbankblz = Nothing
            T.ADbank = Nothing
            T.ADbankbic = Nothing
            T.ADbankkonto = Nothing
            T.ADbankiban = Nothing
            T.ADfinummer = Nothing
            T.ADuid = Nothing
            T.ADquelle = "0"
            T.ADfunktion = "0"
            T.ADsprache = "0"
            T.ADloek = Nothing
            ' Extra numbers and e-mail addresses are passed under codes "001" to "006" with the
            ' new id, before the insert. If Insert_ADRESSE then fails, these calls have already
            ' been made.
            Synch_AD_CI(T.ADadnr, "001", ADandere)
            Synch_AD_CI(T.ADadnr, "002", ADautotel)
            Synch_AD_CI(T.ADadnr, "003", ADemail2)
            Synch_AD_CI(T.ADadnr, "004", ADemail3)
            Synch_AD_CI(T.ADadnr, "006", ADfirmentel)

            ' "*SERVICE" marks the record as created by this service, and the creation date is the
            ' contact's last modification time.
            T.ADeruser = "*SERVICE"
            T.ADerda = lastModified
            T.Insert_ADRESSE(T)
            Return T.ADadnr
        Catch ex As Exception
            ' A write failure is logged and returns "", just like a read failure, even though the
            ' id was already reserved.
            Logfill("Fehler beim Ausgeben der Adressdaten - " & ex.ToString)
            Return ""
        End Try


    End Function


End Class
