Imports System.Xml
Imports RecurringEmailPro
Imports RecurringEmailPro.RecurringEmailProShared

''' <summary>
''' SeriesInfo takes two shapes in these tests: "Every N Unit from start", optionally with "until
''' end", or "Random" followed by dates joined by "; ".
''' </summary>
Public Class RecurrenceTests
    ''' <summary>
    ''' Formats to the minute, the same form as the dates inside SeriesInfo strings such as "Every 1
    ''' Week from 2026-01-05 09:00".
    ''' </summary>
    Private Shared Function Text(ByVal d As Date) As String
        Return d.ToString("yyyy-MM-dd HH:mm")
    End Function

    <Fact>
    Public Sub RandomSeriesLosesTheDateJustSent()
        Using h As New Harness
            Dim scheduled = h.Email(h.Template("Random", "ann@example.com", "Hi"))
            Dim tomorrow As Date = CDate(scheduled.FirstSendDate).AddDays(1)
            scheduled.SeriesInfo = "Random " & Text(CDate(scheduled.FirstSendDate)) & "; " & Text(tomorrow)
            h.Schedule(scheduled)
            h.Tick()
            Assert.Single(h.Sent())
            Assert.Equal("Random " & Text(tomorrow), h.Reload().Item(0).SeriesInfo)
        End Using
    End Sub

    <Fact>
    Public Sub NextOccurrenceFollowsTheSeriesUntilItEnds()
        Using New Harness
            Dim weekly As New CScheduledEmail With {.LastSentDate = New Date(2026, 1, 5, 9, 0, 0).ToString(), .SeriesInfo = "Every 1 Week from 2026-01-05 09:00"}
            Assert.Equal(New Date(2026, 1, 12, 9, 0, 0), CDate(weekly.GetNextOccurrenceDate(5)))
            weekly.SeriesInfo = "Every 1 Week from 2026-01-05 09:00 until 2026-01-10 09:00"
            Assert.Equal("Series Ended", weekly.GetNextOccurrenceDate(5))
            weekly.SeriesInfo = ""
            Assert.Equal("Series Ended", weekly.GetNextOccurrenceDate(5))

            ' For an unsent entry, a future first send date comes back as the same text. A past
            ' first date of 2020-01-02 08:00 gives the next monthly point of the series from
            ' 2020-01-01, which is 2020-02-01 08:00. An empty first date ends the series.
            Dim future As String = Date.Now.AddDays(2).ToString()
            Dim unsent As New CScheduledEmail With {.LastSentDate = "", .FirstSendDate = future, .SeriesInfo = "Every 1 Month from 2020-01-01 08:00"}
            Assert.Equal(future, unsent.GetNextOccurrenceDate(5))
            unsent.FirstSendDate = New Date(2020, 1, 2, 8, 0, 0).ToString()
            Assert.Equal(New Date(2020, 2, 1, 8, 0, 0), CDate(unsent.GetNextOccurrenceDate(5)))
            unsent.FirstSendDate = ""
            Assert.Equal("Series Ended", unsent.GetNextOccurrenceDate(5))

            ' A first send in the current minute is still due, whatever the milliseconds.
            Harness.Pump(Function() Date.Now.Second < 55)
            Dim thisMinute As Date = Date.Now
            ' Ticks Mod TicksPerMinute is the part past the whole minute, so 10:15:42.300 becomes
            ' 10:15:00. The series starts a minute later, so the result must be the first send
            ' date itself.
            thisMinute = thisMinute.AddTicks(-(thisMinute.Ticks Mod TimeSpan.TicksPerMinute))
            unsent.FirstSendDate = thisMinute.ToString()
            unsent.SeriesInfo = "Every 1 Day from " & Text(thisMinute.AddMinutes(1))
            Assert.Equal(thisMinute, CDate(unsent.GetNextOccurrenceDate(5)))
        End Using
    End Sub

    <Fact>
    Public Sub EndedSeriesSendsNothing()
        Using h As New Harness
            Dim scheduled = h.Email(h.Template("Ended", "ann@example.com", "Hi"))
            scheduled.LastSentDate = Date.Now.AddDays(-1).ToString()
            h.Schedule(scheduled)
            h.Tick()
            Assert.Empty(h.Sent())
            Assert.Empty(h.Boxes)
        End Using
    End Sub
End Class

