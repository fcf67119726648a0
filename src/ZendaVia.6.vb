Imports System.IO
Imports System.ServiceProcess
Imports System.Configuration
Imports System.Globalization
Imports System.Net
Imports System.Net.Security
Imports System.Xml
Imports Microsoft.Exchange.WebServices.Data
Imports Microsoft.Identity.Client
Imports GCON
Imports GBO

Partial Public Class ZendaVia
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Runs one complete pass for one database. It gets an app-only OAuth token, connects to the
    ''' database and, when a mailbox is given, syncs local addresses with a mailbox contact folder
    ''' in one or both directions. It then reads the inbound campaign mailboxes and the
    ''' defect-report mailboxes. Because this is an Async Sub, the caller regains control at the
    ''' first Await that has not finished and cannot observe the outcome, so every failure is logged
    ''' here instead of being returned.
    ''' </summary>
    Private Async Sub Verarbeite_db_365(ByVal DB As String, ByVal nMailbox As String, ByVal Flr As String, ByVal nFilePath As String, ByVal nDokPath As String, ByVal nDirection As String, ByVal nGruppe As String)

        Console.WriteLine("Verarbeite_DB - start")

        ' Database.Connect fills the shared connection gCnn, which is checked below and closed in
        ' Finally. StoreRecord is replaced with a new SYSTORE for every stored image and for the
        ' archived message.
        Dim Database As New dbConnection
        Dim AddressList As New ADRESSEListe
        Dim StoreRecord As New SYSTORE

#Region "Standard Variablen Deklarationen - Update aus MS365"

        ' AddressNumberProperty links the two sides. The forward pass writes the local ADadnr onto
        ' each contact and searches by it. The reverse pass reads it to tell contacts that are
        ' already linked from new ones. Changing this definition would leave the numbers already
        ' stored on existing contacts unreadable, so every contact would look unlinked. The other
        ' three definitions carry the title, the second title and the remark.
        Dim AddressNumberProperty As ExtendedPropertyDefinition = New ExtendedPropertyDefinition(DefaultExtendedPropertySet.Address, &H804F, MapiPropertyType.String)
        Dim TitleProperty As ExtendedPropertyDefinition = New ExtendedPropertyDefinition(&H3A45, MapiPropertyType.String)
        Dim TitleBProperty As ExtendedPropertyDefinition = New ExtendedPropertyDefinition(&H3A05, MapiPropertyType.String)
        Dim RemarkProperty As ExtendedPropertyDefinition = New ExtendedPropertyDefinition(&H1000, MapiPropertyType.String)

        ' Both passes use this one property set, so the extended properties come back with
        ' FindItems results. Without them TryGetProperty below would find no link number and every
        ' contact would be treated as unlinked. Bodies are requested as text.
        Dim SyncPropertySet As New PropertySet(BasePropertySet.FirstClassProperties, RemarkProperty, AddressNumberProperty, TitleProperty, TitleBProperty)
        SyncPropertySet.RequestedBodyType = BodyType.Text

#End Region

        ' These are declared As Object, so the MSAL builder, the token request and its result are
        ' reached through late binding. AuthToken is also reused by both campaign sections, and a
        ' defect campaign with its own app registration replaces it.
        Dim ClientApp As Object
        Dim Scopes As Object
        Dim AuthResult As Object
        Dim AuthToken As Object

        Dim ContactFolder As Folder
        Dim CurrentContact As Contact
        ' UserOneValue holds the address number read from the current contact. It lives at method
        ' level, so the final Catch can log the last value seen. LoopIndex is shared by the
        ' contact-info loop and both campaign loops, none of which runs inside another.
        Dim UserOneValue As String
        Dim LoopIndex As Long

        Try

#Region "AzureActiveDirectory-App auslesen - Nutzt AAD-App-Registrierung um an einem EWS teilzunehmen"

            'Neues Bearerverfahren realisieren
            ClientApp = ConfidentialClientApplicationBuilder.Create(ConfigurationManager.AppSettings("appId")).WithClientSecret(ConfigurationManager.AppSettings("clientSecret")).WithTenantId(ConfigurationManager.AppSettings("tenantId")).Build()
            Scopes = {"https://outlook.office365.com/.default"}
            ' Client-credentials flow using appId, clientSecret and tenantId from the app settings
            ' and the ".default" scope of the Exchange Online resource. The token is requested
            ' once here and serves the contact sync and every inbound campaign. A failure jumps to
            ' the outer Catch, and nothing else in the method runs.
            AuthResult = ClientApp.AcquireTokenForClient(Scopes)

            AuthToken = Await AuthResult.ExecuteAsync()

#End Region

#Region "Connect to Pelvetor Database"

            ' A value such as "SRV|Data" splits into two parts: the first goes into gSQLserver and
            ' the second is opened with "S". Any other shape, with no pipe or with more than one,
            ' passes the whole string to Connect with "A".
            Dim DatabaseParts As String() = DB.Split("|")

            If DatabaseParts.Length = 2 Then
                gSQLserver = DatabaseParts(0)
                Database.Connect(DatabaseParts(1), "S")
            Else
                Database.Connect(DB, "A")
            End If

#End Region

            ' Whether to continue depends on the open state of gCnn rather than on a return value
            ' from Connect. The Return still passes through Finally, which closes the connection.
            If Not gCnn.State = ConnectionState.Open Then
                Logfill("FEHLER: Datenbank konnte nicht geöffnet werden: " & gCnn.Database)
                Return
            End If

#Region "Parameter für Bearbeitung festlegen"

            If xDebug = True Then Logfill(DB & "  |  " & Flr)

            If gWinUser = "" Then
                gWinUser = "*SERVICE"
            End If
            ' The code table and the parameter defaults are set up here, before the sync and
            ' campaign sections call LadeCodebezeichnung and Code_lesen.
            A_BO.InitCodetabelle("")
            Parameter.Standardwerte_initialisieren()

#End Region

            ' An empty nMailbox skips the whole contact sync, but the campaign and defect sections
            ' below still run.
            If nMailbox <> "" Then

#Region "Anmelden an Exchange-Server/365 API"

                Dim MailboxUser As String
                Dim MailboxName As String
                Dim MailboxKey As String

                Try
                    ExService = New Microsoft.Exchange.WebServices.Data.ExchangeService()

                    ' nMailbox needs at least three pipe-separated parts, otherwise the index
                    ' throws. The Catch below then logs the error and returns from the whole
                    ' method, so campaigns and defect reports are skipped too. Only the first
                    ' part, the SMTP address, is used for the connection.
                    MailboxUser = nMailbox.Split("|")(0)
                    MailboxName = nMailbox.Split("|")(1)
                    MailboxKey = nMailbox.Split("|")(2)

                    ' Sets a process-wide callback that accepts a server certificate only when
                    ' there are no SSL policy errors. It is assigned again before each campaign
                    ' mailbox login.
                    System.Net.ServicePointManager.ServerCertificateValidationCallback = Function(sender, certificate, chain, policyErrors) policyErrors = SslPolicyErrors.None
                    ExService.UseDefaultCredentials = False

                    ' Every request carries the bearer token from the app registration.
                    ' Impersonating MailboxUser makes it act on that mailbox, and the
                    ' X-AnchorMailbox header names the same address so the request is routed to
                    ' it. ExServer supplies the EWS endpoint URL.
                    ExService.Credentials = New Microsoft.Exchange.WebServices.Data.OAuthCredentials(AuthToken.AccessToken)

                    ExService.Url = New Uri(ExServer)
                    ExService.ImpersonatedUserId = New Microsoft.Exchange.WebServices.Data.ImpersonatedUserId(ConnectingIdType.SmtpAddress, MailboxUser)

                    ExService.HttpHeaders.Add("X-AnchorMailbox", MailboxUser)

                    If xDebug = True Then Logfill("Anmeldung an " & ExServer & " mit Mailbox " & MailboxUser & " vorbereitet (EWS)")

                Catch ex As Exception
                    Logfill("*** FEHLER *** " & ex.ToString)
                    Console.WriteLine("Verarbeite_DB - ende")
                    Return
                End Try

#End Region

                Console.WriteLine("Zielordner = " & Flr)

                Try
                    ' Binds the impersonated mailbox's default Contacts folder. The FindFolders
                    ' loop only prints the names of up to 100 top-level folders to the console. If
                    ' binding fails, ContactFolder stays Nothing and the lookup by name below
                    ' takes over.
                    ContactFolder = Microsoft.Exchange.WebServices.Data.Folder.Bind(ExService, WellKnownFolderName.Contacts)
                    Dim FolderResults As Object = ExService.FindFolders(WellKnownFolderName.MsgFolderRoot, New FolderView(100))
                    For Each CurrentFolder As Object In FolderResults
                        Console.WriteLine(String.Format("Folder: {0}", CurrentFolder.DisplayName))
                    Next
                Catch
                    Logfill("Kontakte (Default): Keine persönliche Mailbox gefunden")
                End Try

                ' The default folder is kept only when its display name equals Flr exactly.
                ' Otherwise FindContactFolderEWS(Flr) supplies the folder, and Nothing from it
                ' ends the sync with an error line.
                If ContactFolder Is Nothing Then
                    ContactFolder = FindContactFolderEWS(Flr)
                Else
                    If ContactFolder.DisplayName <> Flr Then
                        ContactFolder = FindContactFolderEWS(Flr)
                    End If
                End If

                If ContactFolder Is Nothing Then
                    Logfill("FEHLER: Kontaktordner »" & Flr & "« nicht gefunden")

                Else
                    Console.WriteLine("Kontaktordner = " & ContactFolder.DisplayName)
                    ' Only a folder of class "IPF.Contact" is synced. Any other class is logged
                    ' and the whole contact sync is skipped.
                    If ContactFolder.FolderClass <> "IPF.Contact" Then
                        Logfill("FEHLER: Ordner »" & Flr & "« ist kein Kontaktordner: " & ContactFolder.FolderClass)
                    Else

