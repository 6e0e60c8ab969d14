Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace RecurringEmailProShared
''' <summary>
''' Names the format of an item's body as "HTML", "RTF" or "TEXT", the names CState uses.
''' </summary>
Public Class CEditorFormat

    Public Function GetEditorFormat(ByVal mailItem As Outlook.MailItem) As String
        If mailItem.BodyFormat = Outlook.OlBodyFormat.olFormatHTML Then
            Return "HTML"
        ElseIf mailItem.BodyFormat = Outlook.OlBodyFormat.olFormatRichText Then
            Return "RTF"
        End If
        Return "TEXT"
    End Function

End Class
End Namespace
