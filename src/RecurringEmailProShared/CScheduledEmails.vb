' Keeps the list of scheduled email definitions in memory and stores it as an XML file. The file's
' path comes from the VB settings store and defaults to ScheduledEmailsPro.xml in the app data
' folder. Load has to run before Item, Add, Remove or Save, because only Load creates the backing
' collection; Count alone returns 0 before then. Load parses each /ScheduledEmails/ScheduledEmail
' node into a CScheduledEmail through the GetXnode helpers. Save renumbers every ID to its list
' position and overwrites the whole file. Remove also deletes the folder holding the item's
' template file.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Xml
Imports ElnetoShared.CYSUtil

Namespace RecurringEmailProShared

Public Class CScheduledEmails

    '« The following is a Collection of the CScheduledEmail objects »
    Dim m_scheduledEmails As Collection(Of CScheduledEmail)

    ''' <summary>
    ''' The index is zero-based, and an out-of-range index raises the collection's own exception.
    ''' </summary>
    Public Function Item(ByVal index As Integer) As CScheduledEmail
        Return m_scheduledEmails.Item(index)
    End Function

    Public Function Count() As Integer
        If m_scheduledEmails Is Nothing Then
            Count = 0
            Exit Function
        End If

        Count = m_scheduledEmails.Count
    End Function

    ''' <summary>
    ''' No duplicate-ID check is made and the result is always True; IDs only become unique
    ''' positions on the next Save.
    ''' </summary>
    Public Function Add(ByVal scheduledEmail As CScheduledEmail) As Boolean
        m_scheduledEmails.Add(scheduledEmail)
        Add = True
    End Function

    ''' <summary>
    ''' Matches on ID rather than position, so it still works after an earlier Remove shifts later
    ''' items, since their IDs are not renumbered until Save. It returns True whether or not a match
    ''' was found.
    ''' </summary>
    Public Function Remove(ByVal uniqueId As Integer) As Boolean
        Dim foundIt As Boolean = False

        Dim scheduledEmail As CScheduledEmail
        For i As Integer = 0 To m_scheduledEmails.Count - 1
            scheduledEmail = m_scheduledEmails.Item(i)
            If scheduledEmail.ID = uniqueId Then
                Dim templateDirectory As String = System.IO.Path.GetDirectoryName(scheduledEmail.TemplateFilePath)
                YSUtil_RecursiveDeleteFolder(templateDirectory, True)
                ' Directory.Delete without the recursive flag fails on a non-empty folder, so it
                ' runs after the helper call and only if the folder still exists.
                If Directory.Exists(templateDirectory) Then
                    Directory.Delete(templateDirectory)
                End If
                m_scheduledEmails.RemoveAt(i)
                ' Leaving right after RemoveAt stops the loop from reading the shifted item or
                ' running past the reduced Count.
                Exit For
            End If
            scheduledEmail = Nothing
        Next

        Remove = True

    End Function

    ''' <summary>
    ''' Any items added or changed since the last Save are discarded here, because the collection is
    ''' rebuilt before reading the file.
    ''' </summary>
    Public Function Load() As Boolean
        If m_scheduledEmails IsNot Nothing Then
            m_scheduledEmails = Nothing
        End If
        m_scheduledEmails = New Collection(Of CScheduledEmail)

        Load = LoadXMLFile()

    End Function

    ''' <summary>
    ''' Returns False when the path setting is empty or an error is raised. It returns True when the
    ''' file does not exist, and otherwise returns the parse result.
    ''' </summary>
    Private Function LoadXMLFile() As Boolean

        On Error GoTo ERROR_HANDLER

        Dim theXMLContents As String
        Dim sr As StreamReader
        Dim networkFileLocation As String
        Dim XMLFileExists As Boolean = False

        'Get the filespec of the XML file...
        Dim foundFolderSetting As Boolean = False
        Dim defaultFile As String = YSUtil_GetAppDataFolder(foundFolderSetting) & "ScheduledEmailsPro.xml"
        ' The default path is used only when no FileSettingsLocation value has been stored for
        ' this app title and section.
        networkFileLocation = GetSetting(YSUtil_GetAppTitle, "RecurringEmailPro", "FileSettingsLocation", defaultFile)
        If networkFileLocation = "" Then
            'The user has chosen to not use a file for the settings...
            LoadXMLFile = False
            Exit Function
        End If

        'Access the XML file and read the contents into our global variable...
        If My.Computer.FileSystem.FileExists(networkFileLocation) Then

            WriteToLog("LoadXMLFile", "Fetching file from " & networkFileLocation)

            sr = New StreamReader(networkFileLocation)
            theXMLContents = sr.ReadToEnd()
            XMLFileExists = ReadSettingsFromXML(theXMLContents, networkFileLocation)
            WriteToLog("LoadXMLFile", "Read settings successfully: " & XMLFileExists)
            sr.Close()
            sr.Dispose()
            sr = Nothing

        Else
            'Oops - no file at that location...
            XMLFileExists = True ' We don't look at this as an error - just create a new file at the requested location...
            WriteToLog("LoadXMLFile", "File " & networkFileLocation & " not found.  Creating anew...")
        End If

        LoadXMLFile = XMLFileExists
        Exit Function

