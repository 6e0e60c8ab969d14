' Sends one personalised copy of a stored mail item to each recipient in a recipient list, on a
' background worker thread, and writes a per-campaign report and a log as it goes. DoWork creates
' or reloads the shared m_state once, then loops: it checks for stop requests, reports progress,
' hands the current XML recipient node to SendToOneRecipient, saves the next index so the run can
' resume, and waits out the configured delay. SendToOneRecipient fills the copy's tokens and
' passes it to PrepareAndSend, which sends it and may trigger a send/receive. All helpers read
' m_state, so DoWork must have loaded it before they run.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports ElnetoShared
Imports System.Xml
Imports Microsoft.VisualBasic.ControlChars
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Threading.Thread
Imports Microsoft.Office.Interop
Imports RecurringEmailPro.RecurringEmailProShared

Module ThreadWork
    ''' <summary>
    ''' Worker that DoWork runs under; its CancellationPending is polled once per recipient and its
    ''' ReportProgress carries CUIState to the UI side. It must be assigned before DoWork starts.
    ''' </summary>
    Friend m_backgroundProcessCopy As BackgroundWorker
    ''' <summary>
    ''' Application name under which every GetSetting and SaveSetting call in this module reads and
    ''' stores its values.
    ''' </summary>
    Friend m_appTitle As String
    ''' <summary>
    ''' Campaign state shared by all routines here; Nothing means the next DoWork call rebuilds it
    ''' from scratch.
    ''' </summary>
    Friend m_state As CState
    ''' <summary>
    ''' Count of sends since the last reset, compared with PerformSendReceiveAt; it is reset to zero
    ''' only when a campaign finishes or the worker is cancelled.
    ''' </summary>
    Dim m_performSendReceiveIndex As Integer
    ''' <summary>
    ''' The error handler reports lineNum, a checkpoint value set along the way, not the real source
    ''' line.
    ''' </summary>
    Public Sub DoWork()
        On Error GoTo ERH
        Dim success As Boolean
        Dim recipient As XmlNode
        Dim lineNum = 2
        lineNum = 4
        Dim continueSending As Boolean
        ' On the first call, state is built and loaded. If Initialize or Load fails, m_state goes
        ' back to Nothing, so the next call starts from scratch again.
        If m_state Is Nothing Then
            m_state = New CState

            'Note: the first time through, we always need to re-load from the registry
            'This is to capture settings if the user changed anything before restarting the timer
            success = m_state.Initialize
            If success Then
                success = m_state.Load
                If Not success Then
                    m_state = Nothing
                    continueSending = False
                    Return
                End If
            Else
                m_state = Nothing
                Return
            End If
        Else
            lineNum = 6
            ' State that exists but reports it is not loaded is loaded again; a failed load
            ' discards it entirely.
            If Not m_state.IsLoaded Then
                success = m_state.Load
                If Not success Then
                    m_state = Nothing
                    continueSending = False
                    Return
                End If
            End If
        End If

        continueSending = True
        While continueSending
            ' Stop requests are checked in this order before each send, so a request made during a
            ' send or a delay only takes effect at the start of the next pass.
            If m_backgroundProcessCopy.CancellationPending Then
                WriteToReport("Cancelled at " & Now)
                WriteToLog("Timer", "Cancelled campaign")
                m_performSendReceiveIndex = 0
                continueSending = False
                Exit While
            End If

            'Exit if cancellation detected
            lineNum = 8
            ' SendState is compared as an exact string, so any value other than the four listed
            ' lets sending continue.
            If m_state.SendState = "Cancelled" Then
                WriteToReport("Cancellation requested by user, exiting")
                continueSending = False
                Exit While
            End If

            'Exit if pause detected
            lineNum = 10
            If m_state.SendState = "Paused" Then
                WriteToReport("Pause requested by user, exiting")
                continueSending = False
                Exit While
            End If

            'Exit if suspend detected
            lineNum = 12
            If m_state.SendState = "Suspended" Then
                WriteToReport("Pause requested by Outlook shutdown, exiting")
                continueSending = False
                Exit While
            End If

            'Exit if restart detected (idle)
            lineNum = 14
            If m_state.SendState = "Idle" Then
                WriteToReport("Reset requested by user, exiting")
                continueSending = False
                Exit While
            End If

            'Exit if there are no recipients
            lineNum = 16
            If m_state.recipientsList.Count = 0 Then
                WriteToReport("No recipients specified")
                continueSending = False
                Exit While
            End If

            If continueSending Then
                lineNum = 12
                ' Index 0 marks a fresh campaign, so the report header is written only when
                ' sending starts from the first recipient.
                If m_state.RecipientIndex = 0 Then
                    WriteToReport("*** Starting New Campaign ***")
                    WriteToReport("Name: " & m_state.myOriginalMail.Subject)
                    WriteToReport("Date: " & Now)
                End If

                lineNum = 14
                Dim uiState = New CUIState
                ' Example: index 4 of 10 recipients gives progress bar value 5, the label "Sending
                ' 5 of 10" and percentComplete CInt(4 / 10 * 100) = 40.
                If m_state.RecipientIndex >= 0 Then
                    If m_state.recipientsList IsNot Nothing Then
                        uiState.progressBarMax = m_state.recipientsList.Count
                        uiState.progressBarMin = 1
                        uiState.progressBarValue = m_state.RecipientIndex + 1
                        uiState.lblCampaignValue = m_state.campaignName
                        uiState.lblProgressValue = "Sending " & m_state.RecipientIndex + 1 & " of " & m_state.recipientsList.Count
                        uiState.percentComplete = CInt(m_state.RecipientIndex / m_state.recipientsList.Count * 100)
                    End If
                End If

                lineNum = 19
                ' The recipient is picked by m_state.RecipientIndex; the return value of
                ' SendToOneRecipient is not used, so a failed send does not stop the loop.
                recipient = m_state.recipientsList.Item(m_state.RecipientIndex)
                SendToOneRecipient(recipient, uiState)

                recipient = Nothing

                'End campaign if this was the last recipient
                If m_state.RecipientIndex = m_state.recipientsList.Count - 1 Then
                    ' With 10 recipients this is reached at index 9; the saved index -1 and state
                    ' "Completed" mark the campaign as done for later runs.
                    lineNum = 20
                    WriteToReport("Finished at " & Now)
                    WriteToLog("Timer", "Finished campaign")
                    SaveSetting(m_appTitle, "RecurringEmailPro", "RecipientIndex", -1)
                    SaveSetting(m_appTitle, "RecurringEmailPro", "SendState", "Completed")
                    m_performSendReceiveIndex = 0
                    continueSending = False
                End If

                'Save the current recipient index (and the incremented one in case we suspend before we finish)
                If continueSending Then SaveSetting(m_appTitle, "RecurringEmailPro", "RecipientIndex", m_state.RecipientIndex + 1)

                ' This log line is written even after the last recipient, when no delay follows.
                WriteToLog("Timer", "Delaying " & m_state.SendMessageEveryNSeconds & " seconds")
                If continueSending Then
                    ' The delay runs in 100 ms steps with DoEvents in between; for a 3-second
                    ' setting stopTime is 30 and the loop runs 31 times, about 3.1 seconds.
                    Dim stopTime As Integer = m_state.SendMessageEveryNSeconds * 10
                    Dim i As Integer
                    For i = 0 To stopTime
                        System.Threading.Thread.Sleep(100)
                        Application.DoEvents()
                    Next
                End If
            End If
        End While

        ' The shared wait flag is cleared and a final send/receive pushes out queued mail on every
        ' normal exit from the loop.
        GlobalShared.m_WaitForSendEmail = False
        DoSendReceive()
        Return


