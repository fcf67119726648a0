' Stands in for the EWS Managed API and the Exchange server behind it: an item is a file in its
' folder's directory, a mail an .eml, a contact a .contact (see the README).
Public Enum BasePropertySet
    FirstClassProperties
End Enum

Public Enum BodyType
    HTML
    Text
End Enum

Public Enum DefaultExtendedPropertySet
    Address
End Enum

Public Enum MapiPropertyType
    [String]
End Enum

Public Enum Sensitivity
    Normal
    Personal
    [Private]
    Confidential
End Enum

Public Enum FileAsMapping
    None
    SurnameCommaGivenName
End Enum

Public Enum EmailAddressKey
    EmailAddress1
    EmailAddress2
    EmailAddress3
End Enum

Public Enum PhysicalAddressKey
    Home
    Business
End Enum

Public Enum PhoneNumberKey
    HomePhone
    HomePhone2
    HomeFax
    BusinessPhone
    BusinessPhone2
    BusinessFax
    MobilePhone
    CompanyMainPhone
    OtherTelephone
    CarPhone
    PrimaryPhone
End Enum

Public Enum DeleteMode
    HardDelete
    MoveToDeletedItems
End Enum

Public Enum ConflictResolutionMode
    AlwaysOverwrite
End Enum

Public MustInherit Class PropertyDefinitionBase
End Class

Public Class PropertyDefinition
    Inherits PropertyDefinitionBase
End Class

Public Class ItemSchema
    Public Shared ReadOnly MimeContent, TextBody, Body, Subject, Attachments As New PropertyDefinition
End Class

Public Class EmailMessageSchema
    Inherits ItemSchema
    Public Shared ReadOnly ToRecipients, CcRecipients, From As New PropertyDefinition
End Class

' Items always carry all their properties, so a property set only names them.
Public Class PropertySet
    Public Property RequestedBodyType As BodyType

    ''' <summary>
    ''' RequestedBodyType is stored but never read, so Body still returns HTML whenever the mail has
    ''' an HTML part; in EWS, requesting Text makes the server return Body as plain text.
    ''' </summary>
    Public Sub New(BasePropertySet As BasePropertySet, ParamArray AdditionalProperties As PropertyDefinitionBase())
    End Sub

    Public Sub New(ParamArray AdditionalProperties As PropertyDefinitionBase())
    End Sub
End Class

