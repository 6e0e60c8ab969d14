Imports RecurringEmailPro.RecurringEmailProShared

Public Class ScheduledSendTests

    <Fact>
    Public Sub TimedSendAttachesFilesAndFolderAndSavesTheSendDate()
        Using h As New Harness
            File.WriteAllText(h.Folder & "report.txt", "numbers")
            Directory.CreateDirectory(h.Folder & "Outgoing" & Path.DirectorySeparatorChar & "Sub")
            File.WriteAllText(h.Folder & "Outgoing" & Path.DirectorySeparatorChar & "Sub" & Path.DirectorySeparatorChar & "deep.txt", "deep")
            Dim scheduled As CScheduledEmail = h.Email(h.Template("Weekly", "Sales Team:;, zed@example.com", "Hello"))
            ' missing.txt does not exist, and it is passed over quietly, since Boxes stays empty.
            scheduled.SendTheseFiles = New ObjectModel.Collection(Of String) From {h.Folder & "report.txt", h.Folder & "missing.txt"}
            ' The folder is walked into its subfolders, so deep.txt, two levels down, arrives;
            ' attachments are named by file name alone.
            scheduled.SendThisFolder = h.Folder & "Outgoing"
            scheduled.SendUsingAccount = "sales@example.com"
            ' Only report.txt is checked for deletion after the send.
            scheduled.DeleteFilesAfterSend = True
            h.Schedule(scheduled)

            h.Tick()

            Dim sent = h.Sent().Single()
            Assert.Equal("sales@example.com", sent.From.Mailboxes.Single().Address)
            Assert.Equal({"ann@example.com", "bob@example.com", "zed@example.com"}, sent.To.Mailboxes.Select(Function(m) m.Address))
            Assert.Equal({"deep.txt", "report.txt"}, sent.Attachments.Select(Function(a) a.ContentDisposition.FileName).OrderBy(Function(n) n))
            Assert.False(File.Exists(h.Folder & "report.txt"))
            Assert.NotEqual("", h.Reload().Item(0).LastSentDate)
            Assert.Empty(h.Boxes)
        End Using
    End Sub
End Class

Public Class HostTests

    <Fact>
    Public Sub StartupKeepsTheFirstEngineAnswersTheEngineAndShutdownLogs()
        Using h As New Harness
            Dim first = GlobalShared.m_engine
            Dim other As Object = New ElnetoInterfaceEngine.CEngine(h.OlApp)
            h.AddIn.YSStartup(other)
            Assert.Same(first, GlobalShared.m_engine)
            Assert.Equal("76", GetSetting(h.Title, "RecurringEmailPro", "AddInId"))
            Assert.Equal("76", h.AddIn.Key)
            Assert.Equal("RecurringEmailPro", h.AddIn.RegistryName)
            Assert.Equal("Schedule Recurring Email Pro", h.AddIn.FriendlyName)
            Assert.Equal("", h.AddIn.User)
            Assert.Equal("noerror", h.AddIn.YSSendMessage("SC"))
            h.AddIn.YSShutdown()
            Assert.Null(GlobalShared.m_engine)
            Assert.Contains("Shutdown" & vbTab & "RecurringEmailPro is stopping", h.Log())
        End Using
    End Sub

    <Fact>
    Public Sub ExplorerOpenAddsTheButtonStartsTheTimerAndMakesTheRetryObject()
        Using h As New Harness
            Dim toolBar = h.OlApp.ActiveExplorer().Controls.OfType(Of ToolStrip)().Single()
            Assert.Contains("Schedule Emails", toolBar.Items.Cast(Of ToolStripItem).Select(Function(i) i.Text))
            Dim timer As ElnetoTimers.COutlookTimer = h.AddIn.GetType().GetProperty("m_timer", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(h.AddIn)
            Assert.Equal(60000, timer.Interval)
            Assert.NotNull(h.AddIn.GetType().GetField("m_retryEmail", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(h.AddIn))
        End Using
    End Sub
End Class
