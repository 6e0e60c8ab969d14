' Runs a scheduled and recurring email sender as a module of a host engine, which calls the
' IModuleAPI hooks: startup, explorer and inspector events, button actions and shutdown. The
' engine and the current inspector are kept in GlobalShared, where other parts of the add-in read
' them. Opening an explorer adds a toolbar button and starts a timer. Each tick reloads the saved
' scheduled emails and works out a minute-aligned send window. It then sends the emails that are
' due, passes late ones to Ask for a send-or-cancel decision, and leaves future ones waiting,
' saving the list once if anything changed. Inspector buttons insert substitute-field tokens into
' the message being composed.
Option Explicit On
Imports ElnetoInterfaceEngine
Imports ElnetoInterfaceEngine.EventSelectors
Imports ElnetoShared.CYSUtil
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop
Imports System.Windows.Forms
Imports RecurringEmailPro.RecurringEmailProShared
Imports RecurringEmailPro.RecurringEmailProShared.GlobalShared
Imports RecurrenceGenerator
Imports System.IO

<ProgId("CRecurringEmailPro_NET.CRecurringEmailPro")>
Partial Public Class CRecurringEmailPro
    Implements IModuleAPI

	''' <summary>
	''' Id under which the explorer toolbar button is registered with the engine in
	''' IModuleAPI_YSExplorerOpen.
	''' </summary>
	Const m_explorerButtonId As Integer = 1
	Const m_buttonName As String = "Schedule Emails"

	'********************************************************************************
	'*  Module Data
	'********************************************************************************

	Private WithEvents m_timer As ElnetoTimers.COutlookTimer
	''' <summary>
	''' Retry helper, created anew on each explorer open; both the timer tick and Ask hand it a
	''' scheduled email whose send failed while Retries is above zero.
	''' </summary>
	Private m_retryEmail As CRetryEmail
	''' <summary>
	''' Set in Ask when the user ticks apply-to-all in the late-email dialog. The tick clears it and
	''' the stored response at the start of every pass, so the choice covers only the late emails
	''' met in that one pass.
	''' </summary>
	Private m_applyToAll As Boolean
	''' <summary>
	''' The answer reused for every later late email in the same pass while m_applyToAll is True.
	''' </summary>
	Private m_applyToAllResponse As Integer
	''' <summary>
	''' Re-entry guard for Ask. While it is True, Ask shows nothing, sends nothing and returns
	''' False, so that email is simply looked at again on a later tick.
	''' </summary>
	Private m_currentlyAsking As Boolean

	'********************************************************************************
	'*  Implementation of IModuleAPI routines
	'********************************************************************************

	'********************************************************************************
	'*  Methods
	'********************************************************************************

	Private Sub Class_Terminate()
		' Stops the timer so no tick fires after the shared engine reference below is cleared,
		' then drops the engine and inspector references that other code reads through
		' GlobalShared.
		If m_timer IsNot Nothing Then
			m_timer.StopTimer()
		End If
		m_timer = Nothing
		m_retryEmail = Nothing

		GlobalShared.m_engine = Nothing
		GlobalShared.m_insp = Nothing
	End Sub

	''' <summary>
	'''	Implementation of the YSStartup routine
	''' </summary>
	Private Function IModuleAPI_YSStartup(ByRef Engine As Object) As Integer Implements IModuleAPI.YSStartup
		' Any failure, including in SaveSetting, goes to the handler, which shows the message and
		' clears the error; the function returns its default 0 either way.
		On Error GoTo Catch_Exception

		'  Save a reference to the engine
		If GlobalShared.m_engine Is Nothing Then
			' Only the first engine passed in is kept; a later startup call with another engine
			' leaves the stored one in place.
			GlobalShared.m_engine = Engine
		End If

		'  Save AddInId for use when ExeViaId is fired
		'  This is how we would learn that a scheduled send should be used...startup, exeviaid, exesend, exestop, shutdown
		SaveSetting(YSUtil_GetAppTitle(), "RecurringEmailPro", "AddInId", CStr(m_addInId))

		Exit Function

		'  Something bad happened
Catch_Exception:
		YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOKOnly, "RecurringEmailPro.Startup")
		Err.Clear()
	End Function

	''' <summary>
	'''	Implementation of the YSShutdown routine
	''' </summary>
	Private Function IModuleAPI_YSShutdown() As Integer Implements IModuleAPI.YSShutdown
		' Shutdown order matters here. The timer is stopped and dropped first so no tick runs
		' against a missing engine. The log line is then written while the engine is still set,
		' since WriteToLog silently drops messages once GlobalShared.m_engine is Nothing.
		If m_timer IsNot Nothing Then
			m_timer.StopTimer()
			m_timer = Nothing
		End If

		If GlobalShared.m_engine IsNot Nothing Then
			WriteToLog("Shutdown", "RecurringEmailPro is stopping")

			'   Clear the engine reference
			GlobalShared.m_engine = Nothing
		End If
	End Function

	''' <summary>
	'''	Implementation of the YSSendMessage routine
	''' </summary>
	Private Function IModuleAPI_YSSendMessage(ByRef theMessage As String) As String Implements IModuleAPI.YSSendMessage
		On Error GoTo Catch_Exception

		' "SC" is accepted and ignored. Every other message must parse as an integer command: a
		' non-numeric string makes CInt raise, so control goes to the handler and "noerror" is not
		' returned. An integer matching none of the four commands falls through and still returns
		' "noerror".
		Select Case theMessage
			Case "SC" 'this is just for startup.
			Case Else
				Select Case CInt(theMessage)
					Case m_cmdInternalShow
						' Each command builds a fresh progress form, passes the command code to it
						' and drops the local reference straight away; the same holds for the
						' three cases below.
						Dim frmBackgroundProgress As New frmBackgroundProgress
						frmBackgroundProgress.Command(m_cmdInternalShow)
						frmBackgroundProgress = Nothing
					Case m_cmdInternalPause
						Dim frmBackgroundProgress As New frmBackgroundProgress
						frmBackgroundProgress.Command(m_cmdInternalPause)
						frmBackgroundProgress = Nothing
					Case m_cmdInternalResume
						Dim frmBackgroundProgress As New frmBackgroundProgress
						frmBackgroundProgress.Command(m_cmdInternalResume)
						frmBackgroundProgress = Nothing
					Case m_cmdInternalHalt
						Dim frmBackgroundProgress As New frmBackgroundProgress
						frmBackgroundProgress.Command(m_cmdInternalHalt)
						frmBackgroundProgress = Nothing
				End Select
		End Select

		Return "noerror"

Catch_Exception:
		YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOK, "RecurringEmailPro.SendMessage")
	End Function

	''' <summary>
	'''	Implementation of the YSExplorerOpen routine
	''' </summary>
	Private Function IModuleAPI_YSExplorerOpen(ByVal explorer As Microsoft.Office.Interop.Outlook.Explorer) As Integer Implements IModuleAPI.YSExplorerOpen
		' Needs the engine stored by startup; without it the button call raises, the handler shows
		' the error, and no timer or retry helper is created.
		On Error GoTo Catch_Exception

		'  Add our button
		GlobalShared.m_engine.YSAddButtonExplorer(Me, m_explorerButtonId, 896, m_buttonName, _
											  False, explorer, "", "")
		'  Create Timer, stopping the one of an earlier explorer
		If Not m_timer Is Nothing Then m_timer.StopTimer()
		' A new timer replaces any earlier one, which is stopped first, so reopening an explorer
		' does not leave two tick loops running. The first interval is one minute; each tick then
		' resets Interval from the TimerInterval setting.
		m_timer = New ElnetoTimers.COutlookTimer
		m_timer.CallerSection = "RecurringEmailPro"
		m_timer.CallerFriendlyName = "Schedule Recurring Email Pro"
		m_timer.Interval = m_oneMinuteInMilliseconds
		m_timer.StartTimer()
		' The new timer starts with the Ask guard released.
		m_currentlyAsking = False

		'  Create RetryEmail Timer
		m_retryEmail = New CRetryEmail
		' The retry helper gets the engine's Outlook application for its own sends.
		m_retryEmail.olApp = GlobalShared.m_engine.olApp

		Exit Function

		'  Something bad happened
