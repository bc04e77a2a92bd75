' Packs the first project of the open solution into a Sidebar gadget and launches it. RunGadget
' must call InitSettings first, so that the output name, the output folder and the exclusion
' pattern are read from Settings.xml. CreateAndRunGadget then zips the project files through the
' recursive EnumProjectItems, renames the archive to .gadget, clears any installed copy of the
' same gadget and opens the file through the shell. The three settings fields are the only state
' these steps share.
Imports EnvDTE
Imports EnvDTE80
Public Class RunGadgetHelper
    Private m_applicationObject As DTE2
    Private m_appName As String = String.Empty
    Private m_RootGadgetPath As String = String.Empty
    Private m_ForbiddenFilesRegExpr As String = String.Empty

    Public Sub New(ByVal applicationObject As DTE2)
        m_applicationObject = applicationObject
    End Sub

    Public Sub RunGadget()
        InitSettings()
        CreateAndRunGadget()
    End Sub

    Private Sub InitSettings()
        Dim doc As New System.Xml.XmlDocument
        ' With no resolver, external DTDs or entities referenced by the file are not fetched.
        doc.XmlResolver = Nothing

        ' Settings.xml is read from the folder of the assembly file: for C:\Addins\X.dll, removing
        ' X.dll leaves C:\Addins\ to combine with.
        Dim assemblyPath As String = Reflection.Assembly.GetCallingAssembly.Location
        doc.Load(System.IO.Path.Combine(assemblyPath.Replace(System.Reflection.Assembly.GetCallingAssembly.GetName.Name + ".dll", ""), "Settings.xml"))

        ' Only the first element with each tag is used; if a tag is missing, the indexer yields
        ' nothing and reading InnerText fails.
        m_appName = doc.GetElementsByTagName("GadgetFileName")(0).InnerText
        m_RootGadgetPath = doc.GetElementsByTagName("OutputGadgetDirectory")(0).InnerText
        m_ForbiddenFilesRegExpr = doc.GetElementsByTagName("ForbiddenFilesRegExpr")(0).InnerText

    End Sub

    ''' <summary>
    ''' Walks the project tree depth first. It adds each file that exists on disk to the zip under
    ''' its project-relative folder and returns every item name, excluded ones included, one per
    ''' line.
    ''' </summary>
    Public Function EnumProjectItems(ByVal projItems As ProjectItems, ByVal zipHelper As Ionic.Zip.ZipFile, ByVal rootDirectory As String) As String
        Dim removeFromPacking As Boolean
        Dim path As String

        Dim res As String = String.Empty
        For Each projItem As ProjectItem In projItems
            res += projItem.Name & vbNewLine
            removeFromPacking = False
            ' Items whose name matches the pattern are left out of the archive, but their children
            ' are still walked below.
            If System.Text.RegularExpressions.Regex.IsMatch(projItem.Name, m_ForbiddenFilesRegExpr) Then
                removeFromPacking = True
            End If

            If Not removeFromPacking Then
                ' Strips the project directory and the separator after it. With root C:\P,
                ' C:\P\css\a.css gives css\a.css, which becomes the zip folder css, and
                ' C:\P\main.html gives an empty folder, the archive root.
                path = projItem.FileNames(0).Substring(rootDirectory.Length + 1)

                ' Folders fail File.Exists, so only files are added; folder contents come in
                ' through the recursion.
                If System.IO.File.Exists(projItem.FileNames(0)) Then
                    If System.IO.Path.GetFileName(path) <> String.Empty Then
                        If System.IO.Path.GetFileName(path) = path Then
                            path = String.Empty
                        Else
                            path = path.Substring(0, path.Length - System.IO.Path.GetFileName(path).Length - 1)
                        End If

                    End If
                    zipHelper.AddFile(projItem.FileNames(0), path)
                End If
            End If

            If Not projItem.ProjectItems Is Nothing Then
                res += EnumProjectItems(projItem.ProjectItems, zipHelper, rootDirectory)
            End If

        Next
        Return res
    End Function
    Private Sub CreateAndRunGadget()


        ' Projects are indexed from 1, so this is the first project in the solution.
        Dim project As Project = m_applicationObject.Solution.Projects.Item(1)
        ' The output directory setting is joined by plain concatenation, so it must end with a
        ' path separator.
        If System.IO.File.Exists(m_RootGadgetPath & m_appName & ".zip") Then
            System.IO.File.Delete(m_RootGadgetPath & m_appName & ".zip")
        End If
        Try

            Dim projectDirectory As String = System.IO.Path.GetDirectoryName(project.FullName)
            Using targetZipfile As New Ionic.Zip.ZipFile(m_RootGadgetPath & m_appName & ".zip")
                targetZipfile.TempFileFolder = My.Computer.FileSystem.SpecialDirectories.Temp
                EnumProjectItems(project.ProjectItems, targetZipfile, projectDirectory)
                targetZipfile.Save()
            End Using

            If System.IO.File.Exists(m_RootGadgetPath & m_appName & ".gadget") Then
                System.IO.File.Delete(m_RootGadgetPath & m_appName & ".gadget")
            End If
            ' A .gadget file is a zip archive, so renaming the finished zip is enough.
            System.IO.File.Move(m_RootGadgetPath & m_appName & ".zip", m_RootGadgetPath & m_appName & ".gadget")

            Dim userDir As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            ' The installed copy under the user's Sidebar gadgets folder is removed so that the
            ' launch below does not find the earlier build in place.
            If (System.IO.Directory.Exists(System.IO.Path.Combine(userDir, "Microsoft\Windows Sidebar\Gadgets\" & m_appName & ".gadget"))) Then
                System.IO.Directory.Delete(System.IO.Path.Combine(userDir, "Microsoft\Windows Sidebar\Gadgets\" & m_appName & ".gadget"), True)
            End If

            Dim gadgetRunProc As New System.Diagnostics.Process
            gadgetRunProc.StartInfo.FileName = m_RootGadgetPath & m_appName & ".gadget"
            gadgetRunProc.StartInfo.WindowStyle = ProcessWindowStyle.Normal
            ' Starting the .gadget file hands it to the program registered for that extension,
            ' which installs and shows it.
            gadgetRunProc.Start()
        Catch ex As Exception
            ' Errors from packing, renaming or launching are shown to the user instead of being
            ' thrown back into the IDE; the zip deletion above sits outside this handler.
            System.Windows.Forms.MessageBox.Show(ex.Message)
        End Try
    End Sub
End Class