ERROR_HANDLER:
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "RecurringEmailPro.LoadXMLFile")
        ' The reader is closed only if the error came after it was opened.
        If Not sr Is Nothing Then sr.Close()
        LoadXMLFile = False

    End Function

    ''' <summary>
    ''' Appends one CScheduledEmail per ScheduledEmail element to the collection Load already
    ''' created. Errors jump to ERROR_HANDLER, and items read before the failure remain in the list.
    ''' </summary>
    Private Function ReadSettingsFromXML(ByVal theXMLString As String, ByVal theNetworkLocation As String) As Boolean

        On Error GoTo ERROR_HANDLER

        Dim result As Boolean = False
        Dim xmlDoc As XmlDocument
        Dim scheduledEmail As CScheduledEmail
        Dim sendTheseFiles As Collection(Of String)

        Dim theFile As String
        Dim theFileWOPath As String
        Dim newFilePath As String

        ' Progress marker shown in the error dialog: 4 before parsing, 12 after the document
        ' loads, 14 just before SendUsingAccount is read, and 38 once a node is done. During a
        ' later node it still reads 38 until that node reaches the 14 step.
        Dim iErrorLine As Integer = 4

        ' Sanity Check...
        If theXMLString = "" Then
            GoTo EXIT_FUNCTION
        End If

        'Access the Xml document...
        xmlDoc = New XmlDocument
        ' With no resolver, LoadXml does not fetch external DTDs or entities.
        xmlDoc.XmlResolver = Nothing
        xmlDoc.LoadXml(theXMLString)

        iErrorLine = 12

        'Create a nodes collection...
        Dim nodes As XmlNodeList = xmlDoc.SelectNodes("/ScheduledEmails/ScheduledEmail")
        Dim node As XmlNode

        ' Loop for each node...
        If nodes.Count > 0 Then
            For Each node In nodes

                'NOTE: Any change(s) here must be reflected in CScheduledEmail.VB ToXML method...

                scheduledEmail = New CScheduledEmail

                'Use the modular "GetXnode" functions to read the requested information into the structure...
                scheduledEmail.ID = GetXnodeInteger(node, "UniqueId")
                scheduledEmail.Name = GetXnodeString(node, "Name")
                scheduledEmail.Subject = GetXnodeString(node, "Subject")
                scheduledEmail.TemplateFilePath = GetXnodeString(node, "TemplateFilePath")

                ' Fix template file path all the time to reflect on current shared folder path
                If Not My.Computer.FileSystem.FileExists(scheduledEmail.TemplateFilePath) Then
                    theFileWOPath = Path.GetFileName(scheduledEmail.TemplateFilePath)
                    newFilePath = Path.GetDirectoryName(theNetworkLocation) & Path.DirectorySeparatorChar & theFileWOPath
                    If My.Computer.FileSystem.FileExists(newFilePath) Then scheduledEmail.TemplateFilePath = newFilePath
                End If

                scheduledEmail.FirstSendDate = GetXnodeString(node, "FirstSendDate")
                scheduledEmail.LastSentDate = GetXnodeString(node, "LastSentDate")
                scheduledEmail.CancelledLastSend = GetXnodeBoolean(node, "CancelledLastSend")
                scheduledEmail.SeriesInfo = GetXnodeString(node, "SeriesInfo")
                scheduledEmail.SendTheseFilesWanted = GetXnodeBoolean(node, "SendTheseFilesWanted")

                ' The only node that'll take some work...
                sendTheseFiles = New Collection(Of String)
                ' Each child of SendTheseFiles contributes the text of its own first child. If the
                ' SendTheseFiles element is missing, parentNode is Nothing and the error handler
                ' ends the whole read with False.
                Dim parentNode As XmlNode = node.SelectSingleNode("SendTheseFiles")
                For i As Integer = 0 To parentNode.ChildNodes.Count - 1
                    Dim childNode As XmlNode = parentNode.ChildNodes.Item(i)
                    theFile = childNode.FirstChild.InnerText
                    sendTheseFiles.Add(theFile)
                Next
                scheduledEmail.SendTheseFiles = sendTheseFiles

                scheduledEmail.SendThisFolder = GetXnodeString(node, "SendThisFolder")
                scheduledEmail.DisplayBeforeSending = GetXnodeBoolean(node, "DisplayBeforeSending")
                scheduledEmail.OnlySendIfFileExists = GetXnodeBoolean(node, "OnlySendIfFileExists")
                scheduledEmail.DeleteFilesAfterSend = GetXnodeBoolean(node, "DeleteFilesAfterSend")

                iErrorLine = 14
                scheduledEmail.SendUsingAccount = GetXnodeString(node, "SendUsingAccount")

                ' The ID and Name used in the log line below are already set at this point. The
                ' fields after it are assigned to the same object after it has joined the list.
                m_scheduledEmails.Add(scheduledEmail)

                WriteToLog("ReadSettingsFromXML", "Loading unique Id: " & scheduledEmail.ID & " (" & scheduledEmail.Name & ")")

                scheduledEmail.SendToIndividuallyRecipients = GetXnodeBoolean(node, "SendToIndividuallyRecipients")
                scheduledEmail.PerformSendReceiveWanted = GetXnodeBoolean(node, "PerformSendReceiveWanted")
                scheduledEmail.PerformSendReceiveEveryNMessages = GetXnodeInteger(node, "PerformSendReceiveEveryNMessages")
                scheduledEmail.PerformSendReceiveEveryNMessagesDelay = GetXnodeInteger(node, "PerformSendReceiveEveryNMessagesDelay")


                ' SendToIndividually data
                scheduledEmail.UseDataAddresses = GetXnodeBoolean(node, "UseDataAddresses")
                scheduledEmail.SendToIndividuallyDataPath = GetXnodeString(node, "SendToIndividuallyDataPath")
                ' Text that is missing or does not parse leaves the default DateTime value, and no
                ' error is raised.
                Date.TryParse(GetXnodeString(node, "SendToIndividuallyDataDateTime"), scheduledEmail.SendToIndividuallyDataDateTime)

                ' BCC data
                scheduledEmail.BCCWanted = GetXnodeBoolean(node, "BCCWanted")
                scheduledEmail.BCCRecipient = GetXnodeString(node, "BCCRecipient")


                ' DataFile data
                scheduledEmail.DataFilePath = GetXnodeString(node, "DataFilePath")


                iErrorLine = 38
                scheduledEmail = Nothing
            Next
        End If

