' Stand-in for the Redemption library (RDO objects, SafeInspector, SafeMailItem, MAPIUtils) and for the
' ADO recordset that MAPITable.ExecSQL answers with. It works on the mailbox folder of the running
' stand-in Outlook (Outlook.vb). The ProgIds SSOutlook.SS* are the names the module creates them by.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace Redemption

    Public Enum rdoDefaultFolders
        olFolderOutbox = 4
        olFolderContacts = 10
    End Enum

    Public Enum rdoItemType
        olMailItem = 0
        olContactItem = 2
    End Enum

    Public Enum rdoAccountCategory
        acMail = 2
    End Enum

    <ProgId("SSOutlook.SSRDOSession")>
    Public Class RDOSession
        Private m_app As Outlook.Application
        Private m_profileName As String

        ''' <summary>Outlook's NameSpace.MAPIOBJECT: the session then works in Outlook's mailbox.</summary>
        Public Property MAPIOBJECT As Object
            Get
                Return m_app
            End Get
            Set(ByVal value As Object)
                m_app = value
            End Set
        End Property

        ''' <summary>
        ''' The profile name is only remembered and no MAPI logon takes place; the session attaches
        ''' to the running Outlook of this stub, unlike Redemption, whose Logon opens the named
        ''' profile.
        ''' </summary>
        Public Sub Logon(Optional ByVal profileName As String = "")
            m_app = Outlook.Application.Running
            m_profileName = profileName
        End Sub

        Public ReadOnly Property ProfileName As String
            Get
                If String.IsNullOrEmpty(m_profileName) Then Return m_app.Session.CurrentProfileName
                Return m_profileName
            End Get
        End Property

        Public Function GetMessageFromID(ByVal entryId As String) As RDOMail
            Return New RDOMail(m_app.SavedItems(entryId))
        End Function

        Public Function GetAddressEntryFromID(ByVal entryId As String) As Object
            Dim entry As Outlook.AddressEntry = m_app.FindAddressEntry(entryId)
            If entry Is Nothing Then Return Nothing
            Return New RDOAddressEntry(entry)
        End Function

        ''' <summary>
        ''' Every folder type other than contacts gives the Outbox here, whereas Redemption returns
        ''' the default folder of whichever type is asked for.
        ''' </summary>
        Public Function GetDefaultFolder(ByVal folderType As rdoDefaultFolders) As RDOFolder
            Return New RDOFolder(m_app, If(folderType = rdoDefaultFolders.olFolderContacts, "Contacts", "Outbox"))
        End Function

        ''' <summary>
        ''' The store ID is ignored and the entry ID becomes the folder's name, unlike Redemption,
        ''' which opens the folder by its MAPI entry ID within that store.
        ''' </summary>
        Public Function GetFolderFromID(ByVal entryId As String, Optional ByVal storeId As String = "") As RDOFolder
            Return New RDOFolder(m_app, entryId)
        End Function

        Public ReadOnly Property CurrentUser As RDOAddressEntry
            Get
                Return New RDOAddressEntry(New Outlook.AddressEntry(m_app, Nothing, m_app.Session.Accounts.Item(1).SmtpAddress))
            End Get
        End Property

        Public ReadOnly Property Accounts As RDOAccounts
            Get
                Return New RDOAccounts(m_app)
            End Get
        End Property
    End Class

    Public Class RDOAccounts
        Private ReadOnly m_app As Outlook.Application

        Friend Sub New(ByVal app As Outlook.Application)
            m_app = app
        End Sub

        ''' <summary>
        ''' The category is ignored in this stub, so the list indexes all of the session's accounts,
        ''' unlike Redemption, which orders only the accounts of the given category.
        ''' </summary>
        Public Function GetOrder(ByVal category As rdoAccountCategory) As RDOAccountOrderList
            Return New RDOAccountOrderList(m_app)
        End Function
    End Class

    Public Class RDOAccountOrderList
        Private ReadOnly m_app As Outlook.Application

        Friend Sub New(ByVal app As Outlook.Application)
            m_app = app
        End Sub

        Public Function Item(ByVal index As Integer) As RDOAccount
            Return New RDOAccount(m_app.Session.Accounts.Item(index).SmtpAddress)
        End Function
    End Class

    Public Class RDOAccount
        Public ReadOnly Property Name As String

        Friend Sub New(ByVal accountName As String)
            Name = accountName
        End Sub
    End Class

    Public Class RDOContactItem
    End Class

    Public Class RDOMail
        Friend ReadOnly Item As Outlook.MailItem

        Friend Sub New(ByVal mailItem As Outlook.MailItem)
            Item = mailItem
        End Sub

        Public ReadOnly Property Recipients As RDORecipients
            Get
                Return New RDORecipients(Item.Recipients)
            End Get
        End Property

        Public Property Subject As String
            Get
                Return Item.Subject
            End Get
            Set(ByVal value As String)
                Item.Subject = value
            End Set
        End Property

        Public Property Body As String
            Get
                Return Item.Body
            End Get
            Set(ByVal value As String)
                Item.Body = value
            End Set
        End Property

        Public Sub Send()
            Item.Send()
        End Sub
    End Class

    Public Class RDORecipients
        Private ReadOnly m_recipients As Outlook.Recipients

        Friend Sub New(ByVal recipients As Outlook.Recipients)
            m_recipients = recipients
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_recipients.Count
            End Get
        End Property

        Public Function Item(ByVal index As Integer) As RDORecipient
            Return New RDORecipient(m_recipients.Item(index))
        End Function

        Public Function Add(ByVal nameOrAddress As String) As RDORecipient
            Return New RDORecipient(m_recipients.Add(nameOrAddress))
        End Function

        Public Function ResolveAll() As Boolean
            Return m_recipients.ResolveAll()
        End Function
    End Class

    Public Class RDORecipient
        Private ReadOnly m_recipient As Outlook.Recipient

        Friend Sub New(ByVal recipient As Outlook.Recipient)
            m_recipient = recipient
        End Sub

        Public ReadOnly Property AddressEntry As RDOAddressEntry
            Get
                If m_recipient.AddressEntry Is Nothing Then Return Nothing
                Return New RDOAddressEntry(m_recipient.AddressEntry)
            End Get
        End Property

        Public ReadOnly Property Address As String
            Get
                Return m_recipient.Address
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return m_recipient.Name
            End Get
        End Property

        Public ReadOnly Property EntryID As String
            Get
                If m_recipient.AddressEntry Is Nothing Then Return ""
                Return m_recipient.AddressEntry.ID
            End Get
        End Property

        ''' <summary>
        ''' The showDialog flag is ignored in this stub, so no resolve dialog appears even when it
        ''' is True, unlike Redemption.
        ''' </summary>
        Public Function Resolve(Optional ByVal showDialog As Boolean = False) As Boolean
            Return m_recipient.Resolve()
        End Function
    End Class

    ''' <summary>An address book entry; a contact's fields come from Contacts.csv.</summary>
    Public Class RDOAddressEntry
        Private ReadOnly m_entry As Outlook.AddressEntry

        Friend Sub New(ByVal entry As Outlook.AddressEntry)
            m_entry = entry
        End Sub

        Public ReadOnly Property Type As String
            Get
                Return m_entry.Type
            End Get
        End Property

        Public ReadOnly Property Members As RDOAddressEntries
            Get
                If m_entry.Members Is Nothing Then Return Nothing
                Return New RDOAddressEntries(m_entry.Members)
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return m_entry.Name
            End Get
        End Property

        Public ReadOnly Property Address As String
            Get
                Return m_entry.Address
            End Get
        End Property

        ''' <summary>
        ''' Gives the same value as Address in this stub; in Redemption the SMTP address can differ
        ''' from Address for entries that are not SMTP, such as Exchange ones.
        ''' </summary>
        Public ReadOnly Property SMTPAddress As String
            Get
                Return m_entry.Address
            End Get
        End Property

        Public ReadOnly Property EntryID As String
            Get
                Return m_entry.ID
            End Get
        End Property

        Public ReadOnly Property FirstName As String
            Get
                Return m_entry.Field("FirstName")
            End Get
        End Property

        Public ReadOnly Property LastName As String
            Get
                Return m_entry.Field("LastName")
            End Get
        End Property

        Public ReadOnly Property CompanyName As String
            Get
                Return m_entry.Field("CompanyName")
            End Get
        End Property

        Public ReadOnly Property JobTitle As String
            Get
                Return m_entry.Field("JobTitle")
            End Get
        End Property

        Public ReadOnly Property BusinessTelephoneNumber As String
            Get
                Return m_entry.Field("BusinessTelephoneNumber")
            End Get
        End Property

        Public ReadOnly Property Department As String
            Get
                Return m_entry.Field("Department")
            End Get
        End Property

        Public ReadOnly Property StreetAddress As String
            Get
                Return m_entry.Field("StreetAddress")
            End Get
        End Property

        Public ReadOnly Property City As String
            Get
                Return m_entry.Field("City")
            End Get
        End Property

        Public ReadOnly Property StateOrProvince As String
            Get
                Return m_entry.Field("StateOrProvince")
            End Get
        End Property

        Public ReadOnly Property PostalCode As String
            Get
                Return m_entry.Field("PostalCode")
            End Get
        End Property

        Public ReadOnly Property MobileTelephoneNumber As String
            Get
                Return m_entry.Field("MobileTelephoneNumber")
            End Get
        End Property
    End Class

    Public Class RDOAddressEntries
        Private ReadOnly m_entries As Outlook.AddressEntries

        Friend Sub New(ByVal entries As Outlook.AddressEntries)
            m_entries = entries
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_entries.Count
            End Get
        End Property

        Public Function Item(ByVal index As Integer) As RDOAddressEntry
            Return New RDOAddressEntry(m_entries.Item(index))
        End Function
    End Class

    Public Class RDOFolder
        Private ReadOnly m_app As Outlook.Application
        Public ReadOnly Property EntryID As String

        Friend Sub New(ByVal app As Outlook.Application, ByVal id As String)
            m_app = app
            EntryID = id
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return EntryID
            End Get
        End Property

        Public Function DefaultItemType() As rdoItemType
            Return If(EntryID = "Contacts", rdoItemType.olContactItem, rdoItemType.olMailItem)
        End Function

        Public ReadOnly Property Items As RDOItems
            Get
                Return New RDOItems(m_app)
            End Get
        End Property
    End Class

    Public Class RDOItems
        Private ReadOnly m_app As Outlook.Application

        Friend Sub New(ByVal app As Outlook.Application)
            m_app = app
        End Sub

        ''' <summary>
        ''' The message class is ignored and a mail item is always made, unlike Redemption, which
        ''' creates an item of the requested class.
        ''' </summary>
        Public Function Add(ByVal messageClass As String) As RDOMail
            Return New RDOMail(New Outlook.MailItem(m_app))
        End Function

        Public ReadOnly Property MAPITable As MAPITable
            Get
                Return New MAPITable(m_app)
            End Get
        End Property
    End Class

    ''' <summary>Answers "SELECT columns FROM Folder WHERE condition" over the contacts.</summary>
    Public Class MAPITable
        Private ReadOnly m_app As Outlook.Application

        Friend Sub New(ByVal app As Outlook.Application)
            m_app = app
        End Sub

        ''' <summary>
        ''' Only the WHERE clause is used, as a DataTable filter over the contacts; the selected
        ''' column list and the name after FROM must match the pattern but do not shape the result,
        ''' unlike Redemption, which returns the chosen columns of that table.
        ''' </summary>
        Public Function ExecSQL(ByVal sql As String) As Object
            Dim query As Match = Regex.Match(sql, "^\s*SELECT\s+(\w+(?:\s*,\s*\w+)*)\s+FROM\s+\w+(?:\s+WHERE\s+(.+))?$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not query.Success Then Throw New ArgumentException("Unsupported SQL: " & sql)
            Return New ADODB.Recordset(m_app.Contacts().Select(query.Groups(2).Value))
        End Function
    End Class

    <ProgId("SSOutlook.SSMAPIUtils")>
    Public Class MAPIUtils
        ''' <summary>
        ''' Both arguments are ignored in this stub.
        ''' </summary>
        Public Sub DeliverNow(Optional ByVal flags As Integer = 0, Optional ByVal parentWindow As Integer = 0)
            Outlook.Application.Running.Deliver()
        End Sub
    End Class

    ''' <summary>Wraps an Outlook inspector; its plain text editor types into the compose window.</summary>
    <ProgId("SSOutlook.SSSafeInspector")>
    Public Class SafeInspector
        Public Property Item As Object

        Public ReadOnly Property PlainTextEditor As Object
            Get
                Return New PlainTextEditor(CType(Item, Outlook.Inspector))
            End Get
        End Property

        ''' <summary>
        ''' This and the RTF and Word editors give Nothing in this stub, whereas Redemption returns
        ''' an editor object for inspectors in those formats.
        ''' </summary>
        Public ReadOnly Property HTMLEditor As Object
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property RTFEditor As Object
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property WordEditor As Object
            Get
                Return Nothing
            End Get
        End Property
    End Class

    Public Class PlainTextEditor
        Private ReadOnly m_inspector As Outlook.Inspector

        Friend Sub New(ByVal inspector As Outlook.Inspector)
            m_inspector = inspector
        End Sub

        ''' <summary>Setting it replaces the selection, so text goes in at the cursor.</summary>
        Public Property SelText As String
            Get
                Return m_inspector.Editor.SelectedText
            End Get
            Set(ByVal value As String)
                m_inspector.Editor.SelectedText = value
            End Set
        End Property
    End Class

    <ProgId("SSOutlook.SSSafeMailItem")>
    Public Class SafeMailItem
        Public Property Item As Object

        Public Sub Display()
            Item.Display()
        End Sub
    End Class
End Namespace

Namespace ADODB
    Public Class Recordset
        Private ReadOnly m_rows As DataRow()

        Friend Sub New(ByVal rows As DataRow())
            m_rows = rows
        End Sub

        Public ReadOnly Property RecordCount As Integer
            Get
                Return m_rows.Length
            End Get
        End Property

        ''' <summary>The named column of the current (first) record.</summary>
        Public Function Fields(ByVal name As String) As Field
            Return New Field(m_rows(0)(name))
        End Function
    End Class

    Public Class Field
        Public ReadOnly Property Value As Object

        Friend Sub New(ByVal fieldValue As Object)
            Value = fieldValue
        End Sub
    End Class
End Namespace
