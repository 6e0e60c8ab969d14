' Runs the window for a background email send and lets the user or incoming commands pause,
' resume, suspend or halt it. The send state is kept as the "SendState" setting under m_appTitle.
' Load, the buttons and Command read or write that setting, while the completion handler branches
' on m_state.SendState instead. A BackgroundWorker runs ThreadWork.DoWork and reports progress
' through CUIState objects to the labels and bar. On completion the form stops, restarts the run
' or closes. Closing while the state reads Sending only hides the window, so the run and its
' references survive.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.ComponentModel
Imports RecurringEmailPro.RecurringEmailProShared.GlobalShared

Partial Public Class frmBackgroundProgress
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' Maps the internal command codes to actions, and a code matching none of the four does
	''' nothing. The result is never assigned, so the function returns the default False for every
	''' command.
	''' </summary>
	Public Function Command(ByRef internalCommand As Integer) As Boolean
		If internalCommand = m_cmdInternalShow Then 'Show
            WriteToLog("OutlookMessage", "Show cmd from Outlook")
            Me.Show()
        ElseIf internalCommand = m_cmdInternalPause Then 'Suspend
            WriteToLog("OutlookMessage", "Suspend cmd from Outlook")
            ' Suspend only records the state. Unlike pause, it sends no cancel request to the
            ' worker and leaves the labels and buttons alone. A later load then shows it with
            ' pause disabled.
            VB.SaveSetting(m_appTitle, "RecurringEmailPro", "SendState", "Suspended")
		ElseIf internalCommand = m_cmdInternalResume Then 'Resume
            WriteToLog("OutlookMessage", "Resuming cmd from Outlook")
            ' Resume and halt reuse the button handlers so the saved state, label and buttons
            ' change the same way as a user click. The form is shown first, so the resumed
            ' campaign has its window.
            Me.Show()
            cmdResume_Click(cmdResume, New System.EventArgs())
        ElseIf internalCommand = m_cmdInternalHalt Then 'Halt
            WriteToLog("OutlookMessage", "Halt cmd from Outlook")
            cmdCancel_Click(cmdCancel, New System.EventArgs())
        End If
	End Function

	Private WithEvents m_backgroundProcess As System.ComponentModel.BackgroundWorker

	''' <summary>
	''' Halt path, also reached from the Halt command. The label and setting change before the
	''' cancel request. Cancel itself stays enabled here, and the completion handler disables it
	''' once m_state reports Cancelled.
	''' </summary>
	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
		On Error GoTo ErrorHandler
		lblProgressValue.Text = "Cancelled"

		VB.SaveSetting(m_appTitle, "RecurringEmailPro", "SendState", "Cancelled")

		' Cancel stores -1 as the saved recipient index. Pause leaves the index as it is, which is
		' what lets a resume continue from it.
		VB.SaveSetting(m_appTitle, "RecurringEmailPro", "RecipientIndex", -1)

        ' CancelAsync only raises a cancel request to the running worker, where there is one;
        ' sending stops when the running work checks for it.
        If m_backgroundProcessCopy IsNot Nothing Then m_backgroundProcessCopy.CancelAsync()

        cmdPause.Enabled = False
		cmdResume.Enabled = False

		Exit Sub
