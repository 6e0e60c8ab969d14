' Sends one scheduled email again on a timer after an earlier send fails, and stores the outcome
' in the saved list of scheduled emails. The caller sets olApp and ScheduledEmail first, then
' calls SetTimer, which starts a COutlookTimer. Each tick makes one send attempt through the
' shared email object. Success, or failure with no retries left, saves the result, clears the
' email and stops the timer; otherwise the timer keeps running for another try.
Imports ElnetoTimers.COutlookTimer
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports ElnetoShared.CYSUtil
Imports Microsoft.VisualBasic.MsgBoxResult

Namespace RecurringEmailProShared
Public Class CRetryEmail

    ''' <summary>
    ''' Retry interval used when no RetryWaitTime setting has been saved; it is passed unchanged to
    ''' the timer's Interval.
    ''' </summary>
    Private Const m_retryWaitTimeDefault As Integer = 120000
    Private m_olApp As Outlook.Application
    Private m_scheduledEmail As CScheduledEmail
    ''' <summary>
    ''' Declared WithEvents so its TimerTick event runs m_retryTimer_Tick; each SetTimer call
    ''' replaces it with a new timer.
    ''' </summary>
    Private WithEvents m_retryTimer As ElnetoTimers.COutlookTimer

    Property olApp() As Outlook.Application
        Get
            Return m_olApp
        End Get
        Set(ByVal Value As Outlook.Application)
            m_olApp = Value
        End Set
    End Property

    ''' <summary>
    ''' Set this together with olApp before calling SetTimer, or SetTimer stops the timer at once
    ''' and returns False.
    ''' </summary>
    WriteOnly Property ScheduledEmail As CScheduledEmail
        Set(value As CScheduledEmail)
            ' A second assignment only shows a message box; the new email still replaces the old
            ' one.
            If m_scheduledEmail IsNot Nothing Then
                Call YSUtil_MsgBox("Error occurred: Overwriting a previously scheduled email " &
                    m_scheduledEmail.Name & " with a new one: " & value.Name,
                    MsgBoxResult.Ok, "RecurringEmailPro.SetScheduledEmail")
            End If
            m_scheduledEmail = value
        End Set
    End Property

    Public Function SetTimer() As Boolean
        ' Any runtime error jumps to the handler, which shows a message and leaves the function
        ' returning its default value, False.
        On Error GoTo Error_Handler

        Dim lngRetryWaitTime As Integer
        Dim blnTimerOpen As Boolean = False
        ' The setting is read from the app title's "RecurringEmailPro" section; a stored value
        ' that is not numeric makes CInt raise, which goes to Error_Handler.
        lngRetryWaitTime = CInt(GetSetting(YSUtil_GetAppTitle, "RecurringEmailPro", "RetryWaitTime",
                                         CStr(m_retryWaitTimeDefault)))

        m_retryTimer = New COutlookTimer
        With m_retryTimer
            .CallerSection = "RecurringEmailPro"
            .CallerFriendlyName = "Schedule Recurring Email Pro"
            .Interval = lngRetryWaitTime
            .StartTimer()
        End With

        ' The timer is already running at this point. Without both an email and an Outlook
        ' application it is stopped again and False is returned.
        If m_scheduledEmail Is Nothing Then
            blnTimerOpen = False
        Else
            blnTimerOpen = True
        End If

        ' Or evaluates both sides; for example, with an email set but olApp Nothing, the timer is
        ' stopped and False is returned.
        If m_olApp Is Nothing Or Not blnTimerOpen Then
            m_retryTimer.StopTimer()
            Return False
        Else
            Return blnTimerOpen
        End If

Error_Handler:
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description,
            MsgBoxResult.Ok, "RecurringEmailPro.SetTimer")
        Exit Function

    End Function

    Private Sub m_retryTimer_Tick() Handles m_retryTimer.TimerTick
        On Error GoTo Error_Handler

        Dim blnSendResult As Boolean
        ' Each tick makes one attempt, either sending separately to each recipient from the
        ' template path or sending the email once.
        If m_scheduledEmail.SendToIndividuallyRecipients Then
            blnSendResult = m_scheduledEmail.SendEmailToIndividuallyRecipients(olApp, m_scheduledEmail.TemplateFilePath)
        Else
            blnSendResult = m_scheduledEmail.SendEmail(olApp)
        End If
        If Not blnSendResult Then
            ' With retries above zero the timer is left running, so the next tick tries again;
            ' this method does not change the count itself.
            If m_scheduledEmail.Retries > 0 Then
                Call GlobalShared.WriteToLog("RetryTimer.Tick", "Try " & CStr(m_scheduledEmail.Retries) & " failed to send, queueing again")
            Else

                Call GlobalShared.WriteToLog("RetryTimer.Tick", "Try " & CStr(m_scheduledEmail.Retries) & " failed to send, giving up")
                'Cancel survives multiple saves
                m_scheduledEmail.CancelledLastSend = True
                Call SaveScheduledEmails(m_scheduledEmail)
                m_scheduledEmail = Nothing
                m_retryTimer.StopTimer()
            End If
        Else
            ' On success only its send date and cancel flag are stored, and the email is cleared
            ' as on giving up.
            Call SaveScheduledEmails(m_scheduledEmail)
            m_scheduledEmail = Nothing
            m_retryTimer.StopTimer()
        End If
        Exit Sub

Error_Handler:
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok,
            "RecurringEmailPro.RetryTimer.Tick")
        Exit Sub
    End Sub

    ''' <summary>
    ''' Reloads the whole saved list rather than using in-memory copies, copies only LastSentDate
    ''' and CancelledLastSend onto every entry with the same ID, and writes the whole list back. If
    ''' no ID matches, the list is saved unchanged.
    ''' </summary>
    Private Sub SaveScheduledEmails(ByVal scheduledEmailToSave As CScheduledEmail)
        On Error GoTo Error_Handler

        Dim objScheduledEmails As CScheduledEmails
        Dim i As Integer

        objScheduledEmails = New CScheduledEmails
        Call objScheduledEmails.Load()
        With objScheduledEmails

            Dim objScheduledEmail As CScheduledEmail
            For i = 0 To .Count - 1
                objScheduledEmail = objScheduledEmails.Item(i)
                If objScheduledEmail.ID = scheduledEmailToSave.ID Then
                    objScheduledEmail.LastSentDate = scheduledEmailToSave.LastSentDate
                    objScheduledEmail.CancelledLastSend = scheduledEmailToSave.CancelledLastSend
                End If
                objScheduledEmail = Nothing
            Next

            Call objScheduledEmails.Save()
            objScheduledEmails = Nothing

        End With

        Exit Sub

' Load or save errors are shown but not raised again, so Tick still clears the email and stops the
' timer.
Error_Handler:
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description,
            MsgBoxResult.Ok, "RecurringEmailPro.CRetryTime.SaveScheduledEmails")
        Exit Sub
    End Sub

End Class
End Namespace
