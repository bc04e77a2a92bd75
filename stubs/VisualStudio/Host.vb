' Stand-in for Visual Studio, the add-in's host, which can't run here; no part of the add-in.
' It loads an add-in through its .AddIn file as Visual Studio does and connects it. Its objects
' answer only the members that the add-in calls.

''' <summary>
''' Visual Studio with one solution of one project, its unsaved documents and its menu bar.
''' </summary>
Public Class Host
    Private m_addInFile As New System.Xml.XmlDocument
    Private m_addInObject As AddIn

    ''' <summary>The add-in's own object, of the class its .AddIn file names.</summary>
    Public ReadOnly Property AddIn As Object
    Public ReadOnly Property Dte As DTE2
    ''' <summary>Full command names of the Tools menu's buttons, top first.</summary>
    Public ReadOnly Property ToolsButtons As New List(Of String)

    ''' <param name="unsaved">File, relative to the project folder, to its unsaved text.</param>
    Public Sub New(ByVal addInFile As String, ByVal projectFolder As String, ByVal localeId As Integer, ByVal toolsCaption As String, ByVal unsaved As IDictionary(Of String, String))
        m_addInFile.Load(addInFile)
        ' The assembly path is relative to the folder of the .AddIn file.
        Dim assemblyFile As String = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(addInFile)), AddInValue("Assembly"))
        AddIn = Reflection.Assembly.LoadFrom(assemblyFile).CreateInstance(AddInValue("FullClassName"))
        m_addInObject = DteObject.Make(Of AddIn)(New Members From {{"get_ProgID", Function(a) AddInValue("FullClassName")}})

        Dim toolsBar As CommandBar = DteObject.Make(Of CommandBar)(New Members)
        Dim toolsPopup As CommandBarPopup = DteObject.Make(Of CommandBarPopup)(New Members From {{"get_CommandBar", Function(a) toolsBar}})
        ' The menu bar finds a menu by its caption only, and throws for any other caption.
        Dim menuBarControls As CommandBarControls = DteObject.Make(Of CommandBarControls)(New Members From {{"get_Item",
            Function(a)
                If a(0) <> toolsCaption Then Throw New ArgumentException("No menu " & a(0))
                Return toolsPopup
            End Function}})
        Dim menuBar As CommandBar = DteObject.Make(Of CommandBar)(New Members From {{"get_Controls", Function(a) menuBarControls}})
        Dim commandBars As CommandBars = DteObject.Make(Of CommandBars)(New Members From {{"get_Item", Function(a) menuBar}})
        Dim commands As Commands2 = DteObject.Make(Of Commands2)(New Members From {{"AddNamedCommand2", Function(a) NewCommand(a(0).ProgID & "." & a(1))}})

        ' FullName ends with a separator, so its folder is the project folder itself.
        Dim project As Project = DteObject.Make(Of Project)(New Members From {
            {"get_FullName", Function(a) Path.GetFullPath(projectFolder) & Path.DirectorySeparatorChar},
            {"get_ProjectItems", Function(a) NewProjectItems(Path.GetFullPath(projectFolder))}})
        Dim projects As Projects = DteObject.Make(Of Projects)(New Members From {{"Item", Function(a) project}})
        Dim solution As Solution = DteObject.Make(Of Solution)(New Members From {{"get_Projects", Function(a) projects}})
        Dim documentList As List(Of Document) = unsaved.Select(Function(pair) NewDocument(Path.Combine(projectFolder, pair.Key), pair.Value)).ToList()
        Dim documents As Documents = DteObject.Make(Of Documents)(New Members From {{"GetEnumerator", Function(a) documentList.GetEnumerator()}})

        Dte = DteObject.Make(Of DTE2)(New Members From {
            {"get_Commands", Function(a) commands},
            {"get_CommandBars", Function(a) commandBars},
            {"get_LocaleID", Function(a) localeId},
            {"get_Solution", Function(a) solution},
            {"get_Documents", Function(a) documents}})
    End Sub

    ''' <summary>Connects the add-in once in UI setup mode when CommandPreload is 1, then at startup.</summary>
    Public Sub Start()
        If AddInValue("CommandPreload") = "1" Then
            Connect(ext_ConnectMode.ext_cm_UISetup)
        End If
        Connect(ext_ConnectMode.ext_cm_Startup)
    End Sub

    Public Sub Connect(ByVal mode As ext_ConnectMode)
        Dim custom As Array = New Object() {}
        CType(AddIn, IDTExtensibility2).OnConnection(Dte, mode, m_addInObject, custom)
    End Sub

    Private Function AddInValue(ByVal name As String) As String
        Return m_addInFile.GetElementsByTagName(name)(0).InnerText
    End Function

    ''' <summary>A command whose control goes on the Tools bar at the given position (1 = top).</summary>
    Private Function NewCommand(ByVal fullName As String) As Command
        Return DteObject.Make(Of Command)(New Members From {{"AddControl",
            Function(a)
                ToolsButtons.Insert(a(1) - 1, fullName)
                Return Nothing
            End Function}})
    End Function

    ''' <summary>The files and subfolders of a folder, recursively; none for Nothing.</summary>
    Private Function NewProjectItems(ByVal folder As String) As ProjectItems
        Dim items As New List(Of ProjectItem)
        Dim entries() As String = If(folder Is Nothing, New String() {}, Directory.GetFileSystemEntries(folder))
        Array.Sort(entries, StringComparer.Ordinal)
        For Each entry As String In entries
            Dim isFolder As Boolean = Directory.Exists(entry)
            Dim fileName As String = If(isFolder, entry & Path.DirectorySeparatorChar, entry)
            Dim children As ProjectItems = NewProjectItems(If(isFolder, entry, Nothing))
            items.Add(DteObject.Make(Of ProjectItem)(New Members From {
                {"get_Name", Function(a) Path.GetFileName(entry)},
                {"get_FileNames", Function(a) fileName},
                {"get_ProjectItems", Function(a) children}}))
        Next
        Return DteObject.Make(Of ProjectItems)(New Members From {{"GetEnumerator", Function(a) items.GetEnumerator()}})
    End Function

    ''' <summary>An unsaved document; Save writes its text to its file.</summary>
    Private Function NewDocument(ByVal file As String, ByVal text As String) As Document
        Dim saved As Boolean = False
        Dim window As Window = DteObject.Make(Of Window)(New Members From {{"get_Caption", Function(a) Path.GetFileName(file)}})
        Dim windows As Windows = DteObject.Make(Of Windows)(New Members From {{"GetEnumerator", Function(a) New Window() {window}.GetEnumerator()}})
        Return DteObject.Make(Of Document)(New Members From {
            {"get_Saved", Function(a) saved},
            {"get_Name", Function(a) Path.GetFileName(file)},
            {"get_Windows", Function(a) windows},
            {"Save", Function(a)
                         System.IO.File.WriteAllText(file, text)
                         saved = True
                         Return vsSaveStatus.vsSaveSucceeded
                     End Function}})
    End Function
End Class
