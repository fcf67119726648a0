' Stands in for the Redemption MAPI library (RDO, SafeMailItem) and the Exchange mailbox behind it:
' mailboxes are folders under ZENDAVIA_MAILSTORE, mails .eml files (see the README).
Public Enum rdoDefaultFolders
    olFolderSentMail = 5
    olFolderInbox = 6
    olPublicFoldersAllPublicFolders = 18
End Enum

Public Class RDOSession
    Private xRoot As String = Environment.GetEnvironmentVariable("ZENDAVIA_MAILSTORE")
    Private xBox As String

    Public Sub LogonExchangeMailbox(Mailbox As String, ServerName As String)
        Dim xDir As String = Path.Combine(xRoot, Mailbox.ToLower)
        If Not Directory.Exists(xDir) Then Throw New DirectoryNotFoundException("Postfach nicht gefunden: " & Mailbox)
        xBox = xDir
    End Sub

    Public Function GetDefaultFolder(FolderType As rdoDefaultFolders) As RDOFolder
        If FolderType = rdoDefaultFolders.olPublicFoldersAllPublicFolders Then Return New RDOFolder(Path.Combine(xRoot, "Public Folders"), "\\Public Folders")
        Dim xName As String = If(FolderType = rdoDefaultFolders.olFolderInbox, "Inbox", "Sent Items")
        Return New RDOFolder(Path.Combine(xBox, xName), "\\" & Path.GetFileName(xBox) & "\" & xName)
    End Function
End Class

Public Class RDOFolder
    Private xDir As String
    Public ReadOnly Property FolderPath As String

    Friend Sub New(Dir As String, FolderPath As String)
        Directory.CreateDirectory(Dir)
        xDir = Dir
        Me.FolderPath = FolderPath
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return Path.GetFileName(xDir)
        End Get
    End Property

    Public ReadOnly Property Items As List(Of RDOMail)
        Get
            Return Directory.GetFiles(xDir, "*.eml").OrderBy(Function(f) f).Select(Function(f) New RDOMail(f)).ToList
        End Get
    End Property

    Public ReadOnly Property Folders As List(Of RDOFolder)
        Get
            Return Directory.GetDirectories(xDir).OrderBy(Function(d) d).Select(Function(d) New RDOFolder(d, FolderPath & "\" & Path.GetFileName(d))).ToList
        End Get
    End Property
End Class

Public Class RDOMail
    Private xFile As String
    Private m As MimeMessage

    Friend Sub New(File As String)
        xFile = File
        m = MimeMessage.Load(File)
    End Sub

    Public ReadOnly Property EntryID As String
        Get
            Return Path.GetFileNameWithoutExtension(xFile)
        End Get
    End Property

    Public ReadOnly Property Subject As String
        Get
            Return If(m.Subject, "")
        End Get
    End Property

    Public ReadOnly Property Body As String
        Get
            Return If(m.TextBody, If(m.HtmlBody Is Nothing, "", Net.WebUtility.HtmlDecode(Text.RegularExpressions.Regex.Replace(m.HtmlBody, "<[^>]*>", ""))))
        End Get
    End Property

    ' olFormatPlain = 1, olFormatHTML = 2
    Public ReadOnly Property BodyFormat As Integer
        Get
            Return If(m.HtmlBody Is Nothing, 1, 2)
        End Get
    End Property

    ''' <summary>
    ''' Both ReceivedTime and SentOn come from the Date header, whereas in Redemption ReceivedTime
    ''' is the delivery time.
    ''' </summary>
    Public ReadOnly Property ReceivedTime As Date
        Get
            Return m.Date.LocalDateTime
        End Get
    End Property

    Public ReadOnly Property SentOn As Date
        Get
            Return m.Date.LocalDateTime
        End Get
    End Property

    Public ReadOnly Property SenderName As String
        Get
            Return Anzeige(m.From.Mailboxes)
        End Get
    End Property

    Public ReadOnly Property SenderEmailAddress As String
        Get
            Return m.From.Mailboxes.Select(Function(a) a.Address).FirstOrDefault
        End Get
    End Property

    Public ReadOnly Property Sender As RDOAddressEntry
        Get
            Return New RDOAddressEntry With {.SMTPAddress = SenderEmailAddress}
        End Get
    End Property

    Public ReadOnly Property [To] As String
        Get
            Return Anzeige(m.To.Mailboxes)
        End Get
    End Property

    Public ReadOnly Property CC As String
        Get
            Return Anzeige(m.Cc.Mailboxes)
        End Get
    End Property

    Public ReadOnly Property Recipients As RDORecipients
        Get
            Dim xR As New RDORecipients
            xR.AddRange(m.To.Mailboxes.Concat(m.Cc.Mailboxes).Concat(m.Bcc.Mailboxes).Select(Function(a) New RDORecipient With {.Address = a.Address, .Name = If(a.Name <> "", a.Name, a.Address)}))
            Return xR
        End Get
    End Property

    Public Property BillingInformation As String
        Get
            Return If(m.Headers("X-BillingInformation"), "")
        End Get
        Set(value As String)
            m.Headers("X-BillingInformation") = If(value, "")
        End Set
    End Property

    ''' <summary>
    ''' SuppressReceipt is ignored, and the mark stays in memory until Save writes the file; in
    ''' Redemption the argument decides whether a read receipt is sent.
    ''' </summary>
    Public Sub MarkRead(SuppressReceipt As Boolean)
        m.Headers("X-Read") = "true"
    End Sub

    Public Sub Save()
        m.WriteTo(xFile)
    End Sub

    Public Sub SaveAs(Path As String)
        Using xEml As New MemoryStream, xMsg As FileStream = File.Create(Path)
            m.WriteTo(xEml)
            xEml.Position = 0
            MsgKit.Converter.ConvertEmlToMsg(xEml, xMsg)
        End Using
    End Sub

    Private Shared Function Anzeige(Adressen As IEnumerable(Of MailboxAddress)) As String
        Return String.Join("; ", Adressen.Select(Function(a) If(a.Name <> "", a.Name, a.Address)))
    End Function
End Class

Public Class RDOAddressEntry
    Public Property SMTPAddress As String
End Class

Public Class RDORecipient
    Public Property Name As String
    Public Property Address As String

    ' &H39FE001E = PR_SMTP_ADDRESS
    Public ReadOnly Property Fields(PropTag As Integer) As Object
        Get
            ' Any other tag gives Nothing here, while Redemption returns the value of that
            ' property.
            Return If(PropTag = &H39FE001E, Address, Nothing)
        End Get
    End Property
End Class

Public Class RDORecipients
    Inherits List(Of RDORecipient)

    Default Public Shadows ReadOnly Property Item(Index As Integer) As RDORecipient
        Get
            Return MyBase.Item(Index - 1)
        End Get
    End Property
End Class

Public Class SafeMailItem
    Public Property Item As RDOMail

    Public ReadOnly Property Recipients As RDORecipients
        Get
            Return Item.Recipients
        End Get
    End Property
End Class
