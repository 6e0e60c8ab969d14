Imports RecurringEmailPro.RecurringEmailProShared

Public Class CampaignTests

    Private Shared Function Campaign(ByVal h As Harness, ByVal recipients As String, ByVal body As String) As CScheduledEmail
        Dim scheduled As CScheduledEmail = h.Email(h.Template("Campaign", recipients, body))
        scheduled.SendToIndividuallyRecipients = True
        scheduled.DataFilePath = h.Folder & "none.csv"
        scheduled.SendToIndividuallyDataDateTime = Date.Now
        Return scheduled
    End Function

    Private Shared Function Bodies(ByVal h As Harness) As Dictionary(Of String, String)
        Return h.Sent().ToDictionary(Function(m) m.To.Mailboxes.Single().Address, Function(m) m.TextBody.Trim())
    End Function

    <Fact>
    Public Sub CampaignFromTheTemplateRecipientsSendsOneMessageEachWithContactFields()
        Using h As New Harness
            Dim scheduled = Campaign(h, "Sales Team:;, zed@example.com", "Dear [Substitute: First Name, Default: ""Customer""] of [Substitute: Company Name, Default: ""your company""]")
            scheduled.BCCWanted = True
            scheduled.BCCRecipient = "boss@example.com"
            scheduled.SendUsingAccount = "sales@example.com"
            h.Schedule(scheduled)
            h.Tick()
            Assert.True(Harness.Pump(Function() h.Sent().Length = 3))
            Dim sent = Bodies(h)
            Assert.Equal("Dear Ann of Acme Ltd", sent("ann@example.com"))
            Assert.Equal("Dear Bob of Widgets Inc", sent("bob@example.com"))
            Assert.Equal("Dear Customer of your company", sent("zed@example.com"))
            Assert.All(h.Sent(), Sub(m) Assert.Equal("boss@example.com", m.Bcc.Mailboxes.Single().Address))
            Assert.All(h.Sent(), Sub(m) Assert.Equal("sales@example.com", m.From.Mailboxes.Single().Address))
            Assert.Contains("Successfully sent to bob@example.com", File.ReadAllText(h.Folder & "Campaign.txt"))
            Assert.Equal("Completed", GetSetting(h.Title, "RecurringEmailPro", "SendState"))
            Assert.Empty(h.Boxes)
        End Using
    End Sub
End Class
