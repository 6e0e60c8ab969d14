Imports RecurringEmailPro.RecurringEmailProShared
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' Tests the toolbar buttons added to a new mail window that insert substitution tags.
''' </summary>
Public Class ComposeButtonTests

    ''' <summary>
    ''' Presses the first item whose text equals the caption; First throws if no item matches.
    ''' </summary>
    Private Shared Sub Click(ByVal toolBar As ToolStrip, ByVal caption As String)
        toolBar.Items.Cast(Of ToolStripItem).First(Function(i) i.Text = caption).PerformClick()
    End Sub

    <Theory>
    <InlineData("True", 4, "Insert First Name", "First Name")>
    <InlineData("Pick", 10, "Insert Column 3", "Column 3")>
    <InlineData("", 0, Nothing, Nothing)>
    Public Sub ComposeWindowGetsTheButtonsThatInsertTheTagAtTheCursor(ByVal setting As String, ByVal buttons As Integer, ByVal caption As String, ByVal field As String)
        Using h As New Harness
            h.Setting("ShowOutlookContactsButtons", setting)
            ' This value becomes the Default part of every inserted tag.
            h.Setting("SubstituteDefault", "friend")
            ' Opens a compose window from the explorer's only toolbar, as a user would.
            Click(h.OlApp.ActiveExplorer().Controls.OfType(Of ToolStrip)().Single(), "New E-mail")
            Assert.True(Harness.Pump(Function() h.OlApp.ActiveInspector() IsNot Nothing))
            Dim inspector As Outlook.Inspector = h.OlApp.ActiveInspector()
            Dim toolBar As ToolStrip = inspector.Controls.OfType(Of ToolStrip)().Single()
            Assert.Equal(buttons, toolBar.Items.Count)
            ' With no buttons there is nothing to press.
            If caption Is Nothing Then Return
            Dim editor As TextBox = inspector.Controls.OfType(Of TextBox)().Single()
            editor.Text = "Dear ,"
            ' The cursor sits between "Dear " and the comma, so the tag lands there and the comma
            ' stays after it.
            editor.SelectionStart = 5
            Click(toolBar, caption)
            Dim expected As String = "Dear [Substitute: " & field & ", Default: ""friend""],"
            Assert.Equal(expected, editor.Text)
            ' The tag must reach the mail item's body as well as the editor's text.
            Assert.Equal(expected, CType(inspector.CurrentItem, Outlook.MailItem).Body)
        End Using
    End Sub
End Class

