' Starts the module as the engine does, on a mailbox and settings of its own, and answers the boxes
' that it shows so that no run waits on a person.
Imports System.Reflection
Imports System.Threading
Imports ElnetoInterfaceEngine
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports RecurringEmailPro.RecurringEmailProShared

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test creates one in a Using block; Dispose stops the module and deletes the folder.
''' </summary>
Public Class Harness
    Implements IDisposable
    ''' <summary>
    ''' A new temp folder per harness, ending in a separator so that names can be appended directly;
    ''' Dispose deletes it with all its contents.
    ''' </summary>
    Public ReadOnly Folder As String
    Public ReadOnly OlApp As Outlook.Application
    Public ReadOnly AddIn As IModuleAPI
    ''' <summary>
    ''' The application name under which every setting here is saved and read.
    ''' </summary>
    Public ReadOnly Title As String
    ''' <summary>Titles of the boxes answered so far.</summary>
    Public ReadOnly Boxes As New List(Of String)
    ''' <summary>Texts of the message boxes answered so far.</summary>
    Public ReadOnly Texts As New List(Of String)
    ''' <summary>
    ''' Keyed by window title; each answer is removed when used, so it applies only once.
    ''' </summary>
    Private ReadOnly m_answers As New Dictionary(Of String, String)
    ''' <summary>
    ''' Runs on the UI thread, so boxes are answered only while messages are pumped, as in Pump or a
    ''' modal loop.
    ''' </summary>
    Private WithEvents m_answerTimer As New System.Windows.Forms.Timer With {.Interval = 50}

    ''' <summary>
    ''' With start False, only the mailbox, engine and settings are set up; AddIn stays Nothing, so
    ''' Tick cannot be used.
    ''' </summary>
    Public Sub New(Optional ByVal start As Boolean = True)
        Folder = Path.Combine(Path.GetTempPath(), "mailbox" & Guid.NewGuid().ToString("N").Substring(0, 8)) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(Folder)
        File.WriteAllText(Folder & "Accounts.txt", "me@example.com" & vbLf & "sales@example.com" & vbLf)
        ' Sales Team has no address of its own; its Members cell lists Ann and Bob, separated by a
        ' semicolon.
        File.WriteAllText(Folder & "Contacts.csv", "FullName,FirstName,LastName,JobTitle,CompanyName,Email1Address,Members" & vbLf &
                          "Ann Smith,Ann,Smith,Buyer,Acme Ltd,ann@example.com," & vbLf &
                          "Bob Jones,Bob,Jones,Engineer,Widgets Inc,bob@example.com," & vbLf &
                          "Sales Team,,,,,,ann@example.com;bob@example.com" & vbLf)
        OlApp = New Outlook.Application(Folder)
        Dim engine As Object = New CEngine(OlApp)
        Title = ElnetoShared.YSUtil_GetAppTitle()
        ' Points the module's data folder at this harness's folder, where the tests then find the
        ' schedule file and the log.
        SaveSetting(Title, "ElnetoSoftware", "AppDataFolder", Folder)
        m_answerTimer.Start()
        If start Then
            AddIn = CreateObject("CRecurringEmailPro_NET.CRecurringEmailPro")
            AddIn.YSStartup(engine)
            AddIn.YSSendMessage("SC")
            AddIn.YSExplorerOpen(OlApp.ActiveExplorer())
        End If
    End Sub

    Public Sub Setting(ByVal key As String, ByVal value As String)
        SaveSetting(Title, "RecurringEmailPro", key, value)
    End Sub

    ''' <summary>The next box or window with this title is answered with this button.</summary>
    Public Sub Answer(ByVal boxTitle As String, ByVal button As String)
        m_answers(boxTitle) = button
    End Sub

    Private Sub m_answerTimer_Tick(sender As Object, e As EventArgs) Handles m_answerTimer.Tick
        ' Walks a copy of the open forms, because clicking a button can close a form and change
        ' the collection.
        For Each form As Form In System.Windows.Forms.Application.OpenForms.Cast(Of Form).ToArray()
            ' A Tag marks a form that belongs to the test itself, as in WhileADialogIsOpen, and
            ' such a form must not be answered.
            If Not form.Visible OrElse form.Tag IsNot Nothing Then Continue For
            Dim wanted As String = Nothing
            If m_answers.TryGetValue(form.Text, wanted) Then
                m_answers.Remove(form.Text)
            ElseIf form.Modal Then
                wanted = ""
            Else
                Continue For
            End If
            Boxes.Add(form.Text)
            ' Only forms that have this private field contribute a text.
            Dim text = form.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            If text IsNot Nothing Then Texts.Add(CStr(text.GetValue(form)))
            Dim buttons = Descendants(form).OfType(Of Button)().ToList()
            Dim choice = buttons.FirstOrDefault(Function(b) b.Text.Replace("&", "") = wanted)
            If choice Is Nothing AndAlso wanted <> "" Then
                form.Controls.OfType(Of CheckBox)().ToList().ForEach(Sub(c) c.Checked = wanted.Contains("all"))
                ' Otherwise takes a button whose text begins the answer, after ticking every check
                ' box if the answer contains "all". For example, "Yes to all" ticks the boxes and
                ' presses "Yes".
                choice = buttons.FirstOrDefault(Function(b) wanted.StartsWith(b.Text.Replace("&", "")))
            End If
            ' Falls back to the first button, or closes a form that has none.
            If choice IsNot Nothing Then choice.PerformClick() Else If buttons.Count > 0 Then buttons(0).PerformClick() Else form.Close()
        Next
    End Sub

    Private Shared Function Descendants(ByVal parent As Control) As IEnumerable(Of Control)
        ' Recursive, so buttons inside panels are found too.
        Return parent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(Descendants(c)))
    End Function

    ''' <summary>Pumps the window messages until the condition holds or the time is up.</summary>
    Public Shared Function Pump(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 20) As Boolean
        ' The condition is checked once more after the deadline, so the result reflects the last
        ' state; a condition of False turns this into a plain wait of the given seconds.
        Dim deadline As Date = Now.AddSeconds(seconds)
        While Not condition() AndAlso Now < deadline
            System.Windows.Forms.Application.DoEvents()
            Thread.Sleep(10)
        End While
        Return condition()
    End Function

    ''' <summary>Runs the action while a modal window of the test is open, as when Outlook shows a dialog.</summary>
    Public Shared Sub WhileADialogIsOpen(ByVal action As Action)
        ' Tagged so that the answer timer skips it.
        Using busy As New Form With {.Tag = "busy"}
            ' The action runs once the modal loop has started; closing the form afterwards ends
            ' ShowDialog.
            AddHandler busy.Shown, Sub()
                                       action()
                                       busy.Close()
                                   End Sub
            busy.ShowDialog()
        End Using
    End Sub

    ''' <summary>Runs the scheduler's timer tick.</summary>
    Public Sub Tick()
        ' Calls the add-in's private timer handler by reflection, synchronously on the test
        ' thread, instead of waiting for the add-in's own timer.
        AddIn.GetType().GetMethod("m_timer_Tick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(AddIn, Nothing)
    End Sub

    Public Function Template(ByVal name As String, ByVal recipients As String, ByVal body As String, Optional ByVal contentType As String = "text/plain") As String
        Directory.CreateDirectory(Folder & "Templates")
        Dim fileName As String = Folder & "Templates" & Path.DirectorySeparatorChar & name & ".oft"
        ' The sender's display name holds an ampersand and escaped quotes; a blank line ends the
        ' headers, and the body follows in UTF-8.
        File.WriteAllText(fileName, "From: ""Me & \""Co\"""" <me@example.com>" & vbCrLf & "To: " & recipients & vbCrLf & "Subject: " & name & vbCrLf &
                          "Content-Type: " & contentType & "; charset=utf-8" & vbCrLf & vbCrLf & body & vbCrLf)
        Return fileName
    End Function

    ''' <summary>An email whose first send falls in the window of the next tick.</summary>
    Public Function Email(ByVal templateFile As String, Optional ByVal minutesFromNow As Integer = 1) As CScheduledEmail
        Dim scheduled As New CScheduledEmail With {.TemplateFilePath = templateFile, .LastSentDate = "", .SeriesInfo = ""}
        Dim now As Date = Date.Now
        ' Drops the seconds and adds the minutes: at 10:15:42 with the default of one minute, this
        ' gives 10:16:00, stored as text in the current culture's format.
        scheduled.FirstSendDate = now.AddSeconds(-now.Second).AddMinutes(minutesFromNow).ToString()
        Return scheduled
    End Function

    Public Function Schedule(ByVal ParamArray emails As CScheduledEmail()) As CScheduledEmails
        Dim scheduledEmails As New CScheduledEmails
        ' Existing entries are loaded first, so each call adds to the schedule instead of
        ' replacing it.
        scheduledEmails.Load()
        For Each scheduled As CScheduledEmail In emails
            scheduledEmails.Add(scheduled)
        Next
        scheduledEmails.Save()
        Return scheduledEmails
    End Function

    Public Function Reload() As CScheduledEmails
        Dim scheduledEmails As New CScheduledEmails
        scheduledEmails.Load()
        Return scheduledEmails
    End Function

    Public Function Sent(Optional ByVal mailFolder As String = "Sent Items") As MimeKit.MimeMessage()
        ' Sorted by file name so that repeated calls list the messages in the same order.
        Return Directory.GetFiles(Folder & mailFolder, "*.eml").OrderBy(Function(f) f).Select(Function(f) MimeKit.MimeMessage.Load(f)).ToArray()
    End Function

    ''' <summary>The text of each sent message by its recipient.</summary>
    Public Function Bodies() As Dictionary(Of String, String)
        ' Keyed by the single To address; a second message to the same address makes ToDictionary
        ' throw, which fails the test.
        Return Sent().ToDictionary(Function(m) m.To.Mailboxes.Single().Address, Function(m) m.TextBody.Trim())
    End Function

    Public Function Log() As String
        Return File.ReadAllText(Folder & "ElnetoSoftware.log")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A campaign's worker reports its end to the window; that report is let in before the windows go.
        Dim worker As ComponentModel.BackgroundWorker = RecurringEmailPro.ThreadWork.m_backgroundProcessCopy
        ' Waits up to twenty seconds for the worker captured here to finish.
        Pump(Function() worker Is Nothing OrElse Not worker.IsBusy)
        For Each form As Form In System.Windows.Forms.Application.OpenForms.Cast(Of Form).ToArray()
            ' Disposes every form still open, including any the module left.
            form.Dispose()
        Next
        If AddIn IsNot Nothing Then AddIn.YSShutdown()
        ' Clears the module's shared state so that the next harness starts without it.
        RecurringEmailPro.ThreadWork.m_state = Nothing
        m_answerTimer.Dispose()
        ' Deletes the folder and everything the run wrote into it.
        Directory.Delete(Folder, True)
    End Sub
End Class
