Imports RecurringEmailPro.RecurringEmailProShared

''' <summary>
''' Tests per-recipient campaigns whose addresses come from the template itself, with each message's
''' tags filled from the harness contacts.
''' </summary>
Public Class CampaignTests

    ''' <summary>
    ''' Builds a campaign from a template whose first send falls inside the next tick. DataFilePath
    ''' names a file these tests never write, so every field must come from the contacts or from the
    ''' tag's default. Callers still have to Schedule and Tick.
    ''' </summary>
    Private Shared Function Campaign(ByVal h As Harness, ByVal recipients As String, ByVal body As String) As CScheduledEmail
        Dim scheduled As CScheduledEmail = h.Email(h.Template("Campaign", recipients, body))
        scheduled.SendToIndividuallyRecipients = True
        scheduled.DataFilePath = h.Folder & "none.csv"
        scheduled.SendToIndividuallyDataDateTime = Date.Now
        Return scheduled
    End Function

    <Fact>
    Public Sub CampaignFromTheTemplateRecipientsSendsOneMessageEachWithContactFields()
        Using h As New Harness
            ' The empty group "Sales Team:;" matches the contact list whose members are Ann and
            ' Bob, so together with zed the campaign yields three messages. Ann and Bob take their
            ' first name and company from the contacts; zed has no contact, so both tags fall back
            ' to their defaults.
            Dim scheduled = Campaign(h, "Sales Team:;, zed@example.com", "Dear [Substitute: First Name, Default: ""Customer""] of [Substitute: Company Name, Default: ""your company""]")
            File.WriteAllText(h.Folder & "figures.txt", "1 2 3")
            ' The folder's contents are expected on every message as well as the listed file, so
            ' each message carries two attachments.
            Directory.CreateDirectory(h.Folder & "Outgoing")
            File.WriteAllText(h.Folder & "Outgoing" & Path.DirectorySeparatorChar & "notes.txt", "notes")
            scheduled.SendTheseFiles = New ObjectModel.Collection(Of String) From {h.Folder & "figures.txt"}
            scheduled.SendThisFolder = h.Folder & "Outgoing"
            scheduled.BCCWanted = True
            scheduled.BCCRecipient = "boss@example.com"
            ' This is one of the two accounts the harness lists, and every message is expected to
            ' leave from it.
            scheduled.SendUsingAccount = "sales@example.com"
            h.Schedule(scheduled)
            h.Tick()
            ' Waits up to the default twenty seconds for exactly three files in Sent Items; a
            ' fourth would also make the condition fail.
            Assert.True(Harness.Pump(Function() h.Sent().Length = 3))
            Dim sent = h.Bodies()
            Assert.Equal("Dear Ann of Acme Ltd", sent("ann@example.com"))
            Assert.Equal("Dear Bob of Widgets Inc", sent("bob@example.com"))
            Assert.Equal("Dear Customer of your company", sent("zed@example.com"))
            Assert.All(h.Sent(), Sub(m) Assert.Equal("boss@example.com", m.Bcc.Mailboxes.Single().Address))
            Assert.All(h.Sent(), Sub(m) Assert.Equal("sales@example.com", m.From.Mailboxes.Single().Address))
            ' Attachment names are sorted before comparing, so their order in the message does not
            ' matter.
            Assert.All(h.Sent(), Sub(m) Assert.Equal({"figures.txt", "notes.txt"}, m.Attachments.Select(Function(a) a.ContentDisposition.FileName).OrderBy(Function(n) n)))
            ' The campaign writes a text log named after the template into the data folder, and
            ' that log must record Bob's send.
            Assert.Contains("Successfully sent to bob@example.com", File.ReadAllText(h.Folder & "Campaign.txt"))
            Assert.Equal("Completed", GetSetting(h.Title, "RecurringEmailPro", "SendState"))
            ' After a completed campaign the stored recipient position reads -1 and the state
            ' reads Completed.
            Assert.Equal("-1", GetSetting(h.Title, "RecurringEmailPro", "RecipientIndex"))
            ' No box of any kind was answered during the run.
            Assert.Empty(h.Boxes)
        End Using
    End Sub

    ''' <summary>
    ''' Checks that an RTF body in code page 1252 comes through substitution with its accented
    ''' character intact.
    ''' </summary>
    <Fact>
    Public Sub RtfCampaignKeepsTheAccentedCharacters()
        Using h As New Harness
            Directory.CreateDirectory(h.Folder & "Templates")
            ' In code page 1252 the accented e is a single byte, so the decoded bytes can be
            ' compared exactly.
            Dim rtf As Byte() = Text.Encoding.GetEncoding(1252).GetBytes("{\rtf1\ansi\ansicpg1252 Caf" & ChrW(233) & " for [Substitute: First Name, Default: ""you""]}")
            ' The template declares an application/rtf body in base64 and is addressed to Ann, so
            ' the tag takes her first name from the contacts.
            File.WriteAllText(h.Folder & "Templates" & Path.DirectorySeparatorChar & "Menu.oft", "From: me@example.com" & vbCrLf & "To: ann@example.com" & vbCrLf & "Subject: Menu" & vbCrLf &
                              "Content-Type: application/rtf" & vbCrLf & "Content-Transfer-Encoding: base64" & vbCrLf & vbCrLf & Convert.ToBase64String(rtf) & vbCrLf)
            Dim scheduled As CScheduledEmail = h.Email(h.Folder & "Templates" & Path.DirectorySeparatorChar & "Menu.oft")
            scheduled.SendToIndividuallyRecipients = True
            scheduled.DataFilePath = h.Folder & "none.csv"
            scheduled.SendToIndividuallyDataDateTime = Date.Now
            h.Schedule(scheduled)
            h.Tick()
            Assert.True(Harness.Pump(Function() h.Sent().Length = 1))
            ' The RTF body travels as a part named body.rtf; Single fails unless there is exactly
            ' one.
            Dim sent As MimeKit.MimePart = h.Sent().Single().Attachments.OfType(Of MimeKit.MimePart)().Single(Function(a) a.FileName = "body.rtf")
            Using body As New MemoryStream
                sent.Content.DecodeTo(body)
                ' Decoding with the same code page must give back the accented character and "Ann"
                ' in place of the tag.
                Assert.Equal("{\rtf1\ansi\ansicpg1252 Caf" & ChrW(233) & " for Ann}", Text.Encoding.GetEncoding(1252).GetString(body.ToArray()))
            End Using
        End Using
    End Sub
End Class

''' <summary>
''' Tests campaigns whose recipients and tag values come from a data file whose first row is a
''' header.
''' </summary>
Public Class DataFileCampaignTests

    ''' <summary>
    ''' Column 2 and Column 3 refer to data columns by position, while the tail lets a test add a
    ''' tag that names a column by its header. For HTML the quotes around defaults become &amp;quot;
    ''' inside the paragraph. The template is addressed to Bob, and UseDataAddresses adds each data
    ''' row's address on top of him.
    ''' </summary>
    Private Shared Function DataCampaign(ByVal h As Harness, ByVal dataFile As String, Optional ByVal html As Boolean = False, Optional ByVal tail As String = "") As CScheduledEmail
        Dim body As String = "Hi [Substitute: Column 2, Default: ""friend""] in [Substitute: Column 3, Default: ""town""]" & tail
        If html Then body = "<p>" & body.Replace("""", "&quot;") & "</p>"
        Dim scheduled As CScheduledEmail = h.Email(h.Template("Offer", "bob@example.com", body, If(html, "text/html", "text/plain")))
        scheduled.SendToIndividuallyRecipients = True
        scheduled.UseDataAddresses = True
        scheduled.DataFilePath = dataFile
        scheduled.SendToIndividuallyDataPath = h.Folder & "Templates" & Path.DirectorySeparatorChar & "Offer.xml"
        Return scheduled
    End Function

    <Fact>
    Public Sub CsvCampaignAddsTheDataAddressesOnceAndFillsTheColumns()
        Using h As New Harness
            ' Ann's row appears twice and Carl's R&D cell is empty. Expected: three messages (Ann
            ' once, Carl, and Bob from the template). Column 2 is Name and Column 3 is City;
            ' Carl's empty cell takes the "office" default, and Bob has no row, so every one of
            ' his tags takes its default.
            File.WriteAllText(h.Folder & "customers.csv", "Email,Name,City,R&D" & vbLf & "ann@example.com,Annie,Oslo,lab" & vbLf & "carl@example.com,Carl,Rome," & vbLf & "ann@example.com,Annie,Oslo,lab" & vbLf)
            ' The activation count is read before the run and again after it, and the run must
            ' lower it by four.
            Dim before As Integer = New ElnetoRegistration.CActivation("RecurringEmailPro", 76).IsTrialCountDone("", "", 76)
            h.Schedule(DataCampaign(h, h.Folder & "customers.csv", False, " ([Substitute: Column R&D, Default: ""office""])"))
            h.Tick()
            Assert.True(Harness.Pump(Function() h.Sent().Length = 3))
            Dim sent = h.Bodies()
            Assert.Equal("Hi Annie in Oslo (lab)", sent("ann@example.com"))
            Assert.Equal("Hi Carl in Rome (office)", sent("carl@example.com"))
            Assert.Equal("Hi friend in town (office)", sent("bob@example.com"))
            Assert.Equal(before - 4, New ElnetoRegistration.CActivation("RecurringEmailPro", 76).IsTrialCountDone("", "", 76))
            ' The file given as SendToIndividuallyDataPath must exist once the campaign has run.
            Assert.True(File.Exists(h.Folder & "Templates" & Path.DirectorySeparatorChar & "Offer.xml"))
            ' Joined into one string so that any captured box text shows up in the failure
            ' message.
            Assert.Equal("", String.Join("|", h.Texts))
            Assert.Empty(h.Boxes)
        End Using
    End Sub

    <Fact>
    Public Sub PreviewGoesToTheFirstRecipientWithAnAddress()
        Using h As New Harness
            ' A single data row, so Carl is the only address the data adds.
            File.WriteAllText(h.Folder & "customers.csv", "Email,Name" & vbLf & "carl@example.com,Carl" & vbLf)
            Dim scheduled = DataCampaign(h, h.Folder & "customers.csv")
            scheduled.DisplayBeforeSending = True
            ' The template's first recipient is a name that resolves to no address.
            h.Template("Offer", "Nobody:;", "Hi [Substitute: Column 2, Default: ""friend""]")
            h.Schedule(scheduled)
            ' The preview window is answered with Yes before the tick that opens it.
            h.Answer("Start Sending?", "Yes")
            h.Tick()
            ' Only Carl receives a message, because the template's entry yields no address.
            Assert.True(Harness.Pump(Function() h.Sent().Length = 1))
            Assert.Equal("Hi Carl", h.Bodies()("carl@example.com"))
            ' The preview was the only box, so no error box appeared when the first recipient had
            ' no address.
            Assert.Equal({"Start Sending?"}, h.Boxes)
        End Using
    End Sub

    <Fact>
    Public Sub ExcelWorkbookFeedsAnHtmlCampaign()
        Using h As New Harness
            ' The workbook is read from a data folder beside the test binaries, and its rows are
            ' expected to make three messages in total, Carl's among them.
            Dim scheduled = DataCampaign(h, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "Customers.xlsx"), True)
            h.Schedule(scheduled)
            h.Tick()
            Assert.True(Harness.Pump(Function() h.Sent().Length = 3))
            ' Bodies reads the plain-text part, so an HTML campaign must also carry its text
            ' without the markup.
            Assert.Equal("Hi Carl in Rome", h.Bodies()("carl@example.com"))
            Assert.Contains("<p>Hi Carl in Rome</p>", h.Sent().Single(Function(m) m.To.ToString().Contains("carl")).HtmlBody)
            ' No CSV copy of the workbook may be left beside it afterwards.
            Assert.False(File.Exists(scheduled.DataFilePath & ".csv"))
        End Using
    End Sub
End Class

''' <summary>
''' Tests pausing, resuming and cancelling a running campaign, both through its progress window and
''' through host messages.
''' </summary>
Public Class CampaignControlTests
    ''' <summary>
    ''' Title of the progress window; answering it with a button's text presses that button when the
    ''' window shows.
    ''' </summary>
    Const ProgressTitle As String = "Sending..."

    ''' <summary>
    ''' Schedules a three-recipient campaign. secondsBetween becomes the delay between messages;
    ''' with one second, a pause or cancel can land before all three are sent.
    ''' </summary>
    Private Shared Function Start(ByVal h As Harness, Optional ByVal secondsBetween As Integer = 0) As CScheduledEmail
        Dim scheduled As CScheduledEmail = h.Email(h.Template("Control", "ann@example.com, bob@example.com, zed@example.com", "Hello [Substitute: First Name, Default: ""there""]"))
        scheduled.SendToIndividuallyRecipients = True
        scheduled.DataFilePath = h.Folder & "none.csv"
        scheduled.SendToIndividuallyDataDateTime = Date.Now
        scheduled.PerformSendReceiveEveryNMessagesDelay = secondsBetween
        h.Schedule(scheduled)
        Return scheduled
    End Function

    ''' <summary>Pauses the campaign at its first message and closes its window.</summary>
    Private Shared Sub PauseAndCloseTheWindow(ByVal h As Harness)
        Start(h, 1)
        ' The progress window is answered with Pause the first time it appears.
        h.Answer(ProgressTitle, "Pause Sending")
        h.Tick()
        ' With the window closed, the campaign stays paused and nothing shows it; callers bring
        ' the window back with a host message.
        ProgressWindow().Close()
    End Sub

    Private Shared Function ProgressWindow() As Form
        ' Returns Nothing when the window is closed or hidden, which lets Pump wait for it to go
        ' away.
        Return System.Windows.Forms.Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Name = "frmBackgroundProgress" AndAlso f.Visible)
    End Function

    <Theory>
    <InlineData("Yes", 3)>
    <InlineData("No", 0)>
    Public Sub FirstMessagePreviewStartsOrCancelsTheCampaign(ByVal answer As String, ByVal sentCount As Integer)
        Using h As New Harness
            Start(h)
            ' The stored schedule is reloaded and edited after Start saved it, so the tick reads
            ' the preview, BCC and attachment settings.
            Dim emails = h.Reload()
            emails.Item(0).DisplayBeforeSending = True
            emails.Item(0).BCCWanted = True
            emails.Item(0).BCCRecipient = "boss@example.com"
            File.WriteAllText(h.Folder & "price list.txt", "prices")
            emails.Item(0).SendTheseFiles = New ObjectModel.Collection(Of String) From {h.Folder & "price list.txt"}
            emails.Item(0).DeleteFilesAfterSend = True
            emails.Save()
            h.Answer("Start Sending?", answer)
            h.Tick()
            ' The Pump result is not asserted; the exact counts are checked below once sending and
            ' the window have finished.
            Harness.Pump(Function() h.Sent().Length = sentCount AndAlso ProgressWindow() Is Nothing)
            Assert.Equal(sentCount, h.Sent().Length)
            ' The BCC is logged as added whether or not the campaign goes on.
            Assert.Contains("Successfully added boss@example.com as a recipient", h.Log())
            Assert.Equal(sentCount = 0, h.Reload().Item(0).CancelledLastSend)
            ' The attachment is deleted after sending, and kept when the campaign is cancelled at
            ' the preview.
            Assert.Equal(sentCount = 0, File.Exists(h.Folder & "price list.txt"))
            ' The preview must not leave an inspector open.
            Assert.Null(h.OlApp.ActiveInspector())
        End Using
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub PauseThenResumeFinishesTheCampaign(ByVal beforeThePausedRunStops As Boolean)
        Using h As New Harness
            Start(h, 1)
            h.Answer(ProgressTitle, "Pause Sending")
            ' Resume may come as soon as the pause is saved, while the run still waits between messages.
            Using resumeTimer As New System.Windows.Forms.Timer With {.Interval = 10, .Enabled = beforeThePausedRunStops}
                AddHandler resumeTimer.Tick, Sub()
                                                 ' Waits until the pause is stored, then stops itself
                                                 ' so that the click happens only once.
                                                 If GetSetting(h.Title, "RecurringEmailPro", "SendState") <> "Paused" Then Return
                                                 resumeTimer.Stop()
                                                 CType(ProgressWindow().Controls.Find("cmdResume", True).Single(), Button).PerformClick()
                                             End Sub
                h.Tick()
            End Using
            If Not beforeThePausedRunStops Then
                ' With one second between messages, at most one message can have left before the
                ' pause.
                Assert.InRange(h.Sent().Length, 0, 1)
                Assert.Equal("Paused", GetSetting(h.Title, "RecurringEmailPro", "SendState"))
                ' The window's label must show the paused state before Resume is pressed.
                Assert.True(Harness.Pump(Function() ProgressWindow().Controls.Find("lblProgressValue", True).Single().Text = "Paused..."))
                CType(ProgressWindow().Controls.Find("cmdResume", True).Single(), Button).PerformClick()
            End If
            Assert.True(Harness.Pump(Function() h.Sent().Length = 3))
            ' Pumps two more seconds so that any extra message would be written before the exact
            ' list is checked.
            Harness.Pump(Function() False, 2)
            ' The sorted addresses show each recipient exactly once, with no resend after the
            ' resume.
            Assert.Equal({"ann@example.com", "bob@example.com", "zed@example.com"}, h.Sent().Select(Function(m) m.To.Mailboxes.Single().Address).OrderBy(Function(a) a))
            Assert.Equal("Completed", GetSetting(h.Title, "RecurringEmailPro", "SendState"))
        End Using
    End Sub

    <Fact>
    Public Sub CancelInAWindowShownForAPausedCampaign()
        Using h As New Harness
            PauseAndCloseTheWindow(h)
            ' Host message "1" shows the paused campaign's window again.
            h.AddIn.YSSendMessage("1")
            CType(ProgressWindow().Controls.Find("cmdCancel", True).Single(), Button).PerformClick()
            Assert.Equal("Cancelled", GetSetting(h.Title, "RecurringEmailPro", "SendState"))
            ' No error box titled after the cancel handler appeared.
            Assert.DoesNotContain("RecurringEmailPro.cmdCancel_Click", h.Boxes)
            ' After a cancel, Resume is disabled.
            Assert.False(ProgressWindow().Controls.Find("cmdResume", True).Single().Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub CancelStopsTheCampaign()
        Using h As New Harness
            Start(h, 1)
            h.Answer(ProgressTitle, "Cancel Sending")
            h.Tick()
            ' Always waits the full three seconds, giving a run that wrongly continued time to
            ' send more.
            Harness.Pump(Function() False, 3)
            ' Only the first message may have left.
            Assert.InRange(h.Sent().Length, 0, 1)
            Assert.Equal("Cancelled", GetSetting(h.Title, "RecurringEmailPro", "SendState"))
        End Using
    End Sub

    <Fact>
    Public Sub HostMessagesShowSuspendResumeAndHalt()
        Using h As New Harness
            PauseAndCloseTheWindow(h)
            ' "2" suspends the paused campaign.
            h.AddIn.YSSendMessage("2")
            Assert.Equal("Suspended", GetSetting(h.Title, "RecurringEmailPro", "SendState"))
            h.AddIn.YSSendMessage("1")
            Assert.NotNull(ProgressWindow())
            ' "3" resumes the campaign, which then sends in the background.
            h.AddIn.YSSendMessage("3")
            ' Showing the window while it sends must not start a second worker.
            Dim worker As ComponentModel.BackgroundWorker = RecurringEmailPro.ThreadWork.m_backgroundProcessCopy
            h.AddIn.YSSendMessage("1")
            Assert.Same(worker, RecurringEmailPro.ThreadWork.m_backgroundProcessCopy)
            ' Nor must suspend and resume: the resume shows the busy message and the worker sends on.
            h.AddIn.YSSendMessage("2")
            h.AddIn.YSSendMessage("3")
            Assert.Same(worker, RecurringEmailPro.ThreadWork.m_backgroundProcessCopy)
            ' That busy message is a box titled after the resume handler, which the harness
            ' answers.
            Assert.Contains("RecurringEmailPro.cmdResume_Click", h.Boxes)
            Assert.True(Harness.Pump(Function() h.Sent().Length = 3))
            Harness.Pump(Function() False, 2)
            Assert.Equal({"ann@example.com", "bob@example.com", "zed@example.com"}, h.Sent().Select(Function(m) m.To.Mailboxes.Single().Address).OrderBy(Function(a) a))
            ' "4" cancels after all three are sent, again without an error box from the cancel
            ' handler.
            h.AddIn.YSSendMessage("4")
            Assert.Equal("Cancelled", GetSetting(h.Title, "RecurringEmailPro", "SendState"))
            Assert.DoesNotContain("RecurringEmailPro.cmdCancel_Click", h.Boxes)
            h.AddIn.YSSendMessage("pause")
            ' Sending "pause" must raise a box titled after SendMessage within two seconds.
            Harness.Pump(Function() h.Boxes.Contains("RecurringEmailPro.SendMessage"), 2)
            Assert.Contains("RecurringEmailPro.SendMessage", h.Boxes)
        End Using
    End Sub
End Class
