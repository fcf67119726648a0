' Synchronizes address records from a database with contacts in an Exchange mailbox folder over
' EWS, then reads inbox mail of campaign mailboxes. The database records are loaded first and
' pushed into the contact folder. Each record is matched to its contact through an extended
' property that holds the address number. With the direction "Both", every contact in the folder
' is then read back: it creates new records or overwrites records that are older than the contact.
' Both passes compare the record's ADaeda with the contact's LastModifiedTime, and after each
' write that time is copied into ADaeda so the next run does not echo the change back.
#Region "Imports"

Imports System.Globalization
Imports System.Net
Imports System.Net.Security

Imports Microsoft.Exchange.WebServices.Data

Imports GCON.syKonstanten
Imports GCON.syFunktionen

Imports GBO
#End Region

Partial Public Class ZendaVia
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Runs one synchronization cycle using shared state set elsewhere: ExService, ExServer, ExEWS,
    ''' FirstRun, LastRun, xSelect, InfoType, xDebug and the global connection gCnn. nMailbox must
    ''' be "user|name|pass" or empty; when it is empty the contact part is skipped entirely. DB is
    ''' either "server|database" or a single connection value. nDirection "Both" adds the
    ''' contact-to-database pass and changes how deleted records are handled. nGruppe is handed to
    ''' Synch_GRUPPE for each record written from a contact. The campaign mail part at the end runs
    ''' whether or not a mailbox was given.
    ''' </summary>
    Private Sub Verarbeite_DB_EWS(ByVal DB As String,
                              ByVal nMailbox As String,
                              ByVal Flr As String,
                              ByVal nFilePath As String,
                              ByVal nDirection As String,
                              ByVal nGruppe As String)

        Console.WriteLine("Verarbeite_DB - start")

        ' Declare Variables *****************************************************************************************************

        Dim i, j As Long

        ' Verbindung zu SQL
        Dim xCnn As New GCON.dbConnection

        ' EWS Objekte
        Dim oContacts As Microsoft.Exchange.WebServices.Data.Folder
        Dim oContact As Microsoft.Exchange.WebServices.Data.Contact
        Dim strStatus, LastModified, AEDA, strUser1Val As String
        ' The address number lives in a named property of the Address property set, and the other
        ' three properties are addressed by tag. The same definitions are used for the search
        ' filter, for reading and for writing, so both passes stay in agreement on where each
        ' value is stored.
        Dim FilterProp_Entry As New Microsoft.Exchange.WebServices.Data.ExtendedPropertyDefinition(DefaultExtendedPropertySet.Address, 32847, MapiPropertyType.String)
        Dim FilterProp_Anrede As New Microsoft.Exchange.WebServices.Data.ExtendedPropertyDefinition(14917, MapiPropertyType.String)
        Dim FilterProp_TitelB As New Microsoft.Exchange.WebServices.Data.ExtendedPropertyDefinition(14853, MapiPropertyType.String)
        Dim FilterProp_Bemerkung As New Microsoft.Exchange.WebServices.Data.ExtendedPropertyDefinition(4096, MapiPropertyType.String)

        Dim FilterProps As Microsoft.Exchange.WebServices.Data.PropertySet
        Dim items As Microsoft.Exchange.WebServices.Data.FindItemsResults(Of Item)
        Dim view As Microsoft.Exchange.WebServices.Data.ItemView

        ' EWS returns extended properties only when they are requested, so without this set
        ' TryGetProperty would find no address number on search results and every contact would
        ' look unlinked.
        FilterProps = New Microsoft.Exchange.WebServices.Data.PropertySet(BasePropertySet.FirstClassProperties, New PropertyDefinitionBase() {FilterProp_Bemerkung, FilterProp_Entry, FilterProp_Anrede, FilterProp_TitelB})
        FilterProps.RequestedBodyType = BodyType.Text

        Logfill("")

        Dim strUser, strName, strPass As String

        Try
            If nMailbox <> "" Then
                ' The numeric ExEWS value is cast to select the ExchangeVersion this service
                ' object talks.
                ExService = New ExchangeService(CInt(ExEWS))

                ' Each Split walks the whole string again. A value with fewer than three parts
                ' throws IndexOutOfRangeException, which the Catch below logs before leaving the
                ' method.
                strUser = nMailbox.Split("|")(0)
                strName = nMailbox.Split("|")(1)
                strPass = nMailbox.Split("|")(2)

                '----- Normal Credentials -----------------------

                ServicePointManager.ServerCertificateValidationCallback = Function(sender, certificate, chain, errors) errors = SslPolicyErrors.None
                ' The callback assigned just above is process-wide and accepts a server
                ' certificate only when no SSL policy errors were reported.
                ExService.UseDefaultCredentials = False
                ExService.Credentials = New WebCredentials(strUser, strPass)
                ExService.Url = New Uri(ExServer)

                Logfill("Anmeldung an " & ExServer & " mit Mailbox " & strUser & " vorbereitet (EWS)")
            End If
        Catch ex As Exception
            Logfill("*** FEHLER *** " & ex.ToString)
            Console.WriteLine("Verarbeite_DB - ende")
            Exit Sub
        End Try

        If nMailbox <> "" Then
            Try
                Console.WriteLine("Zielordner = " & Flr)
                If xDebug = True Then
                    Logfill("Zielordner        : " & Flr)
                End If

                ' The default Contacts folder is bound first, and the folder search runs only when
                ' its display name differs from Flr.
                oContacts = Microsoft.Exchange.WebServices.Data.Folder.Bind(ExService, Microsoft.Exchange.WebServices.Data.WellKnownFolderName.Contacts)

                If xDebug = True Then
                    Logfill("Kontakte (Default): " & oContacts.DisplayName)
                End If

                If oContacts.DisplayName <> Flr Then
                    oContacts = FindContactFolderEWS(Flr)
                End If

                ' FindContactFolderEWS returning Nothing ends the contact part via Exit Try.
                ' Finally still closes the connection, and the campaign part afterwards still
                ' runs.
                If oContacts Is Nothing Then
                    Logfill("FEHLER: Kontaktordner »" & Flr & "« nicht gefunden")
                    Exit Try
                End If

                Console.WriteLine("Haben wir oContacts ? " & oContacts.DisplayName)

                ' Only a folder of class IPF.Contact is accepted. A mail or calendar folder with a
                ' matching name is rejected here instead of receiving contacts.
                If oContacts.FolderClass <> "IPF.Contact" Then
                    Logfill("FEHLER: Ordner »" & Flr & "« ist kein Kontaktordner: " & oContacts.FolderClass)
                    Exit Try
                End If

                ' Connect to the SQL Database
                Dim xDBparts = DB.Split("|")
                ' Example: "SRV|ADDR" sets gSQLserver to "SRV" and connects to "ADDR" with "S". A
                ' value without a bar, or with more than one bar, is passed whole with "A".
                If xDBparts.Length = 2 Then
                    GCON.syKonstanten.gSQLserver = xDBparts(0)
                    xCnn.Connect(xDBparts(1), "S")
                Else
                    xCnn.Connect(DB, "A")
                End If

                ' This Exit Sub still runs Finally. Unlike the Exit Try exits above, it also skips
                ' the campaign mail part.
                If GCON.syKonstanten.gCnn.State <> ConnectionState.Open Then
                    Logfill("FEHLER: Datenbank konnte nicht geöffnet werden: " & DB)
                    Exit Sub
                End If

                Logfill(DB & "  ||  " & Flr)

                If GCON.syKonstanten.gWinUser = "" Then
                    GCON.syKonstanten.gWinUser = "*SERVICE"
                End If

                GBO.A_BO.InitCodetabelle("")

                ' Listen laden
                Dim xAdressen As New GBO.ADRESSEListe
                ' The first run loads every record, or only those with an e-mail when xSelect is
                ' "MAIL". Later runs add ADaeda > LastRun, so only records changed since the
                ' previous run are pushed. An xSelect other than "MAIL" or "ALL" makes no load
                ' call.
                If FirstRun = True Then
                    If xSelect = "MAIL" Then
                        xAdressen.Load_ADRESSE_Liste("", "WHERE ADRESSE.ADemail <> ''", #1/1/1900#)
                    End If
                    If xSelect = "ALL" Then
                        xAdressen.Load_ADRESSE_Liste("", "WHERE 1=1", #1/1/1900#)
                    End If
                Else
                    ' The date literal depends on gDBsql. "S" gets a quoted day-first string, and
                    ' anything else gets a #month/day/year# literal. Both use the invariant
                    ' culture so the separators do not vary with the machine's settings.
                    If gDBsql = "S" Then
                        If xSelect = "MAIL" Then
                            xAdressen.Load_ADRESSE_Liste("", "WHERE ADRESSE.ADemail <> '' AND ADRESSE.ADaeda > '" & LastRun.ToString("dd.MM.yyyy HH:mm:ss", DateTimeFormatInfo.InvariantInfo) & "'", #1/1/1900#)
                        End If
                        If xSelect = "ALL" Then
                            xAdressen.Load_ADRESSE_Liste("", "WHERE ADRESSE.ADaeda > '" & LastRun.ToString("dd.MM.yyyy HH:mm:ss", DateTimeFormatInfo.InvariantInfo) & "'", #1/1/1900#)
                        End If
                    Else
                        If xSelect = "MAIL" Then
                            xAdressen.Load_ADRESSE_Liste("", "WHERE ADRESSE.ADemail <> '' AND ADRESSE.ADaeda > " & LastRun.ToString("#MM/dd/yyyy HH:mm:ss#", DateTimeFormatInfo.InvariantInfo), #1/1/1900#)
                        End If
                        If xSelect = "ALL" Then
                            xAdressen.Load_ADRESSE_Liste("", "WHERE ADRESSE.ADaeda > " & LastRun.ToString("#MM/dd/yyyy HH:mm:ss#", DateTimeFormatInfo.InvariantInfo), #1/1/1900#)
                        End If
                    End If
                End If

                Logfill("Synchronisieren " & xAdressen.Count_ADRESSE & " Adressen")

                Trace.WriteLine(xAdressen.Count_ADRESSE & " Adressen werden verarbeitet")

                ' The list is 1-based, from 1 to Count_ADRESSE inclusive.
                For j = 1 To xAdressen.Count_ADRESSE
                    Dim xAdresse As New GBO.ADRESSE

                    xAdresse = xAdressen.Get_ADRESSE(j)

                    ' The contact is found by its stored address number, not by name. The view of
                    ' size 1 returns at most the first match if several contacts carry the same
                    ' number.
                    Dim filterADNR As New Microsoft.Exchange.WebServices.Data.SearchFilter.IsEqualTo(FilterProp_Entry, xAdresse.ADadnr.ToString)

                    view = New Microsoft.Exchange.WebServices.Data.ItemView(1)
                    view.PropertySet = FilterProps

                    items = ExService.FindItems(oContacts.Id, filterADNR, view)

                    ' A record with no contact is created only when ADloek is not "*". A deleted
                    ' record without a contact has nothing to remove and is skipped.
                    If items.Items.Count = 0 Then
                        If xAdresse.ADloek <> "*" Then
                            strStatus = "NEW"
                            oContact = New Microsoft.Exchange.WebServices.Data.Contact(ExService)
                            oContact.Sensitivity = Microsoft.Exchange.WebServices.Data.Sensitivity.Normal
                            oContact.Culture = "de-DE"
                        Else
                            Continue For
                        End If
                    Else
                        strStatus = "UPD"
                        oContact = CType(items.Items(0), Contact)
                    End If

                    ' Prüfen, ob geändert oder nicht
                    Try
                        ' The dotted year-first format makes string comparison follow time order.
                        ' The empty Catch leaves LastModified unchanged when the time cannot be
                        ' read.
                        LastModified = Format(oContact.LastModifiedTime, "yyyy.MM.dd HH:mm:ss")
                    Catch
                    End Try

                    ' The two seconds give a margin against the time copied back after each write.
                    ' Example on the same day: the contact was modified at 10:00:05 and ADaeda is
                    ' 10:00:06, so AEDA is 10:00:04. "10:00:05" < "10:00:04" is false, so nothing
                    ' is pushed unless the contact has no number.
                    AEDA = Format(DateAdd(DateInterval.Second, -2, xAdresse.ADaeda), "yyyy.MM.dd HH:mm:ss")

                    Try
                        oContact.TryGetProperty(FilterProp_Entry, strUser1Val)
                    Catch ex As Exception
                        strUser1Val = ""
                    End Try

                    ' This debug line shows both sides of the decision below: the two timestamps,
                    ' the stored number and the contact name.
                    If xDebug Then Logfill(LastModified & " < " & AEDA & " | User1=" & strUser1Val & " | " & oContact.DisplayName)

                    ' The record is pushed in every mode when it is newer than the contact or the
                    ' contact carries no address number yet.
                    If (LastModified < AEDA Or strUser1Val = "") Then

                        ' Übertragen des Datensatzes bei Änderung
                        Dim oAdr As New Microsoft.Exchange.WebServices.Data.PhysicalAddressEntry

                        ' All three e-mail slots are cleared first, so an address removed from the
                        ' record or its communication entries disappears from the contact. Slot 1
                        ' is refilled from ADemail below, and slots 2 and 3 from entries "003" and
                        ' "004".
                        oContact.EmailAddresses(EmailAddressKey.EmailAddress1) = Nothing
                        oContact.EmailAddresses(EmailAddressKey.EmailAddress2) = Nothing
                        oContact.EmailAddresses(EmailAddressKey.EmailAddress3) = Nothing

                        ' Writing the number here is what links the contact to the record. Both
                        ' the search above and the read-back pass depend on it.
                        oContact.SetExtendedProperty(FilterProp_Entry, xAdresse.ADadnr.ToString)

                        oContact.Surname = Trim(xAdresse.ADznf1)
                        oContact.GivenName = Trim(xAdresse.ADvnf2)

                        ' A title code of "0" means no title, so the salutation property is
                        ' removed and the display name is just the given name plus the surname.
                        ' Otherwise the code's description is stored and also prefixed to the
                        ' display name.
                        If xAdresse.ADtitel <> "0" Then
                            oContact.SetExtendedProperty(FilterProp_Anrede, GBO.A_BO.LadeCodebezeichnung("TITEL", xAdresse.ADtitel, "A"))
                            oContact.DisplayName = GBO.A_BO.LadeCodebezeichnung("TITEL", xAdresse.ADtitel, "A") & " " & oContact.GivenName & " " & oContact.Surname
                        Else
                            ' Removal errors are ignored, so a contact that never had the property
                            ' does not abort the record.
                            Try
                                oContact.RemoveExtendedProperty(FilterProp_Anrede)
                            Catch
                            End Try

                            oContact.DisplayName = Trim(oContact.GivenName & " " & oContact.Surname)
                        End If
                        If xAdresse.ADtitelB <> "0" Then
                            oContact.SetExtendedProperty(FilterProp_TitelB, GBO.A_BO.LadeCodebezeichnung("TITELB", xAdresse.ADtitelB, "A"))
                        Else
                            Try
                                oContact.RemoveExtendedProperty(FilterProp_TitelB)
                            Catch
                            End Try
                        End If

                        ' A blank _ADsube clears the company name instead of storing spaces.
                        oContact.CompanyName = IIf(Len(Trim(xAdresse._ADsube)) > 0, xAdresse._ADsube, Nothing)
                        oContact.FileAsMapping = FileAsMapping.SurnameCommaGivenName

                        If Len(xAdresse.ADbemerkung) > 0 Then
                            oContact.SetExtendedProperty(FilterProp_Bemerkung, xAdresse.ADbemerkung.ToString)
                        Else
                            Try
                                oContact.RemoveExtendedProperty(FilterProp_Bemerkung)
                            Catch
                            End Try
                        End If
                        ' The birthday is always cleared first. It is set again only when the
                        ' contact's sensitivity is above Normal and ADgebdatum is after 1900. New
                        ' contacts were set to Normal above, so they get no birthday.
                        oContact.Birthday = Nothing

                        If oContact.Sensitivity > Sensitivity.Normal And xAdresse.ADgebdatum > #1/1/1900# Then
                            oContact.Birthday = xAdresse.ADgebdatum
                        End If

                        If Len(xAdresse.ADemail) > 0 Then
                            oContact.EmailAddresses(EmailAddressKey.EmailAddress1) = New EmailAddress(oContact.DisplayName & " (" & Trim(xAdresse.ADemail) & ")", xAdresse.ADemail)
                        End If

                        ' With InfoType "ALL" the postal addresses and phone numbers are also
                        ' pushed. Otherwise only name, titles, company, note, birthday and e-mail
                        ' are written.
                        If InfoType = "ALL" Then
                            ' Unless ADadtype is "F", the AD fields become the home address and
                            ' the underscored fields the business address. With "F", the AD fields
                            ' become the business address and no home address is written.
                            If xAdresse.ADadtype <> "F" Then
                                ' Private Adresse --------------------------------
                                oAdr = New Microsoft.Exchange.WebServices.Data.PhysicalAddressEntry
                                ' For an existing contact, editing starts from its current entry
                                ' so that properties not set here are kept. If reading the entry
                                ' fails, the fresh empty entry is used.
                                If strStatus = "UPD" Then
                                    Try
                                        oAdr = oContact.PhysicalAddresses(PhysicalAddressKey.Home)
                                    Catch
                                    End Try
                                End If
                                oAdr.Street = IIf(Len(xAdresse.ADstrasse) > 0, xAdresse.ADstrasse, Nothing)
                                ' A country code of "A" leaves the country empty. Any other code
                                ' is replaced by its description from the LAND table.
                                oAdr.CountryOrRegion = IIf(xAdresse.ADland <> "A", GBO.A_BO.LadeCodebezeichnung("LAND", xAdresse.ADland, "A"), Nothing)
                                oAdr.PostalCode = IIf(Len(xAdresse.ADplz) > 0, xAdresse.ADplz, Nothing)
                                oAdr.City = IIf(Len(xAdresse.ADort) > 0, xAdresse.ADort, Nothing)

                                ' VB treats Nothing strings as empty when concatenating. Example:
                                ' street, country, postcode and city all Nothing give length 0, so
                                ' the whole home entry is removed instead of being left as an
                                ' empty address.
                                If (oAdr.Street + oAdr.CountryOrRegion + oAdr.PostalCode + oAdr.City).Length > 0 Then
                                    oContact.PhysicalAddresses(PhysicalAddressKey.Home) = oAdr
                                Else
                                    oContact.PhysicalAddresses(PhysicalAddressKey.Home) = Nothing
                                End If

                                ' Business Address ------------------------------
                                oAdr = New Microsoft.Exchange.WebServices.Data.PhysicalAddressEntry
                                If strStatus = "UPD" Then
                                    Try
                                        oAdr = oContact.PhysicalAddresses(PhysicalAddressKey.Business)
                                    Catch
                                    End Try
                                End If
                                oAdr.Street = IIf(Len(xAdresse._ADstrasse) > 0, xAdresse._ADstrasse, Nothing)
                                ' The business country is written only when a business city is
                                ' present, so a country code alone does not produce an address.
                                oAdr.CountryOrRegion = IIf(xAdresse._ADland <> "A" And Len(xAdresse._ADort) > 0, GBO.A_BO.LadeCodebezeichnung("LAND", xAdresse._ADland, "A"), Nothing)
                                oAdr.PostalCode = IIf(Len(xAdresse._ADplz) > 0, xAdresse._ADplz, Nothing)
                                oAdr.City = IIf(Len(xAdresse._ADort) > 0, xAdresse._ADort, Nothing)

                                If (oAdr.Street + oAdr.CountryOrRegion + oAdr.PostalCode + oAdr.City).Length > 0 Then
                                    oContact.PhysicalAddresses(PhysicalAddressKey.Business) = oAdr
                                Else
                                    oContact.PhysicalAddresses(PhysicalAddressKey.Business) = Nothing
                                End If
                            Else
                                ' Firma: Adressdaten als Geschäftsadresse
                                oAdr = New Microsoft.Exchange.WebServices.Data.PhysicalAddressEntry
                                If strStatus = "UPD" Then
                                    Try
                                        oAdr = oContact.PhysicalAddresses(PhysicalAddressKey.Business)
                                    Catch
                                    End Try
                                End If
                                oAdr.Street = IIf(Len(xAdresse.ADstrasse) > 0, xAdresse.ADstrasse, Nothing)
                                oAdr.CountryOrRegion = IIf(xAdresse.ADland <> "A", GBO.A_BO.LadeCodebezeichnung("LAND", xAdresse.ADland, "A"), Nothing)
                                oAdr.PostalCode = IIf(Len(xAdresse.ADplz) > 0, xAdresse.ADplz, Nothing)
                                oAdr.City = IIf(Len(xAdresse.ADort) > 0, xAdresse.ADort, Nothing)

                                If (oAdr.Street + oAdr.CountryOrRegion + oAdr.PostalCode + oAdr.City).Length > 0 Then
                                    oContact.PhysicalAddresses(PhysicalAddressKey.Business) = oAdr
                                Else
                                    oContact.PhysicalAddresses(PhysicalAddressKey.Business) = Nothing
                                End If

                            End If

                            ' Telefonnummern ------------------------------
                            oContact.PhoneNumbers(PhoneNumberKey.HomePhone) = IIf(Len(xAdresse.ADtelp) > 0, xAdresse.ADtelp, Nothing)
                            oContact.PhoneNumbers(PhoneNumberKey.HomeFax) = IIf(Len(xAdresse.ADfaxp) > 0, xAdresse.ADfaxp, Nothing)
                            oContact.PhoneNumbers(PhoneNumberKey.MobilePhone) = Nothing
                            oContact.PhoneNumbers(PhoneNumberKey.HomePhone2) = IIf(Len(xAdresse.ADmobil1) > 0, xAdresse.ADmobil1, Nothing)

                            oContact.PhoneNumbers(PhoneNumberKey.BusinessPhone) = IIf(Len(xAdresse.ADtelf) > 0, xAdresse.ADtelf, Nothing)
                            oContact.PhoneNumbers(PhoneNumberKey.BusinessFax) = IIf(Len(xAdresse.ADfaxf) > 0, xAdresse.ADfaxf, Nothing)
                            oContact.PhoneNumbers(PhoneNumberKey.BusinessPhone2) = Nothing

                            ' MobilePhone is filled only when ADmobil2 differs from _ADmobil2.
                            ' Example: both holding the same number leaves the mobile slot empty,
                            ' because it was cleared just above.
                            If xAdresse.ADmobil2 <> xAdresse._ADmobil2 Then
                                oContact.PhoneNumbers(PhoneNumberKey.MobilePhone) = IIf(Len(xAdresse.ADmobil2) > 0, xAdresse.ADmobil2, Nothing)
                            End If

                        End If

                        ' Kommunikationsdaten ändern
                        Dim oCIListe As New GBO.AD_CIListe
                        ' ACIart is compared as text, so "000" itself is excluded. The codes map
                        ' as follows: "003" and "004" go to e-mail 2 and 3, and with InfoType
                        ' "ALL", "001", "002" and "006" go to other, car and company phone. If
                        ' several entries share a code, the last one wins.
                        oCIListe.Load_AD_CI_Liste("", "WHERE ACIadnr = " & xAdresse.ADadnr & " AND ACIart > '000'")
                        If oCIListe.Count_AD_CI > 0 Then
                            For i = 1 To oCIListe.Count_AD_CI
                                Dim oCI As New GBO.AD_CI
                                oCI = oCIListe.Get_AD_CI(i)
                                If oCI.ACIart = "003" Then
                                    oContact.EmailAddresses(EmailAddressKey.EmailAddress2) = IIf(Len(oCI.ACIkontakt) > 0, New EmailAddress(oContact.DisplayName & " (" & Trim(oCI.ACIkontakt) & ")", oCI.ACIkontakt), Nothing)
                                End If
                                If oCI.ACIart = "004" Then
                                    oContact.EmailAddresses(EmailAddressKey.EmailAddress3) = IIf(Len(oCI.ACIkontakt) > 0, New EmailAddress(oContact.DisplayName & " (" & Trim(oCI.ACIkontakt) & ")", oCI.ACIkontakt), Nothing)
                                End If

                                If InfoType = "ALL" Then
                                    If oCI.ACIart = "001" Then
                                        oContact.PhoneNumbers(PhoneNumberKey.OtherTelephone) = IIf(Len(oCI.ACIkontakt) > 0, oCI.ACIkontakt, Nothing)
                                    End If
                                    If oCI.ACIart = "002" Then
                                        oContact.PhoneNumbers(PhoneNumberKey.CarPhone) = IIf(Len(oCI.ACIkontakt) > 0, oCI.ACIkontakt, Nothing)
                                    End If
                                    If oCI.ACIart = "006" Then
                                        oContact.PhoneNumbers(PhoneNumberKey.CompanyMainPhone) = IIf(Len(oCI.ACIkontakt) > 0, oCI.ACIkontakt, Nothing)
                                    End If
                                End If
                            Next
                        End If

                        ' A new contact is saved into the target folder and an existing one
                        ' overwritten. The reload fetches the server's new LastModifiedTime for
                        ' the contact object.
                        If xAdresse.ADloek <> "*" Then
                            If FirstRun = False Then Logfill("O chg - " & oContact.DisplayName & " (" & xAdresse.ADadnr & ")")
                            Try
                                If strStatus = "NEW" Then oContact.Save(oContacts.Id)
                                If strStatus = "UPD" Then oContact.Update(ConflictResolutionMode.AlwaysOverwrite)
                                oContact.Load()
                            Catch ex As Exception
                                Logfill("O chg - Fehler: " & ex.Message)
                            End Try
                        Else
                            ' Kontakt ist gelöscht worden
                            If nDirection <> "Both" Then
                                Logfill("O del - " & oContact.DisplayName & " (" & xAdresse.ADadnr & ")")
                                Try
                                    oContact.Delete(DeleteMode.MoveToDeletedItems)
                                Catch ex As Exception
                                    Logfill("O del - Fehler: " & ex.Message)
                                End Try
                            Else
                                ' bei Both-Modus Kontakt auf Persönlich stellen, damit er nicht mehr zurück synchronisiert wird
                                If FirstRun = False Then Logfill("O (*) - " & oContact.DisplayName & " (" & xAdresse.ADadnr & ")")
                                Try
                                    oContact.Sensitivity = Sensitivity.Personal
                                    If strStatus = "NEW" Then oContact.Save(oContacts.Id)
                                    If strStatus = "UPD" Then oContact.Update(ConflictResolutionMode.AlwaysOverwrite)
                                    ' Copying the contact's time into ADaeda keeps the push
                                    ' condition false on later runs, unless the record changes
                                    ' again.
                                    xAdresse.ADaeda = oContact.LastModifiedTime
                                    xAdresse.Update_ADRESSE_aeda(xAdresse)
                                Catch ex As Exception
                                    Logfill("O (*) - Fehler: " & ex.Message)
                                End Try
                            End If
                        End If

                    End If
                Next

                ' Kontakte aus dem Outlook werden eingelesen und verarbeitet
                If nDirection = "Both" Then
                    Console.WriteLine("oContacts.Items.Count = " & oContacts.TotalCount)

                    Dim xOffset As Integer = 0

                    Dim moreItems As Boolean = True
                    Dim oResponse As FindItemsResults(Of Item)
                    view = New Microsoft.Exchange.WebServices.Data.ItemView(50, xOffset)

                    view.PropertySet = FilterProps

                    While (moreItems)
                        Try
                            oResponse = ExService.FindItems(oContacts.Id, view)
                            For Each oItem As Item In oResponse.Items
                                ' Distribution lists and other items that are not contacts are skipped.
                                If Not TypeOf oItem Is Contact Then Continue For
                                oContact = CType(oItem, Contact)

                                Try
                                    oContact.TryGetProperty(FilterProp_Entry, strUser1Val)
                                Catch ex As Exception
                                    strUser1Val = ""
                                End Try

                                With oContact
                                    Try
                                        ' Only Normal contacts with a display name are read back.
                                        ' This excludes the Personal contacts produced for deleted
                                        ' records and nameless items.
                                        If .Sensitivity = Sensitivity.Normal And .DisplayName <> "" Then
                                            ' A contact without a number is created as a new
                                            ' record by Synch_ADRESSE_EWS. An empty result means
                                            ' no record was made, and the contact is then left
                                            ' unlinked.
                                            If Len(strUser1Val) = 0 Then
                                                strUser1Val = Synch_ADRESSE_EWS(oContact)
                                                Logfill("C add - " & oContact.Subject & " | " & oContact.GivenName & " " & oContact.Surname & " (" & strUser1Val & ")")

                                                If Len(strUser1Val) > 0 Then
                                                    oContact.SetExtendedProperty(FilterProp_Entry, strUser1Val)
                                                    ' After the number is written back and the contact
                                                    ' reloaded, ADaeda is set from the contact's
                                                    ' LastModifiedTime, so both sides carry matching
                                                    ' change times.
                                                    oContact.Update(ConflictResolutionMode.AlwaysOverwrite)
                                                    ' The reload must come before ADaeda is set, so the
                                                    ' stored time is the one produced by the number
                                                    ' update just made.
                                                    oContact.Load()
                                                    Dim xAdresse As New GBO.ADRESSE
                                                    xAdresse = GBO.ADRESSE.Read_ADRESSE(strUser1Val, False)
                                                    If Not xAdresse Is Nothing Then
                                                        xAdresse.ADaeda = oContact.LastModifiedTime
                                                        xAdresse.Update_ADRESSE_aeda(xAdresse)
                                                        Synch_GRUPPE(strUser1Val, nGruppe)
                                                    End If
                                                End If
                                            Else
                                                ' Kontakt mit ADnr gefunden
                                                Dim xAdresse As New GBO.ADRESSE
                                                xAdresse = GBO.ADRESSE.Read_ADRESSE(strUser1Val, False)

                                                ' A number that matches no record is handled like an
                                                ' unlinked contact. A new record is created and its
                                                ' number replaces the stale one on the contact.
                                                If xAdresse Is Nothing Then
                                                    Logfill("C erg - " & oContact.Subject & " | " & oContact.GivenName & " " & oContact.Surname & " (" & strUser1Val & ") " & oContact.Id.ToString)

                                                    ' Ist nicht dabei, somit neu anlegen
                                                    strUser1Val = ""
                                                    strUser1Val = Synch_ADRESSE_EWS(oContact)

                                                    If Len(strUser1Val) > 0 Then
                                                        oContact.SetExtendedProperty(FilterProp_Entry, strUser1Val)
                                                        oContact.Update(ConflictResolutionMode.AlwaysOverwrite)
                                                        oContact.Load()
                                                        xAdresse = New GBO.ADRESSE
                                                        xAdresse = GBO.ADRESSE.Read_ADRESSE(strUser1Val, False)
                                                        If Not xAdresse Is Nothing Then
                                                            xAdresse.ADaeda = oContact.LastModifiedTime
                                                            xAdresse.Update_ADRESSE_aeda(xAdresse)
                                                            Synch_GRUPPE(xAdresse.ADadnr, nGruppe)
                                                        End If
                                                    End If
                                                Else
                                                    ' Check ob wir einen update brauchen
                                                    If Format(oContact.LastModifiedTime, "yyyy.MM.dd HH:mm:ss") > xAdresse.ADaeda.ToString("yyyy.MM.dd HH:mm:ss") Then
                                                        Logfill("C chg - " & oContact.Subject & " | " & oContact.GivenName & " " & oContact.Surname & " (" & xAdresse.ADadnr & ") - " & Format(oContact.LastModifiedTime, "yyyy.MM.dd HH:mm:ss") & " > " & xAdresse.ADaeda.ToString("yyyy.MM.dd HH:mm:ss") & " | " & oContact.Id.ToString)
                                                        With xAdresse
                                                            ' Each contact field is read in its own Try so that
                                                            ' a missing value clears only that field instead of
                                                            ' skipping the whole record.
                                                            .ADznf1 = CheckDBNull(oContact.Surname, enumObjectType.otString)
                                                            .ADvnf2 = CheckDBNull(oContact.GivenName, enumObjectType.otString)
                                                            Try
                                                                If oContact.Birthday = #1/1/4501# And oContact.Sensitivity > Sensitivity.Normal Then
                                                                    .ADgebdatum = oContact.Birthday
                                                                End If
                                                            Catch
                                                                .ADgebdatum = Nothing
                                                            End Try
                                                            Try
                                                                ' An empty first e-mail slot gives an empty ADemail
                                                                ' rather than Nothing.
                                                                .ADemail = IIf(oContact.EmailAddresses(EmailAddressKey.EmailAddress1) Is Nothing, "", CheckDBNull(oContact.EmailAddresses(EmailAddressKey.EmailAddress1).Address, enumObjectType.otString))
                                                            Catch
                                                                .ADemail = ""
                                                            End Try
                                                            Try
                                                                .ADtelp = oContact.PhoneNumbers(PhoneNumberKey.HomePhone)
                                                            Catch
                                                                .ADtelp = ""
                                                            End Try
                                                            Try
                                                                .ADmobil1 = oContact.PhoneNumbers(PhoneNumberKey.HomePhone2)
                                                            Catch
                                                                .ADmobil1 = ""
                                                            End Try
                                                            Try
                                                                .ADfaxp = oContact.PhoneNumbers(PhoneNumberKey.HomeFax)
                                                            Catch
                                                                .ADfaxp = ""
                                                            End Try
                                                            Try
                                                                .ADtelf = oContact.PhoneNumbers(PhoneNumberKey.BusinessPhone)
                                                            Catch
                                                                .ADtelf = ""
                                                            End Try
                                                            Try
                                                                .ADmobil2 = oContact.PhoneNumbers(PhoneNumberKey.MobilePhone)
                                                            Catch
                                                                .ADmobil2 = ""
                                                            End Try
                                                            Try
                                                                .ADfaxf = oContact.PhoneNumbers(PhoneNumberKey.BusinessFax)
                                                            Catch
                                                                .ADfaxf = ""
                                                            End Try
                                                            ' Kommunikationsdaten

                                                            Try
                                                                ' The type codes mirror the push mapping above. A
                                                                ' missing slot passes an empty value, which
                                                                ' Synch_AD_CI receives in place of a number.
                                                                Synch_AD_CI(.ADadnr, "001", oContact.PhoneNumbers(PhoneNumberKey.OtherTelephone))
                                                            Catch
                                                                Synch_AD_CI(.ADadnr, "001", "")
                                                            End Try
                                                            Try
                                                                Synch_AD_CI(.ADadnr, "002", oContact.PhoneNumbers(PhoneNumberKey.CarPhone))
                                                            Catch
                                                                Synch_AD_CI(.ADadnr, "002", "")
                                                            End Try
                                                            Try
                                                                Synch_AD_CI(.ADadnr, "003", oContact.EmailAddresses(EmailAddressKey.EmailAddress2).Address)
                                                            Catch
                                                                Synch_AD_CI(.ADadnr, "003", "")
                                                            End Try

                                                            Try
                                                                Synch_AD_CI(.ADadnr, "004", oContact.EmailAddresses(EmailAddressKey.EmailAddress3).Address)
                                                            Catch
                                                                Synch_AD_CI(.ADadnr, "004", "")
                                                            End Try

                                                            Try
                                                                Synch_AD_CI(.ADadnr, "006", oContact.PhoneNumbers(PhoneNumberKey.CompanyMainPhone))
                                                            Catch
                                                                Synch_AD_CI(.ADadnr, "006", "")
                                                            End Try
                                                            Try
                                                                ' TryGetProperty writes the note directly into
                                                                ' ADbemerkung through the ByRef argument.
                                                                oContact.TryGetProperty(FilterProp_Bemerkung, .ADbemerkung)
                                                            Catch
                                                                .ADbemerkung = ""
                                                            End Try

                                                            ' ADaeuser is put back after Update_ADRESSE, so the
                                                            ' object keeps the value it held beforehand. ADaeda
                                                            ' is then set from the contact and saved separately,
                                                            ' so both sides carry the same time on the next run.
                                                            Dim xAeuser As String = .ADaeuser
                                                            .Update_ADRESSE(xAdresse)
                                                            .ADaeuser = xAeuser
                                                            .ADaeda = oContact.LastModifiedTime

                                                            .Update_ADRESSE_aeda(xAdresse)

                                                            Synch_GRUPPE(xAdresse.ADadnr, nGruppe)

                                                        End With
                                                    End If
                                                End If

                                            End If
                                        End If
                                    Catch ex As Exception
                                        ' An error on one contact is only written to the console,
                                        ' and the loop moves on to the next contact on the page.
                                        Console.WriteLine("Fehler bei " & oContact.DisplayName & vbCrLf & ex.ToString)
                                    End Try
                                End With

                            Next

                            ' MoreAvailable false ends the loop. Otherwise the offset moves by the
                            ' page size, and the printed page number is offset / 50.
                            If Not oResponse.MoreAvailable Then
                                moreItems = False
                            Else
                                view.Offset += 50
                                Console.WriteLine("Page #{0}", view.Offset / 50)
                            End If

                        Catch ex As Exception
                            Console.WriteLine("Error: {0}", ex.Message)
                            moreItems = False
                        End Try

                    End While

                End If

            Catch ex As Exception
                ' strUser1Val still holds the number of the last contact touched, which identifies
                ' where the failure happened.
                Logfill("*** FEHLER *** User1Val = " & strUser1Val & " || " & ex.ToString)

            Finally
                ' Finally also runs after Exit Try and Exit Sub, so the shared connection is
                ' closed on every path out of the contact part. A failure while closing is logged
                ' and not rethrown.
                Try
                    If gCnn IsNot Nothing Then gCnn.Close()
                Catch exCnn As Exception
                    Logfill("FEHLER: Schliessen der Datenbank " & DB & ": " & exCnn.ToString)
                End Try

                oContacts = Nothing
                oContact = Nothing

                ' ExService is released only when a mailbox was given, since only then was it
                ' created in this method.
                If nMailbox <> "" Then
                    ExService = Nothing
                End If
                GC.Collect()
            End Try
        End If

        ' Campaign mail handling is enabled when the "KMP" entry of the "*PAR" parameter code has
        ' x1 = "J".
        Dim xPara As New GBO.Parameter

        xPara.Code_lesen("*PAR", "KMP")

        If xPara.x1 = "J" Then
            ' A non-blank nFilePath replaces the shared gFilePath before any mail is processed.
            If Len(Trim(nFilePath)) > 0 Then gFilePath = nFilePath
            Dim oPortale As New GBO.CODE_POSListe
            ' The active PORTALE code entries are loaded once and passed along with every message.
            oPortale.Load_CODE_POS_Liste("", "WHERE CTPcodename='PORTALE' and CTPloek <>'*'")

            Dim oKamps As New GBO.KAMPListe
            ' Only campaigns with KPinout = 'I' are considered. Each is then checked for its date
            ' range and mailbox.
            oKamps.Load_KAMP_Liste("", "WHERE KPinout='I'")
            For i = 1 To oKamps.Count_KAMP
                Dim oKamp As New GBO.KAMP

                oKamp = oKamps.Get_KAMP(i)
                Dim heute, vondat, bisdat As String
                ' Year-first dates with fixed-width parts compare correctly as strings. Example in
                ' one month: day 10 falls between 05 and 15, so the campaign is active, and both
                ' the start and end days count as inside.
                heute = Now.ToString("#yyyy/MM/dd#", DateTimeFormatInfo.InvariantInfo)
                vondat = oKamp.KPdatvon.ToString("#yyyy/MM/dd#", DateTimeFormatInfo.InvariantInfo)
                bisdat = oKamp.KPdatbis.ToString("#yyyy/MM/dd#", DateTimeFormatInfo.InvariantInfo)

                If heute >= vondat And heute <= bisdat And oKamp.KPmail <> "" Then
                    ' EWS Verbindungsaufbau
                    Try
                        ' This service uses the library's default version, not ExEWS, and replaces
                        ' any service object left from the contact part.
                        ExService = New ExchangeService()

                        Dim strKampUser, strKampName, strKampPass As String

                        ' KPmail uses the same "user|name|pass" layout as nMailbox. A value with
                        ' fewer parts throws, and the Catch then leaves the method, skipping the
                        ' remaining campaigns.
                        strKampUser = oKamp.KPmail.Split("|")(0)
                        strKampName = oKamp.KPmail.Split("|")(1)
                        strKampPass = oKamp.KPmail.Split("|")(2)

                        ServicePointManager.ServerCertificateValidationCallback = Function(sender, certificate, chain, errors) errors = SslPolicyErrors.None
                        ExService.UseDefaultCredentials = False
                        ExService.Credentials = New WebCredentials(strKampUser, strKampPass)
                        ExService.Url = New Uri(ExServer)
                        ' The campaign mailbox is addressed through impersonation. The
                        ' X-AnchorMailbox header names the same address so the request is routed
                        ' to that mailbox.
                        ExService.ImpersonatedUserId = New ImpersonatedUserId(ConnectingIdType.SmtpAddress, strKampUser)
                        ExService.HttpHeaders.Add("X-AnchorMailbox", strKampUser)

                        If xDebug = True Then
                            Logfill("Anmeldung an " & ExServer & " mit Mailbox " & strKampUser & " vorbereitet (EWS)")
                        End If

                    Catch ex As Exception
                        Logfill("*** FEHLER *** " & ex.ToString)
                        Console.WriteLine("Verarbeite_DB - ende")
                        Exit Sub
                    End Try

                    Try
                        Dim oFindResults As Microsoft.Exchange.WebServices.Data.FindItemsResults(Of Item)
                        Dim oEmailMessage As Microsoft.Exchange.WebServices.Data.EmailMessage

                        'start Inboxmessage----
                        oFindResults = ExService.FindItems(WellKnownFolderName.Inbox, New ItemView(100))

                        If oFindResults.TotalCount > 0 Then
                            Logfill(oFindResults.TotalCount & " neue Anfragen.")
                        End If

                        For Each oItem In oFindResults
                            ' Each item is cast to EmailMessage. An item of another type makes the
                            ' cast throw, which ends processing of this campaign's inbox through
                            ' the Catch below.
                            oEmailMessage = CType(oItem, Microsoft.Exchange.WebServices.Data.EmailMessage)
                            Anfrage_verarbeiten(oEmailMessage, oKamp, oPortale)
                        Next
                        'ende inboxmessage

                    Catch ex As Exception
                        Logfill("FEHLER bei Verarbeitung der Nachrichten." & vbCrLf & ex.ToString)
                        Logfill("")
                        Try
                            ' After a failure, ExMailbox and ExSession are cleared, and the loop
                            ' continues with the next campaign.
                            ExMailbox = Nothing
                            ExSession = Nothing
                        Catch
                        End Try
                    End Try
                    If xDebug = True Then Logfill("")
                End If

            Next i

        End If

        ' Printed only when the method runs to its end. The Exit Sub after a failed database
        ' connection or a failed campaign login leaves without it.
        Console.WriteLine("Verarbeite_DB - ende")

    End Sub

End Class
