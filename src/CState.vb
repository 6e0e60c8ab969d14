' Holds the state of one mailing run: a MAPI session opened through Redemption, a mail item built
' from an Outlook template, the campaign data read from an XML file, and per-profile settings read
' from the registry. Initialize must run first, because it opens the session and sets m_appTitle,
' the settings key that Load and every setting-backed property use. Load then reads the data file
' named in settings and creates the mail from the .oft file beside it. It also strips the mail's
' recipients and finds the Outbox. Most properties return what Load stored, while the send
' settings are read fresh on each access.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook
Imports ElnetoShared

Class CState

    ''' <summary>
    ''' Created once in Initialize and reused by later calls; it also supplies the profile name and
    ''' the Outbox folder.
    ''' </summary>
    Private m_myRDOSession As Redemption.RDOSession
    ''' <summary>
    ''' Mail item created from the template in Load; IsLoaded reports whether it exists.
    ''' </summary>
    Private m_myOriginalMail As Microsoft.Office.Interop.Outlook.MailItem
    Private m_myRDOOutboxFolder As Redemption.RDOFolder

    Private m_itemMessageClass As String
    Private m_itemInternetCodepage As Int64
    Private m_itemSenderEntryId As String
    Private m_itemSenderName As String
    Private m_itemSenderEmailAddress As String
    Private m_itemSendFromAccount As String
    Private m_itemBCCAddress As String
    ''' <summary>
    ''' Child nodes of /Campaign/Recipients; left unchanged when the file has no Campaign element.
    ''' </summary>
    Private m_recipientsList As Xml.XmlNodeList

    Private m_emailFormat As String
    Private m_reportName As String
    Private m_utils As Redemption.MAPIUtils

    ReadOnly Property myRDOSession As Redemption.RDOSession
        Get
            myRDOSession = m_myRDOSession
        End Get
    End Property

    ReadOnly Property myOriginalMail()
        Get
            myOriginalMail = m_myOriginalMail
        End Get
    End Property

    ReadOnly Property ItemMessageClass As String
        Get
            ItemMessageClass = m_itemMessageClass
        End Get
    End Property

    ReadOnly Property ItemInternetCodepage As Int64
        Get
            ItemInternetCodepage = m_itemInternetCodepage
        End Get
    End Property

    ReadOnly Property ItemSenderEntryId As String
        Get
            ItemSenderEntryId = m_itemSenderEntryId
        End Get
    End Property

    ReadOnly Property ItemSenderName As String
        Get
            ItemSenderName = m_itemSenderName
        End Get
    End Property

    ReadOnly Property ItemSendFromAccount As String
        Get
            ItemSendFromAccount = m_itemSendFromAccount
        End Get
    End Property

    ReadOnly Property ItemBCCAddress As String
        Get
            ItemBCCAddress = m_itemBCCAddress
        End Get
    End Property

    ReadOnly Property ItemSenderEmailAddress As String
        Get
            ItemSenderEmailAddress = m_itemSenderEmailAddress
        End Get
    End Property

    ReadOnly Property myRDOOutboxFolder As Redemption.RDOFolder
        Get
            myRDOOutboxFolder = m_myRDOOutboxFolder
        End Get
    End Property

    ReadOnly Property recipientsList As Xml.XmlNodeList
        Get
            recipientsList = m_recipientsList
        End Get
    End Property

    ReadOnly Property emailFormat As String
        Get
            emailFormat = m_emailFormat
        End Get
    End Property

    ReadOnly Property reportName As String
        Get
            reportName = m_reportName
        End Get
    End Property

    ''' <summary>
    ''' Returns the same value as reportName, which is the subject made into a file name.
    ''' </summary>
    ReadOnly Property campaignName As String
        Get
            campaignName = m_reportName
        End Get
    End Property

    ReadOnly Property DisplayFirstMessage As Integer
        Get
            ' Read from the registry on each access under the key set by Initialize, so each read
            ' sees the currently stored value; defaults to 1 when unset.
            DisplayFirstMessage = CInt(GetSetting(m_appTitle, "RecurringEmailPro", "DisplayFirstMessage", 1))
        End Get
    End Property

    ReadOnly Property SendMessageEveryNSeconds As Integer
        Get
            SendMessageEveryNSeconds = CInt(GetSetting(m_appTitle, "RecurringEmailPro", "SendMessageEveryNSeconds", 0))
        End Get
    End Property

    ReadOnly Property RecipientIndex As Integer
        Get
            RecipientIndex = CInt(GetSetting(m_appTitle, "RecurringEmailPro", "RecipientIndex", 0))
        End Get
    End Property

    ReadOnly Property SendState As String
        Get
            SendState = GetSetting(m_appTitle, "RecurringEmailPro", "SendState", "Idle")
        End Get
    End Property

    ReadOnly Property PerformSendReceiveWanted As Boolean
        Get
            ' CBool of the stored text, so the default "False" gives False.
            PerformSendReceiveWanted = CBool(GetSetting(m_appTitle, "RecurringEmailPro", "PerformSendReceiveWanted", "False"))
        End Get
    End Property

    ReadOnly Property PerformSendReceiveAt As Integer
        Get
            ' The registry value read here is named PerformSendReceive, not PerformSendReceiveAt.
            PerformSendReceiveAt = CInt(GetSetting(m_appTitle, "RecurringEmailPro", "PerformSendReceive", 0))
        End Get
    End Property

    ReadOnly Property Utils() As Redemption.MAPIUtils
        Get
            Utils = m_utils
        End Get
    End Property

    Public Function Initialize() As Boolean
        ' On any failure the handler shows the last lineNbr marker with the error text, and the
        ' function returns False, its default.
        On Error GoTo PROC_ERR

        ' lineNbr values are step markers for the error message, not source line numbers.
        Dim lineNbr As Integer = 6
        ' A repeated call keeps the open session and only refreshes m_appTitle and m_utils.
        If (m_myRDOSession Is Nothing) Then
            m_myRDOSession = CreateObject("SSOutlook.SSRDOSession")
            lineNbr = 8
            Dim currentProfile As String = GetSetting("ElnetoSoftware", "ElnetoSoftware", "CurrentProfile", "")
            ' The stored profile carries the "ElnetoSoftware - " prefix, so "ElnetoSoftware -
            ' Work" logs on to profile "Work". An empty setting logs on with no profile name.
            Dim userProfile As String = Replace(currentProfile, "ElnetoSoftware - ", "", 1, -1, CompareMethod.Binary)
            If userProfile <> "" Then
                m_myRDOSession.Logon(userProfile)
            Else
                m_myRDOSession.Logon()
            End If
        End If
        lineNbr = 10
        ' Settings key for this profile: the same prefix followed by the profile name, such as
        ' Work. It must be set before Load or any setting-backed property runs.
        m_appTitle = "ElnetoSoftware - " & m_myRDOSession.ProfileName

        lineNbr = 12
        m_utils = CreateObject("SSOutlook.SSMAPIUtils")

        Initialize = True

PROC_EXIT:
        Exit Function

PROC_ERR:
        CYSUtil.YSUtil_MsgBox("Error occurred at line " & lineNbr & ".  Reason: " & Err.Description, , My.Application.Info.AssemblyName & ".CState.Initialize")
        Resume PROC_EXIT
    End Function

    Function IsLoaded() As Boolean
        Dim rc As Boolean = False
        If (Not m_myOriginalMail Is Nothing) Then rc = True
        IsLoaded = rc
    End Function

    ''' <summary>
    ''' Returns True only when every step completes; any error jumps to PROC_ERR and leaves the
    ''' result False.
    ''' </summary>
    Function Load() As Boolean
        On Error GoTo PROC_ERR

        Load = False
        ' Sender fields are cleared first; of these, only the BCC address and the sender email
        ' address are set again below.
        m_itemSenderEntryId = ""
        m_itemSenderEmailAddress = ""
        m_itemSenderName = ""
        m_itemBCCAddress = ""
        Dim lineNbr As Integer = 8

        Dim dataFilePath As String = GetSetting(m_appTitle, "RecurringEmailPro", "DataFilePath", "")
        ' The template sits next to the data file. Every ".xml", matched without regard to case,
        ' becomes ".oft", so Campaign.XML gives Campaign.oft.
        Dim templateFilePath As String = Replace(dataFilePath, ".xml", ".oft", 1, -1, CompareMethod.Text)
        lineNbr = 10

        Dim successfulLoad As Boolean = True
        Dim xmlDoc As System.Xml.XmlDocument = New Xml.XmlDocument

        xmlDoc.Load(dataFilePath)

        If successfulLoad = True Then
            ' A Campaign element anywhere in the file allows this step, but the XPath below needs
            ' Campaign as the root. If it is not the root, recipientsNode is Nothing and the log
            ' call raises an error.
            Dim recipientsNodeList As Xml.XmlNodeList = xmlDoc.GetElementsByTagName("Campaign")
            Dim recipientsNode As Xml.XmlNode

            If Not recipientsNodeList Is Nothing Then
                If recipientsNodeList.Count <> 0 Then
                    Dim recipientsElements As Xml.XmlNodeList = xmlDoc.SelectNodes("/Campaign/Recipients")
                    recipientsNode = recipientsElements.Item(0)

                    WriteToLog("ShowFirstMessage", "RecipientNode Name: " & recipientsNode.Name)

                    m_recipientsList = recipientsNode.ChildNodes
                End If
            End If

            Dim bccAddressElements As Xml.XmlNodeList = xmlDoc.SelectNodes("/Campaign/BCCAddress")
            ' A missing BCCAddress or SendUsingAccount element makes Item(0) Nothing, so reading
            ' InnerText raises an error and Load returns False.
            m_itemBCCAddress = bccAddressElements.Item(0).InnerText

            Dim sendUsingAccountElements As Xml.XmlNodeList = xmlDoc.SelectNodes("/Campaign/SendUsingAccount")
            m_itemSenderEmailAddress = sendUsingAccountElements.Item(0).InnerText

            recipientsNodeList = Nothing
        Else
            CYSUtil.YSUtil_MsgBox("Error occurred.  Failed to load xml file at " & dataFilePath, , "RecurringEmailPro.CState.Load")
        End If
        xmlDoc = Nothing

        lineNbr = 12
        ' Created through the shared engine's Outlook application, not through the Redemption
        ' session.
        m_myOriginalMail = RecurringEmailProShared.GlobalShared.m_engine.olApp.CreateItemFromTemplate(templateFilePath)

        WriteToLog("State.Load", "TypeName(m_myOriginalRDOMail): " & CYSUtil.OutlookTypeName(m_myOriginalMail))
        WriteToLog("State.Load", "m_myOriginalRDOMail.MessageClass: " & m_myOriginalMail.MessageClass)
        WriteToLog("State.Load", "m_myOriginalRDOMail.Subject: " & m_myOriginalMail.Subject)

        lineNbr = 14
        ' The subject made into a file name; campaignName also returns this value.
        m_reportName = MakeValidFileName(m_myOriginalMail.Subject)

        ' A body format other than plain, HTML or rich text leaves m_emailFormat at its earlier
        ' value.
        lineNbr = 16
        'set emailFormat
        If m_myOriginalMail.BodyFormat = Outlook.OlBodyFormat.olFormatPlain Then
            m_emailFormat = "TEXT"
        ElseIf m_myOriginalMail.BodyFormat = Outlook.OlBodyFormat.olFormatHTML Then
            m_emailFormat = "HTML"
        ElseIf m_myOriginalMail.BodyFormat = Outlook.OlBodyFormat.olFormatRichText Then
            m_emailFormat = "RTF"
        End If

        lineNbr = 18

        Dim i As Integer
        ' Removing by descending index keeps the lower indexes valid. With 3 recipients it removes
        ' 3, then 2, then 1, leaving the template with none.
        For i = m_myOriginalMail.Recipients.Count To 1 Step -1   'can't delete from back to front in a for each loop
            lineNbr = 512
            m_myOriginalMail.Recipients.Remove(i)
        Next
        lineNbr = 20
        ' Looked up last, so a load that fails earlier keeps the previous Outbox reference.
        m_myRDOOutboxFolder = m_myRDOSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderOutbox)
        Return True

PROC_EXIT:
        Exit Function

PROC_ERR:
        CYSUtil.YSUtil_MsgBox("Error occurred at line " & lineNbr & ".  Reason: " & Err.Description,
               , My.Application.Info.AssemblyName & ".State.Load")
        Resume PROC_EXIT
    End Function

    ''' <summary>
    ''' Sets Save to False, then returns True without storing anything.
    ''' </summary>
    Function Save() As Boolean
        On Error GoTo PROC_ERR

        Dim lineNbr As Integer
        Save = False

        'does nothing

        Return True

PROC_EXIT:
        Exit Function

PROC_ERR:
        CYSUtil.YSUtil_MsgBox("Error occurred at line " & lineNbr & ".  Reason: " & Err.Description, , My.Application.Info.AssemblyName & ".State.Save")
        Resume PROC_EXIT
    End Function

    ''' <summary>
    ''' Releases the COM mail item through the helper before dropping all held references.
    ''' </summary>
    Private Sub Class_Terminate()
        CYSUtil.YSUtil_DestroyComObject(m_myOriginalMail)
        m_recipientsList = Nothing
        m_myRDOOutboxFolder = Nothing
        m_myOriginalMail = Nothing
        m_myRDOSession = Nothing
        m_utils = Nothing
    End Sub

    Public Sub New()

        MyBase.New()
    End Sub
End Class
