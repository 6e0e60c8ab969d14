Imports System.IO

Namespace RecurringEmailProShared
''' <summary>
''' The files of a folder and of its subfolders. FolderName ends with a separator and FileName(i) is
''' the path below it, so FolderName &amp; FileName(i) is the full path of each file.
''' </summary>
Public Class CFileList

    Private m_folderName As String
    Private m_fileNames As String()

    Public Property FolderName() As String
        Get
            Return m_folderName
        End Get

        Set(ByVal value As String)
            m_folderName = value.TrimEnd(Path.DirectorySeparatorChar, "\"c) & Path.DirectorySeparatorChar
            m_fileNames = Directory.GetFiles(m_folderName, "*", SearchOption.AllDirectories)
            For X As Integer = 0 To m_fileNames.Count - 1
                m_fileNames(X) = m_fileNames(X).Substring(m_folderName.Length)
            Next
        End Set
    End Property

    Public ReadOnly Property FileCount() As Integer
        Get
            Return m_fileNames.Count
        End Get
    End Property

    Public ReadOnly Property FileName(ByVal index As Integer) As String
        Get
            Return m_fileNames(index)
        End Get
    End Property

End Class
End Namespace
