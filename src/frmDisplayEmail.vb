' Opens a saved Outlook message as a new item from a template, saves that copy, wraps it in a
' Redemption SafeMailItem and displays it, then shows this form so the user can answer yes or no.
' The Yes and No buttons drop the held copy, raise DisplayEmailResult with the choice and close
' the form. Load applies the shared theme and fills m_langStrings, which ShowIt's prompts and
' SetControlsWithLocalStrings read by numeric index.
Imports ElnetoShared
Imports Microsoft.Office.Interop

Friend Class frmDisplayEmail
    Inherits System.Windows.Forms.Form

    Public Event DisplayEmailResult(sendWanted As Boolean)

    ''' <summary>
    ''' Declared without a type, so it is Object and every call on it is late-bound; it holds the
    ''' copy made from the template until a button clears it.
    ''' </summary>
    Private m_newMailCopy

    Private m_langStrings As Dictionary(Of String, String)

    Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hWnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer

    ''' <summary>
    ''' Returns True once the message and the form are both shown; on any error the handler runs and
    ''' the function falls through to return its default False.
    ''' </summary>
    Public Function ShowIt(ByRef olApp As Microsoft.Office.Interop.Outlook.Application, ByRef msgPath As String) As Boolean

        On Error GoTo errorHandler

        ' Checkpoint reported by the error handler, moving through 2, 4, 6, 8 and 10 as steps
        ' complete, so an error while displaying the item reports 6.
        Dim lineNum As Integer = 2

        Me.Visible = False

        lineNum = 4

        MsgBox(CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 7))

        m_newMailCopy = olApp.CreateItemFromTemplate(msgPath)

        MsgBox(CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 8))

        m_newMailCopy.Save()

        ' Turn it into a SafeMailItem

        Dim safemailitem As Redemption.SafeMailItem = CreateObject("SSOutlook.SSSafeMailItem")
        safemailitem.Item = m_newMailCopy

        lineNum = 6

		' dont want emails going out until the 'Send' button is pressed on the frmTimeToEmail

		'Display Form
		MsgBox("Displaying (according to insp)")
		CObj(safemailitem).Display()
        ' Lets pending window messages run so the displayed item can appear before this form is
        ' shown.
        System.Windows.Forms.Application.DoEvents()

        MsgBox("Showing myself")
        lineNum = 8
        Me.Show()

        lineNum = 10

        Me.Visible = True

        ShowIt = True
        Exit Function

errorHandler:
        MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkOnly, "RecurringEmailPro.frmDisplayEmail.ShowIt")

        CYSUtil.YSUtil_MsgBox("Error occurred at line " & lineNum & ".  Reason: " & Err.Description, _
                                MsgBoxStyle.OkOnly, _
                                "RecurringEmailPro.frmDisplayEmail.ShowIt")
    End Function

    Private Sub SetWordAsEditor(ByRef enable As Boolean, ByRef outlookVersion As String)
		Dim reg As CRegistry
        Dim rc As Boolean
        Dim value As String
        Dim flag As Long
        Dim setting As Long

        On Error GoTo errorHandler

        reg = New CRegistry

        ' Versions starting with "9" map to the 9.0 key; others use their first two characters, so
        ' "11.0.5608" opens Office\11.0\Outlook\Options\Mail.
        If Strings.Left(outlookVersion, 1) = "9" Then
            rc = reg.OpenKey("Software\Microsoft\Office\9.0\Outlook\Options\Mail", Microsoft.Win32.RegistryHive.CurrentUser, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Else
            value = Strings.Left(outlookVersion, 2)

            rc = reg.OpenKey("Software\Microsoft\Office\" & value & ".0\Outlook\Options\Mail", _
                                Microsoft.Win32.RegistryHive.CurrentUser, _
                                Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        End If

        ' If the key cannot be opened nothing is written, but CloseKey still runs.
        If rc = True Then
            setting = reg.GetLong("EditorPreference", 0)
            If enable = True Then
                ' set bit 0 (binary 1)
                setting = setting Or &H1
            Else
                ' &HFFFFFFFE is the Integer -2, which widens to a Long with every bit set except
                ' bit 0, so only bit 0 is cleared: 3 becomes 2 and 2 stays 2.
                setting = setting And &HFFFFFFFE
            End If

            Call reg.PutLong("EditorPreference", setting)

        End If

        Call reg.CloseKey()

        reg = Nothing

        Exit Sub

errorHandler:
        MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkCancel, "RecurringEmailPro.SetWordAsEditor")
    End Sub

    Private Sub cmdNo_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdNo.Click
        m_newMailCopy = Nothing
        ' The event is raised before Close, so handlers receive False while the form is still
        ' open.
        RaiseEvent DisplayEmailResult(False)

        Me.Close()
    End Sub

    Private Sub cmdYes_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdYes.Click
        m_newMailCopy = Nothing
        RaiseEvent DisplayEmailResult(True)

		Me.Close()
    End Sub

    Private Sub frmDisplayEmail_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error GoTo errorHandler

        Call CYSUtil.YSUtil_SetTheme(Me)

        CYSUtil.YSUtil_LoadLanguageStrings(m_langStrings, "RecurringEmailPro")

		SetControlsWithLocalStrings()

        Exit Sub

errorHandler:
        MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkOnly, "RecurringEmailPro.frmDisplayEmail_Load")

    End Sub

    Private Sub SetControlsWithLocalStrings()
        Me.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 9)

		Frame1.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 10)

		Label1.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 11)

		Label2.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 12)

		cmdYes.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 13)

        cmdNo.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 14)
    End Sub
End Class
