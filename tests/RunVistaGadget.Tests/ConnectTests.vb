''' <summary>
''' Each test loads the add-in through the Visual Studio stand-in from the built
''' RunVistaGadget.AddIn. They share the add-in's folder, so they run one at a time in one class.
''' </summary>
Public Class ConnectTests
    Private Const CommandName As String = "RunVistaGadget.Connect.RunVistaGadget"
    ''' <summary>
    ''' Host reads the built .AddIn file from the test run's folder and resolves its Assembly path
    ''' relative to that folder.
    ''' </summary>
    Private m_addInFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RunVistaGadget.AddIn")

    ''' <summary>A new folder with gadget.xml, css/a.css and MyGadget.vbproj.</summary>
    Private Function NewProject() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Path.Combine(folder, "css"))
        File.WriteAllText(Path.Combine(folder, "gadget.xml"), "<gadget/>")
        File.WriteAllText(Path.Combine(folder, "css", "a.css"), "old")
        File.WriteAllText(Path.Combine(folder, "MyGadget.vbproj"), "<Project/>")
        Return folder
    End Function

    Private Function NewHost(ByVal localeId As Integer, ByVal toolsCaption As String, Optional ByVal project As String = Nothing, Optional ByVal unsaved As Dictionary(Of String, String) = Nothing) As Host
        ' Each host gets a new project folder unless one is passed, and an empty unsaved map when
        ' none is given.
        Return New Host(m_addInFile, If(project, NewProject()), localeId, toolsCaption, If(unsaved, New Dictionary(Of String, String)))
    End Function

    <Fact>
    Public Sub UISetupPutsButtonAtTopOfLocalizedToolsMenu()
        For Each menu As Object() In {New Object() {1033, "Tools"}, New Object() {1031, "Extras"}, New Object() {2052, "工具"}}
            Dim host As Host = NewHost(menu(0), menu(1))
            host.Connect(ext_ConnectMode.ext_cm_UISetup)
            Assert.Equal({CommandName}, host.ToolsButtons)
        Next
        Dim startup As Host = NewHost(1033, "Tools")
        startup.Connect(ext_ConnectMode.ext_cm_Startup)
        Assert.Empty(startup.ToolsButtons)
    End Sub

    <Fact>
    Public Sub QueryStatusAnswersOnlyItsCommand()
        Dim host As Host = NewHost(1033, "Tools")
        host.Start()
        Dim target As IDTCommandTarget = host.AddIn
        Dim status As vsCommandStatus
        target.QueryStatus(CommandName, vsCommandStatusTextWanted.vsCommandStatusTextWantedNone, status, Nothing)
        Assert.Equal(vsCommandStatus.vsCommandStatusEnabled Or vsCommandStatus.vsCommandStatusSupported, status)
        target.QueryStatus("RunVistaGadget.Connect.Other", vsCommandStatusTextWanted.vsCommandStatusTextWantedNone, status, Nothing)
        Assert.Equal(vsCommandStatus.vsCommandStatusUnsupported, status)
        ' With a text request, such as the name here, the add-in must leave the status as it was.
        ' Presetting Latched shows that it did.
        status = vsCommandStatus.vsCommandStatusLatched
        target.QueryStatus(CommandName, vsCommandStatusTextWanted.vsCommandStatusTextWantedName, status, Nothing)
        Assert.Equal(vsCommandStatus.vsCommandStatusLatched, status)
    End Sub

    <Fact>
    Public Sub ExecSavesPacksAndRemovesInstalledCopy()
        Dim project As String = NewProject()
        Dim output As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(output)
        File.WriteAllText(Path.Combine(output, "MyGadget.gadget"), "old")
        ' A Sidebar install would leave this folder in local app data; Exec must delete it.
        Dim installed As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Microsoft", "Windows Sidebar", "Gadgets", "MyGadget.gadget")
        Directory.CreateDirectory(installed)
        ' The file on disk holds "old" while the unsaved document holds "saved", so the packed
        ' entry shows whether Exec saved before packing.
        Dim host As Host = NewHost(1033, "Tools", project, New Dictionary(Of String, String) From {{Path.Combine("css", "a.css"), "saved"}})
        host.Start()
        Dim target As IDTCommandTarget = host.AddIn
        ' It starts True, so the first Exec must set it to False itself.
        Dim handled As Boolean = True
        ' Settings.xml puts the .gadget in the current folder.
        Dim currentDirectory As String = Environment.CurrentDirectory
        Environment.CurrentDirectory = output
        Try
            target.Exec("RunVistaGadget.Connect.Other", vsCommandExecOption.vsCommandExecOptionDoDefault, Nothing, Nothing, handled)
            Assert.False(handled)
            ' An unknown command must leave the old .gadget untouched.
            Assert.Equal("old", File.ReadAllText(Path.Combine(output, "MyGadget.gadget")))

            ' Mono can't open the .gadget, so the add-in shows a message box; this closes it.
            Dim closer As New System.Windows.Forms.Timer With {.Interval = 500}
            AddHandler closer.Tick, Sub()
                                        ' ToList copies OpenForms first, because closing a form
                                        ' changes that collection during the loop.
                                        For Each form As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToList()
                                            form.Close()
                                        Next
                                    End Sub
            closer.Start()
            target.Exec(CommandName, vsCommandExecOption.vsCommandExecOptionDoDefault, Nothing, Nothing, handled)
            closer.Stop()
        Finally
            ' Restoring the folder in Finally keeps a failed assert from leaving the process in
            ' the output folder.
            Environment.CurrentDirectory = currentDirectory
        End Try
        Assert.True(handled)
        Using gadget As New Ionic.Zip.ZipFile(Path.Combine(output, "MyGadget.gadget"))
            ' MyGadget.vbproj must not be packed. Zip entry names use "/" whatever the platform
            ' separator.
            Assert.Equal({"css/a.css", "gadget.xml"}, gadget.EntryFileNames.OrderBy(Function(name) name))
            Dim text As New MemoryStream
            gadget("css/a.css").Extract(text)
            Assert.Equal("saved", System.Text.Encoding.UTF8.GetString(text.ToArray()))
        End Using
        Assert.False(Directory.Exists(installed))
    End Sub

    <Fact>
    Public Sub EnumProjectItemsListsEveryItemWithFoldersBeforeTheirChildren()
        Dim host As Host = NewHost(1033, "Tools")
        Dim project As Project = host.Dte.Solution.Projects.Item(1)
        Using zip As New Ionic.Zip.ZipFile()
            ' Host sorts each folder's entries ordinally, so "MyGadget.vbproj" (M, 77) comes
            ' before "css" (c, 99) and "gadget.xml" (g, 103). A folder's name is listed before its
            ' children.
            Dim names As String = New RunGadgetHelper(host.Dte).EnumProjectItems(project.ProjectItems, zip, Path.GetDirectoryName(project.FullName))
            Assert.Equal("MyGadget.vbproj" & vbNewLine & "css" & vbNewLine & "a.css" & vbNewLine & "gadget.xml" & vbNewLine, names)
        End Using
    End Sub
End Class