#Region "Synch Adresse -> Ordnerkontakt"

                        'Suchfilter erstellen
                        If FirstRun Then
                            ' On the first run every address is loaded, or every address with an
                            ' e-mail when xSelect is "MAIL". Later runs load only addresses whose
                            ' ADaeda is after LastRun. For any other xSelect value, xSQL keeps
                            ' whatever it held before.
                            If xSelect = "MAIL" Then
                                xSQL = "WHERE ADRESSE.ADemail <> ''"
                            End If
                            If xSelect = "ALL" Then
                                xSQL = "WHERE 1=1"
                            End If
                        Else
                            ' The date literal depends on gDBsql. For "S" it is a quoted string in
                            ' dd.MM.yyyy HH:mm:ss order; otherwise it is a #MM/dd/yyyy HH:mm:ss#
                            ' literal. The invariant culture keeps the separators fixed whatever
                            ' the service's locale is.
                            If gDBsql = "S" Then
                                If xSelect = "MAIL" Then
                                    xSQL = "WHERE ADRESSE.ADemail <> '' AND ADRESSE.ADaeda > '" & LastRun.ToString("dd.MM.yyyy HH:mm:ss", DateTimeFormatInfo.InvariantInfo) & "'"
                                End If
                                If xSelect = "ALL" Then
                                    xSQL = "WHERE ADRESSE.ADaeda > '" & LastRun.ToString("dd.MM.yyyy HH:mm:ss", DateTimeFormatInfo.InvariantInfo) & "'"
                                End If
                            Else
                                If xSelect = "MAIL" Then
                                    xSQL = "WHERE ADRESSE.ADemail <> '' AND ADRESSE.ADaeda > " & LastRun.ToString("#MM/dd/yyyy HH:mm:ss#", DateTimeFormatInfo.InvariantInfo)
                                End If
                                If xSelect = "ALL" Then
                                    xSQL = "WHERE ADRESSE.ADaeda > " & LastRun.ToString("#MM/dd/yyyy HH:mm:ss#", DateTimeFormatInfo.InvariantInfo)
                                End If
                            End If
                        End If