ErrorHandler: 
		YSUtil_MsgBox("Error occurred." & "  Reason: " & Err.Description, MsgBoxResult.Ok, "RecurringEmailPro.cmdCancel_Click")
	End Sub

	''' <summary>
	''' Closes the form only when the saved state is Completed or Cancelled. In every other state it
	''' hides the form, so a send in progress keeps running and a Show command can bring it back.
	''' lineNumber marks the last step reached and appears in the error message.
	''' </summary>
	Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
		On Error GoTo ErrorHandler
		Dim lineNumber As Integer = 2
		Dim sendState As String
		sendState = VB.GetSetting(m_appTitle, "RecurringEmailPro", "SendState", "Idle")
		If sendState = "Completed" Or sendState = "Cancelled" Then
			WriteToLog("cmdOK_Click", "SendStateOnExit: " & sendState)
			lineNumber = 4
			Close()
		Else
			lineNumber = 6
			Me.Hide()
		End If
		Exit Sub
ErrorHandler: 
		YSUtil_MsgBox("Error occurred at line " & lineNumber & ".  Reason: " & Err.Description, vbOKOnly, "RecurringEmailPro.cmdOK")
    End Sub

    ''' <summary>
    ''' Pause saves the state before asking the worker to stop. The run then ends through
    ''' RunWorkerCompleted, whose Paused branch resets the labels. Resume is enabled at once, so it
    ''' can be clicked before that run has stopped.
    ''' </summary>
    Private Sub cmdPause_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdPause.Click
		On Error GoTo ErrorHandler

		VB.SaveSetting(m_appTitle, "RecurringEmailPro", "SendState", "Paused")

        m_backgroundProcessCopy.CancelAsync()

        lblProgressValue.Text = "Paused"

		cmdResume.Enabled = True
		cmdPause.Enabled = False

		Exit Sub
ErrorHandler: 
		YSUtil_MsgBox("Error occurred." & "  Reason: " & Err.Description, MsgBoxResult.Ok, "RecurringEmailPro.cmdPause_Click")
    End Sub

    ''' <summary>
    ''' Resume saves Sending and flips the buttons before starting work. If RunWorkerAsync fails,
    ''' the error message appears with the window already showing Sending.
    ''' </summary>
    Private Sub cmdResume_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdResume.Click
        On Error GoTo ErrorHandler

        VB.SaveSetting(m_appTitle, "RecurringEmailPro", "SendState", "Sending")

        lblProgressValue.Text = "Sending"

        cmdPause.Enabled = True
        cmdResume.Enabled = False

        WriteToLog("cmdResume_Click", "DoWork being called")

        ' The worker is created once and reused, and m_backgroundProcessCopy is kept pointing at
        ' it, but only while the shared worker is not busy: any window then leaves it running.
        If m_backgroundProcessCopy Is Nothing OrElse Not m_backgroundProcessCopy.IsBusy Then
            If Me.m_backgroundProcess Is Nothing Then
                Me.m_backgroundProcess = New System.ComponentModel.BackgroundWorker()
                Me.m_backgroundProcess.WorkerReportsProgress = True
                Me.m_backgroundProcess.WorkerSupportsCancellation = True
            End If
            m_backgroundProcessCopy = Me.m_backgroundProcess
        End If

        ' RunWorkerAsync raises an error while the shared worker is still busy, for example when a
        ' paused run has not yet completed or another window's worker still sends; the error
        ' handler then shows a message.
        m_backgroundProcessCopy.RunWorkerAsync()

        WriteToLog("cmdResume_Click", "DoWork called")

        Exit Sub
