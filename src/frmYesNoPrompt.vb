Imports RecurringEmailPro.RecurringEmailProShared.GlobalShared

''' <summary>
''' Asks whether a late email is still sent. Response is 1 for Yes (send) and 2 for No (cancel);
''' ApplyToAll says whether the answer covers the other late emails of this timer tick.
''' </summary>
Public Class frmYesNoPrompt

	Private m_response As Integer

	Public ReadOnly Property Response() As Integer
		Get
			Return m_response
		End Get
	End Property

	Public ReadOnly Property ApplyToAll() As Boolean
		Get
			Return chkApplyToAll.Checked
		End Get
	End Property

	Private Sub cmdYes_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdYes.Click
		m_response = m_responseYes
		Me.Close()
	End Sub

	Private Sub cmdNo_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdNo.Click
		m_response = m_responseNo
		Me.Close()
	End Sub

	Private Sub frmYesNoPrompt_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		YSUtil_SetTheme(Me)
	End Sub
End Class
