' Holds one scheduled Outlook email and carries out its sends. GetNextOccurrenceDate works out the
' next due time from the first or last send date and the recurrence text. SendEmail builds a
' single message from the template, attaches listed files and folder contents, and hands the item
' to a reusable COutlookTimer; the timer's tick calls Send while SendEmail pumps Windows messages
' until the shared m_WaitForSendEmail flag clears. SendEmailToIndividuallyRecipients instead
' writes a UTF-16 XML campaign layout of recipients and substitution values beside a copy of the
' template, stores send settings in the registry, can preview the first message, and opens a
' background progress form. ToXML serialises every setting, and both send paths update the
' last-sent date, the cancelled flag and the retry count.
Imports System.Threading
Imports RecurringEmailPro.RecurringEmailProShared.GlobalShared
Imports RecurrenceGenerator.RecurrenceHelper
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Redemption
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Collections.Specialized
Imports ElnetoShared
Imports ElnetoShared.CYSUtil
Imports ElnetoTimers
Imports System.Collections.Concurrent
Imports ElnetoRegistration
Imports System.Collections.ObjectModel

Namespace RecurringEmailProShared
''' <summary>
''' There is one instance per scheduled email. The m_ fields below are the settings ToXML writes
''' out. m_SendEmailItem, m_SendEmailTimer and m_retryCount hold state that only matters while a
''' send is in progress.
''' </summary>
Public Class CScheduledEmail
    ''' <summary>
    ''' Only the ID property assigns or reads this inside the class. ToXML writes it unchanged as
    ''' UniqueId.
    ''' </summary>
    Private m_uniqueId As Integer
    Private m_name As String 'Name of the email (display name)
    Private m_Subject As String = String.Empty 'Subject of the email
    Private m_templateFilePath As String 'full path and name of the template to use for this email
    ''' <summary>
    ''' This is stored as text and parsed with CDate by GetNextOccurrenceDate, so it must be in a
    ''' form CDate accepts under the current culture. An empty value makes that method return Series
    ''' Ended while nothing has been sent yet.
    ''' </summary>
    Private m_firstSendDate As String 'first date this email is to be scheduled (if its not to be repeating)
    ''' <summary>
    ''' Both send methods assign Now here, converted implicitly to text. While this is empty,
    ''' GetNextOccurrenceDate works from m_firstSendDate instead.
    ''' </summary>
    Private m_lastSentDate As String 'last date this email was sent
    Private m_cancelledLastSend As Boolean ' was the last scheduled send was cancelled as no files to send
    ''' <summary>
    ''' The recurrence text is passed unchanged to GetNextDateIfNotExpired. Once a send has
    ''' happened, an empty value means the series has ended.
    ''' </summary>
    Private m_seriesInfo As String 'recurring information - how frequently should the email be sent
    ''' <summary>
    ''' Holds absolute file paths. The send methods skip any path that is missing at send time and
    ''' may recycle the attached ones afterwards. ToXML numbers them FilePath0, FilePath1 and so on,
    ''' in collection order.
    ''' </summary>
    Private m_sendTheseFiles As Collection(Of String) 'if set this informs the object to send individual files only manually added
    ''' <summary>
    ''' When this is non-empty, every file CFileList reports for the folder is attached, in addition
    ''' to the listed files.
    ''' </summary>
    Private m_sendThisFolder As String 'if set this informs the object to send all the files in the specified folder including subfolders
    ''' <summary>
    ''' In SendEmail this shows the single message and asks Yes or No. In
    ''' SendEmailToIndividuallyRecipients it routes through ShowFirstMessage, which previews the
    ''' first campaign recipient.
    ''' </summary>
    Private m_displayBeforeSending As Boolean 'if set will display this email before sending (useful for testing)
    ''' <summary>
    ''' This flag is only stored and serialised. Both send methods attach from m_sendTheseFiles
    ''' whenever it has entries, without consulting it.
    ''' </summary>
    Private m_SendTheseFilesWanted As Boolean
    Private m_onlySendIfFileExists As Boolean 'if set, will only send the email if at least one file is specified
    ''' <summary>
    ''' Deletion sends files to the recycle bin. It runs only when the send went ahead, and only for
    ''' paths that were actually attached.
    ''' </summary>
    Private m_deleteFilesAfterSend As Boolean 'if set will delete the files that were attached to/were sent after sending the email
    ''' <summary>
    ''' Counts consecutive failures whose error text begins with 'A dialog box is open.'. It resets
    ''' to 0 after an error-free pass, or once the count has reached 3 and the error has been
    ''' reported.
    ''' </summary>
    Private m_retryCount As Integer 'number of times that we retried to send the file
    ''' <summary>
    ''' Compared with each account's SmtpAddress by SendEmail. SendEmailToIndividuallyRecipients
    ''' copies it into the layout's SendUsingAccount element.
    ''' </summary>
    Private m_sendUsingAccount As String 'email address of what account to send using.
    ''' <summary>
    ''' The mail item SendEmail hands to SendEmailTimer_TimerTick. It is declared as Object, so the
    ''' tick reaches Body, HtmlBody and Send through late binding. The tick releases it and sets it
    ''' to Nothing on both success and failure.
    ''' </summary>
    Private m_SendEmailItem As Object
    ''' <summary>
    ''' StartTimer creates this lazily and then reuses it for every later send. WithEvents routes
    ''' its TimerTick to SendEmailTimer_TimerTick.
    ''' </summary>
    Private WithEvents m_SendEmailTimer As COutlookTimer
    ''' <summary>
    ''' Together with a missing data file, this selects the Redemption-based recipient scan in
    ''' SendEmailToIndividuallyRecipients.
    ''' </summary>
    Private m_SendToIndividuallyRecipients As Boolean
    ''' <summary>
    ''' SendEmailToIndividuallyRecipients saves this to the registry as PerformSendReceiveWanted.
    ''' The single-message path always calls SendAndReceive, whatever this holds.
    ''' </summary>
    Private m_PerformSendReceiveWanted As Boolean
    ''' <summary>
    ''' Saved to the registry as the PerformSendReceive value. This class does not count messages
    ''' with it itself.
    ''' </summary>
    Private m_PerformSendReceiveEveryNMessages As Integer
    ''' <summary>
    ''' Saved to the registry under the value name SendMessageEveryNSeconds.
    ''' </summary>
    Private m_PerformSendReceiveEveryNMessagesDelay As Integer
    ''' <summary>
    ''' Path of a recipient data file. When the file exists, SendEmailToIndividuallyRecipients loads
    ''' it with LoadXMLNames and builds the Recipients element from the address entries rather than
    ''' scanning the message.
    ''' </summary>
    Private m_SendToIndividuallyDataPath As String
    ''' <summary>
    ''' Only stored here and serialised by ToXML with the culture-dependent Date.ToString.
    ''' </summary>
    Private m_SendToIndividuallyDataDateTime As Date
    Private m_BCCWanted As Boolean
    ''' <summary>
    ''' A semicolon-separated list that BCCIt splits. It is written into the campaign layout only
    ''' while m_BCCWanted is True.
    ''' </summary>
    Private m_BCCRecipient As String
    ''' <summary>
    ''' When this is True and the data file exists, the data table's recipients are added to the
    ''' mail item before the address entries are loaded.
    ''' </summary>
    Private m_UseDataAddresses As Boolean
    ''' <summary>
    ''' Only stored and serialised. The campaign layout path is computed separately and published in
    ''' the registry under DataFilePath.
    ''' </summary>
    Private m_DataFilePath As String

    Public Property ID() As Integer
        Get
            Return m_uniqueId
        End Get

        Set(ByVal value As Integer)
            m_uniqueId = value
        End Set
    End Property

    Public Property DataFilePath() As String
        Get
            Return m_DataFilePath
        End Get

        Set(ByVal value As String)
            m_DataFilePath = value
        End Set
    End Property
    Public Property Name() As String
        Get
            Return m_name
        End Get

        Set(ByVal Value As String)
            m_name = Value
        End Set
    End Property

    Public Property Subject() As String
        Get
            Return m_Subject
        End Get

        Set(ByVal Value As String)
            m_Subject = Value
        End Set
    End Property

    Public Property TemplateFilePath() As String
        Get
            Return m_templateFilePath
        End Get

        Set(ByVal value As String)
            m_templateFilePath = value
        End Set
    End Property

    Public Property FirstSendDate() As String
        Get
            Return m_firstSendDate
        End Get
        Set(ByVal Value As String)
            m_firstSendDate = Value
        End Set
    End Property

    Public Property LastSentDate() As String
        Get
            Return m_lastSentDate
        End Get

        Set(ByVal Value As String)
            m_lastSentDate = Value
        End Set
    End Property

    Public Property CancelledLastSend() As Boolean
        Get
            Return m_cancelledLastSend
        End Get

        Set(ByVal Value As Boolean)
            m_cancelledLastSend = Value
        End Set
    End Property

    Public Property SeriesInfo() As String
        Get
            Return m_seriesInfo
        End Get

        Set(ByVal Value As String)
            m_seriesInfo = Value
        End Set
    End Property

    Public Property SendTheseFiles() As Collection(Of String)
        Get
            Return m_sendTheseFiles
        End Get

        Set(ByVal value As Collection(Of String))
            m_sendTheseFiles = value
        End Set
    End Property
    Public Property SendThisFolder() As String
        Get
            Return m_sendThisFolder
        End Get

        Set(ByVal value As String)
            m_sendThisFolder = value
        End Set
    End Property

    Public Property SendTheseFilesWanted() As Boolean
        Get
            Return m_SendTheseFilesWanted
        End Get

        Set(ByVal value As Boolean)
            m_SendTheseFilesWanted = value
        End Set
    End Property

    Public Property DisplayBeforeSending() As Boolean
        Get
            Return m_displayBeforeSending
        End Get

        Set(ByVal value As Boolean)
            m_displayBeforeSending = value
        End Set
    End Property

    Public Property OnlySendIfFileExists() As Boolean
        Get
            Return m_onlySendIfFileExists
        End Get

        Set(ByVal value As Boolean)
            m_onlySendIfFileExists = value
        End Set
    End Property

    Public Property DeleteFilesAfterSend() As Boolean
        Get
            Return m_deleteFilesAfterSend
        End Get

        Set(ByVal value As Boolean)
            m_deleteFilesAfterSend = value
        End Set
    End Property

    ''' <summary>
    ''' A read-only view of m_retryCount, so callers can see how many dialog-box failures in a row
    ''' have occurred.
    ''' </summary>
    Public ReadOnly Property Retries() As Integer
        Get
            Return m_retryCount
        End Get
    End Property

    ''' <summary>
    ''' Only reads through this property are trimmed. The send methods and ToXML read
    ''' m_sendUsingAccount as stored.
    ''' </summary>
    Public Property SendUsingAccount() As String
        Get
            Return Trim(m_sendUsingAccount)
        End Get

        Set(ByVal Value As String)
            m_sendUsingAccount = Value
        End Set
    End Property

    Public Property SendToIndividuallyRecipients() As Boolean
        Get
            Return m_SendToIndividuallyRecipients
        End Get

        Set(ByVal Value As Boolean)
            m_SendToIndividuallyRecipients = Value
        End Set
    End Property

    Public Property PerformSendReceiveWanted() As Boolean
        Get
            Return m_PerformSendReceiveWanted
        End Get

        Set(ByVal Value As Boolean)
            m_PerformSendReceiveWanted = Value
        End Set
    End Property

    Public Property PerformSendReceiveEveryNMessages() As Integer
        Get
            Return m_PerformSendReceiveEveryNMessages
        End Get

        Set(ByVal Value As Integer)
            m_PerformSendReceiveEveryNMessages = Value
        End Set
    End Property

    Public Property PerformSendReceiveEveryNMessagesDelay() As Integer
        Get
            Return m_PerformSendReceiveEveryNMessagesDelay
        End Get

        Set(ByVal Value As Integer)
            m_PerformSendReceiveEveryNMessagesDelay = Value
        End Set
    End Property

    ''' <summary>
    ''' Trimmed on read. SendEmailToIndividuallyRecipients goes through this property for
    ''' File.Exists and LoadXMLNames, while ToXML writes the stored field.
    ''' </summary>
    Public Property SendToIndividuallyDataPath() As String
        Get
            Return Trim(m_SendToIndividuallyDataPath)
        End Get

        Set(ByVal Value As String)
            m_SendToIndividuallyDataPath = Value
        End Set
    End Property

    Public Property SendToIndividuallyDataDateTime() As Date
        Get
            Return m_SendToIndividuallyDataDateTime
        End Get

        Set(ByVal Value As Date)
            m_SendToIndividuallyDataDateTime = Value
        End Set
    End Property

    Public Property BCCWanted() As Boolean
        Get
            Return m_BCCWanted
        End Get

        Set(ByVal Value As Boolean)
            m_BCCWanted = Value
        End Set
    End Property

    ''' <summary>
    ''' Trimmed on read only. SendEmailToIndividuallyRecipients copies m_BCCRecipient as stored into
    ''' the layout.
    ''' </summary>
    Public Property BCCRecipient() As String
        Get
            Return Trim(m_BCCRecipient)
        End Get

        Set(ByVal Value As String)
            m_BCCRecipient = Value
        End Set
    End Property

    Public Property UseDataAddresses() As Boolean
        Get
            Return m_UseDataAddresses
        End Get

        Set(ByVal Value As Boolean)
            m_UseDataAddresses = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the next send time as text, or Series Ended. After a send, the search starts from
    ''' the last send plus timerInterval minutes. Before any send, the first send date is returned
    ''' as is, unless it lies before the current minute; in that case the next recurrence after it
    ''' is taken. Errors show a message box and also return Series Ended, so the result alone cannot
    ''' tell a failure from a finished series.
    ''' </summary>
    Public Function GetNextOccurrenceDate(ByVal timerInterval As Integer) As String
        On Error GoTo ErrorHandler

        ' Only the error handler returns this. Every normal path assigns Series Ended to
        ' DateInRawValue itself.
        Dim defaultValue As String = "Series Ended"
        Dim theDate As Date
        Dim DateInRawValue As String
        Dim DateInRecurringValue As Date
        Dim CurrentDateTime As Date

        ' An empty last-sent date means this schedule has not sent yet, so the first-send branch
        ' below applies.
        If m_lastSentDate <> "" Then
            ' CDate throws on text it cannot parse. That jumps to ErrorHandler and yields Series
            ' Ended after a message box.
            theDate = CDate(m_lastSentDate)
            WriteToLog("GetNextOccurrenceDate", "Original lastSentDate: " & theDate)

            'add the timer interval (in minutes) to the last send date
            theDate = theDate.AddMinutes(timerInterval)

            ' Example: last sent at 09:00 with timerInterval 5 searches from 09:05, so the 09:00
            ' occurrence is not returned again. With no recurrence text, the series is over once
            ' anything has been sent.
            If m_seriesInfo <> "" Then
                DateInRawValue = GetNextDateIfNotExpired(theDate, m_seriesInfo)
                ' GetNextDateIfNotExpired returning an empty string is read as an expired series.
                If DateInRawValue = "" Then
                    DateInRawValue = "Series Ended"
                End If
            Else
                DateInRawValue = "Series Ended"
            End If
        Else
            DateInRawValue = m_firstSendDate
            If DateInRawValue = "" Then
                DateInRawValue = "Series Ended"
            Else
                ' Same parse rule as the last-sent branch. An unparseable first send date ends in
                ' ErrorHandler.
                DateInRecurringValue = CDate(DateInRawValue)
                CurrentDateTime = Now
                'Trim off the seconds and their fractions so that we can just compare hours and minutes
                CurrentDateTime = CurrentDateTime.AddTicks(-(CurrentDateTime.Ticks Mod TimeSpan.TicksPerMinute))
                ' Seconds are dropped from the current time first. Example: a first send of 10:15
                ' is still current at 10:15:42, which trims to 10:15, so it is returned unchanged.
                ' At 10:16 it has passed, and the next recurrence after 10:15 is looked up
                ' instead.
                If DateInRecurringValue >= CurrentDateTime Then   'currently set to get the next occurrence if the current time has already passed the designated time
                    'do not change the date value this is ok.

                Else  'the first occurrence date has passed and there's no last sent occurrence date, so get the next occurrence after the first one
                    DateInRawValue = GetNextDateIfNotExpired(DateInRecurringValue, m_seriesInfo)
                    If DateInRawValue = "" Then
                        DateInRawValue = "Series Ended"
                    End If
                End If

            End If
        End If

        Return DateInRawValue

