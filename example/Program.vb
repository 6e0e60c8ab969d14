' The short host that does the engine's part: it starts the stand-in Outlook on a mailbox folder and the
' engine stand-in, creates the module by its ProgId, opens the explorer window and hands each line typed
' on standard input to the module as a message.
Imports ElnetoInterfaceEngine
Imports Outlook = Microsoft.Office.Interop.Outlook

Module Program
    Sub Main(ByVal args As String())
        Dim olApp As New Outlook.Application(If(args.Length > 0, args(0), "mailbox"))
        Dim engine As Object = New CEngine(olApp)
        Dim addIn As IModuleAPI = CreateObject("CRecurringEmailPro_NET.CRecurringEmailPro")
        addIn.YSStartup(engine)
        addIn.YSSendMessage("SC")
        Dim explorer As Outlook.Explorer = olApp.ActiveExplorer()
        addIn.YSExplorerOpen(explorer)

        Dim reader As New Threading.Thread(
            Sub()
                Dim line As String = Console.ReadLine()
                While line IsNot Nothing
                    Dim message As String = line
                    explorer.Invoke(Sub() addIn.YSSendMessage(message))
                    line = Console.ReadLine()
                End While
            End Sub) With {.IsBackground = True}
        AddHandler explorer.Shown, Sub() reader.Start()
        System.Windows.Forms.Application.Run(explorer)
        addIn.YSShutdown()
    End Sub
End Module
