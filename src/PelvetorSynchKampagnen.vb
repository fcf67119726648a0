' Imports mail from Exchange mailboxes into campaign records, one pass over every campaign whose
' date range includes today. Verarbeite_Kampagnen opens a Redemption session per active campaign
' and picks a folder by the campaign's direction code. For each mail not yet stamped with the
' campaign name, it writes a response record. If filing is enabled, it also saves the mail as a
' .msg file, registers it as a stored document and a business case, and links the participants.
' Finally it stamps and saves the mail so later runs skip it. Logfill writes all progress into a
' daily log file beside the assembly, and needs the shared application path that
' Verarbeite_Kampagnen sets first.
Imports System.IO
Imports GCON.syFunktionen
Imports GCON.syKonstanten

Public Class PelvetorSynchKampagnen
    ''' <summary>
    ''' Shared by all instances and set on each call of Verarbeite_Kampagnen; Logfill reads it
    ''' without a null check, so logging before that call fails.
    ''' </summary>
    Private Shared xApplPath As String
    Private Shared xDebug As Boolean
    Dim EventLog As Object

    Public Sub Verarbeite_Kampagnen(nFilePath As String, nMailablage As Boolean, nMailbox As String, nServer As String, nDebug As Boolean)

        ' CodeBase is a URI string, and Logfill strips its scheme prefix before building the log
        ' path.
        xApplPath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase)
        xDebug = nDebug

        Dim xPar As New GBO.Parameter
        ' The campaign parameter record switches the whole run: only x1 = "J" enables it, and x2
        ' is used below as the Exchange server for non-"O" campaigns.
        xPar.Code_lesen("*PAR", "KMP")
        If xPar.x1 <> "J" Then
            Exit Sub
        End If
        '   Ablagepfad übernehmen
        If Len(Trim(nFilePath)) > 0 Then
            gFilePath = nFilePath
        Else
            nMailablage = False
        End If

        Dim xKAMPs As New GBO.KAMPListe
        ' Empty filters load the full campaign list, which is then read by 1-based index up to
        ' Count_KAMP.
        xKAMPs.Load_KAMP_Liste("", "")

        If xKAMPs.Count_KAMP > 0 Then
            Logfill("", False)
            Logfill("Postfächer & Ordner verarbeiten - Start", False)
            Logfill("", False)
        End If

        For i As Long = 1 To xKAMPs.Count_KAMP
            Dim xKAMP As New GBO.KAMP
            xKAMP = xKAMPs.Get_KAMP(i)

            ' The yyyy/MM/dd pattern is zero-padded with the largest unit first, so plain string
            ' comparison orders these values like dates. The range check is inclusive at both ends
            ' and ignores the time of day.
            Dim xDatHeuteS As String = Now.ToString("#yyyy/MM/dd#", System.Globalization.DateTimeFormatInfo.InvariantInfo)
            Dim xDatVonS As String = xKAMP.KPdatvon.ToString("#yyyy/MM/dd#", System.Globalization.DateTimeFormatInfo.InvariantInfo)
            Dim xDatBisS As String = xKAMP.KPdatbis.ToString("#yyyy/MM/dd#", System.Globalization.DateTimeFormatInfo.InvariantInfo)
            If xDatHeuteS >= xDatVonS And xDatHeuteS <= xDatBisS Then
                ' Written without a line end, so the message count logged after the folder loop
                ' lands on this same log line.
                Logfill("- " & xKAMP.KPbezeichnung & " ...", False)
                Dim rdoSession As New Redemption.RDOSession
                Try
                    ' Direction "O" logs on to the mailbox and server passed in by the caller.
                    ' Every other code logs on to the campaign's own address on the parameter
                    ' server. A logon failure skips to the next campaign.
                    If xKAMP.KPinout <> "O" Then rdoSession.LogonExchangeMailbox(xKAMP.KPmail, xPar.x2)
                    If xKAMP.KPinout = "O" Then rdoSession.LogonExchangeMailbox(nMailbox, nServer)
                Catch ex As Exception
                    Logfill("FEHLER: Keine Verbindung zu Exchange-Server " & xPar.x2 & "|" & xKAMP.KPmail & vbNewLine & ex.ToString, False)
                    Continue For
                End Try
                Dim rdoFolder As Redemption.RDOFolder
                Try
                    ' "O" searches all public folders for one whose FolderPath equals KPmail, "I"
                    ' takes the inbox and "A" the sent items. Any other code leaves rdoFolder
                    ' Nothing, which is handled below.
                    If xKAMP.KPinout = "O" Then rdoFolder = FindEmailFolder(rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olPublicFoldersAllPublicFolders).Folders, xKAMP.KPmail)
                    If xKAMP.KPinout = "I" Then rdoFolder = rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderInbox)
                    If xKAMP.KPinout = "A" Then rdoFolder = rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderSentMail)
                Catch ex As Exception
                    Logfill("", False)
                    Logfill("FEHLER: Ordner konnte nicht ermittelt werden." & vbNewLine & ex.ToString, False)
                    Logfill("", False)
                    Logfill("Dienst wird aufgrund eines MAPI-Fehlers neu gestartet", False)
                    Logfill("", False)
                    ' Terminates the whole process with exit code 1, so remaining campaigns and
                    ' the closing log lines are not processed.
                    Environment.Exit(1)
                    Exit For
                End Try
                ' Unlike an exception, a folder that was not found only skips this campaign; the
                ' restart text is logged but the process keeps running.
                If rdoFolder Is Nothing Then
                    Logfill("", False)
                    Logfill("FEHLER: Ordner konnte nicht ermittelt werden.", False)
                    Logfill("", False)
                    Logfill("Dienst wird aufgrund eines MAPI-Fehlers neu gestartet", False)
                    Logfill("", False)
                    Continue For
                Else
                    Trace.WriteLine(rdoFolder.Items.Count & " Mails in Postfach " & rdoFolder.Name)
                    Dim xCounter As Long = 0
                    Try
                        For Each xMailItem As Redemption.RDOMail In rdoFolder.Items
                            ' BillingInformation holds the campaign name once a mail has been
                            ' handled (set near the end of this loop), so this test is what keeps
                            ' a mail from being imported twice.
                            If xMailItem.BillingInformation <> xKAMP.KPbezeichnung Then
                                'Gelesene und ungelesene Items gesamt 
                                Dim oSafeMailItem As New Redemption.SafeMailItem
                                Dim xMailadr As String
                                Try
                                    oSafeMailItem.Item = xMailItem
                                    ' Incoming and public-folder mails use the sender's SMTP
                                    ' address, sent mails the first recipient's address. A mail
                                    ' without recipients throws here, is logged and is skipped
                                    ' unmarked.
                                    If xKAMP.KPinout = "I" Or xKAMP.KPinout = "O" Then
                                        xMailadr = oSafeMailItem.Item.Sender.SMTPAddress
                                    Else
                                        xMailadr = xMailItem.Recipients.Item(1).Address
                                    End If
                                Catch ex As Exception
                                    Logfill("FEHLER: Mailadresse konnte nicht ermittelt werden." & vbNewLine & ex.ToString, False)
                                    Logfill("", False)
                                    Continue For
                                End Try
                                Trace.WriteLine("Subject (Original)  = " & xMailItem.Subject & ", Format=" & xMailItem.BodyFormat)
                                Trace.WriteLine("Subject (SafeMail)  = " & oSafeMailItem.Item.Subject)

                                ' Counts mails whose address could be read, even if a later filing
                                ' step fails.
                                xCounter += 1

                                '   KAMPR aufbauen
                                Dim xKAMPR As New GBO.KAMPR
                                xKAMPR.KPRkid = xKAMP.KPkid
                                xKAMPR.KPRid = GBO.A_BO.GetNewRecordID("KPR")
                                xKAMPR.KPRtyp = "M"
                                xKAMPR.KPRdatum = oSafeMailItem.Item.ReceivedTime
                                xKAMPR.KPRmailtel = xMailadr
                                xKAMPR.KPRtext = "Betreff:" & vbTab & oSafeMailItem.Item.Subject & vbNewLine & vbNewLine & oSafeMailItem.Item.Body
                                Try
                                    ' Address lookup uses the lowercased mail address. A failed
                                    ' lookup is only traced, so the record is still inserted with
                                    ' whatever KPRadnr and KPRname hold.
                                    xKAMPR.KPRadnr = GBO.ADRESSE.GetF_ADadnr(xMailadr.ToLower, "")
                                    xKAMPR.KPRname = GBO.ADRESSE.GetF_ADsube(xKAMPR.KPRadnr, False)
                                    ' Names longer than 49 characters are cut to their first 49.
                                    If Len(xKAMPR.KPRname) > 49 Then xKAMPR.KPRname = xKAMPR.KPRname.Substring(0, 49)
                                Catch ex As Exception
                                    Trace.WriteLine(ex.ToString)
                                End Try
                                ' The response record is inserted before any filing step, so it
                                ' exists even when filing fails later.
                                xKAMPR.Insert_KAMPR(xKAMPR)

                                If nMailablage Then
                                    Dim xSavedMsgFile As String
                                    Try
                                        ' Long EntryIDs are shortened to their last 20 characters
                                        ' for the temp file name; for example, a 48-character ID
                                        ' keeps characters 28 to 47.
                                        If Len(xMailItem.EntryID) > 32 Then
                                            xSavedMsgFile = gUserApplPath & "\temp\" & xMailItem.EntryID.Substring(xMailItem.EntryID.Length - 20) & ".msg"
                                        Else
                                            xSavedMsgFile = gUserApplPath & "\temp\" & xMailItem.EntryID & ".msg"
                                        End If
                                        System.IO.Directory.CreateDirectory(gUserApplPath & "\temp")
                                        xMailItem.SaveAs(xSavedMsgFile)
                                    Catch ex As Exception
                                        Logfill("FEHLER: Mail konnte nicht gespeichert werden." & vbNewLine & ex.ToString, False)
                                        Logfill("", False)
                                        Continue For
                                    End Try


                                    '   Geschäftsfall aufbauen
                                    Dim xGFALL As New GBO.GFALL
                                    xGFALL.GFgfnummer = GBO.A_BO.GetNewRecordID("GF")
                                    ' Takes the first 100 characters of the subject and then drops
                                    ' leading blanks, so the title can be shorter than 100.
                                    xGFALL.GFbezeichnung = LTrim(Left(oSafeMailItem.Item.Subject, 100))
                                    xGFALL.GFbemerkung = Extract_Bodytext(xMailItem)
                                    xGFALL.GFdatum = xMailItem.ReceivedTime
                                    If xKAMP.KPinout = "I" Then
                                        ' Only inbox campaigns get template -2 and "eMail"; both
                                        ' "A" and "O" get -3 and "eMail Out".
                                        xGFALL.GFgfvorlagenr = -2
                                        xGFALL.GFvbez = "eMail"
                                    Else
                                        xGFALL.GFgfvorlagenr = -3
                                        xGFALL.GFvbez = "eMail Out"
                                    End If
                                    xGFALL.GFsortierung = "0"
                                    xGFALL.GFkategorie = "0"
                                    xGFALL.GFklasse = "0"
                                    Dim xSYSTORE As New GBO.SYSTORE

                                    Dim sFI As New System.IO.FileInfo(xSavedMsgFile)

                                    Dim xDocAblage As String
                                    Dim xStoreID As Long
                                    Dim xDocFilename As String

                                    Try
                                        xStoreID = GBO.A_BO.GetNewRecordID("ST")
                                        xDocFilename = CreateFileName(xKAMP.KPprojektnr, xGFALL.GFgfnummer, xStoreID, "GF", xGFALL.GFbezeichnung) & ".msg"
                                        ' gFilePath is joined to the file name without a
                                        ' separator, so the filing path must already end with one.
                                        xDocAblage = gFilePath & xDocFilename
                                        Trace.WriteLine("SavedMsgFile=" & xSavedMsgFile)
                                        Trace.WriteLine("DocAblage=" & xDocAblage)
                                        ' The temp .msg is copied into the filing path and then
                                        ' deleted; a copy failure skips the mail without stamping
                                        ' it.
                                        FileCopy(xSavedMsgFile, xDocAblage)
                                        If sFI.Exists Then sFI.Delete()
                                    Catch ex As Exception
                                        Logfill("Fehler beim Kopieren der MSG-Datei:" & vbNewLine & ex.ToString, False)
                                        Logfill("", False)
                                        Continue For
                                    End Try
                                    Try
                                        xSYSTORE.STstoreid = xStoreID
                                        xSYSTORE.SThnr = 1
                                        xSYSTORE.STtitel = xGFALL.GFbezeichnung
                                        xSYSTORE.STdatum = Now
                                        xSYSTORE.STfileorig = xSavedMsgFile
                                        xSYSTORE.STfilename = xDocFilename
                                        xSYSTORE.STfilesize = sFI.Length
                                        ' Strips the leading dot from the extension, so ".msg"
                                        ' becomes "msg".
                                        xSYSTORE.STfiletype = sFI.Extension.Substring(1, Len(sFI.Extension) - 1)
                                        If Not (xSYSTORE.Insert_SYSTORE(xSYSTORE)) Then
                                            Logfill("Fehler bei Insert_SYSTORE", False)
                                            Continue For
                                        End If
                                    Catch ex As Exception
                                        Logfill("Fehler bei Insert_SYSTORE" & vbNewLine & ex.ToString, False)
                                        Logfill("", False)
                                        Continue For
                                    End Try

                                    xGFALL.GFfiletype = xSYSTORE.STfiletype
                                    xGFALL.GFAart = "E"
                                    xGFALL.GFAvorlage = xSavedMsgFile
                                    xGFALL.GFAjournal = True
                                    xGFALL.GFAstoreid = xSYSTORE.STstoreid

                                    Try
                                        If Not (xGFALL.Insert_GFALL(xGFALL)) Then
                                            Logfill("Fehler bei Insert_GFALL", False)
                                            Logfill("", False)
                                            ' A failed case insert removes the case by its number
                                            ' before moving on to the next mail.
                                            GBO.A_BO.Geschäftsfall_löschen(xGFALL.GFgfnummer, 0)
                                            Continue For
                                        End If
                                    Catch ex As Exception
                                        Logfill("Fehler bei Insert_GFALL" & vbNewLine & ex.ToString, False)
                                        Logfill("", False)
                                        GBO.A_BO.Geschäftsfall_löschen(xGFALL.GFgfnummer, 0)
                                        Continue For
                                    End Try

                                    '   Teilnehmer zuordnen, falls vorhanden
                                    If xKAMPR.KPRadnr <> 0 Then
                                        Dim xGFVTL As New GBO.GFALL_VTL
                                        Try
                                            xGFVTL.GFVgfnummer = xGFALL.GFgfnummer
                                            xGFVTL.GFVadnr = xKAMPR.KPRadnr
                                            xGFVTL.GFVsort = Left(xKAMPR.KPRname, 50)
                                            xGFVTL.GFVzuskennz = "P"
                                            xGFVTL.GFVkopie = 0
                                            If Not (xGFVTL.Insert_GFALL_VTL_nocheck(xGFVTL)) Then
                                                Logfill("Fehler bei Insert_GFALL_VTL", False)
                                                GBO.A_BO.Geschäftsfall_löschen(xGFALL.GFgfnummer, 0)
                                                Continue For
                                            End If
                                        Catch ex As Exception
                                            Logfill("Fehler bei Insert_GFALL_VTL" & vbNewLine & ex.ToString, False)
                                            GBO.A_BO.Geschäftsfall_löschen(xGFALL.GFgfnummer, 0)
                                            Continue For
                                        End Try
                                    End If

                                    xKAMPR.KPRgfnummer = xGFALL.GFgfnummer
                                    ' Links the response record to the new case and clears its
                                    ' change date and user. Sent mails with a known address also
                                    ' get status "1".
                                    xKAMPR.KPRaeda = Nothing
                                    xKAMPR.KPRaeuser = ""
                                    If xKAMP.KPinout = "A" And xKAMPR.KPRadnr <> 0 Then
                                        xKAMPR.KPRstatus = "1"
                                    End If
                                    xKAMPR.Update_KAMPR_GF(xKAMPR)

                                    ' Additional recipients are linked only for sent mail with
                                    ' more than one recipient. The loop runs from 1 to Count and
                                    ' skips the address already linked as participant above.
                                    If xKAMP.KPinout = "A" And (xMailItem.Recipients.Count > 1) Then
                                        Dim xAr As Integer
                                        Try
                                            For xAr = 1 To xMailItem.Recipients.Count
                                                Dim xGFVTL As New GBO.GFALL_VTL
                                                Dim xAdrem As String = xMailItem.Recipients.Item(xAr).Address
                                                Dim xAdrname As String = xMailItem.Recipients.Item(xAr).Name
                                                '           eMailadressen können in ' eingeschlossen sein
                                                If Left(xAdrem, 1) = "'" Then
                                                    xAdrem = xAdrem.Substring(1, xAdrem.Length - 2)
                                                End If
                                                '           Nameszusätze können ' enthalten
                                                If Len(xAdrname) > 0 Then
                                                    xAdrname = xAdrname.Replace("'", "")
                                                End If
                                                xGFVTL.GFVgfnummer = xGFALL.GFgfnummer
                                                xGFVTL.GFVadnr = GBO.ADRESSE.GetF_ADadnr(xAdrem, xAdrname)
                                                If xGFVTL.GFVadnr = 0 Then
                                                    Try
                                                        ' When the displayed address gives no match, this
                                                        ' field of the safe recipient is read as a second
                                                        ' address and looked up again. Errors here are only
                                                        ' traced.
                                                        xAdrem = oSafeMailItem.Recipients.Item(xAr).Fields(&H39FE001E)
                                                        xGFVTL.GFVadnr = GBO.ADRESSE.GetF_ADadnr(xAdrem, xAdrname)
                                                    Catch ex As Exception
                                                        Trace.WriteLine("Fehler bei Zugriff auf &H39FE001E :" & ex.ToString)
                                                    End Try
                                                End If
                                                ' Zero means no match, and the primary participant's
                                                ' number is excluded so it is not linked twice.
                                                If xGFVTL.GFVadnr <> 0 And xGFVTL.GFVadnr <> xKAMPR.KPRadnr Then
                                                    xGFVTL.GFVsort = GBO.ADRESSE.GetF_ADsube(xGFVTL.GFVadnr, False)
                                                    xGFVTL.GFVzuskennz = "P"
                                                    xGFVTL.GFVkopie = 0
                                                    If Not (xGFVTL.Insert_GFALL_VTL_nocheck(xGFVTL)) Then
                                                        Logfill("Fehler bei Insert_GFALL_VTL (2)", False)
                                                        ' Leaves the recipient loop for the label at the end
                                                        ' of the mail loop body, skipping the stamping below
                                                        ' for this mail.
                                                        GoTo nxt
                                                    End If
                                                End If
                                            Next
                                        Catch ex As Exception
                                            ' Control reaches here from inside the recipient loop,
                                            ' but because the Try encloses that loop, Continue For
                                            ' moves on to the next mail.
                                            Logfill("Fehler bei Insert_GFALL_VTL (2)" & vbNewLine & ex.ToString, False)
                                            Continue For
                                        End Try
                                    End If
                                End If

                                Try
                                    ' Stamping with the campaign name, marking as read and saving
                                    ' is the last step. Any skip before it leaves the mail
                                    ' unstamped, so the filter above will pick it up again on a
                                    ' later call.
                                    xMailItem.BillingInformation = xKAMP.KPbezeichnung
                                    xMailItem.MarkRead(True)
                                    xMailItem.Save()
                                Catch ex As Exception
                                    Logfill("FEHLER: Mail konnte nicht gekennzeichnet werden." & vbNewLine & ex.ToString, False)
                                    Logfill("", False)
                                    Continue For
                                End Try
                            End If