ErrorHandler:

        Dim errorMessage As String = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(errorMessage, MsgBoxResult.Ok, "RecurringEmailPro.CScheduledEmail.GetNextOccurrenceDate")
        Return defaultValue
    End Function

    ''' <summary>
    ''' Sends one copy of the template to the template's own recipients. The message is built and
    ''' its attachments added; the send itself happens on the timer tick while this method pumps
    ''' Windows messages until m_WaitForSendEmail clears. Returns True when the pass completes,
    ''' including when the send was skipped for lack of files or declined at preview. Returns False
    ''' only through ErrorHandler, which also drives the retry count.
    ''' </summary>
    Public Function SendEmail(ByVal olApp As Outlook.Application) As Boolean
        On Error GoTo ErrorHandler
        Dim errorMessage As String
        Dim errorValue As Boolean
        Dim myNamespace As Outlook.NameSpace
        Dim safeMailItem As Outlook.MailItem
        Dim myItemRecipients As Outlook.Recipients
        Dim myAttachments As Outlook.Attachments
        Dim myAttachment As Outlook.Attachment
        Dim myFileList As CFileList
        Dim X As Integer
        Dim sendFilename As String
        Dim enableSendWanted As Boolean
        Dim fileExists As Boolean
        Dim safeAttachmentList As Collection(Of String)
        Dim lastLineNumber As Integer

        lastLineNumber = 2

        errorValue = False

        ' CreateItemFromTemplate produces a new unsaved item, so attachments added below do not
        ' alter the template file on disk.
        safeMailItem = olApp.CreateItemFromTemplate(m_templateFilePath)

        lastLineNumber = 4

        myItemRecipients = safeMailItem.Recipients

        ' make Outlook resolve each name as it would do when user clicks Click Names button on the Address Book
        myItemRecipients.ResolveAll()

        ' The Recipients wrapper is released straight after ResolveAll. Later reads of To go
        ' through the item itself.
        YSUtil_DestroyComObject(myItemRecipients)
        myItemRecipients = Nothing
        lastLineNumber = 6


        WriteToLog("SendEmail", "Preparing to send email to: '" & safeMailItem.To & "'  Subject: " & safeMailItem.Subject)

        lastLineNumber = 8
        'keep track of all the files we sent. later we'll delete them if we dont need to save them
        safeAttachmentList = New Collection(Of String)

        ' This becomes True only when at least one file is actually attached, from either the list
        ' or the folder. The OnlySendIfFileExists check reads it.
        fileExists = False   'Initialize to false

        ' Both checks are needed: an unset list is Nothing, and an empty one has nothing to
        ' attach.
        If Not m_sendTheseFiles Is Nothing Then
            If m_sendTheseFiles.Count > 0 Then

                myAttachments = safeMailItem.Attachments
                ' Paths missing at send time are skipped silently. Only attached paths enter
                ' safeAttachmentList, so the delete step can only touch files that went into this
                ' message.
                For X = 0 To m_sendTheseFiles.Count - 1
                    sendFilename = m_sendTheseFiles.Item(X)
                    If My.Computer.FileSystem.FileExists(sendFilename) Then
                        myAttachment = myAttachments.Add(sendFilename)
                        WriteToLog("SendEmail", "Adding file attachment: " & sendFilename)
                        fileExists = True  'File exists and will be sent one way or another
                        safeAttachmentList.Add(sendFilename)
                        ' Each Attachment COM object is released as soon as it is added, so no
                        ' reference outlives its loop pass.
                        YSUtil_DestroyComObject(myAttachment)
                        myAttachment = Nothing
                    End If
                Next
                myAttachments = Nothing
            End If
        End If

        lastLineNumber = 14

        'This will pick up the files that were manually added on the email email.  so if we manually added 10 files and the
        'source folder only has 7 then we have 17.  If any of the folder files were renamed then those files should
        'also get picked up
        If m_sendThisFolder <> "" Then
            myAttachments = safeMailItem.Attachments

            myFileList = New CFileList
            ' Setting FolderName fills the list. Each attached path is FolderName concatenated
            ' directly with FileName(X), with no separator added here.
            myFileList.FolderName = m_sendThisFolder
            For X = 0 To myFileList.FileCount - 1
                WriteToLog("SendEmail", "Adding attachment from folder: " & myFileList.FileName(X))
                myAttachment = myAttachments.Add(myFileList.FolderName & myFileList.FileName(X))
                fileExists = True  'File exists and will be sent one way or another
                safeAttachmentList.Add(myFileList.FolderName & myFileList.FileName(X))
                YSUtil_DestroyComObject(myAttachment)
                myAttachment = Nothing
            Next
            myFileList = Nothing
            myAttachments = Nothing
        End If

        enableSendWanted = True

        ' With OnlySendIfFileExists off, the message goes out even with no attachments. With it
        ' on, a run with nothing attached is not sent and is recorded as cancelled.
        If m_onlySendIfFileExists Then

            If fileExists Then
                enableSendWanted = True
            Else
                'no files - don't send the email
                enableSendWanted = False
            End If
        End If

        lastLineNumber = 16

        ' The account is matched on its SMTP address by plain string equality. When nothing
        ' matches, the item keeps whatever account the template or profile gives it, and nothing
        ' is logged.
        If Not String.IsNullOrEmpty(m_sendUsingAccount) Then
            Dim myAccounts As Outlook.Accounts = olApp.Session.Accounts
            For Each SafeAcct As Outlook.Account In myAccounts
                If SafeAcct.SmtpAddress = m_sendUsingAccount Then
                    safeMailItem.SendUsingAccount = SafeAcct
                    WriteToLog("SendEmail", "SendFromAccount: " & m_sendUsingAccount)
                    Exit For
                End If
            Next
        End If

        lastLineNumber = 18

        If enableSendWanted Then
            ' Preview path: the message is displayed and the user is asked. On Yes, the same item
            ' goes through the timer exactly like an unpreviewed one.
            If m_displayBeforeSending Then
                lastLineNumber = 20

                ' YPTemporarilyDisabled is set to True only around Display and the DoEvents after
                ' it. It is put back to False before the question is shown.
                SaveSetting(YSUtil_GetAppTitle(), YSUtil_GetAppTitle(), "YPTemporarilyDisabled", "True")

                lastLineNumber = 22

                safeMailItem.Display()
                WriteToLog("SendEmail", "At user request, displaying email")
                System.Windows.Forms.Application.DoEvents()

                SaveSetting(YSUtil_GetAppTitle(), YSUtil_GetAppTitle(), "YPTemporarilyDisabled", "False")
                System.Windows.Forms.Application.DoEvents()
                lastLineNumber = 24

                Dim sendInspector As Outlook.Inspector

                ' The inspector reference lets the preview window be closed with olDiscard when
                ' the user declines. On Yes it is only released, not closed.
                sendInspector = safeMailItem.GetInspector

                Dim response As MsgBoxResult = MsgBox("The message (with any optional attachments) is being displayed." & vbNewLine & vbNewLine & "Would you like to send this message?", MsgBoxStyle.YesNo Or MsgBoxStyle.MsgBoxSetForeground, "Send?")
                lastLineNumber = 26
                If response = MsgBoxResult.Yes Then
                    YSUtil_DestroyComObject(sendInspector)

                    ' The item is stored in the field and the flag raised before StartTimer,
                    ' because the tick reads m_SendEmailItem. The tick is also the only code in
                    ' this class that clears m_WaitForSendEmail.
                    m_SendEmailItem = safeMailItem
                    m_WaitForSendEmail = True

                    StartTimer()

                    lastLineNumber = 28
                    ' DoEvents lets the timer tick run on this same thread, and the 10 ms sleep
                    ' keeps the wait from spinning at full speed.
                    Do While m_WaitForSendEmail
                        System.Windows.Forms.Application.DoEvents()
                        Thread.Sleep(10)
                    Loop
                    WriteToLog("SendEmail", "User shown first email and selected to begin campaign")
                Else
                    WriteToLog("SendEmail", "User shown first email and selected to cancel")
                    ' Declining sets enableSendWanted to False. That marks the send as cancelled,
                    ' still stamps m_lastSentDate, and skips any attachment deletion.
                    enableSendWanted = False
                    ' close the inspector
                    sendInspector.Close(Outlook.OlInspectorClose.olDiscard)
                    YSUtil_DestroyComObject(sendInspector)
                End If


                lastLineNumber = 30

                sendInspector = Nothing
            Else
                lastLineNumber = 32
                If safeMailItem.BodyFormat = Outlook.OlBodyFormat.olFormatHTML Then
                    ' outlook will gum up the whole works if BodyFormat is set to HTML
                    ' so set the HTML body back to itself through the inspector before sending
                    WriteToLog("SendEmail", "Email Body = HTML")
                    ' The HTML text is read through the inspector's CurrentItem and written back
                    ' unchanged before the window is closed with olDiscard. The mail item handed
                    ' to the timer is the same safeMailItem.
                    Dim safeSendInspector As Outlook.Inspector = safeMailItem.GetInspector
                    Dim fixMsgBody As String = safeSendInspector.CurrentItem.HtmlBody
                    safeSendInspector.CurrentItem.HtmlBody = fixMsgBody
                    safeSendInspector.Close(Outlook.OlInspectorClose.olDiscard)
                    YSUtil_DestroyComObject(safeSendInspector)
                    safeSendInspector = Nothing
                End If

                ' The hand-off is the same as in the preview path: field first, flag raised, then
                ' the timer started.
                m_SendEmailItem = safeMailItem
                m_WaitForSendEmail = True

                StartTimer()

                Do While m_WaitForSendEmail
                    System.Windows.Forms.Application.DoEvents()
                    Thread.Sleep(10)
                Loop

                WriteToLog("SendEmail", "Sent email")

                lastLineNumber = 34

                'force a send and receive - because send timer may be set to be longer then the delay between send and actual network send
                myNamespace = olApp.GetNamespace("MAPI")
                ' SendAndReceive(False) runs without Outlook's progress dialog. It is issued only
                ' after the tick has cleared the flag, so Send has already been called on the
                ' item.
                myNamespace.SendAndReceive(False)
                myNamespace = Nothing
                WriteToLog("SendEmail", "Performing Send/Receive")

            End If

            ' Both answers to the preview question reach this point; a declined preview is recorded
            ' as cancelled.
            m_cancelledLastSend = Not enableSendWanted
            ' Now is stored as text by implicit conversion, and GetNextOccurrenceDate parses it
            ' back with CDate, so both must run under the same culture. A declined preview also
            ' sets it.
            m_lastSentDate = Now
        Else
            ' Reached only when OnlySendIfFileExists is on and nothing was attached.
            ' m_lastSentDate is left unchanged, so the next occurrence is still worked out from
            ' the previous send.
            WriteToLog("SendEmail", "Notice: No files to send, cancelling Send")
            m_cancelledLastSend = True
        End If


        'Cleanup
        lastLineNumber = 36

        ' Only the paths recorded in safeAttachmentList go to the recycle bin, and only when the
        ' message was handed to the timer.
        If m_deleteFilesAfterSend And enableSendWanted Then
            'If we specified to delete files after send, delete them now (including ones that were manually added and not part of the folder)

            For X = 0 To safeAttachmentList.Count - 1

                WriteToLog("RefreshTimer.SendEmail", "Deleting to recycle bin: " & safeAttachmentList(X))

                YSUtil_DeleteToRecycleBin(safeAttachmentList.Item(X))
            Next


        End If

        lastLineNumber = 38

        m_retryCount = 0  'If the attempt to send the file went ok, then reset

        Return True
        Exit Function

ErrorHandler:
        Dim errorDescription As String

        errorDescription = Err.Description
        WriteToLog("SendEmail", "Error sending email.  Reason: " & errorDescription)

        ' Only errors whose description begins with 'A dialog box is open.' are counted. With the
        ' count at 0, 1 or 2 it is incremented and only logged. The fourth such failure in a row,
        ' with the count already at 3, shows a message box and resets it to 0. Any other error is
        ' shown at once with the last checkpoint value and leaves the count alone.
        If Left(errorDescription, Len("A dialog box is open.")) = "A dialog box is open." Then
            'Error indicating dialog box is open 
            If m_retryCount >= 3 Then
                WriteToLog("SendEmail", "An error occurred attempting to send email.  Reason: " & errorDescription)
                YSUtil_MsgBox("An error occurred attempting to send email.  Reason: " & errorDescription, , "Schedule Recurring Email Error")
                Err.Clear()
                m_retryCount = 0
            Else
                WriteToLog("SendEmail", "An error occurred attempting to send email.  Retrying in five minutes.")
                m_retryCount = m_retryCount + 1
            End If
        Else
            'Other error        
            errorMessage = "Error occurred while sending notification email: " & errorDescription & "; LastLineNumber: " & CStr(lastLineNumber)
            YSUtil_MsgBox(errorMessage, , "RecurringEmailPro.SendEmail")
            Err.Clear()
        End If

        ' errorValue is never set to True, so every error path returns False. Fields assigned
        ' before the failure keep their new values.
        Return errorValue

    End Function

    ''' <summary>
    ''' Prepares a per-recipient campaign instead of sending one message. It copies the template
    ''' into the application data folder, then writes a UTF-16 XML layout holding the sender,
    ''' recipients with substitution values, BCC and account. It stores settings in the registry,
    ''' saves the template copy again with the attachments, and starts the background progress form,
    ''' optionally after a first-message preview. The templatePath argument is used in place of
    ''' m_templateFilePath.
    ''' </summary>
    Public Function SendEmailToIndividuallyRecipients(ByVal olApp As Outlook.Application, ByVal templatePath As String) As Boolean
        Dim errorMessage As String = String.Empty
        Dim errorValue As Boolean
        Dim myNamespace As Outlook.NameSpace
        Dim safeMailItem As Outlook.MailItem
        Dim myAttachments As Outlook.Attachments
        Dim myAttachment As Outlook.Attachment
        Dim myFileList As CFileList
        Dim X As Integer
        Dim sendFilename As String
        Dim fileExists As Boolean
        Dim enableSendWanted As Boolean
        Dim safeAttachmentList As Collection(Of String)
        Dim lastLineNumber As Integer
        Dim layoutDirectory As String
        Dim layoutFilePath As String
        Dim templateFileName As String
        Dim templateExtension As String
        Dim lstSubstitutions As Collection(Of String)
        Dim bccAddress As String
        Dim allAddressEntries As CAddressEntries
        Dim myActivation As CActivation
        Dim trialDays As Integer
        Dim recipientSenderEntryId As String = String.Empty

        On Error GoTo ErrorHandler

        lastLineNumber = 2

        errorValue = False

        lastLineNumber = 110

        ' In trial mode, IsTrialCountDone returning 0 ends the method before anything is written.
        ' It returns False without touching m_lastSentDate or m_cancelledLastSend.
        myActivation = New CActivation("RecurringEmailPro", 76)
        If myActivation.IsInTrialMode Then
            trialDays = myActivation.IsTrialCountDone("Schedule Recurring Email Pro", "RecurringEmailPro", 76)
            If trialDays = 0 Then
                WriteToLog("SendEmailToIndividuallyRecipients", "Activation: Trial Mode Done")
                myActivation = Nothing
                Return errorValue
            Else
                WriteToLog("SendEmailToIndividuallyRecipients", "Activation: Trial Mode" & trialDays)
            End If
        End If

        ' The namespace comes from m_engine.olApp rather than the olApp argument. In this method
        ' it is only released later.
        myNamespace = m_engine.olApp.GetNamespace("MAPI")


        'Get a folder to hold the layout
        layoutDirectory = YSUtil_GetAppDataFolder(False) & "Schedule Recurring Email Pro\"

        'Make sure folder for layout exists.  If it doesn't exist, create it
        If Not Directory.Exists(layoutDirectory) Then
            'Doesn't exist.  Create the directory
            Directory.CreateDirectory(layoutDirectory)
        End If

        templateFileName = Path.GetFileName(templatePath)
        templateExtension = Path.GetExtension(templatePath)
        ' Example: templatePath C:\T\weekly.msg gives weekly.oft for the copy and weekly.xml for
        ' the layout. Replace acts on every occurrence within the name, not only the trailing
        ' extension.
        templateFileName = templateFileName.Replace(templateExtension, ".oft")
        layoutFilePath = layoutDirectory & templateFileName.Replace(".oft", ".xml")

        'Delete existing layout file if its there, as we will need to write to it.
        If File.Exists(layoutFilePath) Then
            ' The layout is rebuilt from nothing on every run. The first WriteToDataFile call
            ' below also restarts the file, because it passes appendWanted False.
            File.Delete(layoutFilePath)
        End If



        'Copy template file to RecurringEmailPro directory
        My.Computer.FileSystem.CopyFile(templatePath, layoutDirectory & templateFileName, True)

        ' The item comes from the copy, which is overwritten each run. The later SaveAs therefore
        ' writes back to the copy and leaves the file at templatePath as it was.
        safeMailItem = olApp.CreateItemFromTemplate(layoutDirectory & templateFileName)

        'Expand all groups in the To Field
        ExpandAllContactGroupsInToField(safeMailItem)

        ' Groups in To have already been replaced by their members at this point, so the sender
        ' and recipient reads below see individual entries.
        If Not safeMailItem.Sender Is Nothing Then
            WriteToLog("SendEmailToIndividuallyRecipients", "SenderEntryId: " & safeMailItem.Sender.ID)
            ' The sender attributes are assembled as raw attribute text. Only SenderName is
            ' XML-encoded; the entry ID goes in as returned.
            recipientSenderEntryId = " SenderEntryId=""" & safeMailItem.Sender.ID & """"
        End If
        WriteToLog("SendEmailToIndividuallyRecipients", "SenderName: " & safeMailItem.SenderName)

        recipientSenderEntryId = recipientSenderEntryId & " SenderName=""" & XMLEncode(safeMailItem.SenderName) & """"

        ' appendWanted False deletes any stale layout, and the file starts with a UTF-16
        ' declaration that matches the Unicode encoding WriteToDataFile uses for every write.
        WriteToDataFile(layoutFilePath, "<?xml version=""1.0"" encoding=""UTF-16""?>", False)
        ' Campaign is left open here and closed only after the Recipients, BCCAddress and
        ' SendUsingAccount children have been written.
        WriteToDataFile(layoutFilePath, "<Campaign MessageClass=""" & safeMailItem.MessageClass & """ InternetCodepage=""" & safeMailItem.InternetCodepage & """" & recipientSenderEntryId & ">")

        lastLineNumber = 4

        Dim messageBodyData As String = String.Empty

        ' Substitution tags are searched in the plain Body first, then HTMLBody, then the RTF
        ' bytes decoded as ASCII. Only the first non-empty source is scanned.
        If safeMailItem.Body <> "" Then
            lstSubstitutions = FetchListOfSubstitutionsColumns(safeMailItem.Body)
        Else
            If safeMailItem.HTMLBody <> "" Then
                lstSubstitutions = FetchListOfSubstitutionsColumns(safeMailItem.HTMLBody)
            Else
                messageBodyData = System.Text.Encoding.ASCII.GetString(safeMailItem.RTFBody)
                lstSubstitutions = FetchListOfSubstitutionsColumns(messageBodyData)
            End If
        End If

        lastLineNumber = 6

        ' Created before the data file check, so Load below always has an instance even when no
        ' data file exists.
        allAddressEntries = New CAddressEntries

        If File.Exists(SendToIndividuallyDataPath) Then

            ' m_DataTable is replaced with the file's contents on every run, before the address
            ' entries are built.
            m_DataTable = LoadXMLNames(SendToIndividuallyDataPath)

            If m_UseDataAddresses Then
                allAddressEntries.LoadDataTableRecipients(safeMailItem)
            End If
        End If

        ' Load receives the substitution column names and the item's recipients. Its Boolean
        ' result is not acted on.
        If allAddressEntries.Load(lstSubstitutions, safeMailItem.Recipients) = True Then

        End If

        lastLineNumber = 8

        WriteToLog("SendEmailToIndividuallyRecipients", "Preparing to send email to: '" & safeMailItem.To & "'  Subject: " & safeMailItem.Subject)

        lastLineNumber = 10

        'keep track of all the files we sent. later we'll delete them if we dont need to save them
        safeAttachmentList = New Collection(Of String)

        fileExists = False   'Initialize to false

        ' Attachment handling mirrors SendEmail. Missing listed files are skipped, folder files
        ' are always attached, and safeAttachmentList records exactly what was attached for the
        ' optional delete step.
        If Not m_sendTheseFiles Is Nothing Then
            If m_sendTheseFiles.Count > 0 Then

                myAttachments = safeMailItem.Attachments

                For X = 0 To m_sendTheseFiles.Count - 1
                    sendFilename = m_sendTheseFiles.Item(X)
                    If My.Computer.FileSystem.FileExists(sendFilename) Then
                        myAttachment = myAttachments.Add(sendFilename)
                        WriteToLog("SendEmailToIndividuallyRecipients", "Adding file attachment: " & sendFilename)
                        fileExists = True  'File exists and will be sent one way or another

                        'Keep track of files we have just attached (to be sent)
                        safeAttachmentList.Add(sendFilename)

                        YSUtil_DestroyComObject(myAttachment)
                        myAttachment = Nothing
                    End If
                Next
                myAttachments = Nothing
            End If
        End If

        lastLineNumber = 14

        'This will pick up the files that were manually added on the email email.  so if we manually added 10 files and the
        'source folder only has 7 then we have 17.  If any of the folder files were renamed then those files should
        'also get picked up
        If m_sendThisFolder <> "" Then
            myAttachments = safeMailItem.Attachments

            myFileList = New CFileList
            myFileList.FolderName = m_sendThisFolder

            For X = 0 To myFileList.FileCount - 1
                WriteToLog("SendEmailToIndividuallyRecipients", "Adding attachment from folder: " & myFileList.FileName(X))
                myAttachment = myAttachments.Add(myFileList.FolderName & myFileList.FileName(X))
                fileExists = True  'File exists and will be sent one way or another

                'Keep track of files we have just attached (to be sent)
                safeAttachmentList.Add(myFileList.FolderName & myFileList.FileName(X))

                YSUtil_DestroyComObject(myAttachment)
                myAttachment = Nothing
            Next
            myFileList = Nothing
            myAttachments = Nothing
        End If

        enableSendWanted = True

        If m_onlySendIfFileExists Then  'File must exist before we start any part of the send process

            If fileExists Then
                enableSendWanted = True
            Else
                'no files - don't send the email
                enableSendWanted = False
            End If
        End If

        lastLineNumber = 18

        lastLineNumber = 60
        lastLineNumber = 82

        WriteToLog("SendEmailToIndividuallyRecipients", "Subject: " & safeMailItem.Subject)

        ' Everything written between this and </Recipients> comes from exactly one of the two
        ' sources chosen below.
        WriteToDataFile(layoutFilePath, "<Recipients>")

        'If the data path does not exist, then go through the recipient reconciliation and scan XML
        If Not File.Exists(SendToIndividuallyDataPath) And m_SendToIndividuallyRecipients = True Then

            ' GetRecipientXML finds the message by EntryID through a Redemption session, so the
            ' item must be saved first to have one. This branch runs only when no data file exists
            ' and SendToIndividuallyRecipients is on. Otherwise the address entries built above
            ' are written.
            safeMailItem.Save()

            WriteToLog("SendEmailToIndividuallyRecipients", "Get recipient contact data")
            GetRecipientXML(safeMailItem.EntryID, layoutFilePath)
        Else
            WriteToLog("SendEmailToIndividuallyRecipients", "Use data table for recipient data")
            ' LoadAddressesIntoXML consumes one trial count per entry in trial mode and can stop
            ' early, so the written list may be shorter than the entries.
            LoadAddressesIntoXML(layoutFilePath, allAddressEntries, myActivation)
        End If

        allAddressEntries = Nothing

        WriteToDataFile(layoutFilePath, "</Recipients>")


        ' BCCAddress is written in both cases and holds an empty string when BCC is off. The
        ' address text is inserted without XML encoding.
        If m_BCCWanted Then
            bccAddress = m_BCCRecipient
        Else
            bccAddress = String.Empty
        End If
        WriteToDataFile(layoutFilePath, "<BCCAddress>" & bccAddress & "</BCCAddress>")

        lastLineNumber = 16

        If Not String.IsNullOrEmpty(m_sendUsingAccount) Then
            lastLineNumber = 3280
            WriteToLog("SendEmailToIndividuallyRecipients", "User requested setting sending account to " & m_sendUsingAccount)
            ' The account is written raw as well. The element is present but empty when no account
            ' is set.
            WriteToDataFile(layoutFilePath, "<SendUsingAccount>" & m_sendUsingAccount & "</SendUsingAccount>")
        Else
            WriteToDataFile(layoutFilePath, "<SendUsingAccount></SendUsingAccount>")
        End If

        WriteToDataFile(layoutFilePath, "</Campaign>")


        ' The layout path is published in the registry under DataFilePath. The values after it
        ' store the send/receive settings as text through CStr.
        SaveSetting(YSUtil_GetAppTitle(), "RecurringEmailPro", "DataFilePath", layoutFilePath)


        'Save off in registery if we will perform a send receive and the every N seconds
        SaveSetting(YSUtil_GetAppTitle(), "RecurringEmailPro", "SendMessageEveryNSeconds", CStr(m_PerformSendReceiveEveryNMessagesDelay))

        SaveSetting(YSUtil_GetAppTitle(), "RecurringEmailPro", "PerformSendReceiveWanted", CStr(m_PerformSendReceiveWanted))
        SaveSetting(YSUtil_GetAppTitle(), "RecurringEmailPro", "PerformSendReceive", CStr(m_PerformSendReceiveEveryNMessages))

        lastLineNumber = 820

        lastLineNumber = 822

        ' The campaign reads the layout copy of the template, so the item is saved over it with
        ' the attachments added above.
        safeMailItem.SaveAs(layoutDirectory & templateFileName, Outlook.OlSaveAsType.olTemplate)

        Err.Clear()

        lastLineNumber = 824

        lastLineNumber = 826


        If My.Computer.FileSystem.FileExists(templatePath) Then
            WriteToLog("SendEmailToIndividuallyRecipients", "Successfully saved the template to " & templatePath)
        End If

        ' The whole layout file is copied into the log before any sending starts.
        WriteDataFileContents(layoutFilePath)

        lastLineNumber = 84

        ' With preview on, ShowFirstMessage's answer replaces enableSendWanted, and the progress
        ' form starts only on Yes. Without preview, BackgroundProgress_Start(True) is called
        ' straight away.
        If m_displayBeforeSending = True Then   'If displaybeforesending do this function
            enableSendWanted = ShowFirstMessage(layoutFilePath, templatePath, bccAddress)
            If enableSendWanted Then
                BackgroundProgress_Start(True)
            End If
        Else
            BackgroundProgress_Start(True)
        End If

        'Cleanup before sending the next message
        YSUtil_DestroyComObject(safeMailItem)
        safeMailItem = Nothing
        ' The mail item is released and a collection forced before the wait. olApp is a ByVal
        ' parameter, so setting it to Nothing affects only this local copy.
        GC.Collect()

        myNamespace = Nothing
        olApp = Nothing

        If enableSendWanted Then
            lastLineNumber = 164

            ' The wait ends only when m_WaitForSendEmail is cleared. Inside this class only
            ' SendEmailTimer_TimerTick clears it, and this method does not start that timer.
            m_WaitForSendEmail = True
            Do While m_WaitForSendEmail
                System.Windows.Forms.Application.DoEvents()
                Thread.Sleep(10)
            Loop
            WriteToLog("SendEmailToIndividuallyRecipients", "Sent email")

            ' The send is marked not cancelled and the last-sent date updated only when sending
            ' went ahead. A declined preview or missing files records a cancellation and leaves
            ' the date alone.
            m_cancelledLastSend = False
            m_lastSentDate = Now
        Else
            WriteToLog("SendEmailToIndividuallyRecipients", "Notice: No files to send, cancelling Send")
            m_cancelledLastSend = True
        End If


        'Now Cleanup
        If m_deleteFilesAfterSend And enableSendWanted Then
            'If we specified to delete files after send, delete them now (including ones that were manually added and not part of the folder)

            For X = 0 To safeAttachmentList.Count - 1

                WriteToLog("SendEmailToIndividuallyRecipients.SendEmail", "Deleting to recycle bin: " & safeAttachmentList(X))

                YSUtil_DeleteToRecycleBin(safeAttachmentList.Item(X))
            Next


        End If

        lastLineNumber = 24

        m_retryCount = 0  'If the attempt to send the file went ok, then reset

        Return True
        Exit Function

ErrorHandler:
        Dim errorDescription As String

        errorDescription = Err.Description
        WriteToLog("SendEmailToIndividuallyRecipients", "Error sending email.  Reason: " & errorDescription)

        ' This is the same rule as in SendEmail, and it shares m_retryCount, so dialog-box
        ' failures from either method add to one count.
        If Left(errorDescription, Len("A dialog box is open.")) = "A dialog box is open." Then
            'Error indicating dialog box is open 
            If m_retryCount >= 3 Then
                WriteToLog("SendEmailToIndividuallyRecipients", "An error occurred attempting to send email.  Reason: " & errorDescription)
                YSUtil_MsgBox("An error occurred attempting to send email.  Reason: " & errorDescription, , "Schedule Recurring Email Error")
                Err.Clear()
                m_retryCount = 0
            Else
                WriteToLog("SendEmailToIndividuallyRecipients", "An error occurred attempting to send email.  Retrying in five minutes.")
                m_retryCount = m_retryCount + 1
            End If
        Else
            'Other error        
            errorMessage = "Error occurred while sending notification email: " & errorDescription & "; LastLineNumber: " & CStr(lastLineNumber)
            YSUtil_MsgBox(errorMessage, , "RecurringEmailPro.SendEmailToIndividuallyRecipients")
            Err.Clear()
        End If

        Return errorValue

    End Function

    ''' <summary>
    ''' Serialises every setting into one ScheduledEmail element. As a side effect, it overwrites
    ''' m_name with the template's file name, so Name matches TemplateFilePath afterwards. Booleans
    ''' appear as True or False, numbers and the data date use default string conversion, and text
    ''' fields pass through XMLEncode. If anything throws, such as Path.GetFullPath on an empty
    ''' template path, it returns Nothing after a message box.
    ''' </summary>
    Public Function ToXML() As String
        On Error GoTo ErrorHandler

        Dim retXML As String
        Dim lastSlash As String
        Dim X As Integer

        ' Example: C:\Templates\weekly.oft gives weekly.oft. Trimming a trailing separator first
        ' stops GetFileName from returning an empty name for a path that ends in a backslash.
        lastSlash = Path.GetFullPath(m_templateFilePath).TrimEnd(Path.DirectorySeparatorChar)
        m_name = Path.GetFileName(lastSlash)

        retXML = "<ScheduledEmail>" & vbNewLine
        retXML = retXML & vbTab & "<UniqueId>" & m_uniqueId & "</UniqueId>" & vbNewLine
        retXML = retXML & vbTab & "<Name>" & XMLEncode(m_name) & "</Name>" & vbNewLine
        retXML = retXML & vbTab & "<Subject>" & XMLEncode(m_Subject) & "</Subject>" & vbNewLine
        retXML = retXML & vbTab & "<TemplateFilePath>" & XMLEncode(m_templateFilePath) & "</TemplateFilePath>" & vbNewLine
        retXML = retXML & vbTab & "<FirstSendDate>" & XMLEncode(m_firstSendDate) & "</FirstSendDate>" & vbNewLine
        retXML = retXML & vbTab & "<LastSentDate>" & XMLEncode(m_lastSentDate) & "</LastSentDate>" & vbNewLine
        retXML = retXML & vbTab & "<CancelledLastSend>" & m_cancelledLastSend & "</CancelledLastSend>" & vbNewLine
        retXML = retXML & vbTab & "<SeriesInfo>" & XMLEncode(m_seriesInfo) & "</SeriesInfo>" & vbNewLine
        retXML = retXML & vbTab & "<SendTheseFilesWanted>" & m_SendTheseFilesWanted & "</SendTheseFilesWanted>" & vbNewLine
        retXML = retXML & vbTab & "<SendTheseFiles>" & vbNewLine
        If Not m_sendTheseFiles Is Nothing Then
            For X = 0 To m_sendTheseFiles.Count - 1
                ' Each file gets its own numbered element, FilePath0, FilePath1 and so on. An
                ' empty or unset list leaves SendTheseFiles with no children.
                retXML = retXML & vbTab & vbTab & "<FilePath" & X & ">" & XMLEncode(m_sendTheseFiles.Item(X)) & "</FilePath" & X & ">" & vbNewLine
            Next
        End If
        retXML = retXML & vbTab & "</SendTheseFiles>" & vbNewLine
        retXML = retXML & vbTab & "<SendThisFolder>" & XMLEncode(m_sendThisFolder) & "</SendThisFolder>" & vbNewLine
        retXML = retXML & vbTab & "<DisplayBeforeSending>" & m_displayBeforeSending & "</DisplayBeforeSending>" & vbNewLine
        retXML = retXML & vbTab & "<OnlySendIfFileExists>" & m_onlySendIfFileExists & "</OnlySendIfFileExists>" & vbNewLine
        retXML = retXML & vbTab & "<DeleteFilesAfterSend>" & m_deleteFilesAfterSend & "</DeleteFilesAfterSend>" & vbNewLine
        retXML = retXML & vbTab & "<SendUsingAccount>" & XMLEncode(m_sendUsingAccount) & "</SendUsingAccount>" & vbNewLine
        retXML = retXML & vbTab & "<SendToIndividuallyRecipients>" & m_SendToIndividuallyRecipients & "</SendToIndividuallyRecipients>" & vbNewLine
        retXML = retXML & vbTab & "<PerformSendReceiveWanted>" & m_PerformSendReceiveWanted & "</PerformSendReceiveWanted>" & vbNewLine
        retXML = retXML & vbTab & "<PerformSendReceiveEveryNMessages>" & m_PerformSendReceiveEveryNMessages & "</PerformSendReceiveEveryNMessages>" & vbNewLine
        retXML = retXML & vbTab & "<PerformSendReceiveEveryNMessagesDelay>" & m_PerformSendReceiveEveryNMessagesDelay & "</PerformSendReceiveEveryNMessagesDelay>" & vbNewLine
        retXML = retXML & vbTab & "<UseDataAddresses>" & m_UseDataAddresses & "</UseDataAddresses>" & vbNewLine
        retXML = retXML & vbTab & "<SendToIndividuallyDataPath>" & XMLEncode(m_SendToIndividuallyDataPath) & "</SendToIndividuallyDataPath>" & vbNewLine
        retXML = retXML & vbTab & "<SendToIndividuallyDataDateTime>" & m_SendToIndividuallyDataDateTime.ToString & "</SendToIndividuallyDataDateTime>" & vbNewLine
        retXML = retXML & vbTab & "<DataFilePath>" & XMLEncode(m_DataFilePath) & "</DataFilePath>" & vbNewLine
        retXML = retXML & vbTab & "<BCCWanted>" & m_BCCWanted & "</BCCWanted>" & vbNewLine
        retXML = retXML & vbTab & "<BCCRecipient>" & XMLEncode(m_BCCRecipient) & "</BCCRecipient>" & vbNewLine
        retXML = retXML & "</ScheduledEmail>" & vbNewLine

        Return retXML

