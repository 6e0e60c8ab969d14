Imports Outlook = Microsoft.Office.Interop.Outlook
Imports System.Collections.ObjectModel

Namespace RecurringEmailProShared
''' <summary>
''' The address entries of a per-recipient campaign: one per recipient of the template, with the
''' values of the wanted data columns taken from the data row that holds the recipient's address.
''' </summary>
Friend Class CAddressEntries

    Private m_addressEntries As New Collection(Of CAddressEntry)

    ''' <summary>
    ''' Adds, for each row of the data table, the row's first cell that is a valid address as a
    ''' recipient of the item.
    ''' </summary>
    Public Function LoadDataTableRecipients(ByVal mailItem As Outlook.MailItem) As Boolean
        For Each row As DataRow In m_DataTable.Rows
            For Each cell As Object In row.ItemArray
                If ValidSMTPAddress(CStr(cell)) Then
                    mailItem.Recipients.Add(CStr(cell)).Resolve()
                    Exit For
                End If
            Next
        Next
        Return True
    End Function

    ''' <summary>
    ''' A key that is a number N takes the N-th column, any other key the column of that name.
    ''' </summary>
    Public Function Load(ByVal columns As Collection(Of String), ByVal recipients As Outlook.Recipients) As Boolean
        For index As Integer = 1 To recipients.Count
            Dim addressEntry As New CAddressEntry
            addressEntry.Name = recipients.Item(index).Name
            addressEntry.Address = recipients.Item(index).Address
            Dim dataRow As DataRow = FindDataRow(addressEntry.Address)
            If Not columns Is Nothing Then
                For Each key As String In columns
                    Dim value As String = ""
                    If Not dataRow Is Nothing Then
                        If IsNumeric(key) AndAlso CInt(key) >= 1 AndAlso CInt(key) <= dataRow.Table.Columns.Count Then
                            value = CStr(dataRow(CInt(key) - 1))
                        ElseIf dataRow.Table.Columns.Contains(key) Then
                            value = CStr(dataRow(key))
                        End If
                    End If
                    addressEntry.Columns.Add(key, value)
                Next
            End If
            m_addressEntries.Add(addressEntry)
        Next
        Return True
    End Function

    Private Function FindDataRow(ByVal address As String) As DataRow
        If m_DataTable Is Nothing Then Return Nothing
        For Each row As DataRow In m_DataTable.Rows
            For Each cell As Object In row.ItemArray
                If String.Equals(CStr(cell), address, StringComparison.OrdinalIgnoreCase) Then Return row
            Next
        Next
        Return Nothing
    End Function

    Public Function Count() As Integer
        Return m_addressEntries.Count
    End Function

    Public Function Item(ByVal index As Integer) As CAddressEntry
        Return m_addressEntries.Item(index)
    End Function

End Class
End Namespace