Public Class SubstitutionTests

    ''' <summary>
    ''' Wraps the fragments in a recipient element and returns its children, the substitute nodes
    ''' that MyReplace looks up by their keyword attribute. The "CDATA[...]" text is plain element
    ''' text, not a real CDATA section.
    ''' </summary>
    Private Shared Function Values(ByVal xml As String) As XmlNodeList
        Dim document As New XmlDocument
        document.LoadXml("<recipient>" & xml & "</recipient>")
        Return document.DocumentElement.ChildNodes
    End Function

    <Fact>
    Public Sub MyReplaceTakesTheValueOrTheDefault()
        Using h As New Harness
            Dim nodes = Values("<substitute keyword=""First Name"">CDATA[Ann]</substitute><substitute keyword=""City"">CDATA[]</substitute>")
            ' Keywords match regardless of case, since "first name" finds "First Name". An empty
            ' value falls back to the default, so City gives "Oslo". An absent keyword such as
            ' Title also takes its default, which may be quoted with &quot;. An empty default
            ' leaves nothing, giving " and Ann".
            Assert.Equal("Hi Ann from Oslo!", GlobalShared.MyReplace("Hi [Substitute: first name, Default: ""x""] from [Substitute: City, Default: ""Oslo""]!", nodes, True))
            Assert.Equal("Hi there", GlobalShared.MyReplace("Hi [Substitute: Title, Default: &quot;there&quot;]", nodes, False))
            Assert.False(GlobalShared.m_doNotSend)
            Assert.Equal(" and Ann", GlobalShared.MyReplace("[Substitute: City, Default: """"] and [Substitute: First Name, Default: ""x""]", nodes, True))
            Assert.Empty(h.Boxes)
        End Using
    End Sub

    <Fact>
    Public Sub MyReplaceDoNotSendDefaultStopsTheMessage()
        Using New Harness
            ' When an empty value meets the default "Do not send", the text comes back empty and
            ' m_doNotSend turns True, where the previous test saw it stay False.
            Assert.Equal("", GlobalShared.MyReplace("Hi [Substitute: City, Default: ""Do not send""]", Values("<substitute keyword=""City"">CDATA[]</substitute>"), True))
            Assert.True(GlobalShared.m_doNotSend)
        End Using
    End Sub

    <Fact>
    Public Sub MyReplaceAttachesAFileValue()
        Using h As New Harness
            File.WriteAllText(h.Folder & "invoice.txt", "due")
            Dim item = h.OlApp.CreateItemFromTemplate(h.Template("Invoice", "ann@example.com", "x"))
            ' When an item is passed and the value names an existing file, the file is attached to
            ' that item and the placeholder is dropped, leaving "See .".
            Dim body As String = GlobalShared.MyReplace("See [Substitute: Invoice, Default: ""none""].", Values("<substitute keyword=""Invoice"">CDATA[" & h.Folder & "invoice.txt]</substitute>"), True, item)
            Assert.Equal("See .", body)
            Assert.Equal(1, item.Attachments.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ValidSMTPAddressNeedsAtAndDotAndNoForbiddenCharacter()
        Assert.True(GlobalShared.ValidSMTPAddress("ann@example.com"))
        Assert.False(GlobalShared.ValidSMTPAddress(""))
        Assert.False(GlobalShared.ValidSMTPAddress("ann@example"))
        Assert.False(GlobalShared.ValidSMTPAddress("an#n@example.com"))
        Assert.False(GlobalShared.ValidSMTPAddress("o'neil@example.com"))
    End Sub

    <Fact>
    Public Sub AddressEntryNameLosesQuotesAndTheBracketedAddress()
        Dim entry As New CAddressEntry With {.Name = """'Ann Smith (ann@example.com)'"""}
        Assert.Equal("Ann Smith", entry.Name)
        Dim plain As New CAddressEntry With {.Name = "bob@example.com", .Address = "bob@example.com", .EmailAddressesAsBlankNamesWanted = 1}
        Assert.Equal("", plain.Name)
        Assert.Equal("Ann (Sales)", New CAddressEntry With {.Name = "Ann (Sales)"}.Name)
        Dim quoted As New CAddressEntry With {.Name = "Ann Smith", .Address = """ann@example.com"""}
        Assert.Equal({"Ann Smith", "ann@example.com"}, {quoted.Name, quoted.Address})
    End Sub
End Class

Public Class DataTableTests

    <Fact>
    Public Sub CsvHeaderRowNamesTheColumnsAndAnAddressRowIsData()
        Using h As New Harness(False)
            File.WriteAllText(h.Folder & "named.csv", "Email,Name" & vbLf & "ann@example.com,""Smith, Ann""" & vbLf)
            Dim named = GlobalShared.GetDataTabletFromCSVFile(h.Folder & "named.csv")
            Assert.Equal({"Email", "Name"}, named.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
            Assert.Equal("Smith, Ann", named.Rows(0)("Name"))

            File.WriteAllText(h.Folder & "plain.csv", "ann@example.com,Ann" & vbLf & "bob@example.com,Bob" & vbLf)
            Dim plain = GlobalShared.GetDataTabletFromCSVFile(h.Folder & "plain.csv")
            Assert.Equal({"A", "B"}, plain.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
            Assert.Equal(2, plain.Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub DataTableSurvivesTheXmlFile()
        Using h As New Harness(False)
            Dim table As New DataTable
            table.Columns.Add("Email")
            table.Columns.Add("City")
            table.Rows.Add("ann@example.com", "Oslo & Bergen")
            table.Rows.Add("bob@example.com", "")
            GlobalShared.SaveXMLEmailData(h.Folder & "data.xml", table)
            Dim loaded = GlobalShared.LoadXMLNames(h.Folder & "data.xml")
            Assert.Equal({"Email", "City"}, loaded.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
            Assert.Equal({"ann@example.com", "Oslo & Bergen", "bob@example.com", ""}, loaded.Rows.Cast(Of DataRow).SelectMany(Function(r) r.ItemArray.Cast(Of String)))
        End Using
    End Sub
End Class