ERH:
        ' The error path clears the wait flag but skips the final send/receive.
        Dim msg As String = "Error occurred at line " & lineNum & ".  Reason: " & Err.Description
        YSUtil_MsgBox(msg, MsgBoxStyle.OkOnly, My.Application.Info.AssemblyName & ".Timer")

        GlobalShared.m_WaitForSendEmail = False

    End Sub

    ''' <summary>
    ''' Errors are ignored; existence is checked again after the delete, and a file that is still
    ''' present is only logged.
    ''' </summary>
    Private Function MyDeleteFile(myFileName As String) As Boolean
        On Error Resume Next
        If My.Computer.FileSystem.FileExists(myFileName) Then
            My.Computer.FileSystem.DeleteFile(myFileName)
            Err.Clear()
            If My.Computer.FileSystem.FileExists(myFileName) Then
                WriteToLog("MyDeleteFile", "Failed to remove " & myFileName)
            End If
        End If
    End Function

    ''' <summary>
    ''' Creates a note in the outbox through the RDO session, addresses it to the current user's own
    ''' SMTP address, sends it and forces a send/receive; any failing step is skipped silently.
    ''' </summary>
    Private Sub SendFinishingEmail()
        On Error Resume Next

        Dim myMail As Redemption.RDOMail
        myMail = m_state.myRDOOutboxFolder.Items.Add("IPM.Note")

        Dim recipientStr = m_state.myRDOSession.CurrentUser.SMTPAddress

        myMail.Recipients.Add(recipientStr)
        myMail.Recipients.ResolveAll()

        myMail.Body = "Campaign '" & m_state.campaignName & "' has finished." & vbCrLf & "See '" & m_state.reportName & "' for details." & vbCrLf & vbCrLf

        myMail.Subject = "Send Individually campaign '" & m_state.campaignName & "'"

        'Send the message
        myMail.Send()

        DoSendReceive()

        myMail = Nothing

    End Sub

    ''' <summary>
    ''' Builds, personalises and sends one copy of the original item. It returns True on the normal
    ''' path, including when the address is blank; after an error it shows a message and returns
    ''' False.
    ''' </summary>
    Private Function SendToOneRecipient(ByRef recipient As XmlNode, ByRef uiState As CUIState) As Boolean
        On Error GoTo ERH
        Dim lineNum = 2
        lineNum = 4
        Dim myMailCopy As Outlook.MailItem
        ' Working on a copy leaves the original item untouched for the next recipient.
        myMailCopy = m_state.myOriginalMail.Copy

        If myMailCopy Is Nothing Then
            WriteToLog("SendToOneRecipient", "Warning: Failed to cast RDOMail item")
        End If

        WriteToLog("SendToOneRecipient", "Original InternetCodepage: " & CStr(myMailCopy.InternetCodepage))
        ' The code page stored in the state replaces the copy's own, which is logged first.
        myMailCopy.InternetCodepage = CInt(m_state.ItemInternetCodepage)

        WriteToLog("SendToOneRecipient", "myMailItem.MessageClass: " & myMailCopy.MessageClass)
        WriteToLog("SendToOneRecipient", "myMailItem.Subject: " & myMailCopy.Subject)

        ' SendAsICal is set late-bound through CObj because the variable is typed as a mail item.
        If myMailCopy.MessageClass = "IPM.Appointment" Then
            lineNum = 6
            CObj(myMailCopy).SendAsICal = False
        End If

        lineNum = 8
        WriteToLog("SendToOneRecipient", "myRDOMailCopy.EmailFormat: " & m_state.emailFormat)

        If m_state.emailFormat = "HTML" Then
            myMailCopy.HTMLBody = m_state.myOriginalMail.HTMLBody
        End If

        lineNum = 310
        ' A stored sender entry ID is first resolved to an address entry; if that lookup returns
        ' Nothing, the raw ID is written to the item instead.
        If m_state.ItemSenderEntryId <> "" Then
            lineNum = 312
            Dim addressEntry As Outlook.AddressEntry
            addressEntry = m_state.myRDOSession.GetAddressEntryFromID(m_state.ItemSenderEntryId)
            If addressEntry IsNot Nothing Then
                lineNum = 314
                myMailCopy.Sender = addressEntry
                WriteToLog("SendToOneRecipient", "Sender Address Entry: " & CObj(addressEntry).SMTPAddress)
            Else
                lineNum = 316
                CObj(myMailCopy).SenderEntryID = m_state.ItemSenderEntryId
                WriteToLog("SendToOneRecipient", "Sender Entry Id: " & CObj(myMailCopy).SenderEntryId)
            End If
            addressEntry = Nothing
        End If

        lineNum = 320
        ' The sending account is changed only when the shared lookup finds an account for the
        ' stored address; otherwise the item keeps its default account.
        If m_state.ItemSenderEmailAddress <> "" Then
            lineNum = 3280
            WriteToLog("SendToOneRecipient", "User requested setting sending account to " & m_state.ItemSenderEmailAddress)

            lineNum = 3288
            Dim smtpObject = GlobalShared.FetchAccount(m_state.ItemSenderEmailAddress)

            If smtpObject IsNot Nothing Then
                myMailCopy.SendUsingAccount = smtpObject
                WriteToLog("SendToOneRecipient", "Setting sending account to " & smtpObject.DisplayName)
            End If
            smtpObject = Nothing
        End If

        Dim emailAddress As String

        lineNum = 34
        ' The address comes from the node's "address" attribute, with surrounding spaces trimmed;
        ' a blank result skips the whole send block.
        emailAddress = Trim(recipient.Attributes.GetNamedItem("address").InnerText)
        If emailAddress <> "" Then

            'Set the email address
            lineNum = 36
            Dim myRecipient As Outlook.Recipient
            myRecipient = myMailCopy.Recipients.Add(emailAddress)

            'Add BCC Address
            lineNum = 37
            Dim BCCAddress As String
            BCCAddress = m_state.ItemBCCAddress
            WriteToLog("SendToOneRecipient", "BCCAddress: " & BCCAddress)
            If BCCAddress <> "" Then
                myMailCopy.BCC = BCCAddress
            End If

            lineNum = 38
            'Update status of email currently being sent
            uiState.lblEmailingValue = emailAddress
            ' Progress is reported before the send, so the UI shows the address currently being
            ' processed.
            m_backgroundProcessCopy.ReportProgress(uiState.percentComplete, uiState)

            'load recipient data from the xml recipients file
            lineNum = 40
            ' The recipient node's child elements supply the field values used for token
            ' replacement.
            Dim nodes As XmlNodeList = recipient.ChildNodes

            'replace field names with values for all Tokens
            lineNum = 42
            ' An empty replacement result leaves the subject unchanged; the same rule applies to
            ' each body format below.
            Dim newItem = GlobalShared.MyReplace(myMailCopy.Subject, nodes, True, Nothing)
            If newItem <> "" Then
                myMailCopy.Subject = newItem
            End If

            'Replace the rest of the tokens
            lineNum = 44
            Dim newBody As String
            If m_state.emailFormat = "HTML" Then
                newBody = GlobalShared.MyReplace(myMailCopy.HTMLBody, nodes, False, myMailCopy)
                If newBody <> "" Then
                    myMailCopy.HTMLBody = newBody
                    ' A failed save is ignored here; the body is assigned again after the save
                    ' attempt.
                    On Error Resume Next
                    myMailCopy.Save()
                    Err.Clear()

                    On Error GoTo ERH

                    myMailCopy.HTMLBody = newBody
                End If
            ElseIf m_state.emailFormat = "RTF" Then
                Dim tmpString As String
                ' The RTF bytes are decoded as code page 1252 so tokens can be replaced as text,
                ' then encoded back with the same code page.
                tmpString = System.Text.Encoding.GetEncoding(1252).GetString(myMailCopy.RTFBody)
                newBody = GlobalShared.MyReplace(tmpString, nodes, False, myMailCopy)
                If newBody <> "" Then
                    myMailCopy.RTFBody = System.Text.Encoding.GetEncoding(1252).GetBytes(newBody)
                End If
            ElseIf m_state.emailFormat = "TEXT" Then
                newBody = GlobalShared.MyReplace(myMailCopy.Body, nodes, True, myMailCopy)
                If newBody <> "" Then
                    myMailCopy.Body = newBody
                    WriteToLog("SendToOneRecipient", "New Plain Text Body: " & vbCrLf & myMailCopy.Body)
                End If
            End If

            lineNum = 46
            ' A save failure is swallowed so it cannot block the send.
            On Error Resume Next
            myMailCopy.Save()
            Err.Clear()

            On Error GoTo ERH
            WriteToLog("SendToOneRecipient", "Sending with SenderName: " & myMailCopy.SenderName)
            WriteToLog("SendToOneRecipient", "Sending with SenderEmailAddress: " & myMailCopy.SenderEmailAddress)

            'Send the message
            Dim success As Boolean
            ' This shared flag, checked after token replacement, makes the recipient be reported
            ' as skipped instead of sent.
            If GlobalShared.m_doNotSend Then
                WriteToReport("Skipped " & emailAddress & " due to missing field")
                success = False
            Else
                lineNum = 48
                success = PrepareAndSend(myMailCopy)
            End If

            If success Then
                WriteToReport("Successfully sent to " & emailAddress)
            Else
                ' The setting defaults to 1, so failures are reported unless it has been set to 0.
                Dim includeAllRecipientsInReport = CInt(GetSetting(m_appTitle, "RecurringEmailPro", "IncludeAllRecipientsInReport", 1))
                If includeAllRecipientsInReport Then
                    WriteToReport("Failed to send to " & emailAddress)
                End If
            End If
        Else
            ' A blank address is only logged; DoWork still moves past this recipient.
            WriteToLog("SendToOneRecipient", "Warning: Skipped blank email address at index " & m_state.RecipientIndex)
        End If

        lineNum = 50
        If m_state.SendState = "Cancelled" Then
            WriteToReport("Cancellation requested, exiting")
        End If

        ' The COM copy is released on both the normal and the error path.
        YSUtil_DestroyComObject(myMailCopy)
        myMailCopy = Nothing
        SendToOneRecipient = True
        Exit Function

ERH:
        Dim msg As String = "Error occurred at line " & lineNum & ".  Reason: " & Err.Description
        YSUtil_MsgBox(msg, MsgBoxStyle.OkOnly, My.Application.Info.AssemblyName & ".SendToOneRecipient")
        YSUtil_DestroyComObject(myMailCopy)

    End Function

    ''' <summary>
    ''' Returns False if cancellation is requested or sending fails, and True once Send has been
    ''' called.
    ''' </summary>
    Private Function PrepareAndSend(ByRef myMailCopy As Object) As Boolean
        On Error GoTo ERH
        PrepareAndSend = False

        'If the user requested cancellation set a flag
        If m_state.SendState = "Cancelled" Then
            WriteToReport("User cancelled")
            Exit Function
        End If

        Dim copyToSentItemsWanted As Integer
        ' A nonzero DeleteSentItems setting sets DeleteAfterSubmit, so the sent copy is not kept
        ' after submission.
        copyToSentItemsWanted = CInt(GetSetting(m_appTitle, "RecurringEmailPro", "DeleteSentItems", 0))
        If copyToSentItemsWanted Then
            myMailCopy.DeleteAfterSubmit = True
        End If

        myMailCopy.Send()

        ' Example: with PerformSendReceiveAt set to 5, the send/receive runs on the fifth send
        ' after the counter was last reset, and not again until the next reset.
        If m_state.PerformSendReceiveWanted Then
            m_performSendReceiveIndex += 1
            If m_state.PerformSendReceiveAt = m_performSendReceiveIndex Then
                DoSendReceive()
            End If
        End If

        Return True
ERH:
        Dim msg As String = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(msg, MsgBoxStyle.OkOnly, My.Application.Info.AssemblyName & ".PrepareAndSend")

    End Function

    Private Sub DoSendReceive()
        Dim myUtils = m_state.Utils
        myUtils.DeliverNow(3, 0)  '3=Redemption.rdoDeliverFlag.rdoSend + rdoDeliverFlag.rdoReceive
        WriteToLog("DoSendReceive", "Send Receive performed")
        myUtils = Nothing
    End Sub

    ''' <summary>
    ''' Returns the name of the first account in the mail account order, or an empty string when the
    ''' stored version setting starts with "9" or an error occurs.
    ''' </summary>
    Private Function FetchDefaultAccountName(ByRef myRDOSession As Redemption.RDOSession) As String
        On Error GoTo ERH
        Dim lineNum = 2
        FetchDefaultAccountName = ""

        Dim myVersion = GetSetting(m_appTitle, "RecurringEmailPro", "OutlookVersion", "")
        If Left(myVersion, 1) <> "9" Then
            Dim myAccounts As Redemption.RDOAccounts
            myAccounts = myRDOSession.Accounts
            lineNum = 12
            Dim myOrderedList As Redemption.RDOAccountOrderList
            myOrderedList = myAccounts.GetOrder(Redemption.rdoAccountCategory.acMail)
            lineNum = 14
            Dim acc As Redemption.RDOAccount
            ' The ordered list is indexed from 1, so this is the account at the top of the mail
            ' order.
            acc = myOrderedList.Item(1)
            lineNum = 16
            FetchDefaultAccountName = acc.Name
            acc = Nothing
            myOrderedList = Nothing
            myAccounts = Nothing
        End If

        Exit Function

ERH:
        Dim msg As String = "Error occurred at line " & lineNum & ".  Reason: " & Err.Description
        YSUtil_MsgBox(msg, MsgBoxStyle.OkOnly, "RecurringEmailPro.FetchDefaultAccountName")
        Exit Function

    End Function

    ''' <summary>
    ''' A new log object is created for each message, and the caller's name is logged with a
    ''' "BackgroundSend." prefix.
    ''' </summary>
    Public Sub WriteToLog(ByVal functionName As String, ByVal msg As String)
        Dim myLog = New CLog()
        myLog.SaveMessage("RecurringEmailPro", "BackgroundSend." & functionName, msg, False)
        myLog = Nothing
    End Sub

    ''' <summary>
    ''' Depends on m_state already being set, because the report file name comes from it.
    ''' </summary>
    Public Sub WriteToReport(ByVal msg As String)
        SaveReportMessage(m_state.reportName, msg)
    End Sub

    Private Sub SaveReportMessage(reportName As String, message As String)
        On Error GoTo ERH
        Dim reportWanted As Integer
        ' The report file is written only when ReportWanted is nonzero (default 1); the message is
        ' logged either way.
        reportWanted = CInt(GetSetting(m_appTitle, "RecurringEmailPro", "ReportWanted", 1))
        Dim reportFileName As String
        Dim fileFolder As String
        Dim outStr As String
        If reportWanted Then
            fileFolder = GetSetting(m_appTitle, "ElnetoSoftware", "AppDataFolder", YSUtil_GetAppDataFolder(False))

            ' Folder and name are joined directly, so the folder value must end with a path
            ' separator for the file to go inside it.
            reportFileName = fileFolder & reportName & ".txt"
            outStr = CStr(Now) & vbTab & message

            Dim oStream As StreamWriter
            ' An existing report is appended to; otherwise a new file is created.
            If My.Computer.FileSystem.FileExists(reportFileName) Then
                oStream = New StreamWriter(reportFileName, True)
            Else
                oStream = New StreamWriter(reportFileName, False)
            End If
            oStream.WriteLine(outStr)
            oStream.Flush()
            oStream.Close()
        End If
        WriteToLog("Report", message)
        Exit Sub

ERH:
        ' On a write error the target path is shown and the log entry for this message is skipped.
        MsgBox("Error occurred during reporting.  Reason: " & Err.Description & vbCrLf & "Trying to write to " & reportFileName, vbOKOnly, My.Application.Info.AssemblyName & ".SaveReportMessage")
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Strips characters that Windows rejects in file names, for example "Q3: Sales/Promo?" becomes
    ''' "Q3 SalesPromo".
    ''' </summary>
    Function MakeValidFileName(FileName As String) As String
        FileName = Replace(FileName, "\", "")
        FileName = Replace(FileName, "/", "")
        FileName = Replace(FileName, ":", "")
        FileName = Replace(FileName, "*", "")
        FileName = Replace(FileName, "?", "")
        FileName = Replace(FileName, """", "")
        FileName = Replace(FileName, "<", "")
        FileName = Replace(FileName, ">", "")
        FileName = Replace(FileName, "|", "")
        ' The typographic apostrophe is removed as well, although file names allow it.
        FileName = Replace(FileName, "’", "")
        MakeValidFileName = FileName
    End Function

End Module
