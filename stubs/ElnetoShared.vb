' Stand-in for the maker's shared library ElnetoShared: the CYSUtil helpers, the log file (CLog) and
' registry access (CRegistry), written from the module's calls.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Microsoft.Win32

Namespace ElnetoShared

    Public Module CYSUtil

        ''' <summary>Shows the box and writes its text to the log.</summary>
        Public Function YSUtil_MsgBox(ByVal prompt As String, Optional ByVal buttons As Integer = 0, Optional ByVal title As String = "") As MsgBoxResult
            Call New CLog().SaveMessage("MsgBox", title, prompt, False)
            Return MsgBox(prompt, CType(buttons, MsgBoxStyle), title)
        End Function

        ''' <summary>"ElnetoSoftware - " and the current profile, as the engine records it.</summary>
        Public Function YSUtil_GetAppTitle() As String
            Return GetSetting("ElnetoSoftware", "ElnetoSoftware", "CurrentProfile", "ElnetoSoftware")
        End Function

        ''' <summary>The AppDataFolder setting when set, else a folder under the user's application data.</summary>
        Public Function YSUtil_GetAppDataFolder(ByRef foundSetting As Boolean) As String
            Dim folder As String = GetSetting(YSUtil_GetAppTitle(), "ElnetoSoftware", "AppDataFolder", "")
            foundSetting = folder <> ""
            If Not foundSetting Then folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ElnetoSoftware")
            folder = folder.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            Directory.CreateDirectory(folder)
            Return folder
        End Function

        Public Sub YSUtil_DeleteFile(ByVal fileName As String)
            File.Delete(fileName)
        End Sub

        ''' <summary>Moves the file into the Recycle Bin folder of the application data folder.</summary>
        Public Sub YSUtil_DeleteToRecycleBin(ByVal fileName As String)
            Dim bin As String = YSUtil_GetAppDataFolder(False) & "Recycle Bin"
            Directory.CreateDirectory(bin)
            File.Move(fileName, Path.Combine(bin, Guid.NewGuid().ToString("N") & "-" & Path.GetFileName(fileName)))
        End Sub

        ''' <summary>Deletes what the folder holds; the folder itself stays.</summary>
        Public Sub YSUtil_RecursiveDeleteFolder(ByVal folder As String, ByVal includeSubfolders As Boolean)
            If Not Directory.Exists(folder) Then Return
            For Each fileName As String In Directory.GetFiles(folder)
                File.Delete(fileName)
            Next
            If includeSubfolders Then
                For Each subfolder As String In Directory.GetDirectories(folder)
                    Directory.Delete(subfolder, True)
                Next
            End If
        End Sub

        Public Sub YSUtil_DestroyComObject(ByVal comObject As Object)
            If comObject IsNot Nothing AndAlso Marshal.IsComObject(comObject) Then Marshal.ReleaseComObject(comObject)
        End Sub

        Public Sub YSUtil_SetTheme(ByVal form As Form)
            form.BackColor = Drawing.Color.FromArgb(234, 241, 250)
        End Sub

        ''' <summary>Reads "id=text" lines from the module's strings file beside the assemblies.</summary>
        Public Sub YSUtil_LoadLanguageStrings(ByRef strings As Dictionary(Of String, String), ByVal moduleName As String)
            strings = New Dictionary(Of String, String)
            Dim fileName As String = Path.Combine(Path.GetDirectoryName(GetType(CYSUtil).Assembly.Location), moduleName & ".strings")
            For Each line As String In File.ReadAllLines(fileName)
                Dim separator As Integer = line.IndexOf("="c)
                If separator > 0 Then strings(line.Substring(0, separator).Trim()) = line.Substring(separator + 1)
            Next
        End Sub

        Public Function YSUtil_GetHelpForControl(ByVal strings As Dictionary(Of String, String), ByVal id As Integer) As String
            Dim text As String = ""
            If strings IsNot Nothing Then strings.TryGetValue(CStr(id), text)
            Return text
        End Function

        ''' <summary>No volume licence is held here, so there is no licensed user name.</summary>
        Public Function YSUtil_GetUserNameFromVolumeLicenses() As String
            Return ""
        End Function

        Public Function OutlookTypeName(ByVal item As Object) As String
            Return TypeName(item)
        End Function
    End Module

    Public Class CLog
        Private Shared ReadOnly s_lock As New Object

        ''' <summary>Appends one line to ElnetoSoftware.log in the application data folder.</summary>
        Public Sub SaveMessage(ByVal section As String, ByVal functionName As String, ByVal message As String, ByVal flag As Boolean)
            SyncLock s_lock
                File.AppendAllText(YSUtil_GetAppDataFolder(False) & "ElnetoSoftware.log", Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & section & "." & functionName & vbTab & message & Environment.NewLine)
            End SyncLock
        End Sub
    End Class

    Public Class CRegistry
        Private m_key As RegistryKey

        Public Function OpenKey(ByVal keyPath As String, ByVal hive As RegistryHive, ByVal permission As RegistryKeyPermissionCheck) As Boolean
            m_key = RegistryKey.OpenBaseKey(hive, RegistryView.Default).CreateSubKey(keyPath, permission)
            Return m_key IsNot Nothing
        End Function

        Public Function GetLong(ByVal valueName As String, ByVal defaultValue As Long) As Long
            Return CLng(m_key.GetValue(valueName, defaultValue))
        End Function

        Public Sub PutLong(ByVal valueName As String, ByVal value As Long)
            m_key.SetValue(valueName, value, RegistryValueKind.QWord)
        End Sub

        Public Sub CloseKey()
            If m_key IsNot Nothing Then m_key.Close()
            m_key = Nothing
        End Sub
    End Class
End Namespace
