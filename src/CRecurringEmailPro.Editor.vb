Partial Public Class CRecurringEmailPro

	''' <summary>
	'''	Inserts the text at the cursor of the compose window's editor
	''' </summary>
	Private Sub InsertText(ByVal safeInspector As Redemption.SafeInspector, ByVal text As String)
		' Setting the selected text replaces the selection, so the text goes in at the cursor.
		safeInspector.PlainTextEditor.SelText = text
	End Sub

End Class
