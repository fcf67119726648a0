' Stands in for the EWS Managed API and the Exchange server behind it: no server is contacted, the
' mailboxes are folders under ZENDAVIA_MAILSTORE (see the README).
Public Enum ExchangeVersion
    Exchange2007_SP1
    Exchange2010
    Exchange2010_SP1
    Exchange2010_SP2
    Exchange2013
    Exchange2013_SP1
End Enum

Public Enum WellKnownFolderName
    Contacts
    Inbox
    DeletedItems
    MsgFolderRoot
    PublicFoldersRoot
End Enum

Public Enum ConnectingIdType
    SmtpAddress
End Enum

Public MustInherit Class ExchangeCredentials
End Class

Public Class WebCredentials
    Inherits ExchangeCredentials
    Friend ReadOnly xUser, xPassword As String

    Public Sub New(User As String, Password As String)
        xUser = User : xPassword = Password
    End Sub
End Class

Public Class OAuthCredentials
    Inherits ExchangeCredentials
    Friend ReadOnly xToken As String

    Public Sub New(Token As String)
        xToken = Token
    End Sub
End Class

Public Class ImpersonatedUserId
    Public ReadOnly Property IdType As ConnectingIdType
    Public ReadOnly Property Id As String

    Public Sub New(IdType As ConnectingIdType, Id As String)
        Me.IdType = IdType : Me.Id = Id
    End Sub
End Class

Public Class ExchangeService
    Public Property UseDefaultCredentials As Boolean
    Public Property Credentials As ExchangeCredentials
    Public Property Url As Uri
    Public Property ImpersonatedUserId As ImpersonatedUserId
    ''' <summary>
    ''' The headers are stored but go nowhere, because no request is sent; EWS sends them with each
    ''' call.
    ''' </summary>
    Public ReadOnly Property HttpHeaders As New Dictionary(Of String, String)

    ''' <summary>
    ''' RequestedServerVersion is ignored here, whereas the EWS Managed API keeps it as the version
    ''' it requests from the server.
    ''' </summary>
    Public Sub New(Optional RequestedServerVersion As ExchangeVersion = ExchangeVersion.Exchange2013_SP1)
    End Sub

    Friend Shared ReadOnly Property Root As String
        Get
            Return Path.GetFullPath(Environment.GetEnvironmentVariable("ZENDAVIA_MAILSTORE")).TrimEnd(Path.DirectorySeparatorChar)
        End Get
    End Property

    Friend Shared Function Rel(Pfad As String) As String
        Return Pfad.Substring(Root.Length + 1)
    End Function

    ' The mailbox is the impersonated address, else the user of the WebCredentials.
    Friend Function Ordner(Name As WellKnownFolderName) As String
        If Name = WellKnownFolderName.PublicFoldersRoot Then Return Directory.CreateDirectory(Path.Combine(Root, "Public Folders")).FullName
        ' Only the mailbox name is used: the WebCredentials password and an OAuthCredentials token
        ' are never checked, whereas an Exchange server rejects bad credentials.
        Dim xBox As String = Path.Combine(Root, If(ImpersonatedUserId?.Id, TryCast(Credentials, WebCredentials)?.xUser).ToLower)
        If Not Directory.Exists(xBox) Then Throw New DirectoryNotFoundException("Postfach nicht gefunden: " & xBox)
        If Name = WellKnownFolderName.MsgFolderRoot Then Return xBox
        Return Directory.CreateDirectory(Path.Combine(xBox, If(Name = WellKnownFolderName.DeletedItems, "Deleted Items", Name.ToString))).FullName
    End Function

    Public Function FindItems(ParentFolderId As FolderId, Filter As SearchFilter, View As ItemView) As FindItemsResults(Of Item)
        ' Items are built from files on every call, and ItemView.PropertySet plays no part, while
        ' in EWS it chooses which properties the server loads.
        Dim xAlle = Folder.Dateien(ParentFolderId.Pfad(Me)).Select(Function(d) If(Path.GetExtension(d).ToLower = ".eml", CType(New EmailMessage(Me, d), Item), New Contact(Me, d)))
        Return New FindItemsResults(Of Item)(xAlle.Where(Function(i) Filter Is Nothing OrElse Filter.Passt(i)).ToList, View)
    End Function

    Public Function FindItems(ParentFolderId As FolderId, View As ItemView) As FindItemsResults(Of Item)
        Return FindItems(ParentFolderId, Nothing, View)
    End Function

    Public Function FindFolders(ParentFolderId As FolderId, View As FolderView) As FindFoldersResults
        Return Folder.Bind(Me, ParentFolderId).FindFolders(View)
    End Function
End Class

' A folder id is the folder's path below the store root, or a well-known name resolved per mailbox.
Public Class FolderId
    Private xName As WellKnownFolderName
    Private xPfad As String

    Friend Sub New(Pfad As String)
        xPfad = ExchangeService.Rel(Pfad)
    End Sub

    Private Sub New(Name As WellKnownFolderName)
        xName = Name
    End Sub

    Public Shared Widening Operator CType(Name As WellKnownFolderName) As FolderId
        Return New FolderId(Name)
    End Operator

    Friend Function Pfad(Service As ExchangeService) As String
        Return If(xPfad Is Nothing, Service.Ordner(xName), Path.Combine(ExchangeService.Root, xPfad))
    End Function