ErrorHandler:
        Dim errorMessage As String

        errorMessage = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(errorMessage, MsgBoxResult.Ok, "RecurringEmailPro.CScheduledEmail.ToXML")

        Return Nothing

    End Function


    ''' <summary>
    ''' Performs the deferred send. The timer is stopped first so it does not fire again for the
    ''' same item. Body and HtmlBody are read inside their own Try, so a failure there is reported
    ''' but the send still proceeds. Both the success path and the outer Catch clear
    ''' m_WaitForSendEmail and drop m_SendEmailItem, so the waiting loop in SendEmail ends either
    ''' way.
    ''' </summary>
    Private Sub SendEmailTimer_TimerTick() Handles m_SendEmailTimer.TimerTick
        Dim lastLineNumber As Integer
        Dim bodyData As String
        Dim htmlData As String
        Dim ex As Exception

        Try
            lastLineNumber = 2

            m_SendEmailTimer.StopTimer()

            Try
                lastLineNumber = 4

                bodyData = m_SendEmailItem.Body

                lastLineNumber = 6

                htmlData = m_SendEmailItem.HtmlBody
            Catch ex
                YSUtil_MsgBox("Error occurred at line " & lastLineNumber & ".  Reason: " & ex.Message, MsgBoxResult.Ok, "RecurringEmailPro.SendEmailTimer")
            End Try

            lastLineNumber = 8

            ' The subject is logged before Send, because the item is released immediately after
            ' sending.
            WriteToLog("SendEmailTimer", "Mail Sent Subject: " & m_SendEmailItem.Subject)

            m_SendEmailItem.Send()
            System.Windows.Forms.Application.DoEvents()
            ' A short pause, with messages pumped, follows Send before the COM object is released.
            Thread.Sleep(50)
            YSUtil_DestroyComObject(m_SendEmailItem)

            m_WaitForSendEmail = False

            m_SendEmailItem = Nothing
        Catch ex
            m_SendEmailItem = Nothing
            m_WaitForSendEmail = False
            YSUtil_MsgBox("Error occurred at line " & lastLineNumber & ".  Reason: " & ex.Message, MsgBoxResult.Ok, "RecurringEmailPro.SendEmailTimer")
        End Try
    End Sub

    ''' <summary>
    ''' Starts, or restarts, the single send timer with Interval 1000. The timer is created only on
    ''' first use, so repeated sends share one instance and one event subscription. Returns False
    ''' after a message box if creating or starting it throws.
    ''' </summary>
    Public Function StartTimer() As Boolean
        On Error GoTo ErrorHandler
        Dim errorMessage As String

        'Make sure we don't have more than one timer
        If m_SendEmailTimer Is Nothing Then
            m_SendEmailTimer = New COutlookTimer
            m_SendEmailTimer.CallerSection = "RecurringEmailPro"
            m_SendEmailTimer.CallerFriendlyName = "Schedule Recurring Email Pro"
        End If

        m_SendEmailTimer.Interval = 1000
        m_SendEmailTimer.StartTimer()

        Return True
        Exit Function

