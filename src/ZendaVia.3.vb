' Turns one incoming Exchange mail into a campaign response record (KAMPR), a business case
' (GFALL) with the mail stored as an .eml file, and, when the sender's address is known, a
' participant link. The method binds the full message and saves its MIME content to a temp file.
' It then fills KAMPR from the sender domain, the code positions, and the first XML attachment or
' a PDF form, and applies fixed sender/subject rules and user/area fallbacks. Only after
' Insert_KAMPR succeeds are the file store, GFALL and link rows written. It finally calls
' Update_KAMPR_GF and moves the mail to Deleted Items, while any earlier failure logs and returns
' with the mail left in place.
Imports System.IO
Imports System.Text
Imports GCON
Imports GBO
Imports GCON.syFunktionen
Imports GCON.syKonstanten
Imports iTextSharp.text.pdf
Imports iTextSharp.text.pdf.parser
Imports Microsoft.Exchange.WebServices.Data
Imports System.Xml
Imports System.Text.RegularExpressions

Partial Public Class ZendaVia
    Inherits System.ServiceProcess.ServiceBase


#Region "Methode"
    ''' <summary>
    ''' rKAMP supplies the campaign id and the project number used in the stored file name; lCTP is
    ''' read 1-based, and each entry's CTPmemo1 holds "domain|project address|area".
    ''' </summary>
    Private Sub Anfrage_verarbeiten(ByVal email As EmailMessage, ByVal rKAMP As KAMP, ByVal lCTP As CODE_POSListe)
        Dim mStore As New SYSTORE
        Dim Kunden_Email As String = ""
        ' Binding with this set fetches the MIME content, both bodies, To/Cc recipients and
        ' attachments, which later steps read from IncomeMail rather than from email.
        Dim eMailPropSet As New PropertySet(
      ItemSchema.MimeContent,
      ItemSchema.TextBody,
      ItemSchema.Body,
      EmailMessageSchema.ToRecipients,
      EmailMessageSchema.CcRecipients,
      EmailMessageSchema.Attachments)
        Dim IncomeMail As EmailMessage = EmailMessage.Bind(ExService, email.Id, eMailPropSet)
        ' The temp file name is fixed, so each call overwrites it; the file is later copied into
        ' the file store and deleted.
        Dim EMLTempFile = gTempPath + "\emailanfrage.eml"
        Using emlStream = New FileStream(EMLTempFile, FileMode.Create, FileAccess.Write)
            emlStream.Write(IncomeMail.MimeContent.Content, 0, IncomeMail.MimeContent.Content.Length)
        End Using
        Dim KAMPR As New KAMPR
        KAMPR.KPRkid = rKAMP.KPkid
        KAMPR.KPRid = A_BO.GetNewRecordID("KPR")
        KAMPR.KPRtyp = "M"
        KAMPR.KPRart = "0"    'noch nicht zugeordnet
        KAMPR.KPRtext = email.Subject
        KAMPR.KPRdatum = email.DateTimeReceived
        ' HTML bodies are stored HTML-encoded, text bodies as they are.
        If IncomeMail.Body.BodyType = BodyType.HTML Then
            KAMPR.KPRmailbody = System.Net.WebUtility.HtmlEncode(IncomeMail.Body)
        Else
            KAMPR.KPRmailbody = IncomeMail.TextBody
        End If
        KAMPR.KPRprojektnr = 0
        KAMPR.KPReinheitennr = ""
        KAMPR.KPRbereich = "0"
        Try
            KAMPR.KPRherkunft = email.Sender.Address.Substring(email.Sender.Address.LastIndexOf("@") + 1)
        Catch
        End Try

        ' The first matching code position wins; later steps (XML region, project, fixed rules)
        ' may still override the area set here.
        For i As Long = 1 To lCTP.Count_CODE_POS
            Dim ctp As New CODE_POS
            ctp = lCTP.Get_CODE_POS(i)
            Dim mail As String = ""
            Dim projektAdresse As String = ""
            Dim mbereich As String = ""
            Try
                ' For a memo "d|p|b" this gives mail=d, projektAdresse=p, mbereich=b; with fewer
                ' than three parts the indexing throws inside the Try and keeps only the parts
                ' read so far.
                mail = ctp.CTPmemo1.Split("|")(0)
                projektAdresse = ctp.CTPmemo1.Split("|")(1)
                mbereich = ctp.CTPmemo1.Split("|")(2)
            Catch
            End Try
            If mail <> "" Then
                ' The match is a case-insensitive suffix test on the sender address. KPRherkunft
                ' is overwritten with the memo domain even when no recipient matches below, and
                ' scanning then continues with the next position.
                If email.Sender IsNot Nothing AndAlso email.Sender.Address.ToLower().EndsWith(mail.ToLower()) Then
                    KAMPR.KPRherkunft = mail.ToLower()
                    ' "*" gives every mail from that domain the position's area, with no recipient
                    ' check, and stops the scan.
                    If projektAdresse = "*" Then
                        KAMPR.KPRbereich = mbereich
                        Exit For
                    End If
                    ' Otherwise the project address must appear in To or Cc; a hit sets area and
                    ' user and jumps past the rest of the scan.
                    For Each emailAdresse As EmailAddress In IncomeMail.ToRecipients
                        If emailAdresse.Address.ToLower() = projektAdresse.ToLower() Then
                            KAMPR.KPRbereich = mbereich
                            KAMPR.KPRuser = BENUTZER.GetF_USRbenutzer(projektAdresse)
                            GoTo Weiter
                        End If
                    Next
                    For Each emailAdresse As EmailAddress In IncomeMail.CcRecipients
                        If emailAdresse.Address.ToLower() = projektAdresse.ToLower() Then
                            KAMPR.KPRbereich = mbereich
                            KAMPR.KPRuser = BENUTZER.GetF_USRbenutzer(projektAdresse)
                            GoTo Weiter
                        End If
                    Next
                End If
            End If
        Next