End Class

' An item id is the item file's path below the store root, e.g. sync@pelvetor.test/Contacts/Hans Muster.contact.
Public Class ItemId
    Public ReadOnly Property UniqueId As String

    Friend Sub New(Pfad As String)
        UniqueId = ExchangeService.Rel(Pfad).Replace(Path.DirectorySeparatorChar, "/"c)
    End Sub

    Public Overrides Function ToString() As String
        Return UniqueId
    End Function
End Class

Public Class Folder
    Protected ReadOnly xService As ExchangeService
    Protected ReadOnly xPfad As String

    Friend Sub New(Service As ExchangeService, Pfad As String)
        xService = Service : xPfad = Pfad
    End Sub

    Public Shared Function Bind(Service As ExchangeService, Id As FolderId) As Folder
        ' Binding a path id does no lookup, so a folder that does not exist still gives an object
        ' here, whereas EWS Bind fails with a service error.
        Return New Folder(Service, Id.Pfad(Service))
    End Function

    Friend Shared Function Dateien(Pfad As String) As IEnumerable(Of String)
        Return Directory.GetFiles(Pfad).Where(Function(d) {".eml", ".contact"}.Contains(Path.GetExtension(d).ToLower)).OrderBy(Function(d) d, StringComparer.Ordinal)
    End Function

    Public ReadOnly Property Id As FolderId
        Get
            Return New FolderId(xPfad)
        End Get
    End Property

    Public ReadOnly Property DisplayName As String
        Get
            Return Path.GetFileName(xPfad)
        End Get
    End Property

    Public ReadOnly Property FolderClass As String
        Get
            Dim xDatei As String = Path.Combine(xPfad, ".folderclass")
            If File.Exists(xDatei) Then Return File.ReadAllText(xDatei).Trim
            Return If(DisplayName = "Contacts", "IPF.Contact", "IPF.Note")
        End Get
    End Property

    Public ReadOnly Property TotalCount As Integer
        Get
            Return Dateien(xPfad).Count
        End Get
    End Property

    Public Function FindFolders(View As FolderView) As FindFoldersResults
        Dim xR As New FindFoldersResults
        xR.AddRange(Directory.GetDirectories(xPfad).OrderBy(Function(d) d, StringComparer.Ordinal).Skip(View.Offset).Take(View.PageSize).Select(Function(d) New Folder(xService, d)))
        Return xR
    End Function
End Class

Public Class ContactsFolder
    Inherits Folder

    Private Sub New(Service As ExchangeService, Pfad As String)
        MyBase.New(Service, Pfad)
    End Sub

    Public Shared Shadows Function Bind(Service As ExchangeService, Id As FolderId) As ContactsFolder
        Return New ContactsFolder(Service, Id.Pfad(Service))
    End Function
End Class

Public MustInherit Class PagedView
    Public Property PageSize As Integer
    Public Property Offset As Integer
End Class

Public Class ItemView
    Inherits PagedView
    Public Property PropertySet As PropertySet

    Public Sub New(PageSize As Integer, Optional Offset As Integer = 0)
        Me.PageSize = PageSize : Me.Offset = Offset
    End Sub
End Class

Public Class FolderView
    Inherits PagedView

    Public Sub New(PageSize As Integer)
        Me.PageSize = PageSize
    End Sub
End Class

Public Class FindItemsResults(Of TItem As Item)
    Inherits List(Of TItem)
    Public ReadOnly Property TotalCount As Integer
    Public ReadOnly Property MoreAvailable As Boolean

    Friend Sub New(Alle As List(Of TItem), View As PagedView)
        MyBase.New(Alle.Skip(View.Offset).Take(View.PageSize))
        TotalCount = Alle.Count
        MoreAvailable = View.Offset + Count < Alle.Count
    End Sub

    Public ReadOnly Property Items As List(Of TItem)
        Get
            Return Me
        End Get
    End Property
End Class

Public Class FindFoldersResults
    Inherits List(Of Folder)
End Class

Public MustInherit Class SearchFilter
    Friend MustOverride Function Passt(Item As Item) As Boolean

    Public Class IsEqualTo
        Inherits SearchFilter
        Private ReadOnly xDef As ExtendedPropertyDefinition, xWert As Object

        Public Sub New(Def As ExtendedPropertyDefinition, Wert As Object)
            xDef = Def : xWert = Wert
        End Sub

        Friend Overrides Function Passt(Item As Item) As Boolean
            Dim xP = Item.Suche(xDef)
            Return xP IsNot Nothing AndAlso CStr(xP.Value) = CStr(xWert)
        End Function
    End Class

    ' Searches the subject, the one property the callers search, ignoring case.
    Public Class ContainsSubstring
        Inherits SearchFilter
        Private ReadOnly xText As String

        Public Sub New(Def As PropertyDefinition, Text As String)
            xText = Text
        End Sub

        Friend Overrides Function Passt(Item As Item) As Boolean
            Return If(Item.Subject, "").IndexOf(xText, StringComparison.OrdinalIgnoreCase) >= 0
        End Function
    End Class
End Class