ErrorHandler:
        YSUtil_MsgBox("Error occurred." & "  Reason: " & Err.Description, MsgBoxResult.Ok, "RecurringEmailPro.cmdResume_Click")
    End Sub

	''' <summary>
	''' Builds m_state only on the first load. Initialize and then Load must both succeed; if either
	''' fails, every reference is cleared and the form keeps its default labels and buttons.
	''' </summary>
	Private Sub frmMain_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.Load
        On Error GoTo ErrorHandler

        Dim sendState As String
        Dim result As Boolean

        YSUtil_SetTheme(Me)

        WriteToLog("FormLoad", "Loading BackgroundSend")

        If m_state Is Nothing Then
            m_state = New CState

            result = m_state.Initialize()

            If Not result Then
                m_state = Nothing
                m_backgroundProcess = Nothing
                m_backgroundProcessCopy = Nothing
                Exit Sub
            End If

            result = m_state.Load()

            If Not result Then
                m_state = Nothing
                m_backgroundProcess = Nothing
                m_backgroundProcessCopy = Nothing
                Exit Sub
            End If
        End If

        sendState = VB.GetSetting(m_appTitle, "RecurringEmailPro", "SendState", "Idle")

        Me.Text = "Sending..."
        lblCampaignValue.Text = ""

        ' The campaign label prefers the original mail's subject. It falls back to campaignName
        ' when that is non-empty, and otherwise stays blank.
        If Not m_state.myOriginalMail Is Nothing Then
            lblCampaignValue.Text = m_state.myOriginalMail.Subject
        Else
            If m_state.campaignName <> "" Then
                lblCampaignValue.Text = m_state.campaignName
            End If
        End If

        lblProgressValue.Text = sendState
        lblEmailingValue.Text = ""

        ' All three buttons start enabled and each known state then disables some, so an
        ' unrecognised state leaves all three on. For example, a saved Paused state leaves cancel
        ' and resume enabled, while Cancelled, Completed and Idle disable all three.
        cmdCancel.Enabled = True
        cmdPause.Enabled = True
        cmdResume.Enabled = True

        If sendState = "Cancelled" Then
            cmdCancel.Enabled = False
            cmdPause.Enabled = False
            cmdResume.Enabled = False
        ElseIf sendState = "Completed" Then
            cmdCancel.Enabled = False
            cmdPause.Enabled = False
            cmdResume.Enabled = False
        ElseIf sendState = "Idle" Then
            cmdCancel.Enabled = False
            cmdPause.Enabled = False
            cmdResume.Enabled = False
        ElseIf sendState = "Paused" Then
            cmdPause.Enabled = False
        ElseIf sendState = "Sending" Then
            cmdResume.Enabled = False
        ElseIf sendState = "Suspended" Then
            cmdPause.Enabled = False
        End If

        WriteToLog("FormLoad", "State: Sending")

        ' Only a saved "Sending" state starts work on load, and only when no worker is busy
        ' already, so that a window shown again does not send beside it.
        If sendState = "Sending" AndAlso (m_backgroundProcessCopy Is Nothing OrElse Not m_backgroundProcessCopy.IsBusy) Then
            WriteToLog("FormLoad", "DoWork being called")

            ' Unlike resume, load always creates a fresh worker and points the shared reference at
            ' it.
            m_backgroundProcess = New System.ComponentModel.BackgroundWorker()
            m_backgroundProcess.WorkerReportsProgress = True
            m_backgroundProcess.WorkerSupportsCancellation = True

            m_backgroundProcessCopy = m_backgroundProcess

            m_backgroundProcess.RunWorkerAsync()

            WriteToLog("FormLoad", "DoWork called")
        End If

        Exit Sub