''' <summary>
''' Tests saving, loading and editing the XML schedule file.
''' </summary>
Public Class ScheduleFileTests

    <Fact>
    Public Sub EditorApiAddsSavesRenumbersAndRemoves()
        ' The add-in is not started, so no timer runs against these emails.
        Using h As New Harness(False)
            Dim emails As New List(Of CScheduledEmail)
            For Each name As String In {"First", "Second", "Third"}
                Dim folder As String = h.Folder & name & Path.DirectorySeparatorChar
                Directory.CreateDirectory(folder)
                File.WriteAllText(folder & name & ".oft", "")
                ' All three share ID 7 and list a file name with an ampersand; loading must
                ' renumber them and keep the names.
                emails.Add(New CScheduledEmail With {.ID = 7, .TemplateFilePath = folder & name & ".oft", .FirstSendDate = "", .LastSentDate = "", .SeriesInfo = "Every 1 Day from 2026-01-05 09:00",
                                                     .SendTheseFiles = New ObjectModel.Collection(Of String) From {"a & b.txt", "c.txt"}, .BCCWanted = True, .BCCRecipient = "boss@example.com", .DataFilePath = folder & "R&D.csv"})
            Next
            ' The ampersand is escaped in the XML, and each file gets its own numbered element.
            Assert.Contains("<SendTheseFiles>" & vbNewLine & vbTab & vbTab & "<FilePath0>a &amp; b.txt</FilePath0>", emails(0).ToXML())
            h.Schedule(emails.ToArray())

            Dim loaded As CScheduledEmails = h.Reload()
            Assert.Equal(3, loaded.Count)
            ' IDs come back as 0, 1 and 2 in order, whatever was saved.
            Assert.Equal({0, 1, 2}, Enumerable.Range(0, 3).Select(Function(i) loaded.Item(i).ID))
            Assert.Equal("Second.oft", loaded.Item(1).Name)
            Assert.Equal({"a & b.txt", "c.txt"}, loaded.Item(1).SendTheseFiles)
            Assert.Equal("Every 1 Day from 2026-01-05 09:00", loaded.Item(1).SeriesInfo)
            Assert.Equal("boss@example.com", loaded.Item(1).BCCRecipient)
            Assert.Equal(h.Folder & "Second" & Path.DirectorySeparatorChar & "R&D.csv", loaded.Item(1).DataFilePath)

            ' Removes the item with ID 1, which is the second one.
            Assert.True(loaded.Remove(1))
            Assert.True(loaded.Remove(42))
            loaded.Save()
            ' Saving after the removal deletes the removed email's template folder.
            Assert.False(Directory.Exists(h.Folder & "Second"))
            ' The remaining two keep their order, with their IDs renumbered.
            Assert.Equal({"First.oft", "Third.oft"}, {h.Reload().Item(0).Name, h.Reload().Item(1).Name})
        End Using
    End Sub

    <Fact>
    Public Sub ScheduleFileWithoutSendTheseFilesFailsToLoad()
        Using h As New Harness(False)
            ' A schedule entry with no SendTheseFiles element makes Load return False and show an
            ' error box.
            File.WriteAllText(h.Folder & "ScheduledEmailsPro.xml", "<ScheduledEmails><ScheduledEmail><UniqueId>3</UniqueId></ScheduledEmail></ScheduledEmails>")
            Assert.False(New CScheduledEmails().Load())
            Assert.Contains("RecurringEmailPro.ReadSettingsFromXML", h.Boxes)
            ' A template that is gone from its path is looked for beside the schedule file.
            File.WriteAllText(h.Folder & "Moved.oft", "")
            ' The template path points at a folder that does not exist; Load returns the same file
            ' name in the schedule's folder.
            File.WriteAllText(h.Folder & "ScheduledEmailsPro.xml", "<ScheduledEmails><ScheduledEmail><TemplateFilePath>/gone/Moved.oft</TemplateFilePath><SendTheseFiles/></ScheduledEmail></ScheduledEmails>")
            Dim moved As New CScheduledEmails
            Assert.True(moved.Load())
            Assert.Equal(h.Folder & "Moved.oft", moved.Item(0).TemplateFilePath)
            ' An empty schedule file loads as an empty list and still reports success.
            File.WriteAllText(h.Folder & "ScheduledEmailsPro.xml", "")
            Dim empty As New CScheduledEmails
            Assert.True(empty.Load())
            Assert.Equal(0, empty.Count)
        End Using
    End Sub
End Class

''' <summary>
''' Tests filling recipient details from the harness contacts, both for a single address and for a
''' member of a contact list.
''' </summary>
Public Class RecipientDetailsTests

    <Fact>
    Public Sub LoadAndLoadDLMemberFillTheNamesFromContacts()
        Using h As New Harness
            Dim session As New Redemption.RDOSession
            session.Logon()
            ' A new outbox item only supplies a recipients collection to resolve; it is never
            ' sent.
            Dim recipients = session.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderOutbox).Items.Add("IPM.Note").Recipients
            Dim bob As Redemption.RDORecipient = recipients.Add("bob@example.com")
            Dim team As Redemption.RDORecipient = recipients.Add("Sales Team")
            recipients.ResolveAll()

            ' Created late-bound by its COM class name, so its members are looked up at run time.
            Dim details As Object = CreateObject("CRecipientDetails_NET.CRecipientDetails")
            Assert.True(details.Load(bob, session))
            ' These are the values the harness writes for Bob in its contacts.
            Assert.Equal({"Bob", "Jones", "Widgets Inc", "Engineer"}, {details.FirstName, details.LastName, details.CompanyName, details.JobTitle})

            ' Members are counted from one, so this is Ann, the first member listed for Sales
            ' Team.
            Dim member As Redemption.RDOAddressEntry = team.AddressEntry.Members.Item(1)
            Dim memberDetails As Object = CreateObject("CRecipientDetails_NET.CRecipientDetails")
            Assert.True(memberDetails.LoadDLMember(member, session))
            Assert.Equal({"Ann", "Smith", "Acme Ltd"}, {memberDetails.FirstName, memberDetails.LastName, memberDetails.CompanyName})
            Assert.Empty(h.Boxes)
        End Using
    End Sub
End Class

''' <summary>
''' Tests that the preview form picks up its texts and icon when it is created directly.
''' </summary>
Public Class DisplayEmailFormTests

    <Fact>
    Public Sub DisplayEmailFormOpensWithTheModuleStrings()
        Using h As New Harness(False)
            Using form As New RecurringEmailPro.frmDisplayEmail
                ' Shown modeless and with no answer registered, so the harness timer leaves it
                ' open.
                form.Show()
                Assert.Equal("Start Sending?", form.Text)
                Assert.Equal("&No", form.cmdNo.Text)
                Assert.NotNull(form.Icon)
            End Using
        End Using
    End Sub
End Class
