Imports RecurringEmailPro.RecurringEmailProShared

Public Class ScheduledSendTests

    <Fact>
    Public Sub TimedSendAttachesFilesAndFolderAndSavesTheSendDate()
        Using h As New Harness
            File.WriteAllText(h.Folder & "report.txt", "numbers")
            Directory.CreateDirectory(h.Folder & "Outgoing" & Path.DirectorySeparatorChar & "Sub")
            File.WriteAllText(h.Folder & "Outgoing" & Path.DirectorySeparatorChar & "Sub" & Path.DirectorySeparatorChar & "deep.txt", "deep")
            Dim scheduled As CScheduledEmail = h.Email(h.Template("Weekly", "Ann Smith <ann@example.com>", "Hello"))
            scheduled.SendTheseFiles = New ObjectModel.Collection(Of String) From {h.Folder & "report.txt", h.Folder & "missing.txt"}
            scheduled.SendThisFolder = h.Folder & "Outgoing"
            scheduled.SendUsingAccount = "sales@example.com"
            scheduled.DeleteFilesAfterSend = True
            h.Schedule(scheduled)

            h.Tick()

            Dim sent = h.Sent().Single()
            Assert.Equal("sales@example.com", sent.From.Mailboxes.Single().Address)
            Assert.Equal("ann@example.com", sent.To.Mailboxes.Single().Address)
            Assert.Equal({"deep.txt", "report.txt"}, sent.Attachments.Select(Function(a) a.ContentDisposition.FileName).OrderBy(Function(n) n))
            Assert.False(File.Exists(h.Folder & "report.txt"))
            Assert.NotEqual("", h.Reload().Item(0).LastSentDate)
            Assert.Empty(h.Boxes)
        End Using
    End Sub
End Class