ErrorHandler:
        errorMessage = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(errorMessage, , "RecurringEmailPro.StartTimer")
        Return False

    End Function


    ''' <summary>
    ''' Writes one recipient element per address entry to the layout file while a progress form is
    ''' shown. Duplicate addresses are skipped when the RemoveDuplicateEmailAddressesWanted setting
    ''' is 1, which is the default. In trial mode each entry first consumes one trial count, and a
    ''' CTrialException stops the loop while keeping what was already written. Returns True only
    ''' when the loop finishes; the Finally block always logs the count and closes the form.
    ''' </summary>
    Private Function LoadAddressesIntoXML(ByRef dataFilePath As String, ByRef myAddressEntries As CAddressEntries, ByRef activation As CActivation) As Boolean
        Dim errorMessage As String
        Dim errorValue As Boolean
        Dim iTemp As Integer
        Dim counter As Integer
        Dim addressEntry As CAddressEntry
        Dim entryXML As String
        Dim progressForm As frmEmaiAddressProgress = New frmEmaiAddressProgress
        Dim isTrialMode As Boolean
        ' Keys are compared exactly, so the same address in different case counts as two entries.
        ' The value records how often an address was seen, but only key presence decides skipping.
        Dim addressList As ConcurrentDictionary(Of String, Integer) = New ConcurrentDictionary(Of String, Integer)
        Dim isAlreadyInList As Boolean


        Try
            ' GetSetting returns text, and assigning it to an Integer converts it. A non-numeric
            ' value therefore raises an error, which is caught below.
            Dim REMOVE_DUPLICATES As Integer = GetSetting(YSUtil_GetAppTitle(), "RecurringEmailPro", "RemoveDuplicateEmailAddressesWanted", "1")

            counter = 0


            ' The bar runs from 0 to Count. It is moved only for entries that get written, to that
            ' entry's index.
            progressForm.ProgressBar1.Maximum = myAddressEntries.Count
            progressForm.ProgressBar1.Minimum = 0
            progressForm.ProgressBar1.Value = 0
            progressForm.Refresh()
            progressForm.Show()


            isTrialMode = activation.IsInTrialMode()
            For iTemp = 0 To myAddressEntries.Count - 1

                ' The trial count is taken before duplicate filtering, so skipped duplicates also
                ' use up trial sends.
                If isTrialMode Then
                    Try
                        activation.IncrementTrialCount("Schedule Recurring Email Pro", "RecurringEmailPro", 76)
                    Catch ex As CTrialException
                        Exit For
                    End Try
                End If

                addressEntry = myAddressEntries.Item(iTemp)

                'Check for Duplicate Address/Duplicates can occur when both the data file and the DL resolve on the To: Field occurs
                If REMOVE_DUPLICATES = 1 Then
                    ' Example: addresses a, b, a give a=1, then b=1; the second a is found, raised
                    ' to 2 and skipped. isAlreadyInList is set on each pass only while
                    ' deduplication is on; otherwise it keeps its initial False and every entry is
                    ' written.
                    Dim EmailAddress As String = addressEntry.Address
                    If Not addressList.ContainsKey(EmailAddress) Then
                        addressList.TryAdd(EmailAddress, 1) 'Add the Address into the list and set the value to 1
                        isAlreadyInList = False
                    Else
                        Dim Value As Integer = 0
                        addressList.TryGetValue(EmailAddress, Value)
                        addressList.TryUpdate(EmailAddress, Value + 1, Value) 'Update the key and value
                        WriteToLog("LoadRecipientsIntoXML", "Removing Duplicate Email Addresses")
                        isAlreadyInList = True
                    End If
                End If


                If isAlreadyInList = False Then
                    progressForm.lblProcessing.Text = CStr(iTemp) & " of " & CStr(myAddressEntries.Count)
                    progressForm.ProgressBar1.Value = iTemp
                    progressForm.Refresh()

                    entryXML = GetAddressEntryXML(addressEntry)

                    ' GetAddressEntryXML returns an empty string after its own error message, so a
                    ' failing entry is neither written nor counted.
                    If entryXML <> "" Then
                        counter = counter + 1
                        WriteToDataFile(dataFilePath, entryXML)
                    End If
                End If
                addressEntry = Nothing
            Next
            errorValue = True
        Catch ex As Exception
            errorMessage = "Error occurred.  Reason: " & Err.Description
            YSUtil_MsgBox(errorMessage, , "RecurringEmailPro.LoadAddressesIntoXML")
        Finally
            ' Runs on success, early exit and error alike, so the log always shows how many
            ' elements reached the file.
            WriteToLog("LoadAddressesIntoXML", "Loaded " & counter & " addresses into " & dataFilePath)

            If (Not progressForm Is Nothing) Then
                progressForm.Close()
                progressForm = Nothing
            End If
        End Try
        Return errorValue
    End Function

    ''' <summary>
    ''' Builds one recipient element. The entry's address fills both the address and the EXAddress
    ''' attributes, and each column becomes a substitute keyed 'Column ' plus its name. Example: a
    ''' column City with value Lyon gives keyword="Column City" and the body CDATA[Lyon]. On error
    ''' it shows the failing address and returns an empty string, which the caller treats as a skip.
    ''' </summary>
    Private Function GetAddressEntryXML(ByRef myAddressEntry As CAddressEntry) As String
        On Error GoTo ErrorHandler

        Dim retVal As String
        Dim substitutions As NameValueCollection
        Dim loopCounter As Integer
        Dim substitutionKey As String
        Dim substitutionValue As String
        Dim lastLineNumber As Integer

        lastLineNumber = 2

        retVal = "<recipient address=""" & XMLEncode(myAddressEntry.Address) & """ EXAddress=""" & XMLEncode(myAddressEntry.Address) & """>" & vbNewLine

        lastLineNumber = 4

        'Add information about the contact here
        substitutions = myAddressEntry.Columns

        ' NameValueCollection is read by position, so columns come out in insertion order. A key
        ' that holds several values returns them joined with commas.
        For loopCounter = 0 To substitutions.Count - 1
            substitutionKey = substitutions.GetKey(loopCounter)
            substitutionValue = substitutions.Item(loopCounter)
            retVal = retVal & "  <substitute keyword=""Column " & XMLEncode(substitutionKey) & """>CDATA[" & XMLEncode(substitutionValue) & "]</substitute>" & vbNewLine
        Next
        retVal = retVal & "</recipient>"
        Return retVal

ErrorHandler:
        YSUtil_MsgBox("Error occurred at line " & lastLineNumber & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "RecurringEmailPro.GetAddressEntryXML")
        If Not myAddressEntry Is Nothing Then
            YSUtil_MsgBox("The error occurred processing " & myAddressEntry.Address)
        End If

        Return ""
    End Function

    'WriteToDataFile
    '----------------------------------------------------------
    'Purpose:  This function writes a text string into the text
    '          file dataFile defined by dataFilePath
    '
    'Inputs:   dataFilePath - Path for dataFile to write to.
    '          dataFileMsg - Data to write to dataFile
    '
    '----------------------------------------------------------
    Private Function WriteToDataFile(ByRef dataFilePathName As String, ByRef dataFileMsg As String, Optional ByRef appendWanted As Boolean = True)
        ' Each call opens the file, writes one line followed by a newline, and closes it again.
        ' The return value is True on every path, so failures surface only as a message box.
        On Error GoTo ErrorHandler

        Dim safeReturnValue As Object = True

        ' The folder is created on demand, so the first write to a new layout path does not fail
        ' for lack of a directory.
        If Not My.Computer.FileSystem.FileExists(dataFilePathName) Then
            'If the file does not exist, then make sure that the folder it will go into does

            Dim dirComponent As String = Path.GetDirectoryName(dataFilePathName)

            If Not Directory.Exists(dirComponent) Then
                Directory.CreateDirectory(dirComponent)
            End If
        End If

        ' Passing appendWanted False deletes any existing file before writing, which makes that
        ' call the start of a new file.
        If Not appendWanted Then
            If My.Computer.FileSystem.FileExists(dataFilePathName) Then
                My.Computer.FileSystem.DeleteFile(dataFilePathName)
            End If
            'Logging the encoding currently written whenever starting a new file to ensure XML encoding string matches actual encoding.
            WriteToLog("WriteToDataFile", "Writing data file with encoding: " & Encoding.Default.EncodingName)
        End If


        ' Encoding.Unicode is UTF-16 little-endian, matching the declaration written first and the
        ' reader in WriteDataFileContents. StreamWriter writes the byte order mark only at the
        ' start of an empty file, so appended lines do not repeat it.
        Dim dataFileEncoding As Encoding = Encoding.Unicode
        Dim writer As StreamWriter = New StreamWriter(dataFilePathName, appendWanted, dataFileEncoding)
        writer.WriteLine(dataFileMsg)
        writer.Flush()
        writer.Close()
        writer = Nothing

        Return safeReturnValue
        Exit Function

ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description & "; dataFile Path: " & dataFilePathName, , "RecurringEmailPro.WriteTodataFile")
        Err.Clear()
        Return safeReturnValue
    End Function

    Private Function GetRecipientSMTPAddress(ByRef safeRecip As RDORecipient) As String
        On Error GoTo ErrorHandler
        Dim str As String = ""   ' construct to hold the values
        Dim safeAddressEntry As RDOAddressEntry = safeRecip.AddressEntry
        If Not safeAddressEntry Is Nothing Then
            If safeAddressEntry.Type = "EX" Then

                'For EX users (internal Exchange users) the recipient address is not an SMTP address,
                'so the SMTP value is taken from the address entry instead of the recipient.
                str = safeAddressEntry.SMTPAddress
            Else ' it's something else like an SMTP address
                str = safeRecip.Address
            End If
        Else
            str = safeRecip.Address
        End If


        'Extract the address from between angle brackets if present
        Dim NewStr As String
        Dim start, [end] As Integer
        Dim index As Integer
        ' InStr is used only to test for the bracket. The positions used for slicing come from the
        ' 0-based IndexOf.
        index = InStr(1, str, "<")
        If index > 0 Then
            NewStr = str
            start = NewStr.IndexOf("<") + 1
            [end] = NewStr.IndexOf(">") - 1
            str = NewStr.Substring(start, [end] - start + 1)
            WriteToLog("GetRecipientSMTPAddress", "Corrected address entry: " & str)
        End If
        safeAddressEntry = Nothing
        Return str
ErrorHandler:
        Dim errorMessage As String = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(errorMessage, MsgBoxResult.Ok, "RecurringEmailPro.GetRecipientSMTPAddress")
        Return Nothing


    End Function

    'Loops through the recipients, expanding distribution lists
    Private Function GetRecipientXML(ByVal myEntryId As String, ByRef dataFilePath As String) As String
        ' Opens the saved message through a Redemption session and writes XML to the layout for
        ' each recipient. A recipient whose address entry has Members gives one element per usable
        ' member; any other recipient gives one element if its SMTP address passes
        ' ValidSMTPAddress. Each recipient's XML is written right after it is built. The returned
        ' string holds only the last recipient's XML.
        On Error GoTo ErrorHandler

        Dim tempXML As String
        Dim tempRecipientDetails As CRecipientDetails
        Dim smtpAddress As String
        Dim couldLoadContactInformation As Boolean
        Dim safeAddressEntry As RDOAddressEntry
        Dim safeRDORecipient As RDORecipient
        Dim X As Integer
        Dim newSafeNameSpace As Outlook.NameSpace
        Dim newSafeRDOSession As RDOSession
        Dim safeSendEmailApp As Outlook.Application
        Dim useSmtpRecipientOnly As Boolean
        Dim lastLineNumber As Integer

        lastLineNumber = 2
        tempXML = ""
        Dim strAddress As String = ""
        useSmtpRecipientOnly = True

        'Check 1.  Does xml or delimited file have the recipients.  If so get the address list's
        newSafeNameSpace = m_engine.olApp.GetNamespace("MAPI")
        ' Assigning the namespace's MAPIOBJECT makes the Redemption session use the MAPI session
        ' Outlook is already logged on to, so no separate logon happens.
        newSafeRDOSession = CreateObject("SSOutlook.SSRDOSession")
        newSafeRDOSession.MAPIOBJECT = newSafeNameSpace.MAPIOBJECT
        newSafeNameSpace = Nothing
        safeSendEmailApp = Nothing

        ' GetMessageFromID needs the EntryID of a stored item, which is why
        ' SendEmailToIndividuallyRecipients saves the mail item before calling this.
        Dim mailMessage As RDOMail = newSafeRDOSession.GetMessageFromID(myEntryId)

        'See if we need to iterate thru the DL's
        For X = 1 To mailMessage.Recipients.Count
            safeRDORecipient = mailMessage.Recipients.Item(X)
            useSmtpRecipientOnly = True
            tempXML = ""

            'Determine if the recipient is a distribution list
            safeAddressEntry = safeRDORecipient.AddressEntry()

            If Not safeAddressEntry Is Nothing Then
                ' A non-Nothing Members collection is what marks a list here. Members are expanded
                ' one level only; a member that is itself a list is processed like a single
                ' address.
                If Not safeAddressEntry.Members Is Nothing Then
                    'It is a DL so go thru the DL and collect the members
                    lastLineNumber = 4
                    Dim iNum As Integer = 0
                    useSmtpRecipientOnly = False
                    WriteToLog("GetRecipientXML", "DL found called '" & safeAddressEntry.Name & "' with " & safeAddressEntry.Members.Count & " members")
                    tempXML = ""

                    'Fore each DL person get a set of info.
                    For iNum = 1 To safeAddressEntry.Members.Count
                        lastLineNumber = 6

                        Dim safeAddressEntryMember As RDOAddressEntry = safeAddressEntry.Members.Item(iNum)

                        lastLineNumber = 8
                        If Not safeAddressEntryMember Is Nothing Then
                            'Returns the SMTP Address of the Contact
                            smtpAddress = safeAddressEntryMember.SMTPAddress
                            If smtpAddress <> "" Then

                                WriteToLog("GetRecipientXML", "DL Member Number " & CStr(iNum) & ": " & safeAddressEntryMember.Name & "(Address: " & smtpAddress & ")")

                                ' Member addresses containing '<' are skipped rather than trimmed.
                                ' Only members whose details load successfully are written.
                                If smtpAddress.Contains("<") Then
                                    WriteToLog("GetRecipientXML", "Warning: Skipping bad address (" & smtpAddress & ")")
                                Else
                                    lastLineNumber = 10
                                    tempRecipientDetails = New CRecipientDetails
                                    couldLoadContactInformation = tempRecipientDetails.LoadDLMember(safeAddressEntryMember, newSafeRDOSession)


                                    If couldLoadContactInformation Then
                                        lastLineNumber = 12
                                        If smtpAddress <> "" Then

                                            'Add information about the contact here
                                            tempXML = tempXML & "<recipient address=""" & smtpAddress & """ EXAddress=""" & safeAddressEntryMember.Address & """>" & vbNewLine
                                            ' The four substitute keywords here are fixed: Job
                                            ' Title, First Name, Last Name and Company Name. Each
                                            ' value is XML-encoded inside CDATA[ ].
                                            tempXML = tempXML & "  <substitute keyword=""Job Title"">CDATA[" & XMLEncode(tempRecipientDetails.JobTitle) & "]</substitute>" & vbNewLine
                                            tempXML = tempXML & "  <substitute keyword=""First Name"">CDATA[" & XMLEncode(tempRecipientDetails.FirstName) & "]</substitute>" & vbNewLine
                                            tempXML = tempXML & "  <substitute keyword=""Last Name"">CDATA[" & XMLEncode(tempRecipientDetails.LastName) & "]</substitute>" & vbNewLine
                                            tempXML = tempXML & "  <substitute keyword=""Company Name"">CDATA[" & XMLEncode(tempRecipientDetails.CompanyName) & "]</substitute>" & vbNewLine
                                            tempXML = tempXML & "</recipient>" & vbNewLine
                                        End If
                                    End If
                                    tempRecipientDetails = Nothing
                                End If
                            Else
                                WriteToLog("GetRecipientXML", "Warning: Skipping null SMTPAddressEntry " & safeAddressEntryMember.Name)
                            End If

                        Else
                            WriteToLog("GetRecipientXML", "Warning: Skipping null AddressEntry " & iNum)
                        End If
                    Next


                    strAddress = tempXML
                End If

            End If

            If useSmtpRecipientOnly Then
                lastLineNumber = 14

                ' A single recipient goes through GetRecipientSMTPAddress, so an angle-bracketed
                ' address is reduced to its inner part before validation.
                smtpAddress = GetRecipientSMTPAddress(safeRDORecipient)      'Returns the SMTP Address of the Contact
                WriteToLog("GetRecipientXML", "Recipient: " & safeRDORecipient.Address)
                WriteToLog("GetRecipientXML", "Recipient SMTP: " & smtpAddress)
                If ValidSMTPAddress(smtpAddress) Then
                    lastLineNumber = 16
                    tempRecipientDetails = New CRecipientDetails
                    couldLoadContactInformation = tempRecipientDetails.Load(safeRDORecipient, newSafeRDOSession)
                    ' Resolve(False) resolves without showing any dialog, and it runs after the
                    ' contact details have been loaded.
                    safeRDORecipient.Resolve(False)

                    lastLineNumber = 18
                    If smtpAddress <> "" Then

                        'Add information about the contact here
                        tempXML = "<recipient address=""" & smtpAddress & """ EXAddress=""" & safeRDORecipient.Address & """>" & vbNewLine
                        tempXML = tempXML & "  <substitute keyword=""Job Title"">CDATA[" & XMLEncode(tempRecipientDetails.JobTitle) & "]</substitute>" & vbNewLine
                        tempXML = tempXML & "  <substitute keyword=""First Name"">CDATA[" & XMLEncode(tempRecipientDetails.FirstName) & "]</substitute>" & vbNewLine
                        tempXML = tempXML & "  <substitute keyword=""Last Name"">CDATA[" & XMLEncode(tempRecipientDetails.LastName) & "]</substitute>" & vbNewLine
                        tempXML = tempXML & "  <substitute keyword=""Company Name"">CDATA[" & XMLEncode(tempRecipientDetails.CompanyName) & "]</substitute>" & vbNewLine
                        tempXML = tempXML & "</recipient>"
                    End If
                    tempRecipientDetails = Nothing
                Else

                    WriteToLog("GetRecipientXML", "Warning: Recipient does not have a valid SMTP Address...skipping '" & smtpAddress & "'")
                End If

                strAddress = tempXML
            End If
            ' Written after every recipient, so a skipped recipient still adds an empty line to
            ' the file.
            WriteToDataFile(dataFilePath, tempXML)
        Next


        Return strAddress
        Exit Function

ErrorHandler:
        YSUtil_MsgBox("Error occurred at line " & lastLineNumber & ".  Reason: " & Err.Description, , "RecurringEmailPro.GetRecipientXML")
        If Not safeRDORecipient Is Nothing Then
            YSUtil_MsgBox("The error occurred while processing recipient: " & safeRDORecipient.Name, MsgBoxResult.Ok, "RecurringEmailPro.GetRecipientXML")
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Builds the same XML as GetRecipientXML for one recipient, but as bcc recipient elements
    ''' returned in a string rather than written to a file, and using the caller's RDO session. For
    ''' a list, all usable members are concatenated. For a single recipient, the ShowResolveUI
    ''' setting, default 1, decides whether Resolve is called with True or False.
    ''' </summary>
    Private Function GetRecipientBCCXML(ByRef recip As RDORecipient, ByRef myRDOSession As RDOSession) As String
        On Error GoTo ErrorHandler

        Dim retVal As String
        Dim tempXML As String
        Dim tempRecipientDetails As CRecipientDetails
        Dim smtpAddress As String
        Dim useNameAsRecipient As Integer
        Dim couldLoadContactInformation As Boolean
        Dim safeAddressEntry As RDOAddressEntry
        Dim safeAddressEntryMember As RDOAddressEntry
        Dim X As Integer
        Dim useSmtpRecipientOnly As Boolean
        Dim lastLineNumber As Integer

        lastLineNumber = 100
        retVal = ""
        Dim strAddress As String = ""
        useSmtpRecipientOnly = True

        safeAddressEntry = recip.AddressEntry()

        If Not safeAddressEntry Is Nothing Then
            If Not safeAddressEntry.Members Is Nothing Then
                'It is a DL so go thru the DL and collect the members
                lastLineNumber = 102
                useSmtpRecipientOnly = False
                WriteToLog("GetRecipientXML", "DL found called '" & safeAddressEntry.Name & "' with " & safeAddressEntry.Members.Count & " members")
                retVal = ""

                'Fore each DL person get a set of info.
                For X = 1 To safeAddressEntry.Members.Count
                    lastLineNumber = 104

                    safeAddressEntryMember = safeAddressEntry.Members.Item(X)

                    lastLineNumber = 106
                    If Not safeAddressEntryMember Is Nothing Then
                        'Returns the SMTP Address of the Contact
                        smtpAddress = safeAddressEntryMember.SMTPAddress

                        If smtpAddress <> "" Then

                            WriteToLog("GetRecipientXML", "DL Member Number " & CStr(X) & ": " & safeAddressEntryMember.Name & "(Address: " & smtpAddress & ")")

                            If smtpAddress.Contains("<") Then
                                WriteToLog("GetRecipientXML", "Warning: Skipping bad address (" & smtpAddress & ")")
                            Else

                                lastLineNumber = 110
                                tempRecipientDetails = New CRecipientDetails
                                couldLoadContactInformation = tempRecipientDetails.LoadDLMember(safeAddressEntryMember, myRDOSession)


                                If couldLoadContactInformation Then
                                    lastLineNumber = 112
                                    If smtpAddress <> "" Then

                                        'Add information about the contact here
                                        tempXML = "<bcc recipient address=""" & smtpAddress & """ EXAddress=""" & safeAddressEntryMember.Address & """>" & vbNewLine
                                        tempXML = tempXML & "  <substitute keyword=""Job Title"">CDATA[" & XMLEncode(tempRecipientDetails.JobTitle) & "]</substitute>" & vbNewLine
                                        tempXML = tempXML & "  <substitute keyword=""First Name"">CDATA[" & XMLEncode(tempRecipientDetails.FirstName) & "]</substitute>" & vbNewLine
                                        tempXML = tempXML & "  <substitute keyword=""Last Name"">CDATA[" & XMLEncode(tempRecipientDetails.LastName) & "]</substitute>" & vbNewLine
                                        tempXML = tempXML & "  <substitute keyword=""Company Name"">CDATA[" & XMLEncode(tempRecipientDetails.CompanyName) & "]</substitute>" & vbNewLine
                                        tempXML = tempXML & "</recipient>" & vbNewLine


                                        ' Members accumulate into retVal, so a list returns all of
                                        ' its usable members in order.
                                        retVal = retVal & tempXML
                                    End If
                                End If

                                tempRecipientDetails = Nothing
                            End If
                        Else
                            WriteToLog("GetRecipientXML", "Warning: Skipping null SMTPAddressEntry " & safeAddressEntryMember.Name)
                        End If

                    Else

                        WriteToLog("GetRecipientXML", "Warning: Skipping null AddressEntry " & X)
                    End If
                Next

                strAddress = retVal
            End If
        End If

        If useSmtpRecipientOnly Then
            lastLineNumber = 2

            smtpAddress = GetRecipientSMTPAddress(recip)      'Returns the SMTP Address of the Contact
            WriteToLog("GetRecipientXML", "Recipient: " & recip.Address)
            WriteToLog("GetRecipientXML", "Recipient SMTP: " & smtpAddress)

            If ValidSMTPAddress(smtpAddress) Then
                lastLineNumber = 4
                tempRecipientDetails = New CRecipientDetails
                couldLoadContactInformation = tempRecipientDetails.Load(recip, myRDOSession)

                lastLineNumber = 6
                ' Any non-zero ShowResolveUI value passes True to Resolve, which may show a
                ' resolution dialog; 0 passes False.
                useNameAsRecipient = GetSetting(YSUtil_GetAppTitle(), "RecurringEmailPro", "ShowResolveUI", "1")
                If useNameAsRecipient <> 0 Then
                    WriteToLog("GetRecipientXML", "Resolving this recipient")
                    recip.Resolve(True)
                Else
                    recip.Resolve(False)
                End If

                lastLineNumber = 8
                If smtpAddress <> "" Then

                    'Add information about the contact here
                    tempXML = "<bcc recipient address=""" & smtpAddress & """ EXAddress=""" & recip.Address & """>" & vbNewLine
                    tempXML = tempXML & "  <substitute keyword=""Job Title"">CDATA[" & XMLEncode(tempRecipientDetails.JobTitle) & "]</substitute>" & vbNewLine
                    tempXML = tempXML & "  <substitute keyword=""First Name"">CDATA[" & XMLEncode(tempRecipientDetails.FirstName) & "]</substitute>" & vbNewLine
                    tempXML = tempXML & "  <substitute keyword=""Last Name"">CDATA[" & XMLEncode(tempRecipientDetails.LastName) & "]</substitute>" & vbNewLine
                    tempXML = tempXML & "  <substitute keyword=""Company Name"">CDATA[" & XMLEncode(tempRecipientDetails.CompanyName) & "]</substitute>" & vbNewLine
                    tempXML = tempXML & "</recipient>"

                    retVal = retVal & tempXML
                End If

                tempRecipientDetails = Nothing
            Else
                WriteToLog("GetRecipientXML", "Warning: Recipient does not have a valid SMTP Address...skipping '" & smtpAddress & "'")

            End If

            strAddress = retVal
        End If


        Return strAddress

ErrorHandler:
        YSUtil_MsgBox("Error occurred at line " & lastLineNumber & ".  Reason: " & Err.Description, , "RecurringEmailPro.GetRecipientXML")
        If Not recip Is Nothing Then
            YSUtil_MsgBox("The error occurred while processing recipient: " & recip.Name, MsgBoxResult.Ok, "RecurringEmailPro.GetRecipientXML")
        End If

        Return ""
    End Function


    ''' <summary>
    ''' Empty text, or text containing any of ' ? ! # $ % ^ &amp; * |, fails. Otherwise the text
    ''' passes only if it contains both '@' and '.'. Example: a.b@c passes, because the dot may
    ''' appear anywhere, while x@y fails. The nested checks run in that fixed order, and the first
    ''' forbidden character found gives False.
    ''' </summary>
    Private Function ValidSMTPAddress(ByVal smtpAddress As String) As Boolean
        On Error GoTo ErrorHandler

        Dim retVal As Boolean
        retVal = True

        If smtpAddress = "" Then
            retVal = False
        Else
            If smtpAddress.Contains("'") Then
                retVal = False
            Else

                If smtpAddress.Contains("?") Then
                    retVal = False
                Else
                    If smtpAddress.Contains("!") Then
                        retVal = False

                    Else
                        If smtpAddress.Contains("#") Then
                            retVal = False

                        Else
                            If smtpAddress.Contains("$") Then
                                retVal = False

                            Else

                                If smtpAddress.Contains("%") Then
                                    retVal = False

                                Else
                                    If smtpAddress.Contains("^") Then
                                        retVal = False

                                    Else

                                        If smtpAddress.Contains("&") Then
                                            retVal = False

                                        Else
                                            If smtpAddress.Contains("*") Then
                                                retVal = False

                                            Else
                                                If smtpAddress.Contains("|") Then
                                                    retVal = False

                                                Else

                                                    retVal = False
                                                    If smtpAddress.Contains("@") And smtpAddress.Contains(".") Then
                                                        'Address is valid
                                                        retVal = True
                                                    End If

                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

            End If
        End If

        Return retVal

ErrorHandler:
        Dim errorMessage As String = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(errorMessage, MsgBoxResult.Ok, "RecurringEmailPro.ValidateSMTPAddress")
        errorMessage = "SMTP Address: " & smtpAddress
        YSUtil_MsgBox(errorMessage, MsgBoxResult.Ok, "RecurringEmailPro.ValidateSMTPAddress")
        Return False
    End Function

    ''' <summary>
    ''' Previews the campaign's first message and returns the user's Yes or No. It creates a fresh
    ''' item from templatePathName, removes all its recipients, and adds the first non-empty address
    ''' found among the layout's Recipients children. It then adds the BCC list, displays the item
    ''' and asks whether to send this and the rest. The preview is closed with olDiscard through the
    ''' active inspector. Returns False on No, when no address is found, or after any error.
    ''' </summary>
    Private Function ShowFirstMessage(ByVal dataFile As String, ByVal templatePathName As String, ByVal BCCAddress As String) As Boolean
        On Error GoTo ErrorHandler
        Dim fileXML As System.Xml.XmlDocument
        Dim nodeList As System.Xml.XmlNodeList
        Dim node As System.Xml.XmlNode
        Dim nodeListNodes As System.Xml.XmlNodeList
        Dim recipientNode As System.Xml.XmlNode
        Dim myMessageFormat As CEditorFormat
        Dim messageFormat As String
        Dim columnNameList As System.Xml.XmlNodeList
        Dim mailItemRecipients As Outlook.Recipients
        Dim newRecipient As Microsoft.Office.Interop.Outlook.Recipient = Nothing
        Dim iCount As Integer
        Dim smtpAddress As String
        Dim checkEXAddress As String
        Dim substituteEXAddress As Boolean
        Dim firstName As String
        Dim lastName As String
        Dim dialogResonse As MsgBoxResult
        Dim X As Integer
        Dim KeepChecking As Boolean
        Dim lastLineNumber As Integer
        Dim newInspector As Outlook.Inspector


        lastLineNumber = 2

        WriteToLog("ShowFirstMessage", "Entering ShowFirstMessage")

        ' ShowFirstMessage is the function-name return variable. It starts False and becomes True
        ' only on Yes.
        ShowFirstMessage = False
        newRecipient = Nothing

        lastLineNumber = 4

        Dim safeApplication As Outlook.Application = m_engine.olApp
        Dim mailMessage As Outlook.MailItem = safeApplication.CreateItemFromTemplate(templatePathName)

        lastLineNumber = 6
        WriteToLog("ShowFirstMessage", "Setting subject to: " & mailMessage.Subject)

        WriteToLog("ShowFirstMessage", "Saving Recipients")

        'Need to have the recipient added to the "To" attribute.
        '--------------------------------------------------------------------------------

        lastLineNumber = 5

        If mailMessage.Recipients.Count > 0 Then

            lastLineNumber = 502
            lastLineNumber = 504

            mailItemRecipients = mailMessage.Recipients

            lastLineNumber = 506
            lastLineNumber = 508

            WriteToLog("ShowFirstMessage", "Total Recipients: " & mailItemRecipients.Count)

            ' Recipients are removed from the highest index down, because removing item i shifts
            ' the later ones down by one; counting upward would skip every other recipient.
            For iCount = mailItemRecipients.Count To 1 Step -1
                lastLineNumber = 512
                WriteToLog("ShowFirstMessage", "Removing recipient: " & iCount)
                mailItemRecipients.Remove(iCount)
            Next

        End If

        lastLineNumber = 6

        WriteToLog("ShowFirstMessage", "Determining Format")

        myMessageFormat = New CEditorFormat
        messageFormat = myMessageFormat.GetEditorFormat(mailMessage)
        myMessageFormat = Nothing

        '--------------------------------------------------------------------------------

        lastLineNumber = 8

        ' XmlDocument.Load detects the UTF-16 byte order mark WriteToDataFile wrote. A badly
        ' formed layout raises an error that ends in ErrorHandler with a False result.
        fileXML = New System.Xml.XmlDocument
        'NOTE: If the XML is not properly formatted, the below line will error!
        fileXML.Load(dataFile)

        Dim ret As Boolean = True
        If ret Then
            nodeList = fileXML.GetElementsByTagName("Campaign")

            If Not nodeList Is Nothing Then
                If nodeList.Count <> 0 Then

                    'Get the first recipient
                    nodeListNodes = fileXML.SelectNodes("/Campaign/Recipients")
                    ' Only the first Recipients element is used, and its first child is the first
                    ' candidate recipient.
                    recipientNode = nodeListNodes.Item(0)

                    WriteToLog("ShowFirstMessage", "RecipientNode Name: " & recipientNode.Name)

                    node = recipientNode.FirstChild
                    lastLineNumber = 34
                    ' Resume Next lets a missing child or address attribute leave smtpAddress
                    ' unset, which compares equal to an empty string, so the scan below takes
                    ' over.
                    On Error Resume Next
                    smtpAddress = node.Attributes.GetNamedItem("address").InnerText
                    Err.Clear()
                    On Error GoTo ErrorHandler

                    lastLineNumber = 36
                    If smtpAddress = "" Then
                        'In this case go thru and try and get an address that's not empty
                        X = 0
                        ' Example: with three children and an empty address on child 0, the loop
                        ' tries index 1, then index 2, stopping at the first non-empty address or
                        ' when X reaches the child count. Addresses are trimmed in this scan but
                        ' not for child 0.
                        KeepChecking = True
                        Do While KeepChecking
                            lastLineNumber = 37
                            recipientNode = Nothing

                            X = X + 1

                            lastLineNumber = 38
                            recipientNode = nodeListNodes.Item(0).ChildNodes.Item(X)

                            lastLineNumber = 39

                            If Not recipientNode Is Nothing Then
                                smtpAddress = Trim(recipientNode.Attributes.GetNamedItem("address").InnerText)
                            End If

                            If X >= nodeListNodes.Item(0).ChildNodes.Count Then
                                KeepChecking = False
                            End If

                            If smtpAddress <> "" Then
                                KeepChecking = False
                            End If
                        Loop
                    End If

                    If smtpAddress = "" Then
                        WriteToLog("DisplayFirstMessage", "No valid email addresses specified for displaying first")
                        MsgBox("No valid email addresses were found.", MsgBoxStyle.OkOnly, "Schedule Recurring Email Pro")
                    Else
                        lastLineNumber = 360

                        substituteEXAddress = False
                        checkEXAddress = Trim(node.Attributes.GetNamedItem("EXAddress").InnerText)
                        'If we have an EXAddress specified in the data file, and if does not match the normal SMTP address,
                        'Then we should substitute the EX Address.  We can verify the EX Address resolves in an exchange environment.

                        If checkEXAddress <> "" Then
                            ' The EX address counts as different only when it is present and
                            ' unequal to the SMTP address. Both branches add smtpAddress as the
                            ' recipient; the EX branch also reads the first two child values, with
                            ' CDATA[ and ] stripped, for the log.
                            If checkEXAddress <> smtpAddress Then
                                substituteEXAddress = True
                            End If
                        End If

                        If substituteEXAddress = True Then
                            WriteToLog("DisplayFirstMessage", "Adding EX email address: " & checkEXAddress & " as a single recipient")
                            lastLineNumber = 361
                            columnNameList = recipientNode.ChildNodes
                            lastLineNumber = 362
                            firstName = Trim(columnNameList.Item(0).InnerText)
                            firstName = Replace(firstName, "CDATA[", "")
                            firstName = Replace(firstName, "]", "")

                            lastLineNumber = 363
                            lastName = Trim(columnNameList.Item(1).InnerText)
                            lastName = Replace(lastName, "CDATA[", "")
                            lastName = Replace(lastName, "]", "")
                            lastLineNumber = 365
                            If newRecipient Is Nothing Then
                                WriteToLog("DisplayFirstMessage", "Adding name: " & firstName & " " & lastName & " (" & smtpAddress & ") as a single recipient")
                                newRecipient = mailMessage.Recipients.Add(smtpAddress)
                            End If


                        Else

                            If newRecipient Is Nothing Then


                                WriteToLog("DisplayFirstMessage", "Adding SMTP email address: " & smtpAddress & " as a single recipient")
                                lastLineNumber = 370
                                ' On failure the error is reported, a recipient already added at
                                ' index 1 is removed, and the Add is tried once more. A second
                                ' failure is reported and the preview continues regardless.
                                On Error Resume Next
                                Err.Clear()
                                newRecipient = mailMessage.Recipients.Add(smtpAddress)
                                If Err.Number <> 0 Then
                                    'Plan b - Let Outlook fix the address
                                    YSUtil_MsgBox("Error occurred adding SMTP email address: " & smtpAddress & " as a single recipient: " & Err.Description, , "RecurringEmailPro.DisplayFirstMessage")
                                    YSUtil_MsgBox("Continuing...", , "RecurringEmailPro.DisplayFirstMessage")
                                    If Not newRecipient Is Nothing Then
                                        mailMessage.Recipients.Remove(1)
                                        newRecipient = Nothing
                                    End If
                                    Err.Clear()
                                    newRecipient = mailMessage.Recipients.Add(smtpAddress)
                                    If Err.Number <> 0 Then
                                        YSUtil_MsgBox("Error occurred (2nd time) adding SMTP email address: " & smtpAddress & " as a single recipient: " & Err.Description, , "RecurringEmailPro.DisplayFirstMessage")
                                        YSUtil_MsgBox("Continuing...", , "RecurringEmailPro.DisplayFirstMessage")
                                    End If

                                End If


                            End If

                        End If

                        'BCC the requested addresses on this message
                        If BCCAddress.Length <> 0 Then
                            ' BCCIt adds each semicolon-separated entry to the preview as a BCC
                            ' recipient.
                            BCCIt(mailMessage, BCCAddress)
                        End If

                        mailMessage.Display()
                        System.Windows.Forms.Application.DoEvents()

                        ' MsgBoxSetForeground brings the question in front of the displayed
                        ' message, so the user can see both.
                        dialogResonse = MsgBox("The first message (with any optional substitutions) is being displayed." & vbNewLine & vbNewLine & "Would you like to send this and the rest of the messages?", MsgBoxStyle.YesNo Or MsgBoxStyle.MsgBoxSetForeground, "Start Sending?")

                        If dialogResonse = MsgBoxResult.Yes Then
                            ShowFirstMessage = True
                            WriteToLog("ShowFirstMessage", "User shown first email and selected to begin campaign")
                        Else
                            ShowFirstMessage = False
                            WriteToLog("ShowFirstMessage", "User shown first email and selected to cancel")
                        End If

                        'Close email
                        newInspector = m_engine.olApp.ActiveInspector
                        ' The preview is closed through ActiveInspector, so this relies on the
                        ' displayed message still being the active inspector when the user
                        ' answers.
                        newInspector.Close(Outlook.OlInspectorClose.olDiscard)
                        newInspector = Nothing

                    End If
                    recipientNode = Nothing
                    nodeListNodes = Nothing
                    node = Nothing
                End If
            End If
            nodeList = Nothing

        Else
            YSUtil_MsgBox("Error occurred.  Failed to load xml file at " & dataFile, , "RecurringEmailPro.ShowFirstMessage")
        End If

        mailItemRecipients = Nothing


        newRecipient = Nothing


        mailMessage = Nothing

        fileXML = Nothing

        Return ShowFirstMessage
        Exit Function

