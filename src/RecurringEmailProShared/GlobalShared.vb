Imports Microsoft.Office.Interop.Outlook
Imports ElnetoShared
Imports ElnetoInterfaceEngine
Imports System.Xml
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.FileIO

Namespace RecurringEmailProShared
Public Module GlobalShared
    '----------------------------------------------------------------------
    'Constant Definitions
    Public Const m_addInId As Integer = 76
    Public Const m_section As String = "RecurringEmailPro"
    Public Const m_friendlyName As String = "Schedule Recurring Email Pro"
    Public Const m_elnetoSection As String = "ElnetoSoftware"
    Public Const m_prefTimerEnabled As String = "TimerEnabled"
    Public Const m_prefTimerInterval As String = "TimerInterval"
    Public Const m_prefRetryWaitTime As String = "RetryWaitTime"
    Public Const m_prefDoNotPrompt As String = "DoNotPrompt"
    Public Const m_prefLateEmailSendOptions As String = "LateEmailSendOptions"
    Public Const m_prefAutomaticBackupWanted As String = "AutomaticBackupWanted"

    Public Const m_cmdInternalShow As Integer = 1
    Public Const m_cmdInternalPause As Integer = 2
    Public Const m_cmdInternalResume As Integer = 3
    Public Const m_cmdInternalHalt As Integer = 4

    ''' <summary>
    ''' Sixty seconds of 1000 ms each; multiplying a minute count by this gives milliseconds, so 5
    ''' minutes becomes 300000.
    ''' </summary>
    Public Const m_oneMinuteInMilliseconds As Integer = 60000
    Public Const m_timerIntervalDefault As Integer = 5

    Public Const m_responseYes As Integer = 1
    Public Const m_responseNo As Integer = 2

    ''' <summary>
    ''' Shared engine whose olApp is the Outlook application that FetchAccount searches; it must be
    ''' assigned before FetchAccount runs.
    ''' </summary>
    Public m_engine As IEngineAPI

    Public Const m_btnIdRecurringEmailPro As Integer = 2

    Public Const m_btnIdInsertTitle As Integer = 6
    Public Const m_btnIdInsertFirstName As Integer = 3
    Public Const m_btnIdInsertLastName As Integer = 4
    Public Const m_btnIdInsertCompanyName As Integer = 5
    Public Const m_btnIdInsertColumn1 As Integer = 11
    Public Const m_btnIdInsertColumn2 As Integer = 12
    Public Const m_btnIdInsertColumn3 As Integer = 13
    Public Const m_btnIdInsertColumn4 As Integer = 14
    Public Const m_btnIdInsertColumn5 As Integer = 15
    Public Const m_btnIdInsertColumn6 As Integer = 16
    Public Const m_btnIdInsertColumn7 As Integer = 17
    Public Const m_btnIdInsertColumn8 As Integer = 18
    Public Const m_btnIdInsertColumn9 As Integer = 19
    Public Const m_btnIdInsertColumn10 As Integer = 20

    ''' <summary>
    ''' Send state labels kept as text rather than an enum.
    ''' </summary>
    Public Const m_sendStateSending As String = "Sending"
    Public Const m_sendStateCancelled As String = "Cancelled"
    Public Const m_sendStatePaused As String = "Paused"
    Public Const m_sendStateSuspended As String = "Suspended"
    Public Const m_sendStateCompleted As String = "Completed"
    Public Const m_sendStateIdle As String = "Idle"

    ''' <summary>
    ''' With no explicit values, Never is 0 and Always is 1.
    ''' </summary>
    Public Enum LateEmailSendOptions
        Never
        Always
    End Enum

    '----------------------------------------------------------------------
    'Structure Definitions
    Public Structure NamesStut
        Dim FirstName As String
        Dim LastName As String
        Dim FullName As String
        Dim Email As String
    End Structure

    '----------------------------------------------------------------------
    'Variable Definitions
    Public m_doNotSend As Boolean

    ''' <summary>
    ''' Set by MyReplace whenever a substitution resolves to the default "Do not send"; callers read
    ''' it after each MyReplace call.
    ''' </summary>
    Public m_WaitForSendEmail As Boolean

    Public WithEvents m_insp As Inspector

    Public m_DataTable As DataTable


    ''' <summary>
    ''' Ampersand is replaced first so the entities added by the later replacements are not encoded
    ''' again: "&lt;" becomes "&amp;lt;", not "&amp;amp;lt;". Apostrophes are left as they are.
    ''' </summary>
    Public Function XMLEncode(ByVal expression As String) As String

        Dim myExpression As String

        myExpression = expression

        myExpression = Replace(myExpression, "&", "&amp;")
        myExpression = Replace(myExpression, "<", "&lt;")
        myExpression = Replace(myExpression, ">", "&gt;")
        myExpression = Replace(myExpression, """", "&quot;")

        XMLEncode = myExpression

    End Function
    ''' <summary>
    ''' Reverses XMLEncode; "&amp;amp;" is decoded last so "&amp;amp;lt;" becomes the literal text
    ''' "&amp;lt;" and not "&lt;".
    ''' </summary>
    Public Function XMLDecode(ByVal expression As String) As String

        Dim myExpression As String

        myExpression = expression

        myExpression = Replace(myExpression, "&lt;", "<")
        myExpression = Replace(myExpression, "&gt;", ">")
        myExpression = Replace(myExpression, "&quot;", """")
        myExpression = Replace(myExpression, "&amp;", "&")

        XMLDecode = myExpression

    End Function


    ''' <summary>
    ''' A new CLog is created for each message and tagged with m_section and the calling function's
    ''' name.
    ''' </summary>
    Public Sub WriteToLog(ByVal functionName As String, ByVal msg As String)
        Dim myLog As New CLog
        myLog.SaveMessage(m_section, functionName, msg, False)
        myLog = Nothing
    End Sub

    ''' <summary>
    ''' Expands every token of the form [Substitute: keyword, ... Default: "text"] in bodyText. The
    ''' keyword is looked up among substitutionList nodes whose first attribute names it. Example:
    ''' "Hi [Substitute: First, Default: "friend"]!" with no matching node gives "Hi friend!". Here
    ''' the keyword is read as "First", the bracket runs from position 4 to 41, and the quoted
    ''' default is "friend". A value naming an existing file is attached to mailItem instead of
    ''' inserted.
    ''' </summary>
    Public Function MyReplace(bodyText As String, substitutionList As XmlNodeList, usingPlainText As Boolean, Optional mailItem As Object = Nothing) As String

        ' Any runtime error jumps to ErrorHandler. It returns bodyText with only the tokens
        ' replaced so far.
        On Error GoTo ErrorHandler

        Dim startPos, endPos, defaultStartPos, defaultEndPos, i As Integer
        Dim mySubstitutionText As String
        Dim myDefaultText As String
        Dim defaultText As String
        Dim tempStartPos, tempEndPos As Integer
        Dim tempBeforeText, tempAfterText As String
        Dim tempResult As String = ""
        MyReplace = bodyText
        ' The flag is cleared on every call, so it reflects only this body.
        m_doNotSend = False

        ' Checkpoint value shown in the error message, telling how far the current token got.
        Dim lastLine As Integer = 2
        ' MyInStr finds "Substitute" first and then backs up to the "[" before it, so HTML tags
        ' inserted between the bracket and the word by an editor still match.
        startPos = MyInStr(1, bodyText, "[Substitute", CompareMethod.Text)


        Do While startPos > 0

            lastLine = 4

            ' The keyword lies between "Substitute:" and the next comma, so a keyword cannot
            ' contain a comma.
            tempStartPos = InStr(startPos, bodyText, "Substitute:", CompareMethod.Text) + Len("Substitute:")
            tempEndPos = InStr(tempStartPos + 1, bodyText, ",")
            mySubstitutionText = Trim(Mid(bodyText, tempStartPos, tempEndPos - tempStartPos))
            ' HTML bodies may wrap parts of the token in tags; stripping them leaves the bare
            ' keyword.
            mySubstitutionText = StripHTML(mySubstitutionText)
            WriteToLog("MyReplace", "*** Now working with keyword: " & mySubstitutionText)

            lastLine = 6

            ' The search for "Default:" starts at the keyword's comma, so it finds this token's
            ' default rather than an earlier one.
            defaultStartPos = InStr(tempEndPos, bodyText, "Default:") + Len("Default:")

            WriteToLog("MyReplace", "*** defaultStartPos: " & defaultStartPos)

            ' The first "]" after "Default:" ends the token, so a default value cannot contain
            ' "]".
            endPos = InStr(defaultStartPos, bodyText, "]")

            WriteToLog("MyReplace", "*** endPos: " & endPos)

            myDefaultText = Trim(Mid(bodyText, defaultStartPos, endPos - defaultStartPos))
            WriteToLog("MyReplace", "*** defaultText: " & myDefaultText)
            myDefaultText = StripHTML(myDefaultText)
            lastLine = 608
            ' HTML curly-quote references and &quot; are turned into a plain double quote, so the
            ' quote search below finds the value's delimiters.
            myDefaultText = Replace(myDefaultText, "&#8220;", Chr(34))
            myDefaultText = Replace(myDefaultText, "&#8221;", Chr(34))
            myDefaultText = Replace(myDefaultText, "&quot;", Chr(34))
            myDefaultText = Replace(myDefaultText, "&quot;", Chr(34))
            WriteToLog("MyReplace", "*** Now working with default: " & myDefaultText)

            lastLine = 610
            ' Looks for a pair of plain double quotes first. If there is none, it falls back to
            ' Chr(147) or Chr(148) as the opening mark and Chr(148) as the closing mark.
            defaultStartPos = InStr(1, myDefaultText, Chr(34))

            If defaultStartPos = 0 Then
                defaultStartPos = InStr(1, myDefaultText, Chr(147))
                If defaultStartPos = 0 Then
                    defaultStartPos = InStr(1, myDefaultText, Chr(148))
                End If
                defaultEndPos = InStr(defaultStartPos + 1, myDefaultText, Chr(148))
            Else
                defaultEndPos = InStr(defaultStartPos + 1, myDefaultText, Chr(34))
            End If

            lastLine = 612
            ' Without both an opening and a closing mark, the default is empty.
            If defaultStartPos = 0 Or defaultEndPos = 0 Then
                defaultText = ""
            Else
                WriteToLog("MyReplace", "*** DefaultStartPos: " & defaultStartPos & "; DefaultEndPos: " & defaultEndPos)
                ' Takes the text strictly between the two marks, trimmed; for "\"friend\"" the
                ' marks are at 1 and 8, giving Mid(2, 6) = "friend".
                defaultText = Trim(Mid(myDefaultText, defaultStartPos + 1, defaultEndPos - defaultStartPos - 1))
            End If
            WriteToLog("MyReplace", "*** Now working with default: " & defaultText)

            lastLine = 614
            ' A default that is just a single quote character counts as empty.
            If defaultText = Chr(34) Then
                defaultText = ""
            Else
                If defaultText = Chr(148) & "" Then
                    defaultText = ""
                End If
            End If

            Dim foundValue As Boolean = False
            WriteToLog("MyReplace", "*** Keyword Value: " & mySubstitutionText)

            ' Walks every node; each node's first attribute holds its keyword, and the comparison
            ' ignores case.
            For i = 0 To substitutionList.Count - 1
                Dim mySubstitutionItem As XmlNode = substitutionList.Item(i)
                Dim settingField As String = mySubstitutionItem.Attributes.Item(0).InnerText
                ' Uses the node's Value when it is set, otherwise its InnerText.
                Dim mySubstitutionValue As String = mySubstitutionItem.Value

                If mySubstitutionValue = "" Then
                    mySubstitutionValue = mySubstitutionItem.InnerText
                End If

                ' A value beginning with "CDATA" loses its first six and last characters:
                ' "CDATA[abc]" (length 10) becomes Mid(7, 3) = "abc".
                If Left(mySubstitutionValue, 5) Like "CDATA" Then
                    mySubstitutionValue = Mid(mySubstitutionValue, 7, Len(mySubstitutionValue) - 7)
                End If

                WriteToLog("MyReplace", "*** Substitution Inner Text: " & mySubstitutionItem.InnerText)

                WriteToLog("MyReplace", "*** Substitution Keyword: " & settingField & "; Value: " & mySubstitutionValue)

                ' The first matching node wins, because both branches leave the loop.
                If settingField.Equals(mySubstitutionText, StringComparison.CurrentCultureIgnoreCase) Then
                    ' A matching node with an empty value falls back to the token's default,
                    ' including the "Do not send" case.
                    If mySubstitutionValue = "" Then
                        tempResult = defaultText
                        If defaultText = "Do not send" Then
                            m_doNotSend = True
                            Exit For
                        End If
                    Else
                        tempResult = mySubstitutionValue
                    End If
                    foundValue = True
                    Exit For
                End If
                mySubstitutionItem = Nothing

            Next i

            ' An unknown keyword also uses the default.
            If foundValue = False Then
                tempResult = defaultText
                If defaultText = "Do not send" Then
                    m_doNotSend = True
                End If

            End If

            ' "Do not send" makes the whole body empty, and any later tokens are left unprocessed;
            ' the caller decides from m_doNotSend.
            If m_doNotSend = True Then
                WriteToLog("MyReplace", "Default 'Do not send' activated...not sending")
                Return ""
            End If

            WriteToLog("MyReplace", "Considering " & tempResult)
            ' A result naming an existing file is attached only when mailItem is supplied. Both
            ' the result and the default are then cleared so the token disappears from the text.
            ' Without a mailItem, the path is inserted as text.
            If My.Computer.FileSystem.FileExists(tempResult) Then
                If Not mailItem Is Nothing Then
                    WriteToLog("MyReplace", "File found, adding file: " & tempResult)
                    lastLine = 100
                    mailItem.Attachments.Add(tempResult)
                    tempResult = ""
                    defaultText = ""
                End If
            End If


            ' A blank or whitespace-only result falls back to the default.
            If Trim(tempResult) = "" Then
                tempResult = defaultText
            End If

            WriteToLog("MyReplace", "startPos: " & startPos)
            WriteToLog("MyReplace", "endPos: " & endPos)
            WriteToLog("MyReplace", "mySubstitutionText: " & tempResult)

            lastLine = 10

            ' Splices the result in place of everything from the "[" to the closing "]" inclusive.
            tempBeforeText = Mid(bodyText, 1, startPos - 1)

            lastLine = 12

            tempAfterText = Mid(bodyText, endPos + 1, Len(bodyText) - endPos)

            lastLine = 14

            bodyText = tempBeforeText & tempResult & tempAfterText

            lastLine = 16

            ' Searching resumes just after the inserted text, so a value that itself contains
            ' "[Substitute" is not expanded again and cannot loop. In the example this is 3 + 6 +
            ' 1 = 10.
            tempStartPos = Len(tempBeforeText) + Len(tempResult) + 1
            startPos = MyInStr(tempStartPos, bodyText, "[Substitute", CompareMethod.Text)

        Loop

        Return bodyText

ErrorHandler:
        ' Reports the checkpoint value and error text, then returns the partly substituted body.
        CYSUtil.YSUtil_MsgBox("Error occurred at line " & CStr(lastLine) & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "RecurringEmailPro.MyReplace")
        Return bodyText

    End Function

    ''' <summary>
    ''' Finds searchfor without its first character, then uses InStrRev to move back to the nearest
    ''' earlier occurrence of that first character. For "a[&lt;b&gt;Substitute", "Substitute" is at
    ''' 6 and "[" at 2, so the result is 2. It returns 0 when no such character exists at or after
    ''' startPos. None of the ByRef arguments are changed.
    ''' </summary>
    Private Function MyInStr(ByRef startPos As Integer, ByRef myText As String, ByRef searchfor As String, ByRef compareType As CompareMethod) As Integer
        Dim searchLeftChar As String
        Dim searchRightText As String
        Dim tempStartPos As Integer
        searchLeftChar = Left(searchfor, 1)
        searchRightText = Right(searchfor, Len(searchfor) - 1)
        tempStartPos = InStr(startPos, myText, searchRightText, compareType)
        If tempStartPos > 0 Then
            tempStartPos = InStrRev(myText, searchLeftChar, tempStartPos, compareType)
            If tempStartPos < startPos Then
                tempStartPos = 0
            End If
        End If
        Return tempStartPos
    End Function


    ''' <summary>
    ''' Removes CR, turns LF into a space, and deletes each "&lt;...&gt;" span, always restarting
    ''' from the first "&lt;"; "&lt;b&gt;Name&lt;/b&gt;" becomes "Name". An unclosed "&lt;" stops
    ''' the loop and is kept.
    ''' </summary>
    Private Function StripHTML(ByRef htmlText As String) As String

        On Error GoTo ErrorHandler

        Dim myText As String
        Dim tempStartPos, tempEndPos As Integer
        Dim tempLeft, tempRight As String

        myText = Replace(htmlText, vbCr, "")
        myText = Replace(myText, vbLf, " ")
        tempStartPos = InStr(1, myText, "<", CompareMethod.Binary)
        Do While tempStartPos > 0
            tempEndPos = InStr(tempStartPos, myText, ">", CompareMethod.Binary)
            If tempEndPos = 0 Then
                Exit Do
            End If
            tempLeft = Mid(myText, 1, tempStartPos - 1)
            tempRight = Mid(myText, tempEndPos + 1, Len(myText) - tempEndPos)
            myText = tempLeft & tempRight
            tempStartPos = InStr(1, myText, "<", CompareMethod.Binary)
        Loop
        myText = Trim(myText)
        ' A single pass halves runs of spaces, so four spaces become two, not one.
        myText = Replace(myText, "  ", " ")

        ' "&nbsp;" is removed in any letter case, not turned into a space.
        StripHTML = Replace(myText, "&nbsp;", "", 1, -1, CompareMethod.Text)

        Exit Function
ErrorHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "RecurringEmailPro.StripHTML")
        ' On error the input is returned unchanged.
        StripHTML = htmlText

    End Function


    ''' <summary>
    ''' A loose check: it rejects empty text or text containing any of ' ? ! # $ % ^ &amp; * |.
    ''' Anything else passes if it contains both "@" and ".", in any order, so "x.@y" passes and
    ''' "ab.c" fails.
    ''' </summary>
    Public Function ValidSMTPAddress(ByVal smtpAddress As String) As Boolean

        On Error GoTo ErrorHandler

        ValidSMTPAddress = True

        If smtpAddress = "" Then
            ValidSMTPAddress = False
        ElseIf smtpAddress.Contains("'") Then
            ValidSMTPAddress = False
        ElseIf smtpAddress.Contains("?") Then
            ValidSMTPAddress = False
        ElseIf smtpAddress.Contains("!") Then
            ValidSMTPAddress = False
        ElseIf smtpAddress.Contains("#") Then
            ValidSMTPAddress = False
        ElseIf smtpAddress.Contains("$") Then
            ValidSMTPAddress = False
        ElseIf smtpAddress.Contains("%") Then
            ValidSMTPAddress = False
        ElseIf smtpAddress.Contains("^") Then
            ValidSMTPAddress = False
        ElseIf smtpAddress.Contains("&") Then
            ValidSMTPAddress = False
        ElseIf smtpAddress.Contains("*") Then
            ValidSMTPAddress = False
        ElseIf smtpAddress.Contains("|") Then
            ValidSMTPAddress = False
        Else
            ValidSMTPAddress = False
            If smtpAddress.Contains("@") And smtpAddress.Contains(".") Then
                ValidSMTPAddress = True
            End If
        End If

        Exit Function
ErrorHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "RecurringEmailPro.ValidateSMTPAddress")
        CYSUtil.YSUtil_MsgBox("SMTP Address: " & smtpAddress, MsgBoxResult.Ok, "RecurringEmailPro.ValidateSMTPAddress")

        Return False

    End Function


    ''' <summary>
    ''' Reads the layout written by SaveXMLEmailData. ColCount and the Col0..ColN-1 elements give
    ''' the column names, all typed String. DataCount gives the row count, and row i is the set of
    ''' repeated Row{i} elements, the k-th filling column k. Load runs outside the Try, so a missing
    ''' or malformed file raises to the caller.
    ''' </summary>
    Public Function LoadXMLNames(FilePath As String) As DataTable
        Dim MyDataTable As New DataTable("EmailsData")
        Dim NodeList As XmlNodeList

        Dim doc As XmlDocument = New XmlDocument()
        doc.Load(FilePath)
        Try
            Dim setting As XmlNode

            Dim ctr As Integer = 0
            setting = doc.SelectSingleNode("/DataEmail/ColCount")
            Dim LItem As Integer = CInt(setting.InnerText) - 1
            ctr = 0
            While ctr <= LItem

                NodeList = doc.SelectNodes("/DataEmail/DataTable/Col" & ctr)
                MyDataTable.Columns.Add(NodeList.Item(0).InnerText, Type.GetType("System.String"))

                ctr = ctr + 1
            End While
            Dim minRowCounter, maxRowCounter As Integer
            minRowCounter = 0
            maxRowCounter = CInt(doc.SelectSingleNode("/DataEmail/DataCount").InnerText)
            While minRowCounter <= maxRowCounter - 1

                ' Every cell of row i shares the element name Row{i}, so position within the node
                ' list is what maps a value to its column.
                NodeList = doc.SelectNodes("/DataEmail/Data/Row" & minRowCounter)
                Dim newCustomersRow As DataRow = MyDataTable.NewRow()
                ctr = 0
                While ctr <= LItem
                    newCustomersRow(ctr) = NodeList.Item(ctr).InnerText
                    ctr = ctr + 1
                End While
                MyDataTable.Rows.Add(newCustomersRow)
                minRowCounter = minRowCounter + 1

            End While
        Catch ex As Exception
            ' Any later failure, such as a missing ColCount or too few Row elements, yields the
            ' table as filled so far.
            CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, MsgBoxResult.Ok, "RecurringEmailPro.ReadXMLEmailData")
            Return MyDataTable
        End Try

        Return MyDataTable

    End Function

    ''' <summary>
    ''' Writes NamesTable in the layout LoadXMLNames reads. The column names go under DataTable as
    ''' Col0..ColN-1. Every cell of row i is written as a Row{i} element under Data in column order,
    ''' followed by DataCount and ColCount. Errors are shown as a message and not raised.
    ''' </summary>
    Public Sub SaveXMLEmailData(FilePath As String, ByRef NamesTable As DataTable)

        ' Create an XmlWriterSettings object with the correct options.
        Dim settings As New XmlWriterSettings()

        settings.Indent = True

        Try
            Dim minRowCounter, maxRowCounter, minColCounter, maxColCounter As Integer
            Using writer As XmlWriter = XmlWriter.Create(FilePath, settings)
                writer.WriteStartDocument()
                writer.WriteStartElement("DataEmail")
                writer.WriteStartElement("DataTable")

                maxColCounter = NamesTable.Columns.Count - 1
                minColCounter = 0

                While minColCounter <= maxColCounter

                    Try
                        ' A name that cannot be written still produces an empty element, so column
                        ' positions stay aligned.
                        writer.WriteElementString("Col" & minColCounter.ToString, NamesTable.Columns(minColCounter).ColumnName)
                    Catch ex As Exception
                        writer.WriteElementString("Col" & minColCounter.ToString, "")
                    End Try

                    minColCounter = minColCounter + 1

                End While

                writer.WriteEndElement()

                writer.WriteStartElement("Data")

                maxRowCounter = NamesTable.Rows.Count - 1
                minRowCounter = 0

                While minRowCounter <= maxRowCounter

                    maxColCounter = NamesTable.Columns.Count - 1
                    minColCounter = 0

                    While minColCounter <= maxColCounter

                        Try
                            ' A cell that cannot be written as a string is written empty, keeping
                            ' later cells at the position LoadXMLNames expects.
                            writer.WriteElementString("Row" & minRowCounter.ToString, NamesTable.Rows(minRowCounter).Item(minColCounter))
                        Catch ex As Exception
                            writer.WriteElementString("Row" & minRowCounter.ToString, "")
                        End Try

                        minColCounter = minColCounter + 1

                    End While

                    minRowCounter = minRowCounter + 1

                End While

                writer.WriteEndElement()

                ' After the loops both counters equal the totals: DataCount is the row count and
                ' ColCount the column count, even when there are no rows.
                writer.WriteElementString("DataCount", minRowCounter.ToString)
                writer.WriteElementString("ColCount", minColCounter.ToString)
                writer.WriteEndElement()

                writer.Flush()
                writer.Close()
                writer.Dispose()
            End Using

        Catch ex As Exception

            CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, MsgBoxResult.Ok, "RecurringEmailPro.SaveXMLEmailData")

        End Try



    End Sub


    ''' <summary>
    ''' Opens the workbook read-only in a hidden Excel instance and saves its first worksheet as CSV
    ''' beside the source, with ".csv" appended ("list.xlsx" becomes "list.xlsx.csv"). The name is
    ''' returned even when conversion fails, so the caller must check that the file exists.
    ''' </summary>
    Public Function ConvertExcelToCSV(ByVal FilePath As String) As String

        Dim myExcel As Excel.Application
        Dim myWorkBook As Excel.Workbook
        Dim mySheet As Excel.Worksheet
        Dim fileName As String = FilePath & ".csv"
        Dim lastLine As Integer
        Try

            myExcel = New Excel.Application

            ' With alerts off, Excel does not stop to ask questions, including when overwriting an
            ' existing CSV of the same name.
            myExcel.DisplayAlerts = False
            myExcel.ShowStartupDialog = False
            myExcel.ShowWindowsInTaskbar = False
            myExcel.ScreenUpdating = False

            lastLine = 8

            myWorkBook = myExcel.Workbooks.Open(FilePath, Reflection.Missing.Value, True)

            If Not myWorkBook Is Nothing Then
                lastLine = 10
                mySheet = myWorkBook.Worksheets(1)
                mySheet.SaveAs(fileName, Excel.XlFileFormat.xlCSVWindows, Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value)
                mySheet = Nothing
                lastLine = 26
                ' Closing without saving leaves the source workbook untouched.
                myWorkBook.Close(False)
            End If

            lastLine = 28
            ' Excel is quit before its COM objects are released.
            myExcel.Quit()

            CYSUtil.YSUtil_DestroyComObject(myWorkBook)
            CYSUtil.YSUtil_DestroyComObject(myExcel)

            myWorkBook = Nothing
            myExcel = Nothing

        Catch ex As Exception
            CYSUtil.YSUtil_MsgBox("Error occurred.  LastLineNumber: " & CStr(lastLine) & ";  Reason: " & ex.Message, vbOKOnly, "RecurringEmailPro.ConvertExcelToCSV")
            If Not myExcel Is Nothing Then myExcel.Quit()
            CYSUtil.YSUtil_DestroyComObject(myExcel)
        End Try

        Return fileName

    End Function

    ''' <summary>
    ''' Builds a string table from a comma-separated file with quoted fields and trimmed whitespace.
    ''' If any field of the first record passes CleanEmailAddress and ValidSMTPAddress, that record
    ''' is treated as data under generated letter names. Otherwise it supplies the column names. Any
    ''' failure, such as an empty file, duplicate header names or a row with more fields than
    ''' columns, shows a message and returns what was built so far.
    ''' </summary>
    Public Function GetDataTabletFromCSVFile(ByVal FileName As String) As System.Data.DataTable

        Dim tempData As New DataTable("EmailsData")
        Dim hasHeaders As Boolean
        Dim RowCount As Integer
        Dim addColumnNames() As String, allRows() As String

        Try
            Using MyReader As New TextFieldParser(FileName, System.Text.Encoding.UTF8, True)
                MyReader.TextFieldType = FieldType.Delimited
                MyReader.Delimiters = New String() {","}
                MyReader.HasFieldsEnclosedInQuotes = True
                MyReader.TrimWhiteSpace = True

                addColumnNames = MyReader.ReadFields()
                RowCount = addColumnNames.Count

                For Each tempRowString As String In addColumnNames

                    tempRowString = CleanEmailAddress(tempRowString)

                    If ValidSMTPAddress(tempRowString) Then
                        hasHeaders = True
                        Exit For
                    End If

                Next

                If hasHeaders Then

                    Dim columnLetters() As String = {"A", "B", "C", "D", "E", "F", "G", "H", "I", "J", "K", "L", "M", "N", "O", "P", "Q", "R", "S", "T", "U", "V", "W", "X", "Y", "Z"}

                    For columnCounter As Integer = 0 To addColumnNames.Count - 1

                        ' Spreadsheet-style names: 0 to 25 give A to Z; 26 gives 26\26-1 = 0 and
                        ' 26 Mod 26 = 0, so "AA"; 27 gives "AB", and 52 gives "BA".
                        Dim column As DataColumn = New DataColumn(If(columnCounter < 26, columnLetters(columnCounter), columnLetters(columnCounter \ 26 - 1) & columnLetters(columnCounter Mod 26)))
                        column.AllowDBNull = True
                        tempData.Columns.Add(column)

                    Next

                    ' The first record is data in this case, so it is kept as the first row.
                    tempData.Rows.Add(addColumnNames)

                Else

                    For Each columnDescr In addColumnNames

                        Dim column As DataColumn = New DataColumn(columnDescr)
                        column.AllowDBNull = True
                        tempData.Columns.Add(column)

                    Next

                End If

                While Not MyReader.EndOfData

                    allRows = MyReader.ReadFields()
                    tempData.Rows.Add(allRows)

                End While

            End Using
        Catch ex As Exception
            CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, MsgBoxResult.Ok, "RecurringEmailPro.GetDataTabletFromCSVFile")
        End Try


        Return tempData

    End Function

    Private Function CleanEmailAddress(ByVal emailAddress As String) As String

        On Error GoTo ErrorHandler

        Dim tempEmailAddress As String
        Dim a As Integer

        tempEmailAddress = emailAddress.Trim()

        tempEmailAddress = StripQuotes(emailAddress)

        tempEmailAddress = tempEmailAddress.Replace(vbCr, "")
        tempEmailAddress = tempEmailAddress.Replace(vbLf, "")
        tempEmailAddress = tempEmailAddress.Replace(vbTab, "")
        tempEmailAddress = tempEmailAddress.Replace(" ", "")

        If tempEmailAddress <> "" Then
            a = Asc(Right(tempEmailAddress, 1))
            If a >= 128 Then
                tempEmailAddress = Left(tempEmailAddress, Len(tempEmailAddress) - 1)
            End If
        End If

        CleanEmailAddress = tempEmailAddress

        Exit Function
ErrorHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "RecurringEmailPro.CleanEmailAddress")

    End Function


    ''' <summary>
    ''' Quotes are removed only when both the first and the last character are a single quote;
    ''' otherwise the text is returned unchanged.
    ''' </summary>
    Private Function StripQuotes(ByVal emailTo As String) As String

        Dim tmpString As String

        tmpString = Left(emailTo, 1)

        If tmpString = "'" Then
            tmpString = Right(emailTo, 1)
            If tmpString = "'" Then
                StripQuotes = Mid(emailTo, 2, Len(emailTo) - 2)
            Else
                StripQuotes = emailTo
            End If
        Else
            StripQuotes = emailTo
        End If

    End Function

    ''' <summary>
    ''' Returns the Outlook account whose SmtpAddress equals sendFromAccountWanted, or the first
    ''' account when no address is given. It returns Nothing when no account matches. Outlook's
    ''' Accounts collection is 1-based, hence the loop from 1 to Count.
    ''' </summary>
    Public Function FetchAccount(ByVal sendFromAccountWanted As String) As Microsoft.Office.Interop.Outlook.Account

        On Error GoTo ErrorHandler

        Dim outlookAccount As Account = Nothing
        Dim account As Account
        Dim smtpAddress As String
        Dim acctNumber As Integer

        With m_engine.olApp
            With .GetNamespace("MAPI")
                If sendFromAccountWanted <> "" Then
                    With .Accounts
                        For acctNumber = 1 To .Count
                            account = .Item(acctNumber)

                            If Not account Is Nothing Then
                                smtpAddress = account.SmtpAddress
                                ' The address must equal the account's SMTP address exactly under
                                ' the = comparison.
                                If smtpAddress = sendFromAccountWanted Then
                                    outlookAccount = account
                                    Exit For
                                End If
                            End If
                            account = Nothing

                        Next
                    End With
                Else
                    outlookAccount = .Accounts.Item(1)
                End If
            End With
        End With

        FetchAccount = outlookAccount

        Exit Function
ErrorHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOKOnly, "RecurringEmailPro.FetchAccount")
        ' After an error, whatever account was found before the failure, possibly Nothing, is
        ' returned.
        FetchAccount = outlookAccount

    End Function

End Module
End Namespace