Catch_Exception:
		YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOKOnly, "RecurringEmailPro.YSExplorerOpen")
	End Function

	''' <summary>
	'''	Implementation of the YSExplorerClose routine
	''' </summary>
	Private Function IModuleAPI_YSExplorerClose(ByVal explorer As Microsoft.Office.Interop.Outlook.Explorer) As Integer Implements IModuleAPI.YSExplorerClose

	End Function

	''' <summary>
	'''	Implementation of the YSExplorerActivate routine
	''' </summary>
	Private Function IModuleAPI_YSExplorerActivate(ByVal explorer As Microsoft.Office.Interop.Outlook.Explorer) As Integer Implements IModuleAPI.YSExplorerActivate

	End Function

	''' <summary>
	'''	Implementation of the YSExplorerDeactivate routine
	''' </summary>
	Private Function IModuleAPI_YSExplorerDeactivate(ByVal explorer As Microsoft.Office.Interop.Outlook.Explorer) As Integer Implements IModuleAPI.YSExplorerDeactivate

	End Function

	''' <summary>
	'''	Implementation of the YSInspectorDeactivate routine
	''' </summary>
	Private Function YSInspectorDeactivate(ByVal inspector As Microsoft.Office.Interop.Outlook.Inspector) As Integer

	End Function

	''' <summary>
	'''	Implementation of the YSInspectorOpen routine
	''' </summary>
	Private Function IModuleAPI_YSInspectorOpen(ByVal inspector As Microsoft.Office.Interop.Outlook.Inspector) As Integer Implements IModuleAPI.YSInspectorOpen
		' The ShowOutlookContactsButtons setting picks the button set. Empty only invalidates and
		' returns, without storing the inspector. "True" adds four contact-field buttons, and any
		' other non-empty value adds ten column buttons. Each button carries its caption, then the
		' module section and field name as its last two arguments.
		Dim showCustomCharacters As String = GetSetting(YSUtil_GetAppTitle(), "RecurringEmailPro", "ShowOutlookContactsButtons", "")
		If showCustomCharacters.Length = 0 Then
			GlobalShared.m_engine.YSSendMessageToModule("engine", "invalidate")
			Exit Function
		Else
			' Stored globally so the button calls below, and any code reading GlobalShared.m_insp,
			' use the inspector that just opened.
			GlobalShared.m_insp = inspector
		End If

		' Both branches invalidate the engine's buttons before adding their own set.
		If showCustomCharacters = "True" Then

			'  Need to invalidate it, to remove the default ones added
			GlobalShared.m_engine.YSSendMessageToModule("engine", "invalidate")

			GlobalShared.m_engine.YSAddButtonInspector(Me, m_btnIdInsertTitle, 0, "Insert Title", False, GlobalShared.m_insp, "RecurringEmailPro", "Job Title")
			GlobalShared.m_engine.YSAddButtonInspector(Me, m_btnIdInsertFirstName, 0, "Insert First Name", False, GlobalShared.m_insp, "RecurringEmailPro", "First Name")
			GlobalShared.m_engine.YSAddButtonInspector(Me, m_btnIdInsertLastName, 0, "Insert Last Name", False, GlobalShared.m_insp, "RecurringEmailPro", "Last Name")
			GlobalShared.m_engine.YSAddButtonInspector(Me, m_btnIdInsertCompanyName, 0, "Insert Company Name", False, GlobalShared.m_insp, "RecurringEmailPro", "Company Name")
		Else
			'  Need to invalidate it, to remove the default ones added
			GlobalShared.m_engine.YSSendMessageToModule("engine", "invalidate")

			GlobalShared.m_engine.YSAddButtonInspector(Me, m_btnIdInsertColumn1, 0, "Insert Column 1", False, GlobalShared.m_insp, "RecurringEmailPro", "Column 1")
			GlobalShared.m_engine.YSAddButtonInspector(Me, m_btnIdInsertColumn2, 0, "Insert Column 2", False, GlobalShared.m_insp, "RecurringEmailPro", "Column 2")
			GlobalShared.m_engine.YSAddButtonInspector(Me, m_btnIdInsertColumn3, 0, "Insert Column 3", False, GlobalShared.m_insp, "RecurringEmailPro", "Column 3")
			GlobalShared.m_engine.YSAddButtonInspector(Me, m_btnIdInsertColumn4, 0, "Insert Column 4", False, GlobalShared.m_insp, "RecurringEmailPro", "Column 4")
			GlobalShared.m_engine.YSAddButtonInspector(Me, m_btnIdInsertColumn5, 0, "Insert Column 5", False, GlobalShared.m_insp, "RecurringEmailPro", "Column 5")
			GlobalShared.m_engine.YSAddButtonInspector(Me, m_btnIdInsertColumn6, 0, "Insert Column 6", False, GlobalShared.m_insp, "RecurringEmailPro", "Column 6")
			GlobalShared.m_engine.YSAddButtonInspector(Me, m_btnIdInsertColumn7, 0, "Insert Column 7", False, GlobalShared.m_insp, "RecurringEmailPro", "Column 7")
			GlobalShared.m_engine.YSAddButtonInspector(Me, m_btnIdInsertColumn8, 0, "Insert Column 8", False, GlobalShared.m_insp, "RecurringEmailPro", "Column 8")
			GlobalShared.m_engine.YSAddButtonInspector(Me, m_btnIdInsertColumn9, 0, "Insert Column 9", False, GlobalShared.m_insp, "RecurringEmailPro", "Column 9")
			GlobalShared.m_engine.YSAddButtonInspector(Me, m_btnIdInsertColumn10, 0, "Insert Column 10", False, GlobalShared.m_insp, "RecurringEmailPro", "Column 10")
		End If

	End Function

	''' <summary>
	'''	Implementation of the YSInspectorClose routine
	''' </summary>
	Private Function IModuleAPI_YSInspectorClose(ByVal inspector As Microsoft.Office.Interop.Outlook.Inspector) As Integer Implements IModuleAPI.YSInspectorClose

	End Function

	''' <summary>
	'''	Implementation of the YSInspectorActivate routine
	''' </summary>
	Private Function IModuleAPI_YSInspectorActivate(ByVal inspector As Microsoft.Office.Interop.Outlook.Inspector) As Integer Implements IModuleAPI.YSInspectorActivate

	End Function

	''' <summary>
	'''	Implementation of the YSInspectorDeactivate routine
	''' </summary>
	Private Function IModuleAPI_YSInspectorDeactivate(ByVal inspector As Microsoft.Office.Interop.Outlook.Inspector) As Integer Implements IModuleAPI.YSInspectorDeactivate

	End Function

	''' <summary>
	'''	Implementation of the YSExplorerMenuAction routine
	''' </summary>
	Private Function IModuleAPI_YSExplorerMenuAction(ByRef menuId As Integer, ByRef CancelDefault As Boolean) As Integer

	End Function

	''' <summary>
	'''	Implementation of the YSButtonAction routine
	''' </summary>
	Private Function IModuleAPI_YSButtonAction(ByRef buttonId As Integer, ByRef CancelDefault As Boolean) As Integer Implements IModuleAPI.YSButtonAction
		' Both cases rely on Select Case range matching, so each group's ids must lie between its
		' two bounding constants: First Name to Title for the contact fields, Column 1 to Column
		' 10 for the columns. An id outside both ranges does nothing.
		Select Case buttonId
			Case m_btnIdInsertFirstName To m_btnIdInsertTitle
				' new code to allow substitute fields on keyboard shortcuts
				Dim buttonText As String = String.Empty
				' Any id in the range other than Title, First Name or Last Name is treated as
				' Company Name.
				If buttonId = m_btnIdInsertTitle Then
					buttonText = "Job Title"
				ElseIf buttonId = m_btnIdInsertFirstName Then
					buttonText = "First Name"
				ElseIf buttonId = m_btnIdInsertLastName Then
					buttonText = "Last Name"
				Else
					buttonText = "Company Name"
				End If
				' SubstituteDefault falls back to "Customer" when the setting is missing.
				Dim substituteDefault As String = GetSetting(YSUtil_GetAppTitle(), "RecurringEmailPro", "SubstituteDefault", "Customer")
				' With the fallback default, the First Name button inserts [Substitute: First
				' Name, Default: "Customer"], with the default wrapped in double quotes through
				' Chr(34).
				Dim columnText As String = "[Substitute: " & buttonText & ", Default: " & Chr(34) & substituteDefault & Chr(34) & "]"
				Dim olApp As Outlook.Application = GlobalShared.m_engine.olApp
				Dim olInspector As Outlook.Inspector = olApp.ActiveInspector
				' The active inspector is wrapped in a safe inspector object created by ProgID,
				' and InsertText writes through that wrapper rather than through the Outlook
				' inspector itself.
				Dim safeInspector As Redemption.SafeInspector = CreateObject("SSOutlook.SSSafeInspector")
				safeInspector.Item = olInspector
				' These six lines only log the type names of the wrapper, its item and each editor
				' kind, for diagnosis; they have no effect on the insertion.
				WriteToLog("ButtonAction", "Typename: " & OutlookTypeName(safeInspector))
				WriteToLog("ButtonAction", "Typename: " & OutlookTypeName(safeInspector.Item))
				WriteToLog("ButtonAction", "Typename: " & OutlookTypeName(safeInspector.HTMLEditor))
				WriteToLog("ButtonAction", "Typename: " & OutlookTypeName(safeInspector.PlainTextEditor))
				WriteToLog("ButtonAction", "Typename: " & OutlookTypeName(safeInspector.RTFEditor))
				WriteToLog("ButtonAction", "Typename: " & OutlookTypeName(safeInspector.WordEditor))
				InsertText(safeInspector, columnText)
				safeInspector = Nothing
				olInspector = Nothing
				olApp = Nothing

			' Builds the same token shape as the contact group, e.g. [Substitute: Column 3,
			' Default: "Customer"], and logs only the button name, not the editor types.
			Case m_btnIdInsertColumn1 To m_btnIdInsertColumn10
				' New code to allow pick lists in column fields.

				Dim buttonString As String = String.Empty

				If buttonId = m_btnIdInsertColumn1 Then
					buttonString = "Column 1"
				ElseIf buttonId = m_btnIdInsertColumn2 Then
					buttonString = "Column 2"
				ElseIf buttonId = m_btnIdInsertColumn3 Then
					buttonString = "Column 3"
				ElseIf buttonId = m_btnIdInsertColumn4 Then
					buttonString = "Column 4"
				ElseIf buttonId = m_btnIdInsertColumn5 Then
					buttonString = "Column 5"
				ElseIf buttonId = m_btnIdInsertColumn6 Then
					buttonString = "Column 6"
				ElseIf buttonId = m_btnIdInsertColumn7 Then
					buttonString = "Column 7"
				ElseIf buttonId = m_btnIdInsertColumn8 Then
					buttonString = "Column 8"
				ElseIf buttonId = m_btnIdInsertColumn9 Then
					buttonString = "Column 9"
				ElseIf buttonId = m_btnIdInsertColumn10 Then
					buttonString = "Column 10"
				End If

				' Logged before the token is built, so the log shows which column button fired
				' even if the insertion later raises.
				WriteToLog("ButtonAction", "Button pressed: " & buttonString)

				Dim substituteDefault As String = GetSetting(YSUtil_GetAppTitle(), "RecurringEmailPro", "SubstituteDefault", "Customer")
				Dim columnText As String = "[Substitute: " & buttonString & ", Default: " & Chr(34) & substituteDefault & Chr(34) & "]"
				Dim safeInspector As Redemption.SafeInspector = CreateObject("SSOutlook.SSSafeInspector")

				Dim olApp As Outlook.Application = GlobalShared.m_engine.olApp
				Dim olInspector As Outlook.Inspector = olApp.ActiveInspector

				safeInspector.Item = olInspector

				InsertText(safeInspector, columnText)

				olInspector = Nothing
				safeInspector = Nothing
				olApp = Nothing
		End Select
	End Function

	''' <summary>
	'''	Implementation of the YSMenuAction routine
	''' </summary>
	Private Function IModuleAPI_YSMenuAction(ByRef menuId As Integer, ByRef CancelDefault As Boolean) As Integer Implements IModuleAPI.YSMenuAction

	End Function

	''' <summary>
	'''	Implementation of the YSHotkeyAction routine
	''' </summary>
	Private Function IModuleAPI_YSHotkeyAction(ByRef theHotkey As HookLibrary.KeyStroke) As Integer Implements IModuleAPI.YSHotkeyAction

	End Function

	''' <summary>
	'''	Implementation of the YSItemEvent routine
	''' </summary>
	Private Function IModuleAPI_YSItemEvent(ByRef EventSelector As EventSelectorType, ByRef item As Object, ByRef Cancel As Boolean, ByRef folderEntryId As String, ByRef folderStoreId As String) As Integer Implements IModuleAPI.YSItemEvent

	End Function


	'********************************************************************************
	'*  Properties
	'********************************************************************************

	Private ReadOnly Property IModuleAPI_User() As String Implements IModuleAPI.User
		Get
			IModuleAPI_User = YSUtil_GetUserNameFromVolumeLicenses()
		End Get
		'  There is no put property to set this value
	End Property

	Private ReadOnly Property IModuleAPI_Version() As String Implements IModuleAPI.Version
		Get
			IModuleAPI_Version = My.Application.Info.Version.ToString()
		End Get
		'  There is no put property to set this value
	End Property

	Private ReadOnly Property IModuleAPI_Key() As String Implements IModuleAPI.Key
		Get
			' The same id that startup writes under the AddInId setting.
			IModuleAPI_Key = CStr(m_addInId)
		End Get
		'  There is no put property to set this value
	End Property

	Private ReadOnly Property IModuleAPI_RegistryName() As String Implements IModuleAPI.RegistryName
		Get
			IModuleAPI_RegistryName = "RecurringEmailPro"
		End Get
	End Property

	Private ReadOnly Property IModuleAPI_FriendlyName() As String Implements IModuleAPI.FriendlyName
		Get
			IModuleAPI_FriendlyName = "Schedule Recurring Email Pro"
		End Get
	End Property

	Private Sub m_timer_Tick() Handles m_timer.TimerTick
		' The timer is stopped on entry and restarted only at the end or in the error handler, so
		' a long pass with sends or a modal prompt never overlaps the next tick. The disabled case
		' below also reaches the restart.
		m_timer.StopTimer()
		On Error GoTo Catch_Exception

		Dim saveNeeded As Boolean
		Dim olApp As Outlook.Application
		Dim scheduledEmails As CScheduledEmails
		Dim scheduledEmail As CScheduledEmail
		' TimerEnabled defaults to "True". A stored value that CBool cannot read raises, and the
		' handler reports it before restarting the timer.
		If CBool(GetSetting(YSUtil_GetAppTitle(), "RecurringEmailPro", "TimerEnabled", "True")) = False Then
			WriteToLog("Timer.Tick", "Timer is not enabled")
		Else
			olApp = GlobalShared.m_engine.olApp
			saveNeeded = False

			' TimerInterval is in minutes. A value of 5 sets Interval to five times
			' m_oneMinuteInMilliseconds, which only takes effect at the restart after this pass.
			' The same number sizes the send window below and is passed to GetNextOccurrenceDate.
			Dim interval As Integer = CInt(GetSetting(YSUtil_GetAppTitle(), "RecurringEmailPro", "TimerInterval", m_timerIntervalDefault))
			m_timer.Interval = interval * m_oneMinuteInMilliseconds

			WriteToLog("Timer.Tick", "Timer.Tick occurred")

			scheduledEmails = New CScheduledEmails
			' The list is reloaded from its file on every tick, so changes saved elsewhere are
			' picked up. A failed load shows a message, and nothing is sent or saved this pass.
			Dim openResult As Boolean = scheduledEmails.Load
			If openResult = False Then
				YSUtil_MsgBox("Error occurred.  Unable to open the scheduled emails XML file.", vbOK, "RecurringEmailPro.Timer.Tick")
			Else
				' Dropping the seconds and their fractions aligns the window to the minute. For
				' example, at 10:42:37.5 with a 5 minute interval, the window runs from 10:42:00 up
				' to, but not including, 10:47:00.
				Dim trailingTimeWindow As Date = Now()
				trailingTimeWindow = trailingTimeWindow.AddTicks(-(trailingTimeWindow.Ticks Mod TimeSpan.TicksPerMinute))
				Dim leadingTimeWindow As Date = trailingTimeWindow.AddMinutes(interval)

				WriteToLog("Timer.Tick", "TrailingTimeWindow: " & CStr(trailingTimeWindow))
				WriteToLog("Timer.Tick", "LeadingTimeWindow: " & CStr(leadingTimeWindow))

				' Apply-to-all answers from Ask hold only within this pass.
				m_applyToAllResponse = 0
				m_applyToAll = False

				For i As Integer = 0 To scheduledEmails.Count - 1
					scheduledEmail = scheduledEmails.Item(i)

					WriteToLog("Timer.Tick", "Checking " & scheduledEmail.Name)
					WriteToLog("Timer.Tick", "Id: " & CStr(scheduledEmail.ID))
					WriteToLog("Timer.Tick", "FirstSendDate: " & scheduledEmail.FirstSendDate)
					WriteToLog("Timer.Tick", "LastSentDate: " & scheduledEmail.LastSentDate)
					WriteToLog("Timer.Tick", "Series: " & scheduledEmail.SeriesInfo)
					WriteToLog("Timer.Tick", "TimerInterval: " & CStr(interval))

					' Comes back as a date string, or the literal "Series Ended" once the
					' recurrence is exhausted; in that case the email is skipped below.
					Dim theNextOccurrenceDate As String = scheduledEmail.GetNextOccurrenceDate(interval)
					WriteToLog("Timer.Tick", "NextOccurrence: " & theNextOccurrenceDate)

					Dim theShouldSendDate As Date

					If theNextOccurrenceDate <> "Series Ended" Then
						theShouldSendDate = CDate(theNextOccurrenceDate)
					End If

					'  Series End Condition after reaching RecurEndDate ...
					If theNextOccurrenceDate = "Series Ended" Then
						'  This series has gone as far as it wants to go...don't send anything.
					Else
						' With a 10:42 to 10:47 window, a first send date after 10:47 makes the
						' email wait. A next occurrence before 10:42, or a first send before 10:42
						' with LastSentDate still empty, is late and goes to Ask; Or keeps
						' saveNeeded True once any email has set it. A next occurrence from 10:42
						' up to, but not including, 10:47 is sent now, and anything else waits.
						If CDate(scheduledEmail.FirstSendDate) > leadingTimeWindow Then
							' ignore item until the window 
						ElseIf theShouldSendDate < trailingTimeWindow Or (CDate(scheduledEmail.FirstSendDate) < trailingTimeWindow And scheduledEmail.LastSentDate = "") Then
							'  Find out if we want to send this or cancel it.
							'internal ask module level boolean to see if we are asking right now - if so dump - don't just skip until later.
							saveNeeded = Ask(scheduledEmail, theShouldSendDate) Or saveNeeded
						ElseIf theShouldSendDate >= trailingTimeWindow And theShouldSendDate < leadingTimeWindow Then

							Dim result As Boolean
							' Per-recipient sends need the data table. It is rebuilt only when the
							' data file was written after the recorded build time; otherwise the
							' table already in GlobalShared.m_DataTable is reused as it stands.
							If scheduledEmail.SendToIndividuallyRecipients = True Then
								'****
								'Build data table if needed
								'***
								If scheduledEmail.SendToIndividuallyDataDateTime < IO.File.GetLastWriteTime(scheduledEmail.DataFilePath) Then

									' .csv and .txt files are read directly, and .xls and .xlsx go
									' through a temporary CSV that is deleted after reading. The
									' check ignores case through ToLower, and any other extension
									' leaves GlobalShared.m_DataTable unchanged.
									If Path.GetExtension(scheduledEmail.DataFilePath.ToLower) = ".csv" Or Path.GetExtension(scheduledEmail.DataFilePath.ToLower) = ".txt" Then
										GlobalShared.m_DataTable = GetDataTabletFromCSVFile(scheduledEmail.DataFilePath)
									ElseIf Path.GetExtension(scheduledEmail.DataFilePath.ToLower) = ".xls" Or Path.GetExtension(scheduledEmail.DataFilePath.ToLower) = ".xlsx" Then
										Dim anWorkingCSVFile As String = ConvertExcelToCSV(scheduledEmail.DataFilePath)
										GlobalShared.m_DataTable = GetDataTabletFromCSVFile(anWorkingCSVFile)
										YSUtil_DeleteFile(anWorkingCSVFile)
									End If

									' The table is also written as XML beside the template under
									' the template's base name, so a template Offer.oft in some
									' folder gives Offer.xml in that same folder. Any existing
									' copy is deleted before the new one is written.
									Dim folderPathString As String = Path.GetDirectoryName(scheduledEmail.TemplateFilePath)
									Dim fullPathString As String = Path.GetFullPath(scheduledEmail.TemplateFilePath).TrimEnd(Path.DirectorySeparatorChar)
									Dim fileNameWithoutExtension As String = Path.GetFileNameWithoutExtension(fullPathString)
									'  Save off the data in a .XML file so we can get the last publish date from the properties of the file
									'  Each time you change the number of contacts or the data source we will try an publish the email so there
									'  may not be a file to delete
									If File.Exists(folderPathString & "\" & fileNameWithoutExtension & ".xml") Then
										File.Delete(folderPathString & "\" & fileNameWithoutExtension & ".xml")
										SaveXMLEmailData(folderPathString & "\" & fileNameWithoutExtension & ".xml", GlobalShared.m_DataTable)
									Else
										SaveXMLEmailData(folderPathString & "\" & fileNameWithoutExtension & ".xml", GlobalShared.m_DataTable)
									End If
									' Recording the build time keeps later ticks from rebuilding
									' until the data file is written again.
									scheduledEmail.SendToIndividuallyDataDateTime = Date.Now
								End If
								'***
								'End of datatable creation
								'***

								result = scheduledEmail.SendEmailToIndividuallyRecipients(olApp, scheduledEmail.TemplateFilePath)
							Else
								' Both send paths return True on success, and only success changes
								' the stored state.
								result = scheduledEmail.SendEmail(olApp)
							End If

							If result Then
								' Any successful send marks the list for saving at the end of the
								' pass.
								saveNeeded = True

								'  The following is for the series
								Dim ri As RecurrenceInfo
								Dim seriesInfo As String
								seriesInfo = scheduledEmail.SeriesInfo
								ri = RecurrenceHelper.GetFriendlySeriesInfo(seriesInfo)
								' For a random series, the occurrence just sent is removed by
								' comparing the dates' string forms, and the series is rebuilt
								' from the remaining dates, starting at the first of them. For
								' dates A, B and C with B sent, A and C remain and the series
								' restarts at A; with none left, SeriesInfo becomes empty.
								If ri.RecurrenceType = RecurrenceType.Random Then
									Dim rv As RecurrenceValues = RecurrenceHelper.GetRecurrenceValues(seriesInfo)
									Dim index As Integer
									Dim list As New List(Of String)
									For Each date1 As Date In rv.Values
										index += 1
										If theShouldSendDate.ToString = date1.ToString Then

										Else
											list.Add(date1.ToString)
										End If
									Next
									If list.Count <> 0 Then
										Dim rp As New RandomRecurrenceSettings(CDate(list(0)))
										Dim vals As RecurrenceValues = rp.GetValues(list.ToArray)
										scheduledEmail.SeriesInfo = vals.GetSeriesInfo
									Else
										scheduledEmail.SeriesInfo = ""
									End If
								End If
								WriteToLog("Timer.Tick", "ScheduledEmail.LastSentDate: " & scheduledEmail.LastSentDate.ToString)
							Else
								' here wee need to check if a retry is needed - retries for so many min on this as schedule
								If scheduledEmail.Retries > 0 Then '1 is zero, 2 is 1, 4 is 2
									' A failed send with retries configured is handed to the retry
									' helper, which starts its own timer. The failure alone does
									' not set saveNeeded.
									m_retryEmail.ScheduledEmail = scheduledEmail
									m_retryEmail.SetTimer()
								End If
							End If
							'ignore past items > x min past
						Else
							'leave item until it's time
						End If
					End If

					' A local declared inside a loop body keeps its value between passes of the
					' loop, so this reset stops a "Series Ended" email from inheriting the
					' previous email's date.
					theShouldSendDate = Nothing
					scheduledEmail = Nothing
				Next

				' Saving happens once per pass, and only when something was sent, cancelled or
				' re-based.
				If saveNeeded = True Then
					scheduledEmails.Save()
				End If
			End If
		End If
		scheduledEmail = Nothing
		scheduledEmails = Nothing
		olApp = Nothing
		m_timer.StartTimer()
		Exit Sub

Catch_Exception:
		YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOK, "RecurringEmailPro.Timer.Tick")
		' What this tick already sent or decided is still saved, so it is not sent again.
		If saveNeeded = True Then scheduledEmails.Save()
		' The timer restarts even after an error, so one failing item stops only this pass and not
		' later ones; whatever this pass already changed is saved first.
		m_timer.StartTimer()
	End Sub

	''' <summary>
	''' Handles one late email. It decides whether to send or cancel from the apply-to-all answer,
	''' the DoNotPrompt and LateEmailSendOptions settings, or a Yes/No dialog, then carries the
	''' decision out. It returns True when the email's state changed (a successful send or a cancel)
	''' so the tick saves the list. A failed send or a call made while already asking returns False,
	''' and an error returns whatever was set before it.
	''' </summary>
	Private Function Ask(ByVal scheduledEmail As CScheduledEmail, ByVal theShouldSendDate As Date) As Boolean
		On Error GoTo Catch_Exception
		Dim returnVal As Boolean = False
		Dim aQuestion As String
		Dim dontAsk As Boolean = GetSetting(YSUtil_GetAppTitle(), "RecurringEmailPro", "DoNotPrompt", "False")
		' Any LateEmailSendOptions value other than "Never", including a missing one, counts as
		' Always.
		Dim theLateEmailSendSetting As GlobalShared.LateEmailSendOptions = CInt(IIf(GetSetting(YSUtil_GetAppTitle(), "RecurringEmailPro", "LateEmailSendOptions", "Always") = "Never", GlobalShared.LateEmailSendOptions.Never, GlobalShared.LateEmailSendOptions.Always))

		WriteToLog("Ask", "Currently asking: " & m_currentlyAsking)
		WriteToLog("LateEmailSendSettings", "DoNotPrompt = " & Convert.ToString(dontAsk) & " LateEmailSendOptions = " & Convert.ToString(CInt(theLateEmailSendSetting)))

		If m_currentlyAsking = False Then
			m_currentlyAsking = True
			Dim aResponse As Integer
			' Names longer than 50 characters are cut to 50 and ended with "..." in the prompt
			' text.
			If Len(scheduledEmail.Name) > 50 Then
				aQuestion = "Scheduled Send Date: " & theShouldSendDate.ToString & vbCrLf & "Subject: " & scheduledEmail.Name.Substring(0, 50) & "..." & vbCrLf & vbCrLf & "Note: The send time for this email has passed.  Do you still want to send it?"
			Else
				aQuestion = "Scheduled Send Date: " & theShouldSendDate.ToString & vbCrLf & "Subject: " & scheduledEmail.Name & vbCrLf & vbCrLf & "Note: The send time for this email has passed.  Do you still want to send it?"
			End If
			' Once the user has ticked apply-to-all earlier in this pass, that answer is reused
			' with no dialog and no settings lookup.
			If m_applyToAll = True Then
				aResponse = m_applyToAllResponse
			Else
				' With DoNotPrompt set, no dialog appears: Always sends the late email and Never
				' cancels it.
				If dontAsk = True Then
					If theLateEmailSendSetting = GlobalShared.LateEmailSendOptions.Always Then
						aResponse = m_responseYes
					Else
						aResponse = m_responseNo
					End If
				Else
					' The cursor shows the default arrow while the modal dialog is up and goes
					' back to the wait cursor once it closes.
					Cursor.Current = Cursors.Default
					Dim frmYesNoPrompt As New frmYesNoPrompt
					frmYesNoPrompt.lblWindowMessage.Text = aQuestion
					frmYesNoPrompt.ShowDialog()
					aResponse = frmYesNoPrompt.Response
					WriteToLog("Ask", "Email is late...")
					WriteToLog("Ask", aQuestion)
					WriteToLog("Ask", "user selected " & CStr(aResponse) & " (Yes send it=1)")
					m_applyToAll = frmYesNoPrompt.ApplyToAll
					If m_applyToAll = True Then
						m_applyToAllResponse = aResponse
						WriteToLog("Ask", "and apply the selection to all late emails for this period")
					End If
					frmYesNoPrompt.Dispose()
					frmYesNoPrompt = Nothing
					Cursor.Current = Cursors.WaitCursor
				End If
			End If
			' The send path repeats the tick's steps: the data-table refresh, the send, the
			' random-series re-base and the retry hand-off. Any response other than m_responseYes,
			' including the dialog's No, takes the cancel path.
			If aResponse = m_responseYes Then
				WriteToLog("Ask", "Email is late...user selected to send anyway")
				Dim olApp As Outlook.Application = GlobalShared.m_engine.olApp
				Dim result As Boolean

				If scheduledEmail.SendToIndividuallyRecipients = True Then
					If scheduledEmail.SendToIndividuallyDataDateTime < IO.File.GetLastWriteTime(scheduledEmail.DataFilePath) Then

						If Path.GetExtension(scheduledEmail.DataFilePath.ToLower) = ".csv" Or Path.GetExtension(scheduledEmail.DataFilePath.ToLower) = ".txt" Then
							GlobalShared.m_DataTable = GetDataTabletFromCSVFile(scheduledEmail.DataFilePath)
						ElseIf Path.GetExtension(scheduledEmail.DataFilePath.ToLower) = ".xls" Or Path.GetExtension(scheduledEmail.DataFilePath.ToLower) = ".xlsx" Then
							Dim anWorkingCSVFile As String = ConvertExcelToCSV(scheduledEmail.DataFilePath)
							GlobalShared.m_DataTable = GetDataTabletFromCSVFile(anWorkingCSVFile)
							YSUtil_DeleteFile(anWorkingCSVFile)
						End If

						Dim folderPathString As String = Path.GetDirectoryName(scheduledEmail.TemplateFilePath)
						Dim fullPathString As String = Path.GetFullPath(scheduledEmail.TemplateFilePath).TrimEnd(Path.DirectorySeparatorChar)
						Dim fileNameWithoutExtension As String = Path.GetFileNameWithoutExtension(fullPathString)
						'  Save off the data in a .XML file so we can get the last publish date from the properties of the file
						'  Each time you change the number of contacts or the data source we will try an publish the email so there
						'  may not be a file to delete
						If File.Exists(folderPathString & "\" & fileNameWithoutExtension & ".xml") Then
							File.Delete(folderPathString & "\" & fileNameWithoutExtension & ".xml")
							SaveXMLEmailData(folderPathString & "\" & fileNameWithoutExtension & ".xml", GlobalShared.m_DataTable)
						Else
							SaveXMLEmailData(folderPathString & "\" & fileNameWithoutExtension & ".xml", GlobalShared.m_DataTable)
						End If
						scheduledEmail.SendToIndividuallyDataDateTime = Date.Now
					End If

					result = scheduledEmail.SendEmailToIndividuallyRecipients(olApp, scheduledEmail.TemplateFilePath)
				Else
					result = scheduledEmail.SendEmail(olApp)
				End If

				If result Then
					returnVal = True
					Dim ri As RecurrenceInfo
					Dim seriesInfo As String
					seriesInfo = scheduledEmail.SeriesInfo
					ri = RecurrenceHelper.GetFriendlySeriesInfo(seriesInfo)
					If ri.RecurrenceType = RecurrenceType.Random Then
						Dim rv As RecurrenceValues = RecurrenceHelper.GetRecurrenceValues(seriesInfo)
						Dim index As Integer
						Dim list As New List(Of String)
						For Each date1 As Date In rv.Values
							index += 1
							If theShouldSendDate.ToString = date1.ToString Then

							Else
								list.Add(date1.ToString)
							End If
						Next
						If list.Count <> 0 Then
							Dim rp As New RandomRecurrenceSettings(CDate(list(0)))
							Dim vals As RecurrenceValues = rp.GetValues(list.ToArray)
							scheduledEmail.SeriesInfo = vals.GetSeriesInfo
						Else
							scheduledEmail.SeriesInfo = ""
						End If
					End If
				Else
					If scheduledEmail.Retries > 0 Then '1 is zero, 2 is 1, 4 is 2
						m_retryEmail.ScheduledEmail = scheduledEmail
						m_retryEmail.SetTimer()
					End If
				End If
				olApp = Nothing
			Else
				WriteToLog("Timer.Tick", "Email is late...cancelling sending at user request")
				' A cancel is recorded like a send made now. It fills LastSentDate, which the
				' tick's late check on a past first send date requires to be empty.
				scheduledEmail.CancelledLastSend = True
				scheduledEmail.LastSentDate = Now()
				returnVal = True
			End If
		End If
		' The guard is released on both the normal exit and the error exit.
		m_currentlyAsking = False
		Return returnVal

Catch_Exception:
		YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOK, "RecurringEmailPro.Ask")
		m_currentlyAsking = False
		Return returnVal
	End Function

	''' <summary>
	''' Messages are dropped, not queued, while no engine is set, which covers any call before
	''' startup stores it and after shutdown clears it.
	''' </summary>
	Private Sub WriteToLog(ByVal functionName As String, ByVal msg As String)
		If GlobalShared.m_engine Is Nothing = False Then
			GlobalShared.m_engine.WriteToLog(Me, functionName, msg)
		End If
	End Sub


End Class