Weiter:
        ' At most one XML attachment is processed, because its branch ends with Exit For; the PDF
        ' branch applies only to one fixed origin/subject combination.
        For Each mailAttachment As Attachment In IncomeMail.Attachments
            ' XML is recognised by a content type containing "xml" or a name ending in ".xml"
            ' (case-sensitive).
            If TypeOf mailAttachment Is Microsoft.Exchange.WebServices.Data.FileAttachment AndAlso (mailAttachment.ContentType.Contains("xml") Or mailAttachment.Name.EndsWith(".xml")) Then
                KAMPR.KPRart = "VK"
                Dim fileAtt As FileAttachment = TryCast(mailAttachment, FileAttachment)
                ' Path.GetFileName drops any directory part of the attachment name, so the file is
                ' written inside gTempPath.
                Dim attFile As String = gTempPath + "\" + Path.GetFileName(fileAtt.Name)
                fileAtt.Load(attFile)
                Try
                    ' The first parse stores a namespace-free, HTML-encoded copy of the XML in
                    ' KPRxml; without a DOCTYPE, DocumentType is Nothing and the swallowed
                    ' exception skips its removal.
                    Dim body = System.Xml.Linq.XDocument.Load(attFile)
                    Try
                        body.DocumentType.Remove()
                    Catch
                    End Try
                    KAMPR.KPRxml = System.Net.WebUtility.HtmlEncode(RemoveAllNamespaces(System.Xml.Linq.XElement.Parse(body.ToString)).ToString)
                Catch ex As Exception
                    KAMPR.KPRxml = "* Fehler bei einlesen des XML-Inhalts"
                End Try
                ' A second parse with XmlDocument serves the element lookups; with XmlResolver set
                ' to Nothing, external resources are not resolved. A load failure abandons the
                ' mail before anything is inserted.
                Dim doc As New XmlDocument()
                doc.XmlResolver = Nothing
                Try
                    doc.Load(attFile)
                Catch ex As Exception
                    Logfill("FEHLER beim Einlesen der XML-Datei:   " + Kunden_Email + " | " + email.Subject + vbCrLf + ex.ToString)
                    Exit Sub
                End Try
                Dim formelement As XmlElement
                Try
                    ' The child indexer returns Nothing for an absent element; a missing root
                    ' makes the chained lookup throw, which is caught, leaving formelement
                    ' Nothing.
                    formelement = doc("openimmo_feedback")("objekt")
                    If formelement Is Nothing Then formelement = doc("openimmo_feedback")("object")
                Catch
                End Try
                ' Kunden_Email is still empty at this point, so the log shows only the subject.
                If formelement Is Nothing Then
                    Logfill("FEHLER beim Einlesen der XML-Datei:   " + Kunden_Email + " | " + email.Subject + vbCrLf + _
                            "XML nicht im Standard Openimmo-Feedback Format")
                    Exit Sub
                End If
                Try
                    ' The region element, when present, replaces the area found from the code
                    ' positions.
                    KAMPR.KPRbereich = formelement("region").InnerText
                Catch
                End Try
                Dim vProjekt As String = "0"
                Dim vEinheit As String = ""
                Dim vObjektNr As String = ""
                Dim vPortalObjektNr As String = ""
                Try
                    vObjektNr = formelement("oobj_id").InnerText
                Catch
                End Try
                Try
                    vPortalObjektNr = formelement("portal_obj_id").InnerText
                Catch
                End Try
                ' Project and unit come from the WWW entry for the object id. Failing that, the id
                ' is split at "-": "123-4A" gives project "123" and unit "4A", and an id without
                ' "-" yields itself as the unit, since IndexOf returns -1.
                If vObjektNr <> "" Then
                    Dim mWWW As New WWW
                    If vObjektNr <> "" Then mWWW = mWWW.Read_WWW(vObjektNr)
                    If Not mWWW Is Nothing Then
                        vProjekt = mWWW.WWprojektnr
                        vEinheit = mWWW.WWeinheitennr
                    End If
                    If vProjekt = "0" Then
                        Try
                            vProjekt = vObjektNr.Split("-")(0)
                        Catch
                        End Try
                        Try
                            vEinheit = vObjektNr.Substring(vObjektNr.IndexOf("-") + 1)
                        Catch
                        End Try
                    End If
                    Try
                        ' The project is taken only if a PROJEKT record exists, and its area then
                        ' replaces the region; the unit is kept only if a matching TOPS record
                        ' exists.
                        If syFunktionen.IsNumeric(vProjekt) Then
                            Dim mProjekt As New PROJEKT
                            mProjekt = mProjekt.Read_PROJEKT(vProjekt)
                            If Not mProjekt Is Nothing Then
                                KAMPR.KPRprojektnr = vProjekt
                                KAMPR.KPRbereich = mProjekt.PJbereich
                            End If
                            Dim mTops As New TOPS
                            mTops = mTops.Read_TOPS(vProjekt, vEinheit, "")
                            If Not mTops Is Nothing Then KAMPR.KPReinheitennr = vEinheit
                        End If
                    Catch ex As Exception
                    End Try
                Else
                End If

                ' Each contact field is optional; a missing element throws inside its own Try and
                ' leaves that field untouched.
                Dim mKonsument As XmlElement
                mKonsument = formelement("interessent")
                If Not mKonsument Is Nothing Then
                    Try
                        Kunden_Email = mKonsument("email").InnerText
                    Catch
                    End Try
                    Try
                        ' The address number is looked up by the lowercased e-mail; a failing
                        ' lookup leaves KPRadnr unchanged.
                        KAMPR.KPRadnr = ADRESSE.GetF_ADadnr(Kunden_Email.ToLower(), "")
                    Catch
                    End Try
                    KAMPR.KPRmailtel = Kunden_Email
                    Try
                        ' A phone number is appended as "mail | phone".
                        If mKonsument("tel").InnerText <> "" Then KAMPR.KPRmailtel = KAMPR.KPRmailtel + " | " + Trim(mKonsument("tel").InnerText)
                    Catch
                    End Try
                    Try
                        KAMPR.KPRname = Trim(mKonsument("vorname").InnerText + " " + mKonsument("nachname").InnerText)
                    Catch
                    End Try
                    Try
                        ' The salutation, when not blank, is prefixed to the name.
                        If Trim(mKonsument("anrede").InnerText) <> "" Then KAMPR.KPRname = Trim(mKonsument("anrede").InnerText) + " " + KAMPR.KPRname
                    Catch
                    End Try
                    Try
                        ' Literal backslash-r and backslash-n sequences in the text are turned
                        ' into real CR and LF characters.
                        KAMPR.KPRbemerkungen = Trim(mKonsument("anfrage").InnerText).Replace("\r", vbCr).Replace("\n", vbLf)
                    Catch
                    End Try
                End If
                Exit For
            ElseIf KAMPR.KPRherkunft = "wixforms.com" And (KAMPR.KPRtext.ToLower.Contains("carat") Or KAMPR.KPRtext.ToLower.Contains("annelies q.")) Then
                If TypeOf mailAttachment Is Microsoft.Exchange.WebServices.Data.FileAttachment AndAlso (mailAttachment.ContentType.Contains("pdf") Or mailAttachment.Name.EndsWith(".pdf")) Then
                    Dim fileAtt As FileAttachment = TryCast(mailAttachment, FileAttachment)
                    Dim attFile As String = gTempPath + "\" + Path.GetFileName(fileAtt.Name)
                    fileAtt.Load(attFile)
                    Try
                        Using reader As New PdfReader(attFile)
                            Dim pages = reader.NumberOfPages

                            ' Only the first page is read, because Exit For at the end of the page
                            ' loop leaves after one pass.
                            For pageNumber As Integer = 1 To pages
                                Dim pageText As String = PdfTextExtractor.GetTextFromPage(reader, pageNumber)
                                Dim lines As String() = pageText.Split(New String() {vbLf}, StringSplitOptions.RemoveEmptyEntries)
                                Dim InMessage As Boolean
                                For Each line As String In lines
                                    Try
                                        ' Each label's length is the Substring offset: "First
                                        ' name*: " has 13 characters, so Substring(13) yields the
                                        ' value.
                                        If line.StartsWith("First name*: ") Then KAMPR.KPRname = line.Substring(13).Trim() + " "
                                        If line.StartsWith("Last name*: ") Then KAMPR.KPRname = KAMPR.KPRname + line.Substring(12).Trim()
                                        If line.StartsWith("E-mail*: ") Then
                                            KAMPR.KPRmailtel = line.Substring(9).Trim()
                                            KAMPR.KPRadnr = ADRESSE.GetF_ADadnr(KAMPR.KPRmailtel.ToLower(), "")
                                        End If
                                        If line.StartsWith("Phone*: ") Then KAMPR.KPRmailtel = KAMPR.KPRmailtel & " | " & line.Substring(8).Trim()
                                        If line.StartsWith("I have read") Then
                                            InMessage = False
                                        End If
                                        If line.StartsWith("Herkunft Anfrage") Then
                                            InMessage = False
                                            ' The project number is the text after the last "-",
                                            ' or after the last "/" if no "-" occurs past the
                                            ' start: "Herkunft Anfrage x/12" gives 12.
                                            Dim splitindex As Long = Trim(line).LastIndexOf("-")
                                            If splitindex <= 0 Then
                                                splitindex = Trim(line).LastIndexOf("/")
                                            End If
                                            Dim herkunftprojekt As String
                                            If splitindex > 0 Then herkunftprojekt = Trim(line).Substring(splitindex + 1)
                                            Dim zprojekt As Integer
                                            ' A non-numeric tail sets a fixed project number only
                                            ' when the line contains the given marker text.
                                            If Integer.TryParse(herkunftprojekt, zprojekt) Then
                                                KAMPR.KPRprojektnr = zprojekt
                                            Else
                                                If line.Contains("munich-living") Then KAMPR.KPRprojektnr = 919
                                            End If
                                        End If
                                        If InMessage Then KAMPR.KPRbemerkungen = Trim(KAMPR.KPRbemerkungen + " " + line)
                                        If line.StartsWith("Message (optional): ") Or line.StartsWith("Nachricht (optional): ") Then
                                            KAMPR.KPRbemerkungen = Trim(line.Substring(line.IndexOf(": ") + 2))
                                            InMessage = True
                                        End If
                                    Catch ex As Exception
                                    End Try
                                Next
                                Exit For
                            Next
                        End Using
                    Catch ex As Exception

                    End Try
                End If
            End If
        Next
        ' These fixed rules run after the attachments, so they override earlier area, kind and
        ' project values; an exception anywhere in the Try skips the remaining rules.
        With KAMPR
            Try
                If .KPRherkunft = "wixforms.com" And .KPRtext.ToLower.Contains("elysion") Then
                    .KPRbereich = "010"
                    .KPRart = "VK"
                    .KPRprojektnr = 876
                End If
                If .KPRherkunft = "wixforms.com" And (.KPRtext.ToLower.Contains("carat") Or .KPRtext.ToLower.Contains("annelies q.")) Then
                    .KPRbereich = "020"
                    .KPRart = "VK"
                End If
                If .KPRherkunft = "gmail.com" And (.KPRtext.ToLower.Contains("meta ads")) Then
                    .KPRart = "VK"
                    Dim mProjekt As New PROJEKT
                    Dim PJNR As Long
                    Try
                        ' The subject's first word is converted to a Long; non-numeric text throws
                        ' and is caught, so PJNR stays 0.
                        PJNR = .KPRtext.Split(" ")(0)
                    Catch
                    End Try
                    mProjekt = mProjekt.Read_PROJEKT(PJNR)
                    If Not mProjekt Is Nothing Then
                        .KPRprojektnr = mProjekt.PJprojektnr
                        .KPRbereich = mProjekt.PJbereich
                    End If
                End If

                If .KPRherkunft = "profin.at" And .KPRtext.ToLower.Contains("roomeo") Then
                    .KPRbereich = "044"
                    .KPRart = "VK"
                    .KPRprojektnr = 807
                End If
                If .KPRherkunft = "newhome.ch" Then
                    .KPRbereich = "041"
                    .KPRart = "VK"
                End If

                If .KPRherkunft = "gmail.com" And (.KPRtext.ToLower.Contains("meta ads")) Then
                    .KPRart = "VK"
                    Dim vProjekt As String
                    Try
                        vProjekt = .KPRtext.Split(" ")(0)
                    Catch
                    End Try
                    Dim mProjekt As New PROJEKT
                    mProjekt = mProjekt.Read_PROJEKT(vProjekt)
                    If Not mProjekt Is Nothing Then
                        .KPRprojektnr = mProjekt.PJprojektnr
                        .KPRbereich = mProjekt.PJbereich
                    End If
                End If
            Catch ex As Exception
            End Try

            ' A record with a project but no user is marked "VK", and the user is taken from the
            ' address e-mail of the project's WWW entry ("P", project, "*").
            If .KPRprojektnr > 0 And .KPRuser = "" Then
                .KPRart = "VK"
                Dim mWWW As New WWW
                mWWW = mWWW.Read_WWW("P", .KPRprojektnr, "*")
                If Not mWWW Is Nothing Then
                    Dim mADR As New ADRESSE
                    mADR = ADRESSE.Read_ADRESSE(mWWW.WWadnr, False)
                    If Not mADR Is Nothing Then .KPRuser = BENUTZER.GetF_USRbenutzer(mADR.ADemail)
                End If
            End If
            ' When program option x3 is "J", the user falls back to memo 2 of the BEREICH code for
            ' the area.
            If .KPRuser = "" And Programmoptionen.PARKMP.x3 = "J" Then .KPRuser = LadeCodeMemo2("BEREICH", .KPRbereich)
            ' Last fallback: the first To recipient that maps to a user; later recipients are
            ' skipped once KPRuser is set.
            For Each emailAdresse As EmailAddress In IncomeMail.ToRecipients
                If .KPRuser = "" Then
                    .KPRuser = BENUTZER.GetF_USRbenutzer(emailAdresse.Address.ToLower)
                End If
            Next
            ' An area still at "0" takes the user's default area unless that is "0" too.
            If .KPRbereich = "0" And .KPRuser <> "" Then
                Dim mUSR As New BENUTZER
                mUSR = mUSR.Read_BENUTZER(.KPRuser, False)
                If Not mUSR Is Nothing Then
                    If mUSR.USRbereichStd <> "0" Then
                        .KPRbereich = mUSR.USRbereichStd
                    End If
                End If
            End If
            ' With no remarks, the HTML-decoded text body is used. Tags are then stripped
            ' non-greedily, so "<b>Hi</b>" gives "Hi".
            If .KPRbemerkungen = "" Then .KPRbemerkungen = System.Net.WebUtility.HtmlDecode(IncomeMail.TextBody)
            .KPRbemerkungen = System.Text.RegularExpressions.Regex.Replace(.KPRbemerkungen, "<.*?>", "")
            ' If the insert fails, nothing else is written; the log line is "origin domain |
            ' customer e-mail | subject".
            If .Insert_KAMPR(KAMPR) Then
                Logfill(If(email.Sender Is Nothing, "", email.Sender.Address.ToLower().Substring(email.Sender.Address.LastIndexOf("@") + 1)) + " | " + Kunden_Email + " | " + email.Subject)
            Else
                Logfill("FEHLER bei: " + If(email.Sender Is Nothing, "", email.Sender.Address.ToLower().Substring(email.Sender.Address.LastIndexOf("@") + 1)) + " | " + Kunden_Email + " | " + email.Subject)
                Exit Sub
            End If
        End With

        Dim rGFALL As New GFALL
        rGFALL.GFgfnummer = GetNewRecordID("GF")
        ' The business case title is the subject, cut to 100 characters with leading spaces
        ' removed.
        rGFALL.GFbezeichnung = LTrim(Left(email.Subject, 100))
        rGFALL.GFprojektnr = KAMPR.KPRprojektnr
        rGFALL.GFbemerkung = KAMPR.KPRbemerkungen
        rGFALL.GFdatum = email.DateTimeReceived
        rGFALL.GFgfvorlagenr = -2       'MailFax
        rGFALL.GFvbez = "eMail"
        rGFALL.GFsortierung = "0"
        rGFALL.GFkategorie = "0"
        rGFALL.GFklasse = "0"

        mStore = New SYSTORE()
        Dim fi = New FileInfo(EMLTempFile)
        Dim StoreFile As String
        Dim StoreFileName As String
        Dim STid As Long
        Try
            STid = GetNewRecordID("ST")
            ' The store name joins the campaign project, business case number, store id, "GF" and
            ' the first 50 title characters, then ".eml".
            StoreFileName = CreateFileName(rKAMP.KPprojektnr, rGFALL.GFgfnummer, STid, "GF", Left(rGFALL.GFbezeichnung, 50)) + ".eml"
            StoreFile = gFilePath + StoreFileName
            Trace.WriteLine("SavedMsgFile=" + EMLTempFile)
            Trace.WriteLine("DocAblage=" + StoreFile)

            ' A failed copy returns before any SYSTORE or GFALL row exists, although the KAMPR row
            ' is already inserted.
            FileCopy(EMLTempFile, StoreFile)
            If fi.Exists Then fi.Delete()
        Catch ex As Exception
            Logfill("Fehler beim Kopieren der EML-Datei:" + ControlChars.NewLine + ex.ToString)
            Logfill("")
            Exit Sub
        End Try
        Try
            mStore.STstoreid = STid
            mStore.SThnr = 1
            mStore.STtitel = rGFALL.GFbezeichnung
            mStore.STdatum = Now
            mStore.STfileorig = EMLTempFile
            mStore.STfilename = StoreFileName
            mStore.STfilesize = fi.Length
            ' The type is the extension without its dot: ".eml" gives "eml".
            mStore.STfiletype = fi.Extension.Substring(1, Len(fi.Extension) - 1)

            If mStore.Insert_SYSTORE(mStore) = False Then
                Logfill("Fehler bei Insert_SYSTORE")
                Exit Sub
            End If
        Catch ex As Exception
            Logfill("Fehler bei Insert_SYSTORE" + ControlChars.NewLine + ex.ToString)
            Logfill("")
            Exit Sub
        End Try
        ' The GFA fields tie the business case to the stored file through STid.
        rGFALL.GFfiletype = mStore.STfiletype
        rGFALL.GFAart = "E"
        rGFALL.GFAvorlage = EMLTempFile
        rGFALL.GFAjournal = -1
        rGFALL.GFAstoreid = STid

        Try
            If rGFALL.Insert_GFALL(rGFALL) = False Then
                Logfill("Fehler bei Insert_GFALL")
                Logfill("")
                ' After a failed GFALL insert, Geschäftsfall_löschen removes whatever part of the
                ' business case was created.
                Geschäftsfall_löschen(rGFALL.GFgfnummer, 0)
                Exit Sub
            End If
        Catch ex As Exception
            Logfill("Fehler bei Insert_GFALL" + ControlChars.NewLine + ex.ToString)
            Logfill("")
            Geschäftsfall_löschen(rGFALL.GFgfnummer, 0)
            Exit Sub
        End Try

        ' A participant row is added only when an address number was found; its sort text is the
        ' first 50 characters of the name.
        If KAMPR.KPRadnr <> 0 Then
            Dim rV As New GFALL_VTL
            Try
                rV.GFVgfnummer = rGFALL.GFgfnummer
                rV.GFVadnr = KAMPR.KPRadnr
                rV.GFVsort = Left(KAMPR.KPRname, 50)
                rV.GFVzuskennz = "P"
                rV.GFVkopie = 0
                If rV.Insert_GFALL_VTL_nocheck(rV) = False Then
                    Logfill("Fehler bei Insert_GFALL_VTL")
                    Geschäftsfall_löschen(rGFALL.GFgfnummer, 0)
                    Exit Sub
                End If
            Catch ex As Exception
                Logfill("Fehler bei Insert_GFALL_VTL" + ControlChars.NewLine + ex.ToString)
                Geschäftsfall_löschen(rGFALL.GFgfnummer, 0)
                Exit Sub
            End Try
        End If
        ' Writing the business case number back links the campaign record to the new business
        ' case.
        KAMPR.KPRgfnummer = rGFALL.GFgfnummer
        KAMPR.Update_KAMPR_GF(KAMPR)
        Try
            ' The mail is marked read and moved to Deleted Items only after every step above
            ' succeeded; a failure here is only logged.
            email.IsRead = True
            email.Delete(DeleteMode.MoveToDeletedItems)
        Catch ex As Exception
            Logfill("FEHLER: Mail konnte nicht gelöscht werden." + ControlChars.NewLine + ex.ToString)
            Logfill("")
        End Try
    End Sub
#End Region

End Class