ErrorHandler:
        YSUtil_MsgBox("Error occurred." & "  Reason: " & Err.Description, vbOKOnly, My.Application.Info.AssemblyName & ".Form_Load")
    End Sub

	''' <summary>
	''' Cancel starts from the incoming value, so a close already cancelled elsewhere stays
	''' cancelled. When m_state reports Sending, the window is hidden instead and the state and
	''' worker references are kept, so the send continues. Any other state clears those references.
	''' </summary>
	Private Sub frmBackgroundProgress_FormClosing(ByVal eventSender As Object, ByVal eventArgs As FormClosingEventArgs) Handles MyBase.FormClosing
		Dim Cancel As Boolean = eventArgs.Cancel
		Dim UnloadMode As CloseReason = eventArgs.CloseReason
		Dim hide As Boolean = False

		If m_state Is Nothing = False Then
			If m_state.SendState = "Sending" Then
				Me.Hide()
				Cancel = True
				hide = True
			End If
		End If

		If hide = False Then
			m_state = Nothing

			m_backgroundProcess = Nothing
			m_backgroundProcessCopy = Nothing
		End If

		eventArgs.Cancel = Cancel
	End Sub

	''' <summary>
	''' Runs only after a close has gone through, and clears the references again.
	''' </summary>
	Private Sub frmBackgroundProgress_FormClosed(ByVal eventSender As Object, ByVal eventArgs As FormClosedEventArgs) Handles MyBase.FormClosed
		m_state = Nothing
		m_backgroundProcess = Nothing
		m_backgroundProcessCopy = Nothing
	End Sub

    ''' <summary>
    ''' Runs on the worker thread, so the form's controls are updated only through ProgressChanged
    ''' and RunWorkerCompleted, which BackgroundWorker raises on the thread that started it.
    ''' </summary>
    Private Sub m_backgroundProcess_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles m_backgroundProcess.DoWork
        WriteToLog("DoWork", "DoWork being called")
        ThreadWork.DoWork()
        ' A run that stopped on a pause or cancel request says so to the completed handler.
        e.Cancel = CType(sender, BackgroundWorker).CancellationPending
        WriteToLog("DoWork", "DoWork called")
    End Sub

    Private Sub m_backgroundProcess_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles m_backgroundProcess.ProgressChanged
        On Error GoTo ErrorHandler

        WriteToLog("ProgressChanged", "ProgressChanged event")

        ' Option Strict is off, so e.UserState is taken as a CUIState by late binding. Any other
        ' object raises an error that the handler reports.
        Dim uiState As CUIState = e.UserState

        lblCampaignValue.Text = m_state.campaignName

        lblEmailingValue.Text = uiState.lblEmailingValue
        lblProgressValue.Text = uiState.lblProgressValue

        ' Maximum is set before Minimum and Value, and Value has to lie between them or the
        ' assignment raises and the handler shows the message. With maximum 10, minimum 0 and
        ' value 3, the log reads "Recipient #: 3 of 10".
        ProgressBar1.Maximum = uiState.progressBarMax
        ProgressBar1.Minimum = uiState.progressBarMin
        ProgressBar1.Value = uiState.progressBarValue
        ProgressBar1.Refresh()

        WriteToLog("ProgressChanged", "Emailing: " & lblEmailingValue.Text)
        WriteToLog("ProgressChanged", "Recipient #: " & ProgressBar1.Value & " of " & ProgressBar1.Maximum)

        Exit Sub
ErrorHandler:
        YSUtil_MsgBox("Error occurred." & "  Reason: " & Err.Description, MsgBoxResult.Ok, "BackgroundSend.ProgressChanged")
    End Sub

    Private Sub m_backgroundProcess_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles m_backgroundProcess.RunWorkerCompleted
        On Error GoTo ErrorHandler

        WriteToLog("RunWorkerCompleted", "RunWorkerCompleted event")

        ' A failure of the send work is shown by the error handler, and the form stays open.
        If Not e.Error Is Nothing Then Err.Raise(5, , e.Error.Message)

        ' Once the run has ended, the outcome is chosen from m_state.SendState, not from the saved
        ' setting.
        If m_state.SendState = "Paused" Then
            WriteToLog("RunWorkerCompleted", "Pausing operations...")

            lblCampaignValue.Text = m_state.campaignName
            lblEmailingValue.Text = ""
            lblProgressValue.Text = "Paused..."

            cmdPause.Enabled = False
            cmdResume.Enabled = True
        ElseIf m_state.SendState = "Cancelled" Then
            lblCampaignValue.Text = m_state.campaignName
            cmdCancel.Enabled = False
            cmdPause.Enabled = False
            cmdResume.Enabled = False
        ElseIf m_state.SendState = "Sending" AndAlso e.Cancelled Then
            ' A resume came before the paused run stopped, so the run starts again from the
            ' saved recipient index.
            m_backgroundProcess.RunWorkerAsync()
        Else
            ' Any other outcome, including a finished run or a Suspended state, is treated as
            ' done: the bar is filled and the form closes. If m_state still reads Sending,
            ' FormClosing turns that close into a hide.
            lblCampaignValue.Text = m_state.campaignName
            lblEmailingValue.Text = ""
            lblProgressValue.Text = "Finished sending at " & Now
            ProgressBar1.Value = ProgressBar1.Maximum

            cmdCancel.Enabled = False
            cmdPause.Enabled = False
            cmdResume.Enabled = False

            Me.Text = "Complete"

            Me.Close()
        End If

        Exit Sub
ErrorHandler:
        YSUtil_MsgBox("Error occurred." & "  Reason: " & Err.Description, MsgBoxResult.Ok, "BackgroundSend.RunWorkerCompleted")
    End Sub
End Class
