''' <summary>
''' Progress window whose load step applies the shared theme and fills its caption and label from
''' language entries 17 and 18; it stays open until a caller invokes Done, which closes it.
''' </summary>
Public Class frmEmaiAddressProgress

	Private m_langStrings As Dictionary(Of String, String)

    Public Sub Done()
        Me.Close()
    End Sub

	Private Sub frmProgress_Load(sender As Object, e As EventArgs) Handles MyBase.Load
		On Error GoTo errorHandler

		Call ElnetoShared.CYSUtil.YSUtil_SetTheme(Me)

		ElnetoShared.CYSUtil.YSUtil_LoadLanguageStrings(m_langStrings, "RecurringEmailPro")

		SetControlsWithLocalStrings()

		Exit Sub

errorHandler:
		MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkOnly, "RecurringEmailPro.frmProgress_Load")
	End Sub

	Private Sub SetControlsWithLocalStrings()
		Me.Text = ElnetoShared.CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 17)

		lblProcessing.Text = ElnetoShared.CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 18)
	End Sub
End Class
