' Runs as a Windows service, or inside a console when started with arguments, and at a fixed
' interval processes up to three slots, each naming a database and an Exchange mailbox folder.
' OnStart reads settings from ZendaVia.ini beside the executable and the previous run time from
' ZendaVia.LastRun. It then prepares an EWS connection where needed and either starts the timer or
' runs a single pass. Each tick checks a daily time window, hands every configured slot to the 365
' or EWS processing method, and records when the pass began as LastRun. OnStop writes LastRun back
' to disk so the next start can read it.
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.Reflection

Imports System.Text
Imports System.Xml
Imports System.IO

Imports GCON.syKonstanten
Imports GCON.syFunktionen

Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Net
Imports System.Net.Security

Imports Microsoft.Identity.Client

Imports RDO = Redemption

Imports EWS = Microsoft.Exchange.WebServices.Data

Partial Public Class ZendaVia
	Inherits System.ServiceProcess.ServiceBase
	''' <summary>
	''' Holds "EWS" by default and "365" only when Exchange-Server is exactly the Office 365 EWS
	''' address; Timer_Elapsed picks the processing method from this value.
	''' </summary>
	Private Schnittstelle As String
	Private ExEWS As String
	Private ExServer As String
	''' <summary>
	''' Expected as three pipe-separated parts: user, name and password. The first and last become
	''' the EWS credentials.
	''' </summary>
	Private ExMailbox As String
	''' <summary>
	''' Each of the three numbered slots bundles a DB, mailbox, folder, file path, document path,
	''' direction and group. A slot is processed only when its DB value is non-empty.
	''' </summary>
	Private PelvetorDB1 As String
	Private PelvetorDB2 As String
	Private PelvetorDB3 As String
	Private ExMailbox1 As String
	Private ExMailbox2 As String
	Private ExMailbox3 As String
	Private ExFolder1 As String
	Private ExFolder2 As String
	Private ExFolder3 As String
	Private FilePath1 As String
	Private FilePath2 As String
	Private FilePath3 As String
	Private DokPath1 As String
	Private DokPath2 As String
	Private DokPath3 As String
	Private Direction1 As String
	Private Direction2 As String
	Private Direction3 As String
	Private Group1 As String
	Private Group2 As String
	Private Group3 As String
	Private InfoType As String
	''' <summary>
	''' Only the time of day of these two values is used; together they bound the daily window in
	''' which a tick does work.
	''' </summary>
	Private ZeitVon As DateTime
	Private ZeitBis As DateTime
	''' <summary>
	''' Minutes between ticks. Zero or less leaves the timer off, and OnStart runs a single pass
	''' itself.
	''' </summary>
	Private Intervall As Long
	Private xDebug As Boolean
	Private xLimit As Boolean
	Private xSelect As String
	Private xSQL As String
	Private xMailAblage As Boolean
	Private xConsole As Boolean

	Private FirstRun As Boolean = True
	''' <summary>
	''' Start time of the last pass, written to disk by OnStop and read back by OnStart.
	''' </summary>
	Private LastRun As DateTime
	''' <summary>
	''' Captured when a pass begins, so that LastRun marks the start of the pass rather than its
	''' end.
	''' </summary>
	Private StartRun As DateTime
	Private xApplPath As String
	Private ExSession As Redemption.RDOSession
	Private ExService As EWS.ExchangeService
	Private components As System.ComponentModel.IContainer

	Public Sub New()
		InitializeComponent()
	End Sub

	Protected Overrides Sub Dispose(disposing As Boolean)
		If disposing Then
			If (components IsNot Nothing) Then components.Dispose()
		End If

		MyBase.Dispose(disposing)
	End Sub

	' Der Haupteinstiegspunkt für das Programm.
	<MTAThread()> _
	Shared Sub Main(ByVal args As String())
		' NOTE: Don't insert any lines of code above this comment.
		'
		' ServicesToRun enthält ein Array von Dienstkomponenten, die von 
		' diesem Projekt ausgeführt werden. Kopieren Sie diese Zeile eine, 
		' und eine Dienstkomponente für jeden eingefügten Dienst. Benennen
		' Sie die einzelnen Dienstkomponenten eindeutig.
		'
		If args.Length = 0 Then
			' Without arguments the service control manager owns the process, and Run blocks until
			' the service stops.
			Dim ServicesToRun() As System.ServiceProcess.ServiceBase
			' Dem Dienst für den ausgewählten Dienst zu dem Array hinzufügen.
			ServicesToRun = New System.ServiceProcess.ServiceBase() {New ZendaVia()}
			' Start the servicesnormal service under services
			System.ServiceProcess.ServiceBase.Run(ServicesToRun)
		Else
			' execute with command line parameters! 
			Dim SynchPelvetorService As ZendaVia = New ZendaVia()
			' Any argument runs the service inside the console. OnStart is called directly with
			' these arguments, which also forces FirstRun to False.
			SynchPelvetorService.StartCmdLine(args)
			Console.WriteLine(vbLf & "Testmode: Press Ctrl-C to terminate." & vbLf)
			' ReadLine keeps the process alive while timer ticks run on other threads. OnStop is
			' not called on this path, so LastRun is not written in console mode.
			Console.ReadLine()
		End If
	End Sub

	''' <summary>
	''' Elapsed events run Timer_Elapsed on a thread-pool thread; the handler switches the timer off
	''' during a pass.
	''' </summary>
	Friend WithEvents Timer1 As System.Timers.Timer

	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		Me.Timer1 = New System.Timers.Timer()
		CType(Me.Timer1, System.ComponentModel.ISupportInitialize).BeginInit()
		'
		'Timer1
		'
		'
		'ZendaVia
		'
		Me.ServiceName = "ZendaVia"
		CType(Me.Timer1, System.ComponentModel.ISupportInitialize).EndInit()

	End Sub
	Public Sub StartCmdLine(ByVal args As String())
		Me.xConsole = True
		Me.OnStart(args)
	End Sub
	Protected Overrides Sub OnStart(ByVal args As String())
		Console.WriteLine("OnStart - start")
		xApplPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly.GetName.CodeBase)
		CreateDirectory(xApplPath.Substring(6) + "\Log")

		Logfill("ZendaVia wurde gestartet")
		Dim tdi As New System.IO.DirectoryInfo(gUserApplPath)
		If tdi Is Nothing Then
			System.Console.WriteLine("Fehler bei GetDirectotyInfo für " & gUserApplPath)
		Else
			If Not tdi.Exists Then
				CreateDirectory(gUserApplPath)
				CreateDirectory(gUserApplPath & "\temp")
			End If
		End If

		' Konfigurationsdaten aus Datei lesen...
		Dim xmlDoc As New XmlDocument()
		' A missing required element makes the indexer return Nothing, and the InnerText access
		' then throws. The outer Catch logs this and leaves OnStart, so no EWS setup happens and
		' the timer is never started.
		Try
			xmlDoc.Load(xApplPath.Substring(6) + "\ZendaVia.ini")
			Try
				Me.ExEWS = xmlDoc("Pelvetor")("Exchange-EWS").InnerText
			Catch
			End Try
			Me.ExServer = xmlDoc("Pelvetor")("Exchange-Server").InnerText
			Me.ExMailbox = xmlDoc("Pelvetor")("Exchange-Mailbox").InnerText
			Me.Schnittstelle = "EWS"
			' This is an exact, case-sensitive string comparison; any other spelling of the
			' address keeps the EWS path.
			If Me.ExServer = "https://outlook.office365.com/EWS/Exchange.asmx" Then
				Me.Schnittstelle = "365"
			End If
			Me.PelvetorDB1 = xmlDoc("Pelvetor")("Pelvetor-DB1").InnerText
			Me.ExFolder1 = xmlDoc("Pelvetor")("Exchange-Folder1").InnerText
			Try
				Me.ExMailbox1 = xmlDoc("Pelvetor")("Exchange-Mailbox1").InnerText
			Catch
				' Mailbox 1 falls back to the main mailbox, whereas mailboxes 2 and 3 fall back to
				' an empty string.
				Me.ExMailbox1 = Me.ExMailbox
			End Try
			Try
				Me.FilePath1 = xmlDoc("Pelvetor")("FilePath-1").InnerText
			Catch
				Me.FilePath1 = ""
			End Try
			Try
				Me.DokPath1 = xmlDoc("Pelvetor")("DokPath-1").InnerText
			Catch
				Me.DokPath1 = ""
			End Try
			Try
				Me.Direction1 = xmlDoc("Pelvetor")("Direction-1").InnerText
			Catch
				Me.Direction1 = ""
			End Try
			Try
				Me.Group1 = xmlDoc("Pelvetor")("Group-1").InnerText
			Catch
				Me.Group1 = ""
			End Try

			Me.PelvetorDB2 = xmlDoc("Pelvetor")("Pelvetor-DB2").InnerText
			Me.ExFolder2 = xmlDoc("Pelvetor")("Exchange-Folder2").InnerText
			Try
				Me.ExMailbox2 = xmlDoc("Pelvetor")("Exchange-Mailbox2").InnerText
			Catch
				Me.ExMailbox2 = ""
			End Try

			Try
				Me.FilePath2 = xmlDoc("Pelvetor")("FilePath-2").InnerText
			Catch
				Me.FilePath2 = ""
			End Try
			Try
				Me.DokPath2 = xmlDoc("Pelvetor")("DokPath-2").InnerText
			Catch
				Me.DokPath2 = ""
			End Try
			Try
				Me.Direction2 = xmlDoc("Pelvetor")("Direction-2").InnerText
			Catch
				Me.Direction2 = ""
			End Try
			Try
				Me.Group2 = xmlDoc("Pelvetor")("Group-2").InnerText
			Catch
				Me.Group2 = ""
			End Try

			Me.PelvetorDB3 = xmlDoc("Pelvetor")("Pelvetor-DB3").InnerText
			Me.ExFolder3 = xmlDoc("Pelvetor")("Exchange-Folder3").InnerText
			Try
				Me.ExMailbox3 = xmlDoc("Pelvetor")("Exchange-Mailbox3").InnerText
			Catch
				Me.ExMailbox3 = ""
			End Try

			Try
				Me.FilePath3 = xmlDoc("Pelvetor")("FilePath-3").InnerText
			Catch
				Me.FilePath3 = ""
			End Try
			Try
				Me.DokPath3 = xmlDoc("Pelvetor")("DokPath-3").InnerText
			Catch
				Me.DokPath3 = ""
			End Try
			Try
				Me.Direction3 = xmlDoc("Pelvetor")("Direction-3").InnerText
			Catch
				Me.Direction3 = ""
			End Try
			Try
				Me.Group3 = xmlDoc("Pelvetor")("Group-3").InnerText
			Catch
				Me.Group3 = ""
			End Try

			Me.InfoType = xmlDoc("Pelvetor")("Exchange-Infotype").InnerText.ToUpper
			' The texts are converted with Visual Basic conversion rules under the current
			' culture, so the ini format must match that culture.
			Me.ZeitVon = CType(xmlDoc("Pelvetor")("Zeit-Von").InnerText, Date)
			Me.ZeitBis = CType(xmlDoc("Pelvetor")("Zeit-Bis").InnerText, Date)
			Me.Intervall = CType(xmlDoc("Pelvetor")("Intervall").InnerText, Long)
			Me.xDebug = CType(xmlDoc("Pelvetor")("Debug").InnerText, Boolean)
			Me.xLimit = CType(xmlDoc("Pelvetor")("Limit").InnerText, Boolean)
			Try
				' Reads from the document's second top-level node, which is the Pelvetor element
				' only when the file starts with an XML declaration; otherwise the defaults apply.
				Me.xSelect = xmlDoc.ChildNodes(1)("Select").InnerText
			Catch ex As Exception
				Me.xSelect = "MAIL"
			End Try
			Try
				Me.xMailAblage = CType(xmlDoc.ChildNodes(1)("Mailablage").InnerText, Boolean)
			Catch ex As Exception
				Me.xMailAblage = False
			End Try

		Catch ex As Exception
			Logfill("Fehler in Konfigurationsdatei ZendaVia.ini")
			Logfill(ex.ToString)
			Exit Sub
		End Try

		Dim xmlLastRun As New XmlDocument()
		Try
			xmlLastRun.Load(xApplPath.Substring(6) + "\ZendaVia.LastRun")
			' Matches the layout OnStop writes: node 0 is the declaration, node 1 is Pelvetor, and
			' its first child is LastRun.
			Me.LastRun = CType(xmlLastRun.ChildNodes(1).ChildNodes(0).InnerText, DateTime)
			Me.FirstRun = False
		Catch ex As Exception
			' A missing or unreadable LastRun file gives a fixed early date and marks this as the
			' first run.
			Me.LastRun = New DateTime(2000, 1, 1, 0, 0, 1)
			Me.FirstRun = True
		End Try
		' A command-line start is never treated as a first run, even without a LastRun file.
		If args.Length > 0 Then
			Me.FirstRun = False
		End If
		If (Me.Schnittstelle = "EWS") Then
			' The Exchange-EWS value must be an integer that names an ExchangeVersion member.
			Me.ExService = New EWS.ExchangeService(CType(CInt(Me.ExEWS), EWS.ExchangeVersion))
			If Not Me.ExMailbox = "" Then
				' A mailbox string with fewer than three parts throws here, outside the
				' configuration Try, so OnStart fails.
				Dim ExUser As String = Me.ExMailbox.Split("|"c)(0)
				Dim ExName As String = Me.ExMailbox.Split("|"c)(1)
				Dim ExPass As String = Me.ExMailbox.Split("|"c)(2)

				' This callback is process-wide: every HTTPS request accepts a server certificate
				' only when validation reports no policy errors.
				ServicePointManager.ServerCertificateValidationCallback = _
						New RemoteCertificateValidationCallback( _
							Function(sender As Object, certificate As X509Certificate, _
									chain As X509Chain, policyErrors As SslPolicyErrors) _
										policyErrors = SslPolicyErrors.None)
				Me.ExService.UseDefaultCredentials = False
				Me.ExService.Credentials = New EWS.WebCredentials(ExUser, ExPass)
				Me.ExService.Url = New Uri(Me.ExServer)
				If Me.xDebug Then Logfill("Anmeldung an " & Me.ExServer & " mit Mailbox " & ExUser & " vorbereitet (EWS)")
			End If
		End If

		' For example, an Intervall of 15 gives 900000 ms. An Intervall of zero runs one pass now,
		' on the calling thread, before OnStart returns.
		If Me.Intervall > 0 Then
			Me.Timer1.Interval = Me.Intervall * 60000
			Me.Timer1.Enabled = True
		Else
			Me.Timer1.Enabled = False
			Timer_Elapsed(Nothing, Nothing)
		End If
		Console.WriteLine("OnStart - ende")
	End Sub

	Protected Overrides Sub OnStop()
		Console.WriteLine("OnStop - start")
		' The timer is stopped first so that no new pass starts while LastRun is written.
		Me.Timer1.Enabled = False
		Dim xmlLastRun As XmlTextWriter = Nothing
		Try
			xmlLastRun = New XmlTextWriter(xApplPath.Substring(6) + "\ZendaVia.LastRun", System.Text.Encoding.UTF8)
			xmlLastRun.Formatting = Formatting.Indented
			xmlLastRun.WriteStartDocument(True)
			xmlLastRun.WriteStartElement("Pelvetor")
			' The date is turned into text under the current culture, and OnStart parses it back
			' the same way, so both must run under the same culture.
			xmlLastRun.WriteElementString("LastRun", LastRun)
			xmlLastRun.WriteEndElement()
			xmlLastRun.WriteEndDocument()
		Catch ex As Exception
			Logfill("Fehler beim Schreiben von LastRun: " & ex.ToString)
		Finally
			If Not xmlLastRun Is Nothing Then
				xmlLastRun.Close()
			End If
		End Try

		Try
			' Only the EWS path holds a service object here to release.
			If Me.Schnittstelle = "EWS" Then
				Me.ExService = Nothing
			End If
		Catch ex As Exception
			'    System.Runtime.InteropServices.COMException (0x8000FFFF): Not logged on.
			If ex.ToString.StartsWith("System.Runtime.InteropServices.COMException (0x8000FFFF): Not logged on.") Then
				' ignore
			Else
				Logfill("Fehler beim Abmelden von " & Me.ExServer & ": " & ex.ToString)
			End If

		End Try
		Logfill("ZendaVia wurde gestoppt")
		Logfill("")
		Console.WriteLine("OnStop - ende")
	End Sub

	''' <summary>
	''' Does nothing outside the configured time window; inside it, runs every configured slot once
	''' and then advances LastRun.
	''' </summary>
	Private Sub Timer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Timer1.Elapsed
		Dim nextTick As Date
		Console.WriteLine("Timer - start")

		' The times are compared as text, so the window check relies on a zero-padded 24-hour
		' short time format. A window whose start lies after its end runs over midnight.
		If If(Me.ZeitVon.ToShortTimeString <= Me.ZeitBis.ToShortTimeString, Me.ZeitVon.ToShortTimeString <= Now.ToShortTimeString And Me.ZeitBis.ToShortTimeString >= Now.ToShortTimeString, Me.ZeitVon.ToShortTimeString <= Now.ToShortTimeString Or Me.ZeitBis.ToShortTimeString >= Now.ToShortTimeString) Then
			If Me.xDebug Then
				Logfill(Me.ZeitVon.ToShortTimeString & "<= " & Now.ToShortTimeString & "<= " & Me.ZeitBis.ToShortTimeString)
			End If
		Else
			' nextTick starts at midnight and moves in Intervall steps, for one day at most, until it
			' falls inside the window, e.g. 24 steps of 15 minutes reach 06:00. Midnight lies inside
			' a window that runs over midnight, and without an interval there are no steps.
			While Me.Intervall > 0 And nextTick.Day = 1 And Me.ZeitVon.ToShortTimeString <= Me.ZeitBis.ToShortTimeString And Not (nextTick.ToShortTimeString >= Me.ZeitVon.ToShortTimeString And nextTick.ToShortTimeString <= Me.ZeitBis.ToShortTimeString)
				nextTick = DateAdd(DateInterval.Minute, Me.Intervall, nextTick)
				If Me.xDebug Then
					Logfill("Nexttick=" & nextTick.ToShortTimeString & ", ZeitVon=" & Me.ZeitVon.ToShortTimeString & ", ZeitBis=" & Me.ZeitBis.ToShortTimeString)
				End If
			End While
			' Outside the window the tick ends without touching the timer, LastRun or FirstRun, so
			' the next tick checks the window again.
			Exit Sub
		End If
		Trace.WriteLine("Schnittstelle = " & Me.Schnittstelle)
		Trace.WriteLine("PelvetorDB1 = " & Me.PelvetorDB1)
		Trace.WriteLine("ExFolder1 = " & Me.ExFolder1)
		Trace.WriteLine("Filepath1 = " & Me.FilePath1)
		Try
			Me.StartRun = Now
			' Stopping the timer before processing keeps a long pass from overlapping the next
			' tick.
			Me.Timer1.Enabled = False
			If Me.Schnittstelle = "365" Then
				Trace.WriteLine("Schnittstelle = " & Me.Schnittstelle)
				' Slots run in the order 1, 2, 3 under a single Try, so an exception in one slot
				' skips the later slots for this pass. Only the 365 method receives the document
				' path.
				If Len(Me.PelvetorDB1) > 0 Then
					Me.Verarbeite_db_365(Me.PelvetorDB1, Me.ExMailbox1, Me.ExFolder1, Me.FilePath1, Me.DokPath1, Me.Direction1, Me.Group1)
				End If
				If Len(Me.PelvetorDB2) > 0 Then
					Me.Verarbeite_db_365(Me.PelvetorDB2, Me.ExMailbox2, Me.ExFolder2, Me.FilePath2, Me.DokPath2, Me.Direction2, Me.Group2)
				End If
				If Len(Me.PelvetorDB3) > 0 Then
					Me.Verarbeite_db_365(Me.PelvetorDB3, Me.ExMailbox3, Me.ExFolder3, Me.FilePath3, Me.DokPath3, Me.Direction3, Me.Group3)
				End If
			End If
			If Me.Schnittstelle = "EWS" Then
				If Len(Me.PelvetorDB1) > 0 Then
					Me.Verarbeite_DB_EWS(Me.PelvetorDB1, Me.ExMailbox1, Me.ExFolder1, Me.FilePath1, Me.Direction1, Me.Group1)
				End If
				If Len(Me.PelvetorDB2) > 0 Then
					Me.Verarbeite_DB_EWS(Me.PelvetorDB2, Me.ExMailbox2, Me.ExFolder2, Me.FilePath2, Me.Direction2, Me.Group2)
				End If
				If Len(Me.PelvetorDB3) > 0 Then
					Me.Verarbeite_DB_EWS(Me.PelvetorDB3, Me.ExMailbox3, Me.ExFolder3, Me.FilePath3, Me.Direction3, Me.Group3)
				End If
			End If
		Catch ex As Exception
			Logfill("FEHLER: " & ex.ToString)
		Finally
			Trace.WriteLine("Timer Finally")
			System.Threading.Thread.Sleep(5000)
			Me.FirstRun = False
			Me.LastRun = Me.StartRun
			' With an Intervall of zero the timer stays off, so the single pass started from
			' OnStart is the only one.
			If Me.Intervall > 0 Then
				Me.Timer1.Enabled = True
			End If
		End Try
		GC.Collect()
		Console.WriteLine("Timer - ende")
	End Sub


End Class