Public Class ExtendedPropertyDefinition
    Inherits PropertyDefinitionBase
    Friend ReadOnly xSet As DefaultExtendedPropertySet?
    Public ReadOnly Property Id As Integer?
    Public ReadOnly Property Tag As Integer?

    ''' <summary>
    ''' MapiType is dropped, so a value keeps the type it was set with, and one read back from a
    ''' contact file is always a String; in EWS the MAPI type governs how the value is sent and
    ''' converted.
    ''' </summary>
    Public Sub New(PropertySet As DefaultExtendedPropertySet, Id As Integer, MapiType As MapiPropertyType)
        xSet = PropertySet : Me.Id = Id
    End Sub

    Public Sub New(Tag As Integer, MapiType As MapiPropertyType)
        Me.Tag = Tag
    End Sub

    Friend Function Gleich(Def As ExtendedPropertyDefinition) As Boolean
        Return Nullable.Equals(xSet, Def.xSet) AndAlso Nullable.Equals(Id, Def.Id) AndAlso Nullable.Equals(Tag, Def.Tag)
    End Function
End Class

Public Class ExtendedProperty
    Public ReadOnly Property PropertyDefinition As ExtendedPropertyDefinition
    Public Property Value As Object

    Friend Sub New(PropertyDefinition As ExtendedPropertyDefinition, Value As Object)
        Me.PropertyDefinition = PropertyDefinition : Me.Value = Value
    End Sub
End Class

Public Class EmailAddress
    Public Property Name As String
    Public Property Address As String

    Public Sub New()
    End Sub

    Public Sub New(Name As String, Address As String)
        Me.Name = Name : Me.Address = Address
    End Sub
End Class

Public Class PhysicalAddressEntry
    Public Property Street As String
    Public Property PostalCode As String
    Public Property City As String
    Public Property CountryOrRegion As String
End Class

' Reading a key the contact lacks throws; setting a key to Nothing removes it.
Public Class DictionaryProperty(Of TKey, TEntry As Class)
    Friend ReadOnly xWerte As New SortedDictionary(Of TKey, TEntry)

    Default Public Property Item(Key As TKey) As TEntry
        Get
            Return xWerte(Key)
        End Get
        Set(Value As TEntry)
            If Value Is Nothing Then xWerte.Remove(Key) Else xWerte(Key) = Value
        End Set
    End Property
End Class

Public MustInherit Class Item
    Protected xService As ExchangeService
    Protected xDatei As String
    Public ReadOnly Property ExtendedProperties As New List(Of ExtendedProperty)

    Public MustOverride ReadOnly Property Subject As String

    Public ReadOnly Property Id As ItemId
        Get
            Return New ItemId(xDatei)
        End Get
    End Property

    Public ReadOnly Property LastModifiedTime As Date
        Get
            Return File.GetLastWriteTime(xDatei)
        End Get
    End Property

    Friend Function Suche(Def As ExtendedPropertyDefinition) As ExtendedProperty
        Return ExtendedProperties.Find(Function(p) p.PropertyDefinition.Gleich(Def))
    End Function

    Public Sub SetExtendedProperty(Def As ExtendedPropertyDefinition, Value As Object)
        Dim xP = Suche(Def)
        If xP Is Nothing Then ExtendedProperties.Add(New ExtendedProperty(Def, Value)) Else xP.Value = Value
    End Sub

    Public Function RemoveExtendedProperty(Def As ExtendedPropertyDefinition) As Boolean
        Return ExtendedProperties.Remove(Suche(Def))
    End Function

    Public Function TryGetProperty(Of T)(Def As ExtendedPropertyDefinition, ByRef Value As T) As Boolean
        Dim xP = Suche(Def)
        Value = If(xP Is Nothing, Nothing, CType(xP.Value, T))
        Return xP IsNot Nothing
    End Function

    Public Sub Delete(Mode As DeleteMode)
        If Mode = DeleteMode.HardDelete Then
            File.Delete(xDatei)
        Else
            Dim xZiel = Frei(xService.Ordner(WellKnownFolderName.DeletedItems), Path.GetFileName(xDatei))
            File.Move(xDatei, xZiel)
            xDatei = xZiel
        End If
    End Sub

    Protected Shared Function Frei(Ordner As String, Name As String) As String
        Dim xPfad = Path.Combine(Ordner, Name), i = 1
        While File.Exists(xPfad)
            i += 1
            xPfad = Path.Combine(Ordner, Path.GetFileNameWithoutExtension(Name) & " (" & i & ")" & Path.GetExtension(Name))
        End While
        Return xPfad
    End Function
End Class

' A contact is one XML file <name>.contact (name = DisplayName when saved here), for example:
'   <Contact>
'     <GivenName>Hans</GivenName>
'     <Surname>Muster</Surname>
'     <DisplayName>Hans Muster</DisplayName>
'     <Sensitivity>Normal</Sensitivity>
'     <Birthday>1970-05-31</Birthday>
'     <Email key="EmailAddress1" name="Hans Muster">hans@muster.test</Email>
'     <Phone key="HomePhone">044 123 45 67</Phone>
'     <Address key="Home" Street="Gasse 1" PostalCode="8000" City="Zürich" CountryOrRegion="Schweiz" />
'     <Property set="Address" id="32847">1001</Property>
'     <Property tag="14917">Dr.</Property>
'   </Contact>
' Elements, all optional: GivenName, Surname, MiddleName, DisplayName, CompanyName, FileAsMapping, Culture,
' Sensitivity (Normal, Personal, Private, Confidential), Birthday, BusinessHomePage; Email, Phone and Address with
' the EmailAddressKey, PhoneNumberKey and PhysicalAddressKey names as key; Property for an extended property by
' property set and id or by tag (decimal). LastModifiedTime is the file's last write time.
Public Class Contact
    Inherits Item
    Private Shared ReadOnly xFelder As String() = {"GivenName", "Surname", "MiddleName", "DisplayName", "CompanyName", "FileAsMapping", "Culture", "Sensitivity", "Birthday", "BusinessHomePage"}
    Public Property GivenName As String
    Public Property Surname As String
    Public Property MiddleName As String
    Public Property DisplayName As String
    Public Property CompanyName As String
    Public Property FileAsMapping As FileAsMapping
    Public Property Culture As String
    Public Property Sensitivity As Sensitivity
    Public Property Birthday As Date?
    Public Property BusinessHomePage As String
    Public ReadOnly Property EmailAddresses As New DictionaryProperty(Of EmailAddressKey, EmailAddress)
    Public ReadOnly Property PhysicalAddresses As New DictionaryProperty(Of PhysicalAddressKey, PhysicalAddressEntry)
    Public ReadOnly Property PhoneNumbers As New DictionaryProperty(Of PhoneNumberKey, String)

    Public Sub New(Service As ExchangeService)
        xService = Service
    End Sub

    Friend Sub New(Service As ExchangeService, Datei As String)
        xService = Service : xDatei = Datei
        Load()
    End Sub

    Public Overrides ReadOnly Property Subject As String
        Get
            Return DisplayName
        End Get
    End Property

    ''' <summary>
    ''' Unlike Exchange, where the server assigns the Id, the file name comes from DisplayName at
    ''' save time. Characters not allowed in file names become _, and an empty name gives a GUID. A
    ''' later change of DisplayName keeps the old file, because Update writes to the path chosen
    ''' here.
    ''' </summary>
    Public Sub Save(ParentFolderId As FolderId)
        Dim xName As String = System.Text.RegularExpressions.Regex.Replace(If(DisplayName, ""), "[\\/:*?""<>|]", "_").Trim
        xDatei = Frei(ParentFolderId.Pfad(xService), If(xName = "", Guid.NewGuid.ToString, xName) & ".contact")
        Update(ConflictResolutionMode.AlwaysOverwrite)
    End Sub

    ''' <summary>
    ''' Mode is ignored and all properties are written anew; EWS sends only the changed properties
    ''' and applies the mode to conflicts.
    ''' </summary>
    Public Sub Update(Mode As ConflictResolutionMode)
        Dim x As New XElement("Contact")
        For Each xF In xFelder
            Dim xW = GetType(Contact).GetProperty(xF).GetValue(Me)
            If xW IsNot Nothing Then x.Add(New XElement(xF, If(TypeOf xW Is Date, CDate(xW).ToString("s"), xW.ToString)))
        Next
        For Each xE In EmailAddresses.xWerte
            x.Add(New XElement("Email", New XAttribute("key", xE.Key), A("name", xE.Value.Name), xE.Value.Address))
        Next
        For Each xE In PhoneNumbers.xWerte
            x.Add(New XElement("Phone", New XAttribute("key", xE.Key), xE.Value))
        Next
        For Each xE In PhysicalAddresses.xWerte
            With xE.Value
                x.Add(New XElement("Address", New XAttribute("key", xE.Key), A("Street", .Street), A("PostalCode", .PostalCode), A("City", .City), A("CountryOrRegion", .CountryOrRegion)))
            End With
        Next
        For Each xP In ExtendedProperties
            With xP.PropertyDefinition
                x.Add(New XElement("Property", A("set", .xSet), A("id", .Id), A("tag", .Tag), xP.Value))
            End With
        Next
        x.Save(xDatei)
    End Sub

    Private Shared Function A(Name As String, Wert As Object) As XAttribute
        Return If(Wert Is Nothing, Nothing, New XAttribute(Name, Wert))
    End Function

    Public Sub Load()
        EmailAddresses.xWerte.Clear() : PhoneNumbers.xWerte.Clear() : PhysicalAddresses.xWerte.Clear() : ExtendedProperties.Clear()
        For Each x In XElement.Load(xDatei).Elements
            Dim xKey As String = x.Attribute("key")?.Value
            Select Case x.Name.LocalName
                Case "Email"
                    EmailAddresses([Enum].Parse(GetType(EmailAddressKey), xKey, True)) = New EmailAddress(x.Attribute("name")?.Value, x.Value)
                Case "Phone"
                    PhoneNumbers([Enum].Parse(GetType(PhoneNumberKey), xKey, True)) = x.Value
                Case "Address"
                    PhysicalAddresses([Enum].Parse(GetType(PhysicalAddressKey), xKey, True)) = New PhysicalAddressEntry With {.Street = x.Attribute("Street")?.Value, .PostalCode = x.Attribute("PostalCode")?.Value, .City = x.Attribute("City")?.Value, .CountryOrRegion = x.Attribute("CountryOrRegion")?.Value}
                Case "Property"
                    ExtendedProperties.Add(New ExtendedProperty(If(x.Attribute("tag") Is Nothing,
                        New ExtendedPropertyDefinition([Enum].Parse(GetType(DefaultExtendedPropertySet), x.Attribute("set").Value, True), CInt(x.Attribute("id").Value), MapiPropertyType.String),
                        New ExtendedPropertyDefinition(CInt(x.Attribute("tag").Value), MapiPropertyType.String)), x.Value))
                Case Else
                    Dim xP = GetType(Contact).GetProperty(x.Name.LocalName)
                    Dim xT = If(Nullable.GetUnderlyingType(xP.PropertyType), xP.PropertyType)
                    xP.SetValue(Me, If(xT.IsEnum, [Enum].Parse(xT, x.Value, True), Convert.ChangeType(x.Value, xT, Globalization.CultureInfo.InvariantCulture)))
            End Select
        Next
    End Sub
End Class

Public Class MessageBody
    Public ReadOnly Property BodyType As BodyType
    Public ReadOnly Property Text As String

    Friend Sub New(BodyType As BodyType, Text As String)
        Me.BodyType = BodyType : Me.Text = Text
    End Sub

    Public Shared Widening Operator CType(Body As MessageBody) As String
        Return Body?.Text
    End Operator

    Public Overrides Function ToString() As String
        Return Text
    End Function
End Class

Public Class MimeContent
    Public ReadOnly Property Content As Byte()

    Friend Sub New(Content As Byte())
        Me.Content = Content
    End Sub
End Class

Public MustInherit Class Attachment
    Public ReadOnly Property Name As String
    Public ReadOnly Property ContentType As String

    Friend Sub New(Name As String, ContentType As String)
        Me.Name = Name : Me.ContentType = ContentType
    End Sub
End Class

Public Class FileAttachment
    Inherits Attachment
    Private ReadOnly xTeil As MimePart

    Friend Sub New(Teil As MimePart)
        MyBase.New(If(Teil.FileName, ""), Teil.ContentType.MimeType)
        xTeil = Teil
    End Sub

    Public Sub Load(FileName As String)
        Using xF = File.Create(FileName)
            xTeil.Content.DecodeTo(xF)
        End Using
    End Sub
End Class

' An attached mail (message/rfc822); as with Exchange, it has no content type.
Public Class ItemAttachment
    Inherits Attachment

    Friend Sub New(Teil As MimeEntity)
        MyBase.New(If(Teil.ContentDisposition?.FileName, ""), Nothing)
    End Sub
End Class

' A mail is one RFC 822 file <name>.eml; header X-Read: true marks it read.
Public Class EmailMessage
    Inherits Item
    Private ReadOnly xMail As MimeMessage
    Public Property IsRead As Boolean

    Friend Sub New(Service As ExchangeService, Datei As String)
        xService = Service : xDatei = Datei
        xMail = MimeMessage.Load(Datei)
        IsRead = String.Equals(xMail.Headers("X-Read"), "true", StringComparison.OrdinalIgnoreCase)
    End Sub

    ''' <summary>
    ''' PropertySet is ignored and the whole file is parsed, so every property can be read; in EWS
    ''' only the requested properties load, and reading any other one throws.
    ''' </summary>
    Public Shared Function Bind(Service As ExchangeService, Id As ItemId, PropertySet As PropertySet) As EmailMessage
        Return New EmailMessage(Service, Path.Combine(ExchangeService.Root, Id.UniqueId))
    End Function

    Public Overrides ReadOnly Property Subject As String
        Get
            Return xMail.Subject
        End Get
    End Property

    Public ReadOnly Property Sender As EmailAddress
        Get
            Return Adresse(If(xMail.Sender, xMail.From.Mailboxes.FirstOrDefault))
        End Get
    End Property

    Public ReadOnly Property DateTimeSent As Date
        Get
            Return xMail.Date.LocalDateTime
        End Get
    End Property

    ''' <summary>
    ''' Taken from the Date header, the same as DateTimeSent, whereas Exchange records when the
    ''' server received the mail.
    ''' </summary>
    Public ReadOnly Property DateTimeReceived As Date
        Get
            Return xMail.Date.LocalDateTime
        End Get
    End Property

    Public ReadOnly Property ToRecipients As List(Of EmailAddress)
        Get
            Return xMail.To.Mailboxes.Select(AddressOf Adresse).ToList
        End Get
    End Property

    Public ReadOnly Property CcRecipients As List(Of EmailAddress)
        Get
            Return xMail.Cc.Mailboxes.Select(AddressOf Adresse).ToList
        End Get
    End Property

    Private Shared Function Adresse(Box As MailboxAddress) As EmailAddress
        Return If(Box Is Nothing, Nothing, New EmailAddress(Box.Name, Box.Address))
    End Function

    Public ReadOnly Property Body As MessageBody
        Get
            Return If(xMail.HtmlBody Is Nothing, TextBody, New MessageBody(BodyType.HTML, xMail.HtmlBody))
        End Get
    End Property

    Public ReadOnly Property TextBody As MessageBody
        Get
            ' A mail with only HTML has its tags cut by a regular expression and its entities
            ' decoded; Exchange does its own conversion, so spacing and line breaks can differ.
            Return New MessageBody(BodyType.Text, If(xMail.TextBody, If(xMail.HtmlBody Is Nothing, Nothing, System.Net.WebUtility.HtmlDecode(System.Text.RegularExpressions.Regex.Replace(xMail.HtmlBody, "<[^>]*>", "")))))
        End Get
    End Property

    Public ReadOnly Property MimeContent As MimeContent
        Get
            Return New MimeContent(File.ReadAllBytes(xDatei))
        End Get
    End Property

    ' Every part but an inline text part counts as an attachment, as with Exchange; an attached mail is an item attachment.
    Public ReadOnly Property Attachments As List(Of Attachment)
        Get
            Return New List(Of Attachment)(xMail.BodyParts.Where(Function(p) p.IsAttachment OrElse Not TypeOf p Is TextPart).Select(Function(p) If(TypeOf p Is MessagePart, New ItemAttachment(p), CType(New FileAttachment(p), Attachment))))
        End Get
    End Property
End Class
