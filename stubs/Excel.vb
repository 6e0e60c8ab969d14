' Stand-in for Microsoft.Office.Interop.Excel (the Excel host program, which does not run here): a
' workbook is read through the ExcelDataReader package, and SaveAs writes the first sheet as CSV.
Imports System.IO
Imports System.Text
Imports ExcelDataReader

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlFileFormat
        xlCSVWindows = 23
    End Enum

    Public Class Application
        Public Property DisplayAlerts As Boolean
        Public Property ShowStartupDialog As Boolean
        Public Property ShowWindowsInTaskbar As Boolean
        Public Property ScreenUpdating As Boolean
        Public ReadOnly Property Workbooks As New Workbooks

        Public Sub Quit()
        End Sub
    End Class

    Public Class Workbooks
        Public Function Open(ByVal fileName As String, Optional ByVal updateLinks As Object = Nothing, Optional ByVal [readOnly] As Object = Nothing) As Workbook
            Using stream As FileStream = File.Open(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using reader As IExcelDataReader = ExcelReaderFactory.CreateReader(stream)
                    Dim rows As New List(Of Object())
                    While reader.Read()
                        Dim cells(reader.FieldCount - 1) As Object
                        For column As Integer = 0 To reader.FieldCount - 1
                            cells(column) = reader.GetValue(column)
                        Next
                        rows.Add(cells)
                    End While
                    Return New Workbook(rows)
                End Using
            End Using
        End Function
    End Class

    Public Class Workbook
        Private ReadOnly m_firstSheet As Worksheet

        Friend Sub New(ByVal rows As List(Of Object()))
            m_firstSheet = New Worksheet(rows)
        End Sub

        ''' <summary>Only the first sheet is read.</summary>
        Public ReadOnly Property Worksheets(ByVal index As Integer) As Worksheet
            Get
                ' The index is ignored; Excel gives the sheet at that 1-based index or with that
                ' name.
                Return m_firstSheet
            End Get
        End Property

        Public Sub Close(Optional ByVal saveChanges As Object = Nothing)
        End Sub
    End Class

    Public Class Worksheet
        Private ReadOnly m_rows As List(Of Object())

        Friend Sub New(ByVal rows As List(Of Object()))
            m_rows = rows
        End Sub

        ''' <summary>
        ''' fileFormat and the other options are ignored and every cell is written quoted; Excel
        ''' saves in the format fileFormat names and quotes only cells that need it.
        ''' </summary>
        Public Sub SaveAs(ByVal fileName As String, Optional ByVal fileFormat As Object = Nothing, Optional ByVal password As Object = Nothing, Optional ByVal writeResPassword As Object = Nothing, Optional ByVal readOnlyRecommended As Object = Nothing, Optional ByVal createBackup As Object = Nothing, Optional ByVal addToMru As Object = Nothing, Optional ByVal textCodepage As Object = Nothing, Optional ByVal textVisualLayout As Object = Nothing, Optional ByVal local As Object = Nothing)
            Dim csv As New StringBuilder
            For Each cells As Object() In m_rows
                csv.AppendLine(String.Join(",", cells.Select(Function(cell) """" & Convert.ToString(cell).Replace("""", """""") & """")))
            Next
            File.WriteAllText(fileName, csv.ToString(), Encoding.UTF8)
        End Sub
    End Class
End Namespace