' Target of the GoTo in the recipient loop; it ends the current mail's iteration.
nxt:


                        Next
                    Catch ex As Exception
                        Logfill("FEHLER bei Verarbeitung der Nachrichten." & vbNewLine & ex.ToString, False)
                        Logfill("", False)
                        Try
                            ' Dropping the references lets the Redemption objects be released
                            ' before the next campaign opens a new session.
                            rdoFolder = Nothing
                            rdoSession = Nothing
                        Catch

                        End Try
                        Continue For
                    End Try
                    ' Short mode appends the count to the campaign line written before the folder
                    ' loop, and the empty call that follows ends that line.
                    Logfill(xCounter & " neue Nachrichten.", True)
                    Logfill("", False)
                    Try
                        rdoFolder = Nothing
                        rdoSession = Nothing
                    Catch

                    End Try


                End If

            End If
        Next

        If xKAMPs.Count_KAMP > 0 Then
            Logfill("Postfächer & Ordner verarbeiten - Ende", False)
            Logfill("", False)
        End If

    End Sub

    ''' <summary>
    ''' Depth-first search through late-bound folder objects: each folder is compared by exact
    ''' FolderPath before its subfolders are searched. The first match is returned, and Nothing
    ''' comes back when no folder at any depth matches.
    ''' </summary>
    Private Function FindEmailFolder(ByVal nFolders As Object, ByVal ExFolder As String)

        For Each fldr In nFolders

            If fldr.FolderPath = ExFolder Then
                Return fldr
            End If
            If fldr.Folders.Count > 0 Then

                Dim xFolder = FindEmailFolder(fldr.Folders, ExFolder)
                If xFolder IsNot Nothing Then Return xFolder

            End If


        Next
        Return Nothing

    End Function

    ''' <summary>
    ''' Builds a plain-text header (sender, sent date and time, To, optional Cc, subject) followed
    ''' by the body. On any exception it only traces the error and falls off the end, so the result
    ''' is Nothing.
    ''' </summary>
    Private Function Extract_Bodytext(sMail As Object) As String
        Try
            Dim xBody As String = "Von: " & sMail.SenderName & " [" & sMail.SenderEmailAddress & "]" & vbNewLine &
                                  "Gesendet: " & sMail.SentOn.ToLongDateString & " | " & sMail.SentOn.ToLongTimeString & vbNewLine &
                                  "An: " & sMail.To & vbNewLine
            ' The Cc line is added only when the CC field is not empty.
            If sMail.CC <> "" Then xBody = xBody & "Cc: " & sMail.CC & vbNewLine
            xBody = xBody & "Betreff: " & sMail.Subject & vbNewLine & vbNewLine & sMail.Body
            Return xBody
        Catch ex As Exception
            Trace.WriteLine("MailIn" & vbTab & "-Error ... Fehler bei Extract Bodytext" & vbNewLine & ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Encodes to US-ASCII, which replaces each non-ASCII character with "?", then decodes those
    ''' bytes as UTF-8. The result is therefore the ASCII-reduced input; empty input returns an
    ''' empty string.
    ''' </summary>
    Private Function Unicode2UTF8(ByVal strData As String) As String

        Dim strOutData As String = String.Empty

        If strData <> String.Empty Then

            Trace.WriteLine(strData)
            Dim chrData As Byte() = System.Text.Encoding.GetEncoding("us-ascii").GetBytes(strData)
            strOutData = System.Text.Encoding.UTF8.GetString(chrData)
            Trace.WriteLine(strOutData)

        End If

        Return strOutData

    End Function

    ''' <summary>
    ''' Every message is written with Write, not WriteLine, so a log line only ends when an empty
    ''' message writes " " plus a line break. Callers follow each message with Logfill("").
    ''' </summary>
    Private Sub Logfill(lMsgText As String, Optional xShort As Boolean = False)
        ' CodeBase is a URI, so GetDirectoryName gives e.g. "file:\C:\App", and Substring(6)
        ' strips "file:\" to leave "C:\App". A new log file is started each day as
        ' ZendaVia_yyyyMMdd.log.
        Dim xLogfile As String = (PelvetorSynchKampagnen.xApplPath.Substring(6) & "\Log\ZendaVia_" & Now.Year & Format(Now.Month, "00") & Format(Now.Day, "00") & ".log").Replace("\"c, System.IO.Path.DirectorySeparatorChar)

        Try
            If File.Exists(xLogfile) Then
                Dim fi As New FileInfo(xLogfile)
                ' A log file larger than 20,000,000 bytes is deleted, and the next write starts a
                ' fresh file for the day. Errors in this check are ignored.
                If fi.Length > 20000000 Then
                    fi.Delete()
                End If
            End If
        Catch ex As Exception

        End Try

        Try
            ' Both branches write the same way: the first branch creates the file, the second
            ' appends to it. Full mode prefixes the date and time, tab-separated, while short mode
            ' prefixes a single space. Write errors are swallowed, so logging never stops the
            ' import.
            If File.Exists(xLogfile) = False Then
                Dim objWriter As New StreamWriter(xLogfile)
                If lMsgText.Length > 0 Then
                    If xShort = False Then objWriter.Write(Now.ToShortDateString & vbTab & Now.ToLongTimeString & vbTab & lMsgText)
                    If xShort Then objWriter.Write(" " & lMsgText)
                Else
                    objWriter.WriteLine(" ")
                End If
                objWriter.Close()
            Else
                Dim objWriter As StreamWriter = File.AppendText(xLogfile)
                If lMsgText.Length > 0 Then
                    If xShort = False Then objWriter.Write(Now.ToShortDateString & vbTab & Now.ToLongTimeString & vbTab & lMsgText)
                    If xShort Then objWriter.Write(" " & lMsgText)
                Else
                    objWriter.WriteLine(" ")
                End If
                objWriter.Close()
            End If
        Catch ex As Exception

        End Try
    End Sub


End Class