#Region "neue eigene Adresse erfassen / geänderte aus Eigenen von früher noch vorhandenen Einträgen aktualisieren und löschen / geänderte lokale Adressen holen"

                        'Loop durch alle Contacts und finden ob schon existiert

                        AddressList.Load_ADRESSE_Liste("", xSQL & " ORDER BY ADadnr", #1/1/1900#)

                        If xDebug = True Then Logfill("SQL=" & xSQL)

                        ' The count logged here is the number of addresses matched by the filter;
                        ' contacts skipped later as up to date are still counted.
                        Logfill("Synchronisieren " & AddressList.Count_ADRESSE & " Adressen")

                        Dim CurrentAddress As ADRESSE
                        Dim ContactFilter As SearchFilter
                        Dim PageView As ItemView
                        Dim FindResults As FindItemsResults(Of Item)

#Region " - Kontakte übertragen"

                        Console.WriteLine(AddressList.Count_ADRESSE & " Adressen werden verarbeitet")

                        ' Forward pass. Each loaded address, taken by 1-based index in ADadnr
                        ' order, is matched to at most one contact by its number. That contact is
                        ' then created, updated, hidden or deleted.
                        For AddressIndex As Long = 1 To AddressList.Count_ADRESSE
                            CurrentAddress = New ADRESSE
                            CurrentAddress = AddressList.Get_ADRESSE(AddressIndex)

                            ' The search compares the link property with ADadnr as text and uses a
                            ' page size of 1. If several contacts carry the same number, only the
                            ' first one returned is touched and the others are left as they are.
                            ContactFilter = New SearchFilter.IsEqualTo(AddressNumberProperty, CurrentAddress.ADadnr.ToString)
                            PageView = New ItemView(1)

                            PageView.PropertySet = SyncPropertySet

                            FindResults = ExService.FindItems(ContactFolder.Id, ContactFilter, PageView)

                            Dim SyncAction As String
                            ' No linked contact yet: a new one is built unless the address is
                            ' marked deleted with "*". A deleted address without a contact is
                            ' skipped, since there is nothing to remove. So "NEW" always implies
                            ' an address that is not deleted.
                            If FindResults.Items.Count() = 0 Then
#Region "Neuer Kontakt = 0"
                                If CurrentAddress.ADloek <> "*" Then
                                    SyncAction = "NEW"
                                    CurrentContact = New Contact(ExService)
                                    ' New contacts start as Normal. The reverse pass handles only
                                    ' Normal contacts, and the birthday rule below needs a
                                    ' sensitivity above Normal.
                                    CurrentContact.Sensitivity = Sensitivity.Normal
                                    CurrentContact.Culture = "de-DE"
                                Else
                                    Continue For
                                End If
#End Region

                            Else
#Region "Kontakt schon vorhanden"
                                SyncAction = "UPD"
                                CurrentContact = FindResults.Items(0)
#End Region

                            End If

                            ' ModifiedStamp stays Nothing when reading LastModifiedTime throws, as
                            ' it does for an unsaved new contact. Nothing compares as an empty
                            ' string, which sorts before any stamp, so a new contact always passes
                            ' the test below.
                            Dim ModifiedStamp As String
                            Try
                                ModifiedStamp = Format(CurrentContact.LastModifiedTime, "yyyy.MM.dd HH:mm:ss")
                            Catch

                            End Try

                            ' Both stamps use yyyy.MM.dd HH:mm:ss, so a plain string comparison
                            ' orders them by time. The address stamp is moved 2 seconds earlier as
                            ' slack. With ADaeda at 10:00:05 the stamp is 10:00:03: a contact
                            ' modified at 10:00:04 counts as current, while one modified at
                            ' 10:00:02 is overwritten.
                            Dim AddressStamp As String = Format(DateAdd(DateInterval.Second, -2, CurrentAddress.ADaeda), "yyyy.MM.dd HH:mm:ss")

                            Try
                                ' A contact without a link number is rewritten even when it is
                                ' newer than the address. A read error is treated the same way, as
                                ' an empty number.
                                CurrentContact.TryGetProperty(Of String)(AddressNumberProperty, UserOneValue)
                            Catch
                                UserOneValue = ""
                            End Try

                            ' The contact is rewritten when it is older than the address or not
                            ' yet linked. Or evaluates both sides, and either one is enough.
                            If (ModifiedStamp < AddressStamp Or UserOneValue = "") Then
#Region "Alle anderen sychronisieren"

                                If xDebug = True Then
                                    Logfill(CurrentAddress.ADsube & " | " & ModifiedStamp & " < " & AddressStamp & " | User1=" & UserOneValue)
                                End If

                                Dim AddressEntry As New Microsoft.Exchange.WebServices.Data.PhysicalAddressEntry

                                ' All three e-mail slots are emptied first, so addresses removed
                                ' locally disappear from the contact. Slot 1 is refilled below,
                                ' and slots 2 and 3 by the contact-info loop.
                                CurrentContact.EmailAddresses(EmailAddressKey.EmailAddress1) = Nothing
                                CurrentContact.EmailAddresses(EmailAddressKey.EmailAddress2) = Nothing
                                CurrentContact.EmailAddresses(EmailAddressKey.EmailAddress3) = Nothing

                                ' The link number is written before anything else, so a newly
                                ' created contact is found by the number search on the next run.
                                CurrentContact.SetExtendedProperty(AddressNumberProperty, CurrentAddress.ADadnr.ToString)

                                CurrentContact.Surname = Trim(CurrentAddress.ADznf1)
                                CurrentContact.GivenName = Trim(CurrentAddress.ADvnf2)

                                ' A title value of "0" means no title. Otherwise the text comes
                                ' from the TITEL code table, both for the extended property and as
                                ' a prefix of DisplayName, giving "Title Given Surname". Without a
                                ' title the property is removed and DisplayName is the trimmed
                                ' "Given Surname", so a missing given name leaves no leading
                                ' space.
                                If CurrentAddress.ADtitel <> "0" Then
                                    CurrentContact.SetExtendedProperty(TitleProperty, A_BO.LadeCodebezeichnung("TITEL", CurrentAddress.ADtitel, "A"))
                                    CurrentContact.DisplayName = A_BO.LadeCodebezeichnung("TITEL", CurrentAddress.ADtitel, "A") & " " & CurrentContact.GivenName & " " & CurrentContact.Surname
                                Else
                                    Try
                                        CurrentContact.RemoveExtendedProperty(TitleProperty)
                                    Catch
                                    End Try
                                    CurrentContact.DisplayName = Trim(CurrentContact.GivenName & " " & CurrentContact.Surname)
                                End If

                                ' The second title follows the same rule with the TITELB table,
                                ' but it only sets the extended property and does not change
                                ' DisplayName.
                                If CurrentAddress.ADtitelB <> "0" Then
                                    CurrentContact.SetExtendedProperty(TitleBProperty, A_BO.LadeCodebezeichnung("TITELB", CurrentAddress.ADtitelB, "A"))
                                Else
                                    Try
                                        CurrentContact.RemoveExtendedProperty(TitleBProperty)
                                    Catch
                                    End Try
                                End If

                                ' CompanyName becomes Nothing when _ADsube is blank, so a company
                                ' name removed locally is also removed from the contact.
                                CurrentContact.CompanyName = IIf(Len(Trim(CurrentAddress._ADsube)) > 0, CurrentAddress._ADsube, Nothing)

                                CurrentContact.FileAsMapping = FileAsMapping.SurnameCommaGivenName

                                ' An empty remark removes the property instead of storing an empty
                                ' value. Errors from the removal are ignored, as with the title
                                ' properties.
                                If Len(CurrentAddress.ADbemerkung) > 0 Then
                                    CurrentContact.SetExtendedProperty(RemarkProperty, CurrentAddress.ADbemerkung.ToString)
                                Else
                                    Try
                                        CurrentContact.RemoveExtendedProperty(RemarkProperty)
                                    Catch

                                    End Try
                                End If

                                ' The birthday is cleared on every sync and restored only when the
                                ' contact's sensitivity is above Normal and the date is after
                                ' 1900. A contact created in this pass is Normal, so it gets no
                                ' birthday here.
                                CurrentContact.Birthday = New System.Nullable(Of DateTime)()

                                If CurrentContact.Sensitivity > Sensitivity.Normal And CurrentAddress.ADgebdatum > #1/1/1900# Then
                                    CurrentContact.Birthday = CurrentAddress.ADgebdatum
                                End If

                                ' The primary e-mail gets a display text made of DisplayName
                                ' followed by the address in parentheses. The address itself is
                                ' stored as it is in the record.
                                If Len(CurrentAddress.ADemail) > 0 Then
                                    CurrentContact.EmailAddresses(EmailAddressKey.EmailAddress1) = New EmailAddress(CurrentContact.DisplayName & " (" & Trim(CurrentAddress.ADemail) & ")", CurrentAddress.ADemail)
                                End If

                                ' Postal addresses and phone numbers are written only when
                                ' InfoType is "ALL". Otherwise those parts of the contact stay as
                                ' they are, while names, e-mail and the rest are still updated.
                                If InfoType = "ALL" Then

                                    ' For any type other than "F", the AD* fields fill the home
                                    ' slot and the _AD* fields fill the business slot. For type
                                    ' "F", the AD* fields go into the business slot and the home
                                    ' slot is not touched.
                                    If CurrentAddress.ADadtype <> "F" Then

                                        AddressEntry = New Microsoft.Exchange.WebServices.Data.PhysicalAddressEntry

                                        ' On update the existing entry is taken from the contact,
                                        ' so its fields not written here keep their values. When
                                        ' the slot is empty the indexer throws, and the fresh
                                        ' entry created just before is used instead.
                                        If SyncAction = "UPD" Then
                                            Try
                                                AddressEntry = CurrentContact.PhysicalAddresses(PhysicalAddressKey.Home)
                                            Catch
                                            End Try
                                        End If
                                        AddressEntry.Street = IIf(Len(CurrentAddress.ADstrasse) > 0, CurrentAddress.ADstrasse, Nothing)
                                        ' Country code "A" produces no country. Any other code is
                                        ' translated through the LAND code table.
                                        AddressEntry.CountryOrRegion = IIf(CurrentAddress.ADland <> "A", A_BO.LadeCodebezeichnung("LAND", CurrentAddress.ADland, "A"), Nothing)
                                        AddressEntry.PostalCode = IIf(Len(CurrentAddress.ADplz) > 0, CurrentAddress.ADplz, Nothing)
                                        AddressEntry.City = IIf(Len(CurrentAddress.ADort) > 0, CurrentAddress.ADort, Nothing)
                                        ' Concatenating Nothing values yields an empty string. So
                                        ' when all four parts are empty, the slot is cleared
                                        ' instead of being saved as an empty entry.
                                        If (AddressEntry.Street & AddressEntry.CountryOrRegion & AddressEntry.PostalCode & AddressEntry.City).Length > 0 Then
                                            CurrentContact.PhysicalAddresses(PhysicalAddressKey.Home) = AddressEntry
                                        Else
                                            CurrentContact.PhysicalAddresses(PhysicalAddressKey.Home) = Nothing
                                        End If

                                        AddressEntry = New Microsoft.Exchange.WebServices.Data.PhysicalAddressEntry
                                        If SyncAction = "UPD" Then
                                            Try
                                                AddressEntry = CurrentContact.PhysicalAddresses(PhysicalAddressKey.Business)
                                            Catch
                                            End Try
                                        End If
                                        AddressEntry.Street = IIf(Len(CurrentAddress._ADstrasse) > 0, CurrentAddress._ADstrasse, Nothing)
                                        ' The business country is filled only when the business
                                        ' city is present as well.
                                        AddressEntry.CountryOrRegion = IIf(CurrentAddress._ADland <> "A" And (Len(CurrentAddress._ADort) > 0), A_BO.LadeCodebezeichnung("LAND", CurrentAddress._ADland, "A"), Nothing)
                                        AddressEntry.PostalCode = IIf(Len(CurrentAddress._ADplz) > 0, CurrentAddress._ADplz, Nothing)
                                        AddressEntry.City = IIf(Len(CurrentAddress._ADort) > 0, CurrentAddress._ADort, Nothing)
                                        If (AddressEntry.Street & AddressEntry.CountryOrRegion & AddressEntry.PostalCode & AddressEntry.City).Length > 0 Then
                                            CurrentContact.PhysicalAddresses(PhysicalAddressKey.Business) = AddressEntry
                                        Else
                                            CurrentContact.PhysicalAddresses(PhysicalAddressKey.Business) = Nothing
                                        End If
                                    Else
                                        AddressEntry = New Microsoft.Exchange.WebServices.Data.PhysicalAddressEntry
                                        If SyncAction = "UPD" Then
                                            Try
                                                AddressEntry = CurrentContact.PhysicalAddresses(PhysicalAddressKey.Business)
                                            Catch
                                            End Try
                                        End If
                                        AddressEntry.Street = IIf(Len(CurrentAddress.ADstrasse) > 0, CurrentAddress.ADstrasse, Nothing)
                                        AddressEntry.CountryOrRegion = IIf(CurrentAddress.ADland <> "A", A_BO.LadeCodebezeichnung("LAND", CurrentAddress.ADland, "A"), Nothing)
                                        AddressEntry.PostalCode = IIf(Len(CurrentAddress.ADplz) > 0, CurrentAddress.ADplz, Nothing)
                                        AddressEntry.City = IIf(Len(CurrentAddress.ADort) > 0, CurrentAddress.ADort, Nothing)
                                        If (AddressEntry.Street & AddressEntry.CountryOrRegion & AddressEntry.PostalCode & AddressEntry.City).Length > 0 Then
                                            CurrentContact.PhysicalAddresses(PhysicalAddressKey.Business) = AddressEntry
                                        Else
                                            CurrentContact.PhysicalAddresses(PhysicalAddressKey.Business) = Nothing
                                        End If
                                    End If
                                    ' Phone mapping: ADtelp goes to home phone, ADfaxp to home
                                    ' fax, ADmobil1 to home phone 2, ADtelf to business phone and
                                    ' ADfaxf to business fax. MobilePhone and BusinessPhone2 are
                                    ' cleared. The reverse pass reads the same slots back into the
                                    ' same fields.
                                    CurrentContact.PhoneNumbers(PhoneNumberKey.HomePhone) = IIf(Len(CurrentAddress.ADtelp) > 0, CurrentAddress.ADtelp, Nothing)
                                    CurrentContact.PhoneNumbers(PhoneNumberKey.HomeFax) = IIf(Len(CurrentAddress.ADfaxp) > 0, CurrentAddress.ADfaxp, Nothing)
                                    CurrentContact.PhoneNumbers(PhoneNumberKey.MobilePhone) = Nothing
                                    CurrentContact.PhoneNumbers(PhoneNumberKey.HomePhone2) = IIf(Len(CurrentAddress.ADmobil1) > 0, CurrentAddress.ADmobil1, Nothing)
                                    CurrentContact.PhoneNumbers(PhoneNumberKey.BusinessPhone) = IIf(Len(CurrentAddress.ADtelf) > 0, CurrentAddress.ADtelf, Nothing)
                                    CurrentContact.PhoneNumbers(PhoneNumberKey.BusinessFax) = IIf(Len(CurrentAddress.ADfaxf) > 0, CurrentAddress.ADfaxf, Nothing)
                                    CurrentContact.PhoneNumbers(PhoneNumberKey.BusinessPhone2) = Nothing

                                    ' MobilePhone, emptied above, is refilled from ADmobil2 only
                                    ' when it differs from _ADmobil2. When the two are equal, the
                                    ' slot stays empty.
                                    If CurrentAddress.ADmobil2 <> CurrentAddress._ADmobil2 Then
                                        CurrentContact.PhoneNumbers(PhoneNumberKey.MobilePhone) = IIf(Len(CurrentAddress.ADmobil2) > 0, CurrentAddress.ADmobil2, Nothing)
                                    End If

                                End If

                                '
                                ' Sync CI-Kontakt
                                '

                                Dim ContactInfoList As AD_CIListe
                                Dim ContactInfo As AD_CI

                                ContactInfoList = New AD_CIListe
                                ' Loads the contact-info rows of this address with ACIart above
                                ' '000'. Codes 003 and 004 always fill e-mail slots 2 and 3. Codes
                                ' 001, 002 and 006 fill the other-phone, car-phone and
                                ' company-main-phone slots, but only with InfoType "ALL". When
                                ' several rows share a code, the last one wins.
                                ContactInfoList.Load_AD_CI_Liste("", "WHERE ACIadnr = " & CurrentAddress.ADadnr & " AND ACIart > '000'")
                                If ContactInfoList.Count_AD_CI > 0 Then

                                    For LoopIndex = 1 To ContactInfoList.Count_AD_CI
                                        ContactInfo = New AD_CI
                                        ContactInfo = ContactInfoList.Get_AD_CI(LoopIndex)

                                        If ContactInfo.ACIart = "003" Then
                                            CurrentContact.EmailAddresses(EmailAddressKey.EmailAddress2) = IIf(Len(ContactInfo.ACIkontakt) > 0, New EmailAddress(CurrentContact.DisplayName & " (" & Trim(ContactInfo.ACIkontakt) & ")", ContactInfo.ACIkontakt), Nothing)
                                        End If

                                        If ContactInfo.ACIart = "004" Then
                                            CurrentContact.EmailAddresses(EmailAddressKey.EmailAddress3) = IIf(Len(ContactInfo.ACIkontakt) > 0, New EmailAddress(CurrentContact.DisplayName & " (" & Trim(ContactInfo.ACIkontakt) & ")", ContactInfo.ACIkontakt), Nothing)
                                        End If

                                        If InfoType = "ALL" Then

                                            '001 Telefon Geschäft
                                            If ContactInfo.ACIart = "001" Then
                                                CurrentContact.PhoneNumbers(PhoneNumberKey.OtherTelephone) = IIf(Len(ContactInfo.ACIkontakt) > 0, ContactInfo.ACIkontakt, Nothing)
                                            End If
                                            '002 Fax Geschäft
                                            If ContactInfo.ACIart = "002" Then
                                                CurrentContact.PhoneNumbers(PhoneNumberKey.CarPhone) = IIf(Len(ContactInfo.ACIkontakt) > 0, ContactInfo.ACIkontakt, Nothing)
                                            End If
                                            '006 Webseite
                                            If ContactInfo.ACIart = "006" Then
                                                CurrentContact.PhoneNumbers(PhoneNumberKey.CompanyMainPhone) = IIf(Len(ContactInfo.ACIkontakt) > 0, ContactInfo.ACIkontakt, Nothing)
                                            End If

                                        End If

                                    Next

                                End If

#Region "Kontakt in KONTAKTE-Ordner speichern/updaten/löschen"

                                ' A live address is written back. "NEW" saves into ContactFolder,
                                ' and "UPD" overwrites the server copy whatever changed there.
                                ' Load then refreshes the contact from the server. An error is
                                ' logged and the loop moves on to the next address.
                                If CurrentAddress.ADloek <> "*" Then
                                    If FirstRun = False Then Logfill("O chg - " & CurrentContact.DisplayName & " (" & CurrentAddress.ADadnr & ")")
                                    Try
                                        If SyncAction = "NEW" Then CurrentContact.Save(ContactFolder.Id)

                                        If SyncAction = "UPD" Then CurrentContact.Update(ConflictResolutionMode.AlwaysOverwrite)
                                        CurrentContact.Load()
                                    Catch ex As Exception
                                        Logfill("O chg - Fehler: " & ex.Message)
                                    End Try

                                Else

                                    ' A deleted address reaches this branch only with "UPD",
                                    ' because "NEW" excludes deleted addresses. In one-way mode
                                    ' the contact is moved to Deleted Items. In two-way mode it is
                                    ' kept but set to Personal, which the reverse pass ignores, so
                                    ' it is not recreated locally. Its LastModifiedTime is then
                                    ' stored as ADaeda.
                                    If nDirection <> "Both" Then
                                        Logfill("O del - " & CurrentContact.DisplayName & " (" & CurrentAddress.ADadnr & ")")
                                        Try
                                            CurrentContact.Delete(DeleteMode.MoveToDeletedItems)
                                        Catch ex As Exception
                                            Logfill("O del - Fehler: " & ex.Message)
                                        End Try
                                    Else

                                        If FirstRun = False Then Logfill("O (*) - " & CurrentContact.DisplayName & " (" & CurrentAddress.ADadnr & ")")
                                        Try
                                            CurrentContact.Sensitivity = Sensitivity.Personal
                                            If SyncAction = "NEW" Then CurrentContact.Save(ContactFolder.Id)
                                            If SyncAction = "UPD" Then CurrentContact.Update(ConflictResolutionMode.AlwaysOverwrite)
                                            CurrentAddress.ADaeda = CurrentContact.LastModifiedTime
                                            CurrentAddress.Update_ADRESSE_aeda(CurrentAddress)
                                        Catch ex As Exception
                                            Logfill("O (*) - Fehler: " & ex.Message)
                                        End Try
                                    End If
                                End If
#End Region

#End Region

                            Else
                                ' A contact that is newer and already linked is left alone; the
                                ' reason is logged only in debug mode.
                                If xDebug = True Then
                                    Logfill(CurrentAddress.ADsube & " | " & ModifiedStamp & " < " & AddressStamp & " | User1=" & UserOneValue & " nicht verarbeitet")
                                End If

                            End If

                        Next

#End Region

#Region "EWS-Einträge übertragen"

                        ' The reverse pass runs only for direction "Both". It comes after the
                        ' forward pass, so contacts written there already carry their link
                        ' numbers.
                        If nDirection = "Both" Then

#Region "Kontakte durchlaufen zwecks Anlage/Update/Delete neuer Adressen"

                            Dim PageOffset As Int32 = 0
                            Dim HasMorePages As Boolean = True
                            Dim PageResults As FindItemsResults(Of Item)
                            Dim ExistingAddress As ADRESSE
                            Dim MatchedAddress As ADRESSE

                            Console.WriteLine("oContacts.Items.Count = " & ContactFolder.TotalCount)

                            ' Pages of 50 items, starting at offset 0, using the same property set
                            ' as the forward pass so the link number is loaded.
                            PageView = New ItemView(50, PageOffset) '50 Elemente je Page
                            PageView.PropertySet = SyncPropertySet

                            Do While HasMorePages

                                Try
                                    PageResults = ExService.FindItems(ContactFolder.Id, PageView)

                                    For Each CurrentItem As Item In PageResults.Items
                                        ' Items that are not contacts, such as distribution lists,
                                        ' are skipped.
                                        If Not TypeOf CurrentItem Is Contact Then Continue For
                                        CurrentContact = CurrentItem

                                        Try
                                            CurrentContact.TryGetProperty(Of String)(AddressNumberProperty, UserOneValue)
                                        Catch
                                            UserOneValue = ""
                                        End Try

                                        With CurrentContact
                                            Try
                                                ' Only contacts with Normal sensitivity and a
                                                ' non-empty DisplayName flow back. Personal
                                                ' contacts, including those hidden for deleted
                                                ' addresses, are never copied to the database.
                                                If .Sensitivity = Sensitivity.Normal And .DisplayName <> "" Then

                                                    'Gruppenmitgliedschaft in PELVETOR übertragen
                                                    If Len(UserOneValue) = 0 Then
#Region "Kontakt ist in Pelvetor noch nicht vorhanden - hinzufügen"

                                                        ' For an unlinked contact, Synch_ADRESSE_EWS returns
                                                        ' the local address number as text, or an empty
                                                        ' value when none results. That number is written
                                                        ' onto the contact, the contact is saved and
                                                        ' reloaded to get its new LastModifiedTime, and this
                                                        ' time becomes ADaeda. Both sides then match and the
                                                        ' next forward pass skips the contact. Synch_GRUPPE
                                                        ' then applies nGruppe.
                                                        UserOneValue = Synch_ADRESSE_EWS(CurrentContact)

                                                        Logfill("C add - " & .Subject & " | " & .GivenName & " " & .Surname & " (" & UserOneValue & ")")

                                                        If Len(UserOneValue) > 0 Then
                                                            .SetExtendedProperty(AddressNumberProperty, UserOneValue)
                                                            .Update(ConflictResolutionMode.AlwaysOverwrite)
                                                            .Load()
                                                            ExistingAddress = New ADRESSE
                                                            ExistingAddress = ADRESSE.Read_ADRESSE(UserOneValue, False)
                                                            If Not ExistingAddress Is Nothing Then
                                                                ExistingAddress.ADaeda = .LastModifiedTime
                                                                ExistingAddress.Update_ADRESSE_aeda(ExistingAddress)
                                                                Synch_GRUPPE(UserOneValue, nGruppe)
                                                            End If
                                                        End If

#End Region

                                                    Else
#Region "Kontakt ist in Pelvetor schon vorhanden - gleiche Kontakte abgleichen"

                                                        MatchedAddress = New ADRESSE
                                                        MatchedAddress = ADRESSE.Read_ADRESSE(UserOneValue, False)
                                                        ' The link number points at no local address, so the
                                                        ' contact is logged as "C erg" and handled like a
                                                        ' new one. Its link number is replaced by whatever
                                                        ' Synch_ADRESSE_EWS returns.
                                                        If MatchedAddress Is Nothing Then
                                                            Logfill("C erg - " & .Subject & " | " & .GivenName & " " & .Surname & " (" & UserOneValue & ") " & .Id.ToString)
                                                            UserOneValue = ""
                                                            UserOneValue = Synch_ADRESSE_EWS(CurrentContact)
                                                            If Len(UserOneValue) > 0 Then
                                                                .SetExtendedProperty(AddressNumberProperty, UserOneValue)
                                                                .Update(ConflictResolutionMode.AlwaysOverwrite)
                                                                .Load()
                                                                MatchedAddress = New ADRESSE
                                                                MatchedAddress = ADRESSE.Read_ADRESSE(UserOneValue, False)
                                                                If Not MatchedAddress Is Nothing Then
                                                                    MatchedAddress.ADaeda = .LastModifiedTime
                                                                    MatchedAddress.Update_ADRESSE_aeda(MatchedAddress)
                                                                    Synch_GRUPPE(MatchedAddress.ADadnr, nGruppe)
                                                                End If
                                                            End If
                                                        Else
                                                            ' Both stamps use the same format, so string order
                                                            ' matches time order. ADaeda is set to the contact's
                                                            ' time after every write, so a contact unchanged
                                                            ' since then compares equal and is skipped.
                                                            If Format(.LastModifiedTime, "yyyy.MM.dd HH:mm:ss") > MatchedAddress.ADaeda.ToString("yyyy.MM.dd HH:mm:ss") Then
                                                                Logfill("C chg - " & .Subject & " | " & .GivenName & " " & .Surname & " (" & MatchedAddress.ADadnr & ") - " & Format(.LastModifiedTime, "yyyy.MM.dd HH:mm:ss") & " > " & MatchedAddress.ADaeda.ToString("yyyy.MM.dd HH:mm:ss") & " | " & .Id.ToString)

                                                                MatchedAddress.ADznf1 = CheckDBNull(.Surname, enumObjectType.StrType)
                                                                MatchedAddress.ADvnf2 = CheckDBNull(.GivenName, enumObjectType.StrType)

                                                                Try
                                                                    If .Birthday = #1/1/4501# And .Sensitivity > Sensitivity.Normal Then MatchedAddress.ADgebdatum = .Birthday
                                                                Catch
                                                                    MatchedAddress.ADgebdatum = Nothing
                                                                End Try

                                                                ' Each field is read in its own Try. An empty slot
                                                                ' makes the indexer throw and the local field is set
                                                                ' to "", so a value cleared in the mailbox is
                                                                ' cleared locally too.
                                                                Try
                                                                    MatchedAddress.ADemail = IIf(.EmailAddresses(EmailAddressKey.EmailAddress1) Is Nothing, "", CheckDBNull(.EmailAddresses(EmailAddressKey.EmailAddress1).Address, enumObjectType.StrType))
                                                                Catch
                                                                    MatchedAddress.ADemail = ""
                                                                End Try

                                                                Try
                                                                    MatchedAddress.ADtelp = .PhoneNumbers(PhoneNumberKey.HomePhone)
                                                                Catch
                                                                    MatchedAddress.ADtelp = ""
                                                                End Try
                                                                Try
                                                                    MatchedAddress.ADmobil1 = .PhoneNumbers(PhoneNumberKey.HomePhone2)
                                                                Catch
                                                                    MatchedAddress.ADmobil1 = ""
                                                                End Try
                                                                Try
                                                                    MatchedAddress.ADfaxp = .PhoneNumbers(PhoneNumberKey.HomeFax)
                                                                Catch
                                                                    MatchedAddress.ADfaxp = ""
                                                                End Try
                                                                Try
                                                                    MatchedAddress.ADtelf = .PhoneNumbers(PhoneNumberKey.BusinessPhone)
                                                                Catch
                                                                    MatchedAddress.ADtelf = ""
                                                                End Try
                                                                Try
                                                                    MatchedAddress.ADmobil2 = .PhoneNumbers(PhoneNumberKey.MobilePhone)
                                                                Catch
                                                                    MatchedAddress.ADmobil2 = ""
                                                                End Try
                                                                Try
                                                                    MatchedAddress.ADfaxf = .PhoneNumbers(PhoneNumberKey.BusinessFax)
                                                                Catch
                                                                    MatchedAddress.ADfaxf = ""
                                                                End Try
                                                                ' The contact-info codes mirror the forward pass:
                                                                ' 001, 002 and 006 come from the phone slots, and
                                                                ' 003 and 004 from e-mail slots 2 and 3. A missing
                                                                ' slot passes "" to Synch_AD_CI.
                                                                Try
                                                                    'Sync AD_CI
                                                                    Synch_AD_CI(MatchedAddress.ADadnr, "001", .PhoneNumbers(PhoneNumberKey.OtherTelephone))
                                                                Catch
                                                                    Synch_AD_CI(MatchedAddress.ADadnr, "001", "")
                                                                End Try
                                                                Try
                                                                    'Sync AD_CI
                                                                    Synch_AD_CI(MatchedAddress.ADadnr, "002", .PhoneNumbers(PhoneNumberKey.CarPhone))
                                                                Catch
                                                                    Synch_AD_CI(MatchedAddress.ADadnr, "002", "")
                                                                End Try
                                                                Try
                                                                    'Sync AD_CI
                                                                    Synch_AD_CI(MatchedAddress.ADadnr, "003", .EmailAddresses(EmailAddressKey.EmailAddress2).Address)
                                                                Catch
                                                                    Synch_AD_CI(MatchedAddress.ADadnr, "003", "")
                                                                End Try
                                                                Try
                                                                    'Sync AD_CI
                                                                    Synch_AD_CI(MatchedAddress.ADadnr, "004", .EmailAddresses(EmailAddressKey.EmailAddress3).Address)
                                                                Catch
                                                                    Synch_AD_CI(MatchedAddress.ADadnr, "004", "")
                                                                End Try

                                                                '006 Webseite
                                                                Try
                                                                    Synch_AD_CI(MatchedAddress.ADadnr, "006", .PhoneNumbers(PhoneNumberKey.CompanyMainPhone))
                                                                Catch
                                                                    Synch_AD_CI(MatchedAddress.ADadnr, "006", "")
                                                                End Try

                                                                Try
                                                                    ' The remark is read directly into ADbemerkung. A
                                                                    ' read error sets it to "".
                                                                    CurrentContact.TryGetProperty(Of String)(RemarkProperty, MatchedAddress.ADbemerkung)
                                                                Catch
                                                                    MatchedAddress.ADbemerkung = ""
                                                                End Try

                                                                ' ADaeuser is saved before Update_ADRESSE and put
                                                                ' back afterwards. Then ADaeda is set to the
                                                                ' contact's LastModifiedTime and written with
                                                                ' Update_ADRESSE_aeda. Both stamps then match, and
                                                                ' the forward pass, with its 2-second slack, leaves
                                                                ' this contact alone.
                                                                Dim SavedUser As String = MatchedAddress.ADaeuser
                                                                MatchedAddress.Update_ADRESSE(MatchedAddress)
                                                                MatchedAddress.ADaeuser = SavedUser
                                                                MatchedAddress.ADaeda = .LastModifiedTime
                                                                MatchedAddress.Update_ADRESSE_aeda(MatchedAddress)

                                                                Synch_GRUPPE(MatchedAddress.ADadnr, nGruppe)

                                                            End If
                                                        End If

#End Region

                                                    End If

                                                End If
                                            Catch ex As Exception
                                                ' Errors for a single contact only go to the
                                                ' console. The page loop continues with the next
                                                ' item.
                                                Console.WriteLine("Fehler bei " & CurrentContact.DisplayName & vbCrLf & ex.ToString)
                                            End Try
                                        End With

                                    Next

                                    ' When MoreAvailable is false, paging stops. Otherwise the
                                    ' offset moves on by 50, so pages start at 0, 50, 100 and so
                                    ' on.
                                    If PageResults.MoreAvailable = False Then
                                        HasMorePages = False
                                    Else
                                        PageView.Offset = PageView.Offset + 50 ' Next page starts
                                        Console.WriteLine("Page #{0}", PageView.Offset / 50)
                                    End If

                                Catch ex As Exception
#Region "EWS-Suchfehler"

                                    ' Any exception that reaches here, whether from FindItems or
                                    ' from the paging code itself, ends the reverse pass. The
                                    ' contacts on the remaining pages are not processed in this
                                    ' run.
                                    Console.WriteLine("Error: {0}", ex.Message)
                                    HasMorePages = False
#End Region
                                End Try

                            Loop

#End Region

                        End If

#End Region

#End Region

#End Region

                    End If

                End If
            End If

#Region "Verarbeiten der Kampagnen"

            Dim KampParameter As New Parameter
            ' The campaign section runs whether or not a mailbox was synced, and only when the KMP
            ' parameter's x1 is "J".
            KampParameter.Code_lesen("*PAR", "KMP")

            If KampParameter.x1 = "J" Then

                ' A non-blank nFilePath replaces the global gFilePath, and the new value stays in
                ' effect for everything that follows.
                If Len(Trim(nFilePath)) > 0 Then
                    gFilePath = nFilePath
                End If

                Dim PortalCodes As New CODE_POSListe
                ' The active PORTALE codes are loaded once and passed to Anfrage_verarbeiten for
                ' every inbound campaign.
                PortalCodes.Load_CODE_POS_Liste("", "WHERE CTPcodename='PORTALE' and CTPloek <>'*'")

                Dim InboundCampaigns As New KAMPListe
                InboundCampaigns.Load_KAMP_Liste("", "WHERE KPinout='I'")
                For LoopIndex = 1 To InboundCampaigns.Count_KAMP

                    Dim InboundCampaign As New KAMP
                    InboundCampaign = InboundCampaigns.Get_KAMP(LoopIndex)

                    Dim TodayText, StartText, EndText As String

                    ' The date window is checked on strings in #yyyy/MM/dd# form. Every part has
                    ' fixed width and zero padding, so string order equals date order. Both bounds
                    ' are inclusive and the time of day is ignored. A campaign also needs a
                    ' non-empty KPmail.
                    TodayText = Now.ToString("#yyyy/MM/dd#", DateTimeFormatInfo.InvariantInfo)
                    StartText = InboundCampaign.KPdatvon.ToString("#yyyy/MM/dd#", DateTimeFormatInfo.InvariantInfo)
                    EndText = InboundCampaign.KPdatbis.ToString("#yyyy/MM/dd#", DateTimeFormatInfo.InvariantInfo)

                    If TodayText >= StartText And TodayText <= EndText And InboundCampaign.KPmail <> "" Then

                        Dim InboundUser As String
                        Dim InboundName As String
                        Dim InboundKey As String

                        Try
#Region "Anmelden an Exchange-Server API"
                            ExService = New Microsoft.Exchange.WebServices.Data.ExchangeService()
                            ' The login works like the contact mailbox login, but uses the
                            ' campaign's KPmail and reuses the token acquired at the start. KPmail
                            ' needs three pipe-separated parts. Any failure returns from the whole
                            ' method, skipping the remaining campaigns and the defect section.
                            InboundUser = InboundCampaign.KPmail.Split("|")(0)
                            InboundName = InboundCampaign.KPmail.Split("|")(1)
                            InboundKey = InboundCampaign.KPmail.Split("|")(2)

                            System.Net.ServicePointManager.ServerCertificateValidationCallback = Function(sender, certificate, chain, policyErrors) policyErrors = SslPolicyErrors.None
                            ExService.UseDefaultCredentials = False

                            ExService.Credentials = New Microsoft.Exchange.WebServices.Data.OAuthCredentials(AuthToken.AccessToken)

                            ExService.Url = New Uri(ExServer)
                            ExService.ImpersonatedUserId = New Microsoft.Exchange.WebServices.Data.ImpersonatedUserId(ConnectingIdType.SmtpAddress, InboundUser)

                            ExService.HttpHeaders.Add("X-AnchorMailbox", InboundUser)

                            If xDebug = True Then Logfill("Anmeldung an " & ExServer & " mit Mailbox " & InboundUser & " vorbereitet (EWS)")
#End Region
                        Catch ex As Exception
                            Logfill("*** FEHLER *** " & ex.ToString)
                            Console.WriteLine("Verarbeite_DB - ende")
                            Return
                        End Try

                        Try
                            Dim InboundResults As FindItemsResults(Of Item)

                            ' Takes the first 100 inbox items, read or unread, and hands each one
                            ' to Anfrage_verarbeiten together with the campaign and the portal
                            ' codes.
                            InboundResults = ExService.FindItems(WellKnownFolderName.Inbox, New ItemView(100))

                            If InboundResults.TotalCount > 0 Then
                                Logfill(InboundResults.TotalCount & " neue Anfragen.")
                            End If

                            'Portal-Anfragen verarbeiten
                            For Each InboundMessage As EmailMessage In InboundResults
                                Anfrage_verarbeiten(InboundMessage, InboundCampaign, PortalCodes)
                            Next

                        Catch ex As Exception
                            Logfill("FEHLER bei Verarbeitung der Nachrichten." & vbCrLf & ex.ToString)
                            Logfill("")

                            ' After a failure the shared ExMailbox and ExSession are cleared, and
                            ' the loop continues with the next campaign.
                            Try
                                ExMailbox = Nothing
                                ExSession = Nothing
                            Catch

                            End Try

                        End Try

                        If xDebug = True Then Logfill("")

                    End If

                Next

            End If

#End Region

#Region "Verarbeiten der Mängelmeldungen"

            Dim DefectParameter As New Parameter
            DefectParameter.Code_lesen("*PAR", "MNG")

            ' The defect section is enabled when the MNG parameter's z1 is above 0. A value of 2
            ' also lets unknown contacts from a report be created as new addresses.
            If DefectParameter.z1 > 0 Then

                If Len(Trim(nFilePath)) > 0 Then
                    gFilePath = nFilePath
                End If

                Dim DefectCampaigns As New KAMPListe

                DefectCampaigns.Load_KAMP_Liste("", "WHERE KPinout='M'")
                For LoopIndex = 1 To DefectCampaigns.Count_KAMP

                    Dim DefectCampaign As New KAMP
                    DefectCampaign = DefectCampaigns.Get_KAMP(LoopIndex)

                    Dim DefectToday, DefectStart, DefectEnd As String

                    DefectToday = Now.ToString("#yyyy/MM/dd#", DateTimeFormatInfo.InvariantInfo)
                    DefectStart = DefectCampaign.KPdatvon.ToString("#yyyy/MM/dd#", DateTimeFormatInfo.InvariantInfo)
                    DefectEnd = DefectCampaign.KPdatbis.ToString("#yyyy/MM/dd#", DateTimeFormatInfo.InvariantInfo)

                    If DefectToday >= DefectStart And DefectToday <= DefectEnd And DefectCampaign.KPmail <> "" Then

                        Dim DefectAuthResult As Object
                        Dim DefectUser As String
                        Dim DefectName As String
                        Dim DefectKey As String

                        Try
#Region "Anmelden an Exchange-Server API"
                            ' A campaign with its own app registration replaces ClientApp and
                            ' AuthToken with its own token. Because AuthToken is shared, later
                            ' campaigns without KPappid use the most recent token rather than the
                            ' first one.
                            If DefectCampaign.KPappid <> "" Then

                                'Anmeldungsvariablen aus Hauptvariablen überschreiben je App
                                'Diese App enthält die nötigen Berechtigungen
                                ClientApp = ConfidentialClientApplicationBuilder.Create(DefectCampaign.KPappid).WithClientSecret(DefectCampaign.KPclient).WithTenantId(DefectCampaign.KPtenant).Build()
                                Scopes = {"https://outlook.office365.com/.default"}
                                DefectAuthResult = ClientApp.AcquireTokenForClient(Scopes)

                                AuthToken = Await DefectAuthResult.ExecuteAsync()

                            End If

                            ExService = New Microsoft.Exchange.WebServices.Data.ExchangeService()
                            DefectUser = DefectCampaign.KPmail.Split("|")(0)
                            DefectName = DefectCampaign.KPmail.Split("|")(1)
                            DefectKey = DefectCampaign.KPmail.Split("|")(2)

                            System.Net.ServicePointManager.ServerCertificateValidationCallback = Function(sender, certificate, chain, policyErrors) policyErrors = SslPolicyErrors.None
                            ExService.UseDefaultCredentials = False

                            ExService.Credentials = New Microsoft.Exchange.WebServices.Data.OAuthCredentials(AuthToken.AccessToken)

                            ExService.Url = New Uri(ExServer)
                            ExService.ImpersonatedUserId = New Microsoft.Exchange.WebServices.Data.ImpersonatedUserId(ConnectingIdType.SmtpAddress, DefectUser)

                            ExService.HttpHeaders.Add("X-AnchorMailbox", DefectUser)

                            If xDebug = True Then Logfill("Anmeldung an " & ExServer & " mit Mailbox " & DefectUser & " vorbereitet (EWS)")
#End Region
                        Catch ex As Exception
                            Logfill("*** FEHLER *** " & ex.ToString)
                            Console.WriteLine("Verarbeite_DB - ende")
                            Return
                        End Try

                        Try
                            Dim DefectFilter As SearchFilter
                            Dim DefectResults As FindItemsResults(Of Item)

#Region "E-Mail zum Einlesen holen"

                            ' Looks for inbox messages whose subject contains "Mangel erfasst", at
                            ' most 100 per campaign and run.
                            DefectFilter = New SearchFilter.ContainsSubstring(ItemSchema.Subject, "Mangel erfasst")

                            DefectResults = ExService.FindItems(WellKnownFolderName.Inbox, DefectFilter, New ItemView(100))

                            If DefectResults.TotalCount > 0 Then
                                Logfill(DefectResults.TotalCount & " neue Mängelmeldungen für " & DefectCampaign.KPmail.Split("|")(0))
                            End If

                            For Each DefectMessage As EmailMessage In DefectResults

                                Dim ProjectNumber As Long = 0
                                Dim UnitNumber As String = ""
                                Dim AddressNumber As Long = 0
                                Dim ReporterEmail As String = ""
                                Dim ContactEmail As String = ""

                                ' The message is bound again to load its MIME content and
                                ' attachments, which FindItems does not return. The full MIME is
                                ' written to one fixed temp file, which each message overwrites
                                ' and which is deleted after the archive copy.
                                Dim MessageProperties = New PropertySet(ItemSchema.MimeContent, ItemSchema.TextBody, ItemSchema.Body, EmailMessageSchema.From, EmailMessageSchema.ToRecipients, EmailMessageSchema.CcRecipients, ItemSchema.Attachments)
                                Dim BoundMessage = EmailMessage.Bind(ExService, DefectMessage.Id, MessageProperties)
                                Dim SavedMessagePath As String = gTempPath & "\" & "maengelmeldung.eml"

                                Using MessageStream As FileStream = New FileStream(SavedMessagePath, FileMode.Create, FileAccess.Write)
                                    MessageStream.Write(BoundMessage.MimeContent.Content, 0, BoundMessage.MimeContent.Content.Length)
                                End Using

                                Dim DefectRecord As New MAENGEL
                                Dim Project As New PROJEKT
                                Dim Unit As New TOPS

                                ' The report is the first file attachment whose content type
                                ' contains "xml". The Exit For at the end of this block stops
                                ' after it. The attachment is saved into the temp folder before it
                                ' is parsed.
                                For Each CurrentAttachment As Attachment In BoundMessage.Attachments

                                    If TypeOf CurrentAttachment Is FileAttachment AndAlso CurrentAttachment.ContentType.Contains("xml") Then

                                        Dim XmlAttachment = TryCast(CurrentAttachment, FileAttachment)
                                        Dim XmlFilePath As String = TempAttachmentPath(XmlAttachment.Name)
                                        XmlAttachment.Load(XmlFilePath)

                                        Dim DefectXml As New XmlDocument()
                                        ' Setting XmlResolver to Nothing stops the load from
                                        ' fetching any external resources referenced by the
                                        ' document.
                                        DefectXml.XmlResolver = Nothing
                                        DefectXml.Load(XmlFilePath)

                                        ' The root "mangel" with its children projektnummer,
                                        ' einheitennummer and adressnummer is required. A missing
                                        ' element or a non-numeric value throws to the
                                        ' campaign-level handler, which ends processing of the
                                        ' remaining messages for this campaign.
                                        ProjectNumber = DefectXml("mangel")("projektnummer").InnerText
                                        UnitNumber = DefectXml("mangel")("einheitennummer").InnerText
                                        AddressNumber = CLng(DefectXml("mangel")("adressnummer").InnerText)
                                        Try
                                            ' The reporter's e-mail is optional. A missing or
                                            ' invalid value leaves it empty, and then no
                                            ' confirmation goes to the reporter.
                                            ReporterEmail = DefectXml("mangel")("email").InnerText
                                            If Not IsValidEmail(ReporterEmail) Then ReporterEmail = ""
                                        Catch

                                        End Try

                                        ' Project and unit are read with the numbers from the XML.
                                        ' Their values fill the responsible user, the floor, the
                                        ' reporter name and the second owner below.
                                        Project = Project.Read_PROJEKT(ProjectNumber)

                                        Unit = Unit.Read_TOPS(ProjectNumber, UnitNumber, "J")

#Region "Lesen der Mängelmeldung"

                                        With DefectRecord

                                            ' Gets a new record id and sets fixed values for the
                                            ' status fields. The reported date is the short date
                                            ' of DateTimeSent, and the reporter name is the first
                                            ' 50 characters of the unit's _ADsube1. MNGadnrEH and
                                            ' MNGadnrERL both start as the owner's address number;
                                            ' ERL is replaced later when a contact is matched.
                                            .MNGid = A_BO.GetNewRecordID("MNG")
                                            .MNGprojektnr = ProjectNumber
                                            .MNGarchiviert = "001"
                                            .MNGgemeldet_am = DefectMessage.DateTimeSent.ToShortDateString
                                            .MNGgemeldet_von = Left(Unit._ADsube1, 50)
                                            .MNGprojektnr = ProjectNumber
                                            .MNGeinheitennr = UnitNumber
                                            .MNGgeschoss = Unit.TOPgeschoss
                                            .MNGadnrEH = AddressNumber
                                            .MNGadnrERL = AddressNumber
                                            .MNGadnr2EH = Unit._KVKadnr2
                                            .MNGzustaendig = Project.PJuserMNG
                                            .MNGzustbereich = "0"
                                            .MNGarbeiten = "0"
                                            .MNGkdbrief = 0
                                            .MNGgutachten = 0
                                            .MNGschaden = 0
                                            .MNGerledigt = 0
                                            ' Each optional element gets a default when it is
                                            ' missing, because the indexer throws. The If that
                                            ' follows applies the same default when the element is
                                            ' present but empty. Only the description uses two
                                            ' different fallback texts for these two cases.
                                            Try
                                                .MNGmangelart = DefectXml("mangel")("mangelart").InnerText
                                            Catch
                                                .MNGmangelart = "3"
                                            End Try
                                            If .MNGmangelart = "" Then .MNGmangelart = "3"
                                            Try
                                                .MNGraum = DefectXml("mangel")("raum").InnerText
                                            Catch
                                                .MNGraum = "0"
                                            End Try
                                            If .MNGraum = "" Then .MNGraum = "0"
                                            Try
                                                .MNGbeschreibung = DefectXml("mangel")("beschreibung").InnerText.Replace(vbLf, vbCrLf)
                                            Catch
                                                .MNGbeschreibung = "Beschreibung fehlt!"
                                            End Try
                                            If .MNGbeschreibung = "" Then .MNGbeschreibung = "XML aus App enthielt keine Beschreibung!"
                                        End With

#End Region

#Region "Kontakt zuordnen"

                                        ' The whole contact block sits in one Try, so a missing
                                        ' kontakt element leaves no contact assigned. A contact is
                                        ' considered only when its name is not empty.
                                        Try
                                            With DefectXml("mangel")("kontakt")
                                                If .Item("name").InnerText <> "" Then
                                                    Try
                                                        ContactEmail = .Item("email").InnerText
                                                        ' An invalid contact e-mail, or one that resolves to
                                                        ' the owner's own address number, sets MNGadnr to 0.
                                                        ' Exit For then leaves the attachment loop at once,
                                                        ' so no new address is created. The defect fields
                                                        ' already read are kept.
                                                        If Not IsValidEmail(ContactEmail) Then
                                                            ContactEmail = ""
                                                            DefectRecord.MNGadnr = 0
                                                            Exit For
                                                        End If
                                                        ' GetF_ADadnr looks up an existing address by the
                                                        ' e-mail. A hit becomes the contact for the record
                                                        ' (MNGadnrERL). Errors in this lookup are swallowed,
                                                        ' and MNGadnr keeps its current value.
                                                        DefectRecord.MNGadnr = ADRESSE.GetF_ADadnr(ContactEmail, "")
                                                        If DefectRecord.MNGadnr = AddressNumber Then
                                                            DefectRecord.MNGadnr = 0
                                                            Exit For
                                                        End If
                                                        DefectRecord.MNGadnrERL = DefectRecord.MNGadnr
                                                    Catch
                                                    End Try 'kontakt.email

                                                    ' Only with z1 set to 2 and no matching address is a
                                                    ' new person address created. Its fields come from
                                                    ' the kontakt element, with fixed defaults for the
                                                    ' code fields, and ADsube is formed as "name
                                                    ' vorname". After the insert, its number becomes
                                                    ' both MNGadnr and MNGadnrERL.
                                                    If DefectParameter.z1 = 2 And DefectRecord.MNGadnr = 0 Then

                                                        Dim NewAddress As New ADRESSE

                                                        With NewAddress
                                                            .ADadnr = A_BO.GetNewRecordID("AD")
                                                            Try
                                                                .ADanrede = DefectXml("mangel")("kontakt")("anrede").InnerText
                                                            Catch
                                                                .ADanrede = "5"
                                                            End Try 'ADanrede

                                                            Try
                                                                .ADznf1 = DefectXml("mangel")("kontakt")("name").InnerText
                                                            Catch
                                                            End Try 'ADznf1

                                                            Try
                                                                .ADvnf2 = DefectXml("mangel")("kontakt")("vorname").InnerText
                                                            Catch
                                                            End Try 'ADvnf2

                                                            Try
                                                                .ADemail = DefectXml("mangel")("kontakt")("email").InnerText
                                                            Catch
                                                            End Try 'ADemail

                                                            Try
                                                                .ADtelp = DefectXml("mangel")("kontakt")("tel").InnerText
                                                            Catch
                                                            End Try 'ADtelp

                                                            .ADadtype = "P"
                                                            .ADtitel = "0"
                                                            .ADtitelB = "0"
                                                            .ADsube = Trim(.ADznf1 & " " & .ADvnf2)
                                                            .ADland = "A"
                                                            .ADzuskennz = "P"
                                                            .ADfamstand = "0"
                                                            .ADstaatsb = "0"
                                                            .ADfadnr = 0
                                                            .ADquelle = "0"
                                                            .ADfunktion = "0"
                                                            .ADsprache = "0"
                                                            .ADbemerkung = "809 AG44 - Kontakt Mängelbearbeitung"
                                                            .Insert_ADRESSE(NewAddress)
                                                        End With

                                                        DefectRecord.MNGadnr = NewAddress.ADadnr
                                                        DefectRecord.MNGadnrERL = NewAddress.ADadnr

                                                    End If
                                                End If
                                            End With

                                        Catch
                                            'Keinen (weiteren) Kontakt aus Email-Meldung zugeordnet
                                        End Try

#End Region

                                        ' Only the first XML attachment is processed; any later
                                        ' ones are ignored.
                                        Exit For

                                    End If

                                Next

                                ' Without a project number nothing is inserted, and the message
                                ' stays in the inbox, so the search finds it again on the next
                                ' run.
                                If ProjectNumber <> 0 Then
#Region "Projekt erkannt"

                                    If Not DefectRecord.Insert_MAENGEL(DefectRecord) Then
                                        Logfill("FEHLER bei Insert_MAENGEL ..." & DefectMessage.Subject)
                                    Else

                                        Dim ImageCount As Long = 0
                                        Dim EmlFileInfo As System.IO.FileInfo

                                        ' Each attachment whose content type contains "/jpeg" is
                                        ' stored and linked to the defect. The counter numbers
                                        ' them from 1, so the second image of unit T12 with id 345
                                        ' is titled "T12_345#2" before CleanFileName. The stored
                                        ' name comes from CreateFileName with "MG" plus the
                                        ' original extension, and the file size stays 0.
                                        For Each CurrentImage As Attachment In BoundMessage.Attachments

                                            If TypeOf CurrentImage Is FileAttachment AndAlso CurrentImage.ContentType.Contains("/jpeg") Then

                                                Dim ImageAttachment = TryCast(CurrentImage, FileAttachment)
                                                Dim ImageFilePath As String = TempAttachmentPath(ImageAttachment.Name)
                                                ImageAttachment.Load(ImageFilePath)
                                                ImageCount = ImageCount + 1

                                                StoreRecord = New SYSTORE
                                                StoreRecord.STstoreid = A_BO.GetNewRecordID("ST")
                                                StoreRecord.STtitel = CleanFileName(DefectRecord.MNGeinheitennr & "_" & DefectRecord.MNGid & "#" & ImageCount)
                                                StoreRecord.STklasse = "0"
                                                StoreRecord.STprev = 0
                                                StoreRecord.STnext = 0
                                                StoreRecord.STrevision = 0
                                                StoreRecord.STdatum = Now
                                                StoreRecord.STfilesize = 0
                                                StoreRecord.STfilename = CreateFileName(DefectRecord.MNGprojektnr, 0, StoreRecord.STstoreid, "MG", StoreRecord.STtitel)

                                                EmlFileInfo = New System.IO.FileInfo(ImageFilePath)
                                                ' The file type is the extension without its dot, so
                                                ' ".jpg" becomes "jpg". The name must have an
                                                ' extension; otherwise Substring throws to the
                                                ' campaign-level handler.
                                                StoreRecord.STfiletype = EmlFileInfo.Extension.Substring(1, Len(EmlFileInfo.Extension) - 1)
                                                StoreRecord.STfilename = StoreRecord.STfilename & EmlFileInfo.Extension

                                                ' The image is copied into the document folder
                                                ' gFilePath under the generated name before the
                                                ' store row and the DOK_MNG link are inserted.
                                                FileCopy(ImageFilePath, gFilePath & StoreRecord.STfilename)

                                                StoreRecord.Insert_SYSTORE(StoreRecord)

                                                Dim DocumentLink As New DOK_MNG
                                                DocumentLink.DMGmngid = DefectRecord.MNGid
                                                DocumentLink.DMGstoreid = StoreRecord.STstoreid
                                                DocumentLink.Insert_DOK_MNG(DocumentLink)

                                            End If
                                        Next

                                        'Beginn Vorgang einfügen
                                        Dim BusinessCase As New GFALL
                                        ' The case title is "Mangel: " followed by the first 80
                                        ' characters of the description, left-trimmed, with line
                                        ' breaks turned into spaces. For example, "Riss in Wand"
                                        ' followed by a line break and "Küche" becomes "Mangel:
                                        ' Riss in Wand Küche".
                                        BusinessCase.GFgfnummer = A_BO.GetNewRecordID("GF")
                                        BusinessCase.GFbezeichnung = ("Mangel: " & LTrim(Left(DefectRecord.MNGbeschreibung, 80))).Replace(vbCrLf, " ")
                                        BusinessCase.GFprojektnr = DefectRecord.MNGprojektnr
                                        BusinessCase.GFeinheitennr = UnitNumber
                                        BusinessCase.GFmangelId = DefectRecord.MNGid
                                        BusinessCase.GFlink = "MG"
                                        BusinessCase.GFbemerkung = ""
                                        BusinessCase.GFdatum = DefectMessage.DateTimeReceived
                                        BusinessCase.GFgfvorlagenr = -2
                                        BusinessCase.GFvbez = "eMail"
                                        BusinessCase.GFsortierung = "0"
                                        BusinessCase.GFkategorie = "0"
                                        BusinessCase.GFklasse = "0"

                                        StoreRecord = New SYSTORE
                                        EmlFileInfo = New System.IO.FileInfo(SavedMessagePath)

                                        Dim StoreId As Long
                                        Dim EmlFileName As String
                                        Dim DocumentTarget As String

                                        ' Archives the message: a new store id, a file name from
                                        ' CreateFileName with the case number and the first 50
                                        ' characters of the title, plus ".eml". The temp file is
                                        ' copied, then deleted. On any failure the loop skips to
                                        ' the next message, so the later steps, including moving
                                        ' this message out of the inbox, do not run for it.
                                        Try

                                            StoreId = A_BO.GetNewRecordID("ST")
                                            EmlFileName = CreateFileName(DefectRecord.MNGprojektnr, BusinessCase.GFgfnummer, StoreId, "GF", Left(BusinessCase.GFbezeichnung, 50)) & ".eml"
                                            DocumentTarget = gFilePath & EmlFileName

                                            Trace.WriteLine("SavedMsgFile=" & SavedMessagePath)
                                            Trace.WriteLine("DocAblage=" & DocumentTarget)

                                            FileCopy(SavedMessagePath, DocumentTarget)
                                            If EmlFileInfo.Exists = True Then EmlFileInfo.Delete()

                                        Catch ex As Exception
                                            Logfill("Fehler beim Kopieren der EML-Datei:" & vbCrLf & ex.ToString)
                                            Logfill("")
                                            Continue For
                                        End Try

                                        Try
                                            StoreRecord.STstoreid = StoreId
                                            StoreRecord.SThnr = 1
                                            StoreRecord.STtitel = BusinessCase.GFbezeichnung
                                            StoreRecord.STdatum = Now
                                            StoreRecord.STfileorig = SavedMessagePath
                                            StoreRecord.STfilename = EmlFileName
                                            StoreRecord.STfilesize = EmlFileInfo.Length
                                            StoreRecord.STfiletype = EmlFileInfo.Extension.Substring(1, Len(EmlFileInfo.Extension) - 1)

                                            ' The store row records the archived file's name, size
                                            ' and type without the dot. A failed insert skips the
                                            ' rest of the steps for this message.
                                            If Not StoreRecord.Insert_SYSTORE(StoreRecord) Then
                                                Logfill("Fehler bei Insert_SYSTORE")
                                                Continue For
                                            End If
                                        Catch ex As Exception
                                            Logfill("Fehler bei Insert_SYSTORE" & vbCrLf & ex.ToString)
                                            Logfill("")
                                            Continue For
                                        End Try

                                        ' These fields link the case to the archived message
                                        ' through its store id.
                                        BusinessCase.GFfiletype = StoreRecord.STfiletype
                                        BusinessCase.GFAart = "E"
                                        BusinessCase.GFAvorlage = SavedMessagePath
                                        BusinessCase.GFAjournal = -1
                                        BusinessCase.GFAstoreid = StoreId

                                        'Geschäftsfall speichern
                                        Try
                                            ' If the case insert fails or throws,
                                            ' A_BO.Geschäftsfall_löschen is called for its number,
                                            ' and the loop moves on to the next message.
                                            If BusinessCase.Insert_GFALL(BusinessCase) = False Then
                                                Logfill("Fehler bei Insert_GFALL")
                                                Logfill("")
                                                A_BO.Geschäftsfall_löschen(BusinessCase.GFgfnummer, 0)
                                                Continue For
                                            End If
                                        Catch ex As Exception
                                            Logfill("Fehler bei Insert_GFALL" & vbCrLf & ex.ToString)
                                            Logfill("")
                                            A_BO.Geschäftsfall_löschen(BusinessCase.GFgfnummer, 0)
                                            Continue For
                                        End Try

                                        ' Adds distribution entries for the owner and, when
                                        ' present, the second owner, sorted by the first 50
                                        ' characters of the unit's names. If either insert fails,
                                        ' the case is removed with Geschäftsfall_löschen and the
                                        ' message is skipped.
                                        If DefectRecord.MNGadnrEH <> 0 Then
                                            Dim PrimaryRoute As New GFALL_VTL
                                            Try
                                                PrimaryRoute.GFVgfnummer = BusinessCase.GFgfnummer
                                                PrimaryRoute.GFVadnr = DefectRecord.MNGadnrEH
                                                PrimaryRoute.GFVsort = Left(Unit._ADsube1, 50)
                                                PrimaryRoute.GFVzuskennz = "P"
                                                PrimaryRoute.GFVkopie = 0

                                                If PrimaryRoute.Insert_GFALL_VTL_nocheck(PrimaryRoute) = False Then
                                                    Logfill("Fehler bei Insert_GFALL_VTL")
                                                    A_BO.Geschäftsfall_löschen(BusinessCase.GFgfnummer, 0)
                                                    Continue For
                                                End If
                                            Catch ex As Exception
                                                Logfill("Fehler bei Insert_GFALL_VTL" & vbCrLf & ex.ToString)
                                                A_BO.Geschäftsfall_löschen(BusinessCase.GFgfnummer, 0)
                                                Continue For
                                            End Try
                                        End If

                                        If DefectRecord.MNGadnr2EH <> 0 Then
                                            Dim SecondaryRoute As New GFALL_VTL
                                            Try
                                                SecondaryRoute.GFVgfnummer = BusinessCase.GFgfnummer
                                                SecondaryRoute.GFVadnr = DefectRecord.MNGadnr2EH
                                                SecondaryRoute.GFVsort = Left(Unit._ADsube2, 50)
                                                SecondaryRoute.GFVzuskennz = "P"
                                                SecondaryRoute.GFVkopie = 0

                                                If SecondaryRoute.Insert_GFALL_VTL_nocheck(SecondaryRoute) = False Then
                                                    Logfill("Fehler bei Insert_GFALL_VTL")
                                                    A_BO.Geschäftsfall_löschen(BusinessCase.GFgfnummer, 0)
                                                    Continue For
                                                End If
                                            Catch ex As Exception
                                                Logfill("Fehler bei Insert_GFALL_VTL" & vbCrLf & ex.ToString)
                                                A_BO.Geschäftsfall_löschen(BusinessCase.GFgfnummer, 0)
                                                Continue For
                                            End Try
                                        End If

                                        ' Stores the case number on the defect record at position
                                        ' 1, linking the defect to its case.
                                        DefectRecord.MNGgfnummer = BusinessCase.GFgfnummer
                                        DefectRecord.MNGgfnrpos = 1
                                        DefectRecord.Update_MAENGEL_GF(DefectRecord)

                                        Trace.WriteLine("MNG-GF fertig erstellt")

#Region "Emailvorlage laden"

                                        ' Prepares the owner's address; its aaAnrede fills the &A
                                        ' salutation placeholder in the mail body.
                                        Dim PreparedAddress As New Adresse_aufbereitet(AddressNumber, "P", False, True)
                                        Trace.WriteLine("Adresse " & vbTab & AddressNumber)

                                        Dim Template As New CODE_POS

                                        ' The template is looked up first as "VORLAGEN_" plus the
                                        ' project's PJland2, then as "VORLAGEN", and finally falls
                                        ' back to an empty object. Mail is sent only when CTPtxt1,
                                        ' a file name under nDokPath, is not empty.
                                        Template = Template.Lade_CODE_POS("VORLAGEN_" & Project.PJland2, "MNG")
                                        If Template Is Nothing Then
                                            Template = New CODE_POS
                                            Template = Template.Lade_CODE_POS("VORLAGEN", "MNG")
                                            If Template Is Nothing Then
                                                Template = New CODE_POS
                                            End If
                                        End If
                                        Trace.WriteLine("MNG-Bestätigung " & vbTab & Template.CTPtxt1)
                                        Trace.WriteLine("MNG-From" & vbTab & Project.PJpwaemail)

#End Region

                                        If Template.CTPtxt1 <> "" Then

                                            'Mailvorlage found

#Region "Mailsenden - Programmoptionen.PARPC4"

                                            Trace.WriteLine("MNG-To " & vbTab & ReporterEmail & " / " & ContactEmail)

                                            ' At least one usable address is needed. The reporter
                                            ' gets the mail as To, and the contact goes in CC when
                                            ' the two addresses differ. Without a reporter
                                            ' address, the contact becomes the To recipient.
                                            If ReporterEmail <> "" Or ContactEmail <> "" Then

                                                ' The .msg template is read with MsgReader; its
                                                ' subject and HTML body become the outgoing mail.
                                                Dim TemplateMessage As New MsgReader.Outlook.Storage.Message(nDokPath & "\" & Template.CTPtxt1, FileAccess.Read)
                                                Trace.WriteLine("Template geladen: " & nDokPath & "\" & Template.CTPtxt1)

#Region "Email zusammenstellen"
                                                Dim OutgoingMail = New System.Net.Mail.MailMessage()
                                                With OutgoingMail
                                                    .From = New System.Net.Mail.MailAddress(Project.PJpwaemail)
                                                    If ReporterEmail <> "" Then
                                                        .To.Add(New System.Net.Mail.MailAddress(ReporterEmail))
                                                        If ContactEmail <> "" And ContactEmail <> ReporterEmail Then
                                                            .CC.Add(New System.Net.Mail.MailAddress(ContactEmail))
                                                        End If
                                                    Else
                                                        .To.Add(New System.Net.Mail.MailAddress(ContactEmail))
                                                    End If
                                                    ' The subject uses the plain placeholders &P, &T,
                                                    ' &ID and &R. The HTML body has its ampersands
                                                    ' encoded, so it uses the &amp; forms, and it also
                                                    ' fills &A, &B and &K. With id 345 and unit T12,
                                                    ' "Mangel &ID – &T" becomes "Mangel 345 – T12".
                                                    ' Replacements run in sequence, so inserted text
                                                    ' that contains a later placeholder is replaced as
                                                    ' well.
                                                    .Subject = TemplateMessage.Subject.Replace("&P", Project.PJname).Replace("&T", UnitNumber).Replace("&ID", DefectRecord.MNGid).Replace("&R", A_BO.LadeCodebezeichnung("RAUM", DefectRecord.MNGraum, "A"))
                                                    .Body = TemplateMessage.BodyHtml.Replace("&amp;ID", DefectRecord.MNGid).Replace("&amp;A", PreparedAddress.aaAnrede).Replace("&amp;P", Project.PJname).Replace("&amp;T", DefectRecord.MNGeinheitennr).Replace("&amp;B", DefectRecord.MNGbeschreibung.Replace(vbCrLf, "<br>")).Replace("&amp;R", A_BO.LadeCodebezeichnung("RAUM", DefectRecord.MNGraum, "A")).Replace("&amp;K", ContactEmail)
                                                    .IsBodyHtml = True

                                                    ' Template attachments are copied inline with their
                                                    ' original ContentId, so cid references in the HTML
                                                    ' body still resolve. The attachment name passed to
                                                    ' the constructor is the text after the last dot,
                                                    ' while the disposition keeps the full file name.
                                                    For Each MailAttachment As MsgReader.Outlook.Storage.Attachment In TemplateMessage.Attachments
                                                        Dim AttachmentStream As Stream = New MemoryStream(MailAttachment.Data)
                                                        Dim SmtpAttachment = New System.Net.Mail.Attachment(AttachmentStream, MailAttachment.FileName.Substring(MailAttachment.FileName.LastIndexOf(".") + 1))
                                                        SmtpAttachment.ContentId = MailAttachment.ContentId
                                                        SmtpAttachment.ContentDisposition.FileName = MailAttachment.FileName
                                                        SmtpAttachment.ContentDisposition.Inline = True
                                                        .Attachments.Add(SmtpAttachment)
                                                    Next

                                                End With
#End Region

#Region "SMTP Client"

                                                ' SMTP settings come from PARPC4. x1 holds
                                                ' "host|port|flag", and SSL is turned on only for
                                                ' flag "J". When x3 is not empty, its parts 1 and 2
                                                ' are used as user name and password. The timeout of
                                                ' 50000 ms is 50 seconds.
                                                Dim Smtp As New System.Net.Mail.SmtpClient()
                                                Smtp.Timeout = 50000

                                                Smtp.Host = Programmoptionen.PARPC4.x1.Split("|")(0)
                                                Smtp.Port = CInt(Programmoptionen.PARPC4.x1.Split("|")(1))
                                                Smtp.EnableSsl = IIf(Programmoptionen.PARPC4.x1.Split("|")(2) = "J", True, False)
                                                If Programmoptionen.PARPC4.x3 <> "" Then Smtp.Credentials = New System.Net.NetworkCredential(Programmoptionen.PARPC4.x3.Split("|")(1), Programmoptionen.PARPC4.x3.Split("|")(2))

                                                'Email senden
                                                Try
                                                    Trace.WriteLine("Email senden " & OutgoingMail.To.ToString())
                                                    ' A failed send is only logged. The message is still
                                                    ' moved out of the inbox below, so no retry happens.
                                                    Smtp.Send(OutgoingMail)

                                                Catch ex As Exception
                                                    Logfill("Fehler beim Senden einer Mängelmeldung." & vbCrLf & ex.ToString)
                                                End Try
                                                OutgoingMail.Dispose()
                                                Smtp.Dispose()
                                                TemplateMessage.Dispose()
#End Region
                                            End If
#End Region
                                        End If

                                        'Nachricht aus Inbox löschen
                                        Try
                                            ' The processed message is moved to Deleted Items, so
                                            ' the next run's search no longer finds it. If the
                                            ' move fails, this is only logged, and the message
                                            ' will be processed again.
                                            DefectMessage.IsRead = True
                                            DefectMessage.Delete(DeleteMode.MoveToDeletedItems)
                                        Catch ex As Exception
                                            Logfill("FEHLER: Mail konnte nicht gelöscht werden." & vbCrLf & ex.ToString)
                                            Logfill("")
                                        End Try

                                    End If
#End Region
                                End If

                            Next

#End Region

                        Catch ex As Exception
                            Logfill("FEHLER bei Verarbeitung der Nachrichten." & vbCrLf & ex.ToString)
                            Logfill("")

                            Try
                                ExMailbox = Nothing
                                ExSession = Nothing
                            Catch

                            End Try

                        End Try

                        If xDebug = True Then Logfill("")
                    End If

                Next

            End If

#End Region

        Catch ex As Exception
            ' The catch-all logs the last UserOneValue as context for the error.
            Logfill("*** FEHLER *** User1Val = " & UserOneValue & " || " & ex.ToString)
        Finally
            Try
                ' Finally also runs for the early Returns above, so the database connection is
                ' closed on every exit path. ExService is cleared only when a mailbox was used,
                ' and GC.Collect follows.
                If Not gCnn Is Nothing Then gCnn.Close()
            Catch ex As Exception
                Logfill("FEHLER: Schliessen der Datenbank " & DB & ": " & ex.ToString())

            End Try
            ContactFolder = Nothing

            CurrentContact = Nothing
            If nMailbox <> "" Then
                ExService = Nothing
            End If
            GC.Collect()
        End Try

        Console.WriteLine("Verarbeite_DB - ende")

    End Sub

    ''' <summary>
    ''' Path.GetFileName keeps only the last part of the attachment name, so "a\b\report.xml" ends
    ''' up as report.xml directly inside gTempPath. Attachments with the same name overwrite each
    ''' other.
    ''' </summary>
    Private Function TempAttachmentPath(ByVal AttachmentName As String) As String
        Return gTempPath & "\" & Path.GetFileName(AttachmentName)
    End Function

End Class
