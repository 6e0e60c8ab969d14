Imports RecurringEmailPro.RecurringEmailProShared

''' <summary>
''' Each test runs inside a Harness in a Using block, so its folder, settings and mail state are
''' released at the end. The second argument of Email is an offset in minutes from now, as the
''' minutesFromNow theory shows, so -60 makes the send an hour late.
''' </summary>
Public Class LateAndRetryTests
    ''' <summary>
    ''' The title of the late-email prompt: Answer keys its scripted reply on it, and Boxes lists it
    ''' once per box shown.
    ''' </summary>
    Const PromptTitle As String = "Schedule Recurring Email Pro"

    <Fact>
    Public Sub LateEmailIsCancelledWhenThePromptSaysNo()
        Using h As New Harness
            h.Schedule(h.Email(h.Template("Late", "ann@example.com", "Hi"), -60))
            h.Answer(PromptTitle, "No")
            h.Tick()
            Assert.Empty(h.Sent())
            Assert.Equal({PromptTitle}, h.Boxes)
            Dim saved = h.Reload().Item(0)
            Assert.True(saved.CancelledLastSend)
            Assert.NotEqual("", saved.LastSentDate)
        End Using
    End Sub

    <Fact>
    Public Sub ApplyToAllAnswersEveryLateEmailOfTheTick()
        Using h As New Harness
            h.Schedule(h.Email(h.Template("One", "ann@example.com", "1"), -60), h.Email(h.Template("Two", "bob@example.com", "2"), -30))
            h.Answer(PromptTitle, "Yes, apply to all")
            h.Tick()
            Assert.Equal(2, h.Sent().Length)
            Assert.Equal({PromptTitle}, h.Boxes)
        End Using
    End Sub

    <Fact>
    Public Sub WithoutPromptTheLateEmailSettingDecides()
        Using h As New Harness
            h.Setting("DoNotPrompt", "True")
            h.Setting("LateEmailSendOptions", "Never")
            h.Schedule(h.Email(h.Template("Never", "ann@example.com", "Hi"), -60))
            h.Tick()
            Assert.Empty(h.Sent())
            Assert.True(h.Reload().Item(0).CancelledLastSend)
            h.Setting("LateEmailSendOptions", "Always")
            h.Schedule(h.Email(h.Template("Always", "ann@example.com", "Hi"), -60))
            h.Tick()
            Assert.Equal("Always", h.Sent().Single().Subject)
            Assert.Empty(h.Boxes)
        End Using
    End Sub

    <Theory>
    <InlineData(30, 0)>
    <InlineData(0, 1)>
    Public Sub FirstSendInTheTickMinuteGoesUnpromptedAndBeyondTheWindowWaits(ByVal minutesFromNow As Integer, ByVal sentCount As Integer)
        Using h As New Harness
            ' The minute must not turn between scheduling and the tick.
            Harness.Pump(Function() Date.Now.Second < 55)
            h.Schedule(h.Email(h.Template("Due", "ann@example.com", "Hi"), minutesFromNow))
            h.Tick()
            Assert.Equal(sentCount, h.Sent().Length)
            Assert.Empty(h.Boxes)
            Assert.Equal(sentCount = 0, h.Reload().Item(0).LastSentDate = "")
        End Using
    End Sub

    <Fact>
    Public Sub AFailedLateSendKeepsTheSaveOfAnEarlierSendOfTheTick()
        Using h As New Harness
            ' The last entry has no first send date, which fails the tick after the others.
            Dim broken As New CScheduledEmail With {.TemplateFilePath = h.Folder & "missing.oft", .FirstSendDate = "", .LastSentDate = Date.Now.AddDays(-1).ToString(), .SeriesInfo = "Every 1 Day from 2026-01-05 09:00"}
            h.Schedule(h.Email(h.Template("OnTime", "ann@example.com", "Hi")), h.Email(h.Folder & "missing.oft", -60), broken)
            h.Answer(PromptTitle, "Yes")
            h.Tick()
            Assert.Equal("OnTime", h.Sent().Single().Subject)
            Assert.Contains("RecurringEmailPro.Timer.Tick", h.Boxes)
            Assert.NotEqual("", h.Reload().Item(0).LastSentDate)
        End Using
    End Sub

    <Theory>
    <InlineData("Yes", 1)>
    <InlineData("No", 0)>
    Public Sub DisplayBeforeSendingAsksSend(ByVal answer As String, ByVal sentCount As Integer)
        Using h As New Harness
            Dim scheduled = h.Email(h.Template("Shown", "ann@example.com", "Look"))
            scheduled.DisplayBeforeSending = True
            File.WriteAllText(h.Folder & "report.txt", "numbers")
            scheduled.SendTheseFiles = New ObjectModel.Collection(Of String) From {h.Folder & "report.txt"}
            scheduled.DeleteFilesAfterSend = True
            h.Schedule(scheduled)
            h.Answer("Send?", answer)
            h.Tick()
            Assert.Equal(sentCount, h.Sent("Outbox").Length)
            Assert.Contains("Send?", h.Boxes)
            ' A declined message keeps its files and is recorded as cancelled.
            Assert.Equal(sentCount = 0, File.Exists(h.Folder & "report.txt"))
            Assert.Equal(sentCount = 0, h.Reload().Item(0).CancelledLastSend)
            Assert.Null(h.OlApp.ActiveInspector())
        End Using
    End Sub

    <Fact>
    Public Sub FailedSendWhileADialogIsOpenIsRetriedOnce()
        Using h As New Harness
            h.Setting("RetryWaitTime", "300")
            h.Schedule(h.Email(h.Template("Retry", "ann@example.com", "Again")))
            Harness.WhileADialogIsOpen(Sub() h.Tick())
            Assert.Empty(h.Sent())
            ' Pump returns whether its condition came true, so this asserts the retry sent the
            ' message. The following pump, whose condition never holds, gives room for a second
            ' send that must not happen.
            Assert.True(Harness.Pump(Function() h.Sent().Length = 1))
            Harness.Pump(Function() False, 2)
            Assert.Single(h.Sent())
            Assert.NotEqual("", h.Reload().Item(0).LastSentDate)
            ' A later failed entry goes to the same retry object with no overwrite warning.
            h.Schedule(h.Email(h.Template("Retry2", "bob@example.com", "Again")))
            Harness.WhileADialogIsOpen(Sub() h.Tick())
            Assert.True(Harness.Pump(Function() h.Sent().Length = 2))
            Assert.DoesNotContain("RecurringEmailPro.SetScheduledEmail", h.Boxes)
        End Using
    End Sub

    <Fact>
    Public Sub RetryGivesUpAfterFourFailuresAndSavesTheCancel()
        Using h As New Harness
            h.Setting("RetryWaitTime", "200")
            h.Schedule(h.Email(h.Template("GiveUp", "ann@example.com", "Again")))
            Harness.WhileADialogIsOpen(Sub()
                                           h.Tick()
                                           Harness.Pump(Function() h.Reload().Item(0).CancelledLastSend)
                                       End Sub)
            Assert.True(h.Reload().Item(0).CancelledLastSend)
            Assert.Contains("Schedule Recurring Email Error", h.Boxes)
            ' Neither the retry that gave up nor one set without an email ticks on.
            Assert.False(New CRetryEmail().SetTimer())
            ' This last pump lets any leftover retry tick fire; nothing may reach the Outbox or
            ' the sent mail, and no retry-tick error box may appear.
            Harness.Pump(Function() False, 1)
            Assert.Empty(h.Sent("Outbox"))
            Assert.Empty(h.Sent())
            Assert.DoesNotContain("RecurringEmailPro.RetryTimer.Tick", h.Boxes)
        End Using
    End Sub
End Class
