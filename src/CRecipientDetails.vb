' Gathers display details for one mail recipient or distribution-list member through the
' Redemption library, and exposes some of them as read-only properties. Load and LoadDLMember each
' first copy fields from the directory entry found by EntryID, then look up the SMTP address in
' contacts. FindContact first tries the folder open in Outlook's active explorer, which
' GetRDOCurrentFolder resolves, and then tries the default Contacts folder. When
' FindContactInFolder finds a match, it overwrites the job title, first and last name and company
' in the shared fields. Fields that a call does not assign keep the values from earlier loads on
' the same instance. Errors are shown in a message box and make the function return False.
Option Compare Text

Imports Redemption

''' <summary>
''' Names the class for COM clients that create it by ProgID.
''' </summary>
<System.Runtime.InteropServices.ProgID("CRecipientDetails_NET.CRecipientDetails")>
Public Class CRecipientDetails

    ''' <summary>
    ''' These fields are filled by Load or LoadDLMember and by FindContactInFolder. Only the job
    ''' title, first and last name, company and name can be read from outside.
    ''' </summary>
    Private m_firstName As String            'Store the 
    Private m_lastName As String             'recipient's
    Private m_address As String              '  details
    Private m_businessTelephoneNumber As String
    Private m_companyName As String
    Private m_department As String
    Private m_jobTitle As String
    Private m_name As String
    Private m_street As String
    Private m_city As String
    Private m_state As String
    Private m_postalCode As String
    Private m_mobileTelephoneNumber As String
    Private m_SMTPAddress As String

    '
    '  Purpose:  This procedure loads an RDOAddressEntry
    '               object into CRecipientDetails properties.
    '
    '   Inputs:  DLMember            An RDOAddressEntry object associated
    '                                   with a distribution list member
    '            myRDOSession        An Redemption RDOSession object
    '
    '  Returns:  True or False
    '
    Public Function LoadDLMember(ByVal DLMember As RDOAddressEntry, ByVal myRDOSession As RDOSession) As Boolean
        ' Any runtime error jumps to ErrorHandler. There, Return LoadDLMember yields the
        ' function's still-unset value, False. True is returned only when every step completes.
        On Error GoTo ErrorHandler

        Dim contactItem As Redemption.RDOContactItem
        Dim trueAddressEntry As RDOAddressEntry
        Dim EntryId As String
        Dim oRDOFolder As RDOFolder

        EntryId = DLMember.EntryID
        ' An empty or Nothing ID equals vbNullString here, so a member with no ID skips the
        ' directory lookup and relies on the steps below.
        If EntryId <> vbNullString Then
            trueAddressEntry = myRDOSession.GetAddressEntryFromID(EntryId)
            If Not trueAddressEntry Is Nothing Then
                m_firstName = trueAddressEntry.FirstName
                m_lastName = trueAddressEntry.LastName
                m_companyName = trueAddressEntry.CompanyName
                m_SMTPAddress = trueAddressEntry.SMTPAddress
                m_address = trueAddressEntry.Address
                m_businessTelephoneNumber = trueAddressEntry.BusinessTelephoneNumber
                m_department = trueAddressEntry.Department
                m_jobTitle = trueAddressEntry.JobTitle
                m_name = trueAddressEntry.Name
                m_street = trueAddressEntry.StreetAddress
                m_city = trueAddressEntry.City
                m_state = trueAddressEntry.StateOrProvince
                m_postalCode = trueAddressEntry.PostalCode
                m_mobileTelephoneNumber = trueAddressEntry.MobileTelephoneNumber
            End If
        End If

        ' This may be Nothing when no explorer folder can be resolved. In that case FindContact
        ' searches only the default Contacts folder.
        oRDOFolder = GetRDOCurrentFolder(RecurringEmailProShared.GlobalShared.m_engine.olApp, myRDOSession)

        ' Without a contact match, the member's own address and name replace those taken from the
        ' directory entry. With a match, the contact fields are already set and only the address
        ' is replaced.
        If Not (FindContact(DLMember.SMTPAddress, myRDOSession, oRDOFolder)) Then
            m_SMTPAddress = DLMember.SMTPAddress
            m_name = DLMember.Name
        Else
            m_SMTPAddress = DLMember.SMTPAddress
            contactItem = Nothing
        End If

        contactItem = Nothing

        oRDOFolder = Nothing

        trueAddressEntry = Nothing
        Return (True)

ErrorHandler:
        ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "RecurringEmailPro.CRecipientDetails.LoadDLMember")
        Return LoadDLMember
    End Function
    '
    '  Purpose:  This procedure loads an Redemption.RDORecipient
    '               object into CRecipientDetails properties.
    '
    '   Inputs:  recip               An Redemption.RDORecipient object
    '            myRDOSession        An Redemption RDOSession object
    '
    '  Returns:  True or False
    '
    Public Function Load(ByVal recip As Redemption.RDORecipient, ByVal myRDOSession As Redemption.RDOSession) As Boolean
        ' Uses the same error handling as LoadDLMember: a failure shows the reason and returns
        ' False.
        On Error GoTo ErrorHandler

        Dim useThisMailAddress As Boolean
        Dim RawAddress As String
        Dim contactItem As Redemption.RDOContactItem
        Dim trueAddressEntry As Redemption.RDOAddressEntry
        Dim EntryId As String
        Dim oRDOFolder As RDOFolder

        EntryId = recip.EntryID
        If EntryId <> vbNullString Then
            trueAddressEntry = myRDOSession.GetAddressEntryFromID(EntryId)
            If Not trueAddressEntry Is Nothing Then
                WriteToLog("LoadRecip", "Found RDO address entry: " + trueAddressEntry.FirstName)

                m_jobTitle = ""

                m_firstName = trueAddressEntry.FirstName
                m_lastName = trueAddressEntry.LastName
                m_companyName = trueAddressEntry.CompanyName
                m_SMTPAddress = trueAddressEntry.SMTPAddress
                m_address = trueAddressEntry.Address
                m_businessTelephoneNumber = trueAddressEntry.BusinessTelephoneNumber
                m_department = trueAddressEntry.Department
                m_jobTitle = trueAddressEntry.JobTitle
                m_name = trueAddressEntry.Name
                m_street = trueAddressEntry.StreetAddress
                m_city = trueAddressEntry.City
                m_state = trueAddressEntry.StateOrProvince
                m_postalCode = trueAddressEntry.PostalCode
                m_mobileTelephoneNumber = trueAddressEntry.MobileTelephoneNumber
            End If
        End If

        oRDOFolder = GetRDOCurrentFolder(RecurringEmailProShared.GlobalShared.m_engine.olApp, myRDOSession)

        useThisMailAddress = False
        ' Unlike LoadDLMember, the contact search uses the recipient's raw Address rather than its
        ' SMTPAddress. An empty address skips the search and leaves useThisMailAddress False.
        RawAddress = recip.Address
        If RawAddress <> vbNullString Then
            useThisMailAddress = FindContact(RawAddress, myRDOSession, oRDOFolder)
        End If

        ' With no contact match, the address and name come from the recipient's own address entry
        ' if it has one. Otherwise they come from the raw address and the recipient's name.
        If Not useThisMailAddress Then
            trueAddressEntry = recip.AddressEntry

            If trueAddressEntry Is Nothing Then
                WriteToLog("LoadRecip", "Did not find any address entry: " + RawAddress)

                m_SMTPAddress = RawAddress
                m_name = recip.Name
            Else
                WriteToLog("LoadRecip", "Found address entry: " + trueAddressEntry.SMTPAddress)

                m_SMTPAddress = trueAddressEntry.SMTPAddress
                m_name = trueAddressEntry.Name
            End If

            trueAddressEntry = Nothing
        Else
            ' On a match, the contact fields came from FindContactInFolder and the name stays as
            ' copied from the directory entry.
            m_SMTPAddress = RawAddress
            contactItem = Nothing
        End If

        oRDOFolder = Nothing

        contactItem = Nothing

        trueAddressEntry = Nothing

        Return (True)

ErrorHandler:
        ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "RecurringEmailPro.CRecipientDetails.Load")
        Return Load
    End Function
    '
    '  Purpose:  This procedure loads sets out properties if an SMTP address
    '            can be linked to a Contact.
    '
    '   Inputs:  SMTPAddress         The address to look for
    '            myRDOSession        An Redemption RDOSession object
    '            myRDOFolder         The folder to search first
    '
    '  Returns:  True or False
    '
    Private Function FindContact(ByVal SMTPAddress As String, ByVal myRDOSession As Redemption.RDOSession, ByVal myRDOFolder As RDOFolder) As Boolean
        ' Any error lands in the handler, which returns whatever FindContact held at that point.
        ' That is False unless a search had already succeeded.
        On Error GoTo ErrorHandler
        Dim defaultContacts As RDOFolder
        Dim lookDefault As Boolean

        defaultContacts = Nothing
        FindContact = False

        If Not myRDOFolder Is Nothing Then
            FindContact = FindContactInFolder(SMTPAddress, myRDOSession, myRDOFolder)

            ' The default Contacts folder is searched second, and is skipped when it is the folder
            ' just searched. Option Compare Text makes that EntryID comparison case-insensitive.
            If Not FindContact Then
                defaultContacts = myRDOSession.GetDefaultFolder(rdoDefaultFolders.olFolderContacts)
                lookDefault = True
                If defaultContacts.EntryID = myRDOFolder.EntryID Then
                    lookDefault = False
                End If
                If lookDefault Then FindContact = FindContactInFolder(SMTPAddress, myRDOSession, defaultContacts)
                defaultContacts = Nothing
            End If
        Else
            ' With no current folder, only the default Contacts folder is tried.
            Return FindContactInFolder(SMTPAddress, myRDOSession, myRDOSession.GetDefaultFolder(rdoDefaultFolders.olFolderContacts))
        End If

        Return (FindContact)

ErrorHandler:
        ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOKOnly, "RecurringEmailPro.CRecipients.FindContact")
        Return (FindContact)
    End Function
    '
    '  Purpose:  This procedure loads sets out properties if an SMTP address
    '            can be linked to a Contact in the given folder.
    '
    '   Inputs:  SMTPAddress         The address to look for
    '            myRDOSession        An Redemption RDOSession object
    '            myRDOFolder         The folder to search
    '
    '  Returns:  True or False
    '
    Private Function FindContactInFolder(ByVal SMTPAddress As String, ByVal myRDOSession As Redemption.RDOSession, ByVal myRDOFolder As RDOFolder) As Boolean
        On Error GoTo ErrorHandler
        Dim folderItems As Redemption.RDOItems
        Dim SortField As String
        Dim AddField As String
        Dim Fields As String
        Dim mapiTable As Redemption.MAPITable
        Dim tables As Object
        Dim X As Integer
        Dim Count As Integer
        ' Progress marker shown in the error message: 2 before the folder check, 4 once a folder
        ' exists, 6 once its items are fetched.
        Dim locateLine As Integer = 2
        Dim safeAddress As String

        If Not myRDOFolder Is Nothing Then
            locateLine = 4

            WriteToLog("FindContactInFolder", "Considering folder: " + myRDOFolder.Name)

            ' Folders whose default item type is not contact are not queried, so the result stays
            ' False.
            If myRDOFolder.DefaultItemType() = Redemption.rdoItemType.olContactItem Then
                folderItems = myRDOFolder.Items
                locateLine = 6

                WriteToLog("FindContact", "Looking for contact with email '" + SMTPAddress + "'")
                SortField = "JobTitle, " +
                            "FirstName, LastName, CompanyName, "
                AddField = "Email1Address, Email2Address, Email3Address"
                ' Selects the four columns copied below plus the three email columns used in the
                ' WHERE clause.
                Fields = SortField + AddField

                FindContactInFolder = False

                mapiTable = folderItems.MAPITable
                ' Doubling single quotes keeps the address inside the SQL string literal. For
                ' example, o'neil@host becomes o''neil@host.
                safeAddress = Replace(SMTPAddress, "'", "''")
                tables = mapiTable.ExecSQL("SELECT " + Fields + " FROM Folder " + "WHERE Email1Address = '" + safeAddress + "' OR Email2Address = '" + safeAddress + "' OR Email3Address = '" + safeAddress + "'")
                ' tables is late bound. A RecordCount above zero means at least one contact has
                ' the address in any of its three email slots.
                If tables.RecordCount > 0 Then
                    Count = tables.RecordCount

                    ' Exit For ends the loop after the first row, so when several contacts match,
                    ' only the first row's values are copied.
                    For X = 1 To Count
                        WriteToLog("FindContact", "Found contact")

                        ' Appending an empty string turns a Nothing field value into an empty
                        ' string.
                        m_jobTitle = tables.Fields("JobTitle").Value & ""
                        m_firstName = tables.Fields("FirstName").Value & ""
                        m_lastName = tables.Fields("LastName").Value & ""
                        m_companyName = tables.Fields("CompanyName").Value & ""
                        FindContactInFolder = True
                        Exit For
                    Next
                Else
                    WriteToLog("FindContact", "Contact not found in " + myRDOFolder.Name + " folder")
                    FindContactInFolder = False
                End If

                tables = Nothing
                mapiTable = Nothing
            End If
        End If

        folderItems = Nothing

        Return (FindContactInFolder)

ErrorHandler:
        ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred at line " + CStr(locateLine) + ".  Reason: " & Err.Description, vbOKOnly, "RecurringEmailPro.FindContact")
        Return (FindContactInFolder)
    End Function


    ''' <summary>
    ''' Maps the folder shown in Outlook's active explorer to the matching Redemption folder, or
    ''' returns Nothing.
    ''' </summary>
    Private Function GetRDOCurrentFolder(ByVal olApp As Microsoft.Office.Interop.Outlook.Application, ByVal myRDOSession As Redemption.RDOSession) As Redemption.RDOFolder
        On Error GoTo ErrorHandler

        Dim explorer As Microsoft.Office.Interop.Outlook.Explorer
        Dim currentFolder As Microsoft.Office.Interop.Outlook.MAPIFolder

        ' If Outlook has no active explorer, reading CurrentFolder fails. The handler then shows a
        ' message and returns Nothing.
        explorer = olApp.ActiveExplorer()
        currentFolder = explorer.CurrentFolder
        ' From here on, errors are ignored, so a failed lookup by entry ID alone leaves the result
        ' Nothing and triggers the retry with the store ID. If that also fails, Nothing is
        ' returned without a message.
        On Error Resume Next
        GetRDOCurrentFolder = myRDOSession.GetFolderFromID(currentFolder.EntryID)
        If GetRDOCurrentFolder Is Nothing Then
            GetRDOCurrentFolder = myRDOSession.GetFolderFromID(currentFolder.EntryID, currentFolder.StoreID)
        End If

        currentFolder = Nothing
        explorer = Nothing
        Return (GetRDOCurrentFolder)

ErrorHandler:
        ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOKOnly, "RecurringEmailPro.CRecipientsDetails.GetRDOCurrentFolder")
        Return (GetRDOCurrentFolder)
    End Function


    ''' <summary>
    ''' These properties return Nothing until a load has assigned the field.
    ''' </summary>
    Public ReadOnly Property JobTitle() As String
        Get

            Return (m_jobTitle)
        End Get
    End Property
    Public ReadOnly Property FirstName() As String
        Get

            Return (m_firstName)
        End Get
    End Property
    Public ReadOnly Property LastName() As String
        Get

            Return (m_lastName)
        End Get
    End Property
    Public ReadOnly Property CompanyName() As String
        Get

            Return (m_companyName)
        End Get
    End Property
    ''' <summary>
    ''' Returns the entry, member or recipient name chosen by the last load, not a combination of
    ''' first and last name.
    ''' </summary>
    Public ReadOnly Property FullName() As String
        Get

            Return (m_name)
        End Get
    End Property
    ''' <summary>
    ''' Creates a new log object for each message and writes it under a fixed application name.
    ''' </summary>
    Private Sub WriteToLog(ByRef functionName As String, ByRef msg As String)
        Dim log As New ElnetoShared.CLog
        log.SaveMessage("RecurringEmailPro", functionName, msg, False)
        log = Nothing
    End Sub


End Class