ErrorHandler:
        YSUtil_MsgBox("Error occurred at line " & lastLineNumber & ".  Reason: " & Err.Description, , "RecurringEmailPro.ShowFirstMessage")
        Return ShowFirstMessage
    End Function

    ''' <summary>
    ''' Reads the whole layout back with the same UTF-16 encoding it was written with and logs it as
    ''' one entry. Returns True on every path; a read failure only shows a message box.
    ''' </summary>
    Private Function WriteDataFileContents(dataFilePath As String) As Boolean
        On Error GoTo ErrorHandler
        Dim retVal As Boolean = True
        Dim myEncoding As System.Text.Encoding = System.Text.Encoding.Unicode

        Dim oReader As StreamReader = New StreamReader(dataFilePath, myEncoding)
        Dim fileContents As String = oReader.ReadToEnd()
        WriteToLog("WriteDataFileContents", fileContents)
        oReader.Close()
        oReader = Nothing

        Return retVal
        Exit Function
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description & "; dataFile Path: " & dataFilePath, , "RecurringEmailPro.WriteDataFileContents")
        Err.Clear()
        Return retVal
    End Function


    ''' <summary>
    ''' With sendWanted True, it records SendState as Sending and RecipientIndex as 0 in the
    ''' registry. It then either shows a plain message when RunItManually is non-zero, or opens
    ''' frmBackgroundProgress and returns without waiting, since Show is modeless. Both callers in
    ''' this class pass True.
    ''' </summary>
    Private Sub BackgroundProgress_Start(ByVal sendWanted As Boolean)
        Try
            Dim trialDone As Boolean = False
            If sendWanted Then

                WriteToLog("BackgroundProgress_Start", "Kicking off Send...")

                ' Both registry values are written before the form is shown, so they are already
                ' in place when it opens.
                SaveSetting(YSUtil_GetAppTitle(), "RecurringEmailPro", "SendState", "Sending")

                SaveSetting(YSUtil_GetAppTitle(), "RecurringEmailPro", "RecipientIndex", "0")

                'Get the runItManually value from the registry
                Dim localRun As Integer = GetSetting(YSUtil_GetAppTitle(), "RecurringEmailPro", "RunItManually", "0")

                If localRun <> 0 Then
                    MsgBox("Run it manually", MsgBoxStyle.OkOnly, "Schedule Recurring Email Pro")
                Else
                    Dim bkgProgress As frmBackgroundProgress = New frmBackgroundProgress
                    bkgProgress.Show()
                    trialDone = True
                    bkgProgress = Nothing
                End If
            Else
                WriteToLog("BackgroundProgress_Start", "User declined start campaign after viewing first one")

            End If

        Catch
            Dim errorMessage As String = "Error occurred.  Reason: " & Err.Description
            YSUtil_MsgBox(errorMessage, MsgBoxResult.Ok, "RecurringEmailPro.BackgroundProgress_Start")
        End Try

    End Sub

    ''' <summary>
    ''' Adds each entry of a semicolon-separated list as a BCC recipient and resolves it, logging
    ''' failures but keeping the recipient. Example: 'one;two;' loses its trailing semicolon,
    ''' leaving 7 characters. The ';' at position 4 gives Mid(1, 3) = one, X moves to 5, no further
    ''' ';' is found, and the last entry is Mid(5, 7 - 5 + 1) = two. The item is saved only when the
    ''' last entry resolves.
    ''' </summary>
    Private Function BCCIt(ByVal olMailItem As Object, ByVal BCCAddress As String) As Boolean
        On Error GoTo ErrorHandler

        Dim errorMessage As String

        Dim returnValue As Boolean = False

        Dim lastLineNumber As Integer
        lastLineNumber = 2


        Dim recipientAddress As String
        Dim NewRecipients As Object
        Dim NewRecipient As Object
        Dim X As Integer

        recipientAddress = BCCAddress

        WriteToLog("BCCIt", "Getting ready to BCC to " & recipientAddress)

        lastLineNumber = 4
        If recipientAddress <> "" Then

            lastLineNumber = 6
            NewRecipients = olMailItem.Recipients

            If Right(recipientAddress, 1) = ";" Then
                'Remove the trailing semicolon at the end
                recipientAddress = Left(recipientAddress, Len(recipientAddress) - 1)
            End If

            Dim checkName As String
            X = 1
            Dim InfoPosition As Integer
            InfoPosition = InStr(X, recipientAddress, ";")

            Do While InfoPosition <> 0
                lastLineNumber = 8
                checkName = Mid$(recipientAddress, X, InfoPosition - X)
                X = InfoPosition + 1
                ' NewRecipients is late bound, so Add, Type and Resolve are resolved at run time
                ' on whatever Recipients object the item supplied.
                NewRecipient = NewRecipients.Add(checkName)

                lastLineNumber = 10
                NewRecipient.Type = Outlook.OlMailRecipientType.olBCC
                lastLineNumber = 12
                returnValue = NewRecipient.Resolve       'gets set to true if the recipient is resolved successfully
                If returnValue Then
                    WriteToLog("BCCIt", "Successfully added " & checkName & " as a recipient")
                Else
                    WriteToLog("BCCIt", "Failed to resolve address '" & checkName & "'...sending message anyway")
                End If

                lastLineNumber = 14
                InfoPosition = InStr(X, recipientAddress, ";")
            Loop

            'Deal with the very last one
            If X = 1 Then
                ' X still being 1 means no semicolon was found, so the whole string is the only
                ' entry.
                checkName = recipientAddress
            Else
                checkName = Mid$(recipientAddress, X, Len(recipientAddress) - X + 1)
            End If

            NewRecipient = NewRecipients.Add(checkName)

            If NewRecipient Is Nothing Then
                WriteToLog("BCCIt", "Error occurred.  Failed to create recipient with address '" & checkName & "'")
            Else
                lastLineNumber = 16
                NewRecipient.Type = Outlook.OlMailRecipientType.olBCC
                lastLineNumber = 18
                returnValue = NewRecipient.Resolve
                If returnValue Then
                    WriteToLog("BCCIt", "Successfully added " & checkName & " as a recipient")
                    olMailItem.Save()
                Else
                    WriteToLog("BCCIt", "Failed to resolve address '" & checkName & "'...sending message anyway")
                End If

                ' After the last entry, returnValue is True whenever a recipient object was
                ' created, whatever Resolve returned; earlier entries affect only the log.
                returnValue = True
            End If

            lastLineNumber = 24

            NewRecipient = Nothing
            NewRecipients = Nothing
        End If

        Return returnValue
        Exit Function

ErrorHandler:
        errorMessage = "Error BCC'ing email of type " & TypeName(olMailItem) & ": " & Err.Description & "; LastLineNumber: " & lastLineNumber
        YSUtil_MsgBox(errorMessage, , "RecurringEmailPro.CCIt")
        Err.Clear()
        Return returnValue
    End Function

    'Expand all group in the To Field
    Private Function ExpandAllContactGroupsInToField(ByVal olItem As Object) As Boolean
        ' Replaces each group in the To line with its members. A first pass flags whether any To
        ' recipient has a non-zero DisplayType. If one does, each later pass expands the
        ' highest-indexed To recipient that has Members: every member is added, by address when
        ' its DisplayType is 0 and otherwise by name, then the group is deleted and everything
        ' resolved. The passes repeat until one finds no group. Returns False without changing the
        ' item when an address entry cannot be read in the first pass.
        Dim myItemRecipients As Outlook.Recipients = Nothing
        Dim X As Integer
        Dim counter As Integer
        Dim doAgain As Boolean
        Dim lastLineNumber As Integer
        Dim success As Boolean = True

        Try
            lastLineNumber = 2
            Dim IsDistribitionList As Boolean = False

            myItemRecipients = olItem.Recipients

            For X = myItemRecipients.Count To 1 Step -1
                'Check to see if we have a distribitionlist

                If myItemRecipients.Item(X).Type = Outlook.OlMailRecipientType.olTo Then

                    Try
                        If Not myItemRecipients.Item(X).AddressEntry Is Nothing Then
                            ' DisplayType is tested as a Boolean, so any non-zero value counts
                            ' here, not only a distribution list type.
                            If myItemRecipients.Item(X).AddressEntry.DisplayType Then
                                IsDistribitionList = True
                            End If
                        End If
                    Catch ex As Exception
                        'If we have an address that is not displayed in the address book this error will be thrown
                        Return False
                    End Try

                End If

            Next

            If IsDistribitionList Then
                lastLineNumber = 4
                doAgain = True
            End If

            Do While doAgain
                myItemRecipients = olItem.Recipients
                doAgain = False

                lastLineNumber = 6

                success = False
                ' Only one group is expanded per pass, because deleting it shifts the indices. The
                ' Exit For and the outer loop then rescan the fresh collection from the end.
                For X = myItemRecipients.Count To 1 Step -1

                    If myItemRecipients.Item(X).Type = Outlook.OlMailRecipientType.olTo Then
                        lastLineNumber = 8
                        If myItemRecipients.Item(X).AddressEntry.DisplayType Then
                            lastLineNumber = 10

                            If Not myItemRecipients.Item(X).AddressEntry.Members Is Nothing Then
                                lastLineNumber = 11
                                For counter = 1 To myItemRecipients.Item(X).AddressEntry.Members.Count
                                    If myItemRecipients.Item(X).AddressEntry.Members.Item(counter).DisplayType = 0 Then
                                        'This is a single email address type
                                        lastLineNumber = 12
                                        olItem.Recipients.Add(myItemRecipients.Item(X).AddressEntry.Members.Item(counter).Address)
                                        WriteToLog("ExpandAllContactGroupsInToField", "Email Address " & myItemRecipients.Item(X).AddressEntry.Members.Item(counter).Name)
                                    Else
                                        lastLineNumber = 14
                                        'This is a contact name so add it and Outlook will take care of typing in the email address
                                        olItem.Recipients.Add(myItemRecipients.Item(X).AddressEntry.Members.Item(counter).Name)
                                        WriteToLog("ExpandAllContactGroupsInToField", "Found Contact Group " & myItemRecipients.Item(X).AddressEntry.Members.Item(counter).Name)
                                    End If

                                Next
                                doAgain = True

                                lastLineNumber = 16
                                WriteToLog("ExpandAllContactGroupsInToField", "Email Contact Group Deleted " & myItemRecipients.Item(X).Name)
                                myItemRecipients.Item(X).Delete()
                                Exit For
                            End If

                        End If
                    End If
                Next

                lastLineNumber = 18
                ' Resolving after each expansion turns the names and addresses just added into
                ' resolved recipients before the next scan.
                myItemRecipients.ResolveAll()


            Loop
            Return True

        Catch ex As Exception
            YSUtil_MsgBox("Error occurred at line " & lastLineNumber & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "RecurringEmailPro.ExpandAllContactGroupsInToField")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Collects the column names referenced by [Substitute: ...] tags in the message text. The
    ''' pattern ignores case and matches lazily up to the first ']'. The name is the text after
    ''' 'Column ' (or after 'Substitute: ' when Column is absent), up to the first comma. Example:
    ''' '[Substitute: Column City, none]' becomes 'City, none]', the comma is at InStr position 5,
    ''' and Substring(0, 4) gives City. A tag without a comma makes Substring throw, so the function
    ''' returns Nothing after a message box.
    ''' </summary>
    Private Function FetchListOfSubstitutionsColumns(ByVal emailBody As String) As Collection(Of String)
        On Error GoTo ErrorHandler
        Dim lstSubstitutions As Collection(Of String) = New Collection(Of String)
        Dim expectedText As String = "\[Substitute:.*?\]"
        Dim regularExpression As Regex = New Regex(expectedText, RegexOptions.IgnoreCase)
        Dim myMatch As Match = regularExpression.Match(emailBody)
        Dim substitute As String
        Dim x As Integer
        Dim column As String

        While (myMatch.Success)
            substitute = myMatch.Value
            ' Contains and Replace are case-sensitive, unlike the match, so a prefix is stripped
            ' only when it is written exactly as 'Substitute: ' or 'Substitute: Column '.
            If substitute.Contains("Column") Then
                substitute = substitute.Replace("[Substitute: Column ", "")
                x = InStr(substitute, ",")
                column = substitute.Substring(0, x - 1)
                WriteToLog("FetchListOfSubstitutionColumns", "Column " & column & " wanted")
                lstSubstitutions.Add(column)
            Else
                substitute = substitute.Replace("[Substitute: ", "")
                x = InStr(substitute, ",")
                column = substitute.Substring(0, x - 1)
                WriteToLog("FetchListOfSubstitutionColumns", "Column " & column & " wanted")
                lstSubstitutions.Add(column)
            End If
            myMatch = myMatch.NextMatch
        End While

        'This next code strips out duplicate entries from the substitution list
        Dim uniqueItems As New HashSet(Of String)
        ' Duplicates are removed by passing the names through a HashSet, which does not promise to
        ' keep the order the tags appeared in, so the returned column order should not be relied
        ' on.
        For x = 0 To lstSubstitutions.Count - 1
            uniqueItems.Add(lstSubstitutions.Item(x))
        Next
        lstSubstitutions = Nothing
        lstSubstitutions = New Collection(Of String)
        Dim item As String
        For Each item In uniqueItems
            lstSubstitutions.Add(item)
            WriteToLog("FetchListOfSubstitutionColumns", "Unique column " & item & " wanted")
        Next

        Return lstSubstitutions
        Exit Function

ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "RecurringEmailPro.FetchListOfSubstitutionColumns")
        Return Nothing
    End Function

End Class
End Namespace