' Reached both by the empty-input check and after all nodes are read.
EXIT_FUNCTION:
        ReadSettingsFromXML = True
        Exit Function

ERROR_HANDLER:
        ' Shows two dialogs, the second holding the entire XML text, and then returns False.
        Call YSUtil_MsgBox("Error occurred at line " & CStr(iErrorLine) & ".  Reason: " & Err.Description, vbOKOnly, "RecurringEmailPro.ReadSettingsFromXML")
        Call YSUtil_MsgBox("XML Contents:" & theXMLString, vbOKOnly, "RecurringEmailPro.ReadSettingsFromXML")
        ReadSettingsFromXML = False

    End Function

    ''' <summary>
    ''' A missing element only writes a log entry and returns "". An exception from the lookup
    ''' returns "" and also shows a dialog.
    ''' </summary>
    Private Function GetXnodeString(ByVal TheNode As XmlNode, ByVal XML_Field As String) As String

        Dim foundNode As XmlNode

        Try
            foundNode = TheNode.SelectSingleNode(XML_Field)
            If foundNode IsNot Nothing Then
                GetXnodeString = foundNode.InnerText
                WriteToLog("ReadFromXML", foundNode.Name & ": " & foundNode.InnerText)
            Else
                GetXnodeString = ""
                WriteToLog("ReadFromXML", "Error occurred. Reason: " & XML_Field & " not found")
            End If

        Catch ex As Exception
            GetXnodeString = ""
            Call YSUtil_MsgBox("Error occurred. Reason: " & XML_Field & " not found", , "RecurringEmailPro.LoadXML_Rules.GetXnodeString")
        End Try


    End Function

    Private Function GetXnodeBoolean(ByVal TheNode As XmlNode, ByVal XML_Field As String) As Boolean

        Dim foundNode As XmlNode

        Try
            foundNode = TheNode.SelectSingleNode(XML_Field)
            If foundNode IsNot Nothing Then
                ' With Option Strict Off the text converts implicitly. "True" or "false" convert
                ' in any case, while text that cannot convert throws, is caught, and yields False
                ' with a dialog.
                GetXnodeBoolean = foundNode.InnerText
                WriteToLog("ReadFromXML", foundNode.Name & ": " & foundNode.InnerText)
            Else
                GetXnodeBoolean = False
                WriteToLog("ReadFromXML", "Error occurred. Reason: " & XML_Field & " not found")
            End If

        Catch ex As Exception
            GetXnodeBoolean = False
            Call YSUtil_MsgBox("Error occurred. Reason: " & XML_Field & " not found", , "RecurringEmailPro.LoadXML_Rules.GetXnodeBoolean")
        End Try

    End Function

    Private Function GetXnodeInteger(ByVal TheNode As XmlNode, ByVal XML_Field As String) As Integer

        Dim foundNode As XmlNode

        Try
            foundNode = TheNode.SelectSingleNode(XML_Field)
            If foundNode IsNot Nothing Then
                ' The text converts implicitly; non-numeric text throws and is caught, giving 0
                ' and a dialog.
                GetXnodeInteger = foundNode.InnerText
                WriteToLog("ReadFromXML", foundNode.Name & ": " & foundNode.InnerText)
            Else
                GetXnodeInteger = 0
                WriteToLog("ReadFromXML", "Error occurred. Reason: " & XML_Field & " not found")
            End If

        Catch ex As Exception
            GetXnodeInteger = 0
            Call YSUtil_MsgBox("Error occurred. Reason: " & XML_Field & " not found", , "RecurringEmailPro.LoadXML_Rules.GetXnodeInteger")
        End Try

    End Function

    ''' <summary>
    ''' Builds the whole document as one string and hands it to SaveXMLFile. The items' IDs are
    ''' overwritten in memory as well as in the file.
    ''' </summary>
    Public Function Save() As Boolean

        On Error GoTo ERROR_HANDLER

        Dim index As Integer
        Dim scheduledEmail As CScheduledEmail
        Dim scheduledEmailsXML As String

        Const xmlPrefix = "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbNewLine &
                          "<ScheduledEmails>" & vbNewLine
        Const xmlSuffix = "</ScheduledEmails>"

        scheduledEmailsXML = ""

        For index = 0 To m_scheduledEmails.Count - 1
            scheduledEmail = m_scheduledEmails.Item(index)
            ' Compacts IDs to positions. For example, three remaining items with IDs 0, 2 and 5
            ' become 0, 1 and 2, which Remove then matches on.
            scheduledEmail.ID = index
            ' Each fragment is appended as is between the fixed prefix and suffix, so ToXML must
            ' produce a complete ScheduledEmail element.
            scheduledEmailsXML = scheduledEmailsXML & scheduledEmail.ToXML
        Next

        Dim sSettings As String = xmlPrefix & scheduledEmailsXML & xmlSuffix
        Save = SaveXMLFile(sSettings)
        Exit Function

