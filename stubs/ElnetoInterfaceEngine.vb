' Stand-in for the add-in engine that runs inside Outlook (ElnetoInterfaceEngine, with HookLibrary's
' KeyStroke type): the interfaces between engine and module, and a plain engine that holds the stand-in
' Outlook, puts the module's buttons on its windows, routes messages and writes the log.
Imports System.Windows.Forms
Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace HookLibrary
    Public Class KeyStroke
    End Class
End Namespace

Namespace ElnetoInterfaceEngine

    Public Class EventSelectors
        Public Enum EventSelectorType
            ItemAdd
            ItemChange
            ItemRemove
            ItemSend
        End Enum
    End Class

    Public Interface IModuleAPI
        Function YSStartup(ByRef Engine As Object) As Integer
        Function YSShutdown() As Integer
        Function YSSendMessage(ByRef theMessage As String) As String
        Function YSExplorerOpen(ByVal explorer As Outlook.Explorer) As Integer
        Function YSExplorerClose(ByVal explorer As Outlook.Explorer) As Integer
        Function YSExplorerActivate(ByVal explorer As Outlook.Explorer) As Integer
        Function YSExplorerDeactivate(ByVal explorer As Outlook.Explorer) As Integer
        Function YSInspectorOpen(ByVal inspector As Outlook.Inspector) As Integer
        Function YSInspectorClose(ByVal inspector As Outlook.Inspector) As Integer
        Function YSInspectorActivate(ByVal inspector As Outlook.Inspector) As Integer
        Function YSInspectorDeactivate(ByVal inspector As Outlook.Inspector) As Integer
        Function YSButtonAction(ByRef buttonId As Integer, ByRef CancelDefault As Boolean) As Integer
        Function YSMenuAction(ByRef menuId As Integer, ByRef CancelDefault As Boolean) As Integer
        Function YSHotkeyAction(ByRef theHotkey As HookLibrary.KeyStroke) As Integer
        Function YSItemEvent(ByRef EventSelector As EventSelectors.EventSelectorType, ByRef item As Object, ByRef Cancel As Boolean, ByRef folderEntryId As String, ByRef folderStoreId As String) As Integer
        ReadOnly Property User As String
        ReadOnly Property Version As String
        ReadOnly Property Key As String
        ReadOnly Property RegistryName As String
        ReadOnly Property FriendlyName As String
    End Interface

    Public Interface IEngineAPI
        ReadOnly Property olApp As Outlook.Application
        Sub YSAddButtonExplorer(ByVal [module] As IModuleAPI, ByVal buttonId As Integer, ByVal faceId As Integer, ByVal caption As String, ByVal beginGroup As Boolean, ByVal explorer As Outlook.Explorer, ByVal section As String, ByVal tag As String)
        Sub YSAddButtonInspector(ByVal [module] As IModuleAPI, ByVal buttonId As Integer, ByVal faceId As Integer, ByVal caption As String, ByVal beginGroup As Boolean, ByVal inspector As Outlook.Inspector, ByVal section As String, ByVal tag As String)
        Function YSSendMessageToModule(ByVal moduleName As String, ByVal message As String) As String
        Sub WriteToLog(ByVal [module] As IModuleAPI, ByVal functionName As String, ByVal message As String)
    End Interface

    ''' <summary>The engine: the modules it knows are those that added a button.</summary>
    Public Class CEngine
        Implements IEngineAPI
        Private ReadOnly m_olApp As Outlook.Application
        Private ReadOnly m_modules As New Dictionary(Of String, IModuleAPI)

        Public Sub New(ByVal olApp As Outlook.Application)
            m_olApp = olApp
            ' The current profile gives the settings title, as the engine does inside Outlook.
            SaveSetting("ElnetoSoftware", "ElnetoSoftware", "CurrentProfile", "ElnetoSoftware - " & olApp.Session.CurrentProfileName)
            AddHandler olApp.NewInspector, AddressOf OnNewInspector
        End Sub

        Public ReadOnly Property olApp As Outlook.Application Implements IEngineAPI.olApp
            Get
                Return m_olApp
            End Get
        End Property

        Private Sub OnNewInspector(ByVal inspector As Outlook.Inspector)
            For Each [module] As IModuleAPI In m_modules.Values.ToArray()
                [module].YSInspectorOpen(inspector)
            Next
        End Sub

        Private Sub AddButton(ByVal [module] As IModuleAPI, ByVal toolBar As ToolStrip, ByVal buttonId As Integer, ByVal caption As String, ByVal tag As String)
            m_modules([module].RegistryName) = [module]
            Dim button As New ToolStripButton(caption) With {.Tag = [module], .ToolTipText = tag}
            AddHandler button.Click, Sub()
                                         Dim cancelDefault As Boolean
                                         [module].YSButtonAction(buttonId, cancelDefault)
                                     End Sub
            toolBar.Items.Add(button)
        End Sub

        Public Sub YSAddButtonExplorer(ByVal [module] As IModuleAPI, ByVal buttonId As Integer, ByVal faceId As Integer, ByVal caption As String, ByVal beginGroup As Boolean, ByVal explorer As Outlook.Explorer, ByVal section As String, ByVal tag As String) Implements IEngineAPI.YSAddButtonExplorer
            AddButton([module], explorer.ToolBar, buttonId, caption, tag)
        End Sub

        Public Sub YSAddButtonInspector(ByVal [module] As IModuleAPI, ByVal buttonId As Integer, ByVal faceId As Integer, ByVal caption As String, ByVal beginGroup As Boolean, ByVal inspector As Outlook.Inspector, ByVal section As String, ByVal tag As String) Implements IEngineAPI.YSAddButtonInspector
            AddButton([module], inspector.ToolBar, buttonId, caption, tag)
        End Sub

        ''' <summary>"engine" takes "invalidate", which drops the modules' compose-window buttons.</summary>
        Public Function YSSendMessageToModule(ByVal moduleName As String, ByVal message As String) As String Implements IEngineAPI.YSSendMessageToModule
            If moduleName = "engine" Then
                If message = "invalidate" Then
                    For Each inspector As Outlook.Inspector In m_olApp.OpenInspectors
                        For Each item As ToolStripItem In inspector.ToolBar.Items.Cast(Of ToolStripItem).ToArray()
                            If TypeOf item.Tag Is IModuleAPI Then inspector.ToolBar.Items.Remove(item)
                        Next
                    Next
                End If
                Return "noerror"
            End If
            Return m_modules(moduleName).YSSendMessage(message)
        End Function

        Public Sub WriteToLog(ByVal [module] As IModuleAPI, ByVal functionName As String, ByVal message As String) Implements IEngineAPI.WriteToLog
            Call New ElnetoShared.CLog().SaveMessage([module].RegistryName, functionName, message, False)
        End Sub
    End Class
End Namespace
