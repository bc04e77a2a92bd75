' Start of the stand-in for Visual Studio (see Host.vb); no part of the add-in.
' Usage: VisualStudio.exe <.AddIn file> <gadget project folder> [<LocaleID> <Tools menu caption>] [<file>=<unsaved text>]...

Module Program
    Sub Main(ByVal args() As String)
        Dim localeId As Integer = 1033
        Dim toolsCaption As String = "Tools"
        Dim unsaved As New Dictionary(Of String, String)
        Dim index As Integer = 2
        If args.Length > 3 AndAlso Not args(2).Contains("=") Then
            localeId = CInt(args(2))
            toolsCaption = args(3)
            index = 4
        End If
        For Each arg As String In args.Skip(index)
            unsaved(arg.Substring(0, arg.IndexOf("="))) = arg.Substring(arg.IndexOf("=") + 1)
        Next

        Dim host As New Host(args(0), args(1), localeId, toolsCaption, unsaved)
        host.Start()
        Console.WriteLine("Tools menu: " & String.Join(", ", host.ToolsButtons))
        ' Clicks each button as Visual Studio does: asks its status and runs it when it is enabled.
        Dim target As IDTCommandTarget = host.AddIn
        For Each button As String In host.ToolsButtons
            Dim status As vsCommandStatus
            Dim handled As Boolean
            target.QueryStatus(button, vsCommandStatusTextWanted.vsCommandStatusTextWantedNone, status, Nothing)
            Console.WriteLine(button & ": enabled " & ((status And vsCommandStatus.vsCommandStatusEnabled) <> 0) & ", supported " & ((status And vsCommandStatus.vsCommandStatusSupported) <> 0))
            If (status And vsCommandStatus.vsCommandStatusEnabled) <> 0 Then
                target.Exec(button, vsCommandExecOption.vsCommandExecOptionDoDefault, Nothing, Nothing, handled)
                Console.WriteLine("handled " & handled)
            End If
        Next
    End Sub
End Module
