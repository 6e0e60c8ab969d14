' Stand-in for Microsoft.Office.Interop.Outlook (the Outlook host program, which does not run here).
' One mailbox folder plays the profile: Accounts.txt (one address a line, the first is the default),
' Contacts.csv (contacts and contact groups), Outbox\ and Sent Items\ holding .eml files. Templates are
' read as MIME text and sent mail is written as .eml through MimeKit. Only the members the module calls.
Imports System.IO
Imports System.Windows.Forms
Imports MimeKit

Namespace Microsoft.Office.Interop.Outlook

    Public Enum OlBodyFormat
        olFormatUnspecified = 0
        olFormatPlain = 1
        olFormatHTML = 2
        olFormatRichText = 3
    End Enum

    Public Enum OlInspectorClose
        olSave = 0
        olDiscard = 1
        olPromptForSave = 2
    End Enum

    Public Enum OlSaveAsType
        olTemplate = 2
    End Enum

    Public Enum OlMailRecipientType
        olOriginator = 0
        olTo = 1
        olCC = 2
        olBCC = 3
    End Enum

    ''' <summary>The running Outlook over one mailbox folder.</summary>
    Public Class Application
        ' Redemption sessions attach to the Outlook that runs, as they do to the logged-on profile.
        Friend Shared Running As Application
        Friend ReadOnly Folder As String
        Friend ReadOnly SavedItems As New Dictionary(Of String, MailItem)
        Friend ReadOnly OpenInspectors As New List(Of Inspector)
        Private m_explorer As Explorer
        Private ReadOnly m_session As [NameSpace]

        ''' <summary>Raised when a compose window opens.</summary>
        Public Event NewInspector(ByVal inspector As Inspector)

        Public Sub New(ByVal mailboxFolder As String)
            Folder = Path.GetFullPath(mailboxFolder).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            Directory.CreateDirectory(Folder & "Outbox")
            Directory.CreateDirectory(Folder & "Sent Items")
            m_session = New [NameSpace](Me)
            Running = Me
        End Sub

        Public Function CreateItemFromTemplate(ByVal templatePath As String) As MailItem
            ' As in Outlook, the object model refuses work while a modal dialog is open.
            If Windows.Forms.Application.OpenForms.Cast(Of Form).Any(Function(f) f.Visible AndAlso f.Modal) Then
                Throw New System.Runtime.InteropServices.COMException("A dialog box is open. Close it and try again.")
            End If
            Return MailItem.FromMime(Me, MimeMessage.Load(templatePath))
        End Function

        Public Function GetNamespace(ByVal type As String) As [NameSpace]
            ' The type is ignored; Outlook accepts only "MAPI".
            Return m_session
        End Function

        Public ReadOnly Property Session As [NameSpace]
            Get
                Return m_session
            End Get
        End Property

        Public Function ActiveInspector() As Inspector
            If OpenInspectors.Count = 0 Then Return Nothing
            Return OpenInspectors(OpenInspectors.Count - 1)
        End Function

        Public Function ActiveExplorer() As Explorer
            ' A missing or closed window is replaced by a new one; Outlook gives Nothing when no
            ' explorer window is open.
            If m_explorer Is Nothing OrElse m_explorer.IsDisposed Then m_explorer = New Explorer(Me)
            Return m_explorer
        End Function

        Friend Sub OnInspectorShown(ByVal inspector As Inspector)
            OpenInspectors.Remove(inspector)
            OpenInspectors.Add(inspector)
            ' Raised here once the window has been shown; Outlook raises NewInspector after the
            ' inspector is created but before its window appears.
            RaiseEvent NewInspector(inspector)
        End Sub

        ''' <summary>Contacts.csv: one row a contact, or a contact group whose Members lists addresses.</summary>
        Friend Function Contacts() As DataTable
            Dim table As New DataTable("Contacts")
            For Each column As String In {"EntryID", "FullName", "FirstName", "LastName", "JobTitle", "CompanyName", "Email1Address", "Email2Address", "Email3Address", "Members"}
                table.Columns.Add(column).DefaultValue = ""
            Next
            If File.Exists(Folder & "Contacts.csv") Then
                Using reader As New FileIO.TextFieldParser(Folder & "Contacts.csv")
                    reader.SetDelimiters(",")
                    reader.HasFieldsEnclosedInQuotes = True
                    Dim header As String() = reader.ReadFields()
                    While Not reader.EndOfData
                        Dim fields As String() = reader.ReadFields()
                        Dim row As DataRow = table.NewRow()
                        row("EntryID") = "contact:" & table.Rows.Count
                        For i As Integer = 0 To Math.Min(header.Length, fields.Length) - 1
                            row(header(i).Trim()) = fields(i).Trim()
                        Next
                        table.Rows.Add(row)
                    End While
                End Using
            End If
            Return table
        End Function

        ''' <summary>The address entry a name or address resolves to, or Nothing.</summary>
        Friend Function FindAddressEntry(ByVal text As String) As AddressEntry
            text = text.Trim()
            For Each row As DataRow In Contacts().Rows
                If String.Equals(row("FullName"), text, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(row("EntryID"), text) OrElse
                   {row("Email1Address"), row("Email2Address"), row("Email3Address")}.Any(Function(a) String.Equals(a, text, StringComparison.OrdinalIgnoreCase)) Then
                    Return New AddressEntry(Me, row, text)
                End If
            Next
            If text.Contains("@") Then Return New AddressEntry(Me, Nothing, text)
            Return Nothing
        End Function

        ''' <summary>Moves every message of the Outbox to Sent Items, or drops it when so asked.</summary>
        Friend Sub Deliver()
            For Each eml As String In Directory.GetFiles(Folder & "Outbox", "*.eml")
                If File.ReadAllText(eml).Contains("X-Delete-After-Submit: True") Then
                    File.Delete(eml)
                Else
                    File.Move(eml, Folder & "Sent Items" & Path.DirectorySeparatorChar & Path.GetFileName(eml))
                End If
            Next
        End Sub
    End Class

    Public Class [NameSpace]
        Private ReadOnly m_app As Application

        Friend Sub New(ByVal app As Application)
            m_app = app
        End Sub

        Public ReadOnly Property Accounts As Accounts
            Get
                Return New Accounts(m_app)
            End Get
        End Property

        Public ReadOnly Property CurrentProfileName As String
            Get
                Return Path.GetFileName(m_app.Folder.TrimEnd(Path.DirectorySeparatorChar))
            End Get
        End Property

        ''' <summary>Handed to Redemption sessions so that they work on the same mailbox.</summary>
        Public ReadOnly Property MAPIOBJECT As Object
            Get
                ' Gives the Application itself; in Outlook this property is the underlying MAPI
                ' session (IMAPISession).
                Return m_app
            End Get
        End Property

        Public Sub SendAndReceive(ByVal showProgressDialog As Boolean)
            ' The Outbox is emptied at once and showProgressDialog is ignored; in Outlook the call
            ' starts sending and receiving for all accounts and returns before that finishes.
            m_app.Deliver()
        End Sub
    End Class

    Public Class Accounts
        Implements IEnumerable
        Private ReadOnly m_accounts As New List(Of Account)

        Friend Sub New(ByVal app As Application)
            If File.Exists(app.Folder & "Accounts.txt") Then
                For Each line As String In File.ReadAllLines(app.Folder & "Accounts.txt")
                    If line.Trim() <> "" Then m_accounts.Add(New Account(line.Trim()))
                Next
            End If
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_accounts.Count
            End Get
        End Property

        Public Function Item(ByVal index As Integer) As Account
            Return m_accounts(index - 1)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_accounts.GetEnumerator()
        End Function
    End Class

    Public Class Account
        Public ReadOnly Property SmtpAddress As String

        Friend Sub New(ByVal address As String)
            SmtpAddress = address
        End Sub

        Public ReadOnly Property DisplayName As String
            Get
                ' The address doubles as the name; Outlook gives the account's own display name.
                Return SmtpAddress
            End Get
        End Property
    End Class

    Public Class AddressEntry
        Private ReadOnly m_app As Application
        Friend ReadOnly Row As DataRow
        Private ReadOnly m_address As String

        Friend Sub New(ByVal app As Application, ByVal contactRow As DataRow, ByVal address As String)
            m_app = app
            Row = contactRow
            m_address = address
        End Sub

        Friend Function Field(ByVal name As String) As String
            If Row Is Nothing OrElse Not Row.Table.Columns.Contains(name) Then Return ""
            Return CStr(Row(name))
        End Function

        Public ReadOnly Property ID As String
            Get
                If Row Is Nothing Then Return m_address
                Return Field("EntryID")
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                If Field("FullName") <> "" Then Return Field("FullName")
                If Row IsNot Nothing AndAlso (Field("FirstName") & Field("LastName")) <> "" Then Return Trim(Field("FirstName") & " " & Field("LastName"))
                Return Address
            End Get
        End Property

        Public ReadOnly Property Address As String
            Get
                If Row Is Nothing Then Return m_address
                If Field("Members") <> "" Then Return ""
                If m_address.Contains("@") Then Return m_address
                Return Field("Email1Address")
            End Get
        End Property

        Public ReadOnly Property Type As String
            Get
                ' Always "SMTP"; Outlook gives the entry's own address type, such as "EX" for an
                ' Exchange user.
                Return "SMTP"
            End Get
        End Property

        ''' <summary>0 for a person, 5 (a private distribution list) for a contact group.</summary>
        Public ReadOnly Property DisplayType As Integer
            Get
                Return If(Members Is Nothing, 0, 5)
            End Get
        End Property

        Public ReadOnly Property Members As AddressEntries
            Get
                If Field("Members") = "" Then Return Nothing
                Dim list As New AddressEntries
                For Each member As String In Field("Members").Split(";"c)
                    If member.Trim() <> "" Then list.Add(If(m_app.FindAddressEntry(member), New AddressEntry(m_app, Nothing, member.Trim())))
                Next
                Return list
            End Get
        End Property
    End Class

    Public Class AddressEntries
        Inherits List(Of AddressEntry)

        Public Shadows ReadOnly Property Count As Integer
            Get
                Return MyBase.Count
            End Get
        End Property

        Public Function Item(ByVal index As Integer) As AddressEntry
            Return Me(index - 1)
        End Function
    End Class

    Public Class Recipient
        Private ReadOnly m_app As Application
        Friend ReadOnly Owner As Recipients
        Public Property Name As String
        Public Property Address As String = ""
        Public Property Type As OlMailRecipientType = OlMailRecipientType.olTo
        Public Property AddressEntry As AddressEntry
        Public Property Resolved As Boolean

        Friend Sub New(ByVal app As Application, ByVal owner As Recipients, ByVal nameOrAddress As String)
            m_app = app
            Me.Owner = owner
            Name = nameOrAddress
        End Sub

        Public Function Resolve() As Boolean
            Dim entry As AddressEntry = m_app.FindAddressEntry(Name)
            If entry IsNot Nothing Then
                AddressEntry = entry
                Address = entry.Address
                If Not Name.Contains("@") OrElse entry.Row IsNot Nothing Then Name = entry.Name
                Resolved = True
            End If
            Return Resolved
        End Function

        Public Sub Delete()
            Owner.List.Remove(Me)
        End Sub

        ''' <summary>The address written into a sent message: the address, a contact group with its members, else the name.</summary>
        Friend Function MimeAddress() As InternetAddress
            If Address <> "" Then Return New MailboxAddress(If(Name = Address, "", Name), Address)
            If AddressEntry IsNot Nothing AndAlso AddressEntry.Members IsNot Nothing Then Return New GroupAddress(Name, AddressEntry.Members.Select(Function(m) New MailboxAddress(m.Name, m.Address)))
            Return New GroupAddress(Name)
        End Function
    End Class

    Public Class Recipients
        Private ReadOnly m_app As Application
        Friend ReadOnly List As New List(Of Recipient)

        Friend Sub New(ByVal app As Application)
            m_app = app
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Public Function Item(ByVal index As Integer) As Recipient
            Return List(index - 1)
        End Function

        Public Function Add(ByVal nameOrAddress As String) As Recipient
            Dim recipient As New Recipient(m_app, Me, nameOrAddress)
            List.Add(recipient)
            Return recipient
        End Function

        Public Sub Remove(ByVal index As Integer)
            List.RemoveAt(index - 1)
        End Sub

        Public Function ResolveAll() As Boolean
            ResolveAll = True
            For Each recipient As Recipient In List.ToArray()
                If Not recipient.Resolve() Then ResolveAll = False
            Next
        End Function

        Friend Function Text(ByVal type As OlMailRecipientType) As String
            Return String.Join("; ", List.Where(Function(r) r.Type = type).Select(Function(r) r.Name))
        End Function
    End Class

    Public Class Attachment
        Public ReadOnly Property FileName As String
        Friend ReadOnly Data As Byte()

        Friend Sub New(ByVal name As String, ByVal content As Byte())
            FileName = name
            Data = content
        End Sub
    End Class

    Public Class Attachments
        Friend ReadOnly List As New List(Of Attachment)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        ''' <summary>
        ''' Only a file path is taken and its bytes are read at once; Outlook's Add also takes Type,
        ''' Position and DisplayName and accepts an Outlook item as the source.
        ''' </summary>
        Public Function Add(ByVal source As String) As Attachment
            Dim attachment As New Attachment(Path.GetFileName(source), File.ReadAllBytes(source))
            List.Add(attachment)
            Return attachment
        End Function
    End Class

    Public Class MailItem
        Private ReadOnly m_app As Application
        Private m_body As String = ""
        Private m_htmlBody As String = ""
        Private m_inspector As Inspector
        Public ReadOnly Property Recipients As Recipients
        Public ReadOnly Property Attachments As New Attachments
        Public Property Subject As String = ""
        Public Property RTFBody As Byte()
        Public Property BodyFormat As OlBodyFormat = OlBodyFormat.olFormatPlain
        Public Property SendUsingAccount As Account
        Public Property Sender As AddressEntry
        Public Property SenderName As String = ""
        Public Property SenderEntryID As String = ""
        Public Property MessageClass As String = "IPM.Note"
        Public Property InternetCodepage As Integer = 65001
        Public Property EntryID As String = ""
        Public Property DeleteAfterSubmit As Boolean
        Public Property SendAsICal As Boolean

        Friend Sub New(ByVal app As Application)
            m_app = app
            Recipients = New Recipients(app)
        End Sub

        Friend Shared Function FromMime(ByVal app As Application, ByVal message As MimeMessage) As MailItem
            Dim item As New MailItem(app)
            item.Subject = If(message.Subject, "")
            For Each pair In {(message.To, OlMailRecipientType.olTo), (message.Cc, OlMailRecipientType.olCC), (message.Bcc, OlMailRecipientType.olBCC)}
                For Each address As InternetAddress In pair.Item1
                    Dim recipient As Recipient = item.Recipients.Add(If(TypeOf address Is MailboxAddress, CType(address, MailboxAddress).Address, address.Name))
                    recipient.Type = pair.Item2
                    recipient.Resolve()
                Next
            Next
            If message.From.Count > 0 Then item.SenderName = message.From(0).Name
            If message.HtmlBody IsNot Nothing Then item.HTMLBody = message.HtmlBody
            If message.TextBody IsNot Nothing Then item.m_body = message.TextBody
            For Each part As MimeEntity In message.BodyParts
                Dim mimePart As MimePart = TryCast(part, MimePart)
                If mimePart Is Nothing Then Continue For
                Using stream As New MemoryStream
                    mimePart.Content.DecodeTo(stream)
                    If mimePart.ContentType.MimeType.EndsWith("/rtf", StringComparison.OrdinalIgnoreCase) Then
                        item.RTFBody = stream.ToArray()
                        item.BodyFormat = OlBodyFormat.olFormatRichText
                    ElseIf mimePart.IsAttachment Then
                        item.Attachments.List.Add(New Attachment(mimePart.FileName, stream.ToArray()))
                    End If
                End Using
            Next
            Return item
        End Function

        Public Property Body As String
            Get
                Return m_body
            End Get
            Set(ByVal value As String)
                m_body = value
            End Set
        End Property

        ''' <summary>Setting it makes the item HTML and gives Body the same text, as Outlook does.</summary>
        Public Property HTMLBody As String
            Get
                Return m_htmlBody
            End Get
            Set(ByVal value As String)
                m_htmlBody = value
                ' Body comes from stripping every tag with a regular expression and decoding
                ' entities, so "<p>a</p><p>b</p>" gives "ab"; Outlook renders the HTML to text and
                ' keeps the break between the paragraphs.
                m_body = Net.WebUtility.HtmlDecode(System.Text.RegularExpressions.Regex.Replace(value, "<[^>]*>", ""))
                BodyFormat = OlBodyFormat.olFormatHTML
            End Set
        End Property

        ''' <summary>
        ''' Read-only here; in Outlook To can also be set, to a semicolon-separated list of names.
        ''' </summary>
        Public ReadOnly Property [To] As String
            Get
                Return Recipients.Text(OlMailRecipientType.olTo)
            End Get
        End Property

        Public Property BCC As String
            Get
                Return Recipients.Text(OlMailRecipientType.olBCC)
            End Get
            Set(ByVal value As String)
                Recipients.List.RemoveAll(Function(r) r.Type = OlMailRecipientType.olBCC)
                For Each address As String In value.Split(";"c)
                    If address.Trim() = "" Then Continue For
                    Dim recipient As Recipient = Recipients.Add(address.Trim())
                    recipient.Type = OlMailRecipientType.olBCC
                    recipient.Resolve()
                Next
            End Set
        End Property

        Public ReadOnly Property SenderEmailAddress As String
            Get
                Return If(SendUsingAccount, New Accounts(m_app).Item(1)).SmtpAddress
            End Get
        End Property

        Public Sub Save()
            If EntryID = "" Then EntryID = Guid.NewGuid().ToString("N")
            m_app.SavedItems(EntryID) = Me
        End Sub

        Public Function Copy() As Object
            Dim item As MailItem = CType(MemberwiseClone(), MailItem)
            item.m_inspector = Nothing
            item.EntryID = ""
            item._Recipients = New Recipients(m_app)
            For Each recipient As Recipient In Recipients.List
                Dim copied As Recipient = item.Recipients.Add(recipient.Name)
                copied.Type = recipient.Type
                copied.Resolve()
            Next
            item._Attachments = New Attachments
            item.Attachments.List.AddRange(Attachments.List)
            Return item
        End Function

        Public ReadOnly Property GetInspector As Inspector
            Get
                If m_inspector Is Nothing OrElse m_inspector.IsDisposed Then m_inspector = New Inspector(m_app, Me)
                Return m_inspector
            End Get
        End Property

        Public Sub Display(Optional ByVal modal As Object = Nothing)
            ' modal is ignored and the window always opens modeless; in Outlook Display(True)
            ' opens it modally.
            GetInspector.Show()
        End Sub

        ''' <summary>Writes the message into the Outbox as an .eml file and closes its window.</summary>
        Public Sub Send()
            ToMime().WriteTo(m_app.Folder & "Outbox" & Path.DirectorySeparatorChar & DateTime.Now.ToString("yyyyMMddHHmmssfff") & "-" & Guid.NewGuid().ToString("N").Substring(0, 8) & ".eml")
            If m_inspector IsNot Nothing AndAlso Not m_inspector.IsDisposed Then m_inspector.Close()
        End Sub

        ''' <summary>Writes the item as a MIME file, the form in which templates are read.</summary>
        Public Sub SaveAs(ByVal fileName As String, ByVal type As OlSaveAsType)
            ' type is ignored and the file is always MIME text; Outlook writes the format that
            ' type names, such as a .oft file for olTemplate.
            ToMime().WriteTo(fileName)
        End Sub

        ''' <summary>The item as a MIME message, with its recipients, body and attachments.</summary>
        Private Function ToMime() As MimeMessage
            Dim message As New MimeMessage
            message.From.Add(MailboxAddress.Parse(SenderEmailAddress))
            For Each recipient As Recipient In Recipients.List
                If Not recipient.Resolved Then recipient.Resolve()
                Select Case recipient.Type
                    Case OlMailRecipientType.olCC : message.Cc.Add(recipient.MimeAddress())
                    Case OlMailRecipientType.olBCC : message.Bcc.Add(recipient.MimeAddress())
                    Case Else : message.To.Add(recipient.MimeAddress())
                End Select
            Next
            message.Subject = Subject
            If DeleteAfterSubmit Then message.Headers.Add("X-Delete-After-Submit", "True")
            Dim builder As New BodyBuilder With {.TextBody = m_body}
            If BodyFormat = OlBodyFormat.olFormatHTML Then builder.HtmlBody = m_htmlBody
            If BodyFormat = OlBodyFormat.olFormatRichText AndAlso RTFBody IsNot Nothing Then builder.Attachments.Add("body.rtf", RTFBody, New ContentType("application", "rtf"))
            For Each attachment As Attachment In Attachments.List
                builder.Attachments.Add(attachment.FileName, attachment.Data)
            Next
            message.Body = builder.ToMessageBody()
            Return message
        End Function
    End Class

    ''' <summary>The compose window: a toolbar for the add-in buttons and an editor for the body.</summary>
    Public Class Inspector
        Inherits Form
        Private ReadOnly m_app As Application
        Private ReadOnly m_item As MailItem
        Friend ReadOnly ToolBar As New ToolStrip
        Friend ReadOnly Editor As New TextBox With {.Multiline = True, .Dock = DockStyle.Fill, .ScrollBars = ScrollBars.Both}

        Friend Sub New(ByVal app As Application, ByVal item As MailItem)
            m_app = app
            m_item = item
            Text = If(item.Subject = "", "Untitled - Message", item.Subject & " - Message")
            Size = New Drawing.Size(640, 420)
            Editor.Text = If(item.BodyFormat = OlBodyFormat.olFormatHTML, item.HTMLBody, item.Body)
            Controls.Add(Editor)
            Controls.Add(New Label With {.Dock = DockStyle.Top, .Text = "To: " & item.To & "    Subject: " & item.Subject})
            Controls.Add(ToolBar)
            AddHandler Editor.TextChanged, Sub() EditorChanged()
        End Sub

        Public ReadOnly Property CurrentItem As Object
            Get
                Return m_item
            End Get
        End Property

        Friend Sub EditorChanged()
            If m_item.BodyFormat = OlBodyFormat.olFormatHTML Then m_item.HTMLBody = Editor.Text Else m_item.Body = Editor.Text
        End Sub

        Public Overloads Sub Close(ByVal saveMode As OlInspectorClose)
            ' saveMode is ignored and the window just closes; Outlook saves the item, discards the
            ' changes or prompts first, as saveMode says.
            Close()
        End Sub

        Protected Overrides Sub OnShown(ByVal e As EventArgs)
            MyBase.OnShown(e)
            m_app.OnInspectorShown(Me)
        End Sub

        Protected Overrides Sub OnActivated(ByVal e As EventArgs)
            MyBase.OnActivated(e)
            If m_app.OpenInspectors.Remove(Me) Then m_app.OpenInspectors.Add(Me)
        End Sub

        Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
            m_app.OpenInspectors.Remove(Me)
            MyBase.OnFormClosed(e)
        End Sub
    End Class

    Public Class MAPIFolder
        Public ReadOnly Property EntryID As String
        Public ReadOnly Property StoreID As String

        Friend Sub New(ByVal id As String, ByVal store As String)
            EntryID = id
            StoreID = store
        End Sub
    End Class

    ''' <summary>The main window: a toolbar for the add-in buttons and a button for a new message.</summary>
    Public Class Explorer
        Inherits Form
        Private ReadOnly m_app As Application
        Friend ReadOnly ToolBar As New ToolStrip

        Friend Sub New(ByVal app As Application)
            m_app = app
            Text = "Outlook - " & app.Folder
            Size = New Drawing.Size(640, 240)
            ToolBar.Items.Add("New E-mail", Nothing, Sub() Call New MailItem(m_app).Display())
            Controls.Add(ToolBar)
        End Sub

        Public ReadOnly Property CurrentFolder As MAPIFolder
            Get
                ' Always the same folder, whose EntryID is "Contacts" and whose StoreID is the
                ' mailbox path; Outlook gives the folder the explorer shows.
                Return New MAPIFolder("Contacts", m_app.Folder)
            End Get
        End Property
    End Class
End Namespace
