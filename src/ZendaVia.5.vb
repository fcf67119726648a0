' Reconciles Exchange contacts, read through the shared ExService connection, with address records
' in the database reached through the GBO and GCON classes. It also supplies the shared helpers
' the rest of the service uses: upserting contact-info and group-membership rows, looking up code
' indexes, stripping XML namespaces, checking e-mail syntax and writing the daily log. Test_EWS3
' shows the required order: bind or find the contact folder named by ExFolder1, connect the
' database from PelvetorDB1, set the service user, initialise the code table, and only then page
' through contacts and read addresses. Errors are mostly logged through Logfill or written to the
' console, and the work continues.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Security.Cryptography
Imports System.ServiceProcess
Imports System.Text.RegularExpressions
Imports Microsoft.Identity.Client
Imports Microsoft.Exchange.WebServices
Imports Microsoft.Exchange.WebServices.Data
Imports System.Net.Mail

Imports Microsoft.Win32

Imports MsgReader
Imports MsgReader.Outlook
Imports GBO

Partial Public Class ZendaVia
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Looks only at the direct subfolders of the mailbox root, then at those of the public folders
    ''' root, and returns the first folder whose display name equals Exfolder. Every name examined
    ''' is echoed to the console, and Nothing comes back when neither level matches.
    ''' </summary>
    Private Function FindContactFolderEWS(Exfolder As String) As Microsoft.Exchange.WebServices.Data.Folder
        Dim lFolder As Microsoft.Exchange.WebServices.Data.Folder
        Dim lFindFolderResult As Microsoft.Exchange.WebServices.Data.FindFoldersResults

        lFolder = Microsoft.Exchange.WebServices.Data.Folder.Bind(ExService, Microsoft.Exchange.WebServices.Data.WellKnownFolderName.MsgFolderRoot)
        ' FolderView(100) returns at most the first 100 subfolders and does not descend. A
        ' matching folder further down the list, or one nested deeper, is therefore never found.
        lFindFolderResult = lFolder.FindFolders(New Microsoft.Exchange.WebServices.Data.FolderView(100))

        For Each lTmpFolder As Microsoft.Exchange.WebServices.Data.Folder In lFindFolderResult
            Console.WriteLine(lTmpFolder.DisplayName)
            If lTmpFolder.DisplayName = Exfolder Then Return lTmpFolder
        Next

        ' Public folders are searched only when the mailbox root had no match, so a mailbox folder
        ' wins over a public folder with the same name.
        lFolder = Microsoft.Exchange.WebServices.Data.Folder.Bind(ExService, Microsoft.Exchange.WebServices.Data.WellKnownFolderName.PublicFoldersRoot)
        lFindFolderResult = lFolder.FindFolders(New Microsoft.Exchange.WebServices.Data.FolderView(100))

        For Each lTmpFolder As Microsoft.Exchange.WebServices.Data.Folder In lFindFolderResult
            Console.WriteLine(lTmpFolder.DisplayName)
            If lTmpFolder.DisplayName = Exfolder Then Return lTmpFolder
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Keeps one contact-info row per address number and kind in step with nString. A non-empty
    ''' string updates the existing row's ACIkontakt or inserts a new row. An empty string, or
    ''' Nothing because Len(Nothing) is 0, deletes the row instead.
    ''' </summary>
    Private Sub Synch_AD_CI(nAdnr As System.Int64, nArt As String, nString As String)
        Dim lAD_CI As New GBO.AD_CI

        lAD_CI.ACIadnr = nAdnr
        lAD_CI.ACIart = nArt

        If Len(nString) > 0 Then
            ' Read_AD_CI replaces the object built above. When it returns Nothing, a fresh object
            ' is needed, and both key fields must be set again before the insert.
            lAD_CI = lAD_CI.Read_AD_CI(nAdnr, nArt)
            If lAD_CI Is Nothing Then
                lAD_CI = New GBO.AD_CI
                lAD_CI.ACIadnr = nAdnr
                lAD_CI.ACIart = nArt
                lAD_CI.ACIkontakt = nString
                lAD_CI.Insert_AD_CI(lAD_CI)
            Else
                lAD_CI.ACIkontakt = nString
                lAD_CI.Update_AD_CI(lAD_CI)
            End If
        Else
            ' The delete receives the object that carries only the two key fields set at the top
            ' of the method.
            lAD_CI.Delete_AD_CI(lAD_CI)
        End If

    End Sub

    ''' <summary>
    ''' Only ever adds a membership, for main group "0" and project 0. An empty or Nothing group
    ''' does nothing, and an existing row is left exactly as it is, including its GRMzusendekez.
    ''' Nothing here removes a member from a group.
    ''' </summary>
    Private Sub Synch_GRUPPE(nAdnr As System.Int64, nGruppe As String)
        Dim lGRMBR As New GRUPPE_MBR

        ' GRMhgruppe="0" GRMzusendekez="P"

        If nGruppe <> "" Then
            lGRMBR = lGRMBR.Read_GRUPPE_MBR("0", 0, nGruppe, nAdnr)
            If lGRMBR Is Nothing Then
                lGRMBR = New GBO.GRUPPE_MBR

                lGRMBR.GRMhgruppe = "0"
                lGRMBR.GRMprojektnr = 0
                lGRMBR.GRMgruppe = nGruppe
                lGRMBR.GRMadnr = nAdnr
                lGRMBR.GRMzusendekez = "P"
                lGRMBR.Insert_GRUPPE_MBR(lGRMBR)

            End If
        End If

    End Sub

    ''' <summary>
    ''' Filters the shared code table by CodeName and CodeText, doubling single quotes to satisfy
    ''' DataTable.Select syntax. For example, the text O'Neil becomes CodeText = 'O''Neil'. Returns
    ''' "0" when no row matches and "" after a logged error, so callers can tell these two cases
    ''' apart.
    ''' </summary>
    Private Function get_Code(nCode As String, nText As String) As String
        Try
            Dim lCode As String = "0"

            For Each nRow As DataRow In GCON.syKonstanten.gDTcodepos.Select("CodeName = '" & Replace(nCode, "'", "''") & "' and CodeText = '" & Replace(nText, "'", "''") & "'")
                ' When several rows match, each one overwrites lCode, so the index of the last row
                ' is returned.
                lCode = nRow("CodeIndex")
            Next

            Return lCode
        Catch ex As Exception
            Logfill("Fehler in get_Code: " & ex.ToString)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds the element tree recursively using local names only. Namespace declaration
    ''' attributes are dropped, other attributes keep their values under their local names, and text
    ''' and other non-element nodes are kept as they are. For example, &lt;a:x xmlns:a="…"
    ''' a:id="1"&gt; becomes &lt;x id="1"&gt;.
    ''' </summary>
    Private Function RemoveAllNamespaces(e As XElement) As XElement
        Return New XElement(e.Name.LocalName, e.Nodes().Select(Function(n) If(TypeOf n Is XElement, RemoveAllNamespaces(TryCast(n, XElement)), n)), If(Not e.HasAttributes, Nothing, e.Attributes().Where(Function(a) Not a.IsNamespaceDeclaration).Select(Function(a) New XAttribute(a.Name.LocalName, a.Value))))
    End Function

    Private Function IsValidEmail(email As String) As Boolean
        Try
            Return Regex.IsMatch(email, "^[a-zA-Z0-9._%+-]+@[a-zA-Z0-9.-]+\.[a-zA-Z]{2,}$")
        Catch ex As FormatException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Every message goes to the console, to Trace and to a per-day file under the Log folder of
    ''' xApplPath. The file name is ZendaVia_ followed by the year and the zero-padded month and
    ''' day, so month 3 and day 5 contribute 0305.
    ''' </summary>
    Private Sub Logfill(lMsgText As String)
        Console.WriteLine(lMsgText)

        ' The first six characters of xApplPath are dropped before the path is built. Backslashes
        ' are then turned into the platform's separator character.
        Dim xLogfile As String = (xApplPath.Substring(6) & "\Log\" & "ZendaVia_" & Now.Year & Format(Now.Month, "00") & Format(Now.Day, "00") & ".log").Replace("\"c, Path.DirectorySeparatorChar)

        Try
            If File.Exists(xLogfile) Then
                Dim fileInfo As FileInfo = New FileInfo(xLogfile)
                ' Once the day's file passes 20,000,000 bytes it is deleted, and the write below
                ' starts a new file. Earlier entries for that day are lost.
                If fileInfo.Length > 20000000 Then
                    fileInfo.Delete()
                End If
            End If
        Catch ex As Exception
            ' Failures go to the event log rather than to Logfill, which would call itself again.
            EventLog.WriteEntry(ex.ToString, EventLogEntryType.Error)
        End Try

        Trace.WriteLine(Now.ToLongTimeString + vbTab + lMsgText)

        Try
            ' Both branches write the same line, either creating the file or appending to it. An
            ' empty message writes a single space. A Nothing message fails on .Length and ends up
            ' in the event log instead of the file.
            If File.Exists(xLogfile) = False Then
                Dim sw As StreamWriter = New StreamWriter(xLogfile)
                If lMsgText.Length > 0 Then
                    sw.WriteLine(Now.ToShortDateString + vbTab + Now.ToLongTimeString + vbTab + lMsgText)
                Else
                    sw.WriteLine(" ")
                End If
                sw.Close()
            Else
                Dim sw As StreamWriter = File.AppendText(xLogfile)
                If lMsgText.Length > 0 Then
                    sw.WriteLine(Now.ToShortDateString + vbTab + Now.ToLongTimeString + vbTab + lMsgText)
                Else
                    sw.WriteLine(" ")
                End If
                sw.Close()
            End If
        Catch ex As Exception
            EventLog.WriteEntry(ex.ToString, EventLogEntryType.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Finds at most one contact in the default Contacts folder whose extended property holds
    ''' "1930". It overwrites several of that contact's fields and saves them, then finds the
    ''' contact again by "9999" and hard-deletes it. The method ends with a message box.
    ''' </summary>
    Private Sub Test_EWS()
        Dim FilterProp_Entry As ExtendedPropertyDefinition = New Microsoft.Exchange.WebServices.Data.ExtendedPropertyDefinition(DefaultExtendedPropertySet.Address, 32847, MapiPropertyType.String)
        Dim FilterProp_Anrede As ExtendedPropertyDefinition = New Microsoft.Exchange.WebServices.Data.ExtendedPropertyDefinition(14917, MapiPropertyType.String)
        Dim FilterProp_TitelB As ExtendedPropertyDefinition = New Microsoft.Exchange.WebServices.Data.ExtendedPropertyDefinition(14853, MapiPropertyType.String)

        Dim FilterProps As Microsoft.Exchange.WebServices.Data.PropertySet

        Dim lContact As Microsoft.Exchange.WebServices.Data.Contact

        Dim FilterProp_Bemerkung As ExtendedPropertyDefinition = New Microsoft.Exchange.WebServices.Data.ExtendedPropertyDefinition(4096, MapiPropertyType.String)

        FilterProps = New Microsoft.Exchange.WebServices.Data.PropertySet(Microsoft.Exchange.WebServices.Data.BasePropertySet.FirstClassProperties, FilterProp_Bemerkung, FilterProp_Entry, FilterProp_Anrede, FilterProp_TitelB)
        FilterProps.RequestedBodyType = Microsoft.Exchange.WebServices.Data.BodyType.Text

        Dim lFolder = Folder.Bind(ExService, WellKnownFolderName.Contacts)

        Dim lSearchFilter As Microsoft.Exchange.WebServices.Data.SearchFilter = New Microsoft.Exchange.WebServices.Data.SearchFilter.IsEqualTo(FilterProp_Entry, "1930")

        Dim view As New Microsoft.Exchange.WebServices.Data.ItemView(1)
        view.PropertySet = FilterProps

        Dim findResults As Microsoft.Exchange.WebServices.Data.FindItemsResults(Of Microsoft.Exchange.WebServices.Data.Item)
        findResults = ExService.FindItems(lFolder.Id, lSearchFilter, view)

        If findResults.Items.Count > 0 Then
            lContact = CType(findResults.Items(0), Microsoft.Exchange.WebServices.Data.Contact)

            With lContact
                ' Changing this value to "9999" is what lets the second search below find the same
                ' contact.
                lContact.SetExtendedProperty(FilterProp_Entry, "9999")
                lContact.SetExtendedProperty(FilterProp_Anrede, "Dr.")
                lContact.SetExtendedProperty(FilterProp_Bemerkung, "Body über ExtendedProperty")

                .Surname = "TEST Familienname (upd)"
                .GivenName = lContact.GivenName

                Dim lAddress As Microsoft.Exchange.WebServices.Data.PhysicalAddressEntry = New Microsoft.Exchange.WebServices.Data.PhysicalAddressEntry
                ' The newly created entry is replaced at once by the contact's existing business
                ' address. Only Street changes, and the other parts of that address are written
                ' back unchanged.
                lAddress = lContact.PhysicalAddresses(Microsoft.Exchange.WebServices.Data.PhysicalAddressKey.Business)
                lAddress.Street = "B Strasse (Upd)"
                .PhysicalAddresses(Microsoft.Exchange.WebServices.Data.PhysicalAddressKey.Business) = lAddress

                Dim lMail As Microsoft.Exchange.WebServices.Data.EmailAddress = New Microsoft.Exchange.WebServices.Data.EmailAddress
                lMail.Address = "E1@test.example"

                .EmailAddresses(Microsoft.Exchange.WebServices.Data.EmailAddressKey.EmailAddress1) = lMail

                .PhoneNumbers(Microsoft.Exchange.WebServices.Data.PhoneNumberKey.HomePhone) = "H Phone (upd)"
                .PhoneNumbers(Microsoft.Exchange.WebServices.Data.PhoneNumberKey.HomePhone2) = vbNullString

                ' AlwaysOverwrite saves these values even if the contact was changed on the server
                ' after it was read.
                .Update(ConflictResolutionMode.AlwaysOverwrite)
            End With
        End If

        lContact = Nothing

        ' The contact changed above now holds "9999", so the second search looks for that value and
        ' hard-deletes the test contact with no recovery.
        findResults = ExService.FindItems(lFolder.Id, New Microsoft.Exchange.WebServices.Data.SearchFilter.IsEqualTo(FilterProp_Entry, "9999"), view)
        If findResults.Items.Count > 0 Then
            lContact = CType(findResults.Items(0), Microsoft.Exchange.WebServices.Data.Contact)

            With lContact
                .Delete(DeleteMode.HardDelete)
            End With
        End If

        MsgBox("Test abgeschlossen")

    End Sub

    ''' <summary>
    ''' Lists the default Contacts folder on the console: each contact's display name, the value of
    ''' the extended entry property, and then each extended property that was loaded for it.
    ''' </summary>
    Private Sub Test_EWS2()

        Dim oContacts As Microsoft.Exchange.WebServices.Data.ContactsFolder
        oContacts = ContactsFolder.Bind(ExService, WellKnownFolderName.Contacts)

        ' At most 1000 contacts are read in one call with no paging. A folder of 2500 yields 1000,
        ' one of 300 yields 300, and an empty one asks for 1000.
        Dim nAnzahl As Integer = If(oContacts.TotalCount > 0 And oContacts.TotalCount < 1000, oContacts.TotalCount, 1000)

        Dim vADnr As Object = String.Empty
        Dim FilterProp_Entry As ExtendedPropertyDefinition = New Microsoft.Exchange.WebServices.Data.ExtendedPropertyDefinition(DefaultExtendedPropertySet.Address, 32847, MapiPropertyType.String)
        Dim FilterProp_Anrede As ExtendedPropertyDefinition = New Microsoft.Exchange.WebServices.Data.ExtendedPropertyDefinition(14917, MapiPropertyType.String)
        Dim FilterProps As Microsoft.Exchange.WebServices.Data.PropertySet = New Microsoft.Exchange.WebServices.Data.PropertySet(Microsoft.Exchange.WebServices.Data.BasePropertySet.FirstClassProperties, FilterProp_Entry, FilterProp_Anrede)

        ' Only first-class properties and the two extended definitions are requested, so the inner
        ' loop prints at most those two extended properties.
        Dim view As Microsoft.Exchange.WebServices.Data.ItemView = New Microsoft.Exchange.WebServices.Data.ItemView(nAnzahl) With {.PropertySet = FilterProps}

        Dim findResults As Microsoft.Exchange.WebServices.Data.FindItemsResults(Of Microsoft.Exchange.WebServices.Data.Item)
        ' Searches the well-known Contacts folder directly, not the folder named by ExFolder1.
        findResults = ExService.FindItems(WellKnownFolderName.Contacts, view)

        For Each contact In findResults.Items
            If TypeOf contact Is Microsoft.Exchange.WebServices.Data.Contact Then

                With TryCast(contact, Microsoft.Exchange.WebServices.Data.Contact)
                    .TryGetProperty(FilterProp_Entry, vADnr)
                    Console.WriteLine(.DisplayName & " (" & vADnr & ")")

                    For Each oEEXtPropContact In contact.ExtendedProperties
                        Console.WriteLine("-- " & oEEXtPropContact.PropertyDefinition.Id & " | " & oEEXtPropContact.PropertyDefinition.Tag & " | " & oEEXtPropContact.Value)
                    Next
                End With

            End If
        Next

    End Sub

    ''' <summary>
    ''' Compares contacts with database addresses without changing either side; it only writes log
    ''' lines. A contact without an entry value is logged as "C add". One whose address number is
    ''' not found is logged as "C erg". One modified later than the address's ADaeda is logged as "C
    ''' chg".
    ''' </summary>
    Private Sub Test_EWS3()

        Dim lFolder As Microsoft.Exchange.WebServices.Data.Folder
        Dim oContakt As Microsoft.Exchange.WebServices.Data.Contact

        Dim vADnr As String

        Dim FilterProp_Entry As ExtendedPropertyDefinition = New Microsoft.Exchange.WebServices.Data.ExtendedPropertyDefinition(DefaultExtendedPropertySet.Address, 32847, MapiPropertyType.String)
        Dim FilterProp_Anrede As ExtendedPropertyDefinition = New Microsoft.Exchange.WebServices.Data.ExtendedPropertyDefinition(14917, MapiPropertyType.String)

        Dim FilterProp_TitelB As ExtendedPropertyDefinition = New Microsoft.Exchange.WebServices.Data.ExtendedPropertyDefinition(14853, MapiPropertyType.String)

        Dim FilterProp_Bemerkung As ExtendedPropertyDefinition = New Microsoft.Exchange.WebServices.Data.ExtendedPropertyDefinition(4096, MapiPropertyType.String)

        Dim FilterProps As Microsoft.Exchange.WebServices.Data.PropertySet = New Microsoft.Exchange.WebServices.Data.PropertySet(Microsoft.Exchange.WebServices.Data.BasePropertySet.FirstClassProperties, FilterProp_Bemerkung, FilterProp_Entry, FilterProp_Anrede, FilterProp_TitelB)
        FilterProps.RequestedBodyType = Microsoft.Exchange.WebServices.Data.BodyType.Text

        Dim nOffset As Integer = 0
        Dim nMoreItems As Boolean = True
        Dim ItemView1 As Microsoft.Exchange.WebServices.Data.ItemView
        Dim lConString() As String

        Dim db As New GCON.dbConnection

        ' The same view is reused for every page. Only its Offset moves, starting at 0.
        ItemView1 = New Microsoft.Exchange.WebServices.Data.ItemView(50, nOffset)
        ItemView1.PropertySet = FilterProps

        lFolder = Microsoft.Exchange.WebServices.Data.Folder.Bind(ExService, Microsoft.Exchange.WebServices.Data.WellKnownFolderName.Contacts)
        If xDebug Then EventLog.WriteEntry("Kontakte (Default): " & lFolder.DisplayName)

        ' The default contacts folder is kept only when its display name equals ExFolder1.
        ' Otherwise the name is searched for and may come back as Nothing.
        If lFolder.DisplayName <> ExFolder1 Then
            lFolder = FindContactFolderEWS(ExFolder1)
        End If

        If lFolder Is Nothing Then
            Logfill("FEHLER: Kontaktordner »" & ExFolder1 & "« nicht gefunden")
            Exit Sub
        Else
            Console.WriteLine("Haben wir oContacts ? " & lFolder.DisplayName)

            ' Only the exact class "IPF.Contact" is accepted.
            If lFolder.FolderClass <> "IPF.Contact" Then
                Logfill("FEHLER: Ordner »" & ExFolder1 & "« ist kein Kontaktordner: " & lFolder.FolderClass)
                Exit Sub
            End If
        End If

        ' A value of the form server|database splits into two parts. For example, "SRV01|Kunden"
        ' sets gSQLserver to SRV01 and connects to Kunden with mode "S". Any other part count,
        ' such as one with no pipe or two pipes, passes the whole string with mode "A".
        lConString = PelvetorDB1.Split("|")
        If lConString.Length = 2 Then
            GCON.syKonstanten.gSQLserver = lConString(0)
            db.Connect(lConString(1), "S")
        Else
            db.Connect(PelvetorDB1, "A")
        End If

        ' The check reads the shared GCON.syKonstanten.gCnn, not the local db object.
        If Not GCON.syKonstanten.gCnn.State = ConnectionState.Open Then
            Logfill("FEHLER: Datenbank konnte nicht geöffnet werden: " & GCON.syKonstanten.gCnn.ConnectionString)
            Exit Sub
        End If
        Logfill(PelvetorDB1 & "  ||  " & PelvetorDB1)

        ' The service user must be set and the database connected before the code table is
        ' initialised, and both happen before any address is read.
        If GCON.syKonstanten.gWinUser = "" Then GCON.syKonstanten.gWinUser = "*SERVICE"
        GBO.A_BO.InitCodetabelle("")

        While nMoreItems

            Try
                Dim findResults As Microsoft.Exchange.WebServices.Data.FindItemsResults(Of Microsoft.Exchange.WebServices.Data.Item)
                findResults = ExService.FindItems(lFolder.Id, ItemView1)

                For Each contact In findResults.Items
                    ' Distribution lists and other items that are not contacts are skipped.
                    If Not TypeOf contact Is Microsoft.Exchange.WebServices.Data.Contact Then Continue For
                    oContakt = CType(contact, Microsoft.Exchange.WebServices.Data.Contact)
                    Try
                        ' A missing property leaves vADnr as Nothing, and an exception sets it to
                        ' "". Either way Len gives 0, and the contact is reported as "C add".
                        oContakt.TryGetProperty(Of String)(FilterProp_Entry, vADnr)
                    Catch ex As Exception
                        vADnr = ""
                    End Try

                    With oContakt
                        Try
                            ' Only Normal contacts are compared: private, personal and
                            ' confidential ones are not, nor are contacts with an empty display
                            ' name.
                            If .Sensitivity = Sensitivity.Normal And .DisplayName <> "" Then

                                If Len(vADnr) = 0 Then
                                    Logfill("C add - " & .Subject & " (" & vADnr & ")")
                                Else
                                    Dim lAdresse As New GBO.ADRESSE

                                    lAdresse = GBO.ADRESSE.Read_ADRESSE(vADnr, False)
                                    If lAdresse Is Nothing Then
                                        Logfill("C erg - " & .Subject & " (" & vADnr & ") " & .Id.ToString)

                                    Else
                                        ' Both timestamps are formatted to the same zero-padded
                                        ' pattern, so comparing the strings gives the same order
                                        ' as comparing the times. For example, 09:05:00 sorts
                                        ' before 10:00:00. Precision stops at seconds, so a change
                                        ' within the same second does not count as newer.
                                        If Format(.LastModifiedTime, "yyyy.MM.dd HH:mm:ss") > lAdresse.ADaeda.ToString("yyyy.MM.dd HH:mm:ss") Then
                                            Logfill("C chg - " & .Subject & " | " & lAdresse.ADsube & " (" & lAdresse.ADadnr & ") - " & Format(.LastModifiedTime, "yyyy.MM.dd HH:mm:ss") & " > " & lAdresse.ADaeda.ToString("yyyy.MM.dd HH:mm:ss") & " | " & .Id.ToString)
                                        End If
                                    End If
                                End If
                            End If

                        Catch ex As Exception
                            ' A failure on one contact is printed only to the console, and the
                            ' loop moves on to the next contact.
                            Console.WriteLine("Fehler bei " & oContakt.DisplayName & vbCrLf & ex.ToString)
                        End Try
                    End With

                Next

                nMoreItems = findResults.MoreAvailable

                If nMoreItems Then
                    ' The offset step must equal the page size of 50 set on ItemView1. The loop
                    ' ends when MoreAvailable turns false or a search fails.
                    ItemView1.Offset += 50
                    Console.WriteLine("Page #{0}", ItemView1.Offset / 50)
                End If

            Catch ex As Exception
                ' A failed search ends the loop, so the remaining pages are not read.
                Console.WriteLine("Error: {0}", ex.Message)
                nMoreItems = False
            End Try

        End While

    End Sub


End Class