ERROR_HANDLER:
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "RecurringEmailPro.CScheduledEmails.Save")
        Save = False
    End Function

    ''' <summary>
    ''' Resolves the path the same way LoadXMLFile does, but does not treat an empty setting
    ''' specially. An empty path makes the writer call fail, and the handler returns False.
    ''' </summary>
    Private Function SaveXMLFile(ByRef xmlContent As String) As Boolean

        On Error GoTo ERROR_HANDLER

        Dim sFile As String
        Dim tw As StreamWriter
        Dim networkFileLocation As String

        'Setup the filespec of the XML file...
        Dim foundFolderSetting As Boolean = False
        Dim defaultFile As String = YSUtil_GetAppDataFolder(foundFolderSetting) & "ScheduledEmailsPro.xml"
        networkFileLocation = GetSetting(YSUtil_GetAppTitle, "RecurringEmailPro", "FileSettingsLocation", defaultFile)
        sFile = networkFileLocation

        WriteToLog("SaveXMLFile", "Saving file to " & networkFileLocation)

        ' The False argument overwrites the file instead of appending to it.
        tw = My.Computer.FileSystem.OpenTextFileWriter(networkFileLocation, False)
        tw.Write(xmlContent)
        tw.Flush()
        tw.Close()
        tw.Dispose()
        tw = Nothing

        SaveXMLFile = True
        Exit Function

ERROR_HANDLER:
        Call YSUtil_MsgBox("Warning: Could not write to file '" & sFile & "'.  Reason: " & Err.Description, , "RecurringEmailPro.SaveXMLFile")
        Call Err.Clear()
        SaveXMLFile = False
        ' Closes the writer only if it was opened before the error occurred.
        If Not tw Is Nothing Then tw.Close()
    End Function


End Class

End Namespace
